namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        /// <kind>Enum</kind>
        public enum wfEnumStockProcessModes
        {
            wfStockProcessModeDialog = 0,
            wfStockProcessModeBatch = 1,
        }
        /// <kind>Enum</kind>
        public enum wfEnumStockSearchCorrectionType
        {
            wfStockSearchCorrectionTypeYes = 1,
            wfStockSearchCorrectionTypeNo = 2,
            wfStockSearchCorrectionTypeWarning = 3,
        }
        /// <kind>Enum</kind>
        public enum wfEnumStockAllowNegativeType
        {
            wfStockAllowNegativeTypeYes = 1,
            wfStockAllowNegativeTypeNo = 2,
            wfStockAllowNegativeTypeWarning = 3,
        }
        /// <kind>Enum</kind>
        public enum wfEnumStockPosStates
        {
            wfStockPosStateSaved = 0,
            wfStockPosStateProcessed = 1,
            wfStockPosStateError = 2,
        }
        /// <kind>Enum</kind>
        public enum wfEnumStockPosReferenceType
        {
            wfStockPosReferenceTypeNo = 0,
            wfStockPosReferenceTypeWarehouseTransfer = 1,
        }
    }
}
