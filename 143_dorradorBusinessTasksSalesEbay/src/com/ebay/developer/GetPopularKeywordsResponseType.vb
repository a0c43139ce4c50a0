' Extends AbstractResponseType with pagination data, a list of categories and a more-results flag
' for XML serialization. The categories sit in a CategoryArray wrapper with one Category element
' per entry. HasMore, unlike the other members, needs its Specified flag to be written.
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
    Partial Public Class GetPopularKeywordsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Separate from HasMore; nothing in this class keeps the two consistent with each other.
        ''' </summary>
        Private paginationResultField As PaginationResultType

        Private categoryArrayField() As CategoryType

        ''' <summary>
        ''' A False here is ambiguous on its own, because it is also the value when the element
        ''' never arrived. HasMoreSpecified tells the two cases apart.
        ''' </summary>
        Private hasMoreField As Boolean

        ''' <summary>
        ''' Set by the XmlSerializer when HasMore is read, and checked by it before HasMore is
        ''' written. XmlIgnore keeps the flag itself out of the XML.
        ''' </summary>
        Private hasMoreFieldSpecified As Boolean

        '''<remarks/>
        Public Property PaginationResult() As PaginationResultType
            Get
                Return Me.paginationResultField
            End Get
            Set(ByVal value As PaginationResultType)
                Me.paginationResultField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Category", IsNullable:=false)> _
        Public Property CategoryArray() As CategoryType()
            Get
                Return Me.categoryArrayField
            End Get
            Set(ByVal value() As CategoryType)
                Me.categoryArrayField = value
            End Set
        End Property

        '''<remarks/>
        Public Property HasMore() As Boolean
            Get
                Return Me.hasMoreField
            End Get
            Set(ByVal value As Boolean)
                Me.hasMoreField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property HasMoreSpecified() As Boolean
            Get
                Return Me.hasMoreFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.hasMoreFieldSpecified = value
            End Set
        End Property
    End Class

End Namespace
