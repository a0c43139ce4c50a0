Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSPermissions

Namespace Global.dorrador.FrontendApp.CMS.ASPCMS

    ''' <summary>
    ''' Functions of the page engine for the content types and add-ins. Status values are the
    ''' visitor's numbered values (negative numbers are the engine's own: -7 catalog, -8 product,
    ''' -9 position ...), kept in oCMSInfos as "Status_" and the number (as 030's SQL content reads it); values set for a link go
    ''' into the next link built and are cleared with gStatusLinkClear.
    ''' </summary>
    Partial Public Module ASPCMSFunctions

        Public Function gsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, Optional ByVal bLinkValue As Boolean = False, Optional ByVal bRemoveLinkValue As Boolean = False) As String
            Dim sKey As String = CStr(lStatusID)
            If bLinkValue Then
                Dim sValue As String = oInfo.colLinkStatus.sProp(sKey, "")
                If bRemoveLinkValue Then oInfo.colLinkStatus.gbRemoveProperty(sKey)
                Return sValue
            End If
            Return oInfo.oCMSInfos.sProp("Status_" & sKey, "")
        End Function

        Public Function glStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, Optional ByVal bLinkValue As Boolean = False) As Integer
            Return glCInt(gsStatusGetValue(oInfo, lStatusID, bLinkValue))
        End Function

        Public Function gbStatusSetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal vntValue As Object) As Boolean
            ' Status 0 is none (a configuration's status column left empty, as the login's target status): it keeps no value.
            If lStatusID <> 0 Then oInfo.oCMSInfos.Prop("Status_" & lStatusID) = gsCStr(vntValue)
            Return True
        End Function

        ''' <summary>Sets status values for the next link; sStatusIDs and sValues may list several, ";"-separated.</summary>
        Public Sub gStatusLinkSet(ByVal oInfo As ASPCMSInfo, ByVal vntStatusIDs As Object, ByVal vntValues As Object, Optional ByVal sReserved1 As String = "", Optional ByVal sReserved2 As String = "")
            Dim asIDs() As String = gsCStr(vntStatusIDs).Split(";"c)
            Dim asValues() As String = gsCStr(vntValues).Split(";"c)
            For i As Integer = 0 To asIDs.Length - 1
                If asIDs(i) = "" Then Continue For
                oInfo.colLinkStatus.Prop(asIDs(i)) = If(i < asValues.Length, asValues(i), "")
            Next
        End Sub

        Public Sub gStatusLinkClear(ByVal oInfo As ASPCMSInfo)
            oInfo.colLinkStatus = New DynamicObject
        End Sub

        ''' <summary>Status values of a site-group tree level ("Tree" and the tree path).</summary>
        Public Sub gStatusTreeSet(ByVal oInfo As ASPCMSInfo, ByVal sTree As String, ByVal sValue As String)
            oInfo.oCMSInfos.Prop("Tree" & sTree) = sValue
        End Sub

        Public Function gsStatusGetTreeValue(ByVal oInfo As ASPCMSInfo, ByVal sTree As String) As String
            Return oInfo.oCMSInfos.sProp("Tree" & sTree, "")
        End Function

        Public Sub gStatusTreeClear(ByVal oInfo As ASPCMSInfo)
            For i As Integer = oInfo.oCMSInfos.lPropertyCount - 1 To 0 Step -1
                Dim sName As String = oInfo.oCMSInfos.oProperty(i).sName
                If sName.StartsWith("Tree") Then oInfo.oCMSInfos.gbRemoveProperty(sName)
            Next
        End Sub

        ''' <summary>Link to a site with the status values set for it; lFormatID formats the anchor.</summary>
        Public Function gsGetLink(ByVal oInfo As ASPCMSInfo, ByVal sText As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ByVal lFormatID As Integer, Optional ByVal bSSL As Boolean = False, Optional ByVal sScript As String = "") As String
            Dim sHref As String = gsActionCMS(oInfo, lSiteID, lGroupID, bSSL OrElse oInfo.bSSL)
            gAddLink(oInfo, lGroupID, lSiteID)
            Return "<A HREF=""" & sHref & """ " & If(sScript = "", "", "ONCLICK=""" & sScript & """ ") & oInfo.oFormat.sGetFormat(oInfo, lFormatID) & ">" & sText & "</A>"
        End Function

        ''' <summary>Notes a site the page links to (oInfo.colLinks: "group;site").</summary>
        Public Sub gAddLink(ByVal oInfo As ASPCMSInfo, ByVal lGroupID As Integer, ByVal lSiteID As Integer)
            oInfo.colLinks.Add(lGroupID & ";" & lSiteID)
        End Sub

        Public Function gsReplaceRefreshKey(ByVal oInfo As ASPCMSInfo, ByVal sAction As String) As String
            Return sAction.Replace(ASPCMSInfo.wfRefreshKey, "&Refresh=" & Now.Ticks)
        End Function

        ''' <summary>Adds a script include once to the page head.</summary>
        ''' <summary>The form is posted for the first time: a refresh key (Refresh of the query, gsReplaceRefreshKey) already handled in the visitor's session marks a repeated post.</summary>
        Public Function gbOrigCallSubmit(ByVal oInfo As ASPCMSInfo) As Boolean
            Dim sKey As String = If(oInfo.oRequest Is Nothing, "", gsCStr(oInfo.oRequest.QueryString("Refresh")))
            If sKey = "" Then Return True
            If oInfo.oCMSInfos.sProp("LastRefreshKey", "") = sKey Then Return False
            oInfo.oCMSInfos.Prop("LastRefreshKey") = sKey
            Return True
        End Function

        Public Function gbAddScriptInclude(ByVal oInfo As ASPCMSInfo, ByVal sScript As String) As Boolean
            Dim sTag As String = "<SCRIPT SRC=""" & sScript & """></SCRIPT>"
            If oInfo.sASPInclude.Contains(sTag) Then Return False
            oInfo.sASPInclude &= sTag
            Return True
        End Function

        ''' <summary>Web path of the CMS files (images, scripts) of this application.</summary>
        Public Function gsGetPathPrefix(ByVal oInfo As ASPCMSInfo, Optional ByVal bSSL As Boolean = False) As String
            Return If(bSSL OrElse oInfo.bSSL, oInfo.sWebPageRootSSL, oInfo.sWebPageRoot) & "/CMS/Files/"
        End Function

        ''' <summary>Takes out the permission marks of the kinds asked for, keeping what they enclose.</summary>
        Public Function gsClearPermission(ByVal oInfo As ASPCMSInfo, ByVal lRight As Integer, ByVal sText As String, Optional ByVal bNew As Boolean = True, Optional ByVal bChange As Boolean = True, Optional ByVal bReadOnly As Boolean = True) As String
            If bNew Then sText = System.Text.RegularExpressions.Regex.Replace(sText, "<!--/?wfPermissionNew:[^>]*-->", "")
            If bChange Then sText = System.Text.RegularExpressions.Regex.Replace(sText, "<!--/?wfPermissionChange:[^>]*-->", "")
            If bReadOnly Then sText = System.Text.RegularExpressions.Regex.Replace(sText, "<!--/?wfPermissionReadOnly:[^>]*-->", "")
            Return sText
        End Function

        ''' <summary>The alternative (tdCMSFormats.AlternativeID) of a format or layout, when the page's mode asks for it.</summary>
        Public Function glGetAlternativeModeID(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, ByVal nMode As wfEnumAlternativeMode, Optional ByVal bUseMode As Boolean = True, Optional ByVal bDefaultToID As Boolean = True) As Integer
            Dim sTable As String = If(nMode = wfEnumAlternativeMode.wfAlternativeModeFormat, "tdCMSFormats", "tdCMSLayouts")
            Dim sKey As String = If(nMode = wfEnumAlternativeMode.wfAlternativeModeFormat, "FormatID", "LayoutID")
            Dim lAlt As Integer = DataMethods.glGetDBValuePQ(oInfo.oClientInfo, "AlternativeID", sTable, sKey & "=@ID", New QueryParams("ID", lID))
            If lAlt <> 0 AndAlso (Not bUseMode OrElse oInfo.lMode <> 0) Then Return lAlt
            Return If(bDefaultToID, lID, 0)
        End Function

        ''' <summary>Permission of the visitor on a CMS object (5000 content, 5100 site, 5200 site group).</summary>
        Public Function gbCheckPermission(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, Optional ByVal lObjectType As Integer = 5100, Optional ByVal nRight As Permission.wfEmumCMSRights = Permission.wfEmumCMSRights.wfCMSReadRight) As Boolean
            Return Permission.gbCheck(oInfo, lID, lObjectType, nRight)
        End Function

        ''' <summary>A text in the visitor's language (tdCMSTranslations), else as given.</summary>
        Public Function gsTranslatePortal(ByVal oInfo As ASPCMSInfo, ByVal sText As String, Optional ByVal lContentID As Integer = 0, Optional ByVal nCategory As ASPCMSInfo.wfEnumTranslationCategory = ASPCMSInfo.wfEnumTranslationCategory.ContentData) As String
            If oInfo.sLanguage = "" OrElse oInfo.sLanguage = oInfo.sLanguageInternal Then Return sText
            Dim oParams As New QueryParams("Text", sText)
            oParams.AddParam("Language", oInfo.sLanguage)
            oParams.AddParam("Category", gsTranslationCategory(oInfo, nCategory, CStr(lContentID)))
            Return DataMethods.gsGetDBValuePQ(oInfo.oClientInfo, "Translation", "tdCMSTranslations", "Original=@Text AND Language=@Language AND Category=@Category", oParams, sText)
        End Function

        ''' <summary>The translation category name of a category and key, e.g. "FieldInfo:12".</summary>
        Public Function gsTranslationCategory(ByVal oInfo As ASPCMSInfo, ByVal nCategory As ASPCMSInfo.wfEnumTranslationCategory, ByVal sKey As String) As String
            Return nCategory.ToString() & ":" & sKey
        End Function

        ''' <summary>Evaluates [CMSInfo:...] in a content text.</summary>
        Public Function gsEvalContent(ByVal oInfo As ASPCMSInfo, ByVal sText As String) As String
            Return oInfo.oSite.sReplaceCMSInfo(oInfo, sText)
        End Function

        ''' <summary>A content's finished HTML with the encryption marks of its status values ($CMSStatusEncryptStart$id$CMSStatusEncryptEnd$, set by a combo after its field name) taken out; the values themselves are passed as they are.</summary>
        Public Function gsEncryptStatusValues(ByVal sScript As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(sScript, " ?\$CMSStatusEncryptStart\$\d*\$CMSStatusEncryptEnd\$", "")
        End Function

        ''' <summary>HTML as plain text.</summary>
        Public Function gsConvert2Plain(ByVal sHTML As String) As String
            Return HttpUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(sHTML.Replace("<BR>", vbCrLf).Replace("<br>", vbCrLf), "<[^>]*>", ""))
        End Function
    End Module

End Namespace
