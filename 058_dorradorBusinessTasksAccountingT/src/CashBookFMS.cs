/*
 * Mirrors saved booking-journal lines onto cash-book accounts as cash-book positions, acting as an
 * after-event handler. OnAfter takes the SessionPos from the event's parameter object and reads
 * every tdBookingJournalPos row of that position. For each row on an account of type 1 it looks up
 * the cash book's FMS booking mode. Mode 1 rejects the booking by setting Exit to -1 with a
 * message. Mode 0 builds a CashBookPos linked back through BookingPosID and saves it. OnBefore and
 * OnInfo do nothing.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;


namespace dorrador.BusinessTasks.Accounting.Tools {
    public class CashBookFMS: ISysEvents2 {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg) {
            SessionPos oSessionPos;
            DynamicObject oDynParams = (DynamicObject)oParam;
            oSessionPos = (SessionPos)oDynParams.get_oProp("SessionPos", null);
            // Positions that came from the cash book are skipped, so they are not copied back into
            // it.
            if (oSessionPos.oMember.get_lProp("SessionPosSource", 0) == (int)wfEnumSessionPosSource.spsCashBook)
                return;
            
            // Journal rows are selected by SessionPosID equal to the position's PosID.
            Recordset set = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBookingJournalPos", "SessionPosID=" + ((SessionPos)oDynParams.get_oProp("SessionPos", null)).oMember.get_lProp("PosID", 0).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            // lAccountID lives outside the loop, but lBookingMode is reset to -1 for each row, so
            // a row whose AccountType is not 1 is never posted.
            int lAccountID = 0;
            while (!set.EOF) {
                int lCashBookID = 0;
                int lBookingMode = -1;
                if (set["AccountType"].lValue == 1) {
                     lAccountID = set["AccountID"].lValue;
                    // -1 is the default when no cash book matches the account, which also leaves
                    // the row unposted.
                    lBookingMode  = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "FMSBookingMode", "tdCashBooks", "AccountID=" + lAccountID.ToString(), -1, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                // Mode 1 returns immediately, so rows after the rejected one are not processed.
                if (lBookingMode == 1) {
                    oDynParams.set_Prop("Exit", -1);
                    oDynParams.set_Prop("ErrText", Dictionary.gsTranslate(oClientInfo, "Das Konto kann nicht direkt bebucht werden, da es als Kassenbuch geführt wird."));
                    return;
                }
                // A row with zero debit and zero credit is not posted, because mode -1 matches
                // neither branch.
                if ((set["DebitAmount"].cValue == 0M) && (set["CreditAmount"].cValue == 0M)) lBookingMode = -1;
                if (lBookingMode == 0) {
                    lCashBookID = DataMethods.glGetDBValue(oClientInfo, "CashBookID", "tdCashBooks", "AccountID=" + lAccountID.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A closed cash book for the row's period stops the handler with Exit -1 and
                    // an error in oErrors rather than ErrText.
                    if (CashBookFunctions.gbCashBookClosed(oClientInfo, lCashBookID, set["BookingPeriod"].lValue)) {
                        oDynParams.set_Prop("Exit", -1);
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch für diese Periode wurde bereits abgeschlossen"));
                        return;
                    }
                    var oCashBookPos = new CashBookPos();
                    // bInit sets the cash book, period, position number and defaults; the journal
                    // values then overwrite date, text and tax.
                    oCashBookPos.bInit(oClientInfo, lCashBookID, set["BookingPeriod"].lValue);
                    var oCashBookPosDynObj = oCashBookPos.oMember;
                    oCashBookPosDynObj.set_Prop("BookingDate", set["BookingDate"].dtValue);
                    oCashBookPosDynObj.set_Prop("BookingText", set["BookingText"].sValue);
                    oCashBookPosDynObj.set_Prop("TaxKey", set["TaxKey"].lValue);
                    oCashBookPosDynObj.set_Prop("TaxAmount", set["TaxAmount"].cValue);
                    
                    oCashBookPosDynObj.set_Prop("TemplateID", 0);
                    // BookingPosID links the cash-book entry to the journal position;
                    // CashBookFMSUndo finds entries by it, and closing a cash book requires every
                    // position to have it.
                    oCashBookPosDynObj.set_Prop("BookingPosID", oSessionPos.oMember.get_lProp("PosID", 0));
                    if (set["ContraAccountType"].lValue == 1)
                        oCashBookPosDynObj.set_Prop("ContraAccountID", set["ContraAccountID"].lValue);
                    else {
                        // For customer or supplier contra accounts, the partner's address
                        // matchcode is appended to the text and ContraAccountID is set to -1. Any
                        // type other than customer is looked up as a supplier. The text is cut to
                        // 49 + 1 + 50, at most 100 characters.
                        int lAdressID = 0;
                        if (set["ContraAccountType"].lValue == (int)wfEnumAccountTypes.atCustomer)
                            lAdressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + set["ContraAccountID"].lValue.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        else
                            lAdressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" + set["ContraAccountID"].lValue.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        var sMatchCode =  DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAdressID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oCashBookPosDynObj.set_Prop("BookingText", StringFunctions.Left(oCashBookPosDynObj.get_sProp("BookingText", ""), 49) + " " + StringFunctions.Left(sMatchCode, 50));
                        oCashBookPosDynObj.set_Prop("ContraAccountID", -1);
                    }
                    // BookingAmount is always stored positive, with the sign carried by
                    // BookingDirection: 1 adds to the cash balance and 0 subtracts, as summed in
                    // gcGetCashBookEndBalance. DebitAmount -25 gives amount 25 with direction 0, a
                    // change of -25; CreditAmount 40 gives 40 with direction 0, a change of -40.
                    if (set["DebitAmount"].cValue > 0M) {
                        oCashBookPosDynObj.set_Prop("BookingAmount", set["DebitAmount"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 1);
                    }
                    else if (set["DebitAmount"].cValue < 0)
                    {
                        oCashBookPosDynObj.set_Prop("BookingAmount", - set["DebitAmount"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 0);
                    }
                    else if (set["CreditAmount"].cValue > 0M) {
                        oCashBookPosDynObj.set_Prop("BookingAmount", set["CreditAmount"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 0);
                    }else if (set["CreditAmount"].cValue <0) {
                        oCashBookPosDynObj.set_Prop("BookingAmount",-set["CreditAmount"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 1);
                    }
                    else if (set["BalanceCarry"].cValue > 0M)
                    {
                        oCashBookPosDynObj.set_Prop("BookingAmount", set["BalanceCarry"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 1);
                    }
                    else if (set["BalanceCarry"].cValue < 0M)
                    {
                        oCashBookPosDynObj.set_Prop("BookingAmount", - set["BalanceCarry"].cValue);
                        oCashBookPosDynObj.set_Prop("BookingDirection", 0);
                    }
                    // A failed save sets Exit to -1 and stops the handler; later rows are not
                    // processed.
                    if (!oCashBookPos.bSave(oClientInfo)) {
                        oDynParams.set_Prop("Exit", -1);
                        return;
                    }
                }
                set.MoveNext();
            }        
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg) {
            
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) {
            
        }
    }
}
