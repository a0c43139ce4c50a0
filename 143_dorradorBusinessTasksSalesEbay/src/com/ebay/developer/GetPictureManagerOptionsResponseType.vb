' Extends AbstractResponseType with two lists, subscription options and picture display types,
' each serialized as repeated sibling elements without a wrapper.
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
    Partial Public Class GetPictureManagerOptionsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Entries appear as consecutive Subscription elements, and a Nothing array produces none.
        ''' The getter hands out the stored array, so a caller's edits affect this object.
        ''' </summary>
        Private subscriptionField() As PictureManagerSubscriptionType

        ''' <summary>
        ''' Reuses PictureManagerPictureDisplayType, the same type that describes one picture format
        ''' within PictureManagerPictureType. Here its entries are written as PictureType elements.
        ''' </summary>
        Private pictureTypeField() As PictureManagerPictureDisplayType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Subscription")> _
        Public Property Subscription() As PictureManagerSubscriptionType()
            Get
                Return Me.subscriptionField
            End Get
            Set(ByVal value() As PictureManagerSubscriptionType)
                Me.subscriptionField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("PictureType")> _
        Public Property PictureType() As PictureManagerPictureDisplayType()
            Get
                Return Me.pictureTypeField
            End Get
            Set(ByVal value() As PictureManagerPictureDisplayType)
                Me.pictureTypeField = value
            End Set
        End Property
    End Class

End Namespace
