using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting
{
	/// <summary>
	/// The queue of documents and payments waiting for the accounting transfer (tdTransferAccounting:
	/// ItemType 1 sales order, 2 purchase order, 5 customer, 6 supplier, 8 received payment
	/// (tdOpenItemsDebtSub), 9 outgoing payment (tdOpenItemsCredSub); TransferStatus 0 waiting,
	/// 1 transferred, 2 failed) and the plug-in that the division's setting names.
	/// </summary>
	public class AccTransfer
	{
		public enum enTransferAccountingApplication
		{
			None = 0,
			Financials = 1
		}

		/// <summary>
		/// Queues an item, or moves the date of its waiting entry. Without a date the client's
		/// booking date is taken, without a division (-1) the client's division.
		/// </summary>
		public static bool gbAddTransferItem(ClientInfo oClientInfo, int lItemType, int lItemID, DateTime dtBookingDate = default(DateTime), int lDivisionNr = -1)
		{
			if (!DataTypeFunctions.gbDate(dtBookingDate))
				dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
			if (lDivisionNr == -1)
				lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
			QueryParams oParams = new QueryParams("ItemType", lItemType);
			oParams.AddParam("ItemID", lItemID);
			oParams.AddParam("BookingDate", dtBookingDate);
			oParams.AddParam("DivisionNr", lDivisionNr);
			if (DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdTransferAccounting SET BookingDate=@BookingDate, DivisionNr=@DivisionNr WHERE ItemType=@ItemType AND ItemID=@ItemID AND TransferStatus<>1", oParams) > 0)
				return true;
			oParams.AddParam("TransferID", RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccounting"));
			oParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
			return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccounting(TransferID,ItemType,ItemID,TransferStatus,DivisionNr,BookingDate,UserName,CreationDate) VALUES (@TransferID,@ItemType,@ItemID,0,@DivisionNr,@BookingDate,@UserName,GETDATE())", oParams) == 1;
		}

		/// <summary>
		/// Takes a waiting item out of the queue; one already transferred stays and makes this fail.
		/// </summary>
		public static bool gbDeleteTransferItem(ClientInfo oClientInfo, int lItemType, int lItemID)
		{
			if (!gbTransferItemChangeable(oClientInfo, lItemType, lItemID))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Beleg ist bereits an die Finanzbuchhaltung übergeben worden."), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
				return false;
			}
			QueryParams oParams = new QueryParams("ItemType", lItemType);
			oParams.AddParam("ItemID", lItemID);
			DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccounting WHERE ItemType=@ItemType AND ItemID=@ItemID", oParams);
			return true;
		}

		/// <summary>
		/// An item may change as long as it has not been transferred.
		/// </summary>
		public static bool gbTransferItemChangeable(ClientInfo oClientInfo, int lItemType, int lItemID)
		{
			QueryParams oParams = new QueryParams("ItemType", lItemType);
			oParams.AddParam("ItemID", lItemID);
			return !DataMethods.gbDBExistsPQ(oClientInfo, "TransferID", "tdTransferAccounting", "ItemType=@ItemType AND ItemID=@ItemID AND TransferStatus=1", oParams);
		}

		/// <summary>
		/// The division's plug-in: the setting Application names a row of tdTransferAccountingApps
		/// whose AppComponent completes the assembly name TransferAccounting.AppComponent.
		/// </summary>
		public static AccInterface goGetInterface(ClientInfo oClientInfo, int lDivisionNr)
		{
			int lAppID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Application' AND DivisionNr=" + lDivisionNr, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sComponent = DataMethods.gsGetDBValue(oClientInfo, "AppComponent", "tdTransferAccountingApps", "AppID=" + lAppID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			AccInterface oInterface = null;
			if (sComponent != "")
			{
				string sAssembly = "dorrador.BusinessTasks.OpenItems.TransferAccounting." + sComponent;
				try { oInterface = BasicFunctions.CreateObject(sAssembly, sAssembly + ".AccInterface") as AccInterface; }
				catch (Exception) { oInterface = null; }
			}
			if (oInterface == null)
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Schnittstelle zur Finanzbuchhaltung konnte nicht geladen werden.") + " " + sComponent, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
			return oInterface;
		}
	}
}
