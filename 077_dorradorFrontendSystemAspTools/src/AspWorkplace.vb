' Renders a tabbed "workplace" for a CMS front end and maintains the tables behind it: a header
' row of page tabs, one iframe per page, and client-side script that switches, refreshes and
' customises the pages. sGetHTML loads the visible pages once through grsGetUserWorkplacePages and
' hands that one recordset to the script, header and iframe builders in turn; each builder rewinds
' it for the next. Which pages show, in what order and whether they can be adapted is worked out
' in mbGetWorkplacePageSettings from the user row, the user's group rows, the per-user settings
' table and a global UsePermissions switch. The public helpers insert, update and delete page,
' user, group and per-user setting rows with SQL text built by placeholder replacement. Some
' helpers also clone CMS layouts, sites and site groups to give a user or the whole system its own
' copy of a page.
#Region "Imports..."

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.Print
Imports dorrador.BusinessTasks.Base.General

#End Region 'Imports...


''' <summary>
''' Every member is either a Private Const or a Shared function, so the class keeps no state between
''' calls and each call works only on the ClientInfo it is given.
''' </summary>
Public Class AspWorkplace

    ' page cell classes
    Private Const wfPageLink As String = "clsWPLink"
    ''' <summary>
    ''' The "Selected" classes go on the tab that is shown when the page is first rendered; the
    ''' generated script swaps the plain and "Underline" variants on mouse over and mouse out.
    ''' </summary>
    Private Const wfPageLinkSelected As String = "clsWPLinkSelected"
    Private Const wfPageLinkUnderline As String = "clsWPLinkUnderline"
    Private Const wfPageLinkSelectedUnderline As String = "clsWPLinkSelectedUnderline"

    ' page header classes
    Private Const wfHeaderColumn As String = "clsWPHeaderColumn"
    Private Const wfHeaderColumnSelected As String = "clsWPHeaderColumnSelected"
    Private Const wfHeaderLastColumn As String = "clsWPHeaderLastColumn"

    ' page table class
    Private Const wfTable As String = "clsWPTable"

    ' button classes
    Private Const wfCmd As String = "clsWPCmd"
    ''' <summary>
    ''' Button class pair: generated buttons switch to wfCmdUnderline on mouseover and back to wfCmd
    ''' on mouseout.
    ''' </summary>
    Private Const wfCmdUnderline As String = "clsWPCmdUnderline"

