/*
 * Lists external production orders that are tied to a deleted PPS order, for a paged report.
 * msGetTables joins each external order to its purchase order, its position, the production order
 * reached through the position state, and the PPS delete journal. The journal's order number
 * stands in when no production order number exists. msGetClause keeps only external orders whose
 * positions point to journal positions of the given PPS order, or of orders logged with it as main
 * order. grsGetRptBody reads one page with that join and clause and fills a derived State per row,
 * and glGetRptPageCount counts rows over the same join and clause, so the page total matches the
 * rows.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class ExternalProductOrdersForDeletedPO : IRptInterface
    {
        /// <summary>
        /// The caption is the translated report title; the parameters are not read.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string vntRetVal;

            vntRetVal = Dictionary.gsTranslate(oClientInfo, "Fremdfertigungsaufträge");

            return vntRetVal;
        }

        /// <summary>
        /// Returns an empty string whichever info string is asked for.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            string vntRetVal = "";

            return vntRetVal;
        }

        /// <summary>
        /// Builds the column header; every item description is translated in one call after all
        /// items are added.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            oHeader.gAddItem("60", "Datum");
            oHeader.gAddItem("*", "Beschreibung");
            oHeader.gAddItem("90", "Bestellung");
            oHeader.gAddItem("90", "Lieferant");
            oHeader.gAddItem("90", "Artikelnr.");
            oHeader.gAddItem("200", "Name");
            oHeader.gAddItem("60", "Menge");
            oHeader.gAddItem("30", "ME");
            oHeader.gAddItem("60", "Status");
            oHeader.gAddItem("90", "Produktionsausftrag");
            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }

        /// <summary>
        /// Reads page lPage using the reporting page size, then walks the rows and replaces the
        /// empty State placeholder with a translated status name.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sColumns;
            string[] vStateNames = new string[4];
            string sTable, sClause, sOrderBy;

            vStateNames[0] = "Neu";
            vStateNames[1] = "Bestellung";
            vStateNames[2] = "Lagerbuchung";
            vStateNames[3] = "Abgeschlossen";
            // The state names are translated once here, so the loop below only indexes into the
            // array.
            Dictionary.gbTranslateArray(oClientInfo, ref vStateNames);

            sColumns = "ep.OrderDate, ep.OrderID AS EntityExternalProductionOrders, ep.OrderDesc, po.OrderID AS EntityPurchaseOrders, po.OrderNumber, po.SupplierID as EntitySuppliers, po.SupplierNumber, pop.ProductID as EntityProducts, pop.ProductNumber, pop.Name1, pop.Quantity, pop.Unit, '' AS State, p.ProductionOrderID AS EntityProductionOrders, isnull(p.OrderNumber,tdPPSOrderDeleteJournal.PPSOrderNumber) AS OrderNumber, (select count(*) from tdExternalProductionOrderSessions where tdExternalProductionOrderSessions.OrderID = ep.OrderID )  as HiddenStockSessionID, ep.Completed as HiddenCompleted, ep.ManualStockFlag as HiddenStockFlag";

            sTable = msGetTables(oClientInfo, sParams);
            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The cboOrder sort text is dropped unless it holds only word characters, dots,
            // whitespace, commas and square brackets, so only a plain column list reaches the
            // ORDER BY; an empty value also passes the pattern.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderBy ?? "", @"^[\w\.\s,\[\]]*$")) sOrderBy = "";
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sColumns, sTable, msGetClause(oClientInfo, sParams), "", sOrderBy);

            while (!rs.EOF)
            {
                // The order of tests matters: a completed order is Abgeschlossen whatever else
                // holds, an ID of 0 gives Neu, no stock sessions and no manual stock flag give
                // Bestellung, and anything else is Lagerbuchung. For example, not completed with 2
                // sessions and the flag false gives Lagerbuchung.
                if (rs["HiddenCompleted"].bValue == true)
                    rs["State"].Value = vStateNames[3];
                else if (rs["EntityExternalProductionOrders"].lValue == 0)
                    rs["State"].Value = vStateNames[0];
                else if (rs["HiddenStockSessionID"].lValue == 0 && !rs["HiddenStockFlag"].bValue)
                    rs["State"].Value = vStateNames[1];
                else
                    rs["State"].Value = vStateNames[2];

                rs.MoveNext();
            }

            return rs;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Rounds the row count up to whole pages: 45 rows at page size 20 give (44 / 20) + 1 = 3,
        /// 40 rows give 2, and 0 rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount;

            lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*");
            if (lCount > 0)
                return ((lCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        //////// Private functions //////////
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;

            // Every join is LEFT, so an external order stays in the result even when its purchase
            // order, position, production order or journal entry is missing; those columns then
            // come back null.
            sTables = "tdExternalProductionOrders ep " +
                " LEFT JOIN tdPurchaseOrders po ON ep.PurchaseOrderID = po.OrderID" +
                " LEFT JOIN tdPurchaseOrderPos pop ON ep.PurchaseOrderPosID=pop.OrderPosID " +
                " left join tdProductionOrderPositionStates pops on pops.ProductionOrderPositionStateID = pop.ProductionOrderPosStateID " +
                " left join tdProductionOrders p on p.ProductionOrderID = pops.ProductionOrderID " +
                " left join tdPPSOrderDeleteJournalPos on tdPPSOrderDeleteJournalPos.PPSOrderPosID = pop.PPSOrderPosID " +
                " left join tdPPSOrderDeleteJournal on tdPPSOrderDeleteJournalPos.PPSOrderID = tdPPSOrderDeleteJournal.PPSOrderID";
            return sTables;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            int lPPSOrderID;

            // The PPS order ID is read from txtPPSOrderID in the parameter XML and converted to an
            // int before it goes into the query text.
            lPPSOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtPPSOrderID", ""));

            // $1 appears twice, so the journal match covers both the given order and every journal
            // order whose MainPPSOrderID is that order.
            string vIDList = "SELECT Distinct OrderID FROM tdExternalProductionOrderPos WHERE PPSOrderPosID in( SELECT PPSOrderPosID FROM tdPPSOrderDeleteJournalPos WHERE PPSOrderID IN (SELECT PPSOrderID FROM tdPPSOrderDeleteJournal WHERE MainPPSOrderID=$1 OR PPSOrderID=$1))";
            vIDList = StringFunctions.Replace(vIDList, "$1", lPPSOrderID , false);

            sClause = "ep.OrderID IN (" + vIDList + ")";               

            return sClause;
        }        
    }
}
