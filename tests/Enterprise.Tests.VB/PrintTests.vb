Imports System.Text
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print

' 066 FrontendApp.Print on the database that db/setup.sh prepares (its section in db/schema.sql),
' from the session a successful login leaves: sales order 6601 printed with the designed form 6601
' (a header section with the order number, the position table with the product name).
Public Class PrintTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub DesignedOrderDocumentPrintsToHtmlAndPdf()
        Dim oClientInfo = goSession(sClientID)

        Dim sHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, 6601, 6601, "Sales", False, 100, 0, 0, 0, 0).sString
        Assert.Contains("AB-6601", sHTML)
        Assert.Contains("Druckwalze", sHTML)

        Dim oPDF = ToolFunctions.goGetSalesOrderPDF(oClientInfo, 6601, 6601, 0)
        Assert.True(oPDF IsNot Nothing, oClientInfo.oErrors.sErrText())
        Assert.Equal("%PDF", Encoding.ASCII.GetString(oPDF.oPDFStream(), 0, 4))
    End Sub

End Class
