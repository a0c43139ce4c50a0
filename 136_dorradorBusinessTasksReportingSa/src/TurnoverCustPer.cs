/*
 * Builds a yearly sales report by period, for all customers or for one customer, and implements
 * IRptInterface so the report engine can ask separately for the caption, column header, paged body
 * rows, page count and totals footer. Every part reads its options from the same XML parameter
 * string. Header columns, body columns and footer cells therefore have to stay aligned for each
 * combination of cboCompareValues (0 none, 1 previous year, 2 budget) and cboCompareMode. The body
 * and footer SQL share the period clause, the customer and division filter and the currency
 * multiplier from the private helpers. In both, mcCompare turns actual and comparison figures into
 * the percentage columns.
 */
using System;

using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Has no fields, so each interface call rebuilds its SQL and settings from the parameters it
    /// is given.
    /// </summary>
    public class TurnoverCustPer : IRptInterface
    {
        //-----------------------------------------------------------------------------
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // Titel mit Filter für Druckkopf

            string sTitle;
            string sCustomerExt;
            string sCompare;

            // An empty txtCustomerExt gives the generic all-customers title; otherwise the
            // customer text goes between the two translated halves of the title.
            sCustomerExt = XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt");
            // The caption tests cboCompareValues, not cboCompareMode. The default "0" leaves out
            // the comparison text, "1" adds the previous-year wording, and any other non-zero
            // value adds the plan wording, which matches the footer's choice of comparison table.
            sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            if (sCustomerExt.bIsNullOrEmpty())
                sTitle = Dictionary.gsTranslate(oClientInfo, "Kundenumsätze nach Perioden");
            else
            {
                sTitle = Dictionary.gsTranslate(oClientInfo, "Umsätze für Kunde");
                sTitle = sTitle + " " + sCustomerExt + " " + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
            }

            if (sCompare != "0")
            {
                sTitle += "<BR>";
                if (sCompare == "1")
                    sTitle = sTitle + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else
                    sTitle = sTitle + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }

            string sCurrencyToConvert;
            string sCurrRateInfo;
            sCurrencyToConvert = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate text is taken for the client's current period, the same period
            // msGetCurrencyMultiplier uses, so the rate shown belongs to the same period as the
            // factor applied in the SQL.
            sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrencyToConvert);
            sTitle = sTitle + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrencyToConvert;
            // Without rate text, the bracket holds only the translated word and the currency code.
            if (sCurrRateInfo.bIsNotNullOrEmpty())
                sTitle = sTitle + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
            sTitle += " )";

            return sTitle;
        }

        //-----------------------------------------------------------------------------
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // No info strings are provided; every nInfoString value gets the empty string.
            return "";
        }

        //-----------------------------------------------------------------------------
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeaderItem roItem;
            clsRptHeader roHeader;
            string sCompare;
            bool bShowPercent;
            int lRohTurnStyle = 0;

            // cboCompareMode only switches the percent columns on, while cboCompareValues chooses
            // the column set. The body and footer test the same two keys, so the cells line up
            // with these columns.
            sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            bShowPercent = sCompare != "0";

            // Without the SalesRevenue task permission, the revenue columns get style 8 instead of
            // 0. In that case the footer adds no revenue cells.
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                lRohTurnStyle = 8;

            roHeader = new clsRptHeader();
            // Each case declares its columns in the body's SELECT order: period and description
            // first. Quantity, turnover and revenue follow, each as the actual value, then the
            // comparison value, then a percent column when bShowPercent is set. An unknown
            // cboCompareValues value adds no columns.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    roHeader.gAddItem("100", "Periode");
                    roHeader.gAddItem("*", "Bezeichnung");
                    // mnQuantityStyle gives style 8 when SingleQuantities is 0 and 20 otherwise.
                    // The footer adds its quantity cell only in the second case, through
                    // mbQuantity.
                    roItem = roHeader.goAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    // Uses the same pattern as the footer's quantity total, so rows and total show
                    // the same precision.
                    roItem.sNumberFormat = "#,##0.####";
                    roHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    roHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    break;

                case "1":
                    // Widths shrink to 70 and 60 to make room for the extra comparison and percent
                    // columns.
                    roHeader.gAddItem("70", "Periode");
                    roHeader.gAddItem("*", "Bezeichnung");
                    roItem = roHeader.goAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roItem.sNumberFormat = "#,##0.####";
                    // Filled from the body column SumQuantityBudget, which for cboCompareValues 1
                    // holds statistics shifted by one year, not budget data.
                    roItem = roHeader.goAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roItem.sNumberFormat = "#,##0.####";
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    roHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    roHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    roHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    break;

                case "2":
                    roHeader.gAddItem("70", "Periode");
                    roHeader.gAddItem("*", "Bezeichnung");
                    roItem = roHeader.goAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roItem.sNumberFormat = "#,##0.####";
                    // In case 2 the comparison columns come from the Budget fields of
                    // tdBudgetSalesCustomers, through msGetQuerySub with nMode 2.
                    roItem = roHeader.goAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roItem.sNumberFormat = "#,##0.####";
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    roHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    roHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    roHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    roHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    if (bShowPercent)
                        roHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", lRohTurnStyle);
                    break;
            }

            // Translates all captions in one pass, after every column has been added.
            roHeader.gbTranslateDescriptions(oClientInfo);

            return roHeader;
        }

        //-----------------------------------------------------------------------------
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            //hier muss das Recordset zurückgegeben werden,  das im Ausdruck verarbeitet wird
            Recordset rsRec = null;
            Recordset rsRec1;
            string sSQL = "";
            int lPageSize;
            string sCompareValues;
            string sCompareMode;
            string sCurrencyMultiplier;

            // cboCompareValues is also converted into the nMode of msGetQuerySub, so its values 1
            // and 2 must keep matching that method's modes.
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");         //0=keinVergleich, 1=%, 2=Differenz in %

            // This is the same reporting page size that glGetRptPageCount divides by, so the page
            // numbers it reports match the pages fetched here.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The multiplier text is placed inside CONVERT for turnover and revenue only;
            // quantities are never converted.
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValues)
            {
                case "0":
                    // Returns one row per tdPeriods row in the chosen year. Each sum is a
                    // correlated subquery matched on tdPeriods.Period, so periods without sales
                    // still appear, with NULL sums.
                    sSQL = " SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity") + ") ) AS SumQuantity" +
                            ", CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover") + ") " + sCurrencyMultiplier + ") AS SumTurnover" +
                            ", CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue") + ") " + sCurrencyMultiplier + ") AS SumRevenue FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams) +
                            " ORDER BY Period";
                    break;
                case "1":
                case "2":
                    // The comparison columns reuse the base field names with
                    // Convert.ToInt16(sCompareValues) as the mode: 1 yields the previous year's
                    // statistics and 2 the budget. Both are still named ...Budget.
                    sSQL = " SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity") + ") ) AS SumQuantity" +
                            ", CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompareValues)) + ") ) AS SumQuantityBudget,";
                    // CompQuantity, CompTurnover and CompRevenue start as zero in SQL so the
                    // recordset has columns for the loop below to write into. They are selected
                    // exactly when cboCompareMode is non-zero, the same condition under which the
                    // loop writes them.
                    if (sCompareMode != "0")
                        sSQL += " CONVERT(Money,0.0) AS CompQuantity,";
                    sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover") + ") " + sCurrencyMultiplier + ") AS SumTurnover" +
                            ", CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompareValues)) + ") " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
                    if (sCompareMode != "0")
                        sSQL += " CONVERT(Money,0.0) AS CompTurnover,";
                    sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue") + ") " + sCurrencyMultiplier + ") AS SumRevenue" +
                            ", CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", Convert.ToInt16(sCompareValues)) + ") " + sCurrencyMultiplier + ") AS SumRevenueBudget";
                    if (sCompareMode != "0")
                        sSQL += ", CONVERT(Money,0.0) AS CompRevenue";
                    sSQL += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams) +
                            " ORDER BY Period";
                    break;
            }

            // Fetches the requested page with the same lPageSize as the page count; lPage -1 gets
            // extra handling below.
            rsRec = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

            // Percentages are computed here in C# through mcCompare, which turns a zero comparison
            // value into 0 instead of a division error.
            if (sCompareValues != "0" && sCompareMode != "0")
            {
                //in dem Fall muss über dass Recordset gelaufen werden und verglichen werden
                if (lPage == -1)
                {
                    //es muss in dem Fall vorher eine neue Kopie des Recordsets gemacht werden,  damit auch tatsächlich die Daten
                    //aus der Datenbank ermittelt werden
                    rsRec1 = DataTools.grsCopyRecordset(rsRec);
                    // rsRec now points at the copy, so the loop writes into the copy and the
                    // method returns it.
                    rsRec = null;
                    rsRec = rsRec1;
                }

                // Each row gets its three comparison values from its own actual and comparison
                // sums. For example, SumTurnover 120 against SumTurnoverBudget 100 gives
                // CompTurnover 120 in mode 1 and 20 in mode 2.
                while (!rsRec.EOF)
                {
                    rsRec.get_Fields("CompQuantity").Value = mcCompare(rsRec.get_Fields("SumQuantity").cValue, rsRec.get_Fields("SumQuantityBudget").cValue, sCompareMode);
                    rsRec.get_Fields("CompTurnover").Value = mcCompare(rsRec.get_Fields("SumTurnover").cValue, rsRec.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
                    rsRec.get_Fields("CompRevenue").Value = mcCompare(rsRec.get_Fields("SumRevenue").cValue, rsRec.get_Fields("SumRevenueBudget").cValue, sCompareMode);
                    rsRec.MoveNext();
                }

                // The loop leaves the cursor at EOF, so it is moved back to the first row before
                // the caller reads it.
                rsRec.MoveFirst();
            }

            return rsRec;
        }

        //-----------------------------------------------------------------------------
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter roFooter;
            Recordset rsRecord;
            Recordset rsRecordComp = null;
            string sSQL;
            string sCompareValues;
            string sCompareMode;
            string sCurrencyMultiplier;

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");         //0=keinVergleich, 1=%, 2=Differenz in %
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Totals are summed straight from tdStatSalesCustomers over the whole year, with the
            // same customer and division filter, so they cover all pages regardless of which page
            // is printed.
            sSQL = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover" +
                    ", CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS tdSub " +
                    " WHERE " + msGetPeriodClause(oClientInfo, sParams, true) + msGetClauseSub(oClientInfo, sParams);
            rsRecord = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (sCompareValues != "0")
            {
                // Previous-year totals use the same table with the year moved back one through
                // bPrevYear; budget totals read the Budget fields of tdBudgetSalesCustomers for
                // the selected year. Both alias their sums with the actual column names, so the
                // cell code below reads the same fields from either recordset.
                if (sCompareValues == "1")
                    sSQL = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover" +
                            ", CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS tdSub " +
                            " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
                else
                    sSQL = " SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover" +
                            ", CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesCustomers AS tdSub " +
                            " WHERE " + msGetPeriodClause(oClientInfo, sParams, true) + msGetClauseSub(oClientInfo, sParams);

                rsRecordComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            }

            roFooter = new clsRptFooter();
            // Footer cells are positional. An empty cell sits under the period column and the
            // translated total label under the description, followed by the value cells in header
            // order.
            roFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            roFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            // Quantity cells appear only when SingleQuantities is non-zero, the case in which
            // mnQuantityStyle gives the header's quantity columns style 20.
            if (mbQuantity(oClientInfo))
            {
                roFooter.gAddItem(rsRecord.get_Fields("SumQuantity").cValue.Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareValues != "0")
                {
                    roFooter.gAddItem(rsRecordComp.get_Fields("SumQuantity").cValue.Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    // Follows the same rule as bShowPercent in the header. Here mcCompare gets
                    // whole-year totals: for example, 500 against 400 gives 25 in mode 2.
                    if (sCompareMode != "0")
                        roFooter.gAddItem(mcCompare(rsRecord.get_Fields("SumQuantity").cValue, rsRecordComp.get_Fields("SumQuantity").cValue, sCompareMode).Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                }
            }
            // Turnover totals use two decimals, unlike the four allowed for quantities.
            roFooter.gAddItem(rsRecord.get_Fields("SumTurnover").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            if (sCompareValues != "0")
            {
                roFooter.gAddItem(rsRecordComp.get_Fields("SumTurnover").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareMode != "0")
                    roFooter.gAddItem(mcCompare(rsRecord.get_Fields("SumTurnover").cValue, rsRecordComp.get_Fields("SumTurnover").cValue, sCompareMode).Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            }
            // Without the SalesRevenue permission no revenue cells are added at all, while the
            // header keeps those columns but with style 8.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                roFooter.gAddItem(rsRecord.get_Fields("SumRevenue").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareValues != "0")
                {
                    roFooter.gAddItem(rsRecordComp.get_Fields("SumRevenue").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (sCompareMode != "0")
                        roFooter.gAddItem(mcCompare(rsRecord.get_Fields("SumRevenue").cValue, rsRecordComp.get_Fields("SumRevenue").cValue, sCompareMode).Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                }
            }

            return roFooter;
        }

        //-----------------------------------------------------------------------------
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Counts tdPeriods rows with the same period clause as the body query, which gives the
            // number of report rows.
            int lRecCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams));
            // This is ceiling division: 25 rows with page size 10 give (24 / 10) + 1 = 3 pages,
            // and zero rows give 0 pages.
            if (lRecCount > 0)
                return ((lRecCount - 1) / lPageSize + 1);
            else
                return 0;
        }

        //-----------------------------------------------------------------------------
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The report has no grouping, so no group footer is built.
            return null;
        }



        //-----------------------------------------------------------------------------
        string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods = false, bool bPrevYear = false)
        {
            // The clause treats a period number as year * 1000 plus a sub-number, so a year bounds
            // a range of 1000 values.
            int lFromYear = XmlFunctions.gsGetXMLText(sParams, "cboYear", "").glCInt();

            if (bPrevYear)
                lFromYear--;

            // Example: cboYear 12 gives " Period>=12000 AND Period<13000", and with bPrevYear the
            // range is 11000 to 12000. bSalesPeriods switches to the SalesPeriod column of the
            // statistics and budget tables instead of Period in tdPeriods.
            if (bSalesPeriods)
                return " SalesPeriod>=" + lFromYear + "000 AND SalesPeriod<" + (lFromYear + 1) + "000";
            else
                return " Period>=" + lFromYear + "000 AND Period<" + (lFromYear + 1) + "000";
        }

        //-----------------------------------------------------------------------------
        string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode = 0)
        {
            string sWhere;
            string sTable;

            // Returns a scalar subquery that only works inside a query over tdPeriods, because its
            // WHERE refers to tdPeriods.Period. nMode 2 switches to the budget table and its
            // Budget-suffixed field, so Turnover becomes TurnoverBudget; modes 0 and 1 read the
            // statistics table.
            if (nMode == 2)
            {
                sField += "Budget";
                sTable = "tdBudgetSalesCustomers";
            }
            else
            {
                sTable = "tdStatSalesCustomers";
            }
            sWhere = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
            // nMode 1 matches each report period to the sales period one year earlier. For
            // example, period 13005 picks up SalesPeriod 12005, because 12005 + 1000 = 13005.
            if (nMode == 1)
                sWhere += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
            else
                sWhere += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
            // The appended conditions start with AND, so they need this WHERE in front of them.
            sWhere += msGetClauseSub(oClientInfo, sParams);

            return sWhere;
        }

        //-----------------------------------------------------------------------------
        string msGetClauseSub(ClientInfo oClientInfo, string sParams)
        {
            int lCustomerID;
            string sWhere = "";

            // All conditions refer to the alias tdSub, so every caller must alias its table as
            // tdSub. The result is empty or starts with " AND".
            lCustomerID = XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0").glCInt();

            if (lCustomerID != 0)       //wenn Kunden ID übergeben wird,  dann muss speziell nach dem Kunden gefiltert werden
                sWhere = " AND tdSub.CustomerID = " + lCustomerID;
            else
            {
                //Entitätsbeschränkung
                string strEntityWhereClause;
                // The entity permission clause for Customers limits rows only when no customer ID
                // is given; an empty clause adds no condition.
                strEntityWhereClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
                if (strEntityWhereClause.bIsNotNullOrEmpty())
                    sWhere = " AND tdSub.CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE " + strEntityWhereClause + ")";
            }

            // An empty chkAllDivisions restricts rows to the client's current division; any
            // non-empty value keeps all divisions.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sWhere = sWhere + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;    //nicht alle Divisions

            return sWhere;
        }

        //-----------------------------------------------------------------------------
        string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrencyToConvert;
            string sCurrencyInternal;
            int lFromPeriod;

            // Returns either an empty string or " * factor", which callers place directly after a
            // sum inside CONVERT(Money, ...).
            sCurrencyToConvert = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lFromPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyInternal = Currencies.gsCurrUnitInternal(oClientInfo, lFromPeriod);
            // No conversion happens when the requested currency equals the internal currency of
            // the current period. Otherwise the internal-to-requested factor for that period is
            // turned into text with Str().
            if (sCurrencyToConvert == sCurrencyInternal)
                return "";
            else
                return " * " + Currencies.gdCurrConvertMultiplier(oClientInfo, lFromPeriod, sCurrencyInternal, 0, sCurrencyToConvert, 0).Str();
        }

        //-----------------------------------------------------------------------------
        decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            // Mode 1 gives the actual value as a percent of the comparison value and mode 2 the
            // percent change. Any other mode, including 0, returns 0.
            switch (sCompareMode)
            {
                case "1":       //%
                    // Decimal division by zero throws DivideByZeroException, which the empty catch
                    // turns into a result of 0. For example, 90 against 120 gives 75 in mode 1 and
                    // -25 in mode 2.
                    try
                    {
                        return (cData * 100 / cDataComp);
                    }
                    catch
                    {
                    }
                    break;
                case "2":       //Differenz in %
                    try
                    {
                        return ((cData - cDataComp) * 100 / cDataComp);
                    }
                    catch
                    {
                    }
                    break;
            }
            return 0;
        }

        //-----------------------------------------------------------------------------
        bool mbQuantity(ClientInfo oClientInfo)

        {
            // Reads the same SingleQuantities property as mnQuantityStyle. The two must agree so
            // the footer adds quantity cells exactly when the header's quantity columns get style
            // 20.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        //-----------------------------------------------------------------------------
        int mnQuantityStyle(ClientInfo oClientInfo)
        {
            // This is the opposite test to mbQuantity: it returns 8 when the property is 0 and 20
            // otherwise, once for each quantity or percent column using it.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return 8;
            else
                return 20;
        }
    }
}
