' Extends AbstractResponseType with one PictureManagerDetailsType object, which in turn holds the
' folder, picture and display-format data of the picture-manager types.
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
    Partial Public Class GetPictureManagerDetailsResponseType
        Inherits AbstractResponseType

        ''' <summary>
        ''' Nothing when the response carried no PictureManagerDetails element. The XmlSerializer
        ''' also omits the element on output when this is Nothing, so code using it has to handle
        ''' that case.
        ''' </summary>
        Private pictureManagerDetailsField As PictureManagerDetailsType

        '''<remarks/>
        Public Property PictureManagerDetails() As PictureManagerDetailsType
            Get
                Return Me.pictureManagerDetailsField
            End Get
            Set(ByVal value As PictureManagerDetailsType)
                Me.pictureManagerDetailsField = value
            End Set
        End Property
    End Class

End Namespace
