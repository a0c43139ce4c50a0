/*
 * Keeps the blanket-order tables in step with sales orders when a sales order is saved. OnBefore
 * and OnAfter react only to the "Save" event from "SalesOrder" with sParams "-1". OnBefore can
 * cancel the save, and OnAfter picks a path from the order type's settings in tdSalesOrderTypes. A
 * blanket order gets one tdBlanketOrders header and one tdBlanketOrderProducts row per article
 * line; an order routed to mSaveOrder writes its lines into tdBlanketOrderProductPos or shifts
 * planned quantities, and a delivery links its lines to existing tdBlanketOrderProductPos rows.
 * Every write is a SQL string built from ids read off the order and its positions, and no state is
 * kept between calls.
 */
using System;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.BlanketOrders
{
    #region class implements ISysEvents2

    /// <summary>
    /// Event subscriber called through ISysEvents2. OnBefore can stop the save through bCancel, and
    /// OnAfter does the table updates; both use the same event filter.
    /// </summary>
    public class SaveSalesOrder : Sys.Main.ISysEvents2
    {
        #region OnAfter

        /// <summary>
        /// Runs after a sales order is saved. The order-type list, or the StateOutput flag when the
        /// list is empty, is tested first and returns after mSaveOrder, so an order type matched
        /// there never reaches the blanket-order or delivery branches below.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            // Only the SalesOrder "Save" event is handled; other publishers and events pass
            // through untouched.
            if (sEventName != "Save" || sPublisher != "SalesOrder") return;
            if (sParams != "-1") return; //keine Kopie

            // Without the "WWS512" database edition none of the blanket-order tables are touched.
            if (!Editions.gbCheckDBEditions(oClientInfo, "WWS512")) return; // no license

            SalesOrder order = (SalesOrder)oParam;
            int iOrderTypes = order.oMember.get_lProp("OrderType");

            // Semicolon-separated list of order type numbers, e.g. "3;7"; when it is empty, the
            // per-type StateOutput column decides instead.
            string sBlanektOrderTypes = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesBlanketOrdersOrderTypes");
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sBlanektOrderTypes))
            {
                //Stocking?
                int ilStocking = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + iOrderTypes.ToString(), 0, wfEnumDataSources.wfDataSourceData);
                if (ilStocking == 1)
                {
                    mSaveOrder(oClientInfo, order);
                    return;
                }
            }
            else //Liste von Aufträgen
            {
                // The list is wrapped as ";;3;7;" and searched for ";7;", so each entry, including
                // the first, matches only as a whole number: type 7 is found, while type 17
                // searches for ";17;" and is not.
                if (StringFunctions.InStr(-1, ";;" + sBlanektOrderTypes + ";", ";" + iOrderTypes.ToString() + ";") > 0)
                {
                    mSaveOrder(oClientInfo, order);
                    return;
                }
            }


            // Reached only when the order type was not routed to mSaveOrder above.
            bool bWal = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdSalesOrderTypes", "OrderType=" + iOrderTypes.ToString(), false, wfEnumDataSources.wfDataSourceData);
            if (bWal)
            {
                mSaveBlanketOrder(oClientInfo, order); //rahmen
            }
            else
            {
                // A type that is neither routed above nor a blanket order counts as a delivery
                // only when WarehouseStock is -1; any other value leaves the tables untouched.
                int ilProductionOrders = DataMethods.glGetDBValue(oClientInfo, "WarehouseStock", "tdSalesOrderTypes", "OrderType=" + iOrderTypes.ToString(), 0, wfEnumDataSources.wfDataSourceData);
                if (ilProductionOrders == -1)
                    mSaveDelivery(oClientInfo, order); //lieferung
            }
        }
        #endregion

        #region OnBefore
        /// <summary>
        /// Blocks saving a blanket order when an article line (PosType 1) marked deleted already
        /// has rows in tdBlanketOrderProductPos. Every deleted line is checked, bCancel stays true
        /// once set, and sMsg carries the text for the last such line found.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sEventName != "Save" || sPublisher != "SalesOrder") return;
            if (sParams != "-1") return; //keine Kopie

            SalesOrder order = (SalesOrder)oParam;
            int iOrderType = order.oMember.get_lProp("OrderType");
            // Only blanket order types are checked; other types save without this restriction.
            bool bIsBlanket = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdSalesOrderTypes", "OrderType=" + iOrderType.ToString(), false, wfEnumDataSources.wfDataSourceData);
            if (!bIsBlanket) return;

            //beim Ändern eines Rahmenauftrags darf keine Position gelöscht werden 
            int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrders", "SalesOrderID=" + order.lOrderID.ToString());
            // A blanket order saved for the first time has no tdBlanketOrders row yet, so 0 comes
            // back and there is nothing to protect.
            if (lBlanketOrderID != 0)
            {
                foreach (SalesOrderPos pos in order.Positions)
                {
                    if (pos.oMember.get_lProp("PosType") == 1 &&
                        pos.oMember.get_bProp("PosDeleted"))
                    {
                        int lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo,
                            "BlanketOrderProductID", "tdBlanketOrderProducts",
                            "BlanketOrderID=" + lBlanketOrderID.ToString() +
                            " AND InitialSalesOrderPosID=" + pos.oMember.get_lProp("OrderPosID").ToString());

                        // A line whose product row was never created has no movements and may be
                        // deleted.
                        if (lBlanketOrderProductID != 0)
                        {
                            if (DataMethods.gbDBExists(oClientInfo, "ProductPosID", "tdBlanketOrderProductPos",
                                "BlanketOrderProductID=" + lBlanketOrderProductID.ToString()))
                            {
                                string sTxt = Dictionary.gsTranslate(oClientInfo, "Die Position $1 des Rahmenauftrags kann nicht gelöscht werden, da für diese bereits Bewegungen vorliegen");
                                // The translated text keeps the $1 placeholder, so the position
                                // number is put in after translation.
                                sTxt = StringFunctions.Replace(sTxt, "$1", pos.oMember.get_sProp("PosNumber"));
                                sMsg = sTxt;
                                bCancel = true;
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region OnInfo
        /// <summary>
        /// Info events need no handling here.
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
        #endregion

        #region private functions

        /// <summary>
        /// Creates or refreshes the blanket-order structure: one tdBlanketOrders row per sales
        /// order, found by SalesOrderID, and one tdBlanketOrderProducts row per live article line,
        /// found by BlanketOrderID and InitialSalesOrderPosID. Saving the same order again finds
        /// the existing rows and inserts only what is new.
        /// </summary>
        private void mSaveBlanketOrder(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            // Comma-separated OrderPosIDs of the live article lines, e.g. "101,102", used
            // afterwards to find product rows whose line has gone.
            string sSelectedPos = "";
            int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrders", "SalesOrderID=" + oOrder.lOrderID.ToString());
            if (lBlanketOrderID == 0)
            {
                // The id comes from RecordID before the INSERT, so it is known for the product
                // rows inserted below.
                lBlanketOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrders");

                // The order number and matchcode become the blanket order's number and
                // description; creation date and user are written only here, so later saves leave
                // them as they are.
                string sSql = "INSERT INTO tdBlanketOrders(BlanketOrderID,CustomerID,SalesOrderID,BlanketOrderNumber,BlanketOrderDesc,CreationDate,CreationUser)" +
                              "VALUES(" + lBlanketOrderID.ToString() +
                              "," + oOrder.oMember.get_lProp("CustomerID").ToString() +
                              "," + oOrder.lOrderID.ToString() +
                             "," + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("OrderNumber")) +
                             "," + DataTools.gsStr2Sql(oOrder.oMember.get_sProp("Matchcode")) +
                             "," + DataTools.gsDateTime2Sql(System.DateTime.Now) +
                             "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) +
                             ")";
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }

            //eventuelle Zusatzpositionen
            foreach (SalesOrderPos pos in oOrder.Positions)
            {
                if (pos.oMember.get_lProp("PosType") == 1 &&
                    !pos.oMember.get_bProp("PosDeleted"))
                {
                    // A comma goes only between entries, so the list never starts or ends with
                    // one.
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sSelectedPos)) sSelectedPos += ",";
                    sSelectedPos += pos.oMember.get_lProp("OrderPosID").ToString();

                    int lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo,
                        "BlanketOrderProductID", "tdBlanketOrderProducts",
                        "BlanketOrderID=" + lBlanketOrderID.ToString() +
                        " AND InitialSalesOrderPosID=" + pos.oMember.get_lProp("OrderPosID").ToString());

                    // A product row that already exists for this line is left as it is, ProductID
                    // included.
                    if (lBlanketOrderProductID == 0)
                    {
                        lBlanketOrderProductID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrderProducts");
                        string sSql = "INSERT INTO tdBlanketOrderProducts(BlanketOrderProductID,BlanketOrderID,ProductID,InitialSalesOrderPosID)" +
                              "VALUES(" + lBlanketOrderProductID.ToString() +
                              "," + lBlanketOrderID.ToString() +
                              "," + pos.oMember.get_lProp("ProductID").ToString() +
                              "," + pos.oMember.get_lProp("OrderPosID").ToString() +
                              ")";
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                    }
                }
            }

            //gelöschten Produkte löschen
            string sSql2 = "DELETE FROM tdBlanketOrderProducts " +
                     " WHERE BlanketOrderID=" + lBlanketOrderID.ToString();

            // With no live article lines the NOT IN part is left out, because "NOT IN ()" is not
            // valid SQL; the statement then covers every product row of this blanket order.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sSelectedPos))
                sSql2 += "   AND InitialSalesOrderPosID NOT IN (" + sSelectedPos + ")";
            // Product rows that already have tdBlanketOrderProductPos rows are kept even when
            // their line was removed, the same rule OnBefore enforces.
            sSql2 += "   AND NOT EXISTS (SELECT ProductPosID FROM tdBlanketOrderProductPos pp " +
                     " WHERE pp.BlanketOrderProductID=tdBlanketOrderProducts.BlanketOrderProductID) ";
            DataMethods2.glDBExecute(oClientInfo, sSql2);
        }

        /// <summary>
        /// Handles an order routed here by its type. First every line carrying
        /// RefBlanketOrderProductPosID stamps its MainPosID onto that tdBlanketOrderProductPos row.
        /// Then, if the referenced order's type is a blanket order, each article line is written
        /// into tdBlanketOrderProductPos; otherwise planned quantities are adjusted, but only while
        /// the BlanketOrderProductPosSubPlanning setting is on.
        /// </summary>
        private void mSaveOrder(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            foreach (SalesOrderPos pos in oOrder.Positions)
            {
                if (pos.oMember.get_lProp("RefBlanketOrderProductPosID") != 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "MainPosID=" + pos.oMember.get_lProp("MainPosID").ToString(),
                                                                                "ProductPosID=" + pos.oMember.get_lProp("RefBlanketOrderProductPosID").ToString());
            }

            //is referenced order a blanket order?
            bool bWal = false;
            // 0 means no referenced order; bWal then stays false and the planning branch is taken.
            int lRefOrderID = oOrder.oMember.get_lProp("ReferenceOrderID");
            if (lRefOrderID != 0)
            {
                int ilReferOrderTypes = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lRefOrderID.ToString());
                bWal = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdSalesOrderTypes", "OrderType=" + ilReferOrderTypes.ToString(), false, wfEnumDataSources.wfDataSourceData);
            }

            if (!bWal)
            {
                //check Abruf Einstellung
                if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketOrderProductPosSubPlanning")) return;
                // Every position is passed on; mHandleRefPosPlanning itself skips non-article
                // lines and lines not linked to a planning row.
                foreach (SalesOrderPos pos in oOrder.Positions)
                    mHandleRefPosPlanning(oClientInfo, oOrder, pos);
            }
            else
            {
                foreach (SalesOrderPos pos in oOrder.Positions)
                {
                    if (pos.oMember.get_lProp("PosType") == 1)
                    {
                        decimal cQuantity;
                        // A deleted line gets quantity 0, so an existing row is set to 0 rather
                        // than removed, and no new row is inserted for it.
                        if (pos.oMember.get_bProp("PosDeleted"))
                            cQuantity = 0;
                        else
                            cQuantity = pos.oMember.get_cProp("BaseQuantity");
                        int lBlanketOrderProductID = 0;
                        // The blanket product is found by matching this line's ReferencePosID
                        // against InitialSalesOrderPosID; a line without a reference is skipped.
                        if (pos.oMember.get_lProp("ReferencePosID") != 0)
                            lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo,
                                "BlanketOrderProductID", "tdBlanketOrderProducts",
                                "InitialSalesOrderPosID=" + pos.oMember.get_lProp("ReferencePosID").ToString());
                        if (lBlanketOrderProductID != 0)
                        {
                            int lBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID.ToString());
                            // First choice is the row already linked to this order line through
                            // SalesOrderPosIDOrder, so a repeated save updates the same row.
                            int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketOrderProductPos",
                                                                            "BlanketOrderID=" + lBlanketOrderID.ToString() + " AND BlanketOrderProductID=" + lBlanketOrderProductID.ToString() + " AND SalesOrderPosIDOrder=" + pos.oMember.get_lProp("OrderPosID").ToString());

                            // Otherwise an unlinked row of the same product with exactly the
                            // line's delivery date is reused.
                            if (lProductPosID == 0 && cQuantity != 0)
                                lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketOrderProductPos",
                                    "BlanketOrderID=" + lBlanketOrderID.ToString() + " AND BlanketOrderProductID=" + lBlanketOrderProductID.ToString() +
                                    " AND SalesOrderPosIDOrder IS NULL  AND DeliveryDate=" + DataTools.gsDate2Sql(pos.oMember.get_dtProp("DeliveryDate")));

                            // A new row is inserted only when neither lookup finds one and the
                            // quantity is not zero; it is linked to this line and its MainPosID
                            // from the start.
                            if (lProductPosID == 0 && cQuantity != 0)
                            {
                                //new Pos
                                lProductPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrderProductPos");
                                string sSql = "INSERT INTO tdBlanketOrderProductPos(ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate,MainPosID, SalesOrderPosIDOrder)" +
                                                                            "VALUES(" + lProductPosID.ToString() +
                                                                            "," + lBlanketOrderProductID.ToString() +
                                                                            "," + lBlanketOrderID.ToString() +
                                                                            "," + DataTypeFunctions.Str(pos.oMember.get_cProp("BaseQuantity")) +
                                                                            ", " + DataTools.gsDate2Sql(pos.oMember.get_dtProp("DeliveryDate")) +
                                                                            ", " + pos.oMember.get_lProp("MainPosID").ToString() +
                                                                            ", " + pos.oMember.get_lProp("OrderPosID").ToString() + ")";

                                DataMethods2.glDBExecute(oClientInfo, sSql);
                            }
                            else
                            {
                                //update
                                string sClause = "Quantity=" + DataTypeFunctions.Str(cQuantity) +
                                                            ", SalesOrderPosIDOrder=" + pos.oMember.get_lProp("OrderPosID").ToString();
                               
                                // The row takes the current quantity and the link to this line,
                                // whether it was found by link or by delivery date.
                                DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", sClause, "ProductPosID=" + lProductPosID.ToString());

                                OrderFunctions.gbDeleteDispo(oClientInfo, lProductPosID);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Links each live delivery line that is not linked yet to the first planning row with the same MainPosID whose
        /// delivery link is empty or points to an order position that no longer exists.
        /// </summary>
        private void mSaveDelivery(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            foreach (SalesOrderPos pos in oOrder.Positions)
            {
                // Lines already named by some row's SalesOrderPosIDDelivery are skipped, so saving
                // the delivery again does not link a second row.
                if (pos.oMember.get_lProp("PosType") == 1 && !pos.oMember.get_bProp("PosDeleted") &&
                    !DataMethods.gbDBExists(oClientInfo, "ProductPosID", "tdBlanketOrderProductPos",
                        "SalesOrderPosIDDelivery=" + pos.oMember.get_lProp("OrderPosID").ToString()))
                {
                    // The LEFT JOIN leaves sop.OrderPosID null both when SalesOrderPosIDDelivery
                    // is null and when it names a position missing from tdSalesOrderPos, so both
                    // kinds of row are free to take this line.
                    int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "bp.ProductPosID", "tdBlanketOrderProductPos bp "+
                                                                  " LEFT JOIN tdSalesOrderPos sop ON bp.SalesOrderPosIDDelivery = sop.OrderPosID", "bp.MainPosID=" + pos.oMember.get_lProp("MainPosID").ToString() + " AND sop.OrderPosID IS NULL");
                    // 0 means no free row with this MainPosID, and the line stays unlinked.
                    if (lProductPosID != 0)
                    {
                        string sClause = "SalesOrderPosIDDelivery=" + pos.oMember.get_lProp("OrderPosID").ToString();
                        DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", sClause, "ProductPosID=" + lProductPosID.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Passes a quantity change on a linked order line on to the unlinked planning rows of the
        /// same blanket product. Example: the linked row holds 10 and the line now has 14, so cDiff
        /// is 4 and 4 is taken off the planning rows before the row is set to 14; if the line drops
        /// to 6, cDiff is -4 and 4 is given back.
        /// </summary>
        private void mHandleRefPosPlanning(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            if (!(oPos.oMember.get_lProp("PosType") == 1)) return;
            // Only lines linked through SalesOrderPosIDOrder take part; 0 means no link and
            // nothing changes.
            int lProductPosID = DataMethods.glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketOrderProductPos", "SalesOrderPosIDOrder=" + oPos.oMember.get_lProp("OrderPosID").ToString());
            if (lProductPosID == 0) return;

            decimal cQuantity = oPos.oMember.get_cProp("BaseQuantity");
            decimal cProductQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdBlanketOrderProductPos", "ProductPosID=" + lProductPosID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
            decimal cDiff = cQuantity - cProductQuantity;
            // The product id is read from the linked row so that the planning rows of the same
            // blanket product can be found.
            int lBlanketOrderProductID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketOrderProductPos", "ProductPosID=" + lProductPosID.ToString(), 0, wfEnumDataSources.wfDataSourceData);

            //subtract/add diff
            mSubPlanningQuantity(oClientInfo, lBlanketOrderProductID, cDiff, oPos.oMember.get_dtProp("DeliveryDate"));
            //set new qnty
            DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "Quantity=" + cQuantity.gs2Sql(), "ProductPosID=" + lProductPosID.ToString());
        }

        /// <summary>
        /// Spreads cQuantityDiff over the planning rows of one blanket product, meaning rows with
        /// neither MainPosID nor SalesOrderPosIDOrder. A positive difference is subtracted from
        /// rows in delivery-date order, and any shortfall carries on to the next row; a negative
        /// one is added back to a single row. Each changed row gets its new quantity written and
        /// gbUpdateDispo called.
        /// </summary>
        private void mSubPlanningQuantity(ClientInfo oClientInfo, int lBlanketOrderProductID, decimal cQuantityDiff, DateTime dtDeliveryDate)
        {
            const string TABLE = "tdBlanketOrderProductPos";
            string sFilter;

            sFilter = "MainPosID IS NULL AND SalesOrderPosIDOrder IS NULL" +
                            " AND BlanketOrderProductID=" + lBlanketOrderProductID.ToString();

            Recordset rs;
            // For a reduction the quantity goes back to the latest planning row on or before
            // dtDeliveryDate; when there is none, the earliest row of all is used.
            if (cQuantityDiff < 0)
            {
                //alle planungen vom einkaufs datum und dann rückwärts 
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", TABLE,
                   sFilter.gsClauseAnd("DeliveryDate<=" + dtDeliveryDate.gs2Sql()), "", "DeliveryDate DESC");

                // keine gefunden alle durchgehen
                if (rs.EOF)
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", TABLE, sFilter, "", "DeliveryDate");
            }
            else
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductPosID,Quantity", TABLE, sFilter, "", "DeliveryDate");

            while (!rs.EOF)
            {
                decimal cQnty;
                // Subtracting a negative difference adds it, e.g. a row of 5 with cQuantityDiff -4
                // becomes 9, and the difference is then used up.
                if (cQuantityDiff < 0)
                {
                    // addieren
                    cQnty = rs["Quantity"].cValue - cQuantityDiff;
                    cQuantityDiff = 0;
                }
                else
                {
                    // aktuelle planung subtrahieren
                    cQnty = rs["Quantity"].cValue - cQuantityDiff;
                    // wenn sich wert im minus ändert dann mit nächster position machen
                    if (cQnty < 0)
                    {
                        // Example: cQuantityDiff 4 over rows of 3 and 5: the first row becomes 0
                        // with 1 carried over, the second becomes 4, and the loop ends.
                        cQuantityDiff = -cQnty;
                        cQnty = 0;
                    }
                    else
                    {
                        cQuantityDiff = 0;
                    }
                }
                DataMethods2.glDBUpdate(oClientInfo, TABLE,
                     "Quantity=" + cQnty.gs2Sql(),
                                     "ProductPosID=" + rs["ProductPosID"].lValue.ToString());
                OrderFunctions.gbUpdateDispo(oClientInfo, rs["ProductPosID"].lValue);

                // A difference of 0 still passes once through the subtraction branch and rewrites
                // the first row unchanged. If the rows run out before the difference is used up,
                // the loop ends with the rest unapplied.
                if (cQuantityDiff == 0) return;

                rs.MoveNext();
            }
        }
        #endregion
    }
    #endregion
}
