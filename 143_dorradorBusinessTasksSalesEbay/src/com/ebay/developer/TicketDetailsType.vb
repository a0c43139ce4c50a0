' Describes ticket details for XML serialization: the event type, an event date held as a
' DateType, the state or province, the city, a ticket quantity and a catch-all for unmapped
' elements. Value-typed members carry Specified flags that gate their output. Reference-typed
' members, including the DateType, are left out whenever they are Nothing.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System
Imports System.Xml.Serialization

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Partial Public Class TicketDetailsType

        ''' <summary>
        ''' An enumeration starts at its zero-valued member, so EventTypeSpecified must be checked
        ''' to know whether an event type was supplied.
        ''' </summary>
        Private eventTypeField As TicketEventTypeCodeType

        Private eventTypeFieldSpecified As Boolean

        ''' <summary>
        ''' DateType keeps year, month and day with their own flags. A non-Nothing EventDate with
        ''' none of those flags set still writes an EventDate element, but an empty one.
        ''' </summary>
        Private eventDateField As DateType

        ''' <summary>
        ''' StateOrProvince and CityName are plain strings with no flags. Nothing omits the element,
        ''' and no format is enforced.
        ''' </summary>
        Private stateOrProvinceField As String

        Private cityNameField As String

        ''' <summary>
        ''' There is no check that the quantity is positive. For example, TicketQuantity = 0 with
        ''' TicketQuantitySpecified True still writes a zero element.
        ''' </summary>
        Private ticketQuantityField As Integer

        Private ticketQuantityFieldSpecified As Boolean

        ''' <summary>
        ''' Holds elements that match no member, preserving them across a read and a later write.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property EventType() As TicketEventTypeCodeType
            Get
                Return Me.eventTypeField
            End Get
            Set(ByVal value As TicketEventTypeCodeType)
                Me.eventTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property EventTypeSpecified() As Boolean
            Get
                Return Me.eventTypeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.eventTypeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property EventDate() As DateType
            Get
                Return Me.eventDateField
            End Get
            Set(ByVal value As DateType)
                Me.eventDateField = value
            End Set
        End Property

        '''<remarks/>
        Public Property StateOrProvince() As String
            Get
                Return Me.stateOrProvinceField
            End Get
            Set(ByVal value As String)
                Me.stateOrProvinceField = value
            End Set
        End Property

        '''<remarks/>
        Public Property CityName() As String
            Get
                Return Me.cityNameField
            End Get
            Set(ByVal value As String)
                Me.cityNameField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TicketQuantity() As Integer
            Get
                Return Me.ticketQuantityField
            End Get
            Set(ByVal value As Integer)
                Me.ticketQuantityField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property TicketQuantitySpecified() As Boolean
            Get
                Return Me.ticketQuantityFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.ticketQuantityFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set(ByVal value() As System.Xml.XmlElement)
                Me.anyField = value
            End Set
        End Property
    End Class

End Namespace
