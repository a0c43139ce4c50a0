/*
 * Produces a daily sales list for one representative as a paged report behind the report
 * interface. The caption, header, body and page count all read the same XML parameters:
 * representative, date range, value kind, comparison kind and mode, currency and division switch.
 * The body groups tdStatSalesDetail by sales date and can add correlated subqueries for prior-year
 * or budget totals. It then walks the rows in date order to fill running period and year totals
 * and comparison percentages. Each private helper that builds a WHERE fragment passes it through a
 * system event, and handlers can rewrite it before use.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

using wf = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using Data = dorrador.Sys.Data;
using Main = dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// The interface is implemented explicitly, so these members are reached only through
    /// IRptInterface references, each receiving the same sParams XML.
    /// </summary>
    public class TurnoverRepDays : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// The caption is the translated title plus the representative's description. After a
        /// "&lt;BR&gt;" comes the comparison wording, then the target currency and, when one is
        /// returned, the rate info.
        /// </summary>
        string wf.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = null;
            string sCompareMode;
            string sCompareCurrency;
            string sRates;

            int sRptRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

            functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Tagesumsatzliste");
            functionReturnValue = functionReturnValue + " " + Entities.gsGetEntityDesc(oClientInfo, "Representatives", sRptRepresentativeID, 3);

            // cboCompareValues "0" means no comparison and "1" means prior year; any other value
            // gets the plan wording, matching the budget subquery the body uses for "2".
            if (sCompareMode != "0") {
                functionReturnValue += "<BR>";
                if (sCompareMode == "1") {
                    functionReturnValue = functionReturnValue + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                } else {
                    functionReturnValue = functionReturnValue + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                }
            }

            sCompareCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate info is looked up for the client's current period, the same period
            // msGetCurrencyMultiplier uses for the figures.
            sRates = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCompareCurrency, 0d);

            functionReturnValue = functionReturnValue + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCompareCurrency;
            // The rate part is added only when gsCurrRateInfo returns text; the closing
            // parenthesis is always appended.
            if (Data.Extensions.bIsNotNullOrEmpty(sRates)) functionReturnValue = functionReturnValue + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRates;
            functionReturnValue += " )";

            return functionReturnValue;
        }

        /// <summary>
        /// For the group title, RptGroupValue is parsed as a period number and captioned as a
        /// one-period span; the body fills its RptGroup column from SalesPeriod. Any other info
        /// string returns a hint when no representative is chosen and an empty string otherwise.
        /// </summary>
        string wf.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lReportPeriod = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                return Period.gsGetPeriodsCaption(oClientInfo, lReportPeriod, lReportPeriod);
            }
            else
            {
                int sRptRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
                // Matches the " 1=2" clause the helpers return for representative 0, which yields
                // an empty report.
                if (sRptRepresentativeID == 0) return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Vertreter an!");
            }

            return "";
        }

        wfIRptInterface.clsRptHeader wf.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            // Percentage columns depend on cboCompareMode and the column set on cboCompareValues.
            // The body checks the same keys, so PeriodPercent and YearPercent exist exactly when
            // "%" columns are shown.
            string bCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0" ? "Yes" : "No";
            string sValue = "";

            // The label follows cboValues (0 turnover, 1 revenue, 2 quantity), the same mapping
            // the body uses to pick the summed field; an unknown value leaves the label empty.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                case "0":
                    sValue = "Umsatz";
                    break;
                case "1":
                    sValue = "Roherlös";
                    break;
                case "2":
                    sValue = "Menge";
                    break;
            }
            // Without comparison there are four columns. Prior-year (1) or plan (2) gives each
            // cumulative column a comparison column, making six, or eight when a compare mode adds
            // the "%" columns.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptLeft);
                    oRptHeader.gAddItem("100", sValue, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    break;
                case "1":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptLeft);
                    oRptHeader.gAddItem("80", sValue, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Periode Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    if (bCompare == "Yes") oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    if (bCompare == "Yes") oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    break;
                case "2":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptLeft);
                    oRptHeader.gAddItem("80", sValue, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Periode Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    if (bCompare == "Yes") oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    oRptHeader.gAddItem("100", "Jahr Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    if (bCompare == "Yes") oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptRight);
                    break;
            }

            // Descriptions are added as German keys and translated in one pass here, so every
            // column must be added before this call.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        /// <summary>
        /// Builds the SQL, fetches one page, then fills running totals and percentages row by row
        /// before returning the recordset.
        /// </summary>
        Data.Recordset wf.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBook;
            Recordset rsRet;

            string sSQL = "";
            string sCompareValues;
            string sCompareMode;
            string sPageSize;
            string sCurrencyMultiplier;
            object vntValue;

            string sTurnover = "";

            decimal cSalesDataEndPeriod = 0;
            decimal cSalesDataEndYear = 0;
            int lCurrentPeriod = 0;
            int lCurrentYear = 0;
            int lDayPeriod;
            bool bOrderDesc;

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");      // 0-< Keine, 1-< Vorjahr, 2-< Budget
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            // The multiplier is an SQL fragment, or empty for the internal currency; it is
            // appended after SUM so the conversion happens in the database.
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Any cboOrder other than "0" sorts dates descending; the fill loop below still runs
            // from oldest to newest.
            bOrderDesc = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "0") != "0";
            string orderClause = " ORDER BY SalesDate " + BasicFunctions.IIf(bOrderDesc, "DESC", "");

            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                case "0":
                    sTurnover = "Turnover";
                    break;
                case "1":
                    sTurnover = "Revenue";
                    break;
                case "2":
                    sTurnover = "Quantity";
                    // Quantities are not money, so no currency factor is applied; msGetQuerySub
                    // also skips it for fields starting with "Quantity".
                    sCurrencyMultiplier = "";
                    break;
    
            }
            switch (sCompareValues)
            {
                case "0":
                    // Grouping here is by SalesDate only, so SalesPeriod must be aggregated with
                    // MIN to supply the group value. SumPeriod and SumYear are zero placeholders
                    // the loop overwrites.
                    sSQL = "SELECT SalesDate,MIN(SalesPeriod) AS RptGroup," 
                        + " CONVERT(Money,SUM(" + sTurnover + ")" + sCurrencyMultiplier + ") AS DayValue," 
                        + " CONVERT(Money,0.0) AS SumPeriod, CONVERT(Money,0.0) AS SumYear "
                        + " FROM tdStatSalesDetail WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY SalesDate" + orderClause;
                    break;
                case "1":
                    // PeriodCompare and YearCompare are correlated subqueries that use each outer
                    // row's tdStatSalesDetail.SalesPeriod, which is why SalesPeriod is grouped
                    // too. Percent columns exist only when a compare mode is set, and the loop
                    // writes them under the same condition.
                    sSQL = "SELECT SalesDate,SalesPeriod AS RptGroup," 
                        + " CONVERT(Money,SUM(" + sTurnover + ")" + sCurrencyMultiplier + ") AS DayValue," 
                        + " CONVERT(Money,0.0) AS SumPeriod, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sTurnover, true) + ") ) AS PeriodCompare,";
                    if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS PeriodPercent,";

                    sSQL += " CONVERT(Money,0.0) AS SumYear, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sTurnover, false) + ") ) AS YearCompare";
                    if (sCompareMode != "0") sSQL += " ,CONVERT(Money,0.0) AS YearPercent";
                    sSQL += " FROM tdStatSalesDetail WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY SalesDate,SalesPeriod" + orderClause;
                    break;
                case "2":
                    // Same layout as the prior-year case; the difference lies in msGetQuerySub,
                    // which for "2" reads budget fields for the same period instead of the
                    // previous year.
                    sSQL = "SELECT SalesDate,SalesPeriod AS RptGroup," 
                        + " CONVERT(Money,SUM(" + sTurnover + ")" + sCurrencyMultiplier + ") AS DayValue," 
                        + " CONVERT(Money,0.0) AS SumPeriod, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sTurnover, true) + ") ) AS PeriodCompare,";
                    if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS PeriodPercent,";

                    sSQL += " CONVERT(Money,0.0) AS SumYear, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sTurnover, false) + ") ) AS YearCompare";
                    if (sCompareMode != "0") sSQL += " ,CONVERT(Money,0.0) AS YearPercent";
                    sSQL += " FROM tdStatSalesDetail WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY SalesDate,SalesPeriod" + orderClause;
                    break;
            }

            // Only the requested page is loaded, so running totals cannot come from earlier pages
            // and are seeded from the database below.
            rsBook = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);

            // When lPage is -1 the fetched recordset is replaced by a copy made with
            // grsCopyRecordset, and the loop writes into that copy.
            if (lPage == -1)
            {
                rsRet = DataTools.grsCopyRecordset(rsBook);
                rsBook = null;
                rsBook = rsRet;
            }

            // With descending order the walk starts at the last row, which is the earliest date,
            // and stops at BOF, so sums always grow in ascending date order.
            if (bOrderDesc) rsBook.MoveLast();

            while (!(bOrderDesc ? rsBook.BOF : rsBook.EOF))
            {
                // Each date is mapped to a period number whose value divided by 1000 is its year
                // part: 12011 and 12012 share year 12, while 13001 starts year 13.
                lDayPeriod = Period.glDate2Period(oClientInfo, rsBook.get_Fields("SalesDate").dtValue);

                // On the first row visited, the totals are seeded with sums from the start of that
                // row's period and year up to but excluding its date. The seed ignores
                // txtDateFrom, so cumulative values always count from the period or year start.
                // Example: earlier days summing to 500 plus a first shown day of 40 give SumPeriod
                // 540.
                if (lCurrentPeriod == 0)
                {
                    vntValue = DataMethods.gvntGetDBValue(oClientInfo, "SUM(" + sTurnover + ")" + sCurrencyMultiplier, "tdStatSalesDetail", msGetClauseInit(oClientInfo, sParams, rsBook.get_Fields("SalesDate").dtValue, true), 0, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // An empty sum comes back as DBNull and counts as 0.
                    if (DataTypeFunctions.IsDBNull(vntValue))
                        cSalesDataEndPeriod = 0;
                    else
                        cSalesDataEndPeriod = Convert.ToDecimal(vntValue);

                    vntValue = DataMethods.gvntGetDBValue(oClientInfo, "SUM(" + sTurnover + ")" + sCurrencyMultiplier, "tdStatSalesDetail", msGetClauseInit(oClientInfo, sParams, rsBook.get_Fields("SalesDate").dtValue, false), 0, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (DataTypeFunctions.IsDBNull(vntValue))
                        cSalesDataEndYear = 0;
                    else
                        cSalesDataEndYear = Convert.ToDecimal(vntValue);

                    // Setting both trackers here keeps the checks below from clearing the seeded
                    // totals on the first row.
                    lCurrentPeriod = lDayPeriod;
                    lCurrentYear = lDayPeriod / 1000;
                }

                // reset day values if period changes
                if (lCurrentPeriod != lDayPeriod)
                {
                    // A later row in a new period restarts the period total at 0, without a seed
                    // query.
                    lCurrentPeriod = lDayPeriod;
                    cSalesDataEndPeriod = 0;
                };
                // reset day values if year changes
                if (lCurrentYear != lDayPeriod / 1000)
                {
                    // The year total likewise restarts at 0 when the year part changes, for
                    // example moving from 12012 to 13001.
                    lCurrentYear = lDayPeriod / 1000;
                    cSalesDataEndYear = 0;
                }

                // A null DayValue adds nothing, but the row still receives the current totals.
                if (!DataTypeFunctions.IsDBNull(rsBook.get_Fields("DayValue").Value))
                {
                    cSalesDataEndYear += rsBook.get_Fields("DayValue").cValue;
                    cSalesDataEndPeriod += rsBook.get_Fields("DayValue").cValue;
                }

                rsBook.get_Fields("SumPeriod").Value = cSalesDataEndPeriod;
                rsBook.get_Fields("SumYear").Value = cSalesDataEndYear;

                // Both percentages compare cumulative values: period-to-date against the whole
                // comparison period, and year-to-date against the whole comparison year.
                if ((sCompareValues != "0") && (sCompareMode != "0"))
                {
                    rsBook.get_Fields("PeriodPercent").Value = mcCompare(rsBook.get_Fields("SumPeriod").cValue, rsBook.get_Fields("PeriodCompare").cValue,
                                                                        sCompareMode);
                    rsBook.get_Fields("YearPercent").Value = mcCompare(rsBook.get_Fields("SumYear").cValue, rsBook.get_Fields("YearCompare").cValue, sCompareMode);
                }
                if (bOrderDesc) rsBook.MovePrevious(); else rsBook.MoveNext();
            }

            // The cursor is returned at the first row, so the caller reads in the query's sort
            // order.
            rsBook.MoveFirst();

            return rsBook;
        }

        /// <summary>
        /// No report footer is built; the caller gets null and sRepeatParam is left unchanged.
        /// </summary>
        wfIRptInterface.clsRptFooter wf.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Counts distinct sales dates under the body's clause and rounds up by page size: 45 dates
        /// with size 20 give (44 / 20) + 1 = 3; no dates give 0. sInfoText is not set.
        /// </summary>
        int wf.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sClause = msGetClause(oClientInfo, sParams);
            int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount = DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail", sClause, "DISTINCT(SalesDate)", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
                return ((lCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        wfIRptInterface.clsRptFooter wf.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;    // no ReportGroupFooter
        }

        /// <summary>
        /// Main filter: Combinationsmark below 2, the representative, optional date bounds, and the
        /// client's division unless chkAllDivisions has a value.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "Combinationsmark<2";
            var sRptRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            // Without a representative, " 1=2" matches no rows and the event is skipped, so the
            // page count is 0.
            if (sRptRepresentativeID == 0) return " 1=2";

            sClause = Data.Extensions.gsClauseAnd(sClause, "RepresentativeID=" + sRptRepresentativeID);

            string sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // A bound that is not a valid date is left out, leaving that side open; both bounds
            // are inclusive.
            if (DataTypeFunctions.IsDate(sFrom)) sClause = DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(sFrom));
            if (DataTypeFunctions.IsDate(sTo)) sClause = DataTools.gsClauseAnd(sClause, "SalesDate<=" + DataTools.gsDate2Sql(sTo));

            if (Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // The clause goes to the ReportClause event inside a DynamicObject keyed by the report
            // name, and whatever Clause handlers leave is used; a missing property yields an empty
            // string.
            var oObject = new DynamicObject();
            oObject.set_Prop("Params", sParams);
            oObject.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oObject);
            sClause = oObject.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// Clause for the seed sums: the same representative and division filters as msGetClause,
        /// with dates from the start of dtDate's period (bPeriods true) or year up to the day
        /// before dtDate.
        /// </summary>
        private string msGetClauseInit(ClientInfo oClientInfo, string sParams, DateTime dtDate, bool bPeriods)
        {
            // The year start takes the period divided by 1000 and appends "001", so period 12007
            // becomes 12001 before its first day is looked up.
            string sFrom;
            if (bPeriods)
                sFrom = Convert.ToString(Period.gdtPeriod2Date(oClientInfo, Period.glDate2Period(oClientInfo, dtDate), true)); // first day of this period
            else
                sFrom = Convert.ToString(Period.gdtPeriod2Date(oClientInfo, Convert.ToInt32(Convert.ToString(Period.glDate2Period(oClientInfo, dtDate) / 1000) + "001"), true));  // first day of this year

            string sClause = "Combinationsmark<2";

            var sRptRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            if (sRptRepresentativeID == 0) return " 1=2";

            sClause = Data.Extensions.gsClauseAnd(sClause, "RepresentativeID=" + sRptRepresentativeID);

            sClause = DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(sFrom));
            // "<" leaves out dtDate itself, because the loop adds that day from DayValue.
            sClause = DataTools.gsClauseAnd(sClause, "SalesDate<" + DataTools.gsDate2Sql(dtDate));

            if (Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            var oObject = new DynamicObject();
            oObject.set_Prop("Params", sParams);
            oObject.set_Prop("Clause", sClause);
            // Raised as ReportClauseInit, so handlers can treat the seed clause apart from the
            // main one.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseInit", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oObject);
            sClause = oObject.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// Returns a correlated subquery text for one comparison column. Mode "2" sums field plus
        /// "Budget" from tdBudgetSalesRepresentatives; other modes sum the plain field from
        /// tdStatSalesRepresentatives.
        /// </summary>
        private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sMode, string sField, bool bPeriods)
        {
            string sSQL;
            string sClause;

            string sTabSuffix;

            if (sMode == "2")
            {
                sField = sField + "Budget";
                sTabSuffix = "tdBudgetSalesRepresentatives";   // Budget
            }
            else
            {
                sTabSuffix = "tdStatSalesRepresentatives";
            }

            sClause = msGetClauseSub(oClientInfo, sParams);

            sSQL = " SELECT SUM(" + sField + ")" + (sField.StartsWith("Quantity") ? "" : msGetCurrencyMultiplier(oClientInfo, sParams)) + " FROM " + sTabSuffix + " AS tdSub";

            // Prior year matches sub periods 1000 lower, so outer 12007 matches 11007. For the
            // year column both sides are divided by 1000, so year 12 matches every period of year
            // 11. Budget matches the same period or year.
            if (bPeriods)
            {
                if (Convert.ToDouble(sMode) == 1) // previous year
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod = tdSub.SalesPeriod+1000 ";
                else
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod = tdSub.SalesPeriod ";
            }
            else
            {
                if (Convert.ToDouble(sMode) == 1) // previous year
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod/1000 = (tdSub.SalesPeriod+1000)/1000 ";
                else
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod/1000 = tdSub.SalesPeriod/1000 ";
            }
            // sClause begins with " AND", so it extends the WHERE just written.
            sSQL += sClause;

            var oObject = new DynamicObject();
            oObject.set_Prop("Params", sParams);
            oObject.set_Prop("Clause", sSQL);
            // The whole subquery, not only its filter, is handed to ReportClauseSub as Clause.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseSub", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oObject);
            sSQL = oObject.get_sProp("Clause", "");
            return sSQL;
        }

        /// <summary>
        /// Filter fragment for the subqueries, starting with " AND". It holds only division and
        /// representative with no date bounds, so comparison sums cover whole periods or years; no
        /// representative gives " AND 1=2".
        /// </summary>
        private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            string sClause;

            sClause = Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""))
                ? " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr
                : "";
            int sRptRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            if (sRptRepresentativeID == 0) return " AND 1=2";

            sClause = sClause + " AND RepresentativeID=" + sRptRepresentativeID;

            var oObject = new DynamicObject();
            oObject.set_Prop("Params", sParams);
            oObject.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseSub2", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oObject);
            sClause = oObject.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// Returns "" when the chosen currency equals the internal unit, else " * " and a factor.
        /// The rate is for the client's current period, so every row uses one factor whatever its
        /// sales date.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCompareCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sUnit;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCompareCurrency == sUnit)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sUnit, 0, sCompareCurrency, 0));
        }

        /// <summary>
        /// Mode "1" gives the ratio in percent, "2" the change in percent: 150 against 120 gives
        /// 125 or 25. A zero comparison value makes decimal division throw, which is caught and
        /// gives 0; any other mode also gives 0.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            try
            {
                switch (sCompareMode)
                {
                    case "1": // percent
                        return (cData * 100) / cDataComp;
                    case "2": // difference in percent
                        return ((cData - cDataComp) * 100) / cDataComp;
                }
            }
            catch { }
            return 0;
        }
    }
}
