Imports System.Web
Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendApp.CMS.ASPCMS

    ''' <summary>
    ''' The state of one CMS page request: the page asked for, the site being rendered, the
    ''' visitor's values (oCMSInfos, kept in the session cache between requests), the posted
    ''' form and the helpers that read formats, layouts and contents.
    ''' </summary>
    Partial Public Class ASPCMSInfo
        Public Enum wfEnumTranslationCategory
            ContentData
            Value
            Tooltip
            FieldInfo
            List
            TranslationCategoryAttributes
            TranslateWithoutCache
            CMSByID
            CMSContent
            WFANYGROUPS
            wfASPCMSCategorySystem
            wfCMSContent
            wfCMSSiteGroups
            wfCMSSites
            wfEnumTranslationLink
            wfTCShoppingCart
            wfText
            wfTranslationSite
            wfctLink
            wfiLayout_Email
        End Enum

        ''' <summary>Marks around layout parts (the form field named) shown only with the right to add, change or only read.</summary>
        Public Shared Function wfCommentPermissionNewStart(Optional ByVal sName As String = "") As String
            Return "<!--wfPermissionNew:" & sName & "-->"
        End Function
        Public Shared Function wfCommentPermissionNewEnd(Optional ByVal sName As String = "") As String
            Return "<!--/wfPermissionNew:" & sName & "-->"
        End Function
        Public Shared Function wfCommentPermissionChangeStart(Optional ByVal sName As String = "") As String
            Return "<!--wfPermissionChange:" & sName & "-->"
        End Function
        Public Shared Function wfCommentPermissionChangeEnd(Optional ByVal sName As String = "") As String
            Return "<!--/wfPermissionChange:" & sName & "-->"
        End Function
        Public Shared Function wfCommentPermissionReadOnlyStart(Optional ByVal sName As String = "") As String
            Return "<!--wfPermissionReadOnly:" & sName & "-->"
        End Function
        Public Shared Function wfCommentPermissionReadOnlyEnd(Optional ByVal sName As String = "") As String
            Return "<!--/wfPermissionReadOnly:" & sName & "-->"
        End Function
        Public Const wfRefreshKey As String = "$RefreshKey$"
        Public Const wfRealCrLf As String = Microsoft.VisualBasic.ControlChars.CrLf

        Public oCMSInfos As New DynamicObject
        Public colFormParameter As New dorrador.Sys.Tools.Collection
        Public oRequest As HttpRequest
        Public oResponse As HttpResponse
        Public oDesign As New ASPCMSDesign
        Public oFormat As New ASPCMSFormat
        Public oSite As New ASPCMSSite
        Public oContent As New ASPCMSContent
        Public oDataView As New ASPCMSDataView
        Public oCurrentDataView As dorrador.Sys.DataViews.DataView

        Public lSiteID As Integer
        Public lGroupID As Integer
        Public lCurrentSiteID As Integer
        Public lCurrentGroupID As Integer
        Public lCurrentFormatID As Integer
        Public lCurrentSiteTypeID As Integer
        Public lMode As Integer
        Public sMode As String = ""
        Public sLanguage As String = ""
        Public sLanguageInternal As String = ""
        Public sASPInclude As String = ""
        Public sGroupTree As String = ""
        Public sGroupTreeOrig As String = ""
        Public sTransferHTML As String = ""
        Public sUserInitals As String = ""
        Public bUseContextTranslation As Boolean
        Public bUseScript As Boolean = True
        ''' <summary>The page is built without its FORM tag (a site rendered into a mail).</summary>
        Public bNoFormTag As Boolean
        ''' <summary>The CMS of the page (tdCMSGeneralProperties.CMSID); this program runs one.</summary>
        Public sCMSID As String = "1"
        ''' <summary>The visitor's CMS configuration is to be read anew (after a logoff that clears the cache).</summary>
        Public bReloadConfig As Boolean
        ''' <summary>The status ID that holds the division an order of the page goes to (0: none).</summary>
        Public lDivisionStatusID As Integer

        Public ReadOnly Property wfCacheWebPageRoot() As String
            Get
                Return If(bSSL, sWebPageRootSSL, sWebPageRoot)
            End Get
        End Property

        ''' <summary>Links set for the next gsGetLink: status ID to value.</summary>
        Friend colLinkStatus As New DynamicObject
        Friend colLinks As New dorrador.Sys.Tools.Collection
    End Class

    ''' <summary>A posted form field (oInfo.colFormParameter, keyed by its name) with all values posted under that name.</summary>
    Public Class ASPCMSParameter
        Public sKey As String
        Public asValues() As String

        Public Sub New(ByVal sKey As String, ByVal asValues() As String)
            Me.sKey = sKey
            Me.asValues = If(asValues, New String() {})
        End Sub

        Public ReadOnly Property sFirstValue() As String
            Get
                Return If(asValues.Length = 0, "", asValues(0))
            End Get
        End Property

        Public ReadOnly Property sValue() As String
            Get
                Return String.Join(",", asValues)
            End Get
        End Property

        ''' <summary>True when every value posted under the name is the same (a password and its repetition).</summary>
        Public ReadOnly Property bValuesEqual() As Boolean
            Get
                Return asValues.All(Function(s) s = sFirstValue)
            End Get
        End Property
    End Class

    Public Enum wfEnumAlternativeMode
        wfAlternativeModeFormat = 1
        wfAlternativeModeLayout = 2
    End Enum

    Public Enum CMSEnumImageType
        PrimitiveButton = 0
        Submit = 1
        Reset = 2
    End Enum

    Public Enum CMSEnumButtonOnClickEvent
        GotoSite = 1
        GotoSiteModeless = 2
        CloseModalWithValue = 3
        GotoSitenInNewFrame = 4
        GotoSiteinNewWindow = 5
        GotoSitePopup = 6
    End Enum

    ''' <summary>Formats (tdCMSFormats): the attributes and font written into an HTML tag.</summary>
    Public Class ASPCMSFormat
        ''' <summary>Writes the formats (FormatID, Font, Format) to the format file CMS\Formats.xml of the application path.</summary>
        Public Function bSaveFormatFile(ByVal oClientInfo As ClientInfo) As Boolean
            Dim oXML As New System.Xml.XmlDocument
            oXML.AppendChild(oXML.CreateElement("Formats"))
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "FormatID,Font,Format", "tdCMSFormats", "", Nothing, "", "FormatID")
            Do While Not rs.EOF
                Dim oNode As System.Xml.XmlElement = oXML.CreateElement("Format")
                oNode.SetAttribute("ID", rs("FormatID").sValue)
                oNode.SetAttribute("Font", rs("Font").sValue)
                oNode.InnerText = rs("Format").sValue
                oXML.DocumentElement.AppendChild(oNode)
                rs.MoveNext()
            Loop
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(oClientInfo.sAppPath, "CMS"))
            oXML.Save(System.IO.Path.Combine(oClientInfo.sAppPath, "CMS", "Formats.xml"))
            Return True
        End Function

        Public Function sGetFormat(ByVal oInfo As ASPCMSInfo, ByVal lFormatID As Integer) As String
            If lFormatID = 0 Then Return ""
            Return DataMethods.gsGetDBValuePQ(oInfo.oClientInfo, "Format", "tdCMSFormats", "FormatID=@ID", New QueryParams("ID", lFormatID))
        End Function

        Public Function sGetFont(ByVal oInfo As ASPCMSInfo, ByVal lFormatID As Integer) As String
            If lFormatID = 0 Then Return ""
            Return DataMethods.gsGetDBValuePQ(oInfo.oClientInfo, "Font", "tdCMSFormats", "FormatID=@ID", New QueryParams("ID", lFormatID))
        End Function
    End Class

    ''' <summary>Contents (tdCMSContents): each is rendered by the class its content type names.</summary>
    Public Class ASPCMSContent
        Public Function sGetContent(ByVal oInfo As ASPCMSInfo, ByVal lContentID As Integer, Optional ByVal lContentTypeID As Integer = 0) As String
            Dim rs As Recordset
            Dim oType As dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

            If lContentTypeID = 0 Then lContentTypeID = DataMethods.glGetDBValuePQ(oInfo.oClientInfo, "ContentTypeID", "tdCMSContents", "ContentID=@ID", New QueryParams("ID", lContentID))
            rs = DataMethods.grsGetDBRecordsetPQ(oInfo.oClientInfo, "c.AssemblyName,c.ClassName", "tdCMSContentTypes t INNER JOIN tdCMSContentTypeClasses c ON c.ContentTypeClassID=t.ContentTypeClassID", "t.ContentTypeID=@ID", New QueryParams("ID", lContentTypeID))
            If rs.EOF Then Throw New wfAppException("Inhaltstyp " & lContentTypeID & " ist nicht bekannt.")
            oType = DirectCast(BasicFunctions.CreateObject(rs("AssemblyName").sValue, rs("ClassName").sValue), dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass)
            Return oType.gsGetContent(oInfo, lContentID)
        End Function
    End Class
End Namespace
