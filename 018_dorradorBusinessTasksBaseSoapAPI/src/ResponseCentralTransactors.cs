/*
 * Response carrying a list of CentralTransactor entries in a public field.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseCentralTransactors : SoapAPIResponse
	{
		public List<CentralTransactor> CentralTransactors;
	}
}
