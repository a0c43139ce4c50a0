/*
 * Lists purchase orders with their processing state, manual state description, accounting transfer
 * status and amounts, one page at a time. glGetRptPageCount and grsGetRptBody both call
 * msGetTables and msGetClause, so the count and the fetched pages cover the same rows. The class
 * keeps no fields, so its methods can be called in any order. State labels are translated and
 * embedded into the SQL as CASE expressions. Filters come from sParams: order number and booking
 * date ranges, order state, manual state, accounting status and division.
 */
namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    using dorrador.BusinessTasks.Reporting.wfIRptInterface;
    using dorrador.Sys.Data;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using System.Runtime.CompilerServices;

    public class OrderStates : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            sCaption = Dictionary.gsTranslate(oClientInfo, "Statusübersicht Einkaufsbelege", null);
            return sCaption;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // No info text is produced for any nInfoString.
            return "";
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader header = new wfIRptInterface.clsRptHeader();
            // Fifteen titles, in the same order as the fifteen non-entity expressions selected in
            // grsGetRptBody. Status lines up with StateDesc from the manual state lookup, Zustand
            // with the OrderState CASE, Übergabestatus with the TransferStatus CASE.
            header.gAddItem("90", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("60", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("60", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 2);
            header.gAddItem("60", "Zustand", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("60", "Übergabestatus", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("60", "Übergabedatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("*", "Meldung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
            header.gAddItem("250", "Übergabestapel", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
            header.gAddItem("250", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
            header.gAddItem("250", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
            header.gAddItem("60", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0x200);
            header.gAddItem("60", "Nettobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0x200);
            header.gAddItem("60", "Mwst.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0x200);
            header.gAddItem("60", "Belegsumme", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0x200);
            header.gAddItem("60", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
            // Called once after all items are added, so every title above is handed to
            // gbTranslateDescriptions.
            header.gbTranslateDescriptions(oClientInfo, "", "*");
            return header;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Each state label is translated with Dictionary.gsTranslate and passed through
            // DataTools.gsStr2Sql before being spliced into the SQL. An OrderState outside 0 to 3
            // shows as an empty string. When no transfer row matches, the LEFT JOIN leaves
            // ta.TransferStatus NULL, no WHEN matches, and the ELSE label "offen" is shown. The
            // net amount is derived as OrderSumGross minus TaxSum, e.g. 119 - 19 = 100.
            string fields = " po.OrderID AS EntityPurchaseOrders, po.OrderNumber, po.BookingDate,  pos.StateDesc,  CASE po.OrderState WHEN 0 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "neu", null)) + "                    WHEN 1 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "verarbeitet", null)) + "                    WHEN 2 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "geändert", null)) + "                    WHEN 3 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "gedruckt", null)) + "                    ELSE ''  END,   CASE ta.TransferStatus WHEN 0 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "bereit", null)) + "                    WHEN 1 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "verarbeitet", null)) + "                    WHEN 2 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "fehlerhaft", null)) + "                    ELSE " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "offen", null)) + " END,   tabi.TransferDate, tabi.ErrorMessage, tab.BatchDesc,  po.Matchcode, po.ReferenceText, po.OrderSumGross, po.OrderSumGross - po.TaxSum, po.TaxSum, po.OrderSum, po.CurrUnit";
            string tables = this.msGetTables(oClientInfo, sParams);
            // Sorted by po.OrderNumber; the page is cut with the same page size that the page
            // count uses.
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, fields, tables, this.msGetClause(oClientInfo, sParams), "", "po.OrderNumber", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rsBody;
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPages;
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount = DataMethods.glGetDBCount(oClientInfo, this.msGetTables(oClientInfo, sParams), this.msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Zero rows yields zero pages explicitly. Otherwise this is ceiling division, e.g. 41
            // rows at 20 per page gives (40 / 20) + 1 = 3.
            if (lCount > 0)
            {
                lPages = ((lCount - 1) / lPageSize) + 1;
            }
            else
            {
                lPages = 0;
            }
            return lPages;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string tables;
            // Only the order type join is inner, so orders without a transfer, batch item or
            // manual state still appear, with NULLs in those columns. The transfer join is limited
            // to ta.ItemType=2 and pairs batch items on both TransferID and matching
            // TransferStatus. The batch is reached through the batch item, so without a batch item
            // BatchDesc is NULL. An order with several matching transfer rows yields one output
            // row per match.
            tables = " tdPurchaseOrders po  INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType=pot.OrderType LEFT JOIN  (tdTransferAccounting ta LEFT JOIN tdTransferAccountingBatchItems tabi  ON ta.TransferID=tabi.TransferID AND ta.TransferStatus=tabi.Transferstatus) ON po.OrderID=ta.ItemID AND ta.ItemType=2 LEFT JOIN tdPurchaseOrderStates pos  ON po.ManualOrderState=pos.StateID  LEFT JOIN tdTransferAccountingBatches tab ON tabi.BatchID=tab.BatchID ";
            return tables;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string selectedState;
            string clause = "";
            // Always applied, before any parameter-driven filter.
            clause = DataTools.gsClauseAnd(clause, "Fincancials<>0");
            string orderNumberClause = "txtOrderNumberFromExt:OrderNumber>='$1';txtOrderNumberToExt:OrderNumber<='$1';";
            // Order number range conditions are built from the Ext text boxes by
            // gsBuildClauseFromXML and ANDed in.
            clause = DataTools.gsClauseAnd(clause, XmlFunctions.gsBuildClauseFromXML(orderNumberClause, sParams));
            string dateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string dateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // Each date bound is added only when gbDate accepts the text, and it is converted with
            // gsDate2Sql. An empty or unparseable date drops that bound.
            if (DataTypeFunctions.gbDate(dateFrom))
            {
                clause = DataTools.gsClauseAnd(clause, "po.BookingDate>=" + DataTools.gsDate2Sql(dateFrom));
            }
            if (DataTypeFunctions.gbDate(dateTo))
            {
                clause = DataTools.gsClauseAnd(clause, "po.BookingDate<=" + DataTools.gsDate2Sql(dateTo));
            }
            selectedState = XmlFunctions.gsGetXMLText(sParams, "cboOrderState", "");
            // "-1" means no filter on OrderState; any other value is converted with glCInt and
            // compared for equality.
            if (selectedState != "-1")
            {
                clause = DataTools.gsClauseAnd(clause, "OrderState=" + DataTypeFunctions.glCInt(selectedState).ToString());
            }
            selectedState = XmlFunctions.gsGetXMLText(sParams, "cboManualOrderState", "");
            // Any non-empty manual state selection filters by its integer value; an empty
            // selection means no filter.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(selectedState))
            {
                clause = DataTools.gsClauseAnd(clause, "ManualOrderState=" + DataTypeFunctions.glCInt(selectedState).ToString());
            }
            selectedState = XmlFunctions.gsGetXMLText(sParams, "cboAccountingState", "");
            // "-1" disables the accounting filter. "-2" selects orders with no matching transfer
            // row, because the LEFT JOIN leaves TransferStatus NULL. Any other value matches that
            // transfer status.
            if (selectedState != "-1")
            {
                if (selectedState == "-2")
                {
                    clause = DataTools.gsClauseAnd(clause, "ta.TransferStatus IS NULL");
                }
                else
                {
                    clause = DataTools.gsClauseAnd(clause, "ta.TransferStatus=" + DataTypeFunctions.glCInt(selectedState).ToString());
                }
            }
            // With chkAllDivisions empty, only orders of the caller's division are listed.
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
            {
                clause = DataTools.gsClauseAnd(clause, "po.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            }
            return clause;
        }
    }
}
