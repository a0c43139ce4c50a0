' Holds the application's settings, including the endpoint address of the remote SOAP service, and
' defines serializable message types that XmlSerializer maps to and from elements in the
' eBLBaseComponents XML namespace. Callers reach settings through the My.Settings module property,
' which returns one synchronized MySettings instance. In Windows Forms builds, the first access
' also attaches a single Shutdown handler that saves settings on exit. The message types hold no
' logic: each property reads or writes one backing field, and some types nest others, such as
' ExternalProductIDType inside SellerPaymentType or ReviewType inside ReviewDetailsType.
' Value-type members travel with a paired Specified flag that decides whether XmlSerializer writes
' them. Option Strict Off allows implicit narrowing and late-bound conversions everywhere below.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace My

    Partial Friend Class MyApplication
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Created once, when the class is first used. Synchronized wraps the instance so that
        ''' reads and writes of settings values from several threads go through a lock. Every caller
        ''' of Default receives this same wrapper, so a change made anywhere is visible everywhere
        ''' and is saved together.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Records whether AutoSaveSettings is already attached to Shutdown. It starts False and is
    ''' only set to True inside the lock in Default.
    ''' </summary>
    Private Shared addedHandler As Boolean

    ''' <summary>
    ''' Used only to serialize the first attachment of the Shutdown handler in Default. No other
    ''' code locks on it.
    ''' </summary>
    Private Shared addedHandlerLockObject As New Object

    ''' <summary>
    ''' Runs when the application shuts down. It writes settings to storage only when
    ''' SaveMySettingsOnExit is True, so turning that option off discards changes made during the
    ''' run unless Save is called explicitly elsewhere.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            ' Goes through My.Settings, which resolves to the same shared instance, so every
            ' change made through Default is included in the save.
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        ''' <summary>
        ''' Returns the shared instance. In Windows Forms builds the auto-save hook exists only
        ''' after some code has read Default at least once; if Default is never read, nothing is
        ''' attached to Shutdown.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               ' Double-checked test. The outer check lets every call after the first skip the
               ' lock. The inner check stops a thread that was waiting on the lock from attaching
               ' the handler a second time, which would run AutoSaveSettings twice at shutdown.
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            ' Set only after AddHandler has run, so the flag turns True only once
                            ' the handler is actually attached.
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                ' In builds other than Windows Forms, the conditional block is absent and this is
                ' the only statement, so no shutdown save happens automatically.
                Return defaultInstance
            End Get
        End Property
        
        ''' <summary>
        ''' The WebServiceUrl marker identifies this setting as a service endpoint address. Because
        ''' it is application scoped, the property has no setter and is read from configuration,
        ''' falling back to the DefaultSettingValue when the configuration supplies none.
        ''' </summary>
        <Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://api.ebay.com/wsapi"),  _
         Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property wfSalesEbay_com_ebay_developer_eBayAPIInterfaceService() As String
            Get
                ' The indexer looks up the value by this exact key string. Renaming the property
                ' without also changing the key would break the lookup. The Object result is
                ' narrowed to String with CType.
                Return CType(Me("wfSalesEbay_com_ebay_developer_eBayAPIInterfaceService"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the MySettingsProperty module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                ' Delegates to Default, so the first My.Settings access also sets up the Shutdown
                ' hook described there.
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class WantItNowPostType
        Inherits Object

        ''' <summary>
        ''' A want-it-now post read from or sent to the service. Reference-typed members such as
        ''' these strings need no presence flag: when a string is Nothing, XmlSerializer simply
        ''' leaves its element out.
        ''' </summary>
        Private categoryIDField As String

        Private descriptionField As String

        Private postIDField As String

        ''' <summary>
        ''' SiteCodeType is an enum, so this field always holds some value even when no Site was
        ''' received; siteFieldSpecified decides whether that value counts.
        ''' </summary>
        Private siteField As SiteCodeType

        ''' <summary>
        ''' XmlSerializer treats a public Boolean named SiteSpecified as the presence flag for Site.
        ''' When the flag is False, the Site element is omitted on output. On input, the serializer
        ''' sets it True whenever a Site element is read.
        ''' </summary>
        Private siteFieldSpecified As Boolean

        ''' <summary>
        ''' Holds Date.MinValue until assigned. For that reason the companion flag, not the date
        ''' itself, tells whether a start time exists.
        ''' </summary>
        Private startTimeField As Date

        Private startTimeFieldSpecified As Boolean

        ''' <summary>
        ''' An Integer cannot be Nothing, so a count of 0 and a missing count look the same here.
        ''' Only ResponseCountSpecified tells them apart.
        ''' </summary>
        Private responseCountField As Integer

        Private responseCountFieldSpecified As Boolean

        Private titleField As String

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
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set(ByVal value As String)
                Me.descriptionField = value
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

        '''<remarks/>
        Public Property Site() As SiteCodeType
            Get
                Return Me.siteField
            End Get
            Set(ByVal value As SiteCodeType)
                Me.siteField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SiteSpecified() As Boolean
            Get
                ' XmlIgnore keeps the flag itself out of the XML. The serializer still consults it
                ' through the naming convention that pairs it with Site.
                Return Me.siteFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.siteFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property StartTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set(ByVal value As Date)
                ' Assigning StartTime alone does not send it. For example, setting StartTime while
                ' StartTimeSpecified stays False produces XML with no StartTime element, so
                ' callers must set both.
                Me.startTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property StartTimeSpecified() As Boolean
            Get
                Return Me.startTimeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.startTimeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property ResponseCount() As Integer
            Get
                Return Me.responseCountField
            End Get
            Set(ByVal value As Integer)
                ' No range check is made: any Integer, including a negative one, is stored and
                ' serialized as given.
                Me.responseCountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ResponseCountSpecified() As Boolean
            Get
                Return Me.responseCountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Must be set True by the caller before serialization for ResponseCount to appear,
                ' even when the count is nonzero.
                Me.responseCountFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set(ByVal value As String)
                Me.titleField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class InsuranceDetailsType
        Inherits Object

        ''' <summary>
        ''' An AmountType is an object, so leaving InsuranceFee as Nothing omits it. InsuranceOption
        ''' is an enum and depends on InsuranceOptionSpecified instead.
        ''' </summary>
        Private insuranceFeeField As AmountType

        Private insuranceOptionField As InsuranceOptionCodeType

        Private insuranceOptionFieldSpecified As Boolean

        ''' <summary>
        ''' Backing store for Any. It holds raw XmlElement nodes rather than typed values.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property InsuranceFee() As AmountType
            Get
                Return Me.insuranceFeeField
            End Get
            Set(ByVal value As AmountType)
                Me.insuranceFeeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property InsuranceOption() As InsuranceOptionCodeType
            Get
                Return Me.insuranceOptionField
            End Get
            Set(ByVal value As InsuranceOptionCodeType)
                Me.insuranceOptionField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property InsuranceOptionSpecified() As Boolean
            Get
                Return Me.insuranceOptionFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.insuranceOptionFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                ' XmlAnyElement routes every child element that matches no other member into this
                ' array when reading, and writes those elements back when serializing. As a
                ' result, elements this class does not model survive a read-modify-write round
                ' trip. The array stays Nothing when no such element appears.
                Return Me.anyField
            End Get
            Set(ByVal value As System.Xml.XmlElement())
                Me.anyField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class ExternalProductIDType
        Inherits Object

        ''' <summary>
        ''' Value carries no XmlText attribute, so it is serialized as a child element named Value,
        ''' not as the text content of the parent element.
        ''' </summary>
        Private valueField As String

        ''' <summary>
        ''' A Boolean with its own Specified flag. False with the flag set is written as false,
        ''' while False without the flag is not written at all.
        ''' </summary>
        Private returnSearchResultOnDuplicatesField As Boolean

        Private returnSearchResultOnDuplicatesFieldSpecified As Boolean

        Private typeField As ExternalProductCodeType

        Private typeFieldSpecified As Boolean

        ''' <summary>
        ''' A plain string array that the XmlElement attribute on AlternateValue flattens into
        ''' repeated elements.
        ''' </summary>
        Private alternateValueField() As String

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String)
                Me.valueField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ReturnSearchResultOnDuplicates() As Boolean
            Get
                Return Me.returnSearchResultOnDuplicatesField
            End Get
            Set(ByVal value As Boolean)
                Me.returnSearchResultOnDuplicatesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReturnSearchResultOnDuplicatesSpecified() As Boolean
            Get
                Return Me.returnSearchResultOnDuplicatesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.returnSearchResultOnDuplicatesFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Type() As ExternalProductCodeType
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As ExternalProductCodeType)
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TypeSpecified() As Boolean
            Get
                Return Me.typeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.typeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("AlternateValue")>  _
        Public Property AlternateValue() As String()
            Get
                ' XmlElement with a name on an array flattens it: each entry becomes a separate
                ' AlternateValue element directly under the parent, with no wrapper element. For
                ' example, a two-entry array writes two AlternateValue elements, and reading them
                ' back yields a two-entry array in the same order.
                Return Me.alternateValueField
            End Get
            Set(ByVal value As String())
                Me.alternateValueField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                ' Catch-all for unmodelled child elements, with the same round-trip behaviour as
                ' InsuranceDetailsType.Any.
                Return Me.anyField
            End Get
            Set(ByVal value As System.Xml.XmlElement())
                Me.anyField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class VerifiedUserRequirementsType
        Inherits Object

        ''' <summary>
        ''' Two independent requirements, each made optional through its own Specified flag. Nothing
        ''' in the class links one to the other.
        ''' </summary>
        Private verifiedUserField As Boolean

        Private verifiedUserFieldSpecified As Boolean

        Private minimumFeedbackScoreField As Integer

        Private minimumFeedbackScoreFieldSpecified As Boolean

        '''<remarks/>
        Public Property VerifiedUser() As Boolean
            Get
                Return Me.verifiedUserField
            End Get
            Set(ByVal value As Boolean)
                Me.verifiedUserField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property VerifiedUserSpecified() As Boolean
            Get
                Return Me.verifiedUserFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.verifiedUserFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MinimumFeedbackScore() As Integer
            Get
                Return Me.minimumFeedbackScoreField
            End Get
            Set(ByVal value As Integer)
                ' Stored exactly as given; this class enforces no minimum or maximum on the score.
                Me.minimumFeedbackScoreField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MinimumFeedbackScoreSpecified() As Boolean
            Get
                Return Me.minimumFeedbackScoreFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.minimumFeedbackScoreFieldSpecified = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class MaximumBuyerPolicyViolationsType
        Inherits Object

        ''' <summary>
        ''' Count and Period are separately optional. The class does not require one when the other
        ''' is present, so a Count can be sent with no Period at all.
        ''' </summary>
        Private countField As Integer

        Private countFieldSpecified As Boolean

        Private periodField As PeriodCodeType

        Private periodFieldSpecified As Boolean

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property Count() As Integer
            Get
                Return Me.countField
            End Get
            Set(ByVal value As Integer)
                Me.countField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CountSpecified() As Boolean
            Get
                Return Me.countFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.countFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Period() As PeriodCodeType
            Get
                ' Only meaningful on output when PeriodSpecified is True, because the enum always
                ' holds its default member otherwise.
                Return Me.periodField
            End Get
            Set(ByVal value As PeriodCodeType)
                Me.periodField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PeriodSpecified() As Boolean
            Get
                Return Me.periodFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.periodFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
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
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class SellerPaymentType
        Inherits Object

        ''' <summary>
        ''' Identifiers are held as strings and stored unchanged; no format check is applied to any
        ''' of them.
        ''' </summary>
        Private itemIDField As String

        Private transactionIDField As String

        Private orderIDField As String

        Private sellerInventoryIDField As String

        Private privateNotesField As String

        ''' <summary>
        ''' The nested ExternalProductIDType is serialized inline as a child element, bringing along
        ''' its own optional members and catch-all Any.
        ''' </summary>
        Private externalProductIDField As ExternalProductIDType

        Private titleField As String

        Private paymentTypeField As PaymentTypeCodeType

        Private paymentTypeFieldSpecified As Boolean

        ''' <summary>
        ''' The four AmountType members are independent objects. Nothing here derives one from
        ''' another or checks that they agree; for example, AmountPaid is not computed from
        ''' TransactionPrice and ShippingReimbursement.
        ''' </summary>
        Private transactionPriceField As AmountType

        Private shippingReimbursementField As AmountType

        Private commissionField As AmountType

        Private amountPaidField As AmountType

        ''' <summary>
        ''' Paired with paidTimeFieldSpecified like the other Date fields, since an unset date reads
        ''' as Date.MinValue.
        ''' </summary>
        Private paidTimeField As Date

        Private paidTimeFieldSpecified As Boolean

        Private anyField() As System.Xml.XmlElement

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
        Public Property OrderID() As String
            Get
                Return Me.orderIDField
            End Get
            Set(ByVal value As String)
                Me.orderIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property SellerInventoryID() As String
            Get
                Return Me.sellerInventoryIDField
            End Get
            Set(ByVal value As String)
                Me.sellerInventoryIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property PrivateNotes() As String
            Get
                Return Me.privateNotesField
            End Get
            Set(ByVal value As String)
                Me.privateNotesField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ExternalProductID() As ExternalProductIDType
            Get
                ' Returns the same object that was assigned, so changes a caller makes to the
                ' returned instance alter this payment record too.
                Return Me.externalProductIDField
            End Get
            Set(ByVal value As ExternalProductIDType)
                Me.externalProductIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set(ByVal value As String)
                Me.titleField = value
            End Set
        End Property

        '''<remarks/>
        Public Property PaymentType() As PaymentTypeCodeType
            Get
                Return Me.paymentTypeField
            End Get
            Set(ByVal value As PaymentTypeCodeType)
                Me.paymentTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaymentTypeSpecified() As Boolean
            Get
                ' Must be True for PaymentType to be written, because the enum field always holds
                ' some member.
                Return Me.paymentTypeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.paymentTypeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property TransactionPrice() As AmountType
            Get
                Return Me.transactionPriceField
            End Get
            Set(ByVal value As AmountType)
                Me.transactionPriceField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ShippingReimbursement() As AmountType
            Get
                Return Me.shippingReimbursementField
            End Get
            Set(ByVal value As AmountType)
                Me.shippingReimbursementField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Commission() As AmountType
            Get
                Return Me.commissionField
            End Get
            Set(ByVal value As AmountType)
                Me.commissionField = value
            End Set
        End Property

        '''<remarks/>
        Public Property AmountPaid() As AmountType
            Get
                Return Me.amountPaidField
            End Get
            Set(ByVal value As AmountType)
                Me.amountPaidField = value
            End Set
        End Property

        '''<remarks/>
        Public Property PaidTime() As Date
            Get
                Return Me.paidTimeField
            End Get
            Set(ByVal value As Date)
                Me.paidTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaidTimeSpecified() As Boolean
            Get
                Return Me.paidTimeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.paidTimeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                ' Catch-all for unmodelled child elements, kept for round trips as in the other
                ' types.
                Return Me.anyField
            End Get
            Set(ByVal value As System.Xml.XmlElement())
                Me.anyField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class SpellingSuggestionType
        Inherits Object

        ''' <summary>
        ''' MatchingItemCount is optional through its flag, while Text is a flattened list of
        ''' repeated Text elements.
        ''' </summary>
        Private matchingItemCountField As Integer

        Private matchingItemCountFieldSpecified As Boolean

        Private textField() As String

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property MatchingItemCount() As Integer
            Get
                Return Me.matchingItemCountField
            End Get
            Set(ByVal value As Integer)
                Me.matchingItemCountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MatchingItemCountSpecified() As Boolean
            Get
                Return Me.matchingItemCountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.matchingItemCountFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Text")>  _
        Public Property Text() As String()
            Get
                ' Returns the stored array itself rather than a copy, so edits to its entries
                ' change this object.
                Return Me.textField
            End Get
            Set(ByVal value As String())
                Me.textField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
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
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class ExpansionArrayType
        Inherits Object

        ''' <summary>
        ''' Unlike most sibling types, this class has no Any member, so unknown child elements are
        ''' not kept when it is read.
        ''' </summary>
        Private expansionItemField() As SearchResultItemType

        ''' <summary>
        ''' A separate value that the class neither sets nor checks against the number of
        ''' ExpansionItem entries.
        ''' </summary>
        Private totalAvailableField As Integer

        Private totalAvailableFieldSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ExpansionItem")>  _
        Public Property ExpansionItem() As SearchResultItemType()
            Get
                ' Flattened: each SearchResultItemType becomes its own ExpansionItem element under
                ' the parent, with no wrapper element.
                Return Me.expansionItemField
            End Get
            Set(ByVal value() As SearchResultItemType)
                Me.expansionItemField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TotalAvailable() As Integer
            Get
                Return Me.totalAvailableField
            End Get
            Set(ByVal value As Integer)
                Me.totalAvailableField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalAvailableSpecified() As Boolean
            Get
                Return Me.totalAvailableFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.totalAvailableFieldSpecified = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class SearchResultItemType
        Inherits Object

        ''' <summary>
        ''' Combines a full ItemType with its item specifics and result markers. Each of these is a
        ''' reference or an array, so Nothing omits it.
        ''' </summary>
        Private itemField As ItemType

        Private itemSpecificField() As NameValueListType

        Private searchResultValuesField() As SearchResultValuesCodeType

        Private anyField() As System.Xml.XmlElement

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
        <System.Xml.Serialization.XmlArrayItemAttribute("NameValueList", IsNullable:=false)>  _
        Public Property ItemSpecific() As NameValueListType()
            Get
                ' XmlArrayItem without XmlElement keeps a wrapper: the array is written as one
                ' ItemSpecific element containing one NameValueList element per entry.
                ' IsNullable:=false means entries that are Nothing are skipped rather than written
                ' as nil elements.
                Return Me.itemSpecificField
            End Get
            Set(ByVal value() As NameValueListType)
                Me.itemSpecificField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SearchResultValues")>  _
        Public Property SearchResultValues() As SearchResultValuesCodeType()
            Get
                ' An enum array flattened into repeated SearchResultValues elements, one for each
                ' entry, in array order.
                Return Me.searchResultValuesField
            End Get
            Set(ByVal value() As SearchResultValuesCodeType)
                Me.searchResultValuesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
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
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class PromotionRuleType
        Inherits Object

        ''' <summary>
        ''' Store category IDs are Long values with Specified flags, whereas the eBay category IDs
        ''' below are strings and need none. A missing store ID therefore reads as 0 with its flag
        ''' False.
        ''' </summary>
        Private promotedStoreCategoryIDField As Long

        Private promotedStoreCategoryIDFieldSpecified As Boolean

        Private promotedeBayCategoryIDField As String

        Private promotedKeywordsField As String

        Private referringItemIDField As String

        ''' <summary>
        ''' Same Long-plus-flag pattern as promotedStoreCategoryIDField, applied to the referring
        ''' side of the rule.
        ''' </summary>
        Private referringStoreCategoryIDField As Long

        Private referringStoreCategoryIDFieldSpecified As Boolean

        Private referringeBayCategoryIDField As String

        Private referringKeywordsField As String

        ''' <summary>
        ''' Scheme and method are enums, each gated by its own Specified flag, so either can be sent
        ''' without the other.
        ''' </summary>
        Private promotionSchemeField As PromotionSchemeCodeType

        Private promotionSchemeFieldSpecified As Boolean

        Private promotionMethodField As PromotionMethodCodeType

        Private promotionMethodFieldSpecified As Boolean

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property PromotedStoreCategoryID() As Long
            Get
                Return Me.promotedStoreCategoryIDField
            End Get
            Set(ByVal value As Long)
                Me.promotedStoreCategoryIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PromotedStoreCategoryIDSpecified() As Boolean
            Get
                Return Me.promotedStoreCategoryIDFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.promotedStoreCategoryIDFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property PromotedeBayCategoryID() As String
            Get
                Return Me.promotedeBayCategoryIDField
            End Get
            Set(ByVal value As String)
                Me.promotedeBayCategoryIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property PromotedKeywords() As String
            Get
                Return Me.promotedKeywordsField
            End Get
            Set(ByVal value As String)
                Me.promotedKeywordsField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ReferringItemID() As String
            Get
                Return Me.referringItemIDField
            End Get
            Set(ByVal value As String)
                Me.referringItemIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ReferringStoreCategoryID() As Long
            Get
                Return Me.referringStoreCategoryIDField
            End Get
            Set(ByVal value As Long)
                Me.referringStoreCategoryIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferringStoreCategoryIDSpecified() As Boolean
            Get
                Return Me.referringStoreCategoryIDFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referringStoreCategoryIDFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property ReferringeBayCategoryID() As String
            Get
                Return Me.referringeBayCategoryIDField
            End Get
            Set(ByVal value As String)
                Me.referringeBayCategoryIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ReferringKeywords() As String
            Get
                Return Me.referringKeywordsField
            End Get
            Set(ByVal value As String)
                Me.referringKeywordsField = value
            End Set
        End Property

        '''<remarks/>
        Public Property PromotionScheme() As PromotionSchemeCodeType
            Get
                ' Returns the enum value even when PromotionSchemeSpecified is False; callers
                ' should check the flag first.
                Return Me.promotionSchemeField
            End Get
            Set(ByVal value As PromotionSchemeCodeType)
                Me.promotionSchemeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PromotionSchemeSpecified() As Boolean
            Get
                Return Me.promotionSchemeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.promotionSchemeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property PromotionMethod() As PromotionMethodCodeType
            Get
                Return Me.promotionMethodField
            End Get
            Set(ByVal value As PromotionMethodCodeType)
                Me.promotionMethodField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PromotionMethodSpecified() As Boolean
            Get
                Return Me.promotionMethodFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.promotionMethodFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                ' Catch-all for unmodelled child elements, written back unchanged on
                ' serialization.
                Return Me.anyField
            End Get
            Set(ByVal value As System.Xml.XmlElement())
                Me.anyField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class ReviewType
        Inherits Object

        Private uRLField As String

        Private titleField As String

        ''' <summary>
        ''' No range is enforced on Rating here; whether it is written depends on
        ''' ratingFieldSpecified.
        ''' </summary>
        Private ratingField As Integer

        Private ratingFieldSpecified As Boolean

        Private textField As String

        Private userIDField As String

        ''' <summary>
        ''' Like the other Date fields, reads as Date.MinValue until assigned, and its flag tells
        ''' whether a creation time is present.
        ''' </summary>
        Private creationTimeField As Date

        Private creationTimeFieldSpecified As Boolean

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
        Public Property URL() As String
            Get
                ' The anyURI data type only changes the XML schema type used for this element. The
                ' value stays a plain string and is not parsed into a Uri, so malformed text
                ' passes through.
                Return Me.uRLField
            End Get
            Set(ByVal value As String)
                Me.uRLField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set(ByVal value As String)
                Me.titleField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Rating() As Integer
            Get
                Return Me.ratingField
            End Get
            Set(ByVal value As Integer)
                Me.ratingField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property RatingSpecified() As Boolean
            Get
                Return Me.ratingFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.ratingFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Text() As String
            Get
                Return Me.textField
            End Get
            Set(ByVal value As String)
                Me.textField = value
            End Set
        End Property

        '''<remarks/>
        Public Property UserID() As String
            Get
                Return Me.userIDField
            End Get
            Set(ByVal value As String)
                Me.userIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property CreationTime() As Date
            Get
                Return Me.creationTimeField
            End Get
            Set(ByVal value As Date)
                Me.creationTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CreationTimeSpecified() As Boolean
            Get
                Return Me.creationTimeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.creationTimeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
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
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents"),  _
     System.SerializableAttribute()>  _
    Public Class ReviewDetailsType
        Inherits Object

        ''' <summary>
        ''' AverageRating is a Single stored as received. The class does not compute it from the
        ''' Review entries or check it against them.
        ''' </summary>
        Private averageRatingField As Single

        Private averageRatingFieldSpecified As Boolean

        Private reviewField() As ReviewType

        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property AverageRating() As Single
            Get
                Return Me.averageRatingField
            End Get
            Set(ByVal value As Single)
                Me.averageRatingField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AverageRatingSpecified() As Boolean
            Get
                Return Me.averageRatingFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.averageRatingFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Review")>  _
        Public Property Review() As ReviewType()
            Get
                ' Flattened: each ReviewType becomes its own Review element directly under the
                ' parent, and reading them back rebuilds the array in document order.
                Return Me.reviewField
            End Get
            Set(ByVal value() As ReviewType)
                Me.reviewField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set(ByVal value As System.Xml.XmlElement())
                ' Catch-all for unmodelled child elements. It stays Nothing when every child
                ' element maps to AverageRating or Review.
                Me.anyField = value
            End Set
        End Property
    End Class
End Namespace
