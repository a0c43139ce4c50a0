/*
 * Response carrying a list of ProductType objects in a public field.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseProductTypes:SoapAPIResponse
	{
		public List<ProductType> ProductTypes;
	}
}
