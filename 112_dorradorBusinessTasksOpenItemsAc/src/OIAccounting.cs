/*
 * Keeps open items as one summary row in tdOpenItemsImpAcMain with detail rows in
 * tdOpenItemsImpAcSub. After each change, the summary's debit and credit sums and its Completed
 * flag are recalculated from its remaining sub rows. gbAddEditOpenItem finds an existing item and
 * adds a sub row to it, or hands a new item to gbAddNewOpenItem. gbDeleteOpenItem removes the sub
 * rows of one booking. gbCombineOpenItems moves one item's open balance onto another through a
 * mirrored pair of sub rows, and gbDeleteCombine finds and removes such a pair. Writes run on the
 * connection held by oClientInfo, mostly inside a transaction that is rolled back when an
 * exception occurs or a step fails.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Workflow;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Holds only static methods and no fields, so all context such as connection, client
    /// properties and error list comes in through the ClientInfo argument.
    /// </summary>
    public class OIAccounting
    {


        /// <summary>
        /// Inserts a main row and its first sub row for oOpenItem in one transaction. It returns
        /// true and stores the new ID in oOpenItem.lOpenItemID only when the commit succeeds, and
        /// returns false when the commit reports failure.
        /// </summary>
        public static bool gbAddNewOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem)
        {
            string sSql;
            bool bInTrans = false;
            try
            {
                // An item with zero debit and zero credit is accepted as done without writing
                // anything, and oOpenItem.lOpenItemID keeps whatever value it had.
                if (oOpenItem.cCred == 0 && oOpenItem.cDebt == 0) return true;

                sSql = "INSERT INTO tdOpenItemsImpAcMain (OpenItemID, OpenItemNr, BookingID, BookingSource, DivisionNr, Period, BookingDate, DocumentNr, CurrUnit, SumDebt, SumCred, SumDebtInternal, SumCredInternal, Completed, WaitState,AccountID)" +
                      "VALUES(@OpenItemID,@OpenItemNr,@BookingID,@BookingSource,@DivisionNr,@Period,@BookingDate,@DocumentNr,@CurrUnit,@Debt,@Cred,@DebtInternal,@CredInternal,@Completed,@WaitState,@AccountID)";

                // The new ID is drawn before the transaction starts, so a later rollback does not
                // involve this call.
                int lOpenItemID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsImpAcMain");
                QueryParams oQP = new QueryParams("OpenItemID", lOpenItemID);
                oQP.AddParamString("OpenItemNr", oOpenItem.sOpenItemNr);
                oQP.AddParamInt("BookingID", oOpenItem.lBookingID);
                oQP.AddParamInt("BookingSource", oOpenItem.lBookingSource);
                oQP.AddParamInt("DivisionNr", oOpenItem.lDivisionNr);
                oQP.AddParamInt("Period", oOpenItem.lPeriod);
                oQP.AddParamDate("BookingDate", oOpenItem.dtBookingDate);
                // The main INSERT has no @DocumentDate. The parameter is added here because the
                // same oQP is reused for the sub INSERT below, which does use it.
                oQP.AddParamDate("DocumentDate", oOpenItem.dtDocumentDate);
                oQP.AddParamString("DocumentNr", oOpenItem.sDocumentNr);
                oQP.AddParamString("CurrUnit", oOpenItem.sCurrUnit);
                oQP.AddParamCurr("Debt", oOpenItem.cDebt);
                oQP.AddParamCurr("DebtInternal", oOpenItem.cDebtInternal);
                oQP.AddParamCurr("Cred", oOpenItem.cCred);
                oQP.AddParamCurr("CredInternal", oOpenItem.cCredInternal);
                // A new item always starts as not completed and with WaitState 0, even when its
                // debit equals its credit.
                oQP.AddParamInt("Completed", 0);
                oQP.AddParamInt("WaitState", 0);
                oQP.AddParamInt("AccountID", oOpenItem.lAccountID);
                // The transaction starts only after every parameter is in place. bInTrans tells
                // the catch block whether a rollback is needed.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                bInTrans = true;
                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);

                //Insert Subrecord
                int lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsImpAcSub");
                // The first sub row binds @Debt/@Cred to both Debt/Cred and
                // DebtExternal/CredExternal, so its external amounts equal its booked amounts in
                // the item's own currency.
                sSql = "INSERT INTO tdOpenItemsImpAcSub(OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, Debt, Cred, DebtExternal, CredExternal, DebtInternal, CredInternal, CurrUnitExternal)" +
                           "VALUES(@OpenItemSubID,@OpenItemID,@BookingID,@BookingSource,@DocumentNr,@DocumentDate,@BookingDate,@Debt,@Cred,@Debt,@Cred,@DebtInternal,@CredInternal,@CurrUnit)";
                // OpenItemID was set when oQP was constructed, so the sub row links to the main
                // row just inserted. The other values still come from the main insert.
                oQP.AddParamInt("OpenItemSubID", lOpenItemSubID);
                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);
              
                // The caller sees the new ID only after a successful commit. On a failed commit
                // the method returns false and oOpenItem is left unchanged.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                {
                    oOpenItem.lOpenItemID = lOpenItemID;
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception exc)
            {
                // Logs the message, undoes the transaction if one was begun, and rethrows, so
                // callers get both a log entry and the exception.
                oClientInfo.LogSysEvent("Error in gbAddNewOpenItem: " + exc.Message);
                if (bInTrans) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw exc;
            }
        }
        /// <summary>
        /// Posts oOpenItem to an existing open item when one matches, or creates a new one through
        /// gbAddNewOpenItem. Adding to an existing item inserts a sub row and then recalculates the
        /// main row's sums and Completed flag. It returns the commit result, or true when nothing
        /// needed a transaction.
        /// </summary>
        public static bool gbAddEditOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, int lRefBookingID, int lRefOpenItemID)
        {

            string sSql;
            bool bAddNew;
            bool bInTrans = false;
            bool bComplete = false;
            try
            {
                // Lookup priority: an explicit lRefOpenItemID wins. Otherwise the item is matched
                // by OpenItemNr and BookingSource plus either its own BookingID or lRefBookingID.
                // Example: lRefOpenItemID=0, lRefBookingID=17 gives "BookingID=17 AND
                // OpenItemNr=... AND BookingSource=...".
                if (lRefOpenItemID != 0)
                    sSql = "OpenItemID=" +   lRefOpenItemID.ToString() ;
                else if (lRefBookingID == 0)
                    sSql = "BookingID=" + oOpenItem.lBookingID.ToString() + " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=" + oOpenItem.lBookingSource.ToString();
                else
                    sSql = "BookingID=" + lRefBookingID.ToString() + " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=" + oOpenItem.lBookingSource.ToString();
                Recordset rsOpenItem = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID", "tdOpenItemsImpAcMain", sSql, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // The fallback runs only when nothing was found, no reference item was given and
                // BookingSource is 0. It then matches a main row with BookingID 0 and the same
                // OpenItemNr and AccountID.
                if (rsOpenItem.EOF && lRefOpenItemID == 0 && oOpenItem.lBookingSource == 0)
                {
                    //Eingeschränkte Suche bei Belegbuchungen
                    sSql = "BookingID=0 AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=0 AND AccountID=" + oOpenItem.lAccountID.ToString();
                    rsOpenItem = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID", "tdOpenItemsImpAcMain", sSql, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                // When no row matches, creation is delegated entirely to gbAddNewOpenItem, which
                // opens and commits its own transaction.
                if (rsOpenItem.EOF)
                    bAddNew = gbAddNewOpenItem(oClientInfo, oOpenItem);
                else
                {
                    // sCurrUnitOrg is the currency the existing item is kept in. New amounts are
                    // brought into that currency before being stored as Debt/Cred.
                    string sCurrUnitOrg = rsOpenItem.get_Fields("CurrUnit").sValue;
                    string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, oOpenItem.lPeriod);
                    int lOpenItemID = rsOpenItem.get_Fields("OpenItemID").lValue;
                    int lBookingID = rsOpenItem.get_Item("BookingID").lValue;
                    decimal cDebt;
                    decimal cCred;
                    // Amount choice example: if the item is kept in the period's internal currency
                    // and oOpenItem comes in another currency, the second branch stores
                    // cDebtInternal/cCredInternal unchanged. Only when neither currency matches is
                    // gcCurrConvert used, with the item's rate on its booking date.
                    if (sCurrUnitOrg == oOpenItem.sCurrUnit)
                    {
                        cDebt = oOpenItem.cDebt;
                        cCred = oOpenItem.cCred;
                    }
                    else if (sCurrUnitOrg == sCurrUnitInternal)
                    {
                        cDebt = oOpenItem.cDebtInternal;
                        cCred = oOpenItem.cCredInternal;
                    }
                    else
                    {
                        cDebt = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cDebt, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, oOpenItem.dCurrRate, sCurrUnitOrg, 0, true);
                        cCred = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cCred, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, oOpenItem.dCurrRate, sCurrUnitOrg, 0, true);
                    }
                    // This oQP serves both the optional sub INSERT and the final UPDATE of the
                    // main row, which is why the UPDATE reuses parameter names such as Debt and
                    // Cred.
                    QueryParams oQP = new QueryParams("OpenItemID", lOpenItemID);
                    // When both converted amounts are zero, no sub row is written and no
                    // transaction is opened. The sums below are still recalculated and written to
                    // the main row.
                    if (cDebt != 0 || cCred != 0)
                    {
                        // The sub ID is drawn before the transaction begins, the same order as in
                        // gbAddNewOpenItem.
                        int lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsImpAcSub");
                        //Insert Subrecord
                        sSql = "INSERT INTO tdOpenItemsImpAcSub(OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, Debt, Cred, DebtInternal, CredInternal, DebtExternal, CredExternal, CurrUnitExternal)" +
                               "VALUES(@OpenItemSubID,@OpenItemID,@BookingID,@BookingSource,@DocumentNr,@DocumentDate,@BookingDate,@Debt,@Cred,@DebtInternal,@CredInternal,@DebtExternal,@CredExternal,@CurrUnit)";
                        oQP.AddParamString("OpenItemNr", oOpenItem.sOpenItemNr);
                        oQP.AddParamInt("BookingID", oOpenItem.lBookingID);
                        oQP.AddParamInt("BookingSource", oOpenItem.lBookingSource);
                        oQP.AddParamInt("DivisionNr", oOpenItem.lDivisionNr);
                        oQP.AddParamInt("Period", oOpenItem.lPeriod);
                        oQP.AddParamDate("BookingDate", oOpenItem.dtBookingDate);
                        oQP.AddParamDate("DocumentDate", oOpenItem.dtDocumentDate);
                        oQP.AddParamString("DocumentNr", oOpenItem.sDocumentNr);
                        oQP.AddParamString("CurrUnit", oOpenItem.sCurrUnit);
                        // Debt/Cred hold the amounts in the item's stored currency,
                        // DebtExternal/CredExternal the original amounts in oOpenItem.sCurrUnit,
                        // and the Internal columns the internal-currency amounts.
                        oQP.AddParamCurr("Debt", cDebt);
                        oQP.AddParamCurr("DebtInternal", oOpenItem.cDebtInternal);
                        oQP.AddParamCurr("DebtExternal", oOpenItem.cDebt);
                        oQP.AddParamCurr("Cred", cCred);
                        oQP.AddParamCurr("CredInternal", oOpenItem.cCredInternal);
                        oQP.AddParamCurr("CredExternal", oOpenItem.cCred);
                        oQP.AddParamInt("OpenItemSubID", lOpenItemSubID);
                        oQP.AddParamInt("AccountID", oOpenItem.lAccountID);
                        // The transaction opens here, so it covers the sub INSERT and the
                        // following main-row UPDATE. bInTrans records that for the commit and
                        // rollback branches.
                        oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                        bInTrans = true;
                        DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);
                    }
                    //re calc margin and update main record
                    sSql = "SELECT Sum(Debt) AS SumInvoiced, Sum(Cred) AS SumPayed, Sum(DebtInternal) AS SumInvoicedInternal, Sum(CredInternal) AS SumPayedInternal, Count(*) AS CountSub " +
                                 "FROM tdOpenItemsImpAcSub WHERE OpenItemID=" + lOpenItemID.ToString();
                    // The totals include the sub row just inserted, since the query runs on the
                    // same connection after the insert.
                    rsOpenItem = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    //Umrechnungsungenauigkeit wegen kurzer Zeit ignorieren 
                    bComplete = rsOpenItem.get_Fields("SumInvoicedInternal").cValue == rsOpenItem.get_Fields("SumPayedInternal").cValue || rsOpenItem.get_Fields("SumInvoiced").cValue == rsOpenItem.get_Fields("SumPayed").cValue;
                    // The item counts as completed when either the internal sums or the
                    // item-currency sums are equal. Example: invoiced 100.00 and paid 100.00 in
                    // the item currency, but 93.10 against 93.12 internally, still sets Completed.
                    // The flag is written as a literal into the SQL.
                    sSql = "UPDATE tdOpenItemsImpAcMain SET SumDebt=@Debt,SumCred=@Cred,SumDebtInternal=@DebtInternal,SumCredInternal=@CredInternal,Completed=" + DataTypeFunctions.glCInt(bComplete).ToString();
                    // These overwrite the values used by the sub insert, so @Debt, @Cred and their
                    // Internal forms now carry the recalculated totals for the UPDATE.
                    oQP.AddParamCurr("Debt", rsOpenItem.get_Fields("SumInvoiced").cValue);
                    oQP.AddParamCurr("DebtInternal", rsOpenItem.get_Fields("SumInvoicedInternal").cValue);
                    oQP.AddParamCurr("Cred", rsOpenItem.get_Fields("SumPayed").cValue);
                    oQP.AddParamCurr("CredInternal", rsOpenItem.get_Fields("SumPayedInternal").cValue);

                    // With exactly one sub row, the main row's Period and CurrUnit are taken over
                    // from this posting.
                    if (rsOpenItem.get_Fields("CountSub").lValue == 1)
                    {
                        sSql += ",Period=@Period,CurrUnit=@CurrUnit";
                        oQP.AddParamInt("Period", oOpenItem.lPeriod);
                        oQP.AddParamString("CurrUnit", oOpenItem.sCurrUnit);
                    }
                    // A main row stored with BookingID 0 takes this posting's BookingID and
                    // BookingSource, so later lookups by BookingID find it directly.
                    if (lBookingID == 0)
                    {
                        //Belegbuchungen
                        sSql += ",BookingSource=@BookingSource,BookingID=@BookingID";
                        oQP.AddParamInt("BookingID", oOpenItem.lBookingID);
                        oQP.AddParamInt("BookingSource", oOpenItem.lBookingSource);
                    }

                    // The WHERE clause is appended only after the optional SET parts, so it always
                    // ends the statement.
                    sSql += " WHERE OpenItemID=" + lOpenItemID.ToString();
                    DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);

                    // The result is the commit outcome when a transaction was opened, and true
                    // when only the UPDATE ran.
                    if (bInTrans)
                        bAddNew = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                    else
                        bAddNew = true;


                }
                return bAddNew;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent("Error in gbAddEditOpenItem: " + exc.Message);
                if (bInTrans) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw exc;
            }
        }

        /// <summary>
        /// Removes every sub row written by the given booking and source, recalculates each
        /// affected main row and clears its BookingID link. When bDeleteMain is set, it also
        /// deletes main rows left without any sub rows. It returns true when the booking had no sub
        /// rows at all, or when the commit succeeds.
        /// </summary>
        public static bool gbDeleteOpenItem(ClientInfo oClientInfo, int lBookingID, bool bDeleteMain, int lBookingSource)
        {

            Recordset rs, rs2;
            string sSql;
            bool bInTrans = false;
            bool bSubFound;
            string sDelIDs = "";
            bool bRet = false;
            bool bNotFound = false;
            try
            {
                // No DISTINCT is used, so an item holding several sub rows of this booking appears
                // once per row. Its recalculation then repeats and its ID occurs more than once in
                // sDelIDs.
                sSql = "SELECT OpenItemID " +
                        "FROM tdOpenItemsImpAcSub WHERE BookingID=" + lBookingID.ToString() + " AND BookingSource=" + lBookingSource.ToString();
                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                // No matching sub rows means nothing is changed and no transaction is opened.
                if (rs.EOF)
                {
                    // Is not imported in RC so ignore it
                    bNotFound = true;
                }
                else
                {
                    // One transaction covers the delete, all recalculations and the optional
                    // deletion of main rows.
                    oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                    bInTrans = true;
                    // The sub rows are deleted before the loop, so the sums computed below already
                    // exclude them.
                    DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsImpAcSub", "BookingID=" + lBookingID.ToString() + " AND BookingSource=" + lBookingSource.ToString());
                    while (!rs.EOF)
                    {
                        int lOpenItemID = rs.get_Item("OpenItemID").lValue;
                        sSql = "SELECT Sum(Debt) AS SumInvoiced, Sum(Cred) AS SumPayed, Sum(DebtInternal) AS SumInvoicedInternal, Sum(CredInternal) AS SumPayedInternal, OpenItemID " +
                                   "FROM tdOpenItemsImpAcSub WHERE OpenItemID=" + lOpenItemID.ToString() + " GROUP BY OpenItemID";
                        // Because of GROUP BY, an item with no remaining sub rows returns no row
                        // at all, which selects the else branch.
                        rs2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                        if (!rs2.EOF)
                        {
                            // Uses the same completion rule as gbAddEditOpenItem: either the
                            // internal sums or the item-currency sums are equal.
                            bSubFound = rs2.get_Fields("SumInvoicedInternal").cValue == rs2.get_Fields("SumPayedInternal").cValue || rs2.get_Fields("SumInvoiced").cValue == rs2.get_Fields("SumPayed").cValue;
                            sSql = "UPDATE tdOpenItemsImpAcMain SET SumDebt=@Debt,SumCred=@Cred,SumDebtInternal=@DebtInternal,SumCredInternal=@CredInternal,Completed=" + DataTypeFunctions.glCInt(bSubFound).ToString() + " WHERE OpenItemID=@OpenItemID";
                            QueryParams oQP = new QueryParams("OpenItemID", lOpenItemID);
                            oQP.AddParamCurr("Debt", rs2.get_Fields("SumInvoiced").cValue);
                            oQP.AddParamCurr("DebtInternal", rs2.get_Fields("SumInvoicedInternal").cValue);
                            oQP.AddParamCurr("Cred", rs2.get_Fields("SumPayed").cValue);
                            oQP.AddParamCurr("CredInternal", rs2.get_Fields("SumPayedInternal").cValue);
                            DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);
                        }
                        else
                        {
                            // Delete sub records worked and set main to 0
                            sSql = "UPDATE tdOpenItemsImpAcMain SET SumDebt=0,SumCred=0,SumDebtInternal=0,SumCredInternal=0,Completed=-1 WHERE OpenItemID=" + lOpenItemID.ToString();
                            // An item emptied of sub rows gets all four sums set to zero and
                            // Completed set to -1, written as literals.
                            DataMethods2.glDBExecute(oClientInfo, sSql);
                        }

                        //Delete Booking ID only links and keep Open items;
                        DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsImpAcMain", "BookingID=0", "BookingID=" + lBookingID.ToString() + " AND BookingSource=" + lBookingSource.ToString() + " AND OpenItemID=" + lOpenItemID.ToString());

                        // Builds a comma list of item IDs, for example "12,15", for the IN clause
                        // below.
                        if (sDelIDs.bIsNotNullOrEmpty()) sDelIDs += ",";
                        sDelIDs += lOpenItemID.ToString();

                        rs.MoveNext();
                    }
                    // Only listed items that no longer have any sub row are deleted. Items still
                    // holding rows from other bookings remain.
                    if (bDeleteMain && sDelIDs.bIsNotNullOrEmpty())
                        DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsImpAcMain", "OpenItemID IN (" + sDelIDs + ") AND NOT EXISTS(SELECT OpenItemID FROM tdOpenItemsImpAcSub " +
                            " WHERE tdOpenItemsImpAcSub.OpenItemID=tdOpenItemsImpAcMain.OpenItemID)");

                    bRet = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                }
                // bNotFound is true only when no sub rows existed, so the result is true in that
                // case. Otherwise it is the commit result.
                return bNotFound || bRet;
            }
            catch (Exception exc)
            {
                oClientInfo.LogSysEvent("Error in gbDeleteOpenItem: " + exc.Message);
                if (bInTrans) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw exc;
            }
        }

        /// <summary>
        /// Moves the open balance of lSourceID onto lTargetID. It writes a credit sub row on the
        /// source and a matching debit sub row on the target, both with BookingSource 3 and each
        /// pointing to the other item through BookingID. Validation failures add a translated
        /// message to oClientInfo.oErrors and return false without writing anything.
        /// </summary>
        public static bool gbCombineOpenItems(ClientInfo oClientInfo, int lTargetID, int lSourceID)
        {
            Recordset rs1 = DataMethods.grsGetDBRecordset(oClientInfo, "AccountID,CurrUnit,OpenItemNr", "tdOpenItemsImpAcMain", "OpenItemID=" + lTargetID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            Recordset rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "AccountID,CurrUnit,OpenItemNr, SumDebt,SumCred,SumDebtInternal,SumCredInternal,Completed", "tdOpenItemsImpAcMain", "OpenItemID=" + lSourceID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Both items must exist and must share AccountID and CurrUnit. These checks run before
            // any transaction is opened.
            if (rs2.EOF || rs1.EOF)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
                return false;
            }
            else if (rs2.get_Item("AccountID").lValue != rs1.get_Item("AccountID").lValue)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten des gleichen Sachkonten zusammengefasst werden."));
                return false;
            }

            else if (rs2.get_Item("CurrUnit").sValue != rs1.get_Item("CurrUnit").sValue)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten mit der gleichen Währung zusammengefasst werden."));
                return false;
            }
            else
            {
                decimal cDebtOrg = rs2.get_Item("SumDebt").cValue;
                decimal cCredOrg = rs2.get_Item("SumCred").cValue;
                decimal cDebtOrgInternal = rs2.get_Item("SumDebtInternal").cValue;
                decimal cCredOrgInternal = rs2.get_Item("SumCredInternal").cValue;

                // The balance to move is the source's debit minus its credit. Example: SumDebt 500
                // and SumCred 200 give cDiff 300, so the source is credited 300 and reaches
                // 500/500, while the target is debited 300. A negative difference produces
                // negative credit and debit amounts.
                decimal cDiff = cDebtOrg - cCredOrg;
                decimal cDiffInternal = cDebtOrgInternal - cCredOrgInternal;
                int lAccountID = rs2.get_Item("AccountID").lValue;
                string sCurrUnit = rs2.get_Item("CurrUnit").sValue;
                // Both the booking date and the document date of the new rows come from the
                // client's current booking date.
                DateTime dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
                // With the general property set, division 0 is used. Otherwise the client's
                // current division is used.
                bool bAllDivNr = GeneralProperties.gbGetGeneralProperty(oClientInfo, "Accounting_Booking_OpenItems_AllDivisions", false, oClientInfo.oClientProperties.lDivisionNr, 0);
                int lDivNr;
                if (bAllDivNr)  lDivNr = 0; else   lDivNr = oClientInfo.oClientProperties.lDivisionNr;
                // The transaction starts outside the try. Any exception inside rolls it back and
                // is rethrown.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                try
                {

                // The document text names the other item and is cut to 50 characters with Left.
                string sDocNr = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umbuchung nach") + " " + rs1.get_Item("OpenItemNr").sValue;
                sDocNr = StringFunctions.Left(sDocNr, 50);
                int lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsImpAcSub");
                // A single INSERT text serves both rows. DocumentDate and BookingDate share
                // @BookingDate, and DebtExternal/CredExternal reuse @Debt/@Cred, so the external
                // amounts equal the booked ones.
                string  sSql = "INSERT INTO tdOpenItemsImpAcSub(OpenItemSubID,OpenItemID,BookingID,BookingSource,DocumentNr,DocumentDate,BookingDate,Debt,Cred,DebtInternal,CredInternal,DebtExternal,CredExternal,CurrUnitExternal)" +
                         "VALUES(@OpenItemSubID,@OpenItemID,@BookingID,@BookingSource,@DocumentNr,@BookingDate,@BookingDate,@Debt,@Cred,@DebtInternal,@CredInternal,@Debt,@Cred,@CurrUnit)";

                QueryParams oQP = new QueryParams();
                oQP.AddParamInt("OpenItemSubID", lOpenItemSubID);
                // On the source row, OpenItemID is the source and BookingID holds the target's
                // OpenItemID. gbDeleteCombine relies on this cross reference to find the
                // counterpart.
                oQP.AddParamInt("OpenItemID", lSourceID);
                oQP.AddParamInt("BookingID", lTargetID);
                oQP.AddParamInt("BookingSource", 3);
                oQP.AddParamDate("BookingDate", dtBookingDate);
                oQP.AddParamInt("DivisionNr", lDivNr);
                oQP.AddParamInt("Period", oClientInfo.oClientProperties.lCurrentPeriod);
                oQP.AddParamString("DocumentNr", sDocNr);
                oQP.AddParamString("CurrUnit", sCurrUnit);
                oQP.AddParamCurr("Debt", 0);
                oQP.AddParamCurr("DebtInternal", 0);
                oQP.AddParamCurr("Cred", cDiff);
                oQP.AddParamCurr("CredInternal", cDiffInternal);
                oQP.AddParamInt("AccountID", lAccountID);
                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);

                sDocNr = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umbuchung von") + " " + rs2.get_Item("OpenItemNr").sValue;
                sDocNr = StringFunctions.Left(sDocNr, 50);
                int lOpenItemSubID2 = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsImpAcSub");
                // The second row reuses oQP, swaps OpenItemID and BookingID, and moves the amount
                // from credit to debit, so it mirrors the first row exactly.
                oQP.AddParamInt("OpenItemSubID", lOpenItemSubID2);
                oQP.AddParamInt("OpenItemID", lTargetID);
                oQP.AddParamInt("BookingID", lSourceID);
                oQP.AddParamString("DocumentNr", sDocNr);
                oQP.AddParamCurr("Cred", 0);
                oQP.AddParamCurr("CredInternal", 0);
                oQP.AddParamCurr("Debt", cDiff);
                oQP.AddParamCurr("DebtInternal", cDiffInternal);
                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);

                oQP = new QueryParams();
                oQP.AddParamInt("OpenItemID", lSourceID);
                // An aggregate without GROUP BY returns one row even when it finds nothing, so the
                // EOF branch is a guard that rolls back and reports an error.
                sSql = "SELECT Sum(Cred) AS SumCred,SUM(Debt) AS SumDebt,Sum(CredInternal) AS SumCredInternal,SUM(DebtInternal) AS SumDebtInternal FROM tdOpenItemsImpAcSub WHERE OpenItemID=@OpenItemID";
                Recordset rs = DataMethods.grsGetDBRecordsetDirectPQ(oClientInfo, sSql, oQP);
                if (rs.EOF)
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
                    return false;
                }
                else
                {
                    // Completed compares only the item-currency sums here, unlike the either-or
                    // rule in gbAddEditOpenItem.
                    int lCompleted = DataTypeFunctions.glCInt(rs.get_Item("SumDebt").cValue == rs.get_Item("SumCred").cValue);
                    oQP.AddParamInt("Completed", lCompleted);
                    oQP.AddParamCurr("Cred", rs.get_Item("SumCred").cValue);
                    oQP.AddParamCurr("CredInternal", rs.get_Item("SumCredInternal").cValue);

                    // Only the credit sums of the source are rewritten, because only its credit
                    // side received a new row.
                    sSql = "UPDATE tdOpenItemsImpAcMain SET SumCred=@Cred,SumCredInternal=@CredInternal,Completed=@Completed WHERE OpenItemID=@OpenItemID";
                    DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);

                    sSql = "SELECT Sum(Cred) AS SumCred,SUM(Debt) AS SumDebt,Sum(CredInternal) AS SumCredInternal,SUM(DebtInternal) AS SumDebtInternal FROM tdOpenItemsImpAcSub WHERE OpenItemID=@OpenItemID";
                    oQP = new QueryParams();
                    // A fresh QueryParams keeps the source's values out of the target's UPDATE.
                    oQP.AddParamInt("OpenItemID", lTargetID);
                    rs = DataMethods.grsGetDBRecordsetDirectPQ(oClientInfo, sSql, oQP);
                    if (rs.EOF)
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
                        return false;
                    }
                    else
                    {
                        lCompleted = DataTypeFunctions.glCInt(rs.get_Item("SumDebt").cValue == rs.get_Item("SumCred").cValue);
                        oQP.AddParamInt("Completed", lCompleted);
                        oQP.AddParamCurr("Debt", rs.get_Item("SumDebt").cValue);
                        oQP.AddParamCurr("DebtInternal", rs.get_Item("SumDebtInternal").cValue);

                        // On the target, only the debit sums and Completed are rewritten, matching
                        // the debit row added to it.
                        sSql = "UPDATE tdOpenItemsImpAcMain SET SumDebt=@Debt,SumDebtInternal=@DebtInternal,Completed=@Completed WHERE OpenItemID=@OpenItemID";
                        DataMethods2.glDBExecutePQ(oClientInfo, sSql, oQP);
                        // The method's result is the commit outcome.
                        return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

                    }
                }
                }
                catch
                {
                    // Any exception after the transaction started is rolled back here and rethrown
                    // unchanged.
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    throw;
                }
            }
        }

      

        /// <summary>
        /// Reverses a combine posting. Given either sub row of a pair made by gbCombineOpenItems,
        /// it finds the mirrored row, deletes both, and recalculates both items' sums and Completed
        /// flags in one transaction. Failures add a translated message to oClientInfo.oErrors and
        /// return false.
        /// </summary>
        public static bool gbDeleteCombine(ClientInfo oClientInfo, int lOpenItemSubID)
        {
            // ID 0 is rejected before any database access.
            if (lOpenItemSubID == 0)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der zu löschenden Buchung."));
                return false;
            }
            else
            {
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,BookingID,BookingSource,BookingDate,CredExternal,DebtExternal", "tdOpenItemsImpAcSub", "OpenItemSubID=" + lOpenItemSubID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (rs.EOF)
                {
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der zu löschenden Buchung."));
                    return false;
                }
                else if (rs.get_Item("BookingSource").lValue != 3)
                {
                    // Only sub rows with BookingSource 3, the value gbCombineOpenItems writes, can
                    // be reversed here.
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Diese Buchung wurde nicht durch eine Op-Verrechnung erstellt."));
                    return false;
                }
            

                    else
                    {
                        int lOpenItemID = rs.get_Item("OpenItemID").lValue;
                        int lBookingID = rs.get_Item("BookingID").lValue;

                        // The counterpart has OpenItemID and BookingID swapped, the same booking
                        // date, and swapped external amounts. Example: a row on item 10 with
                        // BookingID 20, DebtExternal 0 and CredExternal 300 matches the row on
                        // item 20 with BookingID 10, CredExternal 0 and DebtExternal 300. The
                        // match is symmetric, so either row of the pair can be passed in.
                        int lOpenItemSubIDSec = DataMethods.glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsImpAcSub",   "OpenItemID=" + lBookingID.ToString() + " AND BookingSource=3 AND BookingID=" + lOpenItemID.ToString() + " AND BookingDate=" + rs.get_Item("BookingDate").dtValue.gs2Sql() +
                        " AND CredExternal=" + rs.get_Item("DebtExternal").cValue.gs2Sql() + " AND DebtExternal=" + rs.get_Item("CredExternal").cValue.gs2Sql(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);


                        // A result of 0 is treated as no counterpart found, and nothing is
                        // deleted.
                        if (lOpenItemSubIDSec == 0)
                        {
                            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Gegenbuchung."));
                            return false;
                        }
                        else
                        {

                            // The transaction starts outside the try. Any exception inside rolls
                            // it back and is rethrown.
                            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                            try
                            {

                            // Both rows are deleted before the sums are recalculated, so the new
                            // totals exclude the reversed amounts.
                            DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsImpAcSub", "OpenItemSubID=" + lOpenItemSubID.ToString());
                            DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsImpAcSub", "OpenItemSubID=" + lOpenItemSubIDSec.ToString());

                            // lOpenItemID is the item of the row passed in, whichever side of the
                            // pair that was.
                            string sSql = "SELECT Sum(Debt) AS SumDebt,Sum(DebtInternal) AS SumDebtInternal,SUM(CredInternal) AS SumCredInternal, SUM(Cred) AS SumCred FROM " +
                            "tdOpenItemsImpAcSub WHERE OpenItemID=" + lOpenItemID.ToString();
                            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                            if (rs.EOF)
                            {
                                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
                                return false;
                            }
                            else
                            {
                                // Completed is set when the item-currency debit and credit are
                                // equal. All four sums are written into the SQL as literals
                                // through DataTypeFunctions.Str.
                                bool bComplete = rs.get_Item("SumDebt").cValue == rs.get_Item("SumCred").cValue;
                                sSql = "UPDATE tdOpenItemsImpAcMain SET SumDebt=" + DataTypeFunctions.Str(rs.get_Fields("SumDebt").cValue) +
                                ",SumDebtInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumDebtInternal").cValue) +
                                ",SumCred=" + DataTypeFunctions.Str(rs.get_Fields("SumCred").cValue) +
                                ",SumCredInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCredInternal").cValue) +
                                ",Completed=" + DataTypeFunctions.glCInt(bComplete).ToString() + " WHERE OpenItemID=" + lOpenItemID.ToString();
                                DataMethods2.glDBExecute(oClientInfo, sSql);

                                // lBookingID holds the other item of the pair, so the same
                                // recalculation is repeated for it.
                                sSql = "SELECT Sum(Debt) AS SumDebt,Sum(DebtInternal) AS SumDebtInternal,SUM(CredInternal) AS SumCredInternal, SUM(Cred) AS SumCred FROM " +
                                "tdOpenItemsImpAcSub WHERE OpenItemID=" + lBookingID.ToString();
                                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                                if (rs.EOF)
                                {
                                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
                                    return false;
                                }
                                else
                                {
                                    bComplete = rs.get_Item("SumDebt").cValue == rs.get_Item("SumCred").cValue;
                                    sSql = "UPDATE tdOpenItemsImpAcMain SET SumCred=" + DataTypeFunctions.Str(rs.get_Fields("SumCred").cValue) +
                                    ",SumCredInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumCredInternal").cValue) +
                                    ",SumDebt=" + DataTypeFunctions.Str(rs.get_Fields("SumDebt").cValue) +
                                    ",SumDebtInternal=" + DataTypeFunctions.Str(rs.get_Fields("SumDebtInternal").cValue) +
                                    ",Completed=" + DataTypeFunctions.glCInt(bComplete).ToString() + " WHERE OpenItemID=" + lBookingID.ToString();
                                    DataMethods2.glDBExecute(oClientInfo, sSql);

                                    // Commits after both items are updated. The method then
                                    // returns true.
                                    oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                                    return true;                                  
                                }
                            }
                            }
                            catch
                            {
                                // Rolls back the deletes and updates, then rethrows unchanged.
                                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                                throw;
                            }
                        }
                    }
                
            }
        }

    }
}
