Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer

    ''' <summary>
    ''' Defines enumerations of fixed code values, each mapped by XmlSerializer to a schema type in
    ''' the urn:ebay:apis:eBLBaseComponents namespace, with no methods or shared state.
    ''' XmlSerializer writes and reads each value as its member name, so renaming a member changes
    ''' the XML text and breaks round-tripping. The bracketed [Single] and [New] only escape Visual
    ''' Basic keywords and still serialize as Single and New. Every enum has a CustomCode member,
    ''' though not always last. Reordering members changes their integer values, which alters binary
    ''' serialization under SerializableAttribute and which member an unset field defaults to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum CategoryListingsSearchCodeType

        '''<remarks/>
        Featured

        '''<remarks/>
        SuperFeatured

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum CharacteristicsSearchCodeType

        '''<remarks/>
        [Single]

        '''<remarks/>
        Multi

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum DateSpecifierCodeType

        '''<remarks/>
        M

        '''<remarks/>
        D

        '''<remarks/>
        Y

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ExternalProductCodeType

        '''<remarks/>
        ISBN

        '''<remarks/>
        UPC

        '''<remarks/>
        ProductID

        '''<remarks/>
        EAN

        '''<remarks/>
        Keywords

        '''<remarks/>
        MPN

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum GiftServicesCodeType

        '''<remarks/>
        GiftExpressShipping

        '''<remarks/>
        GiftShipToRecipient

        '''<remarks/>
        GiftWrap

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ItemLocationCodeType

        '''<remarks/>
        ItemAvailableIn

        '''<remarks/>
        ItemLocatedIn

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ItemTypeFilterCodeType

        '''<remarks/>
        AuctionItemsOnly

        '''<remarks/>
        FixedPricedItem

        '''<remarks/>
        AllItems

        '''<remarks/>
        StoreInventoryOnly

        '''<remarks/>
        FixedPriceExcludeStoreInventory

        '''<remarks/>
        ExcludeStoreInventory

        '''<remarks/>
        AllItemTypes

        '''<remarks/>
        AllFixedPriceItemTypes

        '''<remarks/>
        CustomCode

        '''<remarks/>
        ClassifiedItemsOnly
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ListingFlowCodeType

        '''<remarks/>
        AddItem

        '''<remarks/>
        ReviseItem

        '''<remarks/>
        RelistItem

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum PaymentTypeCodeType

        '''<remarks/>
        Sale

        '''<remarks/>
        Refund

        '''<remarks/>
        SellerDeniedPayment

        '''<remarks/>
        AdminReversal

        '''<remarks/>
        AllOther

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum PictureManagerActionCodeType

        '''<remarks/>
        Add

        '''<remarks/>
        Delete

        '''<remarks/>
        Rename

        '''<remarks/>
        Move

        '''<remarks/>
        Change

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum PictureManagerDetailLevelCodeType

        '''<remarks/>
        ReturnAll

        '''<remarks/>
        ReturnSubscription

        '''<remarks/>
        ReturnPicture

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum PictureManagerPictureDisplayTypeCodeType

        '''<remarks/>
        Thumbnail

        '''<remarks/>
        BIBO

        '''<remarks/>
        Standard

        '''<remarks/>
        Large

        '''<remarks/>
        Supersize

        '''<remarks/>
        Original

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum PictureManagerSubscriptionLevelCodeType

        '''<remarks/>
        Free

        '''<remarks/>
        Level1

        '''<remarks/>
        Level2

        '''<remarks/>
        Level3

        '''<remarks/>
        Level4

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ProductSortCodeType

        '''<remarks/>
        PopularityAsc

        '''<remarks/>
        PopularityDesc

        '''<remarks/>
        RatingAsc

        '''<remarks/>
        RatingDesc

        '''<remarks/>
        ReviewCountAsc

        '''<remarks/>
        ReviewCountDesc

        '''<remarks/>
        ItemCountAsc

        '''<remarks/>
        ItemCountDesc

        '''<remarks/>
        TitleAsc

        '''<remarks/>
        TitleDesc

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ProductStateCodeType

        '''<remarks/>
        Update

        '''<remarks/>
        UpdateMajor

        '''<remarks/>
        UpdateNoDetails

        '''<remarks/>
        Merge

        '''<remarks/>
        Delete

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum ProductUseCaseCodeType

        '''<remarks/>
        AddItem

        '''<remarks/>
        ReviseItem

        '''<remarks/>
        RelistItem

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum RangeCodeType

        '''<remarks/>
        High

        '''<remarks/>
        Low

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum RecommendationEngineCodeType

        '''<remarks/>
        ListingAnalyzer

        '''<remarks/>
        SIFFTAS

        '''<remarks/>
        ProductPricing

        '''<remarks/>
        CustomCode

        '''<remarks/>
        SuggestedAttributes

        '''<remarks/>
        ItemSpecifics
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum RefundReasonCodeType

        '''<remarks/>
        CannotShipProduct

        '''<remarks/>
        WrongItemShipped

        '''<remarks/>
        ItemBadQuality

        '''<remarks/>
        ItemDamaged

        '''<remarks/>
        BuyerRemorse

        '''<remarks/>
        Other

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum RefundTypeCodeType

        '''<remarks/>
        Full

        '''<remarks/>
        FullPlusShipping

        '''<remarks/>
        CustomOrPartial

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SearchFlagsCodeType

        '''<remarks/>
        Charity

        '''<remarks/>
        SearchInDescription

        '''<remarks/>
        PayPalBuyerPaymentOption

        '''<remarks/>
        NowAndNew

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SearchResultValuesCodeType

        '''<remarks/>
        Escrow

        '''<remarks/>
        [New]

        '''<remarks/>
        CharityListing

        '''<remarks/>
        Picture

        '''<remarks/>
        Gift

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SearchSortOrderCodeType

        '''<remarks/>
        SortByEndDate

        '''<remarks/>
        SortByStartDate

        '''<remarks/>
        SortByCurrentBid

        '''<remarks/>
        SortByListingDate

        '''<remarks/>
        SortByCurrentBidAsc

        '''<remarks/>
        SortByCurrentBidDesc

        '''<remarks/>
        SortByPayPalAsc

        '''<remarks/>
        SortByPayPalDesc

        '''<remarks/>
        SortByEscrowAsc

        '''<remarks/>
        SortByEscrowDesc

        '''<remarks/>
        SortByCountryAsc

        '''<remarks/>
        SortByCountryDesc

        '''<remarks/>
        SortByDistanceAsc

        '''<remarks/>
        SortByBidCountAsc

        '''<remarks/>
        SortByBidCountDesc

        '''<remarks/>
        BestMatchSort

        '''<remarks/>
        CustomCode

        '''<remarks/>
        BestMatchCategoryGroup

        '''<remarks/>
        PricePlusShippingAsc

        '''<remarks/>
        PricePlusShippingDesc
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SearchTypeCodeType

        '''<remarks/>
        All

        '''<remarks/>
        Gallery

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SiteIDFilterCodeType

        '''<remarks/>
        ListedInCurrencyImplied

        '''<remarks/>
        LocatedInCountryImplied

        '''<remarks/>
        AvailableInCountryImplied

        '''<remarks/>
        SiteImplied

        '''<remarks/>
        BelgiumListing

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum SkypeContactOptionCodeType

        '''<remarks/>
        Chat

        '''<remarks/>
        Voice

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum StoreSearchCodeType

        '''<remarks/>
        AllItemsInTheStore

        '''<remarks/>
        AuctionItemsInTheStore

        '''<remarks/>
        BuyItNowItemsInTheStore

        '''<remarks/>
        BuyItNowItemsInAllStores

        '''<remarks/>
        CustomCode
    End Enum

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Enum TicketEventTypeCodeType

        '''<remarks/>
        Any

        '''<remarks/>
        DE_ComedyAndKabarett

        '''<remarks/>
        DE_FreizeitAndEvents

        '''<remarks/>
        DE_KonzerteAndFestivals

        '''<remarks/>
        DE_KulturAndKlassik

        '''<remarks/>
        DE_MusicalsAndShows

        '''<remarks/>
        DE_Sportveranstaltungen

        '''<remarks/>
        DE_Sonstige

        '''<remarks/>
        UK_AmusementParks

        '''<remarks/>
        UK_Comedy

        '''<remarks/>
        UK_ConcertsAndGigs

        '''<remarks/>
        UK_ConferencesAndSeminars

        '''<remarks/>
        UK_ExhibitionsAndShows

        '''<remarks/>
        UK_Experiences

        '''<remarks/>
        UK_SportingEvents

        '''<remarks/>
        UK_TheatreCinemaAndCircus

        '''<remarks/>
        UK_Other

        '''<remarks/>
        US_Concerts

        '''<remarks/>
        US_Movies

        '''<remarks/>
        US_SportingEvents

        '''<remarks/>
        US_Theater

        '''<remarks/>
        US_Other

        '''<remarks/>
        CustomCode
    End Enum

End Namespace
