/*
 * Moves ident groups between a stock warehouse entry and its journal warehouse entry and writes
 * them to the journal. bInit loads a journal warehouse's groups from tdStockJournalSerialNumbers.
 * For each non-zero loaded quantity, it records which journal and stock warehouse the group was
 * added to or removed from. bSynchron copies a warehouse's groups into the journal entry. bSave
 * writes each group whose add or remove is still pending through StockJourIdents, then clears that
 * pending flag.
 */
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class MovementJourIdents
    {
        #region Private Members

        /// <summary>
        /// Both helpers are created on first use by the matching private properties below.
        /// </summary>
        private StockIdentGroup moStockIdentGroupInt;
        private StockJourIdents moStockJourIdentsInt;

        #endregion //Private Members

        #region Public Methods

        /// <summary>
        /// Adds every group of the warehouse to the journal warehouse's collection, so both hold
        /// the same objects; returns false at the first failed add.
        /// </summary>
        public bool bSynchron(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            foreach (StockInfoIdentGroup oStockInfoIdentGroup in oStockInfoWarehouse.oStockInfoIdentGroups)
            {
                if (!oStockInfoJourWhouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Journals the pending ident changes of one journal warehouse, using the bAddDone and
        /// bRemoveDone flags set by MovementIdentGroup.bSave. A group is written when its flag is
        /// set and its add or remove warehouse is this entry's stock warehouse. Each flag is
        /// cleared after a successful save, so calling again writes nothing twice.
        /// </summary>
        public bool bSave(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            foreach (StockInfoIdentGroup oStockInfoIdentGroup in oStockInfoJourWhouse.oStockInfoIdentGroups)
            {
                StockInfoIdentGroup oTemp = oStockInfoIdentGroup;
                if (oTemp.bAddDone && oStockInfoJourWhouse.lStockWarehouseID == oStockInfoIdentGroup.lStockWarehouseIDAdd)
                {
                    oTemp.lJournalWarehouseIDAdd = oStockInfoJourWhouse.lJournalWarehouseID;
                    if (!moStockJourIdents.bSave(oStockInfo, oStockInfoIdentGroup))
                    { return false; }

                    oTemp.bAddDone = false;
                }
                if (oTemp.bAddDone && oStockInfoJourWhouse.lStockWarehouseID == oStockInfoIdentGroup.lStockWarehouseIDRemove)
                {
                    oTemp.lJournalWarehouseIDAdd = oStockInfoJourWhouse.lJournalWarehouseID;
                    if (!moStockJourIdents.bSave(oStockInfo, oStockInfoIdentGroup))
                    { return false; }

                    oTemp.bAddDone = false;
                }
                // The removal is skipped when the group was just journaled as an addition in this
                // same journal warehouse, since its add journal ID then equals this one. It is
                // also skipped while an add is still pending, so one group is not written twice
                // for one journal entry.
                if (oTemp.bRemoveDone && oStockInfoJourWhouse.lStockWarehouseID == oStockInfoIdentGroup.lStockWarehouseIDRemove && oTemp.lJournalWarehouseIDAdd != oStockInfoJourWhouse.lJournalWarehouseID && !oTemp.bAddDone)
                {
                    oTemp.lJournalWarehouseIDRemove = oStockInfoJourWhouse.lJournalWarehouseID;
                    if (!moStockJourIdents.bSave(oStockInfo, oStockInfoIdentGroup))
                    { return false; }

                    oTemp.bRemoveDone = false;
                }
                if (oTemp.bRemoveDone && oStockInfoJourWhouse.lStockWarehouseID == oStockInfoIdentGroup.lStockWarehouseIDAdd && oTemp.lJournalWarehouseIDAdd != oStockInfoJourWhouse.lJournalWarehouseID && !oTemp.bAddDone)
                {
                    oTemp.lJournalWarehouseIDRemove = oStockInfoJourWhouse.lJournalWarehouseID;
                    if (!moStockJourIdents.bSave(oStockInfo, oStockInfoIdentGroup))
                    { return false; }

                    oTemp.bRemoveDone = false;
                }
            }
            return true;
        }

        /// <summary>
        /// Loads all serial-number rows of the journal warehouse and adds the matching groups to
        /// it. A group that cannot be built or added stops the load with false. An exception logs
        /// an SQL error that includes the where clause.
        /// </summary>
        public bool bInit(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            StockInfoIdentGroup oStockInfoIdentGroup;
            string sWhere = "";
            try
            {
                sWhere = "JournalWarehouseID=" + oStockInfoJourWhouse.lJournalWarehouseID.ToString();

                Recordset rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, 
                "*", 
                "tdStockJournalSerialNumbers", 
                sWhere, "", "",
                   PublicEnums.wfEnumDataSources.wfDataSourceData);
                
                while (!rs.EOF)
                {
                    oStockInfoIdentGroup = moGetNewStockInfoIdentGroup(oStockInfo, oStockInfoJourWhouse, rs);
                    if (oStockInfoIdentGroup == null)
                    {
                        return false;
                    }
                    if (!oStockInfoJourWhouse.oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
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
                    "MovementJourIdents.bInit", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        #endregion //Public Methods

        #region Private Functions
        /// <summary>
        /// Maps one journal row to the variant's group with the row's IdentGroup number. If the
        /// returned group still has number 0, it takes the row's number and is added to the
        /// variant's collection, so later lookups find it.
        /// </summary>
        private StockInfoIdentGroup moGetNewStockInfoIdentGroup(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse, Recordset rs)
        {
            try
            {
                StockInfoIdentGroup oStockInfoIdentGroup = oStockInfo.oStockInfoVariants.oItem(oStockInfoJourWhouse.lVariantID).oStockInfoIdentGroups.oItem(rs.get_Fields("IdentGroup").lValue);
                if (oStockInfoIdentGroup.lIdentGroup == 0)
                {
                    oStockInfoIdentGroup.lIdentGroup = rs.get_Fields("IdentGroup").lValue;
                    if (!oStockInfo.oStockInfoVariants.oItem(oStockInfoJourWhouse.lVariantID).oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
                    {
                        return null;
                    }
                }

                StockInfoIdentGroup oTemp = oStockInfoIdentGroup;
                
                // The load fields record where the group was journaled. A non-zero loaded added
                // quantity marks it as added to this stock warehouse, and a non-zero loaded
                // removed quantity marks it as removed from it; both can be set.
                // MovementIdentGroup.bInit and bSetIdentGroups compare these IDs with the current
                // warehouse.
                if (oStockInfoJourWhouse.cQuantityAddedLoad != ClientConstants.glZERODECIMAL)
                {
                    oTemp.bAddedLoad = true;
                    oTemp.lJournalWarehouseIDAddLoad = rs.get_Fields("JournalWarehouseID").lValue;
                    oTemp.lStockWarehouseIDAddLoad = oStockInfoJourWhouse.lStockWarehouseID;
                }
                
                if (oStockInfoJourWhouse.cQuantityRemovedLoad != ClientConstants.glZERODECIMAL)
                {
                    oTemp.bRemovedLoad = true;
                    oTemp.lJournalWarehouseIDRemoveLoad = rs.get_Fields("JournalWarehouseID").lValue;
                    oTemp.lStockWarehouseIDRemoveLoad = oStockInfoJourWhouse.lStockWarehouseID;
                }

                // The current stock warehouse is looked up only while still 0, defaulting to 0
                // when tdStockSerialNumbers has no row for the product and group number.
                if (oTemp.lStockWarehouseIDStock == 0) oTemp.lStockWarehouseIDStock = DataMethods.glGetDBValue(oStockInfo.oClientInfo,
                "tdStockSerialNumbers.StockWarehouseID",
                "tdStockSerialNumbers    inner join tdStockWarehouses        inner join tdStockMain        on tdStockMain.StockMainID = tdStockWarehouses.StockMainID   on tdStockWarehouses.StockWarehouseID = tdStockSerialNumbers.StockWarehouseID",
                "ProductID=" + oStockInfo.lCurrentProductID.ToString() + " and identgroup=" + oTemp.lIdentGroup.ToString(),
                0, PublicEnums.wfEnumDataSources.wfDataSourceData);


                return oStockInfoIdentGroup;
            }
            catch
            {
                // No error entry is written here; bInit simply returns false when it receives
                // null.
                return null;
            }
        }

        #endregion //Private Functions

        #region Private Properties
        private StockIdentGroup moStockIdentGroup
        {
            get
            {
                if (moStockIdentGroupInt == null) moStockIdentGroupInt = new StockIdentGroup();
                return moStockIdentGroupInt;
            }
        }

        /// <summary>
        /// Created on first use and reused for every journal ident save.
        /// </summary>
        private StockJourIdents moStockJourIdents
        {
            get
            {
                if (moStockJourIdentsInt == null) moStockJourIdentsInt = new StockJourIdents();
                return moStockJourIdentsInt;
            }
        }
        #endregion //Private Properties
    }
}
