' Turns one stored CMS link item into HTML: an anchor around either the link text or an image,
' with an optional mouse-over image swap. It reads the link row for the content ID and temporarily
' changes the shared ASPCMSInfo (format, context translation, language, mode). It then builds the
' href according to the target type and restores mode and language. Next it loads the image for
' the current language, falling back to the internal language, and writes either font-wrapped text
' or an IMG tag. Finally it restores the format, fills the $Mouse$ placeholder and registers
' script includes; any failure is rethrown as wfAppException carrying the content ID.
Option Strict Off
Option Explicit On

Imports wfCMS = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Document.DocDocumentsT
Imports dorrador.BusinessTasks.CMS.CMSTools

''' <summary>
''' Link content type: its one method turns the link definition stored for a content ID into anchor
''' HTML, fulfilling the ICMSContentTypeClass contract.
''' </summary>
Public Class LinkPage
    Implements wfICMSContentTypes.ICMSContentTypeClass
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Try
            Dim oCMSInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo
            Dim bPopUp As Boolean
            Dim lID As Integer
            Dim sText As String = ""
            Dim sParam As String = ""
            Dim sPopUpString As String = ""
            Dim sParamInclude As String = ""
            Dim sShopParam As String = ""
            Dim sFormat As String = ""
            Dim sLanguage As String = "" ' Klartext
            Dim sMode As String = String.Empty
            Dim sTargetLanguage As String = ""
            Dim sShowMode As String = ""
            Dim sTargetType As String = ""
            Dim sStatusValue As String = ""
            Dim sAllStatusValues As String = ""
            Dim sSelectedStatusValue As String = ""
            Dim sFont As String = ""
            Dim sImage As String = ""
            Dim sMouse As String = ""
            Dim sFileName As String = ""
            Dim sImageName As String = ""
            Dim sTitle As String = ""
            Dim sScriptInclude As String = ""
            Dim sScript As String = ""
            Dim sHTML As String
            Dim bSSL As Boolean = False
            Dim lFormatID As Integer
            Dim lReplFormatID As Integer
            Dim lTargetSiteGroupID As Integer
            Dim lTargetSiteID As Integer
            Dim lSiteTypeFieldID As Integer
            Dim lSiteTypeLayoutID As Integer
            Dim lStatusValueStatusID As Integer

            Dim lCurrentFormatID As Integer
            Dim bPopupFound As Boolean
            Dim bUseTranslation As Boolean

            oCMSInfo = oInfo
            Dim oFS As New FastString
            lCurrentFormatID = oCMSInfo.lCurrentFormatID
            ' The columns are read below by position, so this select list and the Fields(n)
            ' indexes must stay in step. Only the first row is used. With no row every local keeps
            ' its default: empty text, empty target type, so no Case matches and no href is built.
            Dim oLinkRS As FastRecordset = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, "NewWindow,LinkText,Param,TargetLanguage,ShowMode,TargetType,StatusValue,SelectedStatusValue,FormatID,SelectedFormatID, ChangeSSL,ScriptInclude,Script,TargetSiteGroupID,TargetSiteID,SiteTypeFieldID,SiteTypeLayoutID,StatusValueStatusID,UseContentContextTranslation", "tdCMSLinks", "ContentID=" & lContentID)
            If Not oLinkRS.EOF Then
                bPopUp = oLinkRS.Fields(0).bValue
                sText = oLinkRS.Fields(1).sValue
                sParam = oLinkRS.Fields(2).sValue
                sTargetLanguage = oLinkRS.Fields(3).sValue
                sShowMode = oLinkRS.Fields(4).sValue
                sTargetType = oLinkRS.Fields(5).sValue
                sStatusValue = oLinkRS.Fields(6).sValue
                sSelectedStatusValue = oLinkRS.Fields(7).sValue
                lFormatID = oLinkRS.Fields(8).lValue
                lReplFormatID = oLinkRS.Fields(9).lValue
                bSSL = oLinkRS.Fields(10).bValue
                sScriptInclude = oLinkRS.Fields(11).sValue
                sScript = oLinkRS.Fields(12).sValue
                lTargetSiteGroupID = oLinkRS.Fields(13).lValue
                lTargetSiteID = oLinkRS.Fields(14).lValue
                lSiteTypeFieldID = oLinkRS.Fields(15).lValue
                lSiteTypeLayoutID = oLinkRS.Fields(16).lValue
                lStatusValueStatusID = oLinkRS.Fields(17).lValue
                ' Item(18) reads the same positional column as Fields would.
                bUseTranslation = oLinkRS.Item(18).bValue
            End If

            If lFormatID <> 0 Then oCMSInfo.lCurrentFormatID = lFormatID
            If bPopUp Then
                sPopUpString = " Target=""_blank"" "
            End If
            'CMS Übersetzung
            Dim bTempUseContextTranslation As Boolean = oCMSInfo.bUseContextTranslation
            ' Context translation is switched on only for the single translation call below and
            ' restored right after it, so later content keeps the caller's setting.
            If bUseTranslation Then
                oCMSInfo.bUseContextTranslation = True
            End If
            sText = wfCMS.gsTranslatePortal(oCMSInfo, sText, lContentID, FrontendApp.CMS.ASPCMS.ASPCMSInfo.wfEnumTranslationCategory.wfCMSContent)
            If bUseTranslation Then
                'Alten Werte wieder zurücksetzen
                oCMSInfo.bUseContextTranslation = bTempUseContextTranslation
            End If
            ' A lone "<" as link text is escaped so the output does not open a stray tag.
            If sText = "<" Then
                sText = "&lt;"
            End If
            ' The "$Param$" placeholder marks "no parameter"; the external case tests for it and
            ' then builds no href.
            If sParam = "" Then
                sParam = "$Param$"
            End If

            'Sprache
            sLanguage = oCMSInfo.sLanguage
            If sTargetLanguage <> "" Then
                oCMSInfo.sLanguage = sTargetLanguage
            End If
            ' Starts True so that, when no site or group ID is known, the permission check is
            ' skipped and the link is still built.
            bPopupFound = True
            sMode = oCMSInfo.sMode
            ' An empty show mode or "0" keeps the current mode.
            If sShowMode.Length > 0 AndAlso sShowMode <> "0" Then
                oCMSInfo.sMode = sShowMode
            End If
            'Link
            Select Case sTargetType
                Case "-1" ' intern
                    sParamInclude = " HREF=""" & oCMSInfo.wfCacheWebPageRoot & "/Shop/Shop.aspx?"
                    sShopParam = "ClientID=" & oCMSInfo.wfCacheClientID
                    sShopParam &= "&Language=" & oCMSInfo.sLanguage
                Case "-2" 'Extern
                    If sParam <> "$Param$" Then
                        If UCase(Left(sParam, 10)) = UCase("javascript") Then
                            sParamInclude = " HREF=""" & sParam & ""
                        ElseIf Left(sParam, 4) = "http" Then
                            sParamInclude = " HREF=""" & sParam & ""
                        Else
                            sParamInclude = " HREF=""http://" & sParam & ""
                        End If
                    End If
                Case "-3" 'Actions
                    ' Action link to the current site and group, with the stored SSL flag.
                    sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, oCMSInfo.lCurrentSiteID, oCMSInfo.lCurrentGroupID, bSSL)
                Case "-4" 'Behandlung MBM Action, zB. BidingsAdd.
                    ' The parameter is appended to the query string unchanged.
                    sParamInclude = " HREF=""" & oCMSInfo.wfCacheWebPageRoot & "/CMS/MBM/Call.aspx?" & sParam
                Case "CMSSites" 'CMS Site
                    wfCMS.gStatusLinkSet(oCMSInfo, 0, "", lSiteTypeFieldID, lSiteTypeLayoutID)
                    ' The parameter is the site ID; 0 falls back to the current site. When
                    ' permission is refused the href is emptied, so no opening anchor is written
                    ' but the text or image still is.
                    lID = glCInt(sParam)
                    If lID = 0 Then
                        lID = oCMSInfo.lCurrentSiteID
                    End If
                    If lID <> 0 Then bPopupFound = wfCMS.gbCheckPermission(oCMSInfo, lID, 5100, BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfInsert)
                    If bPopupFound Then
                        sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, lID, 0, bSSL)
                        ' gAddLink takes the group first and the site second, the reverse of
                        ' gsActionCMS. It receives the raw parameter, so when the current site is
                        ' used as fallback it gets 0.
                        wfCMS.gAddLink(oCMSInfo, 0, glCInt(sParam))
                    Else
                        sParamInclude = ""
                    End If
                    wfCMS.gStatusLinkClear(oCMSInfo)
                Case "CMSSiteGroups" 'CMS Site
                    If lSiteTypeFieldID <> 0 And lSiteTypeLayoutID <> 0 Then wfCMS.gStatusLinkSet(oCMSInfo, 0, "", lSiteTypeFieldID, lSiteTypeLayoutID)
                    lID = glCInt(sParam)
                    If lID = 0 Then
                        lID = oCMSInfo.lCurrentGroupID
                    End If
                    If lID <> 0 Then bPopupFound = wfCMS.gbCheckPermission(oCMSInfo, lID, 5200, BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfInsert)
                    If bPopupFound Then
                        sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, 0, lID, bSSL)
                        wfCMS.gAddLink(oCMSInfo, glCInt(sParam), 0)
                    Else
                        sParamInclude = ""
                    End If
                    If lSiteTypeFieldID <> 0 And lSiteTypeLayoutID <> 0 Then wfCMS.gStatusLinkClear(oCMSInfo)
                Case "Documents" 'Documents
                    ' A parameter that mentions $DataView is first filled from the current data
                    ' view, and only when both data view objects exist.
                    If InStr(-1, sParam, "$DataView", False) > 0 Then
                        If Not oCMSInfo.oCurrentDataView Is Nothing AndAlso Not oCMSInfo.oDataView Is Nothing Then
                            sParam = oCMSInfo.oDataView.sReplaceContent(oCMSInfo, sParam, oCMSInfo.oCurrentDataView, 0, 0, String.Empty, String.Empty)
                        End If
                    End If
                    ' A nonzero document ID gives a document link. The SSL flag comes from the
                    ' live request when there is one, otherwise from the client info.
                    If glCInt(sParam) <> 0 Then
                        If oCMSInfo.oRequest Is Nothing Then
                            sParamInclude = gsGetDocumentLink(oCMSInfo.oClientInfo, oCMSInfo.oClientInfo.bSSLRequest, glCInt(sParam))
                        Else
                            sParamInclude = gsGetDocumentLink(oCMSInfo.oClientInfo, FrontendSystem.AspTools.ToolFunctions.gbSSLRequest(oCMSInfo.oRequest), glCInt(sParam))
                        End If
                    End If
                    ' Links to document_output.asp also carry the CMS content ID as an extra query
                    ' parameter.
                    If InStr(1, sParamInclude, "document_output.asp", True) > 0 Then
                        sParamInclude = " HREF=""" & sParamInclude & "&CMSContentID=" & lContentID & """"
                    Else
                        sParamInclude = "HREF=""" & sParamInclude & """"
                    End If
                Case "CMSStatus2"
                    Dim oStatusRS As FastRecordset
                    ' Each status row yields a value, from the related status when RelatedStatusID
                    ' is nonzero or else from the stored value. CMS info placeholders in that
                    ' value are then replaced and the value is evaluated.
                    oStatusRS = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, "StatusID,StatusValue,RelatedStatusID", "tdCMSLinkStatus", "ContentID=" & lContentID)
                    Dim sIDs As String = String.Empty
                    Dim sValues As String = String.Empty
                    Dim sDVContent As String = String.Empty
                    While Not oStatusRS.EOF
                        If oStatusRS.Item(2).lValue <> 0 Then
                            'Status über Felder abgleichen
                            sStatusValue = wfCMS.gsStatusGetValue(oCMSInfo, oStatusRS.Item(2).lValue)
                        Else
                            sStatusValue = oStatusRS.Item(1).sValue
                        End If
                        sStatusValue = oCMSInfo.oSite.sReplaceCMSInfo(oCMSInfo, sStatusValue)
                        sStatusValue = wfCMS.gsEvalContent(oCMSInfo, sStatusValue)
                        'Status ist Detail Daten
                        If InStr(0, sStatusValue, "$DataView_Detail") Then
                            sDVContent = sStatusValue
                        Else
                            sIDs &= oStatusRS.Item(0).sValue & ";"
                            sValues &= sStatusValue & ";"
                        End If
                        oStatusRS.MoveNext()
                    End While
                    sStatusValue = String.Empty
                    If Not String.IsNullOrEmpty(sIDs) Then
                        sIDs = Mid(sIDs, 1, sIDs.Length - 1)
                        sValues = Mid(sValues, 1, sValues.Length - 1)
                    End If
                    ' Without a detail target, all collected statuses are set around the URL build
                    ' and then cleared. The link goes to the target site or group, or else to the
                    ' current site and group.
                    If String.IsNullOrEmpty(sDVContent) Then
                        'Link Status setzen
                        If Not String.IsNullOrEmpty(sIDs) Then
                            wfCMS.gStatusLinkSet(oCMSInfo, sIDs, sValues, gsCStr(lSiteTypeFieldID), gsCStr(lSiteTypeLayoutID))
                        End If
                        If lTargetSiteGroupID <> 0 Or lTargetSiteID <> 0 Then
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, lTargetSiteID, lTargetSiteGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, lTargetSiteGroupID, lTargetSiteID)
                        Else
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, oCMSInfo.lSiteID, oCMSInfo.lGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, oCMSInfo.lGroupID, oCMSInfo.lSiteID)
                        End If
                        'CMS Status löschen
                        If Not String.IsNullOrEmpty(sIDs) Then
                            wfCMS.gStatusLinkClear(oCMSInfo)
                        End If
                    Else
                        ' With a detail target and a target site or group, the href is a
                        ' $DataView_Detail placeholder; e.g. site 10, group 2, field 4, layout 1
                        ' give "$DataView_Detail;10;2;4;1$". Field and layout are added only when
                        ' the field ID is nonzero.
                        If lTargetSiteGroupID <> 0 Or lTargetSiteID <> 0 Then
                            If lSiteTypeFieldID <> 0 Then
                                sParamInclude = "HREF = ""$DataView_Detail;" & lTargetSiteID & ";" & lTargetSiteGroupID & ";" & lSiteTypeFieldID & ";" & lSiteTypeLayoutID & "$"""
                            Else
                                sParamInclude = "HREF = ""$DataView_Detail;" & lTargetSiteID & ";" & lTargetSiteGroupID & "$"""
                            End If
                            wfCMS.gAddLink(oCMSInfo, lTargetSiteGroupID, lTargetSiteID)
                        Else
                            ' Otherwise the evaluated detail value itself becomes the href.
                            sParamInclude = "HREF = """ & sDVContent & """"
                        End If
                    End If
                Case "CMSStatus" 'CMS Status
                    ' The value comes from the link row; only when it is empty and a status ID is
                    ' given is it read from that status.
                    If lStatusValueStatusID <> 0 And sStatusValue = "" Then
                        'CMSStatusValue Achten, dass Status vom Feld!!!! siehe Status
                        sStatusValue = wfCMS.gsStatusGetValue(oCMSInfo, lStatusValueStatusID, False)
                    End If
                    sStatusValue = oCMSInfo.oSite.sReplaceCMSInfo(oCMSInfo, sStatusValue)
                    sStatusValue = wfCMS.gsEvalContent(oCMSInfo, sStatusValue)
                    ' The link's value is compared with the current value of status lID. With link
                    ' value "A" and selected value "B": current "A" sets "B" and lFormatID;
                    ' current "B" sets "A" and lReplFormatID; current "C" sets "A" with the format
                    ' unchanged.
                    If InStr(0, sStatusValue, "$DataView_Detail") = 0 Then
                        lID = glCInt(sParam)
                        sAllStatusValues = wfCMS.gsStatusGetValue(oCMSInfo, lID)
                        'Status steht im Vergleich
                        If sAllStatusValues = sStatusValue Then
                            'Status neu setzen
                            If sSelectedStatusValue <> "" Then
                                sFormat = sSelectedStatusValue
                                If lFormatID <> 0 Then oCMSInfo.lCurrentFormatID = lFormatID
                            Else
                                sFormat = sStatusValue
                            End If
                        Else
                            sFormat = sStatusValue
                            If sSelectedStatusValue = sAllStatusValues Then
                                If lReplFormatID <> 0 Then
                                    oCMSInfo.lCurrentFormatID = lReplFormatID
                                End If
                            End If
                        End If
                        If lID <> 0 Then wfCMS.gStatusLinkSet(oCMSInfo, lID, sFormat, lSiteTypeFieldID, lSiteTypeLayoutID)

                        If lTargetSiteGroupID <> 0 Or lTargetSiteID <> 0 Then
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, lTargetSiteID, lTargetSiteGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, lTargetSiteGroupID, lTargetSiteID)
                        Else
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, oCMSInfo.lSiteID, oCMSInfo.lGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, oCMSInfo.lGroupID, oCMSInfo.lSiteID)
                        End If
                        If lID <> 0 Then wfCMS.gStatusLinkClear(oCMSInfo)
                    Else
                        If lTargetSiteGroupID <> 0 Or lTargetSiteID <> 0 Then
                            If lSiteTypeFieldID <> 0 Then
                                sParamInclude = "HREF = ""$DataView_Detail;" & lTargetSiteID & ";" & lTargetSiteGroupID & ";" & lSiteTypeFieldID & ";" & lSiteTypeLayoutID & "$"""
                            Else
                                sParamInclude = "HREF = ""$DataView_Detail;" & lTargetSiteID & ";" & lTargetSiteGroupID & "$"""
                            End If
                            wfCMS.gAddLink(oCMSInfo, lTargetSiteGroupID, lTargetSiteID)
                        Else
                            ' Without a target site or group, the detail value itself is the href.
                            sParamInclude = "HREF = """ & sStatusValue & """"
                        End If
                    End If
                Case "DelCMSStatus" 'CMS Status löschen
                    ' Here sStatusValue is the raw value from the link row, not evaluated. The
                    ' status is emptied just for the URL build and cleared again afterwards.
                    If InStr(0, sStatusValue, "$DataView_Detail") = 0 Then
                        lID = glCInt(sParam)
                        If lID <> 0 Then wfCMS.gStatusLinkSet(oCMSInfo, lID, String.Empty, lSiteTypeFieldID, lSiteTypeLayoutID)
                        If lTargetSiteGroupID <> 0 Or lTargetSiteID <> 0 Then
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, lTargetSiteID, lTargetSiteGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, lTargetSiteGroupID, lTargetSiteID)
                        Else
                            sParamInclude = "HREF = """ & FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsActionCMS(oCMSInfo, oCMSInfo.lSiteID, oCMSInfo.lGroupID, bSSL) & """"
                            wfCMS.gAddLink(oCMSInfo, oCMSInfo.lGroupID, oCMSInfo.lSiteID)
                        End If
                        If lID <> 0 Then wfCMS.gStatusLinkClear(oCMSInfo)
                    End If
            End Select
            ' Mode and language are restored, so later content and the image queries below use the
            ' caller's values.
            oCMSInfo.sMode = sMode
            oCMSInfo.sLanguage = sLanguage

            'Bild
            Dim oRS As FastRecordset = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, "Image,Tooltip,Height,Width,Align,VSpace,HSpace,ImageGroupID", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage) & " AND UseType=0")
            Dim bNoDataFound As Boolean = False
            If oRS.EOF Then
                bNoDataFound = True
            ElseIf oRS(0).sValue.Length = 0 Then
                bNoDataFound = True
            End If
            If bNoDataFound Then
                If oCMSInfo.sLanguage <> oCMSInfo.sLanguageInternal Then
                    oRS = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, "Image,Tooltip,Height,Width,Align,VSpace,HSpace,ImageGroupID", "tdCMSImages", "ContentID=" & lContentID & " AND UseType=0 AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal))
                End If
            End If
            ' The flag is reset and evaluated again after the anchor is opened.
            bNoDataFound = False
            If Not oRS.EOF Then
                ' A non-empty tooltip becomes the anchor's Title attribute.
                If oRS(1).sValue.Length > 0 Then
                    If oRS.Fields(1).sValue <> "" Then
                        sTitle = " Title=""" & oRS.Fields(1).sValue & """"
                    Else
                        sTitle = String.Empty
                    End If
                End If
            End If

            If sParamInclude <> "" Then
                oFS.bAppend("<A " & sTitle & sParamInclude & sShopParam & """" & sPopUpString & "$Mouse$ " & sScript & ">")
            End If

            ' With no image, the text is wrapped in the font of the current format, which may be
            ' the link's override; sMouse is cleared so the placeholder gets removed.
            If oRS.EOF Then
                bNoDataFound = True
            ElseIf oRS(0).sValue.Length = 0 Then
                bNoDataFound = True
            End If
            If bNoDataFound Then ' kein Bild
                sFont = oCMSInfo.oFormat.sGetFont(oCMSInfo, oCMSInfo.lCurrentFormatID)
                If sFont <> "" Then oFS.bAppend("<FONT " & sFont & " >")
                oFS.bAppend(sText)
                If sFont <> "" Then oFS.bAppend("</FONT>")
                sMouse = ""
            Else ' Link mit Bild
                ' Rollover needs a second image with UseType 1, looked up with the same language
                ' fallback. The handlers swap between the normal image and that second one.
                sMouse = " onMouseOut = ""gSetImage('$ImageName$','$Image_0$')"" "
                sMouse = sMouse & " onMouseOver = ""gSetImage('$ImageName$','$Image_1$')"" "
                sFileName = FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsGetPathPrefix(oCMSInfo) & oRS.Fields(0).sValue

                sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage) & " AND UseType=1")
                If sImage.Length = 0 Then
                    If oCMSInfo.sLanguage <> oCMSInfo.sLanguageInternal Then
                        sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal) & " AND UseType=1")
                    End If
                End If
                If sImage <> "" Then
                    sImage = FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsGetPathPrefix(oCMSInfo) & sImage
                    sMouse = Replace(sMouse, "$Image_0$", sFileName)
                    sMouse = Replace(sMouse, "$Image_1$", sImage)

                    ' A per-request counter gives each rollover image a distinct name, e.g. a
                    ' stored value of 2 gives "ImageID_3".
                    Dim lOldID As Integer = oCMSInfo.oCMSInfos.lProp("TEMP_ImageName")
                    lOldID = lOldID + 1
                    oCMSInfo.oCMSInfos.Prop("TEMP_ImageName") = lOldID

                    sImageName = "ImageID_" & lOldID
                    sMouse = Replace(sMouse, "$ImageName$", sImageName)
                    sImageName = " Name=""" & sImageName & """ "
                Else
                    sMouse = ""
                    sImageName = ""
                End If

                oFS.bAppend("<IMG SRC=""")
                oFS.bAppend(FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsGetPathPrefix(oCMSInfo) & oRS.Fields(0).sValue & """")
                oFS.bAppend("ALT=""" & oRS.Fields(1).sValue & """")
                oFS.bAppend(sImageName)

                ' A nonzero image group ID supplies its own HTML instead of the stored height and
                ' width.
                If oRS.Item(7).lValue <> 0 Then
                    oFS.bAppend(ImageGroups.sGetHTML(oCMSInfo.oClientInfo, oRS.Item(7).lValue))
                Else
                    If oRS.Fields(2).sValue <> "" Then oFS.bAppend(" height=""" & oRS.Fields(2).sValue & """")
                    If oRS.Fields(3).sValue <> "" Then oFS.bAppend(" width=""" & oRS.Fields(3).sValue & """")
                End If
                If oRS.Fields(4).sValue <> "" Then oFS.bAppend(" Align=""" & oRS.Fields(4).sValue & """")
                If oRS.Fields(5).sValue <> "" Then oFS.bAppend(" vSpace=""" & oRS.Fields(5).sValue & """")
                If oRS.Fields(6).sValue <> "" Then oFS.bAppend(" hSpace=""" & oRS.Fields(6).sValue & """")
                oFS.bAppend(" BORDER=""0"">")
                oFS.bAppend("</IMG>")
            End If
            ' The closing tag is appended in every case.
            oFS.bAppend("</A>" & vbCrLf)
            ' Restores the caller's format, undoing the FormatID and ReplFormatID overrides.
            oCMSInfo.lCurrentFormatID = lCurrentFormatID

            sHTML = oFS.sString

            ' Mouse handlers are kept only when scripting is enabled and a rollover image exists;
            ' the script file they call is then registered.
            If sMouse <> "" And oCMSInfo.bUseScript Then
                sHTML = Replace(sHTML, "$Mouse$", sMouse)
                wfCMS.gbAddScriptInclude(oCMSInfo, "/CMS/Scripts/Default.js")
            Else
                sHTML = Replace(sHTML, "$Mouse$", "")
            End If

            ' The link's own script include is registered independently of the rollover.
            If sScriptInclude <> "" Then wfCMS.gbAddScriptInclude(oCMSInfo, sScriptInclude)

            Return sHTML

        Catch ex As Exception
            gsGetContent = ""
            ' Any error is rethrown with the content ID in the message.
            Throw New wfAppException("Fehler bei Content Link (" & lContentID & "):" & ex.Message)
        End Try
    End Function

End Class
