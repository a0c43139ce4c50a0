/*
 * Lists positions of external production orders that still have quantity left to provide, grouped
 * by order, with an optional current-stock column. The body, page count and group title all work
 * on one order ID: msGetTables and msGetClause define the rows for the body and the count,
 * rptGroupValue carries ep.OrderID, and gsGetRptInfoString turns that value into a group heading.
 * Stock is looked up per row after the page is read.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class ExternalProductionOpenProvidings : IRptInterface
    {
        #region Interfacemethods

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRet;

            sRet = "Offene Beistellungen";
            // The fixed caption is passed through the dictionary, so the shown title follows the
            // client's language.
            sRet = Dictionary.gsTranslate(oClientInfo, sRet);
            return sRet;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // Only the group-title request returns text; every other info string is empty.
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The host passes the group's rptGroupValue, which is ep.OrderID, in the
                // RptGroupValue parameter.
                int lOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
                string sResult = "";

                string sSQL = "SELECT ep.OrderID AS EntityExternalProductionOrders, ep.OrderDate, ep.OrderDesc, s.SupplierNumber, a.Matchcode"
                            + " FROM tdExternalProductionOrders ep "
                            + " LEFT JOIN tdPurchaseOrders po ON ep.PurchaseOrderID = po.OrderID"
                            + " LEFT JOIN tdSuppliers s ON po.SupplierID=s.SupplierID "
                            + " LEFT JOIN tdAddresses a ON s.AddressID=a.AddressID "
                            + " WHERE ep.OrderID=" + lOrderID;
                Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                if (!oRs.EOF)
                {
                    // The title is description, order date, the $EntityExternalProductionOrders$;
                    // marker, then supplier number and matchcode. If no order matches, an empty
                    // title is returned.
                    sResult = oRs.get_Fields("OrderDesc").sValue + " " +
                              oRs.get_Fields("OrderDate").sValue +
                              "$EntityExternalProductionOrders$;" + " " +
                              oRs.get_Fields("SupplierNumber").sValue + " - " +
                              oRs.get_Fields("Matchcode").sValue;
                }
                return sResult;
            }
            return "";
        }

        /// <summary>
        /// The 7 columns match in order the 7 body columns that have no Entity, hidden or
        /// rptGroupValue name.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRWHeader = new clsRptHeader();

            oRWHeader.gAddItem("90", "Artikelnr.", wfEnumAligns.wfAlignLeft, "", 0);
            oRWHeader.gAddItem("*", "Name", wfEnumAligns.wfAlignLeft, "", 0);
            oRWHeader.gAddItem("80", "Menge", wfEnumAligns.wfAlignRight, "", 0);
            oRWHeader.gAddItem("80", "Beigestellt", wfEnumAligns.wfAlignRight, "", 0);
            oRWHeader.gAddItem("80", "Offen", wfEnumAligns.wfAlignRight, "", 0);
            oRWHeader.gAddItem("30", "ME", wfEnumAligns.wfAlignLeft, "", 0);
            oRWHeader.gAddItem("60", "Bestand", wfEnumAligns.wfAlignRight, "", 512);

            oRWHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRWHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            int lLinesOnPage = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // The open quantity is computed in SQL as Quantity minus DeliveryQuantity. Stock
            // starts empty and is only filled by the loop below.
            string sSelect = "ep.OrderID as rptGroupValue, epp.ProductID as EntityProducts, pr.ProductNumber, "
                                + " pr.Matchcode,epp.Quantity, epp.DeliveryQuantity, epp.Quantity-epp.DeliveryQuantity, epp.Unit as Unit, '' AS Stock, pr.BaseDecimals AS hiddenDecimals";

            string sTables = msGetTables(oClientInfo, sParams);
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // The sort text from cboOrder is kept only if it has nothing but word characters,
            // dots, whitespace, commas and square brackets. Otherwise no ORDER BY text is passed.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
            oRs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lLinesOnPage, sSelect, sTables, msGetClause(oClientInfo, sParams), "", sOrder, wfEnumDataSources.wfDataSourceData);

            {
                string sRepl = XmlFunctions.gsGetXMLText(sParams, "Report");
                // The stock loop runs only when the report's setting shows the Bestand column;
                // true is passed as the default value.
                bool bShowColStock = ReportingTools.gbSettingShowCol(oClientInfo, sRepl, "Bestand", true);
                if (bShowColStock)
                {
                    while (!oRs.EOF)
                    {
                        // Looks up each product's stock in the row's own unit and formats it with
                        // the product's BaseDecimals. This costs one stock call per row on the
                        // page.
                        decimal dStock = StockProductInfo.gcGetProductStock(oClientInfo, oRs.get_Item("EntityProducts").lValue, 0, oRs.get_Item("Unit").sValue);
                        oRs.get_Item("Stock").Value = DataTypeFunctions.gsFormatNumber(dStock, oRs.get_Item("hiddenDecimals").lValue);
                        oRs.MoveNext();
                    }
                }
            }
            return oRs;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lLinesOnPage = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Counting uses the same tables and clause as the body, so with 45 rows at 20 per page
            // it returns (45-1)/20+1 = 3 pages.
            int lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*", wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
                return (lCount - 1) / lLinesOnPage + 1; // round up!
            else
                return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion
        #region Privatemethods
        /// <summary>
        /// The purchase order and production joins are LEFT joins, so positions without a purchase
        /// order still appear. A po or PPS range filter compares against NULL for them and drops
        /// them.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // ep=tdExternalProductionOrders, epp=tdExternalProductionOrderPos, pr=tdProducts
            // po=tdPurchaseOrders, pop=tdPurchaseOrderPos
            // pops=tdProductionOrderPositionStates, p=tdProductionOrders
            string sSQL = "tdExternalProductionOrders ep " +
            " INNER JOIN tdExternalProductionOrderPos epp ON ep.OrderID = epp.OrderID" +
            " INNER JOIN tdProducts pr ON epp.ProductID=pr.ProductID" +
            " LEFT JOIN tdPurchaseOrders po ON ep.PurchaseOrderID = po.OrderID" +
            " LEFT JOIN tdPurchaseOrderPos pop ON ep.PurchaseOrderPosID=pop.OrderPosID " +
            " left join tdProductionOrderPositionStates pops on pops.ProductionOrderPositionStateID = pop.ProductionOrderPosStateID" +
            " left join tdProductionOrders p on p.ProductionOrderID = pops.ProductionOrderID" +
            " left join tdPPSOrderPositions on tdPPSOrderPositions.PPSOrderPosID = pop.PPSOrderPosID" +
            " left join tdPPSOrders on tdPPSOrderPositions.PPSOrderID = tdPPSOrders.PPSOrderID";
            return sSQL;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";

            // The base condition keeps only positions flagged as external providing and as shown,
            // whose quantity still exceeds the delivered quantity.
            sClause = "epp.IsExternalProviding<>0 AND epp.ShowProviding<>0 AND epp.Quantity>epp.DeliveryQuantity";

            // Each entry pairs an XML parameter name with a condition that holds $1 in quotes. The
            // PPS range compares the production order number and falls back to the PPS order
            // number when it is NULL.
            string sMapping =
            "txtOrderFromExt:po.OrderNumber>='$1';" +
            "txtOrderToExt:po.OrderNumber<='$1';" +
            "txtSupplierFromExt:po.SupplierNumber>='$1';" +
            "txtSupplierToExt:po.SupplierNumber<='$1';" +
            "txtPPSOrderNumberFromExt:isnull(p.OrderNumber,tdPPSOrders.PPSOrderNumber)>='$1';" +
            "txtPPSOrderNumberToExt:isnull(p.OrderNumber,tdPPSOrders.PPSOrderNumber)<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sMapping, sParams));

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // Date bounds are added only when the text passes gbDate, so an empty or invalid field
            // leaves that side open.
            if (DataTypeFunctions.gbDate(sDateFrom))
                sClause = DataTools.gsClauseAnd(sClause, "ep.OrderDate>=" + DataTools.gsDate2Sql(sDateFrom));
            if (DataTypeFunctions.gbDate(sDateTo))
                sClause = DataTools.gsClauseAnd(sClause, "ep.OrderDate<=" + DataTools.gsDate2Sql(sDateTo));

            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "ep.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // An order ID of 0 or below adds no filter; a positive one limits the report to that
            // single external production order.
            int lOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtOrderID"));
            if (lOrderID > 0)
                sClause = DataTools.gsClauseAnd(sClause, "ep.OrderID=" + lOrderID);

            // These two conditions are always appended, so completed orders and orders with
            // ManualStockFlag set never appear.
            sClause = DataTools.gsClauseAnd(sClause, "ep.Completed=0");
            sClause = DataTools.gsClauseAnd(sClause, "ep.ManualStockFlag=0");

            return sClause;
        }

        #endregion
    }
}
