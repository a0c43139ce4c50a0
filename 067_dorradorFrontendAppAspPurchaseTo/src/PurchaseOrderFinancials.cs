using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;

namespace dorrador.BusinessTasks.Purchase.Orders
{
    /// <summary>
    /// A purchase order of a financial order type (tdPurchaseOrderTypes.Fincancials not 0) handed to accounting, as 144's
    /// SalesOrderFinancials hands a sales order: the supplier's open items (tdOpenItemsCredMain, booking source 0 = the order)
    /// from the order's payments, and its entry in the transfer queue (tdTransferAccounting, item type 2).
    /// </summary>
    public class PurchaseOrderFinancials
    {
        public const int TransferItemType = 2;

        public static int glGetFincancials(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "Fincancials", "tdPurchaseOrderTypes", "OrderType=@OrderType",
                new QueryParams("OrderType", oOrder.oMember.get_lProp("OrderType", 0)), 0);
        }

        /// <summary>
        /// A complete order goes to accounting without a manual state, else when its state (tdPurchaseOrderStates) has TransferAccounting.
        /// </summary>
        public static bool gbReadyForFinancials(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            int lStateID = oOrder.oMember.get_lProp("ManualOrderState", 0);
            return lStateID == 0 || DataMethods.glGetDBValuePQ(oClientInfo, "TransferAccounting", "tdPurchaseOrderStates", "StateID=@StateID",
                new QueryParams("StateID", lStateID), 0) != 0;
        }

