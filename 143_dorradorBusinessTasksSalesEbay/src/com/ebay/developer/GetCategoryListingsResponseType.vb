' Extends AbstractResponseType with one page of category listing results: the items, the category
' and its subcategories, paging numbers, buying-guide details, related keywords and a
' duplicate-items flag. Arrays with XmlArrayItem attributes are written inside a wrapper element
' named after the property, one child per entry. Integer and Boolean members that have a Specified
' flag appear in the XML only when that flag is True, and the reader sets the flag when the
' element arrives. HasMoreItems has no such flag, so it is always written and reads as False when
' absent.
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
    Partial Public Class GetCategoryListingsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Wrapped as ItemArray with one Item element per entry. Nothing omits the wrapper
        ''' entirely, while an empty array still writes an empty wrapper element.
        ''' </summary>
        Private itemArrayField() As ItemType

        Private categoryField As CategoryType

        Private subCategoriesField() As CategoryType

        ''' <summary>
        ''' ItemsPerPage and PageNumber are independent fields. Nothing here derives one from the
        ''' other or from PaginationResult, so a caller that changes paging must update, and flag,
        ''' each value it needs written.
        ''' </summary>
        Private itemsPerPageField As Integer

        Private itemsPerPageFieldSpecified As Boolean

        Private pageNumberField As Integer

        Private pageNumberFieldSpecified As Boolean

        ''' <summary>
        ''' Unlike the other value-typed members, this one has no Specified companion. The
        ''' XmlSerializer always emits it, writing False for a fresh object, and a response lacking
        ''' the element leaves it False.
        ''' </summary>
        Private hasMoreItemsField As Boolean

        ''' <summary>
        ''' Reference-typed, so its presence is signalled by Nothing rather than by a flag; the
        ''' XmlSerializer skips it when it is Nothing.
        ''' </summary>
        Private paginationResultField As PaginationResultType

        Private buyingGuideDetailsField As BuyingGuideDetailsType

        ''' <summary>
        ''' Strings wrapped as RelatedSearchKeywordArray, with one Keyword element each.
        ''' </summary>
        Private relatedSearchKeywordArrayField() As String

        Private duplicateItemsField As Boolean

        ''' <summary>
        ''' Must be set True alongside DuplicateItems for that Boolean to be written. For example,
        ''' DuplicateItems = True with this flag False sends no element, so the True is lost.
        ''' </summary>
        Private duplicateItemsFieldSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Item", IsNullable:=false)> _
        Public Property ItemArray() As ItemType()
            Get
                Return Me.itemArrayField
            End Get
            Set(ByVal value() As ItemType)
                Me.itemArrayField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Category() As CategoryType
            Get
                Return Me.categoryField
            End Get
            Set(ByVal value As CategoryType)
                Me.categoryField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Category", IsNullable:=false)> _
        Public Property SubCategories() As CategoryType()
            Get
                Return Me.subCategoriesField
            End Get
            Set(ByVal value() As CategoryType)
                Me.subCategoriesField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ItemsPerPage() As Integer
            Get
                Return Me.itemsPerPageField
            End Get
            Set(ByVal value As Integer)
                Me.itemsPerPageField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ItemsPerPageSpecified() As Boolean
            Get
                Return Me.itemsPerPageFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.itemsPerPageFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property PageNumber() As Integer
            Get
                Return Me.pageNumberField
            End Get
            Set(ByVal value As Integer)
                Me.pageNumberField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property PageNumberSpecified() As Boolean
            Get
                Return Me.pageNumberFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.pageNumberFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property HasMoreItems() As Boolean
            Get
                Return Me.hasMoreItemsField
            End Get
            Set(ByVal value As Boolean)
                Me.hasMoreItemsField = value
            End Set
        End Property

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
        Public Property BuyingGuideDetails() As BuyingGuideDetailsType
            Get
                Return Me.buyingGuideDetailsField
            End Get
            Set(ByVal value As BuyingGuideDetailsType)
                Me.buyingGuideDetailsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Keyword", IsNullable:=false)> _
        Public Property RelatedSearchKeywordArray() As String()
            Get
                Return Me.relatedSearchKeywordArrayField
            End Get
            Set(ByVal value() As String)
                Me.relatedSearchKeywordArrayField = value
            End Set
        End Property

        '''<remarks/>
        Public Property DuplicateItems() As Boolean
            Get
                Return Me.duplicateItemsField
            End Get
            Set(ByVal value As Boolean)
                Me.duplicateItemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DuplicateItemsSpecified() As Boolean
            Get
                Return Me.duplicateItemsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.duplicateItemsFieldSpecified = value
            End Set
        End Property
    End Class

End Namespace
