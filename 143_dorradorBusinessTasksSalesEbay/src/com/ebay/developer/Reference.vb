' Holds the data shapes for API responses and the records nested in them, all in the XML namespace
' urn:ebay:apis:eBLBaseComponents. They cover listing recommendations, buying guides, search and
' Want It Now results, seller payments, refunds, promotion rules and product-finder data. Each
' class only stores values in private fields behind get/set properties, so the XmlSerializer
' attributes decide how XML maps to these objects and back. Response classes inherit
' AbstractResponseType and add the members for their call, and nested types such as
' BuyingGuideType and XSLFileType plug into them through single or array properties. Value-typed
' members are paired with a hidden Specified flag, and the stand-alone record types end with an
' Any array that keeps child elements the class does not declare.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer
    
    ''' <summary>
    ''' Gathers the recommendation blocks returned for one request into one object. XmlTypeAttribute
    ''' puts the type in the urn namespace so XmlSerializer matches elements there, and
    ''' DebuggerStepThrough makes the debugger step over the plain accessors. Every member is a
    ''' reference type, so a missing element simply leaves Nothing and no Specified flags are
    ''' needed.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetRecommendationsResponseContainerType
        
        Private listingAnalyzerRecommendationsField As ListingAnalyzerRecommendationsType
        
        Private sIFFTASRecommendationsField As SIFFTASRecommendationsType
        
        Private pricingRecommendationsField As PricingRecommendationsType
        
        Private attributeRecommendationsField As AttributeRecommendationsType
        
        ''' <summary>
        ''' Backs ProductRecommendations. It is Nothing when the response had no
        ''' ProductRecommendations wrapper element, and an empty array when the wrapper was present
        ''' but held no Product children.
        ''' </summary>
        Private productRecommendationsField() As ProductInfoType
        
        ''' <summary>
        ''' Plain string copied to and from element text. Nothing in this class reads it or relates
        ''' it to the other members.
        ''' </summary>
        Private correlationIDField As String
        
        Private recommendationsField As RecommendationsType
        
        Private productListingDetailsField As ProductListingDetailsType
        
        Private titleField As String
        
        Private anyField() As System.Xml.XmlElement
        
        Public Property ListingAnalyzerRecommendations() As ListingAnalyzerRecommendationsType
            Get
                Return Me.listingAnalyzerRecommendationsField
            End Get
            Set
                Me.listingAnalyzerRecommendationsField = value
            End Set
        End Property
        
        Public Property SIFFTASRecommendations() As SIFFTASRecommendationsType
            Get
                Return Me.sIFFTASRecommendationsField
            End Get
            Set
                Me.sIFFTASRecommendationsField = value
            End Set
        End Property
        
        Public Property PricingRecommendations() As PricingRecommendationsType
            Get
                Return Me.pricingRecommendationsField
            End Get
            Set
                Me.pricingRecommendationsField = value
            End Set
        End Property
        
        Public Property AttributeRecommendations() As AttributeRecommendationsType
            Get
                Return Me.attributeRecommendationsField
            End Get
            Set
                Me.attributeRecommendationsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as a ProductRecommendations wrapper with one Product child per entry. With
        ''' IsNullable false, Nothing entries are skipped instead of being written with xsi:nil, so
        ''' gaps are not kept. For example, {p1, Nothing, p2} writes two Product elements and reads
        ''' back as a two-element array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Product", IsNullable:=false)>  _
        Public Property ProductRecommendations() As ProductInfoType()
            Get
                Return Me.productRecommendationsField
            End Get
            Set
                Me.productRecommendationsField = value
            End Set
        End Property
        
        Public Property CorrelationID() As String
            Get
                Return Me.correlationIDField
            End Get
            Set
                Me.correlationIDField = value
            End Set
        End Property
        
        Public Property Recommendations() As RecommendationsType
            Get
                Return Me.recommendationsField
            End Get
            Set
                Me.recommendationsField = value
            End Set
        End Property
        
        Public Property ProductListingDetails() As ProductListingDetailsType
            Get
                Return Me.productListingDetailsField
            End Get
            Set
                Me.productListingDetailsField = value
            End Set
        End Property
        
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set
                Me.titleField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Collects child elements that match no declared property when a document is read, and
        ''' writes them back when the object is serialized again. This keeps schema additions from
        ''' being silently dropped in a read-modify-write cycle.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes one buying guide and is the element type of BuyingGuideDetailsType.BuyingGuide.
    ''' Only its two value-typed members, ProductFinderID and CreationTime, have Specified flags;
    ''' every string member is left out of the XML just by being Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class BuyingGuideType
        
        Private nameField As String
        
        Private uRLField As String
        
        Private categoryIDField As String
        
        ''' <summary>
        ''' Integer defaults to 0, which looks the same as a real zero ID.
        ''' productFinderIDFieldSpecified is the only record of whether this value came from, or
        ''' should go to, the XML.
        ''' </summary>
        Private productFinderIDField As Integer
        
        Private productFinderIDFieldSpecified As Boolean
        
        Private titleField As String
        
        Private textField As String
        
        Private creationTimeField As Date
        
        Private creationTimeFieldSpecified As Boolean
        
        Private userIDField As String
        
        Private anyField() As System.Xml.XmlElement
        
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declares the element's schema type as xs:anyURI, while in code the value stays an
        ''' ordinary String with no URI parsing here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
        Public Property URL() As String
            Get
                Return Me.uRLField
            End Get
            Set
                Me.uRLField = value
            End Set
        End Property
        
        Public Property CategoryID() As String
            Get
                Return Me.categoryIDField
            End Get
            Set
                Me.categoryIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written only when ProductFinderIDSpecified is True. Setting ProductFinderID = 42 alone
        ''' leaves the element out of the output until the flag is also set.
        ''' </summary>
        Public Property ProductFinderID() As Integer
            Get
                Return Me.productFinderIDField
            End Get
            Set
                Me.productFinderIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer recognizes the
        ''' &lt;Member&gt;Specified naming pattern, checks this flag before writing ProductFinderID,
        ''' and sets it to True when that element is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ProductFinderIDSpecified() As Boolean
            Get
                Return Me.productFinderIDFieldSpecified
            End Get
            Set
                Me.productFinderIDFieldSpecified = value
            End Set
        End Property
        
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set
                Me.titleField = value
            End Set
        End Property
        
        Public Property Text() As String
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Date is a value type whose default is DateTime.MinValue, so an unset CreationTime still
        ''' holds a value. It is written, as xs:dateTime, only when CreationTimeSpecified is True.
        ''' </summary>
        Public Property CreationTime() As Date
            Get
                Return Me.creationTimeField
            End Get
            Set
                Me.creationTimeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be set True together with CreationTime for the timestamp to be sent. After reading,
        ''' False means the element was absent and CreationTime holds the default instead of real
        ''' data.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CreationTimeSpecified() As Boolean
            Get
                Return Me.creationTimeFieldSpecified
            End Get
            Set
                Me.creationTimeFieldSpecified = value
            End Set
        End Property
        
        Public Property UserID() As String
            Get
                Return Me.userIDField
            End Get
            Set
                Me.userIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same role as the Any array on the recommendations container: it holds unrecognized child
        ''' elements of a BuyingGuide element, in the order they appeared.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a list of buying guides with a hub address. Both GetSearchResultsResponseType and
    ''' GetProductsResponseType embed it through a BuyingGuideDetails property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class BuyingGuideDetailsType
        
        Private buyingGuideField() As BuyingGuideType
        
        Private buyingGuideHubField As String
        
        Private anyField() As System.Xml.XmlElement
        
        ''' <summary>
        ''' XmlElement on an array flattens it: each entry becomes its own BuyingGuide element
        ''' directly inside BuyingGuideDetails, with no wrapper. So Nothing and an empty array both
        ''' produce no BuyingGuide elements, and a reader cannot tell them apart.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("BuyingGuide")>  _
        Public Property BuyingGuide() As BuyingGuideType()
            Get
                Return Me.buyingGuideField
            End Get
            Set
                Me.buyingGuideField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A string typed as xs:anyURI in the schema. Unlike BuyingGuide it is single-valued, so at
        ''' most one BuyingGuideHub element is written.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
        Public Property BuyingGuideHub() As String
            Get
                Return Me.buyingGuideHubField
            End Get
            Set
                Me.buyingGuideHubField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Ties one characteristics set to a list of category IDs to exclude. The IDs are kept as plain
    ''' strings, and nothing here checks them against any category data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class SiteWideCharacteristicsType
        
        Private characteristicsSetField As CharacteristicsSetType
        
        Private excludeCategoryIDField() As String
        
        Private anyField() As System.Xml.XmlElement
        
        Public Property CharacteristicsSet() As CharacteristicsSetType
            Get
                Return Me.characteristicsSetField
            End Get
            Set
                Me.characteristicsSetField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each string becomes its own ExcludeCategoryID element, with no wrapper. Entries are
        ''' written in array order and duplicates are written as given, because nothing removes
        ''' them.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ExcludeCategoryID")>  _
        Public Property ExcludeCategoryID() As String()
            Get
                Return Me.excludeCategoryIDField
            End Get
            Set
                Me.excludeCategoryIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries a stylesheet as data: file name, version label and content, all as strings.
    ''' FileContent is serialized as element text, so any markup in it is escaped on write and
    ''' unescaped on read, not parsed as nested XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class XSLFileType
        
        Private fileNameField As String
        
        Private fileVersionField As String
        
        Private fileContentField As String
        
        Private anyField() As System.Xml.XmlElement
        
        Public Property FileName() As String
            Get
                Return Me.fileNameField
            End Get
            Set
                Me.fileNameField = value
            End Set
        End Property
        
        Public Property FileVersion() As String
            Get
                Return Me.fileVersionField
            End Get
            Set
                Me.fileVersionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds the whole file body in memory as one string. Nothing limits its length.
        ''' </summary>
        Public Property FileContent() As String
            Get
                Return Me.fileContentField
            End Get
            Set
                Me.fileContentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Declares no members, so its XML content and properties are exactly those inherited from
    ''' AbstractResponseType. It gives this call's response a distinct type that XmlSerializer can
    ''' bind the response element to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class SetPictureManagerDetailsResponseType
        Inherits AbstractResponseType
    End Class
    
    ''' <summary>
    ''' Also adds nothing to AbstractResponseType. Everything a caller reads from this response
    ''' comes from the inherited members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class RespondToWantItNowPostResponseType
        Inherits AbstractResponseType
    End Class
    
    ''' <summary>
    ''' Adds two money results to the base response, both AmountType references that are left out
    ''' when Nothing. No Specified flags are needed because neither member is a value type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class IssueRefundResponseType
        Inherits AbstractResponseType
        
        ''' <summary>
        ''' Kept separate from totalRefundToBuyerField. Nothing here requires the two amounts to
        ''' agree or computes one from the other.
        ''' </summary>
        Private refundFromSellerField As AmountType
        
        Private totalRefundToBuyerField As AmountType
        
        Public Property RefundFromSeller() As AmountType
            Get
                Return Me.refundFromSellerField
            End Get
            Set
                Me.refundFromSellerField = value
            End Set
        End Property
        
        Public Property TotalRefundToBuyer() As AmountType
            Get
                Return Me.totalRefundToBuyerField
            End Get
            Set
                Me.totalRefundToBuyerField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A page of Want It Now posts plus paging data. Every value-typed paging member has a
    ''' Specified flag, so a response that omits HasMoreItems, ItemsPerPage or PageNumber can be
    ''' told apart from one that reports False or 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetWantItNowSearchResultsResponseType
        Inherits AbstractResponseType
        
        Private wantItNowPostArrayField() As WantItNowPostType
        
        Private hasMoreItemsField As Boolean
        
        Private hasMoreItemsFieldSpecified As Boolean
        
        Private itemsPerPageField As Integer
        
        Private itemsPerPageFieldSpecified As Boolean
        
        Private pageNumberField As Integer
        
        Private pageNumberFieldSpecified As Boolean
        
        Private paginationResultField As PaginationResultType
        
        ''' <summary>
        ''' Written as a WantItNowPostArray wrapper holding one WantItNowPost child per entry.
        ''' Nothing entries are skipped, so the array read back can be shorter than the one written.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("WantItNowPost", IsNullable:=false)>  _
        Public Property WantItNowPostArray() As WantItNowPostType()
            Get
                Return Me.wantItNowPostArrayField
            End Get
            Set
                Me.wantItNowPostArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A False value means "no more pages" only when HasMoreItemsSpecified is True. If the
        ''' element was absent, this is just the Boolean default.
        ''' </summary>
        Public Property HasMoreItems() As Boolean
            Get
                Return Me.hasMoreItemsField
            End Get
            Set
                Me.hasMoreItemsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property HasMoreItemsSpecified() As Boolean
            Get
                Return Me.hasMoreItemsFieldSpecified
            End Get
            Set
                Me.hasMoreItemsFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Read together with ItemsPerPageSpecified. When that flag is False, the 0 here is the
        ''' Integer default, not a page size reported in the response.
        ''' </summary>
        Public Property ItemsPerPage() As Integer
            Get
                Return Me.itemsPerPageField
            End Get
            Set
                Me.itemsPerPageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ItemsPerPageSpecified() As Boolean
            Get
                Return Me.itemsPerPageFieldSpecified
            End Get
            Set
                Me.itemsPerPageFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Page index as given in the XML; nothing here checks that it is positive or that it
        ''' matches PaginationResult. It is written only when PageNumberSpecified is True.
        ''' </summary>
        Public Property PageNumber() As Integer
            Get
                Return Me.pageNumberField
            End Get
            Set
                Me.pageNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PageNumberSpecified() As Boolean
            Get
                Return Me.pageNumberFieldSpecified
            End Get
            Set
                Me.pageNumberFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A reference-typed summary of the paging that sits alongside the scalar paging members
        ''' above. The class does not sync the two.
        ''' </summary>
        Public Property PaginationResult() As PaginationResultType
            Get
                Return Me.paginationResultField
            End Get
            Set
                Me.paginationResultField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetWantItNowPostResponseType
        Inherits AbstractResponseType
        
        Private wantItNowPostField As WantItNowPostType
        
        Public Property WantItNowPost() As WantItNowPostType
            Get
                Return Me.wantItNowPostField
            End Get
            Set
                Me.wantItNowPostField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A page of seller payments with its own paging and count data. Four value-typed members each
    ''' have a Specified flag, while PaginationResult and SellerPayment are omitted by being
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetSellerPaymentsResponseType
        Inherits AbstractResponseType
        
        Private paginationResultField As PaginationResultType
        
        Private hasMorePaymentsField As Boolean
        
        Private hasMorePaymentsFieldSpecified As Boolean
        
        Private sellerPaymentField() As SellerPaymentType
        
        Private paymentsPerPageField As Integer
        
        Private paymentsPerPageFieldSpecified As Boolean
        
        Private pageNumberField As Integer
        
        Private pageNumberFieldSpecified As Boolean
        
        ''' <summary>
        ''' A count the response reports about itself. Nothing here keeps it equal to
        ''' SellerPayment.Length, so the array length is the count that can be safely iterated.
        ''' </summary>
        Private returnedPaymentCountActualField As Integer
        
        Private returnedPaymentCountActualFieldSpecified As Boolean
        
        Public Property PaginationResult() As PaginationResultType
            Get
                Return Me.paginationResultField
            End Get
            Set
                Me.paginationResultField = value
            End Set
        End Property
        
        ''' <summary>
        ''' HasMorePayments defaults to False. Only HasMorePaymentsSpecified shows whether that
        ''' False came from the response.
        ''' </summary>
        Public Property HasMorePayments() As Boolean
            Get
                Return Me.hasMorePaymentsField
            End Get
            Set
                Me.hasMorePaymentsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property HasMorePaymentsSpecified() As Boolean
            Get
                Return Me.hasMorePaymentsFieldSpecified
            End Get
            Set
                Me.hasMorePaymentsFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flattened array: each SellerPaymentType becomes a SellerPayment element directly under
        ''' the response, with no wrapper. With no payments, the property comes back empty or
        ''' Nothing, never with a placeholder entry.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("SellerPayment")>  _
        Public Property SellerPayment() As SellerPaymentType()
            Get
                Return Me.sellerPaymentField
            End Get
            Set
                Me.sellerPaymentField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Page size echoed in the response, written only when PaymentsPerPageSpecified is True.
        ''' For example, PaymentsPerPage = 25 with the flag left False sends no PaymentsPerPage
        ''' element.
        ''' </summary>
        Public Property PaymentsPerPage() As Integer
            Get
                Return Me.paymentsPerPageField
            End Get
            Set
                Me.paymentsPerPageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaymentsPerPageSpecified() As Boolean
            Get
                Return Me.paymentsPerPageFieldSpecified
            End Get
            Set
                Me.paymentsPerPageFieldSpecified = value
            End Set
        End Property
        
        Public Property PageNumber() As Integer
            Get
                Return Me.pageNumberField
            End Get
            Set
                Me.pageNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PageNumberSpecified() As Boolean
            Get
                Return Me.pageNumberFieldSpecified
            End Get
            Set
                Me.pageNumberFieldSpecified = value
            End Set
        End Property
        
        Public Property ReturnedPaymentCountActual() As Integer
            Get
                Return Me.returnedPaymentCountActualField
            End Get
            Set
                Me.returnedPaymentCountActualField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReturnedPaymentCountActualSpecified() As Boolean
            Get
                Return Me.returnedPaymentCountActualFieldSpecified
            End Get
            Set
                Me.returnedPaymentCountActualFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The largest result type in the file: matched items, categories, buying guides, four
    ''' expansion blocks, a spelling suggestion and related keywords, plus paging data. Most
    ''' value-typed members have Specified flags. HasMoreItems is the one value-typed member without
    ''' a flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetSearchResultsResponseType
        Inherits AbstractResponseType
        
        Private searchResultItemArrayField() As SearchResultItemType
        
        Private itemsPerPageField As Integer
        
        Private itemsPerPageFieldSpecified As Boolean
        
        Private pageNumberField As Integer
        
        Private pageNumberFieldSpecified As Boolean
        
        Private hasMoreItemsField As Boolean
        
        Private paginationResultField As PaginationResultType
        
        Private categoryArrayField() As CategoryType
        
        Private buyingGuideDetailsField As BuyingGuideDetailsType
        
        Private storeExpansionArrayField As ExpansionArrayType
        
        Private internationalExpansionArrayField As ExpansionArrayType
        
        Private filterRemovedExpansionArrayField As ExpansionArrayType
        
        Private allCategoriesExpansionArrayField As ExpansionArrayType
        
        Private spellingSuggestionField As SpellingSuggestionType
        
        Private relatedSearchKeywordArrayField() As String
        
        Private duplicateItemsField As Boolean
        
        Private duplicateItemsFieldSpecified As Boolean
        
        ''' <summary>
        ''' Wrapped array: one SearchResultItemArray element holding SearchResultItem children. A
        ''' Nothing entry is skipped on write, so item positions are not kept when the array has
        ''' gaps.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("SearchResultItem", IsNullable:=false)>  _
        Public Property SearchResultItemArray() As SearchResultItemType()
            Get
                Return Me.searchResultItemArrayField
            End Get
            Set
                Me.searchResultItemArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' ItemsPerPage and PageNumber follow the Specified pattern. After reading, both flags
        ''' should be checked before these values are used in paging arithmetic such as PageNumber *
        ''' ItemsPerPage.
        ''' </summary>
        Public Property ItemsPerPage() As Integer
            Get
                Return Me.itemsPerPageField
            End Get
            Set
                Me.itemsPerPageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ItemsPerPageSpecified() As Boolean
            Get
                Return Me.itemsPerPageFieldSpecified
            End Get
            Set
                Me.itemsPerPageFieldSpecified = value
            End Set
        End Property
        
        Public Property PageNumber() As Integer
            Get
                Return Me.pageNumberField
            End Get
            Set
                Me.pageNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PageNumberSpecified() As Boolean
            Get
                Return Me.pageNumberFieldSpecified
            End Get
            Set
                Me.pageNumberFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike the nearby paging members, this Boolean has no Specified companion. XmlSerializer
        ''' therefore always writes it, as False when never set, and after reading it cannot report
        ''' whether the element was present.
        ''' </summary>
        Public Property HasMoreItems() As Boolean
            Get
                Return Me.hasMoreItemsField
            End Get
            Set
                Me.hasMoreItemsField = value
            End Set
        End Property
        
        Public Property PaginationResult() As PaginationResultType
            Get
                Return Me.paginationResultField
            End Get
            Set
                Me.paginationResultField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wrapped as CategoryArray with Category children. An empty array writes an empty wrapper
        ''' element, while Nothing writes no element at all.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Category", IsNullable:=false)>  _
        Public Property CategoryArray() As CategoryType()
            Get
                Return Me.categoryArrayField
            End Get
            Set
                Me.categoryArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same BuyingGuideDetailsType as in GetProductsResponseType, so code that reads buying
        ''' guides can work with either response's value.
        ''' </summary>
        Public Property BuyingGuideDetails() As BuyingGuideDetailsType
            Get
                Return Me.buyingGuideDetailsField
            End Get
            Set
                Me.buyingGuideDetailsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The four ExpansionArrayType members share one type but serialize under their own
        ''' property names. Which block a value belongs to is known only from the property it sits
        ''' in.
        ''' </summary>
        Public Property StoreExpansionArray() As ExpansionArrayType
            Get
                Return Me.storeExpansionArrayField
            End Get
            Set
                Me.storeExpansionArrayField = value
            End Set
        End Property
        
        Public Property InternationalExpansionArray() As ExpansionArrayType
            Get
                Return Me.internationalExpansionArrayField
            End Get
            Set
                Me.internationalExpansionArrayField = value
            End Set
        End Property
        
        Public Property FilterRemovedExpansionArray() As ExpansionArrayType
            Get
                Return Me.filterRemovedExpansionArrayField
            End Get
            Set
                Me.filterRemovedExpansionArrayField = value
            End Set
        End Property
        
        Public Property AllCategoriesExpansionArray() As ExpansionArrayType
            Get
                Return Me.allCategoriesExpansionArrayField
            End Get
            Set
                Me.allCategoriesExpansionArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' One optional suggestion object, left out when Nothing. The class does not relate it to
        ''' the search items.
        ''' </summary>
        Public Property SpellingSuggestion() As SpellingSuggestionType
            Get
                Return Me.spellingSuggestionField
            End Get
            Set
                Me.spellingSuggestionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wrapped as RelatedSearchKeywordArray, with each string written as a Keyword child.
        ''' Nothing strings are skipped because IsNullable is false, while empty strings are still
        ''' written as empty Keyword elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Keyword", IsNullable:=false)>  _
        Public Property RelatedSearchKeywordArray() As String()
            Get
                Return Me.relatedSearchKeywordArrayField
            End Get
            Set
                Me.relatedSearchKeywordArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written only when DuplicateItemsSpecified is True, and otherwise left out even if set to
        ''' True.
        ''' </summary>
        Public Property DuplicateItems() As Boolean
            Get
                Return Me.duplicateItemsField
            End Get
            Set
                Me.duplicateItemsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DuplicateItemsSpecified() As Boolean
            Get
                Return Me.duplicateItemsFieldSpecified
            End Get
            Set
                Me.duplicateItemsFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Returns only a list of promotion rules on top of the base response. There are no paging
    ''' members, so the whole list arrives in one response object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetPromotionRulesResponseType
        Inherits AbstractResponseType
        
        Private promotionRuleArrayField() As PromotionRuleType
        
        ''' <summary>
        ''' Wrapped as PromotionRuleArray with PromotionRule children. Nothing entries are dropped
        ''' on write.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("PromotionRule", IsNullable:=false)>  _
        Public Property PromotionRuleArray() As PromotionRuleType()
            Get
                Return Me.promotionRuleArrayField
            End Get
            Set
                Me.promotionRuleArrayField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A page of catalog products with a characteristics histogram, matching listed items and
    ''' buying guides. Its paging members ApproximatePages, HasMore, PageNumber and TotalProducts
    ''' each pair with a Specified flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductsResponseType
        Inherits AbstractResponseType
        
        Private characteristicsSetProductHistogramField As CharacteristicsSetProductHistogramType
        
        Private pageNumberField As Integer
        
        Private pageNumberFieldSpecified As Boolean
        
        ''' <summary>
        ''' An estimate carried as reported; nothing here relates it to TotalProducts or to the
        ''' length of Product.
        ''' </summary>
        Private approximatePagesField As Integer
        
        Private approximatePagesFieldSpecified As Boolean
        
        Private hasMoreField As Boolean
        
        Private hasMoreFieldSpecified As Boolean
        
        Private totalProductsField As Integer
        
        Private totalProductsFieldSpecified As Boolean
        
        Private productField() As CatalogProductType
        
        Private itemArrayField() As ItemType
        
        Private buyingGuideDetailsField As BuyingGuideDetailsType
        
        Private duplicateItemsField As Boolean
        
        Private duplicateItemsFieldSpecified As Boolean
        
        Public Property CharacteristicsSetProductHistogram() As CharacteristicsSetProductHistogramType
            Get
                Return Me.characteristicsSetProductHistogramField
            End Get
            Set
                Me.characteristicsSetProductHistogramField = value
            End Set
        End Property
        
        Public Property PageNumber() As Integer
            Get
                Return Me.pageNumberField
            End Get
            Set
                Me.pageNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PageNumberSpecified() As Boolean
            Get
                Return Me.pageNumberFieldSpecified
            End Get
            Set
                Me.pageNumberFieldSpecified = value
            End Set
        End Property
        
        Public Property ApproximatePages() As Integer
            Get
                Return Me.approximatePagesField
            End Get
            Set
                Me.approximatePagesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ApproximatePagesSpecified() As Boolean
            Get
                Return Me.approximatePagesFieldSpecified
            End Get
            Set
                Me.approximatePagesFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' HasMore here plays the role that HasMoreItems plays in the search responses, but it has
        ''' its own Specified flag, so an absent element is detectable.
        ''' </summary>
        Public Property HasMore() As Boolean
            Get
                Return Me.hasMoreField
            End Get
            Set
                Me.hasMoreField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property HasMoreSpecified() As Boolean
            Get
                Return Me.hasMoreFieldSpecified
            End Get
            Set
                Me.hasMoreFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Total reported by the response, which can be larger than Product.Length since Product
        ''' holds only the current page's entries. Valid only when TotalProductsSpecified is True.
        ''' </summary>
        Public Property TotalProducts() As Integer
            Get
                Return Me.totalProductsField
            End Get
            Set
                Me.totalProductsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalProductsSpecified() As Boolean
            Get
                Return Me.totalProductsFieldSpecified
            End Get
            Set
                Me.totalProductsFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Products are flattened into repeated Product elements. The items below, by contrast, sit
        ''' inside an ItemArray wrapper, so the two arrays follow different XML layouts even though
        ''' both are arrays.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Product")>  _
        Public Property Product() As CatalogProductType()
            Get
                Return Me.productField
            End Get
            Set
                Me.productField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wrapped as ItemArray with Item children, with Nothing entries skipped on write. An empty
        ''' array still writes an empty ItemArray element.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Item", IsNullable:=false)>  _
        Public Property ItemArray() As ItemType()
            Get
                Return Me.itemArrayField
            End Get
            Set
                Me.itemArrayField = value
            End Set
        End Property
        
        Public Property BuyingGuideDetails() As BuyingGuideDetailsType
            Get
                Return Me.buyingGuideDetailsField
            End Get
            Set
                Me.buyingGuideDetailsField = value
            End Set
        End Property
        
        Public Property DuplicateItems() As Boolean
            Get
                Return Me.duplicateItemsField
            End Get
            Set
                Me.duplicateItemsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DuplicateItemsSpecified() As Boolean
            Get
                Return Me.duplicateItemsFieldSpecified
            End Get
            Set
                Me.duplicateItemsFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds one string payload to the base response. The payload is serialized as escaped element
    ''' text, so any markup it holds stays opaque here and must be parsed separately by whoever uses
    ''' it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductSellingPagesResponseType
        Inherits AbstractResponseType
        
        Private productSellingPagesDataField As String
        
        Public Property ProductSellingPagesData() As String
            Get
                Return Me.productSellingPagesDataField
            End Get
            Set
                Me.productSellingPagesDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Two flattened arrays, DataElementSets and ProductSearchResult, written as repeated sibling
    ''' elements in member order. Either may be Nothing or empty, and then no elements of that name
    ''' are written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductSearchResultsResponseType
        Inherits AbstractResponseType
        
        Private dataElementSetsField() As DataElementSetType
        
        Private productSearchResultField() As ProductSearchResultType
        
        <System.Xml.Serialization.XmlElementAttribute("DataElementSets")>  _
        Public Property DataElementSets() As DataElementSetType()
            Get
                Return Me.dataElementSetsField
            End Get
            Set
                Me.dataElementSetsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("ProductSearchResult")>  _
        Public Property ProductSearchResult() As ProductSearchResultType()
            Get
                Return Me.productSearchResultField
            End Get
            Set
                Me.productSearchResultField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A schema version string plus a flattened list of search pages. The version is stored as text
    ''' and is not compared with anything in this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductSearchPageResponseType
        Inherits AbstractResponseType
        
        Private attributeSystemVersionField As String
        
        Private productSearchPageField() As ProductSearchPageType
        
        Public Property AttributeSystemVersion() As String
            Get
                Return Me.attributeSystemVersionField
            End Get
            Set
                Me.attributeSystemVersionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("ProductSearchPage")>  _
        Public Property ProductSearchPage() As ProductSearchPageType()
            Get
                Return Me.productSearchPageField
            End Get
            Set
                Me.productSearchPageField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds a list of XSLFileType records, each written as its own XSLFile element. The content of
    ''' every file travels as escaped text inside that element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductFinderXSLResponseType
        Inherits AbstractResponseType
        
        Private xSLFileField() As XSLFileType
        
        <System.Xml.Serialization.XmlElementAttribute("XSLFile")>  _
        Public Property XSLFile() As XSLFileType()
            Get
                Return Me.xSLFileField
            End Get
            Set
                Me.xSLFileField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Like GetProductSearchPageResponseType, it pairs AttributeSystemVersion with a payload, but
    ''' here the payload is one string, ProductFinderData, kept as unparsed text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductFinderResponseType
        Inherits AbstractResponseType
        
        Private attributeSystemVersionField As String
        
        Private productFinderDataField As String
        
        Public Property AttributeSystemVersion() As String
            Get
                Return Me.attributeSystemVersionField
            End Get
            Set
                Me.attributeSystemVersionField = value
            End Set
        End Property
        
        Public Property ProductFinderData() As String
            Get
                Return Me.productFinderDataField
            End Get
            Set
                Me.productFinderDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Has the same two flattened arrays as GetProductSearchResultsResponseType, but as a separate
    ''' class, so an instance of one cannot be assigned to the other. Code that handles both must
    ''' copy the members across explicitly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Public Class GetProductFamilyMembersResponseType
        Inherits AbstractResponseType
        
        Private dataElementSetsField() As DataElementSetType
        
        Private productSearchResultField() As ProductSearchResultType
        
        <System.Xml.Serialization.XmlElementAttribute("DataElementSets")>  _
        Public Property DataElementSets() As DataElementSetType()
            Get
                Return Me.dataElementSetsField
            End Get
            Set
                Me.dataElementSetsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("ProductSearchResult")>  _
        Public Property ProductSearchResult() As ProductSearchResultType()
            Get
                Return Me.productSearchResultField
            End Get
            Set
                Me.productSearchResultField = value
            End Set
        End Property
    End Class
End Namespace
