' Describes one picture-manager folder for XML serialization: an integer identifier with a
' presence flag, a name, the pictures it holds and a catch-all for unmapped elements. It sits
' between PictureManagerDetailsType, which holds an array of folders, and
' PictureManagerPictureType, which supplies one entry per Picture element here.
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
    Partial Public Class PictureManagerFolderType

        Private folderIDField As Integer

        ''' <summary>
        ''' FolderID is written only when this is True. A folder read without an ID keeps 0 and this
        ''' flag False, so FolderID alone cannot tell a missing ID from an ID of 0.
        ''' </summary>
        Private folderIDFieldSpecified As Boolean

        ''' <summary>
        ''' Has no presence flag: a Nothing name leaves out the Name element, and no uniqueness
        ''' among folders is checked here.
        ''' </summary>
        Private nameField As String

        ''' <summary>
        ''' Written as repeated Picture elements with no wrapper. The getter returns the stored
        ''' array itself, so edits through it change this folder.
        ''' </summary>
        Private pictureField() As PictureManagerPictureType

        ''' <summary>
        ''' Keeps elements that match no member so that they are written back out unchanged.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property FolderID() As Integer
            Get
                Return Me.folderIDField
            End Get
            Set(ByVal value As Integer)
                Me.folderIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property FolderIDSpecified() As Boolean
            Get
                Return Me.folderIDFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.folderIDFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Picture")> _
        Public Property Picture() As PictureManagerPictureType()
            Get
                Return Me.pictureField
            End Get
            Set(ByVal value() As PictureManagerPictureType)
                Me.pictureField = value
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
