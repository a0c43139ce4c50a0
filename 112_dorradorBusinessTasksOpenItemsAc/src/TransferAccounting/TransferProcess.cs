/*
 * Carries out the server-process steps of one transfer run. bOpenServerProcess creates the batch
 * row and sets two client values, and bGetItemList returns the TransferIDs to work on. Each batch
 * is then opened, given its items and closed, before bCloseServerProcess ends the run. The batch
 * id and a first-batch flag pass between calls as client values, while the plug-in and its state
 * pass from bOpenBatch to bProcessItem and bCloseBatch as properties of oParams. The transfer type
 * is the first ;-separated field of sParams.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting
{
	/// <summary>
	/// The accounting-transfer run (server process, sParams "TransferType;DateFrom;DateTo"): hands
	/// the waiting items of one transfer type and the client's division to the division's plug-in,
	/// marks each item transferred (1) or failed (2) and lists it under one batch, with its time and a failure's message
	/// (which 129's OrderStates shows).
	/// </summary>
	public class TransferProcess : IServerProcess
	{
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			AccInterface oInterface = AccTransfer.goGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
			if (oInterface == null)
				return false;
			string sTypes = "";
			// The return value is not checked; only the ;-separated list of supported types in
			// sTypes counts.
			oInterface.gbCheckTransferTypes(oClientInfo, ref sTypes);
			// Semicolons on both ends make the match exact: with sTypes "1;15;8", the search for
			// ";5;" in ";1;15;8;" fails, while ";15;" is found.
			if ((";" + sTypes + ";").IndexOf(";" + mlTransferType(sParams) + ";") < 0)
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Übergabeart wird von der Schnittstelle nicht unterstützt."), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			// One batch row is created per run, and every batch item written by bProcessItem
			// points to it.
			int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingBatches");
			QueryParams oParams = new QueryParams("BatchID", lBatchID);
			oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
			oParams.AddParam("TransferType", mlTransferType(sParams));
			oParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
			DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingBatches(BatchID,DivisionNr,TransferType,UserName,CreationDate) VALUES (@BatchID,@DivisionNr,@TransferType,@UserName,GETDATE())", oParams);
			ClientValues.gbSetClientValue(oClientInfo, "TransferAccounting_BatchID", lBatchID);
			// -1 means no batch has been started yet; bOpenBatch and bCloseServerProcess both read
			// this flag.
			ClientValues.gbSetClientValue(oClientInfo, "TransferAccounting_FirstBatch", -1);
			return true;
		}

		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			string[] sParamArray = StringFunctions.Split(sParams, ";");
			QueryParams oParams = new QueryParams("ItemType", mlTransferType(sParams));
			oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
			// A status other than 1 takes in waiting (0) and failed (2) items, so failed items are
			// offered again in later runs.
			string sClause = "TransferStatus<>1 AND ItemType=@ItemType AND DivisionNr=@DivisionNr";
			// Dates filter only when both parse; DateTo is moved one day on and compared with <,
			// so every time on the end day is included.
			if (sParamArray.Length > 2 && DataTypeFunctions.gbDate(sParamArray[1]) && DataTypeFunctions.gbDate(sParamArray[2]))
			{
				sClause = sClause + " AND BookingDate>=@DateFrom AND BookingDate<@DateTo";
				oParams.AddParam("DateFrom", DataTypeFunctions.gdtCDate(sParamArray[1]));
				oParams.AddParam("DateTo", DataTypeFunctions.gdtCDate(sParamArray[2]).AddDays(1));
			}
			// Rows are sorted by TransferID and joined as, for example, "12;13;20"; an empty queue
			// gives an empty list.
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "TransferID", "tdTransferAccounting", sClause, oParams, "", "TransferID");
			FastString oList = new FastString();
			while (!rs.EOF)
			{
				if (oList.sString != "")
					oList.bAppend(";");
				oList.bAppend(rs["TransferID"].sValue);
				rs.MoveNext();
			}
			sItemList = oList.sString;
			return true;
		}

		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			AccInterface oInterface = AccTransfer.goGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
			if (oInterface == null)
				return false;
			// Each batch gets fresh plug-in state, which bCloseBatch closes again.
			object oTransfer = oInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
			string[] sParamArray = StringFunctions.Split(sParams, ";");
			DynamicObject oProperties = new DynamicObject();
			oProperties.set_Prop("TransferType", mlTransferType(sParams));
			oProperties.set_Prop("BatchID", ClientValues.glGetClientValue(oClientInfo, "TransferAccounting_BatchID"));
			if (sParamArray.Length > 2)
			{
				oProperties.set_Prop("DateFrom", DataTypeFunctions.gdtCDate(sParamArray[1]));
				oProperties.set_Prop("DateTo", DataTypeFunctions.gdtCDate(sParamArray[2]));
			}
			// The plug-in is told it opens the first batch while the flag is still non-zero; only
			// a successful start clears the flag, so a failed first start is tried again as first.
			if (!oInterface.gbStartTransfer(oClientInfo, oTransfer, oProperties, ClientValues.glGetClientValue(oClientInfo, "TransferAccounting_FirstBatch") != 0))
				return false;
			ClientValues.gbSetClientValue(oClientInfo, "TransferAccounting_FirstBatch", 0);
			oParams.set_Prop("AccInterface", oInterface);
			oParams.set_Prop("Transfer", oTransfer);
			return true;
		}

		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			// An empty or non-numeric item id gives 0 and is skipped as a success.
			int lTransferID = DataTypeFunctions.glCInt(sItemID);
			if (lTransferID == 0)
				return true;
			AccInterface oInterface = (AccInterface)oParams.get_oProp("AccInterface");
			object oTransfer = oParams.get_oProp("Transfer");
			// For customers (5) and suppliers (6) the plug-in gets the queued ItemID; every other
			// type gets the TransferID.
			int lItemID = DataMethods.glGetDBValue(oClientInfo, "ItemID", "tdTransferAccounting", "TransferID=" + lTransferID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sExternalID = "";
			bool bDone;
			if (mlTransferType(sParams) == 5)
				bDone = oInterface.gbTransferCustomer(oClientInfo, oTransfer, lItemID, ref sExternalID);
			else if (mlTransferType(sParams) == 6)
				bDone = oInterface.gbTransferSupplier(oClientInfo, oTransfer, lItemID, ref sExternalID);
			else
				bDone = oInterface.gbProcessTransfer(oClientInfo, oTransfer, lTransferID, ref sExternalID);
			QueryParams oDBParams = new QueryParams("TransferID", lTransferID);
			oDBParams.AddParam("TransferStatus", bDone ? 1 : 2);
			oDBParams.AddParam("ExternalID", sExternalID ?? "");
			oDBParams.AddParam("BatchItemID", RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingBatchItems"));
			oDBParams.AddParam("BatchID", ClientValues.glGetClientValue(oClientInfo, "TransferAccounting_BatchID"));
			// A failure stores the text of the errors collected on the client.
			oDBParams.AddParam("ErrorMessage", bDone ? "" : oClientInfo.oErrors.sErrText().Trim());
			// The queue row and the batch log share one parameter set: the update uses only
			// TransferID, status and ExternalID, and the insert uses the rest.
			DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdTransferAccounting SET TransferStatus=@TransferStatus, ExternalID=@ExternalID WHERE TransferID=@TransferID", oDBParams);
			DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingBatchItems(BatchItemID,BatchID,TransferID,TransferStatus,TransferDate,ErrorMessage) VALUES (@BatchItemID,@BatchID,@TransferID,@TransferStatus,GETDATE(),@ErrorMessage)", oDBParams);
			return bDone;
		}

		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			((AccInterface)oParams.get_oProp("AccInterface")).gCloseTransfer(oClientInfo, oParams.get_oProp("Transfer"));
			return true;
		}

		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			// Flag 0 means at least one batch started, so the plug-in is loaded once more and
			// closed for the whole run with null state.
			if (ClientValues.glGetClientValue(oClientInfo, "TransferAccounting_FirstBatch") == 0)
			{
				AccInterface oInterface = AccTransfer.goGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
				if (oInterface == null)
					return false;
				oInterface.gCloseTransfer(oClientInfo, null);
			}
			// Reached unless the plug-in failed to load; both client values are then removed.
			ClientValues.gbClearClientValue(oClientInfo, "TransferAccounting_BatchID");
			ClientValues.gbClearClientValue(oClientInfo, "TransferAccounting_FirstBatch");
			return true;
		}

		private static int mlTransferType(string sParams)
		{
			// A non-numeric first field gives 0.
			return DataTypeFunctions.glCInt(StringFunctions.Split(sParams, ";")[0]);
		}
	}
}
