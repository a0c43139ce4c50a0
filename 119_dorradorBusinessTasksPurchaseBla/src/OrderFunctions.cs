/*
 * Links blanket purchase order product positions (rows of tdBlanketPurchaseOrderProductPos) to
 * real purchase documents and to product planning. glCreateOrder and glCreateDelivery build a
 * document from the position's source order and keep only the referenced goods position. They set
 * its quantity, date and optionally price, save it, write the new position ID back, and remove the
 * planning row through gbDeleteDispo. gbUpdateDispo writes that planning row as PlanningType 8
 * with a negated quantity. gsGetOpenBlanketOrders returns the IDs of blanket orders still open for
 * a product. glCreateProductPos adds a product position for an existing order position.
 */
using System;
using System.Collections.Generic; 
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
 

namespace dorrador.BusinessTasks.Purchase.BlanketOrders
{
    [dorrador.Sys.AttributesClasses.wfBusinessTaskMainClass(lBusinessTaskID: 991815)]
    public class OrderFunctions
    {
        /// <summary>
        /// Returns true without writing when the general property BlanketPurchaseOrderWriteDispo is
        /// off. Returns false only when the product position is not found. Otherwise it inserts or
        /// updates the single planning row keyed by PlanningType 8 and OrderPosID equal to the
        /// product position ID.
        /// </summary>
        public static bool gbUpdateDispo(Sys.Data.ClientInfo oClientInfo, int lProductPosID)
        {
            if (!Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketPurchaseOrderWriteDispo", false, 0)) return true;


            string sClause;
            
            string s, sFrom;

            // The join chain runs from product position to product to blanket order to purchase
            // order, so DivisionNr comes from the blanket order's purchase order.
            s = "so.DivisionNr, bop.ProductID, bopp.DeliveryDate, bopp.Quantity, bop.InitialPurchaseOrderPosID";
            sFrom = $"tdBlanketPurchaseOrderProductPos bopp " +
                $" INNER JOIN tdBlanketPurchaseOrderProducts bop ON bopp.BlanketOrderProductID=bop.BlanketOrderProductID " +
                $" INNER JOIN tdBlanketPurchaseOrders bo ON bopp.BlanketOrderID=bo.BlanketOrderID " +
                $" INNER JOIN tdPurchaseOrders so ON bo.PurchaseOrderID=so.OrderID";
            Sys.Data.Recordset DBR = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, s, sFrom, $"bopp.ProductPosID={lProductPosID}", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The joins are inner joins, so a missing product, blanket order or purchase order
            // also ends here with false.
            if (DBR.EOF) return false;

            DateTime dtDeliveryDate = DBR["DeliveryDate"].dtValue;
            // A value that is not a valid date falls back to the client's booking date.
            if (!Sys.Tools.DataTypeFunctions.gbDate(dtDeliveryDate)) dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;

            // OrderPosID holds the blanket product position ID here, not a purchase order position
            // ID. gbDeleteDispo uses the same clause.
            sClause = $"PlanningType=8 AND OrderPosID={lProductPosID}";
            string sSql;
            if (!Sys.Data.DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", sClause))
            {
                int lPlanningID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning");
                // The variant is the highest VariantID on the initial purchase order position,
                // mapped to its main variant. It stays 0 when that position has no variants.
                int lVariantID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MAX(VariantID)", "tdPurchaseOrderPosVariants", $"OrderPosID={DBR["InitialPurchaseOrderPosID"].lValue}");
                if (lVariantID != 0) lVariantID = Orders.PurchaseOrderPosVarTools.glGetMainVariantID(oClientInfo, DBR["ProductID"].lValue, lVariantID);

                // The quantity is stored negated, so a position quantity of 50 becomes -50.
                // MainPosID is written as 0.
                sSql = " INSERT INTO tdProductPlanning(PlanningID, OrderPosID, PlanningType, "
                     + " DivisionNr, ProductID, DeliveryDate, Quantity, MainPosID, VariantID) "
                     + " VALUES(" + lPlanningID + ", " + lProductPosID + ", 8, " + DBR["DivisionNr"].lValue + ", "
                     + DBR["ProductID"].lValue + ", " + Sys.Data.DataTools.gsDate2Sql(dtDeliveryDate) + ", "
                     + Sys.Tools.DataTypeFunctions.Str(-DBR["Quantity"].cValue) + ", 0, " + lVariantID + ")";
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);
            }
            else
            {
                // For an existing row, only the date and the negated quantity are refreshed.
                // Division, product and variant keep their inserted values.
                sSql = $"DeliveryDate={Sys.Data.DataTools.gsDate2Sql(dtDeliveryDate)}, Quantity={Sys.Tools.DataTypeFunctions.Str(-DBR["Quantity"].cValue)}";
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSql, sClause);
            }
            return true;


        }
        /// <summary>
        /// Removes the planning row for the product position and returns true whether or not a row
        /// existed.
        /// </summary>
        public static bool gbDeleteDispo(Sys.Data.ClientInfo oClientInfo, int lProductPosID)
        {

            string sClause = $"PlanningType=8 AND OrderPosID={lProductPosID}";
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sClause);
            return true;

        }


