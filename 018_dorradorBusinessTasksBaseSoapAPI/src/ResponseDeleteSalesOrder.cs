/*
 * Response for deleting a sales order that adds no fields to SoapAPIResponse.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseDeleteSalesOrder:SoapAPIResponse
	{
		public ResponseDeleteSalesOrder()
		{
		}
	}
}
