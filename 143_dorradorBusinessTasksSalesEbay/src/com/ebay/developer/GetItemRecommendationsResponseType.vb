' Extends AbstractResponseType with a list of recommendation containers for XML serialization.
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
    Partial Public Class GetItemRecommendationsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Each container is written as its own GetRecommendationsResponseContainer element
        ''' directly in the response, not inside a wrapper, because XmlElement is applied to the
        ''' array property. The getter returns the stored array itself, so edits made through it
        ''' change this response.
        ''' </summary>
        Private getRecommendationsResponseContainerField() As GetRecommendationsResponseContainerType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("GetRecommendationsResponseContainer")> _
        Public Property GetRecommendationsResponseContainer() As GetRecommendationsResponseContainerType()
            Get
                Return Me.getRecommendationsResponseContainerField
            End Get
            Set(ByVal value() As GetRecommendationsResponseContainerType)
                Me.getRecommendationsResponseContainerField = value
            End Set
        End Property
    End Class

End Namespace
