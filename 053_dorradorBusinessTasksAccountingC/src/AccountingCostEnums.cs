/*
 * Declares the enumerations of the cost accounting namespace. Every member carries an explicit
 * integer value, so numbers that are stored or compared map back to members by value, not by their
 * order in the declaration.
 */
namespace dorrador.BusinessTasks.Accounting.Cost
{
    #region ENUMS

    public enum wfBookingSource
    {
        FMS = 0,
        Allocation = 1,
        CostCenter = 2,
        CostObjective = 3
    }

    public enum wfPosNumberType
    {
        No = 0, // Keine
        AlphaLarge = 1, // Großbuchstaben
        AlphaSmall = 2, // Kleinbuchstaben
        Latin = 3, // Römische Ziffern
        Number = 4, // Ziffern
        Enumeration = 5 // Aufzählung
    }

    public enum wfCompareType
    {
        None = 0,
        Period = 1,
        Cost = 2
    }

    public enum wfShowOptions
    {
        No = 0,
        ShowZero = 1,
        Never = 2
    }

    public enum wfPosShowNullValue
    {
        No = 0,
        /// <summary>
        /// Yes is -1 while YesNot0 is 1, so a raw value of 1 means YesNot0. Compare against the
        /// enum members rather than a boolean-style 1.
        /// </summary>
        Yes = -1,
        YesNot0 = 1
    }

    /// <summary>
    /// UndoProcessSession lists only positions whose PosState equals Processed (1) for undoing.
    /// </summary>
    public enum wfPosState
    {
        New = 0,
        Processed = 1,
        Error = 2
    }

    public enum wfPosType
    {
        /// <summary>
        /// The values are not consecutive: Base is -1, and 5 is skipped between Sum and CostPart.
        /// </summary>
        Base = -1,
        All = 0,
        Costs = 1,
        Group = 2,
        Text = 3,
        Sum = 4,
        CostPart = 6,
        Calc = 7
    }

    public enum wfProcessTypes
    {
        Dialog = 0,
        Batch = 1
    }

    public enum wfShowPosition
    {
        All = 0,
        Debit = 1,
        Credit = 2,
        GroupDebit = 3,
        GroupCredit = 4
    }

    public enum wfType
    {
        CostBookingSessionPos = 0,
        ImputedCostsBookingPos = 1
    }

    #endregion ENUMS

} // Namespace dorrador.BusinessTasks.Accounting.Cost...
