using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting
{
	/// <summary>
	/// An accounting-transfer plug-in (TransferAccounting.Asc, .Dtv, ...), chosen per division by the
	/// setting Application and the AppComponent of tdTransferAccountingApps. The transfer creates its
	/// state with goInitTransfer, opens each batch with gbStartTransfer, hands it the queued items
	/// and closes each batch with gCloseTransfer(state), the whole run with gCloseTransfer(null).
	/// </summary>
	public interface AccInterface
	{
		bool gbCheckTransferTypes(ClientInfo oClientInfo, ref string sTypes);
		object goInitTransfer(ClientInfo oClientInfo, int lDivisionNr);
		bool gbStartTransfer(ClientInfo oClientInfo, object oTransfer, DynamicObject oProperties, bool bFirstBatch);
		bool gbTransferCustomer(ClientInfo oClientInfo, object oTransfer, int lCustomerID, ref string sExternalID);
		bool gbTransferSupplier(ClientInfo oClientInfo, object oTransfer, int lSupplierID, ref string sExternalID);
		string gsXmlGetOpenItemsCust(ClientInfo oClientInfo, object oTransfer, int lCustomerID);
		bool gbProcessTransfer(ClientInfo oClientInfo, object oTransfer, int lTransferID, ref string sExternalID);
		bool gbUndoProcess(ClientInfo oClientInfo, object oTransfer, int lBatchItemID);
		void gCloseTransfer(ClientInfo oClientInfo, object oTransfer);
	}
}
