/*
 * Wraps purchase order and sales order PDF objects as public fields of SoapAPIResponse subclasses.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponsePurchaseOrderPDF : SoapAPIResponse
	{
		public PurchaseOrderPDF PurchaseOrderPDF;
	}
    public class ResponseSalesOrderPDF : SoapAPIResponse
	{
		public SalesOrderPDF SalesOrderPDF;
	}
}
