using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// The ZUGFeRD CII content of a saved sales order, as the print (066) embeds it into the PDF
	/// and the order mail (091) attaches it.
	/// </summary>
	public class ZUGFeRDExport
	{
		public static string gsGetZUGFeRDContent(ClientInfo oClientInfo, int lOrderID, ZUGFeRDEnums.wfOrderType lOrderType, int lSchema)
		{
			return gsGetZUGFeRDContent(oClientInfo, lOrderID, lOrderType, lSchema, false);
		}

		public static string gsGetZUGFeRDContent(ClientInfo oClientInfo, int lOrderID, ZUGFeRDEnums.wfOrderType lOrderType, int lLevelCode, bool bAddAttachments)
		{
			var oOrder = new dorrador.BusinessTasks.Sales.Orders.SalesOrder();
			if (lOrderType != ZUGFeRDEnums.wfOrderType.Sales || !oOrder.gbLoad(oClientInfo, lOrderID)) return "";
			var oDocument = new Document(oClientInfo, oOrder);
			if (bAddAttachments) oDocument.AddOrderDocuments(oClientInfo, lOrderID);
			return oDocument.sGetContent();
		}
	}
}
