/*
 * Keeps planning rows in tdProductPlanning in step with blanket-order call-off positions, and
 * turns such positions into new sales documents. gbUpdateDispo reads a call-off position through
 * its blanket order product, blanket order and sales order, then inserts or updates planning rows:
 * one per combination part when the initial sales position has a combinations mark, otherwise one
 * row. gbDeleteDispo removes them. glCreateOrder and glCreateDelivery both build a document from
 * the blanket order's document, keep only the position that references the chosen source position,
 * save it, store the new position IDs on the call-off row and delete its planning rows.
 * gsGetOpenBlanketOrders and glCreateProductPos find open blanket orders and link an existing
 * order position as a new call-off, with SysEvents hooks letting handlers change or veto several
 * steps.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using dorrador.BusinessTasks.Sales.Orders;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.BlanketOrders
{
    /// <summary>
    /// Stateless static helpers. Every method gets database access and the error list through the
    /// ClientInfo it is passed, so calls can be made in any order.
    /// </summary>
    public class OrderFunctions
    {
        /// <summary>
        /// Dispo für Rahmenauftragsposition aktualisieren
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductPosID"></param>
        /// <returns></returns>
        public static bool gbUpdateDispo(ClientInfo oClientInfo, Int32 lProductPosID)
        {
            // sWhere first filters the position lookup and is then reused as the key for the
            // planning rows.
            String sClause;
            String sFrom;
            String sWhere;

            String sSql;

            Recordset objRs;

            // oProp carries ProductPosID to the before and after handlers. A handler that sets
            // Return makes the method return its Result at once.
            DynamicObject oProp = new DynamicObject();

            oProp.set_Prop("ProductPosID", lProductPosID);

            // The before event is raised ahead of the BlanketOrderWriteDispo check, so handlers
            // run even when planning writes are switched off.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrders_OrderFunctions", "UpdateDispo", "", oProp);

            // An override here skips every planning insert, update and delete, and the after event
            // is not raised.
            if (oProp.get_bProp("Return"))
                return oProp.get_bProp("Result");

            // Dispo schreiben?
            if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketOrderWriteDispo", false, 0, 0))
                return true;

            // Positionsdaten ermitteln
            sClause = @"so.DivisionNr, bop.ProductID, bopp.DeliveryDate, bopp.Quantity, bop.InitialSalesOrderPosID";

            // The inner joins need every level to exist: call-off position, blanket order product
            // (ProductID, InitialSalesOrderPosID), blanket order and sales order (DivisionNr). If
            // any link is missing there is no row, and the method returns false.
            sFrom = @"tdBlanketOrderProductPos bopp " +
                              @" INNER JOIN tdBlanketOrderProducts bop ON bopp.BlanketOrderProductID=bop.BlanketOrderProductID" +
                              @" INNER JOIN tdBlanketOrders bo ON bopp.BlanketOrderID=bo.BlanketOrderID" +
                              @" INNER JOIN tdSalesOrders so ON bo.SalesOrderID=so.OrderID";

            sWhere = @"bopp.ProductPosID=" + lProductPosID;

            // One row is expected, because ProductPosID identifies a single call-off position.
            objRs = DataMethods.grsGetDBRecordset(oClientInfo, sClause, sFrom, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Returns false without raising the after event.
            if (objRs.EOF)
                return false;
            // Lieferdatum
            DateTime dt = objRs["DeliveryDate"].dtValue;
            // A missing or invalid delivery date falls back to the client's booking date. It is
            // not written back here, unlike in glCreateOrder and glCreateDelivery.
            if (!DataTypeFunctions.gbDate(dt))  // Kein Datum-> Buchungsdatum verwenden
                dt = oClientInfo.oClientProperties.dtBookingDate;
            // Menge
            Decimal c = objRs["Quantity"].cValue;
            // Belegposition
            Int32 l = objRs["InitialSalesOrderPosID"].lValue;
            // Kombinationen
            Boolean bCombinations = DataMethods.gbGetDBValue(oClientInfo, "CombinationsMark", "tdSalesOrderPos", "OrderPosID=" + l, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The combinations mark of the initial sales position decides between one planning row
            // per combination part and a single row for the position.
            if (bCombinations)
            {
                // The initial position's BaseQuantity is the divisor that spreads the call-off
                // quantity over the parts, and zero becomes 1 to avoid division by zero. Example:
                // call-off quantity 20, BaseQuantity 10 and a part's BaseQuantityS of 3 give a
                // planned quantity of (20 / 10) * 3 = 6.
                Decimal cBaseMengeEinkaufspreis = DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdSalesOrderPos", "OrderPosID=" + l, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cBaseMengeEinkaufspreis == 0)
                    cBaseMengeEinkaufspreis = 1;

                // A zero call-off quantity removes every planning row of the position, combination
                // rows included, because they all share OrderPosID and the planning type.
                if (c == 0)
                {
                    gbDeleteDispo(oClientInfo, lProductPosID);
                }
                else
                {
                    // Only combination rows whose own CombinationsMark is 0 get planning rows.
                    Recordset objRs2 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPosCombinations", "CombinationsMark=0 AND OrderPosID=" + objRs["InitialSalesOrderPosID"].lValue, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!objRs2.EOF)
                    {
                        // Each part's row is keyed by the call-off position in OrderPosID and the
                        // combination ID in OrderPosID2.
                        Int32 lCombID = objRs2["OrderPosCombID"].lValue;

                        // Dispo-Satz vorhanden?
                        sWhere = @"PlanningType=7" +
                                        @" AND OrderPosID=" + lProductPosID + " AND OrderPosID2=" + lCombID;

                        // The existence check decides between inserting a new row and updating an
                        // existing one, so repeated calls do not add duplicates.
                        if (!DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            // A new PlanningID is drawn only for inserts.
                            Int32 lPlanningID = RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning");

                            // Highest VariantID recorded for this combination part, or 0 when it
                            // has none. A 0 stays 0, because the main-variant lookup below is
                            // skipped.
                            Int32 lMainVar = DataMethods.glGetDBValue(oClientInfo, "MAX(VariantID)", "tdSalesOrderPosCombVariants", @"OrderPosID=" + objRs["InitialSalesOrderPosID"].lValue + " AND OrderPosCombID=" + objRs2["OrderPosCombID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                            // glGetMainVariantID maps the found variant to the product's main
                            // variant.
                            if (lMainVar != 0)
                                lMainVar = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, objRs["ProductID"].lValue, lMainVar);

                            // The part's own ProductID and the scaled quantity go into the row.
                            // MainPosID is 0, and OrderPosID2 ties the row to the combination
                            // part.
                            sSql = " INSERT INTO tdProductPlanning(PlanningID, OrderPosID, PlanningType, " +
                                        " DivisionNr, ProductID, DeliveryDate, Quantity, MainPosID, VariantID, OrderPosID2) " +
                                        " VALUES(" + lPlanningID + ", " + lProductPosID + ", 7, " + objRs["DivisionNr"].lValue + ", " +
                                        objRs2["ProductID"].lValue + ", " + DataTools.gsDate2Sql(dt) + ", " + DataTypeFunctions.Str((c / cBaseMengeEinkaufspreis) * objRs2["BaseQuantityS"].cValue) +
                                        @", 0, " + lMainVar + ", " + objRs2["OrderPosCombID"].lValue + " )";

                            DataMethods2.glDBExecute(oClientInfo, sSql);
                        }
                        else
                        {
                            // Updates use the same scaling formula, so existing rows follow
                            // changes in date and quantity.
                            sSql = "DeliveryDate=" + DataTools.gsDate2Sql(dt) + ", Quantity=" + DataTypeFunctions.Str((c / cBaseMengeEinkaufspreis) * objRs2["BaseQuantityS"].cValue);

                            DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSql, sWhere + " and OrderPosID2=" + objRs2["OrderPosCombID"]);
                        }

                        // Without MoveNext the loop would never reach EOF.
                        objRs2.MoveNext();
                    }
                }
            }
            else  // Kein Kombi?
            {
                // Dispo-Satz vorhanden?
                sWhere = @"PlanningType=7" +
                                @" AND OrderPosID=" + lProductPosID;

                // As in the combination branch, zero quantity deletes instead of writing.
                if (c == 0)
                {
                    gbDeleteDispo(oClientInfo, lProductPosID);
                }
                else if (!DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    Int32 lPlanningID = RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning");

                    // The variant comes from tdSalesOrderPosVariants of the initial position. 0
                    // means no variant and skips the main-variant mapping.
                    Int32 lMainVar = DataMethods.glGetDBValue(oClientInfo, "MAX(VariantID)", "tdSalesOrderPosVariants", @"OrderPosID=" + objRs["InitialSalesOrderPosID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (lMainVar != 0)
                        lMainVar = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, objRs["ProductID"].lValue, lMainVar);

                    // A single row per call-off position with the unscaled quantity. There is no
                    // OrderPosID2 column, unlike the combination rows.
                    sSql = " INSERT INTO tdProductPlanning(PlanningID, OrderPosID, PlanningType, " +
                                " DivisionNr, ProductID, DeliveryDate, Quantity, MainPosID, VariantID) " +
                                " VALUES(" + lPlanningID + ", " + lProductPosID + ", 7, " + objRs["DivisionNr"].lValue + ", " +
                                objRs["ProductID"].lValue + ", " + DataTools.gsDate2Sql(dt) + ", " + DataTypeFunctions.Str(c) + @", 0, " + lMainVar + " )";

                    DataMethods2.glDBExecute(oClientInfo, sSql);
                }
                else
                {
                    // Updates only date and quantity. Division, product and variant are kept from
                    // the insert.
                    sSql = "DeliveryDate=" + DataTools.gsDate2Sql(dt) + ", Quantity=" + DataTypeFunctions.Str(c);

                    DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSql, sWhere);
                }
            }

            // The after handler gets the same oProp, so values set by the before handler are
            // visible to it.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesBlanketOrders_OrderFunctions", "UpdateDispo", "", oProp);

            if (oProp.get_bProp("Return"))
                return oProp.get_bProp("Result");

            // Reached only if neither event overrides the result.
            return true;
        }

        /// <summary>
        /// Dispo löschen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductPosID"></param>
        /// <returns></returns>
        public static Boolean gbDeleteDispo(ClientInfo oClientInfo, Int32 lProductPosID)
        {
            // The filter has no OrderPosID2, so it removes the single row and every combination
            // row of the position.
            String sWhere = "PlanningType=7" +
                " AND OrderPosID=" + lProductPosID;
            DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sWhere);
            // Always true, whatever the delete affected.
            return true;
        }

        /// <summary>
        /// Erzeuge Auftrag zu Positionsbedarf.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductPosID"></param>
        /// <returns></returns>
        public static Int32 glCreateOrder(ClientInfo oClientInfo, Int32 lProductPosID)
        {
            // Productpos suchen
            Recordset objRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBlanketOrderProductPos", "ProductPosID=" + lProductPosID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // An unknown call-off position yields 0 and nothing is created.
            if (objRs.EOF)
                return 0;

            // Existiert schon ein Auftrag?
            if (objRs["SalesOrderPosIDOrder"].lValue != 0)
            {
                // If the call-off already points to an order position whose document still exists,
                // that OrderID is returned instead of creating a second order. A dangling
                // reference gives 0, and a new order is built.
                Int32 lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + objRs["SalesOrderPosIDOrder"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lOrderID != 0)
                    return lOrderID;
            }

            // Initiale VKP-Position
            Int32 lSalesOrderInitialPosID;

            // Directdelivery?
            if (objRs["SalesOrderPosIDDelivery"].lValue != 0)
                lSalesOrderInitialPosID = objRs["SalesOrderPosIDDelivery"].lValue;
            else
                lSalesOrderInitialPosID = DataMethods.glGetDBValue(oClientInfo, "InitialSalesOrderPosID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + objRs["BlanketOrderProductID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // UseNewPrice decides below whether the kept position gets a freshly computed price.
            Boolean bUseNewPrice = DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketOrderProducts", "BlanketOrderProductID=" + objRs["BlanketOrderProductID"].lValue, false, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Rahmenbestellung suchen
            Int32 lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The source document is the one holding the chosen initial position. 0 means it could
            // not be found, so the method aborts.
            if (lBlanketOrderID == 0)
                return 0;

            // Auftrag generieren
            Int32 lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesBlanketOrders_OrderTypeOrder");
            // An unset general property reads as 0, and then order type 2 is used.
            if (lOrderType == 0)
                lOrderType = 2;

            // The source document ID is passed as a string.
            SalesOrder oSalesOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, DataTypeFunctions.gsCStr(lBlanketOrderID), 0, false);
            if (oSalesOrder == null)
                return 0;

            // sError is filled by a vetoing handler and copied into the client's error list.
            String sError = "";
            DynamicObject oProps = new DynamicObject();
            oProps.set_Prop("SalesOrder", oSalesOrder);
            oProps.set_Prop("ProductPosID", lProductPosID);
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrder", "CreateOrder", "", oProps, ref sError))
            {
                // A veto leaves the created order unsaved and returns 0.
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return 0;
            }

            // Produktposition extrahieren
            oSalesOrder.oMember.set_Prop("DeliveryDate", objRs["DeliveryDate"].dtValue);
            // Stays null unless a position referencing the initial position is found, which aborts
            // the method further down.
            SalesOrderPos oSalesOrderPos = null;

            // Positionen durchlaufen und eine erzeugte VKP-Position löschen
            foreach (SalesOrderPos oSalesOrderPos2 in oSalesOrder.Positions)
            {
                // Only positions with PosType 1 are touched; all others stay in the order
                // unchanged.
                if (oSalesOrderPos2.oMember.get_lProp("PosType") == 1)
                {
                    // Positions that do not reference the initial blanket position are flagged
                    // through PosDeleted, so only the called-off item remains.
                    if (oSalesOrderPos2.oMember.get_lProp("ReferencePosID") != lSalesOrderInitialPosID)
                        oSalesOrderPos2.oMember.set_Prop("PosDeleted", -1);
                    else
                    {
                        // Orginalposition ermittelt
                        oSalesOrderPos = oSalesOrderPos2;

                        // Unterschiedliche Basismengeneinheiten?
                        if (oSalesOrderPos2.oMember.get_sProp("Unit") != oSalesOrderPos2.oMember.get_sProp("BaseUnit"))
                        {
                            // When the order unit differs from the base unit, the call-off
                            // quantity is taken as BaseQuantity and gbSetProductUnit is applied
                            // with the current unit. Otherwise it is written directly to Quantity.
                            oSalesOrderPos2.oMember.set_Prop("BaseQuantity", objRs["Quantity"].cValue);
                            SalesOrderPosMethods.gbSetProductUnit(oClientInfo, oSalesOrder, oSalesOrderPos2, oSalesOrderPos2.oMember.get_sProp("Unit"));
                        }
                        else
                            oSalesOrderPos2.oMember.set_Prop("Quantity", objRs["Quantity"].cValue);

                        // With exactly one variant, its quantities are synced to the position.
                        // With several variants, they are left as created.
                        if (oSalesOrderPos2.Variants.Count() == 1)
                        {
                            SalesOrderPosVar oSalesOrderPosVar = (SalesOrderPosVar)oSalesOrderPos2.Variants[0];
                            oSalesOrderPosVar.oMember.set_Prop("BaseQuantity", oSalesOrderPos2.oMember.get_cProp("BaseQuantity"));
                            oSalesOrderPosVar.oMember.set_Prop("Quantity", oSalesOrderPos2.oMember.get_cProp("Quantity"));
                        }

                        // An invalid call-off date is replaced by the booking date and written
                        // back to the call-off row, so later calls and planning updates see the
                        // same date.
                        DateTime dtValidDeliveryDate = objRs["DeliveryDate"].dtValue;
                        if (!DataTypeFunctions.gbDate(dtValidDeliveryDate))
                        {
                            dtValidDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;
                            DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "DeliveryDate=" + DataTools.gsDate2Sql(dtValidDeliveryDate), "ProductPosID=" + lProductPosID);
                        }
                        // The date is set through gbSetDeliveryDate rather than as a plain
                        // property.
                        SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oSalesOrder, oSalesOrderPos2, dtValidDeliveryDate);

                        // Neuen Preis?
                        if (bUseNewPrice)
                            SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesOrderPos2);
                    }
                }
            }

            // If no position references the initial position, 0 is returned and nothing is saved.
            if (oSalesOrderPos == null)
                return 0;

            sError = "";
            // A second veto point: the handler receives the finished order itself rather than a
            // property bag.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrder", "SavesSalesOrder", "", oSalesOrder, ref sError))
            {
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return 0;
            }

            // Sichern
            Int32 lResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder);

            // Erneut sichern, falls zulässig
            if (lResult == 0)
            {
                // A second save with false as the extra argument is tried only when
                // SalesBlanketOrderAllowNonSavedOrders is set.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesBlanketOrderAllowNonSavedOrders", false, 0, 0))
                {
                    lResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, false);
                }
            }

            // The failure text comes from the order's Message property.
            if (lResult == 0)
            {
                oClientInfo.oErrors.bAdd(0, oSalesOrder.oMember.get_sProp("Message"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Referenz in Rahmenbestellungsposition ablegen
            DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "SalesOrderPosIDOrder=" + oSalesOrderPos.oMember.get_lProp("OrderPosID") + ",MainPosID=" + oSalesOrderPos.oMember.get_lProp("MainPosID"), "ProductPosID=" + lProductPosID);

            // Dispo löschen
            gbDeleteDispo(oClientInfo, lProductPosID);

            // On success the call-off is linked to the new position, its planning rows are gone,
            // and the nonzero save result is returned.
            return lResult;
        }

        /// <summary>
        /// Erzeuge Lieferschein zu Positionsbedarf.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductPosID"></param>
        /// <returns></returns>
        public static Int32 glCreateDelivery(ClientInfo oClientInfo, Int32 lProductPosID)
        {
            // Productpos suchen
            Recordset objRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBlanketOrderProductPos", "ProductPosID=" + lProductPosID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // An unknown call-off position yields 0.
            if (objRs.EOF)
                return 0;

            // Existiert schon ein Lieferschein?
            if (objRs["SalesOrderPosIDDelivery"].lValue != 0)
            {
                // An existing delivery link whose document still exists is returned as is, so
                // repeated calls create no second document.
                Int32 lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + objRs["SalesOrderPosIDDelivery"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lOrderID != 0)
                    return lOrderID;
            }

            // Auftrag
            Int32 lSalesOrderInitialPosID;
            // Records whether an order position already exists for this call-off. This decides the
            // document type below.
            Boolean bOrderPosExists = false;

            // A prior order position is the preferred source. If its row has been deleted, the
            // reference is reset to 0.
            lSalesOrderInitialPosID = objRs["SalesOrderPosIDOrder"].lValue;
            if (lSalesOrderInitialPosID != 0)
            {
                if (!DataMethods.gbDBExists(oClientInfo, "OrderPosID", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    lSalesOrderInitialPosID = 0;
            }

            // Without an order position the initial blanket position is used, which requires
            // direct delivery to be allowed below.
            if (lSalesOrderInitialPosID == 0)
            {
                // Initiale VKP-Position
                lSalesOrderInitialPosID = DataMethods.glGetDBValue(oClientInfo, "InitialSalesOrderPosID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + objRs["BlanketOrderProductID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                bOrderPosExists = true;
            }

            // Same price flag as in glCreateOrder.
            Boolean bUseNewPrice = DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketOrderProducts", "BlanketOrderProductID=" + objRs["BlanketOrderProductID"].lValue, false, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Rahmenbestellung suchen
            Int32 lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // 0 means the source document of the chosen position was not found.
            if (lBlanketOrderID == 0)
                return 0;

            // Auftrag generieren
            Boolean bDirectDelivery = false;

            // A nonzero BlanketOrderDeliveryType is used as is. With 0, an existing order position
            // gives type 3, and otherwise type 18 is used only if BlanketOrderDirectDelivery is
            // set.
            Int32 lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "BlanketOrderDeliveryType");
            if (lOrderType == 0)
            {
                if (bOrderPosExists)
                {
                    lOrderType = 3;
                }
                else
                {
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketOrderDirectDelivery", false, 0, 0))
                    {
                        lOrderType = 18;  // Lieferscheinauftrag
                        bDirectDelivery = true;
                    }
                    else
                    {
                        // Without an order and without direct delivery, the user is asked to
                        // create an order first and 0 is returned.
                        oClientInfo.oErrors.bAdd((Dictionary.gsTranslate(oClientInfo, "Bitte legen Sie zuerst einen Auftrag zu dieser Position an.")));
                        return 0;
                    }
                }
            }
            // bDirectDelivery is handed to the document creation as its last argument.
            SalesOrder oSalesOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, DataTypeFunctions.gsCStr(lBlanketOrderID), 0, bDirectDelivery);
            if (oSalesOrder == null)
                return 0;

            String sError = "";
            DynamicObject oProps = new DynamicObject();
            oProps.set_Prop("SalesOrder", oSalesOrder);
            oProps.set_Prop("ProductPosID", lProductPosID);
            // A handler can veto with a message, which goes into the client error list.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrder", "CreateDelivery", "", oProps, ref sError))
            {
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Produktposition extrahieren
            SalesOrderPos oSalesOrderPos = null;

            // Positionen durchlaufen und eine erzeugte VKP-Position löschen
            foreach (SalesOrderPos oSalesOrderPos2 in oSalesOrder.Positions)
            {
                // Same filtering as in glCreateOrder. Here the kept position is the one
                // referencing the order position when one exists, otherwise the initial blanket
                // position.
                if (oSalesOrderPos2.oMember.get_lProp("PosType") == 1)
                {
                    if (oSalesOrderPos2.oMember.get_lProp("ReferencePosID") != lSalesOrderInitialPosID)
                        oSalesOrderPos2.oMember.set_Prop("PosDeleted", -1);
                    else
                    {
                        // Orginalposition ermittelt
                        oSalesOrderPos = oSalesOrderPos2;

                        // Unterschiedliche Basismengeneinheiten?
                        if (oSalesOrderPos2.oMember.get_sProp("Unit") != oSalesOrderPos2.oMember.get_sProp("BaseUnit"))
                        {
                            // A different unit means the quantity is set as BaseQuantity and then
                            // gbSetProductUnit is applied. An equal unit sets Quantity directly.
                            oSalesOrderPos2.oMember.set_Prop("BaseQuantity", objRs["Quantity"].cValue);
                            SalesOrderPosMethods.gbSetProductUnit(oClientInfo, oSalesOrder, oSalesOrderPos2, oSalesOrderPos2.oMember.get_sProp("Unit"));
                        }
                        else
                            oSalesOrderPos2.oMember.set_Prop("Quantity", objRs["Quantity"].cValue);

                        // A single variant copies the position quantities. Several variants stay
                        // untouched.
                        if (oSalesOrderPos2.Variants.Count() == 1)
                        {
                            SalesOrderPosVar oSalesOrderPosVar = (SalesOrderPosVar)oSalesOrderPos2.Variants[0];
                            oSalesOrderPosVar.oMember.set_Prop("BaseQuantity", oSalesOrderPos2.oMember.get_cProp("BaseQuantity"));
                            oSalesOrderPosVar.oMember.set_Prop("Quantity", oSalesOrderPos2.oMember.get_cProp("Quantity"));
                        }

                        DateTime dtValidDeliveryDate = objRs["DeliveryDate"].dtValue;
                        // An invalid date falls back to the booking date and is stored on the
                        // call-off row.
                        if (!DataTypeFunctions.gbDate(dtValidDeliveryDate))
                        {
                            dtValidDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;
                            DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "DeliveryDate=" + DataTools.gsDate2Sql(dtValidDeliveryDate), "ProductPosID=" + lProductPosID);
                        }
                        SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oSalesOrder, oSalesOrderPos2, dtValidDeliveryDate);

                        // Neuen Preis?
                        if (bUseNewPrice)
                            SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesOrderPos2);
                    }
                }
            }

            // No matching position gives 0, and the document is not saved.
            if (oSalesOrderPos == null)
                return 0;

            sError = "";
            // A veto on the finished document, raised under the name CreateDeliverySalesOrder.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrder", "CreateDeliverySalesOrder", "", oSalesOrder, ref sError))
            {
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Sichern
            Int32 lResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder);

            // Unlike glCreateOrder, the second save with false is tried without checking any
            // general property.
            if (lResult == 0)
                lResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, false);

            // On failure the order's Message is added as an error and lResult stays 0.
            if (lResult == 0)
                oClientInfo.oErrors.bAdd(0, oSalesOrder.oMember.get_sProp("Message"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
            else
            {
                // With direct delivery the new position is also stored as the order position. A
                // later glCreateOrder then finds SalesOrderPosIDOrder set and returns this
                // document instead of creating an order.
                String sSql = "SalesOrderPosIDDelivery = " + oSalesOrderPos.oMember.get_lProp("OrderPosID") + ",MainPosID=" + oSalesOrderPos.oMember.get_lProp("MainPosID");

                if (bDirectDelivery)
                {
                    sSql = sSql + ",SalesOrderPosIDOrder = " + oSalesOrderPos.oMember.get_lProp("OrderPosID");
                }

                // Writes the link to the call-off row before the planning rows are deleted.
                DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", sSql, "ProductPosID=" + lProductPosID);

                // Dispo löschen
                gbDeleteDispo(oClientInfo, lProductPosID);
            }

            // Returns 0 after an error has been added, otherwise the nonzero save result.
            return lResult;
        }

        /// <summary>
        /// Overload without an order filter, which passes 0 for the order ID.
        /// </summary>
        public static Boolean gbExistsOpenBlanketOrder(ClientInfo oClientInfo, Int32 lProductID, Int32 lCustomerID)
        {
            return gbExistsOpenBlanketOrder(oClientInfo, lProductID, lCustomerID, 0);
        }

        /// <summary>
        /// True when the lookup returns at least one blanket order ID. The order position is always
        /// passed as 0 here.
        /// </summary>
        public static Boolean gbExistsOpenBlanketOrder(ClientInfo oClientInfo, Int32 lProductID, Int32 lCustomerID, Int32 lOrderID)
        {
            String srv = gsGetOpenBlanketOrders(oClientInfo, lProductID, lCustomerID, 0, lOrderID);

            if (srv.bIsNotNullOrEmpty())
                return true;

            return false;
        }

        /// <summary>
        /// Overload that passes 0 for both the order position and the order.
        /// </summary>
        public static String gsGetOpenBlanketOrders(ClientInfo oClientInfo, Int32 lProductID, Int32 lCustomerID)
        {
            return gsGetOpenBlanketOrders(oClientInfo, lProductID, lCustomerID, 0, 0);
        }

        /// <summary>
        /// Returns the matching BlanketOrderIDs joined by semicolons, for example "12;15", or ""
        /// when none match. A blanket order appears once for each of its product rows that match.
        /// </summary>
        public static String gsGetOpenBlanketOrders(ClientInfo oClientInfo, Int32 lProductID, Int32 lCustomerID, Int32 lOrderPosID, Int32 lOrderID)
        {
            String sFrom;
            String sWhere;
            String srv = "";

            // The initial sales position supplies BaseQuantity, the total blanket quantity checked
            // below.
            sFrom = "tdBlanketOrders o " +
                           @" INNER JOIN tdBlanketOrderProducts bop ON o.BlanketOrderID=bop.BlanketOrderID" +
                           @" LEFT JOIN tdSalesOrderPos sop ON bop.InitialSalesOrderPosID=sop.OrderPosID";

            // The product filter always applies. The customer filter is added later, after the
            // event.
            sWhere = "bop.ProductID=" + lProductID;

            // An order counts as valid today when its start date is missing or not after today.
            // The next line applies the same rule to the end date.
            sWhere = sWhere.gsClauseAnd("(o.OrderDateFrom IS NULL OR o.OrderDateFrom<=" + DateTime.Today.gs2Sql() + ")");
            sWhere = sWhere.gsClauseAnd("(o.OrderDateTo IS NULL OR o.OrderDateTo>=" + DateTime.Today.gs2Sql() + ")");
            // An order counts as open while the initial BaseQuantity exceeds the summed State1 of
            // the main positions linked to its call-offs. With BaseQuantity 100 and sums of 60 it
            // is listed; at 100 it is not. No call-offs gives a sum of 0 through ISNULL.
            sWhere = sWhere.gsClauseAnd("sop.BaseQuantity >  ISNULL((SELECT SUM(State1) FROM tdSalesOrderMainPos mp " +
                @" WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)),0)  ");

            String sCustomerClause = "";

            // A customer ID of 0 means no customer filter. The clause is kept apart so handlers
            // can change or clear it.
            if (lCustomerID != 0)
                sCustomerClause = "o.CustomerID=" + lCustomerID;

            DynamicObject oProp = new DynamicObject();

            oProp.set_Prop("ProductID", lProductID);
            oProp.set_Prop("CustomerID", lCustomerID);
            oProp.set_Prop("CustomerClause", sCustomerClause);
            oProp.set_Prop("Clause", sWhere);
            oProp.set_Prop("OrderID", lOrderID);
            oProp.set_Prop("OrderPosID", lOrderPosID);

            // The event's return value is ignored. Handlers work by rewriting Clause or
            // CustomerClause in oProp, and can use OrderID and OrderPosID to do so.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesBlanketOrderFunctions", "GetOpenBlanketOrderClause", "", oProp);

            // Both clauses are read back, so any handler changes take effect.
            sWhere = oProp.get_sProp("Clause");
            sCustomerClause = oProp.get_sProp("CustomerClause");

            if (sCustomerClause.bIsNotNullOrEmpty())
                sWhere = sWhere.gsClauseAnd(sCustomerClause);

            // Only the BlanketOrderID column is read and then concatenated.
            Recordset objRs = DataMethods.grsGetDBRecordset(oClientInfo, "o.BlanketOrderID", sFrom, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!objRs.EOF)
            {
                // The separator goes only between IDs, never in front of the first.
                if (srv.bIsNotNullOrEmpty())
                    srv += ";";

                srv += objRs[0].sValue;

                objRs.MoveNext();
            }

            return srv;
        }

        /// <summary>
        /// Erzeuge einen Abruf zu Rahmenauftrag
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lBlanketOrderProductID"></param>
        /// <param name="lOrderID"></param>
        /// <param name="lOrderPosID"></param>
        /// <returns></returns>
        public static Int32 glCreateProductPos(ClientInfo oClientInfo, Int32 lBlanketOrderProductID, Int32 lOrderID, Int32 lOrderPosID)
        {
            // sSql holds the insert statement for the new call-off row.
            String sSql;

            // Rahmenbestellung suchen
            Int32 lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An unknown blanket order product adds a translated error and returns 0 before any
            // write.
            if (lBlanketOrderID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des Rahmenauftrags"));
                return 0;
            }

            // Auftrag laden
            SalesOrder oOrder = new SalesOrder();
            // The sales document has to load, because the position and its price are changed and
            // saved through it.
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Verkaufsbelegs"));
                return 0;
            }

            // Position ermitteln
            Boolean bPosExists = false;
            SalesOrderPos oPos = null;
            // The first position whose OrderPosID matches is used.
            foreach (SalesOrderPos oSalesOrderPos2 in oOrder.Positions)
            {
                if (oSalesOrderPos2.oMember.get_lProp("OrderPosID") == lOrderPosID)
                {
                    bPosExists = true;
                    oPos = oSalesOrderPos2;
                    break;
                }
            }

            // A position ID that is not in the loaded document gives an error and 0, and no
            // call-off row is written.
            if (!bPosExists)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Belegposition"));
                return 0;
            }

            // Record-ID
            Int32 lProductPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrderProductPos");

            // The new call-off row has Quantity 0. It takes delivery date and MainPosID from the
            // order position, is linked to it through SalesOrderPosIDOrder, and gets
            // ProductPosSource 1.
            sSql = "INSERT INTO tdBlanketOrderProductPos(ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate,MainPosID, SalesOrderPosIDOrder, ProductPosSource)" +
                    "VALUES(" + lProductPosID + "," + lBlanketOrderProductID + "," + lBlanketOrderID + ",0, " + DataTools.gsDate2Sql(oPos.oMember.get_dtProp("DeliveryDate")) + ", " + oPos.oMember.get_lProp("MainPosID") + ", " + oPos.oMember.get_lProp("OrderPosID") + ",1)";

            // The row is inserted before the order is changed. A failing save later does not
            // remove it.
            DataMethods2.glDBExecute(oClientInfo, sSql);

            // Neuer Preis?
            Boolean bPrice = DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // When UseNewPrice is not set, the position keeps the blanket price: price and
            // discount are copied from the initial position.
            if (!bPrice)
            {
                // Ausgangsbestellposition
                Int32 lSalesOrderInitialPosID = DataMethods.glGetDBValue(oClientInfo, "InitialSalesOrderPosID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // A missing initial position gives price 0.
                Decimal cPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                String sUnit;
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                String sPosUnit = oPos.oMember.get_sProp("Unit");
                // When units differ, the price is converted between the two units, with cPrice
                // passed both as input and as the ref result.
                if (sPosUnit != sUnit)
                {
                    dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, cPrice, sPosUnit, oPos.oMember.get_lProp("ProductID"), ref cPrice, "", sUnit);
                }

                oPos.oMember.set_Prop("Price", cPrice);
                oPos.oMember.set_Prop("Discount", DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdSalesOrderPos", "OrderPosID=" + lSalesOrderInitialPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));

                // PriceManual is set to -1 together with the copied price.
                oPos.oMember.set_Prop("PriceManual", -1);
            }

            // A back-reference from the order position to the new call-off row, stored when the
            // order is saved.
            oPos.oMember.set_Prop("RefBlanketOrderProductPosID", lProductPosID);
            // The save result is not checked; the new call-off ID is returned either way.
            SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);

            // Nachbearbeitung
            DynamicObject oProps = new DynamicObject();
            // The after handler receives all IDs involved, including the new call-off ID.
            oProps.set_Prop("BlanketOrderProductID", lBlanketOrderProductID);
            oProps.set_Prop("OrderID", lOrderID);
            oProps.set_Prop("OrderPosID", lOrderPosID);
            oProps.set_Prop("BlanketOrderID", lBlanketOrderID);
            oProps.set_Prop("BlanketOrderProductPosID", lProductPosID);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesBlanketOrdersOrderFunctions", "CreateProductPos", "", oProps);
            // The new ProductPosID, or 0 from any of the early exits above.
            return lProductPosID;
        }
    }
}
