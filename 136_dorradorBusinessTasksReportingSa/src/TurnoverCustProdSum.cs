/*
 * Builds a sales-statistics report of turnover per product, for one customer or for all, through
 * the report interface: caption, column header, paged body, totals footer and page count. The
 * body, footer and page count all filter with the WHERE clause from msGetClause, and the body and
 * footer convert money with the factor from msGetCurrencyMultiplier. Depending on cboPeriodSum,
 * quantity, turnover, gross revenue and revenue percent appear once per year, once per period, or
 * as a single group. Periods are seven-digit numbers, year times 1000 plus period, so 2023005 is
 * period 5 of 2023. goGetRptHeader fills the attribute fields that grsGetRptBody later splices
 * into its query, so the header must be built first on the same instance.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Main = dorrador.Sys.Main;
using Data = dorrador.Sys.Data;
using Permissions = dorrador.Sys.Permissions;
using Tools = dorrador.Sys.Tools;
using RptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Report class whose public methods take the same XML parameter string, so each method reads
    /// the controls it needs again. The only state shared between calls is held in the three
    /// attribute fields.
    /// </summary>
    public class TurnoverCustProdSum : RptInterface.IRptInterface
    {
        /// <summary>
        /// Caption text has two parts: the customer part and a currency part in brackets. The
        /// brackets close with " )", so with a currency but no rate info the caption ends in "(in
        /// &lt;currency&gt; )".
        /// </summary>
        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sCurrency;
            string sCurrRateInfo;
            // glCInt turns an empty or missing txtCustomer into 0. Zero means the report covers
            // every customer.
            int lCustomerID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomer", ""));
            if (lCustomerID != 0)
            {
                // The customer is shown by its code, and the code replaces $1 in the translated
                // caption template.
                string sCustomerDesc = Main.Entities.gsGetEntityDesc(oClientInfo, "Customers", lCustomerID, Main.PublicEnums.wfEnumEntityDescMode.Code);
                // The placeholder is replaced after translation, so the dictionary entry keeps $1
                // and can still be matched.
                sCaption = StringFunctions.Replace(Main.Dictionary.gsTranslate(oClientInfo, "Umsätze Kunde $1 nach Artikeln "), "$1", sCustomerDesc, true);
            }
            else
                sCaption = Main.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Kunden nach Artikeln");

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate info is read for the client's current period, not for the period range
            // chosen in the report.
            sCurrRateInfo = Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sCaption = sCaption + " (" + Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            // The rate part is added only when gsCurrRateInfo returns text. Otherwise the caption
            // shows the currency name alone.
            if (sCurrRateInfo.bIsNotNullOrEmpty()) sCaption += " - " + Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// This report returns an empty string for every info-string kind.
        /// </summary>
        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, RptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        //========================================================================================
        public RptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Builds the column list in a fixed order: nine descriptive product columns, then four
            // value columns per year, per period or once, then attribute columns. goGetRptFooter
            // adds nine fixed items before its totals so that they line up with the descriptive
            // columns.
            RptInterface.clsRptHeader oHeader;

            // Quantity, turnover and revenue start visible (style 0), while revenue percent starts
            // hidden. The checkboxes below can then hide the first three.
            RptInterface.PublicEnums.wfEnumStyles nRevenueStyle = 0;
            RptInterface.PublicEnums.wfEnumStyles nRevenuePercentStyle = RptInterface.PublicEnums.wfEnumStyles.IsHidden;
            RptInterface.PublicEnums.wfEnumStyles nTurnoverStyle = 0;
            RptInterface.PublicEnums.wfEnumStyles nQuantityStyle = 0;

            //Jump over the headers that are hidden
            bool bShowTurnoverColumn = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowTurnoverCol", ""));
            // gbCBool of an empty string is treated as unchecked here, so a column whose checkbox
            // is missing from sParams is hidden.
            if (!bShowTurnoverColumn) nTurnoverStyle = RptInterface.PublicEnums.wfEnumStyles.IsHidden;

            bool bShowQuantityColumn = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowQuantityCol", ""));
            if (!bShowQuantityColumn) nQuantityStyle = RptInterface.PublicEnums.wfEnumStyles.IsHidden;

            bool bShowRevenueCol = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowRevenueCol", ""));
            if (!bShowRevenueCol) nRevenueStyle = RptInterface.PublicEnums.wfEnumStyles.IsHidden;

            // Without the SalesRevenue task permission, both revenue styles are set to IsPublic.
            // This replaces whatever chkShowRevenueCol chose, and also replaces the IsHidden
            // default of the percent column.
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue",""))
            {
                nRevenueStyle = RptInterface.PublicEnums.wfEnumStyles.IsPublic;
                nRevenuePercentStyle = RptInterface.PublicEnums.wfEnumStyles.IsPublic;
            }

            oHeader = new RptInterface.clsRptHeader();
            oHeader.gAddItem("100", "Artikelnummer", RptInterface.PublicEnums.wfEnumAligns.Left);
            oHeader.gAddItem("*", "Kurzbezeichnung", RptInterface.PublicEnums.wfEnumAligns.Left);
            // These descriptive columns are added hidden. Only product number and short name are
            // shown by default.
            oHeader.gAddItem("150", "Bezeichnung", RptInterface.PublicEnums.wfEnumAligns.Left, "", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            oHeader.gAddItem("150", "Bezeichnung(Zusatz)", RptInterface.PublicEnums.wfEnumAligns.Left, "", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            oHeader.gAddItem("40", "Herstellernr.", RptInterface.PublicEnums.wfEnumAligns.Left, "", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            oHeader.gAddItem("80", "EAN", RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            // Only these two items get the extra name argument, DutyRateNumber and
            // OriginCountryDesc. The other descriptive items pass an empty string.
            oHeader.gAddItem("80", "Zolltarifnummer", RptInterface.PublicEnums.wfEnumAligns.Left, "DutyRateNumber", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            oHeader.gAddItem("80", "Ursprungsland", RptInterface.PublicEnums.wfEnumAligns.Left, "OriginCountryDesc", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);
            oHeader.gAddItem("40", "BME", RptInterface.PublicEnums.wfEnumAligns.Left, "", (int)RptInterface.PublicEnums.wfEnumStyles.IsHidden);

            string sPeriodSum = XmlFunctions.gsGetXMLText(sParams, "cboPeriodSum", "");
            string sCurrency = "";
            string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            int lPeriodFrom = 0;
            int lPeriodTo = 0;

            switch (sPeriodSum)
            {
                case "Year":
                    // In Year mode only the first four characters of each period are used. From
                    // 2022003 to 2024001 this gives years 2022 to 2024, so 3 × 4 = 12 value
                    // columns.
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    // If from is later than to, or both parse to 0, the loop adds no value
                    // columns.
                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        oHeader.gAddItem("100", "Menge " + lYear.ToString(), RptInterface.PublicEnums.wfEnumAligns.Right, "", 0 + (int)nQuantityStyle);
                        oHeader.gAddItem("100", "Umsatz " + lYear.ToString(), RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nTurnoverStyle);
                        oHeader.gAddItem("100", "Roherlös " + lYear.ToString(), RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenueStyle);
                        oHeader.gAddItem("100", "Roherlös % " + lYear.ToString(), RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenuePercentStyle);
                    }
                    break;
                case "Period":
                    // Period mode loops over every year of the range and over periods 1 to 12. It
                    // keeps only the period numbers between the full from and to values.
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // periods
                        for (int lPeriod = 1; lPeriod <= 12; lPeriod++)
                        {
                            // For example, year 2022 and period 11 give 2022011. From 2022011 to
                            // 2023002 keeps 2022011, 2022012, 2023001 and 2023002, which makes
                            // four column groups.
                            int lYearPeriodCompare = lYear * 1000 + lPeriod;
                            if (lYearPeriodCompare >= DataTypeFunctions.glCInt(sPeriodFrom) && lYearPeriodCompare <= DataTypeFunctions.glCInt(sPeriodTo))
                            {
                                string sColumnName = lYearPeriodCompare.ToString();
                                // "2022011" becomes "2022_011". Taking four and then three
                                // characters relies on a four-digit year giving a seven-digit
                                // number.
                                sColumnName = sColumnName.Substring(0, 4) + "_" + sColumnName.Substring(4, 3);
                                oHeader.gAddItem("100", "Menge " + sColumnName, RptInterface.PublicEnums.wfEnumAligns.Right, "", 0 + (int)nQuantityStyle);
                                oHeader.gAddItem("100", "Umsatz " + sColumnName, RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nTurnoverStyle);
                                oHeader.gAddItem("100", "Roherlös " + sColumnName, RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenueStyle);
                                oHeader.gAddItem("100", "Roherlös % " + sColumnName, RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenuePercentStyle);
                            }
                        }
                    }
                    break;
                // Any other cboPeriodSum value, including an empty one, gives a single set of four
                // total columns over the whole filtered range.
                default:
                    oHeader.gAddItem("100", "Menge", RptInterface.PublicEnums.wfEnumAligns.Right, "", 0 + (int)nQuantityStyle);
                    oHeader.gAddItem("100", "Umsatz", RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nTurnoverStyle);
                    oHeader.gAddItem("100", "Roherlös", RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenueStyle);
                    oHeader.gAddItem("100", "Roherlös %", RptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevenuePercentStyle);
                    break;
            }

            // Appends the attribute columns to the header. It also fills sAttrFields, sAttrTable
            // and sAttrGroupFields, which grsGetRptBody adds to its SELECT, FROM and GROUP BY, so
            // calling this later would leave the body query without them.
            RptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oHeader, true, "tdProducts.ProductID", ref sAttrFields, ref sAttrTable, ref sAttrGroupFields);

            // Runs last so that the attribute columns added above are included with the fixed
            // columns.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        //========================================================================================
        public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Returns one page of rows, grouped by product. Its value columns are built by the
            // same year and period loops as the header, so their number and order match the header
            // columns.
            int lPageSize;

            Sys.Data.Recordset orsBody; //coming back from server
            string sBodySQLStatement; //passed to server
            // Each generated column group starts with its own comma, because in the SQL below it
            // follows the fixed BaseUnit column.
            string sExtendedFields = "";

            string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            int lPeriodFrom = 0;
            int lPeriodTo = 0;

            string sPeriodSum = XmlFunctions.gsGetXMLText(sParams, "cboPeriodSum", "");

            //default pagesize
            lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Either empty or a " * factor" suffix. It is placed inside CONVERT(Money, ...) so
            // that turnover and revenue are scaled before the money conversion.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sPeriodSum)
            {
                case "Year":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        sExtendedFields += ",";
                        // Year(SalesDate) assigns rows to years by date. The clause from
                        // msGetClause still limits SalesPeriod to the chosen range, so a partial
                        // first or last year sums only its included periods.
                        sExtendedFields += "SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Quantity ELSE 0 END) AS SumQuantity" + lYear +
                           ", CONVERT(Money,SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Turnover ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumTurnover" + lYear +
                           ",  CONVERT(Money,SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Revenue ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumRevenue" + lYear +
                           ", CASE SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Turnover ELSE 0 END) WHEN 0 THEN NULL " +
                                " ELSE (SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Revenue ELSE 0 END)*100) /  " +
                                 " SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Turnover ELSE 0 END) END AS RevenuePercent" + lYear + "";
                    }
                    break;
                case "Period":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // periods
                        for (int lPeriod = 1; lPeriod <= 12; lPeriod++)
                        {
                            int lYearPeriodCompare = lYear * 1000 + lPeriod;
                            if (lYearPeriodCompare >= DataTypeFunctions.glCInt(sPeriodFrom) && lYearPeriodCompare <= DataTypeFunctions.glCInt(sPeriodTo))
                            {
                                sExtendedFields += ",";
                                // Period columns match SalesPeriod exactly. Aliases such as
                                // SumQuantity2022011 are the names the row loop below looks up
                                // again.
                                sExtendedFields += "SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Quantity ELSE 0 END) AS SumQuantity" + lYearPeriodCompare +
                                   ", CONVERT(Money,SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Turnover ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumTurnover" + lYearPeriodCompare +
                                   ",  CONVERT(Money,SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Revenue ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumRevenue" + lYearPeriodCompare +
                                   ", CASE SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Turnover ELSE 0 END) WHEN 0 THEN NULL " +
                                        " ELSE (SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Revenue ELSE 0 END)*100) /  " +
                                        " SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Turnover ELSE 0 END) END AS RevenuePercent" + lYearPeriodCompare;
                            }
                        }
                    }
                    break;
                default:
                    // Single-group mode replaces the string instead of appending to it, and names
                    // its columns without a suffix, for example SumQuantity.
                    sExtendedFields = ", SUM(Quantity) AS SumQuantity, " +
                           " CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                           " CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, " +
                           " CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent ";
                    break;
            }

            // When cboOrder is missing, the default is to order by ProductNumber.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "ProductNumber");
            foreach (char cChar in sOrder)
            {
                // Only letters, digits, underscore, dot, comma and space are allowed in the ORDER
                // BY text. So "ProductNumber DESC, Matchcode" is kept, but any other character,
                // such as a bracket or semicolon, makes the whole value fall back to
                // ProductNumber.
                if (!char.IsLetterOrDigit(cChar) && cChar != '_' && cChar != '.' && cChar != ',' && cChar != ' ')
                {
                    sOrder = "ProductNumber";
                    break;
                }
            }

            // Grouping is by ProductID plus the product columns that appear without MIN. The other
            // product fields use MIN(), so each product yields one row. BaseDecimals is selected
            // last so that the loop below can format quantities.
            sBodySQLStatement = "SELECT tdStatSalesDetail.ProductID AS EntityProducts, MIN(ProductNumber) AS ProductNumber, MIN(Matchcode), " +
                        " MIN(tdProducts.Name1) , MIN(tdProducts.Name2), " +
                        " MIN(tdProducts.ManufacturerNumber) , tdProducts.EANNumber,tdProducts.DutyRateNumber,tdProducts.OriginCountry AS EntityCountries, tdCountries.CountryDesc, " +
                        " tdProducts.BaseUnit " + sExtendedFields + " " + sAttrFields + " " +
                        " ,tdProducts.BaseDecimals " +
                        " FROM tdStatSalesDetail " +
                        " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID " +
                        " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                        " LEFT JOIN tdCountries ON tdCountries.CountryID=tdProducts.OriginCountry " + sAttrTable + " " +
                        " WHERE " + msGetClause(oClientInfo, sParams) + " " +
                        " GROUP BY tdStatSalesDetail.ProductID, tdProducts.EANNumber,tdProducts.DutyRateNumber, tdProducts.OriginCountry,tdCountries.CountryDesc, " +
                        " tdProducts.BaseUnit, tdProducts.BaseDecimals " + sAttrGroupFields +
                        " ORDER BY " + sOrder;

            // Only page lPage of the query, lPageSize rows long, is fetched. glGetRptPageCount
            // computes the number of pages with the same page size.
            orsBody = Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sBodySQLStatement);

            // Each quantity cell is overwritten with a text value formatted to the product's own
            // BaseDecimals, so that different units show their own precision. When the method
            // returns, the recordset is positioned after its last row.
            while (!orsBody.EOF)
            {
                switch (sPeriodSum)
                {
                    case "Year":
                        lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                        lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                        for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                        {
                            // The same year loop as in the query is repeated here, so that every
                            // SumQuantity<year> column present is formatted.
                            orsBody["SumQuantity" + lYear].Value = DataTypeFunctions.gsFormatNumber(orsBody["SumQuantity" + lYear].cValue, orsBody["BaseDecimals"].lValue);
                        }
                        break;
                    case "Period":
                        lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                        lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                        for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                        {
                            // periods
                            for (int lPeriod = 1; lPeriod <= 12; lPeriod++)
                            {
                                int lYearPeriodCompare = lYear * 1000 + lPeriod;
                                if (lYearPeriodCompare >= DataTypeFunctions.glCInt(sPeriodFrom) && lYearPeriodCompare <= DataTypeFunctions.glCInt(sPeriodTo))
                                {
                                    orsBody["SumQuantity" + lYearPeriodCompare].Value = DataTypeFunctions.gsFormatNumber(orsBody["SumQuantity" + lYearPeriodCompare].cValue, orsBody["BaseDecimals"].lValue);
                                }
                            }
                        }
                        break;
                    default:
                        orsBody["SumQuantity"].Value = DataTypeFunctions.gsFormatNumber(orsBody["SumQuantity"].cValue, orsBody["BaseDecimals"].lValue);
                        break;
                }

                orsBody.MoveNext();
            };
            //return body
            return orsBody;
        }

        //========================================================================================
        public RptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Builds one totals row over all matching rows, not only the current page. The numbers
            // are formatted in code, with gross-revenue items added only for users who hold the
            // SalesRevenue permission.
            RptInterface.clsRptFooter oFooter;
            Sys.Data.Recordset orsSum;
            string sSQLStatement;
            string sExtendedFields = "";

            // The same currency factor as in the body, so the totals are in the selected currency
            // too.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // SQL Selakt der SummenZeilen bestimmen
            string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            // These period values are read the same way as in the header and body, so the footer
            // gets the same set of years or periods.
            string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            int lPeriodFrom = 0;
            int lPeriodTo = 0;

            string sPeriodSum = XmlFunctions.gsGetXMLText(sParams, "cboPeriodSum", "");

            switch (sPeriodSum)
            {
                case "Year":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // The first group gets no leading comma, because here the generated fields
                        // come directly after SELECT.
                        if (sExtendedFields.Length > 0) sExtendedFields += ",";
                        sExtendedFields += "SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Quantity ELSE 0 END) AS SumQuantity" + lYear +
                           ", CONVERT(Money,SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Turnover ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumTurnover" + lYear +
                           ",  CONVERT(Money,SUM(CASE WHEN Year(SalesDate)=" + lYear + " THEN Revenue ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumRevenue" + lYear;
                    }
                    break;
                case "Period":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // periods
                        for (int lPeriod = 1; lPeriod <= 12; lPeriod++)
                        {
                            int lYearPeriodCompare = lYear * 1000 + lPeriod;
                            if (lYearPeriodCompare >= DataTypeFunctions.glCInt(sPeriodFrom) && lYearPeriodCompare <= DataTypeFunctions.glCInt(sPeriodTo))
                            {
                                if (sExtendedFields.Length > 0) sExtendedFields += ",";
                                sExtendedFields += "SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Quantity ELSE 0 END) AS SumQuantity" + lYearPeriodCompare +
                                   ", CONVERT(Money,SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Turnover ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumTurnover" + lYearPeriodCompare +
                                   ",  CONVERT(Money,SUM(CASE WHEN SalesPeriod=" + lYearPeriodCompare + " THEN Revenue ELSE 0 END ) " + sCurrencyMultiplier + ") AS SumRevenue" + lYearPeriodCompare;
                            }
                        }
                    }
                    break;
                default:
                    // Revenue percent is not selected here. The footer computes it in code from
                    // the converted sums.
                    sExtendedFields = "SUM(Quantity) AS SumQuantity, " +
                        "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                        " CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue";
                    break;
            }

            // There is no GROUP BY, so one row of grand totals comes back. The country and
            // attribute joins of the body are not part of this query.
            sSQLStatement = "SELECT " + sExtendedFields +
                " FROM " +
                " tdStatSalesDetail " +
                " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID " +
                " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                " WHERE " + msGetClause(oClientInfo, sParams);

            orsSum = Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLStatement);

            oFooter = new RptInterface.clsRptFooter();
            // Nine fixed items, one for each descriptive header column, with "Gesamt" under the
            // short-name column.
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem(Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem(string.Empty, RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);

            // Checked once and used for every period group below.
            bool bHasRevenuePermission = dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue","");

            switch (sPeriodSum)
            {
                case "Year":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // Quantities are formatted with up to four decimals, because the total
                        // mixes products with different BaseDecimals. Money amounts are formatted
                        // with two decimals.
                        oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumQuantity" + lYear).cValue, "#,##0.####"), RptInterface.PublicEnums.wfEnumAligns.Right);
                        oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumTurnover" + lYear).cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);

                        if (bHasRevenuePermission)
                        {
                            oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumRevenue" + lYear).cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                            // Percent is revenue * 100 / turnover of the converted totals. For
                            // example, 250 and 1000 give "25.00". An empty item is added when
                            // turnover is 0.
                            if (orsSum["SumTurnover" + lYear].cValue != 0)
                                oFooter.gAddItem(StringFunctions.Format(orsSum["SumRevenue" + lYear].cValue * 100 / orsSum["SumTurnover" + lYear].cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                            else
                                oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
                        }
                    }
                    break;
                case "Period":
                    lPeriodFrom = DataTypeFunctions.glCInt(sPeriodFrom.gsLeft(4));
                    lPeriodTo = DataTypeFunctions.glCInt(sPeriodTo.gsLeft(4));

                    for (int lYear = lPeriodFrom; lYear <= lPeriodTo; lYear++)
                    {
                        // periods
                        for (int lPeriod = 1; lPeriod <= 12; lPeriod++)
                        {
                            int lYearPeriodCompare = lYear * 1000 + lPeriod;
                            // Same period filter as in the header, so footer items follow the same
                            // column groups.
                            if (lYearPeriodCompare >= DataTypeFunctions.glCInt(sPeriodFrom) && lYearPeriodCompare <= DataTypeFunctions.glCInt(sPeriodTo))
                            {
                                oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumQuantity" + lYearPeriodCompare).cValue, "#,##0.####"), RptInterface.PublicEnums.wfEnumAligns.Right);
                                oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumTurnover" + lYearPeriodCompare).cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                                if (bHasRevenuePermission)
                                {
                                    oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumRevenue" + lYearPeriodCompare).cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                                    if (orsSum["SumTurnover" + lYearPeriodCompare].cValue != 0)
                                        oFooter.gAddItem(StringFunctions.Format(orsSum["SumRevenue" + lYearPeriodCompare].cValue * 100 / orsSum["SumTurnover" + lYearPeriodCompare].cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                                    else
                                        oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
                                }
                            }
                        }
                    }
                    break;
                default:
                    // Single-group totals use the column names without a suffix, as in the default
                    // SELECT above.
                    oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumQuantity").cValue, "#,##0.####"), RptInterface.PublicEnums.wfEnumAligns.Right);
                    oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                    if (bHasRevenuePermission)
                    {
                        oFooter.gAddItem(StringFunctions.Format(orsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                        if (orsSum["SumTurnover"].cValue != 0)
                        {
                            oFooter.gAddItem(StringFunctions.Format(orsSum["SumRevenue"].cValue * 100 / orsSum["SumTurnover"].cValue, "#,##0.00"), RptInterface.PublicEnums.wfEnumAligns.Right);
                        }
                        else
                            oFooter.gAddItem("", RptInterface.PublicEnums.wfEnumAligns.Right);
                    }
                    break;
            }
            //return
            return oFooter;
        }

        //========================================================================================
        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Returns the number of pages, or 0 with an explanation in sInfoText.
            int lPageSize;
            int lDataCount;

            string sPeriodSum = XmlFunctions.gsGetXMLText(sParams, "cboPeriodSum", "");
            // Summing by year or period needs both bounds of the range, because all three column
            // loops derive their years from those bounds.
            if (sPeriodSum == "Year" || sPeriodSum == "Period")
            {
                //Ab der Vorgabe des Jahres und Monats kann dann auch summiert werden
                string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
                string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
                if (sPeriodFrom == "" || sPeriodTo == "")
                {
                    // The text is returned as is, without passing through the dictionary.
                    sInfoText = "Bei Periodensummierung nach Jahr oder Periode muss die Periode mit von / bis eingeschränkt werden.";
                    return 0;
                }
            }

            //default pagesize
            lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            //datacount
            lDataCount = Data.DataMethods.glGetDBCount(oClientInfo,
                "tdStatSalesDetail " +
                " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID " +
                " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID ",
                msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductID", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            //return
            if (lDataCount > 0)
                return (lDataCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        //========================================================================================
        public RptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // This report returns no group footer.
            return null;
        }

        //========================================================================================
        string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Builds the WHERE text shared by body, footer and page count. Each call starts from
            // the caller's FilterClause and ANDs further conditions onto it. Each call also raises
            // the ReportClause event again.
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            //ReportClause
            string strClauseDefinition;

            // Verkauf Zeitraum - Umsatzstatistik nach Kunde/Artikel
            strClauseDefinition =
                             "txtProductFromExt:ProductNumber>='$1';" +
                             "txtProductToExt:ProductNumber<='$1';" +
                             "cboPeriodFrom:SalesPeriod>='$1';" +
                             "cboPeriodTo:SalesPeriod<='$1'";

            // The definition pairs each parameter name with a condition template using $1. It
            // covers product number bounds and the SalesPeriod range.
            sClause = Data.DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(strClauseDefinition, sParams));

            int lCustomerID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0"));
            // The customer condition is added only when the customer ID is non-zero, so the
            // default "0" leaves all customers in.
            sClause = Data.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerID = " + lCustomerID, lCustomerID != 0);
            // Rows are limited to the client's own division unless chkAllDivisions has any value.
            sClause = Data.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups, only the exact group is matched. With it, the group's
                // ProductGroupTree is used as a LIKE prefix, so every group whose tree starts with
                // it is included.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = Data.DataTools.gsClauseAnd(sClause , "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    string sProductGroupTree =
                        Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                        "ProductGroupName=" + sProductGroup.gs2Sql(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // If the group has no tree value, the filter falls back to an exact group
                    // match.
                    if (sProductGroupTree.bIsNotNullOrEmpty()) sClause = Data.DataTools.gsClauseAnd(sClause,
                        "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " +
                        (sProductGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = Data.DataTools.gsClauseAnd(sClause,
                            "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                }
            }

            // Productcatalogs are added by inner joins and EXISTS - queries (because the user could also select multiple catalogs)
            int lCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
            // Catalog membership is tested with EXISTS, not a join. A product in several catalogs
            // therefore still appears only once per grouped row.
            if (lCatalogID != 0)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
                    sClause = Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
                else
                {
                    string sCatalogTree =
                        Data.DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs",
                        "CatalogID=" + lCatalogID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Sub-catalogs are matched by the prefix of CatalogTree, in the same way as
                    // product groups. An empty tree falls back to the single catalog.
                    if (sCatalogTree.bIsNullOrEmpty()) sClause = Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
                    else sClause = Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                        " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " +
                        " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN " +
                        "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sCatalogTree + "%").gs2Sql() + "))");
                }
            }

            // The checkbox only switches the allowed CombinationsMark values between {0,1} and
            // {0,2}. Every row with another value is excluded in both cases.
            if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty()) sClause =
                    Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else sClause = Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");

            // The attribute clause from the parameters is appended unchanged.
            sClause = Data.DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

            // Entity permission clauses for both products and customers are ANDed in, each only
            // when it is not empty.
            string sPermissionClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (sPermissionClause.bIsNotNullOrEmpty()) sClause = Data.DataTools.gsClauseAnd(sClause, sPermissionClause);
            sPermissionClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            if (sPermissionClause.bIsNotNullOrEmpty()) sClause = Data.DataTools.gsClauseAnd(sClause, sPermissionClause);

            //raise event
            Tools.DynamicObject oEventParams = new Tools.DynamicObject();
            // Handlers of the ReportClause event get the parameters and the current clause.
            // Whatever they leave in Clause becomes the returned clause.
            oEventParams.set_Prop("Params", sParams);
            oEventParams.set_Prop("Clause", sClause);
            Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oEventParams);
            sClause = oEventParams.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Filled by goGetRptHeader through gAddAttributeColumns and read by grsGetRptBody. The
        /// empty defaults mean that no attribute columns are used until the header has been built.
        /// </summary>
        private string sAttrFields = "";
        private string sAttrTable = "";
        private string sAttrGroupFields = "";

        /// <summary>
        /// Returns an empty string when the selected currency equals the internal currency for the
        /// current period. Otherwise it returns " * " and the conversion factor from internal to
        /// selected currency. Both are always taken for the client's current period, whatever range
        /// the report covers.
        /// </summary>
        private string msGetCurrencyMultiplier(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrencyInternal;
            int lCurrentPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyInternal = Main.Currencies.gsCurrUnitInternal(oClientInfo, lCurrentPeriod);
            if (sCurrency == sCurrencyInternal)
                return "";
            else
                return " * " + Tools.DataTypeFunctions.Str(Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lCurrentPeriod,
                    sCurrencyInternal, 0, sCurrency, 0));
        }
    }
}
