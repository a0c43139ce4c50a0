namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        /// <kind>Enum</kind>
        public enum wfEnumStockProcessModes
        {
            wfStockProcessModeDialog = 0,
            wfStockProcessModeBatch = 1,
            // The names the callers use: 0 saves and posts (a sales order passes 0, or 1 when it
            // saves despite warnings: its stock session then has ProcessMode 1, as the order sets
            // it), 1 only saves for the batch run.
            wfpmMove = wfStockProcessModeDialog, mode_COMPLETE = wfStockProcessModeDialog, mode_IMPORT = wfStockProcessModeDialog,
            modDirect = wfStockProcessModeDialog, lPhysical = wfStockProcessModeDialog,
            ProcessErrors = wfStockProcessModeDialog, NoWarningCheck = wfStockProcessModeDialog,
            ProcessWarnings = wfStockProcessModeBatch, SaveOnWarning = wfStockProcessModeBatch,
        }
        /// <summary>
        /// tdStockMovementTypes.MovementID as the orders and the inventory book them (2 transfer,
        /// 10 inventory entry, 13 and 14 the two directions of a sales document).
        /// </summary>
        public enum wfEnumStockMovementTypes
        {
            wfMovementTypeTransfer = 2,
            wfmtInventoryRegister = 10,
            wfMovementTypeInward = 13,
            wfMovementTypeLeafin = 14,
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
