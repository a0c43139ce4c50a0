/*
 * Holds one journal main entry of a movement: its IDs, added and removed quantities, price, unit
 * and dates, plus extra fields in oStockInfoFields. Its per-warehouse journal lines live in
 * oStockInfoJourWhouses, which is created on first access so reads never return null.
 */
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoJourMain
    {
        public int lJournalMainID;
        public int lDivisionNr;
        public int lPosID;
        public int lStockMainID;
        public int lProductID;
        public decimal cQuantityAdded;
        public decimal cQuantityRemoved;
        public decimal cPrice;
        public string sUnit;
        public System.DateTime dtMovementDate;
        public string sStockUnit;
        public System.DateTime dtStockMovementDate;

        StockInfoJourWhouses moStockInfoJourWhousesInt;
        public StockInfoJourWhouses oStockInfoJourWhouses
        {
            get
            {
                if (moStockInfoJourWhousesInt == null)
                    moStockInfoJourWhousesInt = new StockInfoJourWhouses();
                return moStockInfoJourWhousesInt;
            }
        }

        public wfSysTools.DynamicObject oStockInfoFields = new wfSysTools.DynamicObject();
    }
}
