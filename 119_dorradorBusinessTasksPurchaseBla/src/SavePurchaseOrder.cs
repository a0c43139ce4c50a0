/*
 * Keeps the blanket purchase order tables in step with saved purchase orders by reacting to the
 * "Save" event of the "PurchaseOrder" publisher. OnBefore cancels a save that deletes a blanket
 * order position whose product row already has schedule lines. OnAfter branches on the order type:
 * types in a configured list go to mSaveOrder, which books positions that refer to a blanket order
 * against its schedule lines. Blanket order types go to mbSaveBlanketOrder, which maintains the
 * header and product rows, and types with WarehouseStock 1 go to mSaveDelivery, which links
 * delivery positions. Quantity changes on positions that are not booked against a blanket order
 * reach mHandleRefPosPlanning and mSubPlanningQuantity, which offset them against free schedule
 * lines.
 */
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Purchase.BlanketOrders
{
    /// <summary>
    /// Event subscriber whose two working hooks return at once for any event other than "Save" from
    /// publisher "PurchaseOrder".
    /// </summary>
    public class SavePurchaseOrder : ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            if (sEventName != "Save" || sPublisher != "PurchaseOrder") { return; }
            // Only a sParams of exactly "-1" is handled; any other value leaves the save
            // untouched, and the edition check below gates all after-save work.
            if (sParams != "-1") { return; }
            if (!Editions.gbCheckDBEditions(oClientInfo, "WWS512")) { return; }

            PurchaseOrder oOrder = (PurchaseOrder)oParam;
            // A missing OrderType reads as 0, which then only matches list entries or type rows
            // for 0.
            int lOrderType = oOrder.oMember.get_lProp("OrderType", 0);

            string sOrderTypes = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseBlanketOrdersOrderTypes", null, 0, 0);
            // An empty setting falls back to the single order type "2".
            if (sOrderTypes.bIsNullOrEmpty())
            {
                sOrderTypes = "2";
            }
            // The list is wrapped in separators so that each entry, including the first and last,
            // is matched whole. For example, with setting "12;5" and type 2, ";;12;5;" does not
            // contain ";2;", but type 5 matches.
            if (StringFunctions.InStr(-1, ";;" + sOrderTypes + ";", ";" + lOrderType + ";", true) > 0)
            {
                mSaveOrder(oClientInfo, oOrder);
            }
            else
            {
                // Types outside the list are looked up in tdPurchaseOrderTypes; a missing row
                // reads as not a blanket order and as WarehouseStock 0, so nothing is done.
                bool bIsBlanketOrder = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdPurchaseOrderTypes", "OrderType=" + lOrderType, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (bIsBlanketOrder)
                {
                    if (!mbSaveBlanketOrder(oClientInfo, oOrder))
                    {
                        // The message is taken from the client's error collection, so a failure
                        // has to be recorded there before returning false.
                        bError = true; sMsg = oClientInfo.oErrors.sErrText(); return;
                    }
                }
                else
                {
                    int lWarehouseStock = DataMethods.glGetDBValue(oClientInfo, "WarehouseStock", "tdPurchaseOrderTypes", "OrderType=" + lOrderType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lWarehouseStock == 1)
                    {
                        mSaveDelivery(oClientInfo, oOrder);
                    }
                }
            }

        }

        /// <summary>
        /// Checks only blanket order types, and cancels when a deleted position of PosType 1 has a
        /// product row that already has schedule lines.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sEventName != "Save" || sPublisher != "PurchaseOrder") { return; }
            if (sParams != "-1") { return; }

            PurchaseOrder oOrder = (PurchaseOrder)oParam;
            int lOrderType = oOrder.oMember.get_lProp("OrderType", 0);
            bool bIsBlanketOrder = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdPurchaseOrderTypes", "OrderType=" + lOrderType, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!bIsBlanketOrder) { return; }
            // A blanket order saved for the first time has no header row yet (ID 0), so no
            // position can have schedule lines.
            int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrders", "PurchaseOrderID=" + oOrder.lOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lBlanketOrderID != 0)
            {
                foreach (PurchaseOrderPos pos in oOrder.Positions)
                {
                    if (pos.oMember.get_lProp("PosType", 0) != 1) { continue; }
                    if (!pos.oMember.get_bProp("PosDeleted")) { continue; }
                    int lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProducts", "BlanketOrderID=" + lBlanketOrderID + " AND InitialPurchaseOrderPosID=" + pos.oMember.get_lProp("OrderPosID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A position with no product row, for example one added since the last save,
                    // may be deleted freely.
                    if (lBlanketOrderProductID == 0) { continue; }
                    if (DataMethods.gbDBExists(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", "BlanketOrderProductID=" + lBlanketOrderProductID))
                    {
                        // The German text goes through the dictionary before $1 is replaced by the
                        // position number. The loop keeps going after a hit, so sMsg names the
                        // last blocked position while bCancel stays true.
                        string sTranslate = Dictionary.gsTranslate(oClientInfo, "Die Position $1 des Rahmenauftrags kann nicht gelöscht werden, da für diese bereits Bewegungen vorliegen");
                        sTranslate = StringFunctions.Replace(sTranslate, "$1", pos.oMember.get_sProp("PosNumber", ""));
                        sMsg = sTranslate;
                        bCancel = true;
                    }
                }
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        /// <summary>
        /// Creates the header row on the first save, adds one product row per live position of
        /// PosType 1, keyed by its OrderPosID as InitialPurchaseOrderPosID, then prunes product
        /// rows that no longer have a position. Every path shown returns true.
        /// </summary>
        private bool mbSaveBlanketOrder(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            string sOrderPosIDs = "";
            int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrders", "PurchaseOrderID=" + oOrder.lOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lBlanketOrderID == 0)
            {
                // IDs come from RecordID before the insert, so the same header ID can be used for
                // the product rows in this call.
                lBlanketOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketPurchaseOrders");
                string sSQL = "INSERT INTO tdBlanketPurchaseOrders(BlanketOrderID,SupplierID,PurchaseOrderID,BlanketOrderNumber,BlanketOrderDesc,CreationDate,CreationUser)VALUES("
                    + lBlanketOrderID
                    + "," + oOrder.oMember.get_lProp("SupplierID", 0)
                    + "," + oOrder.lOrderID
                    + "," + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("OrderNumber", ""))
                    + "," + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("Matchcode", ""))
                    + "," + DataTools.gsDateTime2Sql(DateTime.Now)
                    + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                    + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            foreach (PurchaseOrderPos pos in oOrder.Positions)
            {
                if (pos.oMember.get_lProp("PosType", 0) != 1) { continue; }
                if (pos.oMember.get_bProp("PosDeleted")) { continue; }
                // Builds a comma-separated list of the live position IDs, for example "101,102",
                // which is used in the delete below.
                if (sOrderPosIDs.bIsNotNullOrEmpty()) { sOrderPosIDs += ","; }
                sOrderPosIDs += pos.oMember.get_lProp("OrderPosID", 0).ToString();

                int lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProducts", "BlanketOrderID=" + lBlanketOrderID + " AND InitialPurchaseOrderPosID=" + pos.oMember.get_lProp("OrderPosID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Existing product rows are left as they are, so ProductID is only written when
                // the row is created.
                if (lBlanketOrderProductID == 0)
                {

                    lBlanketOrderProductID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketPurchaseOrderProducts");
                    string sSQL = "INSERT INTO tdBlanketPurchaseOrderProducts(BlanketOrderProductID,BlanketOrderID,ProductID,InitialPurchaseOrderPosID)VALUES(" + lBlanketOrderProductID + "," + lBlanketOrderID + "," + pos.oMember.get_lProp("ProductID", 0) + "," + pos.oMember.get_lProp("OrderPosID", 0) + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
            }
            // Deletes product rows of this blanket order whose initial position is no longer live.
            // A row that any schedule line still refers to is kept, which matches the OnBefore
            // veto.
            string sClause = "DELETE FROM tdBlanketPurchaseOrderProducts "
                + " WHERE BlanketOrderID=" + lBlanketOrderID;
            // With no live positions the NOT IN part is left out, so every product row of this
            // blanket order without schedule lines is deleted.
            if (sOrderPosIDs.bIsNotNullOrEmpty()) { sClause += "   AND InitialPurchaseOrderPosID NOT IN (" + sOrderPosIDs + ")"; }
            sClause += "   AND NOT EXISTS (SELECT ProductPosID FROM tdBlanketPurchaseOrderProductPos pp "
                + " WHERE pp.BlanketOrderProductID=tdBlanketPurchaseOrderProducts.BlanketOrderProductID) ";
            DataMethods2.glDBExecute(oClientInfo, sClause);
            return true;
        }

        /// <summary>
        /// Books the positions of an order whose reference order is a blanket order onto that
        /// blanket order's schedule lines. Otherwise, if the general property is set, it hands each
        /// position to sub-planning.
        /// </summary>
        private void mSaveOrder(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            foreach (PurchaseOrderPos pos in oOrder.Positions)
            {
                // Runs for every position, whatever its type or deletion flag, and stores the
                // position's MainPosID on the schedule line it was created from.
                if (pos.oMember.get_lProp("RefBlanketOrderProductPosID", 0) != 0)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", "MainPosID=" + pos.oMember.get_lProp("MainPosID", 0), "ProductPosID=" + pos.oMember.get_lProp("RefBlanketOrderProductPosID", 0));
                }
            }
            int lReferenceOrderID = oOrder.oMember.get_lProp("ReferenceOrderID", 0);
            bool bIsRefOrderBlanket = false;
            // With no reference order, or a reference order whose type is not a blanket type, the
            // positions take the sub-planning path instead.
            if (lReferenceOrderID != 0)
            {
                int lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdPurchaseOrders", "OrderID=" + lReferenceOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                bIsRefOrderBlanket = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdPurchaseOrderTypes", "OrderType=" + lOrderType, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            if (!bIsRefOrderBlanket)
            {
                // The property defaults to false, so sub-planning is off unless it is configured.
                if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketPurchaseOrderProductPosSubPlanning", false)) { return; }
                foreach (PurchaseOrderPos pos in oOrder.Positions)
                {
                    mHandleRefPosPlanning(oClientInfo, oOrder, pos);

                }
                return;
            }

            foreach (PurchaseOrderPos pos in oOrder.Positions)
            {
                if (pos.oMember.get_lProp("PosType", 0) != 1) { continue; }
                decimal cBaseQuantity;
                // A deleted position counts as quantity 0, so its linked schedule line is updated
                // to 0 rather than removed.
                if (pos.oMember.get_bProp("PosDeleted")) { cBaseQuantity = 0; } else { cBaseQuantity = pos.oMember.get_cProp("BaseQuantity"); }
                int lBlanketOrderProductID = 0;
                // ReferencePosID must equal a product row's InitialPurchaseOrderPosID; positions
                // without a reference, or without a matching row, are skipped.
                if (pos.oMember.get_lProp("ReferencePosID", 0) != 0)
                {
                    lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProducts", "InitialPurchaseOrderPosID=" + pos.oMember.get_lProp("ReferencePosID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                if (lBlanketOrderProductID != 0)
                {
                    int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // The schedule line is resolved in this order: first the line already linked
                    // to this position, then a free line with the same delivery date, and only
                    // then a new row.
                    int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", "BlanketOrderID=" + lBlanketOrderID + " AND BlanketOrderProductID=" + lBlanketOrderProductID + " AND PurchaseOrderPosIDOrder=" + pos.oMember.get_lProp("OrderPosID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lProductPosID == 0 && cBaseQuantity != 0)
                    {
                        lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", "BlanketOrderID=" + lBlanketOrderID + " AND BlanketOrderProductID=" + lBlanketOrderProductID + " AND PurchaseOrderPosIDOrder IS NULL " + " AND DeliveryDate=" + DataTools.gsDate2Sql(pos.oMember.get_dtProp("DeliveryDate")), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    // Example: a position 501 for 20 units, with no linked line and no free line
                    // on its date, inserts a new line with Quantity 20 and PurchaseOrderPosIDOrder
                    // 501.
                    if (lProductPosID == 0 && cBaseQuantity != 0)
                    {
                        lProductPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketPurchaseOrderProductPos");
                        string sSQL = "INSERT INTO tdBlanketPurchaseOrderProductPos(ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate,MainPosID, PurchaseOrderPosIDOrder)VALUES(" + lProductPosID + "," + lBlanketOrderProductID + "," + lBlanketOrderID + "," + DataTypeFunctions.Str(pos.oMember.get_cProp("BaseQuantity")) + ", " + DataTools.gsDate2Sql(pos.oMember.get_dtProp("DeliveryDate")) + ", " + pos.oMember.get_lProp("MainPosID", 0) + ", " + pos.oMember.get_lProp("OrderPosID", 0) + ")";
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                    else
                    {
                        // A found line is claimed for this position with its current quantity, and
                        // its planning entry is removed through gbDeleteDispo.
                        string sUpdates = "Quantity=" + DataTypeFunctions.Str(cBaseQuantity) + ", PurchaseOrderPosIDOrder=" + pos.oMember.get_lProp("OrderPosID", 0);
                        DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", sUpdates, "ProductPosID=" + lProductPosID);
                        OrderFunctions.gbDeleteDispo(oClientInfo, lProductPosID);
                    }
                }
            }
        }

        /// <summary>
        /// For warehouse stock order types, links each live position of PosType 1 as the delivery
        /// position of a schedule line that shares its MainPosID.
        /// </summary>
        private void mSaveDelivery(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            foreach (PurchaseOrderPos pos in oOrder.Positions)
            {
                if (pos.oMember.get_lProp("PosType", 0) != 1) { continue; }
                if (pos.oMember.get_bProp("PosDeleted")) { continue; }
                // The LEFT JOIN with "pop.OrderPosID IS NULL" accepts lines whose delivery
                // position is empty or points to an order position that no longer exists, so a
                // line already linked to an existing position is never taken over.
                int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "bp.ProductPosID", "tdBlanketPurchaseOrderProductPos bp  LEFT JOIN tdPurchaseOrderPos pop ON bp.PurchaseOrderPosIDDelivery = pop.OrderPosID ", "bp.MainPosID=" + pos.oMember.get_lProp("MainPosID", 0) + " AND pop.OrderPosID IS NULL", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lProductPosID != 0)
                {
                    string sUpdates = "PurchaseOrderPosIDDelivery=" + pos.oMember.get_lProp("OrderPosID", 0);
                    DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", sUpdates, "ProductPosID=" + lProductPosID);
                }
            }
        }

        /// <summary>
        /// Applies a quantity change on a position of PosType 1 to the schedule line linked to it,
        /// offsetting the difference against the product's free lines.
        /// </summary>
        private void mHandleRefPosPlanning(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
        {
            if (oPos.oMember.get_lProp("PosType", 0) != 1)
            {
                return;
            }


            // Positions never linked to a schedule line through PurchaseOrderPosIDOrder are left
            // alone, as the German comment below says.
            int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", "PurchaseOrderPosIDOrder=" + oPos.oMember.get_lProp("OrderPosID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lProductPosID == 0)
            {
                // es wurde kein Disponierung zwischen der Bestellung und dem Rahmenauftrag hergestellt, also Abbruch
                return;
            }

            decimal cBaseQuantity = oPos.oMember.get_cProp("BaseQuantity");
            decimal cNewQuantity;
            decimal cOldQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdBlanketPurchaseOrderProductPos", "ProductPosID=" + lProductPosID, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Example: stored 10 and position 15 give a difference of +5, which is taken from free
            // lines; 15 down to 8 gives −7, which is given back.
            cNewQuantity = cBaseQuantity - cOldQuantity;
            int lOldBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProductPos", "ProductPosID=" + lProductPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            mSubPlanningQuantity(oClientInfo, lOldBlanketOrderProductID, cNewQuantity, oPos.oMember.get_dtProp("DeliveryDate"));
            // Writing the new quantity afterwards means a later save with an unchanged position
            // computes a difference of 0.
            DataMethods2.glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", "Quantity=" + cBaseQuantity.gs2Sql(), "ProductPosID=" + lProductPosID);
        }

        /// <summary>
        /// Spreads a quantity difference over the free schedule lines of one product, meaning lines
        /// with no MainPosID and no ordering position. Each changed line gets its planning
        /// refreshed through gbUpdateDispo.
        /// </summary>
        private void mSubPlanningQuantity(ClientInfo oClientInfo, int lBlanketOrderProductID, decimal cQuantityDiff, DateTime dtDeliveryDate)
        {
            Recordset rs;
            string sTable = "tdBlanketPurchaseOrderProductPos";
            string sClause = "MainPosID IS NULL AND PurchaseOrderPosIDOrder IS NULL AND BlanketOrderProductID=" + lBlanketOrderProductID.ToString();
            // A negative difference returns quantity to the latest free line on or before the
            // delivery date, falling back to the earliest free line when none exists. A positive
            // difference draws from the earliest lines first.
            if (cQuantityDiff < decimal.Zero)
            {
                // Reduzierung neues Datum spätestes Lieferdatum verwenden
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", sTable, sClause.gsClauseAnd("DeliveryDate<=" + dtDeliveryDate.gs2Sql()), "", "DeliveryDate DESC");
                if (rs.EOF)
                {
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", sTable, sClause, "", "DeliveryDate");
                }
            }
            else
            {
                // Erhöhung frühestes Lieferdatum verwenden
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", sTable, sClause, "", "DeliveryDate");
            }
            while (!rs.EOF)
            {
                decimal cQuantityNew;
                // For a reduction the first line takes the whole amount, for example 4 − (−3) = 7,
                // and the loop ends.
                if (cQuantityDiff < decimal.Zero)
                {
                    cQuantityNew = rs["Quantity"].cValue - cQuantityDiff;
                    cQuantityDiff = 0;
                }
                else
                {
                    // For an increase the lines are drained in date order. For example, lines of 3
                    // and 10 with a difference of 5 give 0 with 2 carried over, then 8.
                    cQuantityNew = rs["Quantity"].cValue - cQuantityDiff;
                    if (cQuantityNew < decimal.Zero)
                    {
                        cQuantityDiff = -cQuantityNew;
                        cQuantityNew = 0;
                    }
                    else
                    {
                        cQuantityDiff = 0;
                    }
                }
                DataMethods2.glDBUpdate(oClientInfo, sTable, "Quantity=" + cQuantityNew.gs2Sql(), "ProductPosID=" + rs["ProductPosID"].lValue);
                OrderFunctions.gbUpdateDispo(oClientInfo, rs["ProductPosID"].lValue);
                // A zero difference still rewrites the first line unchanged and refreshes its
                // planning. When the free lines run out first, the remaining difference is not
                // applied anywhere.
                if (cQuantityDiff == decimal.Zero) { return; }
                rs.MoveNext();
            }
        }
    }
}
