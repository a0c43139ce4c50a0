' Extends AbstractResponseType with a single CrossPromotionsType member for XML serialization.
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
    Partial Public Class GetCrossPromotionsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' A single object rather than an array. When it is Nothing, the XmlSerializer leaves the
        ''' CrossPromotion element out. A reader that finds no such element leaves this Nothing, so
        ''' code using it has to handle Nothing.
        ''' </summary>
        Private crossPromotionField As CrossPromotionsType

        '''<remarks/>
        Public Property CrossPromotion() As CrossPromotionsType
            Get
                Return Me.crossPromotionField
            End Get
            Set(ByVal value As CrossPromotionsType)
                Me.crossPromotionField = value
            End Set
        End Property
    End Class

End Namespace
