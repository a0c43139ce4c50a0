/*
 * Holds one booking line as public string fields, so dates, amounts, percentages and durations are
 * kept as text with no parsing or checks here.
 */
using dorrador.Sys.FileObjects;
using dorrador.Sys;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using System.Windows.Forms;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc
{
    public class BookingPos
    {
        public string sDate;
        public string sOrderNumber;
        public string sText;
        public string sAccount;
        public string sAccount2;
        /// <summary>
        /// Kept as a string like every other field here, so any numeric conversion must happen in
        /// the code that reads it.
        /// </summary>
        public string sTurnover;
        public string sCurrUnit;
        public string sTaxKey;
        public string sCostCenter;
        public string sCostObject;
        public string sCashDiscount;
        public string sDueDate;
        public string sOrderDate;
        public string sOPNumber;
        public string sPaymentCondition;
        public string sCashDiscountPercent1;
        public string sCashDiscountPercent2;
        public string sCashDiscountDuration1;
        public string sCashDiscountDuration2;
        public string sPaymentTarget;
    }
}
