/*
 * Keeps one eBay listing draft for a product: listing settings, payment and return options,
 * images, shipment conditions, fees, variations and item specifics. An item is filled by
 * gbInitializeProductItem from product data, by gbInitializeXmlItem from XML that gsXml produced,
 * or by gbInitializeTemplateItem from a stored template. Those initializers also set the client
 * context that the lazy category descriptions, placeholder replacement and image refresh use
 * later. goGetItemType turns the state into the eBay API ItemType: it replaces $…$ placeholders in
 * the description, maps shipment conditions to services valid on the current site and builds
 * picture URLs. gbEbayAddVariations writes one temp-table row per matching variant.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    ///=================================================================================================
    /// <summary>   eBay Artikel.
    /// </summary>
    ///-------------------------------------------------------------------------------------------------
    public class Item
    {
        /// <summary>
        /// Created on first read of oShipmentConditions and holds ShipmentCondition objects. Their
        /// order sets the shipping priorities in goGetItemType. gbInitializeProductItem replaces
        /// the collection with the product's delivery collection, gbSetItemShipmentConditions
        /// replaces it on the item passed in, and gbInitializeXmlItem appends to it without
        /// clearing it first.
        /// </summary>
        private Collection moShipmentConditions;
        /// <summary>
        /// Image objects, created on first read of oImages. Their order is the order of the
        /// PictureURL entries sent to eBay. goSetItemImages, gbSetItemImages,
        /// gRefreshImagesFromDescription (which keys entries by document id as text) and the XML
        /// loader (which uses empty keys) all fill it.
        /// </summary>
        private Collection moImages;
        /// <summary>
        /// Fee objects. gbSetItemFees replaces the whole list, gbInitializeXmlItem appends to it,
        /// and gsXml writes it only when the full XML is requested.
        /// </summary>
        private Collection moFees;

        /// <summary>
        /// Client context for members that take no client argument: the lazy category descriptions,
        /// sDescriptionPlaceholdersReplaced, gsGetDescriptionPlaceholdersReplaced and
        /// gRefreshImagesFromDescription. Only gbInitializeXmlItem and gbInitializeProductItem
        /// assign it, directly or through the template and default initializers, so one of them has
        /// to run before those members are used.
        /// </summary>
        private Sys.Data.ClientInfo moClientInfo;

        private string msTitle;
        private string msSKU;
        private string msSite;
        private string msSubTitle;
        private string msDescription;
        private string msPrimaryCategoryID;
        private string msSecondaryCategoryID;
        /// <summary>
        /// Cached full category path for the primary category. The sPrimaryCategoryID setter
        /// empties it. The sPrimaryCategoryDesc getter refills it from
        /// Categories.gsGetCategoryFullPath only when it is empty, an id is set and moClientInfo
        /// exists. Otherwise the getter returns the empty value and tries again on the next read.
        /// The secondary description field follows the same scheme with the secondary id.
        /// </summary>
        private string msPrimaryCategoryDesc;
        private string msSecondaryCategoryDesc;
        /// <summary>
        /// Serialized attribute parameters that DynamicObjectTools.gbInit loads in goGetItemType.
        /// The vcsid property inside selects the category specific passed to AttributeParser. An
        /// empty string means no attribute set comes from this slot.
        /// </summary>
        private string msPrimaryAttributeParams;
        private string msSecondaryAttributeParams;
        /// <summary>
        /// Product whose data feeds placeholder replacement, the picture queries and delivery cost
        /// lookups. msReplacePlaceholder and gRefreshImagesFromDescription read this field, not a
        /// parameter, so it must be set before either runs.
        /// </summary>
        private int mlProductID;
        /// <summary>
        /// moGetShippmentCondition passes this to the delivery cost lookup. gbInitializeProductItem
        /// uses its own variant argument for prices and deliveries but does not store it here.
        /// </summary>
        private int mlVariantID;
        /// <summary>
        /// Start price as a decimal. goGetItemType converts it to double for the API, and
        /// gbInitializeProductItem sets it to at least 1.
        /// </summary>
        private decimal mcStartPrice;
        /// <summary>
        /// Quantity sent to eBay. A value above 1 also forces fixed-price mode and clears Buy It
        /// Now whenever bFixedPriceItem is read.
        /// </summary>
        private int mlQuantity;
        /// <summary>
        /// Sent as QuantityAvailable, but gsXml does not write it, so a save and reload through
        /// gbInitializeXmlItem does not keep it.
        /// </summary>
        private int mlQuantityAvailable;
        private string msUnit;
        /// <summary>
        /// A reserve price of 0 means no reserve: goGetItemType then leaves ReservePrice null.
        /// </summary>
        private decimal mcReservePrice;
        private bool mbBuyItNow;
        private bool mbFixedPriceItem;
        private decimal mcBuyItNowPrice;
        /// <summary>
        /// Free text. If its first space-separated token converts to a non-zero number,
        /// goGetItemType turns it into eBay's Days_&lt;n&gt; code; otherwise it is sent unchanged.
        /// </summary>
        private string msListingDuration;
        /// <summary>
        /// When false, goGetItemType sends sPlanningDate and sPlanningTime, joined by a space, as
        /// ScheduleTime. When true, no schedule is sent and both planning fields are ignored.
        /// </summary>
        private bool mbImmediateStart;
        /// <summary>
        /// Date part of the scheduled start, kept as text. gbInitializeProductItem sets today's
        /// date formatted by gsFormatDate, and the time field to 18:00:00.
        /// </summary>
        private string msPlanningDate;
        private string msPlanningTime;
        /// <summary>
        /// Response end time, acknowledgment code and upload timestamp are plain holders. gsXml and
        /// gbInitializeXmlItem do not carry them, so they are lost on an XML round trip.
        /// </summary>
        private System.DateTime mdResponseEndTime;
        private com.ebay.developer.AckCodeType ackField;
        private System.DateTime mdUploadTimestamp;
        /// <summary>
        /// Adds PayPal to the payment methods and sends sPayPalEMail with it.
        /// gbInitializeProductItem turns it on exactly when an address is configured.
        /// </summary>
        private bool mbPayPal;
        private bool mbMoneyXferAcceptedInCheckout;
        private bool mbCCAccepted;
        /// <summary>
        /// When true, goGetItemType leaves out quantity, prices, UUID and EAN. gbEbayAddVariations
        /// then takes prices and quantities from the eBay variation data instead of the product
        /// variants. It is serialized as the VariantsSet element.
        /// </summary>
        private bool mgbAddWizardVariantsSet;
        private bool mbCOD;
        private bool mbCashOnPickup;
        /// <summary>
        /// Each true payment flag adds one entry to PaymentMethods. There are six flags, which
        /// matches the fixed capacity of the temporary array in goGetItemType.
        /// </summary>
        private bool mbPaymentSeeDescription;
        private string msPayPalEMail;
        /// <summary>
        /// Sum of the kept fees, computed by gbSetItemFees. msFeeSumCurrUnit holds the currency
        /// name of the first kept fee, or stays empty when no fee was kept.
        /// </summary>
        private decimal mcFeeSum;
        private string msFeeSumCurrUnit;
        /// <summary>
        /// Sent as UUID only when non-empty and only when gbAddWizardVariantsSet is false. gsXml
        /// does not write it.
        /// </summary>
        private string msUUID;
        private string msRefunds;
        private string msReturnsAccepted;
        /// <summary>
        /// An empty value reads as Days_14: the sReturnsWithin getter returns that default without
        /// storing it. gsXml writes the default explicitly, so it is stored after a reload.
        /// </summary>
        private string msReturnsWithin;
        /// <summary>
        /// An empty value reads as EUBuyer_CancelRightsUnder40. The getter supplies the default on
        /// each read, and gsXml writes it out so a reloaded item holds it explicitly.
        /// </summary>
        private string msShippingCostPaidByOption;
        /// <summary>
        /// The lDispatchTimeMax getter stores and returns 1 when it finds 0. The default therefore
        /// reaches eBay and the XML, and a stored 0 never comes back out of the property.
        /// </summary>
        private int mlDispatchTimeMax;
        /// <summary>
        /// Kept as text. goGetItemType converts it with glCInt and always marks ConditionID as
        /// specified, whatever the conversion returns.
        /// </summary>
        private string msConditionID;
        /// <summary>
        /// Converted with Convert.ToInt64 in goGetItemType, so text that is not an integer throws
        /// FormatException there. The second store category is sent only when this first one is
        /// set.
        /// </summary>
        private string msStoreCategoryID;
        private string msStoreCategory2ID;
        private bool mbEbayPlus;
        private bool mbBestOfferEnabled;
        /// <summary>
        /// goGetItemType puts the minimum and auto-accept best offer prices into ListingDetails
        /// only when bBestOfferEnabled is true and the price is above zero.
        /// </summary>
        private decimal mcMinimumBestOfferPrice;
        private decimal mcBestOfferAutoAcceptPrice;
        /// <summary>
        /// VAT details, including bRestrictedToBusiness and msVATPercent, are sent only when this
        /// flag is true.
        /// </summary>
        private bool mbBusinessSeller;
        private bool mbRestrictedToBusiness;
        /// <summary>
        /// VAT percentage kept as text. It is converted with gcCCur and cast to float when sent.
        /// gbInitializeProductItem and the template initializer fill it from the tax rate of the
        /// product's taxation code at the current time.
        /// </summary>
        private string msVATPercent;
        private string msEAN;
        /// <summary>
        /// Name/value store for eBay item specifics, created on first use. Each property becomes
        /// one NameValueList in both goGetItemType and gsXml.
        /// </summary>
        private DynamicObject moItemSpecifics;
        /// <summary>
        /// Name of the main picture placeholder, written $ProductPrimaryPicture$ in the
        /// description. msReplacePlaceholder uses the same name as the key for the main picture
        /// link.
        /// </summary>
        private string msProductMainPicture = "ProductPrimaryPicture";
        /// <summary>
        /// Prefix of the secondary picture placeholders. The n-th picture, counted from 0 in query
        /// order, appears as $ProductSecondaryPicture_n$ in the description and as the key
        /// ProductSecondaryPicture_n in the replacement table.
        /// </summary>
        private string msProductSecondaryPicture = "ProductSecondaryPicture_";
        /// <summary>
        /// True only while gbInitializeXmlItem runs. It stops the bImagesFromDescription setter
        /// from rebuilding oImages with database lookups in the middle of loading; the images
        /// stored in the XML are loaded afterwards instead.
        /// </summary>
        private bool mbItemInitializing = false;

        /// <summary>
        /// Whether oImages is derived from the picture placeholders in the description. Changing it
        /// through the property triggers gRefreshImagesFromDescription unless an XML load is in
        /// progress.
        /// </summary>
        private bool mbImagesFromDescription;


        /// <summary>   Gets or sets the shipment conditions. </summary>
        ///
        /// <value> The shipment conditions. </value>
        public Collection oShipmentConditions { get { if (moShipmentConditions == null) { moShipmentConditions = new Collection(); }; return moShipmentConditions; } set { moShipmentConditions = value; } }
        /// <summary>   Gets or sets the images. </summary>
        ///
        /// <value> The images. </value>
        public Collection oImages { get { if (moImages == null) { moImages = new Collection(); }; return moImages; } set { moImages = value; } }
        /// <summary>   Gets or sets the fees. </summary>
        ///
        /// <value> The fees. </value>
        public Collection oFees { get { if (moFees == null) { moFees = new Collection(); }; return moFees; } set { moFees = value; } }

        /// <summary>   Gets or sets the title. </summary>
        ///
        /// <value> The title. </value>
        public string sTitle { get { return msTitle; } set { msTitle = value; } }

        /// <summary>   Gets or sets the SKU. </summary>
        ///
        /// <value> The SKU. </value>
        public string sSKU { get { return msSKU; } set { msSKU = value; } }

        /// <summary>   Gets or sets the site. </summary>
        ///
        /// <value> The site. </value>
        public string sSite { get { return msSite; } set { msSite = value; } }

        /// <summary>   Gets or sets the sub title. </summary>
        ///
        /// <value> The sub title. </value>
        public string sSubTitle { get { return msSubTitle; } set { msSubTitle = value; } }

        /// <summary>   Gets or sets the detailed description of the s. </summary>
        ///
        /// <value> The s description. </value>
        public string sDescription { get { return msDescription; } set { msDescription = value; } }

        /// <summary>   Gets the detailed description where the placeholders to be replaced. </summary>
        ///
        /// <value> The replaced s description. </value>
        public string sDescriptionPlaceholdersReplaced { get { return msReplacePlaceholder(moClientInfo, sDescription); } }

        /// <summary>   Gets or sets the s primary category i ds. </summary>
        ///
        /// <value> The s primary category i ds. </value>
        public string sPrimaryCategoryID { get { return msPrimaryCategoryID; } set { msPrimaryCategoryDesc = string.Empty; msPrimaryCategoryID = value; } }

        /// <summary>   Gets or sets the secondary category identifier. </summary>
        ///
        /// <value> The secondary category identifier. </value>
        public string sSecondaryCategoryID { get { return msSecondaryCategoryID; } set { msSecondaryCategoryDesc = string.Empty; msSecondaryCategoryID = value; } }

        /// <summary>   Gets the s primary category desc. </summary>
        ///
        /// <value> The s primary category desc. </value>
        public string sPrimaryCategoryDesc { get { if (string.IsNullOrEmpty(msPrimaryCategoryDesc) && !string.IsNullOrEmpty(msPrimaryCategoryID) && moClientInfo != null) { msPrimaryCategoryDesc = Categories.gsGetCategoryFullPath(moClientInfo, msPrimaryCategoryID); }; return msPrimaryCategoryDesc; } }

        /// <summary>   Gets the s secondary category desc. </summary>
        ///
        /// <value> The s secondary category desc. </value>
        public string sSecondaryCategoryDesc { get { if (string.IsNullOrEmpty(msSecondaryCategoryDesc) && !string.IsNullOrEmpty(msSecondaryCategoryID) && moClientInfo != null) { msSecondaryCategoryDesc = Categories.gsGetCategoryFullPath(moClientInfo, msSecondaryCategoryID); }; return msSecondaryCategoryDesc; } }

        /// <summary>   Gets or sets the s primary attribute parameters. </summary>
        ///
        /// <value> The s primary attribute parameters. </value>
        public string sPrimaryAttributeParams { get { return msPrimaryAttributeParams; } set { msPrimaryAttributeParams = value; } }

        /// <summary>   Gets or sets the s secondary attribute parameters. </summary>
        ///
        /// <value> The s secondary attribute parameters. </value>
        public string sSecondaryAttributeParams { get { return msSecondaryAttributeParams; } set { msSecondaryAttributeParams = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the product i d. </summary>
        ///
        /// <value> The product i d. </value>
        ///-------------------------------------------------------------------------------------------------
        public int lProductID { get { return mlProductID; } set { mlProductID = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets the variant i d. </summary>
        ///
        /// <value> The variant i d. </value>
        ///-------------------------------------------------------------------------------------------------
        public int lVariantID { get { return mlVariantID; } set { mlVariantID = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets the start price. </summary>
        ///
        /// <value> The start price. </value>
        ///-------------------------------------------------------------------------------------------------
        public decimal cStartPrice { get { return mcStartPrice; } set { mcStartPrice = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the quantity. </summary>
        ///
        /// <value> The quantity. </value>
        ///-------------------------------------------------------------------------------------------------
        public int lQuantity { get { return mlQuantity; } set { mlQuantity = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the quantity available. </summary>
        ///
        /// <value> The quantity available. </value>
        ///-------------------------------------------------------------------------------------------------
        public int lQuantityAvailable { get { return mlQuantityAvailable; } set { mlQuantityAvailable = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the sales unit. </summary>
        ///
        /// <value> The unit. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sUnit { get { return msUnit; } set { msUnit = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the reserve price. </summary>
        ///
        /// <value> The reserve price. </value>
        ///-------------------------------------------------------------------------------------------------
        public decimal cReservePrice { get { return mcReservePrice; } set { mcReservePrice = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the l buy item now. </summary>
        ///
        /// <value> The l buy item now. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bBuyItNow { get { return mbBuyItNow; } set { mbBuyItNow = value; } }

        /// <summary>   Gets or sets the l fixed price item. </summary>
        ///
        /// <value> The l fixed price item. </value>
        public bool bFixedPriceItem
        {
            get
            {
                // Reading this property changes state: with lQuantity above 1 it switches on
                // fixed-price mode and clears Buy It Now. Example: lQuantity 3 and bBuyItNow true
                // give, after one read, bFixedPriceItem true and bBuyItNow false. Callers that
                // read bBuyItNow first still see the old value.
                if (lQuantity > 1) { mbBuyItNow = false; mbFixedPriceItem = true; }
                return mbFixedPriceItem;
            }
            // The setter stores the value as given. While lQuantity exceeds 1, the next read
            // overrides it with true.
            set { mbFixedPriceItem = value; }
        }

        ///=================================================================================================
        /// <summary>   Gets or sets the buy item now. </summary>
        ///
        /// <value> The buy item now. </value>
        ///-------------------------------------------------------------------------------------------------
        public decimal cBuyItNowPrice { get { return mcBuyItNowPrice; } set { mcBuyItNowPrice = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets the listing duration. </summary>
        ///
        /// <value> The listing duration. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sListingDuration { get { return msListingDuration; } set { msListingDuration = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the l immediate start. </summary>
        ///
        /// <value> The l immediate start. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bImmediateStart { get { return mbImmediateStart; } set { mbImmediateStart = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the planning date. </summary>
        ///
        /// <value> The planning date. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sPlanningDate { get { return msPlanningDate; } set { msPlanningDate = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the planning time. </summary>
        ///
        /// <value> The planning time. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sPlanningTime { get { return msPlanningTime; } set { msPlanningTime = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the d response end time. </summary>
        ///
        /// <value> The d response end time. </value>
        ///-------------------------------------------------------------------------------------------------
        public System.DateTime dResponseEndTime { get { return mdResponseEndTime; } set { mdResponseEndTime = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the s ack. </summary>
        ///
        /// <value> The s ack. </value>
        ///-------------------------------------------------------------------------------------------------
        public com.ebay.developer.AckCodeType oAck { get { return ackField; } set { ackField = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets the d upload timestamp. </summary>
        ///
        /// <value> The d upload timestamp. </value>
        ///-------------------------------------------------------------------------------------------------
        public System.DateTime dUploadTimestamp { get { return mdUploadTimestamp; } set { mdUploadTimestamp = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the pay pal. </summary>
        ///
        /// <value> The pay pal. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bPayPal { get { return mbPayPal; } set { mbPayPal = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the money xfer accepted in checkout. </summary>
        ///
        /// <value> The money xfer accepted in checkout. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bMoneyXferAcceptedInCheckout { get { return mbMoneyXferAcceptedInCheckout; } set { mbMoneyXferAcceptedInCheckout = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the cc accepted. </summary>
        ///
        /// <value> The cc accepted. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bCCAccepted { get { return mbCCAccepted; } set { mbCCAccepted = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the g b add wizard variants set. </summary>
        ///
        /// <value> The g b add wizard variants set. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool gbAddWizardVariantsSet { get => mgbAddWizardVariantsSet; set => mgbAddWizardVariantsSet = value; }

        ///=================================================================================================
        /// <summary>   Gets or sets the cod. </summary>
        ///
        /// <value> The cod. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bCOD { get { return mbCOD; } set { mbCOD = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets the cash on pickup. </summary>
        ///
        /// <value> The cash on pickup. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bCashOnPickup { get { return mbCashOnPickup; } set { mbCashOnPickup = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the l payment see description. </summary>
        ///
        /// <value> The l payment see description. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bPaymentSeeDescription { get { return mbPaymentSeeDescription; } set { mbPaymentSeeDescription = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the pay pal e mail. </summary>
        ///
        /// <value> The pay pal e mail. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sPayPalEMail { get { return msPayPalEMail; } set { msPayPalEMail = value; } }
        /// <summary>
        /// Summe der Gebuehren (Bruttobetrag in der Waehrungseinheit des alternativen Angebots)
        /// </summary>
        public decimal cFeeSum { get { return mcFeeSum; } set { mcFeeSum = value; } }
        /// <summary>
        /// Waehrung der Gebuehrensumme (wenn leer wird der Betrag aus einem anderen Angebot also
        /// eBayGermany als USD abgelegt)
        /// </summary>
        public string sFeeSumCurrUnit { get { return msFeeSumCurrUnit; } set { msFeeSumCurrUnit = value; } }
        ///===============================================================================================================
        /// <summary>
        /// Item Tracker - Must be unique for the item to update. Max String = 32 e.g. 191c41ad494fcf4bbc5de256a990727c
        /// </summary>
        public string sUUID { get { return msUUID; } set { msUUID = value; } }
        ///===============================================================================================================
        /// <summary>
        /// Refund Method - Money, Exchange
        /// </summary>
        public string sRefunds { get { return msRefunds; } set { msRefunds = value; } }
        ///===============================================================================================================
        /// <summary>
        /// Accepted Returns - ReturnsAccepted, ReturnsNotAccepted
        /// </summary>
        public string sReturnsAccepted { get { return msReturnsAccepted; } set { msReturnsAccepted = value; } }
        ///===============================================================================================================
        /// <summary>
        /// Days within - 
        /// </summary>
        public string sReturnsWithin { get { if (string.IsNullOrEmpty(msReturnsWithin)) return "Days_14"; else return msReturnsWithin; } set { msReturnsWithin = value; } }
        ///===============================================================================================================
        /// <summary>
        /// Return Shipping Option - Buyer, Seller, See Item Description
        /// </summary>
        public string sShippingCostPaidByOption { get { if (string.IsNullOrEmpty(msShippingCostPaidByOption)) return "EUBuyer_CancelRightsUnder40"; else return msShippingCostPaidByOption; } set { msShippingCostPaidByOption = value; } }
        ///================================================================================================================
        /// <summary>
        /// the maximum amount of time between a successful sale and when the seller notifies the buyer that
        /// their item has shipped (you may indicate one of these values: 0, 1, 2, 3, 4, 5, 10, or 30).
        /// </summary>
        public int lDispatchTimeMax { get { if (mlDispatchTimeMax == 0) { mlDispatchTimeMax = 1; }; return mlDispatchTimeMax; } set { mlDispatchTimeMax = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the condition identifier. </summary>
        ///
        /// <value> The condition identifier. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sConditionID { get { return msConditionID; } set { msConditionID = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the storefront category identifier. </summary>
        ///
        /// <value> The store category identifier. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sStoreCategoryID { get { return msStoreCategoryID; } set { msStoreCategoryID = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the storefront category 2 identifier. </summary>
        ///
        /// <value> The store category 2 identifier. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sStoreCategory2ID { get { return msStoreCategory2ID; } set { msStoreCategory2ID = value; } }

        ///=================================================================================================
        /// <summary>   True if involved in ebay plus. </summary>
        ///
        /// <value> True if the item is part of ebay plus, false if not. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bEbayPlus { get { return mbEbayPlus; } set { mbEbayPlus = value; } }

        ///=================================================================================================
        /// <summary>   True if involved in best ofer enabled. </summary>
        ///
        /// <value> True if the item requested an offer, false if not. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bBestOfferEnabled { get { return mbBestOfferEnabled; } set { mbBestOfferEnabled = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the cMinimumBestOfferPrice </summary>
        ///
        /// <value> The minimum best offer price. </value>
        ///-------------------------------------------------------------------------------------------------
        public decimal cMinimumBestOfferPrice { get { return mcMinimumBestOfferPrice; } set { mcMinimumBestOfferPrice = value; } }

        ///=================================================================================================
        /// <summary>   Gets or sets the cBestOfferAutoAcceptPrice. </summary>
        ///
        /// <value> The best offer auto accept price. </value>
        ///-------------------------------------------------------------------------------------------------
        public decimal cBestOfferAutoAcceptPrice { get { return mcBestOfferAutoAcceptPrice; } set { mcBestOfferAutoAcceptPrice = value; } }

        ///=================================================================================================
        /// <summary>   True if involved in business seller. </summary>
        ///
        /// <value> True if the item is part of business seller, false if not. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bBusinessSeller { get { return mbBusinessSeller; } set { mbBusinessSeller = value; } }
        ///=================================================================================================
        /// <summary>   True if involved in restricted to business. </summary>
        ///
        /// <value> True if the item is restricted to business, false if not. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bRestrictedToBusiness { get { return mbRestrictedToBusiness; } set { mbRestrictedToBusiness = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets value added tax percent. </summary>
        ///
        /// <value> value added tax percent. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sVATPercent { get { return msVATPercent; } set { msVATPercent = value; } }
        ///=================================================================================================
        /// <summary>   Gets or sets ean number. </summary>
        ///
        /// <value> ean number. </value>
        ///-------------------------------------------------------------------------------------------------
        public string sEAN { get { return msEAN; } set { msEAN = value; } }
        ///=================================================================================================
        /// <summary>   the additional item specifics. </summary>
        ///
        /// <value> the additional item specifics. </value>
        ///-------------------------------------------------------------------------------------------------
        public DynamicObject oItemSpecifics { get { if (moItemSpecifics == null) { moItemSpecifics = new DynamicObject(); }; return moItemSpecifics; } set { moItemSpecifics = value; } }
        ///=================================================================================================
        /// <summary>   A value of the ItemSpecific. </summary>
        ///
        /// <value> A value of the ItemSpecifics. </value>
        ///-------------------------------------------------------------------------------------------------
        public string get_oItemSpecific(string sName) { return oItemSpecific(sName); }
        /// <summary>   A value of the ItemSpecific. </summary>
        ///
        /// <value> A value of the ItemSpecifics. </value>
        public string oItemSpecific(string sName)
        {
            // Creates the store on demand, the same way the oItemSpecifics getter does, so a
            // lookup on a fresh item has an object to ask.
            if (moItemSpecifics == null) { moItemSpecifics = new DynamicObject(); }
            // Returns the value as a string, with "" as the default for a name that is not
            // present. goGetItemType relies on this when it fills NameValueList values.
            return moItemSpecifics.get_sProp(sName, "");
        }
        /// <summary>   A value of the ItemSpecific. </summary>
        ///
        /// <value> A value of the ItemSpecifics. </value>
        public void set_oItemSpecific(string sName, object value)
        {
            if (moItemSpecifics == null) { moItemSpecifics = new DynamicObject(); }
            // The XML loader and the item specific dialog both store values through here, so
            // DynamicObject.set_Prop decides how a repeated name is handled.
            moItemSpecifics.set_Prop(sName, value);
        }

        ///=================================================================================================
        /// <summary>   True, if b images from description. </summary>
        ///
        /// <value> True if the article images should be taken from the ebay-article description, false if not. </value>
        ///-------------------------------------------------------------------------------------------------
        public bool bImagesFromDescription
        {
            get { return mbImagesFromDescription; }
            set
            {
                // Only a real change does any work, so assigning the current value again does not
                // rebuild the images.
                if (value != mbImagesFromDescription)
                {
                    mbImagesFromDescription = value;
                    // During XML loading the new flag is stored without a refresh; see
                    // mbItemInitializing.
                    if (mbItemInitializing) return;
                    // Switching to true rebuilds oImages from the description. Switching to false
                    // leaves the current images as they are, because the refresh acts only while
                    // the flag is set.
                    gRefreshImagesFromDescription();
                }
            }
        }


        ///=================================================================================================
        /// <summary>   the product variants. </summary>
        ///
        /// <value> the product variants. </value>
        ///-------------------------------------------------------------------------------------------------
        public com.ebay.developer.VariationsType oVariations { get; set; }

        /// <summary>
        /// Rebuilds oImages from the picture placeholders still present in sDescription, and does
        /// nothing unless bImagesFromDescription is true. The main and secondary pictures are found
        /// with the same queries and numbering as msReplacePlaceholder, so an image added here for
        /// $ProductSecondaryPicture_n$ is the document whose link replaces that placeholder. It
        /// needs moClientInfo and lProductID to be set first.
        /// </summary>
        public void gRefreshImagesFromDescription()
        {
            if (bImagesFromDescription)
            {
                // Delete Collection
                // -----------------
                {
                    Collection tmpForEach5 = oImages;
                    // Empties the collection by removing the first entry until none are left.
                    // Images added earlier by any other route are dropped as well.
                    while (tmpForEach5.Count() > 0)
                    {
                        tmpForEach5.Remove(0);
                    }
                }
                // ------------------

                // refresh main picture if placeholder is still in the description
                string sPicturePlaceHolder = "$" + msProductMainPicture + "$";
                // A positive InStr result means the placeholder occurs in the description. Without
                // it no main picture is added, even if the product has one.
                if (StringFunctions.InStr(-1, sDescription, sPicturePlaceHolder, true) > 0)
                {
                    // Looks up the product's document marked as main picture, limited to image
                    // documents and to the SystemDoc and PrivateDocID conditions. The default 0
                    // comes back when nothing matches, and that skips the image.
                    int lDocumentID = Sys.Data.DataMethods.glGetDBValue(moClientInfo, "ds.DocumentID", "tdDocumentReferences dr JOIN tdDocuments ds ON ds.DocumentID = dr.DocumentID AND dr.IsMainPicture = -1 JOIN tsDocumentTypes dt ON dt.DocumentType = 'Image' AND dt.DocumentTypeID = ds.DocumentType", "dr.TypeID = 2 AND SystemDoc = 0 AND ISNULL(PrivateDocID, 0) < 1 AND dr.ReferenceID = " + lProductID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDocumentID > 0)
                    {
                        // Image-Objekt erstellen
                        // ---------------------------
                        Image oBaseImage = new Image();
                        Image tmpWith5 = oBaseImage;
                        tmpWith5.sImageName = sPicturePlaceHolder;
                        tmpWith5.lDocumentId = lDocumentID;
                        // The key is the document id as text, the same form used for secondary
                        // pictures. A secondary row with the same document id is therefore
                        // recognized as present and not added twice.
                        oImages.Add(oBaseImage, lDocumentID.ToString(), -1, -1);
                        // Image-Objekt -Ende
                        // ---------------------------
                    }
                }

                // refresh secodary pictures if placeholders are still in the description
                string sPictureSecondayPlaceHolder = "$" + msProductSecondaryPicture;
                // Checks only for the prefix; the exact numbered placeholder of each row is
                // checked inside the loop.
                if (StringFunctions.InStr(-1, sDescription, sPictureSecondayPlaceHolder, true) > 0)
                {
                    string sDocIDList = "ds.DocumentID";
                    int lDocCount = 0;
                    Image oBaseImage = null;
                    Sys.Data.Recordset rsSecDocs;
                    // Products with rows in tdWebShopProductDocuments take their pictures from a
                    // query filtered to web shop 1 (or no web shop row) and a non-zero ebay
                    // column, ordered by PosID and DocumentDesc. Other products fall back to their
                    // non-main image references, ordered by document path. This ordering decides
                    // which document gets which number n.
                    if (Sys.Data.DataMethods.gbDBExists(moClientInfo, "ProductID", "tdWebShopProductDocuments", "ProductID = " + lProductID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        rsSecDocs = Sys.Data.DataMethods.grsGetDBRecordset(moClientInfo, sDocIDList, "tdDocuments AS ds INNER JOIN tdDocumentReferences AS dp ON ds.DocumentID = dp.DocumentID AND TypeID = 2 LEFT OUTER JOIN tdWebShopProductDocuments AS wspd ON wspd.DocumentID = dp.DocumentID AND wspd.ProductID = dp.ReferenceID INNER JOIN tsDocumentTypes AS ts ON ts.DocumentTypeID = ds.documentType LEFT JOIN tdDocumentGroups dg ON ds.DocumentGroup = dg.DocumentGroupName", " ISNULL(wspd.WebShopID, 1) = 1 AND ebay <> 0 AND dp.ReferenceID = " + lProductID, "", "PosID, DocumentDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    else
                        rsSecDocs = Sys.Data.DataMethods.grsGetDBRecordset(moClientInfo, sDocIDList, "tdDocumentReferences dr JOIN tdDocuments ds ON ds.DocumentID = dr.DocumentID AND dr.IsMainPicture <> -1 JOIN tsDocumentTypes dt ON dt.DocumentType = 'Image' AND dt.DocumentTypeID = ds.DocumentType", "dr.TypeID = 2 AND SystemDoc = 0 AND ISNULL(PrivateDocID, 0) < 1 AND dr.ReferenceID = " + lProductID, "", "ds.DocumentPath", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // Example: rows with document ids 17, 23 and 41 get the numbers 0, 1 and 2. If
                    // the description contains only $ProductSecondaryPicture_0$ and
                    // $ProductSecondaryPicture_2$, images for 17 and 41 are added, each named
                    // after its placeholder.
                    while (!rsSecDocs.EOF)
                    {
                        sPicturePlaceHolder = "$" + msProductSecondaryPicture + lDocCount.ToString() + "$";
                        // From here on sPictureSecondayPlaceHolder holds the current row's
                        // document id as text. It serves as the collection key and, after glCInt,
                        // as lDocumentId.
                        sPictureSecondayPlaceHolder = rsSecDocs.get_Item(0).sValue;
                        if (StringFunctions.InStr(-1, sDescription, sPicturePlaceHolder, true) > 0)
                        {
                            // Skips a document already in the collection under the same key, for
                            // example the main picture when it also shows up among the secondary
                            // rows.
                            if (!oImages.get_bItemExists(sPictureSecondayPlaceHolder))
                            {
                                // Image-Objekt erstellen
                                // ---------------------------    
                                oBaseImage = new Image();
                                Image tmpWith6 = oBaseImage;
                                tmpWith6.sImageName = sPicturePlaceHolder;
                                tmpWith6.lDocumentId = DataTypeFunctions.glCInt(sPictureSecondayPlaceHolder);
                                oImages.Add(oBaseImage, sPictureSecondayPlaceHolder, -1, -1);
                                // Image-Objekt -Ende
                                // ---------------------------
                            }
                        }
                        rsSecDocs.MoveNext();
                        // The counter advances for every row, including rows whose placeholder is
                        // absent, so the numbering stays tied to row position in the query.
                        lDocCount++;
                    }

                }

            }
        }

        ///=================================================================================================
        /// <summary>   returns full description with all placeholders replaced </summary>
        ///
        /// <param name="sDesc">    the inital field sDescription. </param>
        ///
        /// <returns>   A string? </returns>
        ///-------------------------------------------------------------------------------------------------
        public string gsGetDescriptionPlaceholdersReplaced(string sDesc)
        {
            // PlaceHolder replacen
            // ------------------
            return msReplacePlaceholder(moClientInfo, sDesc);
        }
        ///=================================================================================================
        /// <summary>   Gets the type of the go item. </summary>
        ///-------------------------------------------------------------------------------------------------
        public com.ebay.developer.ItemType goGetItemType(Sys.Data.ClientInfo oClientInfo, bool bOnlyVerify)
        {
            // Lokale Variabeln
            // ------------------
            DynamicObject oEbayProps;
            int lSiteID;
            int lCurrencyID;
            int lcnt;
            int lShippingInternational = 0;
            int lShippingNatiational = 0;
            com.ebay.developer.CountryCodeType oEbayCountryCode;
            com.ebay.developer.ItemType goGetItemType;
            int tmpForEach7;
            com.ebay.developer.BuyerPaymentMethodCodeType[] alPaymentMethods;
            // Lokale Variabeln -Ende
            // ------------------
            oEbayProps = ToolFunctions.goGetebayProperties(oClientInfo);//properties
            // The eBay settings and the current site are read once. The site id drives the site
            // code, the currency lookup and the site mapping of shipment conditions further down.
            lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);//siteid
            // The ItemType is built field by field from this item's state, using the oClientInfo
            // argument throughout rather than moClientInfo. Some property reads here have side
            // effects: bFixedPriceItem can switch the item to fixed price and clear Buy It Now,
            // and lDispatchTimeMax stores 1 in place of 0.
            goGetItemType = new com.ebay.developer.ItemType();
            com.ebay.developer.ItemType tmpWith6 = goGetItemType;
            tmpWith6.Site = ToolFunctions.goGetSiteCodeType(lSiteID);
            tmpWith6.SiteSpecified = true;

            // Looks up the currency name configured as ebayCurrency for this site in
            // tdebayCurrencies. The CurrencyID found is later cast straight to CurrencyCodeType,
            // so the ids in that table must equal the enum's numeric values. No match yields 0,
            // which becomes the enum member with value 0.
            lCurrencyID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CurrencyID", "tdebayCurrencies", "SiteID=" + lSiteID + " AND CurrencyName=" + Sys.Data.DataTools.gsStr2Sql(oEbayProps.get_sProp("ebayCurrency", "")), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);//Waehrung aus ebay - Defintionstabelle auf Basis de eingestellten Waehrung

            // If the country text does not parse, oEbayCountryCode keeps the enum default. That
            // value is still sent, because CountrySpecified is set unconditionally.
            System.Enum.TryParse<com.ebay.developer.CountryCodeType>(oEbayProps.get_sProp("ebayCountry", ""), out oEbayCountryCode);
            tmpWith6.Country = oEbayCountryCode;
            tmpWith6.CountrySpecified = true;
            tmpWith6.PostalCode = oEbayProps.get_sProp("ebayPostalCode", "");
            tmpWith6.Location = oEbayProps.get_sProp("ebayLocation", "");
            // Only the Specified flag of LocalListing depends on the location; LocalListing itself
            // is not assigned here.
            tmpWith6.LocalListingSpecified = !string.IsNullOrEmpty(tmpWith6.Location);
            tmpWith6.Title = sTitle;
            // The description goes out with all $…$ placeholders replaced, using the client passed
            // to this method. The stored sDescription keeps its placeholders, so the item can be
            // rebuilt again later.
            tmpWith6.Description = msReplacePlaceholder(oClientInfo, sDescription);
            tmpWith6.SubTitle = sSubTitle;
            // Casts the database id, as described at the currency lookup. This value tags every
            // amount built below.
            tmpWith6.Currency = ( com.ebay.developer.CurrencyCodeType)lCurrencyID;
            tmpWith6.CurrencySpecified = true;

            // Lokale Variablen
            // ------------------
            int lQuantityAmount, lItemSpecificsAmount;
            // Lokale Variablen -Ende
            // ------------------

            // Wenn direkt ins Angebot hineingeschrieben wird, dann bei Verifizierung nicht beachten
            // ----------------
            if (!gbAddWizardVariantsSet)
            {

                // Quantity and prices are filled only when variations were not set through the
                // wizard. Otherwise Quantity keeps its default of 0, which affects the listing
                // type chosen below.
                tmpWith6.Quantity = lQuantity;
                tmpWith6.QuantityAvailable = lQuantityAvailable;
                tmpWith6.QuantitySpecified = true;

                // Start-Preis aus der Datenbank bezogen
                // --------------------------
                tmpWith6.StartPrice = new com.ebay.developer.AmountType();
                // Every amount carries the item currency found above.
                tmpWith6.StartPrice.currencyID = tmpWith6.Currency;
                tmpWith6.StartPrice.Value = DataTypeFunctions.gdCDbl(cStartPrice); // Vorher Round2. Round2 rundet auf 2 Nachkommastellen ab. Hier rundet das Parsen Zahlen > 0,000000505 auf den naechst hoeherten ganzen Cent auf. Z. B. 0,000000505 > 0,01
                // --------------------------

                // Reserve-Preis aus der Datenbank bezogen
                // --------------------------
                if (cReservePrice != 0)
                {
                    // Reached only for a non-zero reserve price, so an item without a reserve
                    // sends no ReservePrice at all.
                    tmpWith6.ReservePrice = new com.ebay.developer.AmountType();
                    tmpWith6.ReservePrice.currencyID = tmpWith6.Currency;
                    tmpWith6.ReservePrice.Value = DataTypeFunctions.gdCDbl(cReservePrice); // Vorher Round2. Round2 rundet auf 2 Nachkommastellen ab. Hier rundet das Parsen Zahlen > 0,000000505 auf den naechst hoeherten ganzen Cent auf. Z. B. 0,000000505 > 0,01
                }
                // --------------------------

                // Buy-It-Now-Preis aus der Datenbank bezogen
                // --------------------------
                if (bBuyItNow)
                {
                    // The Buy It Now price is sent only when the flag is set and the price is
                    // non-zero. bBuyItNow is read here before bFixedPriceItem is read below, so
                    // with lQuantity above 1 a price can still be set on the first call, before
                    // the getter clears the flag.
                    if (cBuyItNowPrice != 0)
                    {
                        tmpWith6.BuyItNowPrice = new com.ebay.developer.AmountType();
                        tmpWith6.BuyItNowPrice.currencyID = tmpWith6.Currency;
                        tmpWith6.BuyItNowPrice.Value = DataTypeFunctions.gdCDbl(cBuyItNowPrice);  // Vorher Round2. Round2 rundet auf 2 Nachkommastellen ab. Hier rundet das Parsen Zahlen > 0,000000505 auf den naechst hoeherten ganzen Cent auf. Z. B. 0,000000505 > 0,01
                    }
                }
                // --------------------------
                if (!string.IsNullOrEmpty(sUUID)) tmpWith6.UUID = sUUID;
                // The EAN goes into ProductListingDetails, which is created here on first use.
                if (!string.IsNullOrEmpty(sEAN))
                {
                    if (tmpWith6.ProductListingDetails == null) tmpWith6.ProductListingDetails = new com.ebay.developer.ProductListingDetailsType();
                    tmpWith6.ProductListingDetails.EAN = sEAN;
                }
            }

            // Example: sListingDuration "7 days" splits to "7", which converts to 7 and becomes
            // "Days_7". When the first token converts to 0, the stored text is passed through
            // unchanged.
            lQuantityAmount = DataTypeFunctions.glCInt(StringFunctions.Split(sListingDuration, " ")[0]);
            if (Sys.Tools.DataTypeFunctions.glCInt(lQuantityAmount) != 0)
                tmpWith6.ListingDuration = "Days_" + lQuantityAmount;
            else
                tmpWith6.ListingDuration = sListingDuration;

            // Reading bFixedPriceItem first applies its quantity rule, so any lQuantity above 1
            // already yields FixedPriceItem. Otherwise Dutch is chosen from the Quantity already
            // on the ItemType, and Chinese in every remaining case. The type is always marked as
            // specified.
            if (bFixedPriceItem)
                tmpWith6.ListingType = com.ebay.developer.ListingTypeCodeType.FixedPriceItem;
            else if (tmpWith6.Quantity > 1)
                tmpWith6.ListingType = com.ebay.developer.ListingTypeCodeType.Dutch;
            else tmpWith6.ListingType = com.ebay.developer.ListingTypeCodeType.Chinese;
            tmpWith6.ListingTypeSpecified = true;

            // If ImmediateStart = 1 then do not add ScheduleTime
            // --------------------
            if (!bImmediateStart)
            {
                // Joins the two text fields with a space and converts them with gdtCDate, for
                // example the planning date followed by the default time 18:00:00. The result
                // depends on the two fields holding a format gdtCDate accepts.
                tmpWith6.ScheduleTime = DataTypeFunctions.gdtCDate(sPlanningDate + " " + sPlanningTime);
                tmpWith6.ScheduleTimeSpecified = true;
            }
            // --------------------

            // Primary Category
            // --------------------
            tmpWith6.PrimaryCategory = new com.ebay.developer.CategoryType();
            // The primary category is always sent, even with an empty id. The secondary category
            // is sent only when it is non-empty and not "0".
            tmpWith6.PrimaryCategory.CategoryID = sPrimaryCategoryID;
            if (!string.IsNullOrEmpty(sSecondaryCategoryID) && sSecondaryCategoryID != "0")
            {
                tmpWith6.SecondaryCategory = new com.ebay.developer.CategoryType();
                tmpWith6.SecondaryCategory.CategoryID = sSecondaryCategoryID;
            }
            // --------------------

            // Attributes
            // --------------------
            lItemSpecificsAmount = 0;
            // Counts the non-empty attribute parameter strings to size AttributeSetArray: 2 when
            // both are set, 1 when only one is.
            if (!string.IsNullOrEmpty(sPrimaryAttributeParams) && !string.IsNullOrEmpty(sSecondaryAttributeParams))
                lItemSpecificsAmount = 2;
            else if (!string.IsNullOrEmpty(sPrimaryAttributeParams))
                lItemSpecificsAmount = 1;
            else if (!string.IsNullOrEmpty(sSecondaryAttributeParams))
                lItemSpecificsAmount = 1;
            if (lItemSpecificsAmount > 0)
            {
                tmpWith6.AttributeSetArray = new com.ebay.developer.AttributeSetType[lItemSpecificsAmount - 1 + 1];
                DynamicObject oAttributesDef;
                int lFirstCategorySpecific;
                oAttributesDef = new DynamicObject();

                // Primaer Attribute-Satz
                // ----------------
                lFirstCategorySpecific = 0;
                // The counter is reset and reused as the write index. When only the secondary
                // parameters exist, their set therefore lands in slot 0.
                lItemSpecificsAmount = 0;
                if (!string.IsNullOrEmpty(sPrimaryAttributeParams))
                {
                    // Loads the primary parameter string into the shared DynamicObject. Its vcsid
                    // property names the category specific passed to AttributeParser.
                    Sys.Data.DynamicObjectTools.gbInit(oAttributesDef, sPrimaryAttributeParams);
                    lFirstCategorySpecific = oAttributesDef.get_lProp("vcsid", 0);
                    // This property is removed before the set is built, so it never reaches the
                    // attribute set.
                    oAttributesDef.gbRemoveProperty("attr3486_10244");
                    tmpWith6.AttributeSetArray[lItemSpecificsAmount] = AttributeParser.goGetAttributeSet(oClientInfo, oAttributesDef, lFirstCategorySpecific);
                    // Clearing the shared object before the secondary parameters are loaded keeps
                    // primary properties out of the second set.
                    oAttributesDef.gbClear();
                    lItemSpecificsAmount++;
                }
                // Primaer Attribute-Satz - Ende
                // ----------------

                // Sekundaer Attribute-Satz
                // ----------------
                if (!string.IsNullOrEmpty(sSecondaryAttributeParams))
                {
                    Sys.Data.DynamicObjectTools.gbInit(oAttributesDef, sSecondaryAttributeParams);
                    // A second set is built only when its vcsid differs from the primary one; with
                    // equal ids the reserved slot is left unassigned. Without primary parameters,
                    // lFirstCategorySpecific is 0, so any non-zero vcsid qualifies.
                    if (lFirstCategorySpecific != oAttributesDef.get_lProp("vcsid", 0))
                        tmpWith6.AttributeSetArray[lItemSpecificsAmount] = AttributeParser.goGetAttributeSet(oClientInfo, oAttributesDef, oAttributesDef.get_lProp("vcsid", 0));
                }
                // Sekundaer Attribute-Satz - Ende
                // ----------------

            }
            // --------------------

            // ItemSpecifics
            // --------------------
            if (oItemSpecifics.lPropertyCount > 0)
            {
                // Builds one NameValueList per stored specific, in the DynamicObject's property
                // order. Each list holds a single value read back as a string through
                // oItemSpecific. Empty values are sent too, because nothing here filters them.
                tmpWith6.ItemSpecifics = new com.ebay.developer.NameValueListType[oItemSpecifics.lPropertyCount - 1 + 1];
                tmpForEach7 = oItemSpecifics.lPropertyCount - 1;
                for (lcnt = 0; lcnt <= tmpForEach7; lcnt++)
                {
                    com.ebay.developer.NameValueListType oNameValue;
                    oNameValue = new com.ebay.developer.NameValueListType();
                    oNameValue.Name = oItemSpecifics.get_oProperty(lcnt).sName;
                    oNameValue.Value = new string[] { oItemSpecific(oItemSpecifics.get_oProperty(lcnt).sName) };
                    tmpWith6.ItemSpecifics[lcnt] = oNameValue;
                }
            }
            // --------------------

            // Payment-Methods
            // --------------------
            lItemSpecificsAmount = 0;
            // Unused slots keep the enum default value 0, and the copy below skips them.
            // lItemSpecificsAmount is reused here as the count of chosen payment methods.
            alPaymentMethods = new com.ebay.developer.BuyerPaymentMethodCodeType[6]; // GENAU wie die Anzahl der PaymentMethods

            if (bPayPal)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.PayPal;
                // The PayPal address is attached only together with the PayPal method, so an
                // address without the flag is never sent.
                tmpWith6.PayPalEmailAddress = sPayPalEMail;
                lItemSpecificsAmount++;
            }

            if (bCashOnPickup)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.CashOnPickup;
                lItemSpecificsAmount++;
            }

            if (bMoneyXferAcceptedInCheckout)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.MoneyXferAcceptedInCheckout;
                lItemSpecificsAmount++;
            }

            if (bPaymentSeeDescription)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.PaymentSeeDescription;
                lItemSpecificsAmount++;
            }

            if (bCOD)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.COD;
                lItemSpecificsAmount++;
            }

            if (bCCAccepted)
            {
                alPaymentMethods[lItemSpecificsAmount] = com.ebay.developer.BuyerPaymentMethodCodeType.CCAccepted;
                lItemSpecificsAmount++;
            }

            if (lItemSpecificsAmount > 0)
            {
                // The result array is sized to the number of chosen methods and filled from the
                // non-zero slots in this order: PayPal, cash on pickup, money transfer, see
                // description, COD, credit card.
                tmpWith6.PaymentMethods = new com.ebay.developer.BuyerPaymentMethodCodeType[lItemSpecificsAmount - 1 + 1];
                lItemSpecificsAmount = 0;
                foreach (com.ebay.developer.BuyerPaymentMethodCodeType tmpForEach8 in alPaymentMethods)
                {
                    if (tmpForEach8 != 0)
                    {
                        tmpWith6.PaymentMethods[lItemSpecificsAmount] = tmpForEach8;
                        lItemSpecificsAmount++;
                    }
                }
            }
            // --------------------
            
            bool bPictureLinksWOSSL = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebayPictureLinksWithoutSSL", false, 0, 0);
            // The general property ebayPictureLinksWithoutSSL is negated and passed as the SSL
            // argument of gsGetDocumentLink, so picture links use SSL unless that property is set.
            string sPictureURL = string.Empty;
            Image oImg = null;
            int tmpForEach10;
            //Pictureurl
            if (oImages != null && oImages.Count() > 0)
            {
                tmpWith6.PictureDetails = new com.ebay.developer.PictureDetailsType();
                // PictureURL gets one slot per image, in collection order. lItemSpecificsAmount is
                // reused below as the image index.
                tmpWith6.PictureDetails.PictureURL = new string[oImages.Count() - 1 + 1];
                    
                tmpForEach10 = oImages.Count() - 1;
                for (lItemSpecificsAmount = 0; lItemSpecificsAmount <= tmpForEach10; lItemSpecificsAmount++)
                {
                    oImg = (Image)oImages[lItemSpecificsAmount];
                    // Images flagged for upload go through Items.gsUploadImage, and the URL it
                    // returns is used. Other images are sent as a link to the stored document.
                    if (oImg.bUpload)
                        sPictureURL = Items.gsUploadImage(oClientInfo, oImg.lDocumentId);
                    else
                    {
                        string dummy = "";
                        sPictureURL = Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, !bPictureLinksWOSSL, oImg.lDocumentId, false, "", ref dummy);
                    }
                        
                    // An empty URL leaves that slot null, so the array can contain gaps.
                    if (!string.IsNullOrEmpty(sPictureURL))
                    {
                        tmpWith6.PictureDetails.PictureURL[lItemSpecificsAmount] = sPictureURL;

                        // The gallery type comes from any image with a non-zero value. When
                        // several images have one, the last in the collection wins.
                        if (oImg.lGalleryType != 0)
                            tmpWith6.PictureDetails.GalleryType = (com.ebay.developer.GalleryTypeCodeType)oImg.lGalleryType;
                    }

                }
            }
            // --------------------

            // Variant handling
            // ------------------
            if (oVariations != null  && bFixedPriceItem)
            {
                // Variations are attached only to fixed-price items. Reading bFixedPriceItem here
                // applies the quantity rule again.
                tmpWith6.Variations = oVariations;
            }
            // Variant handling - Ende
            // ------------------------

            // ShippingServices
            // --------------------
            if (oShipmentConditions != null && oShipmentConditions.Count() > 0)
            {
                // ShippingServiceOption or InternationalShippingServiceOption
                // -----------------
                lShippingInternational = 0;
                lShippingNatiational = 0;
                ShipmentCondition tmpForEach11;
                // First pass, for counting only: each condition is mapped to the service valid for
                // the site and classed as international or domestic, so the two option arrays can
                // be sized exactly before filling.
                foreach (ShipmentCondition tmpForEach11Ele in oShipmentConditions)
                {
                    tmpForEach11 = moGetShippmentCondition(oClientInfo, lSiteID, tmpForEach11Ele);
                    if (tmpForEach11.bShippingServiceInternational) lShippingInternational++;
                    else lShippingNatiational++;
                }

                if (lShippingInternational > 0 || lShippingNatiational > 0)
                {
                    tmpWith6.ShippingDetails = new com.ebay.developer.ShippingDetailsType();
                    // An array is created only for a kind that occurs. The counters are then reset
                    // and reused as write indexes in the second pass.
                    if (lShippingNatiational > 0) tmpWith6.ShippingDetails.ShippingServiceOptions = new com.ebay.developer.ShippingServiceOptionsType[lShippingNatiational - 1 + 1];
                    if (lShippingInternational > 0) tmpWith6.ShippingDetails.InternationalShippingServiceOption = new com.ebay.developer.InternationalShippingServiceOptionsType[lShippingInternational - 1 + 1];
                    lShippingInternational = 0;
                    lShippingNatiational = 0;
                    com.ebay.developer.ShippingServiceOptionsType oShippingServiceOption = null;
                    com.ebay.developer.InternationalShippingServiceOptionsType oInternationalShippingServiceOption = null;

                    ShipmentCondition oShipmentCondition = null;
                    int tmpForEach12;
                    tmpForEach12 = oShipmentConditions.Count() - 1;
                    for (lcnt = 0; lcnt <= tmpForEach12; lcnt++)
                    {
                        oShipmentCondition = (ShipmentCondition)oShipmentConditions[lcnt];//Kondition des Shippings

                        // The stored condition is replaced by the one valid for the current site,
                        // so whether it counts as international is taken from the mapped service.
                        // The counts from the first pass use the same mapped conditions.
                        oShipmentCondition = moGetShippmentCondition(oClientInfo, lSiteID, oShipmentCondition);

                        if (oShipmentCondition.bShippingServiceInternational)//Internationaler Shipping
                        {
                            oInternationalShippingServiceOption = new com.ebay.developer.InternationalShippingServiceOptionsType();
                            oInternationalShippingServiceOption.ShippingService = oShipmentCondition.sShippingServiceName;
                            // An international option ships to exactly one location, the
                            // condition's sShippingLocationName.
                            oInternationalShippingServiceOption.ShipToLocation = new string[1];
                            oInternationalShippingServiceOption.ShipToLocation[0] = oShipmentCondition.sShippingLocationName;
                            
                            oInternationalShippingServiceOption.ShippingServiceCost = new com.ebay.developer.AmountType();
                            oInternationalShippingServiceOption.ShippingServiceCost.currencyID = tmpWith6.Currency;
                            oInternationalShippingServiceOption.ShippingServiceCost.Value = DataTypeFunctions.gdCDbl(oShipmentCondition.sPrice);  // Vorher Round2. Round2 rundet auf 2 Nachkommastellen ab. Hier rundet das Parsen Zahlen > 0,000000505 auf den naechst hoeherten ganzen Cent auf. Z. B. 0,000000505 > 0,01
                            
                            oInternationalShippingServiceOption.ShippingServiceAdditionalCost = new com.ebay.developer.AmountType();
                            oInternationalShippingServiceOption.ShippingServiceAdditionalCost.currencyID = tmpWith6.Currency;
                            // The cost for each additional item is always sent as 0, for
                            // international and domestic options alike.
                            oInternationalShippingServiceOption.ShippingServiceAdditionalCost.Value = 0.0;
                            
                            // Priority is the condition's position in the whole collection plus
                            // one, counted across both kinds, so the priorities within one kind
                            // can skip numbers. Example: domestic, international, domestic gives
                            // domestic priorities 1 and 3 and international priority 2.
                            oInternationalShippingServiceOption.ShippingServicePriority = lcnt + 1;
                            oInternationalShippingServiceOption.ShippingServicePrioritySpecified = true;

                            tmpWith6.ShippingDetails.InternationalShippingServiceOption[lShippingInternational] = oInternationalShippingServiceOption;

                            lShippingInternational++;
                        }
                        else
                        {
                            oShippingServiceOption = new com.ebay.developer.ShippingServiceOptionsType();
                            oShippingServiceOption.ShippingService = oShipmentCondition.sShippingServiceName;
                            // Domestic options carry the expedited flag of the mapped service,
                            // always marked as specified.
                            oShippingServiceOption.ExpeditedService = oShipmentCondition.bShippingServiceExpedited;
                            oShippingServiceOption.ExpeditedServiceSpecified = true;
                            
                            oShippingServiceOption.ShippingServiceCost = new com.ebay.developer.AmountType();
                            oShippingServiceOption.ShippingServiceCost.currencyID = tmpWith6.Currency;
                            oShippingServiceOption.ShippingServiceCost.Value = DataTypeFunctions.gdCDbl(oShipmentCondition.sPrice);  // Vorher Round2. Round2 rundet auf 2 Nachkommastellen ab. Hier rundet das Parsen Zahlen > 0,000000505 auf den naechst hoeherten ganzen Cent auf. Z. B. 0,000000505 > 0,01
                           
                            oShippingServiceOption.ShippingServiceAdditionalCost = new com.ebay.developer.AmountType();
                            oShippingServiceOption.ShippingServiceAdditionalCost.currencyID = tmpWith6.Currency;
                            oShippingServiceOption.ShippingServiceAdditionalCost.Value = 0.0;

                            oShippingServiceOption.ShippingServicePriority = lcnt + 1;
                            oShippingServiceOption.ShippingServicePrioritySpecified = true;

                            tmpWith6.ShippingDetails.ShippingServiceOptions[lShippingNatiational] = oShippingServiceOption;

                            lShippingNatiational++;

                        }
                    }
                }
            }
            // --------------------

            tmpWith6.DispatchTimeMax = lDispatchTimeMax;
            tmpWith6.DispatchTimeMaxSpecified = true;

            // After the shipping passes, lShippingNatiational equals the number of domestic
            // options, or 0 without conditions. Example: two domestic options, or a dispatch time
            // of 2, set GetItFast to true; a single domestic option with a dispatch time of 1 sets
            // it to false. GetItFast is marked specified in both branches.
            if (lShippingNatiational > 1 || tmpWith6.DispatchTimeMax > 1)
            {
                tmpWith6.GetItFast = true;
                tmpWith6.GetItFastSpecified = true;
            }
            else
            {
                tmpWith6.GetItFast = false;
                tmpWith6.GetItFastSpecified = true;
            }

            // Return policy
            // ---------------------
            tmpWith6.ReturnPolicy = new com.ebay.developer.ReturnPolicyType();
            // The getters supply Days_14 and EUBuyer_CancelRightsUnder40 when nothing is stored.
            // sReturnsAccepted has no default and is sent as stored.
            tmpWith6.ReturnPolicy.ReturnsWithinOption = sReturnsWithin;
            tmpWith6.ReturnPolicy.ReturnsAcceptedOption = sReturnsAccepted;
            tmpWith6.ReturnPolicy.ShippingCostPaidByOption = sShippingCostPaidByOption;
            // RefundOption is optional
            if (sRefunds.bIsNotNullOrEmpty()) tmpWith6.ReturnPolicy.RefundOption = sRefunds;
            // ---------------------


            tmpWith6.ConditionID = DataTypeFunctions.glCInt(sConditionID);
            tmpWith6.ConditionIDSpecified = true;

            tmpWith6.eBayPlus = bEbayPlus;
            // eBay Plus is always sent explicitly, as true or false.
            tmpWith6.eBayPlusSpecified = true;

            if (!string.IsNullOrEmpty(sStoreCategoryID))
            {
                com.ebay.developer.StorefrontType oStorefront = new com.ebay.developer.StorefrontType();
                // Convert.ToInt64 throws FormatException for text that is not an integer, which
                // ends the whole ItemType build.
                oStorefront.StoreCategoryID = System.Convert.ToInt64(sStoreCategoryID);
                if (!string.IsNullOrEmpty(sStoreCategory2ID)) oStorefront.StoreCategory2ID = System.Convert.ToInt64(sStoreCategory2ID);
                tmpWith6.Storefront = oStorefront;
            }

            if (bBestOfferEnabled)
            {
                // With best offer on, both the item flag and BestOfferDetails are set. The minimum
                // and auto-accept prices are optional and go into ListingDetails, which is created
                // on first use.
                tmpWith6.BestOfferEnabled = true;
                tmpWith6.BestOfferEnabledSpecified = true;
                
                if (tmpWith6.BestOfferDetails == null)
                {
                    tmpWith6.BestOfferDetails = new com.ebay.developer.BestOfferDetailsType();
                    tmpWith6.BestOfferDetails.BestOfferEnabled = true;
                    tmpWith6.BestOfferDetails.BestOfferEnabledSpecified = true;
                    
                }
                
                com.ebay.developer.AmountType oAmount;
                
                if (cMinimumBestOfferPrice > 0)
                {
                    if (tmpWith6.ListingDetails == null)
                        tmpWith6.ListingDetails = new com.ebay.developer.ListingDetailsType();

                    oAmount = new com.ebay.developer.AmountType();
                    oAmount.Value = System.Convert.ToDouble(cMinimumBestOfferPrice);
                    // Best offer amounts use the same cast currency id as every other price of the
                    // item.
                    oAmount.currencyID = (com.ebay.developer.CurrencyCodeType) lCurrencyID;
                    tmpWith6.ListingDetails.MinimumBestOfferPrice = oAmount;
                }

                if (cBestOfferAutoAcceptPrice > 0 )
                {
                    if (tmpWith6.ListingDetails == null)
                        tmpWith6.ListingDetails = new com.ebay.developer.ListingDetailsType();

                    oAmount = new com.ebay.developer.AmountType();
                    oAmount.Value = System.Convert.ToDouble(cBestOfferAutoAcceptPrice);
                    oAmount.currencyID = (com.ebay.developer.CurrencyCodeType)lCurrencyID;
                    tmpWith6.ListingDetails.BestOfferAutoAcceptPrice = oAmount;
                }
            }

            if (bBusinessSeller)
            {
                // VAT details are built only for business sellers. The restriction to business
                // buyers is always sent with them; the VAT percent only when one is stored.
                com.ebay.developer.VATDetailsType oVATDetails = new com.ebay.developer.VATDetailsType();
                oVATDetails.BusinessSeller = true;
                oVATDetails.BusinessSellerSpecified = true;
                oVATDetails.RestrictedToBusiness = bRestrictedToBusiness;
                oVATDetails.RestrictedToBusinessSpecified = true;
                if (!string.IsNullOrEmpty(sVATPercent))
                {
                    // The percent text is converted with gcCCur to a decimal and then cast to
                    // float, as the API field requires.
                    oVATDetails.VATPercent = (float)DataTypeFunctions.gcCCur(sVATPercent);
                    oVATDetails.VATPercentSpecified = true;

                }
                tmpWith6.VATDetails = oVATDetails;
            }

            return goGetItemType;

        }

        ///=================================================================================================
        /// <summary>   Gets an xml. </summary>
        ///
        /// <returns>   The xml. </returns>
        ///-------------------------------------------------------------------------------------------------
        public string gsXml(bool bOnlyItem)
        {
            // Lokale Variablen
            // ------------------
            FastString oBuilder;
            // Lokale Variablen -Ende
            // ------------------
            oBuilder = new FastString();

            // Builds the item XML in the shape gbInitializeXmlItem reads. With bOnlyItem true,
            // only the scalar properties and item specifics are written; false adds images,
            // shipment conditions, variations and fees. Most flags pass through glCInt and come
            // out as integers, while EbayPlus, BusinessSeller, RestrictedToBusiness and
            // ImagesFromDescription are written from gsCStr of the bool.
            oBuilder.bAppend("<Item>");

            // Properties
            // ------------
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("BuyItNow", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bBuyItNow))));
            // BuyItNow is written before FixedPriceItem is read, and that read clears bBuyItNow
            // when lQuantity exceeds 1. Swapping these two lines therefore changes the BuyItNow
            // value in the output.
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("FixedPriceItem", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFixedPriceItem))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("CashOnPickup", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bCashOnPickup))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("COD", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bCOD))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("CCAccepted", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bCCAccepted))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ImmediateStart", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bImmediateStart))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("MoneyXferAcceptedInCheckout", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bMoneyXferAcceptedInCheckout))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PaymentSeeDescription", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bPaymentSeeDescription))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PayPal", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bPayPal))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("BuyItNowPrice", DataTypeFunctions.gsCStr(cBuyItNowPrice)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("FeeSum", DataTypeFunctions.gsCStr(cFeeSum)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ProductID", DataTypeFunctions.gsCStr(lProductID)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("Unit", sUnit));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ReservePrice", DataTypeFunctions.gsCStr(cReservePrice)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("StartPrice", DataTypeFunctions.gsCStr(cStartPrice)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("VariantID", DataTypeFunctions.gsCStr(lVariantID)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("Quantity", DataTypeFunctions.gsCStr(lQuantity)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("EAN", sEAN));

            // Free text such as the description, titles, attribute parameters and category
            // descriptions is wrapped in CDATA. Identifiers, flags and amounts use plain elements.
            oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("Description", sDescription));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("FeeSumCurrUnit", sFeeSumCurrUnit));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ListingDuration", sListingDuration));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PayPalEMail", sPayPalEMail));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PlanningDate", sPlanningDate));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PlanningTime", sPlanningTime));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("Refunds", sRefunds));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ReturnsAccepted", sReturnsAccepted));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ReturnsWithin", sReturnsWithin));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ShippingCostPaidByOption", sShippingCostPaidByOption));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("DispatchTimeMax", DataTypeFunctions.gsCStr(lDispatchTimeMax)));
            oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("PrimaryAttributeParams", sPrimaryAttributeParams));
            // Reading sPrimaryCategoryDesc can trigger a category path query. gbInitializeXmlItem
            // does not read this element back, because setting the category id clears the cached
            // description, which is rebuilt on demand.
            oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("PrimaryCategoryDesc", sPrimaryCategoryDesc));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("PrimaryCategoryID", sPrimaryCategoryID));
            // Secondary attribute parameters, description and id are written only when a secondary
            // id exists.
            if (!string.IsNullOrEmpty(sSecondaryCategoryID))
            {
                oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("SecondaryAttributeParams", sSecondaryAttributeParams));
                oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("SecondaryCategoryDesc", sSecondaryCategoryDesc));
                oBuilder.bAppend(ToolFunctions.msGetXmlElement("SecondaryCategoryID", sSecondaryCategoryID));
            }
            oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("SubTitle", sSubTitle));
            oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("Title", sTitle));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ConditionID", sConditionID));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("StoreCategoryID", sStoreCategoryID));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("StoreCategory2ID", sStoreCategory2ID));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("EbayPlus", DataTypeFunctions.gsCStr(bEbayPlus)));

            oBuilder.bAppend(ToolFunctions.msGetXmlElement("BestOfferEnabled", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bBestOfferEnabled))));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("MinimumBestOfferPrice", DataTypeFunctions.gsCStr(cMinimumBestOfferPrice)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("BestOfferAutoAcceptPrice", DataTypeFunctions.gsCStr(cBestOfferAutoAcceptPrice)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("BusinessSeller", DataTypeFunctions.gsCStr(bBusinessSeller)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("RestrictedToBusiness", DataTypeFunctions.gsCStr(bRestrictedToBusiness)));
            oBuilder.bAppend(ToolFunctions.msGetXmlElement("VATPercent", sVATPercent));

            oBuilder.bAppend(ToolFunctions.msGetXmlElement("ImagesFromDescription", DataTypeFunctions.gsCStr(bImagesFromDescription)));

            oBuilder.bAppend(ToolFunctions.msGetXmlElement("VariantsSet", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(gbAddWizardVariantsSet))));

            // The oItemSpecifics getter creates the store on demand and never returns null, so an
            // ItemSpecifics element is always written, possibly with no entries.
            if (oItemSpecifics != null)
            {
                oBuilder.bAppend("<ItemSpecifics>");
                for (int i = 0, loopTo = oItemSpecifics.lPropertyCount - 1; i <= loopTo; i++)
                {
                    if ((oItemSpecifics.get_oProperty(i).vntValue) != (object)"")
                    {
                        oBuilder.bAppend("<NameValueList>");
                        oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("Name", oItemSpecifics.get_oProperty(i).sName));
                        oBuilder.bAppend(ToolFunctions.msGetCDataXmlElement("Value", DataTypeFunctions.gsCStr(oItemSpecifics.get_oProperty(i).vntValue)));
                        oBuilder.bAppend("</NameValueList>");
                    }
                }
                oBuilder.bAppend("</ItemSpecifics>");
            }

            if (!bOnlyItem)
            {
                // Images
                // ----------
                oBuilder.bAppend("<Images>");
                if (oImages != null)
                {
                    foreach (Image oImage in oImages)
                    {
                        oBuilder.bAppend("<Image>");
                        oBuilder.bAppend(oImage.gsXml());
                        oBuilder.bAppend("</Image>");
                    }
                }
                oBuilder.bAppend("</Images>");
                // Images -Ende
                // ----------

                // ShipmentConditions
                // -----------------
                oBuilder.bAppend("<ShipmentConditions>");
                if (oShipmentConditions != null)
                {
                    foreach (ShipmentCondition tmpForEach2 in oShipmentConditions)
                    {
                        oBuilder.bAppend("<Condition>");
                        oBuilder.bAppend(tmpForEach2.gsXml());
                        oBuilder.bAppend("</Condition>");
                    }
                }
                oBuilder.bAppend("</ShipmentConditions>");
                // ShipmentConditions -Ende
                // -----------------

                //Variants
                if (oVariations != null)
                {
                    string sSerializeString = "";
                    // Variations are serialized with XmlSerializer, an empty namespace mapping and
                    // no XML declaration, so the fragment can sit inside the Item element.
                    System.Xml.Serialization.XmlSerializerNamespaces ns = new System.Xml.Serialization.XmlSerializerNamespaces();
                    System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
                    ns.Add("", "");
                    settings.OmitXmlDeclaration = true;

                    System.Xml.Serialization.XmlSerializer xmlserializer = new System.Xml.Serialization.XmlSerializer(typeof(com.ebay.developer.VariationsType));

                    using (System.IO.StringWriter textWriter = new System.IO.StringWriter())
                    {
                        using (System.Xml.XmlWriter xmlWriter = System.Xml.XmlWriter.Create(textWriter, settings))
                        {
                            xmlserializer.Serialize(xmlWriter, oVariations, ns);
                            // The serializer names the root after the type. Replacing
                            // VariationsType with Variations gives the element name that
                            // gbInitializeXmlItem looks up; the replacement applies to every
                            // occurrence in the text.
                            sSerializeString = textWriter.ToString().Replace("VariationsType", "Variations");
                        }
                    }

                    oBuilder.bAppend(sSerializeString);
                }

                // Fees
                // ----------
                oBuilder.bAppend("<Fees>");
                if (oFees != null)
                {
                    foreach (Fee tmpForEach3 in oFees)
                    {
                        oBuilder.bAppend("<Fee>");
                        oBuilder.bAppend(tmpForEach3.gsXml());
                        oBuilder.bAppend("</Fee>");
                    }
                }
                oBuilder.bAppend("</Fees>");
                // Fees -Ende
                // ----------

            }
            oBuilder.bAppend("</Item>");
            return oBuilder.sString;
        }

        /// <summary>   Initializes the item from an xml. </summary>
        ///
        /// <returns>   True. </returns>
        public bool gbInitializeXmlItem(Sys.Data.ClientInfo oClientInfo, string sXml)
        {
            // Lokale Variablen
            // ------------------
            Sys.Xml.XmlDocument oDoc;
            Sys.Xml.XmlNode oNode;
            Sys.Xml.XmlNode oSubNode;
            Sys.Xml.XmlNode tmpForEach4;

            // Lokale Variablen -Ende
            // ------------------
            mbItemInitializing = true;
            // The flag is set before the try and reset in finally, so the bImagesFromDescription
            // setter stays quiet during loading and is active again afterwards, even when reading
            // throws.
            try
            {
                // Kept for later lazy category lookups, placeholder replacement and image refresh.
                moClientInfo = oClientInfo;

                oDoc = new Sys.Xml.XmlDocument();
                if (!oDoc.loadXML(sXml))
                {
                }

                // Every scalar comes from the root Item element. The assignments go through the
                // property setters, so setting the category ids also clears the cached category
                // descriptions.
                oNode = oDoc.selectSingleNode("Item");
                bBuyItNow = ToolFunctions.mbGetXmlText(oNode, "BuyItNow");
                // Only the stored flag is set here. The getter's quantity rule takes effect on the
                // next read, after lQuantity is loaded below.
                bFixedPriceItem = ToolFunctions.mbGetXmlText(oNode, "FixedPriceItem");
                bCashOnPickup = ToolFunctions.mbGetXmlText(oNode, "CashOnPickup");
                bCOD = ToolFunctions.mbGetXmlText(oNode, "COD");
                bCCAccepted = ToolFunctions.mbGetXmlText(oNode, "CCAccepted");
                bImmediateStart = ToolFunctions.mbGetXmlText(oNode, "ImmediateStart");
                bMoneyXferAcceptedInCheckout = ToolFunctions.mbGetXmlText(oNode, "MoneyXferAcceptedInCheckout");
                bPaymentSeeDescription = ToolFunctions.mbGetXmlText(oNode, "PaymentSeeDescription");
                bPayPal = ToolFunctions.mbGetXmlText(oNode, "PayPal");
                cBuyItNowPrice = ToolFunctions.mcGetXmlText(oNode, "BuyItNowPrice");
                cFeeSum = ToolFunctions.mcGetXmlText(oNode, "FeeSum");
                cReservePrice = ToolFunctions.mcGetXmlText(oNode, "ReservePrice");
                cStartPrice = ToolFunctions.mcGetXmlText(oNode, "StartPrice");
                lProductID = ToolFunctions.mlGetXmlText(oNode, "ProductID");
                lVariantID = ToolFunctions.mlGetXmlText(oNode, "VariantID");
                lQuantity = ToolFunctions.mlGetXmlText(oNode, "Quantity");
                sEAN = ToolFunctions.msGetXmlText(oNode, "EAN");
                sUnit = ToolFunctions.msGetXmlText(oNode, "Unit");
                sDescription = ToolFunctions.msGetXmlText(oNode, "Description");
                sFeeSumCurrUnit = ToolFunctions.msGetXmlText(oNode, "FeeSumCurrUnit");
                sListingDuration = ToolFunctions.msGetXmlText(oNode, "ListingDuration");
                sPayPalEMail = ToolFunctions.msGetXmlText(oNode, "PayPalEMail");
                sPlanningDate = ToolFunctions.msGetXmlText(oNode, "PlanningDate");
                sPlanningTime = ToolFunctions.msGetXmlText(oNode, "PlanningTime");
                sRefunds = ToolFunctions.msGetXmlText(oNode, "Refunds");
                sReturnsAccepted = ToolFunctions.msGetXmlText(oNode, "ReturnsAccepted");
                sReturnsWithin = ToolFunctions.msGetXmlText(oNode, "ReturnsWithin");
                sShippingCostPaidByOption = ToolFunctions.msGetXmlText(oNode, "ShippingCostPaidByOption");
                // DispatchTimeMax is read as text and converted with glCInt. A missing or zero
                // value becomes 1 on the next read of lDispatchTimeMax.
                lDispatchTimeMax = DataTypeFunctions.glCInt(ToolFunctions.msGetXmlText(oNode, "DispatchTimeMax"));
                sPrimaryAttributeParams = ToolFunctions.msGetXmlText(oNode, "PrimaryAttributeParams");
                sPrimaryCategoryID = ToolFunctions.msGetXmlText(oNode, "PrimaryCategoryID");
                sSecondaryAttributeParams = ToolFunctions.msGetXmlText(oNode, "SecondaryAttributeParams");
                sSecondaryCategoryID = ToolFunctions.msGetXmlText(oNode, "SecondaryCategoryID");
                sSubTitle = ToolFunctions.msGetXmlText(oNode, "SubTitle");
                sTitle = ToolFunctions.msGetXmlText(oNode, "Title");
                sConditionID = ToolFunctions.msGetXmlText(oNode, "ConditionID");
                sStoreCategoryID = ToolFunctions.msGetXmlText(oNode, "StoreCategoryID");
                sStoreCategory2ID = ToolFunctions.msGetXmlText(oNode, "StoreCategory2ID");
                bBestOfferEnabled = ToolFunctions.mbGetXmlText(oNode, "BestOfferEnabled");
                cBestOfferAutoAcceptPrice = ToolFunctions.mcGetXmlText(oNode, "BestOfferAutoAcceptPrice");
                cMinimumBestOfferPrice = ToolFunctions.mcGetXmlText(oNode, "MinimumBestOfferPrice");
                bBusinessSeller = ToolFunctions.mbGetXmlText(oNode, "BusinessSeller");
                bRestrictedToBusiness = ToolFunctions.mbGetXmlText(oNode, "RestrictedToBusiness");
                sVATPercent = ToolFunctions.msGetXmlText(oNode, "VATPercent");
                // Set while mbItemInitializing is true, so no refresh runs; the images come from
                // the XML below.
                bImagesFromDescription = ToolFunctions.mbGetXmlText(oNode, "ImagesFromDescription");
                bEbayPlus = ToolFunctions.mbGetXmlText(oNode, "EbayPlus"); 
                gbAddWizardVariantsSet = ToolFunctions.mbGetXmlText(oNode, "VariantsSet");

                //Images

                oSubNode = oDoc.selectSingleNode("//*/Images");
                if (oSubNode != null && oSubNode.childNodes() != null)
                {
                    foreach (Sys.Xml.XmlNode tmpForEach4Ele in oSubNode.childNodes())
                    {
                        tmpForEach4 = tmpForEach4Ele;
                        Image oImage = new Image();
                        oImage.gbInit(tmpForEach4);
                        oImages.Add(oImage, "", -1, -1);
                    }
                }

                //ShipmentConditions
                oSubNode = oDoc.selectSingleNode("//*/ShipmentConditions");
                if (oSubNode != null && oSubNode.childNodes() != null)
                {
                    foreach (Sys.Xml.XmlNode tmpForEach4Ele in oSubNode.childNodes())
                    {
                        tmpForEach4 = tmpForEach4Ele;
                        ShipmentCondition oShipmentCondition = new ShipmentCondition();
                        oShipmentCondition.gbInit(tmpForEach4);
                        oShipmentConditions.Add(oShipmentCondition, "", -1, -1);
                    }
                }

                //Variations

                oSubNode = oDoc.selectSingleNode("//*/Variations");
                if (oSubNode != null && oSubNode.childNodes() != null)
                {
                    // The node's XML is deserialized back into VariationsType under the element
                    // name Variations, which matches the rename done in gsXml.
                    oVariations = (com.ebay.developer.VariationsType)ToolFunctions.goDeserializeObject(typeof(com.ebay.developer.VariationsType), "Variations", oSubNode.xml);
                }

                // Fees
                oSubNode = oDoc.selectSingleNode("//*/Fees");
                if (oSubNode != null && oSubNode.childNodes() != null)
                {
                    foreach (Sys.Xml.XmlNode tmpForEach4Ele in oSubNode.childNodes())
                    {
                        tmpForEach4 = tmpForEach4Ele;
                        Fee oFee = new Fee();
                        oFee.gbInit(tmpForEach4);
                        oFees.Add(oFee, "", -1, -1);
                    }
                }

                // ItemSpecifics
                try
                {
                    // The lookup is wrapped so that an exception from it counts as having no item
                    // specifics.
                    oSubNode = oDoc.selectSingleNode("//*/ItemSpecifics");
                }
                catch (Exception)
                {
                    oSubNode = null;
                }
                if (oSubNode != null && oSubNode.childNodes() != null)
                {
                    foreach (Sys.Xml.XmlNode tmpForEach4Ele in oSubNode.childNodes())
                    {
                        tmpForEach4 = tmpForEach4Ele;
                        // Each NameValueList child adds one specific, stored as text through
                        // set_oItemSpecific.
                        string sName = tmpForEach4.selectSingleNode("Name").text;
                        string sValue = tmpForEach4.selectSingleNode("Value").text;
                        set_oItemSpecific(sName, sValue);
                    }
                }

                return true;
            }
            finally
            {
                mbItemInitializing = false;
            }

        }
       
        /// <summary>   initialize article with template values </summary>
        ///
        /// <param name="oClientInfo"> Information describing the client.</param>
        /// <param name="lTemplateID"> the ebay article template ID.</param>
        /// <param name="lProductID">  Identifier for the product.</param>
        ///
        /// <returns>   True if the initialization was successful, False if not. </returns>
        public bool gbInitializeTemplateItem(Sys.Data.ClientInfo oClientInfo, int lTemplateID, int lProductID)
        {
            // Template values are loaded first. The product data below overrides only ProductID,
            // title, unit and VAT percent, and fills the categories only where the template left
            // them empty. Images, shipment conditions and prices stay as the template set them,
            // and this overload returns true in every case.
            gbInitializeTemplateItem(oClientInfo, lTemplateID);
           
            if (lProductID > 0)
            {
                this.lProductID = lProductID;
                Sys.Data.FastRecordset rsProdDescAndCategory = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "p.Name1,p.Name2", "tdProducts p", "p.ProductID=" + lProductID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The title is Name1 and Name2 from tdProducts joined by a space.
                // gbInitializeProductItem, by contrast, prefers the language-specific description.
                sTitle = rsProdDescAndCategory[0].sValue + " " + rsProdDescAndCategory[1].sValue;

                string sSQLWhere = "ProductID=" + lProductID.ToString();
                sUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ISNULL(SalesUnit,BaseUnit)", "tdProducts", sSQLWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                int lTaxation = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "Taxation", "tdProducts", sSQLWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Tax rate for the product's taxation code at the current time, stored as text in
                // sVATPercent.
                decimal cTaxRate = Sys.Main.Tax.gcGetTaxRate(oClientInfo, lTaxation, "", System.DateTime.Now);
                sVATPercent = DataTypeFunctions.gsCStr(cTaxRate);

                //die Kategorien aus der DB holen
                //----------------------------------------------------------------------
                if (string.IsNullOrEmpty(sPrimaryCategoryID)) sPrimaryCategoryID = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EbayPrimaryCategory", "tdProducts p inner join tdProductGroups g on p.ProductGroup=g.ProductGroupName", "ProductID=" + lProductID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (string.IsNullOrEmpty(sSecondaryCategoryID)) sSecondaryCategoryID = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EbaySecondaryCategory", "tdProducts p inner join tdProductGroups g on p.ProductGroup=g.ProductGroupName", "ProductID=" + lProductID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
               }
            return true;

        }
        /// <summary>   initialize article with template values </summary>
        ///
        /// <param name="oClientInfo"> Information describing the client.</param>
        /// <param name="lTemplateID"> the ebay article template ID.</param>
        ///
        /// <returns>   True if the initialization was successful, False if not. </returns>
        public bool gbInitializeTemplateItem(Sys.Data.ClientInfo oClientInfo, int lTemplateID)
        {
            // Loads the template XML by id. An empty result, including the default returned for an
            // unknown id, falls back to default initialization with product 0.
            string sXML = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "TemplateXml", "tdebayProductTemplates", "TemplateID=" + lTemplateID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (string.IsNullOrEmpty(sXML))
                return gbInitializeItem(oClientInfo);
            else
                return gbInitializeXmlItem(oClientInfo, sXML);
        }


        /// <summary>   Initializes the item. </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        ///
        /// <returns>   True on success, false on failure. </returns>
        public bool gbInitializeItem(Sys.Data.ClientInfo oClientInfo)
        {
            // Defaults without product data: product 0 and variant 0. gbInitializeProductItem
            // still runs its unit, tax and EAN queries for product 0.
            return gbInitializeProductItem(oClientInfo, 0, 0);
        }

        /// <summary>   Initializes the item from a product or possibly one of it's variants, taking the prices that
        ///             the customer defined in tsCompanyData. If ProductID=0, the item is initialized to some default
        ///             values. </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client.</param>
        /// <param name="lProductID">   Identifier for the product. </param>
        /// <param name="lVariantID">   Identifier for the variant. </param>
        ///
        /// <returns>   True on success, false on failure. </returns>
        public bool gbInitializeProductItem(Sys.Data.ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            // The client is set first so that later members can use it. The locals sTitle and
            // sSubTitle shadow the properties, which is why the assignments below go through this.
            moClientInfo = oClientInfo;
            string sTitle = string.Empty;
            string sSubTitle = string.Empty;
            string sDesc = string.Empty;
            string sPrimaryCategory = string.Empty;
            string sSecondaryCategory = string.Empty;

            // Without a product id, title, description and categories all end up empty.
            if (lProductID != 0)
            {
                string sSQLWhere = "ProductID=" + lProductID.ToString();
                sPrimaryCategory = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EbayPrimaryCategory", "tdProducts p inner join tdProductGroups g on p.ProductGroup=g.ProductGroupName", sSQLWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sSecondaryCategory = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EbaySecondaryCategory", "tdProducts p inner join tdProductGroups g on p.ProductGroup=g.ProductGroupName", sSQLWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The description lookup is narrowed to the current client language.
                sSQLWhere = Sys.Data.DataTools.gsClauseAnd(sSQLWhere, "Language=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentLanguage));
                Sys.Data.FastRecordset rsProdDesc = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "Name1,Name2,DescriptionText", "tdProductDesc", sSQLWhere, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // When no description exists in that language, the product's own Name1, Name2 and
                // memo text are used instead, with CRLF line breaks turned into <br> for the HTML
                // description.
                if (rsProdDesc.EOF)
                {
                    rsProdDesc.Close();
                    rsProdDesc = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "Name1,Name2,MemoText", "tdProducts", "ProductID=" + lProductID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsProdDesc.EOF)
                    {
                        if (!string.IsNullOrEmpty(rsProdDesc[2].sValue))
                            rsProdDesc[2].Value = StringFunctions.Replace(rsProdDesc[2].sValue, StringFunctions.vbCrLf(), "<br>", true);
                    }
                }

                if (!rsProdDesc.EOF)
                {
                    // The title is Name1 and Name2 joined by a space. sSubTitle stays empty in
                    // every case.
                    sTitle = rsProdDesc[0].sValue + " " + rsProdDesc[1].sValue;
                    sDesc = rsProdDesc[2].sValue;
                }
                rsProdDesc.Close();
            }
            this.sTitle = sTitle;
            this.sSubTitle = sSubTitle;
            this.sDescription = sDesc;
            // These setters also clear the cached category descriptions, so they are looked up
            // again for the new ids.
            this.sPrimaryCategoryID = sPrimaryCategory;
            this.sSecondaryCategoryID = sSecondaryCategory;

            // lProductID is stored here. The variant id is used only for the price and delivery
            // lookups; the lVariantID property keeps its earlier value.
            this.lProductID = lProductID;
            // Clearing the attribute parameters means no AttributeSetArray is sent until they are
            // set again.
            sPrimaryAttributeParams = string.Empty;
            sSecondaryAttributeParams = string.Empty;
            //die Mengeneinheit aus der DB holen
            //----------------------------------------------------------------------
            sUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "isnull(SalesUnit,BaseUnit)", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            //die Mengeneinheit aus der DB holen
            //----------------------------------------------------------------------

            //das Produktbild aus der DB holen
            //----------------------------------------------------------------------
            this.oImages = goSetItemImages(oClientInfo, lProductID, "Upload");
            //das Produktbild aus der DB holen
            //----------------------------------------------------------------------

            //die Preise aus der DB holen
            //----------------------------------------------------------------------
            decimal cProdPrice = 1;
            // The price defaults to 1. With a product, the customer from ebayPriceCustomerID (or,
            // failing that, Template_WebShopCustomer) is priced for quantity 1 and the given
            // variant, and a price of 0 also falls back to 1. Example: no customer configured
            // gives a start price of 1.
            if (lProductID != 0)
            {
                int lCompanyID = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayPriceCustomerID");
                if (lCompanyID == 0) lCompanyID = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer");
                if (lCompanyID != 0)
                {
                    cProdPrice = BusinessTasks.Sales.Prices.PriceCache.gcGetProductPrice(oClientInfo, lCompanyID, lProductID, 1, lVariantID);
                    if (cProdPrice == 0) cProdPrice = 1;
                }
            }

            this.cStartPrice = cProdPrice;
            //die Preise aus der DB holen
            //----------------------------------------------------------------------

            this.lQuantity = 1;
            // Listing defaults: one piece, no reserve, no Buy It Now, auction rather than fixed
            // price, an empty duration and an immediate start.
            this.lQuantityAvailable = 1;
            this.cReservePrice = 0;
            this.bBuyItNow = false;
            this.bFixedPriceItem = false;
            this.cBuyItNowPrice = 0;
            this.sListingDuration = string.Empty;
            this.bImmediateStart = true;

            // With immediate start switched off later, these give a schedule of today at 18:00:00.
            this.sPlanningDate = Sys.Tools.DataTypeFunctions.gsFormatDate(System.DateTime.Today);
            this.sPlanningTime = "18:00:00";

            bBestOfferEnabled = false;

            // Auslieferungskonditionen laden
            this.moShipmentConditions = Delivery.goGetDeliveryCollection(oClientInfo, lProductID, lVariantID);
            //die Paypalzahlweise soll immer Standartmaessig eingeschaltet sein (wenn eine EMailEintrag vorhanden ist)
            //----------------------------------------------------------------------
            sPayPalEMail = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName=" + Sys.Data.DataTools.gsStr2Sql("ebayPayPalEMail"), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // PayPal is on exactly when an address is stored under ebayPayPalEMail for fiscal year
            // 0 and division 0.
            bPayPal = !string.IsNullOrEmpty(sPayPalEMail);
            //die Paypalzahlweise soll immer Standartmaessig eingeschalten sein
            //----------------------------------------------------------------------
            this.bMoneyXferAcceptedInCheckout = false;
            // The other payment methods and the business-seller options start off. Fees, item
            // specifics, eBay Plus and condition keep whatever values they already had.
            this.bCOD = false;
            this.bCCAccepted = false;
            this.bCashOnPickup = false;
            this.bPaymentSeeDescription = false;
            this.bBusinessSeller = false;
            this.bRestrictedToBusiness = false;

            //die MwStSatz aus der DB holen
            //----------------------------------------------------------------------
            int lTaxation = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "Taxation", "tdProducts", "ProductID=" + lProductID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The tax and EAN lookups run even for product 0, using the default taxation 0 when no
            // product row matches.
            decimal cTaxRate = Sys.Main.Tax.gcGetTaxRate(oClientInfo, lTaxation, "", System.DateTime.Now);
            sVATPercent = DataTypeFunctions.gsCStr(cTaxRate);

            //die MwStSatz aus der DB holen
            //----------------------------------------------------------------------

            // EAN aus der DB holen
            //----------------------------------------------------------------------
            sEAN = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ISNULL(p.EANNumber,'')", "tdProducts p ", "p.ProductID="+lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return true;

        }

        ///=================================================================================================
        /// <summary>   Gets a set item images. </summary>
        ///
        /// <param name="oClientInfo">      Information describing the client. </param>
        /// <param name="lProductID">       Identifier for the product. </param>
        /// <param name="sImageUsage">      The image usage. </param>
        ///
        /// <returns>   The set item images. </returns>
        ///-------------------------------------------------------------------------------------------------
        private Collection goSetItemImages(Sys.Data.ClientInfo oClientInfo, int lProductID, string sImageUsage)
        {
            // Returns a new collection and leaves oImages untouched; the caller assigns the
            // result.
            Collection oImagesCollection = new Collection();
            //das Produktbild aus der DB holen
            //----------------------------------------------------------------------
            if (lProductID != 0)
            {
                // Reads the product's documents for web shop 1 with a non-zero ebay column,
                // ordered by PosID. That column's value becomes the image's gallery type, and the
                // document name becomes the image name.
                Sys.Data.FastRecordset rsImage = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "DocumentID,ebay", "tdWebShopProductDocuments", "WebShopID=1 AND ebay<>0 AND ProductID=" + lProductID.ToString(), string.Empty, "PosID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsImage.EOF)
                {
                    Image oImage = new Image();
                    oImage.lDocumentId = rsImage[0].lValue;
                    oImage.sImageName = Sys.Document.DocDocumentsT.gsGetDocumentName(oClientInfo, rsImage[0].lValue, false);
                    oImage.lGalleryType = rsImage[1].lValue;
                    // The usage "Upload" marks the image for upload in goGetItemType; any other
                    // value makes it a document link.
                    oImage.bUpload = (sImageUsage == "Upload");
                    oImagesCollection.Add(oImage, "", -1, -1);
                    rsImage.MoveNext();
                }
                rsImage.Close();

            }
            //das Produktbild aus der DB holen
            //----------------------------------------------------------------------

            return oImagesCollection;
        }
        /// <summary>   Sets an item images. </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        /// <param name="sXml">         The xml. </param>
        /// <param name="sImageUsage">  The image usage. </param>
        /// <param name="oItem">        [in,out] If non-null, the object. </param>
        ///
        /// <returns>   True if it succeeds, false if it fails. </returns>
        public bool gbSetItemImages(Sys.Data.ClientInfo oClientInfo, string sXml, string sImageUsage, ref Item oItem)
        {
            // An empty usage defaults to Upload, so images are uploaded unless the caller says
            // otherwise.
            if (string.IsNullOrEmpty(sImageUsage)) sImageUsage = "Upload";
            Sys.Xml.XmlDocument oDoc = new Sys.Xml.XmlDocument();
            // On a parse error the reason is logged, false is returned and the item is left
            // unchanged.
            if (!oDoc.loadXML(sXml))
            {
                oClientInfo.LogSysEvent(oDoc.parseError.reason);
                return false;
            }

            // Works on the item passed by reference, not on the instance this is called on. Its
            // images are replaced by one Image per Item element found below any parent element.
            oItem.oImages = new Collection();
            Sys.Xml.XmlNodeList oNodeList = oDoc.selectNodes("//*/Item");
            Sys.Xml.XmlNode oNode = null;
            for (int i = 0, loopTo = oNodeList.length - 1; i <= loopTo; i++)
            {
                oNode = oNodeList[i];//das dynamische Element in eine Variable uebernehmen
                Image oImage = new Image();
                oImage.gbInit(oNode);
                // The usage flag is set after gbInit, so it takes precedence over anything the XML
                // node carried.
                oImage.bUpload = (sImageUsage == "Upload");
                oItem.oImages.Add(oImage, "", -1, -1);
            }
            return true;
        }
        ///=================================================================================================
        /// <summary>   Sets an item shipment conditions. </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        /// <param name="sXml">         The xml. </param>
        /// <param name="oItem">        [in,out] If non-null, the object. </param>
        ///
        /// <returns>   True if it succeeds, false if it fails. </returns>
        ///-------------------------------------------------------------------------------------------------
        public bool gbSetItemShipmentConditions(Sys.Data.ClientInfo oClientInfo, string sXml, ref Item oItem)
        {
            Sys.Xml.XmlDocument oDoc = new Sys.Xml.XmlDocument();
            if (!oDoc.loadXML(sXml))
            {
                oClientInfo.LogSysEvent(oDoc.parseError.reason);
                return false;
            }

            // Replaces the passed item's shipment conditions with one condition per Item element,
            // in document order. That order becomes the shipping priority order in goGetItemType.
            oItem.oShipmentConditions = new Collection();
            Sys.Xml.XmlNodeList oNodeList = oDoc.selectNodes("//*/Item");
            Sys.Xml.XmlNode oNode = null;
            for (int i = 0, loopTo = oNodeList.length - 1; i <= loopTo; i++)
            {
                oNode = oNodeList[i];//das dynamische Element in eine Variable uebernehmen
                ShipmentCondition oShipmentCondition = new ShipmentCondition();
                oShipmentCondition.gbInit(oNode);
                oItem.oShipmentConditions.Add(oShipmentCondition, "", -1, -1);
            }
            return true;
        }
        ///=================================================================================================
        /// <summary>   Sets an item fees. </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        /// <param name="oFees">        The fees. </param>
        ///
        /// <returns>   True if it succeeds, false if it fails. </returns>
        ///-------------------------------------------------------------------------------------------------
        public bool gbSetItemFees(Sys.Data.ClientInfo oClientInfo, com.ebay.developer.FeeType[] oFees)
        {
            // Rebuilds the fee list on this instance from the eBay fee array, dropping any earlier
            // fees.
            this.oFees = new Collection();
            double cSum = 0.0;
            string sCurrName = string.Empty;
            foreach (com.ebay.developer.FeeType tmpForEach in oFees)
            {
                // Fees of zero and fees whose name contains ListingFee are skipped; the rest are
                // stored and summed. Example: fees of 0.35 and 0, plus a ListingFee of 2.00, give
                // one stored fee and a cFeeSum of 0.35.
                if (tmpForEach.Fee.Value != 0 && (StringFunctions.InStr(-1, tmpForEach.Name, "ListingFee", false) == 0))
                {
                    Fee oFee = new Fee();
                    oFee.sName = tmpForEach.Name;
                    oFee.cAmount = DataTypeFunctions.gcCCur(tmpForEach.Fee.Value);
                    oFee.lCurrencyID = (int)tmpForEach.Fee.currencyID;
                    this.oFees.Add(oFee, "", -1, -1);
                    cSum += tmpForEach.Fee.Value;
                    // The currency name is looked up once, from the first kept fee, and labels the
                    // whole sum.
                    if (string.IsNullOrEmpty(sCurrName)) sCurrName = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CurrencyName", "tdebayCurrencies", "CurrencyID=" + oFee.lCurrencyID.ToString(), string.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
            }
            // With no fee kept, the sum is 0 and the currency unit stays empty.
            cFeeSum = DataTypeFunctions.gcCCur(cSum);
            sFeeSumCurrUnit = sCurrName;
            return true;
        }


        /// <summary> Initialisiert die E-Bay-Itemspecifics</summary>
        /// 
        /// <param name="oClientInfo">  Information describing the client.</param>
        /// <param name="sCategoryID">Artikelmerkmal</param>
        /// <param name="oXmlDlgValues">Benutzereingaben der Itemspecific-Auswahldialoge</param>
        /// <returns> True if it succeeds, false if it fails.</returns>
        public bool gbSetItemSpecificDialogValues(Sys.Data.ClientInfo oClientInfo, string sCategoryID, Sys.Xml.XmlDocument oXmlDlgValues)
        {
            // Loads the category's aspects, then matches each aspect's name and its offered values
            // against the dialog values and stores the result as an item specific.
            Sys.Xml.XmlDocument oAttributeXml = new Sys.Xml.XmlDocument();

            //Attribute abfragen  
            if (!oAttributeXml.loadXML(Attributes.gsGetItemAspects(oClientInfo, sCategoryID)))
            {
                // A failed load adds a translated message to the client's errors and returns false
                // without changing any specifics.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Artikelmerkmale konnten nicht geladen werden"));
                return false;
            }

            foreach (Sys.Xml.XmlNode xmlSpecific in oAttributeXml.selectSingleNode("//ItemSpecifics").childNodes())
            {
                try
                {
                    string sSpecific;
                    bool gotValueFromNode = false;
                    sSpecific = xmlSpecific.selectSingleNode("name").text;

                    foreach (Sys.Xml.XmlNode childNode in xmlSpecific.selectNodes("value"))
                    {
                        // The dialog field for an aspect is the element cbo followed by the HTML
                        // form of the aspect name. When the HTML form of an offered value equals
                        // that field's text, the offered value itself is stored, keeping its
                        // original spelling.
                        if (Attributes.gsGetHTMLSpecificName(childNode.text) == oXmlDlgValues.selectSingleNode("//cbo" + Attributes.gsGetHTMLSpecificName(sSpecific)).text)
                        {
                            set_oItemSpecific(sSpecific, childNode.text);
                            gotValueFromNode = true;
                            break;
                        }
                    }
                    if (!gotValueFromNode)
                    {
                        //DialogValues werden nicht gefunden, wenn der Itemspecific nicht laenger in der eBay Datenbank ist.
                        //dann wird der eingegebene Wert dennoch geladen.
                        string entryValue = oXmlDlgValues.selectSingleNode("//cbo" + Attributes.gsGetHTMLSpecificName(sSpecific)).text;
                        set_oItemSpecific(sSpecific, entryValue);
                    }
                }
                catch (Exception)
                {
                    //nix machen; sind nur unkritische Merkmale
                }
            }
            // Returns true once the aspects have loaded, whatever happened to individual aspects.
            return true;
        }
        /// <summary>   Replaces the placeholders in a description with the product data and picture links. </summary>
        ///
        /// <param name="oClientInfo">       Information describing the client. </param>
        /// <param name="sDesc">             the s description. </param>
        ///
        /// <returns>   The description with replaced placeholders. </returns>
        private string msReplacePlaceholder(Sys.Data.ClientInfo oClientInfo, string sDesc)
        {
            Sys.Data.Recordset rsAttributes;
            // Builds a name-to-value table for the product in lProductID and replaces every $name$
            // placeholder in sDesc with its value. Product columns, attribute values and picture
            // links all share this one table, and an unknown name is replaced by empty text.
            DynamicObject oReplacementTable = new DynamicObject();
            Sys.Data.Recordset rsProdInfo;
            Sys.Tools.FastString oBuilder;
            string sQueryFrom;
            Sys.Data.Recordset rsSecDocs;
            int lDocCount = 0;
            string sPictureFromClause;
            sQueryFrom = "";
            sPictureFromClause = "ds.DocumentID";

            // create replacement table
            // ------------
            rsAttributes = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdattributes","", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Joins the product to its description in the current language, its variants, the
            // product and variant attribute values and its manufacturer, all as left joins, so a
            // product lacking any of these still gives a row.
            sQueryFrom = "tdProducts p LEFT JOIN tdProductDesc pd ON p.ProductID=pd.ProductID AND pd.Language=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentLanguage);
            sQueryFrom = sQueryFrom + " LEFT JOIN tdProductVariants pv ON pv.ProductID=p.ProductID";
            sQueryFrom = sQueryFrom + " LEFT JOIN tdAttributeValues pav ON pav.EntityID=2000 AND pav.RecordID=p.ProductID";
            // Variant attribute values are matched by the variant id, with 0 used when the product
            // has no variant.
            sQueryFrom = sQueryFrom + " LEFT JOIN tdAttributeValues pvav ON pvav.EntityID=2200 AND pvav.RecordID=ISNULL(pv.VariantID,0)";
            sQueryFrom = sQueryFrom + " LEFT JOIN tdManufacturers m ON m.ManufacturerID=p.ManufacturerID";

            oBuilder = new Sys.Tools.FastString();
            // EANNumber prefers the variant's value over the product's.
            oBuilder.bAppend("ISNULL(pv.EANNumber,p.EANNumber) as EANNumber");
            oBuilder.bAppend(",p.*");
            oBuilder.bAppend(",pd.*");
            oBuilder.bAppend(",pv.*");
            oBuilder.bAppend(",m.*");
            while (!rsAttributes.EOF)
            {
                // Each attribute in tdattributes adds a column Attr_<name> that takes the
                // variant's value when it is not null and the product's value otherwise. Example:
                // an attribute named Color yields the column Attr_Color.
                oBuilder.bAppend(",ISNULL(pvav.Attr_" + rsAttributes.get_Item("AttributeName").sValue + ",pav.Attr_" + rsAttributes.get_Item("AttributeName").sValue + ") as 'Attr_" + rsAttributes.get_Item("AttributeName").sValue + "'");
                rsAttributes.MoveNext();
            }

            rsProdInfo = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, oBuilder.sString, sQueryFrom, "p.ProductID=" + lProductID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);


            // Without a product row the table holds only picture links, so all other placeholders
            // are replaced by empty text.
            if (rsProdInfo.RecordCount > 0)
                Sys.Data.DynamicObjectTools.gbInit(oReplacementTable, rsProdInfo);
            // ------------

            // Main picture
            // ------
            string sURL;
            bool bPictureLinksWOSSL = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "ebayPictureLinksWithoutSSL", false, 0, 0);

            // The main picture link is computed only when its placeholder occurs, with the same
            // main-picture query as gRefreshImagesFromDescription.
            if (StringFunctions.InStr(-1, sDesc, "$" + msProductMainPicture + "$", true) > 0)
            {
                // refresh main picture
                int lDocumentID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ds.DocumentID", "tdDocumentReferences dr JOIN tdDocuments ds ON ds.DocumentID = dr.DocumentID AND dr.IsMainPicture = -1 JOIN tsDocumentTypes dt ON dt.DocumentType = 'Image' AND dt.DocumentTypeID = ds.DocumentType", "dr.TypeID = 2 AND SystemDoc = 0 AND ISNULL(PrivateDocID, 0) < 1 AND dr.ReferenceID = " + lProductID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lDocumentID > 0)
                {
                    string dummy = "";
                    sURL = Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, !bPictureLinksWOSSL, lDocumentID, false, "", ref dummy, "", false);
                    oReplacementTable.set_Prop(msProductMainPicture, sURL);
                }
            }

            // Secondary picture links are always computed, using the same query choice and order
            // as gRefreshImagesFromDescription. They are stored as ProductSecondaryPicture_0, _1
            // and so on, so the numbering matches the images built there.
            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdWebShopProductDocuments", "ProductID = " + lProductID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                rsSecDocs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sPictureFromClause, "tdDocuments AS ds INNER JOIN tdDocumentReferences AS dp ON ds.DocumentID = dp.DocumentID AND TypeID = 2 LEFT OUTER JOIN tdWebShopProductDocuments AS wspd ON wspd.DocumentID = dp.DocumentID AND wspd.ProductID = dp.ReferenceID INNER JOIN tsDocumentTypes AS ts ON ts.DocumentTypeID = ds.documentType LEFT JOIN tdDocumentGroups dg ON ds.DocumentGroup = dg.DocumentGroupName", " ISNULL(wspd.WebShopID, 1) = 1 AND ebay <> 0 AND dp.ReferenceID = " + lProductID, "", "PosID, DocumentDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
                rsSecDocs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sPictureFromClause, "tdDocumentReferences dr JOIN tdDocuments ds ON ds.DocumentID = dr.DocumentID AND dr.IsMainPicture <> -1 JOIN tsDocumentTypes dt ON dt.DocumentType = 'Image' AND dt.DocumentTypeID = ds.DocumentType", "dr.TypeID = 2 AND SystemDoc = 0 AND ISNULL(PrivateDocID, 0) < 1 AND dr.ReferenceID = " + lProductID, "", "ds.DocumentPath", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            Sys.Data.Recordset tmpWith4 = rsSecDocs;
            while (!tmpWith4.EOF)
            {
                string dummy = "";
                sURL = Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, !bPictureLinksWOSSL, tmpWith4.get_Fields(0).lValue, false, "", ref dummy, "", false);
                oReplacementTable.set_Prop(msProductSecondaryPicture + lDocCount, sURL);
                tmpWith4.MoveNext();
                lDocCount++;
            }
            // ------


            // replace content
            // -----------------
            int lCounter = 0;
            // Repeatedly takes the first placeholder still in the text and replaces every
            // occurrence of $name$ with its table value, or with empty text for an unknown name.
            // Each pass removes that placeholder unless the inserted value brings a new one.
            string sPlaceHolder = Sys.Main.PlaceHolders.gsGetFirstPlaceholder(sDesc);
            while (!string.IsNullOrEmpty(sPlaceHolder))
            {
                if (lCounter > 1000) break;   // sicherheitshalber die Loop nach 1000 Versuchen abbrechen
                sDesc = StringFunctions.Replace(sDesc, "$" + sPlaceHolder + "$", oReplacementTable.get_sProp(sPlaceHolder, ""), true);
                sPlaceHolder = Sys.Main.PlaceHolders.gsGetFirstPlaceholder(sDesc);
                lCounter += 1;
            }
            // -----------------

            return sDesc;
        }

        /// <summary>   Gets the shipment conditions from a BaseCondition to the one which is supported on eBayDeutschland. </summary>
        ///
        /// <param name="oClientInfo">      Information describing the client. </param>
        /// <param name="lSiteID">          Identifier for the site. </param>
        /// <param name="oBaseCondition">   The base condition of the shipment. </param>
        ///
        /// <returns>   A ShipmentCondition. </returns>
        private ShipmentCondition moGetShippmentCondition(Sys.Data.ClientInfo oClientInfo, int lSiteID, ShipmentCondition oBaseCondition)
        {
            // A condition whose service is active for this site is returned unchanged, without any
            // further lookups.
            string sSQLWhere = "InActive=0 AND SiteID=" + lSiteID + " AND ServiceID=" + oBaseCondition.lShippingServiceID;
            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", "tdebayShippingServices", sSQLWhere, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) return oBaseCondition;
            sSQLWhere = "SiteID=" + lSiteID + " AND ServiceID=" + oBaseCondition.lShippingServiceID;
            // Otherwise the service's MappedToServiceID for this site is looked up. A result of 0
            // means no mapping exists, and the original condition is returned.
            int lNewServiceID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MappedToServiceID", "tdebayShippingServices", sSQLWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lNewServiceID == 0) return oBaseCondition;
            // Builds a new condition for the mapped service, copying id, location and condition
            // name from the original. The service name, description, expedited flag and
            // international flag come from the mapped service's row below.
            ShipmentCondition oCondition = new ShipmentCondition();
            oCondition.lShipmentConditionID = oBaseCondition.lShipmentConditionID;
            oCondition.sShippingLocationName = oBaseCondition.sShippingLocationName;
            oCondition.lShippingServiceID = lNewServiceID;
            oCondition.sShipmentConditionName = oBaseCondition.sShipmentConditionName;
            sSQLWhere = "SiteID=" + lSiteID + " AND ServiceID=" + lNewServiceID;
            Sys.Data.Recordset rsShippingService = Sys.Data.DataMethods.grsGetDBRecordsetCache(oClientInfo, "ServiceDesc,Expedited,International,ServiceName", "tdebayShippingServices", sSQLWhere, string.Empty, string.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsShippingService.EOF)
            {
                oCondition.sShippingServiceName = rsShippingService.get_Item(3).sValue;
                oCondition.sShippingServiceDesc = rsShippingService.get_Item(0).sValue;
                oCondition.bShippingServiceExpedited = DataTypeFunctions.gbCBool(rsShippingService.get_Item(1).lValue);
                oCondition.bShippingServiceInternational = DataTypeFunctions.gbCBool(rsShippingService.get_Item(2).lValue);
            }
            rsShippingService.Close();
            // The location description is looked up by site and location name; both this lookup
            // and the service row use the cached query variants.
            oCondition.sShippingLocationDesc = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "LocationDesc", "tdebayShippingLocations", "SiteID=" + lSiteID + " AND LocationName=" + Sys.Data.DataTools.gsStr2Sql(oCondition.sShippingLocationName), string.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            //Price
            if (oCondition.sPrice == null & oBaseCondition.sPrice == null)
            {
                oCondition.sPrice = Delivery.gsGetDeliveryCosts(oClientInfo, oCondition.sShipmentConditionName, oCondition.sShippingLocationName, lProductID, lVariantID);
            }
            else
            {
                oCondition.sPrice = oBaseCondition.sPrice;
            }

            // The mapped condition is checked again, so a chain of mappings is followed until an
            // active or unmapped service is reached. Example: service 10, inactive on the site and
            // mapped to 12, which is active, returns the condition built for 12.
            return moGetShippmentCondition(oClientInfo, lSiteID, oCondition);
        }

        /// <summary>   Add Variants to Items </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        /// <param name="oItem">        eBay-Item. </param>
        public void gbEbayAddVariations(Sys.Data.ClientInfo oClientInfo, Item oItem)
        {
            // Any exception inside this method is caught and discarded. A missing oVariations or a
            // failing query therefore ends the method without a message.
            try
            {
                //Variantenerstellung ueber den Wizard, damit etwas anderes Preise
                bool nwbAddWizardVariantsSet = oItem.gbAddWizardVariantsSet;

                Sys.Data.Recordset rsVar = new Sys.Data.Recordset();
                int lProductID = oItem.lProductID;
                // The unit is read for oItem's product, not this instance's, and is passed to
                // every variant row written below.
                string sUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "isnull(SalesUnit,BaseUnit)", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                rsVar = ToolFunctions.grsGetProductVariations(oClientInfo, lProductID);

                // Every product variant row is compared with every eBay variation, so the number
                // of comparisons is the product of the two counts.
                rsVar.MoveFirst();
                while (!rsVar.EOF)
                {
                    foreach (com.ebay.developer.VariationType oVar in oItem.oVariations.Variation)
                    {
                        int lVarID = rsVar.get_Fields("VariantID").lValue;
                        // The part of the variation SKU after the first slash is parsed as the
                        // variant id; example: "A100/57" gives 57. Without a slash IndexOf returns
                        // -1, so the whole SKU is parsed.
                        int iVarID;

                        //Versuchen den zweiten Teil der SKU, die die VariantenID beinhaltet, in einen Integer zu parsen.
                        if (int.TryParse(oVar.SKU.Substring(oVar.SKU.IndexOf("/") + 1), out iVarID))
                        {
                            decimal cPrice;
                            decimal cQuantity = 0;
                            // Wizard-set variations keep their own start price and quantity.
                            // Otherwise the price comes from the product variant row, and the
                            // quantity stays 0 so that gbEbayAddVariation fills it.
                            if (nwbAddWizardVariantsSet)
                            {
                                //Preis aus der VariantenverlaufsInfo nehmen.
                                cPrice = (decimal)oVar.StartPrice.Value;
                                cQuantity = oVar.Quantity;
                            }
                            else
                            {
                                //Preis aus Artikel nehmen.
                                cPrice = rsVar.get_Fields("Price").cValue;
                            }

                            string sSKU = rsVar.get_Fields("SKU").sValue;
                            string sVariantDesc = rsVar.get_Fields("VariantDesc").sValue;

                            // nur die zur SKU passende Variante uebernehmen
                            if (lVarID == iVarID)
                            {
                                // Only the variation whose SKU matches this row's VariantID is
                                // written. The SKU and description written come from the product
                                // variant row, not from the eBay variation.
                                gbEbayAddVariation(oClientInfo, oVar, lProductID, lVarID, sSKU, cPrice, sVariantDesc, sUnit, cQuantity);
                            }

                        }
                    }
                    rsVar.MoveNext();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>   Add Variants to Items </summary>
        ///
        /// <param name="oClientInfo">  Information describing the client. </param>
        /// <param name="oVariation">   Items Variationtype. </param>
        /// <param name="lProductID">    Productid. </param>
        /// <param name="lVariantID">    VariantID. </param>
        /// <param name="sSKU">    SKU-Number. </param>
        /// <param name="cPrice">    Selling Price. </param>
        /// <param name="sVariantDesc">    Variant Description. </param>
        /// <param name="sUnit">    Unit. </param>

        private void gbEbayAddVariation(Sys.Data.ClientInfo oClientInfo, com.ebay.developer.VariationType oVariation, int lProductID, int lVariantID, string sSKU, decimal cPrice, string sVariantDesc, string sUnit, decimal cQuantity = 0)
        {
            try
            {
                // Each call takes a fresh record id for tsTempGeneral and uses it as MainID, so
                // every variant row gets its own MainID.
                int lTempId = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tsTempGeneral");
                string UserId = oClientInfo.oClientProperties.sCurrentUser;
                //Booking information
                decimal bookedStock = 0;
                decimal bookedInOpenOrders = 0;
                // gsGetPosStateText fills bookedStock and bookedInOpenOrders by reference for this
                // product, unit and variant at the current local time.
                dorrador.FrontendApp.AspSalesTools.SalesOrderInfo.gsGetPosStateText(oClientInfo, lProductID, sUnit, 0, 0, ref bookedStock, ref bookedInOpenOrders, false, true, System.DateTime.UtcNow.ToLocalTime(), lVariantID);
                // A quantity of 0, which is always the case for non-wizard variants, is replaced
                // by the quantity booked in open orders.
                if (cQuantity == 0) 
                {
                    cQuantity = bookedInOpenOrders;
                }
                // Values in column order: user, temp type, MainID, product id, variant id,
                // quantity, price, variant description, SKU, EAN, booked stock, booked in open
                // orders and unit. The EAN is this instance's sEAN. The column list below must
                // keep the same order as this value list.
                string sValues = UserId.gs2Sql() + ",'eBayAddVariations'," +
                    lTempId.gs2Sql() + "," +
                    lProductID.gs2Sql() + "," +
                    lVariantID.gs2Sql() + "," +
                    cQuantity.gs2Sql() + "," +
                    cPrice.gs2Sql() + "," +
                    sVariantDesc.gs2Sql() + "," +
                    sSKU.gs2Sql() + "," +
                    sEAN.gs2Sql() + "," +
                    bookedStock.gs2Sql() + "," +
                    bookedInOpenOrders.gs2Sql() + "," +
                    sUnit.gs2Sql();

                string strSQL = "INSERT INTO tsTempGeneral(UserInitials, TempType, MainID,ID1, ID2 , Value1,Value2,Desc1,Desc2, Desc3,Value3,Value4,Desc4)";

                strSQL += " VALUES (" + sValues + ")";
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, strSQL);
            }
            catch (Exception e)
            {
                // A failure adds a translated prefix and the exception message to the client's
                // errors. The exception stops here, so the loop in gbEbayAddVariations goes on
                // with the next variant.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Einlesen eines Variantenartikels: ") + e.Message);
            }
        }
    }
}
