/*
 * Removes the cash-book positions linked to a booking-journal position before that position is
 * deleted. OnBefore reads the entries whose BookingPosID equals the position's PosID. If any of
 * them lies in a closed cash-book period, it refuses by setting Exit to -1; otherwise it deletes
 * each one by PosID. OnAfter and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;



namespace dorrador.BusinessTasks.Accounting.Tools {
    public class CashBookFMSUndo : ISysEvents2 {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg) {
            var oDynParams = (DynamicObject)oParam;
            var oSessionPos = (SessionPos)oDynParams.get_oProp("SessionPos", null);
            
            // Positions originating in the cash book are skipped, matching the filter in
            // CashBookFMS that never created linked entries for them.
            if (oSessionPos.oMember.get_lProp("SessionPosSource", 0) == (int)wfEnumSessionPosSource.spsCashBook)
                return;
            
            // A position without a PosID has no linked entries, so there is nothing to check or
            // delete.
            if (oSessionPos.oMember.get_lProp("PosID", 0) == 0)
                return;

            Recordset set = DataMethods.grsGetDBRecordset(oClientInfo, "PosID,CashBookID,BookingPeriod", "tdCashBookPos", "BookingPosID=" + ((SessionPos)oDynParams.get_oProp("SessionPos", null)).oMember.get_lProp("PosID", 0).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            while (!set.EOF) {
                // If any linked entry lies in a closed period, the deletion is cancelled before any
                // entry is deleted.
                if (CashBookFunctions.gbCashBookClosed(oClientInfo, set["CashBookID"].lValue, set["BookingPeriod"].lValue)) {
                    oDynParams.set_Prop("Exit", -1);
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch für diese Periode wurde bereits abgeschlossen"));
                    return;
                }
                set.MoveNext();
            }
            // The same rows are read again for the deletion pass, because the first recordset was
            // moved to its end by the check.
            set = DataMethods.grsGetDBRecordset(oClientInfo, "PosID,CashBookID,BookingPeriod", "tdCashBookPos", "BookingPosID=" + ((SessionPos)oDynParams.get_oProp("SessionPos", null)).oMember.get_lProp("PosID", 0).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            while (!set.EOF) {
                DataMethods2.glDBDelete(oClientInfo, "tdCashBookPos", "PosID=" + set["PosID"].lValue.ToString());
                set.MoveNext();
            }        
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg) {
            
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) {
            
        }
    }
}
