Option Explicit On
Option Strict On

Imports System.Web
Imports System.Web.UI

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.License
Imports dorrador.BusinessTasks.Base.General

''' <summary>
''' Builds the HTML and JavaScript for an application's top menu bar and returns it as one string
''' for the caller to write into a page. gsWriteMainMenu first writes stylesheet links and a script
''' block of menu globals. For the workplace menu it then adds one-time login scripts, such as the
''' registration prompt, demo welcome, new-task notice and autostart favorites, which it builds
''' through msOpenPageString and msOpenPageStringTime. Next it loads the named menu XML file and
''' writes a single table row: the page title or the XML-driven dropdowns from mbWriteMenu, then a
''' division or database caption, then the button cells. Before- and after-events let other code
''' change the stylesheet and see the finished builder.
''' </summary>
Public Class AspMenu

    ''' <summary>
    ''' Convenience overload that renders the same menu with an empty page title.
    ''' </summary>
    Public Shared Function gsWriteMainMenu(oClientInfo As ClientInfo, oRequest As HttpRequest, sMenuName As String) As String
        Return gsWriteMainMenu(oClientInfo, oRequest, sMenuName, "")
    End Function

    ''' <summary>
    ''' Returns the complete markup, or an empty string when the menu XML file cannot be loaded, in
    ''' which case everything built up to that point is discarded. sMenuName picks the XML file and
    ''' also decides whether the workplace-only scripts are written. The MainMenu fallback for an
    ''' empty name is applied only after the script blocks, so those blocks see the empty name.
    ''' </summary>
    Public Shared Function gsWriteMainMenu(oClientInfo As ClientInfo, oRequest As HttpRequest, sMenuName As String, sPageTitle As String) As String

        Dim oMenuFS As FastString
        Dim oXML As XmlDocument
        Dim i As Integer
        Dim iWorkMode As Integer
        Dim sURL As String, sText As String
        Dim oSQLst As FastString
        Dim sParams As String = ""
        Dim bSmall As Boolean

        ' The UI version drives two separate decisions: bUIVersion60 switches to the 6.0 layout
        ' for any version of 60 or higher, while the extra 6.0 stylesheet below is added only for
        ' exactly 60.
        Dim iUIVersion As Integer = glGetUIVersion(oClientInfo)
        oMenuFS = New FastString()

        ' b50 is fixed to True here. It is passed on to msOpenPageString and to the layout
        ' branches, where it selects the 5.0-style title cell, colours and window helpers.
        Dim b50 As Boolean = True
        Dim bUIVersion60 As Boolean = (iUIVersion >= 60)

        Dim sHref As String
        Dim sWebPageRoot As String = oClientInfo.sWebPageRoot
        sHref = sWebPageRoot + "/css/wfStyleMenu.css"

        ' The stylesheet path is handed to the before-event through the Style property and read
        ' back, so a handler can redirect it, or empty it to suppress both link tags.
        Dim oPO As DynamicObject = New DynamicObject
        oPO.Prop("Style") = sHref
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspTools", "WriteMainMenu", "", oPO)
        sHref = oPO.sProp("Style", "")

        oMenuFS.bAppend(vbCrLf)
        If sHref <> "" Then
            oMenuFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & sHref & """>" & vbCrLf)
            ' Strict equality: a version of 61 gets the 6.0 table layout but not
            ' wfUIVersion60menu.css.
            If iUIVersion = 60 Then
                sHref = sWebPageRoot + "/css/wfUIVersion60menu.css"
                oMenuFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & sHref & """>" & vbCrLf)
            End If
        End If

        'JavaScript variables for system menu
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"">" & vbCrLf)
        ' These page-level variables are set in an inline block before the external menu scripts
        ' are included further down.
        oMenuFS.bAppend("msMainMenuWebRoot='" & oClientInfo.sAppName & "'" & vbCrLf)
        ' Only the workplace menu gets the exit-confirmation texts and msMnuAppType. The three
        ' branches write -1, -2 or -3 depending on which edition check succeeds first.
        If sMenuName = "MainMenuWorkplace" Then
            oMenuFS.bAppend("msMenuDicTerms0='" & Dictionary.gsTranslate(oClientInfo, "Diese Funktion ist leider noch nicht implementiert !") & "'" & vbCrLf)
            If EditionTools.bKaufmann(oClientInfo) Then
                oMenuFS.bAppend("msMenuDicTerms1='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie die dorrador beenden und sich neu anmelden ?") & "'" & vbCrLf)
                oMenuFS.bAppend("msMenuDicTerms2='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie die dorrador beenden ?") & "'" & vbCrLf)
                ' bSmall is set only in this branch and stays False otherwise. It later reaches
                ' mbWriteMenu as bLight.
                bSmall = EditionTools.bSmall(oClientInfo)
                oMenuFS.bAppend("var msMnuAppType='-1';" & vbCrLf)
            ElseIf EditionTools.bFiliale(oClientInfo) Then
                oMenuFS.bAppend("msMenuDicTerms1='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie die web-filiale beenden und sich neu anmelden ?") & "'" & vbCrLf)
                oMenuFS.bAppend("msMenuDicTerms2='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie die web-filiale beenden ?") & "'" & vbCrLf)
                oMenuFS.bAppend("var msMnuAppType='-2';" & vbCrLf)
            Else
                ' The ExitApplicationDesc general property supplies the application name used in
                ' the exit prompts, with a fixed default when it is empty. The whole composed
                ' sentence goes to gsTranslate, so a custom name changes the text that is looked
                ' up.
                Dim sVar As String = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ExitApplicationDesc", Nothing, 0, 0)
                If sVar = "" Then sVar = "die dorrador"
                oMenuFS.bAppend("msMenuDicTerms1='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie " & sVar & " beenden und sich neu anmelden ?") & "'" & vbCrLf)
                oMenuFS.bAppend("msMenuDicTerms2='" & Dictionary.gsTranslate(oClientInfo, "Möchten Sie " & sVar & " beenden ?") & "'" & vbCrLf)
                oMenuFS.bAppend("var msMnuAppType='-3';" & vbCrLf)
            End If
        End If

        'Querystring Parameter an Hauptmenü übergeben
        If oRequest IsNot Nothing Then
            ' Collects every query-string parameter except clientid, matched case-insensitively,
            ' as "key:value; " pairs with XSS-filtered values. For example,
            ' ?ClientID=7&Id=5&Mode=a gives "Id:5; Mode:a; ".
            For i = 0 To oRequest.QueryString.Count - 1
                If LCase(oRequest.QueryString.GetKey(i)) <> "clientid" Then
                    sParams = sParams & oRequest.QueryString.GetKey(i) & ":" & gsXSSFilter(oRequest.QueryString.Item(i)) & "; "
                End If
            Next i
            ' Equals and ampersand characters inside the collected pairs become ":" and "_", so
            ' they cannot split the "&"-separated string built next. For example, a value "a=b&c"
            ' ends up as "a:b_c".
            sParams = Replace(sParams, "=", ":", True)
            sParams = Replace(sParams, "&", "_", True)
            sText = gsXSSFilter(oRequest.ServerVariables("SCRIPT_NAME"))
            ' Form is the current script path with the web root removed. With root /app and script
            ' /app/ie50/x.aspx the result starts "Form=/ie50/x.aspx&Params=", and the client ID is
            ' appended last.
            sParams = "Form=" & Replace(sText, sWebPageRoot, "", True) & "&Params=" & sParams
            sParams = sParams & "&ClientID=" & oClientInfo.sClientID
        End If
        ' Without a request sParams stays empty. JavaScriptStringEncode keeps quotes and
        ' backslashes in the parameters from ending the single-quoted literal early.
        oMenuFS.bAppend("msMenuSupportParams='" & HttpUtility.JavaScriptStringEncode(sParams) & "'" & vbCrLf)

        oMenuFS.bAppend("</script>" & vbCrLf)

        'Main JavaScript
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & sWebPageRoot & "/IE50/system/menu/SysMainMenu.js""></script>" & vbCrLf)
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & sWebPageRoot & "/IE50/js/wfMenu.js""></script>" & vbCrLf)
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & sWebPageRoot & "/IE50/js/wfWindow.js""></script>" & vbCrLf)
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & sWebPageRoot & "/IE50/js/wfXmlTools.js""></script>" & vbCrLf)
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & sWebPageRoot & "/IE50/js/wfSysSearch.js""></script>" & vbCrLf)

        'Check main menu page load procedures
        oMenuFS.bAppend("<script LANGUAGE=""JavaScript"">" & vbCrLf)
        ' The start-up checks below are written only for the workplace menu.
        If sMenuName = "MainMenuWorkplace" Then
            ' The registration dialog is queued only when the application is not registered and
            ' the user also lacks the KFM edition.
            If Not gbIsRegistered(oClientInfo.sAppName) And Not gbCheckUserEditions(oClientInfo, "KFM") Then
                oMenuFS.bAppend("gCallModalWindow('" & sWebPageRoot & "/ie50/help/registration/registration.aspx?ClientID=" & oClientInfo.sClientID & "','Registration','status=no', false, function(){});")
            End If
            ' The stored VersionInfo value is read from tsSettings, with 0 as the default, and
            ' checked with gbCheckVersionInfo.
            Dim sCondition As String = "Setting='VersionInfo'"
            Dim lValue As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", sCondition, 0, wfEnumDataSources.wfDataSourceData)
            If Not gbCheckVersionInfo(lValue) Then
                ' The row is created first because the later glDBUpdate changes only rows that
                ' match Setting='VersionInfo'. Without an existing row the new value would not be
                ' stored.
                If Not gbDBExists(oClientInfo, "Setting", "tsSettings", sCondition, wfEnumDataSources.wfDataSourceData) Then
                    glDBExecute(oClientInfo, "INSERT INTO tsSettings(Setting) VALUES('VersionInfo')", wfEnumDataSources.wfDataSourceData)
                End If
                ' Builds the XML parameter string (web page root, registration e-mail, web root
                ' name) that gbProcessVersionInfo receives together with the application name and
                ' path.
                oSQLst = New FastString
                Dim sDefaultEMail As String = gsGetSetting(oClientInfo, "EMail_Reg", "")
                oSQLst.bAppend("<params>")
                oSQLst.bAppend("<WebPageRoot>" + gsXMLEncode(oClientInfo.sWebPageRoot) + "</WebPageRoot>")
                oSQLst.bAppend("<EMail>" + gsXMLEncode(sDefaultEMail) + "</EMail>")
                oSQLst.bAppend("<WebRootName>" + gsXMLEncode(SysOptions.sWebRootName(False, oClientInfo.sAppName)) + "</WebRootName>")
                gbProcessVersionInfo(oClientInfo.sAppName, oSQLst.sString, oClientInfo.sAppPath)
                lValue = glGetVersionInfo()
                glDBUpdate(oClientInfo, "tsSettings", "SettingValue=" & gsStr2Sql(CStr(lValue)), sCondition, wfEnumDataSources.wfDataSourceData)
            End If
            'AutoStart Procedures
            If gsGetClientValue(oClientInfo, "LoginProcedures", "") = "" Then
                ' The LoginProcedures client value works as a once-per-client flag. It is set to
                ' "Done" at the end of this block, so later menu renders skip the demo, task and
                ' autostart scripts.
                Dim bIsDemo As Boolean = False
                ' The demo welcome needs two conditions: the ShowDemoWelcome setting must be true,
                ' and the current database must equal the DemoDB_UserAccounts setting, which
                ' defaults to "wfData".
                bIsDemo = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='ShowDemoWelcome'", False, wfEnumDataSources.wfDataSourceData)
                If bIsDemo Then
                    bIsDemo = (oClientInfo.oClientProperties.sCurrentDatabase(False) = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DemoDB_UserAccounts'", "wfData", wfEnumDataSources.wfDataSourceData))
                    If bIsDemo Then
                        ' Internet Explorer gets a modeless dialog. Other browsers get a fixed
                        ' 600x700 popup with the same page and window name.
                        If gbIsIEAny(oClientInfo) Then
                            oMenuFS.bAppend("window.showModelessDialog('" & sWebPageRoot & "/ie50/system/usermanagement/SaaS/dlgDemoWelcome.aspx?ClientID=" & oClientInfo.sClientID & "','Edition','status=no');")
                        Else
                            oMenuFS.bAppend("window.open('" & sWebPageRoot & "/ie50/system/usermanagement/SaaS/dlgDemoWelcome.aspx?ClientID=" & oClientInfo.sClientID & "','Edition','status=no,width=600,height=700');")
                        End If
                    End If
                End If
                'New Task Messages after login
                Dim iNewTasks As Integer
                ' The new-task notice appears only when the count is positive. For 3 tasks, "$1"
                ' becomes "3" and the text is URL-encoded into the Message parameter.
                iNewTasks = TaskTools.glNewTasksAvail(oClientInfo)
                If iNewTasks > 0 Then
                    Dim sMess As String = gsTranslate(oClientInfo, "Sie haben $1 neue Aufgaben.")
                    sMess = sMess.Replace("$1", iNewTasks.ToString)
                    sMess = gsEncodeStringURL(sMess)
                    Dim sPage As String
                    ' msOpenPageString turns this relative .asp path into
                    ' "<root>/ie50/system/tools/sysmessagebox.aspx?Message=...&Buttons=OK(1)&ClientID=<id>".
                    sPage = "system/tools/sysmessagebox.asp?Message=" & sMess & "&Buttons=OK(1)"
                    ' Mode 2 makes msOpenPageString emit a gCallModalWindow call.
                    Dim lMode As Integer = 2
                    oMenuFS.bAppend(msOpenPageString(oClientInfo, sPage, "", lMode, "", b50))
                End If
                'Open Favorites if AutoStart property is set
                If gbDBExists(oClientInfo, "FavoriteIndex", "tsFavorites", "FavoriteAutostart<>0 AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), wfEnumDataSources.wfDataSourceData) Then
                    ' Each autostart favorite of the current user is looked up in tsMenuTree by
                    ' its command ID. The lookup gets the command, the translated description, the
                    ' window mode and the required edition; missing values fall back to an empty
                    ' string or 0.
                    Dim oRs As Recordset
                    Dim sCmdID As String
                    Dim sCmdName As String
                    Dim sDesc As String
                    Dim sEdition As String
                    Dim sAllErr As String
                    Dim iCount1 As Integer
                    oRs = grsGetDBRecordset(oClientInfo, "FavoriteCmdID", "tsFavorites", "FavoriteAutostart<>0 AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "", "", wfEnumDataSources.wfDataSourceData)
                    Do Until oRs.EOF
                        sCmdID = oRs.Fields("FavoriteCmdID").sValue
                        sCmdName = gsGetDBValue(oClientInfo, "ItemCommand", "tsMenuTree", "ItemID=" & gs2Sql(sCmdID), "", wfEnumDataSources.wfDataSourceData)
                        sDesc = gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", "ItemID=" & gs2Sql(sCmdID), "", wfEnumDataSources.wfDataSourceData)
                        sDesc = Dictionary.gsTranslate(oClientInfo, sDesc)
                        iWorkMode = glGetDBValue(oClientInfo, "WindowMode", "tsMenuTree", "ItemID=" & gs2Sql(sCmdID), 0, wfEnumDataSources.wfDataSourceData)
                        ' Check Editions
                        sEdition = gsGetDBValue(oClientInfo, "Edition", "tsMenuTree", "ItemID=" & gs2Sql(sCmdID), "", wfEnumDataSources.wfDataSourceData)
                        ' When the edition check fails, the command is replaced by a modal message
                        ' box naming the entry, so the favorite still produces a window instead of
                        ' being skipped.
                        If Not gbCheckUserEditions(oClientInfo, sEdition) Then
                            sAllErr = Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für $1.")
                            sAllErr = sAllErr.Replace("$1", sDesc)
                            sAllErr = gsEncodeStringURL(sAllErr)
                            sCmdName = "system/tools/sysdynmessagebox.asp?Message=" & sAllErr & "&Buttons=OK(1)"
                            iWorkMode = 2
                        End If
                        ' Check CmdPermissions
                        If Not Permissions.gbCheckTaskPermission(oClientInfo, "WorkPlace_" & sCmdID, "") Then
                            ' The permission check runs after the edition check. When both fail,
                            ' this message overwrites the edition message.
                            sAllErr = Dictionary.gsTranslate(oClientInfo, "Ihnen fehlt die Berechtigung für $1.")
                            sAllErr = sAllErr.Replace("$1", sDesc)
                            sAllErr = gsEncodeStringURL(sAllErr)
                            sCmdName = "system/tools/sysdynmessagebox.asp?Message=" & sAllErr & "&Buttons=OK(1)"
                            iWorkMode = 2
                        End If
                        'Open with of delay
                        iCount1 += 1
                        ' iCount1 staggers the openings: the first favorite opens after 1000 ms,
                        ' the second after 1500 ms, and so on.
                        oMenuFS.bAppend(msOpenPageStringTime(oClientInfo, sCmdName, sCmdID, iWorkMode, iCount1, sDesc, b50))
                        oRs.MoveNext()
                    Loop
                    oRs.Close()
                End If
                ' Set even when no script was added, so this block runs once per client.
                gbSetClientValue(oClientInfo, "LoginProcedures", "Done")
            End If
        End If
        oMenuFS.bAppend("</script>" & vbCrLf)

        ' The fallback applies only to the XML file name and the after-event. The workplace checks
        ' above have already been decided.
        If sMenuName = "" Then sMenuName = "MainMenu"
        oXML = New XmlDocument()
        ' A missing or invalid menu file is logged with its full path, and the whole menu is
        ' dropped by returning an empty string.
        If Not oXML.load(oClientInfo.sAppPath & "\ie50\System\Menu\" & sMenuName & ".xml") Then
            oClientInfo.LogSysEvent("Error loading XML file: " & oClientInfo.sAppPath & "\ie50\System\Menu\" & sMenuName & ".xml")
            Return ""
        End If

        'Write Menu- and Headerbar
        Dim sH As String = "25px"
        ' The 6.0 layout uses a taller bar: 32px instead of 25px.
        If bUIVersion60 Then sH = "32px"
        oMenuFS.bAppend("<table height=""" + sH + """ id=""menu"" cellspacing=""1"" onselectstart=""return false""" & vbCrLf)
        oMenuFS.bAppend(" class=""clsMainMenuTable"" " & vbCrLf)

        'Headerbar background
        Dim sBGColor As String = ""
        ' sBGColorDiv keeps the division's own colour before the defaults below. The 6.0 caption
        ' styling relies on it even though the bar itself turns white.
        Dim sBGColorDiv As String = ""
        ' Any error while reading MenuColor is ignored and leaves the colour empty.
        Try
            sBGColor = gsGetDBValue(oClientInfo, "MenuColor", "tdDivisions", "DivisionID=" & oClientInfo.oClientProperties.lDivisionNr, "", wfEnumDataSources.wfDataSourceData)
        Catch ex As Exception
        End Try
        sBGColorDiv = sBGColor
        ' With b50 an empty colour becomes #009ee0. The 6.0 layout then always overrides the
        ' colour with white.
        If b50 AndAlso sBGColor = "" Then sBGColor = "#009ee0"
        If bUIVersion60 Then sBGColor = "#fff"

        ' The gradient image is used only when no colour remains. Otherwise an inline background
        ' is written, made bold and full-width for the 5.0 style.
        If sBGColor = "" Then
            oMenuFS.bAppend(" style=""background-Image: url(" & oClientInfo.sWebPageRoot & "/images/mgrad.gif)"" " & vbCrLf)
        Else
            oMenuFS.bAppend(" style=""background:" & sBGColor & ";")
            If b50 Then oMenuFS.bAppend("font-weight:bold;width:100%")
            oMenuFS.bAppend("""" & " ")
        End If
        ' Only the older layout attaches menuOver, menuOut and menuClick to the table. The 6.0
        ' layout just closes the tag.
        If Not bUIVersion60 Then oMenuFS.bAppend("onmouseover=""menuOver()"" onmouseout=""menuOut()"" onclick=""menuClick()"">" & vbCrLf)
        If bUIVersion60 Then oMenuFS.bAppend(">" & vbCrLf)

        ' The title padding is 5px. The older layout raises it to 6 and reuses it as the Help
        ' cell's right padding.
        Dim iTitlePaddingLeft As Integer = 5
        oMenuFS.bAppend("<tr id=""menubar"">" & vbCrLf)
        ' Double non-breaking spaces are removed from the title in both title branches.
        If bUIVersion60 Then
            sPageTitle = Replace(sPageTitle, "&nbsp;&nbsp;", "", True)
            oMenuFS.bAppend("<td class=""clsMainMenuTD""><nobr>" & sPageTitle & " </nobr></td>" & vbCrLf)
        Else
            ' With b50 the bar shows a white title cell. Otherwise the XML dropdowns are written
            ' through mbWriteMenu, with bSmall as bLight and help menus excluded.
            If b50 Then
                sPageTitle = Replace(sPageTitle, "&nbsp;&nbsp;", "", True)
                oMenuFS.bAppend("<td class=""disabled""  style=""width:*;padding-left:" & CStr(iTitlePaddingLeft) & "px;color:white;""><nobr>" & sPageTitle & " </nobr></td>" & vbCrLf)
            Else
                'Main Menu XML
                mbWriteMenu(oClientInfo, oMenuFS, oXML, bSmall, sWebPageRoot, b50, False)
            End If
        End If

        'Divisionstext
        Dim sDivisionText As String = ""
        ' The division caption comes from tdDivisions.MenuText, and read errors are ignored as
        ' with the colour.
        Try
            sDivisionText = gsGetDBValue(oClientInfo, "MenuText", "tdDivisions", "DivisionID=" & oClientInfo.oClientProperties.lDivisionNr, "", wfEnumDataSources.wfDataSourceData)
        Catch ex As Exception
        End Try
        ' When ShowDatabaseNameInMenu is set, the database description is put in front of the
        ' division text with a space between them.
        If gbCBool(gsGetSetting(oClientInfo, "ShowDatabaseNameInMenu", "")) Then
            sDivisionText = gsGetDBValue(oClientInfo, "DatabaseDesc", "tsDatabases", "DatabaseName=" & gs2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), "", wfEnumDataSources.wfDataSourceData) & " " & sDivisionText
        End If

        ' During a permission simulation the caption is replaced outright by the translated
        ' simulation text, which includes the simulated user's description. sURL only holds that
        ' user name here.
        sURL = gsGetClientValue(oClientInfo, "PermissionSimUser", "")
        If sURL <> "" Then
            sDivisionText = Dictionary.gsTranslate(oClientInfo, "Berechtigungssimulation $1")
            sDivisionText = Replace(sDivisionText, "$1", User.gsGetUserDesc(oClientInfo, sURL), True)
        End If

        ' In the 6.0 layout a division that has its own colour but no caption falls back to its
        ' DivisionDesc.
        If bUIVersion60 AndAlso sBGColorDiv <> "" AndAlso sDivisionText = "" Then
            sDivisionText = gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" & oClientInfo.oClientProperties.lDivisionNr, "", wfEnumDataSources.wfDataSourceData)
        End If
        ' A non-empty caption gets a centred 90% cell. Otherwise an empty filler cell takes the
        ' width, so the buttons stay on the right.
        If sDivisionText <> "" Then
            If bUIVersion60 Then
                Dim sStyleDivText As String = ""
                ' The division colour is used for the text colour and for a 3px border span around
                ' the caption.
                If sBGColorDiv <> "" Then
                    sStyleDivText += "color:" & sBGColorDiv & ";"
                    sStyleDivText += "padding-bottom:9px;"
                    sDivisionText = "<span id=""spanMenuDivisionText"" style=""border: 3px solid " & sBGColorDiv & ";"">" & sDivisionText & "</span>"
                End If
                oMenuFS.bAppend("<td align=""center"" class=""disabled"" width=""90%"" style=""" & sStyleDivText & """ " & vbCrLf)
            Else
                oMenuFS.bAppend("<td align=""center"" class=""disabled"" width=""90%"" style=""width:90%;color:white;padding-left:6;padding-top:2;padding-right:6;padding-bottom:0;"" " & vbCrLf)
            End If
            oMenuFS.bAppend(" id=""divisionText"" ")
            oMenuFS.bAppend(" ><nobr> " & sDivisionText)
            oMenuFS.bAppend(" </nobr></td>" & vbCrLf)
        Else
            oMenuFS.bAppend("<td width=""100%"" class=""disabled"" id=""dummyMenu"" tabindex=-1 align=""right"">")
            oMenuFS.bAppend("</td>" & vbCrLf)
        End If

        'buttons
        If bUIVersion60 Then
            ' The print button is shown only when the user preference WorkplaceMainShowPrintButton
            ' is true. Its click prints the page and stops the event from bubbling.
            If gbCBool(gsGetUserPreference(oClientInfo, "WorkplaceMainShowPrintButton", False, False, "")) Then
                Dim sStyle As String = " onclick=""window.print();event.cancelBubble=true;return true;"" "
                sStyle = sStyle + " title=""" + Dictionary.gsTranslate(oClientInfo, "Bildschirm drucken") + """ "
                sStyle += " onmouseover=""this.style.backgroundColor='#ddd';"" "
                sStyle += " onmouseout=""this.style.backgroundColor='#fff';"" "

                oMenuFS.bAppend("<td align=""center"" style=""padding-left:1;padding-top:3;padding-right:1;padding-bottom:0"" " & vbCrLf)
                oMenuFS.bAppend(" id=""cmdMainMenuScreenPrint"" onclick=""window.print();event.cancelBubble=true;return true;""" & vbCrLf)
                oMenuFS.bAppend(" ><img src=""" & oClientInfo.sWebPageRoot & "/images/workplace60/print.gif""  " & sStyle & ">")
                oMenuFS.bAppend("</td>" & vbCrLf)
            End If

            ' The 6.0 support and help buttons are image cells with translated tooltips and grey
            ' hover highlighting. The image's own onclick cancels bubbling after calling the
            ' handler.
            Dim sStyleImg As String = " onclick=""mSupportCall();event.cancelBubble=true;return true;"" "
            sStyleImg = sStyleImg + " title=""" + Dictionary.gsTranslate(oClientInfo, "Supportanfrage stellen") + """ "
            sStyleImg += " onmouseover=""this.style.backgroundColor='#ddd';"" "
            sStyleImg += " onmouseout=""this.style.backgroundColor='#fff';"" "

            oMenuFS.bAppend("<td align=""center"" style=""padding-left:6;padding-top:1;padding-right:6;padding-bottom:0"" " & vbCrLf)
            oMenuFS.bAppend(" id=""cmdSupport"" onclick=""mSupportCall()""" & vbCrLf)
            oMenuFS.bAppend(" ><img src=""" & oClientInfo.sWebPageRoot & "/images/workplace60/service.png"" " & sStyleImg & ">")
            oMenuFS.bAppend("</td>" & vbCrLf)

            sStyleImg = " onclick=""mMainHelp();event.cancelBubble=true;return true;"" "
            sStyleImg = sStyleImg + " title=""" + Dictionary.gsTranslate(oClientInfo, "Online-Hilfe aufrufen") + """ "
            sStyleImg += " onmouseover=""this.style.backgroundColor='#ddd';"" "
            sStyleImg += " onmouseout=""this.style.backgroundColor='#fff';"" "

            oMenuFS.bAppend("<td align=""center"" style=""padding-left:4;padding-top:0;padding-right:0px;padding-bottom:0"" " & vbCrLf)
            oMenuFS.bAppend(" id=""cmdHelp"" onclick=""mMainHelp()""" & vbCrLf)
            oMenuFS.bAppend(" ><img src=""" & oClientInfo.sWebPageRoot & "/images/workplace60/help.png"" " & sStyleImg & " >")
            oMenuFS.bAppend("</td>" & vbCrLf)
        Else
            ' The older layout uses text cells in white. The print image is shown only with b50
            ' and the same user preference.
            If b50 AndAlso gbCBool(gsGetUserPreference(oClientInfo, "WorkplaceMainShowPrintButton", False, False, "")) Then
                oMenuFS.bAppend("<td align=""center"" width=""20px"" style=""width:20px;color:white;padding-left:1;padding-top:2;padding-right:1;padding-bottom:0"" " & vbCrLf)
                oMenuFS.bAppend(" id=""cmdMainMenuScreenPrint"" onclick=""window.print();event.cancelBubble=true;return true;""" & vbCrLf)
                oMenuFS.bAppend(" ><img src=""" & oClientInfo.sWebPageRoot & "/images/workplace50/printMenu.png"" onclick=""window.print();event.cancelBubble=true;return true;"" >")
                oMenuFS.bAppend("</td>" & vbCrLf)
            End If

            oMenuFS.bAppend("<td align=""center"" width=""100px"" style=""width:100px;color:white;padding-left:6;padding-top:2;padding-right:6;padding-bottom:0"" " & vbCrLf)
            oMenuFS.bAppend(" id=""cmdSupport"" onclick=""mSupportCall()""" & vbCrLf)
            oMenuFS.bAppend(" ><nobr> " & Dictionary.gsTranslate(oClientInfo, "Service"))
            oMenuFS.bAppend(" </nobr></td>" & vbCrLf)

            ' The Help cell's right padding comes from iTitlePaddingLeft, which is 6 after the
            ' increment.
            If b50 Then
                iTitlePaddingLeft += 1
                oMenuFS.bAppend("<td align=""center"" width=""100px"" style=""width:100px;color:white;padding-left:6;padding-top:2;padding-right:" & CStr(iTitlePaddingLeft) & ";padding-bottom:0"" " & vbCrLf)
                oMenuFS.bAppend(" id=""cmdHelp"" onclick=""mMainHelp()""" & vbCrLf)
                oMenuFS.bAppend(" ><nobr> " & Dictionary.gsTranslate(oClientInfo, "Hilfe"))
                oMenuFS.bAppend(" </nobr></td>" & vbCrLf)
            End If
        End If

        ' The End cell, which asks for confirmation through MnuEndApplication, appears only for
        ' the workplace menu when b50 is off.
        If Not b50 AndAlso sMenuName = "MainMenuWorkplace" Then
            oMenuFS.bAppend("<td align=""center"" width=""100px"" style=""width:100px;color:white;padding-left:6;padding-top:2;padding-right:6;padding-bottom:0"" " & vbCrLf)
            oMenuFS.bAppend(" id=""cmdEnd"" onclick=""MnuEndApplication(false)""" & vbCrLf)
            oMenuFS.bAppend(" ><nobr> " & Dictionary.gsTranslate(oClientInfo, "Beenden"))
            oMenuFS.bAppend(" </nobr></td>" & vbCrLf)
        End If

        oMenuFS.bAppend("</tr>" & vbCrLf)
        oMenuFS.bAppend("</table>" & vbCrLf)

        'fire Event
        Dim oResult As DynamicObject = New DynamicObject
        ' The after-event receives the menu name and the builder object. The returned text is read
        ' from oMenuFS only after the event has been raised.
        oResult.Prop("MenuName") = sMenuName
        oResult.Prop("String") = oMenuFS
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspTools", "WriteMainMenu", "", oResult)
        Return oMenuFS.sString

    End Function

    ''' <summary>
    ''' Wraps an open call in a delayed window.setTimeout string, so several autostart windows do
    ''' not open at the same moment.
    ''' </summary>
    Private Shared Function msOpenPageStringTime(oClientInfo As ClientInfo, sPage As String, sCmdName As String, lMode As Integer, lCount As Integer, sDesc As String, b50 As Boolean) As String

        msOpenPageStringTime = msOpenPageString(oClientInfo, sPage, sCmdName, lMode, sDesc, b50)
        ' The delay grows by 500 ms per position: lCount 1 gives 1000 ms and lCount 3 gives 2000
        ' ms.
        Dim lMSecs As Integer = 500 + (lCount * 500)
        ' The open call is embedded in a single-quoted setTimeout argument, so its own single
        ' quotes must be escaped to keep the JavaScript valid.
        msOpenPageStringTime = Replace(msOpenPageStringTime, "'", "\'", True)
        msOpenPageStringTime = "window.setTimeout('" & msOpenPageStringTime & "'," & lMSecs & ");"

    End Function

    ''' <summary>
    ''' Turns a relative page path and a window mode into one JavaScript statement that opens the
    ''' page. For example, "tools\x.asp?a=1" with mode 0 and b50 becomes
    ''' gOpenWindowIFrame('&lt;root&gt;/ie50/tools/x.aspx?a=1&amp;ClientID=&lt;id&gt;','&lt;cmd&gt;','&lt;desc&gt;').
    ''' </summary>
    Private Shared Function msOpenPageString(oClientInfo As ClientInfo, sPage As String, sCmdName As String, lMode As Integer, sDesc As String, b50 As Boolean) As String

        ' Backslashes are normalised first, so paths taken from the database work as URLs.
        sPage = Replace(sPage, "\", "/", True)
        ' Only a path that starts exactly with "http:" is left unchanged. Every other path is
        ' prefixed with the web root and /ie50/, and ".asp" is rewritten to ".aspx" unless ".aspx"
        ' is already present.
        If Left(sPage, 5) <> "http:" Then
            sPage = oClientInfo.sWebPageRoot & "/ie50/" & sPage
            If Not sPage.Contains(".aspx") Then
                sPage = sPage.Replace(".asp", ".aspx")
            End If
        End If
        ' Every mode except 3 appends ClientID with "?" or "&", depending on whether a query
        ' string already exists.
        If lMode <> 3 Then
            If sPage.Contains("?") Then
                sPage = sPage & "&"
            Else
                sPage = sPage & "?"
            End If
            sPage = sPage & "ClientID=" & oClientInfo.sClientID
        End If
        sPage = "'" & sPage & "'"
        sCmdName = "'" & sCmdName & "'"
        ' Modes 1 and 3 open a plain new window and mode 2 a modal window. The values 1024, 320,
        ' 240, 640 and 480 open fixed-size windows of the sizes written below. Any other value
        ' falls through to the normal window helpers.
        If lMode = 1 Or lMode = 3 Then
            'Neues Fenster
            msOpenPageString = "window.open(" & sPage & ",'_blank');"
        ElseIf lMode = 2 Then
            'Modal Fenster
            msOpenPageString = "gCallModalWindow(" & sPage & "," & sCmdName & ",'',false,function(){});"
        ElseIf lMode = 1024 Then
            'Pocket-PC
            msOpenPageString = "window.open(" & sPage & ",'_blank','menubar=yes,toolbar=yes,resizable=no,left=0,top=0,width=1024,height=768');"
        ElseIf lMode = 320 Then
            'Handheld
            msOpenPageString = "window.open(" & sPage & ",'_blank','menubar=no,toolbar=no,resizable=no,left=0,top=0,width=320,height=240');"
        ElseIf lMode = 240 Then
            'Handheld
            msOpenPageString = "window.open(" & sPage & ",'_blank','menubar=no,toolbar=no,resizable=no,left=0,top=0,width=240,height=320');"
        ElseIf lMode = 640 Then
            'Handheld
            msOpenPageString = "window.open(" & sPage & ",'_blank','menubar=no,toolbar=no,resizable=no,left=0,top=0,width=640,height=480');"
        ElseIf lMode = 480 Then
            'Handheld
            msOpenPageString = "window.open(" & sPage & ",'_blank','menubar=no,toolbar=no,resizable=no,left=0,top=0,width=480,height=640');"
        Else
            ' The iframe window also receives the description, with single quotes removed so they
            ' cannot break the quoted argument.
            If b50 Then
                sDesc = "'" & Replace(sDesc, "'", "", True) & "'"
                msOpenPageString = "gOpenWindowIFrame(" & sPage & "," & sCmdName & "," & sDesc & ");"
            Else
                'Normales Fenster
                msOpenPageString = "gOpenWindow(" & sPage & "," & sCmdName & ");"
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes one root cell per top-level XML node, each holding a hidden dropdown table of its
    ''' child items. Edition, external-login, help and design-mode rules decide what appears. bLight
    ''' retitles the menu that contains wfFavorites as the workplace menu, and bHelp keeps only the
    ''' "?" menu instead of excluding it.
    ''' </summary>
    Private Shared Function mbWriteMenu(oClientInfo As ClientInfo, oString As FastString, oXML As XmlDocument, bLight As Boolean, sWebPageRoot As String, b50 As Boolean, bHelp As Boolean) As Boolean

        Dim i As Integer, j As Integer, k As Integer, iCount As Integer, iRecords As Integer
        Dim sText As String, sCmd As String, sItemID As String, sIcon As String, sUser As String
        Dim oRoot As XmlNode
        Dim oNode As XmlNode
        Dim oChildNode As XmlNode
        Dim oAttr As XmlNode
        Dim oRs As Recordset
        Dim bShow As Boolean

        Dim bExternal As Boolean = True
        If CInt(gvntGetClientValue(oClientInfo, "ExternalLogin", 0)) = 0 Then
            bExternal = False
        End If

        Dim bDesignMode As Boolean
        ' Design mode is read from the session cache. It drops the keyboard and focus handlers and
        ' sets the item count to -1, so every dropdown table is written empty.
        bDesignMode = (oClientInfo.oSessionCache.gsGetValue("Developer", "DesignMode", "Active", "False") = "True")

        'Load XML
        oRoot = oXML.documentElement
        ' VB evaluates a For bound once, so reusing iRecords for the item count inside the loop
        ' does not change how many top-level nodes are visited.
        iRecords = oRoot.childNodes.length
        For i = 0 To iRecords - 1

            ' Get ChildNodes
            oChildNode = oRoot.childNodes(i)

            ' Missing AccessKey, Edition or NotEdition attributes leave their empty defaults
            ' instead of raising errors.
            On Error Resume Next

            'Attributes
            Dim sAccessKey As String = ""
            oAttr = oChildNode.attributes.getNamedItem("AccessKey")
            If oAttr IsNot Nothing Then sAccessKey = oAttr.text
            Dim sEdition As String = ""
            oAttr = oChildNode.attributes.getNamedItem("Edition")
            If oAttr IsNot Nothing Then sEdition = oAttr.text
            Dim sNoEdition As String = ""
            oAttr = oChildNode.attributes.getNamedItem("NotEdition")
            If oAttr IsNot Nothing Then sNoEdition = oAttr.text

            ' Error handling is restored before Title is read, so a top-level node without a Title
            ' raises an error.
            On Error GoTo 0

            sText = oChildNode.attributes.getNamedItem("Title").text

            ' Check Editions
            bShow = gbCheckUserEditions(oClientInfo, sEdition) And (Not bExternal Or sText <> "_Datei")
            ' NotEdition hides the menu when the user does have that edition.
            If bShow AndAlso sNoEdition <> "" Then
                bShow = Not gbCheckUserEditions(oClientInfo, sNoEdition)
            End If
            ' With b50, the normal bar leaves out the "?" menu and the help bar shows only that
            ' menu. It is renamed to the German word for help before translation.
            If bShow AndAlso b50 Then
                If bHelp Then
                    If sText <> "?" Then
                        bShow = False
                    End If
                Else
                    If sText = "?" Then 'Extern Help Menu
                        bShow = False
                    End If
                End If
                If sText = "?" Then
                    sText = "Hilfe"
                End If
            End If

            If bShow Then
                'Write title bar
                sText = gsTranslate(oClientInfo, sText)
                ' In light mode, a menu containing the wfFavorites item is retitled as the
                ' workplace with access key "z". The search stops at the first such item.
                If bLight Then
                    For k = 0 To oChildNode.childNodes.length - 1

                        sItemID = oChildNode.childNodes.item(k).attributes.getNamedItem("Title").text
                        If sItemID = "wfFavorites" Then
                            sText = gsTranslate(oClientInfo, "Arbeitsplat_z")
                            sAccessKey = "z"
                            Exit For
                        End If

                    Next k
                End If
                oString.bAppend("<td class=""root"" tabindex=-1 ")
                ' The focus and keyboard handlers are left out in design mode.
                If Not bDesignMode Then
                    oString.bAppend(" onfocus=""mainDlgMenu_GetFocus()"" ")
                    oString.bAppend(" onblur=""mainDlgMenu_LostFocus()"" ")
                    oString.bAppend(" onkeydown=""mainDlgMenu_KeyDown()"" ")
                End If
                ' The underscore in front of the access key becomes an underlined letter, and any
                ' other underscores are removed. "_Datei" with key "D" becomes "<U>D</U>atei".
                If sAccessKey <> "" Then
                    sText = Replace(sText, "_" & sAccessKey, "<U>" & sAccessKey & "</U>", True)
                    sText = Replace(sText, "_", "", True)
                    oString.bAppend(" accesskey=""" & sAccessKey & """ " & vbCrLf)
                End If
                oString.bAppend("><nobr>" & sText & "</nobr>" & vbCrLf)

                ' The dropdown table starts hidden.
                oString.bAppend("<table cellspacing=0 class=""menu"" style=""visibility:hidden;background-Image: url(" & oClientInfo.sWebPageRoot & "/images/mgrad2.gif);"">" & vbCrLf)

                iRecords = oChildNode.childNodes.length
                If bDesignMode Then
                    iRecords = -1
                End If
                ' Each item is checked again with its own Edition and NotEdition attributes. The
                ' values are reset first, so a missing attribute does not inherit the top-level
                ' values.
                For k = 0 To iRecords - 1
                    oNode = oChildNode.childNodes.item(k)

                    On Error Resume Next

                    'Attribute
                    sEdition = ""
                    oAttr = oNode.attributes.getNamedItem("Edition")
                    If oAttr IsNot Nothing Then sEdition = oAttr.text
                    sNoEdition = ""
                    oAttr = oNode.attributes.getNamedItem("NotEdition")
                    If oAttr IsNot Nothing Then sNoEdition = oAttr.text

                    On Error GoTo 0

                    bShow = gbCheckUserEditions(oClientInfo, sEdition)
                    If bShow AndAlso sNoEdition <> "" Then
                        bShow = Not gbCheckUserEditions(oClientInfo, sNoEdition)
                    End If
                    If bShow Then
                        sText = oNode.attributes.getNamedItem("Title").text
                        ' A title of "-" produces a separator row with a horizontal rule.
                        If sText = "-" Then
                            oString.bAppend("<tr><td></td><td colspan=3><hr></td></tr>" & vbCrLf)
                        Else
                            If sText = "wfFavorites" Then
                                sUser = oClientInfo.oClientProperties.sCurrentUser
                                ' Personal favorites are listed in FavoriteIndex order with an
                                ' icon derived from tsMenuTree.IconID. An entry with no menu-tree
                                ' edition defaults to "*", and dashes are removed from the
                                ' descriptions.
                                oRs = grsGetDBRecordset(oClientInfo, "FavoriteDesc,FavoriteCmdID", "tsFavorites", "UserName=" & gs2Sql(sUser), "", "FavoriteIndex", wfEnumDataSources.wfDataSourceData)
                                iCount = 0
                                Do While Not oRs.EOF
                                    sIcon = CStr(glGetDBValue(oClientInfo, "IconID", "tsMenuTree", "ItemID=" & gs2Sql(oRs.Fields(1).sValue), 0, wfEnumDataSources.wfDataSourceData))
                                    sIcon = sWebPageRoot & "/images/tasks/task_main_" & sIcon & ".gif"
                                    sEdition = gsGetDBValue(oClientInfo, "Edition", "tsMenuTree", "ItemID=" & gs2Sql(oRs.Fields(1).sValue), "*", wfEnumDataSources.wfDataSourceData)
                                    If gbCheckUserEditions(oClientInfo, sEdition) Then
                                        oString.bAppend("<tr onclick=""gMenuRestore2();javascript:MnuOpenFavorite('" & oRs.Fields(1).sValue & "')"" tabindex=-1 ")
                                        If Not bDesignMode Then
                                            oString.bAppend(" onfocus=""mainDlgMenuItem_GetFocus()"" ")
                                            oString.bAppend(" onblur=""mainDlgMenuItem_LostFocus()"" ")
                                            oString.bAppend(" onkeydown=""mainDlgMenuItem_KeyDown()"" ")
                                            oString.bAppend(">" & vbCrLf & _
                                                                   "<td> <img src='" & sIcon & "'> </td>" & vbCrLf & _
                                                                   "<td></td>" & vbCrLf & _
                                                                   "<td nowrap>" & Replace(oRs.Fields(0).sValue, "-", "", True) & "</td>" & vbCrLf & _
                                                                   "<td></td>" & vbCrLf & _
                                                                "</tr>" & vbCrLf)
                                        End If
                                        ' Only favorites that pass the edition check are counted,
                                        ' and the list stops after 20 of them (the count exceeds
                                        ' 19).
                                        iCount = iCount + 1
                                        If iCount > 19 Then
                                            Exit Do
                                        End If
                                    End If
                                    oRs.MoveNext()
                                Loop
                                oRs.Close()
                            ElseIf sText = "wfUserGroupFavorites" Then
                                sUser = oClientInfo.oClientProperties.sCurrentUser
                                ' Group favorites come from every group the user belongs to,
                                ' ordered by group and then index. Their descriptions are
                                ' translated, and the same limit of 20 applies.
                                oRs = grsGetDBRecordset(oClientInfo, "FavoriteDesc,FavoriteCmdID", "tsUserGroupMembers INNER JOIN tsUserGroupFavorites ON tsUserGroupMembers.UserGroup = tsUserGroupFavorites.UserGroup", "tsUserGroupMembers.MemberName=" & gs2Sql(sUser), "", "tsUserGroupFavorites.UserGroup, FavoriteIndex", wfEnumDataSources.wfDataSourceData)
                                iCount = 0
                                Do While Not oRs.EOF
                                    sIcon = CStr(glGetDBValue(oClientInfo, "IconID", "tsMenuTree", "ItemID=" & gs2Sql(oRs.Fields(1).sValue), 0, wfEnumDataSources.wfDataSourceData))
                                    sIcon = sWebPageRoot & "/images/tasks/task_main_" & sIcon & ".gif"
                                    sEdition = gsGetDBValue(oClientInfo, "Edition", "tsMenuTree", "ItemID=" & gs2Sql(oRs.Fields(1).sValue), "*", wfEnumDataSources.wfDataSourceData)
                                    If gbCheckUserEditions(oClientInfo, sEdition) Then
                                        oString.bAppend("<tr onclick=""gMenuRestore2();javascript:MnuOpenFavorite('" & oRs.Fields(1).sValue & "')"" tabindex=-1 ")
                                        If Not bDesignMode Then
                                            Dim sDesc As String = Replace(oRs.Fields(0).sValue, "-", "", True)
                                            sDesc = gsTranslate(oClientInfo, sDesc)
                                            oString.bAppend(" onfocus=""mainDlgMenuItem_GetFocus()"" ")
                                            oString.bAppend(" onblur=""mainDlgMenuItem_LostFocus()"" ")
                                            oString.bAppend(" onkeydown=""mainDlgMenuItem_KeyDown()"" ")
                                            oString.bAppend(" >" & vbCrLf & _
                                                                   "<td> <img src='" & sIcon & "'> </td>" & vbCrLf & _
                                                                   "<td></td>" & vbCrLf & _
                                                                   "<td nowrap>" & sDesc & "</td>" & vbCrLf & _
                                                                   "<td></td>" & vbCrLf & _
                                                                "</tr>" & vbCrLf)
                                        End If
                                        iCount = iCount + 1
                                    End If
                                    If iCount > 19 Then
                                        Exit Do
                                    End If
                                    oRs.MoveNext()
                                Loop
                                oRs.Close()
                            Else
                                ' A title ending in "$-" is translated without that suffix and
                                ' padded with ten non-breaking spaces. "Print$-" becomes the
                                ' translation of "Print" followed by the padding.
                                If Right(sText, 2) = "$-" Then
                                    sText = Left(sText, Len(sText) - 2)
                                    sText = gsTranslate(oClientInfo, sText) & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                                Else
                                    sText = gsTranslate(oClientInfo, sText)
                                End If

                                ' The icon and command come from the item's IMG and CMD child
                                ' nodes. If a node appears twice, the later one wins.
                                sCmd = "" : sIcon = ""
                                ' Child Attributes nodes
                                iRecords = oNode.childNodes.length
                                For j = 0 To iRecords - 1
                                    oAttr = oNode.childNodes.item(j)

                                    Select Case oAttr.nodeName

                                        Case "IMG"
                                            'Image
                                            sIcon = oAttr.text 'Bild String
                                            ' Relative image sources are rooted at the web page
                                            ' root by inserting it after src=".
                                            sIcon = Replace(sIcon, "src=""", "src=""" & sWebPageRoot, True) 'Pfad bei Bild anfügen

                                        Case "CMD"
                                            'Comand or Page
                                            sCmd = oAttr.text

                                    End Select

                                Next j
                                ' A command containing "http:/" has href= turned into window.open(
                                ' with target="Extern" removed and ")'" appended. So href="<url>"
                                ' target="Extern" becomes onclick='window.open("<url>" )'.
                                If InStr(-1, sCmd, "http:/", False) <> 0 Then
                                    sCmd = Replace(sCmd, "href=", "onclick='window.open(", True)
                                    sCmd = Replace(sCmd, "target=""Extern""", "", False)
                                    sCmd = sCmd & ")'"
                                Else
                                    ' For other commands, href= simply becomes onclick=, so the
                                    ' row's click runs the command's own code.
                                    sCmd = Replace(sCmd, "href=", "onclick=", True)
                                End If
                                ' gMenuRestore2() is placed in front of the item's own code for
                                ' both double- and single-quoted onclick forms.
                                sCmd = Replace(sCmd, "onclick=""", "onclick=""gMenuRestore2();", False)
                                sCmd = Replace(sCmd, "onclick='", "onclick='gMenuRestore2();", False)
                                ' IMG holds only the attributes, so the tag is built around them
                                ' here.
                                If sIcon <> "" Then
                                    sIcon = "<IMG " & sIcon & ">"
                                End If
                                oString.bAppend("<tr " & sCmd & " tabindex=-1 ")
                                If Not bDesignMode Then
                                    oString.bAppend(" onfocus=""mainDlgMenuItem_GetFocus()"" ")
                                    oString.bAppend(" onblur=""mainDlgMenuItem_LostFocus()"" ")
                                    oString.bAppend(" onkeydown=""mainDlgMenuItem_KeyDown()"" ")
                                    oString.bAppend(">" & vbCrLf & _
                                                           "<td> " & sIcon & " </td>" & vbCrLf & _
                                                           "<td></td>" & vbCrLf & _
                                                           "<td nowrap>" & sText & "</td>" & vbCrLf & _
                                                           "<td></td>" & vbCrLf & _
                                                        "</tr>" & vbCrLf)
                                End If

                            End If

                        End If
                    End If
                Next k
                ' Each visible top-level menu closes its dropdown table and root cell here,
                ' including in design mode, where the table stays empty.
                oString.bAppend("</table>" & vbCrLf)
                oString.bAppend("</td>" & vbCrLf)
            End If
        Next i

        ' Always returns True; gsWriteMainMenu does not use the result.
        Return True

    End Function

End Class
