/*
 * Enumerations for payment proposals, extending the base PublicEnums. Two helpers map stored
 * integers to batch states and position process flags, and each falls back to its zero member for
 * an undefined value.
 */
using System;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class PublicEnums : dorrador.Sys.Data.PublicEnums
    {
        /// <summary>
        /// Numbering starts at 1, so 0 is not a defined member.
        /// </summary>
        public enum wfEnumPaymentProposalTypes
        {
            /// <summary>
            /// Wird fällig
            /// </summary>
            PayWhenDue = 1,
            /// <summary>
            /// Zur Skontobasis
            /// </summary>
            AtCashDiscountDate,
            /// <summary>
            /// Wird fällig oder zur Skontobasis
            /// </summary>
            AtCashDiscountOrWhenDue
        }

        public enum wfEnumCollectOpenItems 
        {
            /// <summary>
            /// Alle
            /// </summary>
            All = 1
        }

        public enum wfEnumCashDiscountDeductions
        {
            /// <summary>
            /// Am Skontofälligkeitstag
            /// </summary>
            OnDueDate = 1,
            /// <summary>
            /// Generell
            /// </summary>
            Generally,
            /// <summary>
            /// Innerhalb von (Tage)
            /// </summary>
            NumberOfDays,
            /// <summary>
            /// Nie
            /// </summary>
            Never
        }

        /// <summary>
        /// The values are written out explicitly. For example, ParseBatchStates maps 2 to
        /// PaymentBooked and 7 to Created.
        /// </summary>
        public enum wfEnumBatchStates
        {
            Created = 0,
            PaymentExecuted = 1,
            PaymentBooked = 2,
            WithErrors = 3
        }
        public enum wfEnumBatchPosProcessFlags
        {
            DoNotProcess = 0,
            Process = 1,
            ProcessedWithoutErrors = 2,
            ProcessedWithErrors = 3
        }
        public static wfEnumBatchStates ParseBatchStates(int lValue)
        {
            wfEnumBatchStates retVal = wfEnumBatchStates.Created;
            try
            {
                // IsDefined checks the numeric value against the enum's members. The catch block
                // returns the same fallback.
                if (Enum.IsDefined(retVal.GetType(), lValue))
                    retVal = (wfEnumBatchStates)lValue;
                else
                    retVal = wfEnumBatchStates.Created;
                return retVal;
            }
            catch
            {
                return wfEnumBatchStates.Created;
            }
        }
        public static wfEnumBatchPosProcessFlags ParseBatchPosProcessFlags(int lValue)
        {
            wfEnumBatchPosProcessFlags retVal = wfEnumBatchPosProcessFlags.DoNotProcess;
            try
            {
                // The same check as ParseBatchStates. An undefined value such as 5 gives
                // DoNotProcess.
                if (Enum.IsDefined(retVal.GetType(), lValue))
                    retVal = (wfEnumBatchPosProcessFlags)lValue;
                else
                    retVal = wfEnumBatchPosProcessFlags.DoNotProcess;
                return retVal;
            }
            catch
            {
                return wfEnumBatchPosProcessFlags.DoNotProcess;
            }
        }
    }

    /// <summary>
    /// No explicit values are set, so wfDueDate is 0, wfDiscount1 is 1 and wfDiscount2 is 2. It
    /// sits directly in the namespace, outside the PublicEnums class.
    /// </summary>
    public enum wfEnumDebitAdviceDateMethod
    {
        wfDueDate,
        wfDiscount1,
        wfDiscount2
    }
}
