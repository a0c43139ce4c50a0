/*
 * Builds a paged report that totals stock taken out of warehouses by the stock sessions of
 * external production orders, next to the quantity each linked order position needs. The reporting
 * framework calls the interface methods one at a time: caption, header, page count, body pages,
 * footer and group info line. Page count and body use the same joins from msGetTables and the same
 * filter from msGetClause. The page count groups by fewer keys than the body. The body adds
 * variant text and converted quantities row by row after the query.
 */
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    /// <summary>
    /// 06.07.17
    /// Sammel-Beistellliste für Fremdfertigungsaufträge (Materialbeistellung)
    /// </summary>
    public class ExternalProductionPurchaseOrderStock : IRptInterface
    {

        #region gsGetRptCaption
        /// <summary>
        /// Berichtsköpfe zurückgeben
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <returns></returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string strCaption;

            // The caption does not depend on sParams. It is the dictionary translation of one
            // fixed text.
            strCaption = Dictionary.gsTranslate(oClientInfo, "Sammel-Beistellliste");

            return strCaption;
        }
        #endregion

        #region gsGetRptInfoString
        /// <summary>
        /// 06.07.17
        /// Zusatzzeile im Reportkopf mit der Lagersitzung besetzen
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <param name="nInfoString">Infozeile, für die der String gefordert ist</param>
        /// <returns></returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title line is filled. Every other info line gets an empty string.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue is read as a stock session ID. The inner join returns a
                // description only when that session is registered as an external production order
                // session.
                string sSQL = "SELECT SessionDesc FROM tdExternalProductionOrderSessions inner join tdStockSessions on tdExternalProductionOrderSessions.StockSessionID = tdStockSessions.SessionID WHERE StockSessionID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
                Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                // The description is prefixed with the "$EntityStockSessions$" marker.
                return "$EntityStockSessions$" + oRs.get_Fields("SessionDesc").sValue;
            }
            return "";
        }
        #endregion

        #region goGetRptHeader
        /// <summary>
        /// Reportkopfzeile erstellen
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <returns></returns>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // Seven columns are defined. A width of "*" lets the short description column take the
            // remaining space.
            clsRptHeader oRptHeader = new clsRptHeader();

            oRptHeader.gAddItem("100", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight);
            oRptHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Menge(benötigt)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight);
            oRptHeader.gAddItem("30", "ME(benötigt)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            // The extra key "Abgangslager" is the same name grsGetRptBody passes to
            // gbSettingShowCol. That check decides whether the warehouse description is actually
            // queried or left empty.
            oRptHeader.gAddItem("100", "Abgangslager", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "Abgangslager", 512);


            // Tranlation
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }
        #endregion

        #region grsGetRptBody
        /// <summary>
        /// Aktuelle Seite holen
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <param name="lPage">Seite</param>
        /// <returns></returns>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            int lPageSize;
            string sTables, sClause, sFields, strSortFields;
            // Passed by ref to the unit conversion for every row and then written back. The value
            // from one row is reused as the buffer for the next.
            decimal targetUnitVal = default;

            // The reporting page size is read here and again in glGetRptPageCount, so both methods
            // use the same value.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            //sFields - BEGIN
            sFields = @"
