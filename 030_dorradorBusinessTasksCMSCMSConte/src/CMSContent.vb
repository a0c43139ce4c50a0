' Renders four kinds of CMS page content (checkbox, combo box, nested detail layout and event
' output), each as a class implementing ICMSContentTypeClass.gsGetContent. Every gsGetContent
' casts the untyped info object to ASPCMSInfo, reads the configuration row for the given
' ContentID, turns it into an HTML string and wraps any failure in a wfAppException that names the
' content ID. The renderers share state through that ASPCMSInfo: they read and write oCMSInfos
' properties, register script includes, and temporarily change lCurrentGroupID or sTransferHTML,
' restoring the old value once their own output is built.
#Region "Imports"

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendSystem.AspCalendar

#End Region

#Region "Checkbox"

Public Class CheckboxPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Builds one checkbox INPUT tag from the tdCMSCheckboxs row for lContentID, with field
    ''' settings from tdCMSSiteTypeFields joined in. If there is no row, every setting stays empty
    ''' and the result is a bare unnamed checkbox tag.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent


        Dim sInternalName As String = ""
        Dim sStatusName As String = ""
        Dim oInfoASPCMS As ASPCMSInfo
        Dim oFastString As FastString
        Dim oRs As Recordset
        Dim sInternalNameIndi As String = ""
        Dim sScript As String = ""
        Dim sScriptInclude As String = ""
        Dim sValue As String = ""
        Dim sValueField As String = ""
        Dim sValueFix As String = ""
        Dim sReturn As String = ""
        Dim sTabIndex As String = ""
        Dim lFormatID As Integer = 0

        Try
            oInfoASPCMS = CType(oInfo, ASPCMSInfo)

            oRs = DataMethods.grsGetDBRecordset(oInfoASPCMS.oClientInfo, "*", _
                                            "tdCMSCheckboxs left outer join tdCMSSiteTypeFields " & _
                                            "on tdCMSCheckboxs.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", _
                                            "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
            If Not oRs.EOF Then
                sInternalName = oRs.Fields("InternalName").sValue
                sStatusName = oRs.Fields("InternalNameExtensionStatus").sValue
                sInternalNameIndi = oRs.Fields("NameIndividual").sValue
                sScript = oRs.Fields("Script").sValue
                sScriptInclude = oRs.Fields("ScriptInclude").sValue
                sValueField = oRs.Fields("ValueField").sValue
                sValueFix = oRs.Fields("ValueFix").sValue
                sTabIndex = oRs.Fields("TabIndex").sValue
                lFormatID = oRs.Fields("FormatID").lValue
            End If
            oRs.Close()

            'Name eventuell erweitern:
            sValue = sInternalName
            ' An individual name either fills the @Internal@ placeholder inside the configured
            ' name or replaces the whole name.
            If sInternalNameIndi <> "" Then
                If StringFunctions.InStr(0, sInternalName, "@Internal@") > 0 Then
                    sInternalName = StringFunctions.Replace(sInternalName, "@Internal@", sInternalNameIndi)
                Else
                    sInternalName = sInternalNameIndi
                End If
            End If

            ' With a ValueField, the checked state comes from a CMS info property. Each
            ' @UserAttribute,...@ marker is replaced by the part of the expanded name from a fixed
            ' position on (9 or 19).
            If sValueField <> "" Then
                If StringFunctions.InStr(0, sValueField, "@UserAttribute,1000@") > 0 Then
                    sValueField = StringFunctions.Replace(sValueField, "@UserAttribute,1000@", StringFunctions.Mid(sInternalName, 9))
                End If
                If StringFunctions.InStr(0, sValueField, "@UserAttribute,2010@") > 0 Then
                    sValueField = StringFunctions.Replace(sValueField, "@UserAttribute,2010@", StringFunctions.Mid(sInternalName, 19))
                End If

                ' @InternalName@ reads the property "Temp" plus the expanded name. Any other
                ' ValueField is used as a property name with its first and last character removed
                ' by Mid(…, 2, Len-2).
                If sValueField = "@InternalName@" Then
                    sReturn = oInfoASPCMS.oCMSInfos.sProp("Temp" & sInternalName, "")
                Else
                    sReturn = oInfoASPCMS.oCMSInfos.sProp((StringFunctions.Mid(sValueField, 2, StringFunctions.Len(sValueField) - 2)), "")
                End If

                ' Falls back to ValueFix when the property is empty. A ValueFix starting with
                ' $CMSInfo: is resolved through the site's CMS info replacement first.
                If sReturn = "" Then
                    If StringFunctions.Left(sValueFix, 9) = "$CMSInfo:" Then
                        sReturn = oInfoASPCMS.oSite.sReplaceCMSInfo(oInfoASPCMS, sValueFix)
                    Else
                        sReturn = sValueFix
                    End If
                End If
            Else
                ' Without a ValueField, the fixed value is used directly, with @NameExtension@
                ' replaced by the current status value when a status is configured.
                If sStatusName <> "" Then
                    sReturn = StringFunctions.Replace(sValueFix, "@NameExtension@", ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True))
                Else
                    sReturn = sValueFix
                End If
            End If

            ' "on" and any casing of "true" are turned into "-1", the single value that marks the
            ' box as checked below.
            If sReturn = "on" Or StringFunctions.LCase(sReturn) = "true" Then
                sReturn = "-1"
            End If

            oFastString = New FastString()
            oFastString.bAppend("<INPUT ")

            ' When a status is configured, ID and NAME get the current status value appended, so
            ' the same content can render different field names per status.
            If sStatusName <> "" Then
                If sInternalName <> "" Then
                    oFastString.bAppend(" ID=""" & sInternalName & ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True) & """ ")
                    oFastString.bAppend(" NAME=""" & sInternalName & ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True) & """ ")
                    ' Stores -1 under "TEMPNoCache" plus the content ID, because the output now
                    ' depends on a status value.
                    oInfoASPCMS.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                End If
            Else
                If sInternalName <> "" Then
                    oFastString.bAppend(" ID=""" & sInternalName & """ ")
                    oFastString.bAppend(" NAME=""" & sInternalName & """ ")
                End If
            End If

            oFastString.bAppend(" Type=""Checkbox"" ")
            If sTabIndex <> "" Then
                oFastString.bAppend(" tabindex=""" & sTabIndex & """ ")
            End If
            ' Any value other than "-1" is written into the tag text unchanged, for example "0" or
            ' an attribute fragment.
            If sReturn = "-1" Then
                oFastString.bAppend(" Checked ")
            Else
                oFastString.bAppend(sReturn)
            End If
            oFastString.bAppend(" ")

            If sScript <> "" Then
                ' In the script, $1 becomes the expanded name and $NameExt$ becomes the status
                ' value. Both are substituted before the script is appended inside the tag.
                sScript = StringFunctions.Replace(sScript, "$1", sInternalName)
                sScript = StringFunctions.Replace(sScript, "$NameExt$", ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True))

                oFastString.bAppend(StringFunctions.vbCrLf() & sScript)
            End If

            ' A positive FormatID adds the attributes returned by the format object inside the
            ' tag.
            If lFormatID > 0 Then
                oFastString.bAppend(" ")
                oFastString.bAppend(oInfoASPCMS.oFormat.sGetFormat(oInfoASPCMS, lFormatID))
            End If

            oFastString.bAppend(">" & StringFunctions.vbCrLf())
            oFastString.bAppend("</INPUT>" & StringFunctions.vbCrLf())

            ' The script include is registered on the shared info object, not written into this
            ' checkbox's HTML.
            If sScriptInclude <> "" Then
                ASPCMSFunctions.gbAddScriptInclude(oInfoASPCMS, sScriptInclude)
            End If

            gsGetContent = oFastString.sString
        Catch oExc As Exception
            gsGetContent = ""

            Throw New wfAppException("Fehler bei Content Checkbox (" & lContentID & "):" & oExc.Message)
        End Try

    End Function


End Class


#End Region

#Region "Combo"

Public Class ComboPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Builds a select box from the tdCMSCombo row for lContentID. A Combo definition produces a
    ''' data-driven combo. Otherwise a list combo is built from ";"-separated ListValue/ListDesc
    ''' strings.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

        Dim sInternalName As String = ""
        Dim sValueField As String = ""
        Dim sValueFix As String = ""
        Dim sCombo As String = ""
        Dim sListDesc As String = ""
        Dim sListValue As String = ""
        Dim sParam As String = ""
        Dim bNullAllowed As Boolean
        Dim sInternalNameTemp As String = ""
        Dim sDisabled As String = ""
        Dim sStatusName As String = ""
        Dim sStatusValue As String = ""
        Dim sInternalNameIndi As String = ""
        Dim sScript As String = ""
        Dim sScriptInclude As String = ""
        Dim lParamStatusID As Integer
        Dim oInfoASPCMS As ASPCMSInfo
        Dim oFastString As FastString
        Dim oRs As Recordset
        Dim sReturn As String = ""
        Dim sNullEntry As String = ""
        Dim sTabIndex As String = ""
        Dim lEncryptID As Integer
        Dim lFormatID As Integer = 0
        Dim sUserCombo As String = ""

        Try
            oInfoASPCMS = CType(oInfo, ASPCMSInfo)

            oRs = DataMethods.grsGetDBRecordset(oInfoASPCMS.oClientInfo, "*", _
                                            "tdCMSCombo left outer join tdCMSSiteTypeFields " & _
                                            "on tdCMSCombo.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", _
                                            "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
            If Not oRs.EOF Then
                sInternalName = oRs.Fields("InternalName").sValue
                sValueField = oRs.Fields("ValueField").sValue
                sValueFix = oRs.Fields("ValueFix").sValue
                sCombo = oRs.Fields("Combo").sValue
                sListDesc = oRs.Fields("ListDesc").sValue
                sListValue = oRs.Fields("ListValue").sValue
                sParam = oRs.Fields("Param").sValue
                bNullAllowed = oRs.Fields("NullAllowed").bValue
                sStatusName = oRs.Fields("InternalNameExtensionStatus").sValue
                sInternalNameIndi = oRs.Fields("NameIndividual").sValue
                sScript = oRs.Fields("Script").sValue
                sScriptInclude = oRs.Fields("ScriptInclude").sValue
                sNullEntry = oRs.Fields("NullEntry").sValue
                lParamStatusID = oRs.Fields("ParamStatusID").lValue
                sTabIndex = oRs.Fields("TabIndex").sValue
                lEncryptID = oRs.Fields("EncryptStatusID").lValue
                lFormatID = oRs.Fields("FormatID").lValue
                sUserCombo = oRs.Fields("UserCombo").sValue
            End If
            oRs.Close()

            ' Param is resolved in order: the Param column, then the value of the
            ' InternalNameExtensionStatus status, then the value of ParamStatusID. CMS info
            ' placeholders in the result are replaced afterwards.
            If sParam = "" And sStatusName <> "" Then
                sParam = ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True)
            End If

            If sParam = "" Then
                'Versuchen, Param aus Status zu bekommen
                sParam = ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, lParamStatusID)
            End If
            sParam = oInfoASPCMS.oSite.sReplaceCMSInfo(oInfoASPCMS, sParam)

            ' sInternalNameTemp keeps the name before expansion. The permission comments that wrap
            ' the control use that original name.
            sInternalNameTemp = sInternalName

            'Name eventuell erweitern:
            If sInternalNameIndi <> "" Then
                If StringFunctions.InStr(0, sInternalName, "@Internal@") > 0 Then
                    sInternalName = StringFunctions.Replace(sInternalName, "@Internal@", sInternalNameIndi)
                Else
                    sInternalName = sInternalNameIndi
                End If
            End If

            ' sDisabled is the name passed as the control name to the combo writers. It starts as
            ' the expanded name and gets the status value appended further down.
            sDisabled = sInternalName

            oFastString = New FastString()

            If sValueField <> "" Then
                If StringFunctions.InStr(0, sValueField, "@UserAttribute,1000@") > 0 Then
                    sValueField = StringFunctions.Replace(sValueField, "@UserAttribute,1000@", StringFunctions.Mid(sInternalName, 9))
                End If
                If StringFunctions.InStr(0, sValueField, "@UserAttribute,2010@") > 0 Then
                    sValueField = StringFunctions.Replace(sValueField, "@UserAttribute,2010@", StringFunctions.Mid(sInternalName, 19))
                End If

                ' Same value lookup as the checkbox: a Temp-prefixed property for @InternalName@,
                ' otherwise the ValueField without its first and last character.
                If sValueField = "@InternalName@" Then
                    sReturn = oInfoASPCMS.oCMSInfos.sProp("Temp" & sInternalName, "")
                Else
                    sReturn = oInfoASPCMS.oCMSInfos.sProp((StringFunctions.Mid(sValueField, 2, StringFunctions.Len(sValueField) - 2)), "")
                End If

                If sReturn = "" Then
                    If StringFunctions.Left(sValueFix, 9) = "$CMSInfo:" Then
                        sReturn = oInfoASPCMS.oSite.sReplaceCMSInfo(oInfoASPCMS, sValueFix)
                    Else
                        sReturn = sValueFix
                    End If
                End If
            Else
                ' A $DataView fixed value with no individual name becomes the internal name passed
                ' to the writer. In that case sReturn stays empty, so no preselected value is
                ' passed.
                If StringFunctions.Left(sValueFix, 9) = "$DataView" And sInternalNameIndi.Length = 0 Then
                    sInternalName = sValueFix
                Else
                    If StringFunctions.Left(sValueFix, 9) = "$CMSInfo:" Then
                        sReturn = oInfoASPCMS.oSite.sReplaceCMSInfo(oInfoASPCMS, sValueFix)
                    Else
                        sReturn = sValueFix
                    End If
                End If
            End If


            'CMS Permission anzeigen
            If sInternalNameTemp <> "" Then
                ' An empty value selects the "new" permission comment, otherwise the "change" one.
                ' sReturn is not changed before the matching end comment, so start and end always
                ' pair up.
                If sReturn = "" Then
                    oFastString.bAppend(oInfoASPCMS.wfCommentPermissionNewStart(sInternalNameTemp))
                Else
                    oFastString.bAppend(oInfoASPCMS.wfCommentPermissionChangeStart(sInternalNameTemp))
                End If
            End If

            If sStatusName <> "" Then
                If sInternalName <> "" Then
                    sStatusValue = ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, DataTypeFunctions.glCInt(sStatusName), True, True)
                    ' If the numeric status lookup gives nothing, the status is looked up again by
                    ' its name string.
                    If sStatusValue = "" Then
                        sStatusValue = ASPCMSFunctions.gsStatusGetValue(oInfoASPCMS, sStatusName)
                    End If
                    sDisabled = sInternalName & sStatusValue

                    ' Stores the same -1 TEMPNoCache entry for this content ID as the checkbox
                    ' does when the name depends on a status.
                    oInfoASPCMS.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                End If
            End If

            sCombo = oInfoASPCMS.oSite.sReplaceCMSInfo(oInfoASPCMS, sCombo)

            If sTabIndex <> "" Then
                ' Tabindex is put before the configured script and format attributes after it. The
                ' combined string is passed to the writers as the extra attribute text.
                sScript = " tabindex=""" & sTabIndex & """ " & sScript
            End If
            If lFormatID > 0 Then
                sScript = sScript & " " & oInfoASPCMS.oFormat.sGetFormat(oInfoASPCMS, lFormatID)
            End If

            ' A positive EncryptStatusID appends $CMSStatusEncryptStart$ and $CMSStatusEncryptEnd$
            ' markers with the ID to the internal name. gsEncryptStatusValues processes the
            ' finished HTML below.
            If lEncryptID > 0 Then
                sInternalName = sInternalName & " $CMSStatusEncryptStart$" & lEncryptID & "$CMSStatusEncryptEnd$"
            End If

            ' The null entry text is translated before it is passed to the combo writers.
            If sNullEntry <> "" Then
                sNullEntry = ASPCMSFunctions.gsTranslatePortal(oInfoASPCMS, sNullEntry)
            End If
            If sCombo <> "" Then
                oFastString.bAppend(AspCombo.gsWriteDataCombo(oInfoASPCMS.oClientInfo, sDisabled, sCombo, sScript, sParam, sReturn, bNullAllowed, sNullEntry, sInternalName, oInfoASPCMS.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfoASPCMS, ASPCMSInfo.wfEnumTranslationCategory.CMSContent, CStr(lContentID))))
            Else
                ' A UserCombo is passed, together with the list strings, to gbGetUserComboValues
                ' before the list combo is written.
                If sUserCombo <> "" Then
                    AspCombo.gbGetUserComboValues(oInfoASPCMS.oClientInfo, sUserCombo, sParam, sListDesc, sListValue)
                End If
                oFastString.bAppend(AspCombo.gsWriteListCombo(oInfoASPCMS.oClientInfo, sDisabled, sListValue, sListDesc, sScript, sReturn, ";", sInternalName, oInfoASPCMS.sLanguage, ASPCMSFunctions.gsTranslationCategory(oInfoASPCMS, ASPCMSInfo.wfEnumTranslationCategory.CMSContent, CStr(lContentID))))
            End If

            If sInternalNameTemp <> "" Then
                If sReturn = "" Then
                    oFastString.bAppend(oInfoASPCMS.wfCommentPermissionNewEnd(sInternalNameTemp))
                Else
                    oFastString.bAppend(oInfoASPCMS.wfCommentPermissionChangeEnd(sInternalNameTemp))
                End If
            End If
            If sScriptInclude <> "" Then
                ASPCMSFunctions.gbAddScriptInclude(oInfoASPCMS, sScriptInclude)
            End If

            sScript = oFastString.sString

            ' This runs on the complete output, after all parts are appended, so markers anywhere
            ' in the HTML go through it.
            sScript = ASPCMSFunctions.gsEncryptStatusValues(sScript)

            gsGetContent = sScript
        Catch oExc As Exception
            gsGetContent = ""

            Throw New wfAppException("Fehler bei Content Combo (" & lContentID & "):" & oExc.Message)
        End Try


    End Function

End Class

#End Region

#Region "LayoutPage"

Public Class DetailLayoutPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Renders a nested layout: it reads LayoutID, SiteTypeID and AbsoluteGroup for the content. It
    ''' returns an empty string if there is no row or the LayoutID is not positive.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oInfoASPCMS As ASPCMSInfo
        Dim oFastString As FastString
        Dim oRs As FastRecordset
        Dim lLayoutID As Integer
        Dim lSiteTypeID As Integer
        Dim lGroupID As Integer
        Dim lOldGroupID As Integer

        Try
            oInfoASPCMS = CType(oInfo, ASPCMSInfo)
            oFastString = New FastString

            oRs = DataMethods.gfrsGetFastRecordset(oInfoASPCMS.oClientInfo, "tdCMSDetailLayouts.LayoutID,SiteTypeID,AbsoluteGroup", _
                                        "tdCMSDetailLayouts inner join tdCMSLayouts on tdCMSDetailLayouts.LayoutID = tdCMSLayouts.LayoutID", _
                                        "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)

            If Not oRs.EOF Then
                lLayoutID = oRs.Fields(0).lValue
                lSiteTypeID = oRs.Fields(1).lValue
                lGroupID = oRs.Fields(2).lValue
            End If

            'Layout holen:
            If lLayoutID > 0 Then
                ' The site type is initialised before the design is fetched, so the layout renders
                ' against that site type.
                oInfoASPCMS.oSite.bInitSiteType(oInfoASPCMS, 0, lSiteTypeID)

                ' The current group is saved and, if AbsoluteGroup is non-zero, replaced only
                ' while the design is built. It is then put back so content rendered later sees
                ' the original group. A zero group keeps the caller's group.
                lOldGroupID = oInfoASPCMS.lCurrentGroupID

                If lGroupID <> 0 Then
                    oInfoASPCMS.lCurrentGroupID = lGroupID
                End If

                ' The nested design uses the caller's current format ID.
                oFastString.bAppend(oInfoASPCMS.oDesign.sGetDesign(oInfoASPCMS, lLayoutID, oInfoASPCMS.lCurrentFormatID))

                oInfoASPCMS.lCurrentGroupID = lOldGroupID
            End If

            gsGetContent = oFastString.sString
        Catch oExc As Exception
            gsGetContent = ""

            Throw New wfAppException("Fehler bei Content Layout (" & lContentID & "):" & oExc.Message)
        End Try

    End Function
End Class

#End Region

#Region "EventPage"

Public Class EventPage
    Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Runs a named CMS content event and returns the HTML the event handler leaves in
    ''' sTransferHTML. It returns an empty string when no event row exists or the event name is
    ''' empty.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

        Dim oInfoASPCMS As ASPCMSInfo
        Dim oRs As Recordset
        Dim sEventName As String
        Dim sErr As String = ""
        Dim sGlobalTransferHTML As String
        Dim sContent As String

        Try
            oInfoASPCMS = CType(oInfo, ASPCMSInfo)

            oRs = DataMethods.grsGetDBRecordset(oInfoASPCMS.oClientInfo, "*", "tdCMSContentEvent", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)

            If oRs.EOF Then
                oRs.Close()
                Return ""
            End If

            sEventName = oRs("EventName").sValue
            oRs.Close()
            If sEventName = "" Then
                'dann halt nichts
                Return ""
            End If

            ' Events return their HTML through the shared sTransferHTML. Its previous value is
            ' saved and restored on both success and failure, so the surrounding page keeps
            ' it. It is cleared first, so the event starts from an empty value.
            sGlobalTransferHTML = oInfoASPCMS.sTransferHTML
            oInfoASPCMS.sTransferHTML = ""

            ' The content ID is passed as a string and the whole info object is handed to the
            ' handler. A false result is logged and gives an empty string instead of an exception.
            If Not SysEvents.gbRaiseAfterEventObject(oInfoASPCMS.oClientInfo, "CMSContentEvent", sEventName, DataTypeFunctions.Str(lContentID), oInfo, sErr) Then
                oInfoASPCMS.oClientInfo.LogSysEvent("Fehler CMSEvent " & sEventName & ": " & sErr)
                oInfoASPCMS.sTransferHTML = sGlobalTransferHTML
                Return ""
            End If
            ' The event's output is read before the caller's saved value is put back into
            ' sTransferHTML.
            sContent = oInfoASPCMS.sTransferHTML
            oInfoASPCMS.sTransferHTML = sGlobalTransferHTML

            Return sContent

        Catch oExc As Exception
            gsGetContent = ""

            Throw New wfAppException("Fehler bei Content Event (" & lContentID & "):" & oExc.Message)
        End Try
    End Function
End Class

#End Region
