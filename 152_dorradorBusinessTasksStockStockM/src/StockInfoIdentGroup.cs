/*
 * Carries the booking state of one serial-number ident group for StockIdentGroup.bSave. It records
 * which stock warehouses to add the group to or remove it from, and the warehouses recorded at
 * load time (the Load fields, compared to decide whether a booking can be skipped). It also holds
 * flags for what is requested and what is done; bSetIdentGroups sets lIdentGroup and marks bNew or
 * bOld.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoIdentGroup
    {
        public int lIdentGroup;
        public int lStockWarehouseIDStock;
        public int lStockWarehouseIDAdd;
        public int lJournalWarehouseIDAdd;
        public int lStockWarehouseIDRemove;
        public int lJournalWarehouseIDRemove;
        public int lStockWarehouseIDAddLoad;
        public int lStockWarehouseIDRemoveLoad;
        public int lJournalWarehouseIDAddLoad;
        public int lJournalWarehouseIDRemoveLoad;
        public bool bToAdd;
        public bool bToRemove;
        public bool bAdded;
        public bool bRemoved;
        public bool bAddedLoad;
        public bool bRemovedLoad;
        public bool bNew;
        public bool bOld;
        public bool bSetMerk;
        public int lAddedJournal;
        public int lRemovedJournal;
        public bool bRemoveDone;
        public bool bAddDone;
        public bool bChangeStockWarehouse;
    }
}
