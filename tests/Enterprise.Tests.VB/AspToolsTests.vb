Imports System.Data
Imports System.Net
Imports System.Web
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendApp.CMS.ASPCMS

' 077 dorrador.FrontendSystem.AspTools on the database that db/setup.sh prepares: the HTML that
' the pages get from the list view, combos, tree view, context menu, main menu, workplace and
' text editor, the security cookie, bar codes and RSS, and the rules of paging, filters and
' saved list settings, from the sessions that db/schema.sql holds as a login leaves them.
Public Class AspToolsTests

    ''' <summary>
    ''' Session ID of the administrator, passed to goSession by most tests; its first 12 characters
    ''' are also the value the security cookie test expects the cookie to carry.
    ''' </summary>
    Private Const sAdmin As String = "wf00000000-0000-0000-0000-000000000001"
    ''' <summary>
    ''' Session ID of an employee, used by the workplace tests; it reappears verbatim as ClientID in
    ''' the CMS link that the workplace writes for a page.
    ''' </summary>
    Private Const sEmployee As String = "wf00000000-0000-0000-0000-000000000009"

    ' The users as a list page shows them: name and initials, filterable, on pages of the data page.
    Private Shared Function goUserList(oClientInfo As ClientInfo) As AspListView
        ' The list view's name lvUsers turns up in the markup, as the div id divListView_lvUsers
        ' and as the first argument of wfListViewNavigate, so renaming it changes what the tests
        ' look for.
        Dim oListView As New AspListView(oClientInfo, "lvUsers")
        oListView.oCols.oAddCol("UserName", "Name", "200", bOrder:=True, bFilter:=True)
        oListView.oCols.oAddCol("UserInitials", "Kürzel", "80")
        ' The first argument is the row's key, written as wfItemID; the second holds the cell
        ' values separated by ";", in the order of the columns added above, so "Employee" lands in
        ' the Name column.
        oListView.oRows.oAddRowValues("ADM", "Administrator;ADM")
        oListView.oRows.oAddRowValues("EMP", "Employee;EMP")
        oListView.sListViewDataPage = "/ie50/system/ListViewData.aspx"
        ' Callers change lPage, lPageSize and lRecordCountTotal after this; with page 1 of 2
        ' records the footer reads "Datensätze 1 - 2 von 2".
        oListView.bPageNavigation = True
        oListView.lPage = 1
        oListView.lRecordCountTotal = 2
        Return oListView
    End Function

    <Fact>
    Public Sub ListViewWritesHeaderRowsAndFooter()
        Dim sHTML = goUserList(goSession(sAdmin)).sGetHTML()

        Assert.Contains("<DIV id=""divListView_lvUsers""", sHTML)
        Assert.Contains("Kürzel", sHTML)
        Assert.Contains("wfItemID='ADM'", sHTML)
        Assert.Contains(">Employee</TD>", sHTML)
        Assert.Contains("Datensätze 1 - 2 von 2", sHTML)
    End Sub

    <Fact>
    Public Sub FooterShowsThePagesRangeAndNavigatesWithinTheRecords()
        Dim oListView = goUserList(goSession(sAdmin))
        ' Worked numbers: 45 records at 20 per page give 3 pages (20, 20 and 5), and page 3 holds
        ' records 41 to 45.
        oListView.lPageSize = 20
        oListView.lRecordCountTotal = 45
        oListView.lPage = 3

        Dim sFooter = oListView.msGetFooterHTML()
        Assert.Equal(3, oListView.lPageCount)
        Assert.Contains("Datensätze 41 - 45 von 45", sFooter)
        ' On page 3 the previous button navigates to page 2, and the next button is shown with its
        ' disabled image because page 3 is the last one.
        Assert.Contains("wfListViewNavigate('lvUsers',2)", sFooter)
        Assert.Contains("button_next_dis.gif", sFooter)

        ' A page past the end shows the first records; the buttons keep the page asked for.
        oListView.lPage = 9
        ' Page 9 exceeds the 3 pages, and the expected range is that of page 1: records 1 to 20.
        Assert.Contains("Datensätze 1 - 20 von 45", oListView.msGetFooterHTML())
    End Sub

    <Fact>
    Public Sub FiltersBecomeClausesByTheColumnsDataType()
        Dim oClientInfo = goSession(sAdmin)
        Dim oListView = goUserList(oClientInfo)
        ' An integer column, so the between filter on it below is expected to produce unquoted
        ' numeric bounds, unlike the quoted Like clauses on the text columns.
        oListView.oCols.oAddCol("InActive", "Inaktiv", "40", dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt)

        ' Equal on text is a prefix match, "*" a wildcard.
        Dim sName = oListView.oFilters.oAddFilter("UserName", "Adm", wfEnumCompareTypes.wfCompareTypeEqual).sClause()
        Assert.Equal(" UserName Like 'Adm%'", sName)
        ' Restricting the count to the initials ADM and EMP keeps it independent of any other
        ' users in tsUsers; only Administrator is expected to start with "Adm".
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsUsers", sName & " AND UserInitials IN ('ADM','EMP')"))
        ' The filter is set on UserInitials, but the argument of sClause names the column written
        ' into the clause, here UserName; "*" becomes "%" and the Like compare adds "%" on both
        ' sides.
        Assert.Equal(" UserName Like '%ploy%'", oListView.oFilters.oAddFilter("UserInitials", "*ploy", wfEnumCompareTypes.wfCompareTypeLike).sClause("UserName"))
        ' An empty value asks for missing text; from-till takes both bounds from the value.
        oListView.oFilters.ClearFilters()
        Assert.Equal("( UserName IS NULL OR  UserName = '')", oListView.oFilters.oAddFilter("UserName", "", wfEnumCompareTypes.wfCompareTypeEqual).sClause())
        ' "0 1" is split at the blank into the lower bound 0 and the upper bound 1, and both
        ' bounds are inclusive.
        Assert.Equal("( InActive >= 0 AND  InActive <= 1)", oListView.oFilters.oAddFilter("InActive", "0 1", wfEnumCompareTypes.wfCompareTypeBetween).sClause())
        ' A filter on a column that the list does not have adds nothing.
        Assert.Equal("", oListView.oFilters.oAddFilter("Password", "x", wfEnumCompareTypes.wfCompareTypeEqual).sClause())
    End Sub

    <Fact>
    Public Sub SavedSettingHidesColumnsAndBringsBackItsFilter()
        Dim oClientInfo = goSession(sAdmin)
        ' The column rows are deleted first, while their parent rows still exist for the subquery
        ' to find; together the two deletes remove any setting left by an earlier run.
        DataMethods2.glDBDelete(oClientInfo, "tsListViewSettingCols", "SettingID IN (SELECT SettingID FROM tsListViewSettings WHERE ListViewName='AspToolsTestUsers')")
        DataMethods2.glDBDelete(oClientInfo, "tsListViewSettings", "ListViewName='AspToolsTestUsers'")

        Dim oListView = goUserList(oClientInfo)
        oListView.sSettingName = "AspToolsTestUsers"
        ' Stores the list's current layout as a new setting and returns its ID; both columns are
        ' expected to be saved as shown (ShowCol=-1).
        Dim lSettingID = oListView.glCreateSettings()
        Assert.True(lSettingID > 0)
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tsListViewSettingCols", "ShowCol=-1 AND SettingID=" & lSettingID))
        oListView.oFilters.oAddFilter("UserName", "Emp", wfEnumCompareTypes.wfCompareTypeEqual)
        DataMethods2.glDBUpdate(oClientInfo, "tsListViewSettingCols", "ShowCol=0", "ColumnName='UserInitials' AND SettingID=" & lSettingID)
        ' The live filter is serialized with sXmlFilter and quoted with gsStr2Sql; SaveFilter=-1
        ' marks the saved filter to be restored.
        DataMethods2.glDBUpdate(oClientInfo, "tsListViewSettings", "SaveFilter=-1,FilterXml=" & DataTools.gsStr2Sql(oListView.oFilters.sXmlFilter()), "SettingID=" & lSettingID)

        Dim oNext = goUserList(oClientInfo)
        oNext.sSettingName = "AspToolsTestUsers"
        ' A fresh list with the same setting name applies the stored setting while it renders: the
        ' hidden column's title is gone, and afterwards its filters hold the saved UserName
        ' clause.
        Dim sHTML = oNext.sGetHTML()
        Assert.DoesNotContain("Kürzel", sHTML)
        Assert.Contains("wfColID='UserName'", sHTML)
        Assert.Equal(" UserName Like 'Emp%'", oNext.oFilters("UserName").sClause())
    End Sub

    <Fact>
    Public Sub DataComboWritesTheOptionsOfItsQuery()
        ' The last argument is the value expected to be marked SELECTED, here EMP.
        Dim sHTML = AspCombo.gsWriteDataCombo(goSession(sAdmin), "cboUser", "AspToolsUsers", "", "", "EMP")

        Assert.StartsWith("<SELECT ID=""cboUser"" NAME=""cboUser""", sHTML)
        Assert.Contains("<OPTION  VALUE=""ADM"" >Administrator</OPTION>", sHTML)
        Assert.Contains("<OPTION  VALUE=""EMP"" SELECTED  >Employee</OPTION>", sHTML)
        ' An unknown combo writes nothing.
        Assert.Equal("", AspCombo.gsWriteDataCombo(goSession(sAdmin), "cboUser", "NoSuchCombo"))
    End Sub

    <Fact>
    Public Sub TreeViewWritesItsNodesAndHidesTheChildsOfClosedOnes()
        ' Each node is added with a key, a text and a flag; row ids are "tv", the tree name, "_tr"
        ' and the key, as the patterns below show.
        Dim oTree As New AspTreeView(goSession(sAdmin), "Groups")
        Dim oSales = oTree.Nodes.Add("S", "Sales", True)
        oSales.Nodes.Add("S1", "North", False)
        Dim oStock = oTree.Nodes.Add("W", "Stock", True)
        oStock.Nodes.Add("W1", "Hall 1", False)
        ' Only Stock is expanded, so the child of the closed Sales node is written with
        ' clsTreeNodeHide and the child of Stock with clsTreeNode.
        oStock.bExpanded = True

        Dim sHTML = oTree.sGetHTML()
        Assert.Contains("<TABLE id=""tvGroups""", sHTML)
        Assert.Matches("id=""tvGroups_trS1""[^>]*class=""clsTreeNodeHide""", sHTML)
        Assert.Matches("id=""tvGroups_trW1""[^>]*class=""clsTreeNode""", sHTML)
        Assert.Contains("Hall 1", sHTML)
    End Sub

    <Fact>
    Public Sub ContextMenuWritesItsEntries()
        ' sData and sDesc are parallel lists separated by ";", so their empty middle entries sit
        ' at the same position.
        Dim oMenu As New AspContextMenu With {.sMenuName = "mnu List", .sData = "Edit;;Delete", .sDesc = "Bearbeiten;;Löschen"}

        Dim sScript = oMenu.gsWriteContextMenu(goSession(sAdmin))
        ' Writing the menu rewrites the property itself: the blank in the name becomes "_".
        Assert.Equal("mnu_List", oMenu.sMenuName)
        Assert.Contains("mnu_List", sScript)
        Assert.Contains("Bearbeiten", sScript)
        Assert.Contains("Löschen", sScript)
    End Sub

    <Fact>
    Public Sub WorkplaceShowsThePagesOfTheUserAndHisGroup()
        Dim oClientInfo = goSession(sEmployee)
        ' Removes both pages and the user's settings for them, so a rerun starts with neither page
        ' known or switched on.
        For Each sPage In {"AspToolsTestGroupPage", "AspToolsTestOwnPage"}
            AspWorkplace.gbDeleteWorkplacePage(oClientInfo, sPage)
            DataMethods2.glDBDelete(oClientInfo, "tdWorkplaceUserSettings", "PageName='" & sPage & "'")
        Next
        ' The number 7 is what the link below expects to see as GroupID=7.
        Assert.True(AspWorkplace.gbAddWorkplacePage(oClientInfo, "AspToolsTestGroupPage", "Gruppe", 7, True, 0, ""))
        Assert.True(AspWorkplace.gbAddWorkplacePageUserGroup(oClientInfo, "WO001", "AspToolsTestGroupPage", 1, 0))
        ' Show type 3: the page is there to choose, shown once the user asks for it.
        Assert.True(AspWorkplace.gbAddWorkplacePage(oClientInfo, "AspToolsTestOwnPage", "Eigene", 8, True, 0, ""))
        Assert.True(AspWorkplace.gbAddWorkplacePageUser(oClientInfo, "EMP", "AspToolsTestOwnPage", 0, 3, 2))
        ' sGetHTML takes the session from this info object.
        Dim oInfo As New ASPCMSInfo With {.oClientInfo = oClientInfo}

        Dim sHTML = AspWorkplace.sGetHTML(oInfo)
        Assert.Contains("id=fraAspToolsTestGroupPage", sHTML)
        Assert.DoesNotContain("id=fraAspToolsTestOwnPage", sHTML)

        ' Switching the page on in the user's settings makes it show on the next call of sGetHTML.
        Assert.True(AspWorkplace.gbUpdateWorkplacePageUserSettings(oClientInfo, "AspToolsTestOwnPage", True))
        sHTML = AspWorkplace.sGetHTML(oInfo)
        Assert.Contains("id=fraAspToolsTestOwnPage", sHTML)
        Assert.Contains("/CMS/CMS.aspx?ClientID=" & sEmployee & "&SiteID=0&GroupID=7&IsWorkplace=-1", sHTML)
    End Sub

    ' A page's description is text: its signs show as written.
    <Fact>
    Public Sub WorkplaceHeaderShowsThePageDescriptionAsText()
        Dim oClientInfo = goSession(sEmployee)
        ' Deletes the page first in case an earlier run left it behind.
        AspWorkplace.gbDeleteWorkplacePage(oClientInfo, "AspToolsTestTextPage")
        Assert.True(AspWorkplace.gbAddWorkplacePage(oClientInfo, "AspToolsTestTextPage", "Lager & Versand", 7, True, 0, ""))
        Assert.True(AspWorkplace.gbAddWorkplacePageUserGroup(oClientInfo, "WO001", "AspToolsTestTextPage", 1, 0))
        Try
            ' The "&" of the description is expected to be HTML-encoded as "&amp;".
            Assert.Contains("<nobr>Lager &amp; Versand</nobr>", AspWorkplace.sGetHTML(New ASPCMSInfo With {.oClientInfo = oClientInfo}))
        Finally
            AspWorkplace.gbDeleteWorkplacePage(oClientInfo, "AspToolsTestTextPage")
        End Try
    End Sub

    <Fact>
    Public Sub MainMenuTellsOfNewTasksOncePerSession()
        Dim oClientInfo = goSession(sAdmin)
        ' Points the application path at the repository's web folder, four levels above the test
        ' output directory.
        oClientInfo.sAppPath = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"))
        DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskID IN (9701, 9702)")
        ' One open task (TaskDone 0) and one done task (-1) for ADM.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDone) VALUES (9701, 'ADM', 0), (9702, 'ADM', -1)")
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting='VersionInfo'")
        ' Sets the stored VersionInfo to the value the license reports.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSettings (Setting, SettingValue) VALUES ('VersionInfo', '" & dorrador.Sys.License.License.glGetVersionInfo() & "')")
        ' Empties the session's LoginProcedures value before the first menu is written.
        ClientValues.gbSetClientValue(oClientInfo, "LoginProcedures", "")

        Try
            Dim sMenu = AspMenu.gsWriteMainMenu(oClientInfo, Nothing, "MainMenuWorkplace", "Start")
            Assert.Contains("id=""menu""", sMenu)
            ' The notice text is URL-encoded, with "+" for the blank; the second call on the same
            ' session is expected to leave it out.
            Assert.Contains("neue+Aufgaben", sMenu)
            Assert.DoesNotContain("neue+Aufgaben", AspMenu.gsWriteMainMenu(oClientInfo, Nothing, "MainMenuWorkplace", "Start"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskID IN (9701, 9702)")
        End Try
    End Sub

    <Fact>
    Public Sub TextEditorWritesItsFrameAndButtons()
        Dim oEdit As New ASPTextEdit(goSession(sAdmin), "Memo")
        oEdit.sHTMLText = "<b>Hallo</b>"

        Dim sHTML = oEdit.sGetHTML()
        Assert.Contains("id=""divTextEdit_Memo""", sHTML)
        ' "Fett" is the German label of the bold button.
        Assert.Contains("Fett", sHTML)
    End Sub

    <Fact>
    Public Sub FrontendEventGathersTheScriptsOfLicensedListeners()
        Dim oClientInfo = goSession(sAdmin)

        ' The second listener belongs to an add-in module that is not licensed.
        Assert.Equal("mShowHint()", FrontendEvents.gsFrontendEvent(oClientInfo, "AspTools", "Load", 1).Trim())
        Dim sCallback = FrontendEvents.gsFrontendEventCb(oClientInfo, "AspTools", "Load", 1)
        Assert.Contains("case ""Load"":", sCallback)
        Assert.Contains("mCheck(oParams, oRes); fnNext();", sCallback)
        ' No licensed listener answers with the number 2, so the result is empty.
        Assert.Equal("", FrontendEvents.gsFrontendEvent(oClientInfo, "AspTools", "Load", 2))
    End Sub

    ' A browser's form post with one file, as ASP.NET hands it to the page.
    Private Class UploadRequest
        Inherits TestRequest
        Public Sub New(sFileName As String, abyFile As Byte())
            ' The content type declares the boundary b1, which the body below uses to open and
            ' close its single part.
            MyBase.New("/upload.aspx", "", "multipart/form-data; boundary=b1", mabyBody(sFileName, abyFile))
        End Sub
        Private Shared Function mabyBody(sFileName As String, abyFile As Byte()) As Byte()
            Dim sHead = "--b1" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & sFileName & """" & vbCrLf &
                        "Content-Type: text/plain" & vbCrLf & vbCrLf
            ' The part header, the raw file bytes and the closing "--b1--" are joined; the header
            ' is ASCII-encoded, so file names should stay ASCII.
            Return Text.Encoding.ASCII.GetBytes(sHead).Concat(abyFile).Concat(Text.Encoding.ASCII.GetBytes(vbCrLf & "--b1--" & vbCrLf)).ToArray()
        End Function
    End Class

    <Fact>
    Public Sub UploadedFileGoesToTheBinaryStoreOrBesideTheOthersInTheFolder()
        Dim oClientInfo = goSession(sAdmin)
        Dim abyFile = Text.Encoding.ASCII.GetBytes("Offer 42")
        ' The folder is unique per run and ends with a separator, because file paths are built
        ' below by plain concatenation.
        Dim sFolder = IO.Path.Combine(IO.Path.GetTempPath(), "upload" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        Dim sFileName = "", sContentType = ""

        ' With the final argument True the file goes to the binary store: the call returns a
        ' positive ID, and the content type is taken from the part header.
        Dim lID = FileUpload.glAddFile(oClientInfo, sFolder, New HttpContext(New UploadRequest("C:\Docs\Offer 42.txt", abyFile)).Request, sFileName, sContentType, "", True)
        Assert.True(lID > 0)
        Assert.Equal("text/plain", sContentType)
        Assert.Equal(abyFile, dorrador.Sys.Document.DocStorage.galGetBinaryData(oClientInfo, lID, True))

        ' An attachment goes to the folder, with "_" for blanks; a second one of that name gets a number.
        Assert.Equal(-1, FileUpload.glAddFile(oClientInfo, sFolder, New HttpContext(New UploadRequest("Offer 42.txt", abyFile)).Request, sFileName, sContentType, ""))
        ' Without that flag the call returns -1 and writes into the folder; the first upload takes
        ' Offer_42.txt, so this second one is expected as Offer_42_1.txt, with ";" after the name
        ' in sFileName.
        Assert.Equal(-1, FileUpload.glAddFile(oClientInfo, sFolder, New HttpContext(New UploadRequest("Offer 42.txt", abyFile)).Request, sFileName, sContentType, ""))
        Assert.StartsWith("Offer_42_1.txt;", sFileName)
        Assert.Equal(abyFile, IO.File.ReadAllBytes(sFolder & "Offer_42_1.txt"))
        IO.Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub SecurityCookieLetsOnlyItsBrowserIn()
        Dim oClientInfo = goSession(sAdmin)
        Try
            ' The response writes to a StringWriter, so the cookies it sets can be read back from
            ' it.
            Dim oResponse As New HttpResponse(New IO.StringWriter())
            Assert.True(ToolFunctions.gbStartSecurityCookie(oClientInfo, oResponse))
            ' The cookie's name is "wfClientID_" followed by the session's user name, ADM.
            Dim oCookie = oResponse.Cookies("wfClientID_ADM")
            Assert.Equal(Left(sAdmin, 12), oCookie.Value)
            Assert.True(oCookie.HttpOnly)

            ' The first request after the start takes the browser's cookie; later ones must show it.
            Dim oRequest As New HttpRequest("page.aspx", "http://127.0.0.1/page.aspx", "")
            oRequest.Cookies.Add(New HttpCookie("wfClientID_ADM", oCookie.Value))
            Assert.True(ToolFunctions.gbCheckSecurityCookie(oClientInfo, oRequest))
            Assert.True(ToolFunctions.gbCheckSecurityCookie(oClientInfo, oRequest))
            Dim oOther As New HttpRequest("page.aspx", "http://127.0.0.1/page.aspx", "")
            ' A value of the same length but a different ID must be refused.
            oOther.Cookies.Add(New HttpCookie("wfClientID_ADM", "wf0000000000"))
            Assert.False(ToolFunctions.gbCheckSecurityCookie(oClientInfo, oOther))
        Finally
            ' Clears the ClientCookie stored for the admin client, whatever the asserts did.
            DataMethods2.glDBUpdate(oClientInfo, "tsClients", "ClientCookie=NULL", "ClientID=" & DataTools.gsStr2Sql(sAdmin))
        End Try
    End Sub

    <Fact>
    Public Sub Code39BarsStartAndEndWithTheStopSignAndCarryTheCheckDigit()
        ' "A" without a check digit.
        Dim sBars = BarCode.gsCode39("A", False)

        ' The test expects the same bar pattern at the start and at the end.
        Assert.StartsWith("100010111011101" & "0", sBars)
        Assert.EndsWith("100010111011101" & "0", sBars)
        ' The check digit of "A" is the sign of A again.
        Assert.Equal(BarCode.gsCode39("AA", False), BarCode.gsCode39("A", True))
        ' A character that Code 39 cannot encode yields an empty string.
        Assert.Equal("", BarCode.gsCode39("Ä", False))
    End Sub

    <Fact>
    Public Sub RssFeedReadsTheItemsOfItsChannel()
        Dim oListener As New HttpListener()
        ' Binding to port 0 lets the system choose a free port; its number is read out before the
        ' listener is stopped and the port is handed to the HttpListener.
        Dim oFree As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        Dim lPort = CType(oFree.LocalEndpoint, IPEndPoint).Port
        oFree.Stop()
        oListener.Prefixes.Add("http://127.0.0.1:" & lPort & "/")
        oListener.Start()
        ' The task serves exactly one request, with the feed encoded as ISO-8859-1, so "Größer"
        ' checks that the feed is decoded correctly.
        Dim oServe = Threading.Tasks.Task.Run(
            Sub()
                Dim oContext = oListener.GetContext()
                Dim abyFeed = Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(
                    "<rss><channel><title>News</title><item><title>Größer</title><link>http://127.0.0.1/1</link></item>" &
                    "<item><title>Zwei</title><description>2</description></item></channel></rss>")
                oContext.Response.OutputStream.Write(abyFeed, 0, abyFeed.Length)
                oContext.Response.Close()
            End Sub)
        Try
            Dim oFeed As New RSSFeed()
            Assert.True(oFeed.bInit(goSession(sAdmin), "http://127.0.0.1:" & lPort & "/feed"))
            ' bInit has already read the feed; waiting on the task also surfaces any exception
            ' raised while serving.
            oServe.Wait()
            ' Items are indexed from 0; the first has a link but no description, and the second
            ' has a description but no link.
            Assert.Equal(2, oFeed.oItems.lCount)
            Assert.Equal("Größer", oFeed.oItems(0).sTitle)
            Assert.Equal("http://127.0.0.1/1", oFeed.oItems(0).sLink)
            Assert.Equal("2", oFeed.oItems(1).sDesc)
        Finally
            ' Stopping the listener in Finally frees the port even when an assertion fails.
            oListener.Stop()
        End Try
    End Sub

End Class
