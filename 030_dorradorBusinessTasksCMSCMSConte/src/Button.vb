' Two CMS content types render HTML fragments. Each takes an ASPCMSInfo passed as Object and a
' content id through ICMSContentTypeClass.gsGetContent. ButtonPage reads one button row and its
' language-specific images, then builds an INPUT tag with its type, name, label or image, a click
' script and optional format attributes, and registers the script includes that the click script
' calls. CalenderPage reads one calendar configuration row and picks the date to show. It has a
' month renderer produce HTML full of marker tokens, then swaps those markers for formats and
' per-day links. Both write shared state on the info object (script includes, current format id,
' status links, a cache flag), and both rethrow any failure as a wfAppException that names the
' content id.
Option Explicit On

Imports System.Web

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes
Imports dorrador.FrontendApp.CMS.ASPCMS

''' <summary>
''' Renders a button content element as a single INPUT tag, optionally preceded by an empty FORM
''' element.
''' </summary>
Public Class ButtonPage : Implements ICMSContentTypeClass

''' <summary>
''' Builds the tag in a FastString in a fixed order: type, tabindex, id and name, value or image
''' source, onclick script, custom script, format attributes. The click action is built only for
''' targets that pass a View permission check.
''' </summary>
Public Overloads Function gsGetContent(ByVal oInfo As Object, _
                                       ByVal lContentID As Int32) As String Implements ICMSContentTypeClass.gsGetContent

    Dim sContent As String
    Dim sButtonText As String = ""
    Dim sSiteTypeFieldName As String = ""
    Dim sImageNameOut As String = ""
    Dim lObjectType As Int32
    Dim lImageID As Int32
    Dim sScriptAfterRender As String
    Dim ofsButtonInfos As FastString
    Dim orsButtons As Recordset
    Dim sImageName As String
    Dim sImageNameMouseover As String
    Dim sAction As String = ""
    Dim sOnclick As String = ""
    Dim sScript As String = ""
    Dim sName As String = ""
    Dim sScriptInclude As String = ""
    Dim lOnclick As Int32
    Dim sNameIndividual As String = ""
    Dim lSiteID As Int32
    Dim lSiteGroupID As Int32
    Dim lReturnStatus As Int32
    Dim sScriptPage As String = ""
    Dim bExpectChange As Boolean
    Dim sLeft As String = ""
    Dim sWidth As String = ""
    Dim [sTop] As String = ""
    Dim sHeight As String = ""
    Dim sPopupFeatures As String = ""
    Dim sOnClickEvent As String = ""
    Dim sTargetfield As String = ""
    Dim sTabIndex As String = ""
    Dim lCustomFormatID As Int32 = 0
    Dim sColor As String = String.Empty
    Dim bAuthorized As Boolean = False

    Try

        With CType(oInfo, ASPCMSInfo)

            ' The normal image (UseType 0) is looked up for the display language first. If none
            ' exists and the internal language differs, the internal language's image is used
            ' instead.
            sImageName = gsGetDBValue(.oClientInfo, "Image", "tdCMSImages", "UseType=0 AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(.sLanguage), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sImageName = "" And .sLanguageInternal <> .sLanguage Then
                sImageName = gsGetDBValue(.oClientInfo, "Image", "tdCMSImages", "UseType=0 AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(.sLanguageInternal), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            End If
            ' The mouseover image (UseType 1) uses the same language fallback as the normal image.
            sImageNameMouseover = gsGetDBValue(.oClientInfo, "Image", "tdCMSImages", "UseType=1 AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(.sLanguage), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sImageNameMouseover = "" And .sLanguageInternal <> .sLanguage Then
                sImageNameMouseover = gsGetDBValue(.oClientInfo, "Image", "tdCMSImages", "UseType=1 AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(.sLanguageInternal), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            End If
            lObjectType = CInt(gsGetDBValue(.oClientInfo, "ContentTypeID", "tdCMSContents", "ContentID=" & lContentID, "0", PublicEnums.wfEnumDataSources.wfDataSourceData))
            ' The left outer join keeps buttons that have no site type field. Only the first
            ' returned row is read below; with no row, every setting keeps its initial value.
            orsButtons = grsGetDBRecordset(.oClientInfo, _
                                           "*", _
                                           "tdCMSButtons left outer join tdCMSSiteTypeFields on tdCMSButtons.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", _
                                           "ContentID=" & lContentID, _
                                           "", _
                                           "", _
                                           PublicEnums.wfEnumDataSources.wfDataSourceData)

            If Not orsButtons.EOF Then
                sSiteTypeFieldName = orsButtons.Fields("InternalName").sValue
                sButtonText = orsButtons.Fields("ButtonDesc").sValue
                ' The ActionType column decides the primitive input type (button, submit or reset)
                ' when no image is configured.
                lImageID = orsButtons.Fields("ActionType").lValue
                sScript = orsButtons.Fields("Script").sValue
                sColor = orsButtons.Fields("InternalNameExtensionStatus").sValue
                lOnclick = orsButtons.Fields("onClickEvent").lValue
                lSiteID = orsButtons.Fields("TargetSite").lValue
                sTargetfield = orsButtons.Fields("TargetField").sValue
                lReturnStatus = orsButtons.Fields("ReturnStatus").lValue
                sNameIndividual = orsButtons.Fields("NameIndividual").sValue
                sScriptInclude = orsButtons.Fields("ScriptInclude").sValue
                lSiteGroupID = orsButtons.Fields("TargetSiteGroup").lValue
                sLeft = orsButtons.Fields("PopupLeft").sValue
                sWidth = orsButtons.Fields("PopupWidth").sValue
                [sTop] = orsButtons.Fields("PopupTop").sValue
                sHeight = orsButtons.Fields("PopupHeight").sValue
                sTabIndex = orsButtons.Fields("TabIndex").sValue
                lCustomFormatID = orsButtons.Fields("FormatID").lValue
                bExpectChange = orsButtons.Fields("ChangeSSL").bValue
            End If

            sImageNameOut = sSiteTypeFieldName
            ' An individual name, when set, replaces the site type field's internal name as the
            ' element's id and name.
            If sNameIndividual <> "" Then
                sSiteTypeFieldName = sNameIndividual
            End If
            ofsButtonInfos = New FastString

            ofsButtonInfos.bAppend("<INPUT ")

            ' Without an image, the type comes from the action type. A value that matches none of
            ' the three cases writes no Type attribute at all.
            If sImageName = "" Then
                'primitive button
                Select Case lImageID
                    Case CMSEnumImageType.PrimitiveButton
                        ofsButtonInfos.bAppend(" Type=""BUTTON"" ")
                    Case CMSEnumImageType.Submit
                        ofsButtonInfos.bAppend(" Type=""SUBMIT"" ")
                    Case CMSEnumImageType.Reset
                        ofsButtonInfos.bAppend(" Type=""RESET"" ")
                End Select
            Else
                'button by image
                ofsButtonInfos.bAppend(" Type=""IMAGE"" ")
            End If

            If sTabIndex <> "" Then
                ofsButtonInfos.bAppend(" tabindex=""" & sTabIndex & """")
            End If

            ' Fallback name built from the content's type id; for example, content type 7 gives
            ' "cmdCType7".
            If sSiteTypeFieldName = "" Then
                sSiteTypeFieldName = "cmdCType" & lObjectType
            End If

            If sColor <> "" Then
                If sSiteTypeFieldName <> "" Then
                    ' The name gets a suffix taken from the status value whose id is stored in
                    ' InternalNameExtensionStatus, so the same button can render with different
                    ' ids under different status values.
                    sSiteTypeFieldName = sSiteTypeFieldName & gsStatusGetValue(oInfo, glCInt(sColor), True, True)
                    ofsButtonInfos.bAppend(" ID=""" & sSiteTypeFieldName & """ ")
                    ofsButtonInfos.bAppend(" NAME=""" & sSiteTypeFieldName & """ ")

                    ' The rendered id now depends on the current status, so a TEMPNoCache flag
                    ' keyed by this content id is set to -1.
                    .oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                End If
            Else
                If sSiteTypeFieldName <> "" Then
                    ofsButtonInfos.bAppend(" ID=""" & sSiteTypeFieldName & """ ")
                    ofsButtonInfos.bAppend(" NAME=""" & sSiteTypeFieldName & """ ")
                End If
            End If

            If sImageName = "" Then
                'button by constant text
                sButtonText = gsTranslatePortal(oInfo, sButtonText, lContentID, ASPCMSInfo.wfEnumTranslationCategory.CMSByID)

                ofsButtonInfos.bAppend(" VALUE=""" & sButtonText & """")

            Else
                ' The stored image name is made into a usable path with the shared path prefix.
                ' The prefixed value is also what the onmouseout handler restores.
                sImageName = gsGetPathPrefix(oInfo) & sImageName
                ofsButtonInfos.bAppend(" SRC=""" & sImageName & """")

                ' Mouseover

                If sImageNameMouseover.Length > 0 Then
                    sImageNameMouseover = gsGetPathPrefix(oInfo) & sImageNameMouseover
                    ' The hover handlers swap the image's src to the mouseover image and back to
                    ' the normal image.
                    ofsButtonInfos.bAppend(" onmouseout=""this.src='" & sImageName & "'"" onmouseover=""this.src='" & sImageNameMouseover & "'""")
                End If

            End If


            ofsButtonInfos.bAppend(" ")

            ' A target site produces an action URL only if the View permission check with 5100
            ' succeeds; otherwise sAction stays empty.
            If lSiteID <> 0 Then

                If lSiteID <> 0 Then
                    bAuthorized = gbCheckPermission(oInfo, lSiteID, _
                                                    5100, _
                                                    BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.View)
                End If

                If bAuthorized Then
                    sAction = gsActionCMS(oInfo, lSiteID, 0, bExpectChange)
                End If
            End If

            ' The site group is checked after the site. If both are set and the group passes, the
            ' group's action replaces the site's. If the group fails, the site's action from above
            ' is kept.
            If lSiteGroupID <> 0 Then

                If lSiteGroupID <> 0 Then
                    bAuthorized = gbCheckPermission(oInfo, lSiteGroupID, _
                                                    5000, _
                                                    BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.View)
                End If

                If bAuthorized Then
                    sAction = gsActionCMS(oInfo, 0, lSiteGroupID, bExpectChange)
                End If
            End If

            ' The refresh key is appended and then resolved by gsReplaceRefreshKey, so every
            ' action URL ends with the current refresh value, even when the URL itself is empty.
            sAction = sAction & .wfRefreshKey

            sAction = gsReplaceRefreshKey(oInfo, sAction)

            ' Any onclick value not matched below leaves sOnclick empty, so the button gets no
            ' click handler.
            Select Case lOnclick
                Case CMSEnumButtonOnClickEvent.GotoSite
                    ' The modal variant only fires for a target site. A button that targets only a
                    ' site group gets no handler in this case.
                    If lSiteID <> 0 Then

                        sAction = sAction & "&Modal=-1"
                        gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")

                        ' The modal dialog's return value is kept in sReturn so it can be copied
                        ' into a target field. The attribute quote opened here is closed further
                        ' down.
                        sOnclick = "onclick=""var sReturn = gsShowModalDialog('" & sAction & "','',true);"

                        If sTargetfield <> "" Then
                            'compile the target field name
                            sTargetfield = StringFunctions.Replace(sTargetfield, "$NameExt$", gsStatusGetValue(oInfo, glCInt(sColor), True, True), True)
                            sOnclick = sOnclick & "getObj('" & sTargetfield & "').value = sReturn;"
                        End If
                        ' Closes the onclick attribute opened when the modal call was built.
                        sOnclick = sOnclick & " "" "
                    End If
                Case CMSEnumButtonOnClickEvent.GotoSiteModeless
                    gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")

                    sOnclick = "onclick=""gOpenWindow('" & sAction & "','',true,'');"""
                Case CMSEnumButtonOnClickEvent.CloseModalWithValue
                    gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")

                    ' The value handed back to the opener is the current value of the status whose
                    ' id is stored in ReturnStatus.
                    sOnclick = "onclick=""gCloseWindow('" & gsStatusGetValue(oInfo, lReturnStatus) & "');"""

                Case CMSEnumButtonOnClickEvent.GotoSitenInNewFrame, CMSEnumButtonOnClickEvent.GotoSiteinNewWindow
                    gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")

                    sOnclick = "onclick=""gOpenWindow('" & sAction & "','_top',true,'');"""
                    ' This empty FORM markup is placed in front of the INPUT tag when the content
                    ' is assembled.
                    sScriptPage = "<FORM></FORM>"

                Case CMSEnumButtonOnClickEvent.GotoSitePopup

                    gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")

                    sLeft = orsButtons.Fields("PopupLeft").sValue
                    sWidth = orsButtons.Fields("PopupWidth").sValue
                    [sTop] = orsButtons.Fields("PopupTop").sValue
                    sHeight = orsButtons.Fields("PopupHeight").sValue

                    ' Positions and sizes are added only if at least one is set. For example, left
                    ' 10, top empty, width 300, height 200 give
                    ' "left=10,top=,width=300,height=200,".
                    If sLeft <> "" Or [sTop] <> "" Or sWidth <> "" Or sHeight <> "" Then
                        sPopupFeatures = "left=" & sLeft & ",top=" & [sTop] & ",width=" & sWidth & ",height=" & sHeight & ","
                    End If

                    ' The fixed window options always come first and the optional geometry
                    ' follows. The whole string is single-quoted so it can be passed as a script
                    ' argument.
                    sPopupFeatures = "'menubar=no,fullscreen=no,scrollbars=no,location=no,toolbar=no," & sPopupFeatures & "'"

                    sOnclick = "onclick=""gOpenWindow('" & sAction & "','',true," & sPopupFeatures & ");"""

            End Select

            ofsButtonInfos.bAppend(sOnclick)


            ofsButtonInfos.bAppend(" ")

            If sScript <> "" Then

                ' $1 becomes the final element name, including any individual name, fallback name
                ' or status suffix applied above.
                sScript = StringFunctions.Replace(sScript, "$1", sSiteTypeFieldName, True)
                sScript = StringFunctions.Replace(sScript, "$NameExt$", gsStatusGetValue(oInfo, glCInt(sColor), True, True), True)

                ' The custom script is written inside the INPUT tag after a line break, so it must
                ' consist of attributes or event handlers.
                ofsButtonInfos.bAppend(StringFunctions.vbCrLf() & sScript)

            End If

            ' A positive FormatID adds that format's attribute text inside the tag.
            If lCustomFormatID > 0 Then
                ofsButtonInfos.bAppend(" ")
                ofsButtonInfos.bAppend(.oFormat.sGetFormat(oInfo, lCustomFormatID))
            End If

            ofsButtonInfos.bAppend(">")
            ofsButtonInfos.bAppend("</INPUT>")

            ' The extra script include is registered after the tag is built, alongside any
            ' Default.js include added by the click cases.
            If sScriptInclude <> "" Then
                gbAddScriptInclude(oInfo, sScriptInclude)
            End If

            If sScriptPage <> "" Then
                sContent = sScriptPage & ofsButtonInfos.sString
            Else
                sContent = ofsButtonInfos.sString
            End If


        End With

    Catch ex As Exception
        sContent = ""
        ' The original message is kept in the new exception together with the content id that
        ' failed.
        Throw New wfAppException("Fehler bei Content Button (" & lContentID & "):" & ex.Message)

    End Try

    Return sContent
End Function

    Private Sub Class_Terminate_Renamed()

    End Sub

End Class


''' <summary>
''' Renders a calendar content element as a month view with optional links from each day to detail
''' pages.
''' </summary>
Public Class CalenderPage : Implements ICMSContentTypeClass

    ''' <summary>
    ''' The format id in effect on entry is saved and then changed so the day links get the
    ''' calendar's format. It is restored before returning, but only when no exception occurs.
    ''' </summary>
    Public Overloads Function gsGetContent(ByVal oInfo As Object, _
                                           ByVal lContentID As Int32) As String Implements ICMSContentTypeClass.gsGetContent

        Dim Calenderdate As Date
        Dim sContent As String
        Dim lFormatID As Int32
        Dim lCalenderFormatdayID As Int32
        Dim lCalenderFormatFirstLastDayID As Int32
        Dim lCalenderFormatLastdayID As Int32
        Dim lDetailDaySiteID As Int32
        Dim lDetailDaySiteGroupID As Int32
        Dim lDetailPlanSiteID As Int32
        Dim lDetailPlanSiteGroupID As Int32
        Dim lDayStatusID As Int32
        Dim dtDefaultDayStatus As Date
        Dim lWeekFormatID As Int32
        Dim sCurrentCalChannel As String = ""
        Dim lShowWeeks As Int32
        Dim dtDate As Date
        Dim lPosEnd As Int32
        Dim sValueDate As String
        Dim lDate As Int32
        Dim lMonth As Int32
        Dim lYear As Int32
        Dim lYearLastmonth As Int32
        Dim lMonthLastmonth As Int32
        Dim lDay As Int32
        Dim lPosStartStartMonth As Int32
        Dim sDayLink As String
        Dim lPosLastMonthStart As Int32
        Dim ofMonth As New FrontendSystem.Calendar.Month
        Dim orsCalender As Recordset
        Dim sCalendarResources As String
        Dim lCalenderType As Int32
        Dim lxyz As Int32
        Dim lWeekFrame As Int32


        Try

            With CType(oInfo, ASPCMSInfo)

                lFormatID = .lCurrentFormatID


                orsCalender = grsGetDBRecordset(.oClientInfo, _
                                                "*", _
                                                "tdCMSCalender", _
                                                "ContentID=" & lContentID, _
                                                "", _
                                                "", _
                                                PublicEnums.wfEnumDataSources.wfDataSourceData)

                If Not orsCalender.EOF Then

                    lCalenderFormatdayID = orsCalender.Fields("FormatID").lValue
                    lCalenderFormatFirstLastDayID = orsCalender.Fields("FieldFormatID").lValue
                    lCalenderFormatLastdayID = orsCalender.Fields("FieldLastMonthFormatID").lValue
                    lWeekFrame = orsCalender.Fields("WithDetails").lValue
                    lShowWeeks = orsCalender.Fields("ShowType").lValue
                    lDetailDaySiteID = orsCalender.Fields("DetailDaySiteID").lValue
                    lDetailDaySiteGroupID = orsCalender.Fields("DetailDaySiteGroupID").lValue
                    lDetailPlanSiteID = orsCalender.Fields("DetailPlanSiteID").lValue
                    lDetailPlanSiteGroupID = orsCalender.Fields("DetailPlanSiteGroupID").lValue
                    lDayStatusID = orsCalender.Fields("DayStatusID").lValue
                    dtDefaultDayStatus = orsCalender.Fields("DefaultDayStatus").dtValue
                    lWeekFormatID = orsCalender.Fields("WeekFormatID").lValue
                    sCalendarResources = orsCalender.Fields("ResourceIDs").sValue
                    lCalenderType = orsCalender.Fields("CalenderType").lValue

                End If


                ' The date to show comes from the configured day status if it holds a value. If
                ' not, it comes from the stored default date, and if that is also unset, it is
                ' today.
                If gsStatusGetValue(oInfo, lDayStatusID) <> "" Then
                    Calenderdate = gdtCDate(gsStatusGetValue(oInfo, lDayStatusID))
                End If

                ' A Date that was never assigned equals Nothing (the default date value), which is
                ' how "no date found" is detected here.
                If Calenderdate = Nothing Then
                    Calenderdate = dtDefaultDayStatus
                End If

                If Calenderdate = Nothing Then
                    Calenderdate = Today
                End If

                lDay = Calenderdate.Day
                lMonth = Calenderdate.Month
                lYear = Calenderdate.Year
                ' Month and year of the previous month feed the previous-month day loop; for
                ' January of year Y they become December of Y-1.
                lMonthLastmonth = lMonth - 1
                lYearLastmonth = lYear
                If lMonthLastmonth = 0 Then
                    lMonthLastmonth = 12
                    lYearLastmonth = lYear - 1
                End If


                Call ofMonth.bInit(.oClientInfo, Now.Month, Now.Year)


                ' Calendar type 1 shows plannings; every other value shows tasks.
                Select Case lCalenderType
                    Case 1
                        ofMonth.DisplayMode = "plannings;"
                    Case Else
                        ofMonth.DisplayMode = "tasks;"
                End Select


                ' The resource whose initials match the logged-in user name is looked up. Its id
                ' is passed to the month renderer, and the renderer's HTML then reuses this
                ' variable.
                sCurrentCalChannel = gsGetDBValue(.oClientInfo, "ResourceID", _
                                                  "tdResources", "UserInitials=" & gsStr2Sql(.oCMSInfos.sProp("Login_UserName", "")), _
                                                  "", PublicEnums.wfEnumDataSources.wfDataSourceData)

                ' The week-frame setting is inverted before it is passed to the renderer.
                sCurrentCalChannel = ofMonth.sHTML(.oClientInfo, _
                                                   lMonth, lYear, Calenderdate, _
                                                   Not gbCBool(lWeekFrame), "", sCurrentCalChannel, True)

                ' The size placeholders are removed, and the month table gets the day format plus
                ' full width and height instead.
                sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "width=$sFieldWidth$", "", True)
                sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "height=$sFieldHeight$", "", True)

                sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$MonthTableStyle$", .oFormat.sGetFormat(oInfo, lCalenderFormatdayID) & " width=""100%"" height=""100%"" ", True)

                ' Without its own week format, the week cells use the day format.
                If lWeekFormatID = 0 Then
                    lWeekFormatID = lCalenderFormatdayID
                End If

                sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$TDCalendarWeekStyle$", .oFormat.sGetFormat(oInfo, lWeekFormatID), True)

                ' The current format is switched so the day links built below use the
                ' first/last-day format if set, otherwise the day format.
                .lCurrentFormatID = lCalenderFormatdayID

                If lCalenderFormatFirstLastDayID <> 0 Then
                    .lCurrentFormatID = lCalenderFormatFirstLastDayID
                End If



                ' Each pass takes the text between $DayDescStart$ and $DayDescEnd$ as a day
                ' number. For example, "$DayDescStart$15$DayDescEnd$" gives 15 and the 15th of the
                ' shown month. Because the marker pair is replaced, each new search from the start
                ' finds the next unhandled day.
                lxyz = StringFunctions.InStr(0, sCurrentCalChannel, "$DayDescStart$", True)
                lPosStartStartMonth = lxyz
                lxyz = lxyz + StringFunctions.Len("$DayDescStart$")

                lPosEnd = StringFunctions.InStr(lxyz, sCurrentCalChannel, "$DayDescEnd$", True)


                Do While lxyz > 0 And lPosEnd > 0

                    ' Get date string
                    sValueDate = StringFunctions.Mid(sCurrentCalChannel, lxyz, lPosEnd - lxyz)

                    ' Convert to long
                    lDate = glCInt(sValueDate)

                    ' Create real date of it
                    dtDate = New Date(lYear, lMonth, lDate)

                    'mit der Calender Variable
                    Call FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkSet(oInfo, lDayStatusID, dtDate.ToString)

                    ' Make link to day
                    If lDetailDaySiteID <> 0 Or lDetailDaySiteGroupID <> 0 Then
                        ' With a detail site or site group configured, the day number becomes a
                        ' link; otherwise it stays plain text.
                        sDayLink = gsGetLink(oInfo, CStr(lDate), lDetailDaySiteID, lDetailDaySiteGroupID, .lCurrentFormatID)
                    Else
                        sDayLink = CStr(lDate)
                    End If
                    Call FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkClear(oInfo)

                    ' Replace tags

                    sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$DayDescStart$" & sValueDate & "$DayDescEnd$", sDayLink, True)
                    ' The matching $DayStart$/$DayEnd$ pair for the same day value is removed
                    ' along with the description markers.
                    sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$DayStart$" & sValueDate & "$DayEnd$", "", True)

                    ' Get next date
                    lxyz = StringFunctions.InStr(0, sCurrentCalChannel, "$DayDescStart$", True)
                    lxyz = lxyz + StringFunctions.Len("$DayDescStart$")
                    lPosEnd = StringFunctions.InStr(lxyz, sCurrentCalChannel, "$DayDescEnd$", True)


                Loop

                ' Days from the previous month shown in the grid use their own markers and are
                ' turned into links or plain numbers with the previous month's year and month.
                lxyz = StringFunctions.InStr(0, sCurrentCalChannel, "$DayMonthBeforeDescStart$", True)
                lPosLastMonthStart = lxyz
                lxyz = lxyz + StringFunctions.Len("$DayMonthBeforeDescStart$")

                lPosEnd = StringFunctions.InStr(lxyz, sCurrentCalChannel, "$DayMonthBeforeDescEnd$", True)

                Do While lxyz > 0 And lPosEnd > 0
                    ' Get date string
                    sValueDate = StringFunctions.Mid(sCurrentCalChannel, lxyz, lPosEnd - lxyz)
                    ' Convert to long
                    lDate = glCInt(sValueDate)
                    ' Create real date of it
                    dtDate = New Date(lYearLastmonth, lMonthLastmonth, lDate)

                    ' As in the current-month loop, the day status here is set to the full
                    ' date. dtDate also rejects a day that does
                    ' not exist in the previous month.
                    Call FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkSet(oInfo, lDayStatusID, dtDate.ToString)

                    ' Make link to day
                    If lDetailDaySiteID <> 0 Or lDetailDaySiteGroupID <> 0 Then
                        sDayLink = gsGetLink(oInfo, CStr(lDate), lDetailDaySiteID, lDetailDaySiteGroupID, .lCurrentFormatID)
                    Else
                        sDayLink = CStr(lDate)
                    End If

                    Call FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gStatusLinkClear(oInfo)

                    ' Replace first tag
                    sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$DayMonthBeforeDescStart$" & sValueDate & "$DayMonthBeforeDescEnd$", sDayLink, True)

                    ' Get next date
                    lxyz = StringFunctions.InStr(0, sCurrentCalChannel, "$DayMonthBeforeDescStart$", True)
                    lxyz = lxyz + StringFunctions.Len("$DayMonthBeforeDescStart$")
                    lPosEnd = StringFunctions.InStr(lxyz, sCurrentCalChannel, "$DayMonthBeforeDescEnd$", True)

                Loop

                ' Restores the format id saved on entry so content rendered after the calendar is
                ' not affected.
                .lCurrentFormatID = lFormatID

                ' Any remaining $ButtonImage$ marker in the month HTML is removed.
                sCurrentCalChannel = StringFunctions.Replace(sCurrentCalChannel, "$ButtonImage$", "", True)

                sContent = sCurrentCalChannel

            End With

        Catch ex As Exception
            sContent = ""
            ' As with the button, the failure is rethrown with the content id added to the
            ' message.
            Throw New wfAppException("Fehler bei Content Calender (" & lContentID & "):" & ex.Message)

        End Try

        Return sContent
    End Function


End Class
