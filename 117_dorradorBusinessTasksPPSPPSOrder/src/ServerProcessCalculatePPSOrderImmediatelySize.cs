using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Stock.StockMain;


namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
    /// <summary>
    /// Serverprozess "Kann sofort produziert werden"
    /// </summary>
    public class ServerProcessCalculatePPSOrderImmediatelySize : IServerProcess
    {
        /// <summary>
        /// Einen Stapelvorgang schliessen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <returns>Erfolg</returns>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Einen Serverprozess schliessen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="bCancel">Abbruch?</param>
        /// <returns>Erfolg</returns>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        /// <summary>
        /// Holt die Elemente der Warteschlange
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="sItemList">Row der Elemente (Semikolon-getrennte DB-Feld-Werte für Primary Key)</param>
        /// <returns>Erfolg</returns>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            sItemList = ClientValues.gsGetClientValueList(oClientInfo, "OrderEditOrderList");
            return true;
        }

        /// <summary>
        /// Einen Stapelvorgang eröffnen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <returns>Erfolg</returns>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Einen Serverprozess öffnen
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">Eventuelle Parameter für den Fertigungsauftrag</param>
        /// <returns>Erfolg</returns>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        /// <summary>
        /// Elemente prozessieren
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="sParams">die in bOpenServerProcess() gegebenen Parameter</param>
        /// <param name="oParams">die in bOpenBatch() gegebenen Parameter (DynamicObject)</param>
        /// <param name="sItemID">Die im Element "Item" enthaltene zu prozessierende Table-Item</param>
        /// <returns>Erfolg</returns>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // The item ID is the production order ID taken from the client value list
            // "OrderEditOrderList".
            int lPPSOrderID;
            decimal cQty;
            PPSOrder oPPSOrder = new PPSOrder();

            lPPSOrderID = sItemID.glCInt();

            if (!oPPSOrder.bLoad(oClientInfo, lPPSOrderID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ein Produktionsauftrag konnte nicht geladen werden."));
                return false;
            }

            // The result is the smallest quantity allowed by any component, sub-order or nested
            // position. If no position limits it, it stays at decimal.MaxValue and is then capped
            // by the open quantity below.
            cQty = mcGetPossibleProductionQuantity(oClientInfo, oPPSOrder, oPPSOrder.oPositions);

            // The open quantity is State1 minus State3. Example: State1 = 100 and State3 = 30 cap
            // the result at 70.
            decimal cQtyAvail = oPPSOrder.oStates.get_lProp("State1", 0) - oPPSOrder.oStates.get_lProp("State3", 0);

            if (cQty > cQtyAvail)
            {
                cQty = cQtyAvail;
            }

            // Rounding to the order's OrderDecimals happens after capping, so the stored value
            // matches the order's unit precision.
            cQty = DataTypeFunctions.gcRound(cQty, oPPSOrder.oMember.get_lProp("OrderDecimals", 0));

            // The calculation time is stored together with the quantity, so readers can tell how
            // current MaxImmediatelySize is.
            DataMethods2.glDBUpdate(oClientInfo, "tdPPSOrders", "MaxImmediatelySize=" + cQty.gs2Sql() + ",MaxImmediatelySizeCalcTime=" + DateTime.Now.gs2Sql(true), "PPSOrderID=" + lPPSOrderID.ToString());

            return true;
        }

        /// <summary>
        /// This recurses through sub-orders and nested positions and returns how many units of the
        /// parent can be built from stock. It starts at decimal.MaxValue, so a list with no
        /// limiting position returns decimal.MaxValue.
        /// </summary>
        private decimal mcGetPossibleProductionQuantity(ClientInfo oClientInfo, PPSOrder oPPSOrder, PPSOrderPositions oPPSOrderPositions)
        {
            int lStockWarehouseID, lProductID;
            decimal cStock, cQtyPoss, cOrderQty = decimal.MaxValue;

            foreach (PPSOrderPos oPPSOrderPos in oPPSOrderPositions)
            {
                // Only sub-orders flagged KeepTogether or KeepTogetherState2 are resolved
                // recursively. Other sub-order lines fall through to the stock branch below.
                if (oPPSOrderPos.lComponentPosTypeID == PPSEnums.wfEnumPPSOrderPosTypes.lCBTSubordinateProductionOrder && oPPSOrderPos.oMember.get_lProp("PPSSubOrderID", 0) > 0 && (oPPSOrderPos.oMember.get_bProp("KeepTogether", false) || oPPSOrderPos.oMember.get_bProp("KeepTogetherState2", false)))
                {
                    // Eine Fertigungsauftragszeile 

                    PPSOrder oSubPPSOrder = new PPSOrder();

                    if (!oSubPPSOrder.bLoad(oClientInfo, oPPSOrderPos.oMember.get_lProp("PPSSubOrderID", 0)))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ein Unterproduktionsauftrag konnte nicht geladen werden."));
                        // A sub-order that fails to load makes the whole branch return 0, so the
                        // parent is treated as not buildable.
                        return 0;
                    }

                    cQtyPoss = mcGetPossibleProductionQuantity(oClientInfo, oSubPPSOrder, oSubPPSOrder.oPositions);

                    // The sub-order's buildable quantity is divided by the component quantity per
                    // parent unit. Example: 50 buildable at 2 per unit allows 25. A
                    // ComponentQuantity of 0 sets no limit here.
                    if (oPPSOrderPos.oMember.get_cProp("ComponentQuantity", 0m) != 0m && cOrderQty > cQtyPoss / oPPSOrderPos.oMember.get_cProp("ComponentQuantity", 0m))
                        cOrderQty = cQtyPoss / oPPSOrderPos.oMember.get_cProp("ComponentQuantity", 0m);

                    // The limit can never exceed the sub-order's own OrderQuantity.
                    if (cOrderQty > oSubPPSOrder.oMember.get_cProp("OrderQuantity", 0m))
                        cOrderQty = oSubPPSOrder.oMember.get_cProp("OrderQuantity", 0m);
                }
                else if (oPPSOrderPos.lComponentPosTypeID != PPSEnums.wfEnumPPSOrderPosTypes.lCBTQuote && oPPSOrderPos.lComponentPosTypeID != PPSEnums.wfEnumPPSOrderPosTypes.lCBTFreeTextPos)
                {
                    lProductID = oPPSOrderPos.oMember.get_lProp("ReferenceKeyID", 0);
                    // For stock positions, ReferenceKeyVariantID is used as the warehouse ID for
                    // the stock lookup.
                    lStockWarehouseID = oPPSOrderPos.oMember.get_lProp("ReferenceKeyVariantID", 0);

                    QueryParams oParams = new QueryParams();

                    oParams.AddParam("ProductID", lProductID);

                    // Only products whose product type is flagged IsStock are checked against
                    // stock. Other products do not limit the quantity. The query reads uncommitted
                    // data.
                    if (DataMethods.gbGetDBValuePQ(oClientInfo, "pt.IsStock", "tdProducts p INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID", "p.ProductID=@ProductID", oParams, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        // Lager
                        cStock = StockProductInfo.gcGetProductStock(oClientInfo, lProductID, lStockWarehouseID, oPPSOrderPos.oMember.get_sProp("PosUnit", ""));

                        // Example: 30 in stock at 4 per unit allows 7.5. Rounding happens later in
                        // bProcessItem.
                        if (oPPSOrderPos.oMember.get_cProp("ComponentQuantity", 0m) != 0m)
                        {
                            cQtyPoss = cStock / oPPSOrderPos.oMember.get_cProp("ComponentQuantity", 0m);

                            if (cQtyPoss < cOrderQty)
                                cOrderQty = cQtyPoss;
                        }
                    }
                }

                // Sub-Positionen

                if (oPPSOrderPos.oPositions.lCount() > 0)
                {
                    // Nested positions are evaluated against the same order and can only lower the
                    // limit further.
                    cQtyPoss = mcGetPossibleProductionQuantity(oClientInfo, oPPSOrder, oPPSOrderPos.oPositions);

                    if (cQtyPoss < cOrderQty)
                    {
                        cOrderQty = cQtyPoss;
                    }
                }
            }

            return cOrderQty;
        }
    }
}
