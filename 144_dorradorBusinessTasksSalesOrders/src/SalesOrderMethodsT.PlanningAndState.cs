/*
 * Writes a sales order's derived data to the database: product planning rows for a position and
 * its combination components, completion of related offers and opportunities, a per-user
 * recent-order history, tax rows and payment rows. mbSavePositionPlanning is the main path. It
 * works out the position's signed planning quantity and adds the weighted quantities of the other
 * live positions on the same main position. It then hands off to the combination helpers, writes
 * one row per variant, or keeps a single row keyed by MainPosID and PlanningType 0. The two
 * combination helpers recurse through nested combinations, multiplying the quantity by each
 * level's BaseQuantity. Every statement is built as a SQL string and run through DataMethods or
 * DataMethods2, with ClientInfo as the context.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
        /// <summary>
        /// Rebuilds the PlanningType 0 rows in tdProductPlanning for the main position of
        /// oSalesPos. It returns true without writing when a before-event cancels, when there is
        /// nothing to plan, when the position is not a product or manual type, or when the net
        /// quantity is not positive or the order is completed. Otherwise it returns bSaved from the
        /// branch that ran. Exceptions are logged and then rethrown.
        /// </summary>
        private static bool mbSavePositionPlanning(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderType oType)
        {
            string sSQL;
            int lPosType;
            bool bIsCompleted;
            decimal cQuantity;
            string sTable;
            string sWhere;
            int lMainPosID;
            int lOrderPosID;
            DateTime dtDeliveryDate;
            bool bSaved = false;
            Collection colVariants = null;
            DynamicObject oArgs;
            int lExecutionWarehouse;

            // The before-event handlers get the order, position and type, and can set Cancel. A
            // cancel makes the method report success without touching the planning table.
            oArgs = new DynamicObject();
            oArgs.set_Prop("Order", oSalesOrder);
            oArgs.set_Prop("Pos", oSalesPos);
            oArgs.set_Prop("Type", oType);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "SavePositionPlanning", "", oArgs);
            if (oArgs.get_bProp("Cancel", false)) return true;

            // A position with no main position, on an order type whose PlanningOperation is zero,
            // has nothing to plan.
            lMainPosID = oSalesPos.oMember.get_lProp("MainPosID", 0);
            if (lMainPosID == 0 && oType.lPlanningOperation == 0) return true;

            // The consignment warehouse on the order header wins over the position's own
            // warehouse. Zero in both means no warehouse is written.
            lExecutionWarehouse = oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0);
            if (lExecutionWarehouse == 0) lExecutionWarehouse = oSalesPos.oMember.get_lProp("WarehouseID", 0);

            try
            {
                bool bDeleted = oSalesPos.oMember.get_bProp("PosDeleted", false);

                // Any of the four completion flags, on the position or the order, counts as
                // completed. A deleted position is forced to not completed. That lets the update
                // branch further down keep the shared row alive with the other positions'
                // remaining quantity, and hand the row over to another position.
                bIsCompleted = oSalesPos.oMember.get_bProp("PosCompleted", false) || oSalesOrder.oMember.get_bProp("OrderCompleted", false) || oSalesPos.oMember.get_bProp("PosCompleted1", false) || oSalesOrder.oMember.get_bProp("OrderCompleted1", false);
                if (bDeleted) bIsCompleted = false;
                lPosType = oSalesPos.oMember.get_lProp("PosType", 0);
                if (lPosType != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct && lPosType != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeManual) return true;

                // Quantity rules. A deleted position or an order state with ProductPlanningLock
                // plans 0. Without a consumption unit or conversion, BaseQuantity is used.
                // Otherwise ConsumptionQuantity times ConsumptionConversion is used, so 3 at a
                // conversion of 12 gives 36.
                if (bDeleted) cQuantity = 0;
                else if (DataMethods.gbGetDBValue(oClientInfo, "ProductPlanningLock", "tdSalesOrderStates", "StateID =" + oSalesOrder.oMember.get_lProp("ManualOrderState", 0), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    cQuantity = 0;
                }
                else if (oSalesPos.oMember.get_sProp("ConsumptionUnit", "").bIsNullOrEmpty() || oSalesPos.oMember.get_cProp("ConsumptionConversion", 0) == 0)
                    cQuantity = oSalesPos.oMember.get_cProp("BaseQuantity", 0);
                else
                    cQuantity = oSalesPos.oMember.get_cProp("ConsumptionQuantity", 0) * oSalesPos.oMember.get_cProp("ConsumptionConversion", 0);

                // Signs the quantity with the type's PlanningOperation: 36 with operation 1 stays
                // 36, with -1 it becomes -36, and with 0 it becomes 0.
                cQuantity = oType.lPlanningOperation * cQuantity;

                lMainPosID = oSalesPos.oMember.get_lProp("MainPosID", 0);
                if (lMainPosID == 0 && oType.lPlanningOperation == 0) return true;

                // Confirmed planning rows of this main position are removed before the rows are
                // rebuilt. The lookup only decides whether the delete runs.
                sSQL = "MainPosID=" + lMainPosID + " AND PlanningType=0 AND IsConfirmed<>0";

                lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "OrderPosID", "tdProductPlanning", sSQL, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lOrderPosID != 0)
                {
                    DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sSQL);
                }
                // Looks for a position in the same order with the same main position and product.
                // If none is found, or it is this position, this position's ID and delivery date
                // are used. Otherwise the rows are written under the other position's ID with its
                // stored delivery date.
                sSQL = "sp.OrderID=" + oSalesOrder.oMember.get_lProp("OrderID", 0) + " AND mp.MainPositionID=" + lMainPosID + " AND sp.PosType<3 AND sp.ProductID=" + oSalesPos.oMember.get_lProp("ProductID", 0);
                lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "sp.OrderPosID", "tdSalesOrderPos sp WITH (NOLOCK)  LEFT JOIN tdSalesOrderMainPos mp WITH (NOLOCK) ON sp.MainPosID=mp.MainPositionID", sSQL, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lOrderPosID == 0 || lOrderPosID == oSalesPos.oMember.get_lProp("OrderPosID", 0))
                {
                    lOrderPosID = oSalesPos.oMember.get_lProp("OrderPosID", 0);
                    dtDeliveryDate = oSalesPos.oMember.get_dtProp("DeliveryDate", new DateTime(0));
                }
                else
                    dtDeliveryDate = DataMethods.gdtGetDBValue(oClientInfo, "DeliveryDate", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Fallback chain for the delivery date: the chosen position, then the order
                // header, then the client's booking date.
                if (!DataTypeFunctions.gbDate(dtDeliveryDate)) dtDeliveryDate = oSalesOrder.oMember.get_dtProp("DeliveryDate", new DateTime(0));
                if (!DataTypeFunctions.gbDate(dtDeliveryDate)) dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;

                // Joins every other undeleted position on the same main position. Only positions
                // whose order type plans and whose order state is not planning-locked are
                // included.
                sTable = "tdSalesOrderPos sp " +
                                " INNER JOIN tdSalesOrderMainPos mp ON sp.MainPosID=mp.MainPositionID" +
                                " INNER JOIN tdSalesOrders so ON sp.OrderID=so.OrderID" +
                                " INNER JOIN tdSalesOrderTypes ot ON so.OrderType=ot.OrderType" +
                            " LEFT JOIN tdSalesOrderStates sos ON so.ManualOrderState=sos.StateID";
                sWhere = "sp.MainPosID=" + lMainPosID + " AND mp.MainPositionID=" + lMainPosID + " AND ot.PlanningOperation<>0" +
                    " AND sp.PosDeleted=0 AND sp.OrderPosID<>" + oSalesPos.oMember.get_lProp("OrderPosID", 0) + " AND ISNULL(sos.ProductPlanningLock,0)=0";
                // Adds their MainPosQuantity weighted by their type's PlanningOperation. This
                // position planning 36 plus another position of 10 with operation -1 gives 36 +
                // (-10) = 26, the net demand for the main position.
                cQuantity = cQuantity + DataMethods.gcGetDBValue(oClientInfo, "SUM(MainPosQuantity * ot.PlanningOperation)", sTable, sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Combination positions: the component rows, those with a nonzero OrderPosID2, are
                // cleared first and then rebuilt. If the chosen position is this one, its
                // in-memory Combinations tree is used. Otherwise the other position's stored
                // combination rows are read, starting at ParentID 0.
                if (oSalesPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    sWhere = "MainPosID=" + lMainPosID + " AND PlanningType=0 AND OrderPosID2<>0";
                    DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sWhere);
                    if (cQuantity <= 0 | bIsCompleted) return true;
                    if (lOrderPosID == oSalesPos.oMember.get_lProp("OrderPosID", 0))
                        bSaved = mbSavePositionPlanningComb(oClientInfo, oSalesOrder, oSalesPos.Combinations, lOrderPosID, lMainPosID, cQuantity, dtDeliveryDate, oSalesOrder.oMember.get_lProp("DivisionNr", 0), lExecutionWarehouse);
                    else
                        bSaved = mbSavePositionPlanningCombInitial(oClientInfo, oSalesOrder, lOrderPosID, 0, lMainPosID, cQuantity, dtDeliveryDate, lExecutionWarehouse);
                }
                else
                    if (SalesOrderPosVarTools.gbCheckPlanningVariants(oClientInfo, oSalesOrder, oSalesPos))
                    {
                        // Variant positions: all PlanningType 0 rows of the main position are
                        // cleared, and then one row is inserted per variant whose share of
                        // cQuantity is positive.
                        sWhere = "MainPosID=" + lMainPosID + " AND PlanningType=0";
                        DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sWhere);
                        if (cQuantity <= 0 | bIsCompleted) return true;

                        if (SalesOrderPosVarTools.gbGetPlanningVariants(oClientInfo, oSalesOrder, oSalesPos, oType, ref colVariants, cQuantity))
                        {
                            // colVariants is filled by gbGetPlanningVariants from cQuantity.
                            // Entries with a zero or negative quantity are skipped, and each
                            // inserted row takes a fresh PlanningID.
                            foreach (DynamicObject oEntry in colVariants)
                            {
                                if (oEntry.get_cProp("Quantity", 0) > 0)
                                {
                                    sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                                             "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID, " +
                                             "VariantID,ProjectID,ReservationPosID,WarehouseID)" +
                                    "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                                         "," + lOrderPosID +
                                         ",0," + oSalesOrder.oMember.get_lProp("DivisionNr", 0) +
                                         "," + oSalesPos.oMember.get_lProp("ProductID", 0) +
                                         "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                                         "," + DataTypeFunctions.Str(oEntry.get_cProp("Quantity", 0)) +
                                         "," + lMainPosID +
                                         "," + oEntry.get_lProp("VariantID", 0) +
                                         "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                                         "," + oSalesPos.oMember.get_lProp("ReservationPosID", 0) +
                                         "," + lExecutionWarehouse + ")";
                                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                                }
                            }
                        }
                        // The variant branch reports success even when no rows were inserted.
                        bSaved = true;
                    }
                    else
                    {
                        // Plain positions keep at most one row per main position. An existing row
                        // is updated when there is demand and deleted when there is none. With no
                        // existing row, a new one is inserted.
                        sWhere = "MainPosID=" + lMainPosID + " AND PlanningType=0";
                        if (DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            if ((cQuantity > 0 && !bIsCompleted))
                            {
                                sSQL = "Quantity = " + DataTypeFunctions.Str(cQuantity) +
                                    ", DeliveryDate=" + DataTools.gsDate2Sql(dtDeliveryDate) +
                                    ", ProjectID=" + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                                    ", ReservationPosID=" + oSalesPos.oMember.get_lProp("ReservationPosID", 0) +
                                    ", WarehouseID=" + lExecutionWarehouse;
                                // Without a reservation, AssignedQuantity is cleared so no stale
                                // assignment stays on the row.
                                if (oSalesPos.oMember.get_lProp("ReservationPosID", 0) == 0) sSQL += ",AssignedQuantity=NULL";
                                // When the deleted position owns the shared row, ownership moves
                                // to another position on the same main position whose order type
                                // has PlanningOperation 1, taken in StateInput order. If none is
                                // found, the OrderPosID is left as it is.
                                if (bDeleted)
                                {
                                    if (oSalesPos.oMember.get_lProp("OrderPosID", 0) == DataMethods.glGetDBValue(oClientInfo, "OrderPosID", "tdProductPlanning WITH (NOLOCK)", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData))
                                    {
                                        int lOrderPosIDRef = DataMethods.glGetDBValue(oClientInfo, "pop.OrderPosID", "tdSalesOrderPos pop WITH (NOLOCK) " +
                                            " INNER JOIN tdSalesOrders po WITH (NOLOCK) ON pop.OrderID=po.OrderID " +
                                            " INNER JOIN tdSalesOrderTypes pot WITH (NOLOCK) ON po.OrderType=pot.OrderType",
                                            "pop.MainPosID=" + lMainPosID + " AND pop.OrderPosID<>" + oSalesPos.oMember.get_lProp("OrderPosID", 0) + " AND pot.PlanningOperation=1 ORDER BY pot.StateInput", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        if (lOrderPosIDRef > 0) sSQL = sSQL + ", OrderPosID=" + lOrderPosIDRef;
                                    }

                                }
                                // Success means the update reported a nonzero count.
                                bSaved = DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSQL, sWhere) != 0;
                            }
                            else
                                DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sWhere);
                        }
                        else
                        {
                            // With no existing row and no positive, open demand, nothing is
                            // written.
                            if (cQuantity <= 0 | bIsCompleted) return true;
                            sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                                         "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,ProjectID,ReservationPosID,WarehouseID)" +
                                "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                                         "," + lOrderPosID +
                                         ",0," + oSalesOrder.oMember.get_lProp("DivisionNr", 0) +
                                         "," + oSalesPos.oMember.get_lProp("ProductID", 0) +
                                         "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                                         "," + DataTypeFunctions.Str(cQuantity) +
                                         "," + lMainPosID +
                                         "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                                         "," + oSalesPos.oMember.get_lProp("ReservationPosID", 0) +
                                         "," + lExecutionWarehouse + ")";
                            bSaved = DataMethods2.glDBExecute(oClientInfo, sSQL) != 0;
                        }
                    }

                // For types with a positive PlanningOperation, the position's
                // DeliveryDateConfirmed is copied into IsConfirmed on every type 0 row of the
                // chosen position, including variant and component rows. The early returns above
                // skip this step.
                if (oType.lPlanningOperation > 0)
                {
                    sWhere = "OrderPosID=" + lOrderPosID + " AND PlanningType=0";
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", "IsConfirmed=" + oSalesPos.oMember.get_lProp("DeliveryDateConfirmed", 0), sWhere);
                }
                return bSaved;
            }
            catch (Exception ex)
            {
                // Logs the message before rethrowing, so the caller still sees the failure.
                oClientInfo.LogSysEvent("Error in mbSavePositionPlanning: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Writes component planning rows from an in-memory combination tree. Nested combinations
        /// recurse with cQuantity times their BaseQuantity, so 26 under a sub-combination with
        /// BaseQuantity 2 passes 52 down. The recursive result is not checked, and the method
        /// returns true.
        /// </summary>
        private static bool mbSavePositionPlanningComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, Collection colComb, int lOrderPosID, int lMainPosID, decimal cQuantity, DateTime dtDeliveryDate, int lDivisionNr, int lWarehouseID)
        {
            string sSQL;
            Collection colVariants = null;
            decimal cQuantityS;

            foreach (SalesOrderPosComb oComb in colComb)
            {
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mbSavePositionPlanningComb(oClientInfo, oSalesOrder, oComb.Combinations, lOrderPosID, lMainPosID, cQuantity * oComb.oMember.get_cProp("BaseQuantity", 0), dtDeliveryDate, lDivisionNr, lWarehouseID);
                else if (SalesOrderPosVarTools.gbCheckPlanningVariantsComb(oClientInfo, oComb))
                {
                    // gbGetPlanningVariantsComb splits cQuantity across the component's variants.
                    // Each positive share becomes its own row, carrying the VariantID.
                    if (SalesOrderPosVarTools.gbGetPlanningVariantsComb(oClientInfo, oComb, ref colVariants, cQuantity))
                    {
                        foreach (DynamicObject oEntry in colVariants)
                        {
                            if (oEntry.get_cProp("Quantity", 0) > 0)
                            {
                                cQuantityS = oEntry.get_cProp("Quantity", 0);
                                // With a consumption unit, the quantity is turned into consumption
                                // units, rounded with ConsumptionDecimals decimals in up mode, and
                                // turned back. For example, 25 at a conversion of 12 with 0
                                // decimals gives 2.083, which becomes 3, which becomes 36.
                                if ((!oComb.oMember.get_sProp("ConsumptionUnit", "").bIsNullOrEmpty()) && oComb.oMember.get_cProp("ConsumptionConversion", 0) != 0)
                                {
                                    cQuantityS /= oComb.oMember.get_cProp("ConsumptionConversion", 0);
                                    cQuantityS = DataTypeFunctions.gcRound(cQuantityS, oComb.oMember.get_lProp("ConsumptionDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp);
                                    cQuantityS *= oComb.oMember.get_cProp("ConsumptionConversion", 0);
                                }
                                // OrderPosID2 holds the OrderPosCombID. That is what lets the
                                // delete in mbSavePositionPlanning find and clear these component
                                // rows.
                                sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                                          "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,VariantID, " +
                                          "OrderPosID2,ProjectID,ReservationPosID,WarehouseID)" +
                                 "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                                          "," + lOrderPosID +
                                          ",0," + lDivisionNr +
                                          "," + oComb.oMember.get_lProp("ProductID", 0) +
                                          "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                                          "," + DataTypeFunctions.Str(cQuantityS) +
                                          "," + lMainPosID +
                                          "," + oEntry.get_lProp("VariantID", 0) +
                                          "," + oComb.oMember.get_lProp("OrderPosCombID", 0) +
                                          "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                                          "," + oComb.oMember.get_lProp("ReservationPosID", 0) +
                                           "," + lWarehouseID + ")";
                                DataMethods2.glDBExecute(oClientInfo, sSQL);
                            }
                        }
                    }
                }
                else
                {
                    // Components without variants plan the parent quantity times their
                    // BaseQuantity, for example 26 × 2 = 52, before the same consumption-unit
                    // rounding.
                    cQuantityS = cQuantity * oComb.oMember.get_cProp("BaseQuantity", 0);
                    if ((!oComb.oMember.get_sProp("ConsumptionUnit", "").bIsNullOrEmpty()) && oComb.oMember.get_cProp("ConsumptionConversion", 0) != 0)
                    {
                        cQuantityS /= oComb.oMember.get_cProp("ConsumptionConversion", 0);
                        cQuantityS = DataTypeFunctions.gcRound(cQuantityS, oComb.oMember.get_lProp("ConsumptionDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp);
                        cQuantityS *= oComb.oMember.get_cProp("ConsumptionConversion", 0);
                    }

                    sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                              "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID, " +
                              "OrderPosID2,ProjectID,ReservationPosID,WarehouseID)" +
                     "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                              "," + lOrderPosID +
                              ",0," + lDivisionNr +
                              "," + oComb.oMember.get_lProp("ProductID", 0) +
                              "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                              "," + DataTypeFunctions.Str(cQuantityS) +
                              "," + lMainPosID +
                              "," + oComb.oMember.get_lProp("OrderPosCombID", 0) +
                              "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                              "," + oComb.oMember.get_lProp("ReservationPosID", 0) +
                           "," + lWarehouseID + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSQL);

                }
            }
            return true;
        }

        /// <summary>
        /// Database-driven version of mbSavePositionPlanningComb. It reads the combination rows
        /// stored for lOrderPosID whose ParentID is lParentID, where 0 means the top level. It
        /// recurses with each nested row's OrderPosCombID as the new parent. The division comes
        /// from the position row, falling back to the client's division.
        /// </summary>
        private static bool mbSavePositionPlanningCombInitial(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lOrderPosID, int lParentID, int lMainPosID, decimal cQuantity, DateTime dtDeliveryDate, int lWarehouseID)
        {
            Recordset oRS;
            string sSQL;
            Collection colVariants = null;
            decimal cQty;
            int lDivisionNr;
            decimal cQuantityS;

            lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID, oClientInfo.oClientProperties.lDivisionNr, PublicEnums.wfEnumDataSources.wfDataSourceData);
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, "OrderPosCombID,ProductID,BaseQuantity,CombinationsMark,ConsumptionUnit,ConsumptionConversion,ConsumptionDecimals,HasMainVariants,BaseQuantityS,ReservationPosID,PPSCreated", "tdSalesOrderPosCombinations", "OrderPosID=" + lOrderPosID + " AND ParentID=" + lParentID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!oRS.EOF)
            {
                // A nested combination passes the quantity scaled by its BaseQuantity down to its
                // own child rows.
                if (oRS.get_Fields("CombinationsMark").lValue == 1) mbSavePositionPlanningCombInitial(oClientInfo, oSalesOrder, lOrderPosID, oRS.get_Fields("OrderPosCombID").lValue, lMainPosID, cQuantity * oRS.get_Fields("BaseQuantity").cValue, dtDeliveryDate, lWarehouseID);
                else if (oRS.get_Fields("HasMainVariants").lValue != 0)
                {
                    // Only rows flagged with HasMainVariants are split by variant. The variant
                    // quantities come from the stored product and combination IDs.
                    if (SalesOrderPosVarTools.gbGetPlanningVariantsCombInitial(oClientInfo, oRS.get_Fields("ProductID").lValue, oRS.get_Fields("OrderPosCombID").lValue, ref colVariants, cQuantity))
                    {
                        foreach (DynamicObject oEntry in colVariants)
                        {
                            if (oEntry.get_cProp("Quantity", 0) > 0)
                            {
                                // Scales each variant's quantity by the component's BaseQuantity
                                // over its BaseQuantityS. For example, 10 × 3 × 2 / 6 = 10.
                                cQty = cQuantity * oEntry.get_cProp("Quantity", 0) * oRS.get_Fields("BaseQuantity").cValue / oRS.get_Fields("BaseQuantityS").cValue;
                                if ((!oRS.get_Fields("ConsumptionUnit").sValue.bIsNullOrEmpty()) && oRS.get_Fields("ConsumptionConversion").cValue != 0)
                                {
                                    cQty /= oRS.get_Fields("ConsumptionConversion").cValue;
                                    cQty = DataTypeFunctions.gcRound(cQty, oRS.get_Fields("ConsumptionDecimals").lValue, DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp);
                                    cQty *= oRS.get_Fields("ConsumptionConversion").cValue;
                                }
                                sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                                          "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,VariantID, " +
                                          "OrderPosID2,ProjectID,ReservationPosID, WarehouseID)" +
                                 "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                                          "," + lOrderPosID +
                                          ",0," + lDivisionNr +
                                          "," + oRS.get_Fields("ProductID").lValue +
                                          "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                                          "," + DataTypeFunctions.Str(cQty) +
                                          "," + lMainPosID +
                                          "," + oEntry.get_lProp("VariantID", 0) +
                                          "," + oRS.get_Fields("OrderPosCombID").lValue +
                                          "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                                          "," + oRS.get_Item("ReservationPosID").lValue +
                                          "," + lWarehouseID + ")";
                                DataMethods2.glDBExecute(oClientInfo, sSQL);
                            }
                        }
                    }
                }
                else
                {
                    cQuantityS = cQuantity * oRS.get_Fields("BaseQuantity").cValue;
                    if ((!oRS.get_Fields("ConsumptionUnit").sValue.bIsNullOrEmpty()) && oRS.get_Fields("ConsumptionConversion").cValue != 0)
                    {
                        cQuantityS /= oRS.get_Fields("ConsumptionConversion").cValue;
                        cQuantityS = DataTypeFunctions.gcRound(cQuantityS, oRS.get_Fields("ConsumptionDecimals").lValue, DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp);
                        cQuantityS *= oRS.get_Fields("ConsumptionConversion").cValue;
                    }

                    // Same row shape as the in-memory version. OrderPosID2 again carries the
                    // OrderPosCombID, and the reservation is read from the recordset row.
                    sSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType, " +
                              "DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID, " +
                              "OrderPosID2,ProjectID,ReservationPosID, WarehouseID)" +
                     "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning") +
                              "," + lOrderPosID +
                              ",0," + lDivisionNr +
                              "," + oRS.get_Fields("ProductID").lValue +
                              "," + DataTools.gsDate2Sql(dtDeliveryDate) +
                              "," + DataTypeFunctions.Str(cQuantityS) +
                              "," + lMainPosID +
                              "," + oRS.get_Fields("OrderPosCombID").lValue +
                              "," + oSalesOrder.oMember.get_lProp("ProjectID", 0) +
                              "," + oRS.get_Item("ReservationPosID").lValue
                              + "," + lWarehouseID + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                // Advances the recordset. Without this the loop would repeat the same row.
                oRS.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Carries order completion over to sales opportunities and project offers. Each step only
        /// runs when its general property is nonzero, and that property's value is written as the
        /// Completed state.
        /// </summary>
        private static bool mbSaveOrderState(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderType oType)
        {
            int lStatus;
            string sWhere;
            if (oType.bIsOffer)
            {
                // For offer types, the open opportunities of a completed order are closed with the
                // configured state.
                lStatus = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppOnOrder", null, 0);
                if (lStatus != 0 && oSalesOrder.oMember.get_bProp("OrderCompleted", false))
                {
                    sWhere = "OrderID=" + oSalesOrder.lOrderID + " AND Completed=0";
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lStatus, sWhere);
                }
            }

            // The project step needs both the setting and a project on the order.
            lStatus = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteProjectOffersOnOrder", null, 0);
            if (lStatus != 0 && oSalesOrder.oMember.get_lProp("ProjectID", 0) != 0)
            {
                int lSourceOrderID = 0;

                // Find project offer order
                if (oType.lStateOutput > 0 && (oType.lStateOutput & 0x1) != 0)
                {
                    // The referenced order counts as the project's source offer only if it is in
                    // the same project, is an offer, and has StateOutput and PlanningOperation of
                    // 0. Otherwise lSourceOrderID falls back to 0 and the project step is skipped.
                    lSourceOrderID = oSalesOrder.oMember.get_lProp("ReferenceOrderID", 0);
                    if (lSourceOrderID != 0) lSourceOrderID = DataMethods.glGetDBValue(oClientInfo, "so.OrderID",
                        "tdSalesOrders so " +
                        " INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                        "so.ProjectID=" + oSalesOrder.oMember.get_lProp("ProjectID", 0) + " AND sot.IsOffer=-1 AND sot.StateOutput=0 AND sot.PlanningOperation=0 AND so.OrderID=" + lSourceOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                if (lSourceOrderID != 0)
                {
                    // Every other offer of the same kind in the project is marked completed, and
                    // its open opportunities are closed. An after-event is raised for each offer
                    // with its ID, the state and the source order.
                    FastRecordset oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "so.OrderID",
                        "tdSalesOrders so " +
                        " INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                        "so.ProjectID=" + oSalesOrder.oMember.get_lProp("ProjectID", 0) + " AND sot.IsOffer=-1 AND sot.StateOutput=0 AND sot.PlanningOperation=0 AND so.OrderID<>" + lSourceOrderID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!oRS.EOF)
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderCompleted=-1", "OrderID=" + oRS[0].lValue);
                        if (lStatus != 0)
                        {
                            sWhere = "OrderID=" + oRS[0].lValue + " AND Completed=0";
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lStatus, sWhere);
                        }
                        DynamicObject oArgs = new DynamicObject();
                        oArgs.set_Prop("OrderID", oRS[0].lValue);
                        oArgs.set_Prop("State", lStatus);
                        oArgs.set_Prop("SourceOrderID", lSourceOrderID);
                        SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOpportunities", "CompleteProjectOffersOnOrder", "", oArgs);
                        oRS.MoveNext();
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Keeps a per-user list of recently saved orders, with HistoryType 0. An order already in
        /// the user's list only gets its date refreshed. Otherwise a new entry is added, and the
        /// oldest entry is dropped first when the list is at its limit.
        /// </summary>
        private static bool mbSaveOrderHistory(ClientInfo oClientInfo, int lOrderID)
        {
            string sWhere;
            string sUserName = oClientInfo.oClientProperties.sCurrentUser;
            int lID;
            // The limit is the setting minus one. A setting of 0 gives -1, which becomes 9, so 10
            // entries are kept. A setting of 5 gives 4.
            int lCount = GeneralProperties.glGetGeneralProperty(oClientInfo, "Orders_OrderHistoryCount", null, 0) - 1;
            if (lCount < 0) lCount = 9;
            sWhere = "HistoryType=0 AND OrderID=" + lOrderID + " AND UserName=" + sUserName.gs2Sql();
            if (DataMethods.gbDBExists(oClientInfo, "HistoryID", "tdOrderHistory", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
                DataMethods2.glDBUpdate(oClientInfo, "tdOrderHistory", "HistoryDate=" + DataTools.gsDateTime2Sql(DateTime.Now), sWhere);
            else
            {
                sWhere = "HistoryType=0 AND UserName=" + sUserName.gs2Sql();
                // With a setting of 5 and 5 existing entries, 5 > 4 holds, so the earliest entry
                // by HistoryDate is deleted and the new insert brings the count back to 5. Each
                // call removes at most one entry.
                if (DataMethods.glGetDBCount(oClientInfo, "tdOrderHistory WITH (NOLOCK) ", sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData) > lCount)
                {
                    sWhere = sWhere + " ORDER BY HistoryDate";
                    lID = DataMethods.glGetDBValue(oClientInfo, "HistoryID", "tdOrderHistory WITH (NOLOCK) ", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    DataMethods2.glDBDelete(oClientInfo, "tdOrderHistory", "HistoryID=" + lID);
                }
                sWhere = "INSERT INTO tdOrderHistory(HistoryID,HistoryType,UserName,OrderID,HistoryDate) " + " VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdOrderHistory") + ",0," + sUserName.gs2Sql() + "," + lOrderID + "," + DataTools.gsDateTime2Sql(DateTime.Now) + ")";
                DataMethods2.glDBExecute(oClientInfo, sWhere);
            }
            return true;
        }

        /// <summary>
        /// Inserts one tax row for the order. The decimal rate, base and value are formatted with
        /// DataTypeFunctions.Str for the SQL text.
        /// </summary>
        private static bool mbSaveSalesOrderTax(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderTax oSalesTax)
        {
            string sFields;
            string sValues;

            sFields = "OrderID,TaxKey,TaxRate,TaxBase,TaxValue";
            sValues = oSalesOrder.lOrderID + "," + oSalesTax.lTaxKey + "," + DataTypeFunctions.Str(oSalesTax.cTaxRate) + "," + DataTypeFunctions.Str(oSalesTax.cTaxBase) + "," + DataTypeFunctions.Str(oSalesTax.cTaxValue);
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderTaxes(" + sFields + ") VALUES(" + sValues + ")");

            return true;
        }

        /// <summary>
        /// Inserts one payment row with the PaymentID supplied by the caller in lPayment. This
        /// method does not change lPayment.
        /// </summary>
        private static bool mbSaveSalesOrderPayment(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPayment oSalesPayment, ref int lPayment)
        {
            string sSQL;
            string sFields;
            string sValues;
            Recordset oRS;

            sFields = "PaymentID,OrderID";
            sValues = lPayment + "," + oSalesOrder.lOrderID;

            // The 1=2 filter returns no rows. The recordset only provides the table's columns,
            // which gbBuildInsertExpression uses to append the payment's member values to the
            // field and value lists. PaymentID and OrderID are excluded because they are already
            // listed.
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPayments", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSalesPayment.oMember, oRS, "PaymentID,OrderID", ref sFields, ref sValues);
            oRS.Close();
            sSQL = "INSERT INTO tdSalesOrderPayments(" + sFields + ") VALUES(" + sValues + ")";
            DataMethods2.glDBExecute(oClientInfo, sSQL);

            return true;
        }
    }
}
