/*
 * Builds a sales-statistics report of turnover, quantity and gross revenue per product, optionally
 * for one customer, through the report interface's caption, header, body, footer and page-count
 * methods. The report's filter comes from msGetClause, which the body, footer and page count all
 * use, so they cover the same rows. goGetRptHeader fills three attribute fields that grsGetRptBody
 * later splices into its SELECT, so the header has to be built before the body on the same
 * instance. Amounts are converted into the chosen currency by an SQL factor from
 * msGetCurrencyMultiplier. Each step raises an after-event whose handlers may rewrite the SQL
 * parts or objects before they are used.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    public class TurnoverCustProd : IRptInterface
    {
        /// <summary>
        /// Extra SELECT columns for product attributes, filled by goGetRptHeader; if the body is
        /// built first it stays empty and the query gets no attribute columns.
        /// </summary>
        private string sAttrFields = "";
        /// <summary>
        /// Extra JOIN text for the attribute columns, set together with sAttrFields in
        /// goGetRptHeader.
        /// </summary>
        private string sAttrTable = "";
        /// <summary>
        /// Extra GROUP BY columns that go with sAttrFields; every attribute column that is selected
        /// must also be grouped.
        /// </summary>
        private string sAttrGroupFields = "";

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sCustomer;
            string sCurrency, sCurrencyInfo;

            // A missing or empty txtCustomer gives 0, which picks the all-customers caption below.
            int lCustomer = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomer", ""));
            if (lCustomer != 0)
            {
                // The customer's description is put in place of the $1 placeholder in the
                // translated text.
                string sCustomerText = Entities.gsGetEntityDesc(oClientInfo, "Customers", lCustomer, 3);
                sCustomer = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Kunde $1 nach Artikeln "), "$1", sCustomerText, true);
            }
            else
            {
                sCustomer = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Kunden nach Artikeln");

            }

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate information for the selected currency in the client's current period; when it
            // is empty, the rate part of the caption is left out.
            sCurrencyInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            // Produces text such as "<customer text> (in <currency>", with the rate part and the
            // closing bracket added below.
            sCaption = sCustomer + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;

            if (sCurrencyInfo.bIsNotNullOrEmpty()) sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyInfo;
            sCaption = sCaption + " )";


            return sCaption;
        }
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Returns a message only when the user lacks the SalesRevenue task permission and has
            // asked to sort by revenue; in all other cases it returns an empty string.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");

            if (!(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                // Only the first 10 characters are compared, so "SumRevenue DESC" is caught just
                // like "SumRevenue".
                if (StringFunctions.Left(sOrder, 10) == "SumRevenue") return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
            }
            return "";


        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            // Both styles stay 0 for users who have the SalesRevenue permission; otherwise the two
            // revenue columns below get ST_RIGHTALIGN.
            wfIRptInterface.PublicEnums.wfEnumStyles style = 0;
            wfIRptInterface.PublicEnums.wfEnumStyles style2 = 0;

            if (!(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                style = wfIRptInterface.PublicEnums.wfEnumStyles.ST_RIGHTALIGN;
                style2 = wfIRptInterface.PublicEnums.wfEnumStyles.ST_RIGHTALIGN;
            }

            oHeader = new clsRptHeader();
            // Fifteen fixed columns. Their order has to match the SELECT in grsGetRptBody and the
            // footer cells in goGetRptFooter: quantity is the 11th column, turnover the 13th,
            // revenue the 14th and 15th.
            oHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "");
            oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "");
            oHeader.gAddItem("150", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("150", "Bezeichnung(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("40", "Herstellernr.", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("80", "EAN", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "", 0);
            oHeader.gAddItem("80", "Zolltarifnummer", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "DutyRateNumber", 0);
            oHeader.gAddItem("80", "Ursprungsland", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "OriginCountryDesc", 0);
            oHeader.gAddItem("60", "AGR", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("150", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "", 0);
            oHeader.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT, "", 0);
            oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "", 0);
            oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "", (int)style);
            oHeader.gAddItem("100", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "", (int)style2);
            // Appends the attribute columns to the header and, through the ref arguments, stores
            // the SQL fragments that grsGetRptBody needs for them.
            ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oHeader, true, "tdProducts.ProductID", ref sAttrFields, ref sAttrTable, ref sAttrGroupFields);
            DynamicObject oEvParam = new DynamicObject();

            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Header", oHeader);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // Handlers receive the header object and may add or change columns before translation.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oEvParam);
            // Translation runs after the event, so column captions added by handlers are
            // translated as well.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string Qry;

            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // An empty string when the chosen currency is the internal one, otherwise a " *
            // factor" suffix placed inside each CONVERT.
            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // The sort expression goes straight into the ORDER BY, so it is first matched against
            // a pattern.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(ProductNumber)");
            // The pattern accepts only word characters, dots, whitespace, commas, brackets and
            // MIN/MAX/SUM/AVG/COUNT calls around a single column name. For example "SumRevenue
            // DESC" passes, while anything with a quote, semicolon or other function falls back to
            // MIN(ProductNumber).
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(ProductNumber)";
            // Groups by ProductID. Product columns that are not in the GROUP BY are wrapped in
            // MIN, and since they depend only on the product, MIN just picks their single value.
            // The revenue percent is computed before currency conversion because the factor
            // cancels out of the ratio. For example, revenue 25 on turnover 100 gives 25. Zero
            // turnover gives NULL instead of a division error.
            Qry = "SELECT tdStatSalesDetail.ProductID AS EntityProducts, "
                + "MIN(ProductNumber), "
                + "MIN(Matchcode), "
                + " MIN(tdProducts.Name1) , "
                + "MIN(tdProducts.Name2), "
                + " MIN(tdProducts.ManufacturerNumber) , "
                + "tdProducts.EANNumber,"
                + "tdProducts.DutyRateNumber,"
                + "tdProducts.OriginCountry AS EntityCountries, tdCountries.CountryDesc, "
                + "MIN(tdProducts.ProductGroup), "
                + "MIN(pg.ProductGroupDesc), "
                + " SUM(Quantity) AS SumQuantity, "
                + "tdProducts.BaseUnit, "
                + " CONVERT(Money,SUM(Turnover) " + sMultiplier + ") AS SumTurnover, "
                + " CONVERT(Money,SUM(Revenue) " + sMultiplier + ") AS SumRevenue, "
                + "CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent "
                + sAttrFields
                + " ,tdProducts.BaseDecimals "
                + " FROM tdStatSalesDetail "
                + " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
                + " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "
                + " LEFT JOIN tdCountries ON tdCountries.CountryID=tdProducts.OriginCountry "
                + " LEFT JOIN tdProductGroups pg ON pg.ProductGroupName=tdProducts.ProductGroup " + sAttrTable
                + " WHERE " + msGetClause(oClientInfo, sParams)
                + " GROUP BY tdStatSalesDetail.ProductID, tdProducts.EANNumber,tdProducts.DutyRateNumber, tdProducts.OriginCountry,tdCountries.CountryDesc, "
                + " tdProducts.BaseUnit, tdProducts.BaseDecimals " + sAttrGroupFields
                + " ORDER BY " + sOrder;

            DynamicObject oEvParam = new DynamicObject();
            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Qry", Qry);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // Handlers may replace the finished SQL. It is read back from the event object, so a
            // handler that removes the Qry property leaves an empty query.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oEvParam);
            
            Qry = oEvParam.get_sProp("Qry", "");

            // Fetches only the requested page; glGetRptPageCount uses the same page-size setting.
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, Qry);
            oEvParam.set_Prop("rs", rs);
            // Handlers receive the fetched recordset before quantities are reformatted.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRS", sReport, "", oEvParam);

            // Replaces each row's numeric SumQuantity with a string formatted to that product's
            // BaseDecimals. This is why BaseDecimals is selected and grouped even though it has no
            // header column. After the loop the recordset is positioned at its end.
            while (!rs.EOF)
            {
                rs["SumQuantity"].Value = DataTypeFunctions.gsFormatNumber(rs["SumQuantity"].cValue, rs["BaseDecimals"].lValue);
                rs.MoveNext();
            }
            return rs;
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rs;
            string sFields, sTables, sClause;

            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // One aggregate row over the same rows as the body, using the same currency factor so
            // the totals match the converted row values.
            sFields = "SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier + ") AS SumTurnover, "
                + " CONVERT(Money,SUM(Revenue) " + sMultiplier + ") AS SumRevenue";

            // Only the joins needed for the clause are used; country, group and attribute joins
            // are not required for the totals.
            sTables = "tdStatSalesDetail "
                + " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
                + " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID ";
            sClause = msGetClause(oClientInfo, sParams);

            DynamicObject oEvParam = new DynamicObject();
            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Fields", sFields);
            oEvParam.set_Prop("Tables", sTables);
            oEvParam.set_Prop("Clause", sClause);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportFooterData", sReport, "", oEvParam);
           
            // The fields, tables and clause may have been rewritten by handlers, and the values
            // read back here are the ones used.
            sFields = oEvParam.get_sProp("Fields", "");
            sTables = oEvParam.get_sProp("Tables", "");
            sClause = oEvParam.get_sProp("Clause", "");

            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            oFooter = new clsRptFooter();
            // Twelve cells in front of the turnover total, lined up with the header: "Gesamt"
            // under the second column and the quantity total in the 11th cell.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            // The total quantity ignores BaseDecimals and uses up to four decimals, because rows
            // for different products can have different precision.
            oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");

            oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            // Revenue and percent cells are added only for users with the SalesRevenue permission.
            // Without it the footer ends after turnover and has 13 cells.
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
                // The overall percent is computed from the totals, not averaged from the rows. For
                // example, 300 revenue on 1200 turnover gives 25.00. Zero turnover gives an empty
                // cell.
                if (rs["SumTurnover"].cValue != 0)
                    oFooter.gAddItem(StringFunctions.Format((rs["SumRevenue"].cValue * 100) / rs["SumTurnover"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
                else oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_RIGHT, "");
            }
            
            // A fresh event object is used, so the footer handlers see only Params and the
            // finished footer.
            oEvParam = new DynamicObject();
            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Footer", oFooter);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportFooter", sReport, "", oEvParam);

            return oFooter;
        }
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // The same permission rule as in gsGetRptInfoString. Returning 0 pages here means no
            // body is requested for a revenue sort the user may not see.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");

            if (!(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                if (StringFunctions.Left(sOrder, 10) == "SumRevenue") return 0;
            }

            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            int lNumRecords;
            string sTables, sClause, sField;

            sTables = "tdStatSalesDetail "
                + " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
                + " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID ";
            sClause = msGetClause(oClientInfo, sParams);

            // Counts distinct products, because the body returns one row per ProductID.
            sField = "DISTINCT tdStatSalesDetail.ProductID";

            DynamicObject oEvParam = new DynamicObject();
            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Tables", sTables);
            oEvParam.set_Prop("Clause", sClause);
            oEvParam.set_Prop("Field", sField);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportPageCount", sReport, "", oEvParam);

            sTables = oEvParam.get_sProp("Tables", "");
            sClause = oEvParam.get_sProp("Clause", "");
            sField = oEvParam.get_sProp("Field", "");

            lNumRecords = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, sField, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Rounds up to whole pages. For example, 45 products with a page size of 20 gives 44 /
            // 20 = 2, plus 1, so 3 pages. No records give 0 pages.
            if (lNumRecords > 0) return (lNumRecords - 1) / lPageSize + 1;
            else return 0;
        }
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The report has no groups, so there is never a group footer.
            return null;
        }




        /// <summary>
        /// Where-Anweisung des SQL-Selects zusammentragen
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            int lCustomer;
            // Starts from any FilterClause passed in the parameters; every other condition is
            // ANDed onto it.
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            string sFields;


            // Each entry pairs a parameter name with a condition template, separated by a colon
            // and with $1 for the value; the entries are separated by semicolons.
            sFields = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";

           
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            lCustomer = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0"));
            // The third argument makes the condition apply only when a customer other than 0 is
            // given.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerID = " + lCustomer.ToString(), lCustomer != 0);
            // Limited to the client's current division unless chkAllDivisions holds a value.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups only the exact product group matches.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // With subgroups, the group's tree path is looked up and all groups whose tree
                    // starts with that path are included. For example, a path P matches P itself
                    // and every P… below it.
                    string sParentTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                        "ProductGroupName=" + sProductGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // If the group has no tree path, the exact match is used instead.
                    if (sParentTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sParentTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());

                }
            }

            int lProductCatalog = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
            if (lProductCatalog != 0)
            {
                // Without chkSubCatalogs, a product must be assigned to exactly this catalog.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty()) sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog.ToString() + ")");
                else
                {
                    // With sub-catalogs, the catalog's tree path is used in the same prefix way as
                    // for product groups, falling back to the single catalog when there is no
                    // path.
                    string sParentTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs",
                       "CatalogID=" + lProductCatalog.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sParentTree.bIsNullOrEmpty()) sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog.ToString() + ")");
                    else sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp "
                        + " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID "
                        + " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN "
                        + "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sParentTree + "%").gs2Sql() + "))");

                }
            }

            // Without chkSplitSets only rows with CombinationsMark 0 or 1 are counted, with it
            // only rows with 0 or 2. The two options therefore differ only in which non-zero mark
            // is included.
            if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");


            // An AttributeClause from the parameters is ANDed on as given.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));


            // Product and customer entity permissions are ANDed on, each only when a clause exists
            // for it.
            string sPermClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sPermClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermClause);

            sPermClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sPermClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermClause);

            DynamicObject oEvParam = new DynamicObject();
            oEvParam.set_Prop("Params", sParams);
            oEvParam.set_Prop("Clause", sClause);
            // Handlers get the final say over the clause, and the body, footer and page count all
            // use this rewritten version.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oEvParam);
            sClause = oEvParam.get_sProp("Clause", "");
            return sClause;
        }
        /// <summary>
        /// Multiplikator für die Währung zusammentragen
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurr = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sMainCurr;
            int lPeriod;

            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sMainCurr = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            // No factor is needed when the selected currency equals the internal one, and the SQL
            // amounts stay unscaled.
            if (sCurr == sMainCurr) return "";

            // The factor converts from the internal currency to the selected one for the current
            // period. For example, a factor of 1.1 turns "SUM(Turnover)" into "SUM(Turnover)  *
            // 1.1" inside the CONVERT.
            return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sMainCurr, 0, sCurr, 0));
        }

    }
}
