/*
 * Builds a purchase turnover report for one supplier group or all of them, with one row per period
 * of the year chosen in cboYear. It can also set each period against the prior year's figures or
 * against plan figures, as a percentage. The caption, header, body and footer all read the same
 * XML parameter string, so their column layouts and filters stay in step. Body rows come from
 * correlated subqueries over tdPeriods, while the footer sums the statistics tables directly.
 * msGetPeriodClause, msGetClauseSub and msGetCurrencyMultiplier supply the shared year filter,
 * group and division filter, and currency factor.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverSuppGrPer : IRptInterface
    {
        /// <summary>
        /// Builds the report title from the selected supplier group and the comparison choice. It
        /// then appends the currency and, when Currencies returns one, the rate for the client's
        /// current period.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string nSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (nSupplierGroup.bIsNotNullOrEmpty())
                sReturn = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Lieferantengruppe $1 nach Perioden "), "$1", nSupplierGroup, true);
            else
                sReturn = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Lieferantengruppen nach Perioden");
            // cboCompareValues "1" adds the prior-year wording. Any other non-zero value adds the
            // plan wording, and "0" adds nothing.
            if (sCompareValues != "0")
            {
                sReturn = sReturn + "<BR>";
                if (sCompareValues == "1")
                    sReturn = sReturn + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else
                    sReturn = sReturn + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrencyRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sReturn = sReturn + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrencyRate.bIsNotNullOrEmpty())
                sReturn = sReturn + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRate;
            sReturn = sReturn + " )";
            return sReturn;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            
            wfIRptInterface.clsRptHeader oRptHeader;
            // A non-zero cboCompareMode adds a "%" column after each comparison pair.
            // grsGetRptBody adds the matching CompQuantity and CompTurnover columns under the same
            // condition, so the two must stay in step.
            bool bExtendedHeader = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

            oRptHeader = new wfIRptInterface.clsRptHeader();
	        // Each case must list its columns in the same order as the SELECT list that
	        // grsGetRptBody builds for that cboCompareValues value. An unknown value adds no
	        // columns at all.
	        switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0")) {
		        case "0":		// Umsaetze nach Periode
			        oRptHeader.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        break;
		        case "1":		// Umsaetze nach Jahr zu Jahr-Werten
			        oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        if (bExtendedHeader)
				        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        if (bExtendedHeader)
				        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        break;
		        case "2":		// Umsaetze nach Jahr zu Plan-Werten
			        oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
			        oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        if (bExtendedHeader)
				        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
			        oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        if (bExtendedHeader)
				        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);
			        break;
	        }

            // Translates the column captions in place, after every column has been added.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

	        return oRptHeader;
        }

        /// <summary>
        /// Returns one page of period rows, with lPage and the reporting page size passed through
        /// to DataMethods. When comparing, the percentage columns start as 0.0 placeholders in the
        /// SQL and are then filled row by row here.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
	        Recordset oRs1;
	        string sSQL = "";
	        int lPageSize;
	        string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
	        string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValues)
            {
                case "0":		// Umsaetze nach Periode
                    // Every row of tdPeriods in the chosen year gets its quantity and turnover
                    // from correlated subqueries. A period with no statistics still appears, with
                    // NULL sums.
                    sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0)
                        + ")) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0)
                        + ") " + sCurrencyMultiplier + ") AS SumTurnover FROM tdPeriods "
                        + "WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
                    break;
                case "1":		// Check Purchases vs Jahr-Werte
                case "2":       // Check Purchases vs Plan-Werte
                    // Mode 0 of msGetQuerySub reads actual figures. Passing cboCompareValues as
                    // the mode reads either the prior year (1) or the budget table (2) for the
                    // comparison column.
                    sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0)
                                                        + ")) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity",System.Convert.ToInt16(sCompareValues))
                                                        + ")) AS SumQuantityBudget,";
                    // The placeholder column is only selected when a comparison mode is set,
                    // because it has to exist in the recordset before the loop below can write
                    // into it.
                    if (sCompareMode != "0")
                        sSQL = sSQL + " CONVERT(Money,0.0) AS CompQuantity,";
                    sSQL = sSQL + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0)
                        + ") " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", System.Convert.ToInt16(sCompareValues))
                        + ") " + sCurrencyMultiplier + ") AS SumTurnoverBudget";
                    if (sCompareMode != "0")
                        sSQL = sSQL + ", CONVERT(Money,0.0) AS CompTurnover";
                    sSQL = sSQL + " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
                    break;
            }
            
            // With no case matched, sSQL stays empty, and that empty string is what gets passed on
            // here.
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            if (sCompareValues != "0" && sCompareMode != "0")
            {
                // For lPage -1, the recordset is swapped for a copy from
                // DataTools.grsCopyRecordset before the comparison values are written, so the
                // writes go to the copy.
                if (lPage == -1)
                {
                    oRs1 = DataTools.grsCopyRecordset(oRs);
                    oRs = null;
                    oRs = oRs1;
                }
                // Fills CompQuantity and CompTurnover on every row through mcCompare. The loop
                // then rewinds, so the caller gets the recordset at its first row.
                while (!oRs.EOF)
                {
                    oRs.get_Fields("CompQuantity").Value = mcCompare(oRs.get_Fields("SumQuantity").cValue, oRs.get_Fields("SumQuantityBudget").cValue, sCompareMode);
                    oRs.get_Fields("CompTurnover").Value = mcCompare(oRs.get_Fields("SumTurnover").cValue, oRs.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
                    oRs.MoveNext();
                }
                oRs.MoveFirst();
            }
            return oRs;
        }

        /// <summary>
        /// Builds the totals row. The first query sums actual figures over the selected year. A
        /// second query, run only when comparing, sums either the prior year or the budget table.
        /// The cells are added in the same order as the header columns.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter oRptFooter;
            Recordset oRsWork;
	    Recordset oRsWork2 = null;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sSQL;

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Sums directly over tdStatPurchaseSupplierGroups, filtered on PurchasePeriod by year,
            // group and division. It does not go through tdPeriods as the body does.
            sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier 
                + ") AS SumTurnover FROM tdStatPurchaseSupplierGroups AS tdSub " 
                + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
            oRsWork = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            if (sCompareValues != "0")
            {
                // For "1", the period clause is shifted back one year. Any other non-zero value
                // sums the budget columns over the same year.
                if (sCompareValues == "1")
                    sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier 
                        + ") AS SumTurnover FROM tdStatPurchaseSupplierGroups AS tdSub " 
                        + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
                else
                    sSQL = "SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier 
                        + ") AS SumTurnover FROM tdBudgetPurchaseSupplierGroups AS tdSub " 
                        + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
                // oRsWork2 is only assigned here, and every later read of it sits behind the same
                // sCompareValues != "0" test.
                oRsWork2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            }
            oRptFooter = new wfIRptInterface.clsRptFooter();
            // An empty cell sits under the period column, and "Gesamt" sits under the description
            // column.
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            // Quantity totals, including their comparison and percentage cells, are only added
            // when the SingleQuantities property is non-zero.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(oRsWork.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(oRsWork2.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRsWork.get_Fields("SumQuantity").cValue, oRsWork2.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
                }
            }
            oRptFooter.gAddItem(StringFunctions.Format(oRsWork.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(oRsWork2.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
                if (sCompareMode != "0")
                    oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRsWork.get_Fields("SumTurnover").cValue, oRsWork2.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            }
            return oRptFooter;
        }
        /// <summary>
        /// Counts the chosen year's rows in tdPeriods and rounds up to whole pages. For example, 25
        /// periods with a page size of 10 gives (25-1)/10+1 = 3 pages, and 0 periods gives 0 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lCount;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false));
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Turns cboYear into a range on seven-digit period numbers. For example, 2023 gives
        /// &gt;=2023000 AND &lt;2024000, and with bPrevYear it gives &gt;=2022000 AND &lt;2023000.
        /// bPurchasePeriods picks the PurchasePeriod column of the statistics tables instead of the
        /// Period column of tdPeriods.
        /// </summary>
        private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bPurchasePeriods, bool bPrevYear)
        {
            int lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));

            if (bPrevYear)
                lYear--;

            if (bPurchasePeriods)
                return " PurchasePeriod>=" + lYear.ToString() + "000 AND PurchasePeriod<" + (lYear + 1).ToString() + "000";
            else
                return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
        }

        /// <summary>
        /// Builds the correlated subquery for one column. Mode 2 switches to the budget table and
        /// its Budget column. Mode 1 matches each period to the same period one year earlier, so
        /// period 2023005 matches PurchasePeriod 2022005, because 2022005 + 1000 = 2023005.
        /// </summary>
        private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode)
        {
            string sSQL;
            string sTable;
            
            if (nMode == 2)
            {
                sField = sField + "Budget";
                sTable = "tdBudgetPurchaseSupplierGroups";
            }
            else
                sTable = "tdStatPurchaseSupplierGroups";

            sSQL = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
            if (nMode == 1)
                sSQL = sSQL + " WHERE tdPeriods.Period = tdSub.PurchasePeriod+1000 ";
            else
                sSQL = sSQL + " WHERE tdPeriods.Period = tdSub.PurchasePeriod ";
            // The group and division conditions begin with " AND", so they need the WHERE
            // condition written just before them.
            sSQL = sSQL + msGetClauseSub(oClientInfo, sParams);
            return sSQL;
        }

        /// <summary>
        /// Returns extra conditions, each prefixed with " AND", or an empty string. With
        /// chkSubGroups set, the group and every group whose SupplierGroupTree starts with the
        /// group's tree value are included. If the group has no tree value, only exact equality is
        /// used. The division filter applies unless chkAllDivisions is set.
        /// </summary>
        private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            string sSupplierGroup;
            string sTree;
            string sClause = "";
            
            sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (sSupplierGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = " AND tdSub.SupplierGroup=" + sSupplierGroup.gs2Sql();
                else
                {
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql(), "");
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = " AND tdSub.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sTree + "%").gs2Sql() + ")";
                    else
                        sClause = " AND tdSub.SupplierGroup=" + sSupplierGroup.gs2Sql();
                }
            }

            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = sClause + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
            return sClause;
        }

        /// <summary>
        /// Returns "" when the chosen currency is the internal unit. Otherwise it returns " *
        /// factor", which callers place inside the turnover CONVERT. The factor always uses the
        /// client's current period, not the report year.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string nCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string nCurrencyIntern;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            nCurrencyIntern = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (nCurrency == nCurrencyIntern)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, nCurrencyIntern, 0, nCurrency, 0));
        }

        /// <summary>
        /// Mode "1" gives cData as a percentage of cDataComp, and mode "2" gives the percentage
        /// difference. For 120 against 100, that is 120 and 20. Any other mode, or a zero
        /// comparison value that makes the decimal division throw, returns 0.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return (cData * 100 / cDataComp);
                    case "2":
                        return ((cData - cDataComp) * 100 / cDataComp);
                }
            }
            catch { }
            return 0;
        }

        private bool mbQuantity(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Returns style 8 when SingleQuantities is 0 and 0 otherwise. The header passes it for
        /// every quantity column.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return 8;
            else
                return 0;
        }
    }
}
