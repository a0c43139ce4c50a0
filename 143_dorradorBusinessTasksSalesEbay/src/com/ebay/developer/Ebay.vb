' Holds XML-serializable request types and a sort-order enum for the
' urn:ebay:apis:eBLBaseComponents namespace, plus event-argument classes that carry the outcome of
' asynchronous service calls. A caller fills a request through plain property setters, and
' XmlSerializer then writes each public property as an element. Optional value-type members are
' paired with an XmlIgnore'd ...Specified flag, and that flag alone decides whether the element is
' written. Each completed-event class gets a result array, an exception, a cancel flag and a user
' state through its Friend constructor. Its Result property rethrows a stored failure or
' cancellation before casting slot 0 to the response type. Nothing here is Shared, so each
' instance owns only its own backing fields.
Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer


  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Enum CategoryListingsOrderCodeType

    '''<remarks/>
    NoFilter

    '''<remarks/>
    ItemsBy24Hr

    '''<remarks/>
    ItemsEndToday

    '''<remarks/>
    ItemsEndIn5Hr

    '''<remarks/>
    SortByPriceAsc

    '''<remarks/>
    SortByPriceDesc

    '''<remarks/>
    BestMatchSort

    '''<remarks/>
    DistanceSort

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
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Class GetCrossPromotionsRequestType
    Inherits AbstractRequestType

    ''' <summary>
    ''' A String can hold Nothing, and XmlSerializer leaves the ItemID element out in that case, so
    ''' this member needs no Specified companion.
    ''' </summary>
    Private itemIDField As String

    ''' <summary>
    ''' An enum field starts at its type's zero member and can never be "unset" on its own, so
    ''' whether it reaches the output is decided by promotionMethodFieldSpecified, not by its value.
    ''' </summary>
    Private promotionMethodField As PromotionMethodCodeType

    ''' <summary>
    ''' Stays False until a caller sets PromotionMethodSpecified. While False, the PromotionMethod
    ''' element is omitted even if PromotionMethod was assigned. When XmlSerializer reads a message
    ''' that contains the element, it sets this flag to True.
    ''' </summary>
    Private promotionMethodFieldSpecified As Boolean

    ''' <summary>
    ''' Typed as TradingRoleCodeType and gated by promotionViewModeFieldSpecified, so leaving the
    ''' flag False sends no view mode at all rather than the enum's first member.
    ''' </summary>
    Private promotionViewModeField As TradingRoleCodeType

    ''' <summary>
    ''' For example, PromotionViewMode set with this flag still False produces no PromotionViewMode
    ''' element. Setting the flag to True as well makes the assigned value appear.
    ''' </summary>
    Private promotionViewModeFieldSpecified As Boolean

    '''<remarks/>
    Public Property ItemID() As String
      Get
        Return Me.itemIDField
      End Get
      Set(ByVal value As String)
        ' Stores the reference unchanged. No trimming or validation happens here, so whatever
        ' string is assigned is what gets serialized.
        Me.itemIDField = value
      End Set
    End Property

    '''<remarks/>
    Public Property PromotionMethod() As PromotionMethodCodeType
      Get
        Return Me.promotionMethodField
      End Get
      Set(ByVal value As PromotionMethodCodeType)
        ' Assigning a value does not switch PromotionMethodSpecified on. Callers must set both, in
        ' either order, before serialization, or the value is silently dropped.
        Me.promotionMethodField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PromotionMethodSpecified() As Boolean
      Get
        ' XmlSerializer finds this getter by the "<Name>Specified" naming convention. XmlIgnore
        ' keeps the flag itself from being written as its own element.
        Return Me.promotionMethodFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        ' Setting False after a value was assigned is the way to withdraw PromotionMethod from the
        ' next serialization without resetting the value.
        Me.promotionMethodFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property PromotionViewMode() As TradingRoleCodeType
      Get
        Return Me.promotionViewModeField
      End Get
      Set(ByVal value As TradingRoleCodeType)
        ' Like the other enum setters, this leaves the matching Specified flag untouched.
        Me.promotionViewModeField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PromotionViewModeSpecified() As Boolean
      Get
        ' Read by XmlSerializer before it writes PromotionViewMode. Returning False skips the
        ' element entirely.
        Return Me.promotionViewModeFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        ' During deserialization XmlSerializer calls this with True when a PromotionViewMode
        ' element is present, so after reading, the flag says whether the value came from the
        ' message.
        Me.promotionViewModeFieldSpecified = value
      End Set
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Class GetCategoryListingsRequestType
    Inherits AbstractRequestType

    ''' <summary>
    ''' A Boolean cannot distinguish "not given" from False, so output depends on
    ''' motorsGermanySearchableFieldSpecified. With value True and flag True, true is sent. With
    ''' value False and flag True, false is sent. With the flag False, nothing is sent whatever the
    ''' value.
    ''' </summary>
    Private motorsGermanySearchableField As Boolean

    Private motorsGermanySearchableFieldSpecified As Boolean

    ''' <summary>
    ''' String member without a flag, omitted from the XML when left as Nothing.
    ''' </summary>
    Private categoryIDField As String

    ''' <summary>
    ''' Same value-plus-flag pairing as the other Booleans here. Its default False is only written
    ''' once adFormatFieldSpecified is True.
    ''' </summary>
    Private adFormatField As Boolean

    Private adFormatFieldSpecified As Boolean

    ''' <summary>
    ''' freeShippingFieldSpecified gates this. Assigning True alone has no effect on the request.
    ''' </summary>
    Private freeShippingField As Boolean

    Private freeShippingFieldSpecified As Boolean

    ''' <summary>
    ''' Defaults to CurrencyCodeType's zero member, which is only sent if currencyFieldSpecified is
    ''' set.
    ''' </summary>
    Private currencyField As CurrencyCodeType

    Private currencyFieldSpecified As Boolean

    ''' <summary>
    ''' Gated by itemTypeFilterFieldSpecified, like the other enum members of this class.
    ''' </summary>
    Private itemTypeFilterField As ItemTypeFilterCodeType

    Private itemTypeFilterFieldSpecified As Boolean

    ''' <summary>
    ''' Output is controlled by searchTypeFieldSpecified, so an unset search type is absent from the
    ''' message rather than sent as the enum's first member.
    ''' </summary>
    Private searchTypeField As CategoryListingsSearchCodeType

    Private searchTypeFieldSpecified As Boolean

    ''' <summary>
    ''' Starts as NoFilter because that is the first, zero-valued member of
    ''' CategoryListingsOrderCodeType. With OrderBy = SortByPriceAsc and OrderBySpecified = True,
    ''' the text SortByPriceAsc is written. With the flag False, no OrderBy element appears, even
    ''' for NoFilter.
    ''' </summary>
    Private orderByField As CategoryListingsOrderCodeType

    ''' <summary>
    ''' Must be set to True explicitly for any OrderBy value, including NoFilter, to be sent.
    ''' </summary>
    Private orderByFieldSpecified As Boolean

    ''' <summary>
    ''' No Specified companion exists for this member, so whether it appears depends only on the
    ''' value assigned through Pagination.
    ''' </summary>
    Private paginationField As PaginationType

    ''' <summary>
    ''' Has no flag, so presence in the output follows from the assigned value alone.
    ''' </summary>
    Private searchLocationField As SearchLocationType

    ''' <summary>
    ''' Also flag-free. Nothing in this class ties it to searchLocationField or
    ''' localSearchPostalCodeField, so any combination can be set together.
    ''' </summary>
    Private proximitySearchField As ProximitySearchType

    Private includeGetItFastItemsField As Boolean

    ''' <summary>
    ''' Only when this is True does IncludeGetItFastItems reach the request.
    ''' </summary>
    Private includeGetItFastItemsFieldSpecified As Boolean

    ''' <summary>
    ''' Paired with paymentMethodFieldSpecified. The enum's zero member is never sent implicitly.
    ''' </summary>
    Private paymentMethodField As PaymentMethodSearchCodeType

    Private paymentMethodFieldSpecified As Boolean

    ''' <summary>
    ''' includeConditionFieldSpecified must be True for this value to be written.
    ''' </summary>
    Private includeConditionField As Boolean

    Private includeConditionFieldSpecified As Boolean

    ''' <summary>
    ''' Written only when includeFeedbackFieldSpecified is True.
    ''' </summary>
    Private includeFeedbackField As Boolean

    Private includeFeedbackFieldSpecified As Boolean

    ''' <summary>
    ''' String with no flag, left out of the XML while Nothing.
    ''' </summary>
    Private localSearchPostalCodeField As String

    ''' <summary>
    ''' Defaults to 0. For example, MaxRelatedSearchKeywords = 5 with
    ''' MaxRelatedSearchKeywordsSpecified = True sends 5. The same value with the flag False sends
    ''' nothing, and 0 with the flag True sends an explicit 0.
    ''' </summary>
    Private maxRelatedSearchKeywordsField As Integer

    ''' <summary>
    ''' Lets a deliberate 0 be told apart from the unset default 0.
    ''' </summary>
    Private maxRelatedSearchKeywordsFieldSpecified As Boolean

    ''' <summary>
    ''' No Specified flag, so its presence follows the assigned value alone.
    ''' </summary>
    Private groupField As GroupType

    Private hideDuplicateItemsField As Boolean

    ''' <summary>
    ''' Controls HideDuplicateItems output exactly like the other Boolean flags in this class.
    ''' </summary>
    Private hideDuplicateItemsFieldSpecified As Boolean

    '''<remarks/>
    Public Property MotorsGermanySearchable() As Boolean
      Get
        Return Me.motorsGermanySearchableField
      End Get
      Set(ByVal value As Boolean)
        ' Changing the value leaves MotorsGermanySearchableSpecified as it was.
        Me.motorsGermanySearchableField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property MotorsGermanySearchableSpecified() As Boolean
      Get
        Return Me.motorsGermanySearchableFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.motorsGermanySearchableFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property CategoryID() As String
      Get
        Return Me.categoryIDField
      End Get
      Set(ByVal value As String)
        ' Stored as given. Any format rules for the category ID are not checked in this class.
        Me.categoryIDField = value
      End Set
    End Property

    '''<remarks/>
    Public Property AdFormat() As Boolean
      Get
        Return Me.adFormatField
      End Get
      Set(ByVal value As Boolean)
        Me.adFormatField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property AdFormatSpecified() As Boolean
      Get
        Return Me.adFormatFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.adFormatFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property FreeShipping() As Boolean
      Get
        Return Me.freeShippingField
      End Get
      Set(ByVal value As Boolean)
        Me.freeShippingField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property FreeShippingSpecified() As Boolean
      Get
        Return Me.freeShippingFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.freeShippingFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property Currency() As CurrencyCodeType
      Get
        Return Me.currencyField
      End Get
      Set(ByVal value As CurrencyCodeType)
        ' The setter does not touch CurrencySpecified. Both must be set for the currency to be
        ' sent.
        Me.currencyField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property CurrencySpecified() As Boolean
      Get
        Return Me.currencyFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.currencyFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property ItemTypeFilter() As ItemTypeFilterCodeType
      Get
        Return Me.itemTypeFilterField
      End Get
      Set(ByVal value As ItemTypeFilterCodeType)
        Me.itemTypeFilterField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemTypeFilterSpecified() As Boolean
      Get
        Return Me.itemTypeFilterFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.itemTypeFilterFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property SearchType() As CategoryListingsSearchCodeType
      Get
        Return Me.searchTypeField
      End Get
      Set(ByVal value As CategoryListingsSearchCodeType)
        Me.searchTypeField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property SearchTypeSpecified() As Boolean
      Get
        Return Me.searchTypeFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.searchTypeFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property OrderBy() As CategoryListingsOrderCodeType
      Get
        Return Me.orderByField
      End Get
      Set(ByVal value As CategoryListingsOrderCodeType)
        ' Assigning NoFilter is not the same as leaving OrderBy out. Only OrderBySpecified decides
        ' whether an element is written.
        Me.orderByField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property OrderBySpecified() As Boolean
      Get
        Return Me.orderByFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        ' XmlIgnore on this property means the flag is never serialized itself. It only steers
        ' whether OrderBy is written.
        Me.orderByFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property Pagination() As PaginationType
      Get
        Return Me.paginationField
      End Get
      Set(ByVal value As PaginationType)
        ' Stores whatever is assigned, with no copy made here. Changes made through the same
        ' object before serialization show up in the output.
        Me.paginationField = value
      End Set
    End Property

    '''<remarks/>
    Public Property SearchLocation() As SearchLocationType
      Get
        Return Me.searchLocationField
      End Get
      Set(ByVal value As SearchLocationType)
        ' Stored directly. Nothing here checks that it agrees with ProximitySearch or
        ' LocalSearchPostalCode.
        Me.searchLocationField = value
      End Set
    End Property

    '''<remarks/>
    Public Property ProximitySearch() As ProximitySearchType
      Get
        Return Me.proximitySearchField
      End Get
      Set(ByVal value As ProximitySearchType)
        ' Stored directly, like the other members that have no Specified flag.
        Me.proximitySearchField = value
      End Set
    End Property

    '''<remarks/>
    Public Property IncludeGetItFastItems() As Boolean
      Get
        Return Me.includeGetItFastItemsField
      End Get
      Set(ByVal value As Boolean)
        Me.includeGetItFastItemsField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property IncludeGetItFastItemsSpecified() As Boolean
      Get
        Return Me.includeGetItFastItemsFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.includeGetItFastItemsFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property PaymentMethod() As PaymentMethodSearchCodeType
      Get
        Return Me.paymentMethodField
      End Get
      Set(ByVal value As PaymentMethodSearchCodeType)
        Me.paymentMethodField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PaymentMethodSpecified() As Boolean
      Get
        Return Me.paymentMethodFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.paymentMethodFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property IncludeCondition() As Boolean
      Get
        Return Me.includeConditionField
      End Get
      Set(ByVal value As Boolean)
        Me.includeConditionField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property IncludeConditionSpecified() As Boolean
      Get
        Return Me.includeConditionFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.includeConditionFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property IncludeFeedback() As Boolean
      Get
        Return Me.includeFeedbackField
      End Get
      Set(ByVal value As Boolean)
        Me.includeFeedbackField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property IncludeFeedbackSpecified() As Boolean
      Get
        Return Me.includeFeedbackFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        Me.includeFeedbackFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property LocalSearchPostalCode() As String
      Get
        Return Me.localSearchPostalCodeField
      End Get
      Set(ByVal value As String)
        Me.localSearchPostalCodeField = value
      End Set
    End Property

    '''<remarks/>
    Public Property MaxRelatedSearchKeywords() As Integer
      Get
        Return Me.maxRelatedSearchKeywordsField
      End Get
      Set(ByVal value As Integer)
        ' Any Integer is accepted, including negatives. No range is enforced here, and the value
        ' is sent only with its flag set.
        Me.maxRelatedSearchKeywordsField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property MaxRelatedSearchKeywordsSpecified() As Boolean
      Get
        Return Me.maxRelatedSearchKeywordsFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        ' Set by XmlSerializer when a response or stored request containing the element is read
        ' back.
        Me.maxRelatedSearchKeywordsFieldSpecified = value
      End Set
    End Property

    '''<remarks/>
    Public Property Group() As GroupType
      Get
        Return Me.groupField
      End Get
      Set(ByVal value As GroupType)
        ' Stored as assigned. There is no flag, so clearing it to the type's empty state is the
        ' only way to drop it from the output.
        Me.groupField = value
      End Set
    End Property

    '''<remarks/>
    Public Property HideDuplicateItems() As Boolean
      Get
        Return Me.hideDuplicateItemsField
      End Get
      Set(ByVal value As Boolean)
        Me.hideDuplicateItemsField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property HideDuplicateItemsSpecified() As Boolean
      Get
        Return Me.hideDuplicateItemsFieldSpecified
      End Get
      Set(ByVal value As Boolean)
        ' Setting False withdraws HideDuplicateItems from the next serialization while keeping the
        ' stored Boolean.
        Me.hideDuplicateItemsFieldSpecified = value
      End Set
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Class GetCategory2CSRequestType
    Inherits AbstractRequestType

    ''' <summary>
    ''' Neither member of this class has a Specified flag, so each is written whenever it is not
    ''' Nothing.
    ''' </summary>
    Private categoryIDField As String

    ''' <summary>
    ''' Held as a plain String. It is sent whenever it is not Nothing, with no parsing or comparison
    ''' done here.
    ''' </summary>
    Private attributeSystemVersionField As String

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
    Public Property AttributeSystemVersion() As String
      Get
        Return Me.attributeSystemVersionField
      End Get
      Set(ByVal value As String)
        Me.attributeSystemVersionField = value
      End Set
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Class GetAttributesXSLRequestType
    Inherits AbstractRequestType

    ''' <summary>
    ''' Serialized when not Nothing. No checks are made on its contents.
    ''' </summary>
    Private fileNameField As String

    ''' <summary>
    ''' Also omitted while Nothing, independently of fileNameField.
    ''' </summary>
    Private fileVersionField As String

    '''<remarks/>
    Public Property FileName() As String
      Get
        Return Me.fileNameField
      End Get
      Set(ByVal value As String)
        Me.fileNameField = value
      End Set
    End Property

    '''<remarks/>
    Public Property FileVersion() As String
      Get
        Return Me.fileVersionField
      End Get
      Set(ByVal value As String)
        Me.fileVersionField = value
      End Set
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"), _
   System.SerializableAttribute(), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:ebay:apis:eBLBaseComponents")> _
  Public Class GetAttributesCSRequestType
    Inherits AbstractRequestType

    ''' <summary>
    ''' String member without a flag, omitted from the request when Nothing.
    ''' </summary>
    Private attributeSystemVersionField As String

    ''' <summary>
    ''' Because of the XmlElement attribute on AttributeSetID, the array is written as repeated
    ''' AttributeSetID elements with no wrapper. For example, {10, 20} yields two sibling elements.
    ''' An array left as Nothing yields none.
    ''' </summary>
    Private attributeSetIDField() As Integer

    ''' <summary>
    ''' Initialized to False to match the DefaultValue(False) attribute. XmlSerializer skips a
    ''' member whose value equals its declared default, so only True is ever written here.
    ''' </summary>
    Private includeCategoryMappingDetailsField As Boolean = False

    '''<remarks/>
    Public Property AttributeSystemVersion() As String
      Get
        Return Me.attributeSystemVersionField
      End Get
      Set(ByVal value As String)
        Me.attributeSystemVersionField = value
      End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("AttributeSetID")> _
    Public Property AttributeSetID() As Integer()
      Get
        ' Returns the stored array itself. Editing its elements through this reference changes
        ' what the request will send.
        Return Me.attributeSetIDField
      End Get
      Set(ByVal value As Integer())
        ' Keeps the caller's array reference rather than a copy, so later writes to that array by
        ' the caller also affect serialization.
        Me.attributeSetIDField = value
      End Set
    End Property

    '''<remarks/>
    <System.ComponentModel.DefaultValueAttribute(False)> _
    Public Property IncludeCategoryMappingDetails() As Boolean
      Get
        ' No Specified flag is used for this member. The DefaultValue comparison alone decides
        ' whether it is written.
        Return Me.includeCategoryMappingDetailsField
      End Get
      Set(ByVal value As Boolean)
        ' Assigning False makes the element disappear from the output. Assigning True makes it
        ' appear.
        Me.includeCategoryMappingDetailsField = value
      End Set
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetAttributesCSCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Holds whatever the call produced. Only index 0 is ever read by Result.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Being Friend, these arguments can only be constructed inside the same assembly. Outside code
    ''' only receives them through a completed event.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      ' The base class keeps Error, Cancelled and UserState. Its RaiseExceptionIfNecessary later
      ' uses Error and Cancelled to decide whether Result may be read.
      MyBase.New(exception, cancelled, userState)
      ' Stores the array reference as passed, without copying it.
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetAttributesCSResponseType
      Get
        ' Throws a TargetInvocationException wrapping Error when the call failed, or an
        ' InvalidOperationException when it was cancelled, so a failed call never yields a value
        ' here.
        Me.RaiseExceptionIfNecessary()
        ' CType converts slot 0 to GetAttributesCSResponseType. A Nothing slot returns Nothing,
        ' and an object of another type throws InvalidCastException.
        Return CType(Me.results(0), GetAttributesCSResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetAttributesXSLCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Same layout as the other completed-event classes. Slot 0 is expected to hold a
    ''' GetAttributesXSLResponseType.
    ''' </summary>
    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetAttributesXSLResponseType
      Get
        ' The check runs before indexing, so an errored or cancelled call is reported through the
        ' exception rather than by reading a results array that may not hold a response.
        Me.RaiseExceptionIfNecessary()
        ' Nothing is cached. Each read of Result repeats both the error check and the cast.
        Return CType(Me.results(0), GetAttributesXSLResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetCategory2CSCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' userState lets one handler tell apart several concurrent GetCategory2CS calls, because it is
    ''' passed back unchanged through UserState.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetCategory2CSResponseType
      Get
        Me.RaiseExceptionIfNecessary()
        ' Reads slot 0 as GetCategory2CSResponseType once the error and cancel checks have passed.
        Return CType(Me.results(0), GetCategory2CSResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetCategoryListingsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' The exception and cancelled values go to the base class. Only results is kept here.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetCategoryListingsResponseType
      Get
        ' Handlers should read Cancelled and Error first, or catch the exception thrown here.
        Me.RaiseExceptionIfNecessary()
        ' Casts the first result to GetCategoryListingsResponseType. Extra array slots, if any,
        ' are ignored.
        Return CType(Me.results(0), GetCategoryListingsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetCrossPromotionsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Built by code in the same assembly when a GetCrossPromotions call completes.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetCrossPromotionsResponseType
      Get
        ' A cancelled GetCrossPromotions call makes this line throw InvalidOperationException.
        Me.RaiseExceptionIfNecessary()
        ' Returns the GetCrossPromotionsResponseType in slot 0.
        Return CType(Me.results(0), GetCrossPromotionsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetHighBiddersCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Receives the finished call's data in one step. The fields are not changed after
    ''' construction.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetHighBiddersResponseType
      Get
        ' Failure or cancellation surfaces here as an exception, not as a Nothing result.
        Me.RaiseExceptionIfNecessary()
        ' Slot 0 must hold a GetHighBiddersResponseType, or the cast throws.
        Return CType(Me.results(0), GetHighBiddersResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetItemRecommendationsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Friend constructor, matching the other event classes in this file.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetItemRecommendationsResponseType
      Get
        ' Checks the stored error before any access to results.
        Me.RaiseExceptionIfNecessary()
        ' Yields the GetItemRecommendationsResponseType from slot 0.
        Return CType(Me.results(0), GetItemRecommendationsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetPictureManagerDetailsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Only index 0 of this array is read.
    ''' </summary>
    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetPictureManagerDetailsResponseType
      Get
        ' Throws for an errored or cancelled GetPictureManagerDetails call.
        Me.RaiseExceptionIfNecessary()
        ' Casts slot 0 to GetPictureManagerDetailsResponseType.
        Return CType(Me.results(0), GetPictureManagerDetailsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetPictureManagerOptionsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' The stored state is fixed at construction, since no member here writes to it afterwards.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetPictureManagerOptionsResponseType
      Get
        ' Keeps a failed call's missing result from being read as a normal value.
        Me.RaiseExceptionIfNecessary()
        ' Casts slot 0 to GetPictureManagerOptionsResponseType.
        Return CType(Me.results(0), GetPictureManagerOptionsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetPopularKeywordsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' userState is handed to the base class and comes back unchanged as UserState.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetPopularKeywordsResponseType
      Get
        ' Raises the saved exception inside a TargetInvocationException if the call failed.
        Me.RaiseExceptionIfNecessary()
        ' Returns slot 0 as GetPopularKeywordsResponseType.
        Return CType(Me.results(0), GetPopularKeywordsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductFamilyMembersCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Only the results array is kept in this class. Everything else lives in the base.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductFamilyMembersResponseType
      Get
        ' Cancellation and failure are checked on every access to Result.
        Me.RaiseExceptionIfNecessary()
        ' The GetProductFamilyMembersResponseType is expected at index 0.
        Return CType(Me.results(0), GetProductFamilyMembersResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductFinderCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Same construction contract as its sibling classes.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductFinderResponseType
      Get
        ' Must run before the cast so that errors are reported first.
        Me.RaiseExceptionIfNecessary()
        ' Converts slot 0 to GetProductFinderResponseType.
        Return CType(Me.results(0), GetProductFinderResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductFinderXSLCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Stores results by reference. The array is not copied.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductFinderXSLResponseType
      Get
        ' A cancelled call throws here rather than returning Nothing.
        Me.RaiseExceptionIfNecessary()
        ' Returns slot 0 cast to GetProductFinderXSLResponseType.
        Return CType(Me.results(0), GetProductFinderXSLResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductSearchPageCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Built once, by same-assembly code, per completed GetProductSearchPage call.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductSearchPageResponseType
      Get
        ' Throws when Error is set or Cancelled is True.
        Me.RaiseExceptionIfNecessary()
        ' Slot 0 holds the GetProductSearchPageResponseType.
        Return CType(Me.results(0), GetProductSearchPageResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductSearchResultsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Receives the finished call's state. Nothing here changes it afterwards.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductSearchResultsResponseType
      Get
        ' Error and cancel checks come before reading the array.
        Me.RaiseExceptionIfNecessary()
        ' Casts index 0 to GetProductSearchResultsResponseType.
        Return CType(Me.results(0), GetProductSearchResultsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductSellingPagesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Uses the same Friend constructor pattern as the other completed-event classes.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductSellingPagesResponseType
      Get
        ' Throws for failed or cancelled GetProductSellingPages calls.
        Me.RaiseExceptionIfNecessary()
        ' Yields slot 0 as GetProductSellingPagesResponseType.
        Return CType(Me.results(0), GetProductSellingPagesResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetProductsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Base state first, then results. Neither is altered later.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetProductsResponseType
      Get
        ' Keeps Result from returning a value for a call that did not succeed.
        Me.RaiseExceptionIfNecessary()
        ' Casts slot 0 to GetProductsResponseType.
        Return CType(Me.results(0), GetProductsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetPromotionRulesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' userState flows back to handlers through UserState unchanged.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetPromotionRulesResponseType
      Get
        ' Each read rechecks Error and Cancelled, since nothing is cached.
        Me.RaiseExceptionIfNecessary()
        ' Returns the GetPromotionRulesResponseType at index 0.
        Return CType(Me.results(0), GetPromotionRulesResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetSearchResultsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Only same-assembly code can create these event arguments.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetSearchResultsResponseType
      Get
        ' A failed GetSearchResults call surfaces here as an exception.
        Me.RaiseExceptionIfNecessary()
        ' Converts slot 0 to GetSearchResultsResponseType.
        Return CType(Me.results(0), GetSearchResultsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetSellerPaymentsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' The results array is kept as passed, without copying.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetSellerPaymentsResponseType
      Get
        ' Cancellation raises InvalidOperationException before any indexing.
        Me.RaiseExceptionIfNecessary()
        ' Casts the first result to GetSellerPaymentsResponseType.
        Return CType(Me.results(0), GetSellerPaymentsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetWantItNowPostCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Same constructor contract as every other completed-event class here.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetWantItNowPostResponseType
      Get
        ' Failure is reported by throwing, not by a Nothing return.
        Me.RaiseExceptionIfNecessary()
        ' Index 0 holds the GetWantItNowPostResponseType.
        Return CType(Me.results(0), GetWantItNowPostResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class GetWantItNowSearchResultsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' State is captured once, when the call completes.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As GetWantItNowSearchResultsResponseType
      Get
        ' Checks Error and then Cancelled before the cast.
        Me.RaiseExceptionIfNecessary()
        ' Returns slot 0 as GetWantItNowSearchResultsResponseType.
        Return CType(Me.results(0), GetWantItNowSearchResultsResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class IssueRefundCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Base class receives the exception, cancel flag and user state. This class keeps only
    ''' results.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As IssueRefundResponseType
      Get
        ' A failed or cancelled IssueRefund call throws here, so callers never see a value from
        ' it.
        Me.RaiseExceptionIfNecessary()
        ' Casts slot 0 to IssueRefundResponseType.
        Return CType(Me.results(0), IssueRefundResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class RespondToWantItNowPostCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Built only inside the assembly, like its siblings.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As RespondToWantItNowPostResponseType
      Get
        ' Runs the shared error and cancel check first.
        Me.RaiseExceptionIfNecessary()
        ' Returns index 0 as RespondToWantItNowPostResponseType.
        Return CType(Me.results(0), RespondToWantItNowPostResponseType)
      End Get
    End Property
  End Class

  '''<remarks/>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code")> _
  Public Class SetPictureManagerDetailsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' Stores the finished call's results reference for Result to read later.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New(exception, cancelled, userState)
      Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As SetPictureManagerDetailsResponseType
      Get
        ' Throws when the SetPictureManagerDetails call errored or was cancelled.
        Me.RaiseExceptionIfNecessary()
        ' Casts slot 0 to SetPictureManagerDetailsResponseType. A slot holding Nothing returns
        ' Nothing.
        Return CType(Me.results(0), SetPictureManagerDetailsResponseType)
      End Get
    End Property
  End Class

End Namespace
