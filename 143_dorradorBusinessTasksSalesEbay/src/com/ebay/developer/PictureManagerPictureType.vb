' Describes one stored picture for XML serialization: its address, name, date, a list of display
' formats and a catch-all for unmapped elements. Each DisplayFormat entry is a
' PictureManagerPictureDisplayType, written as a repeated sibling element without a wrapper.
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
    Partial Public Class PictureManagerPictureType

        ''' <summary>
        ''' Serialized with the anyURI schema type because of the attribute on PictureURL; the text
        ''' is stored as given.
        ''' </summary>
        Private pictureURLField As String

        Private nameField As String

        ''' <summary>
        ''' Date is bracketed in the property name because it is a Visual Basic keyword. The field
        ''' defaults to Date.MinValue, which is why DateSpecified is needed to tell a real date from
        ''' an absent one.
        ''' </summary>
        Private dateField As Date

        ''' <summary>
        ''' Written only when True, and set by the XmlSerializer when a Date element is read.
        ''' </summary>
        Private dateFieldSpecified As Boolean

        ''' <summary>
        ''' The same type serves the PictureType list of the options response; here each entry
        ''' becomes a DisplayFormat element.
        ''' </summary>
        Private displayFormatField() As PictureManagerPictureDisplayType

        ''' <summary>
        ''' Collects unmatched elements on reading and emits them again on writing.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")> _
        Public Property PictureURL() As String
            Get
                Return Me.pictureURLField
            End Get
            Set(ByVal value As String)
                Me.pictureURLField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        '''<remarks/>
        Public Property [Date]() As Date
            Get
                Return Me.dateField
            End Get
            Set(ByVal value As Date)
                Me.dateField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DateSpecified() As Boolean
            Get
                Return Me.dateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.dateFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("DisplayFormat")> _
        Public Property DisplayFormat() As PictureManagerPictureDisplayType()
            Get
                Return Me.displayFormatField
            End Get
            Set(ByVal value() As PictureManagerPictureDisplayType)
                Me.displayFormatField = value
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
