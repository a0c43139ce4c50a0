/*
 * Computes cash-book balances and closes or reopens a cash book per period through
 * tdCashBookClose. A period counts as closed while a close row with IsClosed=-1 exists. Closing
 * stores the computed end balance in that row, and balance queries for a closed period return the
 * stored value. An open period's end balance is its start balance plus the signed sum of its
 * positions, and the start balance is the previous period's end balance. The two methods therefore
 * recurse backwards until they reach a closed period or the first period.
 */
using System;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Accounting.Tools {
    public class CashBookFunctions {

        public static decimal gcGetCashBookStartBalance(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            decimal cRes;
            int lOldPeriod;
            // The previous period is found from the day before this period's start. If that day
            // still maps to lPeriod, there is no earlier period and the start balance is 0, which
            // ends the recursion.
            DateTime dtOldPeriodStart = Period.gdtPeriod2Date(oClientInfo, lPeriod, true);
            dtOldPeriodStart = dtOldPeriodStart.AddDays(-1);
            lOldPeriod = Period.glDate2Period(oClientInfo, dtOldPeriodStart);
            if (lOldPeriod == lPeriod)
                return 0m;

            cRes = gcGetCashBookEndBalance(oClientInfo, lCashBookID, lOldPeriod);
            return cRes;
        }


        public static decimal gcGetCashBookEndBalance(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            decimal cRes;
            // For a closed period the stored balance is returned and the positions are not summed.
            int lCloseID = glCashBookClosed(oClientInfo, lCashBookID, lPeriod);
            if (lCloseID != 0) {
                cRes =DataMethods.gcGetDBValue(oClientInfo, "CashBookBalance", "tdCashBookClose", "CloseID=" + lCloseID.ToString(), 0m, wfEnumDataSources.wfDataSourceData);
                return cRes;
            }



            cRes = gcGetCashBookStartBalance(oClientInfo, lCashBookID, lPeriod);
            string sClause = "CashBookID=" + lCashBookID.ToString() + " AND BookingPeriod=" + lPeriod.ToString();
            // Each position contributes BookingAmount times (2*BookingDirection-1), so direction 1
            // adds and direction 0 subtracts. A start balance of 50 with positions 100/direction 1
            // and 30/direction 0 gives 50 + 100 - 30 = 120.
            Recordset set = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(BookingAmount * ((BookingDirection * 2)-1) )", "tdCashBookPos", sClause, "", "", wfEnumDataSources.wfDataSourceData);
            if (!set.EOF)
                cRes += set[0].cValue;



            return cRes;
        }


        /// <summary>
        /// Refuses when the period is already closed, or when any of its positions still has
        /// BookingPosID 0 or NULL, meaning it was not posted to the journal.
        /// </summary>
        public static bool gbCloseCashBook(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            if (gbCashBookClosed(oClientInfo, lCashBookID, lPeriod)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch ist bereits abgeschlossen."));
                return false;
            }

            string sClause;
            string sQuery;

            sClause = "CashBookID=" + lCashBookID.ToString() + " AND BookingPeriod=" + lPeriod.ToString() + " AND (BookingPosID=0 OR BookingPosID IS NULL)";
            if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", sClause, wfEnumDataSources.wfDataSourceData)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch wurde noch nicht vollständig verbucht und kann daher nicht abgeschlossen werden."));
                return false;
            }
            

            int lCloseID = RecordID.glGetNextRecordID(oClientInfo, "tdCashBookClose");
            // The end balance is computed before the close row is inserted; once that row exists,
            // gcGetCashBookEndBalance returns the stored value instead of summing.
            decimal cAmount = gcGetCashBookEndBalance(oClientInfo, lCashBookID, lPeriod);
        

            // IsClosed -1 marks the row as closed, and glCashBookClosed looks for exactly that
            // value.
            sQuery = "INSERT INTO tdCashBookClose(CloseID,CashBookID,Period,CashBookBalance,CloseDate,UserName,IsClosed)"
                         + "VALUES(" + lCloseID.ToString() + ", " + lCashBookID.ToString()  + ", " + lPeriod.ToString() + ", "
                         + DataTypeFunctions.Str(cAmount) + ", " + DataTools.gsDateTime2Sql(DateTime.Now) + ", " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ",-1)";

            DataMethods2.glDBExecute(oClientInfo, sQuery);

            return true;
        }




        /// <summary>
        /// Reopening requires the accounting period to be neither closed nor locked, and the cash
        /// book to be currently closed. The close row is kept and set to IsClosed=0 with the
        /// reopening user and time, so a later close inserts a new row.
        /// </summary>
        public static bool gbReOpenCashBook(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            

            // Periode ist angemeldet und nicht gesperrt
            if (Period.gbPeriodClosed(oClientInfo, lPeriod)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist bereits abgeschlossen"));
                return false;
            }

            if (Period.gbPeriodLocked(oClientInfo, lPeriod)) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Periode ist gesperrt"));
                return false;
            }

            int lCloseID = DataMethods.glGetDBValue(oClientInfo, "CloseID", "tdCashBookClose", "CashBookID=" + lCashBookID.ToString() + " AND Period=" + lPeriod.ToString() + " AND IsClosed=-1", 0, wfEnumDataSources.wfDataSourceData);
            if (lCloseID == 0) {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dieses Kassenbuch war für diese Periode nicht abgeschlossen"));
                return false;
            }

            string sUpd = "UserNameReOpen=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ",IsClosed=0,ReOpenDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
            DataMethods2.glDBUpdate(oClientInfo, "tdCashBookClose", sUpd, "CloseID=" + lCloseID.ToString());

            return true;
        }








        /// <summary>
        /// True when glCashBookClosed finds an active close row, meaning a nonzero CloseID.
        /// </summary>
        public static bool gbCashBookClosed(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            int lRes = glCashBookClosed(oClientInfo,lCashBookID,lPeriod);
            if (lRes == 0)
                return false;

            return true;
        }

        /// <summary>
        /// Returns the CloseID of the close row with IsClosed=-1 for this cash book and period, or
        /// 0 when there is none.
        /// </summary>
        public static int glCashBookClosed(ClientInfo oClientInfo, int lCashBookID, int lPeriod) {
            return DataMethods.glGetDBValue(oClientInfo, "CloseID", "tdCashBookClose", "CashBookID=" + lCashBookID.ToString() + " AND Period=" + lPeriod.ToString() + " AND IsClosed=-1", 0, wfEnumDataSources.wfDataSourceData);
        }
    }
}
