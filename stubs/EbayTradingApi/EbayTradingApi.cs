// Stands for the eBay Trading API web-service proxy (the SOAP types and eBayAPIInterfaceService that a
// web reference to eBay's WSDL generates; not served as a package): only the types and members that
// 143 Sales.Ebay calls. The rest of the proxy is 143's own VB files (com/ebay/developer, My/Reference.vb).
using System;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer
{
    public partial class AbstractRequestType
    {
        public string Version;
        public string ErrorLanguage;
        public DetailLevelCodeType[] DetailLevel;
    }
    public partial class AbstractResponseType
    {
        /// <summary>
        /// With no [XmlElement] on this array, XmlSerializer reads Errors as one wrapper element
        /// holding items named ErrorType. The generated eBay proxy marks it [XmlElement("Errors")],
        /// so each repeated Errors element of a response becomes one error there.
        /// </summary>
        public ErrorType[] Errors;
        public AckCodeType Ack;
        public DateTime Timestamp;
    }
    public partial class AmountType
    {
        /// <summary>
        /// Value and currencyID carry no [XmlText] or [XmlAttribute] here, so XmlSerializer maps
        /// both to child elements. An amount sent as &lt;StartPrice
        /// currencyID="EUR"&gt;9.99&lt;/StartPrice&gt; is read by the generated proxy from its text
        /// and attribute, but here it stays 0 and USD, the first enum value.
        /// </summary>
        public double Value;
        public CurrencyCodeType currencyID;
    }
    public partial class AttributeSetType
    {
        public AttributeType[] Attribute;
        public int attributeSetID;
        public bool attributeSetIDSpecified;
    }
    public partial class AttributeType
    {
        public ValType[] Value;
        public int attributeID;
        public bool attributeIDSpecified;
    }
    public partial class BestOfferDetailsType
    {
        public bool BestOfferEnabled;
        public bool BestOfferEnabledSpecified;
    }
    public partial class BestOfferType
    {
        public string BestOfferID;
        public UserType Buyer;
        public string BuyerMessage;
        public string CallStatus;
        public AmountType Price;
        public int Quantity;
        public bool QuantitySpecified;
        public BestOfferStatusCodeType Status;
        public bool StatusSpecified;
    }
    public partial class CategoryFeatureType
    {
        public string CategoryID;
        public ConditionValuesDefinitionType ConditionValues;
        [XmlElement] public ListingDurationReferenceType[] ListingDuration;
        public bool VariationsEnabled;
        public bool VariationsEnabledSpecified;
    }
    public partial class CategoryType
    {
        public string CategoryID;
        public string CategoryName;
        [XmlElement] public string[] CategoryParentID;
        /// <summary>
        /// Unlike CategoryParentID above, this array has no [XmlElement]. Repeated
        /// CategoryParentName elements are therefore not read as items the way the generated proxy
        /// reads them.
        /// </summary>
        public string[] CategoryParentName;
        public bool Expired;
        public bool ExpiredSpecified;
        public bool LeafCategory;
        public bool LeafCategorySpecified;
        public bool ORPA;
        public bool ORPASpecified;
        public bool Virtual;
        public bool VirtualSpecified;
    }
    public partial class CharacteristicType { }
    public partial class CharacteristicsSetType { }
    public partial class ConditionType
    {
        public string DisplayName;
        public int ID;
    }
    public partial class CrossPromotionsType { }
    public partial class CurrencyDetailsType
    {
        public CurrencyCodeType Currency;
    }
    public partial class CustomSecurityHeaderType : SoapHeader
    {
        public UserIdPasswordType Credentials;
        public string eBayAuthToken;
    }
    public partial class DisputeMessageType
    {
        public DateTime MessageCreationTime;
        public bool MessageCreationTimeSpecified;
        public int MessageID;
        public bool MessageIDSpecified;
        public DisputeMessageSourceCodeType MessageSource;
        public bool MessageSourceSpecified;
        public string MessageText;
    }
    public partial class DisputeType
    {
        public string BuyerUserID;
        public DateTime DisputeCreatedTime;
        public bool DisputeCreatedTimeSpecified;
        public DisputeExplanationCodeType DisputeExplanation;
        public bool DisputeExplanationSpecified;
        public string DisputeID;
        public DisputeMessageType[] DisputeMessage;
        public DateTime DisputeModifiedTime;
        public bool DisputeModifiedTimeSpecified;
        public DisputeReasonCodeType DisputeReason;
        public bool DisputeReasonSpecified;
        public DisputeRecordTypeCodeType DisputeRecordType;
        public bool DisputeRecordTypeSpecified;
        public DisputeStateCodeType DisputeState;
        public bool DisputeStateSpecified;
        public DisputeStatusCodeType DisputeStatus;
        public bool DisputeStatusSpecified;
        public bool Escalation;
        public bool EscalationSpecified;
        public ItemType Item;
        public string OtherPartyName;
        public string TransactionID;
    }
    public partial class ErrorType
    {
        public string ErrorCode;
        public string LongMessage;
        public SeverityCodeType SeverityCode;
        public string ShortMessage;
    }
    public partial class FeeType
    {
        public AmountType Fee;
        public string Name;
    }
    public partial class FeedbackDetailType
    {
        public string CommentText;
        public DateTime CommentTime;
        public bool CommentTimeSpecified;
        public CommentTypeCodeType CommentType;
        public bool CommentTypeSpecified;
        public string CommentingUser;
        public int CommentingUserScore;
        public bool CommentingUserScoreSpecified;
        public string FeedbackResponse;
        public string ItemID;
        public AmountType ItemPrice;
        public string ItemTitle;
        public string TransactionID;
    }
    public partial class FeedbackInfoType
    {
        public string CommentText;
        public CommentTypeCodeType CommentType;
        public bool CommentTypeSpecified;
        public string TargetUser;
    }
    public partial class InternationalShippingServiceOptionsType
    {
        public string[] ShipToLocation;
        public string ShippingService;
        public AmountType ShippingServiceAdditionalCost;
        public AmountType ShippingServiceCost;
        public int ShippingServicePriority;
        public bool ShippingServicePrioritySpecified;
    }
    public partial class ItemType
    {
        public AttributeSetType[] AttributeSetArray;
        public BestOfferDetailsType BestOfferDetails;
        public bool BestOfferEnabled;
        public bool BestOfferEnabledSpecified;
        public AmountType BuyItNowPrice;
        public int ConditionID;
        public bool ConditionIDSpecified;
        public CountryCodeType Country;
        public bool CountrySpecified;
        public CurrencyCodeType Currency;
        public bool CurrencySpecified;
        public string Description;
        public int DispatchTimeMax;
        public bool DispatchTimeMaxSpecified;
        public bool GetItFast;
        public bool GetItFastSpecified;
        /// <summary>
        /// eBay sends ItemSpecifics as a wrapper of NameValueList elements, which the generated
        /// proxy maps with [XmlArrayItem("NameValueList")]. With no attribute, XmlSerializer looks
        /// for items named NameValueListType instead; VariationSpecifics and VariationSpecificsSet
        /// behave the same way.
        /// </summary>
        public NameValueListType[] ItemSpecifics;
        public ListingDetailsType ListingDetails;
        public string ListingDuration;
        public ListingTypeCodeType ListingType;
        public bool ListingTypeSpecified;
        public bool LocalListingSpecified;
        public string Location;
        public string PayPalEmailAddress;
        /// <summary>
        /// PaymentMethods is a repeated element in eBay's schema and carries [XmlElement] in the
        /// generated proxy. Here it is read and written as one wrapper around items named
        /// BuyerPaymentMethodCodeType.
        /// </summary>
        public BuyerPaymentMethodCodeType[] PaymentMethods;
        public PictureDetailsType PictureDetails;
        public string PostalCode;
        public CategoryType PrimaryCategory;
        public ProductListingDetailsType ProductListingDetails;
        public int Quantity;
        public int QuantityAvailable;
        public bool QuantitySpecified;
        public AmountType ReservePrice;
        public ReturnPolicyType ReturnPolicy;
        public DateTime ScheduleTime;
        public bool ScheduleTimeSpecified;
        public CategoryType SecondaryCategory;
        public ShippingDetailsType ShippingDetails;
        public SiteCodeType Site;
        public bool SiteSpecified;
        public AmountType StartPrice;
        public StorefrontType Storefront;
        public string SubTitle;
        public string Title;
        public string UUID;
        public VATDetailsType VATDetails;
        public VariationsType Variations;
        public bool eBayPlus;
        public bool eBayPlusSpecified;
        public string ItemID;
        public string SKU;
    }
    public partial class ListingDetailsType
    {
        public AmountType BestOfferAutoAcceptPrice;
        public AmountType MinimumBestOfferPrice;
    }
    public partial class ListingDurationDefinitionType
    {
        [XmlElement] public string[] Duration;
        [XmlAttribute] public int durationSetID;
    }
    public partial class ListingDurationReferenceType
    {
        [XmlText] public int Value;
        [XmlAttribute] public ListingTypeCodeType type;
    }
    public partial class MyMessagesAlertType
    {
        public string AlertID;
        public DateTime CreationDate;
        public bool CreationDateSpecified;
        public DateTime ExpirationDate;
        public bool ExpirationDateSpecified;
        public string ExternalAlertID;
        public MyMessagesFolderType Folder;
        public string ItemID;
        public DateTime LastReadDate;
        public bool LastReadDateSpecified;
        public string Priority;
        public bool Read;
        public bool ReadSpecified;
        public DateTime ReceiveDate;
        public bool ReceiveDateSpecified;
        public string RecipientUserID;
        public DateTime ResolutionDate;
        public bool ResolutionDateSpecified;
        public MyMessagesAlertResolutionStatusCode ResolutionStatus;
        public bool ResolutionStatusSpecified;
        public string Sender;
        public string Subject;
        public string Text;
    }
    public partial class MyMessagesFolderSummaryType
    {
        public long FolderID;
        public bool FolderIDSpecified;
        public string FolderName;
        public int NewAlertCount;
        public bool NewAlertCountSpecified;
        public int NewMessageCount;
        public bool NewMessageCountSpecified;
        public int TotalMessageCount;
        public bool TotalMessageCountSpecified;
    }
    public partial class MyMessagesMessageType
    {
        public DateTime CreationDate;
        public bool CreationDateSpecified;
        public string ExternalMessageID;
        public bool Flagged;
        public bool FlaggedSpecified;
        public MyMessagesFolderType Folder;
        public string ItemID;
        public string MessageID;
        public bool Read;
        public bool ReadSpecified;
        public DateTime ReceiveDate;
        public bool ReceiveDateSpecified;
        public string SendToName;
        public string Sender;
        public string Subject;
        public string Text;
    }
    public partial class NameValueListType
    {
        public string Name;
        /// <summary>
        /// Without [XmlElement], the values of a name-value list are expected inside one Value
        /// wrapper. eBay and the generated proxy use one Value element per value.
        /// </summary>
        public string[] Value;
    }
    public partial class OfferType
    {
        public BidActionCodeType Action;
        public bool ActionSpecified;
        public AmountType ConvertedPrice;
        public int Quantity;
        public bool QuantitySpecified;
        public bool SecondChanceEnabled;
        public bool SecondChanceEnabledSpecified;
        public DateTime TimeBid;
        public bool TimeBidSpecified;
        public UserType User;
    }
    public partial class OrderType
    {
        public string BuyerCheckoutMessage;
        public CheckoutStatusType CheckoutStatus;
        public DateTime CreatedTime;
        public bool CreatedTimeSpecified;
        public string OrderID;
        public DateTime PaidTime;
        public bool PaidTimeSpecified;
        [XmlArrayItem("Transaction", IsNullable = false)]
        public TransactionType[] TransactionArray;
    }
    public partial class PaginationType
    {
        public int EntriesPerPage;
        public bool EntriesPerPageSpecified;
        public int PageNumber;
        public bool PageNumberSpecified;
    }
    public partial class PaginationResultType
    {
        public int TotalNumberOfPages;
        public int TotalNumberOfEntries;
    }
    public partial class PictureDetailsType
    {
        public GalleryTypeCodeType GalleryType;
        /// <summary>
        /// PictureURL repeats once per picture in eBay's schema and carries [XmlElement] in the
        /// generated proxy. Here it is treated as a single wrapper element.
        /// </summary>
        public string[] PictureURL;
    }
    public partial class PicturesType
    {
        public string VariationSpecificName;
        public VariationSpecificPictureSetType[] VariationSpecificPictureSet;
    }
    public partial class ProductListingDetailsType
    {
        public string EAN;
    }
    public partial class RecommendationsType { }
    public partial class RefundDetailsType
    {
        public string Description;
        public string RefundOption;
    }
    public partial class ReturnPolicyType
    {
        public string RefundOption;
        public string ReturnsAcceptedOption;
        public string ReturnsWithinOption;
        public string ShippingCostPaidByOption;
    }
    public partial class ReturnsAcceptedDetailsType
    {
        public string Description;
        public string ReturnsAcceptedOption;
    }
    public partial class ReturnsWithinDetailsType
    {
        public string Description;
        public string ReturnsWithinOption;
    }
    public partial class ShipmentTrackingDetailsType
    {
        public string ShipmentTrackingNumber;
        public string ShippingCarrierUsed;
    }
    public partial class ShipmentType
    {
        public ShipmentTrackingDetailsType[] ShipmentTrackingDetails;
    }
    public partial class ShippingCostPaidByDetailsType
    {
        public string Description;
        public string ShippingCostPaidByOption;
    }
    public partial class ShippingDetailsType
    {
        public InternationalShippingServiceOptionsType[] InternationalShippingServiceOption;
        /// <summary>
        /// Both shipping option arrays are repeated elements that the generated proxy marks
        /// [XmlElement]. Here XmlSerializer expects a wrapper element with items named after the
        /// item type.
        /// </summary>
        public ShippingServiceOptionsType[] ShippingServiceOptions;
    }
    public partial class ShippingLocationDetailsType
    {
        public string Description;
        public string ShippingLocation;
    }
    public partial class ShippingServiceDetailsType
    {
        public AnnouncementMessageType[] DeprecationDetails;
        public string Description;
        public bool ExpeditedService;
        public bool ExpeditedServiceSpecified;
        public bool InternationalService;
        public bool InternationalServiceSpecified;
        public int MappedToShippingServiceID;
        public bool MappedToShippingServiceIDSpecified;
        public string ShippingService;
        public int ShippingServiceID;
        public bool ValidForSellingFlow;
        public bool ValidForSellingFlowSpecified;
    }
    public partial class ShippingServiceOptionsType
    {
        public bool ExpeditedService;
        public bool ExpeditedServiceSpecified;
        public string ShippingService;
        public AmountType ShippingServiceAdditionalCost;
        public AmountType ShippingServiceCost;
        public int ShippingServicePriority;
        public bool ShippingServicePrioritySpecified;
    }
    public partial class StoreCustomCategoryType
    {
        public long CategoryID;
        public StoreCustomCategoryType[] ChildCategory;
        public string Name;
    }
    public partial class StorefrontType
    {
        public long StoreCategory2ID;
        public long StoreCategoryID;
    }
    public partial class TransactionType
    {
        public AmountType AmountPaid;
        public UserType Buyer;
        public string BuyerMessage;
        public DateTime CreatedDate;
        public bool CreatedDateSpecified;
        public FeedbackInfoType FeedbackLeft;
        public FeedbackInfoType FeedbackReceived;
        public ItemType Item;
        public DateTime PaidTime;
        public bool PaidTimeSpecified;
        public string PayPalEmailAddress;
        public int QuantityPurchased;
        public bool QuantityPurchasedSpecified;
        public DateTime ShippedTime;
        public bool ShippedTimeSpecified;
        public ShippingServiceOptionsType ShippingServiceSelected;
        public TransactionStatusType Status;
        public string TransactionID;
        public AmountType TransactionPrice;
        public VariationType Variation;
    }
    public partial class URLDetailsType
    {
        public string URL;
        public URLTypeCodeType URLType;
    }
    public partial class UserIdPasswordType
    {
        public string AppId;
        public string AuthCert;
        public string DevId;
        public string Password;
        public string Username;
    }
    public partial class UserType
    {
        public string Email;
        public float PositiveFeedbackPercent;
        public bool PositiveFeedbackPercentSpecified;
        public string UserFirstName;
        public string UserID;
        public string UserLastName;
        public BuyerType BuyerInfo;
        public AddressType RegistrationAddress;
    }
    public partial class VATDetailsType
    {
        public bool BusinessSeller;
        public bool BusinessSellerSpecified;
        public bool RestrictedToBusiness;
        public bool RestrictedToBusinessSpecified;
        public float VATPercent;
        public bool VATPercentSpecified;
    }
    public partial class ValType
    {
        public int ValueID;
        public bool ValueIDSpecified;
        public string ValueLiteral;
    }
    public partial class VariationProductListingDetailsType
    {
        public string EAN;
    }
    public partial class VariationSpecificPictureSetType
    {
        public string[] PictureURL;
        public string VariationSpecificValue;
    }
    public partial class VariationType
    {
        public int Quantity;
        public bool QuantitySpecified;
        public string SKU;
        public AmountType StartPrice;
        public VariationProductListingDetailsType VariationProductListingDetails;
        public NameValueListType[] VariationSpecifics;
    }
    public partial class VariationsType
    {
        public PicturesType[] Pictures;
        /// <summary>
        /// Variation and Pictures repeat directly under Variations in eBay's schema and carry
        /// [XmlElement] in the generated proxy. Here each is read as a wrapper instead.
        /// </summary>
        public VariationType[] Variation;
        public NameValueListType[] VariationSpecificsSet;
    }
    public partial class AddressType
    {
        public string AddressID;
        public string CityName;
        public string CompanyName;
        public CountryCodeType Country;
        public string CountryName;
        public bool CountrySpecified;
        public string Name;
        public string Phone;
        public string PostalCode;
        public string StateOrProvince;
        public string Street1;
        public string Street2;
    }
    public partial class CompleteSaleRequestType : AbstractRequestType
    {
        public FeedbackInfoType FeedbackInfo;
        public string ItemID;
        public ShipmentType Shipment;
        public string TransactionID;
        public bool Paid;
        public bool PaidSpecified;
    }
    public partial class CompleteSaleResponseType : AbstractResponseType { }
    public partial class DeleteMyMessagesRequestType : AbstractRequestType
    {
        /// <summary>
        /// The generated proxy writes AlertIDs and MessageIDs as wrappers of AlertID and MessageID
        /// elements via [XmlArrayItem]. With no attribute, XmlSerializer names each item string,
        /// which also holds for the same arrays in GetMyMessages and ReviseMyMessages.
        /// </summary>
        public string[] AlertIDs;
        public string[] MessageIDs;
    }
    public partial class DeleteMyMessagesResponseType : AbstractResponseType { }
    public partial class FetchTokenRequestType : AbstractRequestType
    {
        public string SecretID;
    }
    public partial class FetchTokenResponseType : AbstractResponseType
    {
        public DateTime HardExpirationTime;
        public string eBayAuthToken;
    }
    public partial class GetCategoriesRequestType : AbstractRequestType { }
    public partial class GetCategoriesResponseType : AbstractResponseType
    {
        [XmlArrayItem("Category", IsNullable = false)] public CategoryType[] CategoryArray;
        public int CategoryCount;
        public bool CategoryCountSpecified;
        public string CategoryVersion;
        public bool ReservePriceAllowed;
        public bool ReservePriceAllowedSpecified;
    }
    public partial class GetCategoryFeaturesRequestType : AbstractRequestType
    {
        public bool AllFeaturesForCategory;
        public string CategoryID;
        public FeatureIDCodeType[] FeatureID;
        public int LevelLimit;
        public bool ViewAllNodes;
    }
    public partial class GetCategoryFeaturesResponseType : AbstractResponseType
    {
        [XmlElement] public CategoryFeatureType[] Category;
        public FeatureDefinitionsType FeatureDefinitions;
        public SiteDefaultsType SiteDefaults;
    }
    public partial class GetFeedbackRequestType : AbstractRequestType
    {
        public PaginationType Pagination;
    }
    public partial class GetFeedbackResponseType : AbstractResponseType
    {
        /// <summary>
        /// eBay wraps feedback entries in FeedbackDetail elements, mapped by
        /// [XmlArrayItem("FeedbackDetail")] in the generated proxy. Here the items are looked for
        /// under the name FeedbackDetailType.
        /// </summary>
        public FeedbackDetailType[] FeedbackDetailArray;
        public int FeedbackDetailItemTotal;
        public bool FeedbackDetailItemTotalSpecified;
    }
    public partial class GetMyMessagesRequestType : AbstractRequestType
    {
        public string[] AlertIDs;
        public DateTime EndTime;
        public bool EndTimeSpecified;
        public long FolderID;
        public bool FolderIDSpecified;
        public string[] MessageIDs;
        public DateTime StartTime;
        public bool StartTimeSpecified;
    }
    public partial class GetMyMessagesResponseType : AbstractResponseType
    {
        public MyMessagesAlertType[] Alerts;
        /// <summary>
        /// In eBay's response, Alerts holds Alert elements and Messages holds Message elements, and
        /// the generated proxy maps these with [XmlArrayItem]. Here the items are looked for under
        /// their type names.
        /// </summary>
        public MyMessagesMessageType[] Messages;
        public MyMessagesSummaryType Summary;
    }
    public partial class GetStoreRequestType : AbstractRequestType
    {
        public bool CategoryStructureOnly;
    }
    public partial class GetStoreResponseType : AbstractResponseType
    {
        public StoreType Store;
    }
    public partial class GetSuggestedCategoriesRequestType : AbstractRequestType
    {
        public string Query;
    }
    public partial class GetSuggestedCategoriesResponseType : AbstractResponseType
    {
        public int CategoryCount;
        public bool CategoryCountSpecified;
        public SuggestedCategoryArrayType SuggestedCategoryArray;
    }
    public partial class GetUserRequestType : AbstractRequestType
    {
        public string ItemID;
        public string UserID;
    }
    public partial class GetUserResponseType : AbstractResponseType
    {
        public UserType User;
    }
    public partial class GeteBayDetailsRequestType : AbstractRequestType
    {
        public DetailNameCodeType[] DetailName;
    }
    public partial class GeteBayDetailsResponseType : AbstractResponseType
    {
        [XmlElement] public CurrencyDetailsType[] CurrencyDetails;
        public ReturnPolicyDetailsType ReturnPolicyDetails;
        [XmlElement] public ShippingLocationDetailsType[] ShippingLocationDetails;
        [XmlElement] public ShippingServiceDetailsType[] ShippingServiceDetails;
        [XmlElement] public URLDetailsType[] URLDetails;
    }
    public partial class RespondToFeedbackRequestType : AbstractRequestType
    {
        public string ItemID;
        public string ResponseText;
        public FeedbackResponseCodeType ResponseType;
        public bool ResponseTypeSpecified;
        public string TargetUserID;
        public string TransactionID;
    }
    public partial class RespondToFeedbackResponseType : AbstractResponseType { }
    public partial class ReviseMyMessagesRequestType : AbstractRequestType
    {
        public string[] AlertIDs;
        public bool Flagged;
        public bool FlaggedSpecified;
        public string[] MessageIDs;
        public bool Read;
        public bool ReadSpecified;
    }
    public partial class ReviseMyMessagesResponseType : AbstractResponseType { }
    public partial class GetMyeBaySellingRequestType : AbstractRequestType
    {
        public ItemListCustomizationType ActiveList;
    }
    public partial class GetMyeBaySellingResponseType : AbstractResponseType
    {
        public PaginatedItemArrayType ActiveList;
    }
    public partial class GetOrdersRequestType : AbstractRequestType
    {
        public DateTime CreateTimeFrom;
        public bool CreateTimeFromSpecified;
        public DateTime CreateTimeTo;
        public bool CreateTimeToSpecified;
        public TradingRoleCodeType OrderRole;
        public bool OrderRoleSpecified;
        public PaginationType Pagination;
    }
    public partial class GetOrdersResponseType : AbstractResponseType
    {
        public PaginationResultType PaginationResult;
        [XmlArrayItem("Order", IsNullable = false)]
        public OrderType[] OrderArray;
    }
    public enum AckCodeType { Success, Failure, Warning, PartialFailure, CustomCode }
    public enum BuyerPaymentMethodCodeType { None, MOCC, AmEx, PaymentSeeDescription, CCAccepted, PersonalCheck, COD, VisaMC, PaisaPayAccepted, Other, PayPal, Discover, CashOnPickup, MoneyXferAccepted, MoneyXferAcceptedInCheckout, OtherOnlinePayments, Escrow, PrePayDelivered, CODPrePayDelivered, PostalTransfer, CustomCode, LoanCheck, CashInPerson, ELV, PaisaPayEscrow, PaisaPayEscrowEMI, IntegratedMerchantCreditCard, Moneybookers, Paymate, ProPay, PayOnPickup, Diners, StandardPayment, DirectDebit, CreditCard }
    public enum CommentTypeCodeType { Positive, Neutral, Negative, Withdrawn, IndependentlyWithdrawn, CustomCode }
    public enum CompleteStatusCodeType { Incomplete, Complete, CustomCode, Pending }
    public enum CountryCodeType { AF, AL, DZ, AS, AD, AO, AI, AQ, AG, AR, AM, AW, AU, AT, AZ, BS, BH, BD, BB, BY, BE, BZ, BJ, BM, BT, BO, BA, BW, BV, BR, IO, BN, BG, BF, BI, KH, CM, CA, CV, KY, CF, TD, CL, CN, CX, CC, CO, KM, CG, CD, CK, CR, CI, HR, CU, CY, CZ, DK, DJ, DM, DO, EC, EG, SV, GQ, ER, EE, ET, FK, FO, FJ, FI, FR, GF, PF, TF, GA, GM, GE, DE, GH, GI, GR, GL, GD, GP, GU, GT, GN, GW, GY, HT, HM, VA, HN, HK, HU, IS, IN, ID, IR, IQ, IE, IL, IT, JM, JP, JO, KZ, KE, KI, KP, KR, KW, KG, LA, LV, LB, LS, LR, LY, LI, LT, LU, MO, MK, MG, MW, MY, MV, ML, MT, MH, MQ, MR, MU, YT, MX, FM, MD, MC, MN, MS, MA, MZ, MM, NA, NR, NP, NL, AN, NC, NZ, NI, NE, NG, NU, NF, MP, NO, OM, PK, PW, PS, PA, PG, PY, PE, PH, PN, PL, PT, PR, QA, RE, RO, RU, RW, SH, KN, LC, PM, VC, WS, SM, ST, SA, SN, SC, SL, SG, SK, SI, SB, SO, ZA, GS, ES, LK, SD, SR, SJ, SZ, SE, CH, SY, TW, TJ, TZ, TH, TG, TK, TO, TT, TN, TR, TM, TC, TV, UG, UA, AE, GB, US, UM, UY, UZ, VU, VE, VN, VG, VI, WF, EH, YE, ZM, ZW, CustomCode }
    /// <summary>
    /// eBay's CurrencyCodeType lists many more codes than these, for example JPY. XmlSerializer
    /// throws an InvalidOperationException when a response carries a value missing from the enum,
    /// as GeteBayDetails' CurrencyDetails can.
    /// </summary>
    public enum CurrencyCodeType { USD, CAD, GBP, AUD, EUR, CHF, CNY, HKD, PHP, PLN, SEK, SGD, TWD, INR, MYR, CustomCode }
    public enum DetailLevelCodeType { ReturnAll, ReturnHeaders, ReturnMessages, ReturnSummary }
    public enum DetailNameCodeType { CurrencyDetails, ReturnPolicyDetails, ShippingLocationDetails, ShippingServiceDetails, URLDetails }
    public enum FeatureIDCodeType { ListingDurations, PaymentMethods, VariationsEnabled }
    public enum FeedbackResponseCodeType { Reply }
    public enum GalleryTypeCodeType { None, Featured, Gallery, Plus, CustomCode }
    public enum InsuranceOptionCodeType { Optional, Required, NotOffered, IncludedInShippingHandling, NotOfferedOnSite, CustomCode }
    public enum ListingStatusCodeType { Active, Ended, Completed, CustomCode, Custom }
    /// <summary>
    /// eBay's ListingTypeCodeType also has values such as LeadGeneration, AdType and CustomCode. A
    /// response naming one of them makes deserializing throw here, where the generated proxy reads
    /// it.
    /// </summary>
    public enum ListingTypeCodeType { Chinese, Dutch, FixedPriceItem }
    public enum PaymentMethodSearchCodeType { PayPal, PaisaPay, PayPalOrPaisaPay, CustomCode }
    public enum PeriodCodeType { Days_1, Days_7, Days_30, Days_60, CustomCode }
    public enum PromotionMethodCodeType { CrossSell, UpSell, CustomCode }
    public enum PromotionSchemeCodeType { ItemToItem, ItemToStoreCat, StoreToStoreCat, ItemToDefaultRule, DefaultUpSellLogic, DefaultCrossSellLogic, DefaultRule, CategoryProximity, RelatedCategoryRule, CustomCode }
    public enum RCSPaymentStatusCodeType { Canceled, Paid, Pending, CustomCode }
    /// <summary>
    /// eBay's SeverityCodeType also has Warning and CustomCode. A response that reports a warning
    /// makes XmlSerializer throw here instead of filling ErrorType.
    /// </summary>
    public enum SeverityCodeType { Error }
    public enum SiteCodeType { US, Canada, UK, Australia, Austria, Belgium_French, France, Germany, Italy, Belgium_Dutch, Netherlands, Spain, Switzerland, Taiwan, eBayMotors, HongKong, Singapore, India, China, Ireland, Malaysia, Philippines, Poland, Sweden, CustomCode, CanadaFrench, Russia }
    public enum TradingRoleCodeType { Buyer, Seller, CustomCode }
    /// <summary>
    /// eBay defines more URL types than these three, and GeteBayDetails returns them. Any value not
    /// listed here makes deserializing throw.
    /// </summary>
    public enum URLTypeCodeType { MyeBayURL, ViewItemURL, ViewUserURL }

    [WebServiceBinding(Name = "eBayAPISoapBinding", Namespace = "urn:ebay:apis:eBLBaseComponents")]
    public partial class eBayAPIInterfaceService : SoapHttpClientProtocol
    {
        private const string Ns = "urn:ebay:apis:eBLBaseComponents";
        public CustomSecurityHeaderType RequesterCredentials;

        // The setting EBAY_TRADING_API_URL (environment) points the calls at a stand-in server
        // (stubs/EbayTradingServer); the query (call name, site, version) stays.
        protected override System.Net.WebRequest GetWebRequest(Uri uri)
        {
            string sUrl = Environment.GetEnvironmentVariable("EBAY_TRADING_API_URL");
            // The generated proxy has no such override and always sends each call to Url.
            return base.GetWebRequest(string.IsNullOrEmpty(sUrl) ? uri : new Uri(sUrl + uri.Query));
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("CompleteSaleResponse", Namespace = Ns)]
        public CompleteSaleResponseType CompleteSale([XmlElement(Namespace = Ns)] CompleteSaleRequestType CompleteSaleRequest)
        {
            return (CompleteSaleResponseType)Invoke("CompleteSale", new object[] { CompleteSaleRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("DeleteMyMessagesResponse", Namespace = Ns)]
        public DeleteMyMessagesResponseType DeleteMyMessages([XmlElement(Namespace = Ns)] DeleteMyMessagesRequestType DeleteMyMessagesRequest)
        {
            return (DeleteMyMessagesResponseType)Invoke("DeleteMyMessages", new object[] { DeleteMyMessagesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("FetchTokenResponse", Namespace = Ns)]
        public FetchTokenResponseType FetchToken([XmlElement(Namespace = Ns)] FetchTokenRequestType FetchTokenRequest)
        {
            return (FetchTokenResponseType)Invoke("FetchToken", new object[] { FetchTokenRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetCategoriesResponse", Namespace = Ns)]
        public GetCategoriesResponseType GetCategories([XmlElement(Namespace = Ns)] GetCategoriesRequestType GetCategoriesRequest)
        {
            return (GetCategoriesResponseType)Invoke("GetCategories", new object[] { GetCategoriesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetCategoryFeaturesResponse", Namespace = Ns)]
        public GetCategoryFeaturesResponseType GetCategoryFeatures([XmlElement(Namespace = Ns)] GetCategoryFeaturesRequestType GetCategoryFeaturesRequest)
        {
            return (GetCategoryFeaturesResponseType)Invoke("GetCategoryFeatures", new object[] { GetCategoryFeaturesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetFeedbackResponse", Namespace = Ns)]
        public GetFeedbackResponseType GetFeedback([XmlElement(Namespace = Ns)] GetFeedbackRequestType GetFeedbackRequest)
        {
            return (GetFeedbackResponseType)Invoke("GetFeedback", new object[] { GetFeedbackRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetMyMessagesResponse", Namespace = Ns)]
        public GetMyMessagesResponseType GetMyMessages([XmlElement(Namespace = Ns)] GetMyMessagesRequestType GetMyMessagesRequest)
        {
            return (GetMyMessagesResponseType)Invoke("GetMyMessages", new object[] { GetMyMessagesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetStoreResponse", Namespace = Ns)]
        public GetStoreResponseType GetStore([XmlElement(Namespace = Ns)] GetStoreRequestType GetStoreRequest)
        {
            return (GetStoreResponseType)Invoke("GetStore", new object[] { GetStoreRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetSuggestedCategoriesResponse", Namespace = Ns)]
        public GetSuggestedCategoriesResponseType GetSuggestedCategories([XmlElement(Namespace = Ns)] GetSuggestedCategoriesRequestType GetSuggestedCategoriesRequest)
        {
            return (GetSuggestedCategoriesResponseType)Invoke("GetSuggestedCategories", new object[] { GetSuggestedCategoriesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetUserResponse", Namespace = Ns)]
        public GetUserResponseType GetUser([XmlElement(Namespace = Ns)] GetUserRequestType GetUserRequest)
        {
            return (GetUserResponseType)Invoke("GetUser", new object[] { GetUserRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GeteBayDetailsResponse", Namespace = Ns)]
        public GeteBayDetailsResponseType GeteBayDetails([XmlElement(Namespace = Ns)] GeteBayDetailsRequestType GeteBayDetailsRequest)
        {
            return (GeteBayDetailsResponseType)Invoke("GeteBayDetails", new object[] { GeteBayDetailsRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("RespondToFeedbackResponse", Namespace = Ns)]
        public RespondToFeedbackResponseType RespondToFeedback([XmlElement(Namespace = Ns)] RespondToFeedbackRequestType RespondToFeedbackRequest)
        {
            return (RespondToFeedbackResponseType)Invoke("RespondToFeedback", new object[] { RespondToFeedbackRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("ReviseMyMessagesResponse", Namespace = Ns)]
        public ReviseMyMessagesResponseType ReviseMyMessages([XmlElement(Namespace = Ns)] ReviseMyMessagesRequestType ReviseMyMessagesRequest)
        {
            return (ReviseMyMessagesResponseType)Invoke("ReviseMyMessages", new object[] { ReviseMyMessagesRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetOrdersResponse", Namespace = Ns)]
        public GetOrdersResponseType GetOrders([XmlElement(Namespace = Ns)] GetOrdersRequestType GetOrdersRequest)
        {
            return (GetOrdersResponseType)Invoke("GetOrders", new object[] { GetOrdersRequest })[0];
        }

        [SoapHeader("RequesterCredentials", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("", RequestNamespace = Ns, ResponseNamespace = Ns, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Bare)]
        [return: XmlElement("GetMyeBaySellingResponse", Namespace = Ns)]
        public GetMyeBaySellingResponseType GetMyeBaySelling([XmlElement(Namespace = Ns)] GetMyeBaySellingRequestType GetMyeBaySellingRequest)
        {
            return (GetMyeBaySellingResponseType)Invoke("GetMyeBaySelling", new object[] { GetMyeBaySellingRequest })[0];
        }
    }
    public partial class AnnouncementMessageType
    {
        public DateTime AnnouncementStartTime;
        public bool AnnouncementStartTimeSpecified;
        public DateTime EventTime;
        public bool EventTimeSpecified;
    }
    public enum BestOfferStatusCodeType { Pending, Accepted, Declined, Expired, Retracted, AdminEnded, Active, Countered, All, CustomCode }
    public enum BidActionCodeType { Unknown, Bid, NotUsed, Retraction, AutoRetraction, Cancelled, AutoCancel, Absentee, BuyItNow, Purchase, CustomCode }
    public partial class BuyerType
    {
        public AddressType ShippingAddress;
    }
    public enum CheckoutStatusCodeType { CheckoutComplete, CheckoutIncomplete, BuyerRequestsTotal, SellerResponded, CustomCode }
    public partial class CheckoutStatusType
    {
        public DateTime LastModifiedTime;
        public bool LastModifiedTimeSpecified;
        public BuyerPaymentMethodCodeType PaymentMethod;
        public bool PaymentMethodSpecified;
        public CompleteStatusCodeType Status;
        public bool StatusSpecified;
    }
    public partial class ConditionValuesDefinitionType
    {
        public ConditionType[] Condition;
    }
    public enum DisputeExplanationCodeType { BuyerHasNotResponded, BuyerRefusedToPay, BuyerNotClearedToPay, ShippingAddressNotConfirmed, PaymentMethodNotSupported, ShipCountryNotSupported, BuyerPurchasingMistake, BuyerReturnedItemForRefund, UnableToResolveTerms, BuyerNoLongerWantsItem, BuyerNoLongerRegistered, OtherExplanation, Unspecified, CustomCode }
    public enum DisputeMessageSourceCodeType { Buyer, Seller, eBay, CustomCode }
    public enum DisputeReasonCodeType { BuyerHasNotPaid, TransactionMutuallyCanceled, ItemNotReceived, SignificantlyNotAsDescribed, NoRefund, ReturnPolicyUnpaidItem, CustomCode }
    public enum DisputeRecordTypeCodeType { UnpaidItem, ItemNotReceived, CustomCode }
    public enum DisputeStateCodeType { Locked, Closed, BuyerFirstResponsePayOption, BuyerFirstResponseNoPayOption, BuyerFirstResponsePayOptionLateResponse, BuyerFirstResponseNoPayOptionLateResponse, MutualCommunicationPayOption, MutualCommunicationNoPayOption, PendingResolve, MutualWithdrawalAgreement, MutualWithdrawalAgreementLate, NotReceivedNoSellerResponse, NotAsDescribedNoSellerResponse, NotReceivedMutualCommunication, NotAsDescribedMutualCommunication, MutualAgreementOrBuyerReturningItem, ClaimOpened, NoDocumentation, ClaimClosed, ClaimDenied, ClaimPending, ClaimPaymentPending, ClaimPaid, ClaimResolved, ClaimSubmitted, CustomCode }
    public enum DisputeStatusCodeType { Closed, WaitingForSellerResponse, WaitingForBuyerResponse, ClosedFVFCreditStrike, ClosedNoFVFCreditStrike, ClosedFVFCreditNoStrike, ClosedNoFVFCreditNoStrike, StrikeAppealedAfterClosing, FVFCreditReversedAfterClosing, StrikeAppealedAndFVFCreditReversed, ClaimOpened, NoDocumentation, ClaimClosed, ClaimDenied, ClaimInProcess, ClaimApproved, ClaimPaid, ClaimResolved, ClaimSubmitted, CustomCode }
    public partial class FeatureDefinitionsType
    {
        public ListingDurationDefinitionsType ListingDurations;
    }
    public partial class ItemListCustomizationType
    {
        public bool Include;
        public bool IncludeSpecified;
        public PaginationType Pagination;
    }
    public partial class ListingDurationDefinitionsType
    {
        [XmlElement] public ListingDurationDefinitionType[] ListingDuration;
    }
    public enum MyMessagesAlertResolutionStatusCode { Unresolved, ResolvedByAutoResolution, ResolvedByUser, CustomCode }
    public partial class MyMessagesFolderType
    {
        public long FolderID;
        public bool FolderIDSpecified;
    }
    public partial class MyMessagesSummaryType
    {
        public MyMessagesFolderSummaryType[] FolderSummary;
    }
    public partial class PaginatedItemArrayType
    {
        [XmlArrayItem("Item", IsNullable = false)]
        public ItemType[] ItemArray;
        public PaginationResultType PaginationResult;
    }
    public partial class ReturnPolicyDetailsType
    {
        [XmlElement] public RefundDetailsType[] Refund;
        [XmlElement] public ReturnsAcceptedDetailsType[] ReturnsAccepted;
        [XmlElement] public ReturnsWithinDetailsType[] ReturnsWithin;
        [XmlElement] public ShippingCostPaidByDetailsType[] ShippingCostPaidBy;
    }
    public partial class SiteDefaultsType
    {
        [XmlElement] public ListingDurationReferenceType[] ListingDuration;
        [XmlElement] public BuyerPaymentMethodCodeType[] PaymentMethod;
    }
    public partial class StoreType
    {
        /// <summary>
        /// eBay wraps store categories in CustomCategory elements, mapped by
        /// [XmlArrayItem("CustomCategory")] in the generated proxy. ChildCategory above repeats
        /// directly and carries [XmlElement] there.
        /// </summary>
        public StoreCustomCategoryType[] CustomCategories;
    }
    public partial class SuggestedCategoryArrayType
    {
        /// <summary>
        /// SuggestedCategory repeats directly in eBay's response and carries [XmlElement] in the
        /// generated proxy. Here it is read as a wrapper element.
        /// </summary>
        public SuggestedCategoryType[] SuggestedCategory;
    }
    public partial class SuggestedCategoryType
    {
        public CategoryType Category;
        public int PercentItemFound;
    }
    public partial class TransactionStatusType
    {
        public CheckoutStatusCodeType CheckoutStatus;
        public bool CheckoutStatusSpecified;
        public DateTime LastTimeModified;
        public bool LastTimeModifiedSpecified;
        public BuyerPaymentMethodCodeType PaymentMethodUsed;
        public bool PaymentMethodUsedSpecified;
    }
    public partial class x
    {

    }
}
