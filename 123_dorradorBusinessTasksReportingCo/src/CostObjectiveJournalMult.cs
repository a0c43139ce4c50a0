/*
 * Builds a cost-objective journal report: its caption, group titles, column header, paged body and
 * footers with per-group and grand totals. Every query shares one filter, built by msGetClause
 * from the XML parameter string. The cboView value switches between two forms: "Compact" sums
 * amounts per account and cost objective, while the detail form lists one row per journal line.
 * The header stores the chosen layout name in the session cache, and the page count and body both
 * run the SQL from msGetSQL. The chkCurr flag adds a currency column block, which header, body and
 * both footers must add or drop together.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.CostAccounting
{
    /// <summary>
    /// Holds no fields. Each method rereads the flags it needs from sParams, so header, body and
    /// footers agree on view and currency columns only when they get the same parameter string.
    /// </summary>
    public class CostObjectiveJournalMult
        : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {

        #region IRptInterface Members

        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The range ends are cost objective numbers, resolved to IDs only so the caption can
            // show their descriptions. An empty "from" falls back to the lowest
            // CostObjectiveNumber in tdCostObjectives, so an open range is captioned with the
            // actual first objective instead of a blank.
            string sCostObjectiveFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCostObjectiveFromExt");
            int lCostObjectiveFrom;
            if (sCostObjectiveFrom.Length > 0)
                lCostObjectiveFrom = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber=" + DataTools.gsStr2Sql(sCostObjectiveFrom));
            else
                lCostObjectiveFrom = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber= (select MIN(CostObjectiveNumber)  from tdCostObjectives)");
            string sCostObjectiveTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCostObjectiveToExt");
            int lCostObjectiveTo;
            // An empty "to" likewise falls back to the highest CostObjectiveNumber, mirroring the
            // "from" case.
            if (sCostObjectiveTo.Length > 0)
                lCostObjectiveTo = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber=" + DataTools.gsStr2Sql(sCostObjectiveTo));
            else
                lCostObjectiveTo = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber= (select MAX(CostObjectiveNumber)  from tdCostObjectives)");

            string sEntityName = "CostObjectives";
            // The caption has the pattern "Kostenträgerjournale von <first> bis <last>", with both
            // descriptions in list form and both connecting words passed through the dictionary.
            string sCaption = Dictionary.gsTranslate(oClientInfo, "Kostenträgerjournale von") + " " + Entities.gsGetEntityDesc(oClientInfo, sEntityName, lCostObjectiveFrom, wfEnumEntityDescType.lngList) + " " +
                Dictionary.gsTranslate(oClientInfo,"bis") + " " + Entities.gsGetEntityDesc(oClientInfo, sEntityName, lCostObjectiveTo, wfEnumEntityDescType.lngList);
            return sCaption;
        }

        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfoString = string.Empty;
            // Only the group title is built here; every other info string kind returns an empty
            // string.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue carries the CostObjectiveID that the body query returns as
                // rptGroupValue, so the title names the cost objective of the current group.
                int lCostObjective = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
                sInfoString += " " + Dictionary.gsTranslate(oClientInfo, "Kostenträger:") + " " + Entities.gsGetEntityDesc(oClientInfo, "CostObjectives", lCostObjective, wfEnumEntityDescType.lngList);


                // When chkNewPage equals "-1", the "$PageBreak$" marker is put in front of the
                // finished title, so each cost objective group starts a new page.
                if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkNewPage") == "-1")
                    sInfoString = "$PageBreak$" + sInfoString;
            }

            return sInfoString;
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Any non-empty chkCurr turns on the currency block. The same test appears in the
            // footers, the column list and the GROUP BY, so all of them add the same columns.
            bool blnCurrency = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCurr"));

            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
            // The layout name is the REPORT value plus suffixes. For example, REPORT "Journal" in
            // detail view with chkCurr set gives "JournalDetailCurr", and compact without currency
            // gives "JournalCompact".
            string sReportName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "REPORT");
            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");
            // Any cboView other than "Compact", including an empty one, selects the detail form.
            // The SQL builders use the same comparison, so all parts agree on the view.
            if (sDetailValue != "Compact")
            {
                sReportName += "Detail";
                // These five detail-only columns come first. Both footers add five empty cells in
                // the same view, so their sums land under Soll, Haben and Differenz.
                oRptHeader.gAddItem("70", "Buchungsdatum", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                oRptHeader.gAddItem("90", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                oRptHeader.gAddItem("90", "Buchungsnr.", wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
                oRptHeader.gAddItem("70", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                oRptHeader.gAddItem("150", "Buchungstext", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
            }
            else
                sReportName += "Compact";

            oRptHeader.gAddItem("80", "Konto", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
            oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
            oRptHeader.gAddItem("60", "Soll", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
            oRptHeader.gAddItem("60", "Haben", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
            oRptHeader.gAddItem("60", "Differenz", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
            if (blnCurrency)
            {
                // The currency block is Wkz plus a second Soll/Haben/Differenz. It matches the
                // CurrUnit, debit, credit and saldo columns that msGetSqlColumns adds under the
                // same flag.
                oRptHeader.gAddItem("30", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptHeader.gAddItem("60", "Soll", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
                oRptHeader.gAddItem("60", "Haben", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
                oRptHeader.gAddItem("60", "Differenz", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
                sReportName += "Curr";
            }

            // Captions are added as German dictionary keys and translated in one step before the
            // header is returned.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            
            //Layoutfile für den Designer wählen
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", sReportName);

            return oRptHeader;
        }

        public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // The page size comes from the reporting setting, which glGetRptPageCount also uses,
            // so lPage numbers fit the page count it reports.
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // The body query includes ORDER BY, so rows come sorted by CostObjectiveNumber first
            // and each cost objective's rows are consecutive across pages, as the grouping needs.
            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, msGetSQL(oClientInfo, sParams, true));
        }

        /// <summary>
        /// The grand-total footer is produced once. With an empty sRepeatParam it returns the
        /// footer and sets sRepeatParam to "1"; the next call sees "1", resets it to "" and returns
        /// null. The totals cover the whole filter, not the current page.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            //'hier wird Summe von Soll und Summe von Haben ausgewiesen
            bool blnHasCurrency = false;
            string sCurrCu = "";
            decimal cSumDebitCur = 0;
            decimal cSumCreditCur = 0;
            decimal cSumDebitInt = 0;
            decimal cSumCreditInt = 0;

            bool blnCurrency = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCurr"));

            //Summen holen

            //Column
            string myColumns = "SUM(jc.DebitAmountInternal) AS SumDebitInternal,SUM(jc.CreditAmountInternal) AS SumCreditInternal";
            if (blnCurrency)
                myColumns += ",SUM(jc.DebitAmount) AS SumDebit,SUM(jc.CreditAmount) AS SumCredit";

            //Table
            string myTable = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostObjectives co on jc.CostObjective=co.CostObjectiveID ";

            //Clause
            string myClause = msGetClause(oClientInfo, sParams);

            //SQL
            Sys.Data.Recordset rsSums = DataMethods.grsGetDBRecordset(oClientInfo, myColumns, myTable, myClause);

            // If no row comes back, every sum stays 0 and the footer shows zeros.
            if (!rsSums.EOF)
            {
                cSumDebitInt = rsSums["SumDebitInternal"].cValue;
                cSumCreditInt = rsSums["SumCreditInternal"].cValue;
                if (blnCurrency)
                {
                    cSumDebitCur = rsSums["SumDebit"].cValue;
                    cSumCreditCur = rsSums["SumCredit"].cValue;

                    // A second query over jc.CurrUnit runs with the same filter. The code takes a
                    // result of exactly one row as the single currency. With several currencies
                    // (or none), the currency cells stay blank, because a sum across different
                    // currencies has no single unit.
                    rsSums = DataMethods.grsGetDBRecordset(oClientInfo, "jc.CurrUnit", myTable, myClause, "jc.CurrUnit");
                    if (rsSums.RecordCount == 1)
                    { //Wenn nur eine Währung vorhanden ist...
                        sCurrCu = rsSums[0].sValue;
                        blnHasCurrency = true;
                    }
                }
            }

            // Internal amounts are formatted with the internal currency unit of the client's
            // current period.
            string sCurUnitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);


            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");

            if (Sys.Data.Extensions.bIsNullOrEmpty(sRepeatParam))
            {
                dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oRptFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();
                // In the detail view, five empty cells sit under the detail-only header columns to
                // keep the sums aligned.
                if (sDetailValue != "Compact")
                {
                    oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                }
                // One blank cell goes under Konto, and the translated "Summe Total" label goes
                // under Bezeichnung.
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe Total").ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumCreditInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                // Differenz is debit minus credit. For example, 1200.00 debit and 450.00 credit
                // give 750.00, and a credit-heavy total shows as negative.
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitInt - cSumCreditInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (blnCurrency)
                {
                    if (blnHasCurrency)
                    {
                        oRptFooter.gAddItem(sCurrCu, wfIRptInterface.PublicEnums.wfEnumAligns.Right);

                        oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                        oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumCreditCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                        oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitCur - cSumCreditCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    }
                    else
                    {
                        // Four blanks keep the cell count equal to the header's currency block
                        // when no single currency exists.
                        oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                        oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                        oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                        oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    }
                }

                sRepeatParam = "1";
                return oRptFooter;
            }
            else
            {
                sRepeatParam = "";
                return null;
            }
      }

        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCountRec;

            // The count uses the SQL without ORDER BY, since ordering adds nothing to a row count.
            string sSqlString = msGetSQL(oClientInfo, sParams, false);

            //  Seitenzahl ermitteln(nicht optimal, Query wird 2 Mal ausgeführt)
            lCountRec = DataMethods.glGetDBCount(oClientInfo, "(" + sSqlString + ") as list", "", "*");

            // Zero matching rows give zero pages.
            if (lCountRec > 0)
            {
                int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // This is integer ceiling division. For example, 101 rows at page size 50 give
                // 100/50+1 = 3 pages, and 100 rows give 99/50+1 = 2.
                return (lCountRec - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        private string msGetSQL(Sys.Data.ClientInfo oClientInfo, string sParams, bool bWithOrder)
        {
            // The statement is assembled as SELECT, FROM, WHERE, GROUP BY and ORDER BY, each part
            // only when its builder returns text.
            string sSQLQuery = "SELECT " + msGetSqlColumns(oClientInfo, sParams) + " FROM " + msGetSqlTable(oClientInfo, sParams);

            string sSqlClause = msGetSqlClause(oClientInfo, sParams);
            // msGetClause always starts with "jc.CostObjective<>0", so the WHERE part is present
            // in every call shown here.
            if (sSqlClause.Length > 0)
                sSQLQuery += " WHERE " + sSqlClause;

            string sSqlGroupBy = msGetSqlGroupBy(oClientInfo, sParams);
            // GROUP BY text exists only in the compact view; the detail view returns ungrouped
            // journal lines.
            if (sSqlGroupBy.Length > 0)
                sSQLQuery += " GROUP BY " + sSqlGroupBy;

            if (bWithOrder)
            {
                string sSqlOrder = msGetSqlOrder(oClientInfo, sParams);
                if (sSqlOrder.Length > 0)
                    sSQLQuery += " ORDER BY " + sSqlOrder;
            }

            return sSQLQuery;
        }

        private string msGetSqlColumns(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // ------------------------------
            //  SELECT-Teil erzeugen 
            // ------------------------------
            bool blnCurrency = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCurr"));

            var oSqlColumns = new StringBuilder();

            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");
            if (sDetailValue == "Compact")
            {
                // In the compact view, each row is one account within one cost objective, and
                // CostObjectiveID returned as rptGroupValue drives the report grouping.
                oSqlColumns.Append("co.CostObjectiveID AS rptGroupValue, i.AccountID AS EntityImpersonalAccounts");
                oSqlColumns.Append(",i.AccountNumber,AccountDesc");
                oSqlColumns.Append(",SUM(jc.DebitAmountInternal) AS SumDebitAmountInternal");
                oSqlColumns.Append(",SUM(jc.CreditAmountInternal) AS SumCreditAmountInternal");
                // The saldo column is only an empty-string placeholder; the query itself computes
                // no difference.
                oSqlColumns.Append(",'' AS SumSaldoInternal");

                if (blnCurrency)
                {
                    // CurrUnit is selected without aggregation. That works because msGetSqlGroupBy
                    // adds jc.CurrUnit under the same flag, so an account booked in two currencies
                    // yields two rows.
                    oSqlColumns.Append(",jc.CurrUnit, SUM(jc.DebitAmount) AS SumDebitAmount, SUM(jc.CreditAmount) AS SumCreditAmount");
                    oSqlColumns.Append(",'' AS SumSaldo");

                }
            }
            else
            {
                // BookingNumber is the financial session position when the journal line has one,
                // otherwise the cost booking session position. The Entity… aliases expose the IDs
                // for linking.
                oSqlColumns.Append("co.CostObjectiveID AS rptGroupValue ,jc.BookingDate, j.DocumentNumber,coalesce(j.SessionPosID,csp.PosID) as BookingNumber, csp.PosID AS EntityCostBookingSessionPos,j.DocumentDate");
                oSqlColumns.Append(",j.SessionPosID AS EntityBookingSessionPos");
                // The booking text is the financial booking text plus the split text, with ISNULL
                // turning a missing split into an empty string. When sp did not join, the text
                // falls back to the cost booking text.
                oSqlColumns.Append(",coalesce(sp.BookingText + ' ' + ISNULL(s.SplitBookingText,''),csp.BookingText) AS BookingText");
                oSqlColumns.Append(",i.AccountID AS EntityImpersonalAccounts");
                oSqlColumns.Append(",i.AccountNumber, i.AccountDesc");
                oSqlColumns.Append(",jc.DebitAmountInternal, jc.CreditAmountInternal");
                oSqlColumns.Append(",'' AS SaldoInternal");

                if (blnCurrency)
                {
                    oSqlColumns.Append(",jc.CurrUnit, jc.DebitAmount, jc.CreditAmount");
                    oSqlColumns.Append(",'' AS Saldo");
                }
            }

            return oSqlColumns.ToString();
        }

        private string msGetSqlTable(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sSqlFromGrp = "";
            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");
            // The compact join set matches the one the footers use for their sums.
            if (sDetailValue == "Compact")
                sSqlFromGrp = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostObjectives co on jc.CostObjective=co.CostObjectiveID ";
            else
                sSqlFromGrp = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID LEFT JOIN tdBookingSessionPosSplit s ON jc.SessionPosSplitID=s.SplitPosID AND (jc.CostSessionPosID IS NULL AND jc.JournalPosID>0) LEFT JOIN tdBookingSessionPos sp ON jc.SessionPosID=sp.PosID AND (jc.CostSessionPosID IS NULL AND jc.JournalPosID>0) INNER JOIN tdCostObjectives co on jc.CostObjective=co.CostObjectiveID LEFT JOIN tdCostBookingSessionPos csp ON jc.CostSessionPosID=csp.PosID OR (jc.ReferenceMainPosID IS NOT NULL AND jc.SessionPosID=csp.PosID)";

            return sSqlFromGrp;

        }

        private string msGetSqlClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The body, page count and footers all reach the same filter through msGetClause, so
            // their totals and rows cover the same journal lines.
            string sSqlClauseGrp = msGetClause(oClientInfo, sParams);

            return sSqlClauseGrp;
        }

        private string msGetSqlGroupBy(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sGroupByFields = "";
            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");
            if (sDetailValue == "Compact")
            {
                // The grouping fields match the non-aggregated compact columns.
                // CostObjectiveNumber is included so the compact ORDER BY on it is valid.
                sGroupByFields = "AccountNumber, AccountDesc, i.AccountID, co.CostObjectiveID, co.CostObjectiveNumber";
                bool blnCurrency = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCurr"));

                if (blnCurrency)
                    sGroupByFields += ",jc.CurrUnit";
            }
            return sGroupByFields;
        }

        private string msGetSqlOrder(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");
            // The compact view sorts by cost objective, then account number.
            if (sDetailValue == "Compact")
                return "CostObjectiveNumber,i.AccountNumber";
            else
            {
                string sSorting = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSorting");
                // cboSorting is appended only when it is non-blank and holds only word characters,
                // dots, whitespace and commas. For example, "jc.BookingDate, j.DocumentNumber" is
                // accepted, while text with a semicolon or parenthesis falls back to
                // CostObjectiveNumber alone. CostObjectiveNumber always leads, so groups stay
                // contiguous.
                if (string.IsNullOrWhiteSpace(sSorting) || !Regex.IsMatch(sSorting, @"^[\w\.\s,]*$"))
                    return "CostObjectiveNumber";
                return "CostObjectiveNumber," + sSorting;
            }
        }

        /// <summary>
        /// Builds the total line for one cost objective group, with the same cell layout as the
        /// grand-total footer. It has no repeat parameter, so it returns a footer on every call.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            //'hier wird Summe von Soll und Summe von Haben ausgewiesen
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oRptFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();
            bool blnCurrency;
            bool blnHasCurrency = false;
            string sCurrCu = "";
            int lCostObjective = 0;
            decimal cSumDebitCur = 0;
            decimal cSumCreditCur = 0;
            decimal cSumDebitInt = 0;
            decimal cSumCreditInt = 0;

            // vntGroupValue is the rptGroupValue of the group, the CostObjectiveID, converted to
            // int.
            lCostObjective = Sys.Tools.DataTypeFunctions.glCInt(vntGroupValue);

            blnCurrency = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCurr"));

            //Summen holen

            //Column
            string myColumns = "SUM(jc.DebitAmountInternal) AS SumDebitInternal,SUM(jc.CreditAmountInternal) AS SumCreditInternal";
            if (blnCurrency)
                myColumns += ",SUM(jc.DebitAmount) AS SumDebit, SUM(jc.CreditAmount) AS SumCredit";

            //Table
            string myTable = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostObjectives co on jc.CostObjective=co.CostObjectiveID ";

            //Clause
            string myClause = msGetClause(oClientInfo, sParams);
            // The cost objective condition is ANDed onto the shared filter, so the group sums keep
            // the same range, date, division, group and cost type limits as the body.
            myClause = DataTools.gsClauseAnd(myClause, "co.CostObjectiveID =" + lCostObjective);

            Sys.Data.Recordset rsSums = DataMethods.grsGetDBRecordset(oClientInfo, myColumns, myTable, myClause);

            if (!rsSums.EOF)
            {
                cSumDebitInt = rsSums["SumDebitInternal"].cValue;
                cSumCreditInt = rsSums["SumCreditInternal"].cValue;

                if (blnCurrency)
                {
                    cSumDebitCur = rsSums["SumDebit"].cValue;
                    cSumCreditCur = rsSums["SumCredit"].cValue;

                    // The same single-currency rule as the grand total applies: exactly one
                    // CurrUnit row shows the currency sums, anything else leaves blanks.
                    rsSums = DataMethods.grsGetDBRecordset(oClientInfo, "jc.CurrUnit", myTable, myClause, "jc.CurrUnit");
                    if (rsSums.RecordCount == 1)
                    { //Wenn nur eine Währung vorhanden ist...
                        sCurrCu = rsSums[0].sValue;
                        blnHasCurrency = true;
                    }
                }
            }

            string sCurUnitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            string sDetailValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboView");

            // The label combines "Summe" with the cost objective's list description and is passed
            // through gsTranslate as one string.
            string sText = Dictionary.gsTranslate(oClientInfo, " ") + " " + Entities.gsGetEntityDesc(oClientInfo, "CostObjectives", lCostObjective, wfEnumEntityDescType.lngList);
            // Five empty cells keep the group sums under the amount columns in the detail view.
            if (sDetailValue != "Compact")
            {
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            }
            oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe" + sText).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumCreditInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitInt - cSumCreditInt, sCurUnitInt, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            if (blnCurrency)
            {
              if (blnHasCurrency) {
                oRptFooter.gAddItem(sCurrCu, wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumCreditCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, cSumDebitCur - cSumCreditCur, sCurrCu, -1).ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
              } else {
                // Four blanks fill the currency block when the group has no single currency.
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                oRptFooter.gAddItem("".ToString(), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
              }
            }

            return oRptFooter;
        }

        #endregion

        /// <summary>
        /// Builds the WHERE text shared by the body, page count and both footers, starting from a
        /// base condition and ANDing each filter that sParams supplies.
        /// </summary>
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // This base excludes journal lines without a cost objective and keeps the clause
            // non-empty.
            string sClause = "jc.CostObjective<>0";

            //SQL Clause
            string sCostObjectiveFromExt = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCostObjectiveFromExt");
            string sCostObjectiveToExt = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCostObjectiveToExt");
            // Both range ends are inclusive, and each is added only when given, so a single end
            // leaves the other side open.
            if (sCostObjectiveFromExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "co.CostObjectiveNumber>=" + DataTools.gsStr2Sql(sCostObjectiveFromExt));

            if (sCostObjectiveToExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "co.CostObjectiveNumber<=" + DataTools.gsStr2Sql(sCostObjectiveToExt));

            string sAccountFromExt = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtImpersonalAccountFromExt");
            string sAccountToExt = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtImpersonalAccountToExt");
            // The account number range works the same way: inclusive, each end optional.
            if (sAccountFromExt.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "i.AccountNumber >=" + sAccountFromExt.gs2Sql());

            if (sAccountToExt.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "i.AccountNumber <=" + sAccountToExt.gs2Sql());

            string sDateFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // A date bound is added only when IsDate accepts the text, so an unparsable date drops
            // that bound instead of failing the query.
            if (DataTypeFunctions.IsDate(sDateFrom))
                sClause = DataTools.gsClauseAnd(sClause, "jc.BookingDate>=" + DataTools.gsDate2Sql(sDateFrom));

            if (DataTypeFunctions.IsDate(sDateTo))
                sClause = DataTools.gsClauseAnd(sClause, "jc.BookingDate<=" + DataTools.gsDate2Sql(sDateTo));

            // Unless chkAllDivisions is set, lines are limited to the client's current division
            // number.
            if (Sys.Data.Extensions.bIsNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions")))
                sClause = DataTools.gsClauseAnd(sClause, "jc.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);


            string sCostObjectiveGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCostObjectiveGroup");
            // Without chkSubGroups, only the named cost objective group matches.
            if (sCostObjectiveGroup.bIsNotNullOrEmpty())
            {
                sCostObjectiveGroup = sCostObjectiveGroup.gs2Sql();
                if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "co.CostObjectiveGroup=" + sCostObjectiveGroup);
                else
                {
                    // With chkSubGroups set, the group's tree value T is looked up. Every group
                    // whose tree starts with T then matches, including the group itself; if no
                    // tree value is found, the filter falls back to the exact group.
                    string sSearchTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CostObjectiveGroupTree", "tdCostObjectiveGroups", "CostObjectiveGroupName=" + sCostObjectiveGroup);

                    if (sSearchTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "co.CostObjectiveGroup IN (SELECT CostObjectiveGroupName FROM tdCostObjectiveGroups WHERE CostObjectiveGroupTree LIKE " + (sSearchTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "co.CostObjectiveGroup=" + sCostObjectiveGroup);
                }
            }

            // A non-zero cost type keeps only lines whose account is assigned to that type in
            // tdAccountingCostTypeAccounts; 0 adds no condition.
            int nCostType = Sys.Xml.XmlFunctions.glGetXMLTextValue(sParams, "txtAccountingCostType");
            if (nCostType != 0)
                sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "exists(select 1 from tdAccountingCostTypeAccounts a where a.AccountID=jc.ImpersonalAccountID and a.CostTypeID=" + nCostType + ")");
                
            return sClause;
        }

    }
}
