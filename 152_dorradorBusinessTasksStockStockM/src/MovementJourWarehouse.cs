/*
 * Handles the warehouse lines of a stock journal entry. bInit loads the tdStockJournalWarehouse
 * rows of one journal main, with the Blocked flag of the warehouse type and their ident groups.
 * bSynchron folds the current warehouse quantities of a movement entry into those lines, creating
 * lines where none match. bSave values each line, writes it through StockJourWarehouse, and then
 * journals its ident groups. Loaded quantities are kept in the Load fields and pending quantities
 * in cQuantityToAdd and cQuantityToRemove, so the two never mix.
 */
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class MovementJourWarehouse
    {
        #region Private Members

        private StockJourWarehouse moStockJourWarehouseInt;
        private MovementJourIdents moMovementJourIdentsInt;

        #endregion

        #region Public Methods

        /// <summary>
        /// Stops with false when a row cannot be built, added or have its idents loaded. An
        /// exception logs an SQL error including the where clause.
        /// </summary>
        public bool bInit(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain)
        {
            StockInfoJourWhouse oStockInfoJourWarehouse;
            string sWhere = "";
            try
            {
                sWhere = "JournalMainID=" + oStockInfoJourMain.lJournalMainID.ToString();

                // The joins only contribute the Blocked column, taken from the warehouse's type.
                Recordset rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, 
                "tdStockJournalWarehouse.*,Blocked", 
                "tdStockJournalWarehouse inner join tdWarehouses on tdStockJournalWarehouse.Warehouseid = tdWarehouses.WarehouseID inner join tdwarehousetypes on tdWarehouses.warehousetype = tdwarehousetypes.warehousetypeid",
                sWhere, "", "",
                   PublicEnums.wfEnumDataSources.wfDataSourceData);
                
                while (!rs.EOF)
                {
                    oStockInfoJourWarehouse = moGetNewStockInfoJourWarehouse(rs);
                    if (oStockInfoJourWarehouse == null)
                    {
                        return false;
                    }
                    if (!oStockInfoJourMain.oStockInfoJourWhouses.bAdd(oStockInfoJourWarehouse))
                    {
                        return false;
                    }
                    if (!moMovementJourIdents.bInit(oStockInfo, oStockInfoJourWarehouse))
                    {
                        return false;
                    }
                    rs.MoveNext();
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd((int)StockErrors.StockSyntaxError, "SQL Error" + sWhere,
                   "MovementJourWarehouse.bInit", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
        //Save
        public bool bSave(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain)
        {
            // Each line gets the current valuation price for its product, variant and division
            // before it is written, replacing any value loaded in bInit.
            foreach (StockInfoJourWhouse oStockInfoJourWarehouse in oStockInfoJourMain.oStockInfoJourWhouses)
            {
                //Stammdaten
                oStockInfoJourWarehouse.cInternalProductValue = StockValuation.Valuation.gcGetProductValuationPrice(oStockInfo.oClientInfo, oStockInfoJourMain.lProductID, oStockInfoJourWarehouse.lVariantID, oStockInfoJourMain.lDivisionNr);

                // Lines always take the main entry's current ID, which is why
                // MovementJourMain.bSave writes the main entry first.
                oStockInfoJourWarehouse.lJournalMainID = oStockInfoJourMain.lJournalMainID;
                // Existing lines are updated. New lines are inserted only when they carry a
                // non-zero quantity to add or remove. Ident groups are saved in either case.
                if (oStockInfoJourWarehouse.lJournalWarehouseID != 0)
                {
                    if (!moStockJourWarehouse.bUpdate(oStockInfo, oStockInfoJourWarehouse))
                    {
                        return false;
                    }
                }
                else if (oStockInfoJourWarehouse.cQuantityToAdd != ClientConstants.glZERODECIMAL || oStockInfoJourWarehouse.cQuantityToRemove != ClientConstants.glZERODECIMAL)
                {
                    if (!moStockJourWarehouse.bSave(oStockInfo, oStockInfoJourWarehouse))
                    {
                        return false;
                    }
                }
                //save identgroups
                if (!moMovementJourIdents.bSave(oStockInfo, oStockInfoJourWarehouse))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Runs two passes over the movement entry's warehouses. The first zeroes the pending
        /// quantities of every journal line with the same variant and warehouse, so repeated calls
        /// do not add the quantities twice. The second adds each warehouse's quantities to the
        /// matching lines. Example: two entries for one variant and warehouse without ident groups,
        /// adding 3 and 2, leave cQuantityToAdd at 5.
        /// </summary>
        public bool bSynchron(StockInfo oStockInfo, StockInfoMain oStockInfoMain, StockInfoJourMain oStockInfoJourMain)
        {
            //Löschen der alten Daten des Lagerplatzes
            // Nur die bits für diese Lagerplatz verändern , addieren
            foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses)
            {
                foreach (StockInfoJourWhouse oStockInfoJourWarehouse in oStockInfoJourMain.oStockInfoJourWhouses)
                {
                    if (oStockInfoWarehouse.lVariantID == oStockInfoJourWarehouse.lVariantID && oStockInfoWarehouse.lWarehouseID == oStockInfoJourWarehouse.lWarehouseID)
                    {
                        oStockInfoJourWarehouse.cQuantityToAdd = 0;
                        oStockInfoJourWarehouse.cQuantityToRemove = 0;
                    }
                }
            }

            foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses)
            {
                bool bFound = false;
                foreach (StockInfoJourWhouse oStockInfoJourWarehouse in oStockInfoJourMain.oStockInfoJourWhouses)
                {
                    // When the warehouse has ident groups, the stock warehouse must match too. A
                    // line that matches on variant and warehouse only is zeroed in the first pass
                    // and stays at zero here.
                    if (oStockInfoWarehouse.lVariantID == oStockInfoJourWarehouse.lVariantID && oStockInfoWarehouse.lWarehouseID == oStockInfoJourWarehouse.lWarehouseID && (oStockInfoWarehouse.oStockInfoIdentGroups.lCount == 0 || oStockInfoWarehouse.lStockWarehouseID == oStockInfoJourWarehouse.lStockWarehouseID))
                    {
                        oStockInfoJourWarehouse.cQuantityToAdd += oStockInfoWarehouse.cQuantityAdded;
                        oStockInfoJourWarehouse.cQuantityToRemove += oStockInfoWarehouse.cQuantityRemoved;

                        // The warehouse unit replaces the line's unit only for lines loaded with
                        // an added quantity.
                        if (oStockInfoJourWarehouse.cQuantityAddedLoad != ClientConstants.glZERODECIMAL)
                            oStockInfoJourWarehouse.sUnit = oStockInfoWarehouse.sWarehouseUnit;
                        if (!moMovementJourIdents.bSynchron(oStockInfo, oStockInfoWarehouse, oStockInfoJourWarehouse))
                        {
                            return false;
                        }
                        bFound = true;
                    }
                }
                // With no matching line, a new one is created only if the warehouse added or
                // removed something; zero quantities leave the journal unchanged.
                if (!bFound)
                {
                    if (oStockInfoWarehouse.cQuantityAdded != ClientConstants.glZERODECIMAL || oStockInfoWarehouse.cQuantityRemoved != ClientConstants.glZERODECIMAL)
                    {
                        StockInfoJourWhouse oStockInfoJourWarehouse = moGetNewStockInfoJourWarehouseFromStockWarehouse(oStockInfo, oStockInfoJourMain, oStockInfoWarehouse);
                        if (oStockInfoJourWarehouse == null)
                        {
                            return false;
                        }
                        if (!oStockInfoJourMain.oStockInfoJourWhouses.bAdd(oStockInfoJourWarehouse))
                        {
                            return false;
                        }
                        if (!moMovementJourIdents.bSynchron(oStockInfo, oStockInfoWarehouse, oStockInfoJourWarehouse))
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }
        #endregion //Public Methods

        #region Private Functions

        //Erzeuge die Bestandskoll.----------------

        private StockInfoJourWhouse moGetNewStockInfoJourWarehouse(Recordset rs)
        {
            try
            {
                // The stored QuantityAdded and QuantityRemoved become the Load fields, not the
                // pending quantities. Any read failure returns null, and bInit then stops with
                // false.
                StockInfoJourWhouse oStockInfoWarehouse = new StockInfoJourWhouse();
                StockInfoJourWhouse oTemp = oStockInfoWarehouse;
                oTemp.cQuantityAddedLoad = rs.get_Fields("QuantityAdded").cValue;
                oTemp.cQuantityRemovedLoad = rs.get_Fields("QuantityRemoved").cValue;
                oTemp.lJournalMainID = rs.get_Fields("JournalMainID").lValue;
                oTemp.lJournalWarehouseID = rs.get_Fields("JournalWarehouseID").lValue;
                oTemp.lStockWarehouseID = rs.get_Fields("StockWarehouseID").lValue;
                oTemp.lVariantID = rs.get_Fields("VariantID").lValue;
                oTemp.lWarehouseID = rs.get_Fields("WarehouseID").lValue;
                oTemp.sUnit = rs.get_Fields("Unit").sValue;
                //check initially if location is blocked.
                oTemp.bBlocked = rs.get_Fields("Blocked").bValue;
                oTemp.cInternalProductValue = rs.get_Item("InternalProductValue").cValue;
                return oStockInfoWarehouse;
            }
            catch
            {
                return null;
            }

        }

        private StockInfoJourWhouse moGetNewStockInfoJourWarehouseFromStockWarehouse(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain, StockInfoWarehouse oStockInfoWarehouse)
        {

            try
            {
                // A line built from a warehouse has journal warehouse ID 0, so bSave inserts it,
                // and it takes its unit from the journal main entry.
                StockInfoJourWhouse oStockInfoJourWhouse = new StockInfoJourWhouse();
                StockInfoJourWhouse oTemp = oStockInfoJourWhouse;
                oTemp.cQuantityToAdd = oStockInfoWarehouse.cQuantityAdded;
                oTemp.cQuantityToRemove = oStockInfoWarehouse.cQuantityRemoved;
                oTemp.lJournalMainID = oStockInfoJourMain.lJournalMainID;
                oTemp.lJournalWarehouseID = 0;
                oTemp.lStockWarehouseID = oStockInfoWarehouse.lStockWarehouseID;
                oTemp.lVariantID = oStockInfoWarehouse.lVariantID;
                oTemp.lWarehouseID = oStockInfoWarehouse.lWarehouseID;
                oTemp.sUnit = oStockInfoJourMain.sUnit;
                return oStockInfoJourWhouse;
            }
            catch
            {
                return null;
            }

        }



        #endregion //Private Functions

        #region Private Properties

        /// <summary>
        /// Both helpers below are created on first use and then reused.
        /// </summary>
        private StockJourWarehouse moStockJourWarehouse
        {
            get
            {
                if (moStockJourWarehouseInt == null) moStockJourWarehouseInt = new StockJourWarehouse();
                return moStockJourWarehouseInt;
            }
        }

        private MovementJourIdents moMovementJourIdents
        {
            get
            {
                if (moMovementJourIdentsInt == null) moMovementJourIdentsInt = new MovementJourIdents();
                return moMovementJourIdentsInt;
            }
        }

        #endregion
    }
}
