' Describes a picture-manager account for XML serialization: its subscription level, storage
' figures, three picture-handling switches, a tree of folders and any unrecognized elements. Data
' nests downward from here: each level holds an array of the next, from PictureManagerFolderType
' to PictureManagerPictureType to PictureManagerPictureDisplayType. Every value-typed member has a
' Boolean companion that the XmlSerializer checks before writing the value and sets after reading
' it. A value set without its flag is therefore silently dropped from the output.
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
    Partial Public Class PictureManagerDetailsType

        ''' <summary>
        ''' An enumeration starts at its zero-valued member, so an account read without a
        ''' SubscriptionLevel element shows that member, with SubscriptionLevelSpecified False.
        ''' </summary>
        Private subscriptionLevelField As PictureManagerSubscriptionLevelCodeType

        Private subscriptionLevelFieldSpecified As Boolean

        ''' <summary>
        ''' StorageUsed and TotalStorageAvailable are stored independently. No code here compares
        ''' them, so StorageUsed may exceed TotalStorageAvailable, and no unit conversion is
        ''' applied.
        ''' </summary>
        Private storageUsedField As Integer

        Private storageUsedFieldSpecified As Boolean

        ''' <summary>
        ''' Free space has to be worked out by the caller. For example, TotalStorageAvailable 500
        ''' minus StorageUsed 120 gives 380. That subtraction is meaningful only when both Specified
        ''' flags are True, since an absent value reads as 0.
        ''' </summary>
        Private totalStorageAvailableField As Integer

        Private totalStorageAvailableFieldSpecified As Boolean

        ''' <summary>
        ''' These are Boolean switches with Specified flags. A False value with its flag True writes
        ''' an explicit false element, whereas a flag of False writes nothing at all.
        ''' </summary>
        Private keepOriginalField As Boolean

        Private keepOriginalFieldSpecified As Boolean

        ''' <summary>
        ''' WatermarkEPS and WatermarkUserID follow the same flag rule; setting WatermarkEPS = True
        ''' alone is not enough to send it.
        ''' </summary>
        Private watermarkEPSField As Boolean

        Private watermarkEPSFieldSpecified As Boolean

        Private watermarkUserIDField As Boolean

        Private watermarkUserIDFieldSpecified As Boolean

        ''' <summary>
        ''' Each folder is written as a repeated Folder element directly under this object, with no
        ''' wrapper. Each PictureManagerFolderType in turn holds its own Picture array.
        ''' </summary>
        Private folderField() As PictureManagerFolderType

        ''' <summary>
        ''' Collects child elements that match no member on reading, so they survive a
        ''' read-then-write cycle through the XmlSerializer.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property SubscriptionLevel() As PictureManagerSubscriptionLevelCodeType
            Get
                Return Me.subscriptionLevelField
            End Get
            Set(ByVal value As PictureManagerSubscriptionLevelCodeType)
                Me.subscriptionLevelField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property SubscriptionLevelSpecified() As Boolean
            Get
                Return Me.subscriptionLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.subscriptionLevelFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property StorageUsed() As Integer
            Get
                Return Me.storageUsedField
            End Get
            Set(ByVal value As Integer)
                Me.storageUsedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property StorageUsedSpecified() As Boolean
            Get
                Return Me.storageUsedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.storageUsedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property TotalStorageAvailable() As Integer
            Get
                Return Me.totalStorageAvailableField
            End Get
            Set(ByVal value As Integer)
                Me.totalStorageAvailableField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property TotalStorageAvailableSpecified() As Boolean
            Get
                Return Me.totalStorageAvailableFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.totalStorageAvailableFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property KeepOriginal() As Boolean
            Get
                Return Me.keepOriginalField
            End Get
            Set(ByVal value As Boolean)
                Me.keepOriginalField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property KeepOriginalSpecified() As Boolean
            Get
                Return Me.keepOriginalFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.keepOriginalFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property WatermarkEPS() As Boolean
            Get
                Return Me.watermarkEPSField
            End Get
            Set(ByVal value As Boolean)
                Me.watermarkEPSField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property WatermarkEPSSpecified() As Boolean
            Get
                Return Me.watermarkEPSFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.watermarkEPSFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property WatermarkUserID() As Boolean
            Get
                Return Me.watermarkUserIDField
            End Get
            Set(ByVal value As Boolean)
                Me.watermarkUserIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property WatermarkUserIDSpecified() As Boolean
            Get
                Return Me.watermarkUserIDFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.watermarkUserIDFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Folder")> _
        Public Property Folder() As PictureManagerFolderType()
            Get
                Return Me.folderField
            End Get
            Set(ByVal value() As PictureManagerFolderType)
                Me.folderField = value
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
