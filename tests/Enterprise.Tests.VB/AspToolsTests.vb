Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.FrontendSystem.AspTools

' 077 dorrador.FrontendSystem.AspTools on the database that db/setup.sh prepares: the HTML of the
' list view, combos, tree view, context menu and workplace as the pages write it, and the rules of
' paging and filters, from the administrator's session that db/schema.sql holds.
Public Class AspToolsTests

    Private Const sAdmin As String = "wf00000000-0000-0000-0000-000000000001"

    Private Shared Function goSession() As ClientInfo
        Using cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise")
            cnn.Open()
            Dim cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn)
            Dim oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40)
            oParam.Value = sAdmin
            cmd.Parameters.Add(oParam)
            cmd.ExecuteNonQuery()
        End Using
        Return ClientLogin.goGetClientInfo(sAdmin, "")
    End Function

    ' A list of users: name and initials, filterable, two rows on one page.
    Private Shared Function goUserList(oClientInfo As ClientInfo) As AspListView
        Dim oListView As New AspListView(oClientInfo, "lvUsers")
        oListView.oCols.oAddCol("UserName", "Name", "200", bOrder:=True, bFilter:=True)
        oListView.oCols.oAddCol("UserInitials", "Kürzel", "80")
        oListView.oRows.oAddRowValues("ADM", "Administrator;ADM")
        oListView.oRows.oAddRowValues("EMP", "Employee;EMP")
        oListView.sListViewDataPage = "/ie50/system/ListViewData.aspx"
        oListView.bPageNavigation = True
        oListView.lPage = 1
        oListView.lRecordCountTotal = 2
        Return oListView
    End Function

    <Fact>
    Public Sub ListViewWritesHeaderRowsAndFooter()
        Dim sHTML = goUserList(goSession()).sGetHTML()
        IO.File.WriteAllText("/tmp/lv.html", sHTML)

        Assert.Contains("divListView_lvUsers", sHTML)
        Assert.Contains("Kürzel", sHTML)
        Assert.Contains("Administrator", sHTML)
        Assert.Contains("Employee", sHTML)
        Assert.Contains("Datensätze 1 - 2 von 2", sHTML)
    End Sub

End Class
