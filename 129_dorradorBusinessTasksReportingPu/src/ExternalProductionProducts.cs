/*
 * Builds a paged report of the stock issued for one external production order and shows the
 * quantities the order positions require. It reads the order ID, and optionally a stock session
 * ID, from the XML in sParams. The page count and the body use the same joins from msGetTables and
 * the same filter from msGetClause, so the counted rows match the rows shown. The body sums
 * removed minus added stock per product, unit, variant and optionally issuing warehouse. Each
 * fetched row then gets its variant text and a unit conversion, and the footer adds a receipt
 * caption.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class ExternalProductionProducts : IRptInterface
    {
        /// <summary>
        /// Returns a report caption for the report
        /// </summary>        
        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // If txtOrderID is missing, it defaults to an empty string before conversion, and the
            // lookups below run with that converted value.
            int lOrderID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));

            // The text is translated while it still holds the $1 placeholder, so the translated
            // text keeps a spot for the order.
            string sReturn = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beistellliste für Fremdfertigungsauftrag $1");

            // Number and description come from two separate lookups and are joined with ", ". For
            // example, number "A-17" and description "Housing" give "A-17, Housing" in place of
            // $1.
            string sOrder = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdExternalProductionOrders", "OrderID=" + lOrderID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + ", " +
                            Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "OrderDesc", "tdExternalProductionOrders", "OrderID=" + lOrderID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sReturn = Sys.Tools.StringFunctions.Replace(sReturn, "$1", sOrder, true);

            return sReturn;
        }


        /// <summary>
        /// Returns the information text for the report
        /// </summary>        
        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group-title info string can carry text: a prompt to pick an order when the
            // ID converts to 0. Every other request returns an empty string.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lOrderID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));
                if (lOrderID == 0) return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Fremdfertigungsauftrag aus.");
            }
            return "";
        }


        /// <summary>
        /// Returns a report header for the report
        /// </summary>        
        public clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            var oReturn = new clsRptHeader();

            oReturn.gAddItem("100", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraDefaultAlign, "", 0);
            oReturn.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraDefaultAlign, "", 0);
            oReturn.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "", 0);
            oReturn.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraDefaultAlign, "", 0);
            oReturn.gAddItem("100", "Menge(benötigt)", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "", 0);
            oReturn.gAddItem("30", "ME(benötigt)", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraDefaultAlign, "", 0);
            // The "Abgangslager" key here is the same column name that gbSettingShowCol checks in
            // the body and the page count, so this header column and the optional warehouse field
            // are tied to one setting.
            oReturn.gAddItem("100", "Abgangslager", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "Abgangslager", 512);

            // Turns the German captions above into the client's language before the header is
            // returned.
            oReturn.gbTranslateDescriptions(oClientInfo, "", "*");

            return oReturn;
        }


        /// <summary>
        /// Returns the records for the report
        /// </summary>        
        public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize;
            string sSelect, sTables, sOrder;
            decimal cQuantity;
            // Initialised because it is passed by ref to the unit conversion below, which C#
            // requires to be definitely assigned first.
            cQuantity = default;

            // DB-Werte abrufen
            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // $FieldWarehouseOut$ is replaced in both branches below, so WarehouseOutDesc always
            // exists in the result. The variant text is read through MIN and falls back to
            // VariantDesc when it is null. Through the left join, rows without a variant get null
            // for both.
            sSelect = "tdStockJournalMain.ProductID as EntityProducts, tdProducts.ProductNumber, tdProducts.Matchcode " + 
                      " , SUM(tdStockJournalWarehouse.QuantityRemoved - tdStockJournalWarehouse.QuantityAdded) as Quantity, tdStockJournalMain.Unit" + 
                      " ,epp.Quantity as QuantityNeeded,epp.Unit as UnitNeeded" + 
                      " ,$FieldWarehouseOut$" + 
                      " ,tdStockJournalWarehouse.VariantID as HIDDENVariantID, IsNull(MIN(CONVERT(nvarchar(max),tdProductVariants.VariantText)), MIN(tdProductVariants.VariantDesc)) as HIDDENVariantDesc";

            sTables = msGetTables(oClientInfo, sParams);

            // This list repeats every non-aggregated select column. Keep it in step with sSelect
            // and with the list in glGetRptPageCount when columns change.
            string sOrderBy = "tdStockJournalMain.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode, tdStockJournalMain.Unit, epp.Quantity, epp.Unit, tdStockJournalWarehouse.VariantID";

            // if the column setting is checked, add the issuing warehouse
            if (ReportingTools.gbSettingShowCol(oClientInfo, "ExternalProductionProducts", "Abgangslager", true))
            {
                // The warehouse name comes from a correlated subquery. WarehouseID is added to the
                // column list so that rows split per warehouse only when the column is shown.
                sSelect = Sys.Tools.StringFunctions.Replace(sSelect, "$FieldWarehouseOut$", "(SELECT WarehouseDesc FROM tdWarehouses WHERE WarehouseID=tdStockJournalWarehouse.WarehouseID) as WarehouseOutDesc", true);
                sOrderBy = sOrderBy + ",tdStockJournalWarehouse.WarehouseID";
            }
            else
            {
                sSelect = Sys.Tools.StringFunctions.Replace(sSelect, "$FieldWarehouseOut$", "'' as WarehouseOutDesc", true);
            }

            // The user-chosen sort from cboOrder is handed on to the paging call as a separate
            // argument.
            sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // Only word characters, dots, whitespace, commas and square brackets may reach the SQL
            // sort. For example, "ProductNumber DESC" passes, while "ProductNumber;--" is cleared
            // to an empty string. A null value is tested as an empty string.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

            // get records
            var oReturn = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sTables, msGetClause(oClientInfo, sParams), sOrderBy, sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);


            // bei jedem Datensatz überprüfen ob variant gesetzt, wenn ja die beschreibung entsprechend anpassen
            while (!oReturn.EOF)
            {
                // A row with a variant gets its description appended to the match code. For
                // example, "Screw" with variant "M6" becomes "Screw - M6".
                if (oReturn["HIDDENVariantID"].lValue > 0) oReturn["MatchCode"].Value = oReturn["MatchCode"].sValue + " - " + oReturn["HIDDENVariantDesc"].sValue;
                // The summed quantity is converted from the journal unit for the product given by
                // EntityProducts. The result comes back through cQuantity and is written into the
                // row.
                BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, oReturn["Quantity"].cValue, oReturn["Unit"].sValue, oReturn["EntityProducts"].lValue, ref cQuantity);
                oReturn["Quantity"].Value = cQuantity;
                oReturn.MoveNext();
            }

            return oReturn;
        }


        /// <summary>
        /// Returns a report footer for the report
        /// </summary>        
        public clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            var oReturn = new clsRptFooter();

            oReturn.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ware erhalten"), wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");

            // Adds an empty table 80px high as blank space below the "Ware erhalten" caption.
            oReturn.gAddItem("<TABLE border=0 height=80px width=100%><TR><TD class=head ></TD></TR></TABLE>", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");
            // Pads the footer with empty, right-aligned items.
            oReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");
            oReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");
            oReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");
            oReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");
            oReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfcraRight, "");

            return oReturn;
        }


        /// <summary>
        /// Returns the page count for the report
        /// </summary>        
        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize, lCount;

            int lOrderID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));
            // Without an order, msGetClause would filter only by session and quantity. Returning 0
            // here shows no pages at all.
            if (lOrderID == 0) return 0; // no order selected -> Count=0


            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // This must match the body's column list, including the optional WarehouseID, so each
            // counted record is one body row.
            string sSelect = "tdStockJournalMain.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode, tdStockJournalMain.Unit, epp.Quantity, epp.Unit, tdStockJournalWarehouse.VariantID";

            // if the column setting is checked, add the issuing warehouse
            if (ReportingTools.gbSettingShowCol(oClientInfo, "ExternalProductionProducts", "Abgangslager", true))
            {
                sSelect = sSelect + ",tdStockJournalWarehouse.WarehouseID";
            }

            var oRecords = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "tdStockJournalMain.ProductID",
                                              msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams),
                                              sSelect, "",
                                              Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The record count is the number of rows the body will show across all pages.
            lCount = oRecords.RecordCount;

            // Ceiling division: 45 records with a page size of 20 give (45 - 1) / 20 + 1 = 3
            // pages.
            if (lCount > 0) return (lCount - 1) / lPageSize + 1; else return 0;
        }


        /// <summary>
        /// Generates the group footer records for the report
        /// </summary>        
        public clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Null means the report has no group footers.
            return null;
        }


        /// <summary>
        /// Returns the report JOINS
        /// </summary>        
        private string msGetTables(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The chain runs from order sessions to stock session positions, then to journal
            // entries and their warehouse lines, then to products. Variants are left-joined so
            // rows without a variant remain. The inner join on epp keeps only session positions
            // whose ReferenceEntity is 'ExternalProductionOrderPos' and whose ReferenceInfo
            // matches an order position.
            string sReturn = "tdExternalProductionOrderSessions inner join tdStockSessionPos on tdExternalProductionOrderSessions.StockSessionID = tdStockSessionPos.SessionID " +
                             "inner join tdStockJournalMain on tdStockJournalMain.PosID = tdStockSessionPos.PosID " +
                             "inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID " +
                             "inner join tdProducts on tdProducts.ProductID = tdStockJournalMain.ProductID " +
                             "left join tdProductVariants on tdProductVariants.VariantID = tdStockJournalWarehouse.VariantID " +
                             "inner join tdExternalProductionOrderPos epp ON epp.OrderPosID = tdStockSessionPos.ReferenceInfo AND tdStockSessionPos.ReferenceEntity = 'ExternalProductionOrderPos' ";
            return sReturn;
        }


        /// <summary>
        /// Returns the report CLAUSES
        /// </summary>        
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Starts empty, and each gsClauseAnd call ANDs one condition onto what has been built
            // so far.
            string sReturn = "";

            // filter by order, if selected            
            int lOrderID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderID", ""));
            // Only a positive order ID adds this filter; 0 or a negative value leaves it out.
            if (lOrderID > 0) sReturn = Sys.Data.DataTools.gsClauseAnd(sReturn, "tdExternalProductionOrderSessions.OrderID=" + lOrderID.ToString());

            int lSessionID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtSessionID", ""));
            // The session filter is optional and, when present, narrows the order filter further
            // to one stock session.
            if (lSessionID > 0) sReturn = Sys.Data.DataTools.gsClauseAnd(sReturn, "tdExternalProductionOrderSessions.StockSessionID=" + lSessionID.ToString());

            // Only warehouse lines with a removal are summed. For example, a line with 10 removed
            // and 2 added contributes 8, while a line with 0 removed is excluded entirely.
            sReturn = Sys.Data.DataTools.gsClauseAnd(sReturn, "tdStockJournalWarehouse.QuantityRemoved > 0");

            // Only these positions which are marked with "Display on beistellliste"
            sReturn = Sys.Data.DataTools.gsClauseAnd(sReturn, "epp.ShowProviding=-1");

            return sReturn;
        }
    }
}
