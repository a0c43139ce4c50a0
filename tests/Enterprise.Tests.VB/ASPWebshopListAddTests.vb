Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Webshop.ASPWebshop

' 014: the product list's form posts its step (HIDDENCurrentAction) with the add button, so the cart
' it leads to shows the product, no payment notice and its order button enabled; a payment add-in's failure return
' (cmdShopPaymentError) still shows the notice.
Public Class ASPWebshopListAddTests
    Private Const sClient = "wf00000000-0000-0000-0000-000000003014"

    Private Shared Function msPage(sQuery As String, Optional sForm As String = Nothing) As String
        Dim oWriter As New IO.StringWriter, oContext As New HttpContext(New ASPWebshopJobsTests.ShopRequest(sQuery, sForm))
        Assert.True(New ASPWebShopTable().gbWriteTable(goSession(sClient), oContext.Request, oContext.Server, New HttpResponse(oWriter)))
        Return oWriter.ToString()
    End Function

    <Fact>
    Public Sub AddFromTheProductListShowsTheCartWithoutPaymentNotice()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            Assert.True(New ASPShopConfigMain().gbSaveConfiguration(oClientInfo, 14, Nothing))
            Dim oStep = Regex.Match(msPage("Shop=14&Type=1&Param=WS14&Group=WS14&Language=D"), "name=""HIDDENCurrentAction"" Value=""(-?\d+)""")
            Assert.True(oStep.Success)
            Dim sCart = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=" & oStep.Groups(1).Value & "&ProductID1401=2&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Assert.Contains("Webshop Lampe", sCart)
            Assert.DoesNotContain("Fehler im Zahlungsmodul", sCart)
            Assert.Contains("<input  type=""submit""  value=""Bestellen""  name=""cmdOrder""", sCart)
            Assert.Contains("Fehler im Zahlungsmodul", msPage("Shop=14&Type=3&Param=cmdShopPaymentError&LastAction=11&Language=D"))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub
End Class