tdStockJournalMain.ProductID as EntityProducts, tdProducts.ProductNumber, tdProducts.Matchcode , sum(tdStockJournalWarehouse.QuantityRemoved - tdStockJournalWarehouse.QuantityAdded) as Quantity, min(tdStockJournalMain.Unit) as Unit,SUM(epp.Quantity) as QuantityNeeded,MIN(epp.Unit) as UnitNeeded,
$FieldWarehouseOut$,tdStockJournalWarehouse.VariantID as HIDDENVariantID, '' as HIDDENVariantDesc
";
            //sFields - END

            sClause = msGetClause(oClientInfo, sParams);
            sTables = msGetTables(oClientInfo, sParams);


            // Aggregates in sFields are computed per product and variant. Quantity is the net
            // removal, removed minus added. For example, two warehouse rows of the same product
            // and variant that removed 5 and 3 give Quantity 8.
            string strGroupFields = "tdStockJournalMain.ProductID,tdProducts.ProductNumber,tdProducts.Matchcode,tdStockJournalWarehouse.VariantID";

            // Sortierung - BEGIN
            strSortFields = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // The cboOrder value is used only if it contains word characters, dots, whitespace,
            // commas or brackets and nothing else. A null, empty or otherwise shaped value falls
            // back to sorting by product number.
            if (!System.Text.RegularExpressions.Regex.IsMatch(strSortFields ?? "", @"^[\w\.\s,\[\]]+$")) strSortFields = "tdProducts.ProductNumber";
            // When the column setting is on, the warehouse description comes from a subquery and
            // WarehouseID joins the grouping. Each warehouse then gets its own row. When it is
            // off, the column is blank and all warehouses of a product and variant fall into one
            // row.
            if (ReportingTools.gbSettingShowCol(oClientInfo, "ExternalProductionPurchaseOrderStock", "Abgangslager"))
            {
                sFields = StringFunctions.Replace(sFields, "$FieldWarehouseOut$", "(SELECT WarehouseDesc FROM tdWarehouses WHERE WarehouseID=tdStockJournalWarehouse.WarehouseID) as WarehouseOutDesc", true);
                strGroupFields = strGroupFields + ",tdStockJournalWarehouse.WarehouseID";
            }
            else
            {
                sFields = StringFunctions.Replace(sFields, "$FieldWarehouseOut$", "'' as WarehouseOutDesc", true);
            }


            // ist Gruppierung auf Externe Produktionsauftragssitzung aktiv?
            int SessionIDGroup = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "chkGroupSessionID"));
            // A value of -1 turns on grouping by session. The session ID is exposed as
            // rptGroupStockSessionID. Sorting starts with the session description, so the rows of
            // one session stay together.
            if (SessionIDGroup == -1)
            {
                sFields += ",StockSessionID as rptGroupStockSessionID";
                strGroupFields += ",SessionDesc,StockSessionID";
                strSortFields = "SessionDesc," + strSortFields;
            }

            // Sortierung - END


            oRs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize,  sFields, sTables, sClause, strGroupFields, strSortFields, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRs.EOF)
            {
                // The variant lookup runs only for a positive variant ID. IsNull prefers
                // VariantText over VariantDesc. The result is appended to the matchcode, for
                // example "Bolt - Red".
                if (oRs.get_Item("HIDDENVariantID").lValue > 0)
                {
                    oRs.get_Item("HIDDENVariantDesc").Value = DataMethods.gsGetDBValue(oClientInfo, "IsNull(tdProductVariants.VariantText, tdProductVariants.VariantDesc)", "tdProductVariants",
                               "ProductID=" + oRs.get_Item("EntityProducts").lValue + " and VariantID=" + oRs.get_Item("HIDDENVariantID").lValue);
                    oRs.get_Item("MatchCode").Value = oRs.get_Item("MatchCode").sValue + " - " + oRs.get_Item("HIDDENVariantDesc").sValue;
                }
                // Mengen in XFREF-Einheiten umrechnen (für SUM notwendig)
                ProductUnit.gbConvertToTargetUnit(oClientInfo, oRs.get_Item("Quantity").cValue, oRs.get_Item("Unit").sValue,
                                                    oRs.get_Item("EntityProducts").lValue, ref targetUnitVal);
                // Only Quantity is converted. QuantityNeeded and the Unit column keep the values
                // the query returned.
                oRs.get_Item("Quantity").Value = targetUnitVal;

                // After the loop the recordset stands past its last row and is returned in that
                // position.
                oRs.MoveNext();
            }

            return oRs;
        }
        #endregion


        #region goGetRptFooter
        /// <summary>
        /// Reportfußzeile erstellen
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <param name="sRepeatParam">Neuer Report je Wert in dieser Spalte</param>
        /// <returns></returns>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // The footer has seven items, the same count as the header columns. They are a
            // translated "Ware erhalten" label, an empty 80px-high table and five empty cells.
            clsRptFooter oRptFooter = new clsRptFooter();

            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Ware erhalten"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem(@"<TABLE border=0 height=80px width=100%><TR><TD class=head ></TD></TR></TABLE>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlRight, "");

            return oRptFooter;
        }
        #endregion

        #region glGetRptPageCount
        /// <summary>
        /// Seitenzahlen holen
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <param name="sInfoText">ausgelesene Info bzw.Hinweistext für den Benutzer</param>
        /// <returns></returns>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            string sTables;
            string sClause;

            sClause = msGetClause(oClientInfo, sParams);
            // Counts groups of product and variant, plus the session when chkGroupSessionID is -1.
            // Each group counts as one body row.
            string strGroupFields = "tdStockJournalMain.ProductID,tdStockJournalWarehouse.VariantID";
            int SessionIDGroup = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "chkGroupSessionID"));
            if (SessionIDGroup == -1) strGroupFields += ",StockSessionID";

            // The GROUP BY is appended to the filter text because the fast recordset call is given
            // no separate grouping argument.
            sClause = sClause + " Group by " + strGroupFields;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sTables = msGetTables(oClientInfo, sParams);

            FastRecordset fRecordset;
            int RecordCount;
            fRecordset = DataMethods.gfrsGetFastRecordset(oClientInfo, "tdStockJournalMain.ProductID", sTables, sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            RecordCount = fRecordset.RecordCount;
            if (RecordCount > 0)
            {
                // This is ceiling division. For example, 51 groups with a page size of 25 give (51
                // - 1) / 25 + 1 = 3 pages.
                return (RecordCount - 1) / lPageSize + 1;
            }
            else
            {
                // Abbruch
                return 0;
            }
        }

        #endregion

        #region goGetRptGroupFooter
        /// <summary>
        /// No group footer is produced. Null is returned for every group value.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion
        #region msGetTables()
        /// <summary>
        /// SQL-Table-Clause für die Sammel-Beistellliste
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <returns></returns>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;

            // The join chain runs from order session to stock session positions, journal entries,
            // warehouse rows and products. Variants and stock sessions are left joined, so missing
            // ones keep rows. The inner join on epp keeps only positions whose ReferenceEntity is
            // 'ExternalProductionOrderPos' and whose ReferenceInfo matches an order position.
            sTables = "tdExternalProductionOrderSessions inner join tdStockSessionPos on tdExternalProductionOrderSessions.StockSessionID = tdStockSessionPos.SessionID " +
                "inner join tdStockJournalMain on tdStockJournalMain.PosID = tdStockSessionPos.PosID " +
                "inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID " +
                "inner join tdProducts on tdProducts.ProductID = tdStockJournalMain.ProductID " +
                "left join tdProductVariants on tdProductVariants.VariantID = tdStockJournalWarehouse.VariantID " +
                "left join tdStockSessions on tdExternalProductionOrderSessions.StockSessionID = tdStockSessions.SessionID " +
                "inner join tdExternalProductionOrderPos epp ON epp.OrderPosID = tdStockSessionPos.ReferenceInfo " +
                " AND tdStockSessionPos.ReferenceEntity = 'ExternalProductionOrderPos' ";

            return sTables;
        }

        #endregion

        #region  msGetClause
        /// <summary>
        /// SQL-Where-Clause für die Sammel-Beistellliste
        /// </summary>
        /// <param name="oClientInfo">Mandant</param>
        /// <param name="sParams">Parameter</param>
        /// <returns></returns>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // The selected session IDs come from the client value list "PurchaseOrderStock". Their
            // semicolons are turned into commas for the IN list.
            string strStockSessions = ClientValues.gsGetClientValueList(oClientInfo, "PurchaseOrderStock");

            // An empty list becomes "0", so the IN clause still has an entry.
            if (strStockSessions.bIsNullOrEmpty()) strStockSessions = "0";
            sClause = DataTools.gsClauseAnd(sClause, "StockSessionID in (" + StringFunctions.Replace(strStockSessions, ";", ",", true) + ")");
            // Only warehouse rows with a removal are included. Together with the ShowProviding
            // flag of -1, this limits the report to positions marked for providing.
            sClause = DataTools.gsClauseAnd(sClause, "tdStockJournalWarehouse.QuantityRemoved > 0");
            sClause = DataTools.gsClauseAnd(sClause, "epp.ShowProviding=-1");

            return sClause;
        }
        #endregion

    }
}
