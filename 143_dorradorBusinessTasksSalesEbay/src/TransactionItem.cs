using System;
using System.Linq;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Sales.Ebay.Feedbacks;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class TransactionItem
    {
        #region Internal Enum

        /// <summary>
        /// Defines constants that represent the different states (values) that an 
        /// order’s checkout status can hold at any moment in the checkout cycle.
        /// </summary>
        public enum wfCheckoutStatus : int
        {
            /// <summary>
            /// eBay requires new or revised sellers to agree to a minimum set of transaction 
            /// terms (shipping costs, tax rate and return policy) before they can use eBay’s 
            /// Checkout feature. Revised sellers who did not agree to these terms before the 
            /// feature was released will automatically have the terms applied to their payment 
            /// preferences. These default terms will be displayed on the order summary page 
            /// that checkout-enabled buyers view for each checkout transaction created with Buy 
            /// It Now, Second Chance Offer, Item Winner or Accepted Best Offer purchases. 
            /// If a buyer selects the BuyerRequestsTotal checkout status, the seller will receive 
            /// an email requesting confirmation of the terms of the transaction. When the seller responds 
            /// to this request, the buyer will be able to complete the order. 
            /// This enumeration defines the possible states (values) that an order’s checkout status 
            /// can hold while it waits for the seller's confirmation of the terms of the transaction.
            /// NOTE: If a seller has agreed to transaction terms by confirming the seller agreement, the 
            /// BuyerRequestsTotal checkout status is never used. This status can only be reached by an
            /// order where the sender impacted by the SellerAgreement policy has not yet agreed to
            /// transaction terms.
            /// </summary>
            BuyerRequestsTotal = 2,
            /// <summary>
            /// The checkout process is completed. The buyer has completed and submitted the 
            /// checkout form by paying for the transaction via PayPal. Generally, if an order 
            /// has a status of CheckoutComplete, it means that the buyer paid for the purchase 
            /// through PayPal at the time of the checkout (although in rare cases an order could
            /// have a status of CheckoutComplete even if the PayPal payment attempt is still 
            /// in process). If you place a test order to verify the end to end checkout experience, 
            /// the order’s checkout status is initially pending. After some time the status is 
            /// updated to CheckoutComplete.
            /// </summary>
            CheckoutComplete = 0,
            /// <summary>
            /// The order was created in the Sell Your Item flow, but neither the buyer nor seller 
            /// has taken any action to initiate the checkout process, such as a the buyer submitting 
            /// the payment information or the seller requesting that the buyer issue payment.
            /// </summary>
            CheckoutInComplete = 1,
            /// <summary>
            /// The seller has confirmed the Seller’s Transaction Terms, which include shipping 
            /// and payment terms, in Sell Your Item. This enumerated data type defines the possible 
            /// states (values) that an order’s checkout status can hold after a seller that 
            /// received a seller agreement notification has acknowledged the notification by 
            /// reviewing and confirming the Seller’s Transaction Terms. Once the seller has 
            /// confirmed the terms, the order waits for the buyer to submit the payment information.
            /// NOTE: If a seller has agreed to transaction terms by confirming the seller agreement, 
            /// the BuyerRequestsTotal checkout status is never used. Only
            /// sellers who have not agreed to transaction terms will use the BuyerRequestsTotal
            /// checkout status.
            /// </summary>
            SellerResponded = 3,
        }

        /// <summary>
        /// Defines constants that represent the different payment methods that 
        /// can be used to pay for an order.
        /// </summary>
        /// <remarks>This list can be expanded at any time.</remarks>
        public enum wfPaymentMethodUsed : int
        {
            /// <summary>
            /// The buyer paid via American Express.
            /// </summary>
            AmEx = 2,
            /// <summary>
            /// The buyer paid with cash in person.
            /// </summary>
            CashInPerson = 22,
            /// <summary>
            /// The buyer paid cash at the time of pickup.
            /// </summary>
            CashOnPickup = 12,
            /// <summary>
            /// The buyer paid upon delivery.
            /// </summary>
            COD = 6,
            /// <summary>
            /// This value indicates that the seller has acknowledged receipt of funds which were deposited into the PayPal account.
            /// </summary>
            MoneyXferAccepted = 13,
            /// <summary>
            /// This value indicates that the seller has received notification from the PayPal system 
            /// that the buyer deposited funds into the account.
            /// </summary>
            MoneyXferAcceptedInCheckout = 14,
            /// <summary>
            /// The buyer paid in something other than Paypal, MonetaryTransferAccepted, 
            /// or CashOnPickup. If the buyer paid by this method, the seller should 
            /// indicate the type of payment only if the seller accepts other forms of
            /// payment such as money orders, in which case, the Payment Instructions in the 
            /// listing should also be detailed. If the seller accepts other forms of payment, 
            /// the seller should use PaymentInstructions to specify how Other forms of payment are handled.
            /// </summary>
            Other = 9,
            /// <summary>
            /// No payment method is known.
            /// </summary>
            None = 0,
            /// <summary>
            /// This value indicates that the Buyer submitted the PayPal payment or that the 
            /// seller has desdignated an e-mail address in the "Pay For This Item" flow within 
            /// his disk listing form. In either case, payment was or will be made through PayPal.
            /// </summary>
            PayPal = 10,
            /// <summary>
            /// The buyer paid through VISA or MasterCard.
            /// </summary>
            VisaMC = 7,
            /// <summary>
            /// The buyer paid with a credit card.
            /// </summary>
            CreditCard = 34,
            /// <summary>
            /// The buyer paid with their credit card in the eBay checkout.
            /// </summary>
            IntegratedMerchantCreditCard = 26
        }

        #endregion

        #region Properties

        private ListedItem moItem;
        private String msBuyerMessage;
        private Boolean mbFeedbackReceived;
        private String msFeedbackReceivedMessage;
        private Boolean mbFeedbackLeft;
        private String msFeedbackLeftMessage;
        private wfFeedbackCommentType moFeedbackLeftCommentType;
        private wfFeedbackCommentType moFeedbackReceivedCommentType;
        private VariationType moVariation;
        private DateTime mdtPaidTime;
        private DateTime mdtCreateTime;
        private String msPayPalEMail;
        private Int32 mlQuantityPurchased;
        private DateTime mdtShippedTime;
        private Decimal mcAmountPaid;
        private User moBuyer;
        private String msTransactionID;
        private Decimal mcTransactionPrice;
        private String msTransactionPriceCurrency;
        private wfCheckoutStatus moCheckoutStatus;
        private wfPaymentMethodUsed moPaymentMethodUsed;
        private DateTime mdtLastTimeModified;
        private Int32 mlOrderID;
        private Boolean mbPaid;
        private Boolean mbShipped;
        private Address moShippingAddress;
        private String msSelectedShippingService;
        private String msSelectedShippingServiceDesc;
        private Decimal mcSelectedShippingServicePrice;
        private String msSelectedShippinServicePriceCurrency;

        /// <summary>
        /// Gettet for oItem
        /// </summary>
        public ListedItem oItem
        {
            get { return moItem; }
            set { moItem = value; }
        }
        /// <summary>
        /// Gettet for sBuyerMessage
        /// </summary>
        public String sBuyerMessage
        {
            get { return msBuyerMessage; }
        }
        /// <summary>
        /// Gettet for bFeedbackReceived
        /// </summary>
        public Boolean bFeedbackReceived
        {
            get { return mbFeedbackReceived; }
        }
        /// <summary>
        /// Gettet for sFeedbackReceivedMessage
        /// </summary>
        public String sFeedbackReceivedMessage
        {
            get { return msFeedbackReceivedMessage; }
        }
        /// <summary>
        /// Gettet for bFeedbackLeft
        /// </summary>
        public Boolean bFeedbackLeft
        {
            get { return mbFeedbackLeft; }
        }
        /// <summary>
        /// Gettet for sFeedbackLeftMessage
        /// </summary>
        public String sFeedbackLeftMessage
        {
            get { return msFeedbackLeftMessage; }
        }
        /// <summary>
        /// Gettet for oFeedbackLeftCommentType
        /// </summary>
        public wfFeedbackCommentType oFeedbackLeftCommentType
        {
            get { return moFeedbackLeftCommentType; }
        }
        /// <summary>
        /// Gettet for oFeedbackReceivedCommentType
        /// </summary>
        public wfFeedbackCommentType oFeedbackReceivedCommentType
        {
            get { return moFeedbackReceivedCommentType; }
        }
        /// <summary>
        /// Gettet for oVariation
        /// </summary>
        public VariationType oVariation
        {
            get { return moVariation; }
        }
        /// <summary>
        /// Gettet for dtPaidTime
        /// </summary>
        public DateTime dtPaidTime
        {
            get { return mdtPaidTime; }
        }
        /// <summary>
        /// Gettet for dtCreateTime
        /// </summary>
        public DateTime dtCreateTime
        {
            get { return mdtCreateTime; }
        }
        /// <summary>
        /// Gettet for sPayPalEMail
        /// </summary>
        public String sPayPalEMail
        {
            get { return msPayPalEMail; }
        }
        /// <summary>
        /// Gettet for lQuantityPurchased
        /// </summary>
        public Int32 lQuantityPurchased
        {
            get { return mlQuantityPurchased; }
        }
        /// <summary>
        /// Gettet for dtShippedTime
        /// </summary>
        public DateTime dtShippedTime
        {
            get { return mdtShippedTime; }
        }
        /// <summary>
        /// Gettet for cAmountPaid
        /// </summary>
        public Decimal cAmountPaid
        {
            get { return mcAmountPaid; }
        }
        /// <summary>
        /// Gettet for oBuyer
        /// </summary>
        public User oBuyer
        {
            get { return moBuyer; }
        }
        /// <summary>
        /// Gettet for sTransactionID
        /// </summary>
        public String sTransactionID
        {
            get { return msTransactionID; }
        }
        /// <summary>
        /// Gettet for cTransactionPrice
        /// </summary>
        public Decimal cTransactionPrice
        {
            get { return mcTransactionPrice; }
        }
        /// <summary>
        /// Gettet for sTransactionPriceCurrency
        /// </summary>
        public String sTransactionPriceCurrency
        {
            get { return msTransactionPriceCurrency; }
        }
        /// <summary>
        /// Gettet for oCheckoutStatus
        /// </summary>
        public wfCheckoutStatus oCheckoutStatus
        {
            get { return moCheckoutStatus; }
        }
        /// <summary>
        /// Gettet for oPaymentMethodUsed
        /// </summary>
        public wfPaymentMethodUsed oPaymentMethodUsed
        {
            get { return moPaymentMethodUsed; }
        }
        /// <summary>
        /// Gettet for dtLastTimeModified
        /// </summary>
        public DateTime dtLastTimeModified
        {
            get { return mdtLastTimeModified; }
        }
        /// <summary>
        /// Gettet for lOrderID
        /// </summary>
        public Int32 lOrderID
        {
            get { return mlOrderID; }
        }
        /// <summary>
        /// Gettet for bPaid
        /// </summary>
        public Boolean bPaid
        {
            get { return mbPaid; }
        }
        /// <summary>
        /// Gettet for bShipped
        /// </summary>
        public Boolean bShipped
        {
            get { return mbShipped; }
        }
        /// <summary>
        /// Gettet for oShippingAddress
        /// </summary>
        public Address oShippingAddress
        {
            get { return moShippingAddress; }
        }

        public String sSelectedShippingService
        {
            get { return msSelectedShippingService; }
        }

        public String sSelectedShippingServiceDesc
        {
            get { return msSelectedShippingServiceDesc; }
        }

        public Decimal cSelectedShippingServicePrice
        {
            get { return mcSelectedShippingServicePrice; }
        }

        public String sSelectedShippingServicePriceCurrency
        {
            get { return msSelectedShippinServicePriceCurrency; }
        }

        #endregion

        #region OurMethods

        /// <summary>
        /// Gets Details about a transaction with an ItemID and TransactionID
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        public Boolean gbInitializeItemTransactionType(ClientInfo oClientInfo, TransactionType oTransactionType)
        {
            Int32 lSiteId = ToolFunctions.glGetCurrentSiteId(oClientInfo);
            if (oTransactionType.TransactionID != null)
                msTransactionID = oTransactionType.TransactionID;

            if (oTransactionType.Variation != null)
            {
                moVariation = oTransactionType.Variation;
            }
            if (oTransactionType.BuyerMessage != null)
                msBuyerMessage = oTransactionType.BuyerMessage;
            if (oTransactionType.Status != null)
            {
                if (oTransactionType.Status.CheckoutStatusSpecified)
                    moCheckoutStatus = (wfCheckoutStatus)oTransactionType.Status.CheckoutStatus;

                if (oTransactionType.Status.PaymentMethodUsedSpecified)
                {
                    try
                    {
                        moPaymentMethodUsed = (wfPaymentMethodUsed)oTransactionType.Status.PaymentMethodUsed;
                    }
                    catch
                    {
                        moPaymentMethodUsed = wfPaymentMethodUsed.None;
                    }
                }
                if (oTransactionType.Status.LastTimeModifiedSpecified)
                    mdtLastTimeModified = oTransactionType.Status.LastTimeModified;
            }
            else
            {
                moCheckoutStatus = wfCheckoutStatus.CheckoutInComplete;
                moPaymentMethodUsed = wfPaymentMethodUsed.None;
            }
            if (oTransactionType.CreatedDateSpecified)
                mdtCreateTime = oTransactionType.CreatedDate;

            if (oTransactionType.FeedbackReceived != null)
            {
                mbFeedbackReceived = true;
                msFeedbackReceivedMessage = oTransactionType.FeedbackReceived.CommentText;
                if (oTransactionType.FeedbackReceived.CommentTypeSpecified)
                    moFeedbackReceivedCommentType = (wfFeedbackCommentType)oTransactionType.FeedbackReceived.CommentType;
            }
            else
                moFeedbackReceivedCommentType = wfFeedbackCommentType.None;

            if (oTransactionType.FeedbackLeft != null)
            {
                mbFeedbackLeft = true;
                msFeedbackLeftMessage = oTransactionType.FeedbackLeft.CommentText;
                if (oTransactionType.FeedbackLeft.CommentTypeSpecified)
                    moFeedbackLeftCommentType = (wfFeedbackCommentType)oTransactionType.FeedbackLeft.CommentType;
            }
            else
                moFeedbackLeftCommentType = wfFeedbackCommentType.None;

            if (oTransactionType.PaidTimeSpecified)
                mdtPaidTime = oTransactionType.PaidTime;

            if (oTransactionType.QuantityPurchasedSpecified)
                mlQuantityPurchased = oTransactionType.QuantityPurchased;

            if (oTransactionType.ShippedTimeSpecified)
                mdtShippedTime = oTransactionType.ShippedTime;

            if (oTransactionType.AmountPaid != null)
                mcAmountPaid = DataTypeFunctions.gcCCur(oTransactionType.AmountPaid.Value);

            if (oTransactionType.Buyer != null)
            {
                moBuyer = new User(oTransactionType.Buyer, oTransactionType.PayPalEmailAddress);
                if (oTransactionType.Buyer.BuyerInfo != null && oTransactionType.Buyer.BuyerInfo.ShippingAddress != null)
                {
                    Address oShippingAddress = new Address();
                    oShippingAddress.gbInitializeAddressType(oTransactionType.Buyer.BuyerInfo.ShippingAddress);
                    moShippingAddress = oShippingAddress;
                }
            }

            if (oTransactionType.TransactionPrice != null)
            {
                mcTransactionPrice = DataTypeFunctions.gcCCur(oTransactionType.TransactionPrice.Value);
                msTransactionPriceCurrency = Enum.GetName(typeof(CurrencyCodeType), oTransactionType.TransactionPrice.currencyID);
            }

            if (oTransactionType.Item != null)
            {
                if (!string.IsNullOrEmpty(oTransactionType.Item.ItemID) && !string.IsNullOrEmpty(oTransactionType.TransactionID))
                {
                    FastRecordset oFrsCheckPaid = DataMethods.gfrsGetFastRecordset(oClientInfo,
                        "Paid,Shipped,OrderID,SendFeedback",
                        "tdebayItems",
                        "ItemID=" + DataTools.gsStr2Sql(oTransactionType.Item.ItemID) +
                        " AND TransactionID=" + DataTools.gsStr2Sql(oTransactionType.TransactionID),
                        "",
                        "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (oFrsCheckPaid.EOF == false)
                    {
                        mbPaid = oFrsCheckPaid[0].bValue;
                        mbShipped = oFrsCheckPaid[1].bValue;
                        mlOrderID = oFrsCheckPaid[2].lValue;
                        mbFeedbackLeft = oFrsCheckPaid[3].bValue;
                    }
                    oFrsCheckPaid.Close();
                }
                moItem = new ListedItem();
                if (!moItem.gbInitializeItemItemType(oClientInfo, oTransactionType.Item))
                    return false;
            }

            if (oTransactionType.ShippingServiceSelected != null)
            {
                msSelectedShippingService = oTransactionType.ShippingServiceSelected.ShippingService;
                msSelectedShippingServiceDesc = DataMethods.gsGetDBValue(oClientInfo, "ServiceDesc", "tdebayShippingServices", "SiteID=" + lSiteId.ToString() + " AND ServiceName=" + DataTools.gsStr2Sql(msSelectedShippingService));
                if (oTransactionType.ShippingServiceSelected.ShippingServiceCost != null)
                {
                    mcSelectedShippingServicePrice = DataTypeFunctions.gcCCur(oTransactionType.ShippingServiceSelected.ShippingServiceCost.Value);
                    msSelectedShippinServicePriceCurrency = Enum.GetName(typeof(CurrencyCodeType), oTransactionType.ShippingServiceSelected.ShippingServiceCost.currencyID);
                }
            }
            return true;
        }

        #endregion
    }
}
