' Holds a minimum and a maximum bid count as an XML-serializable object, with a Boolean presence
' flag for each count and a catch-all for unknown child elements. The XmlSerializer pairs each
' value property with the property of the same name plus Specified. It writes a count only when
' that flag is True, and sets the flag itself when it reads the element. Callers must therefore
' set both the count and its flag for the count to appear in the output.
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
    Partial Public Class BidRangeType

        Private minimumBidCountField As Integer

        ''' <summary>
        ''' Starts False, so MinimumBidCount is left out of the XML until this is set. For example,
        ''' MinimumBidCount = 0 with this flag True writes a zero element, while the flag False
        ''' writes nothing.
        ''' </summary>
        Private minimumBidCountFieldSpecified As Boolean

        Private maximumBidCountField As Integer

        Private maximumBidCountFieldSpecified As Boolean

        ''' <summary>
        ''' Receives any child elements that match no other member while reading, and writes them
        ''' back out while serializing. It stays Nothing when there were none.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property MinimumBidCount() As Integer
            Get
                Return Me.minimumBidCountField
            End Get
            Set(ByVal value As Integer)
                Me.minimumBidCountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MinimumBidCountSpecified() As Boolean
            Get
                Return Me.minimumBidCountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.minimumBidCountFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MaximumBidCount() As Integer
            Get
                Return Me.maximumBidCountField
            End Get
            Set(ByVal value As Integer)
                Me.maximumBidCountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaximumBidCountSpecified() As Boolean
            Get
                Return Me.maximumBidCountFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maximumBidCountFieldSpecified = value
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