        /// <summary>
        /// Returns the ID of an order already linked to the position or of a newly saved order.
        /// Returns 0 when the position, source order, document or matching goods position is
        /// missing, or when the save fails.
        /// </summary>
        public static int glCreateOrder(Sys.Data.ClientInfo oClientInfo, int lProductPosID)
        {
            
            Sys.Data.Recordset DBR = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBlanketPurchaseOrderProductPos", $"ProductPosID={lProductPosID}", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (DBR.EOF) return 0;

            // schon existierend ?
            if (DBR["PurchaseOrderPosIDOrder"].lValue != 0)
            {
                int lExistingOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdPurchaseOrderPos", $"OrderPosID={DBR["PurchaseOrderPosIDOrder"].lValue}");
                if (lExistingOrderID != 0) return lExistingOrderID;
            }
            //
            int lOrderPosID;
            // The source is the delivery position when one exists, otherwise the blanket product's
            // initial purchase order position.
            if (DBR["PurchaseOrderPosIDDelivery"].lValue != 0) lOrderPosID = DBR["PurchaseOrderPosIDDelivery"].lValue;
            else lOrderPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={DBR["BlanketOrderProductID"].lValue}");
            bool bUseNewPrice = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={DBR["BlanketOrderProductID"].lValue}",false );

            int lOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdPurchaseOrderPos", $"OrderPosID={lOrderPosID}");
            if (lOrderID == 0) return 0;
            int lOrderTypeOrder = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "PurchaseBlanket_OrderTypeOrder", null);
            // An unset property (0) falls back to order type 2.
            if (lOrderTypeOrder == 0) lOrderTypeOrder = 2;


