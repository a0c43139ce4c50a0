/*
 * Gathers the settings for a transfer run in public fields with no methods, so every value stays
 * at its default of null, zero or false until a caller assigns it.
 */
using dorrador.Sys.FileObjects;
using dorrador.Sys;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using System.Windows.Forms;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc
{
    public class clsTransfer
    {
        /// <summary>
        /// Not created here, so it is null until a caller assigns a FileWriter.
        /// </summary>
        public FileWriter oStream;
        public int lTransferType;
        public int lAppType;
        public int lDivisionNr;
        public string sFilePath;
        public int lBatchID;

        public bool bTaxAutomatic;
        public bool bCashDiscountAutomatic;
        public bool bPaymentNoTaxKey;
        public bool bSplitCostCenters;
        public bool bUseForeignCurrency;
        public bool bAddOrderDate;
        public string sBookingTextSales;
        public string sBookingTextPurchase;
        public bool bAddOPNumber;
        public string sAsciiDateFormat;
        public bool bUseDefaultAccountOnEmptyRevenueCodes;
        public bool bAddPaymentCond;
        /// <summary>
        /// Held as a string, not a char.
        /// </summary>
        public string sDecimalSign;
    }
}
