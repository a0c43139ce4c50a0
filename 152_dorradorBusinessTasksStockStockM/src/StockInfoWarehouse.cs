/*
 * Holds one product's stock record for a single warehouse as public fields: stored and reserved
 * quantities, unit, variant, blocked flag, values captured at load, pending quantities to add or
 * remove, and quantities already added or removed.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using System.Runtime.InteropServices;

    [ProgId("wfStockMovement.StockInfoWarehouse")]
    public class StockInfoWarehouse
    {
        public int lStockWarehouseID;
        public int lStockMainID;
        public int lWarehouseID;
        public decimal cWarehouseQuantity;
        public decimal cReservationQuantity;
        public string sWarehouseUnit;
        public int lVariantID;
        public bool bBlocked;
        public int lStockWarehouseIDOrig;
        public decimal cQuantityAddedOrig;
        public decimal cQuantityRemovedOrig;
        public int lJournalWarehouseID;
        public decimal cQuantityToAdd;
        public decimal cQuantityToRemove;
        public decimal cQuantityAdded;
        public decimal cQuantityRemoved;
        public StockInfoIdentGroups oStockInfoIdentGroups;

        private void Class_Initialize_Renamed()
        {
            // Created at construction so callers can add ident groups without a null check.
            this.oStockInfoIdentGroups = new StockInfoIdentGroups();
        }

        public StockInfoWarehouse()
        {
            this.Class_Initialize_Renamed();
        }
    }
}
