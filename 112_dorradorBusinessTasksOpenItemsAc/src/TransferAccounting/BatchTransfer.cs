using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting
{
	/// <summary>
	/// Reads open items from the outside accounting through the division's plug-in, within one
	/// batch of a server process: the start hands back the plug-in and its state as properties.
	/// </summary>
	public class BatchTransfer
	{
		public static DynamicObject goStartOpenItemsBatch(ClientInfo oClientInfo)
		{
			AccInterface oInterface = AccTransfer.goGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
			if (oInterface == null)
				return null;
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("AccInterface", oInterface);
			oParams.set_Prop("Transfer", oInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr));
			return oParams;
		}

		public static string gsXmlGetCustomerOpenItemsBatch(ClientInfo oClientInfo, DynamicObject oParams, int lCustomerID)
		{
			return ((AccInterface)oParams.get_oProp("AccInterface")).gsXmlGetOpenItemsCust(oClientInfo, oParams.get_oProp("Transfer"), lCustomerID);
		}

		public static bool gbCloseOpenItemsBatch(ClientInfo oClientInfo, DynamicObject oParams)
		{
			((AccInterface)oParams.get_oProp("AccInterface")).gCloseTransfer(oClientInfo, oParams.get_oProp("Transfer"));
			return true;
		}
	}
}
