/*
 * Builds a paged report of active stock products with the latest close date of their inventories,
 * optionally split per warehouse. Four private builders turn the XML parameter string into the
 * SELECT list, FROM/JOIN text, WHERE clause and GROUP BY list. glGetRptPageCount wraps those parts
 * in a grouped subquery to count result rows and derive the page count, and grsGetRptBody passes
 * the same parts plus a sort order to a paged recordset fetch. The header's columns follow the
 * same chkPerWarehouse flag as the select and group lists. The footer and info-string methods
 * return null.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using modMain = dorrador.Sys.Main.Settings;
using enums = dorrador.Sys.Main.PublicEnums;
using dataMethods = dorrador.Sys.Data.DataMethods;
using dataTools = dorrador.Sys.Data.DataTools;
using mytools = dorrador.Sys.Tools;
using xml = dorrador.Sys.Xml.XmlFunctions;
using clients = dorrador.Sys.Data.ClientInfo;
using data = dorrador.Sys.Data;
using dict = dorrador.Sys.Main.Dictionary;
using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;



namespace dorrador.BusinessTasks.Reporting.StockInventory
{
    public class StocklistLastInventoryDate : wfIRptInterface.IRptInterface
    {
        private string msGetSelect(clients oClientInfo, string sParams)
        {
            string functionReturnValue;
            string sPerWarehouse = xml.gsGetXMLText(sParams, "chkPerWarehouse");
            functionReturnValue = "p.productID AS EntityProducts";
            functionReturnValue += " ,p.ProductNumber";
            functionReturnValue += ", p.Matchcode";
            // The warehouse column is added only when chkPerWarehouse has text. The same test in
            // msGetGroup adds it to GROUP BY, which a non-aggregated selected column requires.
            if (sPerWarehouse.bIsNotNullOrEmpty())
                functionReturnValue += ", wh.WarehouseDesc ";
            // MAX collapses all matching inventory positions of a product, or of a product and
            // warehouse, into one date.
            functionReturnValue += ", MAX(iv.CloseDate) AS CloseDate";
            return functionReturnValue;
        }

        private string msGetFrom(clients oClientInfo, string sParams)
        {
            string sTableFrom = "tdProducts p ";
            sTableFrom += "JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID ";
            sTableFrom += "LEFT JOIN tdInventoryPos ip ON p.ProductID = ip.ProductID ";
            sTableFrom += "LEFT JOIN tdWarehouses wh ON ip.WarehouseID = wh.WarehouseID ";
            sTableFrom += "LEFT JOIN tdInventory iv ON ip.InventoryID = iv.InventoryID ";
            // This text is appended directly after the last join, so the division test becomes
            // part of the tdInventory ON condition rather than a WHERE filter. Inventories of
            // other divisions are not joined, and their CloseDate stays null instead of the
            // product row being dropped.
            if (xml.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
            {
                int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
                sTableFrom = (sTableFrom + " AND iv.DivisionID = " + lDivisionNr.ToString());
            }
            return sTableFrom;
        }

        private string msGetClause(clients oClientInfo, string sParams)
        {
            string sClause = "";
            string sElement = "";
            DateTime dtDateFrom = default(DateTime);
            DateTime dtDateTo = default(DateTime);
            // Keeps only products whose type is flagged as stock and which are not inactive. This
            // condition is always present, so the WHERE clause is never empty.
            sClause = dataTools.gsClauseAnd(sClause, "pt.IsStock <> 0 AND p.InActive = 0");
            // The warehouse bounds compare descriptions as text, so the range follows the
            // database's string ordering rather than warehouse IDs.
            sElement = "txtWarehouseFromExt:wh.WarehouseDesc>='$1';" + "txtWarehouseToExt:wh.WarehouseDesc<='$1'";
            sClause = dataTools.gsClauseAnd(sClause, xml.gsBuildClauseFromXML(sElement, sParams));
            sElement = "txtProductFromExt:p.ProductNumber>='$1';" + "txtProductToExt:p.ProductNumber<='$1'";
            sClause = dataTools.gsClauseAnd(sClause, xml.gsBuildClauseFromXML(sElement, sParams));
            sElement = "cboProductGroup:p.ProductGroup='$1'";
            sClause = dataTools.gsClauseAnd(sClause, xml.gsBuildClauseFromXML(sElement, sParams));

            //Datum
            string sDateFrom = xml.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = xml.gsGetXMLText(sParams, "txtDateTo");
            if (mytools.DataTypeFunctions.IsDate(sDateFrom))
            {
                dtDateFrom = mytools.DataTypeFunctions.gdtCDate(sDateFrom);
                // This WHERE condition removes rows where the left joins left CloseDate null, so a
                // date filter hides products without an inventory in range.
                sClause = dataTools.gsClauseAnd(sClause, "iv.CloseDate>=" + dtDateFrom.gs2Sql());
            }
            if (mytools.DataTypeFunctions.IsDate(sDateTo))
            {
                // Adding one day and comparing with < includes the whole "to" day. For example, a
                // To date of 31.03 gives CloseDate < 01.04 00:00, which still matches 31.03 23:59.
                dtDateTo = mytools.DataTypeFunctions.gdtCDate(sDateTo).AddDays(1);
                sClause = dataTools.gsClauseAnd(sClause, "iv.CloseDate<" + dtDateTo.gs2Sql());
            }


            return sClause;
        }

        private string msGetGroup(clients oClientInfo, string sParams)
        {
            string functionReturnValue;

            string sPerWarehouse = xml.gsGetXMLText(sParams, "chkPerWarehouse");

            functionReturnValue = "p.ProductID";
            functionReturnValue += ", p.ProductNumber";
            functionReturnValue += ", p.Matchcode";

            // Must stay in step with msGetSelect, otherwise the grouped query selects an ungrouped
            // column.
            if (sPerWarehouse.bIsNotNullOrEmpty())
                functionReturnValue += ", wh.WarehouseDesc ";

            return functionReturnValue;
        }

        public int glGetRptPageCount(clients oClientInfo, string sParams, ref string sInfoText)
        {
            int functionReturnValue = 0;
            int lCount = default(int);
            int lPageSize = default(int);
            string sClause = string.Empty;
            string sSelect = string.Empty;
            string sFrom = string.Empty;
            string sGroup = string.Empty;

            //Zaehler ermitteln
            lPageSize = modMain.glGetPageSize(oClientInfo, enums.wfEnumPageSize.wfPageSizeReporting);
            sSelect = msGetSelect(oClientInfo, sParams);
            sFrom = msGetFrom(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            sGroup = msGetGroup(oClientInfo, sParams);
            // Counting the grouped subquery counts report rows (products, or products per
            // warehouse), not the underlying joined inventory positions.
            lCount = dataMethods.glGetDBCount(oClientInfo, string.Format("(SELECT {0} FROM {1} WHERE {2} GROUP BY {3}) as SubQuery", 
                sSelect, sFrom, sClause, sGroup));

            if (lCount > 0)
            {
                lPageSize = modMain.glGetPageSize(oClientInfo, enums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division. For example, 45 rows with a page size of 20 give (45-1)/20+1 =
                // 3 pages. With no rows the result stays 0.
                functionReturnValue = (lCount - 1) / lPageSize + 1;
            }

            return functionReturnValue;
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(clients oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(clients oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(clients oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader functionReturnValue = new wfIRptInterface.clsRptHeader();
            // Despite its name, this holds the per-warehouse flag, which decides whether the
            // warehouse column appears in the header.
            string sMatchcodes = xml.gsGetXMLText(sParams, "chkPerWarehouse");

            //Spalten
            functionReturnValue.gAddItem("50", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            functionReturnValue.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            if (sMatchcodes.bIsNotNullOrEmpty())
                functionReturnValue.gAddItem("100", "Lager", wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            functionReturnValue.gAddItem("90", "letzte Inventur", wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);

            //Felder übersetzen
            functionReturnValue.gbTranslateDescriptions(oClientInfo);

            return functionReturnValue;
        }

        public data.Recordset grsGetRptBody(clients oClientInfo, string sParams, int lPage)
        {
            data.Recordset functionReturnValue = null;

            int lPageSize = 0;
            string sClause = "";
            string sSelect = "";
            string sFrom = "";
            string sGroup = "";
            string sOrder;
            string sPerWarehouse = xml.gsGetXMLText(sParams, "chkPerWarehouse");

            //******* SQL-Daten ******************************************************
            lPageSize = modMain.glGetPageSize(oClientInfo, enums.wfEnumPageSize.wfPageSizeReporting);
            sSelect = msGetSelect(oClientInfo, sParams);
            sFrom = msGetFrom(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            sGroup = msGetGroup(oClientInfo, sParams);
            sOrder = mytools.DataTypeFunctions.gsCStr(xml.gsGetXMLText(sParams, "cboOrder"));
            // Without per-warehouse grouping, wh.WarehouseDesc is neither selected nor grouped, so
            // sorting by it would not fit the grouped query. The order falls back to the product
            // number.
            if (sPerWarehouse.bIsNullOrEmpty() && sOrder.Contains("wh.WarehouseDesc"))
                //falls keine Lagerunterscheidung, nur nach den Artikeln sortieren
                sOrder = "p.ProductNumber";
            // Only letters, digits, underscores, dots, commas and spaces may reach the ORDER BY.
            // For example, "p.Matchcode DESC" passes unchanged, while "p.Matchcode;" is replaced
            // by the product-number order.
            if (!Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]*$"))
                sOrder = "p.ProductNumber";
            // Uses the same select, from, clause and group parts as the page count, so the number
            // of pages and the page contents agree.
            functionReturnValue = dataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sFrom, sClause, sGroup, sOrder);

            return functionReturnValue;
        }

        public string gsGetRptCaption(clients oClientInfo, string sParams)
        {
            //Liste mit letztem Inventurdatum
            string functionReturnValue = dict.gsTranslate(oClientInfo, "Artikelliste mit letztem Inventurdatum");

            return functionReturnValue;
        }

        public string gsGetRptInfoString(clients oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return null;
        }

    }
}
