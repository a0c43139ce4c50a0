' Defines data classes that XmlSerializer maps to and from elements in the
' urn:ebay:apis:eBLBaseComponents namespace. They cover catalog products, product search pages and
' results, product families, histograms, picture storage subscriptions and several kinds of
' listing recommendations. Each class stores its values in private fields behind plain get/set
' properties and holds no logic. The classes nest inside each other: a search result holds
' response attribute sets, which hold product families, which hold products. A value-typed member
' paired with an XmlIgnore'd Specified flag tells the serializer whether that element or attribute
' is present, and each Any array keeps child elements that no other member matches.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Xml

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class CatalogProductType

    ''' <summary>
    ''' A reference-typed field is its own presence marker: when it is Nothing the serializer writes
    ''' no Title element, and after reading a response it stays Nothing if the element was absent.
    ''' No separate Specified flag is needed, unlike the Boolean and numeric fields below.
    ''' </summary>
    Private titleField As String

    Private detailsURLField As String

    Private stockPhotoURLField As String

    ''' <summary>
    ''' This Boolean and displayStockPhotosFieldSpecified travel together. The serializer writes
    ''' DisplayStockPhotos only when the flag is True, and it sets the flag to True when it reads
    ''' the element. If a caller sets the value to True but leaves the flag False, nothing is sent.
    ''' </summary>
    Private displayStockPhotosField As Boolean

    Private displayStockPhotosFieldSpecified As Boolean

    ''' <summary>
    ''' Worked case: ItemCount = 0 with ItemCountSpecified = True emits an element holding 0, while
    ''' ItemCountSpecified = False emits no element at all. After deserializing, a 0 here means a
    ''' real count only when the flag shows the element was actually present.
    ''' </summary>
    Private itemCountField As Integer

    Private itemCountFieldSpecified As Boolean

    ''' <summary>
    ''' Because this is a reference type, Nothing simply omits the element; the contents of
    ''' ExternalProductIDType are serialized with that type's own rules.
    ''' </summary>
    Private externalProductIDField As ExternalProductIDType

    ''' <summary>
    ''' This is a 64-bit Long, unlike the Integer identifiers in this file, so it is written and
    ''' read with the full Long range. It is still gated by productReferenceIDFieldSpecified like
    ''' the other value types.
    ''' </summary>
    Private productReferenceIDField As Long

    Private productReferenceIDFieldSpecified As Boolean

    Private attributeSetIDField As Integer

    Private attributeSetIDFieldSpecified As Boolean

    ''' <summary>
    ''' This array is written inside a single ItemSpecifics wrapper element, with one NameValueList
    ''' child per entry. A Nothing array writes no wrapper, while an empty array writes an empty
    ''' ItemSpecifics element.
    ''' </summary>
    Private itemSpecificsField() As NameValueListType

    Private reviewCountField As Integer

    Private reviewCountFieldSpecified As Boolean

    Private reviewDetailsField As ReviewDetailsType

    ''' <summary>
    ''' An enum field defaults to the member with value 0 when unset, so a read value cannot be told
    ''' from "absent" without productStateFieldSpecified.
    ''' </summary>
    Private productStateField As ProductStateCodeType

    Private productStateFieldSpecified As Boolean

    ''' <summary>
    ''' This holds child elements of a CatalogProductType that match no declared property, so they
    ''' are kept instead of being lost. On serialization they are written back out unchanged.
    ''' </summary>
    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property Title() As String
        Get
            ' The getter returns the stored string as is, with no trimming or checking, so
            ' whatever was read or assigned comes back unchanged. DebuggerStepThrough on the class
            ' makes the debugger step over accessor bodies like this one.
            Return Me.titleField
        End Get
        Set
            Me.titleField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")> _
    Public Property DetailsURL() As String
        Get
            ' DataType anyURI sets the schema type the serializer uses for this element. The value
            ' is still held as a plain String, and neither accessor checks its form.
            Return Me.detailsURLField
        End Get
        Set
            Me.detailsURLField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")> _
    Public Property StockPhotoURL() As String
        Get
            Return Me.stockPhotoURLField
        End Get
        Set
            Me.stockPhotoURLField = value
        End Set
    End Property

    '''<remarks/>
    Public Property DisplayStockPhotos() As Boolean
        Get
            Return Me.displayStockPhotosField
        End Get
        Set
            Me.displayStockPhotosField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DisplayStockPhotosSpecified() As Boolean
        Get
            ' XmlIgnore keeps this flag out of the XML itself. The serializer finds it only by the
            ' naming convention of the member name followed by Specified, so renaming either
            ' property breaks the pairing, and the value is then always written.
            Return Me.displayStockPhotosFieldSpecified
        End Get
        Set
            Me.displayStockPhotosFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property ItemCount() As Integer
        Get
            Return Me.itemCountField
        End Get
        Set
            Me.itemCountField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemCountSpecified() As Boolean
        Get
            Return Me.itemCountFieldSpecified
        End Get
        Set
            Me.itemCountFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property ExternalProductID() As ExternalProductIDType
        Get
            ' The accessors hand the same object reference in and out. A change made through the
            ' returned object is therefore visible in this instance.
            Return Me.externalProductIDField
        End Get
        Set
            Me.externalProductIDField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ProductReferenceID() As Long
        Get
            Return Me.productReferenceIDField
        End Get
        Set
            Me.productReferenceIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ProductReferenceIDSpecified() As Boolean
        Get
            Return Me.productReferenceIDFieldSpecified
        End Get
        Set
            Me.productReferenceIDFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property AttributeSetID() As Integer
        Get
            Return Me.attributeSetIDField
        End Get
        Set
            Me.attributeSetIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property AttributeSetIDSpecified() As Boolean
        Get
            Return Me.attributeSetIDFieldSpecified
        End Get
        Set
            Me.attributeSetIDFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("NameValueList", IsNullable:=False)> _
    Public Property ItemSpecifics() As NameValueListType()
        Get
            ' The stored array is returned directly, not copied, so replacing an element of the
            ' returned array changes this object's ItemSpecifics too.
            Return Me.itemSpecificsField
        End Get
        Set
            ' The caller's array is kept by reference. Later edits the caller makes to that array
            ' show up here and in any later serialization.
            Me.itemSpecificsField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ReviewCount() As Integer
        Get
            Return Me.reviewCountField
        End Get
        Set
            Me.reviewCountField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ReviewCountSpecified() As Boolean
        Get
            Return Me.reviewCountFieldSpecified
        End Get
        Set
            Me.reviewCountFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property ReviewDetails() As ReviewDetailsType
        Get
            Return Me.reviewDetailsField
        End Get
        Set
            Me.reviewDetailsField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ProductState() As ProductStateCodeType
        Get
            ' Setting ProductState alone does not put it on the wire; ProductStateSpecified must
            ' also be set to True.
            Return Me.productStateField
        End Get
        Set
            Me.productStateField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ProductStateSpecified() As Boolean
        Get
            Return Me.productStateFieldSpecified
        End Get
        Set
            Me.productStateFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            ' This may be Nothing when the read XML had no unmatched children. Callers iterating
            ' it should check for Nothing first.
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class HistogramEntryType

    ''' <summary>
    ''' The Count element is gated by countFieldSpecified, so a histogram entry read without a Count
    ''' reports 0 with the flag False.
    ''' </summary>
    Private countField As Integer

    Private countFieldSpecified As Boolean

    ''' <summary>
    ''' Any is declared before the id and name properties, but those two are XML attributes, so
    ''' their position does not move them among the child elements.
    ''' </summary>
    Private anyField() As System.Xml.XmlElement

    ''' <summary>
    ''' The property is named id in lowercase, and since no name is given in XmlAttributeAttribute,
    ''' that exact spelling becomes the attribute name. Renaming the property changes the XML it
    ''' reads and writes.
    ''' </summary>
    Private idField As String

    ''' <summary>
    ''' This is a String written as an attribute. When it is Nothing the attribute is left out, and
    ''' reading XML without a name attribute leaves it Nothing.
    ''' </summary>
    Private nameField As String

    '''<remarks/>
    Public Property Count() As Integer
        Get
            Return Me.countField
        End Get
        Set
            Me.countField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property CountSpecified() As Boolean
        Get
            Return Me.countFieldSpecified
        End Get
        Set
            Me.countFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property id() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class CharacteristicsSetProductHistogramType

    ''' <summary>
    ''' XmlElementAttribute("HistogramEntry") on an array writes each entry as a sibling
    ''' HistogramEntry element directly under this type's element, with no wrapper. Worked case:
    ''' three entries give three HistogramEntry elements. An empty array or Nothing gives none, and
    ''' reading no such elements leaves the property Nothing.
    ''' </summary>
    Private histogramEntryField() As HistogramEntryType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("HistogramEntry")> _
    Public Property HistogramEntry() As HistogramEntryType()
        Get
            Return Me.histogramEntryField
        End Get
        Set
            Me.histogramEntryField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductSearchPageType

    ''' <summary>
    ''' This is a single nested object, written as a SearchCharacteristicsSet element only when it
    ''' is not Nothing.
    ''' </summary>
    Private searchCharacteristicsSetField As CharacteristicsSetType

    ''' <summary>
    ''' SearchType is an enum whose default, value 0, is indistinguishable from "not sent", so
    ''' searchTypeFieldSpecified decides whether the element is written.
    ''' </summary>
    Private searchTypeField As CharacteristicsSearchCodeType

    Private searchTypeFieldSpecified As Boolean

    ''' <summary>
    ''' Each entry becomes its own SortCharacteristics element with no wrapper, because
    ''' XmlElementAttribute names the repeated element rather than an array container.
    ''' </summary>
    Private sortCharacteristicsField() As CharacteristicType

    ''' <summary>
    ''' DataElementSet entries are likewise written unwrapped, one DataElementSet element per array
    ''' item.
    ''' </summary>
    Private dataElementSetField() As DataElementSetType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property SearchCharacteristicsSet() As CharacteristicsSetType
        Get
            Return Me.searchCharacteristicsSetField
        End Get
        Set
            Me.searchCharacteristicsSetField = value
        End Set
    End Property

    '''<remarks/>
    Public Property SearchType() As CharacteristicsSearchCodeType
        Get
            Return Me.searchTypeField
        End Get
        Set
            Me.searchTypeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property SearchTypeSpecified() As Boolean
        Get
            Return Me.searchTypeFieldSpecified
        End Get
        Set
            Me.searchTypeFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("SortCharacteristics")> _
    Public Property SortCharacteristics() As CharacteristicType()
        Get
            Return Me.sortCharacteristicsField
        End Get
        Set
            Me.sortCharacteristicsField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("DataElementSet")> _
    Public Property DataElementSet() As DataElementSetType()
        Get
            Return Me.dataElementSetField
        End Get
        Set
            Me.dataElementSetField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class DataElementSetType

    ''' <summary>
    ''' DataElement is written as a child element, while attributeSetID further down is written as
    ''' an XML attribute on the same DataElementSet element.
    ''' </summary>
    Private dataElementField As String

    ''' <summary>
    ''' This ID is gated by dataElementIDFieldSpecified, so a 0 here means "sent as 0" only when the
    ''' flag is True.
    ''' </summary>
    Private dataElementIDField As Integer

    Private dataElementIDFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    ''' <summary>
    ''' The Specified convention also applies to XML attributes. Worked case: attributeSetID = 0
    ''' with attributeSetIDSpecified = False produces no attributeSetID attribute, and setting the
    ''' flag True produces attributeSetID="0".
    ''' </summary>
    Private attributeSetIDField As Integer

    Private attributeSetIDFieldSpecified As Boolean

    '''<remarks/>
    Public Property DataElement() As String
        Get
            Return Me.dataElementField
        End Get
        Set
            Me.dataElementField = value
        End Set
    End Property

    '''<remarks/>
    Public Property DataElementID() As Integer
        Get
            Return Me.dataElementIDField
        End Get
        Set
            Me.dataElementIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DataElementIDSpecified() As Boolean
        Get
            Return Me.dataElementIDFieldSpecified
        End Get
        Set
            Me.dataElementIDFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property attributeSetID() As Integer
        Get
            Return Me.attributeSetIDField
        End Get
        Set
            Me.attributeSetIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property attributeSetIDSpecified() As Boolean
        Get
            Return Me.attributeSetIDFieldSpecified
        End Get
        Set
            ' This lowercase flag pairs with the lowercase attributeSetID property. The pairing is
            ' case-sensitive by name, so it must match the value property's spelling exactly.
            Me.attributeSetIDFieldSpecified = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductFinderConstraintType

    ''' <summary>
    ''' Both members here are reference-typed Strings, so this class needs no Specified flags:
    ''' Nothing means the element is left out.
    ''' </summary>
    Private displayNameField As String

    Private displayValueField As String

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property DisplayName() As String
        Get
            Return Me.displayNameField
        End Get
        Set
            Me.displayNameField = value
        End Set
    End Property

    '''<remarks/>
    Public Property DisplayValue() As String
        Get
            Return Me.displayValueField
        End Get
        Set
            Me.displayValueField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductFamilyType

    ''' <summary>
    ''' A product family has one ParentProduct element and zero or more FamilyMembers elements, both
    ''' of the ProductType class defined below in this file.
    ''' </summary>
    Private parentProductField As ProductType

    ''' <summary>
    ''' Each family member is written as its own FamilyMembers element, with no surrounding
    ''' container element.
    ''' </summary>
    Private familyMembersField() As ProductType

    Private anyField() As System.Xml.XmlElement

    ''' <summary>
    ''' hasMoreChildren is an XML attribute on the family element. It is only written when
    ''' hasMoreChildrenSpecified is True, so an unset False is never sent as
    ''' hasMoreChildren="false".
    ''' </summary>
    Private hasMoreChildrenField As Boolean

    Private hasMoreChildrenFieldSpecified As Boolean

    '''<remarks/>
    Public Property ParentProduct() As ProductType
        Get
            Return Me.parentProductField
        End Get
        Set
            Me.parentProductField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("FamilyMembers")> _
    Public Property FamilyMembers() As ProductType()
        Get
            Return Me.familyMembersField
        End Get
        Set
            Me.familyMembersField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property hasMoreChildren() As Boolean
        Get
            Return Me.hasMoreChildrenField
        End Get
        Set
            Me.hasMoreChildrenField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property hasMoreChildrenSpecified() As Boolean
        Get
            Return Me.hasMoreChildrenFieldSpecified
        End Get
        Set
            Me.hasMoreChildrenFieldSpecified = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductType

    ''' <summary>
    ''' A ProductType mixes elements (CharacteristicsSet, DetailsURL, NumItems, MinPrice, MaxPrice)
    ''' with attributes (productID, stockPhotoURL, title). The lowercase property names mark the
    ''' attribute members and are also their exact XML names.
    ''' </summary>
    Private characteristicsSetField As CharacteristicsSetType

    Private detailsURLField As String

    ''' <summary>
    ''' NumItems is gated by numItemsFieldSpecified in the same way as the other numeric members in
    ''' this file.
    ''' </summary>
    Private numItemsField As Integer

    Private numItemsFieldSpecified As Boolean

    ''' <summary>
    ''' MinPrice and MaxPrice are reference-typed, so either can be Nothing and is then omitted. The
    ''' accessors enforce no relation between the two values.
    ''' </summary>
    Private minPriceField As AmountType

    Private maxPriceField As AmountType

    Private anyField() As System.Xml.XmlElement

    ''' <summary>
    ''' productID is carried as an attribute String. It can be Nothing after reading if the
    ''' attribute was absent.
    ''' </summary>
    Private productIDField As String

    ''' <summary>
    ''' This is an attribute typed anyURI, unlike DetailsURL on the same class, which is an element.
    ''' </summary>
    Private stockPhotoURLField As String

    ''' <summary>
    ''' On ProductType the title is an XML attribute, whereas CatalogProductType.Title is an
    ''' element. Code moving a value between the two must read and write the matching property on
    ''' each class.
    ''' </summary>
    Private titleField As String

    '''<remarks/>
    Public Property CharacteristicsSet() As CharacteristicsSetType
        Get
            Return Me.characteristicsSetField
        End Get
        Set
            Me.characteristicsSetField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")> _
    Public Property DetailsURL() As String
        Get
            Return Me.detailsURLField
        End Get
        Set
            Me.detailsURLField = value
        End Set
    End Property

    '''<remarks/>
    Public Property NumItems() As Integer
        Get
            Return Me.numItemsField
        End Get
        Set
            Me.numItemsField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property NumItemsSpecified() As Boolean
        Get
            Return Me.numItemsFieldSpecified
        End Get
        Set
            Me.numItemsFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property MinPrice() As AmountType
        Get
            Return Me.minPriceField
        End Get
        Set
            Me.minPriceField = value
        End Set
    End Property

    '''<remarks/>
    Public Property MaxPrice() As AmountType
        Get
            Return Me.maxPriceField
        End Get
        Set
            Me.maxPriceField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property productID() As String
        Get
            Return Me.productIDField
        End Get
        Set
            Me.productIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
    Public Property stockPhotoURL() As String
        Get
            Return Me.stockPhotoURLField
        End Get
        Set
            Me.stockPhotoURLField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property title() As String
        Get
            Return Me.titleField
        End Get
        Set
            Me.titleField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ResponseAttributeSetType

    ''' <summary>
    ''' None of the Integer or Boolean members in this class has a Specified companion, so all five
    ''' are always written. Worked case: a freshly created instance serializes with ApproximatePages
    ''' 0, AttributeSetID 0, HasMore false, TooManyMatchesFound false and TotalProducts 0. On
    ''' reading, a missing element leaves the same zero or False, which cannot be told apart from a
    ''' real value.
    ''' </summary>
    Private approximatePagesField As Integer

    Private attributeSetIDField As Integer

    Private hasMoreField As Boolean

    ''' <summary>
    ''' ProductFamilies entries are written unwrapped, one ProductFamilies element per family, in
    ''' array order.
    ''' </summary>
    Private productFamiliesField() As ProductFamilyType

    ''' <summary>
    ''' Constraints are repeated ProductFinderConstraints elements with no wrapper. Nothing or an
    ''' empty array emits none.
    ''' </summary>
    Private productFinderConstraintsField() As ProductFinderConstraintType

    Private tooManyMatchesFoundField As Boolean

    Private totalProductsField As Integer

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ApproximatePages() As Integer
        Get
            ' ApproximatePages is always serialized, so a value of 0 is sent explicitly rather
            ' than omitted.
            Return Me.approximatePagesField
        End Get
        Set
            Me.approximatePagesField = value
        End Set
    End Property

    '''<remarks/>
    Public Property AttributeSetID() As Integer
        Get
            Return Me.attributeSetIDField
        End Get
        Set
            Me.attributeSetIDField = value
        End Set
    End Property

    '''<remarks/>
    Public Property HasMore() As Boolean
        Get
            Return Me.hasMoreField
        End Get
        Set
            Me.hasMoreField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ProductFamilies")> _
    Public Property ProductFamilies() As ProductFamilyType()
        Get
            Return Me.productFamiliesField
        End Get
        Set
            Me.productFamiliesField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ProductFinderConstraints")> _
    Public Property ProductFinderConstraints() As ProductFinderConstraintType()
        Get
            Return Me.productFinderConstraintsField
        End Get
        Set
            Me.productFinderConstraintsField = value
        End Set
    End Property

    '''<remarks/>
    Public Property TooManyMatchesFound() As Boolean
        Get
            Return Me.tooManyMatchesFoundField
        End Get
        Set
            Me.tooManyMatchesFoundField = value
        End Set
    End Property

    '''<remarks/>
    Public Property TotalProducts() As Integer
        Get
            Return Me.totalProductsField
        End Get
        Set
            Me.totalProductsField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductSearchResultType

    ''' <summary>
    ''' ID is a String element, so it is omitted when Nothing and needs no Specified flag.
    ''' </summary>
    Private idField As String

    ''' <summary>
    ''' NumProducts is held as text, not as a number. Code that needs a count must parse it itself,
    ''' for example with Integer.TryParse, and must allow for Nothing when the element was absent.
    ''' </summary>
    Private numProductsField As String

    ''' <summary>
    ''' Each ResponseAttributeSetType is written as a separate AttributeSet element directly under
    ''' the result. This differs from AttributeRecommendationsType, which wraps its sets in a
    ''' container.
    ''' </summary>
    Private attributeSetField() As ResponseAttributeSetType

    ''' <summary>
    ''' This copy of DisplayStockPhotos belongs to the search result and is independent of
    ''' CatalogProductType.DisplayStockPhotos. It follows the same rule: it is written only when
    ''' DisplayStockPhotosSpecified is True.
    ''' </summary>
    Private displayStockPhotosField As Boolean

    Private displayStockPhotosFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ID() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property

    '''<remarks/>
    Public Property NumProducts() As String
        Get
            Return Me.numProductsField
        End Get
        Set
            Me.numProductsField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("AttributeSet")> _
    Public Property AttributeSet() As ResponseAttributeSetType()
        Get
            Return Me.attributeSetField
        End Get
        Set
            Me.attributeSetField = value
        End Set
    End Property

    '''<remarks/>
    Public Property DisplayStockPhotos() As Boolean
        Get
            Return Me.displayStockPhotosField
        End Get
        Set
            Me.displayStockPhotosField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DisplayStockPhotosSpecified() As Boolean
        Get
            Return Me.displayStockPhotosFieldSpecified
        End Get
        Set
            Me.displayStockPhotosFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class PictureManagerSubscriptionType

    ''' <summary>
    ''' SubscriptionLevel is an enum, so subscriptionLevelFieldSpecified is what separates "level 0
    ''' sent" from "not sent".
    ''' </summary>
    Private subscriptionLevelField As PictureManagerSubscriptionLevelCodeType

    Private subscriptionLevelFieldSpecified As Boolean

    ''' <summary>
    ''' Fee is a reference-typed amount that is written only when it is not Nothing.
    ''' </summary>
    Private feeField As AmountType

    ''' <summary>
    ''' StorageSize is an Integer with its own Specified flag. The accessors apply no unit or range
    ''' checks, so any Integer value is accepted and written.
    ''' </summary>
    Private storageSizeField As Integer

    Private storageSizeFieldSpecified As Boolean

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property SubscriptionLevel() As PictureManagerSubscriptionLevelCodeType
        Get
            Return Me.subscriptionLevelField
        End Get
        Set
            Me.subscriptionLevelField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property SubscriptionLevelSpecified() As Boolean
        Get
            Return Me.subscriptionLevelFieldSpecified
        End Get
        Set
            Me.subscriptionLevelFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property Fee() As AmountType
        Get
            Return Me.feeField
        End Get
        Set
            Me.feeField = value
        End Set
    End Property

    '''<remarks/>
    Public Property StorageSize() As Integer
        Get
            Return Me.storageSizeField
        End Get
        Set
            Me.storageSizeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property StorageSizeSpecified() As Boolean
        Get
            Return Me.storageSizeFieldSpecified
        End Get
        Set
            Me.storageSizeFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class AttributeRecommendationsType

    ''' <summary>
    ''' With XmlArrayItemAttribute the sets appear inside one AttributeSetArray wrapper element,
    ''' each as an AttributeSet child. Null entries are not written, since IsNullable is False.
    ''' </summary>
    Private attributeSetArrayField() As AttributeSetType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("AttributeSet", IsNullable:=False)> _
    Public Property AttributeSetArray() As AttributeSetType()
        Get
            ' The getter returns the live array. Callers that want to add a set must build a new
            ' array and assign it, because .NET arrays have a fixed length.
            Return Me.attributeSetArrayField
        End Get
        Set
            Me.attributeSetArrayField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ProductInfoType

    ''' <summary>
    ''' ProductInfoType declares no Any member, so child elements the serializer does not recognise
    ''' are dropped when reading. A read-then-write round trip of this type loses them.
    ''' </summary>
    Private averageStartPriceField As AmountType

    ''' <summary>
    ''' The average sold price and the average start price are independent amounts. Either may be
    ''' Nothing, and the accessors do not compare or derive one from the other.
    ''' </summary>
    Private averageSoldPriceField As AmountType

    Private titleField As String

    ''' <summary>
    ''' ProductState here follows the same enum-plus-flag rule as on CatalogProductType: set
    ''' ProductStateSpecified to True for the value to be sent.
    ''' </summary>
    Private productStateField As ProductStateCodeType

    Private productStateFieldSpecified As Boolean

    ''' <summary>
    ''' productInfoID is written as an attribute on the ProductInfo element, not as a child element.
    ''' </summary>
    Private productInfoIDField As String

    '''<remarks/>
    Public Property AverageStartPrice() As AmountType
        Get
            Return Me.averageStartPriceField
        End Get
        Set
            Me.averageStartPriceField = value
        End Set
    End Property

    '''<remarks/>
    Public Property AverageSoldPrice() As AmountType
        Get
            Return Me.averageSoldPriceField
        End Get
        Set
            Me.averageSoldPriceField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Title() As String
        Get
            Return Me.titleField
        End Get
        Set
            Me.titleField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ProductState() As ProductStateCodeType
        Get
            Return Me.productStateField
        End Get
        Set
            Me.productStateField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ProductStateSpecified() As Boolean
        Get
            Return Me.productStateFieldSpecified
        End Get
        Set
            Me.productStateFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property productInfoID() As String
        Get
            Return Me.productInfoIDField
        End Get
        Set
            Me.productInfoIDField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class PricingRecommendationsType

    ''' <summary>
    ''' This is the only member of the class, and there is no Any array. Any other child element of
    ''' a PricingRecommendationsType element is discarded when read.
    ''' </summary>
    Private productInfoField As ProductInfoType

    '''<remarks/>
    Public Property ProductInfo() As ProductInfoType
        Get
            Return Me.productInfoField
        End Get
        Set
            Me.productInfoField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class SIFFTASRecommendationsType

    ''' <summary>
    ''' SIFFTASRecommendationsType has the same field layout as AttributeRecommendationsType, but
    ''' the two are separate .NET types. An instance of one cannot be assigned where the other is
    ''' expected; values must be copied member by member.
    ''' </summary>
    Private attributeSetArrayField() As AttributeSetType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("AttributeSet", IsNullable:=False)> _
    Public Property AttributeSetArray() As AttributeSetType()
        Get
            ' The wrapper is named AttributeSetArray and each item AttributeSet, exactly as in
            ' AttributeRecommendationsType.
            Return Me.attributeSetArrayField
        End Get
        Set
            Me.attributeSetArrayField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ListingTipFieldType

    ''' <summary>
    ''' All four values in this class are Strings, so each one is written only when it is not
    ''' Nothing, and none needs a Specified flag.
    ''' </summary>
    Private listingTipFieldIDField As String

    Private fieldTipField As String

    Private currentFieldTextField As String

    ''' <summary>
    ''' CurrentFieldValue and CurrentFieldText are kept side by side. The accessors do not keep them
    ''' consistent with each other.
    ''' </summary>
    Private currentFieldValueField As String

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ListingTipFieldID() As String
        Get
            Return Me.listingTipFieldIDField
        End Get
        Set
            Me.listingTipFieldIDField = value
        End Set
    End Property

    '''<remarks/>
    Public Property FieldTip() As String
        Get
            Return Me.fieldTipField
        End Get
        Set
            Me.fieldTipField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CurrentFieldText() As String
        Get
            Return Me.currentFieldTextField
        End Get
        Set
            Me.currentFieldTextField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CurrentFieldValue() As String
        Get
            Return Me.currentFieldValueField
        End Get
        Set
            Me.currentFieldValueField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ListingTipMessageType

    ''' <summary>
    ''' The message identifier and texts are plain Strings. Any of them can come back Nothing when
    ''' the matching element is missing from the read XML.
    ''' </summary>
    Private listingTipMessageIDField As String

    Private shortMessageField As String

    Private longMessageField As String

    ''' <summary>
    ''' HelpURLPath is a plain String element with no anyURI data type, unlike the URL members of
    ''' the product classes above.
    ''' </summary>
    Private helpURLPathField As String

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ListingTipMessageID() As String
        Get
            Return Me.listingTipMessageIDField
        End Get
        Set
            Me.listingTipMessageIDField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ShortMessage() As String
        Get
            Return Me.shortMessageField
        End Get
        Set
            Me.shortMessageField = value
        End Set
    End Property

    '''<remarks/>
    Public Property LongMessage() As String
        Get
            Return Me.longMessageField
        End Get
        Set
            Me.longMessageField = value
        End Set
    End Property

    '''<remarks/>
    Public Property HelpURLPath() As String
        Get
            Return Me.helpURLPathField
        End Get
        Set
            Me.helpURLPathField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ListingTipType

    ''' <summary>
    ''' A ListingTipType pairs one optional Message and one optional Field under a tip ID. Either
    ''' nested object can be Nothing independently.
    ''' </summary>
    Private listingTipIDField As String

    ''' <summary>
    ''' Priority is gated by priorityFieldSpecified. Without the flag, a tip read with no Priority
    ''' element reports 0 in the same way as one read with an explicit 0.
    ''' </summary>
    Private priorityField As Integer

    Private priorityFieldSpecified As Boolean

    Private messageField As ListingTipMessageType

    ''' <summary>
    ''' The property that exposes this field is named Field, so the private backing name is
    ''' fieldField.
    ''' </summary>
    Private fieldField As ListingTipFieldType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    Public Property ListingTipID() As String
        Get
            Return Me.listingTipIDField
        End Get
        Set
            Me.listingTipIDField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Priority() As Integer
        Get
            Return Me.priorityField
        End Get
        Set
            Me.priorityField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PrioritySpecified() As Boolean
        Get
            Return Me.priorityFieldSpecified
        End Get
        Set
            Me.priorityFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property Message() As ListingTipMessageType
        Get
            Return Me.messageField
        End Get
        Set
            Me.messageField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Field() As ListingTipFieldType
        Get
            Return Me.fieldField
        End Get
        Set
            Me.fieldField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")> _
Public Class ListingAnalyzerRecommendationsType

    ''' <summary>
    ''' The tips are serialized inside a ListingTipArray wrapper with one ListingTip child per array
    ''' entry. Null entries are skipped because IsNullable is False.
    ''' </summary>
    Private listingTipArrayField() As ListingTipType

    Private anyField() As System.Xml.XmlElement

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("ListingTip", IsNullable:=False)> _
    Public Property ListingTipArray() As ListingTipType()
        Get
            ' The array comes back in the order it was read or assigned. The accessors do not sort
            ' it by Priority.
            Return Me.listingTipArrayField
        End Get
        Set
            Me.listingTipArrayField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAnyElementAttribute()> _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class


End Namespace
