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

        /// <summary>
        /// The same DiscountCalcType values under the names some callers use.
        /// </summary>
        public enum wfEnumSalesDiscountCalcTypes
        {
            wfSalesDiscountCalcTypeHeaderSum = wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypeSum,
            wfSalesDiscountCalcTypeOrderSum = wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypeAll,
            wfSalesDiscountCalcTypePosSum = wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypePos,
            wfSalesDiscountCalcTypePlusMinusPosSum = wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypeRefPos
        }

        /// <summary>
        /// |RevenueStat| of an order type: 2 keeps the turnover as revenue.
        /// </summary>
        public enum wfEnumSalesOrderStatisticRevenueStats
        {
            wfSalesRevenueStatKeep = 2
        }

        /// <summary>
        /// tdProductProducts.RelationType.
        /// </summary>
        public enum wfEnumProductProductsRelationTypes
        {
            wfProductProdRelTypeMandatory = 1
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
            wfSalesPosFlagMandatoryProduct = 16,
            wfSalesPosFlagCreditNotePos = 32,
            wfSalesPosFlagShowAdditional = 64,
            wfSalesPosFlagResetSurchargeBatch = 128,
            wfSalesPosFlagValuatePriceEachUnit = 256
        }

        /// <summary>
        /// The same PositionFlags bits under the names some callers use.
        /// </summary>
        public enum wfEnumPositionFlags
        {
            wfPositionFlagShipmentCosts = wfEnumSalesPosFlags.wfSalesPosFlagShipmentPos,
            wfPositionFlagShowAdditional = wfEnumSalesPosFlags.wfSalesPosFlagShowAdditional,
            wfPositionFlagResetSurchargeBatch = wfEnumSalesPosFlags.wfSalesPosFlagResetSurchargeBatch,
            wfPositionFlagValuatePriceEachUnit = wfEnumSalesPosFlags.wfSalesPosFlagValuatePriceEachUnit,
            // Origin position of a set (kit) part; no part here sets it.
            wfPositionFlagSetpartOrigin = 512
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
            wfSalesPosTypeAdditional = 8,
            // The names the callers use: a header opens a group (group title), a discount or
            // surcharge is the surcharge position (its DiscountType tells which), "text only" and
            // "unknown" are the first type that carries no goods.
            wfSalesPosTypeHeader = wfSalesPosTypeGrouptitle,
            wfSalesPosTypeDiscount = wfSalesPosTypeAdditional,
            wfSalesPosTypeTextOnly = wfSalesPosTypeText,
            wfSalesPosTypeUnknown = wfSalesPosTypeText,
            wfSalesPosTypeCalcItem = wfSalesPosTypeManual,
            clngPosType_Article = wfSalesPosTypeProduct,
            clngPosType_CalculatedPrice = wfSalesPosTypeAlternative,
            clngPosType_Text = wfSalesPosTypeText,
            clngPosType_Subtotal = wfSalesPosTypeSum,
            clngPosType_Special = wfSalesPosTypeAdditional
        }

        /// <summary>
        /// DiscountType of a surcharge position: 0 is a discount (closes its group).
        /// </summary>
        public enum wfEnumSalesDiscountTypes
        {
            clngDiscountType_Standard = 0,
            wfSalesDiscountTypeSurcharge = 1
        }

        /// <summary>
        /// DiscountCalcType beyond those of wfEnumSalesPosDiscountCalcType.
        /// </summary>
        public enum wfEnumSalesDiscountCalctypes
        {
            wfSalesDiscountPosPercentNeg = 4
        }

        /// <summary>
        /// StateInput / StateOutput of an order type.
        /// </summary>
        public enum wfEnumSalesStates
        {
            wfSalesStateOffer = 1,
            wfSalesStateOrderConfirmation = 2,
            wfSalesStateInventoryIssueWarehouse = 3,
            wfSalesStateSalesQuery = 5,
            wfSalesStateSalesQueryConfirmedForClient = 6,
            wfSalesStatePurchaseOrderForClient = 7,
            wfSalesStateSalesQueryConfirmed = 8
        }

        /// <summary>
        /// tdSalesOrderTypes.DirectPayment / tdCollectionTypes.DirectPayment.
        /// </summary>
        public enum wfEnumSignState
        {
            Unspecified = 0,
            Pos = 1
        }

        /// <summary>
        /// Where a shipment-cost request comes from.
        /// </summary>
        public enum wfEnumShippingInfoSources
        {
            wfShippingCostsWebShop = 1
        }

        /// <summary>
        /// The SalesAddProcurementTime setting (0 off).
        /// </summary>
        public enum wfEnumCalcProcurementTime
        {
            wfCalcProcurementTimeNewPositions = 1
        }

        /// <summary>
        /// tdDimensions.DimensionType (3 charge, as the SQL of the variant info names it).
        /// </summary>
        public enum wfEnumDimensionTypes
        {
            DimensionTypeCharge = 3
        }

        /// <summary>
        /// CombinationsMark of a position or component (1 bill of materials).
        /// </summary>
        public enum wfEnumSalesCombinationMark
        {
            wfSalesCombinationNamePlaceholder = 2
        }
    }
}
