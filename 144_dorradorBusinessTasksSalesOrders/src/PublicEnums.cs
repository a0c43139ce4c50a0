namespace dorrador.BusinessTasks.Sales.Orders
{
    public class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        /// <summary>
        /// These numbers are stored in the ActionType column of the history table, so existing
        /// values must not be renumbered.
        /// </summary>
        public enum wfEnumOrderStateLogTypes
        {
            wfLogTypeActionApprovalSend = 1,
            wfLogTypeActionApprovalOK = 2,
            wfLogTypeActionApprovalDeny = 3,
            wfLogTypeActionNew = 4,
            wfLogTypeActionChange = 5,
            wfLogTypeActionSave = 6
        }

        public enum wfEnumSalesPosDiscountCalcType
        {
            wfSalesPosDiscountCalcTypeSum = 0,
            wfSalesPosDiscountCalcTypeAll = 1,
            wfSalesPosDiscountCalcTypePos = 2,
            wfSalesPosDiscountCalcTypeRefPos = 3
        }

        public enum wfEnumSalesPosDiscountType
        {
            wfSalesPosDiscountTypeSum = 0,
            wfSalesPosDiscountTypeDiscount = 1,
            wfSalesPosDiscountTypeExtraCharge = 2
        }

        /// <summary>
        /// Flags are powers of two so several can be combined on one line item.
        /// </summary>
        public enum wfEnumSalesPosFlags
        {
            wfSalesPosFlagReferenceText = 1,
            wfSalesPosFlagReferenceSum = 2,
            wfSalesPosFlagPrePaymentPos = 4,
            wfSalesPosFlagShipmentPos = 8,
            wfSalesPosFlagMandatoryProduct = 16
        }

        /// <summary>
        /// Values identify the kind of line item; keep numbers stable if they are persisted.
        /// </summary>
        public enum wfEnumSalesPosTypes
        {
            wfSalesPosTypeProduct = 1,
            wfSalesPosTypeManual = 2,
            wfSalesPosTypeAlternative = 3,
            wfSalesPosTypeText = 4,
            wfSalesPosTypeSum = 5,
            wfSalesPosTypePagebreak = 6,
            wfSalesPosTypeGrouptitle = 7,
            wfSalesPosTypeAdditional = 8
        }
    }
}
