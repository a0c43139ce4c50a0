' Carries the payload of an attribute response as two strings on top of the common members of
' AbstractResponseType, which the XmlSerializer writes before the ones declared here. Neither
' string has a presence flag. A value of Nothing leaves its element out of the XML.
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
    Partial Public Class GetAttributesCSResponseType
        Inherits AbstractResponseType

        Private attributeSystemVersionField As String

        ''' <summary>
        ''' Held as one opaque String; this class does no parsing or checking of its contents.
        ''' </summary>
        Private attributeDataField As String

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
        Public Property AttributeData() As String
            Get
                Return Me.attributeDataField
            End Get
            Set(ByVal value As String)
                Me.attributeDataField = value
            End Set
        End Property
    End Class

End Namespace
