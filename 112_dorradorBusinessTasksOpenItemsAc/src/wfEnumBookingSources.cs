namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Stored as integers in BookingSource: the order fixes the values, ERP = 0, FMS = 1 and so on.
    /// New members must go at the end.
    /// </summary>
    public enum wfEnumBookingSources
    {
        /// <summary>
        /// Erp
        /// </summary>
        wfBookingSourceERP,

        /// <summary>
        /// FMS
        /// </summary>
        wfBookingSourceFMS,

        /// <summary>
        /// Import
        /// </summary>
        wfBookingSourceImport,

        /// <summary>
        /// wfBookingSourceCombine
        /// </summary>
        wfBookingSourceCombine,

        /// <summary>
        /// wfBookingSourceSplit
        /// </summary>
        wfBookingSourceSplit,

        /// <summary>
        /// wfBookingSourceClean
        /// </summary>
        wfBookingSourceClean,

        wfBookingSourceSalesOrder = wfBookingSourceERP,
        wfBookingSourceBookingSession = wfBookingSourceFMS,
        wfBookingSourceCombineDebt = wfBookingSourceCombine
    }
}
