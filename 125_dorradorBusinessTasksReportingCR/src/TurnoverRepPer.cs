/*
 * Builds a turnover-by-period report for one sales representative through the IRptInterface
 * methods: caption, info text, column header, paged body rows, totals footer and page count. Every
 * method is stateless and re-reads its settings from the XML parameter string: txtRepresentative,
 * cboYear, cboCompareValues (0 none, 1 previous year, 2 plan), cboCompareMode (0 none, otherwise a
 * percentage column), cboCurrency and chkAllDivisions. Body rows are one row per tdPeriods entry
 * of the chosen year, each filled by correlated subqueries from msGetQuerySub over
 * tdStatSalesRepresentatives or tdBudgetSalesRepresentatives. The footer sums the same tables over
 * the whole year. Header columns, body columns and footer items follow the same order: quantity,
 * turnover and revenue groups, each with optional comparison and percentage columns.
 */
using System;
using System.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    #region SalesRepresentativeReport

    /// <summary>
    /// Holds no fields, so the interface methods can be called in any order and any number of times
    /// for the same parameter string.
    /// </summary>
    public class TurnoverRepPer : IRptInterface
    {
        /// <summary>
        /// Builds an HTML caption from three parts: the title, with or without the representative
        /// text; a comparison suffix on a new line; and the target currency with optional rate
        /// info.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            string sRepresentativeExt = XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeExt", "");
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // Dictionary.gsTranslate is given the German source text as its key for every
            // translated string in this class.
            if (sRepresentativeExt.bIsNullOrEmpty()) sReturn = Dictionary.gsTranslate(oClientInfo, "Vertreterumsätze nach Perioden");
            else {
                sReturn = Dictionary.gsTranslate(oClientInfo, "Umsätze für Vertreter");
                // The representative text is HTML-encoded because the caption is emitted as HTML
                // (it can contain a <BR>).
                sReturn = sReturn + " " + WebUtility.HtmlEncode(sRepresentativeExt) + " " + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
            } // if !sRepresentativeExt.bIsNullOrEmpty
            // Any value other than "0" and "1" gets the plan-values wording, which matches case
            // "2" elsewhere.
            if (sCompareValues != "0")
            {
                sReturn += "<BR>";
                if (sCompareValues == "1") sReturn = sReturn + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else sReturn = sReturn + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            } // if sCompareValues <> 0 

            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate is looked up for the client's current period rather than the report year,
            // as msGetCurrencyMultiplier also does; an empty result leaves out the rate part.
            string sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sReturn = sReturn + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + WebUtility.HtmlEncode(sCurrency);
            if (sRate.bIsNotNullOrEmpty()) sReturn = sReturn + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
            sReturn += " )";

            return sReturn;
        } // IRptInterface_gsGetRptCaption

        /// <summary>
        /// Returns the same message for every nInfoString value when no representative is set, and
        /// an empty string otherwise; a non-numeric txtRepresentative makes Convert.ToInt32 throw.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            int lRepresentateNr = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            if (lRepresentateNr == 0) return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Vertreter an!");
            else return "";
        } // IRptInterface_gsGetRptInfoString

        /// <summary>
        /// Column order must match the fields returned by grsGetRptBody and the items added in
        /// goGetRptFooter, or values land under the wrong heading.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
            bool bCompare;
            int nReven_Style = 0;

            // Without the SalesRevenue task permission the revenue columns get style value 8;
            // goGetRptFooter checks the same permission to leave out its revenue totals.
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nReven_Style = 8;

            // bCompare decides whether each "%" column is added; grsGetRptBody adds the matching
            // Comp* fields under the same cboCompareMode condition.
            bCompare = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

            oRptHeader = new clsRptHeader();
            // A cboCompareValues value outside "0", "1" and "2" adds no columns at all, and
            // grsGetRptBody then runs an empty SQL string.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":

                    oRptHeader.gAddItem("100", "Periode", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("100", "Menge", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("100", "Umsatz", wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("100", "Roherlös", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    break;

                case "1":
                    oRptHeader.gAddItem("70", "Periode", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("70", "Menge", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Vergl.Menge", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    // Each "%" column follows its actual/comparison pair, which mirrors the
                    // CompQuantity, CompTurnover and CompRevenue positions in the body SQL.
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.wfAlignRight);
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    oRptHeader.gAddItem("70", "Vergl.Erlös", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    break;

                case "2":
                    oRptHeader.gAddItem("70", "Periode", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfAlignLeft);
                    oRptHeader.gAddItem("70", "Menge", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Planmenge", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Planumsatz", wfEnumAligns.wfAlignRight);
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    oRptHeader.gAddItem("70", "Planerlös", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    if (bCompare) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlignRight, "", nReven_Style);
                    break;
            } // switch XmlFunctions.gsGetXMLText CompareValues

            // Translates the column titles added above through the dictionary, so the German texts
            // act as keys here too.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;

        } // IRptInterface_goGetRptHeader


        /// <summary>
        /// Returns one page of period rows. The comparison percentages are computed in C# after the
        /// query, because the SQL only reserves 0.0 placeholder columns for them.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo,
                              string sParams, int lPage)
        {
            Recordset rs;
            Recordset rsCopy;
            string sSQL = "";
            string sSQLBody;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            // The reporting page size is kept as a string and converted back to an int for the
            // paged query.
            sSQLBody = Convert.ToString(Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));

            // The multiplier is placed inside CONVERT after the turnover and revenue subqueries
            // only; quantities are never converted.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValues)
            {
                case "0":

                    // Each period row sums its own subquery; the WHERE clause from
                    // msGetPeriodClause limits tdPeriods to the chosen year, or to no rows when no
                    // representative is set.
                    sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0)
                            + ") ) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover, "
                            + "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue "
                            + "FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
                    break;

                case "1":
                case "2":
                    // cboCompareValues is passed on as the nMode of msGetQuerySub: 1 moves the
                    // period match one year back, and 2 switches to the budget table and its
                    // *Budget columns.
                    sSQL = "SELECT Period,PeriodDesc, "
                            + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, "
                            + "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompareValues)) + ") ) AS SumQuantityBudget,";
                    // The placeholder is typed as Money so the loop below can write a decimal into
                    // it; it is only added when a compare mode is set, matching the "%" header
                    // columns.
                    if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompQuantity,";

                    sSQL = sSQL + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover, "
                            + "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompareValues)) + ") " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
                    if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompTurnover,";

                    sSQL = sSQL + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue, "
                            + "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", Convert.ToInt16(sCompareValues)) + ") " + sCurrencyMultiplier + ") AS SumRevenueBudget";
                    if (sCompareMode != "0") sSQL += ", CONVERT(Money,0.0) AS CompRevenue";

                    sSQL = sSQL + " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
                    break;
            } // switch XmlFunctions.gsGetXMLText CompareValues

            // The page number and page size go to the paged query; lPage -1 is handled as a
            // separate case below.
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sSQLBody), sSQL);

            // Comp* fields exist only when both a comparison source and a compare mode are chosen,
            // so the loop must not run otherwise.
            if (sCompareValues != "0" && sCompareMode != "0")
            {
                // For lPage -1 the result is replaced by a copy from DataTools.grsCopyRecordset
                // before any field is written.
                if (lPage == -1)
                {
                    rsCopy = DataTools.grsCopyRecordset(rs);
                    rs = null;
                    rs = rsCopy;
                } // if lPage

                // Example: SumTurnover 150 and SumTurnoverBudget 120 give CompTurnover 125 in mode
                // "1" and 25 in mode "2".
                while (!rs.EOF)
                {
                    rs.get_Fields("CompQuantity").Value = mcCompare(rs.get_Fields("SumQuantity").cValue, rs.get_Fields("SumQuantityBudget").cValue, sCompareMode);
                    rs.get_Fields("CompTurnover").Value = mcCompare(rs.get_Fields("SumTurnover").cValue, rs.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
                    rs.get_Fields("CompRevenue").Value = mcCompare(rs.get_Fields("SumRevenue").cValue, rs.get_Fields("SumRevenueBudget").cValue, sCompareMode);
                    rs.MoveNext();
                } // while not eof
                // Rewinds so the caller reads the page from its first row after the loop has moved
                // to EOF.
                rs.MoveFirst();

            } // if sCompareValues 

            return rs;

        } // IRptInterface_grsGetRptBody


        /// <summary>
        /// Sums the whole year into one footer row. The comparison totals come from a second query,
        /// and their percentages are worked out from those totals, not from the row percentages.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Recordset rs;
            Recordset rsBudget = null;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            string sSQL;
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Uses the SalesPeriod form of the period clause because this query reads the
            // statistics table directly, without joining tdPeriods.
            sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, "
                    + "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "
                    + "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                    + "FROM tdStatSalesRepresentatives AS tdSub "
                    + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
            // The result is one aggregate row; with no matching rows the SUM values come back as
            // NULL.
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (sCompareValues != "0")
            {
                // Case "1" reruns the same query with the year shifted back one; the budget query
                // names its *Budget sums SumQuantity, SumTurnover and SumRevenue so the code below
                // reads both record sets the same way.
                if (sCompareValues == "1") sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, "
                    + "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "
                    + "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                    + "FROM tdStatSalesRepresentatives AS tdSub "
                    + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
                else sSQL = "SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, "
                    + "CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, "
                    + "CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue "
                    + "FROM tdBudgetSalesRepresentatives AS tdSub "
                    + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
                // rsBudget stays null when no comparison is chosen; every read of it below is
                // guarded by the same cboCompareValues check.
                rsBudget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            } // if sCompareValues 

            oRptFooter = new clsRptFooter();

            // The first two items fill the Periode and Bezeichnung columns, with the "Gesamt"
            // label under Bezeichnung.
            oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfAlignRight);

            // Quantity totals appear only when the SingleQuantities property is non-zero, the same
            // property that mnQuantityStyle reads for the header style.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsBudget.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
                    // The percentage is computed from the two yearly totals with mcCompare, so a
                    // zero comparison total yields 0.
                    if (sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumQuantity").cValue, rsBudget.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlignRight);
                } // if sCompareValues <> 0
            } // if mbQuantity

            oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsBudget.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
                if (sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumTurnover").cValue, rsBudget.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlignRight);
            } // if sCompareValues <> 0

            // Leaves out all revenue totals without the SalesRevenue permission; the header keeps
            // these columns but gives them style value 8.
            if (Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsBudget.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumRevenue").cValue, rsBudget.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlignRight);
                } // if sCompareValues <> 0
            } // if gbCheckTaskPermission

            return oRptFooter;
        } // IRptInterface_goGetRptFooter


        /// <summary>
        /// Counts tdPeriods rows in the year and rounds up: 25 periods with page size 10 give (25 -
        /// 1) / 10 + 1 = 3 pages. With no representative the " 1=2" clause counts 0 rows, so the
        /// result is 0.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            int lRecords = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false), "*");

            if (lRecords > 0) return (lRecords - 1) / lPageSize + 1;
            else return 0;

        } // IRptInterface_glGetRptPageCount


        /// <summary>
        /// The report has no groups, so there is never a group footer.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo,
                    string sParams, object vntGroupValue)
        {
            return null;

        } // IRptInterface_goGetRptGroupFooter

        /// <summary>
        /// Returns a WHERE fragment for one year on either Period (tdPeriods) or SalesPeriod
        /// (statistics tables). Periods are compared as year * 1000 plus a suffix: year 24 gives "
        /// Period&gt;=24000 AND Period&lt;25000".
        /// </summary>
        private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods, bool bPrevYear)
        {
            int nRepresentativeNr = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            // A missing representative yields an always-false condition, so body, footer and page
            // count all come back empty.
            if (nRepresentativeNr == 0) return " 1=2";
            int lFromYear;
            // cboYear must be present and numeric; Convert.ToInt32 throws on the empty default.
            lFromYear = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
            // Shifts the whole range back one year; goGetRptFooter uses this for its previous-year
            // totals.
            if (bPrevYear) lFromYear--;
            if (bSalesPeriods) return " SalesPeriod>=" + lFromYear.ToString() + "000 AND SalesPeriod<" + (lFromYear + 1).ToString() + "000";
            else return " Period>=" + lFromYear.ToString() + "000 AND Period<" + (lFromYear + 1).ToString() + "000";
        } // msGetPeriodClause

        /// <summary>
        /// Returns the text of a scalar subquery that the body SELECT embeds and correlates with
        /// the outer tdPeriods row. nMode 0 reads actual values, 1 reads the prior year's actual
        /// values, and 2 reads the *Budget column of the budget table.
        /// </summary>
        private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, Int16 nMode)
        {
            string sSQL, sTable;
            if (nMode == 2)
            {
                sField += "Budget";
                sTable = "tdBudgetSalesRepresentatives";
            }
            else
            {
                sTable = "tdStatSalesRepresentatives";
            };

            sSQL = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
            // Adding 1000 moves a sales period into the next year, so report period 24005 matches
            // statistics period 23005.
            if (nMode == 1) sSQL += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
            else sSQL += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
            sSQL += msGetClauseSub(oClientInfo, sParams);

            return sSQL;

        } // msGetQuerySub

        /// <summary>
        /// Adds the representative filter and an optional division filter on the tdSub alias; both
        /// the subqueries and the footer queries rely on that alias.
        /// </summary>
        private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            string sClauseSub = "";
            int nRepresentativeNr = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            // The representative number is built into the SQL as an int, so only digits reach the
            // query text.
            if (nRepresentativeNr != 0) sClauseSub = " AND tdSub.RepresentativeID = " + nRepresentativeNr.ToString();
            else sClauseSub = " AND 1=2";
            // Leaving chkAllDivisions empty limits the data to the client's current division.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClauseSub = sClauseSub + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
            return sClauseSub;
        } // msGetClauseSub 

        /// <summary>
        /// Returns an empty string when the chosen currency is the internal one, otherwise " *
        /// factor" for appending inside SQL; the factor uses the current period's rate.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            string sCurrencyInternal = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            if (sCurrency == sCurrencyInternal) return "";

            return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod,
                                      sCurrencyInternal, 0.0, sCurrency));
        } // msGetCurrencyMultiplier

        /// <summary>
        /// Mode "1" gives the value as a percentage of the comparison value, and mode "2" gives the
        /// percentage change. A zero comparison value throws DivideByZeroException, which is
        /// caught, and any other mode also falls through to 0.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            try
            {
                switch (sCompareMode)
                {
                    case "1": //prozent
                        // Example: 80 against 100 gives 80.
                        return cData * 100 / cDataComp;

                    case "2":
                        // Example: 80 against 100 gives -20.
                        return (cData - cDataComp) * 100 / cDataComp;
                } // switch sCompareMode
            }

            catch
            {

            } // try 

            return decimal.Zero;

        } // mcCompare

        /// <summary>
        /// True when the SingleQuantities general property is non-zero; it is queried again on each
        /// call.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            return (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties",
                      "PropertyName='SingleQuantities'") != 0);

        } // mbQuantity

        /// <summary>
        /// The inverse of mbQuantity: it returns style 8 for the quantity columns when
        /// SingleQuantities is 0, and 0 otherwise.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties",
                      "PropertyName='SingleQuantities'") == 0) return 8;
            else return 0;

        } // mnQuantityStyle
    } // class TurnoverRepPer
    #endregion
} // Namespace CRMSalesLists
