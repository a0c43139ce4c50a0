' Builds the HTML for a list view: stylesheet and script links, an optional layout table, the
' outer DIV and a header context menu. sGetHTML is the entry point. It resolves the UI version
' once, emits the links, adds the output of gsGetContextHTML, and wraps sGetInnerHTML in the list
' view DIV. Saved settings are looked up by setting name and current user, cached after the first
' lookup, and fall back to user-group settings. Columns, rows and filters are created lazily on
' first access and share this instance.
Imports dorrador.Sys.Main.Permissions
Imports dorrador.BaseLib.Main.Translation
Imports System.Web
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.XML
Imports dorrador.Sys.Communication.Email.General
Imports dorrador.Sys.Communication.File
Imports dorrador.Sys.Main.SysBase
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.Printing.General
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Tools
Imports dorrador.BaseLib.Main.Tools

Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BaseLib.Classes.FormFields
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.BaseLib.Constants

Partial Public Class AspListView
    Private msID As String
    Private msSettingName As String
    Friend moClientInfo As dorrador.Sys.Data.ClientInfo
    Private mbNoRefreshMenu As Boolean
    Private mb50 As Boolean
    Private moCols As AspListViewCols
    Private moRows As AspListViewRows
    Private moFilters As AspListViewFilters
    Private malColPos() As Integer
    ''' <summary>
    ''' Settings bag for this list view; the sSettingName setter writes a clamped PageSize into it.
    ''' </summary>
    Private moSettings As dorrador.Sys.Tools.DynamicObject
    Private mlCurrentSettingID As Integer
    ''' <summary>
    ''' Zero means not yet resolved; sGetHTML and mbDrawLayoutBox fetch it from the client on first
    ''' use and keep it.
    ''' </summary>
    Private mlUIVersion As Integer

    Public bPageNavigation As Boolean ''True, falls der Pagenavigationsblock angezeigt werden soll
    Public bAutoHideNavigation As Boolean ''True, falls die Navigation automatisch verborgen werden soll, wenn der Tabelleninhalt nicht grösser als eine Seite ist
    Public bForceFooter As Boolean
    Public bMultiselect As Boolean ''True falls mehrere Items selektiert werden können
    Public sPrintHeader As String ''Die Überschrift bei Printmode.
    Public sTranslatedPrintHeader As String ''Falls die Überschrift schon übersetzt vorhanden ist, kann sie hier gesetzt werden
    Public sListViewDataPage As String ''Name der Webpage mit den Daten
    Public sUserData As String ''Hier kann der Programmierer irgend welche Daten hinterlegen
    Public sOrderCol As String
    Public lOrderType As wfEnumAspListViewOrderTypes
    Public bPreserveSelection As Boolean
    Public sContextMenu As String
    Public sContextMenuMulti As String
    Public sBGColor As String
    Public bHideHeader As Boolean
    Public bPrintMode As Boolean
    Public bPrintModeNoStyles As Boolean
    Public lHeaderLineHeight As Integer
    Public sGuid As String
    Public bOnlyOneTitleLine As Boolean
    Public bEnablePrint As Boolean
    Public bPrintCompanyInfo As Boolean
    Public bPrintLandscape As Boolean
    Public bFilterChanged As Boolean
    Public mbFirstCall As Boolean

    Public lRowPadding As Integer '' abstaende zwichen Zeilen
    Public bNoLineColorChange As Boolean
    Public bHTML As Boolean
    Public bInSettingMode As Boolean

    Public bTabletMode As Boolean

    Public bTabletScrollMode As Boolean
    Public bTabletModeOnDesktop As Boolean

    Public bNoStyleLink As Boolean

    Public bDragDropSource As Boolean
    Public bDragDropTargetNew As Boolean
    Public bDragDropTargetItem As Boolean
    Public bDragDropCopyTarget As Boolean

    Public lPage As Integer
    Public lPageSize As Integer
    Public lRecordCountTotal As Integer
    Public lPrintPageSize As Integer
    Public sPagePath As String
    Public sHeaderText As String
    Public sFooterText As String
    Public sTranslatedHeaderText As String
    Public bLayoutBox As Boolean
    Public bLayoutBoxRight As Boolean
    Public bCSVPlainText As Boolean
    Public sCSVEncoding As String
    ''' <summary>
    ''' With no data page the list is in basic mode: page counts collapse to 1 and gsGetContextHTML
    ''' turns printing off.
    ''' </summary>
    Public ReadOnly Property bBasicMode() As Boolean
        Get
            Return sListViewDataPage = ""
        End Get
    End Property

    Public ReadOnly Property sID() As String
        Get
            Return msID
        End Get
    End Property
    ''' <summary>
    ''' Setting the name also loads the saved PageSize and caps it at the client maximum, e.g. saved
    ''' 500 with a maximum of 200 stores 200; a value of 0 or less is not applied.
    ''' </summary>
    Public Property sSettingName() As String
        Get
            Return msSettingName
        End Get
        Set(ByVal sName As String)
            Dim lPageSize As Integer
            Dim lMaxPageSize As Integer
            msSettingName = sName
            lPageSize = goGetSettings.lProp("PageSize", 0)
            lMaxPageSize = glMaxPageSize(moClientInfo)
            If lPageSize > lMaxPageSize Then lPageSize = lMaxPageSize
            If lPageSize > 0 Then moSettings.Prop("PageSize") = lPageSize
        End Set
    End Property

    Public Property lCurrentSettingID() As Integer
        Get
            Return mlCurrentSettingID
        End Get
        Set(ByVal lSetting As Integer)
            mlCurrentSettingID = lSetting
        End Set
    End Property
    ''' <summary>
    ''' Resolves the user's setting in three steps: the default setting if its row still exists,
    ''' then the row marked IsCurrent=-1, then any row for this list view and user.
    ''' </summary>
    Public ReadOnly Property lSettingID As Integer
        Get
            Dim lSetting As Integer
            Dim sBasisClause As String
            ' Without settings support no query runs; once read, the result is cached, including a
            ' result of 0.
            If Not bSettings Then Return 0
            If mbSettingsRead Then Return mlSettingsRead
            sBasisClause = "ListViewName=" & gsStr2Sql(sSettingName) & " AND UserName=" & gsStr2Sql(moClientInfo.oClientProperties.sCurrentUser)

            lSetting = glGetDBValue(moClientInfo, "DefaultSettingID", "tsListViewDefaultSettings", sBasisClause, 0, wfEnumDataSources.wfDataSourceData)
            ' The default ID is re-read from tsListViewSettings so that a deleted setting yields 0
            ' and the next fallback is tried.
            If Not lSetting = 0 Then
                lSetting = glGetDBValue(moClientInfo, "SettingID", "tsListViewSettings", "SettingID=" & lSetting, 0, wfEnumDataSources.wfDataSourceData)
            End If
            If lSetting = 0 Then
                lSetting = glGetDBValue(moClientInfo, "SettingID", "tsListViewSettings", gsClauseAnd(sBasisClause, "IsCurrent=-1"), 0, wfEnumDataSources.wfDataSourceData)
            End If
            If lSetting = 0 Then
                lSetting = glGetDBValue(moClientInfo, "SettingID", "tsListViewSettings", sBasisClause, 0, wfEnumDataSources.wfDataSourceData)
            End If
            mbSettingsRead = True
            mlSettingsRead = lSetting
            Return lSetting
        End Get
    End Property

    ''' <summary>
    ''' Falls back to group settings only when the user has none of their own, so a personal setting
    ''' always wins.
    ''' </summary>
    Public ReadOnly Property lSettingIDUserGroup As Integer
        Get
            Dim lSetting As Integer
            Dim sBasisClause As String
            Dim aGroups() As String
            Dim lCount As Integer
            Dim sUserGroup As String
            Dim sUserGroups As String
            Dim sUser As String
            If Not bSettings Then Return 0
            lSetting = lSettingID
            If Not lSetting = 0 Then Return lSetting
            If mbGroupSettingsRead Then Return mlGroupSettingsRead

            sUserGroups = gsGetUserGroups(moClientInfo, "")
            ' A user with no groups returns 0 without marking the group lookup as done.
            If sUserGroups = "" Then Return 0
            ' Groups are tried in list order; for each, the group's designated settings user is
            ' looked up, and its current setting, then any setting, is taken.
            aGroups = Split(sUserGroups, ";")
            For lCount = 0 To BasicFunctions.UBound(aGroups)
                sUserGroup = aGroups(lCount)
                sUser = gsGetDBValue(moClientInfo, "ListViewSettingUser", "tsUserGroups", "UserGroupInitials=" & gs2Sql(sUserGroup), "", wfEnumDataSources.wfDataSourceData)
                If Not sUser = "" Then
                    sBasisClause = "ListViewName=" & gsStr2Sql(sSettingName) & " AND UserName=" & gs2Sql(sUser)
                    lSetting = glGetDBValue(moClientInfo, "SettingID", "tsListViewSettings", gsClauseAnd(sBasisClause, "IsCurrent=-1"), 0, wfEnumDataSources.wfDataSourceData)
                    ' The first group that yields a setting wins and is cached, so later groups
                    ' are never consulted.
                    If Not lSetting = 0 Then
                        mbGroupSettingsRead = True
                        mlGroupSettingsRead = lSetting
                        Return lSetting
                    End If
                    lSetting = glGetDBValue(moClientInfo, "SettingID", "tsListViewSettings", sBasisClause, 0, wfEnumDataSources.wfDataSourceData)
                    If Not lSetting = 0 Then
                        mbGroupSettingsRead = True
                        mlGroupSettingsRead = lSetting
                        Return lSetting
                    End If

                End If


            Next
            ' A miss over all groups is cached as 0 so the queries are not repeated.
            mbGroupSettingsRead = True
            mlGroupSettingsRead = 0
            Return 0


        End Get
    End Property
    ''' <summary>
    ''' Settings need a name and a single header line; multi-line column layouts are excluded.
    ''' Reading oCols here creates the column collection if needed.
    ''' </summary>
    Public ReadOnly Property bSettings() As Boolean
        Get
            If sSettingName = "" Then Return False
            If oCols.lLineCount > 1 Then Return False

            Return True
        End Get

    End Property

    Public Property bNoRefreshMenu() As Boolean
        Get
            If mbNoRefreshMenu Then Return True
            Return False
        End Get
        Set(ByVal bNoRefresh As Boolean)
            mbNoRefreshMenu = bNoRefresh
        End Set
    End Property


    ''' <summary>
    ''' Values are stored on the client under a key that combines the GUID and property name, so
    ''' list views with different GUIDs keep separate values.
    ''' </summary>
    Default Public Property sProperty(ByVal sProp As String) As String
        Get
            Dim sName As String
            sName = "ListViewProp_" & sGuid & "_" & sProp
            Return gsGetClientValue(moClientInfo, sName, "")
        End Get
        Set(ByVal sValue As String)
            Dim sName As String
            sName = "ListViewProp_" & sGuid & "_" & sProp
            gbSetClientValue(moClientInfo, sName, sValue)

        End Set
    End Property
    ''' <summary>
    ''' Created on first access; later calls return the same collection.
    ''' </summary>
    Public ReadOnly Property oCols() As AspListViewCols
        Get
            If moCols IsNot Nothing Then Return moCols
            moCols = New AspListViewCols(Me)
            Return moCols
        End Get
    End Property
    Public ReadOnly Property oRows() As AspListViewRows
        Get
            If moRows IsNot Nothing Then Return moRows
            moRows = New AspListViewRows(Me)
            Return moRows
        End Get
    End Property
    Public ReadOnly Property oFilters() As AspListViewFilters
        Get
            If Not moFilters Is Nothing Then Return moFilters
            moFilters = New AspListViewFilters(Me)
            Return moFilters
        End Get
    End Property

    ''' <summary>
    ''' Ceiling division, e.g. 45 records at 20 per page gives (44 \ 20) + 1 = 3 pages; 0 records
    ''' gives (-1 \ 20) + 1 = 1 because integer division truncates toward zero.
    ''' </summary>
    Public ReadOnly Property lPageCount() As Integer
        Get
            If bBasicMode Then Return 1
            If Not bPageNavigation Then Return 1
            Return (lRecordCountTotal - 1) \ lPageSize + 1
        End Get
    End Property
    Public ReadOnly Property lPrintPageCount() As Integer
        Get
            If bBasicMode Then Return 1
            If Not bPageNavigation Then Return 1
            ' A print page size of 0 means one print page, which avoids dividing by zero.
            If lPrintPageSize = 0 Then Return 1
            Return (lRecordCountTotal - 1) \ lPrintPageSize + 1
        End Get
    End Property

    ''' <summary>
    ''' The layout box is drawn only for UI version 60 and above, outside print and tablet mode, and
    ''' only when either layout flag is set.
    ''' </summary>
    Private Function mbDrawLayoutBox() As Boolean
        If mlUIVersion = 0 Then mlUIVersion = dorrador.Sys.Main.Tools.glGetUIVersion(moClientInfo)
        If mlUIVersion < 60 Then Return False
        If bPrintMode OrElse bTabletMode Then Return False
        If bLayoutBox OrElse bLayoutBoxRight Then Return True
        Return False
    End Function

    Public Property lUIVersion() As Integer
        Set(ByVal lVersion As Integer)
            mlUIVersion = lVersion
        End Set
        Get
            Return mlUIVersion
        End Get

    End Property

    ''' <summary>
    ''' Assembles the full control; gsGetContextHTML runs before the DIV is opened, so the menu
    ''' script precedes the list markup.
    ''' </summary>
    Public Function sGetHTML() As String
        Dim oFast As FastString = New FastString

        If mlUIVersion = 0 Then mlUIVersion = dorrador.Sys.Main.Tools.glGetUIVersion(moClientInfo)

        ' Print mode and bNoStyleLink suppress all stylesheet links; tablet mode uses its own
        ' stylesheet path.
        If Not bPrintMode AndAlso Not bNoStyleLink Then
            If bTabletMode Then
                oFast.bAppend("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & moClientInfo.sWebPageRoot & "/tab/css/wfStyleBrowserTable.css"">" & vbCrLf)
            Else
                oFast.bAppend("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & moClientInfo.sWebPageRoot & "/css/wfStyleBrowserTable.css"">" & vbCrLf)
                ' UI version 60 and above adds a second stylesheet on top of the base one.
                If mlUIVersion > 59 Then oFast.bAppend("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & moClientInfo.sWebPageRoot & "/css/wfUIVersion60Listview.css"">" & vbCrLf)
            End If

        End If

        oFast.bAppend("<SCRIPT src=""" & moClientInfo.sWebPageRoot & "/ie50/js/wfAspListView.js""></SCRIPT>" & vbCrLf)
        oFast.bAppend("<SCRIPT src=""" & moClientInfo.sWebPageRoot & "/ie50/js/wfStringTools.js""></SCRIPT>" & vbCrLf)
        oFast.bAppend("<SCRIPT src=""" & moClientInfo.sWebPageRoot & "/ie50/js/wfXmlTools.js""></SCRIPT>" & vbCrLf)
        oFast.bAppend("<SCRIPT src=""" & moClientInfo.sWebPageRoot & "/ie50/js/wfSysSearch.js""></SCRIPT>" & vbCrLf)

        ' The window resize hook is registered only outside print and tablet mode and only for
        ' browsers other than Internet Explorer.
        If Not bPrintMode AndAlso Not bTabletMode AndAlso Not gbIsIEAny(moClientInfo) Then
            'ResizeStart is called when ListView is in a moving div and this div will be resized
            oFast.bAppend("<script>gAddEventListener(window,'resize',function(){gListViewResizeStart('" & sID & "');})</script>")
        End If

        oFast.bAppend(gsGetContextHTML())
        ' This local shadows the public bLayoutBox field and holds the computed decision; the
        ' field itself stays unchanged, and the same value drives both the opening and closing
        ' table tags.
        Dim bLayoutBox As Boolean = mbDrawLayoutBox()

        ' Layoutbox
        If bLayoutBox Then
            oFast.bAppend("<table style=""width:100%;height:100%;"">" & vbCrLf)
            oFast.bAppend("    <tr>" & vbCrLf)
            oFast.bAppend("        <td style=""padding-left:26px;"">" & vbCrLf)
        End If

        Dim sDivAttributes As String = ""

        If bTabletMode Then sDivAttributes &= " class=""pageitem"" "

        ' Tablet scroll mode sets width only so the height can grow; otherwise the DIV fills its
        ' container, with inline styles unless the UseIEStyle setting is on.
        If bTabletScrollMode Then
            sDivAttributes &= " width=""100%"" style=""width:100%;"" "
        Else
            If gbCBool(gsGetSetting(moClientInfo, "UseIEStyle", "")) Then
                sDivAttributes &= " width=""100%"" height=""100%"" "
            Else
                sDivAttributes &= " width=""100%"" height=""100%"" style=""width:100%;height:100%;"" "
            End If
        End If

        ' For UI version 60 and above outside tablet mode, the attributes built above are replaced
        ' entirely by the CSS class.
        If mlUIVersion > 59 And Not bTabletMode Then
            sDivAttributes = " class=""clsMainListViewDiv"
            sDivAttributes &= """ "
        End If

        oFast.bAppend("<DIV id=""divListView_" & sID & """  " & sDivAttributes & " >" & vbCrLf)
        ' Set just before sGetInnerHTML runs, so that call sees the first-call state.
        mbFirstCall = True

        oFast.bAppend(sGetInnerHTML())
        oFast.bAppend("</DIV>" & vbCrLf)

        If bLayoutBox Then
            oFast.bAppend("        </td>" & vbCrLf)
            oFast.bAppend("    </tr>" & vbCrLf)
            oFast.bAppend("</table>" & vbCrLf)
        End If

        Return oFast.sString
    End Function

    Public Function gsGetContextHTML() As String
        Return gsGetContextHTML(False)
    End Function

    ''' <summary>
    ''' Returns an empty string in print or tablet mode. Menu items are kept in two parallel
    ''' semicolon lists, sData for commands and sDesc for captions, and each item adds a separator
    ''' only when its list is non-empty, so the positions stay aligned.
    ''' </summary>
    Public Function gsGetContextHTML(ByVal bOnlyInnerCode As Boolean) As String
        Dim sHTML As FastString = New FastString
        If bPrintMode OrElse bTabletMode Then Return sHTML.sString

        Dim oContextMenu As AspContextMenu = New AspContextMenu
        Dim bEnabled As Boolean
        Dim sPermission As String


        ' This changes the public flag itself, so printing stays disabled for the rest of the
        ' request when there is no data page.
        If sListViewDataPage = "" Then bEnablePrint = False
        oContextMenu.sMenuName = "ListHeadOptions" & sID

        If sListViewDataPage <> "" AndAlso Not bNoRefreshMenu Then
            oContextMenu.sData = "Refresh"
            oContextMenu.sDesc = "Aktualisieren"
        End If

        If bSettings AndAlso gbCheckTaskPermission(moClientInfo, "ListView_Options", "", "ListViews anpassen") Then
            If Not oContextMenu.sData = "" Then oContextMenu.sData &= ";"
            If Not oContextMenu.sDesc = "" Then oContextMenu.sDesc &= ";"
            oContextMenu.sData &= "Options"
            oContextMenu.sDesc &= "Anpassen"
        End If

        ' With printing disabled, the permission checks and the CSV and Print items are skipped.
        If Not bEnablePrint Then GoTo ContinueInnerCode

        bEnabled = gbCheckTaskPermission(moClientInfo, "ListView_Print", "")
        ' When page-level print permissions are in use, a second permission named after the page
        ' path is also required: the first seven characters are dropped, .aspx is mapped to .asp,
        ' and the name is cut to 90 characters.
        If bEnabled AndAlso gbUseListViewPrintPermissions(moClientInfo) Then
            sPermission = "LVPrint_" & Mid(sPagePath, 8)
            sPermission = Replace(sPermission, ".aspx", ".asp", False)
            sPermission = Left(sPermission, 90)
            bEnabled = gbCheckTaskPermission(moClientInfo, sPermission, "")
        End If

        ' CSV export and Print are granted together; a failed check also clears bEnablePrint for
        ' later use.
        If bEnabled Then
            If Not oContextMenu.sData = "" Then oContextMenu.sData &= ";"
            If Not oContextMenu.sDesc = "" Then oContextMenu.sDesc &= ";"
            oContextMenu.sData &= "CSV"
            oContextMenu.sDesc &= "Export CSV"

            If Not oContextMenu.sData = "" Then oContextMenu.sData &= ";"
            If Not oContextMenu.sDesc = "" Then oContextMenu.sDesc &= ";"
            oContextMenu.sData &= "Print"
            oContextMenu.sDesc &= "Drucken"
        Else
            bEnablePrint = False
        End If

ContinueInnerCode:
        If bSettings Then
            Dim sDataList As String = ""
            Dim sDescList As String = ""
            Dim lCount As Integer = 0
            ' The saved settings are added after a double separator, and only when there are at
            ' least two to choose between.
            Me.GetSettingList(sDataList, sDescList, lCount, "Setting_")
            If lCount > 1 Then
                If Not oContextMenu.sData = "" Then oContextMenu.sData &= ";;"
                If Not oContextMenu.sDesc = "" Then oContextMenu.sDesc &= ";;"
                oContextMenu.sData &= sDataList
                oContextMenu.sDesc &= sDescList
            End If
        End If


        ' Handlers of the DrawContext before-event receive the ID, setting name and menu, can
        ' change the menu, and can return extra script, which is emitted ahead of the menu.
        Dim oAnyObject As DynamicObject = New DynamicObject

        oAnyObject.Prop("ID") = sID
        oAnyObject.Prop("SettingName") = sSettingName
        oAnyObject.Prop("ContextMenu") = oContextMenu
        oAnyObject.Prop("AdditionalScript") = ""

        'Möglichkeit den Icons im cms bei listView "submenu" vor-/nachdefinierte Texte geben
        gbRaiseBeforeEventObject(moClientInfo, "ListViewGeneral", "DrawContext", "", oAnyObject)
        sHTML.bAppend(oAnyObject.sProp("AdditionalScript", ""))


        ' A menu with no items produces no script at all.
        If Not oContextMenu.sData = "" Then
            ' Inner-code mode returns only the menu code for embedding. Otherwise the code is
            ' wrapped in a script tag together with a handler named after this list view's ID,
            ' which forwards to the shared mOnContextMenuListHeadOptions.
            If bOnlyInnerCode Then
                oContextMenu.bWriteOnlyInnerCode = True
                sHTML.bAppend(oContextMenu.gsWriteContextMenu(moClientInfo))
            Else
                sHTML.bAppend("<SCRIPT Language=""Javascript"">" & vbCrLf)
                sHTML.bAppend(oContextMenu.gsWriteContextMenu(moClientInfo))
                sHTML.bAppend(vbCrLf)
                sHTML.bAppend("function mOnContextMenuListHeadOptions" & sID & "(sCmd, sListView)" & vbCrLf)
                sHTML.bAppend("{" & vbCrLf)
                sHTML.bAppend("    mOnContextMenuListHeadOptions(sCmd, sListView)" & vbCrLf)
                sHTML.bAppend("}" & vbCrLf)
                sHTML.bAppend("</SCRIPT>" & vbCrLf)
            End If
        End If

        Return sHTML.sString
    End Function


End Class
