/*
 * Response carrying a list of Unit objects in a public field.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseUnits:SoapAPIResponse
	{
		public List<Unit> Units;
	}
}
