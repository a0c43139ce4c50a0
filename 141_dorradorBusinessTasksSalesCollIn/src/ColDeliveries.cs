/*
 * Builds collective-delivery batches: a header row in tdCollectiveDeliveryBatches plus one row per
 * open sales order position in tdCollectiveDeliveryBatchPos, each flagged as included or not.
 * Positions are chosen either from filter fields in an XML node or from an explicit list of order
 * position IDs. The XML-string overload parses and hands the node to the node overload, which
 * validates the description, creates the header through the description/division overload, fills
 * it through mInsertBatchPos, and removes the header again if no position rows were written.
 * Inclusion depends on customer lock, stock, reservations, credit limit and several general
 * properties. Extension events can rewrite the selection query, change each row's flag and stock,
 * or skip a row. Deletion removes positions and header, and only while the batch has no delivery
 * date.
 */
using dorrador.Sys.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.CollInvoices
{
    /// <summary>
    /// All members are static; they share no fields and pass state only through oClientInfo and the
    /// database, and report failures by adding to oClientInfo.oErrors and returning 0 or false.
    /// </summary>
    public class ColDeliveries
    {
        /// <summary>
        /// Returns the new batch ID or 0; 0 means no batch exists afterwards, either because of an
        /// error or because nothing matched.
        /// </summary>
        public static Int32 glCreateBatch(ClientInfo oClientInfo, string sXmlParams)
        {
            var oXMLDoc = new XmlDocument();

            // XMLDaten einlesen...
            if (!oXMLDoc.loadXML(sXmlParams))
            {
                // Unreadable XML stops here, before any database access.
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Einlesen der Prozessparameter"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Aufruf ausführen...
            return glCreateBatch(oClientInfo, oXMLDoc.documentElement);
        }
        /// <summary>
        /// Requires a non-empty txtBatchDesc that no existing batch already uses (exact match), so
        /// a duplicate is rejected before any row is written.
        /// </summary>
        public static Int32 glCreateBatch(ClientInfo oClientInfo, XmlNode oNode)
        {
            Int32 lBatchID;
            // Stays 0 when chkAllDivisions has any text, and 0 is then stored as the batch's
            // division.
            Int32 lDivisionNr = 0;

            // Parameter aus Xml lesen
            string sBatchDesc = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtBatchDesc", "");

            // Lieferstapelbeschreibung prüfen
            if (string.IsNullOrEmpty(sBatchDesc))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Stapelbeschreibung an."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }
            else
                if (DataMethods.gbDBExists(oClientInfo, "BatchDesc", "tdCollectiveDeliveryBatches",
                    "BatchDesc=" + DataTools.gsStr2Sql(sBatchDesc), PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die angegebene Stapelbeschreibung ist nicht eindeutig."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Mandant nur setzen wenn nicht alle Mandanten ausgewählt
            if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLSubNodeText(oNode, "chkAllDivisions", "")))
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

            // Lieferstapel anlegen
            lBatchID = glCreateBatch(oClientInfo, sBatchDesc, lDivisionNr);

            // Lieferstapelpositionen anlegen
            mInsertBatchPos(oClientInfo, lBatchID, oNode, "");

            // Wenn gar keine Positionen enthalten sind, dann wieder löschen
            if (!DataMethods.gbDBExists(oClientInfo, "BatchID", "tdCollectiveDeliveryBatchPos",
                "BatchID=" + lBatchID, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // Runs when the filter matched nothing, or when every row was skipped, or deleted
                // by the null-stock rule, so an empty header never survives; setting 0 also
                // suppresses the after event.
                DataMethods2.glDBDelete(oClientInfo, "tdCollectiveDeliveryBatches", "BatchID=" + lBatchID);
                lBatchID = 0;
            }

            // The after event fires only for a batch that kept at least one position row and
            // receives just its BatchID.
            if (lBatchID > 0)
            {
                var vArgs = new DynamicObject();
                vArgs.set_Prop("BatchID", lBatchID);
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "ColDeliveries", "glCreateBatch", "", vArgs);
            }

            return lBatchID;
        }
        /// <summary>
        /// Takes the next ID for the header table and inserts the row with the current user, the
        /// division and the client's booking date as CreationDate. It does no validation of its
        /// own; the node overload checks the description first.
        /// </summary>
        public static Int32 glCreateBatch(ClientInfo oClientInfo, string sBatchDesc, Int32 lDivisionNr)
        {
            Int32 lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdCollectiveDeliveryBatches");

            string sSql = "INSERT INTO tdCollectiveDeliveryBatches (BatchID, BatchDesc, UserName, DivisionNr, CreationDate) " +
            " VALUES(" + lBatchID.ToString() + "," + DataTools.gsStr2Sql(sBatchDesc) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + lDivisionNr.ToString() + "," + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + ")";

            // The execute result is not checked; the ID is returned in any case.
            DataMethods2.glDBExecute(oClientInfo, sSql);

            return lBatchID;
        }

        /// <summary>
        /// A batch counts as processed once its DeliveryDate holds a date; such a batch, or an
        /// unknown ID, yields an error and false.
        /// </summary>
        public static bool gbDeleteBatch(ClientInfo oClientInfo, Int32 lBatchID)
        {
            if (!DataMethods.gbDBExists(oClientInfo, "BatchID", "tdCollectiveDeliveryBatches", "BatchID=" + lBatchID,
                    PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kein zu löschender Stapel gefunden."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // new DateTime() is the fallback when no value is read; gbDate decides whether the
            // value counts as a date, and only then is deletion refused.
            DateTime dtDate = DataMethods.gdtGetDBValue(oClientInfo, "DeliveryDate", "tdCollectiveDeliveryBatches", "BatchID=" + lBatchID, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (DataTypeFunctions.gbDate(dtDate))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Stapel wurde bereits verarbeitet und kann daher nicht gelöscht werden."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // Positionen löschen
            DataMethods2.glDBDelete(oClientInfo, "tdCollectiveDeliveryBatchPos", "BatchID=" + lBatchID);

            // Stapel löschen
            DataMethods2.glDBDelete(oClientInfo, "tdCollectiveDeliveryBatches", "BatchID=" + lBatchID);

            // Positions are deleted before the header so no position row is left pointing at a
            // removed batch; the row counts of both deletes are not checked.
            return true;
        }

        /// <summary>
        /// Explicit-ID entry: passes no XML node, so none of the filter, state or open-batch
        /// conditions apply, only the ID list. It returns true however many rows were written.
        /// </summary>
        public static bool gbInsertBatchPos(ClientInfo oClientInfo, Int32 lBatchID, string sOrderPosIDs)
        {
            mInsertBatchPos(oClientInfo, lBatchID, null, sOrderPosIDs);

            return true;
        }

        /// <summary>
        /// Builds the selection query, lets an extension rewrite it, then walks the result ordered
        /// by order ID, computing stock, open quantity and the include flag for each row and
        /// inserting it. Per-order and null-stock rules are applied afterwards to rows already
        /// written.
        /// </summary>
        private static void mInsertBatchPos(ClientInfo oClientInfo, Int32 lBatchID, XmlNode oNode, string sOrderPosIDs)
        {
            // The left join to tdProductPlanning with PlanningType 0 brings in the planning
            // quantity and VariantID of a main position when such a row exists. Positions are
            // matched to their main position through MainPosID.
            string sTables = ""; // String Tabellen für Abfrage
            string sFields = ""; // String Felder für Abfrage
            string sSql = ""; // Hilfsstring
            string sContType;

            Recordset rsSalesOrderPos;
            Int32 lOrderPosID;
            Int32 lProductID;
            Int32 lVariantID;
            decimal cOpenQuantity;
            // Passed by ref to the combination stock lookup, so it must be assigned; between rows
            // it keeps the previous value until overwritten.
            decimal cStock = 0;
            bool bIncludePos;
            bool IsCombination;
            string sCustomerGroup;
            string sProductGroup;
            string sDeliveryRequestDateFrom, sDeliveryRequestDateTo;
            // Set only when the filter path restricts to the client's division; otherwise,
            // including the explicit-ID path, stock is read for DivisionNr 0.
            Int32 lDivisionNr = 0;
            //Tabellen
            sTables = "tdSalesOrderMainPos somp INNER JOIN tdSalesOrders so ON so.OrderID=somp.InitialOrderID " +
                " INNER JOIN tdSalesOrderPos sop ON so.OrderID=sop.OrderID AND somp.MainPositionID=sop.MainPosID " +
                " INNER JOIN tdCustomers c ON so.CustomerID=c.CustomerID " +
                " INNER JOIN tdProducts p ON somp.ProductID=p.ProductID" +
                " INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID" +
                //prodplanning
                " LEFT JOIN tdProductPlanning pp ON pp.PlanningType=0 " +
                " AND pp.MainPosID = somp.MainPositionID " +
                " AND pp.ProductID=somp.ProductID";

            //Felder
            sFields = "so.CustomerID, so.OrderID, sop.OrderPosID, somp.ProductID, somp.State1, somp.State2," +
                "pp.Quantity as ProductPlanningQuantity, c.IsFreezed, pt.IsStock, pt.IsCombination, so.AddressID, somp.MainPositionID,pp.VariantID ";

            //String zum Einschränken des Filters
            if (!String.IsNullOrEmpty(sOrderPosIDs))
            {
                // ; in , wandeln
                sOrderPosIDs = StringFunctions.Replace(sOrderPosIDs, ";", ",", true);
                // , am Anfang und Ende entfernen
                if (StringFunctions.Left(sOrderPosIDs, 1) == ",")
                    sOrderPosIDs = StringFunctions.Mid(sOrderPosIDs, 2);
                // Example: ";12;abc; 7;" becomes ",12,abc, 7,", then "12,abc, 7" after stripping
                // both ends, then "12,7" after trimming and dropping non-numeric parts. If nothing
                // numeric remains, the clause "1=2" matches no row, so no positions are inserted.
                if (StringFunctions.Right(sOrderPosIDs, 1) == ",")
                    sOrderPosIDs = StringFunctions.Left(sOrderPosIDs, StringFunctions.Len(sOrderPosIDs) - 1);
                // Nur numerische IDs übernehmen
                sOrderPosIDs = string.Join(",", (sOrderPosIDs ?? "").Split(',').Select(sID => sID.Trim()).Where(sID => { Int32 lID; return Int32.TryParse(sID, out lID); }));
                // Wenn leer, so nichts ermitteln!
                if (String.IsNullOrEmpty(sOrderPosIDs))
                    sContType = "1=2";
                else
                    sContType = "sop.OrderPosID IN (" + sOrderPosIDs + ")";
            }
            else
            {
                // Filter path: gsClauseAnd joins each condition with AND onto the growing clause,
                // starting with not completed and State1 greater than State2.
                sContType = "";
                // Nur nicht abgeschlossene Positionsmengen
                sContType = DataTools.gsClauseAnd(sContType, ("somp.Completed1=0"));
                // Nur Positionen mit Mengenüberschuss
                sContType = DataTools.gsClauseAnd(sContType, ("somp.State1>somp.State2"));
                // Nur von Mandant
                if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLSubNodeText(oNode, "chkAllDivisions", "")))
                {
                    // The same checkbox decides both the order division filter and the division
                    // used for stock lookups below.
                    sContType = DataTools.gsClauseAnd(sContType, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
                    lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
                }
                // Filteroptionen
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtOrderSource", "");  // Auftragsquelle
                // Each filter is added only when its field has text. From/to bounds are inclusive
                // and independent, so a lower bound alone or an upper bound alone is allowed.
                if (sSql.bIsNotNullOrEmpty()) sContType = sContType.gsClauseAnd("so.OrderSource=" + sSql.gs2Sql());
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtCustomerFromExt", ""); // Kundennummer von
                if (sSql.bIsNotNullOrEmpty())
                    sContType = DataTools.gsClauseAnd(sContType, ("c.CustomerNumber>=" + DataTools.gsStr2Sql(sSql)));
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtCustomerToExt", ""); // Kundennummer bis
                if (sSql.bIsNotNullOrEmpty())
                    sContType = DataTools.gsClauseAnd(sContType, ("c.CustomerNumber<=" + DataTools.gsStr2Sql(sSql)));
                // Berechtigungen ergänzen
                string sEntityPermissionFilter = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
                // The permission clause refers to tdCustomers by full name; rewriting the prefix
                // to the alias c makes it fit this join.
                sEntityPermissionFilter = StringFunctions.Replace(sEntityPermissionFilter, "tdCustomers.", "c.", true);
                sContType = DataTools.gsClauseAnd(sContType, sEntityPermissionFilter);
                // Without chkSubGroups this is plain equality. With it, the group's tree value is
                // looked up and every group whose tree starts with it is matched. For example, a
                // tree "0102" also matches "010203". If the group has no tree value, equality is
                // used.
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "cboCustomerGroup", ""); // Kundengruppe
                if (sSql.bIsNotNullOrEmpty())
                {
                    if (XmlFunctions.gsGetXMLSubNodeText(oNode, "chkSubGroups", "").bIsNullOrEmpty())
                        sContType = DataTools.gsClauseAnd(sContType, "c.CustomerGroup=" + sSql.gs2Sql());
                    else  // Auch Untergruppen beachten
                    {
                        sCustomerGroup = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                            "CustomerGroupName=" + sSql.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (sCustomerGroup.bIsNotNullOrEmpty())
                            sContType = DataTools.gsClauseAnd(sContType, "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups " +
                                "WHERE CustomerGroupTree LIKE " + (sCustomerGroup + "%").gs2Sql() + ")");
                        else
                            sContType = DataTools.gsClauseAnd(sContType, "c.CustomerGroup=" + sSql.gs2Sql());
                    }
                }
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtProductFromExt", ""); //Artikelnummer von
                if (sSql.bIsNotNullOrEmpty())
                    sContType = DataTools.gsClauseAnd(sContType, ("p.ProductNumber>=" + DataTools.gsStr2Sql(sSql)));
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtProductToExt", ""); // Artikelnummer bis
                if (sSql.bIsNotNullOrEmpty())
                    sContType = DataTools.gsClauseAnd(sContType, ("p.ProductNumber<=" + DataTools.gsStr2Sql(sSql)));
                // Same rules as the customer group, and the same chkSubGroups checkbox applies to
                // both.
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "cboProductGroup", ""); // Artikelgruppe
                if (sSql.bIsNotNullOrEmpty())
                {
                    if (XmlFunctions.gsGetXMLSubNodeText(oNode, "chkSubGroups", "").bIsNullOrEmpty())
                        sContType = DataTools.gsClauseAnd(sContType, "p.ProductGroup=" + sSql.gs2Sql());
                    else  // Auch Untergruppen beachten
                    {
                        sProductGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                            "ProductGroupName=" + sSql.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (sProductGroup.bIsNotNullOrEmpty())
                            sContType = DataTools.gsClauseAnd(sContType, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups " +
                                "WHERE ProductGroupTree LIKE " + (sProductGroup + "%").gs2Sql() + ")");
                        else
                            sContType = DataTools.gsClauseAnd(sContType, "p.ProductGroup=" + sSql.gs2Sql());
                    }
                }
                // Date filters apply only when gbDate accepts the text; anything else is ignored
                // without an error.
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtDeliveryDateFrom", ""); // Liefertermin von
                if (DataTypeFunctions.gbDate(sSql)) sContType = DataTools.gsClauseAnd(sContType, ("sop.DeliveryDate>=" + DataTools.gsDate2Sql(sSql)));
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtDeliveryDateTo", ""); // Liefertermin bis
                if (DataTypeFunctions.gbDate(sSql)) sContType = DataTools.gsClauseAnd(sContType, ("sop.DeliveryDate<=" + DataTools.gsDate2Sql(sSql)));
                sSql = XmlFunctions.gsGetXMLSubNodeText(oNode, "cboShipmentCondition", ""); // Versandart
                if (sSql.bIsNotNullOrEmpty()) sContType = DataTools.gsClauseAnd(sContType, ("so.ShipmentCondition=" + DataTools.gsStr2Sql(sSql)));

                // Nicht Angebote/Komplettierung/Konsi
                Recordset rsOrderStates;
                string sStates = "";
                // Collects the IDs of states with TransformLock=-1 into a comma list such as
                // "3,5", taking each value as read from column 0.
                rsOrderStates = DataMethods.grsGetDBRecordset(oClientInfo, "StateID", "tdSalesOrderStates", "TransformLock=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsOrderStates.EOF)
                {
                    if (sStates.bIsNotNullOrEmpty())
                        sStates = sStates + ",";
                    sStates += rsOrderStates[0].sValue;
                    rsOrderStates.MoveNext();
                }
                // With no such states no condition is added. The NOT EXISTS that follows keeps a
                // position out when it already sits in any batch without a DeliveryDate, so this
                // path does not put it into a second open batch.
                if (sStates.bIsNotNullOrEmpty())
                                        sContType = DataTools.gsClauseAnd(sContType, "so.ManualOrderState NOT IN (" + sStates + ")");
                // Aufträge/Pos ausschließen wenn sie ein Lieferstapel in einem in nicht verarbeiteten Stapel sind
                sContType = DataTools.gsClauseAnd(sContType, "NOT EXISTS("
                                              + " SELECT OrderPosID "
                                              + " FROM tdCollectiveDeliveryBatchPos bp "
                                              + "   INNER JOIN tdCollectiveDeliveryBatches b ON b.BatchID=bp.BatchID "
                                              + " WHERE b.DeliveryDate IS NULL AND bp.OrderPosID=sop.OrderPosID)");

                // The requested date is taken from the position, falling back to the order's date
                // when the position has none.
                sDeliveryRequestDateFrom = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtDeliveryRequestDateFrom", ""); // Wunschliefertermin von
                if (DataTypeFunctions.gbDate(sDeliveryRequestDateFrom))
                    sContType = DataTools.gsClauseAnd(sContType, "isNull(sop.DeliveryRequestDate,so.DeliveryRequestDate)>=" + DataTools.gsDate2Sql(sDeliveryRequestDateFrom));
                sDeliveryRequestDateTo = XmlFunctions.gsGetXMLSubNodeText(oNode, "txtDeliveryRequestDateTo", ""); // Wunschliefertermin bis
                if (DataTypeFunctions.gbDate(sDeliveryRequestDateTo))
                    sContType = DataTools.gsClauseAnd(sContType, "isNull(sop.DeliveryRequestDate,so.DeliveryRequestDate)<=" + DataTools.gsDate2Sql(sDeliveryRequestDateTo));
            }

            // A non-zero SalesShowStockWithoutLocked subtracts warehouse stock without dispo from
            // product stock; the edition check turns on the reservation deduction.
            bool bShowWarehouseStockWithoutDispos = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0, 0, 0) != 0;
            bool bReservation = Editions.gbCheckDBEditions(oClientInfo, "WWS2048");
            // Extension
            DynamicObject vArgs = new DynamicObject();
            // The before event can replace the fields, tables and clause; it also receives the XML
            // node and batch ID.
            vArgs.set_Prop("Fields", sFields);
            vArgs.set_Prop("Tables", sTables);
            vArgs.set_Prop("Clause", sContType);
            vArgs.set_Prop("XmlNode", oNode);
            vArgs.set_Prop("BatchID", lBatchID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ColDeliveries", "InsertBatchPos", "",
                vArgs);

            // Values are read back with "" as the default, so the query below always uses whatever
            // the extension left.
            sFields = vArgs.get_sProp("Fields", "");
            sTables = vArgs.get_sProp("Tables", "");
            sContType = vArgs.get_sProp("Clause", "");

            // Datensätze ermitteln zum prüfen
            Int32 lLastOrder = -1;
            // Per-order state: lLastOrder starts at -1 as "no order yet". The flags record whether
            // the current order has stock-carrying or combination positions and whether any of
            // them was included. Sorting by so.OrderID keeps each order's rows together, which the
            // group-change check relies on.
            bool bFoundStockProduct = false;
            bool bFoundOpenPos = false;
            // Reset for every row and filled by gbCheckCreditLimit through ref.
            decimal cOpenCreditLimit = 0;
            decimal cAssignedLimit = 0;

            // When set, an order whose stock-carrying positions were all excluded gets all of its
            // rows in this batch set to IncludePos=0, so its stockless positions are not delivered
            // alone.
            bool bNoSingleStocklessProduct = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveryNoSingleStocklessProduct", false);
            rsSalesOrderPos = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sContType, "", "so.OrderID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsSalesOrderPos.EOF)
            {
                cOpenCreditLimit = 0;
                cAssignedLimit = 0;

                // A new order ID means the previous order is complete: its rows are already
                // inserted, so the update can act on them before the flags are reset.
                if (lLastOrder != -1 && lLastOrder != rsSalesOrderPos["OrderID"].lValue)
                {
                    if (bNoSingleStocklessProduct && !bFoundStockProduct && bFoundOpenPos)
                        DataMethods2.glDBUpdate(oClientInfo, "tdCollectiveDeliveryBatchPos", "IncludePos=0",
                            "OrderID=" + lLastOrder + " AND BatchID=" + lBatchID);

                    bFoundStockProduct = false;
                    bFoundOpenPos = false;
                }
                lLastOrder = rsSalesOrderPos["OrderID"].lValue;

                lProductID = rsSalesOrderPos["ProductID"].lValue;
                lVariantID = rsSalesOrderPos["VariantID"].lValue;
                IsCombination = rsSalesOrderPos["IsCombination"].bValue;
                decimal cBaseOpenQuantity;
                decimal cBaseDeliveredQuantity;

                //Bestand
                if (IsCombination)  // Kombination
                {
                    // A combination without a planning variant takes the variant only when the
                    // position has exactly one variant row; with none or several it stays 0.
                    if (lVariantID == 0)
                    {
                        int VariantCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderPosVariants",
                            "OrderPosID=" + rsSalesOrderPos["OrderPosID"].lValue, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (VariantCount == 1)
                            lVariantID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdSalesOrderPosVariants",
                                "OrderPosID=" + rsSalesOrderPos["OrderPosID"].lValue, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    // Combination stock comes from gbGetCombinationsStock, written into cStock by
                    // ref.
                    FrontendApp.AspSalesTools.SalesOrderInfo.gbGetCombinationsStock(oClientInfo, rsSalesOrderPos["OrderID"].lValue, rsSalesOrderPos["OrderPosID"].lValue,
                        ref cStock, true);
                }
                else  //Kein Kombination
                {
                    // Other products read Stock for the division, product and variant, with 0 when
                    // no row exists.
                    cStock = DataMethods.gcGetDBValue(oClientInfo,
                    "Stock", "tdProductStockInfo", "DivisionNr=" + lDivisionNr + " AND ProductID=" + rsSalesOrderPos["ProductID"].lValue + " AND VariantID=" + lVariantID,
                    0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (bShowWarehouseStockWithoutDispos)
                        cStock -= Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);

                    if (bReservation)
                    {
                        // Bestand - Auto-Reservierung - Auftragsreservierung - Produktionsreservierung
                        decimal assignedCount;
                        // Total assigned quantity minus the amounts for code 1000 with the order
                        // address and code 3150 with the main position leaves what is held for
                        // others. Example: stock 10, total 6, of which 2 and 1 belong here, gives
                        // 3, so stock becomes 7.
                        assignedCount = Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo,
                            lProductID, lVariantID, 0, 0, bShowWarehouseStockWithoutDispos, true);
                        assignedCount -= Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo,
                             lProductID, lVariantID, 1000, rsSalesOrderPos["AddressID"].lValue, bShowWarehouseStockWithoutDispos, true);
                        assignedCount -= Stock.StockReservation.ReservationFunctions.gcAssignedQuantity(oClientInfo,
                             lProductID, lVariantID, 3150, rsSalesOrderPos["MainPositionID"].lValue, bShowWarehouseStockWithoutDispos, true);

                        // Clamping keeps a negative result from raising the stock.
                        if (assignedCount < 0) assignedCount = 0;
                        cStock = cStock - assignedCount;
                    }
                }

                // Offene Menge ermitteln
                if (lVariantID == 0)
                {
                    // Without a variant, open quantity is State1 minus State2, e.g. 10 − 4 = 6,
                    // and both base values are stored. With a variant, the planning quantity is
                    // used and the base values are 0.
                    cOpenQuantity = rsSalesOrderPos["State1"].cValue - rsSalesOrderPos["State2"].cValue;
                    cBaseOpenQuantity = rsSalesOrderPos["State1"].cValue;
                    cBaseDeliveredQuantity = rsSalesOrderPos["State2"].cValue;
                }
                else
                {
                    cOpenQuantity = rsSalesOrderPos["ProductPlanningQuantity"].cValue; // decimal für AVK
                    cBaseOpenQuantity = 0;
                    cBaseDeliveredQuantity = 0;
                }
                bIncludePos = true;

                //Prüfung Bestand/Freischaltung
                if (rsSalesOrderPos["IsFreezed"].bValue)
                    bIncludePos = false; // Debi gesperrt
                // Only stock-carrying or combination products are blocked by stock. Example: open
                // 6 and stock 5 excludes the row; a stockless product is never excluded here.
                if (cOpenQuantity > cStock && (IsCombination || rsSalesOrderPos["IsStock"].bValue))
                    bIncludePos = false; // Bestand zu gering und nicht Lagerlos oder Kombination

                // When set, every row is still inserted but with IncludePos 0.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveriesExludeAllPos", false))
                    // alle Pos ausschließen (wenn global gesetzt... für schnellere, einfache Bestandsprüfung)
                    bIncludePos = false;

                // Kreditlimit prüfen?
                Orders.SalesOrderTools.gbCheckCreditLimit(oClientInfo, rsSalesOrderPos["CustomerID"].lValue, 0, ref cOpenCreditLimit, ref cAssignedLimit);

                // The credit limit is read for every row and stored as OpenCreditLimit, but it
                // affects inclusion only when ColDeliveryCreditLimitCheck is set.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveryCreditLimitCheck", false))
                {
                    //=0 Nur Auftragsbetrag betrachten / 1 Auftragsbetrag + Wert der Lieferungen ohne LS
                    bool bCalcWithValueOfDeliveries = (dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "CreditLimit_CalcType", null, 0, 0) == 1);
                    decimal auftragswert = 0;

                    // With CreditLimit_CalcType 1, the gross value of this customer's included
                    // rows in all undelivered batches is added. This includes rows written earlier
                    // in this run, plus this position's open value. Otherwise auftragswert stays
                    // 0.
                    if (bCalcWithValueOfDeliveries)
                    {
                        // Amount is (PriceS+DiscountS)*OpenQuantity/BaseQuantity; e.g. (20 + −2) ×
                        // 5 / 1 = 90, and then tax on 90 is added.
                        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "(sop.PriceS+sop.DiscountS)*OpenQuantity/sop.BaseQuantity as Amount,sop.TaxKey"
                                                            , "tdCollectiveDeliveryBatches cdb "
                                                            + " INNER JOIN tdCollectiveDeliveryBatchPos cdbp ON cdb.BatchID=cdbp.BatchID "
                                                            + " INNER JOIN tdSalesOrderPos sop ON cdbp.OrderPosID=sop.OrderPosID"
                                                          , "cdb.DeliveryDate is NULL AND cdbp.CustomerID=" + rsSalesOrderPos["CustomerID"].lValue + " AND cdbp.IncludePos=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        while (!rs.EOF)
                        {
                            auftragswert += rs["Amount"].cValue;
                            auftragswert += Tax.gcGetTaxValue2(oClientInfo, rs["TaxKey"].lValue, rs["Amount"].cValue, true);
                            rs.MoveNext();
                        }

                        // Same formula, using this row's computed open quantity instead of a
                        // stored one.
                        Recordset rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "(sop.PriceS+sop.DiscountS)*" + DataTypeFunctions.Str(cOpenQuantity) + "/sop.BaseQuantity as Amount,sop.TaxKey"
                                                           , "tdSalesOrderPos sop", "sop.OrderPosID=" + rsSalesOrderPos["OrderPosID"].lValue, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        while (!rs2.EOF)
                        {
                            auftragswert += rs2["Amount"].cValue;
                            auftragswert += Tax.gcGetTaxValue2(oClientInfo, rs2["TaxKey"].lValue, rs2["Amount"].cValue, true);
                            rs2.MoveNext();
                        }
                    }

                    // A limit of 0 or below means no check. Example: limit 1000, assigned 700,
                    // value 300 leaves 0, so the row is excluded.
                    if (cOpenCreditLimit > 0 && (cOpenCreditLimit - cAssignedLimit - auftragswert) <= 0) // Kredit erschöpft
                    {
                        bIncludePos = false;
                    }
                }

                // Uses the flag as it stands before the per-row extension, so a later change by
                // the extension does not affect the per-order rule.
                if (IsCombination || rsSalesOrderPos["IsStock"].bValue)
                {
                    bFoundOpenPos = true;
                    if (bIncludePos) bFoundStockProduct = true;
                }

                // Extension
                vArgs = new DynamicObject();
                // The per-row event sees the recordset, the flag and the stock; it may change
                // IncludePos and Stock, or set SkipPos.
                vArgs.set_Prop("BatchID", lBatchID);
                vArgs.set_Prop("rs", rsSalesOrderPos);
                vArgs.set_Prop("IncludePos", bIncludePos);
                vArgs.set_Prop("Stock", cStock);

                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ColDeliveries", "InsertBatchPos2", "",
                    vArgs);

                bIncludePos = vArgs.get_bProp("IncludePos", false);
                cStock = vArgs.get_cProp("Stock", 0);
                bool bSkipPos = vArgs.get_bProp("SkipPos", false);

                // A skipped row is not written but has already counted toward the per-order flags.
                if (!bSkipPos)
                {

                    // Positionen eintragen
                    lOrderPosID = RecordID.glGetNextRecordID(oClientInfo, "tdCollectiveDeliveryBatchPos");
                    // lOrderPosID here holds the new BatchPosID. OrderedQuantity and
                    // DeliveredQuantity receive the base values, StockQuantity the computed stock,
                    // IncludePos the glCInt form of the flag, and OpenCreditLimit the limit minus
                    // assigned.
                    sSql = "INSERT INTO tdCollectiveDeliveryBatchPos" +
                            "(BatchPosID, BatchID, CustomerID, OrderID, OrderPosID, ProductID, MainVariantID, OrderedQuantity, DeliveredQuantity, " +
                            "OpenQuantity, StockQuantity, IncludePos, OpenCreditLimit) " +
                            "VALUES ( " + lOrderPosID + "," + lBatchID + "," + rsSalesOrderPos["CustomerID"].lValue + "," +
                            rsSalesOrderPos["OrderID"].lValue + "," + rsSalesOrderPos["OrderPosID"].lValue + "," + lProductID + "," + lVariantID + "," +
                            DataTypeFunctions.Str(cBaseOpenQuantity) + "," + DataTypeFunctions.Str(cBaseDeliveredQuantity) + "," + DataTypeFunctions.Str(cOpenQuantity) + "," + DataTypeFunctions.Str(cStock) + "," + DataTypeFunctions.glCInt(bIncludePos) + "," +
                            (cOpenCreditLimit - cAssignedLimit).gs2Sql() + ")";

                    DataMethods2.glDBExecute(oClientInfo, sSql);
                }
                // Advances the recordset; every row is either written or skipped before moving on.
                rsSalesOrderPos.MoveNext();
            }

            // Letzten Auftrag ebenfalls prüfen
            if (bNoSingleStocklessProduct && !bFoundStockProduct && bFoundOpenPos)
                DataMethods2.glDBUpdate(oClientInfo, "tdCollectiveDeliveryBatchPos", "IncludePos=0",
                    "OrderID=" + lLastOrder + " AND BatchID=" + lBatchID);

            // The check just above applies the per-order rule to the final order, which has no
            // later row to trigger it; with no rows bFoundOpenPos is false, so nothing is updated.
            // The optional delete then removes every row of an order in this batch that has no row
            // with StockQuantity above 0, whatever its IncludePos. For example, an order with
            // stocks 0 and 0 goes, while one with 0 and 3 stays.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveryNoOrdersWithNullStock", false))
                DataMethods2.glDBExecute(oClientInfo, "DELETE bp FROM tdCollectiveDeliveryBatchPos bp "
                                                    + " WHERE BatchID=" + lBatchID + " AND OrderID NOT IN (SELECT DISTINCT OrderID FROM tdCollectiveDeliveryBatchPos "
                                                    + " WHERE BatchID=bp.BatchID AND OrderID=bp.OrderID AND StockQuantity>0) ");
        }
    }
}
