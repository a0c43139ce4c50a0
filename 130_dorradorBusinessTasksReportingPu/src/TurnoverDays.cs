/*
 * Produces a day-by-day purchase report of turnover or quantity from tdStatPurchaseDetail through
 * the IRptInterface methods: caption, column header, body rows, page count and info strings. The
 * header and the body both read the same XML parameters (cboValues, cboCompareValues,
 * cboCompareMode), so their column lists stay in step. The body runs one grouped SQL query. For
 * prior-year or plan comparisons it adds correlated subqueries. It then walks the rows in date
 * order and writes running period and year totals into placeholder columns, and can also write
 * percentage comparisons. Period numbers are split into a year part by integer division by 1000
 * throughout.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfRptEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverDays : wfIRptInterface.IRptInterface
    {
        //Einstellung Kurs aktuelle Periode		
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = default;
            // A cboCompareValues of "0" adds no comparison text, "1" adds the prior-year text, and
            // any other non-zero value adds the plan text.
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            functionReturnValue = (Dictionary.gsTranslate(oClientInfo, "Tagesumsatzliste Einkauf"));
            if (sCompareValues != "0")
            {
                functionReturnValue +=  "<BR>";
                if (sCompareValues != "1")
                    functionReturnValue +=  " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                else
                    functionReturnValue +=  " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
            }
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate info is looked up for the client's current period, not for the reported
            // date range, and is appended only when it is non-empty.
            string sCurrRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            functionReturnValue +=  " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRate.bIsNotNullOrEmpty())
                functionReturnValue +=  " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
            functionReturnValue += " )";
            return functionReturnValue;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfRptEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title is answered: RptGroupValue is parsed as a period number and
            // captioned as a one-period range. Every other info string request gets an empty
            // string.
            if (nInfoString == wfRptEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lPeriod = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                return Period.gsGetPeriodsCaption(oClientInfo, lPeriod, lPeriod);
            }
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader functionReturnValue = default;
            string sBezeichnung = "";
            // Any cboCompareMode other than "0" inserts a "%" column after each comparison column,
            // matching the PeriodPercent and YearPercent fields the body adds under the same
            // condition.
            bool bPercent = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
            functionReturnValue = new clsRptHeader();
            // A cboValues outside "0" and "1" leaves the value column caption empty.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                case "0":
                    {
                        sBezeichnung = "Umsatz";
                        break;
                    }

                case "1":
                    {
                        sBezeichnung = "Menge";
                        break;
                    }
            }
            // Each layout lists its columns in the same order as the value fields of the matching
            // body query. In this case that order is DayValue, SumPeriod and then SumYear.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                // Zahlen
                case "0":
                    {
                        functionReturnValue.gAddItem("80", "Datum", wfRptEnums.wfEnumAligns.wfAlignLeft);
                        functionReturnValue.gAddItem("100", sBezeichnung, wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Periode kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Jahr kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        break;
                    }
                // Vorjahr
                case "1":
                    {
                        // This order mirrors DayValue, SumPeriod, PeriodCompare, optional
                        // PeriodPercent, SumYear, YearCompare and optional YearPercent in the body
                        // query.
                        functionReturnValue.gAddItem("80", "Datum", wfRptEnums.wfEnumAligns.wfAlignLeft);
                        functionReturnValue.gAddItem("80", sBezeichnung, wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Periode kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Periode Vorjahr", wfRptEnums.wfEnumAligns.wfAlignRight);
                        if (bPercent)
                            functionReturnValue.gAddItem("60", "%", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Jahr kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Vorjahr", wfRptEnums.wfEnumAligns.wfAlignRight);
                        if (bPercent)
                            functionReturnValue.gAddItem("60", "%", wfRptEnums.wfEnumAligns.wfAlignRight);
                        break;
                    }
                // Plan
                case "2":
                    {
                        functionReturnValue.gAddItem("80", "Datum", wfRptEnums.wfEnumAligns.wfAlignLeft);
                        functionReturnValue.gAddItem("80", sBezeichnung, wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Periode kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Periode Plan", wfRptEnums.wfEnumAligns.wfAlignRight);
                        if (bPercent)
                            functionReturnValue.gAddItem("60", "%", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Jahr kumuliert", wfRptEnums.wfEnumAligns.wfAlignRight);
                        functionReturnValue.gAddItem("100", "Jahr Plan", wfRptEnums.wfEnumAligns.wfAlignRight);
                        if (bPercent)
                            functionReturnValue.gAddItem("60", "%", wfRptEnums.wfEnumAligns.wfAlignRight);
                        break;
                    }
            }
            // The German captions added above are translated in one pass only after every item has
            // been added.
            functionReturnValue.gbTranslateDescriptions(oClientInfo);
            return functionReturnValue;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset functionReturnValue = default;
            Recordset rsCopy = default;
            string sQuery = "";
            int lPageSize = 0;
            string sCompareValues = null;
            string sCompareMode = null;
            string sMultiplier = null;
            string sValues = "";
            string sOrder = null;
            bool bDesc = default;
            decimal cSumPeriod = default;
            decimal cSumYear = default;
            int lPeriod = default;
            int lLastPeriod = 0;
            int lLastYear = 0;
            // Options für die Umschaltung zwischen Vergleich & Prozent
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            // Seitengroesse setzen
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The multiplier is a SQL fragment such as " * factor" appended inside each SUM
            // expression. It is empty when the chosen currency is the internal unit.
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Any cboOrder other than "0" sorts by date descending.
            bDesc = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "0") != "0";
            sOrder = " ORDER BY PurchaseDate " + BasicFunctions.IIf(bDesc, "DESC", "");

            // Auswertung erstellen
            switch (XmlFunctions.gsGetXMLText(sParams, "cboValues", "0"))
            {
                // Umsatz
                case "0":
                    {
                        sValues = "Turnover";
                        break;
                    }
                // Anzahl
                case "1":
                    {
                        sValues = "Quantity";
                        // Quantities are not currency amounts, so no conversion factor is applied.
                        sMultiplier = "";
                        break;
                    }
            }
            switch (sCompareValues)
            {
                // Zahlen
                case "0":
                    {
                        // Rows are grouped by date alone, and MIN(PurchasePeriod) supplies a
                        // single group value per date. SumPeriod and SumYear are zero placeholders
                        // that the loop below fills.
                        sQuery = "SELECT PurchaseDate,MIN(PurchasePeriod) AS RptGroup, " + Environment.NewLine + " CONVERT(Money,SUM(" + sValues + ")" + sMultiplier + ") AS DayValue, " + Environment.NewLine + " CONVERT(Money,0.0) AS SumPeriod,CONVERT(Money,0.0) AS SumYear " + Environment.NewLine + "FROM tdStatPurchaseDetail " + Environment.NewLine + "WHERE " + msGetClause(oClientInfo, sParams) + Environment.NewLine + "GROUP BY PurchaseDate" + sOrder;
                        break;
                    }
                // Plan & Vorjahr
                case "1":
                case "2":
                    {
                        // Rows are grouped by date and period so the correlated subqueries can
                        // reference tdStatPurchaseDetail.PurchasePeriod. The percent placeholders
                        // are added only when a compare mode is set, and the loop writes them
                        // under the same condition.
                        sQuery = "SELECT PurchaseDate,PurchasePeriod AS RptGroup, " + Environment.NewLine + " CONVERT(Money,SUM(" + sValues + ")" + sMultiplier + ") AS DayValue, " + Environment.NewLine + " CONVERT(Money,0.0) AS SumPeriod," + Environment.NewLine + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sValues, true) + ") ) AS PeriodCompare," + Environment.NewLine;
                        if (sCompareMode != "0")
                            sQuery +=  " CONVERT(Money,0.0) AS PeriodPercent," + Environment.NewLine;
                        sQuery +=  " CONVERT(Money,0.0) AS SumYear, " + Environment.NewLine + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, sCompareValues, sValues, false) + ") ) AS YearCompare";
                        if (sCompareMode != "0")
                            sQuery +=  Environment.NewLine + " ,CONVERT(Money,0.0) AS YearPercent";
                        sQuery +=  Environment.NewLine + "FROM tdStatPurchaseDetail " + Environment.NewLine + "WHERE " + msGetClause(oClientInfo, sParams) + Environment.NewLine + "GROUP BY PurchaseDate,PurchasePeriod" + sOrder;
                        break;
                    }
            }
            // Datensätze holen
            functionReturnValue = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQuery);
            if (lPage == -1)
            {
                rsCopy = DataTools.grsCopyRecordset(functionReturnValue);
                functionReturnValue = null;
                functionReturnValue = rsCopy;
            }
            // In descending order the walk starts at the last row and moves backward, so the
            // running totals still build up from the earliest date to the latest.
            if (bDesc)
                functionReturnValue.MoveLast();
            while (true)
            {
                if (bDesc)
                {
                    if (functionReturnValue.BOF)
                        break;
                }
                else
                {
                    if (functionReturnValue.EOF)
                        break;
                }
                // The period is derived from the row's date, not taken from the RptGroup column.
                lPeriod = Period.glDate2Period(oClientInfo, functionReturnValue.get_Fields("PurchaseDate").dtValue);
                // Startwerte bis zum ersten Datum ermitteln
                if (lLastPeriod == 0)
                {
                    // On the first row walked (lLastPeriod is still 0), the totals are seeded with
                    // the sums of every day before this date in the same period, and likewise in
                    // the same financial year. This makes the cumulative columns correct even when
                    // the date range starts mid-period.
                    cSumPeriod = DataMethods.gcGetDBValue(oClientInfo, "SUM(" + sValues + ")" + sMultiplier, "tdStatPurchaseDetail", msGetClauseInit(oClientInfo, sParams, functionReturnValue.get_Fields("PurchaseDate").dtValue, true), 
																0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    cSumYear = DataMethods.gcGetDBValue(oClientInfo, "SUM(" + sValues + ")" + sMultiplier, "tdStatPurchaseDetail", msGetClauseInit(oClientInfo, sParams, functionReturnValue.get_Fields("PurchaseDate").dtValue, false), 
																0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lLastPeriod = lPeriod;
                    // Integer division by 1000 yields the year part of a period number, for
                    // example 5003 gives 5.
                    lLastYear = lPeriod / 1000;
                }
                // When the period changes between consecutive rows, the period total restarts from
                // zero rather than being re-seeded from the database.
                if (lPeriod != lLastPeriod)
                {
                    lLastPeriod = lPeriod;
                    cSumPeriod = 0;
                }
                // The year total restarts from zero when the year part of the period number
                // changes.
                if (lLastYear != lPeriod / 1000)
                {
                    lLastYear = lPeriod / 1000;
                    cSumYear = 0;
                }
                // A null DayValue leaves both totals unchanged, but the current totals are still
                // written to the row.
                if (!DataTypeFunctions.IsDBNull(functionReturnValue.get_Fields("DayValue").Value))
                {
                    cSumYear += functionReturnValue.get_Fields("DayValue").cValue;
                    cSumPeriod += functionReturnValue.get_Fields("DayValue").cValue;
                }
                functionReturnValue.get_Fields("SumPeriod").Value = cSumPeriod;
                functionReturnValue.get_Fields("SumYear").Value = cSumYear;
                // The percent fields exist only for a comparison with a non-zero compare mode, so
                // this condition must match the query construction.
                if (sCompareValues != "0" && sCompareMode != "0")
                {
                    functionReturnValue.get_Fields("PeriodPercent").Value = mcCompare(functionReturnValue.get_Fields("SumPeriod").cValue, 
																		functionReturnValue.get_Fields("PeriodCompare").cValue, sCompareMode);
                    functionReturnValue.get_Fields("YearPercent").Value = mcCompare(functionReturnValue.get_Fields("SumYear").cValue, 
																		functionReturnValue.get_Fields("YearCompare").cValue, sCompareMode);
                }
                if (bDesc)
                    functionReturnValue.MovePrevious();
                else
                    functionReturnValue.MoveNext();
            }
            // The cursor is rewound to the first row whatever the walking direction was.
            functionReturnValue.MoveFirst();
            return functionReturnValue;
        }

        /// <summary>
        /// No report footer is produced.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Fussdaten anzeigen
            return null;
        }

        /// <summary>
        /// The page count uses the same WHERE clause as the body and counts distinct purchase
        /// dates, since each date is one body row. The count is rounded up to whole pages, for
        /// example 45 dates with page size 20 give (44 / 20) + 1 = 3. No dates give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = 0;
            int lPageCount = default;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            lPageCount = DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail", msGetClause(oClientInfo, sParams), 
																	"DISTINCT(PurchaseDate)", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lPageCount > 0)
                return ((lPageCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// No group footer is produced.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Summendaten pro Gruppe anzeigen
            return null;
        }

        /// <summary>
        /// Builds the WHERE text for the body and the page count. Each date bound is added only
        /// when its text parses as a date, and both bounds are inclusive. Unless chkAllDivisions
        /// has a value, rows are limited to the client's own DivisionNr.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sWhere = "";

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

            // Datum von
            if (DataTypeFunctions.IsDate(sDateFrom))
                sWhere = "PurchaseDate>=" + DataTools.gsDate2Sql(sDateFrom);
            // Datum bis
            if (DataTypeFunctions.IsDate(sDateTo))
            {
                if (DataTypeFunctions.IsDate(sDateFrom))
                    sWhere = DataTools.gsClauseAnd(sWhere, "PurchaseDate<=" + DataTools.gsDate2Sql(sDateTo));
                else
                    sWhere = "PurchaseDate<=" + DataTools.gsDate2Sql(sDateTo);
            }
            // Alle Mandanten ?
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sWhere = DataTools.gsClauseAnd(sWhere, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sWhere;
        }

        /// <summary>
        /// Builds the WHERE text for the seed sums. The range starts at the first day of dtDate's
        /// period, or of its year when bPeriods is false, and ends just before dtDate. The upper
        /// bound is exclusive so the current day's DayValue, which the loop adds itself, is not
        /// counted twice. The year start is formed by appending "001" to the year part, so period
        /// 5003 gives period 5001.
        /// </summary>
        private string msGetClauseInit(ClientInfo oClientInfo, string sParams, DateTime dtDate, bool bPeriods)
        {
            DateTime dtStart = default;
            string sWhere = "";
            // Startdatum Periode/Geschäftsjahr setzen
            if (bPeriods)
                dtStart = Period.gdtPeriod2Date(oClientInfo, Period.glDate2Period(oClientInfo, dtDate), true);
            else
                dtStart = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt((Period.glDate2Period(oClientInfo, dtDate) / 1000).ToString() + "001"), true);

            sWhere = "PurchaseDate>=" + DataTools.gsDate2Sql(dtStart);
            sWhere = DataTools.gsClauseAnd(sWhere, "PurchaseDate<" + DataTools.gsDate2Sql(dtDate));
            // Alle Mandanten ?
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sWhere = DataTools.gsClauseAnd(sWhere, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sWhere;
        }

        /// <summary>
        /// Returns a correlated subquery that sums sField for the outer row's period (bPeriods
        /// true) or year. Mode "2" reads the field name with "Budget" appended from
        /// tdBudgetPurchaseDivisions. Other modes read vwStatPurchaseDivisions.
        /// </summary>
        private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sMode, string sField, bool bPeriods)
        {
            string sQuery = "";
            string sTable = "";
            // Datenquelle & Feldname festlegen
            if (sMode == "2")
            {
                sField +=  "Budget";
                sTable = "tdBudgetPurchaseDivisions";
            }
            else
                sTable = "vwStatPurchaseDivisions";

            // SELEKT
            sQuery = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
            // WHERE
            if (bPeriods)
            {
                // Mode 1 matches the same period one year earlier by adding 1000 to the subquery
                // period. For example, outer period 6003 matches rows with period 5003.
                if (Convert.ToDouble(sMode) == 1)
                    sQuery +=  " WHERE tdStatPurchaseDetail.PurchasePeriod = tdSub.PurchasePeriod+1000 ";
                else
                    sQuery +=  " WHERE tdStatPurchaseDetail.PurchasePeriod = tdSub.PurchasePeriod ";
            }
            else
            {
                // For yearly comparisons, mode 1 compares year parts after the same one-year
                // shift, so the whole previous year is summed. Otherwise the same year is summed.
                if (Convert.ToDouble(sMode) == 1)
                    sQuery +=  " WHERE tdStatPurchaseDetail.PurchasePeriod/1000 = (tdSub.PurchasePeriod+1000)/1000 ";
                else
                    sQuery +=  " WHERE tdStatPurchaseDetail.PurchasePeriod/1000 = tdSub.PurchasePeriod/1000 ";
            }
            // Mandant
            sQuery +=  msGetClauseSub(oClientInfo, sParams);

            return sQuery;
        }

        /// <summary>
        /// Returns a fragment that starts with " AND " because it is appended after an existing
        /// WHERE condition in the subquery. It is empty when all divisions are requested.
        /// </summary>
        private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            string sWhere = "";
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sWhere = " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            return sWhere;
        }

        /// <summary>
        /// The factor converts from the internal currency unit to the selected currency at the
        /// client's current period, whatever the report's dates are. It is formatted with
        /// DataTypeFunctions.Str for embedding in SQL.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sUnit = default;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrency == sUnit)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sUnit, 0, sCurrency, 0));
        }

        /// <summary>
        /// Mode "1" gives the value as a percentage of the comparison, and mode "2" gives the
        /// percentage deviation. For example, 120 against 100 gives 120 and 20 respectively. A zero
        /// comparison makes the decimal division throw, and the empty catch then turns that into 0,
        /// as does any other mode.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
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
    }
}
