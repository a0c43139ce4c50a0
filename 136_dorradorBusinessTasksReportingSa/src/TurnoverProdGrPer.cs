/*
 * Builds a sales-statistics report of turnover per product group, with one row per period of a
 * chosen year and, if requested, prior-year or budget figures beside it. Every method reads its
 * options by key from the same XML parameter string. Caption, header, body and footer are built by
 * separate calls, so the same compare-mode and rise-mode switches must pick matching columns in
 * each. Body rows come from correlated subqueries run against tdPeriods, and footer totals come
 * from separate aggregate queries. Both share msGetClauseSub's filters and
 * msGetCurrencyMultiplier's factor, and the percentage columns are computed in C# by mcCompare
 * after the data is loaded.
 */
using System;
using System.Collections.Generic;
using wfIRptI = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Implements the reporting interface; the host calls each member with the same ClientInfo and
    /// XML parameters and assembles caption, header, paged body and footer itself.
    /// </summary>
    public class TurnoverProdGrPer : wfIRptI.IRptInterface
    {
        #region IRptInterface Implementations
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string invariantCaption;
            // Compare mode "0" means no comparison, "1" means previous year and "2" means budget;
            // these three values drive the extra columns everywhere below.
            string compareValuesMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string productGroupName = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");

            // The German caption is translated first and only then is $1 replaced, so the
            // dictionary key stays constant whatever group name is chosen.
            if (productGroupName.bIsNotNullOrEmpty())
                invariantCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Artikelgruppe $1 nach Perioden "), "$1", productGroupName, true);
            else 
                invariantCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Artikelgruppen nach Perioden");

            if (compareValuesMode != "0") 
            {
			    // Puts a `<BR>` tag before the comparison phrase, so it starts on a second caption
			    // line.
			    invariantCaption += "<BR>";
                if (compareValuesMode == "1")
                    invariantCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else
                    invariantCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }

            string currencyName = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate info uses the client's current period, not the selected year, which matches
            // how msGetCurrencyMultiplier picks its rate.
            string currRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, currencyName, 0);
			// For example, currency "EUR" with no rate info gives " (in EUR )"; with rate info it
			// gives " (in EUR - Kurs: <info> )", with the words translated.
			invariantCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + currencyName;
            if (currRateInfo.bIsNotNullOrEmpty())
                invariantCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + currRateInfo;
            invariantCaption += " )";
            return invariantCaption;
        }

        /// <summary>
        /// Returns an empty string for every info-string kind.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptI.PublicEnums.wfEnumRptInfoStrings nInfoString)
        { return ""; }

        public wfIRptI.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
			string invariantHeaderItem;
            // A style of 0 leaves the column visible. Without the SalesRevenue permission, every
            // revenue column in every mode is hidden through this one value.
            wfIRptI.PublicEnums.wfEnumStyles nProfitColumnsStyle = 0;

            // When the rise mode is not "0", a "%" column follows each actual/comparison pair,
            // matching the Comp* fields that grsGetRptBody adds.
            bool bRiseRateColumns = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nProfitColumnsStyle = wfIRptI.PublicEnums.wfEnumStyles.stlHide;

            wfIRptI.clsRptHeader oRptHeader = new wfIRptI.clsRptHeader();
            // Mode "0" yields 5 columns; modes "1" and "2" yield 8, or 11 with "%" columns. The
            // order must match the body's SQL field order (Period, PeriodDesc, SumQuantity,
            // SumQuantityBudget, CompQuantity, SumTurnover, ...). An unknown mode adds no columns.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    //Periode
                    invariantHeaderItem = "Periode";
                    // Widths are passed as strings; the description column gets "*", and the fixed
                    // columns are 100 here but 70 and 60 in the compare modes.
                    oRptHeader.gAddItem("100", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    invariantHeaderItem = "Bezeichnung";
                    oRptHeader.gAddItem("*", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    //Menge
                    invariantHeaderItem = "Menge";
                    // mnQuantityStyle hides the quantity column when the SingleQuantities property
                    // is 0, but the column is still added, so the column positions do not change.
                    oRptHeader.gAddItem("100", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));

                    //Umsatz
                    invariantHeaderItem = "Umsatz";
                    oRptHeader.gAddItem("100", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);

                    //Roherlös
                    invariantHeaderItem = "Roherlös";
                    oRptHeader.gAddItem("100", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);

                    break;
                case "1":
                    //Periode
                    invariantHeaderItem = "Periode";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    invariantHeaderItem = "Bezeichnung";
                    oRptHeader.gAddItem("*", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    //Menge
                    invariantHeaderItem = "Menge";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));
                    
                    invariantHeaderItem = "Vergl.Menge";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));

                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        // This "%" column uses the quantity style, so it is hidden together with
                        // the quantity columns.
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));
                    }

                    //Umsatz
                    invariantHeaderItem = "Umsatz";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);

                    invariantHeaderItem = "Vergl.Umsatz";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);

                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                    }

                    //Roherlös
                    invariantHeaderItem = "Roherlös";
                    // The actual and comparison revenue columns and their "%" column all share
                    // nProfitColumnsStyle.
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);

                    invariantHeaderItem = "Vergl.Erlös";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);

                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);
                    }
                    break;
                case "2":
                    //Periode
                    invariantHeaderItem = "Periode";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    invariantHeaderItem = "Bezeichnung";
                    oRptHeader.gAddItem("*", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligLeft);

                    //Menge
                    invariantHeaderItem = "Menge";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));
                    
                    invariantHeaderItem = "Planmenge";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));
                    
                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", mnQuantityStyle(oClientInfo));
                    }

                    //Umsatz
                    invariantHeaderItem = "Umsatz";

                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                    invariantHeaderItem = "Planumsatz";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);

                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                    }

                    //Roherlös
                    invariantHeaderItem = "Roherlös";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);

                    invariantHeaderItem = "Planerlös";
                    oRptHeader.gAddItem("70", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);

                    if (bRiseRateColumns)
                    {
                        invariantHeaderItem = "%";
                        oRptHeader.gAddItem("60", invariantHeaderItem, wfIRptI.PublicEnums.wfEnumAligns.aligRight, "", (int)nProfitColumnsStyle);
                    }
                    break;
            }
            // Captions are stored as German text and translated in a single pass here, so every
            // column must be added before this call.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rstBuffer, rst;
            string invariantSQL = "";
            int lPageSize;
            // The same two keys are read again here; they must give the same layout the header
            // built.
            string compareValuesMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string compareRiseMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			// The same reporting page size is used by glGetRptPageCount, so page numbers agree
			// between the two.
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			
            // The multiplier is appended after each money subquery, inside CONVERT, and never to
            // quantities. For example, a turnover sum of 1000 with " * 1.25" gives 1250; when the
            // currency matches, it is empty and the sum is left unchanged.
            string currencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (compareValuesMode)
            {
                // No data comparison
                case "0" :
                       // Each tdPeriods row in the year range gets scalar subqueries, so periods
                       // with no sales rows still appear, with SUM yielding NULL.
                       invariantSQL =
                            "SELECT Period,PeriodDesc,  " +
                            "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, " +
                            "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + currencyMultiplier + ") AS SumTurnover, " +
                            "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + currencyMultiplier + ") AS SumRevenue " +
				            "FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false)  +
                            " ORDER BY Period";
                        break;
                // last year || budget
                case "1" :
                // Modes "1" and "2" share one query; Convert.ToInt16 passes 1 or 2 as nMode, so
                // msGetQuerySub either shifts the period match by a year or switches to the budget
                // table.
                case "2" :
                    // Zusatzdaten um die VorjahresDaten erweitern
                    invariantSQL =
                        "SELECT Period,PeriodDesc,  " +
                        "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, " +
                        "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(compareValuesMode)) + ") ) AS SumQuantityBudget,";
                    // Adds zero-valued Comp* placeholder columns so the recordset has fields to
                    // overwrite in the loop below; they are present only when the header also
                    // shows "%" columns.
                    if (compareRiseMode != "0")
                        invariantSQL += " CONVERT(Money,0.0) AS CompQuantity,";
                    // Vorjahres-SOLL-Turnover
                    invariantSQL +=
                        " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + currencyMultiplier + ") AS SumTurnover, " +
                        "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(compareValuesMode)) + ") " + currencyMultiplier + ") AS SumTurnoverBudget,";
                    if (compareRiseMode != "0")
                        invariantSQL += " CONVERT(Money,0.0) AS CompTurnover,";
                    // Vorjahres-SOLL-Revenue
                    invariantSQL +=
                        " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + currencyMultiplier + ") AS SumRevenue, " +
                        "CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", Convert.ToInt16(compareValuesMode)) + ") " + currencyMultiplier + ") AS SumRevenueBudget";
                    if (compareRiseMode != "0")
                        invariantSQL += ", CONVERT(Money,0.0) AS CompRevenue";
                    invariantSQL += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false)  + " ORDER BY Period";
                    break;
            }
			
            // Fetches only page lPage of the ordered result; the percentages are then computed for
            // that page's rows alone.
            rstBuffer = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, invariantSQL);
            if ((compareValuesMode != "0") && (compareRiseMode != "0"))
            {
                // When lPage is -1, the loaded recordset is replaced by a copy from
                // DataTools.grsCopyRecordset before the Comp fields are written.
                if (lPage == -1)
                {
                    rst = DataTools.grsCopyRecordset(rstBuffer);
                    rstBuffer = null;
                    rstBuffer = rst;
                }
                // Walks every row to fill the percentages, then MoveFirst rewinds so the caller
                // reads from the first row.
                while (!rstBuffer.EOF)
                {
                    // For example, quantity 120 against comparison 100 gives 120 in rise mode "1"
                    // and 20 in mode "2"; a comparison of 0 gives 0.
                    rstBuffer.get_Fields("CompQuantity").Value = mcCompare(rstBuffer.get_Fields("SumQuantity").cValue, rstBuffer.get_Fields("SumQuantityBudget").cValue, compareRiseMode);
                    rstBuffer.get_Fields("CompTurnover").Value = mcCompare(rstBuffer.get_Fields("SumTurnover").cValue, rstBuffer.get_Fields("SumTurnoverBudget").cValue, compareRiseMode);
                    rstBuffer.get_Fields("CompRevenue").Value = mcCompare(rstBuffer.get_Fields("SumRevenue").cValue, rstBuffer.get_Fields("SumRevenueBudget").cValue, compareRiseMode);
                    rstBuffer.MoveNext();
                }
                rstBuffer.MoveFirst();
            }
            return rstBuffer;
        }

        public wfIRptI.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptI.clsRptFooter oRptFooter;
            Recordset rst;
            Recordset oRstFooter2 = null;
            string compareValuesMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string compareRiseMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string invariantSQL;
            string currencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // The actual totals are summed directly over the stat table for the year's SalesPeriod
            // range. The alias tdSub is required because msGetClauseSub prefixes every column with
            // it and starts with " AND".
            invariantSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + currencyMultiplier + ") AS SumTurnover, " +
                    "CONVERT(Money,SUM(Revenue) " + currencyMultiplier + ") AS SumRevenue " +
			        "FROM tdStatSalesProductGroups AS tdSub " +
			        " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
			        
            rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, invariantSQL);
            
            // The comparison totals go into a second recordset, which is only filled, and only
            // read, when the compare mode is not "0".
            if (compareValuesMode != "0")
            {
                switch (compareValuesMode)	// CompareMode Y-1, Budget
                {
                    // Previous year: bPrevYear moves the range back a year, so for year Y it sums
                    // SalesPeriod values from (Y-1)000 up to Y000, on the same stat table.
                    case "1":
                        invariantSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + currencyMultiplier + ") AS SumTurnover, " +
                                "CONVERT(Money,SUM(Revenue) " + currencyMultiplier + ") AS SumRevenue " +
					            "FROM tdStatSalesProductGroups AS tdSub " +
					            " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
                        break;
                    // Every other nonzero mode, including "2", sums the *Budget fields of the
                    // budget table for the selected year itself.
                    default:
                        invariantSQL = "SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + currencyMultiplier + ") AS SumTurnover, " +
                                "CONVERT(Money,SUM(RevenueBudget) " + currencyMultiplier + ") AS SumRevenue " +
						        "FROM tdBudgetSalesProductGroups AS tdSub " +
					            " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
                        break;
                }
                oRstFooter2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, invariantSQL);
            }

            oRptFooter = new wfIRptI.clsRptFooter();
            // The first two items fill the period and description columns: a blank, then the
            // translated "Gesamt" label.
            oRptFooter.gAddItem("", wfIRptI.PublicEnums.wfEnumAligns.aligRight);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
            // Footer quantity items are added only when SingleQuantities is nonzero, while the
            // header always adds the quantity column and hides it by style instead.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rst.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                if (compareValuesMode != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(oRstFooter2.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                    if (compareRiseMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rst.get_Fields("SumQuantity").cValue, oRstFooter2.get_Fields("SumQuantity").cValue, compareRiseMode), "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                }
            }

            oRptFooter.gAddItem(StringFunctions.Format(rst.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
            if (compareValuesMode != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(oRstFooter2.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                if (compareRiseMode != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rst.get_Fields("SumTurnover").cValue, oRstFooter2.get_Fields("SumTurnover").cValue, compareRiseMode), "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                }
            }

            // Revenue totals are added only with the SalesRevenue permission, the same check that
            // hides the header's revenue columns.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rst.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                if (compareValuesMode != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(oRstFooter2.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                    if (compareRiseMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rst.get_Fields("SumRevenue").cValue, oRstFooter2.get_Fields("SumRevenue").cValue, compareRiseMode), "#,##0.00"), wfIRptI.PublicEnums.wfEnumAligns.aligRight);
                }
            }
            return oRptFooter;
        }
        #endregion

        #region IRptInterface GetPageCount
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lRecCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false), "*");
            // Ceiling division, for example 45 periods with page size 20 gives (44/20)+1 = 3
            // pages; no periods gives 0. It counts the tdPeriods rows under the same clause the
            // body query uses.
            if (lRecCount > 0)
                return ((lRecCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        #endregion
        #region IRptInterface GetGroupFooter
        /// <summary>
        /// The report has no groups, so it returns null for every group value.
        /// </summary>
        public wfIRptI.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        { return null; }
        #endregion

        #region private functions

        // Return Clause for the periods of the selected year or its previous year

        private string msGetPeriodClause(ClientInfo oClientInfo, string invariantParams, bool bSalesPeriods, bool bPrevYear)
        {
            // Periods are treated as year*1000 plus an index, for example year Y gives the range
            // Y000 to (Y+1)000 exclusive. glCInt turns the cboYear text into the year number.
            int lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(invariantParams, "cboYear", ""));
            if (bPrevYear)
                lYear--;
            // The SalesPeriod column is used for the stat and budget tables, and Period for
            // tdPeriods.
            if (bSalesPeriods)
                return " SalesPeriod>=" + lYear.ToString() + "000 AND SalesPeriod<" + (lYear + 1).ToString() + "000";
            else
                return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
        }

        private string msGetQuerySub(ClientInfo oClientInfo, string invariantParams, string sField, Int16 nMode)
        {
            string sSub, tableName;
            // In mode 2, "Budget" is added to the field name, for example "Turnover" becomes
            // "TurnoverBudget", and the budget table is read; modes 0 and 1 read the stat table.
            if (nMode == 2)
            {
                sField = sField + "Budget";
                tableName = "tdBudgetSalesProductGroups";
            }
            else
                tableName = "tdStatSalesProductGroups";
			sSub = " SELECT SUM(" + sField + ") FROM " + tableName +" AS tdSub";
            // Correlates with the unaliased outer tdPeriods row. In mode 1, a row for period P
            // sums sales whose SalesPeriod+1000 equals P, which is the same period one year
            // earlier.
            if (nMode == 1)		// vorjahr
                sSub = sSub + " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
            else
                sSub = sSub + " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
            // The filter fragment starts with " AND", so it relies on the WHERE just built.
            sSub = sSub + msGetClauseSub(oClientInfo, invariantParams);
            return sSub;
        }

        private string msGetClauseSub(ClientInfo oClientInfo, string invariantParams)
        {
            // The returned fragment always holds at least the CombinationsMark condition, so it is
            // never empty.
            string invariantGroupName, invariantChildreen;
            string invariantClause = "";
            
            invariantGroupName = XmlFunctions.gsGetXMLText(invariantParams, "cboProductGroup", "");
            if (invariantGroupName.bIsNotNullOrEmpty())
            {
                // With chkSubGroups empty, only the named group itself is matched.
                if (XmlFunctions.gsGetXMLText(invariantParams, "chkSubGroups", "").bIsNullOrEmpty())
                    invariantClause = " AND tdSub.ProductGroup=" + invariantGroupName.gs2Sql();
                else
                {
                    // Reads the group's ProductGroupTree value and then matches every group whose
                    // tree value starts with it, the group itself included; an empty tree value
                    // falls back to the exact name.
                    invariantChildreen = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + invariantGroupName.gs2Sql());
                    if (invariantChildreen.bIsNotNullOrEmpty())
                        invariantClause = " AND tdSub.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (invariantChildreen + "%").gs2Sql() + ")";
                    else
                        invariantClause = " AND tdSub.ProductGroup=" + invariantGroupName.gs2Sql();
                }
            }
            
            // An empty chkSplitSets keeps CombinationsMark 0, 1 or NULL; when it is set, it keeps
            // 0, 2 or NULL instead.
            if (XmlFunctions.gsGetXMLText(invariantParams, "chkSplitSets", "").bIsNullOrEmpty())
            	invariantClause = invariantClause + " AND (tdSub.CombinationsMark=0 OR tdSub.CombinationsMark=1 OR tdSub.CombinationsMark IS NULL)";
            else
            	invariantClause = invariantClause + " AND (tdSub.CombinationsMark=0 OR tdSub.CombinationsMark=2 OR tdSub.CombinationsMark IS NULL)";
                    
            // consider divisions?
            if (XmlFunctions.gsGetXMLText(invariantParams, "chkAllDivisions", "").bIsNullOrEmpty())
                invariantClause = invariantClause + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
            // Used by both the body subqueries and the footer totals, so both filter the same
            // rows.
            return invariantClause;
        }

        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string invariantParams)
        {
            string currencyNameTarget;
            string currencyNameSource;
            int lPeriod;
            currencyNameTarget = XmlFunctions.gsGetXMLText(invariantParams, "cboCurrency", "");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            // The internal currency and the rate both come from the client's current period, not
            // from the report year.
            currencyNameSource = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            // When the target equals the internal currency, an empty string is returned, so the
            // SQL sums stay unscaled; otherwise the result is " * <factor>", formatted with
            // DataTypeFunctions.Str.
            if (currencyNameTarget == currencyNameSource)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, currencyNameSource, 0, currencyNameTarget, 0));
        }
                
        /// <summary>
        /// Mode "1" gives the value as a percentage of the comparison value, and mode "2" gives the
        /// percent change. For example, 150 against 120 gives 125 and 25. A comparison of 0 throws,
        /// the exception is caught and 0 is returned, and any other mode also returns 0.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            try
            {
                switch(sCompareMode)	// Mode - RateInPercent, RateRisePercent
                {
                    case "1":	// Rate in %
                        return (cData * 100) / cDataComp;
                    case "2":	// Rise in %
                        return ((cData - cDataComp) * 100) / cDataComp;
                }		
            }
            catch
            { }
            return 0;
        }

        private bool mbQuantity(ClientInfo oClientInfo)
        { // Mengeneinheiten Pflegen?
            // A nonzero SingleQuantities property means quantities are shown; the footer uses this
            // check.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        private int mnQuantityStyle(ClientInfo oClientInfo)
        { // Mengeneinheiten Pflegen?
            // Reads the same property as mbQuantity, but returns the hide style when it is 0; the
            // header uses this for the quantity columns and their "%" column.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return (int)wfIRptI.PublicEnums.wfEnumStyles.stlHide;
            else
                return 0;
        }
        #endregion
    }
}
