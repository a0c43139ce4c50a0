/*
 * Builds a daily sales list from tdStatSalesDetail with one row per sales date, and serves it
 * through the report interface as a caption, header columns, body rows and a page count. Options
 * come from XML in sParams: the value type, an optional prior-year or plan comparison, a percent
 * mode, currency, sort order, date range and division scope. grsGetRptBody runs a grouped query
 * with zero placeholder columns, then walks the rows in ascending date order to fill running
 * period and year totals and optional percentages. Each WHERE fragment is passed through a system
 * event that may replace it before use.
 */
#region Usings
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
#endregion

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Statistik, Tagesumsatzliste
    /// </summary>
    public class TurnoverDays: IRptInterface
    {
        #region Public Methods

        /// <summary>
        /// returns caption of report
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCap;
            // cboCompareValues is "0" for no comparison, "1" for prior-year values and "2" for
            // plan values, as msGetQuerySub and the header cases show.
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

            sCap = Dictionary.gsTranslate(oClientInfo, "Tagesumsatzliste");
            if (sCompareValues != "0")
            {
                // The comparison text goes after an HTML line break, so it shows as a second
                // caption line.
                sCap += "<BR>";
                if (sCompareValues == "1")
                    sCap += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else
                    sCap += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }

            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate is looked up for the client's current period; when it comes back empty, the
            // caption shows only the currency, for example " (in EUR )".
            string sCurrencyRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sCap += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrencyRate.bIsNotNullOrEmpty())
                sCap += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRate;
            sCap += " )";

            return sCap;
        }

        /// <summary>
        /// returns additional caption of group
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title gets text: the group value is read as an integer period and
            // captioned as the range from that period to itself.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int iPeriod = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
                return Period.gsGetPeriodsCaption(oClientInfo, iPeriod, iPeriod);
            }
            else
                return "";
        }

        /// <summary>
        /// returns header of report
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // generate header items and widths
            clsRptHeader oRptHeader;
            bool bPercent;
            string sValues = "";

            // Any compare mode other than "0" adds a "%" column after each comparison column,
            // matching the PeriodPercent and YearPercent columns the body selects.
            bPercent = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

            oRptHeader = new clsRptHeader();
            // An unknown cboValues leaves the value column label empty.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                case "0":
                    sValues = "Umsatz";
                    break;
                case "1":
                    sValues = "Roherlös";
                    break;
                case "2":
                    sValues = "Menge";
                    break;
            }

            // The header lists one column per body column except RptGroup, in the same order as
            // the SELECT in grsGetRptBody, so both must be changed together.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
                    oRptHeader.gAddItem("100", sValues, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);

                    break;
                case "1":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
                    oRptHeader.gAddItem("80", sValues, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Periode Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    break;
                case "2":
                    oRptHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
                    oRptHeader.gAddItem("80", sValues, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Periode kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Periode Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Jahr kumuliert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    oRptHeader.gAddItem("100", "Jahr Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
                    break;
            }
            // Translation runs once, after all items are added, so every label, including sValues,
            // is translated.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        /// <summary>
        /// returns body of report
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string sSQL = "";
            int lPageSize;
            string sCompareValues;
            string sCompareMode;
            string sField = "";
            string sCurrency;
            string sOrder;
            bool bDescending;
            decimal curSumPeriod = 0, curSumYear = 0;
            int iPeriod;
            int iYear = 0, iPeriodLast = 0;

            // Parameter aus dem xml lesen
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The multiplier is an SQL suffix such as " * 1.1" appended after each SUM, or empty
            // when no conversion is needed.
            sCurrency = msGetCurrencyMultiplier(oClientInfo, sParams);
            bDescending = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "0") != "0";
            // Any cboOrder other than "0" sorts by date in descending order; the accumulation loop
            // below depends on this flag to walk the rows the other way.
            sOrder = " ORDER BY SalesDate " + BasicFunctions.IIf(bDescending, "DESC", "");

            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                case "0":
                    sField = "Turnover";
                    break;
                case "1":
                    sField = "Revenue";
                    break;
                case "2":
                    sField = "Quantity";
                    // Quantities are not money, so the currency multiplier is dropped.
                    sCurrency = "";
                    break;
            }

            switch (sCompareValues)
            {
                // Without a comparison, rows group by date only, and MIN(SalesPeriod) gives each
                // date a single group value; SumPeriod and SumYear are zero placeholders written
                // by the loop.
                case "0":
                    sSQL = "SELECT SalesDate,"
                        + "MIN(SalesPeriod) AS RptGroup," +
                        " CONVERT(Money,SUM(" + sField + ")" + sCurrency + ") AS DayValue," +
                        " CONVERT(Money,0.0) AS SumPeriod," +
                        " CONVERT(Money,0.0) AS SumYear" +
                        " FROM tdStatSalesDetail" +
                        " WHERE " + msGetClause(oClientInfo, sParams) +
                        " GROUP BY SalesDate" +
                        sOrder;
                    break;

                case "1":
                case "2":
                    // With a comparison, rows group by date and period, and the compare columns
                    // are correlated subqueries on the outer SalesPeriod. The percent placeholders
                    // exist only for a nonzero compare mode, the same condition the loop checks
                    // before writing them.
                    sSQL = "SELECT SalesDate," +
                        "SalesPeriod AS RptGroup," +
                        " CONVERT(Money,SUM(" + sField + ")" + sCurrency + ") AS DayValue," +
                        " CONVERT(Money,0.0) AS SumPeriod," +
                        " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sField, true) + ")" + sCurrency + " ) AS PeriodCompare,";

                    if (sCompareMode != "0")
                        sSQL += " CONVERT(Money,0.0) AS PeriodPercent,";

                    sSQL += " CONVERT(Money,0.0) AS SumYear," +
                        " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sField, false) + ")" + sCurrency + " ) AS YearCompare";

                    if (sCompareMode != "0")
                        sSQL += " ,CONVERT(Money,0.0) AS YearPercent";

                    sSQL += " FROM tdStatSalesDetail" +
                        " WHERE " + msGetClause(oClientInfo, sParams) +
                        " GROUP BY SalesDate,SalesPeriod" +
                        sOrder;
                    break;
            }

            //RecordSet holen und Seite einstellen
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            if (lPage == -1)
            {
                Recordset rsTemp = DataTools.grsCopyRecordset(rs);
                rs = null;
                rs = rsTemp;
            }

            // When sorted descending, the loop starts at the last row and moves backwards, so
            // totals always build up in ascending date order.
            if (bDescending)
                rs.MoveLast();
            while (bDescending ? !rs.BOF : !rs.EOF)
            {
                // check if period or year has changed
                iPeriod = Period.glDate2Period(oClientInfo, rs.get_Fields("SalesDate").dtValue);
                // iPeriodLast 0 marks the first visited row. The totals are seeded with everything
                // from the start of that date's period or year up to the day before, so a page
                // that starts mid-period still shows correct running values.
                if (iPeriodLast == 0)
                {
                    object vntCurrValue;
                    vntCurrValue = DataMethods.gvntGetDBValue(oClientInfo, "SUM(" + sField + ")" + sCurrency,
                        "tdStatSalesDetail", msGetClauseInit(oClientInfo, sParams, rs.get_Fields("SalesDate").dtValue, true));
                    if (DataTypeFunctions.IsDBNull(vntCurrValue))
                        curSumPeriod = 0;
                    else
                        curSumPeriod = Convert.ToDecimal(vntCurrValue);
                    vntCurrValue = DataMethods.gvntGetDBValue(oClientInfo, "SUM(" + sField + ")" + sCurrency,
                        "tdStatSalesDetail", msGetClauseInit(oClientInfo, sParams, rs.get_Fields("SalesDate").dtValue, false));
                    if (DataTypeFunctions.IsDBNull(vntCurrValue))
                        curSumYear = 0;
                    else
                        curSumYear = Convert.ToDecimal(vntCurrValue);

                    iPeriodLast = iPeriod;
                    // The year key is the period divided by 1000; for example, period 5003 has
                    // year key 5.
                    iYear = iPeriod / 1000;
                }
                // When the period changes, the period total restarts at zero before this day's
                // value is added.
                if (iPeriod != iPeriodLast)
                {
                    iPeriodLast = iPeriod;
                    curSumPeriod = 0;
                }
                // Likewise, when the year key changes, the year total restarts; for example, going
                // from 5012 to 6001 resets both totals.
                if (iYear != iPeriod / 1000)
                {
                    iYear = iPeriod / 1000;
                    curSumYear = 0;
                }

                // A null DayValue leaves the totals unchanged, but the current totals are still
                // written to the row.
                if (!DataTypeFunctions.IsDBNull(rs.get_Fields("DayValue").Value))
                {
                    curSumYear += rs.get_Fields("DayValue").cValue;
                    curSumPeriod += rs.get_Fields("DayValue").cValue;
                }
                rs.get_Fields("SumPeriod").Value = curSumPeriod;
                rs.get_Fields("SumYear").Value = curSumYear;

                // Percentages are written only when both a comparison and a compare mode are
                // chosen, because only then do the target columns exist.
                if (sCompareValues != "0" && sCompareMode != "0")
                {
                    rs.get_Fields("PeriodPercent").Value = mcCompare(rs.get_Fields("SumPeriod").cValue, rs.get_Fields("PeriodCompare").cValue, sCompareMode);
                    rs.get_Fields("YearPercent").Value = mcCompare(rs.get_Fields("SumYear").cValue, rs.get_Fields("YearCompare").cValue, sCompareMode);
                }

                if (bDescending)
                    rs.MovePrevious();
                else
                    rs.MoveNext();
            }
            // Whatever the walk direction, the recordset is rewound to its first row for the
            // caller.
            rs.MoveFirst();

            return rs;
        }

        /// <summary>
        /// returns footer of report
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // No report footer is produced.
            return null;
        }

        /// <summary>
        /// get number of pages for report
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The page count uses the same clause as the body and counts distinct dates, because
            // the body has one row per date.
            int lCount = DataMethods.glGetDBCount(oClientInfo,"tdStatSalesDetail", msGetClause(oClientInfo, sParams), "DISTINCT(SalesDate)");
            // This is ceiling division; for example, 45 dates with a page size of 20 give 44/20+1
            // = 3 pages, and zero dates give 0 pages.
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        /// returns footer of group
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // No group footer is produced.
            return null;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// gets clause for report
        /// </summary>
        string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Every clause starts from Combinationsmark<2, and the same base is used in
            // msGetClauseInit so that the seed sums cover the same rows.
            string sClause = "Combinationsmark<2";
            string sDateFrom, sDateTo;

            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // A date bound is added only when the text parses as a date, so a blank or invalid
            // date leaves that side of the range open.
            if (DataTypeFunctions.IsDate(sDateFrom))
                sClause = DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(sDateFrom));
            if (DataTypeFunctions.IsDate(sDateTo))
                sClause = DataTools.gsClauseAnd(sClause, "SalesDate<=" + DataTools.gsDate2Sql(sDateTo));

            // An empty chkAllDivisions restricts the rows to the client's current division.
            if (String.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // The ReportClause event receives the params and clause and may replace the clause,
            // which is read back with "" as the default.
            DynamicObject oResult = new DynamicObject();
            oResult.set_Prop("Params", sParams);
            oResult.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oResult);
            sClause = oResult.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// get initial start value
        /// </summary>
        string msGetClauseInit(ClientInfo oClientInfo, string sParams, DateTime dtDate, bool bPeriods )
        {
            DateTime dtStart;
            // With bPeriods set, the range starts at the first date of the date's period;
            // otherwise it starts at the year's first period, built by appending "001" to the year
            // key (5003 becomes 5001).
            if (bPeriods )
                dtStart = Period.gdtPeriod2Date(oClientInfo, Period.glDate2Period(oClientInfo, dtDate), true);
            else
                dtStart = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt((Period.glDate2Period(oClientInfo, dtDate) / 1000).ToString() + "001"), true);
            string sClause = "Combinationsmark<2";
            sClause = DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(dtStart));
            // The strict < excludes the current day, because the loop adds that day's DayValue
            // itself.
            sClause = DataTools.gsClauseAnd(sClause, "SalesDate<" + DataTools.gsDate2Sql(dtDate));
            if (String.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            DynamicObject oResult = new DynamicObject();
            oResult.set_Prop("Params", sParams);
            oResult.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseInit", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oResult);
            sClause = oResult.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// gets subquery for compare values
        /// </summary>
        string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sMode, string sField, bool bPeriods)
        {
            string sSQL, sTable;
            // Plan mode reads the budget variant of the field, for example TurnoverBudget, from
            // the budget table.
            if (sMode == "2")
            {
                sField += "Budget";
                sTable = "tdBudgetSalesDivisions";
            }
            else
                sTable = "vwStatSalesDivisions";

            sSQL = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
            // The subquery is correlated to the outer tdStatSalesDetail row through its
            // SalesPeriod.
            if (bPeriods)
            {
                // For prior-year values, the inner period plus 1000 must equal the outer period,
                // so outer 5003 matches inner 4003.
                if (Convert.ToDouble(sMode) == 1)
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod = tdSub.SalesPeriod+1000 ";
                else
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod = tdSub.SalesPeriod ";
            }
            else
            {
                // For the year total, year keys are compared; for example, outer 5003 gives 5, and
                // inner 4007 gives (4007+1000)/1000 = 5.
                if (Convert.ToDouble(sMode) == 1)
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod/1000 = (tdSub.SalesPeriod+1000)/1000 ";
                else
                    sSQL += " WHERE tdStatSalesDetail.SalesPeriod/1000 = tdSub.SalesPeriod/1000 ";
            }
            // The sub-clause starts with " AND" because it follows the WHERE built above.
            sSQL += msGetClauseSub(oClientInfo, sParams);

            // The ReportClauseSub event receives and may replace the whole subquery text, not only
            // its condition.
            DynamicObject oResult = new DynamicObject();
            oResult.set_Prop("Params", sParams);
            oResult.set_Prop("Clause", sSQL);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseSub", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oResult);
            sSQL = oResult.get_sProp("Clause", "");

            return sSQL;
        }

        /// <summary>
        /// gets clause for subquery
        /// </summary>
        string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // This returns an empty string when all divisions are selected; otherwise it returns
            // an AND condition for the current division.
            if (String.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            DynamicObject oResult = new DynamicObject();
            oResult.set_Prop("Params", sParams);
            oResult.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClauseSub2", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oResult);
            sClause = oResult.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// gets conversion to selected currency as string
        /// </summary>
        string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrencyMatrix = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrencySub;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sCurrencySub = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            // When the selected currency equals the internal unit, no conversion is applied.
            if (sCurrencyMatrix == sCurrencySub)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencySub, 0d, sCurrencyMatrix, 0d));
        }

        /// <summary>
        /// calculates compare value
        /// </summary>
        decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode )
        {
            // Mode "1" gives a ratio, for example 150 against 120 gives 125; mode "2" gives a
            // change, (150-120)*100/120 = 25. A zero comparison value throws a
            // DivideByZeroException, which the catch turns into 0; any other mode also returns 0.
            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return cData * 100 / cDataComp;
                    case "2":
                        return (cData - cDataComp) * 100 / cDataComp;
                }
            }
            catch
            {
            }

            return 0;
        }
        #endregion
    }
}
