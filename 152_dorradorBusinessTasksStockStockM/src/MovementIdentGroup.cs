/*
 * Ties the serial-number (ident) groups of a product variant to one stock warehouse of a movement.
 * bInit, bLoad and bInitFromJournal fill the warehouse's oStockInfoIdentGroups, taking groups from
 * the variant's collection, the tdStockSerialNumbers table or a journal warehouse entry.
 * bSetIdentGroups then marks which groups go into or out of the warehouse. bSave writes each
 * marked group through StockIdentGroup and turns the added and removed flags into the warehouse's
 * cQuantityToAdd and cQuantityToRemove. The group objects handed out here are mostly the ones held
 * in the variant's collection, so flags and warehouse IDs set here are seen wherever that group is
 * held.
 */
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class MovementIdentGroup
    {
        #region Private Members

        /// <summary>
        /// Created lazily by the moStockIdentGroup property; read it through that property.
        /// </summary>
        private StockIdentGroup moStockIdentGroupInt;

        #endregion //Private Members

        #region Public Methods

        /// <summary>
        /// Walks the current variant's groups and marks them for this warehouse, returning false
        /// only when adding a group to the warehouse collection fails. The first branch covers
        /// plain additions and the receiving side of a transfer; the second covers removals and the
        /// sending side. In both branches a group that is both new and old, with neither kind
        /// excluded by bTakeNoNew or bTakeNoOld, is left untouched.
        /// </summary>
        public bool bSetIdentGroups(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            // lQuantity works as a countdown of groups still to place. Each new group placed here
            // takes one off, and each old group taken out of this warehouse adds one back.
            // Example: with quantity 2 and three new groups, the first two are marked, lQuantity
            // reaches 0, and the third is skipped unless bChangeMovement is set.
            int lQuantity = DataTypeFunctions.glCInt(oStockInfoWarehouse.cQuantityToAdd);
            foreach (StockInfoIdentGroup oStockInfoIdentGroup in oStockInfo.oCurrentVariant.oStockInfoIdentGroups)
            {
                //Shipping (abbuchen von einem Lager, oder einlagern)
                if (oStockInfo.lCurrentAction == StockInfo.wfEnumCurrentAction.wfCurrentActionAdd || oStockInfo.bTransferWarehouse && oStockInfo.bInTransferWarehouse)
                {
                    if (lQuantity != 0 || oStockInfo.bChangeMovement)
                    {
                        StockInfoIdentGroup oTemp = oStockInfoIdentGroup;
                        // A group counts as new only when bTakeNoNew does not exclude new groups,
                        // and as old only when bTakeNoOld does not exclude old ones.
                        if (oTemp.bNew && !oStockInfo.bTakeNoNew)
                        {
                            if (oTemp.bOld && !oStockInfo.bTakeNoOld)
                            {
                            }
                            else
                            {
                                //Einlagerung, auch aus der Umlagerung
                                if (!(oStockInfo.bTransferWarehouse || oTemp.lStockWarehouseIDAdd != 0 && !oStockInfo.bTakeNoOld) || oTemp.lStockWarehouseIDStock != oStockInfoWarehouse.lStockWarehouseID && oStockInfo.bTransferWarehouse && oStockInfo.bInTransferWarehouse && oTemp.bRemoved && oTemp.lStockWarehouseIDAdd == 0)
                                {
                                    // Reached for any non-transfer addition, unless the group
                                    // already has an add warehouse while old groups are allowed.
                                    // It is also reached on the receiving side of a transfer for a
                                    // removed group that sits in another warehouse and has no add
                                    // warehouse yet. The group is then booked into this warehouse
                                    // as an addition without a change of warehouse.
                                    oTemp.lStockWarehouseIDAdd = oStockInfoWarehouse.lStockWarehouseID;

                                    oTemp.bToAdd = true;
                                    oTemp.bChangeStockWarehouse = false;

                                    //77046
                                    if (!oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
                                    {
                                        return false;
                                    }
                                    lQuantity--;
                                }
                            }
                        }
                        else if (oTemp.bOld && !oStockInfo.bTakeNoOld)
                        {
                            // An old group is only taken out when it currently sits in this
                            // warehouse; on the receiving side of a transfer its add warehouse is
                            // also set to this one. bChangeStockWarehouse marks it as moving
                            // between warehouses, which bSave counts against the opposite
                            // quantity.
                            if (oStockInfoIdentGroup.lStockWarehouseIDStock == oStockInfoWarehouse.lStockWarehouseID)
                            {
                                if (oStockInfo.bTransferWarehouse && oStockInfo.bInTransferWarehouse) oTemp.lStockWarehouseIDAdd = oStockInfoWarehouse.lStockWarehouseID;

                                oTemp.bToRemove = true;
                                oTemp.bChangeStockWarehouse = true;

                                //77046
                                if (!oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
                                {
                                    return false;
                                }
                                // Taking an old group out frees one slot, so one more new group
                                // can be placed later in the same pass.
                                lQuantity++;
                            }
                        }
                        else
                        {
                        }
                    }
                    //Warehouseaction (umlagern, oder auslagern)
                }
                else if (!(oStockInfoIdentGroup.lStockWarehouseIDStock != oStockInfoWarehouse.lStockWarehouseID || oStockInfoWarehouse.lStockWarehouseID == 0) || oStockInfoIdentGroup.lStockWarehouseIDRemoveLoad == oStockInfoWarehouse.lStockWarehouseID && oStockInfoIdentGroup.lStockWarehouseIDRemove == 0)
                {
                    // Entered when the group sits in this non-zero warehouse, or when it was
                    // loaded as removed from this warehouse and has no remove warehouse yet.
                    // Unlike the add branch, nothing is added to the warehouse collection here and
                    // lQuantity is not touched.
                    StockInfoIdentGroup oTemp = oStockInfoIdentGroup;
                    if (oTemp.bNew && !oStockInfo.bTakeNoNew)
                    {
                        if (oTemp.bOld && !oStockInfo.bTakeNoOld)
                        {
                        }
                        else
                        {
                            // A new-only group leaving this warehouse becomes a plain removal from
                            // it.
                            oTemp.lStockWarehouseIDRemove = oStockInfoWarehouse.lStockWarehouseID;
                            oTemp.bToRemove = true;
                            oTemp.bChangeStockWarehouse = false;
                        }
                    }
                    else if (!oStockInfo.bTransferWarehouse && oTemp.bOld && !oStockInfo.bTakeNoOld || oTemp.lStockWarehouseIDRemoveLoad == oStockInfoWarehouse.lStockWarehouseID && oStockInfo.bTransferWarehouse && !oStockInfo.bInTransferWarehouse)
                    {
                        // An old group outside a transfer is marked to add with a change of
                        // warehouse, with this warehouse as its remove warehouse. The same happens
                        // on the sending side of a transfer for a group loaded as removed from
                        // this warehouse.
                        oTemp.bToAdd = true;
                        oTemp.bChangeStockWarehouse = true;
                        oTemp.lStockWarehouseIDRemove = oStockInfoWarehouse.lStockWarehouseID;
                    }
                    else
                    {
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Persists the warehouse's groups and recomputes its quantities, returning false as soon
        /// as one group fails to save. Only groups whose add (or remove) warehouse is this one or
        /// still 0 are written, so a group bound to another warehouse is left to that warehouse's
        /// call.
        /// </summary>
        public bool bSave(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            foreach (StockInfoIdentGroup oStockInfoIdentGroup in oStockInfoWarehouse.oStockInfoIdentGroups)
            {
                if (oStockInfo.lCurrentAction == StockInfo.wfEnumCurrentAction.wfCurrentActionAdd || oStockInfo.bTransferWarehouse && oStockInfo.bInTransferWarehouse)
                {
                    if (oStockInfoIdentGroup.lStockWarehouseIDAdd == oStockInfoWarehouse.lStockWarehouseID || oStockInfoIdentGroup.lStockWarehouseIDAdd == 0)
                    {
                        // On the receiving side of a transfer, the add warehouse chosen in
                        // bSetIdentGroups is kept; otherwise it is set to this warehouse.
                        if (!oStockInfo.bTransferWarehouse || !oStockInfo.bInTransferWarehouse) oStockInfoIdentGroup.lStockWarehouseIDAdd = oStockInfoWarehouse.lStockWarehouseID;

                        if (!moStockIdentGroup.bSave(oStockInfo, oStockInfoIdentGroup))
                        { return false; }
                    }
                }
                else
                {
                    if (oStockInfoIdentGroup.lStockWarehouseIDRemove == oStockInfoWarehouse.lStockWarehouseID || oStockInfoIdentGroup.lStockWarehouseIDRemove == 0)  //review13252
                    {
                        // An unset remove warehouse is filled with this warehouse before the group
                        // is saved.
                        oStockInfoIdentGroup.lStockWarehouseIDRemove = oStockInfoWarehouse.lStockWarehouseID; //review13252

                        if (!moStockIdentGroup.bSave(oStockInfo, oStockInfoIdentGroup))
                        { return false; }
                    }
                }
            }
            // Quantities are only recomputed when the variant has ident groups; otherwise the
            // warehouse keeps the quantities it already had.
            if (oStockInfo.oCurrentVariant.oStockInfoIdentGroups.lCount != 0)
            {
                
                int lAdd = 0;
                int lRemove = 0;
                foreach (StockInfoIdentGroup oStockIdentGroup in oStockInfoWarehouse.oStockInfoIdentGroups)
                {
                    // For an add action, bAdded sets bAddDone and bRemoved sets bRemoveDone; for
                    // other actions the two done flags are swapped. A group moving between
                    // warehouses lowers the opposite count instead of raising its own. Example
                    // (add action): two plain added groups plus one removed group with a change of
                    // warehouse give lAdd = 2 - 1 = 1 and lRemove = 0. The done flags stop a group
                    // being counted twice, and MovementJourIdents.bSave reads and clears them
                    // later.
                    if (oStockInfo.lCurrentAction == StockInfo.wfEnumCurrentAction.wfCurrentActionAdd)
                    {
                        if (oStockIdentGroup.bAdded && !oStockIdentGroup.bAddDone)
                        {
                            if (oStockIdentGroup.bChangeStockWarehouse) lRemove--;
                            else lAdd++;
                            oStockIdentGroup.bAddDone = true;
                        }
                        if (oStockIdentGroup.bRemoved && !oStockIdentGroup.bRemoveDone)
                        {
                            if (oStockIdentGroup.bChangeStockWarehouse) lAdd--;
                            else lRemove++;
                            oStockIdentGroup.bRemoveDone = true;
                        }
                    }
                    else
                    {
                        if (oStockIdentGroup.bAdded && !oStockIdentGroup.bRemoveDone)
                        {
                            if (oStockIdentGroup.bChangeStockWarehouse) lRemove--;
                            else lAdd++;
                            oStockIdentGroup.bRemoveDone = true;
                        }
                        if (oStockIdentGroup.bRemoved && !oStockIdentGroup.bAddDone)
                        {
                            if (oStockIdentGroup.bChangeStockWarehouse) lAdd--;
                            else lRemove++;
                            oStockIdentGroup.bAddDone = true;
                        }
                    }
                }
                // The counted values replace the warehouse's previous quantities rather than
                // adding to them.
                oStockInfoWarehouse.cQuantityToAdd = lAdd;
                oStockInfoWarehouse.cQuantityToRemove = lRemove;
            }

            return true;
        }

        /// <summary>
        /// Collects every group of the warehouse's variant that was loaded as added to or removed
        /// from this warehouse. It also collects groups whose stored warehouse, looked up when
        /// still unknown, is this one. Groups already known to sit elsewhere are skipped. Always
        /// returns true, and a failed bAdd is not reported.
        /// </summary>
        public bool bInit(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            foreach (StockInfoIdentGroup oStockInfoIdentGroup in oStockInfo.oStockInfoVariants.oItem(oStockInfoWarehouse.lVariantID).oStockInfoIdentGroups)
            {
                if (oStockInfoIdentGroup.lStockWarehouseIDAddLoad == oStockInfoWarehouse.lStockWarehouseID || oStockInfoIdentGroup.lStockWarehouseIDRemoveLoad == oStockInfoWarehouse.lStockWarehouseID)
                    oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup);
                else if (oStockInfoIdentGroup.lStockWarehouseIDStock == 0)
                {
                    // The stock warehouse is read from tdStockSerialNumbers by product and group
                    // number, defaulting to 0 when no row exists. The value stays on the group, so
                    // later calls skip the query.
                    oStockInfoIdentGroup.lStockWarehouseIDStock = DataMethods.glGetDBValue(oStockInfo.oClientInfo,
                    "tdStockSerialNumbers.StockWarehouseID",
                    "tdStockSerialNumbers    inner join tdStockWarehouses        inner join tdStockMain        on tdStockMain.StockMainID = tdStockWarehouses.StockMainID   on tdStockWarehouses.StockWarehouseID = tdStockSerialNumbers.StockWarehouseID",
                    "ProductID=" + oStockInfo.lCurrentProductID.ToString() + " and identgroup=" + oStockInfoIdentGroup.lIdentGroup.ToString(),
                    0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                
                    if (oStockInfoIdentGroup.lStockWarehouseIDStock == oStockInfoWarehouse.lStockWarehouseID) oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup);
                }
            }

            return true;
        }

        public bool bLoad(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            try
            {
                // Reads every serial-number row stored in this stock warehouse and attaches the
                // matching variant groups, with lStockWarehouseIDStock taken from the row. Any
                // exception ends the load with a syntax error entry and false.
                Recordset rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo,
                "*","tdStockSerialNumbers", "StockWarehouseID=" + oStockInfoWarehouse.lStockWarehouseID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData); 

                while (!rs.EOF)
                {
                    //Kombi: wo sind wir, ist es aktuell, haben wir diese DG noch nicht (wo(2Mal: LWID) -> nr)
                    StockInfoIdentGroup oStockInfoIdentGroup = moGetNewStockInfoIdentGroup(oStockInfo, oStockInfoWarehouse, rs);
                    // Groups numbered 0 are not attached to the warehouse.
                    if (oStockInfoIdentGroup.lIdentGroup != 0)
                        oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup);
                    rs.MoveNext();
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd((int)StockErrors.StockSyntaxError,
                "Syntax Error", "MovementIdentGroup.bLoad",
                PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

        }

        /// <summary>
        /// Gives the warehouse the journal warehouse's instances of its groups. A group with the
        /// same number is removed first, then the journal instance is added in its place; the first
        /// failed add returns false.
        /// </summary>
        public bool bInitFromJournal(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            foreach (StockInfoIdentGroup otest in oStockInfoJourWhouse.oStockInfoIdentGroups)
            {
                //Kombi: wo sind wir, ist es aktuell, haben wir diese DG noch nicht (wo(2Mal: LWID) -> nr)
                StockInfoIdentGroup oStockInfoIdentGroup = oStockInfoWarehouse.oStockInfoIdentGroups.oItem(otest.lIdentGroup);
                oStockInfoWarehouse.oStockInfoIdentGroups.bRemove(otest.lIdentGroup);
                if (!oStockInfoWarehouse.oStockInfoIdentGroups.bAdd(otest))
                {
                    return false;
                }
            }
            return true;
        }

        #endregion //Public Methods

        #region Private Functions
        /// <summary>
        /// Returns the variant's own group object for the row's IdentGroup, so the stock warehouse
        /// written onto it is visible through the variant collection as well. On any exception it
        /// logs a syntax error and returns null.
        /// </summary>
        private StockInfoIdentGroup moGetNewStockInfoIdentGroup(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse, Recordset rs)
        {
            try
            {
                StockInfoIdentGroup oStockInfoIdentGroup = oStockInfo.oStockInfoVariants.oItem(oStockInfoWarehouse.lVariantID).oStockInfoIdentGroups.oItem(rs.get_Fields("IdentGroup").lValue);
                StockInfoIdentGroup oTemp = oStockInfoIdentGroup;
                oTemp.lStockWarehouseIDStock = rs.get_Fields("StockWarehouseID").lValue;
                return oStockInfoIdentGroup;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd((int)StockErrors.StockSyntaxError,
                "Syntax Error", "MovementIdentGroup.moGetNewStockInfoIdentGroup",
                PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return null;

            }
        }

        #endregion //Private Functions

        #region Private Properties
        /// <summary>
        /// Creates the StockIdentGroup helper on first use and reuses it afterwards.
        /// </summary>
        private StockIdentGroup moStockIdentGroup
        {
            get
            {
                if (moStockIdentGroupInt == null) moStockIdentGroupInt = new StockIdentGroup();
                return moStockIdentGroupInt;
            }
        }
        #endregion //Private Properties
    }
}