            // The new document is built from the source order's ID, passed as a string. A null
            // result aborts with 0.
            Orders.PurchaseOrder oPO = Orders.PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, lOrderTypeOrder, Convert.ToString(lOrderID));
            if (oPO == null) return 0;

            oPO.oMember.set_Prop("DeliveryDate", DBR["DeliveryDate"].dtValue);
            Orders.PurchaseOrderPos foundPosition = null;
            // Among goods positions (PosType 1), every one not referencing lOrderPosID is marked
            // deleted with -1, and the matching one is filled in. Other position types are left as
            // built. If several match, the last becomes foundPosition.
            foreach (Orders.PurchaseOrderPos oPos in oPO.Positions)
            {
                if (oPos.oMember.get_lProp("PosType", 0) == 1) // Sachartikel
                {
                    if (oPos.oMember.get_lProp("ReferencePosID", 0) != lOrderPosID)
                        oPos.oMember.set_Prop("PosDeleted", -1);
                    else
                    {
                        foundPosition = oPos;
                        // When the unit differs from the base unit, the quantity is written as
                        // BaseQuantity and gbSetProductUnit is called with the position's own
                        // unit. Otherwise it is written straight into Quantity.
                        if (oPos.oMember.get_sProp("Unit", "") != oPos.oMember.get_sProp("BaseUnit", ""))
                        {
                            oPos.oMember.set_Prop("BaseQuantity", DBR["Quantity"].cValue);
                            Orders.PurchaseOrderPosMethods.gbSetProductUnit(oClientInfo, oPO, oPos, oPos.oMember.get_sProp("Unit", ""), true);
                        }
                        else
                            oPos.oMember.set_Prop("Quantity", DBR["Quantity"].cValue);

                        // Only a position with exactly one variant has that variant's quantities
                        // synced. With more variants, the variants are left unchanged.
                        if (oPos.Variants.Count() == 1)
                        {
                            Orders.PurchaseOrderPosVar oVar = (Orders.PurchaseOrderPosVar)oPos.Variants[0];
                            oVar.oMember.set_Prop("BaseQuantity", oPos.oMember.get_cProp("BaseQuantity", 0.0M));
                            oVar.oMember.set_Prop("Quantity", oPos.oMember.get_cProp("Quantity", 0.0M));
                        }
                        DateTime dtDeliveryDate = DBR["DeliveryDate"].dtValue;
                        // A missing date is replaced by the booking date and also written back to
                        // the product position, so later calls read the same date.
                        if (!Sys.Tools.DataTypeFunctions.gbDate(dtDeliveryDate))
                        {
                            dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;
                            Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", $"DeliveryDate={Sys.Data.DataTools.gsDate2Sql(dtDeliveryDate)}", $"ProductPosID={lProductPosID}");
                        }
                        Orders.PurchaseOrderPosMethods.gbSetDeliveryDate(oClientInfo, oPO, oPos, dtDeliveryDate);
                        // With UseNewPrice set, the price is refreshed. Otherwise the price
                        // carried over from the source position is kept.
                        if (bUseNewPrice) Orders.PurchaseOrderPosMethods.gbRefreshProductPrice(oClientInfo, oPO, oPos);
                    }
                }
            }
            // No matching goods position means nothing is saved.
            if (foundPosition == null) return 0;
            Sys.Tools.DynamicObject po = new Sys.Tools.DynamicObject();
            po.set_Prop("PurchaseOrder", oPO);
            po.set_Prop("ProductPosID", lProductPosID);
            // Before-event handlers can adjust the document before the save. The event's result is
            // not used here.
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseBlanketOrderFunctions", "CreateOrder_SaveOrder", "", po);
            
            
            lOrderID = Orders.PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oPO, true);
            // On failure, the document's Message property becomes a client error and 0 is
            // returned.
            if (lOrderID == 0)
                oClientInfo.oErrors.bAdd(0,oPO.oMember.get_sProp("Message", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
            else
            {
                // Links the new order position and its MainPosID to the product position. The
                // planning row is then removed, since the saved order now represents the quantity.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", $"PurchaseOrderPosIDOrder={foundPosition.oMember.get_lProp("OrderPosID", 0)},MainPosID={foundPosition.oMember.get_lProp("MainPosID", 0)}",
                $"ProductPosID={lProductPosID}");
                gbDeleteDispo(oClientInfo, lProductPosID);
            }
            return lOrderID;
        }
        /// <summary>
        /// Mirrors glCreateOrder with the roles swapped: it checks PurchaseOrderPosIDDelivery,
        /// sources from the order position when one exists, and always builds document type 3.
        /// </summary>
        public static int glCreateDelivery(Sys.Data.ClientInfo oClientInfo, int lProductPosID)
        {

            Sys.Data.Recordset DBR = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBlanketPurchaseOrderProductPos", $"ProductPosID={lProductPosID}", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (DBR.EOF) return 0;

            // schon existierend ?
            if (DBR["PurchaseOrderPosIDDelivery"].lValue != 0)
            {
                int lExistingOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdPurchaseOrderPos", $"OrderPosID={DBR["PurchaseOrderPosIDDelivery"].lValue}");
                if (lExistingOrderID != 0) return lExistingOrderID;
            }
            //
            int lOrderPosID;
            if (DBR["PurchaseOrderPosIDOrder"].lValue != 0) lOrderPosID = DBR["PurchaseOrderPosIDOrder"].lValue;
            else lOrderPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={DBR["BlanketOrderProductID"].lValue}");
            bool bUseNewPrice = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={DBR["BlanketOrderProductID"].lValue}", false);

            int lOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdPurchaseOrderPos", $"OrderPosID={lOrderPosID}");
            if (lOrderID == 0) return 0;


            Orders.PurchaseOrder oPO = Orders.PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 3, Convert.ToString(lOrderID));
            if (oPO == null) return 0;
          
            Orders.PurchaseOrderPos foundPosition = null;
            string sErrMsg = "";
            Sys.Tools.DynamicObject po = new Sys.Tools.DynamicObject();
            po.set_Prop("PurchaseOrder", oPO);
            po.set_Prop("ProductPosID", lProductPosID);
            // Unlike glCreateOrder, the event fires before positions are changed, and a false
            // result aborts with sErrMsg recorded as a client error.
            if (!Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseBlanketOrder", "CreateDelivery", "", po, ref sErrMsg))
            
            {
                oClientInfo.oErrors.bAdd(0, sErrMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return 0;
            }
            foreach (Orders.PurchaseOrderPos oPos in oPO.Positions)
            {
                if (oPos.oMember.get_lProp("PosType", 0) == 1) // Sachartikel
                {
                    if (oPos.oMember.get_lProp("ReferencePosID", 0) != lOrderPosID)
                        oPos.oMember.set_Prop("PosDeleted", -1);
                    else
                    {
                        foundPosition = oPos;

                        if (oPos.oMember.get_sProp("Unit", "") != oPos.oMember.get_sProp("BaseUnit", ""))
                        {
                            oPos.oMember.set_Prop("BaseQuantity", DBR["Quantity"].cValue);

                            // gbSetProductUnit is called here without the trailing true argument
                            // passed in glCreateOrder.
                            Orders.PurchaseOrderPosMethods.gbSetProductUnit(oClientInfo, oPO, oPos, oPos.oMember.get_sProp("Unit", ""));
                        }
                        else
                            oPos.oMember.set_Prop("Quantity", DBR["Quantity"].cValue);
                        if (oPos.Variants.Count() == 1)
                        {
                            Orders.PurchaseOrderPosVar oVar = (Orders.PurchaseOrderPosVar)oPos.Variants[0];
                            oVar.oMember.set_Prop("BaseQuantity", oPos.oMember.get_cProp("BaseQuantity", 0.0M));
                            oVar.oMember.set_Prop("Quantity", oPos.oMember.get_cProp("Quantity", 0.0M));
                        }
                        DateTime dtDeliveryDate = DBR["DeliveryDate"].dtValue;
                        if (!Sys.Tools.DataTypeFunctions.gbDate(dtDeliveryDate))
                        {
                            dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;
                            Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", $"DeliveryDate={Sys.Data.DataTools.gsDate2Sql(dtDeliveryDate)}", $"ProductPosID={lProductPosID}");
                        }
                        Orders.PurchaseOrderPosMethods.gbSetDeliveryDate(oClientInfo, oPO, oPos, dtDeliveryDate);

                        if (bUseNewPrice) Orders.PurchaseOrderPosMethods.gbRefreshProductPrice(oClientInfo, oPO, oPos);
                    }
                }
            }
            if (foundPosition == null) return 0;

            lOrderID = Orders.PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oPO, true);

            // If the first save returns 0, the save is tried once more with false as the last
            // argument. Only a second failure is reported.
            if ( lOrderID== 0)
               lOrderID= Orders.PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oPO, false);
            if (lOrderID == 0)
                oClientInfo.oErrors.bAdd(0, oPO.oMember.get_sProp("Message", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
            else
            {
                // Writes the delivery link, not the order link, then removes the planning row as
                // glCreateOrder does.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", $"PurchaseOrderPosIDDelivery={foundPosition.oMember.get_lProp("OrderPosID", 0)},MainPosID={foundPosition.oMember.get_lProp("MainPosID", 0)}",
                $"ProductPosID={lProductPosID}");
                gbDeleteDispo(oClientInfo, lProductPosID);
            }
            return lOrderID;
        }





        /// <summary>
        /// True exactly when gsGetOpenBlanketOrders returns a non-empty ID list.
        /// </summary>
        public static bool gbExistsOpenBlanketOrder(Sys.Data.ClientInfo oClientInfo, int lProductID, int lSupplierID)
        {
            string sClause = gsGetOpenBlanketOrders(oClientInfo, lProductID, lSupplierID);
            if (sClause.bIsNotNullOrEmpty()) return true;
            return false;

        }

        /// <summary>
        /// Builds a filter for blanket product rows of the product whose date window includes today
        /// and whose quantity is not yet used up. Event handlers may rewrite the filter. Returns
        /// matching BlanketOrderIDs joined by semicolons, or an empty string.
        /// </summary>
        public static string gsGetOpenBlanketOrders(Sys.Data.ClientInfo oClientInfo, int lProductID, int lSupplierID)
        {
            string sTable, sClause;
            Sys.Data.Recordset DBR;
            string sSupplierClause = "", sRet = "";

            sTable = "tdBlanketPurchaseOrders o " +
                 " INNER JOIN tdBlanketPurchaseOrderProducts bop ON o.BlanketOrderID=bop.BlanketOrderID " +
                 " LEFT JOIN tdPurchaseOrderPos sop ON bop.InitialPurchaseOrderPosID=sop.OrderPosID";
            sClause = $"bop.ProductID={lProductID}";
            // A NULL bound leaves that side of the window open.
            sClause = sClause.gsClauseAnd($"(o.OrderDateFrom IS NULL OR o.OrderDateFrom<={System.DateTime.Today.gs2Sql()})");
            sClause = sClause.gsClauseAnd($"(o.OrderDateTo IS NULL OR o.OrderDateTo>={System.DateTime.Today.gs2Sql()})");
            // The row is open while the initial position's BaseQuantity exceeds the summed State1
            // of the main positions linked through its product positions. For example, 100 against
            // a sum of 60 is open, and 100 against 100 is not. With no initial position, the left
            // join gives NULL and the row is excluded.
            sClause = sClause.gsClauseAnd("sop.BaseQuantity >  ISNULL((SELECT SUM(State1) FROM tdPurchaseOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)),0)  ");

            // A supplier ID of 0 adds no supplier filter.
            if (lSupplierID != 0)
                sSupplierClause = $"o.SupplierID={lSupplierID}";

            Sys.Tools.DynamicObject po = new Sys.Tools.DynamicObject();
            po.set_Prop("ProductID", lProductID);
            po.set_Prop("SupplierID", lSupplierID);
            po.set_Prop("SupplierClause", sSupplierClause);
            po.set_Prop("Clause", sClause);
            // Handlers may replace Clause and SupplierClause, so both are read back. The supplier
            // part is appended afterwards, so clearing it removes the supplier filter.
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PurchaseBlanketOrderFunctions", "GetOpenBlanketOrderClause", "", po);
            sClause = po.get_sProp("Clause");
            sSupplierClause = po.get_sProp("SupplierClause");
            if (sSupplierClause.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd(sSupplierClause);

            // There is one row per matching product row, so a blanket order with several rows for
            // the product appears more than once.
            DBR = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "o.BlanketOrderID", sTable, sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!DBR.EOF)
            {

                // IDs 12 and 15 give "12;15".
                if (sRet.bIsNotNullOrEmpty()) sRet += ";";
                sRet += DBR[0].sValue;
                DBR.MoveNext();
            }
            return sRet;


        }

        /// <summary>
        /// Inserts a product position for an existing purchase order position, with quantity 0,
        /// ProductPosSource 1, and the position's delivery date, MainPosID and OrderPosID. It then
        /// marks the order position and saves the order. Returns the new ID, or 0 after adding a
        /// translated client error.
        /// </summary>
        public static int glCreateProductPos(Sys.Data.ClientInfo oClientInfo, int lBlanketOrderProductID, int lOrderID, int lOrderPosID)
        {
            
            int lProductPosID;
            string sSql;
            int lBlanketOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={lBlanketOrderProductID}");
            if (lBlanketOrderID == 0)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des Rahmenauftrags"));
                return 0;
            }
            Orders.PurchaseOrder oPO = new Orders.PurchaseOrder();
            // The order is loaded with false as the last argument. A failed load stops before any
            // insert.
            if (!oPO.gbLoad(oClientInfo, lOrderID, false))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Einkaufsbelegs"));
                return 0;
            }

            Orders.PurchaseOrderPos oPO2 = null;
            bool bFound = false;
            // The loop stops at the first position whose OrderPosID matches.
            foreach (Orders.PurchaseOrderPos oPos in oPO.Positions)
            {
                if (oPos.oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
                {
                    oPO2 = oPos;
                    bFound = true;
                    break;
                }
            }
            if (!bFound)
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Belegposition"));
                return 0;
            }
            // The ID is taken only after the blanket order, order and position have been found.
            lProductPosID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdBlanketPurchaseOrderProductPos");
            sSql = "INSERT INTO tdBlanketPurchaseOrderProductPos(ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate," +
                    "MainPosID, PurchaseOrderPosIDOrder, ProductPosSource)" +
                    "VALUES(" + lProductPosID + "," + lBlanketOrderProductID + "," + lBlanketOrderID + ",0, " + Sys.Data.DataTools.gsDate2Sql(oPO2.oMember.get_dtProp("DeliveryDate", new System.DateTime(0))) + ", " +
                     oPO2.oMember.get_lProp("MainPosID", 0) + ", " + oPO2.oMember.get_lProp("OrderPosID", 0) + ",1)";
            Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);
            bool bUseNewPrice = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={lBlanketOrderProductID}", false);

            // Without UseNewPrice, the price and discount come from the blanket product's initial
            // position, and PriceManual is set to -1.
            if (!bUseNewPrice)
            {
                int lOrderPosIDRef = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts", $"BlanketOrderProductID={lBlanketOrderProductID}");
                decimal cPrice = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPurchaseOrderPos", $"OrderPosID={lOrderPosIDRef}");
                string sUnitRef = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdPurchaseOrderPos", $"OrderPosID={lOrderPosIDRef}");
                string sUnit = oPO2.oMember.get_sProp("Unit", "");
                if (sUnit != sUnitRef)
                {
                    // The reference price is converted between the position's unit and the
                    // reference unit in place through cPrice. The conversion's result is not
                    // checked.
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, cPrice, sUnit, oPO2.oMember.get_lProp("ProductID", 0), ref cPrice, "", sUnitRef);
                }
                oPO2.oMember.set_Prop("Price", cPrice);
                oPO2.oMember.set_Prop("Discount", Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdPurchaseOrderPos", $"OrderPosID={lOrderPosIDRef}"));
                oPO2.oMember.set_Prop("PriceManual", -1);

            }

            // Gives the order position a back reference to the new product position.
            oPO2.oMember.set_Prop("RefBlanketOrderProductPosID", lProductPosID);

            // The save result is not checked, so the new product position ID is returned either
            // way.
            Orders.PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oPO, false);
            return lProductPosID;
        }

    }
}
