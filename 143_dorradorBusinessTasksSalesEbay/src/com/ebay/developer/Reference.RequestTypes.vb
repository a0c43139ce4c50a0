' Declares data classes that XmlSerializer turns into XML elements in the
' urn:ebay:apis:eBLBaseComponents namespace and fills again when reading, for search filters and
' request payloads. Each class only stores values: private fields are exposed through pass-through
' properties with no checks, and calling code fills them before serialization. Optional value-type
' members each have an XmlIgnore Boolean named ...Specified, which the serializer reads to decide
' whether to write the element, so a caller must set both. Each class that does not inherit
' AbstractRequestType has an Any array that keeps child elements no member matched. Classes nest:
' ProductSearchType holds SearchAttributesType entries, and SearchLocationFilterType holds
' SearchLocationType, which holds SiteLocationType.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SearchAttributesType

    Inherits Object

    ''' <summary>
    ''' AttributeID is a plain Integer with no Specified companion, so it is always serialized; an
    ''' instance whose AttributeID was never set sends &lt;AttributeID&gt;0&lt;/AttributeID&gt;.
    ''' </summary>
    Private attributeIDField As Integer

    ''' <summary>
    ''' An enum value cannot be Nothing, so this field cannot mark itself as absent. Only
    ''' dateSpecifierFieldSpecified decides whether DateSpecifier is written.
    ''' </summary>
    Private dateSpecifierField As DateSpecifierCodeType

    ''' <summary>
    ''' Presence flag for dateSpecifierField. It starts False, so a new instance omits DateSpecifier
    ''' until the caller sets DateSpecifierSpecified to True.
    ''' </summary>
    Private dateSpecifierFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while rangeSpecifierFieldSpecified is True. This is the same pairing rule as
    ''' DateSpecifier, and the two flags are independent of each other.
    ''' </summary>
    Private rangeSpecifierField As RangeCodeType

    Private rangeSpecifierFieldSpecified As Boolean

    ''' <summary>
    ''' Nothing writes no ValueList element. An empty array also writes none, so the two states look
    ''' the same in the XML.
    ''' </summary>
    Private valueListField() As ValType

    ''' <summary>
    ''' When XML is read, this receives the child elements that matched no other member.
    ''' Serialization writes them back out, so unknown content survives a read and a later write.
    ''' </summary>
    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property AttributeID() As Integer

        Get
            Return Me.attributeIDField
        End Get

        Set(ByVal value As Integer)
            Me.attributeIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property DateSpecifier() As DateSpecifierCodeType

        Get
            Return Me.dateSpecifierField
        End Get

        Set(ByVal value As DateSpecifierCodeType)
            ' Assigning a value here does not make it travel. If DateSpecifierSpecified is still
            ' False, the stored value stays in the object but no DateSpecifier element is written.
            Me.dateSpecifierField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property DateSpecifierSpecified() As Boolean

        Get
            ' XmlSerializer reads this before writing DateSpecifier. When reading XML, it sets the
            ' flag True when a DateSpecifier element was present.
            Return Me.dateSpecifierFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            ' Setting this back to False removes DateSpecifier from the output without clearing
            ' the stored enum value.
            Me.dateSpecifierFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property RangeSpecifier() As RangeCodeType

        Get
            Return Me.rangeSpecifierField
        End Get

        Set(ByVal value As RangeCodeType)
            ' Setting RangeSpecifier without also setting RangeSpecifierSpecified to True leaves
            ' the element out of the XML.
            Me.rangeSpecifierField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property RangeSpecifierSpecified() As Boolean

        Get
            Return Me.rangeSpecifierFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.rangeSpecifierFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlElement("ValueList")> _
    Public Property ValueList() As ValType()

        Get
            ' Because of XmlElement, each ValType is written as its own sibling ValueList element
            ' with no wrapper. An array of three entries gives three ValueList elements in a row.
            Return Me.valueListField
        End Get

        Set(ByVal value As ValType())
            ' The array is stored by reference, not copied. Later changes the caller makes to its
            ' items are seen by this object and by the next serialization.
            Me.valueListField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Returns the stored array itself, so editing its elements changes what this instance
            ' writes.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SearchStoreFilterType

    Inherits Object

    ''' <summary>
    ''' A String can be Nothing, which already means absent, so StoreName needs no Specified flag.
    ''' Nothing writes no StoreName element.
    ''' </summary>
    Private storeNameField As String

    ''' <summary>
    ''' Written only while storeSearchFieldSpecified is True. The field starts at the enum's zero
    ''' value, and that value is never sent unless the flag is set.
    ''' </summary>
    Private storeSearchField As StoreSearchCodeType

    ''' <summary>
    ''' Presence flag for storeSearchField; it is set True on read when a StoreSearch element was
    ''' present.
    ''' </summary>
    Private storeSearchFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property StoreName() As String

        Get
            Return Me.storeNameField
        End Get

        Set(ByVal value As String)
            Me.storeNameField = value
        End Set

    End Property

    '''<remarks/>
    Public Property StoreSearch() As StoreSearchCodeType

        Get
            Return Me.storeSearchField
        End Get

        Set(ByVal value As StoreSearchCodeType)
            ' The caller must pair this with StoreSearchSpecified = True, or StoreSearch is
            ' dropped from the XML.
            Me.storeSearchField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property StoreSearchSpecified() As Boolean

        Get
            Return Me.storeSearchFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.storeSearchFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Unmatched child elements of this filter read from XML are kept here and written back
            ' on output.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SearchLocationFilterType

    Inherits Object

    ''' <summary>
    ''' Written only while countryCodeFieldSpecified is True. The country, item location and
    ''' currency flags are separate, so any combination of the three can be sent.
    ''' </summary>
    Private countryCodeField As CountryCodeType

    ''' <summary>
    ''' Starts False, so CountryCode is omitted until the caller sets CountryCodeSpecified.
    ''' </summary>
    Private countryCodeFieldSpecified As Boolean

    ''' <summary>
    ''' Paired with itemLocationFieldSpecified by the same rule as CountryCode.
    ''' </summary>
    Private itemLocationField As ItemLocationCodeType

    Private itemLocationFieldSpecified As Boolean

    ''' <summary>
    ''' SearchLocation is a class-typed member, so Nothing omits it and no flag is needed. When set,
    ''' it serializes as a nested element holding RegionID and SiteLocation.
    ''' </summary>
    Private searchLocationField As SearchLocationType

    ''' <summary>
    ''' Written only while currencyFieldSpecified is True; the enum's zero value is never sent on
    ''' its own.
    ''' </summary>
    Private currencyField As CurrencyCodeType

    Private currencyFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property CountryCode() As CountryCodeType

        Get
            Return Me.countryCodeField
        End Get

        Set(ByVal value As CountryCodeType)
            ' Setting CountryCode alone has no effect on the XML unless CountryCodeSpecified is
            ' also True.
            Me.countryCodeField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property CountryCodeSpecified() As Boolean

        Get
            Return Me.countryCodeFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.countryCodeFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property ItemLocation() As ItemLocationCodeType

        Get
            Return Me.itemLocationField
        End Get

        Set(ByVal value As ItemLocationCodeType)
            ' ItemLocation needs ItemLocationSpecified = True to be written.
            Me.itemLocationField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property ItemLocationSpecified() As Boolean

        Get
            Return Me.itemLocationFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.itemLocationFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property SearchLocation() As SearchLocationType

        Get
            Return Me.searchLocationField
        End Get

        Set(ByVal value As SearchLocationType)
            ' The nested object is stored by reference; later edits to it show up when this filter
            ' is serialized.
            Me.searchLocationField = value
        End Set

    End Property

    '''<remarks/>
    Public Property Currency() As CurrencyCodeType

        Get
            Return Me.currencyField
        End Get

        Set(ByVal value As CurrencyCodeType)
            ' Currency needs CurrencySpecified = True to be written.
            Me.currencyField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property CurrencySpecified() As Boolean

        Get
            Return Me.currencyFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.currencyFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Returns the same array that was stored, not a copy.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SearchLocationType

    Inherits Object

    ''' <summary>
    ''' RegionID is a String, so Nothing leaves it out and no presence flag is needed.
    ''' </summary>
    Private regionIDField As String

    ''' <summary>
    ''' Nested SiteLocationType. Nothing omits the SiteLocation element entirely, including its
    ''' SiteID.
    ''' </summary>
    Private siteLocationField As SiteLocationType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property RegionID() As String

        Get
            Return Me.regionIDField
        End Get

        Set(ByVal value As String)
            Me.regionIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property SiteLocation() As SiteLocationType

        Get
            Return Me.siteLocationField
        End Get

        Set(ByVal value As SiteLocationType)
            Me.siteLocationField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Holds unmatched child elements of this element on read and writes them back on
            ' output.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SiteLocationType

    Inherits Object

    ''' <summary>
    ''' Written only while siteIDFieldSpecified is True, because an enum field cannot be Nothing.
    ''' </summary>
    Private siteIDField As SiteIDFilterCodeType

    ''' <summary>
    ''' Presence flag for siteIDField. It starts False, so a new SiteLocationType with no other
    ''' values set writes an empty SiteLocation element.
    ''' </summary>
    Private siteIDFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property SiteID() As SiteIDFilterCodeType

        Get
            Return Me.siteIDField
        End Get

        Set(ByVal value As SiteIDFilterCodeType)
            ' Callers must also set SiteIDSpecified to True, or SiteID is not serialized.
            Me.siteIDField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property SiteIDSpecified() As Boolean

        Get
            Return Me.siteIDFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.siteIDFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class UserIdFilterType

    Inherits Object

    ''' <summary>
    ''' Because of XmlElement, each String becomes a separate ExcludeSellers element. For example,
    ''' {"a","b"} writes two ExcludeSellers siblings.
    ''' </summary>
    Private excludeSellersField() As String

    ''' <summary>
    ''' IncludeSellers is written the same way as ExcludeSellers. Nothing in this class stops both
    ''' arrays from being set at once.
    ''' </summary>
    Private includeSellersField() As String

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    <XmlElement("ExcludeSellers")> _
    Public Property ExcludeSellers() As String()

        Get
            ' Returns the stored array by reference, so changes to its items change this filter.
            Return Me.excludeSellersField
        End Get

        Set(ByVal value As String())
            Me.excludeSellersField = value
        End Set

    End Property

    '''<remarks/>
    <XmlElement("IncludeSellers")> _
    Public Property IncludeSellers() As String()

        Get
            Return Me.includeSellersField
        End Get

        Set(ByVal value As String())
            ' Stores the caller's array without copying it.
            Me.includeSellersField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class PriceRangeFilterType

    Inherits Object

    ''' <summary>
    ''' MaxPrice is class-typed, so Nothing omits it and leaves the upper bound out.
    ''' </summary>
    Private maxPriceField As AmountType

    ''' <summary>
    ''' MinPrice and MaxPrice are independent, and nothing here checks that MinPrice does not exceed
    ''' MaxPrice.
    ''' </summary>
    Private minPriceField As AmountType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property MaxPrice() As AmountType

        Get
            Return Me.maxPriceField
        End Get

        Set(ByVal value As AmountType)
            Me.maxPriceField = value
        End Set

    End Property

    '''<remarks/>
    Public Property MinPrice() As AmountType

        Get
            Return Me.minPriceField
        End Get

        Set(ByVal value As AmountType)
            Me.minPriceField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Unmatched child elements of the price filter are kept here across a read and a
            ' write.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class ProductSearchType

    Inherits Object

    ''' <summary>
    ''' ProductSearchID is a String; Nothing omits it.
    ''' </summary>
    Private productSearchIDField As String

    ''' <summary>
    ''' AttributeSetID is an Integer with no Specified flag, so it is always written, as 0 when
    ''' never set.
    ''' </summary>
    Private attributeSetIDField As Integer

    ''' <summary>
    ''' Written only while productFinderIDFieldSpecified is True, so a value of 0 can be sent on
    ''' purpose by setting the flag.
    ''' </summary>
    Private productFinderIDField As Integer

    ''' <summary>
    ''' Presence flag for productFinderIDField. It starts False, so ProductFinderID is omitted by
    ''' default.
    ''' </summary>
    Private productFinderIDFieldSpecified As Boolean

    Private productIDField As String

    ''' <summary>
    ''' Paired with sortAttributeIDFieldSpecified. Without the flag, any stored sort attribute is
    ''' not sent.
    ''' </summary>
    Private sortAttributeIDField As Integer

    ''' <summary>
    ''' Presence flag for sortAttributeIDField.
    ''' </summary>
    Private sortAttributeIDFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while maxChildrenPerFamilyFieldSpecified is True. With the flag set,
    ''' MaxChildrenPerFamily = 5 writes &lt;MaxChildrenPerFamily&gt;5&lt;/MaxChildrenPerFamily&gt;.
    ''' </summary>
    Private maxChildrenPerFamilyField As Integer

    ''' <summary>
    ''' Presence flag for maxChildrenPerFamilyField.
    ''' </summary>
    Private maxChildrenPerFamilyFieldSpecified As Boolean

    ''' <summary>
    ''' Each SearchAttributesType is written as a separate SearchAttributes sibling element because
    ''' of the XmlElement attribute on the property.
    ''' </summary>
    Private searchAttributesField() As SearchAttributesType

    ''' <summary>
    ''' Class-typed, so Nothing omits Pagination.
    ''' </summary>
    Private paginationField As PaginationType

    ''' <summary>
    ''' A Boolean with a Specified flag can mean three things: absent (flag False), sent as false,
    ''' or sent as true.
    ''' </summary>
    Private availableItemsOnlyField As Boolean

    ''' <summary>
    ''' Presence flag for availableItemsOnlyField. Setting AvailableItemsOnly = False with this flag
    ''' True writes an explicit false.
    ''' </summary>
    Private availableItemsOnlyFieldSpecified As Boolean

    Private queryKeywordsField As String

    ''' <summary>
    ''' Written inside one CharacteristicSetIDs wrapper with an ID child per entry. For example,
    ''' {"a","b"} writes
    ''' &lt;CharacteristicSetIDs&gt;&lt;ID&gt;a&lt;/ID&gt;&lt;ID&gt;b&lt;/ID&gt;&lt;/CharacteristicSetIDs&gt;.
    ''' IsNullable:=False means Nothing entries get no xsi:nil ID element.
    ''' </summary>
    Private characteristicSetIDsField() As String

    Private productReferenceIDField As String

    ''' <summary>
    ''' Class-typed, so Nothing omits ExternalProductID.
    ''' </summary>
    Private externalProductIDField As ExternalProductIDType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ProductSearchID() As String

        Get
            Return Me.productSearchIDField
        End Get

        Set(ByVal value As String)
            Me.productSearchIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property AttributeSetID() As Integer

        Get
            Return Me.attributeSetIDField
        End Get

        Set(ByVal value As Integer)
            Me.attributeSetIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property ProductFinderID() As Integer

        Get
            Return Me.productFinderIDField
        End Get

        Set(ByVal value As Integer)
            Me.productFinderIDField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property ProductFinderIDSpecified() As Boolean

        Get
            Return Me.productFinderIDFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.productFinderIDFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property ProductID() As String

        Get
            Return Me.productIDField
        End Get

        Set(ByVal value As String)
            Me.productIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property SortAttributeID() As Integer

        Get
            Return Me.sortAttributeIDField
        End Get

        Set(ByVal value As Integer)
            Me.sortAttributeIDField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property SortAttributeIDSpecified() As Boolean

        Get
            Return Me.sortAttributeIDFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.sortAttributeIDFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property MaxChildrenPerFamily() As Integer

        Get
            Return Me.maxChildrenPerFamilyField
        End Get

        Set(ByVal value As Integer)
            Me.maxChildrenPerFamilyField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property MaxChildrenPerFamilySpecified() As Boolean

        Get
            Return Me.maxChildrenPerFamilyFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.maxChildrenPerFamilyFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlElement("SearchAttributes")> _
    Public Property SearchAttributes() As SearchAttributesType()

        Get
            Return Me.searchAttributesField
        End Get

        Set(ByVal value As SearchAttributesType())
            ' Stores the array without copying it; item changes the caller makes later are
            ' serialized.
            Me.searchAttributesField = value
        End Set

    End Property

    '''<remarks/>
    Public Property Pagination() As PaginationType

        Get
            Return Me.paginationField
        End Get

        Set(ByVal value As PaginationType)
            Me.paginationField = value
        End Set

    End Property

    '''<remarks/>
    Public Property AvailableItemsOnly() As Boolean

        Get
            Return Me.availableItemsOnlyField
        End Get

        Set(ByVal value As Boolean)
            Me.availableItemsOnlyField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property AvailableItemsOnlySpecified() As Boolean

        Get
            Return Me.availableItemsOnlyFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.availableItemsOnlyFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property QueryKeywords() As String

        Get
            Return Me.queryKeywordsField
        End Get

        Set(ByVal value As String)
            Me.queryKeywordsField = value
        End Set

    End Property

    '''<remarks/>
    <XmlArrayItem("ID", IsNullable:=False)> _
    Public Property CharacteristicSetIDs() As String()

        Get
            Return Me.characteristicSetIDsField
        End Get

        Set(ByVal value As String())
            ' Nothing omits the wrapper element, while an empty array writes an empty
            ' CharacteristicSetIDs element.
            Me.characteristicSetIDsField = value
        End Set

    End Property

    '''<remarks/>
    Public Property ProductReferenceID() As String

        Get
            Return Me.productReferenceIDField
        End Get

        Set(ByVal value As String)
            Me.productReferenceIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property ExternalProductID() As ExternalProductIDType

        Get
            Return Me.externalProductIDField
        End Get

        Set(ByVal value As ExternalProductIDType)
            Me.externalProductIDField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class GetRecommendationsRequestContainerType

    Inherits Object

    ''' <summary>
    ''' Written only while listingFlowFieldSpecified is True.
    ''' </summary>
    Private listingFlowField As ListingFlowCodeType

    ''' <summary>
    ''' Presence flag for listingFlowField. It starts False.
    ''' </summary>
    Private listingFlowFieldSpecified As Boolean

    ''' <summary>
    ''' ItemType is class-typed; Nothing omits the Item element.
    ''' </summary>
    Private itemField As ItemType

    ''' <summary>
    ''' Each enum value is written as its own RecommendationEngine element. The array being Nothing,
    ''' rather than a flag, is what omits them all.
    ''' </summary>
    Private recommendationEngineField() As RecommendationEngineCodeType

    ''' <summary>
    ''' Query is a String; Nothing omits it.
    ''' </summary>
    Private queryField As String

    ''' <summary>
    ''' CorrelationID is a String stored as given. Nothing omits it.
    ''' </summary>
    Private correlationIDField As String

    ''' <summary>
    ''' Each String becomes a separate DeletedField element, and Nothing writes none.
    ''' </summary>
    Private deletedFieldField() As String

    ''' <summary>
    ''' Written only while excludeRelationshipsFieldSpecified is True, so an explicit False can be
    ''' sent apart from absence.
    ''' </summary>
    Private excludeRelationshipsField As Boolean

    ''' <summary>
    ''' Presence flag for excludeRelationshipsField.
    ''' </summary>
    Private excludeRelationshipsFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while includeConfidenceFieldSpecified is True.
    ''' </summary>
    Private includeConfidenceField As Boolean

    ''' <summary>
    ''' Presence flag for includeConfidenceField.
    ''' </summary>
    Private includeConfidenceFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ListingFlow() As ListingFlowCodeType

        Get
            Return Me.listingFlowField
        End Get

        Set(ByVal value As ListingFlowCodeType)
            ' ListingFlow needs ListingFlowSpecified = True to be written.
            Me.listingFlowField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property ListingFlowSpecified() As Boolean

        Get
            Return Me.listingFlowFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.listingFlowFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property Item() As ItemType

        Get
            Return Me.itemField
        End Get

        Set(ByVal value As ItemType)
            Me.itemField = value
        End Set

    End Property

    '''<remarks/>
    <XmlElement("RecommendationEngine")> _
    Public Property RecommendationEngine() As RecommendationEngineCodeType()

        Get
            Return Me.recommendationEngineField
        End Get

        Set(ByVal value As RecommendationEngineCodeType())
            Me.recommendationEngineField = value
        End Set

    End Property

    '''<remarks/>
    Public Property Query() As String

        Get
            Return Me.queryField
        End Get

        Set(ByVal value As String)
            Me.queryField = value
        End Set

    End Property

    '''<remarks/>
    Public Property CorrelationID() As String

        Get
            Return Me.correlationIDField
        End Get

        Set(ByVal value As String)
            Me.correlationIDField = value
        End Set

    End Property

    '''<remarks/>
    <XmlElement("DeletedField")> _
    Public Property DeletedField() As String()

        Get
            Return Me.deletedFieldField
        End Get

        Set(ByVal value As String())
            Me.deletedFieldField = value
        End Set

    End Property

    '''<remarks/>
    Public Property ExcludeRelationships() As Boolean

        Get
            Return Me.excludeRelationshipsField
        End Get

        Set(ByVal value As Boolean)
            Me.excludeRelationshipsField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property ExcludeRelationshipsSpecified() As Boolean

        Get
            Return Me.excludeRelationshipsFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.excludeRelationshipsFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property IncludeConfidence() As Boolean

        Get
            Return Me.includeConfidenceField
        End Get

        Set(ByVal value As Boolean)
            Me.includeConfidenceField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property IncludeConfidenceSpecified() As Boolean

        Get
            Return Me.includeConfidenceFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.includeConfidenceFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            ' Holds unmatched child elements of the container on read and writes them back on
            ' output.
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class GroupType

    Inherits Object

    ''' <summary>
    ''' Written only while maxGroupsFieldSpecified is True. MaxGroups and MaxEntriesPerGroup have
    ''' separate flags, so either limit can be sent alone.
    ''' </summary>
    Private maxGroupsField As Integer

    ''' <summary>
    ''' Presence flag for maxGroupsField; it starts False.
    ''' </summary>
    Private maxGroupsFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while maxEntriesPerGroupFieldSpecified is True.
    ''' </summary>
    Private maxEntriesPerGroupField As Integer

    ''' <summary>
    ''' Presence flag for maxEntriesPerGroupField.
    ''' </summary>
    Private maxEntriesPerGroupFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property MaxGroups() As Integer

        Get
            Return Me.maxGroupsField
        End Get

        Set(ByVal value As Integer)
            Me.maxGroupsField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property MaxGroupsSpecified() As Boolean

        Get
            Return Me.maxGroupsFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.maxGroupsFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property MaxEntriesPerGroup() As Integer

        Get
            Return Me.maxEntriesPerGroupField
        End Get

        Set(ByVal value As Integer)
            Me.maxEntriesPerGroupField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property MaxEntriesPerGroupSpecified() As Boolean

        Get
            Return Me.maxEntriesPerGroupFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.maxEntriesPerGroupFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class ProximitySearchType

    Inherits Object

    ''' <summary>
    ''' MaxDistance is an Integer with no Specified flag, so it is always written; an unset instance
    ''' sends &lt;MaxDistance&gt;0&lt;/MaxDistance&gt;.
    ''' </summary>
    Private maxDistanceField As Integer

    ''' <summary>
    ''' PostalCode is a String; Nothing omits it, while MaxDistance is still sent.
    ''' </summary>
    Private postalCodeField As String

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property MaxDistance() As Integer

        Get
            Return Me.maxDistanceField
        End Get

        Set(ByVal value As Integer)
            Me.maxDistanceField = value
        End Set

    End Property

    '''<remarks/>
    Public Property PostalCode() As String

        Get
            Return Me.postalCodeField
        End Get

        Set(ByVal value As String)
            Me.postalCodeField = value
        End Set

    End Property

    '''<remarks/>
    <XmlAnyElement()> _
    Public Property Any() As System.Xml.XmlElement()

        Get
            Return Me.anyField
        End Get

        Set(ByVal value As System.Xml.XmlElement())
            Me.anyField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class SetPictureManagerDetailsRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' This request class inherits AbstractRequestType, so its XML carries that base type's
    ''' serialized members as well as the ones declared here. Class-typed, so Nothing omits
    ''' PictureManagerDetails.
    ''' </summary>
    Private pictureManagerDetailsField As PictureManagerDetailsType

    ''' <summary>
    ''' Written only while actionFieldSpecified is True.
    ''' </summary>
    Private actionField As PictureManagerActionCodeType

    ''' <summary>
    ''' Presence flag for actionField. It starts False, so Action is omitted unless the caller sets
    ''' ActionSpecified.
    ''' </summary>
    Private actionFieldSpecified As Boolean

    '''<remarks/>
    Public Property PictureManagerDetails() As PictureManagerDetailsType

        Get
            Return Me.pictureManagerDetailsField
        End Get

        Set(ByVal value As PictureManagerDetailsType)
            Me.pictureManagerDetailsField = value
        End Set

    End Property

    '''<remarks/>
    Public Property Action() As PictureManagerActionCodeType

        Get
            Return Me.actionField
        End Get

        Set(ByVal value As PictureManagerActionCodeType)
            Me.actionField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property ActionSpecified() As Boolean

        Get
            Return Me.actionFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.actionFieldSpecified = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class RespondToWantItNowPostRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' Both identifiers are Strings stored as given; Nothing omits either element, and no format is
    ''' checked here.
    ''' </summary>
    Private itemIDField As String

    Private postIDField As String

    '''<remarks/>
    Public Property ItemID() As String

        Get
            Return Me.itemIDField
        End Get

        Set(ByVal value As String)
            Me.itemIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property PostID() As String

        Get
            Return Me.postIDField
        End Get

        Set(ByVal value As String)
            Me.postIDField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class IssueRefundRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' ItemID and TransactionID are plain Strings with no checks; Nothing omits each one.
    ''' </summary>
    Private itemIDField As String

    Private transactionIDField As String

    ''' <summary>
    ''' Written only while refundReasonFieldSpecified is True.
    ''' </summary>
    Private refundReasonField As RefundReasonCodeType

    ''' <summary>
    ''' Presence flag for refundReasonField.
    ''' </summary>
    Private refundReasonFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while refundTypeFieldSpecified is True; it is independent of the reason flag.
    ''' </summary>
    Private refundTypeField As RefundTypeCodeType

    ''' <summary>
    ''' Presence flag for refundTypeField.
    ''' </summary>
    Private refundTypeFieldSpecified As Boolean

    ''' <summary>
    ''' Class-typed, so Nothing omits RefundAmount. Nothing here relates the amount to RefundType.
    ''' </summary>
    Private refundAmountField As AmountType

    ''' <summary>
    ''' RefundMessage is a String; Nothing omits it.
    ''' </summary>
    Private refundMessageField As String

    '''<remarks/>
    Public Property ItemID() As String

        Get
            Return Me.itemIDField
        End Get

        Set(ByVal value As String)
            Me.itemIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property TransactionID() As String

        Get
            Return Me.transactionIDField
        End Get

        Set(ByVal value As String)
            Me.transactionIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property RefundReason() As RefundReasonCodeType

        Get
            Return Me.refundReasonField
        End Get

        Set(ByVal value As RefundReasonCodeType)
            Me.refundReasonField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property RefundReasonSpecified() As Boolean

        Get
            Return Me.refundReasonFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.refundReasonFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property RefundType() As RefundTypeCodeType

        Get
            Return Me.refundTypeField
        End Get

        Set(ByVal value As RefundTypeCodeType)
            Me.refundTypeField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property RefundTypeSpecified() As Boolean

        Get
            Return Me.refundTypeFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.refundTypeFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property RefundAmount() As AmountType

        Get
            Return Me.refundAmountField
        End Get

        Set(ByVal value As AmountType)
            Me.refundAmountField = value
        End Set

    End Property

    '''<remarks/>
    Public Property RefundMessage() As String

        Get
            Return Me.refundMessageField
        End Get

        Set(ByVal value As String)
            Me.refundMessageField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class GetWantItNowSearchResultsRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' CategoryID and Query are Strings; Nothing omits either one.
    ''' </summary>
    Private categoryIDField As String

    Private queryField As String

    ''' <summary>
    ''' Written only while searchInDescriptionFieldSpecified is True, so an explicit false is
    ''' separate from absence.
    ''' </summary>
    Private searchInDescriptionField As Boolean

    ''' <summary>
    ''' Presence flag for searchInDescriptionField.
    ''' </summary>
    Private searchInDescriptionFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while searchWorldwideFieldSpecified is True.
    ''' </summary>
    Private searchWorldwideField As Boolean

    ''' <summary>
    ''' Presence flag for searchWorldwideField.
    ''' </summary>
    Private searchWorldwideFieldSpecified As Boolean

    ''' <summary>
    ''' Class-typed, so Nothing omits Pagination from this request.
    ''' </summary>
    Private paginationField As PaginationType

    '''<remarks/>
    Public Property CategoryID() As String

        Get
            Return Me.categoryIDField
        End Get

        Set(ByVal value As String)
            Me.categoryIDField = value
        End Set

    End Property

    '''<remarks/>
    Public Property Query() As String

        Get
            Return Me.queryField
        End Get

        Set(ByVal value As String)
            Me.queryField = value
        End Set

    End Property

    '''<remarks/>
    Public Property SearchInDescription() As Boolean

        Get
            Return Me.searchInDescriptionField
        End Get

        Set(ByVal value As Boolean)
            Me.searchInDescriptionField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property SearchInDescriptionSpecified() As Boolean

        Get
            Return Me.searchInDescriptionFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.searchInDescriptionFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property SearchWorldwide() As Boolean

        Get
            Return Me.searchWorldwideField
        End Get

        Set(ByVal value As Boolean)
            Me.searchWorldwideField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property SearchWorldwideSpecified() As Boolean

        Get
            Return Me.searchWorldwideFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.searchWorldwideFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property Pagination() As PaginationType

        Get
            Return Me.paginationField
        End Get

        Set(ByVal value As PaginationType)
            Me.paginationField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class GetWantItNowPostRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' PostID is a String; Nothing omits it.
    ''' </summary>
    Private postIDField As String

    '''<remarks/>
    Public Property PostID() As String

        Get
            Return Me.postIDField
        End Get

        Set(ByVal value As String)
            Me.postIDField = value
        End Set

    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.3074"), _
 Serializable(), _
 DebuggerStepThrough(), _
 DesignerCategory("code"), _
 XmlType([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Partial Public Class GetSellerPaymentsRequestType

    Inherits AbstractRequestType

    ''' <summary>
    ''' Written only while paymentStatusFieldSpecified is True.
    ''' </summary>
    Private paymentStatusField As RCSPaymentStatusCodeType

    ''' <summary>
    ''' Presence flag for paymentStatusField. It starts False.
    ''' </summary>
    Private paymentStatusFieldSpecified As Boolean

    ''' <summary>
    ''' A Date cannot be Nothing, so this bound is written only while paymentTimeFromFieldSpecified
    ''' is True. It is serialized as an xs:dateTime, whose offset depends on the value's Kind.
    ''' </summary>
    Private paymentTimeFromField As Date

    ''' <summary>
    ''' Presence flag for paymentTimeFromField. Without it, the Date's default value stored here is
    ''' never sent.
    ''' </summary>
    Private paymentTimeFromFieldSpecified As Boolean

    ''' <summary>
    ''' Written only while paymentTimeToFieldSpecified is True. Nothing here checks that
    ''' PaymentTimeTo is after PaymentTimeFrom.
    ''' </summary>
    Private paymentTimeToField As Date

    ''' <summary>
    ''' Presence flag for paymentTimeToField. Either end of the range can be sent without the other.
    ''' </summary>
    Private paymentTimeToFieldSpecified As Boolean

    ''' <summary>
    ''' Class-typed, so Nothing omits Pagination.
    ''' </summary>
    Private paginationField As PaginationType

    '''<remarks/>
    Public Property PaymentStatus() As RCSPaymentStatusCodeType

        Get
            Return Me.paymentStatusField
        End Get

        Set(ByVal value As RCSPaymentStatusCodeType)
            Me.paymentStatusField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property PaymentStatusSpecified() As Boolean

        Get
            Return Me.paymentStatusFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.paymentStatusFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property PaymentTimeFrom() As Date

        Get
            Return Me.paymentTimeFromField
        End Get

        Set(ByVal value As Date)
            ' PaymentTimeFrom is dropped from the XML unless PaymentTimeFromSpecified is also set
            ' True.
            Me.paymentTimeFromField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property PaymentTimeFromSpecified() As Boolean

        Get
            Return Me.paymentTimeFromFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.paymentTimeFromFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property PaymentTimeTo() As Date

        Get
            Return Me.paymentTimeToField
        End Get

        Set(ByVal value As Date)
            ' PaymentTimeTo is dropped from the XML unless PaymentTimeToSpecified is also set
            ' True.
            Me.paymentTimeToField = value
        End Set

    End Property

    '''<remarks/>
    <XmlIgnore()> _
    Public Property PaymentTimeToSpecified() As Boolean

        Get
            Return Me.paymentTimeToFieldSpecified
        End Get

        Set(ByVal value As Boolean)
            Me.paymentTimeToFieldSpecified = value
        End Set

    End Property

    '''<remarks/>
    Public Property Pagination() As PaginationType

        Get
            Return Me.paginationField
        End Get

        Set(ByVal value As PaginationType)
            Me.paginationField = value
        End Set

    End Property

End Class

End Namespace
