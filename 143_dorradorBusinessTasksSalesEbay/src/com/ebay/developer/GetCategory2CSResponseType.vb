' Extends AbstractResponseType with two category lists, a version string and site-wide
' characteristic sets, all reference-typed members that the XmlSerializer omits when Nothing. The
' two category arrays are written inside a wrapper element named after the property, with one
' Category element per entry. The characteristic sets are written as repeated sibling elements
' with no wrapper.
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
    Partial Public Class GetCategory2CSResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Because of the XmlArrayItem attribute, the XML shape is a MappedCategoryArray element
        ''' wrapping one Category element per entry. This differs from SiteWideCharacteristicSets,
        ''' so switching one style for the other changes the XML that is read and written.
        ''' </summary>
        Private mappedCategoryArrayField() As CategoryType

        ''' <summary>
        ''' Same wrapper shape as the mapped list, as an UnmappedCategoryArray element. The two
        ''' arrays are independent, and nothing here stops one category from appearing in both.
        ''' </summary>
        Private unmappedCategoryArrayField() As CategoryType

        Private attributeSystemVersionField As String

        ''' <summary>
        ''' Each entry becomes its own SiteWideCharacteristicSets element at the same level as the
        ''' other members, because XmlElement is applied to the array property.
        ''' </summary>
        Private siteWideCharacteristicSetsField() As SiteWideCharacteristicsType

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Category", IsNullable:=false)> _
        Public Property MappedCategoryArray() As CategoryType()
            Get
                Return Me.mappedCategoryArrayField
            End Get
            Set(ByVal value() As CategoryType)
                Me.mappedCategoryArrayField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Category", IsNullable:=false)> _
        Public Property UnmappedCategoryArray() As CategoryType()
            Get
                Return Me.unmappedCategoryArrayField
            End Get
            Set(ByVal value() As CategoryType)
                Me.unmappedCategoryArrayField = value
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

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SiteWideCharacteristicSets")> _
        Public Property SiteWideCharacteristicSets() As SiteWideCharacteristicsType()
            Get
                Return Me.siteWideCharacteristicSetsField
            End Get
            Set(ByVal value() As SiteWideCharacteristicsType)
                Me.siteWideCharacteristicSetsField = value
            End Set
        End Property
    End Class

End Namespace
