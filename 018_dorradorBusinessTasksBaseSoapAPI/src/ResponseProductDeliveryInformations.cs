/*
 * Response holding the next delivery date and quantity as plain fields, not in oDyn.
 */
using System;
using System.Xml.Serialization;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseProductDeliveryInformations : SoapAPIResponse
	{
		public System.DateTime NextDeliveryDate;
		public Decimal NextDeliveryQuantity;
	}
}
