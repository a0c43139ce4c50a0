' Holds a search request for XML serialization: a product finder identifier with its presence
' flag, a list of search attributes and a catch-all for unmapped elements.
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
    Partial Public Class SearchRequestType

        ''' <summary>
        ''' Written only when ProductFinderIDSpecified is True. For example, ProductFinderID = 42
        ''' with the flag False sends no ProductFinderID element.
        ''' </summary>
        Private productFinderIDField As Integer

        ''' <summary>
        ''' The XmlSerializer sets this True when it reads the element; a request read without one
        ''' keeps ProductFinderID at 0.
        ''' </summary>
        Private productFinderIDFieldSpecified As Boolean

        ''' <summary>
        ''' Each SearchAttributesType entry is written as its own SearchAttributes element with no
        ''' wrapper, and a Nothing array writes none. The getter returns the stored array itself.
        ''' </summary>
        Private searchAttributesField() As SearchAttributesType

        ''' <summary>
        ''' Receives unmatched elements on reading and writes them back on output.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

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
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ProductFinderIDSpecified() As Boolean
            Get
                Return Me.productFinderIDFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.productFinderIDFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SearchAttributes")> _
        Public Property SearchAttributes() As SearchAttributesType()
            Get
                Return Me.searchAttributesField
            End Get
            Set(ByVal value() As SearchAttributesType)
                Me.searchAttributesField = value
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