#Region "Public Functions..."

    ''' <summary>
    ''' Returns the complete workplace markup: stylesheet links, then the script block, the header
    ''' table and the iframe table, in that order. Script, headers and iframes all read the same
    ''' recordset, and each builder leaves it rewound to the first row for the next one. If any
    ''' builder fails, or the page query returned Nothing, the whole result is an empty string and
    ''' no partial markup is returned.
    ''' </summary>
    Public Shared Function sGetHTML(ByVal oInfo As ASPCMSInfo) As String
        Dim oHTML As New FastString
        ' Always True here, so the "50" stylesheet, the image buttons and the header layout
        ' without per-page buttons are what this method produces.
        Dim bIsV50 As Boolean = True
        ' UI version 60 or higher adds a further stylesheet on top of the base one.
        Dim lUIVersion As Integer = glGetUIVersion(oInfo.oClientInfo)

        Try
            ' bAll = False, so the recordset holds only pages the user is meant to see; exactly
            ' one of them is marked Selected.
            Dim rsPages As Recordset = grsGetUserWorkplacePages(oInfo.oClientInfo, False)
            oHTML.bAppend(vbCrLf)

            If bIsV50 Then
                oHTML.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.oClientInfo.sWebPageRoot & "/css/wfstyleworkplace50.css"">" & vbCrLf)
            Else
                oHTML.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.oClientInfo.sWebPageRoot & "/css/wfstyleworkplace.css"">" & vbCrLf)
            End If

            ' new css style
            If lUIVersion >= 60 Then
                oHTML.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.oClientInfo.sWebPageRoot & "/css/wfstyleworkplaceInfoView60.css"">" & vbCrLf)
            End If

            ' A builder that reports False is turned into an exception, which the Catch below
            ' turns into an empty result.
            If Not mbAddJavascript(oInfo, oHTML, rsPages, bIsV50) Then Throw New Exception
            If Not mbAddWorkplaceHeaders(oInfo.oClientInfo, oHTML, rsPages, bIsV50) Then Throw New Exception
            If Not mbAddWorkplacePages(oInfo, oHTML, rsPages) Then Throw New Exception

            Return (oHTML.sString)
        Catch ex As Exception
            Return (String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Returns the workplace pages of the current user, or of the simulated user when one is set,
    ''' with the placeholder columns filled in per row. Rows whose edition check fails are removed.
    ''' When bAll is False, pages whose settings say "not shown" are removed too. The rows are then
    ''' reordered by PageIndex. The page stored in the "Workplace_LastPage" preference gets Selected
    ''' = -1; if it is not among the kept rows, the row the cursor rests on after reordering is
    ''' marked instead, so at most one row is selected. Returns Nothing on any error, after logging
    ''' it.
    ''' </summary>
    Public Shared Function grsGetUserWorkplacePages(ByVal oClientInfo As ClientInfo, ByVal bAll As Boolean) As Recordset
        Dim rsPages As Recordset = Nothing
        Dim bChangeable As Boolean
        Dim bShowPage As Boolean
        Dim lShowType As Integer = 0
        Dim lPageIndex As Integer = 0
        ' Name of the page the user last showed; the generated mShowWorkplacePage script stores
        ' this preference on every tab switch.
        Dim sLastPage As String = gsGetUserPreference(oClientInfo, "Workplace_LastPage", False, False, "")
        Dim bLastPageExists As Boolean = False
        Dim sCurrentUser As String = oClientInfo.oClientProperties.sCurrentUser
        Dim sSimUser As String = gsGetSimUser(oClientInfo)

        ' A simulated user replaces the real one for the page list and the group list. The
        ' per-page settings lookups below still use oClientProperties.sCurrentUser.
        If sSimUser <> "" Then sCurrentUser = sSimUser
        Dim sGroupList As String = gsGetUserGroups(oClientInfo, sCurrentUser, False, True)

        ' The constant 0 columns are placeholders, so the recordset has a column for every value
        ' that is computed per row below and read later by the HTML builders.
        Dim sSQL As String = "SELECT wpu.PageName,wp.PageDesc,wp.Edition,0 As PageIndex,0 As Changeable,0 As ShowPage," & _
                             "wp.CMSGroupID,wpu.CMSSiteID,0 AS ShowType,0 As ChangeType,0 As Selected,wp.PageType FROM tdWorkplacePageUsers wpu " & _
                             "INNER JOIN tdWorkplacePages wp ON wp.PageName=wpu.PageName WHERE UserName=" & gsStr2Sql(sCurrentUser)
        ' Add temp groups
        If sGroupList.Length > 0 Then
            ' Group pages are added only when the user has no direct row for that page, so a
            ' direct user assignment, with its own CMSSiteID, wins over any group assignment.
            ' Group rows always carry CMSSiteID 0. UNION also collapses identical rows that come
            ' from several groups.
            sSQL &= " UNION SELECT wpg.PageName,wp.PageDesc,wp.Edition,0 As PageIndex,0 As Changeable,0 As ShowPage," & _
                    "wp.CMSGroupID,0 AS CMSSiteID,0 AS ShowType,0 As ChangeType,0 As Selected,wp.PageType FROM tdWorkplacePageUserGroups wpg " & _
                    "INNER JOIN tdWorkplacePages wp ON wp.PageName=wpg.PageName WHERE GroupName IN (" & sGroupList & _
                    ") AND NOT EXISTS(SELECT wpu.PageName FROM tdWorkplacePageUsers wpu WHERE wpu.PageName=wpg.PageName AND UserName=" & gsStr2Sql(sCurrentUser) & ")"
        End If

        Try
            rsPages = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            ' The cursor is moved on only for rows that are kept; the two Delete branches do not
            ' call MoveNext themselves.
            Do While Not rsPages.EOF
                If Not gbCheckUserEditions(oClientInfo, rsPages.Fields("Edition").sValue) Then
                    rsPages.Delete()
                Else
                    ' This call fills lShowType, bChangeable, bShowPage and lPageIndex for the
                    ' page; a False result aborts the whole list.
                    If Not mbGetWorkplacePageSettings(oClientInfo, rsPages.Fields("PageName").sValue, _
                                              lShowType, bChangeable, bShowPage, lPageIndex) Then Throw New Exception("Fehler in mbGetWorkplacePageSettings!")
                    rsPages.Fields("Changeable").Value = glCInt(bChangeable)
                    rsPages.Fields("ShowPage").Value = glCInt(bShowPage)
                    rsPages.Fields("ShowType").Value = lShowType
                    ' The index is stored as zero-padded text so that ordering by this column is
                    ' also numeric: 900 becomes "000900" and sorts before 10000, which becomes
                    ' "010000".
                    rsPages.Fields("PageIndex").Value = Format(lPageIndex, "000000")
                    If Not bAll And Not bShowPage Then
                        rsPages.Delete()
                    Else
                        If sLastPage = rsPages.Fields("PageName").sValue Then
                            ' -1 is the value the builders test through Fields("Selected").bValue.
                            rsPages.Fields("Selected").Value = -1
                            bLastPageExists = True
                        End If
                        rsPages.MoveNext()
                    End If
                End If
            Loop
            ' Rewinds before reordering and before the fallback selection below, because the loop
            ' left the cursor at EOF.
            rsPages.MoveFirst()

            gbReOrderRs(rsPages, "PageIndex", False)

            ' Fallback selection: this applies when there is no stored last page, or when that
            ' page was filtered out. An empty result leaves nothing selected.
            If Not bLastPageExists And Not rsPages.EOF Then
                rsPages.Fields("Selected").Value = -1
            End If
            Return (rsPages)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload below, with PageType 0.
    ''' </summary>
    Public Shared Function gbAddWorkplacePage(ByVal oClientInfo As ClientInfo, _
                                              ByVal sPageName As String, _
                                              ByVal sPageDesc As String, _
                                              ByVal lCMSGroupID As Integer, _
                                              ByVal bChangeable As Boolean, _
                                              ByVal lPageIndex As Integer, _
                                              ByVal sEdition As String) As Boolean
        Return (gbAddWorkplacePage(oClientInfo, sPageName, sPageDesc, lCMSGroupID, bChangeable, lPageIndex, sEdition, 0))
    End Function

    ''' <summary>
    ''' Inserts one row into tdWorkplacePages and returns True only when exactly one row was
    ''' inserted. An empty edition is stored as NULL.
    ''' </summary>
    Public Shared Function gbAddWorkplacePage(ByVal oClientInfo As ClientInfo, _
                                              ByVal sPageName As String, _
                                              ByVal sPageDesc As String, _
                                              ByVal lCMSGroupID As Integer, _
                                              ByVal bChangeable As Boolean, _
                                              ByVal lPageIndex As Integer, _
                                              ByVal sEdition As String, _
                                              ByVal lPageType As Integer) As Boolean

        Dim sSQL As String
        ' get an empty pageindex
        If lPageIndex = 0 Then
            lPageIndex = 10000
            While gbDBExists(oClientInfo, "PageIndex", "tdWorkplacePages", "PageIndex=" & lPageIndex, wfEnumDataSources.wfDataSourceData)
                lPageIndex = lPageIndex + 100
            End While
        End If

        sSQL = "INSERT tdWorkplacePages(PageName,PageDesc,CMSGroupID,Changeable,PageIndex,Edition,PageType)VALUES($01,$02,$03,$04,$05,$06,$07)"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageDesc), True)
        sSQL = Replace(sSQL, "$03", lCMSGroupID, True)
        sSQL = Replace(sSQL, "$04", glCInt(bChangeable), True)
        sSQL = Replace(sSQL, "$05", lPageIndex, True)
        If sEdition.Length > 0 Then
            sSQL = Replace(sSQL, "$06", gsStr2Sql(sEdition), True)
        Else
            sSQL = Replace(sSQL, "$06", "NULL", True)
        End If

        sSQL = Replace(sSQL, "$07", lPageType, True)
        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Same insert as above, plus the IsOptional column, stored through glCInt.
    ''' </summary>
    Public Shared Function gbAddWorkplacePage(ByVal oClientInfo As ClientInfo, _
                                              ByVal sPageName As String, _
                                              ByVal sPageDesc As String, _
                                              ByVal lCMSGroupID As Integer, _
                                              ByVal bChangeable As Boolean, _
                                              ByVal lPageIndex As Integer, _
                                              ByVal sEdition As String, _
                                              ByVal lPageType As Integer, _
                                              ByVal bIsOptional As Boolean) As Boolean

        Dim sSQL As String
        ' get an empty pageindex
        If lPageIndex = 0 Then
            lPageIndex = 10000
            While gbDBExists(oClientInfo, "PageIndex", "tdWorkplacePages", "PageIndex=" & lPageIndex, wfEnumDataSources.wfDataSourceData)
                lPageIndex = lPageIndex + 100
            End While
        End If

        sSQL = "INSERT tdWorkplacePages(PageName,PageDesc,CMSGroupID,Changeable,PageIndex,Edition,PageType,IsOptional)VALUES($01,$02,$03,$04,$05,$06,$07,$08)"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageDesc), True)
        sSQL = Replace(sSQL, "$03", lCMSGroupID, True)
        sSQL = Replace(sSQL, "$04", glCInt(bChangeable), True)
        sSQL = Replace(sSQL, "$05", lPageIndex, True)
        If sEdition.Length > 0 Then
            sSQL = Replace(sSQL, "$06", gsStr2Sql(sEdition), True)
        Else
            sSQL = Replace(sSQL, "$06", "NULL", True)
        End If

        sSQL = Replace(sSQL, "$07", lPageType, True)
        sSQL = Replace(sSQL, "$08", glCInt(bIsOptional), True)

        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Assigns a page to a group with the given show and change types. Returns False and adds a
    ''' translated message to oClientInfo.oErrors when the group already has this page; otherwise
    ''' returns True only if exactly one row was inserted.
    ''' </summary>
    Public Shared Function gbAddWorkplacePageUserGroup(ByVal oClientInfo As ClientInfo, _
                                                       ByVal sGroupName As String, _
                                                       ByVal sPageName As String, _
                                                       ByVal lShowType As Integer, _
                                                       ByVal lChangeType As Integer) As Boolean
        Dim sSQL As String

        If gbDBExists(oClientInfo, "GroupName", "tdWorkplacePageUserGroups", "GroupName=" & gsStr2Sql(sGroupName) & " AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Diese Gruppe existiert bereits!"))
            Return (False)
        End If

        sSQL = "INSERT tdWorkplacePageUserGroups(GroupName,PageName,ShowType,ChangeType)VALUES($01,$02,$03,$04)"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sGroupName), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$03", lShowType, True)
        sSQL = Replace(sSQL, "$04", lChangeType, True)
        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Assigns a page directly to a user with a CMS site and show and change types. A duplicate
    ''' user and page pair returns False with a translated error message. A direct row takes
    ''' precedence over group rows in grsGetUserWorkplacePages.
    ''' </summary>
    Public Shared Function gbAddWorkplacePageUser(ByVal oClientInfo As ClientInfo, _
                                                  ByVal sUserName As String, _
                                                  ByVal sPageName As String, _
                                                  ByVal lCMSSiteID As Integer, _
                                                  ByVal lShowType As Integer, _
                                                  ByVal lChangeType As Integer) As Boolean
        Dim sSQL As String

        If gbDBExists(oClientInfo, "UserName", "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(sUserName) & " AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieser Benutzer existiert bereits!"))
            Return (False)
        End If

        sSQL = "INSERT tdWorkplacePageUsers(UserName,PageName,CMSSiteID,ShowType,ChangeType)VALUES($01,$02,$03,$04,$05)"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sUserName), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$03", lCMSSiteID, True)
        sSQL = Replace(sSQL, "$04", lShowType, True)
        sSQL = Replace(sSQL, "$05", lChangeType, True)
        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Rewrites description, CMS group, changeable flag, index and edition of the page named
    ''' sPageName; an empty edition becomes NULL. Returns True only when exactly one row was
    ''' updated, so an unknown page name gives False.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePage(ByVal oClientInfo As ClientInfo, _
                                                 ByVal sPageName As String, _
                                                 ByVal sPageDesc As String, _
                                                 ByVal lCMSGroupID As Integer, _
                                                 ByVal bChangeable As Boolean, _
                                                 ByVal lPageIndex As Integer, _
                                                 ByVal sEdition As String) As Boolean

        Dim sSQL As String = "PageDesc=$01,CMSGroupID=$02,Changeable=$03,PageIndex=$04,Edition=$05"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sPageDesc), True)
        sSQL = Replace(sSQL, "$02", lCMSGroupID, True)
        sSQL = Replace(sSQL, "$03", glCInt(bChangeable), True)
        sSQL = Replace(sSQL, "$04", lPageIndex, True)
        If sEdition.Length > 0 Then
            sSQL = Replace(sSQL, "$05", gsStr2Sql(sEdition), True)
        Else
            sSQL = Replace(sSQL, "$05", "NULL", True)
        End If

        If Not glDBUpdate(oClientInfo, "tdWorkplacePages", sSQL, "PageName=" & gsStr2Sql(sPageName)) = 1 Then
            Return (False)
        Else
            Return (True)
        End If

    End Function

    ''' <summary>
    ''' Same update as the overload above, plus the IsOptional flag.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePage(ByVal oClientInfo As ClientInfo, _
                                                 ByVal sPageName As String, _
                                                 ByVal sPageDesc As String, _
                                                 ByVal lCMSGroupID As Integer, _
                                                 ByVal bChangeable As Boolean, _
                                                 ByVal lPageIndex As Integer, _
                                                 ByVal sEdition As String, _
                                                 ByVal bIsOptional As Boolean) As Boolean

        Dim sSQL As String = "PageDesc=$01,CMSGroupID=$02,Changeable=$03,PageIndex=$04,Edition=$05,IsOptional=$06"
        sSQL = Replace(sSQL, "$01", gsStr2Sql(sPageDesc), True)
        sSQL = Replace(sSQL, "$02", lCMSGroupID, True)
        sSQL = Replace(sSQL, "$03", glCInt(bChangeable), True)
        sSQL = Replace(sSQL, "$04", lPageIndex, True)
        If sEdition.Length > 0 Then
            sSQL = Replace(sSQL, "$05", gsStr2Sql(sEdition), True)
        Else
            sSQL = Replace(sSQL, "$05", "NULL", True)
        End If
        sSQL = Replace(sSQL, "$06", glCInt(bIsOptional), True)

        If Not glDBUpdate(oClientInfo, "tdWorkplacePages", sSQL, "PageName=" & gsStr2Sql(sPageName)) = 1 Then
            Return (False)
        Else
            Return (True)
        End If

    End Function

    ''' <summary>
    ''' Changes only the CMS group of a page; True only when exactly one row matched.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal lCMSGroupID As Integer) As Boolean
        If Not glDBUpdate(oClientInfo, "tdWorkplacePages", "CMSGroupID=" & lCMSGroupID, "PageName=" & gsStr2Sql(sPageName)) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Updates only the CMSSiteID of the current user's row for the page, because -1 for show and
    ''' change type means "leave unchanged" in the overload below.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePageUsers(ByVal oClientInfo As ClientInfo, _
                                                      ByVal sPageName As String, _
                                                      ByVal lCMSSiteID As Integer) As Boolean
        Return (gbUpdateWorkplacePageUsers(oClientInfo, sPageName, oClientInfo.oClientProperties.sCurrentUser, lCMSSiteID, -1, -1))
    End Function

    ''' <summary>
    ''' Builds the SET list only from the arguments that are not -1, each followed by a comma, then
    ''' drops the last comma. For example, CMSSiteID 5 with both other values -1 gives
    ''' "CMSSiteID=5". At least one value must differ from -1 for a SET list to exist. Placeholders
    ''' missing from the list are simply not found by Replace. Returns True only when exactly one
    ''' user row was updated.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePageUsers(ByVal oClientInfo As ClientInfo, _
                                                      ByVal sPageName As String, _
                                                      ByVal sUserName As String, _
                                                      ByVal lCMSSiteID As Integer, _
                                                      ByVal lShowType As Integer, _
                                                      ByVal lChangeType As Integer) As Boolean
        Dim sSQL As String = String.Empty
        If Not lCMSSiteID = -1 Then sSQL = "CMSSiteID=$01,"
        If Not lShowType = -1 Then sSQL &= "ShowType=$02,"
        If Not lChangeType = -1 Then sSQL &= "ChangeType=$03,"
        sSQL = Mid(sSQL, 1, sSQL.Length - 1)
        sSQL = Replace(sSQL, "$01", lCMSSiteID, True)
        sSQL = Replace(sSQL, "$02", lShowType, True)
        sSQL = Replace(sSQL, "$03", lChangeType, True)
        If Not glDBUpdate(oClientInfo, "tdWorkplacePageUsers", sSQL, "UserName=" & gsStr2Sql(sUserName) & " AND PageName=" & gsStr2Sql(sPageName)) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Group counterpart of the method above, with the same -1 means "unchanged" rule for show type
    ''' and change type.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePageUserGroup(ByVal oClientInfo As ClientInfo, _
                                                          ByVal sGroupName As String, _
                                                          ByVal sPageName As String, _
                                                          ByVal lShowType As Integer, _
                                                          ByVal lChangeType As Integer) As Boolean
        Dim sSQL As String = String.Empty
        If Not lShowType = -1 Then sSQL &= "ShowType=$01,"
        If Not lChangeType = -1 Then sSQL &= "ChangeType=$02,"
        sSQL = Mid(sSQL, 1, sSQL.Length - 1)
        sSQL = Replace(sSQL, "$01", lShowType, True)
        sSQL = Replace(sSQL, "$02", lChangeType, True)
        If Not glDBUpdate(oClientInfo, "tdWorkplacePageUserGroups", sSQL, "GroupName=" & gsStr2Sql(sGroupName) & " AND PageName=" & gsStr2Sql(sPageName)) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Upsert of the current user's sort index for a page. A new row is created with ShowPage -1,
    ''' so storing an order never hides the page. An existing row gets only its PageIndex changed.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePageUserSettings(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal lPageIndex As Integer) As Boolean
        Dim sSQL As String = String.Empty
        If Not gbDBExists(oClientInfo, "PageName", "tdWorkplaceUserSettings", "PageName=" & gsStr2Sql(sPageName) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), wfEnumDataSources.wfDataSourceData) Then
            sSQL = "INSERT tdWorkplaceUserSettings(UserName,PageName,PageIndex,ShowPage)VALUES($01,$02,$03,-1)"
        Else
            sSQL = "UPDATE tdWorkplaceUserSettings SET PageIndex=$03 WHERE UserName=$01 AND PageName=$02"
        End If

        sSQL = Replace(sSQL, "$01", gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$03", lPageIndex, True)

        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Upsert of the current user's visibility flag for a page. A new row has no PageIndex, so
    ''' mbGetWorkplacePageSettings then falls back to the page table's index.
    ''' </summary>
    Public Shared Function gbUpdateWorkplacePageUserSettings(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal bShowPage As Boolean) As Boolean
        Dim sSQL As String = String.Empty
        If Not gbDBExists(oClientInfo, "PageName", "tdWorkplaceUserSettings", "PageName=" & gsStr2Sql(sPageName) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), wfEnumDataSources.wfDataSourceData) Then
            sSQL = "INSERT tdWorkplaceUserSettings(UserName,PageName,ShowPage)VALUES($01,$02,$03)"
        Else
            sSQL = "UPDATE tdWorkplaceUserSettings SET ShowPage=$03 WHERE UserName=$01 AND PageName=$02"
        End If

        sSQL = Replace(sSQL, "$01", gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
        sSQL = Replace(sSQL, "$02", gsStr2Sql(sPageName), True)
        sSQL = Replace(sSQL, "$03", glCInt(bShowPage), True)

        If Not glDBExecute(oClientInfo, sSQL) = 1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Removes the user's assignment and that user's personal settings for the page. The row counts
    ''' are not checked, so the result is False only when a call throws.
    ''' </summary>
    Public Shared Function gbDeleteWorkplacePageUser(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal sUserName As String) As Boolean
        Try
            glDBDelete(oClientInfo, "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(sUserName) & " AND PageName=" & gsStr2Sql(sPageName))
            glDBDelete(oClientInfo, "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(sUserName) & " AND PageName=" & gsStr2Sql(sPageName))
            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Removes one group's assignment to the page; True unless an exception is thrown.
    ''' </summary>
    Public Shared Function gbDeleteWorkplacePageUserGroup(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal sGroupName As String) As Boolean
        Try
            glDBDelete(oClientInfo, "tdWorkplacePageUserGroups", "GroupName=" & gsStr2Sql(sGroupName) & " AND PageName=" & gsStr2Sql(sPageName))
            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Removes the page from every group.
    ''' </summary>
    Public Shared Function gbDeleteWorkplacePageUserGroup(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Boolean
        Try
            glDBDelete(oClientInfo, "tdWorkplacePageUserGroups", "PageName=" & gsStr2Sql(sPageName))
            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the current user to the default content of a page. If one of the user's groups also
    ''' has the page, the user's own row is deleted, so the group row comes back through the UNION
    ''' in grsGetUserWorkplacePages. Otherwise the row is kept and only its CMSSiteID is reset to 0,
    ''' so the link is built from the page's CMS group without a user site.
    ''' </summary>
    Public Shared Function gbSetWorkplacePageDefault(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Boolean
        Try
            Dim lCMSGroupID As Integer = glGetDBValue(oClientInfo, "CMSGroupID", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)
            Dim lCMSSiteID As Integer = glGetDBValue(oClientInfo, "CMSSiteID", "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)
            Dim sGroupList As String = gsGetUserGroups(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, False, True)

            If sGroupList.Length > 0 And gbDBExists(oClientInfo, "PageName", "tdWorkplacePageUserGroups", "PageName=" & gsStr2Sql(sPageName) & " AND GroupName IN (" & sGroupList & ")", wfEnumDataSources.wfDataSourceData) Then
                glDBDelete(oClientInfo, "tdWorkplacePageUsers", "PageName=" & gsStr2Sql(sPageName) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            Else
                glDBUpdate(oClientInfo, "tdWorkplacePageUsers", "CMSSiteID=0", "PageName=" & gsStr2Sql(sPageName) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            End If

            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the CMS group stored on the page, because a group ID of 0 makes the overload below look
    ''' it up.
    ''' </summary>
    Public Shared Function glSetWorkplacePageCustom(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Integer
        Return (glSetWorkplacePageCustom(oClientInfo, sPageName, 0))
    End Function

    ''' <summary>
    ''' Gives the current user a personal CMS site for the page and returns that site's LayoutID;
    ''' the generated mOnWorkplaceAdapt script passes this value to the section designer. If the
    ''' user row already has a site, nothing is created and only its layout is looked up. Otherwise
    ''' a site named "&lt;translated description&gt;:&lt;user&gt;" in the page's group is reused or
    ''' created, and the user row is updated or added. Returns 0 on any error.
    ''' </summary>
    Public Shared Function glSetWorkplacePageCustom(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByVal lCMSGroupID As Integer) As Integer
        Dim lOriginalNewSiteID As Integer = 0
        Dim rsInfo As Recordset = Nothing
        Dim lNewLayoutID As Integer = 0
        Dim sSQL As String = String.Empty

        Try
            If lCMSGroupID = 0 Then lCMSGroupID = glGetDBValue(oClientInfo, "CMSGroupID", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)

            Dim lNewSiteID As Integer = glGetDBValue(oClientInfo, "CMSSiteID", "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)

            If lNewSiteID = 0 Then
                Dim sPageDesc As String = gsGetDBValue(oClientInfo, "PageDesc", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), "", wfEnumDataSources.wfDataSourceData)
                ' Looks for a site from an earlier customisation by name and group, so a second
                ' "adapt" does not build a second copy.
                lNewSiteID = glGetDBValue(oClientInfo, "SiteID", "tdCMSSites", "SiteDesc=" & gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser) & " AND MainSiteGroupID=" & lCMSGroupID, 0, wfEnumDataSources.wfDataSourceData)

                ' if it does not exist yet, create it
                If lNewSiteID = 0 Then
                    ' Reads the site type and designer section of the group's list layout; these
                    ' act as the template for the user's copy.
                    rsInfo = grsGetDBRecordset(oClientInfo, "SiteTypeID, LayoutID,DesignerID", "tdCMSSiteGroups inner join tdcmsLayouts on tdCMSSiteGroups.ListLayoutID = tdcmsLayouts.LayoutID", _
                        "SiteGroupID = " & lCMSGroupID, "", "", wfEnumDataSources.wfDataSourceData)

                    ' Copies the template's designer section under the user-specific name; the new
                    ' ID becomes the DesignerID of the new layout.
                    lOriginalNewSiteID = BusinessTasks.PrintServices.Section.glCopySection(oClientInfo, rsInfo.Item("DesignerID").lValue, gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser)

                    lNewLayoutID = glGetNextRecordID(oClientInfo, "tdCMSLayouts")
                    sSQL = "INSERT INTO tdCMSLayouts(LayoutID,LayoutDesc,SiteTypeID,DesignerID) VALUES($1$,$2$,$3$,$4$)"
                    sSQL = Replace(sSQL, "$1$", lNewLayoutID, True)
                    sSQL = Replace(sSQL, "$2$", gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser), True)
                    sSQL = Replace(sSQL, "$3$", rsInfo.Item("SiteTypeID").lValue, True)
                    sSQL = Replace(sSQL, "$4$", lOriginalNewSiteID, True)
                    glDBExecute(oClientInfo, sSQL)

                    lNewSiteID = glGetNextRecordID(oClientInfo, "tdCMSSites")
                    ' The new site points at the new layout, and its main site group is the page's
                    ' group.
                    sSQL = "INSERT INTO tdCMSSites(SiteID,SiteDesc,LayoutID,MainSiteGroupID) VALUES($1$,$2$,$4$,$5$)"
                    sSQL = Replace(sSQL, "$1$", lNewSiteID, True)
                    sSQL = Replace(sSQL, "$2$", gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser), True)
                    sSQL = Replace(sSQL, "$3$", rsInfo.Item("SiteTypeID").lValue, True)
                    sSQL = Replace(sSQL, "$4$", lNewLayoutID, True)
                    sSQL = Replace(sSQL, "$5$", lCMSGroupID, True)
                    glDBExecute(oClientInfo, sSQL)

                    ' insert site directly into group (important to find layout)
                    sSQL = "INSERT INTO tdCMSSiteGroupSites(SiteID,SiteGroupID) VALUES($1$,$2$)"
                    sSQL = Replace(sSQL, "$1$", lNewSiteID, True)
                    sSQL = Replace(sSQL, "$2$", lCMSGroupID, True)
                    glDBExecute(oClientInfo, sSQL)

                    rsInfo.Close()
                End If

                ' The user may already have a direct row with CMSSiteID 0, for example after
                ' gbSetWorkplacePageDefault. In that case the row is updated; otherwise a direct
                ' row is added with show type 1 and change type 2.
                If gbDBExists(oClientInfo, "PageName", "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
                    If Not gbUpdateWorkplacePageUsers(oClientInfo, sPageName, lNewSiteID) Then Throw New Exception("Fehler in gbUpdateWorkplacePageUsers!")
                Else
                    If Not gbAddWorkplacePageUser(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, sPageName, lNewSiteID, 1, 2) Then Throw New Exception("Fehler in gbAddWorkplacePageUser!")
                End If
            End If

            ' Read through the site, so the result is the same whether the site was just created,
            ' found by name or already linked.
            glSetWorkplacePageCustom = glGetDBValue(oClientInfo, "LayoutID", "tdCMSSites", "SiteID=" & lNewSiteID, 0, wfEnumDataSources.wfDataSourceData)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            glSetWorkplacePageCustom = 0
        Finally
            If Not rsInfo Is Nothing Then
                rsInfo.Close()
                rsInfo = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Clears all of the current user's order and visibility choices, so every page falls back to
    ''' the page table index and to the default visibility of its show type.
    ''' </summary>
    Public Shared Function gbResetWorkplacePageUserSettings(ByVal oClientInfo As ClientInfo) As Boolean
        glDBDelete(oClientInfo, "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
        Return (True)
    End Function

    ''' <summary>
    ''' Deletes the setting rows of every user for this page, not only the current user's rows.
    ''' </summary>
    Public Shared Function gbDeleteWorkplacePageUserSetting(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Boolean
        glDBDelete(oClientInfo, "tdWorkplaceUserSettings", "PageName=" & gsStr2Sql(sPageName))
        Return (True)
    End Function

    ''' <summary>
    ''' Moves a page one place up for the current user. First every page, hidden ones included (bAll
    ''' = True), is renumbered 100, 200, 300 and so on in its current order, so that neighbours are
    ''' exactly 100 apart. Then the page swaps index with the page 100 below it. Example: with A, B,
    ''' C at 100, 200, 300, moving C finds B at 200, so C gets 200 and B gets 300. Returns False as
    ''' soon as one settings write fails.
    ''' </summary>
    Public Shared Function gbSetWorkplacePageIndexUp(ByVal oClientInfo As ClientInfo, _
                                                     ByVal sPageName As String) As Boolean
        Dim rsPages As Recordset = grsGetUserWorkplacePages(oClientInfo, True)
        Dim sUpperPage As String
        Dim lPageIndex As Integer = 100
        Dim lCurPageIndex As Integer

        While Not rsPages.EOF
            If Not gbUpdateWorkplacePageUserSettings(oClientInfo, rsPages.Fields("PageName").sValue, lPageIndex) Then Return (False)
            lPageIndex = lPageIndex + 100
            rsPages.MoveNext()
        End While
        rsPages.Close()

        lCurPageIndex = glGetDBValue(oClientInfo, "PageIndex", "tdWorkplaceUserSettings", "PageName=" & gsStr2Sql(sPageName) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, wfEnumDataSources.wfDataSourceData)
        sUpperPage = gsGetDBValue(oClientInfo, "PageName", "tdWorkplaceUserSettings", "PageIndex=" & (lCurPageIndex - 100) & " AND UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "", wfEnumDataSources.wfDataSourceData)

        If Not gbUpdateWorkplacePageUserSettings(oClientInfo, sPageName, lCurPageIndex - 100) Then Return (False)
        If Not gbUpdateWorkplacePageUserSettings(oClientInfo, sUpperPage, lCurPageIndex) Then Return (False)

        Return (True)
    End Function

    ''' <summary>
    ''' Creates a new global page and returns its generated name, or an empty string on failure. The
    ''' layout of the "WorkplaceMyWorkplace" page's CMS group serves as the template: its designer
    ''' section is copied, and a new layout and a new site group are built around the copy. The
    ''' group is placed under the "System_Workplace" site group when that group exists. Application
    ''' errors go to oErrors translated; other errors are logged.
    ''' </summary>
    Public Shared Function gsCreateGlobalWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageDesc As String) As String
        Dim lNum As Integer = 1
        Dim sPageName As String = "WorkplaceGlobal" & lNum
        Dim rsInfo As Recordset = Nothing
        Dim lCMSLayoutID As Integer = 0
        Dim lOriginalNewSiteID As Integer = 0
        Dim lCMSGroupID As Integer
        Dim sSQL As String = String.Empty
        Dim lSystemSiteGroupID As Integer

        Try
            ' Picks the first free name in the sequence WorkplaceGlobal1, WorkplaceGlobal2, and so
            ' on.
            While gbDBExists(oClientInfo, "PageName", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData)
                lNum = lNum + 1
                sPageName = "WorkplaceGlobal" & lNum
            End While

            lCMSGroupID = glGetDBValue(oClientInfo, "CMSGroupID", "tdWorkplacePages", "PageName=" & gsStr2Sql("WorkplaceMyWorkplace"), 0, wfEnumDataSources.wfDataSourceData)
            rsInfo = grsGetDBRecordset(oClientInfo, "SiteTypeID, LayoutID,DesignerID", "tdCMSSiteGroups inner join tdcmsLayouts on tdCMSSiteGroups.ListLayoutID = tdcmsLayouts.LayoutID", _
                "SiteGroupID = " & lCMSGroupID, "", "", wfEnumDataSources.wfDataSourceData)

            lOriginalNewSiteID = BusinessTasks.PrintServices.Section.glCopySection(oClientInfo, rsInfo.Item("DesignerID").lValue, gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser)

            lCMSLayoutID = glGetNextRecordID(oClientInfo, "tdCMSLayouts")
            sSQL = "INSERT INTO tdCMSLayouts(LayoutID,LayoutDesc,SiteTypeID,DesignerID) VALUES($1$,$2$,$3$,$4$)"
            sSQL = Replace(sSQL, "$1$", lCMSLayoutID, True)
            sSQL = Replace(sSQL, "$2$", gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser), True)
            sSQL = Replace(sSQL, "$3$", rsInfo.Item("SiteTypeID").lValue, True)
            sSQL = Replace(sSQL, "$4$", lOriginalNewSiteID, True)
            glDBExecute(oClientInfo, sSQL)

            ' From here on lCMSGroupID is the new site group, not the template group; the page row
            ' below is stored with this new ID.
            lCMSGroupID = glGetNextRecordID(oClientInfo, "tdCMSSiteGroups")
            sSQL = "INSERT INTO tdCMSSiteGroups(SiteGroupID,SiteGroupDesc,ListLayoutID) VALUES($1$,$2$,$3$)"
            sSQL = Replace(sSQL, "$1$", lCMSGroupID, True)
            sSQL = Replace(sSQL, "$2$", gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & gsTranslate(oClientInfo, "Global")), True)
            sSQL = Replace(sSQL, "$3$", lCMSLayoutID, True)
            glDBExecute(oClientInfo, sSQL)

            lSystemSiteGroupID = glGetDBValue(oClientInfo, "SiteGroupID", "tdCMSSiteGroups", "SiteGroupDesc=" & gsStr2Sql("System_Workplace"), 0, wfEnumDataSources.wfDataSourceData)
            Dim sError As String = String.Empty
            If lSystemSiteGroupID > 0 Then
                ' Level 3 and the two group IDs are passed to gbInsertGroupTree; on failure its
                ' error text is logged, and a generic translated message is reported to the user.
                If Not gbInsertGroupTree(oClientInfo, "CMSSiteGroups", gsCStr(lSystemSiteGroupID), gsCStr(lCMSGroupID), 3, sError) Then
                    LogSysEvent(sError, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
                    Throw New wfAppException("Es ist ein Fehler bei der Verarbeitung aufgetreten!")
                End If
            End If

            ' Registered as a changeable page of type 2, with an automatically chosen index and no
            ' edition.
            If Not gbAddWorkplacePage(oClientInfo, sPageName, sPageDesc, lCMSGroupID, True, 0, String.Empty, 2) Then Throw New wfAppException("Es ist ein Fehler bei der Verarbeitung aufgetreten!")
            rsInfo.Close()
            Return (sPageName)
        Catch ex As wfAppException
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, ex.Message))
            Return (String.Empty)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (String.Empty)
        Finally
            If Not rsInfo Is Nothing Then
                rsInfo.Close()
                rsInfo = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a personal page for the current user and returns its name, or an empty string with
    ''' the reason in oErrors or the log. If a CMS site named "&lt;translated
    ''' description&gt;:&lt;user&gt;" already exists, the matching page of this user with the same
    ''' description is reused and assigned to the user again if needed. Otherwise a new page of type
    ''' 1 is added in the "WorkplaceMyWorkplace" CMS group, and glSetWorkplacePageCustom gives it
    ''' the user's own site.
    ''' </summary>
    Public Shared Function gsCreateCustomWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageDesc As String) As String
        Try
            Dim lNum As Integer = 1
            Dim sPageName As String = "WorkplaceMyWorkplace" & oClientInfo.oClientProperties.sCurrentUser & lNum
            Dim lCMSGroupID As Integer
            Dim lCMSSiteID As Integer
            Dim lOldSiteID As Integer = 0

            lOldSiteID = mlCheckUniqueCustomWorkplacePage(oClientInfo, sPageDesc)
            If lOldSiteID > 0 Then
                ' A site exists but no page of this user with that description is found, so the
                ' name counts as taken by something else and is rejected.
                sPageName = gsGetDBValue(oClientInfo, "PageName", "tdWorkplacePages", "LEFT(PageName, 25)=" & gsStr2Sql("WorkplaceMyWorkplace" & oClientInfo.oClientProperties.sCurrentUser) & _
                                         " AND PageDesc=" & gsStr2Sql(sPageDesc), "", wfEnumDataSources.wfDataSourceData)
                If sPageName.Length = 0 Then Throw New wfAppException("Eine Seite mit diesem Namen existiert bereits!")

                If Not gbDBExists(oClientInfo, "PageName", "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
                    If Not gbAddWorkplacePageUser(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, sPageName, lOldSiteID, 1, 2) Then Throw New wfAppException("Diese Seite konnte den aktiven Seiten nicht hinzugefügt werden!")
                End If

                Return (sPageName)
            End If

            ' Names are "WorkplaceMyWorkplace" + user + counter; the counter goes up until the
            ' name is unused.
            While gbDBExists(oClientInfo, "PageName", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData)
                lNum = lNum + 1
                sPageName = "WorkplaceMyWorkplace" & oClientInfo.oClientProperties.sCurrentUser & lNum
            End While
            lCMSGroupID = glGetDBValue(oClientInfo, "CMSGroupID", "tdWorkplacePages", "PageName=" & gsStr2Sql("WorkplaceMyWorkplace"), 0, wfEnumDataSources.wfDataSourceData)

            If Not gbAddWorkplacePage(oClientInfo, sPageName, sPageDesc, lCMSGroupID, True, 0, String.Empty, 1) Then Throw New wfAppException("Es ist ein Fehler bei der Verarbeitung aufgetreten!")

            ' A 0 result means the site or layout could not be set up, so the page row just
            ' inserted stays without a user site and the call reports failure.
            lCMSSiteID = glSetWorkplacePageCustom(oClientInfo, sPageName, lCMSGroupID)
            If lCMSSiteID = 0 Then Throw New wfAppException("Es ist ein Fehler bei der Verarbeitung aufgetreten!")

            Return (sPageName)
        Catch ex As wfAppException
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, ex.Message))
            Return (String.Empty)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Removes only the current user's assignment; the page row, group rows and settings remain.
    ''' </summary>
    Public Shared Function gbDeleteCustomWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Boolean
        glDBDelete(oClientInfo, "tdWorkplacePageUsers", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND PageName=" & gsStr2Sql(sPageName))
        Return (True)
    End Function

    ''' <summary>
    ''' Deletes a page inside one transaction: the settings of all users, the current user's
    ''' assignment, all group assignments, then the page row itself, which must delete exactly one
    ''' row. Any failure rolls back every step and returns False.
    ''' </summary>
    Public Shared Function gbDeleteWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageName As String) As Boolean
        Try
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            If Not gbDeleteWorkplacePageUserSetting(oClientInfo, sPageName) Then Throw New Exception("Fehler in gbDeleteWorkplacePageUserSetting!")
            If Not gbDeleteWorkplacePageUser(oClientInfo, sPageName, oClientInfo.oClientProperties.sCurrentUser) Then Throw New Exception("Fehler in gbDeleteWorkplacePageUser!")
            If Not gbDeleteWorkplacePageUserGroup(oClientInfo, sPageName) Then Throw New Exception("Fehler in gbDeleteWorkplacePageUserGroup!")
            If Not glDBDelete(oClientInfo, "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName)) = 1 Then Throw New Exception("Fehler in delete tdWorkplacePages!")

            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

            Return (True)
        Catch ex As Exception
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SiteID of a site named "&lt;translated description&gt;:&lt;current user&gt;" in
    ''' any site group, or 0 when there is none.
    ''' </summary>
    Private Shared Function mlCheckUniqueCustomWorkplacePage(ByVal oClientInfo As ClientInfo, ByVal sPageDesc As String) As Integer
        Return (glGetDBValue(oClientInfo, "SiteID", "tdCMSSites", "SiteDesc=" & gsStr2Sql(gsTranslate(oClientInfo, sPageDesc) & ":" & oClientInfo.oClientProperties.sCurrentUser), 0, wfEnumDataSources.wfDataSourceData))
    End Function

#End Region 'Public Functions...

#Region "Private Methods..."

    ' create workplace page HTML and return it
    Private Shared Function mbAddWorkplacePages(ByVal oInfo As ASPCMSInfo, _
                                                ByVal oHTML As FastString, _
                                                ByVal rsPages As Recordset) As Boolean
        Dim oPageHTML As New FastString
        Dim sScrolling As String
        Dim sIframeStyle As String

        Try
            If gbIsIE(oInfo.oClientInfo) Then
                sScrolling = " scrolling=""no"" "
                sIframeStyle = "overflow-y:hidden;overflow-x:hidden;"
            Else
                sScrolling = ""
                sIframeStyle = "overflow-y:auto;overflow-x:hidden;"
            End If

            oPageHTML.bAppend("<TABLE cellpadding=0 cellSpacing=0 class=""clsWPTable""><TR><TD>" & vbCrLf)
            Do While Not rsPages.EOF
                ' One iframe per page. Its id and name are "fra" + PageName, which the generated
                ' script uses to find it. The placeholders are filled right after each row is
                ' appended, so no placeholder is left in the buffer when the next row is added.
                oPageHTML.bAppend("<iframe " & sScrolling & " id=$01 name=$01 width=$03 height=$03 border=0 frameborder=0 src=""$02"" style=""$04"" ></iframe>" & vbCrLf)
                oPageHTML.bReplace("$01", "fra" & rsPages.Fields("PageName").sValue)
                ' Only the selected page loads its CMS content at once. The others start hidden
                ' with empty.htm, and mShowWorkplacePage loads them the first time they are shown
                ' by checking the src suffix.
                If rsPages.Fields("Selected").bValue Then
                    oPageHTML.bReplace("$02", msGetWorkplacePageLink(oInfo, rsPages.Fields("CMSGroupID").lValue, rsPages.Fields("CMSSiteID").lValue))
                    oPageHTML.bReplace("$03", "100%")
                    oPageHTML.bReplace("$04", sIframeStyle & "background-color:#eee;")
                Else
                    oPageHTML.bReplace("$02", oInfo.oClientInfo.sWebPageRoot & "/empty.htm")
                    oPageHTML.bReplace("$03", "100%")
                    oPageHTML.bReplace("$04", sIframeStyle & "display:none;background-color:#eee;")
                End If
                rsPages.MoveNext()
            Loop
            ' Leaves the shared recordset at its first row for any later reader.
            rsPages.MoveFirst()
            oPageHTML.bAppend("</TD></TR></TABLE>" & vbCrLf)

            oHTML.bAppend(oPageHTML.sString)
            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        Finally
            If Not oPageHTML Is Nothing Then
                oPageHTML.bClear()
                oPageHTML = Nothing
            End If
        End Try
    End Function

    ' create workplace HEADERS HTML and return it
    Private Shared Function mbAddWorkplaceHeaders(ByVal oClientInfo As ClientInfo, _
                                                  ByVal oHTML As FastString, _
                                                  ByVal rsPages As Recordset, _
                                                  ByVal b50 As Boolean) As Boolean
        Dim oHeaderHTML As New FastString
        Dim sClass As String = String.Empty
        Dim sHeaderClass As String = String.Empty

        Try
            oHeaderHTML.bAppend("<TABLE width=""100%"" cellpadding=0 cellSpacing=0><TR>" & vbCrLf)
            Do While Not rsPages.EOF
                ' The tab that is selected at render time gets the selected link and column
                ' classes; the script resets every tab to the plain classes before highlighting
                ' the clicked one.
                If rsPages.Fields("Selected").bValue Then
                    sClass = wfPageLinkSelected
                    sHeaderClass = wfHeaderColumnSelected
                Else
                    sClass = wfPageLink
                    sHeaderClass = wfHeaderColumn
                End If

                ' Cells are "col" + PageName and links are "lnk" + PageName; these ids must match
                ' the names the generated mShowWorkplacePage script looks up.
                oHeaderHTML.bAppend("<TD id=col$01 width=""1px"" class=""$02"">" & vbCrLf)
                oHeaderHTML.bAppend("<A id=lnk$01 onmouseover=""mChangeMouseClass(this);"" ")
                oHeaderHTML.bAppend("onmouseout=""mChangeMouseClass(this);"" class=""$03"" onclick=""mShowWorkplacePage('$01')"">")
                oHeaderHTML.bAppend("<nobr>")
                oHeaderHTML.bAppend("$04")
                oHeaderHTML.bAppend("</nobr>")
                oHeaderHTML.bAppend("</A></TD>" & vbCrLf)
                oHeaderHTML.bReplace("$01", rsPages.Fields("PageName").sValue)
                oHeaderHTML.bReplace("$02", sHeaderClass)
                oHeaderHTML.bReplace("$03", sClass)
                ' The tab text is the translated page description, HTML-encoded before it goes
                ' into the markup.
                oHeaderHTML.bReplace("$04", gsEncodeStringHTML(gsTranslate(oClientInfo, rsPages.Fields("PageDesc").sValue)))
                rsPages.MoveNext()
            Loop
            rsPages.MoveFirst()

            oHeaderHTML.bAppend("<TD class=""clsWPHeaderLastColumn"">" & vbCrLf)

            ' The indexes are fixed: 0 is the Standard button, 1 the Layout button, 2 the
            ' configure button and 3 the refresh button. Later code refers to them by index.
            Dim asLabels() As String = New String() {"Standard", "Layout", "Register", "Aktualisieren"}
            If b50 Then asLabels(2) = "Register anpassen"

            ' translate array
            gbTranslateArray(oClientInfo, asLabels)

            If b50 Then
                oHeaderHTML.bAppend("<nobr>")

                ' refresh button
                Dim sMouseEvents As String = "onmouseover=""this.style.backgroundColor='#a0d0ff'"" " & _
                                             "onmouseout=""this.style.backgroundColor=''"" style=""cursor:hand"" "

                ' Quotes in the translated label are escaped because the label is placed inside
                ' the double-quoted title attribute of the image.
                asLabels(3) = Replace(asLabels(3), """", "&quot;", True)
                asLabels(3) = "<img src=""" & oClientInfo.sWebPageRoot & "/images/workplace50/refresh.png"" " & sMouseEvents & " title=""" & asLabels(3) & """ >"

                oHeaderHTML.bAppend("<a id=cmdConfigure class='$01' style=""padding-right:0px"" onmouseover=""this.className='$02';""")
                oHeaderHTML.bAppend("onmouseout=""this.className='$01';"" onclick=""mRefreshWorkplaceInfo();"">")
                oHeaderHTML.bAppend(asLabels(3) & "</a>" & vbCrLf)
                oHeaderHTML.bReplace("$01", wfCmd)
                oHeaderHTML.bReplace("$02", wfCmdUnderline)
            End If

            If b50 Then
                ' configuration button
                Dim sMouseEvents As String = "onmouseover=""this.style.backgroundColor='#a0d0ff'"" " & _
                                             "onmouseout=""this.style.backgroundColor=''"" style=""cursor:hand"" "

                asLabels(2) = Replace(asLabels(2), """", "&quot;", True)
                asLabels(2) = "<img src=""" & oClientInfo.sWebPageRoot & "/images/workplace50/settings.png"" " & sMouseEvents & " title=""" & asLabels(2) & """ >"
            End If

            ' The configure button appears only with this task permission; without it, an empty
            ' span of the same class keeps the last column from collapsing.
            If gbCheckTaskPermission(oClientInfo, "ChangeRegistersOnWorkplace", "", "Register anpassen auf Arbeitsplatzfenster") Then
                oHeaderHTML.bAppend("<a id=cmdConfigure class='$01' style=""padding-left:2px""  onmouseover=""this.className='$02';""")
                oHeaderHTML.bAppend("onmouseout=""this.className='$01';"" onclick=""mOpenWorkplaceConfiguration();"">")
                oHeaderHTML.bAppend(asLabels(2) & "</a>" & vbCrLf)
            Else
                oHeaderHTML.bAppend("<span class='$01'>&nbsp</span>")
            End If
            ' Fills the class placeholders of whichever configure markup was appended just above.
            oHeaderHTML.bReplace("$01", wfCmd)
            oHeaderHTML.bReplace("$02", wfCmdUnderline)

            If b50 Then
                oHeaderHTML.bAppend("</nobr>")
            Else
                ' This branch, reached only when b50 is False, adds per-page Standard and Adapt
                ' buttons under the tabs. The script hides and shows them by the ids "cmd" +
                ' PageName + "Standard" and "cmd" + PageName + "Adapt".
                Dim sDisplay As String = String.Empty

                oHeaderHTML.bAppend("<br><nobr>")
                Do While Not rsPages.EOF
                    If Not rsPages.Fields("Selected").bValue Then sDisplay = "style='display:none;'"

                    ' make link if page is changeable
                    If rsPages.Fields("Changeable").lValue = -1 Then
                        If rsPages.Fields("CMSSiteID").lValue > 0 Then
                            ' default button
                            oHeaderHTML.bAppend("<a id=cmd$01Standard $02 class='$03' onmouseover=""this.className='$04';""")
                            oHeaderHTML.bAppend("onmouseout=""this.className='$03';"" onclick=""mOnWorkplaceDefault('$05')"">" & asLabels(0) & "</a>" & vbCrLf)
                        End If

                        ' adaption button
                        oHeaderHTML.bAppend("<a id=cmd$01Adapt $02 class='$03' onmouseover=""this.className='$04';""")
                        oHeaderHTML.bAppend("onmouseout=""this.className='$03';"" onclick=""mOnWorkplaceAdapt('$05');"">" & asLabels(1) & "</a>" & vbCrLf)

                        oHeaderHTML.bReplace("$01", rsPages.Fields("PageName").sValue)
                        oHeaderHTML.bReplace("$02", sDisplay)
                        oHeaderHTML.bReplace("$03", wfCmd)
                        oHeaderHTML.bReplace("$04", wfCmdUnderline)
                        oHeaderHTML.bReplace("$05", rsPages.Fields("PageName").sValue)
                    End If

                    rsPages.MoveNext()
                Loop
                rsPages.MoveFirst()

                oHeaderHTML.bAppend("</nobr>")
            End If

            oHeaderHTML.bAppend("</TD>" & vbCrLf)
            oHeaderHTML.bAppend("</TR></TABLE>" & vbCrLf)

            oHTML.bAppend(oHeaderHTML.sString)
            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        Finally
            If Not oHeaderHTML Is Nothing Then
                oHeaderHTML.bClear()
                oHeaderHTML = Nothing
            End If
        End Try
    End Function

    ' create workplace Javascript code and return it
    Private Shared Function mbAddJavascript(ByVal oInfo As ASPCMSInfo, ByVal oHTML As FastString, ByVal rsPages As Recordset, ByVal b50 As Boolean) As Boolean
        Dim oJavaHTML As New FastString
        Dim sChangeRegisterFunction As String

        Try
            oJavaHTML.bAppend("<script LANGUAGE=""JavaScript"">" & vbCrLf)
            oJavaHTML.bAppend("function mShowWorkplacePage(sPage){")
            Do While Not rsPages.EOF
                ' A fixed statement per page, because the script only knows the page names that
                ' were rendered. Adding a page means the markup must be rendered again.
                oJavaHTML.bAppend("document.getElementById(""fra$01"").style.display = 'none';" & vbCrLf)
                oJavaHTML.bAppend("document.getElementById(""lnk$01"").className = 'clsWPLink';" & vbCrLf)
                oJavaHTML.bAppend("document.getElementById(""col$01"").className = 'clsWPHeaderColumn';" & vbCrLf)
                ' The per-page buttons exist only in the non-50 header, so they are only hidden
                ' there; the lines that show them again below are wrapped in try because the
                ' buttons may be missing.
                If Not b50 AndAlso rsPages.Fields("Changeable").lValue = -1 Then
                    If rsPages.Fields("CMSSiteID").lValue > 0 Then
                        oJavaHTML.bAppend("document.getElementById(""cmd$01Standard"").style.display='none';" & vbCrLf)
                    End If
                    oJavaHTML.bAppend("document.getElementById(""cmd$01Adapt"").style.display='none';" & vbCrLf)
                End If
                oJavaHTML.bReplace("$01", rsPages.Fields("PageName").sValue)
                ' remember last shown page
                oJavaHTML.bAppend("gSetUserPreference('Workplace_LastPage', sPage, false, false);" & vbCrLf)
                rsPages.MoveNext()
            Loop
            rsPages.MoveFirst()

            oJavaHTML.bAppend("var sWPPageSrc = document.getElementById('fra' + sPage).src;" & vbCrLf)
            ' '/empty.htm' has exactly 10 characters, so this checks whether the frame has never
            ' been loaded.
            oJavaHTML.bAppend("if(gsRight(sWPPageSrc,10) == '/empty.htm'){")
            oJavaHTML.bAppend("mRefreshWorkplacePage(sPage);")
            oJavaHTML.bAppend("}" & vbCrLf)
            oJavaHTML.bAppend("document.getElementById('fra' + sPage).style.display = '';" & vbCrLf)
            oJavaHTML.bAppend("document.getElementById('lnk' + sPage).className = 'clsWPLinkSelectedUnderline';" & vbCrLf)
            oJavaHTML.bAppend("document.getElementById('col' + sPage).className = 'clsWPHeaderColumnSelected';" & vbCrLf)
            oJavaHTML.bAppend("try{document.getElementById('cmd' + sPage + 'Standard').style.display='';}catch(e){}" & vbCrLf)
            oJavaHTML.bAppend("try{document.getElementById('cmd' + sPage + 'Adapt').style.display='';}catch(e){}" & vbCrLf)

            ' The recordset was rewound above, so this passes the first page's frame name; the try
            ' and catch cover pages where mOnChangeRegister is not defined.
            If Not rsPages.EOF Then
                oJavaHTML.bAppend("try{mOnChangeRegister('fra" & rsPages.Fields("PageName").sValue & "')}" & vbCrLf)
                oJavaHTML.bAppend("catch(e){}" & vbCrLf)
            End If
            oJavaHTML.bAppend("}" & vbCrLf)

            oJavaHTML.bAppend("function mRefreshWorkplacePage(sPage){" & vbCrLf)
            Do While Not rsPages.EOF
                ' One if-block per page maps a page name to its CMS link, so the link can be built
                ' on the server with the current client's values.
                oJavaHTML.bAppend("if('fra' + sPage == 'fra" & rsPages.Fields("PageName").sValue & "'){" & vbCrLf)
                oJavaHTML.bAppend("document.getElementById(""fra" & rsPages.Fields("PageName").sValue & """).src = '" & msGetWorkplacePageLink(oInfo, rsPages.Fields("CMSGroupID").lValue, rsPages.Fields("CMSSiteID").lValue) & "';" & vbCrLf)
                oJavaHTML.bAppend("}" & vbCrLf)
                rsPages.MoveNext()
            Loop
            rsPages.MoveFirst()
            oJavaHTML.bAppend("}")

            oJavaHTML.bAppend("function mChangeMouseClass(oCtrl){" & vbCrLf)
            oJavaHTML.bAppend("if(oCtrl.className=='clsWPLink'){oCtrl.className='clsWPLinkUnderline'}" & vbCrLf)
            oJavaHTML.bAppend("else if(oCtrl.className=='clsWPLinkSelected'){oCtrl.className='clsWPLinkSelectedUnderline'}" & vbCrLf)
            oJavaHTML.bAppend("else if(oCtrl.className=='clsWPLinkSelectedUnderline'){oCtrl.className='clsWPLinkSelected'}" & vbCrLf)
            oJavaHTML.bAppend("else if(oCtrl.className=='clsWPLinkUnderline'){oCtrl.className='clsWPLink'}}" & vbCrLf)

            oJavaHTML.bAppend("function mOnWorkplaceDefault(sPage){" & vbCrLf)
            ' The server resets the page to its default, after which the whole workplace is
            ' refreshed to show it.
            oJavaHTML.bAppend("gsCallServerMethod('WorkplaceInfoData.aspx?Cmd=SetWorkplacePageDefault&PageName=' + sPage, '');" & vbCrLf)
            oJavaHTML.bAppend("mRefreshWorkplaceInfo('');}" & vbCrLf)

            oJavaHTML.bAppend("function mOnWorkplaceAdapt(sPage){" & vbCrLf)
            ' The server returns the LayoutID from glSetWorkplacePageCustom. Because 0 is returned
            ' as text, it is not empty, so the designer is opened with whatever value the server
            ' sends back.
            oJavaHTML.bAppend("var sLayoutID = gsCallServerMethod('WorkplaceInfoData.aspx?Cmd=SetWorkplacePageCustom&PageName=' + sPage, '');" & vbCrLf)
            oJavaHTML.bAppend("if(sLayoutID != ''){" & vbCrLf)
            oJavaHTML.bAppend("gbCallSectionDesigner(1000, sLayoutID, 1);" & vbCrLf)
            oJavaHTML.bAppend("mRefreshWorkplaceInfo('');}" & vbCrLf)
            oJavaHTML.bAppend("}" & vbCrLf)

            sChangeRegisterFunction = "msWebPageRoot + '/ie50/system/workplace/WorkplaceOptions/WorkplaceOptionsMain.aspx?ClientID=' + msClientID"
            oJavaHTML.bAppend("function mOpenWorkplaceConfiguration(){" & vbCrLf)
            oJavaHTML.bAppend("  gCallModalWindow(" & sChangeRegisterFunction & ",'WorkplaceOptions','',false, function(sRes){" & vbCrLf)
            oJavaHTML.bAppend("if(sRes == 'OK;'){mRefreshWorkplaceInfo('');}" & vbCrLf)
            oJavaHTML.bAppend("});" & vbCrLf)
            oJavaHTML.bAppend("}" & vbCrLf)

            oJavaHTML.bAppend("</script>" & vbCrLf)

            oHTML.bAppend(oJavaHTML.sString)

            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        Finally
            If Not oJavaHTML Is Nothing Then
                oJavaHTML.bClear()
                oJavaHTML = Nothing
            End If
        End Try
    End Function

    ' return link for selected page based on CMS
    Private Shared Function msGetWorkplacePageLink(ByVal oInfo As ASPCMSInfo, ByVal lCMSGroupID As Integer, ByVal lCMSSiteID As Integer) As String
        Dim sRes As String = gsActionCMS(oInfo, lCMSSiteID, lCMSGroupID, oInfo.bSSL)

        sRes = Replace(sRes, oInfo.wfCacheClientID, oInfo.oClientInfo.sClientID, True)
        sRes = Replace(sRes, oInfo.sWebPageRootSSL, oInfo.sWebPageRootSSLFinal, True)
        sRes = Replace(sRes, oInfo.sWebPageRoot, oInfo.oClientInfo.sWebPageRoot, True)
        sRes &= "&IsWorkplace=-1"

        Return (sRes)
    End Function

    ''' <summary>
    ''' Overload for callers that need neither show type nor change type; both are read into locals
    ''' and discarded.
    ''' </summary>
    Private Shared Function mbGetWorkplacePageSettings(ByVal oClientInfo As ClientInfo, _
                                                       ByVal sPageName As String, _
                                                       ByRef bChangeable As Boolean, _
                                                       ByRef bShowPage As Boolean, _
                                                       ByRef lPageIndex As Integer) As Boolean
        Dim lShowType As Integer = 0
        Dim lChangeType As Integer = 0
        If Not mbGetWorkplacePageSettings(oClientInfo, sPageName, lShowType, lChangeType, bChangeable, bShowPage, lPageIndex) Then Return (False)
        Return (True)
    End Function

    ''' <summary>
    ''' Overload used by grsGetUserWorkplacePages: returns the show type and drops the change type.
    ''' </summary>
    Private Shared Function mbGetWorkplacePageSettings(ByVal oClientInfo As ClientInfo, _
                                                       ByVal sPageName As String, _
                                                       ByRef lShowType As Integer, _
                                                       ByRef bChangeable As Boolean, _
                                                       ByRef bShowPage As Boolean, _
                                                       ByRef lPageIndex As Integer) As Boolean
        Dim lChangeType As Integer = 0
        If Not mbGetWorkplacePageSettings(oClientInfo, sPageName, lShowType, lChangeType, bChangeable, bShowPage, lPageIndex) Then Return (False)
        Return (True)
    End Function

    ''' <summary>
    ''' Resolves the effective settings of one page for the current user. The defaults are show type
    ''' 0, change type 0, not changeable and shown. The user row wins when it exists; group rows are
    ''' used when there is no user row, and for the change type when the user row's change type is
    ''' 1. The page is changeable only if the page table allows it and the resolved change type is
    ''' neither 0 nor 1. When UsePermissions is off, the change type and show type are overridden by
    ''' the page flag and the per-user settings.
    ''' </summary>
    Private Shared Function mbGetWorkplacePageSettings(ByVal oClientInfo As ClientInfo, _
                                                       ByVal sPageName As String, _
                                                       ByRef lShowType As Integer, _
                                                       ByRef lChangeType As Integer, _
                                                       ByRef bChangeable As Boolean, _
                                                       ByRef bShowPage As Boolean, _
                                                       ByRef lPageIndex As Integer) As Boolean
        Dim rsInfo As FastRecordset = Nothing

        lShowType = 0
        lChangeType = 0
        bChangeable = False
        bShowPage = True

        Try
            rsInfo = gfrsGetFastRecordset(oClientInfo, "ShowType,ChangeType", "tdWorkplacePageUsers", _
                "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                "AND PageName=" & gsStr2Sql(sPageName), "", "", wfEnumDataSources.wfDataSourceData)

            ' No direct user row: both types come from the user's groups. Without groups or group
            ' rows they stay 0, which hides the page further down.
            If rsInfo.EOF Then
                ' check group permissions
                mbGetWorkplacePageGroupSettings(oClientInfo, sPageName, lShowType, lChangeType)
            Else
                lShowType = rsInfo.Fields(0).lValue
                lChangeType = rsInfo.Fields(1).lValue

                ' Change type 1 on the user row defers to the groups, and only the change type is
                ' taken from them.
                If lChangeType = 1 Then
                    ' check group permissions
                    mbGetWorkplacePageGroupSettings(oClientInfo, sPageName, lChangeType)
                End If
            End If

            bChangeable = gbGetDBValue(oClientInfo, "Changeable", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), False, wfEnumDataSources.wfDataSourceData)
            If Not bChangeable Or lChangeType = 1 Then
                lChangeType = 0
                bChangeable = False
            ElseIf lChangeType = 0 Then
                bChangeable = False
            End If

            ' Show type 1 is shown unless a settings row says otherwise; show type 3 is hidden
            ' unless a settings row says otherwise. Show type 2 keeps the default, shown, whatever
            ' the settings say.
            If lShowType = 1 Then
                If Not gbDBExists(oClientInfo, "UserName", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                  "AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
                    bShowPage = True
                Else
                    bShowPage = gbGetDBValue(oClientInfo, "ShowPage", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                             "AND PageName=" & gsStr2Sql(sPageName), True, wfEnumDataSources.wfDataSourceData)
                End If
            ElseIf lShowType = 3 Then
                If Not gbDBExists(oClientInfo, "UserName", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                    "AND PageName=" & gsStr2Sql(sPageName), wfEnumDataSources.wfDataSourceData) Then
                    bShowPage = False
                Else
                    bShowPage = gbGetDBValue(oClientInfo, "ShowPage", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                     "AND PageName=" & gsStr2Sql(sPageName), False, wfEnumDataSources.wfDataSourceData)
                End If
            End If

            lPageIndex = glGetDBValue(oClientInfo, "PageIndex", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                      "AND PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)

            ' Show type 0 always hides the page, overriding the settings rows read above.
            If lShowType = 0 Then bShowPage = False
            ' A missing or zero personal index falls back to the page's own index, so users
            ' without settings see the page table order.
            If lPageIndex = 0 Then
                ' use index from page table
                lPageIndex = glGetDBValue(oClientInfo, "PageIndex", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), 0, wfEnumDataSources.wfDataSourceData)
            End If

            ' With UsePermissions off, user and group types are ignored. Changeable follows the
            ' page table, with change type 2 or 0. Show type 3 pages show only with a ShowPage =
            ' -1 setting row. Every other page is treated as show type 1 and shows unless a
            ' ShowPage = 0 row exists; this even brings back pages that show type 0 hid above.
            If Not gbGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName=" & gsStr2Sql("UsePermissions"), False, wfEnumDataSources.wfDataSourceData) Then
                bChangeable = gbGetDBValue(oClientInfo, "Changeable", "tdWorkplacePages", "PageName=" & gsStr2Sql(sPageName), False, wfEnumDataSources.wfDataSourceData)
                If bChangeable Then lChangeType = 2 Else lChangeType = 0
                If lShowType = 3 Then
                    bShowPage = gbDBExists(oClientInfo, "PageName", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                           "AND PageName=" & gsStr2Sql(sPageName) & " AND ShowPage=-1", wfEnumDataSources.wfDataSourceData)
                Else
                    lShowType = 1
                    bShowPage = Not gbDBExists(oClientInfo, "PageName", "tdWorkplaceUserSettings", "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                                               "AND PageName=" & gsStr2Sql(sPageName) & " AND ShowPage=0", wfEnumDataSources.wfDataSourceData)
                End If
            End If

            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        Finally
            If Not rsInfo Is Nothing Then
                rsInfo.Close()
                rsInfo = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload that updates only the change type; the merged show type is thrown away.
    ''' </summary>
    Private Shared Function mbGetWorkplacePageGroupSettings(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByRef lChangeType As Integer) As Boolean
        Dim lShowType As Integer = 0
        If Not mbGetWorkplacePageGroupSettings(oClientInfo, sPageName, lShowType, lChangeType) Then Return (False)
        Return (True)
    End Function

    ''' <summary>
    ''' Merges the user's group rows for a page into one show type and one change type. When the
    ''' user has no groups or no group rows, it returns True and leaves both by-ref values as they
    ''' were. Otherwise each value is written only if a row produced one, because -1 is the "no row
    ''' seen" start value.
    ''' </summary>
    Private Shared Function mbGetWorkplacePageGroupSettings(ByVal oClientInfo As ClientInfo, ByVal sPageName As String, ByRef lShowType As Integer, ByRef lChangeType As Integer) As Boolean
        Dim rsInfo As FastRecordset = Nothing
        Dim lLastShowType As Integer = -1
        Dim lLastChangeType As Integer = -1

        Try
            Dim sGroupList As String = gsGetUserGroups(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, False, True)

            If sGroupList.Length = 0 Then Return (True)

            rsInfo = gfrsGetFastRecordset(oClientInfo, "ShowType, ChangeType", "tdWorkplacePageUserGroups", _
                                          "PageName=" & gsStr2Sql(sPageName) & "AND GroupName IN (" & sGroupList & ")", "", "", wfEnumDataSources.wfDataSourceData)
            If rsInfo.EOF Then Return (True)

            ' find highest permission
            Do While Not rsInfo.EOF
                ' The rules are the same for both columns. A 0 is final. From 2 the value only
                ' moves to 0. From 1 or from the -1 start it takes the row's value. Any other
                ' value, such as 3, stays. Example: rows with show types 1, 2, 0 give -1 → 1 → 2 →
                ' 0, so the result is 0; rows 3, 0 stay at 3.
                If Not lLastShowType = 0 Then
                    If lLastShowType = 2 And rsInfo.Fields(0).lValue = 0 Then
                        lLastShowType = rsInfo.Fields(0).lValue
                    ElseIf lLastShowType = 1 Or lLastShowType = -1 Then
                        lLastShowType = rsInfo.Fields(0).lValue
                    End If
                End If
                If Not lLastChangeType = 0 Then
                    If lLastChangeType = 2 And rsInfo.Fields(1).lValue = 0 Then
                        lLastChangeType = rsInfo.Fields(1).lValue
                    ElseIf lLastChangeType = 1 Or lLastChangeType = -1 Then
                        lLastChangeType = rsInfo.Fields(1).lValue
                    End If
                End If
                rsInfo.MoveNext()
            Loop
            rsInfo.Close()

            ' check if highest permission has changed
            If Not lLastShowType = -1 Then lShowType = lLastShowType
            If Not lLastChangeType = -1 Then lChangeType = lLastChangeType

            Return (True)
        Catch ex As Exception
            LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.Error, 0)
            Return (False)
        Finally
            If Not rsInfo Is Nothing Then
                rsInfo.Close()
                rsInfo = Nothing
            End If
        End Try
    End Function

#End Region 'Private Methods...

End Class
