/*
 * Builds and manages a per-user work list of booked positions that qualify for period adjustment,
 * and writes the log rows that record adjustments once they are made. gbCreateAdjustmentTableData
 * empties the user's rows in the temporary table and refills it from the unsplit and split session
 * positions of one division and period, marking those already adjusted. The two check methods then
 * flag rows in that list. glCreateBookingBatch opens a batch whose ID goes to
 * glCreateBookingLogMain, and the PosID that method returns goes to glCreateBookingLogSub. The log
 * tables written by those two methods are what the list query reads to detect existing
 * adjustments.
 */
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    public class AdjustmentBooking
    {
        /// <summary>
        /// Temporary table shared with other uses; every query here limits it to rows whose
        /// UserInitials is the current user and whose TempType equals sTEMPName, so users and other
        /// temporary uses don't see each other's rows.
        /// </summary>
        public const string sTEMPTable = "tsTempGeneral";
        public const string sTEMPName = "AdjustmentBookingCreate";
        public const int lBookingSessionType = 15;        

        /// <summary>
        /// Removes only the current user's rows of this temp type; it always returns true, so the
        /// result carries no error information.
        /// </summary>
        public static bool gbClearAdjustmentCreateTable(ClientInfo oClientInfo)
        {            
            string sFilter = "UserInitials=@UserName AND TempType=" + sTEMPName.gs2Sql();
            DataMethods2.glDBDeletePQ(oClientInfo, sTEMPTable, sFilter, new QueryParams("UserName", oClientInfo.oClientProperties.sCurrentUser));           
            return true;
        }

        public static bool gbCreateAdjustmentTableData(ClientInfo oClientInfo, int lPeriod)
        {            
            // Clearing first keeps MainID values unique for this user's list, because they restart
            // at 1 below.
            gbClearAdjustmentCreateTable(oClientInfo);
            var lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            
            // main positions
            string sFields = "sp.PosID, sp.BookingAmountInternal, sp.TaxAmountInternal, " +  //for simple
               "ISNULL(a1.AccountID, a2.AccountID) AS SrcAccountID";
            // ExistingAmount is taken from the first main log entry for this position with
            // SrcSplitID 0. It counts only while the session position that entry generated still
            // exists, so deleting that generated position makes the source look unadjusted again.
            sFields += ", (SELECT TOP 1 mainPos.MainBookingAmountInternal FROM tdAdjustmentBookingMainPos mainPos WHERE mainPos.SrcSessionPosID=sp.PosID AND mainPos.SrcSplitID=0 " +
                " AND EXISTS(SELECT 1 FROM tdBookingSessionPos sp2 WHERE sp2.PosID=mainPos.MainSessionPosID) ) AS ExistingAmount";
            // ExistingSub is 1 when at least one sub log entry of such a main entry still has its
            // session position, otherwise NULL.
            sFields += ", (SELECT TOP 1 1 FROM tdAdjustmentBookingMainPos mainPos INNER JOIN tdAdjustmentBookingSubPos subPos ON subPos.MainPosID = mainPos.PosID " +
                " WHERE mainPos.SrcSessionPosID=sp.PosID AND mainPos.SrcSplitID=0 " +
                " AND EXISTS(SELECT 1 FROM tdBookingSessionPos sp2 WHERE sp2.PosID=subPos.SubSessionPosID) ) AS ExistingSub";

            // A position qualifies through its debit or its credit side when that side is account
            // type 1 and the account has a PeriodAdjustmentAccountID. ISNULL prefers the debit
            // side: if debit 4000 and credit 6000 both qualify, SrcAccountID is 4000.
            string sTables = "tdBookingSessionPos sp " +
                " LEFT JOIN tdImpersonalAccounts a1 ON sp.DebitAccountType=1 AND sp.DebitAccount=a1.AccountID AND a1.PeriodAdjustmentAccountID>0 " +
                " LEFT JOIN tdImpersonalAccounts a2 ON sp.CreditAccountType=1 AND sp.CreditAccount=a2.AccountID AND a2.PeriodAdjustmentAccountID>0 ";
            
            // lDivisionNr and lPeriod are ints concatenated into the SQL text; both the
            // adjustment-from and adjustment-to fields must be positive.
            string sFilter = "sp.DivisionNr=" + lDivisionNr;
            sFilter = sFilter.gsClauseAnd("sp.BookingPeriod=" + lPeriod);
            sFilter = sFilter.gsClauseAnd("sp.PeriodAdjustmentFrom>0 AND sp.PeriodAdjustmentTo>0");
            // Drops positions where neither side joined a qualifying account, which turns the two
            // LEFT JOINs into an either-side filter.
            sFilter = sFilter.gsClauseAnd("(a1.AccountID IS NOT NULL OR a2.AccountID IS NOT NULL)");

            
            // One parameter set serves every insert in both loops; UserName and TempType are set
            // once, and the per-row values are added on each iteration.
            var oParams = new QueryParams();
            oParams.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParamString("TempType", sTEMPName);


            // tempID carries on into the split loop, so split rows get MainIDs after the last
            // unsplit row; with 3 unsplit rows, splits start at 4.
            int tempID = 0;
            // Column mapping: MainID is a running row number, ID1 the session position, ID3 the
            // split position (0 for unsplit rows), ID4 the account, Value1 the net amount, Value2
            // the existing main amount and ID5 the sub-entry marker. ID2 is left for the checked
            // flag.
            string sql = "INSERT INTO tsTempGeneral(UserInitials, TempType, MainID, ID1, ID3, ID4, Value1, Value2, ID5)"
                + "VALUES(@UserName, @TempType, @MainID, @PosID, 0, @AccountID, @Amount, @ExistingAmount, @ExistingSub)";
                        
            // Sorting by sp.PosID makes MainID follow the position order.
            var oRs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter, "", "sp.PosID");
            while (!oRs.EOF)
            {
                tempID++;

                oParams.AddParamInt("MainID", tempID);
                oParams.AddParamInt("PosID", oRs["PosID"].lValue);
                oParams.AddParamInt("AccountID", oRs["SrcAccountID"].lValue);
                // Stores the net amount: 119.00 booked with 19.00 tax gives 100.00.
                oParams.AddParamCurr("Amount", oRs["BookingAmountInternal"].cValue - oRs["TaxAmountInternal"].cValue);
                oParams.AddParamCurr("ExistingAmount", oRs["ExistingAmount"].cValue);
                oParams.AddParamCurr("ExistingSub", oRs["ExistingSub"].lValue);

                // Each row is written with its own insert statement.
                DataMethods2.glDBExecutePQ(oClientInfo, sql, oParams);
                
                oRs.MoveNext();
            }


            //split positions
            sFields = "sp.PosID, sps.SplitPosID, sps.BookingAmountInternal, sps.TaxAmountInternal, sp.BookingSplitNet, sps.AccountID";
            // Same existence checks as above, but keyed on the split position ID, which matches
            // the SrcSplitID written by glCreateBookingLogMain.
            sFields += ", (SELECT TOP 1 mainPos.MainBookingAmountInternal FROM tdAdjustmentBookingMainPos mainPos WHERE mainPos.SrcSessionPosID=sp.PosID AND mainPos.SrcSplitID=sps.SplitPosID " +
                " AND EXISTS(SELECT 1 FROM tdBookingSessionPos sp2 WHERE sp2.PosID=mainPos.MainSessionPosID) ) AS ExistingAmount";
            sFields += ", (SELECT TOP 1 1 FROM tdAdjustmentBookingMainPos mainPos INNER JOIN tdAdjustmentBookingSubPos subPos ON subPos.MainPosID = mainPos.PosID " +
                " WHERE mainPos.SrcSessionPosID=sp.PosID AND mainPos.SrcSplitID=sps.SplitPosID " +
                " AND EXISTS(SELECT 1 FROM tdBookingSessionPos sp2 WHERE sp2.PosID=subPos.SubSessionPosID) ) AS ExistingSub";

            // Split rows qualify only through the split's own account, by inner join, so no
            // either-side filter is needed and the position's debit and credit accounts are
            // ignored here.
            sTables = "tdBookingSessionPos sp " +
                " INNER JOIN tdBookingSessionPosSplit sps ON sp.PosID = sps.SessionPosID " +
                " INNER JOIN tdImpersonalAccounts a ON sps.AccountID=a.AccountID AND a.PeriodAdjustmentAccountID>0 ";
            
            sFilter = "sp.DivisionNr=" + lDivisionNr;
            sFilter = sFilter.gsClauseAnd("sp.BookingPeriod=" + lPeriod);
            sFilter = sFilter.gsClauseAnd("sp.PeriodAdjustmentFrom>0 AND sp.PeriodAdjustmentTo>0");

            sql = "INSERT INTO tsTempGeneral(UserInitials, TempType, MainID, ID1, ID3, ID4, Value1, Value2, ID5)"
                + "VALUES(@UserName, @TempType, @MainID, @PosID, @SplitPosID, @AccountID, @Amount, @ExistingAmount, @ExistingSub)";

            oRs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter, "", "sp.PosID");
            while (!oRs.EOF)
            {
                tempID++;

                oParams.AddParamInt("MainID", tempID);
                oParams.AddParamInt("PosID", oRs["PosID"].lValue);
                oParams.AddParamInt("SplitPosID", oRs["SplitPosID"].lValue);
                oParams.AddParamInt("AccountID", oRs["AccountID"].lValue);
                // When BookingSplitNet is set, the split amount is taken as already net; otherwise
                // tax is subtracted, as for unsplit rows.
                if (oRs["BookingSplitNet"].bValue)
                {
                    oParams.AddParamCurr("Amount", oRs["BookingAmountInternal"].cValue);
                }
                else
                {
                    oParams.AddParamCurr("Amount", oRs["BookingAmountInternal"].cValue - oRs["TaxAmountInternal"].cValue);
                }
                oParams.AddParamCurr("ExistingAmount", oRs["ExistingAmount"].cValue);
                oParams.AddParamCurr("ExistingSub", oRs["ExistingSub"].lValue);

                DataMethods2.glDBExecutePQ(oClientInfo, sql, oParams);

                oRs.MoveNext();
            }

            return true;
        }


        /// <summary>
        /// Marks one list row, found by MainID, as checked (-1) or unchecked (0) in ID2; a MainID
        /// that is not in the user's list updates nothing.
        /// </summary>
        public static bool gbSetTempItemChecked(ClientInfo oClientInfo, int lMainPosID, bool bChecked)
        {

            QueryParams oParams = new QueryParams();
            oParams.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);            
            oParams.AddParamInt("MainPosID", lMainPosID);

            string filter = "UserInitials=@UserName AND TempType=" + sTEMPName.gs2Sql() + " AND MainID=@MainPosID";

            string sChanges = "ID2=" + (bChecked ? "-1" : "0");

            DataMethods2.glDBUpdatePQ(oClientInfo, sTEMPTable, sChanges, filter, oParams);

            return true;
        }

        public static bool gbSetTempItemCheckedAll(ClientInfo oClientInfo, bool bChecked)
        {
            QueryParams oParams = new QueryParams();
            oParams.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);                        

            string filter = "UserInitials=@UserName AND TempType=" + sTEMPName.gs2Sql();
            // Checking all touches only rows with Value2=0 and ID5=0, meaning no existing main
            // amount and no sub entry, so already adjusted positions keep their state; unchecking
            // clears every row.
            if (bChecked == true)            
            {
                filter = filter.gsClauseAnd("Value2=0 AND ID5=0");
            }

            string sChanges = "ID2=" + (bChecked ? "-1" : "0");

            DataMethods2.glDBUpdatePQ(oClientInfo, sTEMPTable, sChanges, filter, oParams);

            return true;
        }


        /// <summary>
        /// Creates a batch row for the current division, user and base period and returns its new
        /// BatchID, which the log methods attach to their rows.
        /// </summary>
        public static int glCreateBookingBatch(ClientInfo oClientInfo, int lPeriod)
        {
            int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdAdjustmentBookingBatches");

            QueryParams oParams = new QueryParams();
            oParams.AddParam("BatchID", lBatchID);
            oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            oParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParamDateTime("CreationDate", DateTime.Now);
            oParams.AddParam("BasePeriod", lPeriod);

            // The description is the translated label, today's short date in the current culture
            // and the user's description.
            string sDesc = Dictionary.gsTranslate(oClientInfo, "Abgrenzungen") + " " + DateTime.Today.ToShortDateString() + " " + User.gsGetUserDesc(oClientInfo);
            oParams.AddParam("BatchDesc", sDesc);

            string sql;

            bool b1 = DataMethods.gbDBExistsPQ(oClientInfo, "BatchID", "tdAdjustmentBookingBatches", "BatchDesc=@BatchDesc", oParams);

            // If the description is taken, the suffixes " - 1" through " - 299" are tried in turn,
            // each cut to 100 characters, stopping at the first unused one. If all are taken, the
            // loop ends with " - 299" as the last value set.
            if (b1 == true)
            {
                for (int i = 1; i<300; i++)
                {
                    string test = sDesc + " - " + i.ToString();
                    oParams.AddParam("BatchDesc", test.gsLeft(100));

                    bool exists = DataMethods.gbDBExistsPQ(oClientInfo, "BatchID", "tdAdjustmentBookingBatches", "BatchDesc=@BatchDesc", oParams);

                    if (exists == false)
                    {
                        break;
                    }
                }
            }


            sql = "INSERT INTO tdAdjustmentBookingBatches(BatchID, DivisionNr, UserName, CreationDate, BasePeriod, BatchDesc) " + 
                " VALUES (@BatchID, @DivisionNr, @UserName, @CreationDate, @BasePeriod, @BatchDesc)";

            DataMethods2.glDBExecutePQ(oClientInfo, sql, oParams);
            
            return lBatchID;
        }

        /// <summary>
        /// Records that a source position (SrcSplitID 0 if unsplit, otherwise the split ID) was
        /// adjusted into session position lMainSessionPosID with the given amount and period.
        /// Returns the new PosID for glCreateBookingLogSub.
        /// </summary>
        public static int glCreateBookingLogMain(ClientInfo oClientInfo, int lBatchID, int lSrcSessionPosID, int lSrcSplitID, int lSrcAccountID,
            int lMainPeriod, decimal cMainBookingAmountInternal, int lMainSessionPosID)
        {
            int lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdAdjustmentBookingMainPos");

            QueryParams oParams = new QueryParams();
            oParams.AddParam("PosID", lPosID);
            oParams.AddParam("BatchID", lBatchID);
            oParams.AddParam("SrcSessionPosID", lSrcSessionPosID);
            oParams.AddParam("SrcSplitID", lSrcSplitID);
            oParams.AddParam("SrcAccountID", lSrcAccountID);
            oParams.AddParam("MainPeriod", lMainPeriod);
            oParams.AddParam("MainBookingAmountInternal", cMainBookingAmountInternal);
            oParams.AddParam("MainSessionPosID", lMainSessionPosID);

            string sql = "INSERT INTO tdAdjustmentBookingMainPos(PosID, BatchID, SrcSessionPosID, SrcSplitID, SrcAccountID, MainPeriod, MainBookingAmountInternal, MainSessionPosID ) " +
                " VALUES (@PosID, @BatchID, @SrcSessionPosID, @SrcSplitID, @SrcAccountID, @MainPeriod, @MainBookingAmountInternal, @MainSessionPosID)";
            DataMethods2.glDBExecutePQ(oClientInfo, sql, oParams);

            return lPosID;
        }

        /// <summary>
        /// Records one follow-up booking of a main log entry, linked by lMainPosID; its
        /// SubSessionPosID is what the ExistingSub check in gbCreateAdjustmentTableData looks for.
        /// </summary>
        public static int glCreateBookingLogSub(ClientInfo oClientInfo, int lBatchID, int lMainPosID, int lSubPeriod, decimal cSubBookingAmountInternal, int lSubSessionPosID)
        {
            int lSubPosID = RecordID.glGetNextRecordID(oClientInfo, "tdAdjustmentBookingSubPos");

            QueryParams oParams = new QueryParams();
            oParams.AddParam("SubPosID", lSubPosID);
            oParams.AddParam("MainPosID", lMainPosID);
            oParams.AddParam("BatchID", lBatchID);
            oParams.AddParam("SubPeriod", lSubPeriod);
            oParams.AddParam("SubBookingAmountInternal", cSubBookingAmountInternal);
            oParams.AddParam("SubSessionPosID", lSubSessionPosID);

            string sql = "INSERT INTO tdAdjustmentBookingSubPos(SubPosID, MainPosID, BatchID, SubPeriod, SubBookingAmountInternal, SubSessionPosID) " +
                " VALUES (@SubPosID, @MainPosID, @BatchID, @SubPeriod, @SubBookingAmountInternal, @SubSessionPosID)";
            DataMethods2.glDBExecutePQ(oClientInfo, sql, oParams);

            return lSubPosID;
        }
            
    }
}
