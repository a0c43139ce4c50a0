' Describes one display format of a picture for XML serialization: its display type, address,
' size, height, width and a catch-all for unmapped elements. It is used both as a DisplayFormat
' entry in PictureManagerPictureType and as a PictureType entry in
' GetPictureManagerOptionsResponseType. Each value-typed member carries a Specified flag that
' gates its output and is set when the element is read. The URL string is written whenever it is
' not Nothing.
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
    Partial Public Class PictureManagerPictureDisplayType

        ''' <summary>
        ''' An enumeration defaults to its zero-valued member, so DisplayTypeSpecified is the only
        ''' way to know whether the type was actually supplied.
        ''' </summary>
        Private displayTypeField As PictureManagerPictureDisplayTypeCodeType

        Private displayTypeFieldSpecified As Boolean

        ''' <summary>
        ''' The XmlElement attribute on URL marks the string as the anyURI schema type. The class
        ''' stores the text unchanged and does no checking of its form.
        ''' </summary>
        Private uRLField As String

        ''' <summary>
        ''' Size, Height and Width are independent integers. Nothing here derives one from another
        ''' or rejects negative values.
        ''' </summary>
        Private sizeField As Integer

        Private sizeFieldSpecified As Boolean

        ''' <summary>
        ''' Height and Width each need their own flag. For example, Height = 600 and Width = 800
        ''' with only HeightSpecified True writes a Height element and no Width element. A reader of
        ''' that XML gets Width 0 with WidthSpecified False.
        ''' </summary>
        Private heightField As Integer

        Private heightFieldSpecified As Boolean

        Private widthField As Integer

        Private widthFieldSpecified As Boolean

        ''' <summary>
        ''' Keeps elements that match no member so that they are written back out unchanged.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property DisplayType() As PictureManagerPictureDisplayTypeCodeType
            Get
                Return Me.displayTypeField
            End Get
            Set(ByVal value As PictureManagerPictureDisplayTypeCodeType)
                Me.displayTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DisplayTypeSpecified() As Boolean
            Get
                Return Me.displayTypeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.displayTypeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")> _
        Public Property URL() As String
            Get
                Return Me.uRLField
            End Get
            Set(ByVal value As String)
                Me.uRLField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Size() As Integer
            Get
                Return Me.sizeField
            End Get
            Set(ByVal value As Integer)
                Me.sizeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property SizeSpecified() As Boolean
            Get
                Return Me.sizeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.sizeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Height() As Integer
            Get
                Return Me.heightField
            End Get
            Set(ByVal value As Integer)
                Me.heightField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property HeightSpecified() As Boolean
            Get
                Return Me.heightFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.heightFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Width() As Integer
            Get
                Return Me.widthField
            End Get
            Set(ByVal value As Integer)
                Me.widthField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property WidthSpecified() As Boolean
            Get
                Return Me.widthFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.widthFieldSpecified = value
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
