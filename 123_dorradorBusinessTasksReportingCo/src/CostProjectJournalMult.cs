/*
 * Builds a project cost journal report over the cost accounting journal and supplies the report
 * framework with a caption, column header, paged body rows, per-group titles and footers, a grand
 * total footer and a page count. Every method reads its options from the XML string sParams:
 * cboView "Compact" gives per-account sums, any other value gives one row per journal entry,
 * chkCurr adds foreign-currency columns and chkSubProjectGroups groups subprojects under the main
 * project number before the first dot. msGetSQL assembles body and count queries from the column,
 * table, clause, grouping and order builders, while both footers reuse the same table and clause
 * with their own SUM selects. goGetRptHeader clears a per-user client value that
 * gsGetRptInfoString then uses to emit a group title only when the project changes, so the header
 * has to be requested before any group title.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.CostAccounting
{
    /// <summary>
    /// Holds no instance fields; each call rebuilds its state from sParams, the database, the
    /// per-user client value and the session cache.
    /// </summary>
    public class CostProjectJournalMult : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Picks the account type of the other side of a journal row. The effective contra account
        /// is j.ContraAccountID, or the split's s.AccountID when that is 0; if the cost row's
        /// impersonal account differs from it, the contra type is used, otherwise the journal's own
        /// type. Example: ImpersonalAccountID 4000, ContraAccountID 0, s.AccountID 1200 gives
        /// 4000&lt;&gt;1200, so ContraAccountType. The result is compared with 1, 2 and 3 to choose
        /// the impersonal account, customer or supplier join.
        /// </summary>
        private const string sCaseAccountType = "(CASE WHEN jc.ImpersonalAccountID<>(CASE WHEN j.ContraAccountID=0 THEN s.AccountID ELSE j.ContraAccountID END) THEN j.ContraAccountType ELSE j.AccountType END)";
        /// <summary>
        /// Uses the same test as sCaseAccountType and returns the matching ID: the effective contra
        /// account when it differs from the cost row's account, else the journal's own account,
        /// with j.AccountID 0 falling back to s.AccountID. Both constants are used together in join
        /// conditions and must keep the same branches, or the type and the ID would describe
        /// different accounts. They refer to alias s, which only the detail table in msGetSqlTable
        /// joins.
        /// </summary>
        private const string sCaseAccountID = "(CASE WHEN jc.ImpersonalAccountID<>(CASE WHEN j.ContraAccountID=0 THEN s.AccountID ELSE j.ContraAccountID END) THEN (CASE WHEN j.ContraAccountID=0 THEN s.AccountID ELSE j.ContraAccountID END) ELSE (CASE WHEN j.AccountID=0 THEN s.AccountID ELSE j.AccountID END) END)";

        /// <summary>
        /// Resolves the project number range to project IDs and builds a translated caption from
        /// the two project descriptions. An empty bound is replaced by the smallest or largest
        /// ProjectNumber in tdProjects, so the caption names concrete projects even when the user
        /// left the range open.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            int lFrom, lTo;
            string sReport = XmlFunctions.gsGetXMLText(sParams, "REPORT");
            string sProjectFrom = XmlFunctions.gsGetXMLText(sParams, "txtProjectFromExt");
            string sProjectTo = XmlFunctions.gsGetXMLText(sParams, "txtProjectToExt");

            // gsStr2Sql wraps the user-entered project number before it goes into the lookup
            // condition.
            if (sProjectFrom.Length > 0)
                lFrom = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects", "ProjectNumber=" + DataTools.gsStr2Sql(sProjectFrom));
            else
                lFrom = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects", "ProjectNumber=(SELECT MIN(ProjectNumber) FROM tdProjects)");

            if (sProjectTo.Length > 0)
                lTo = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects", "ProjectNumber=" + DataTools.gsStr2Sql(sProjectTo));
            else
                lTo = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects", "ProjectNumber=(SELECT Max (ProjectNumber) FROM tdProjects)");

            // The same entity type is used for both bounds; the whole German caption, descriptions
            // included, is passed through gsTranslate as one string.
            string sEntityType = "Projects";
            string sRptCaption = Dictionary.gsTranslate(oClientInfo, "Projektkostenjournal  von " + Entities.gsGetEntityDesc(oClientInfo, sEntityType, lFrom) + " bis  " + Entities.gsGetEntityDesc(oClientInfo, sEntityType, lTo));

            return sRptCaption;
        }

        /// <summary>
        /// Only answers the group title request and returns an empty string for every other info
        /// kind. The group value is "ProjectNumber_AccountNumber" in the detail view and just the
        /// project number in the compact view, so its text before the first underscore is the
        /// project. The title is built only when that project differs from the one stored for this
        /// user. Example: groups "P100_4000", "P100_4010", "P200_4000" produce a title for the
        /// first and third only.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfoString = "";

            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lFrom;
                int lTo;
                // Takes everything before the first underscore of rptGroupValue as the project
                // number and looks up its ID.
                string sValue = XmlFunctions.gsGetXMLText(sParams, "rptGroupValue").Split(Convert.ToChar("_"))[0];
                int lProjectID = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects",
                                                          "ProjectNumber=" + DataTools.gsStr2Sql(sValue));

                // The stored value is keyed by the current user, so runs by different users keep
                // separate "last project" markers.
                string sProjectID = ClientValues.gsGetClientValue(oClientInfo,
                                                                  "rptCostJournal_ProjectID_" +
                                                                  oClientInfo.oClientProperties.sCurrentUser);
                bool bSetInfoString = false;

                // After goGetRptHeader has reset the stored value to an empty string, the first
                // group of a run differs from it and gets a title; the new project is stored
                // before building the text so later groups of the same project are skipped.
                if (sProjectID != sValue)
                {
                    ClientValues.gbSetClientValue(oClientInfo,
                                                  "rptCostJournal_ProjectID_" +
                                                  oClientInfo.oClientProperties.sCurrentUser, sValue);
                    bSetInfoString = true;
                }

                if (bSetInfoString)
                {
                    // The range bounds are resolved the same way as in gsGetRptCaption, with MIN
                    // or MAX of ProjectNumber when empty.
                    string sProjectFrom = XmlFunctions.gsGetXMLText(sParams, "txtProjectFromExt");
                    if (sProjectFrom.Length > 0)
                        lFrom = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects",
                                                         "ProjectNumber=" + DataTools.gsStr2Sql(sProjectFrom));
                    else
                        lFrom = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects",
                                                         "ProjectNumber= (SELECT MIN(ProjectNumber) FROM tdProjects)");

                    string sProjectTo = XmlFunctions.gsGetXMLText(sParams, "txtProjectToExt");
                    if (sProjectTo.Length > 0)
                        lTo = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects",
                                                       "ProjectNumber=" + DataTools.gsStr2Sql(sProjectTo));
                    else
                        lTo = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdProjects",
                                                       "ProjectNumber= (SELECT MAX(ProjectNumber) FROM tdProjects)");

                    // When the lower bound resolves to 0, the title becomes a translated request
                    // for a valid project instead of a project label.
                    if (lFrom == 0)
                        return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein gültiges Projekt an.");

                    // The project label is added only when the group's project number resolved to
                    // a positive ID; the text starts with a space.
                    if (lProjectID > 0)
                        sInfoString = sInfoString + " " + Dictionary.gsTranslate(oClientInfo, "Projekt:") + " " + Entities.gsGetEntityDesc(oClientInfo, "Projects", lProjectID);

                    // The checked state of chkNewPage is compared with the string "-1"; when it
                    // matches, the marker "$PageBreak$" is put in front of the title text.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkNewPage") == "-1")
                        sInfoString = "$PageBreak$" + sInfoString;
                }
            }

            return sInfoString;
        }

        /// <summary>
        /// Defines the visible columns: 5 in the compact view, 14 in the detail view and 4 more for
        /// foreign currency. Both footer methods add exactly as many items per view, so a column
        /// added here needs a matching footer item. The detail order follows the order of the
        /// columns from msGetSqlColumns when rptGroupValue, the Entity columns and HiddenTaxValue
        /// are left aside.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            string sReport = XmlFunctions.gsGetXMLText(sParams, "REPORT");
            // Any non-empty chkCurr value counts as checked here, unlike chkNewPage, which must
            // equal "-1".
            bool bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            wfIRptInterface.clsRptHeader oReportHeader = new wfIRptInterface.clsRptHeader();
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");

            if (sView == "Compact")
            {
                oReportHeader.gAddItem("80", "Konto", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("60", "Soll", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Haben", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Differenz", wfEnumAligns.alRight, "", 0);

                // The view suffix and later the currency suffix are appended to the REPORT value,
                // e.g. a REPORT of "X" with the detail view and currency becomes "XDetailCurr",
                // and this name is stored in the session cache below.
                sReport += "Compact";
            }
            else
            {
                oReportHeader.gAddItem("70", "Buchungsdatum", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("60", "Belegnr.", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("60", "Belegnr. 2", wfEnumAligns.alLeft);
                // Booking number, contra account, contra description and gross amount are flagged
                // coOptional; the money columns pass 0 as options.
                oReportHeader.gAddItem("90", "Buchungsnr.", wfEnumAligns.alLeft, "", wfEnumColOptions.coOptional);
                oReportHeader.gAddItem("70", "Belegdatum", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("150", "Buchungstext", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("80", "Konto", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.alLeft);
                oReportHeader.gAddItem("80", "Gegenkonto", wfEnumAligns.alLeft, "", wfEnumColOptions.coOptional);
                oReportHeader.gAddItem("*", "Bezeichnung Gegenkonto", wfEnumAligns.alLeft, "", wfEnumColOptions.coOptional);
                oReportHeader.gAddItem("60", "Soll", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Haben", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Differenz", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Brutto", wfEnumAligns.alRight, "", wfEnumColOptions.coOptional);

                sReport += "Detail";
            }

            if (bCurr)
            {
                oReportHeader.gAddItem("30", "Wkz", wfEnumAligns.alRight);
                oReportHeader.gAddItem("60", "Soll", wfEnumAligns.alRight, "", 0);
                oReportHeader.gAddItem("60", "Haben", wfEnumAligns.alRight, "", 0);
                // coOptional | 0 is the same value as coOptional.
                oReportHeader.gAddItem("60", "Differenz", wfEnumAligns.alRight, "", wfEnumColOptions.coOptional | 0);

                sReport += "Curr";
            }

            // Translation runs after every column, the currency ones included, has been added.
            oReportHeader.gbTranslateDescriptions(oClientInfo);

            // Stores the composed settings name under Reporting/Settings/Name in the session
            // cache.
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", sReport);

            // Clears the per-user last project so the first group title of this run is always
            // shown by gsGetRptInfoString.
            ClientValues.gbSetClientValue(oClientInfo, "rptCostJournal_ProjectID_" + oClientInfo.oClientProperties.sCurrentUser, "");

            return oReportHeader;
        }

        /// <summary>
        /// Fetches one page of rows using the ordered query, since paging needs a stable row order.
        /// In the detail view each row's SumWithTax placeholder is filled: debit plus
        /// HiddenTaxValue when the debit is non-zero, otherwise credit plus tax, e.g. debit 100 and
        /// tax 19 give 119. A row with both amounts zero keeps the 0.00 from the SQL. The compact
        /// view has no tax column and is returned unchanged.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");
            // Page size comes from the reporting page size setting, the same one glGetRptPageCount
            // divides by, so page numbers agree between the two methods.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            Recordset rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, msGetSQL(oClientInfo, sParams, true));

            if (sView != "Compact")
            {
                while (!rs.EOF)
                {
                    if (rs["DebitAmountInternal"].cValue != 0)
                        rs["SumWithTax"].Value = rs["DebitAmountInternal"].cValue + rs["HiddenTaxValue"].cValue;
                    else if (rs["CreditAmountInternal"].cValue != 0)
                        rs["SumWithTax"].Value = rs["CreditAmountInternal"].cValue + rs["HiddenTaxValue"].cValue;

                    rs.MoveNext();
                }
            }
            return rs;
        }

        /// <summary>
        /// Builds the grand total row. sRepeatParam drives the call cycle: when it comes in empty,
        /// the footer is built, sRepeatParam is set to "1" and the footer is returned; when it
        /// comes in set, it is reset to empty and null is returned. Totals are summed in code from
        /// a grouped SUM query that uses the same tables and filters as the body.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            bool bCurr;
            bool bShowSum = false;
            string sSumUnit = "";
            string sCurrunitInt;
            decimal curSumDebit = 0;
            decimal curSumCredit = 0;
            decimal curSumDebitInternal = 0;
            decimal curSumCreditInternal = 0;
            decimal curSumBookingWithTax = 0;
            string sTable;
            string sClause;
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");
            string sProjectFrom = XmlFunctions.gsGetXMLText(sParams, "txtProjectFromExt");
            string sProjectTo = XmlFunctions.gsGetXMLText(sParams, "txtProjectToExt");
            // The label reads " Projekt: from - to" and is blanked only when both bounds are
            // empty; with only "P100" entered it becomes " Projekt: P100 - ".
            string sSumText = " Projekt: ";
            sSumText = sSumText + sProjectFrom;
            sSumText = sSumText + " - ";
            sSumText = sSumText + sProjectTo;
            if (sProjectFrom.Length == 0 && sProjectTo.Length == 0)
                sSumText = "";

            bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            string sSumSelectInternal;
            string sSumSelect;
            string sQueryAdd = "";

            //internal currency amounts pro split
            sSumSelectInternal = "SUM(jc.DebitAmountInternal) AS SumDebitInternal,SUM(jc.CreditAmountInternal) AS SumCreditInternal,'' AS SumSaldoInternal";

            if (sView != "Compact")
            {
                // Only the detail view adds TaxValue, because only its table joins bp. It takes
                // the smallest split tax for the same booking position and account, or, when no
                // split matches, the summed tax of bp, which is joined only for TaxKey<>-1. It can
                // refer to j.SessionPosID and i.AccountID because the detail query is grouped by
                // those two columns.
                sSumSelectInternal = sSumSelectInternal + ",ISNULL((SELECT MIN(TaxAmountInternal) FROM tdBookingSessionPosSplit bps " +
                        "WHERE j.SessionPosID=bps.SessionPosID AND bps.AccountID=i.AccountID" +
                        ")," +
                        "SUM(bp.TaxAmount" + "Internal" + ")) AS TaxValue";
            }

            if (bCurr)
                sSumSelectInternal = sSumSelectInternal + ",SUM(jc.DebitAmount) AS SumDebit,SUM(jc.CreditAmount) AS SumCredit,'' AS SumSaldo";

            sTable = msGetSqlTable(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);

            // In the detail view sQueryAdd groups the query by booking position and account, so
            // each row carries one TaxValue; the compact view gets a single total row.
            sSumSelect = sSumSelectInternal;
            if (sView != "Compact")
                sQueryAdd = "j.SessionPosID, i.AccountID";

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sSumSelect, sTable, sClause, sQueryAdd);
            // Adds up internal debit and credit over all returned rows. For the gross total each
            // row adds its debit plus tax when the debit is non-zero, else its credit plus tax:
            // rows (200, 0, tax 38) and (0, 50, tax 9.5) add 238 and 59.5.
            while (!rs.EOF)
            {
                curSumDebitInternal = curSumDebitInternal + rs["SumDebitInternal"].cValue;
                curSumCreditInternal = curSumCreditInternal + rs["SumCreditInternal"].cValue;

                if (sView != "Compact")
                {

                    if (rs["SumDebitInternal"].cValue != 0)
                        curSumBookingWithTax = curSumBookingWithTax + (rs["SumDebitInternal"].cValue + rs["TaxValue"].cValue);
                    else if (rs["SumCreditInternal"].cValue != 0)
                        curSumBookingWithTax = curSumBookingWithTax + (rs["SumCreditInternal"].cValue + rs["TaxValue"].cValue);
                }
                if (bCurr)
                {
                    curSumDebit = curSumDebit + rs["SumDebit"].cValue;
                    curSumCredit = curSumCredit + rs["SumCredit"].cValue;
                }
                rs.MoveNext();
            }

            // A second query groups by jc.CurrUnit; only when exactly one currency unit occurs are
            // the foreign totals shown with it, since sums across several units cannot be labelled
            // with one unit. With none or several, blank cells are written.
            if (bCurr)
            {
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "jc.CurrUnit", sTable, sClause, "jc.CurrUnit");
                if (rs.RecordCount == 1)
                {
                    sSumUnit = rs[0].sValue;
                    bShowSum = true;
                }
            }

            // Internal amounts are formatted with the internal currency unit of the user's current
            // period.
            sCurrunitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            // Only the first call of a cycle builds the footer; see the sRepeatParam rule above.
            if (sRepeatParam.bIsNullOrEmpty())
            {
                wfIRptInterface.clsRptFooter oReportFooter = new wfIRptInterface.clsRptFooter();

                if (sView != "Compact")
                {
                    // Six blank cells in the detail view plus the "<br>" cell fill the first seven
                    // columns, putting the total label under the account description (column 8);
                    // in the compact view the "<br>" fills the account column and the label sits
                    // under the description.
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                }

                oReportFooter.gAddItem("<br>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">Summe Total" + sSumText + "</div>", wfEnumAligns.alRight);

                if (sView != "Compact")
                {
                    // These two cells cover the contra account number and description columns so
                    // the amounts line up under debit, credit, difference and gross.
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("<div>&nbsp;</div>", wfEnumAligns.alRight);
                }

                oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                // The difference is debit minus credit, e.g. 500 and 320 give 180.
                oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternal - curSumCreditInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                if (sView != "Compact")
                    oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumBookingWithTax, sCurrunitInt) + "</div>", wfEnumAligns.alRight);


                if (bCurr)
                {
                    if (bShowSum)
                    {
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + sSumUnit + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit - curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                    }
                    else
                    {
                        // Four blank cells keep the currency columns aligned when no single
                        // currency unit exists.
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div>&nbsp;</div><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                    }
                }

                sRepeatParam = "1";
                return oReportFooter;
            }
            sRepeatParam = "";
            return null;
        }

        /// <summary>
        /// Counts the rows of the query without ORDER BY, wrapped as a derived table named list,
        /// since sorting does not change the count. Pages are a ceiling division: 101 rows with
        /// page size 50 give (100/50)+1 = 3, 100 rows give 2, and 0 rows give 0 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecords = DataMethods.glGetDBCount(oClientInfo, "(" + msGetSQL(oClientInfo, sParams, false) + ") as list");

            if (lRecords > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lRecords - 1) / lPageSize) + 1;
            }
            return 0;
        }

        /// <summary>
        /// Assembles SELECT, FROM, WHERE, GROUP BY and ORDER BY in that order, skipping any empty
        /// part. Only the compact view returns a GROUP BY; ordering is added only when bWithOrder
        /// is set.
        /// </summary>
        private string msGetSQL(ClientInfo oClientInfo, string sParams, bool bWithOrder)
        {
            // BUILD SQL 
            string sSQL = "SELECT " + msGetSqlColumns(oClientInfo, sParams) + " FROM " + msGetSqlTable(oClientInfo, sParams);
            // add clause
            string sClause = msGetSqlClause(oClientInfo, sParams);
            if (sClause.Length > 0)
                sSQL += " WHERE " + sClause;

            string sGroup = msGetSqlGroupBy(oClientInfo, sParams);
            if (sGroup.Length > 0)
                sSQL += " GROUP BY " + sGroup;

            if (bWithOrder)
            {
                // add order by
                string sOrder = msGetSqlOrder(oClientInfo, sParams);
                if (sOrder.Length > 0)
                    sSQL += " ORDER BY " + sOrder;
            }

            return sSQL;
        }

        /// <summary>
        /// Chooses the select list per view. Compact sums internal, and optionally foreign, amounts
        /// per account and project, grouped by msGetSqlGroupBy. The detail view returns one row per
        /// cost journal row, with booking data, contra account, amounts and the hidden tax used for
        /// the gross column. rptGroupValue is the key the framework hands to the group title and
        /// group footer methods.
        /// </summary>
        private string msGetSqlColumns(ClientInfo oClientInfo, string sParams)
        {
            bool bShowSubGroups = XmlFunctions.gsGetXMLText(sParams, "chkSubProjectGroups").gbCBool();
            bool bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            string sSQL = "";
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");

            if (sView == "Compact")
            {
                // With subgroups the compact group value is the main project from pmain, so
                // subprojects such as "P100.2" are summed under "P100".
                if (bShowSubGroups)
                    sSQL = " pmain.ProjectNumber  AS rptGroupValue, ";
                else
                    sSQL = " p.ProjectNumber AS rptGroupValue, ";

                sSQL += "i.AccountID AS EntityImpersonalAccounts,i.AccountNumber , i.AccountDesc, " +
                    "SUM(jc.DebitAmountInternal) AS SumDebitAmountInternal,SUM(jc.CreditAmountInternal) AS SumCreditAmountInternal,'' AS SumSaldoInternal";

                if (bCurr)
                    sSQL = sSQL + ",jc.CurrUnit, SUM(jc.DebitAmount) as SumDebitAmount, SUM(jc.CreditAmount) as SumCreditAmount,'' AS SumSaldo";

            }
            else
            {
                // Detail group value is project plus "_" plus account number. With subgroups the
                // project part is cut before the first dot: for "P100.2" CHARINDEX is 5 and
                // SUBSTRING from position 0 with length 5 returns "P100", so the key becomes
                // "P100_4000"; a number without a dot is kept whole.
                if (bShowSubGroups)
                    sSQL = "CASE WHEN CHARINDEX(\'.\', p.ProjectNumber)=0 THEN p.ProjectNumber ELSE " +
                            "(SELECT ProjectNumber FROM tdProjects WHERE ProjectNumber=" +
                            "SUBSTRING(p.ProjectNumber,0,CHARINDEX(\'.\',p.ProjectNumber))) END + '_' + i.AccountNumber AS rptGroupValue, ";
                else
                    sSQL = " p.ProjectNumber + '_' + i.AccountNumber AS rptGroupValue, ";

                // The booking text joins the position text with the split text, using an empty
                // string when the split has none.
                sSQL += " j.BookingDate, j.DocumentNumber, j.DocumentNumber2, j.SessionPosID as BookingNumber, j.DocumentDate, " +
                        " j.SessionPosID AS EntityBookingSessionPos,sp.BookingText + ' ' + ISNULL(s.SplitBookingText,'') AS BookingText, " +
                        " i.AccountID AS EntityImpersonalAccounts, i.AccountNumber, " +
                        " i.AccountDesc, " +
                        " (CASE " + sCaseAccountType + " WHEN 1 THEN i2.AccountNumber " +
                        " WHEN 2 THEN c.CustomerNumber " +
                        " WHEN 3 THEN s2.SupplierNumber " +
                        " END) AS ContraAccountNumber , " +
                        " CASE " + sCaseAccountType + " WHEN 1 THEN i2.AccountDesc " +
                        " WHEN 2 THEN a1.Matchcode " +
                        " WHEN 3 THEN a2.Matchcode " +
                        " END AS ContraAccountDesc, " +
                        " jc.DebitAmountInternal, jc.CreditAmountInternal,'' as saldointernal ";

                // HiddenTaxValue is the smallest split tax for the same booking position and
                // account whose booking amount minus tax times (BookingSplitNet+1) equals the
                // row's debit, or its credit when the debit is NULL; otherwise bp's tax is used.
                // Example: BookingSplitNet 0, split amount 119, tax 19 gives 119-19 = 100,
                // matching a debit of 100. SumWithTax starts at 0.00 and is filled in
                // grsGetRptBody.
                sSQL = sSQL +
                    " ,ISNULL((SELECT MIN(TaxAmountInternal) FROM tdBookingSessionPosSplit bps " +
                    " WHERE j.SessionPosID=bps.SessionPosID " +
                    "   AND bps.AccountID=i.AccountID" +
                    "   AND (bps.BookingAmountInternal-(bps.TaxAmountInternal*(bp2.BookingSplitNet+1)))=ISNULL(j.DebitAmountInternal,j.CreditAmountInternal)" +
                    ") , bp.TaxAmountInternal) AS HiddenTaxValue, 0.00 AS SumWithTax";

                // Foreign-currency unit and amounts per row, plus an empty saldo column like the
                // internal one.
                if (bCurr)
                    sSQL = sSQL + ",jc.CurrUnit, jc.DebitAmount,jc.CreditAmount,'' as saldo";
            }
            return sSQL;
        }

        /// <summary>
        /// Every table is LEFT JOINed to tdBookingJournalCostAcc, so cost rows stay in the result
        /// even when a related row is missing. The compact view joins only what its sums and
        /// filters need; the detail view also joins splits, booking positions, contra accounts,
        /// customers, suppliers and addresses. The footers reuse this text, so conditions they add
        /// on p, pMain or i must refer to aliases joined here.
        /// </summary>
        private string msGetSqlTable(ClientInfo oClientInfo, string sParams)
        {
            string sSQL = "";
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");
            if (sView == "Compact")
            {
                sSQL = " tdBookingJournalCostAcc jc " +
                " LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID" +
                " LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID " +
                " LEFT JOIN tdProjects p on jc.ProjectID=p.ProjectID " +
                " LEFT JOIN tdProjects pMain ON pMain.ProjectNumber = " +
                " CASE WHEN CHARINDEX('.',p.ProjectNumber)=0 THEN p.ProjectNumber ELSE SUBSTRING(p.ProjectNumber,0,CHARINDEX('.',p.ProjectNumber)) " +
                " END";
            }
            else
            {
                sSQL = "tdBookingJournalCostAcc jc " +
                " LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID" +
                " LEFT JOIN tdBookingSessionPosSplit s ON jc.SessionPosSplitID=s.SplitPosID" +
                " LEFT JOIN tdBookingSessionPos sp ON jc.SessionPosID=sp.PosID" +
                " LEFT JOIN tdImpersonalAccounts i ON jc.ImpersonalAccountID=i.AccountID " +
                " LEFT JOIN tdImpersonalAccounts i2 ON " + sCaseAccountType +
                "=1 AND i2.AccountID=" + sCaseAccountID +
                " LEFT JOIN tdProjects p on jc.ProjectID=p.ProjectID " +
                " LEFT JOIN tdProjects pMain ON pMain.ProjectNumber = " +
                " CASE WHEN CHARINDEX('.',p.ProjectNumber)=0 THEN p.ProjectNumber ELSE SUBSTRING(p.ProjectNumber,0,CHARINDEX('.',p.ProjectNumber)) " +
                " END" +
                " LEFT JOIN tdBookingSessionPos bp ON j.SessionPosID=bp.PosID AND bp.TaxKey<>-1" +
                " LEFT JOIN tdBookingSessionPos bp2 ON j.SessionPosID=bp2.PosID" +
                " LEFT JOIN tdCustomers c on " + sCaseAccountType +
                "=2 AND " + sCaseAccountID + "=c.CustomerID" +
                " LEFT JOIN tdSuppliers s2 on " + sCaseAccountType +
                "=3 AND " + sCaseAccountID + "=s2.SupplierID" +
                " LEFT JOIN tdAddresses a1 ON c.AddressID=a1.AddressID" +
                " LEFT JOIN tdAddresses a2 ON s2.AddressID=a2.AddressID ";
            }
            return sSQL;
        }

        /// <summary>
        /// Body and page count reach the filter through this wrapper; both footers also call
        /// msGetClause directly, and all get the same filter.
        /// </summary>
        private string msGetSqlClause(ClientInfo oClientInfo, string sParams)
        {
            return msGetClause(oClientInfo, sParams);
        }

        /// <summary>
        /// With subgroups rows sort by group value, account and, in the detail view, booking date.
        /// Otherwise they sort by main project number, then subproject suffix, then account. For
        /// "P100.2" the keys are "P100" and "2"; for "P100" the first key falls back to the whole
        /// number via NULLIF on the empty prefix, and the suffix NULLIF equals the number, so
        /// ISNULL gives 0, cast to "0", which places the main project before its subprojects.
        /// </summary>
        private string msGetSqlOrder(ClientInfo oClientInfo, string sParams)
        {
            string sOrder = "";
            bool bShowSubGroups = XmlFunctions.gsGetXMLText(sParams, "chkSubProjectGroups").gbCBool();
            bool bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");

            if (sView == "Compact")
            {
                if (bShowSubGroups)
                    sOrder += "rptGroupValue, i.AccountNumber";
                else
                {
                    sOrder += "ISNULL(NULLIF(SUBSTRING(p.ProjectNumber, 0, CHARINDEX('.', p.ProjectNumber)), ''), p.ProjectNumber), ";
                    sOrder += "CAST(ISNULL(NULLIF(SUBSTRING(p.ProjectNumber, CHARINDEX('.', p.ProjectNumber)+1, LEN(p.ProjectNumber)), p.ProjectNumber), 0) AS NVARCHAR(30)), ";
                    sOrder += "i.AccountNumber";
                }
            }
            else
            {
                if (bShowSubGroups)
                    sOrder += "rptGroupValue, i.AccountNumber, j.BookingDate";
                else
                {
                    sOrder += "ISNULL(NULLIF(SUBSTRING(p.ProjectNumber, 0, CHARINDEX('.', p.ProjectNumber)), ''), p.ProjectNumber), ";
                    sOrder += "CAST(ISNULL(NULLIF(SUBSTRING(p.ProjectNumber, CHARINDEX('.', p.ProjectNumber)+1, LEN(p.ProjectNumber)), p.ProjectNumber), 0) AS NVARCHAR(30)), ";
                    sOrder += "i.AccountNumber, j.BookingDate";
                }
            }

            return sOrder;
        }

        /// <summary>
        /// Only the compact view groups. The list has to contain every non-summed column of the
        /// compact select: account number, description and ID, the project ID and number from pmain
        /// or p to match rptGroupValue, and CurrUnit when foreign currency is shown, which yields
        /// one row per unit. The detail view returns an empty string, so no GROUP BY is added.
        /// </summary>
        private string msGetSqlGroupBy(ClientInfo oClientInfo, string sParams)
        {
            string sGroup = "";
            bool bShowSubGroups = XmlFunctions.gsGetXMLText(sParams, "chkSubProjectGroups").gbCBool();
            bool bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");

            if (sView == "Compact")
            {
                if (bShowSubGroups)
                    sGroup = "i.AccountNumber, i.AccountDesc, i.AccountID, pmain.ProjectID, pmain.ProjectNumber";
                else
                    sGroup = "i.AccountNumber, i.AccountDesc, i.AccountID, p.ProjectID, p.ProjectNumber ";

                if (bCurr)
                    sGroup += ",jc.CurrUnit ";
            }

            return sGroup;
        }

        /// <summary>
        /// Builds the footer for one group value. The project part and, when the value has exactly
        /// two underscore parts, the account part become extra filters. The code then checks
        /// whether this account is the highest one in the project: if so, the footer stacks the
        /// account sum over a project sum; in the compact view, which has no account part, it shows
        /// only the project sum; otherwise only the account sum. Example: project P100 with
        /// accounts 4000 and 4010 gives an account-only footer for "P100_4000" and account plus
        /// project for "P100_4010".
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            bool bCurr;
            bool bShowSum = false;
            string sSumUnit = "";
            string sCurrunitInt;
            decimal curSumDebit = 0;
            decimal curSumCredit = 0;
            decimal curSumDebitInternal = 0;
            decimal curSumCreditInternal = 0;
            decimal curSumBookingWithTax = 0;
            string sTable;
            string sClause;
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView");
            bool bShowSubGroups = XmlFunctions.gsGetXMLText(sParams, "chkSubProjectGroups").gbCBool();
            string sGroupKey;
            string sValue = vntGroupValue.ToString().Split(Convert.ToChar("_"))[0];
            string sAccountNumber = string.Empty;
            if (vntGroupValue.ToString().Split(Convert.ToChar("_")).Length == 2)
                sAccountNumber = vntGroupValue.ToString().Split(Convert.ToChar("_"))[1];
            bCurr = XmlFunctions.gsGetXMLText(sParams, "chkCurr").bIsNotNullOrEmpty();
            string sSumSelect;
            string sSumSelectInternal;
            string sQueryAdd = "";

            //internal currency amounts pro split
            sSumSelectInternal = "SUM(jc.DebitAmountInternal) AS SumDebitInternal, SUM(jc.CreditAmountInternal) AS SumCreditInternal";

            if (sView != "Compact")
            {
                sSumSelectInternal = sSumSelectInternal + ", ISNULL((SELECT MIN(TaxAmountInternal) FROM tdBookingSessionPosSplit bps " +
                        " WHERE j.SessionPosID=bps.SessionPosID " +
                        "   AND bps.AccountID=i.AccountID" +
                        ") , SUM(bp.TaxAmount" + "Internal" + ")) AS TaxValue";
            }

            if (bCurr)
                sSumSelectInternal = sSumSelectInternal + ",SUM(jc.DebitAmount) AS SumDebit, SUM(jc.CreditAmount) AS SumCredit";

            sTable = msGetSqlTable(oClientInfo, sParams);
            sClause = msGetSqlClause(oClientInfo, sParams);

            sSumSelect = sSumSelectInternal;
            if (sView != "Compact")
                sQueryAdd = "j.SessionPosID, i.AccountID";

            sGroupKey = sValue;

            // The project filter goes on p or on pMain, matching how rptGroupValue was built for
            // the chosen subgroup setting.
            if (!bShowSubGroups)
                sClause = sClause.gsClauseAnd("p.ProjectNumber=" + sGroupKey.gsStr2Sql());
            else
                sClause = sClause.gsClauseAnd("pMain.ProjectNumber=" + sGroupKey.gsStr2Sql());

            // The account filter applies only in the detail view, the only one whose group value
            // carries an account number.
            if (sAccountNumber.Length > 0 && sView != "Compact")
                sClause = sClause.gsClauseAnd("i.AccountNumber =" + sAccountNumber.gsStr2Sql());

            // Summation follows the grand footer: internal debit and credit, gross per grouped row
            // when in detail view, and foreign amounts when chkCurr is set.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sSumSelect, sTable, sClause, sQueryAdd);
            while (!rs.EOF)
            {
                curSumDebitInternal = curSumDebitInternal + rs["SumDebitInternal"].cValue;
                curSumCreditInternal = curSumCreditInternal + rs["SumCreditInternal"].cValue;
                if (sView != "Compact")
                {
                    if (rs["SumDebitInternal"].cValue != 0)
                        curSumBookingWithTax = curSumBookingWithTax + (rs["SumDebitInternal"].cValue + rs["TaxValue"].cValue);
                    else if (rs["SumCreditInternal"].cValue != 0)
                        curSumBookingWithTax = curSumBookingWithTax + (rs["SumCreditInternal"].cValue + rs["TaxValue"].cValue);
                }

                if (bCurr)
                {
                    curSumDebit = curSumDebit + rs["SumDebit"].cValue;
                    curSumCredit = curSumCredit + rs["SumCredit"].cValue;
                }

                rs.MoveNext();
            }
            // The currency unit is shown only when the filtered rows use exactly one unit.
            if (bCurr)
            {
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "jc.CurrUnit", sTable, sClause, "jc.CurrUnit");
                if (rs.RecordCount == 1)
                {
                    sSumUnit = rs[0].sValue;
                    bShowSum = true;
                }
            }

            //for account number sum
            string sSumTextAccount = " " + sAccountNumber;
            string sSumTextProject = " " + sValue;
            
            sCurrunitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            // The clause is rebuilt without the account filter, so the account check and the
            // project totals below cover the whole project within the user's filters.
            sClause = msGetClause(oClientInfo, sParams);

            if (!bShowSubGroups)
                sClause = sClause.gsClauseAnd("p.ProjectNumber=" + sGroupKey.gsStr2Sql());
            else
                sClause = sClause.gsClauseAnd("pMain.ProjectNumber=" + sGroupKey.gsStr2Sql());
           
            // Highest account number in the project under the current filters; when it equals this
            // group's account, the group is the last account of the project and the project total
            // is added.
            string sAccountCheck=DataMethods.gsGetDBValue(oClientInfo,"DISTINCT MAX(i.AccountNumber)",sTable,sClause);

            wfIRptInterface.clsRptFooter oReportFooter = new wfIRptInterface.clsRptFooter();

            if (sView != "Compact")
            {
                // Seven leading blank cells in the detail view, six here plus the one below, put
                // the label in column 8; in the compact view the single blank covers the account
                // column.
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
            }

            oReportFooter.gAddItem("", wfEnumAligns.alRight);

            //group total label at the end of the group. Only show if we are at the end of the project and account group
            
            if (sAccountCheck == sAccountNumber &&  sAccountCheck.Length>0 && sAccountNumber.Length > 0)
            {
                bool bAccountSum = false;

                // The account-level recordset is closed before rs is reused for the project-wide
                // query.
                rs.Close();
                decimal curSumDebitInternalInner = 0;
                decimal curSumCreditInternalInner = 0;
                decimal curSumDebitInner = 0;
                decimal curSumCreditInner = 0;
                decimal curSumBookingWithTaxInner = 0;

                // Project totals reuse the same select and grouping, now under the project-only
                // clause.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, sSumSelectInternal, sTable, sClause, sQueryAdd);
                while (!rs.EOF)
                {
                    curSumDebitInternalInner = curSumDebitInternalInner + rs["SumDebitInternal"].cValue;
                    curSumCreditInternalInner = curSumCreditInternalInner + rs["SumCreditInternal"].cValue;
                    if (sView != "Compact")
                    {
                        if (rs["SumDebitInternal"].cValue != 0)
                            curSumBookingWithTaxInner = curSumBookingWithTaxInner + (rs["SumDebitInternal"].cValue + rs["TaxValue"].cValue);
                        else if (rs["SumCreditInternal"].cValue != 0)
                            curSumBookingWithTaxInner = curSumBookingWithTaxInner + (rs["SumCreditInternal"].cValue + rs["TaxValue"].cValue);
                    }

                    if (bCurr)
                    {
                        curSumDebitInner = curSumDebitInner + rs["SumDebit"].cValue;
                        curSumCreditInner = curSumCreditInner + rs["SumCredit"].cValue;
                    }

                    rs.MoveNext();
                }
                // Project-wide currency unit check; bAccountSum is set only when the whole project
                // uses one unit.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "jc.CurrUnit", sTable, sClause, "jc.CurrUnit");
                if (rs.RecordCount == 1)
                    bAccountSum = true;

                // Each cell stacks two values split by "<br>": the account sum on a light
                // background above the project sum on a darker one, and every money cell below
                // follows the same layout.
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Dictionary.gsTranslate(oClientInfo, "Summe Konto") + ": " + sSumTextAccount + "</div><br><div style=\"background-color: #dcdcdc;\">" + Dictionary.gsTranslate(oClientInfo, "Summe Projekt") + ": " + sSumTextProject + "</div>", wfEnumAligns.alRight);

                if (sView != "Compact")
                {
                    oReportFooter.gAddItem("", wfEnumAligns.alRight);
                    oReportFooter.gAddItem("", wfEnumAligns.alRight);
                }

                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternal, sCurrunitInt) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternalInner, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInternal, sCurrunitInt) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInternalInner, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, (curSumDebitInternal - curSumCreditInternal), sCurrunitInt) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, (curSumDebitInternalInner - curSumCreditInternalInner), sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                if (sView != "Compact")
                    oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumBookingWithTax, sCurrunitInt) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumBookingWithTaxInner, sCurrunitInt) + "</div>", wfEnumAligns.alRight);

          
                if (bCurr)
                {
                    // Both lines get currency values when the project has one unit; if only the
                    // account scope has one, only the account line is filled; otherwise both stay
                    // blank.
                    if (bAccountSum)
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + sSumUnit + "</div><br><div style=\"background-color: #dcdcdc;\">" + sSumUnit + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInner, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCredit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInner, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit - curSumCredit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInner - curSumCreditInner, sSumUnit) + "</div>", wfEnumAligns.alRight);
                    }
                    else if(bShowSum)
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + sSumUnit + "</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCredit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit - curSumCredit, sSumUnit) + "</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                    }
                    else
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div><br><div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                    }
                }
            }
            else if (sView == "Compact")
            {
                // Compact view: the project sum alone, with debit, credit and difference but no
                // gross column, matching its five header columns.
                oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Dictionary.gsTranslate(oClientInfo, "Summe Projekt") + ": " + sSumTextProject + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, (curSumDebitInternal - curSumCreditInternal), sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                if (bCurr)
                {
                    if (bShowSum)
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + sSumUnit + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit - curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                    }
                    else
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #dcdcdc;\">&nbsp;</div>", wfEnumAligns.alRight);
                    }
                }
            }
            else
            {
                //footer label for single account entries

                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Dictionary.gsTranslate(oClientInfo, "Summe Konto: " + sSumTextAccount) + "</div>", wfEnumAligns.alRight);
                // Two blank cells cover the contra account columns before the amounts.
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebitInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCreditInternal, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, (curSumDebitInternal - curSumCreditInternal), sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                if (sView != "Compact")
                    oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumBookingWithTax, sCurrunitInt) + "</div>", wfEnumAligns.alRight);
                // Currency cells follow the account-level single unit check from above.
                if (bCurr)
                {
                    if (bShowSum)
                    {
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + sSumUnit + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">" + Currencies.gsCurrFormat(oClientInfo, curSumDebit - curSumCredit, sSumUnit) + "</div>", wfEnumAligns.alRight);
                    }
                    else
                    {
                        //empty fields
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div>", wfEnumAligns.alRight);
                        oReportFooter.gAddItem("<div style=\"background-color: #EFEFEF;\">&nbsp;</div>", wfEnumAligns.alRight);
                    }
                }
            }

            return oReportFooter;
        }

        /// <summary>
        /// Builds the WHERE text shared by body, page count and footers. The REPORT value picks the
        /// main filter: a cost center ID, a cost objective ID or, by default, a project number
        /// range. Account range, booking dates, division and accounting cost type are then added
        /// when supplied.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = string.Empty;
            switch (XmlFunctions.gsGetXMLText(sParams, "REPORT"))
            {
                case "CostCenterJournal":
                    // glCInt turns the ID text into an integer that is written into the condition
                    // as a number.
                    int lCostCenterID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCostCenterID"));
                    sClause = sClause.gsClauseAnd("jc.CostCenter=" + lCostCenterID);
                    break;
                case "CostObjectiveJournal":
                    int lCostObjectiveID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCostObjectiveID"));
                    sClause = sClause.gsClauseAnd("jc.CostObjective=" + lCostObjectiveID);
                    break;
                default:
                    string sProjectFromNumberFrom = XmlFunctions.gsGetXMLText(sParams, "txtProjectFromExt");
                    string sProjectToNumberTo = XmlFunctions.gsGetXMLText(sParams, "txtProjectToExt");

                    // The lower project bound applies only when entered; the upper bound uses the
                    // entered number or, when empty, the largest ProjectNumber in tdProjects.
                    if (sProjectFromNumberFrom.Length > 0)
                        sClause = sClause.gsClauseAnd("p.ProjectNumber>=" + sProjectFromNumberFrom.gsStr2Sql());

                    if (sProjectToNumberTo.Length > 0)
                    {
                        sClause = sClause.gsClauseAnd("p.ProjectNumber<=" + sProjectToNumberTo.gsStr2Sql());
                    }
                    else
                    {
                        string sProjectToNumberDefault = DataMethods.gsGetDBValue(oClientInfo, "MAX(ProjectNumber) ", "tdProjects", "", "");
                        sClause = sClause.gsClauseAnd("p.ProjectNumber<=" + sProjectToNumberDefault.gsStr2Sql());
                    }
                    break;
            }

            // Account bounds are applied only when greater than 0, so 0 or an empty field leaves
            // that side of the range open.
            int lImpFrom = XmlFunctions.glGetXMLTextValue(sParams, "txtImpersonalAccountFromExt");
            int lImpTo = XmlFunctions.glGetXMLTextValue(sParams, "txtImpersonalAccountToExt");

            if (lImpFrom > 0)
                sClause = sClause.gsClauseAnd("i.AccountNumber >=" + lImpFrom);

            if (lImpTo > 0)
                sClause = sClause.gsClauseAnd("i.AccountNumber <=" + lImpTo);

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            // Each date bound is applied only when gbDate accepts the text; it is then written
            // with gsDate2Sql and compared with jc.BookingDate.
            if (DataTypeFunctions.gbDate(sDateFrom))
                sClause = sClause.gsClauseAnd("jc.BookingDate>=" + DataTools.gsDate2Sql(sDateFrom));

            if (DataTypeFunctions.gbDate(sDateTo))
                sClause = sClause.gsClauseAnd("jc.BookingDate<=" + DataTools.gsDate2Sql(sDateTo));

            // filter er Division Number
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = sClause.gsClauseAnd("jc.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            int lAccountingCostTypeID = XmlFunctions.glGetXMLTextValue(sParams, "txtAccountingCostType");

            // A non-zero cost type keeps only rows whose impersonal account is linked to that cost
            // type in tdAccountingCostTypeAccounts, tested with EXISTS so an account linked more
            // than once does not duplicate rows.
            if (lAccountingCostTypeID != 0)
                sClause = sClause.gsClauseAnd("exists(select 1 from tdAccountingCostTypeAccounts a where a.AccountID=jc.ImpersonalAccountID and a.CostTypeID=" + lAccountingCostTypeID + ")");

            return sClause;
        }
    }
}
