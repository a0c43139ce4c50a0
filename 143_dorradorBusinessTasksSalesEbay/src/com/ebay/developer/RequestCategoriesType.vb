' Holds the options of a category request for XML serialization: a categories-only switch, two
' count limits, a depth and a demand-data switch, plus a catch-all for unmapped elements. Every
' option is a value type with a Boolean companion, so a new instance sends no options at all. Each
' option goes out only after its Specified flag is set True, and the XmlSerializer sets those
' flags when it reads the elements.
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
    Partial Public Class RequestCategoriesType

        ''' <summary>
        ''' CategoriesOnly = False with CategoriesOnlySpecified True sends an explicit false, which
        ''' differs from sending nothing. The flag, not the value, decides whether the option is
        ''' present.
        ''' </summary>
        Private categoriesOnlyField As Boolean

        Private categoriesOnlyFieldSpecified As Boolean

        ''' <summary>
        ''' No bounds are checked here: 0, negative numbers and very large values are all stored and
        ''' sent as given.
        ''' </summary>
        Private maxCategoriesField As Integer

        ''' <summary>
        ''' For example, MaxCategories = 10 with this flag False leaves MaxCategories out, so the
        ''' limit never reaches the receiver.
        ''' </summary>
        Private maxCategoriesFieldSpecified As Boolean

        ''' <summary>
        ''' MaxSubcategories and MaxCategories are separate limits, and this class keeps no relation
        ''' between them.
        ''' </summary>
        Private maxSubcategoriesField As Integer

        Private maxSubcategoriesFieldSpecified As Boolean

        ''' <summary>
        ''' Levels is an Integer like the limits and is written only when LevelsSpecified is True. A
        ''' Levels of 0 with the flag True still produces an element, while a flag of False sends no
        ''' depth whatever the value.
        ''' </summary>
        Private levelsField As Integer

        Private levelsFieldSpecified As Boolean

        ''' <summary>
        ''' Follows the same flag rule as CategoriesOnly: both the value and DemandDataSpecified
        ''' must be set for it to be sent.
        ''' </summary>
        Private demandDataField As Boolean

        Private demandDataFieldSpecified As Boolean

        ''' <summary>
        ''' Elements that match no member are collected here when reading and emitted again when
        ''' writing.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property CategoriesOnly() As Boolean
            Get
                Return Me.categoriesOnlyField
            End Get
            Set(ByVal value As Boolean)
                Me.categoriesOnlyField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property CategoriesOnlySpecified() As Boolean
            Get
                Return Me.categoriesOnlyFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.categoriesOnlyFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MaxCategories() As Integer
            Get
                Return Me.maxCategoriesField
            End Get
            Set(ByVal value As Integer)
                Me.maxCategoriesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaxCategoriesSpecified() As Boolean
            Get
                Return Me.maxCategoriesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maxCategoriesFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MaxSubcategories() As Integer
            Get
                Return Me.maxSubcategoriesField
            End Get
            Set(ByVal value As Integer)
                Me.maxSubcategoriesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaxSubcategoriesSpecified() As Boolean
            Get
                Return Me.maxSubcategoriesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maxSubcategoriesFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Levels() As Integer
            Get
                Return Me.levelsField
            End Get
            Set(ByVal value As Integer)
                Me.levelsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property LevelsSpecified() As Boolean
            Get
                Return Me.levelsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.levelsFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property DemandData() As Boolean
            Get
                Return Me.demandDataField
            End Get
            Set(ByVal value As Boolean)
                Me.demandDataField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DemandDataSpecified() As Boolean
            Get
                Return Me.demandDataFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.demandDataFieldSpecified = value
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
