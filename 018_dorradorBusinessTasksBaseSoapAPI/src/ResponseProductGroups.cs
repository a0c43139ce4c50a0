/*
 * Response carrying a list of ProductGroup objects in a public field.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseProductGroups : SoapAPIResponse
	{
		public List<ProductGroup> ProductGroups;
	}
}