        /// <summary>
        /// Queues the order (licence edition WWS1 or KFM, as for sales orders; a waiting entry moves to the order's date) and
        /// writes one open item per payment (licence edition KFM or WWS16); bEditBooking (the order was complete before) replaces the items of the save before.
        /// An invoice payment (Fincancials 1) or a credit note (2) counts negative and goes onto the item of its reference order.
        /// </summary>
        public static bool gbAddPurchaseOrderFinancials(ClientInfo oClientInfo, PurchaseOrder oOrder, bool bEditBooking, int lFincancials)
        {
            if (lFincancials == 0) return true;
            int lDivisionNr = oOrder.oMember.get_lProp("DivisionNr", 0);
            if (Editions.gbCheckDBEditions(oClientInfo, "WWS1,KFM") &&
                !AccTransfer.gbAddTransferItem(oClientInfo, TransferItemType, oOrder.lOrderID, oOrder.oMember.get_dtProp("BookingDate"), lDivisionNr))
                return false;

            // Where the financials (FMS) take the transfer, they make the open items, unless the division wants them here too.
            if (Editions.gbCheckDBEditions(oClientInfo, "FMS,KFM2"))
            {
                QueryParams oParams = new QueryParams("DivisionNr", lDivisionNr);
                if (DataMethods.glGetDBValuePQ(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Application' AND DivisionNr=@DivisionNr", oParams, 0)
                    == (int)AccTransfer.enTransferAccountingApplication.Financials)
                    return true;
                if (!DataMethods.gbGetDBValuePQ(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='CreateOpenItemsWithoutFMSTransfer' AND DivisionNr=@DivisionNr", oParams, false))
                    return true;
            }
            // Open items only under licence edition KFM or WWS16, as for a sales invoice.
            return !Editions.gbCheckDBEditions(oClientInfo, "KFM,WWS16") || gbAddOpenItems(oClientInfo, oOrder, bEditBooking, lFincancials);
        }

        /// <summary>
        /// One open item of the supplier per payment of the order; bEditBooking replaces the items of the save before.
        /// </summary>
        public static bool gbAddOpenItems(ClientInfo oClientInfo, PurchaseOrder oOrder, bool bEditBooking, int lFincancials)
        {
            string sMessageError = "";
            int lDivisionNr = oOrder.oMember.get_lProp("DivisionNr", 0);
            if (bEditBooking && !OICredAccounting.gbDeleteOpenItem(oClientInfo, oOrder.lOrderID, true, ref sMessageError)) return mbError(oClientInfo, sMessageError);

            // The tax key with the highest base is the item's.
            int lTaxKey = 0;
            decimal cMaxTaxBase = -999999;
            foreach (PurchaseOrderTax oTax in oOrder.Taxes)
                if (oTax.cTaxBase > cMaxTaxBase) { lTaxKey = oTax.lTaxKey; cMaxTaxBase = oTax.cTaxBase; }

            int lAccountID = oOrder.oMember.get_lProp("InvoiceFrom", 0);
            if (lAccountID == 0) lAccountID = oOrder.oMember.get_lProp("SupplierID", 0);
            int lAddressID = DataMethods.glGetDBValuePQ(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=@SupplierID", new QueryParams("SupplierID", lAccountID), 0);
            int lPaymentIndex = 0;
            foreach (PurchaseOrderPayment oPayment in oOrder.Payments)
            {
                OpenItem oOpenItem = new OpenItem();
                oOpenItem.sOpenItemNr = oOrder.oMember.get_sProp("OrderNumber");
                oOpenItem.lBookingID = oOrder.lOrderID;
                oOpenItem.lBookingSource = (int)wfEnumBookingSources.wfBookingSourceERP;
                oOpenItem.dtBookingDate = oOrder.oMember.get_dtProp("BookingDate");
                oOpenItem.lDivisionNr = lDivisionNr;
                oOpenItem.lPeriod = oOrder.oMember.get_lProp("BookingPeriod");
                // Payment starts at the valuta date, without one at the booking date.
                oOpenItem.dtInitialDate = oPayment.oMember.get_dtProp("ValutaDate");
                if (!DataTypeFunctions.gbDate(oOpenItem.dtInitialDate)) oOpenItem.dtInitialDate = oOpenItem.dtBookingDate;
                oOpenItem.lAccountID = lAccountID;
                oOpenItem.lAddressID = lAddressID;
                oOpenItem.sDocumentNr = oOrder.oMember.get_sProp("OrderNumber");
                oOpenItem.dtDocumentDate = oOpenItem.dtBookingDate;
                oOpenItem.lPaymentCondition = oPayment.oMember.get_lProp("PaymentCondition");
                oOpenItem.sCollectionType = oPayment.oMember.get_sProp("CollectionType");
                oOpenItem.lPaymentTarget = oPayment.oMember.get_lProp("PaymentTarget");
                oOpenItem.lCashDiscountDuration1 = oPayment.oMember.get_lProp("CashDiscountDuration1");
                oOpenItem.lCashDiscountDuration2 = oPayment.oMember.get_lProp("CashDiscountDuration2");
                oOpenItem.cCashDiscountPercentage1 = oPayment.oMember.get_cProp("CashDiscountPercent1");
                oOpenItem.cCashDiscountPercentage2 = oPayment.oMember.get_cProp("CashDiscountPercent2");
                oOpenItem.dtDueDate = DataTypeFunctions.DateAdd("d", oOpenItem.lPaymentTarget, oOpenItem.dtInitialDate);
                oOpenItem.dtDueDateCashDiscount1 = DataTypeFunctions.DateAdd("d", oOpenItem.lCashDiscountDuration1, oOpenItem.dtInitialDate);
                oOpenItem.dtDueDateCashDiscount2 = DataTypeFunctions.DateAdd("d", oOpenItem.lCashDiscountDuration2, oOpenItem.dtInitialDate);
                oOpenItem.lRepresentativeID = oOrder.oMember.get_lProp("RepresentativeID");
                oOpenItem.sCurrUnit = oOrder.oMember.get_sProp("CurrUnit");
                oOpenItem.dCurrRate = oOrder.oMember.get_dProp("CurrRate");
                oOpenItem.cInvoice = oPayment.oMember.get_cProp("PaymentSum");
                oOpenItem.cInvoiceInternal = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cInvoice, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, oOpenItem.dCurrRate, "", 0, true);
                oOpenItem.lTaxKey = lTaxKey;

                int lReferenceOrder = 0;
                if (lFincancials == 1 || lFincancials == 2)
                {
                    oOpenItem.cInvoice = -oOpenItem.cInvoice;
                    oOpenItem.cInvoiceInternal = -oOpenItem.cInvoiceInternal;
                    lReferenceOrder = oOrder.oMember.get_lProp("ReferenceOrderID");
                    // The reference order's item carries its number where its type makes one.
                    if (lReferenceOrder > 0)
                    {
                        QueryParams oRef = new QueryParams("OrderID", lReferenceOrder);
                        if (DataMethods.glGetDBValuePQ(oClientInfo, "t.Fincancials", "tdPurchaseOrders o INNER JOIN tdPurchaseOrderTypes t ON t.OrderType=o.OrderType", "o.OrderID=@OrderID", oRef, 0) != 0)
                        {
                            string sRef = DataMethods.gsGetDBValuePQ(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=@OrderID", oRef, "");
                            if (sRef != "") oOpenItem.sOpenItemNr = sRef;
                        }
                    }
                }
                if (oOrder.oMember.get_cProp("OrderSumGross") != 0)
                {
                    oOpenItem.lHasSumCashDiscountable = -1;
                    oOpenItem.cSumInvoicedCashDiscountable = oOpenItem.cInvoice * oOrder.oMember.get_cProp("OrderSumCashDiscountable") / oOrder.oMember.get_cProp("OrderSumGross");
                }
                // Further payments: 4711.1, 4711.2 ...
                if (lPaymentIndex > 0) oOpenItem.sOpenItemNr += "." + lPaymentIndex;
                lPaymentIndex++;

                bool bOK = lReferenceOrder > 0 || bEditBooking ? OICredAccounting.gbAddEditOpenItem(oClientInfo, oOpenItem, lReferenceOrder, ref sMessageError)
                    : OICredAccounting.gbAddNewOpenItem(oClientInfo, oOpenItem, ref sMessageError);
                if (!bOK) return mbError(oClientInfo, sMessageError);
            }
            return true;
        }

        /// <summary>
        /// The order saved back incomplete: its waiting queue entry (one already transferred refuses) and its open items go.
        /// </summary>
        public static bool gbResetPurchaseOrderFinancials(ClientInfo oClientInfo, PurchaseOrder oOrder, int lFincancials)
        {
            string sMessageError = "";
            if (lFincancials == 0) return true;
            if (Editions.gbCheckDBEditions(oClientInfo, "WWS1,KFM") && !AccTransfer.gbDeleteTransferItem(oClientInfo, TransferItemType, oOrder.lOrderID))
                return false;
            return OICredAccounting.gbDeleteOpenItem(oClientInfo, oOrder.lOrderID, true, ref sMessageError) || mbError(oClientInfo, sMessageError);
        }

        private static bool mbError(ClientInfo oClientInfo, string sMessageError)
        {
            if (sMessageError != "") oClientInfo.oErrors.bAdd(sMessageError);
            return false;
        }
    }
}
