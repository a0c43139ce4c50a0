namespace dorrador.Sys.Main
{
    public class PublicEnums : Entities.PublicEnums
    {
        /// <summary>
        /// Forms of Entities.gsGetEntityDesc (wfEnumEntityDescType's numbers): the description, the
        /// number alone (the code).
        /// </summary>
        public enum wfEnumEntitySpecialViews { lDescription = 1 }
        public enum wfEnumEntityDescMode { Code = 5 }
        /// <summary>
        /// Selects which page size setting glGetPageSize reads.
        /// </summary>
        public enum wfEnumPageSize
        {
            wfPageSizeBrowser = 1,
            wfPageSizeReporting = 2,
            // The names the manufacturing and POS reports use for the report page size.
            wfPageBody = wfPageSizeReporting, wfEPS_SubPage = wfPageSizeReporting, prPortrait = wfPageSizeReporting, Rpt = wfPageSizeReporting, wfPageSepa = wfPageSizeReporting, wfenPS_DataGrid = wfPageSizeReporting, wfLargePageSize = wfPageSizeReporting, wfPageSizeLarge = wfPageSizeReporting
        }
        /// <summary>
        /// The value is passed to SysLocks.gbSetSysLock as the lock mode.
        /// </summary>
        public enum wfEnumSysLockTypes
        {
            wfSysLockTypeShared = 0,
            wfSysLockTypePrivate,
            wfSysLockTypeExclusive
        }
        /// <summary>
        /// tsXmlDialogs.ActionType: ActionSource names a template file, or holds the XML itself.
        /// </summary>
        public enum wfEnumActionType
        {
            wfFile = 1,
            wfCode = 2
        }
        /// <summary>
        /// tdSalesOrders.OrderState and tdPurchaseOrders.OrderState: 0 new, 1 processed, 2 changed after
        /// it was processed (0 and 2 are still being edited), 3 printed.
        /// </summary>
        public enum wfEnumSalesPosStates
        {
            wfSalesStatePrinted = 3
        }
        /// <summary>
        /// tdAttributes.AttributeType (1 number, 4 yes/no, 7 text, 8 memo, 9 entity reference).
        /// </summary>
        public enum wfEnumAttributeTypes
        {
            wfAttributeNumeric = 1,
            wfAttributeBoolean = 4,
            wfAttributeText = 7,
            wfAttributeMemo = 8,
            wfAttributeEntityReference = 9
        }
    }
}
