/*
 * One journal line for a stock warehouse: quantities to add or remove, unit, warehouse, variant, a
 * blocked flag, quantities seen at load time and an internal product value. The constructor
 * creates its own empty StockInfoIdentGroups, so oStockInfoIdentGroups is not null after
 * construction.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoJourWhouse
    {
        public int lJournalWarehouseID;
        public int lJournalMainID;
        public int lStockWarehouseID;
        public decimal cQuantityToAdd;
        public decimal cQuantityToRemove;
        public string sUnit;
        public int lWarehouseID;
        public int lVariantID;
        public bool bBlocked;
        public decimal cQuantityAddedLoad;
        public decimal cQuantityRemovedLoad;

        public decimal cInternalProductValue;
        public StockInfoIdentGroups oStockInfoIdentGroups;
        void Class_Initialize_Renamed()
        {
            oStockInfoIdentGroups = new StockInfoIdentGroups();
        }

        public StockInfoJourWhouse()
        {
            Class_Initialize_Renamed();
        }
    }
}
