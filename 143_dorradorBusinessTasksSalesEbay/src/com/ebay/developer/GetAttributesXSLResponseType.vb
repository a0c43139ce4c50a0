' Extends AbstractResponseType with a list of XSLFileType entries for XML serialization.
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
    Partial Public Class GetAttributesXSLResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' XmlElement("XSLFile") on the property makes each array entry a repeated XSLFile element
        ''' directly under the response, with no wrapping element. A Nothing array writes none. The
        ''' getter hands out the same array instance, so a caller's changes to it show up in this
        ''' object.
        ''' </summary>
        Private xSLFileField() As XSLFileType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("XSLFile")> _
        Public Property XSLFile() As XSLFileType()
            Get
                Return Me.xSLFileField
            End Get
            Set(ByVal value() As XSLFileType)
                Me.xSLFileField = value
            End Set
        End Property
    End Class

End Namespace
