/*
 * Each constant holds a table name as a string equal to its own identifier, so callers refer to
 * tables through checked names instead of repeated literals.
 */
namespace dorrador.BusinessTasks.Sales.Ebay
{
    // Names of the tables the eBay reference-data download fills.
    public static class TableNames
    {
        /// <summary>
        /// Const values are copied into calling assemblies when they compile, so renaming a table
        /// here only takes effect in callers that are rebuilt.
        /// </summary>
        public const string tdebayCurrencies = "tdebayCurrencies";
        public const string tdebayListingDurationCategories = "tdebayListingDurationCategories";
        public const string tdebayListingDurationSets = "tdebayListingDurationSets";
        public const string tdebayListingDurationTypes = "tdebayListingDurationTypes";
        public const string tdebayPaymentOptions = "tdebayPaymentOptions";
        public const string tdebayRefunds = "tdebayRefunds";
        public const string tdebayReturnsAccepteds = "tdebayReturnsAccepteds";
        public const string tdebayReturnsWithins = "tdebayReturnsWithins";
        public const string tdebayShippingCostPaidBy = "tdebayShippingCostPaidBy";
        public const string tdebayShippingLocations = "tdebayShippingLocations";
        public const string tdebayShippingServices = "tdebayShippingServices";
        public const string tdebayUrls = "tdebayUrls";
        /// <summary>
        /// Unlike the twelve tdebay-prefixed constants above, this one uses the ts prefix.
        /// </summary>
        public const string tsSettings = "tsSettings";
    }
}
