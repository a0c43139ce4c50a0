Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.FrontendApp.Webshop.ASPWebshop

' 014's shop jobs through its page (web/Shop/Shop.aspx hands the request to
' ASPWebShopTable.gbWriteTable): shop 14 (online, language D) with its start action, texts,
' product detail and the password mail; the password server process from its row.
Public Class ASPWebshopJobsTests
    Private Const sClient = "wf00000000-0000-0000-0000-000000003014"

    ' Removes the outgoing folders of the shop's address with their mails: an order's mail makes one where
    ' there is none, and it would take the mails of other senders of ADM that have none of their own.
    Private Shared Sub mRemoveShopFolders(oClientInfo As ClientInfo)
        Dim sFolders = "(SELECT MailFolderID FROM tdMailFolderProperties WHERE PropertyName='EMail' AND PropertyValue='shop14@example.org')"
        For Each sDelete In {"tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID IN " & sFolders & ")", "tdMailInfos WHERE FolderID IN " & sFolders,
                             "tdMailFolders WHERE MailFolderID IN " & sFolders, "tdMailFolderProperties WHERE MailFolderID IN " & sFolders}
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " & sDelete)
        Next
    End Sub

    ' A request of the visitor to the shop's page: the query and, when given, the posted form.
    Friend Class ShopRequest
        Inherits TestRequest
        Public Sub New(sQuery As String, sForm As String)
            MyBase.New("/Shop/Shop.aspx", "ClientID=" & sClient & "&" & sQuery, "application/x-www-form-urlencoded",
                       If(sForm Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(sForm)))
        End Sub
    End Class

    ' The page the shop writes for one request, as Shop.aspx has it written.
    Private Shared Function msPage(sQuery As String, Optional sForm As String = Nothing) As String
        Dim oWriter As New IO.StringWriter, oContext As New HttpContext(New ShopRequest(sQuery, sForm))
        Assert.True(New ASPWebShopTable().gbWriteTable(goSession(sClient), oContext.Request, oContext.Server, New HttpResponse(oWriter)))
        Return oWriter.ToString()
    End Function

    ' An order the shop placed, removed with its rows (none for 0), and the shop's outgoing folders its mails made.
    Private Shared Sub mRemoveOrder(oClientInfo As ClientInfo, lOrderID As Integer)
        For Each sTable In {"tdSalesOrderPos", "tdSalesOrderTaxes", "tdSalesOrderPayments", "tdOrderHistory", "tdOrderStateLog", "tdStatSalesOrderHistory",
                            "tdStatSalesOrderPosHistory", "tsWebshopLog", "tdSalesOrders"}
            If lOrderID <> 0 Then DataMethods2.glDBDelete(oClientInfo, sTable, "OrderID=" & lOrderID)
        Next
        mRemoveShopFolders(oClientInfo)
    End Sub

    ' A seeded customer made a customer of shop 14 with a password; the statements that take it back.
    Private Shared Function masMakeShopCustomer(oClientInfo As ClientInfo, lCustomerID As Integer, sPassword As String) As String()
        Dim asClean = {"DELETE FROM tdWebshopCustomerPassword WHERE CustomerID=" & lCustomerID, "DELETE FROM tdWebShopCustomers WHERE CustomerID=" & lCustomerID}
        For Each sSql In asClean
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopCustomers (CustomerID, WebShopID) VALUES (" & lCustomerID & ", 14)")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebshopCustomerPassword (CustomerID, CustomerPWD) VALUES (" & lCustomerID & ", @PWD)", New QueryParams("PWD", New ASPWebShopItem().gsEncrypt(sPassword)))
        Return asClean
    End Function

    ' One SMTP session on 127.0.0.1:25 (the server a mail goes to when none is set), answered
    ' throughout; what DATA carries, decoded from base64 where it is so.
    Private Shared Function msReceiveMail(oListener As TcpListener) As String
        Using oClient = oListener.AcceptTcpClient(), oStream = oClient.GetStream(), oReader As New IO.StreamReader(oStream), oWriter As New IO.StreamWriter(oStream)
            oWriter.AutoFlush = True
            oWriter.Write("220 x" & vbCrLf)
            Dim sMail As New Text.StringBuilder, bData = False, sLine As String = oReader.ReadLine()
            While sLine IsNot Nothing
                If bData Then
                    If sLine = "." Then bData = False : oWriter.Write("250 ok" & vbCrLf) Else sMail.Append(sLine & vbLf)
                ElseIf sLine.StartsWith("DATA") Then
                    bData = True : oWriter.Write("354 go" & vbCrLf)
                ElseIf sLine.StartsWith("QUIT") Then
                    oWriter.Write("221 bye" & vbCrLf) : Exit While
                Else
                    oWriter.Write("250 ok" & vbCrLf)
                End If
                sLine = oReader.ReadLine()
            End While
            Dim sText = sMail.ToString()
            Dim asParts = sText.Split({vbLf & vbLf}, 2, StringSplitOptions.None)
            If sText.Contains("base64") AndAlso asParts.Length = 2 Then sText &= Text.Encoding.UTF8.GetString(Convert.FromBase64String(asParts(1).Replace(vbLf, "")))
            Return sText
        End Using
    End Function

    ' The start page shows the news (start action 1) and the shop's keywords tag, not the one
    ' without value; the AGB page (type 2) both AGB texts in their order on its background image
    ' from the shop's upload folder.
    <Fact>
    Public Sub StartPageShowsTheNewsAndAGBPageItsTexts()
        Dim sStart = msPage("Shop=14&Type=0&Language=D")
        Assert.Contains("Neu im Shop 14: die Lampe", sStart)
        Assert.Contains("<meta Name=""keywords"" CONTENT=""Lampen, Leuchten"" >", sStart)
        Assert.DoesNotContain("""author""", sStart)
        Assert.DoesNotContain("agb30.gif", sStart)
        Dim sAGB = msPage("Shop=14&Type=2&Language=D")
        Assert.True(sAGB.IndexOf("AGB des Shops 14") < sAGB.IndexOf("Lieferung binnen 3 Tagen"))
        Assert.DoesNotContain("Neu im Shop 14", sAGB)
        Assert.Matches("Background=""/CustomUpload/[^/""]+/WebShop/agb30.gif""", sAGB)
    End Sub

    ' The shop's start action (tdWebShopStartAction) decides the start page: 2 lists the products
    ' marked as hot topics, 6 the products of the shop's default catalog (property 344).
    <Fact>
    Public Sub StartActionDecidesTheStartPage()
        Dim oClientInfo = goSession(sClient)
        Try
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopStartAction SET ActionID=2 WHERE WebShopID=14")
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProducts SET HotTopic=-1 WHERE ProductID=1401")
            Dim sHot = msPage("Shop=14&Type=0&Language=D")
            Assert.Contains("WS-1401", sHot)
            Assert.DoesNotContain("WS-3001411", sHot)
            Assert.DoesNotContain("Neu im Shop 14", sHot)
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopStartAction SET ActionID=6 WHERE WebShopID=14")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 344, '3001402')")
            Dim sCatalog = msPage("Shop=14&Type=0&Language=D")
            Assert.Contains("WS-3001411", sCatalog)
            Assert.DoesNotContain("WS-1401", sCatalog)
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopStartAction SET ActionID=1 WHERE WebShopID=14")
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProducts SET HotTopic=0 WHERE ProductID=1401")
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty=344")
        End Try
    End Sub

    ' An outside site (tdWebShopExternalSites) for the start's news entity (tdWebShopEntitySites)
    ' takes the news's place on the start page, and the link list's outside link ($1000$, its
    ' parameter from tdWebShopEntityParams) leads to its site: the shop fetches it from its
    ' address, here a server on 127.0.0.1.
    <Fact>
    Public Sub OutsideSitesOfTheStartNewsAndOfTheOutsideLink()
        Dim oClientInfo = goSession(sClient)
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Try
            Dim tServe = Threading.Tasks.Task.Run(
                Sub()
                    For i = 1 To 2
                        Using oClient = oListener.AcceptTcpClient(), oStream = oClient.GetStream(), oReader As New IO.StreamReader(oStream), oWriter As New IO.StreamWriter(oStream)
                            While oReader.ReadLine() <> ""
                            End While
                            oWriter.Write("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<P>Aussenseite 30</P>")
                        End Using
                    Next
                End Sub)
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopExternalSites", "SiteID=3001401")
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebShopExternalSites (SiteID, SiteUrl) VALUES (3001401, @Url)", New QueryParams("Url", "http://127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port & "/news30.html"))
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopEntitySites (ShopID, WebEntity, SiteIDLinkList, SiteIDDetail) VALUES (14, 6, 0, 3001401)")
            Assert.True(New ASPShopConfigMain().gbSaveConfiguration(goSession(sClient), 14, Nothing))
            Dim sStart = msPage("Shop=14&Type=0&Language=D")
            Assert.Contains("<P>Aussenseite 30</P>", sStart)
            Assert.DoesNotContain("Neu im Shop 14", sStart)
            Dim sLink = "Shop=14&Type=17&Param=Versand30&Group=&Language=D&ExternalDetail=3001401"
            Assert.Contains(sLink & """>Versand</A>", sStart)
            Assert.Contains("<P>Aussenseite 30</P>", msPage(sLink))
            Assert.True(tServe.Wait(10000))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopEntitySites", "ShopID=14 AND WebEntity=6")
            oListener.Stop()
        End Try
    End Sub

    ' The shop's saved configuration builds its page caches; the detail page (type 9) of product
    ' 1401 then shows its number, name and net price (the template customer's price type) and the
    ' detail's meta tags and its labelled basket button; a product the shop doesn't sell falls back to the start page; a link by
    ' product number (Deep) finds its product (one without price "on request"), or the start page.
    <Fact>
    Public Sub ProductDetailShowsTheShopProduct()
        Assert.True(New ASPShopConfigMain().gbSaveConfiguration(goSession(sClient), 14, Nothing))
        Dim sDetail = msPage("Shop=14&Type=9&Param=1401&Language=D")
        Assert.Contains("WS-1401", sDetail)
        Assert.Contains("Webshop Lampe", sDetail)
        Assert.Contains("12,50 EUR je 1 Stk", sDetail)
        Assert.Contains("Name=""cmdAdd"" value=""In den Warenkorb""", sDetail)
        Assert.Contains("<meta Name=""description"" CONTENT=""Lampen aus Shop 14"" >", sDetail)
        Assert.Contains("Neu im Shop 14", msPage("Shop=14&Type=9&Param=3001499&Language=D"))
        Dim sDeep = msPage("Shop=14&Type=9&Deep=WS-3001411&Language=D")
        Assert.Contains("Webshop Schirm", sDeep)
        Assert.Contains("8,00 EUR je 1 Stk", sDeep)
        Assert.Contains("Preis auf Anfrage", msPage("Shop=14&Type=9&Deep=GS-9611&Language=D"))
        Assert.Contains("Neu im Shop 14", msPage("Shop=14&Type=9&Deep=WS-NIX&Language=D"))
    End Sub

    ' The link list's product groups ($4$) under their names in the page's language, or else
    ' their own (Waren); a group's link leads to the product list of its products alone, each name a link to its
    ' detail, as a search (txtSearch) for one of them finds it alone.
    <Fact>
    Public Sub ProductGroupsLeadToTheirProductLists()
        Assert.True(New ASPShopConfigMain().gbSaveConfiguration(goSession(sClient), 14, Nothing))
        Dim sStart = msPage("Shop=14&Type=0&Language=D")
        Assert.Contains("Type=1&Param=WS14&Group=WS14&Language=D""><font class=""clsTDLinkListFont1"" ><NOBR>Leuchten</NOBR>", sStart)
        Assert.Contains("<NOBR>Schirme</NOBR>", sStart)
        Assert.Contains("<NOBR>Waren</NOBR>", sStart)
        Dim sList = msPage("Shop=14&Type=1&Param=WS30&Group=WS30&Language=D")
        Assert.Contains("Type=9&Param=3001411&Group=WS30&Language=D""><font class=""clsTDDetailProductListFont"" >Webshop Schirm</font>", sList)
        Assert.DoesNotContain("Webshop Lampe", sList)
        Dim oClientInfo = goSession(sClient)
        Try
            Dim sFound = msPage("Shop=14&Type=-2&Language=D", "txtSearch=Schirm&cmdSearch=OK")
            Assert.Contains("WS-3001411", sFound)
            Assert.DoesNotContain("WS-1401", sFound)
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' "Send password" (cmdB2BGetPwd) with a customer number: the customer gets a new password
    ' (kept encrypted) by mail at his shop address; an unknown number is refused.
    <Fact>
    Public Sub SendPasswordMailsTheCustomerHisPassword()
        Dim oClientInfo = goSession(sClient)
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001401")
        Dim oListener As New TcpListener(IPAddress.Loopback, 25)
        oListener.Start()
        Try
            Dim tMail = Threading.Tasks.Task.Run(Function() msReceiveMail(oListener))
            Assert.Contains("Das Kennwort wurde an die hinterlegte Adresse versendet.", msPage("Shop=14&Type=-2&Language=D", "cmdB2BGetPwd=OK&txtB2BLoginInput=K-30-1401"))
            Assert.True(tMail.Wait(10000))
            Dim sPassword = New ASPWebShopItem().gsDecrypt(DataMethods.gsGetDBValue(oClientInfo, "CustomerPWD", "tdWebshopCustomerPassword", "CustomerID=3001401"))
            Assert.NotEqual("", sPassword)
            Assert.Contains("To: anna30.shop@example.org", tMail.Result)
            Assert.Contains("Kennwort:" & sPassword, tMail.Result)
        Finally
            oListener.Stop()
        End Try
        Assert.Contains("Die Kundennummer ist nicht freigegeben.", msPage("Shop=14&Type=-2&Language=D", "cmdB2BGetPwd=OK&txtB2BLoginInput=K-30-9999"))
    End Sub

    ' Login (cmdB2BLogin, optional in shop 14, its form in the link list) through the standard
    ' modulation's B2BLogin: a wrong password logs nobody in; number and password log the customer in for the session;
    ' logging off (cmdB2BLogoff, labelled by 1014) forgets him and writes the shop's visitor log.
    <Fact>
    Public Sub CustomerLogsInWithNumberAndPassword()
        Dim oClientInfo = goSession(sClient)
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001401")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebshopCustomerPassword (CustomerID, CustomerPWD) VALUES (3001401, @PWD)", New QueryParams("PWD", New ASPWebShopItem().gsEncrypt("geheim30")))
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            Dim sStart = msPage("Shop=14&Type=0&Language=D")
            Assert.Contains("Neu im Shop 14", sStart)
            Assert.Contains("<INPUT type=""Password"" name=""txtB2BLoginPWD"" >", sStart)
            msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1401&txtB2BLoginPWD=falsch")
            Assert.Equal("", ClientValues.gsGetClientValue(oClientInfo, "WebShopLoginInfo", ""))
            Dim sIn = msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1401&txtB2BLoginPWD=geheim30")
            Assert.Contains("Neu im Shop 14", sIn)
            Assert.Contains("Name=""cmdB2BLogoff"" value=""Abmelden""", sIn)
            Assert.Equal("K-30-1401", ClientValues.gsGetClientValue(oClientInfo, "WebShopLoginInfo", ""))
            Assert.Equal(3001401, ClientValues.glGetClientValue(oClientInfo, "WebShopCustomerID", 0))
            Dim lLogs = DataMethods.glGetDBValue(oClientInfo, "count(*)", "tsWebshopLog", "ClientID='" & sClient & "' AND WebshopID=14")
            msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogoff=OK")
            Assert.Equal("", ClientValues.gsGetClientValue(oClientInfo, "WebShopLoginInfo", ""))
            Assert.Equal(lLogs + 1, DataMethods.glGetDBValue(oClientInfo, "count(*)", "tsWebshopLog", "ClientID='" & sClient & "' AND WebshopID=14"))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The seeded customer 12212 (group Industrie), here without a condition of his own, made a
    ' shop customer with a password, logs in: the session keeps him with his group's payment condition.
    <Fact>
    Public Sub SeededCustomerLogsInWithHisGroupsPaymentCondition()
        Dim oClientInfo = goSession(sClient)
        Dim asClean = masMakeShopCustomer(oClientInfo, 12212, "geheim60")
        Dim lCondition = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID=12212")
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET PaymentConditions=NULL WHERE CustomerID=12212")
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            Assert.Contains("Neu im Shop 14", msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-12212&txtB2BLoginPWD=geheim60"))
            Assert.Equal(12212, ClientValues.glGetClientValue(oClientInfo, "WebShopCustomerID", 0))
            Assert.Contains("<PaymentType>9470</PaymentType>", ClientValues.gsGetClientValue(oClientInfo, "WebShopPayment", ""))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET PaymentConditions=" & lCondition & " WHERE CustomerID=12212")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
        End Try
    End Sub

    ' With the shop's catalogs (default catalog, property 344) and customers kept to their own
    ' catalogs (367), a guest sees every catalog's products, the logged-in customer those of his.
    <Fact>
    Public Sub LoggedInCustomerSeesHisCatalogsOnly()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 344, '3001401'), (14, 367, '-1')")
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001401")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebshopCustomerPassword (CustomerID, CustomerPWD) VALUES (3001401, @PWD)", New QueryParams("PWD", New ASPWebShopItem().gsEncrypt("geheim30")))
        Try
            Assert.Contains("Webshop Schirm", msPage("Shop=14&Type=1&Param=3001402&Group=3001402&Language=D"))
            msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1401&txtB2BLoginPWD=geheim30")
            Assert.Contains("Webshop Lampe", msPage("Shop=14&Type=1&Param=3001401&Group=3001401&Language=D"))
            Assert.DoesNotContain("Webshop Schirm", msPage("Shop=14&Type=1&Param=3001402&Group=3001402&Language=D"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty IN (344,367)")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' Setting a shop online that has no row in tdWebshop yet adds the row under that shop's own ID.
    <Fact>
    Public Sub SettingAShopWithoutRowOnlineAddsItsOwnRow()
        Dim oClientInfo = goSession(sClient)
        Try
            Assert.True(ASPWebShopConfig.gbSetShopOnline(New ASPWebShopItem With {.oClientInfo = oClientInfo, .lShopID = 3001402}, True))
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsOnline", "tdWebshop", "WebshopID=3001402"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebshop", "WebshopID=3001402")
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebshop SET IsOnline=-1 WHERE WebshopID=14")
        End Try
    End Sub

    ' Where login is expected (property 17 = 2), every shop page but the public ones (AGB) is the
    ' login page until the customer logs in; a wrong password shows its message there.
    <Fact>
    Public Sub ExpectedLoginKeepsTheShopBehindTheLoginPage()
        Dim oClientInfo = goSession(sClient)
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001401")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebshopCustomerPassword (CustomerID, CustomerPWD) VALUES (3001401, @PWD)", New QueryParams("PWD", New ASPWebShopItem().gsEncrypt("geheim30")))
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProperties SET ShopValue='2' WHERE WebShopID=14 AND ShopProperty=17")
        Try
            Dim sStart = msPage("Shop=14&Type=0&Language=D")
            Assert.Contains("<INPUT type=""Password"" name=""txtB2BLoginPWD"" >", sStart)
            Assert.DoesNotContain("Neu im Shop 14", sStart)
            Assert.Contains("AGB des Shops 14", msPage("Shop=14&Type=2&Language=D"))
            Assert.Contains("Die Kundennummer oder das Kennwort ist falsch.", msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1401&txtB2BLoginPWD=falsch"))
            Assert.Contains("Neu im Shop 14", msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1401&txtB2BLoginPWD=geheim30"))
            Assert.Contains("Neu im Shop 14", msPage("Shop=14&Type=0&Language=D"))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProperties SET ShopValue='1' WHERE WebShopID=14 AND ShopProperty=17")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' Paying by credit card (condition 3001401): after cart and address the payment step refuses a
    ' number that fails its card type's check (Visa: Luhn) and takes a right one to the final page,
    ' which shows the card.
    <Fact>
    Public Sub CreditCardNumberIsCheckedByItsCardType()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            msPage("Shop=14&Type=-2&Language=D", "cmdAdd=OK&ProductID1401=1&HIDDEN1401=Webshop+Lampe")
            msPage("Shop=14&Type=-2&Language=D", "cmdPayment=OK&HIDDENCurrentAction=2&cboAddressTitel=Herr&txtName1=Max+Karte&txtStreet=Hauptstr.+1&txtPostalCode=10115&txtCity=Berlin&cboCountries=DE")
            Dim sCard = "cmdFinal=OK&HIDDENCurrentAction=7&optPayment=3001401&cboCreditCard3001401=VISA30&txtCardCheckNumber3001401=123&txtValidToMonth3001401=12&txtValidToYear3001401=30&txtCardNumber3001401="
            Assert.Contains("Ihre Kreditkartennummer ist ungültig.", msPage("Shop=14&Type=-2&Language=D", sCard & "4111111111111112"))
            Dim sFinal = msPage("Shop=14&Type=-2&Language=D", sCard & "4111111111111111")
            Assert.DoesNotContain("Ihre Kreditkartennummer ist ungültig.", sFinal)
            Assert.Contains("Visa", sFinal)
            Assert.Contains("4111111111111111", sFinal)
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The card's check number may stay empty only where the shop makes it optional (property 302 = -1);
    ' elsewhere the payment step asks for it.
    <Fact>
    Public Sub CardCheckNumberMayStayEmptyOnlyWhereTheShopMakesItOptional()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            msPage("Shop=14&Type=-2&Language=D", "cmdAdd=OK&ProductID1401=1&HIDDEN1401=Webshop+Lampe")
            msPage("Shop=14&Type=-2&Language=D", "cmdPayment=OK&HIDDENCurrentAction=2&cboAddressTitel=Herr&txtName1=Max+Karte&txtStreet=Hauptstr.+1&txtPostalCode=10115&txtCity=Berlin&cboCountries=DE")
            Dim sCard = "cmdFinal=OK&HIDDENCurrentAction=7&optPayment=3001401&cboCreditCard3001401=VISA30&txtCardCheckNumber3001401=&txtValidToMonth3001401=12&txtValidToYear3001401=30&txtCardNumber3001401=4111111111111111"
            Assert.Contains("Es wurde keine Prüfziffer angegeben.", msPage("Shop=14&Type=-2&Language=D", sCard))
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 302, '-1')")
            Dim sFinal = msPage("Shop=14&Type=-2&Language=D", sCard)
            Assert.DoesNotContain("Es wurde keine Prüfziffer angegeben.", sFinal)
            Assert.Contains("4111111111111111", sFinal)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty=302")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' Where the cart shows each line's delivery date (property 341), a product added together with
    ' one that posts its date keeps its own, empty date.
    <Fact>
    Public Sub AddedProductsKeepTheirOwnDeliveryDates()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 341, '-1')")
        Try
            Dim oStep = Text.RegularExpressions.Regex.Match(msPage("Shop=14&Type=1&Param=WS14&Group=WS14&Language=D"), "name=""HIDDENCurrentAction"" Value=""(-?\d+)""")
            Dim sCart = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=" & oStep.Groups(1).Value & "&cmdAdd=OK&ProductID1401=1&HIDDEN1401=Webshop+Lampe&DeliveryDate1401=24.12.2030&ProductID3001411=1&HIDDEN3001411=Webshop+Schirm")
            Assert.Contains("name=""DeliveryDate3001411"" Value="""" >", sCart)
            Assert.DoesNotContain("name=""DeliveryDate1401"" Value="""" >", sCart)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty=341")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' Shipping costs from the shop's tiers (10 from a sum of 0 on) that the shop marks as net (property 67)
    ' stay 10 in the net cart and add their tax (19 % by the manual position's product 1401): 12.50 + 10 + 4.28.
    <Fact>
    Public Sub NetTierShippingCostsGetTheirTax()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 5, '10'), (14, 14, '0'), (14, 67, '-1'), (14, 22037, 'Versandkosten')")
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Sales_ManualPosProduct", 1401)
        Try
            Dim oStep = Text.RegularExpressions.Regex.Match(msPage("Shop=14&Type=1&Param=WS14&Group=WS14&Language=D"), "name=""HIDDENCurrentAction"" Value=""(-?\d+)""")
            Dim sCart = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=" & oStep.Groups(1).Value & "&cmdAdd=OK&ProductID1401=1&HIDDEN1401=Webshop+Lampe")
            Assert.Contains("4,28 EUR", sCart)
            Assert.Contains("26,78 EUR", sCart)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty IN (5,14,67,22037)")
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "Sales_ManualPosProduct")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The feedback page (type 14) sends the visitor's text (cmdSendFeedback) by mail to the shop's
    ' feedback address (property 347); without one it reports that the message could not go.
    <Fact>
    Public Sub FeedbackGoesToTheShopsAddress()
        Dim oClientInfo = goSession(sClient)
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty=347")
        Assert.Contains("Name=""txtFeedback""", msPage("Shop=14&Type=14&Language=D"))
        Assert.Contains("Die Nachricht konnte auf Grund eines technischen Problems nicht versendet werden.", msPage("Shop=14&Type=-2&Language=D", "cmdSendFeedback=OK&txtFeedback=Gute+Lampen"))
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 347, 'feedback14@example.org')")
        Dim oListener As New TcpListener(IPAddress.Loopback, 25)
        oListener.Start()
        Try
            Dim tMail = Threading.Tasks.Task.Run(Function() msReceiveMail(oListener))
            Assert.Contains("Ihre Nachricht wurde erfolgreich versendet.", msPage("Shop=14&Type=-2&Language=D", "cmdSendFeedback=OK&txtFeedback=Gute+Lampen"))
            Assert.True(tMail.Wait(10000))
            Assert.Contains("To: feedback14@example.org", tMail.Result)
            Assert.Contains("Gute Lampen", tMail.Result)
        Finally
            oListener.Stop()
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty=347")
        End Try
    End Sub

    ' Server process SendWebshopPWDProcess from its row: the shop customers of the number range
    ' get their password by mail; one without any mail address is passed over.
    <Fact>
    Public Sub PasswordProcessMailsTheCustomersOfTheRange()
        Dim oClientInfo = goSession(sClient)
        Dim sProcess = "SendWebshopPWDProcess"
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" & sProcess & "'")
        Dim oListener As New TcpListener(IPAddress.Loopback, 25)
        oListener.Start()
        Try
            Dim tMail = Threading.Tasks.Task.Run(Function() msReceiveMail(oListener))
            Dim lCount As Integer, lItem As Integer, bEnd As Boolean
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, "<Params><txtCustomerFromExt>K-30-1401</txtCustomerFromExt><txtCustomerToExt>K-30-1402</txtCustomerToExt><cboCustomerGroup></cboCustomerGroup><chkSubGroups>0</chkSubGroups></Params>", lCount))
            Assert.Equal(2, lCount)
            While Not bEnd
                Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, bEnd, lItem))
            End While
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, False))
            Assert.True(tMail.Wait(10000))
            Assert.Contains("From: shop1@example.org", tMail.Result)
            Assert.True(tMail.Result.Contains("Kundennummer:K-30-1401"), tMail.Result)
        Finally
            oListener.Stop()
        End Try
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdWebshopCustomerPassword", "CustomerID=3001402"))
    End Sub

    ' A visitor reads customer K-30-1401's address (with his mail address) by his number and orders
    ' with the complete confirmation (cboMail 0): the order's HTML mail is written, which reads the
    ' shop's setting 55 (links to the product detail) as a Boolean, and the thanks page names the
    ' order. The order's rows are removed afterwards.
    <Fact>
    Public Sub OrderWithTheHtmlConfirmationReachesTheThanksPage()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        ' The order is the customer's one that was not there before (new orders may take IDs below the seeded ones).
        Dim sClause = "CustomerID=3001401"
        Dim rs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderID", "tdSalesOrders", sClause)
        Do While Not rs.EOF
            sClause &= " AND OrderID<>" & rs("OrderID").lValue
            rs.MoveNext()
        Loop
        Try
            For Each sForm In {"HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK", "HIDDENCurrentAction=2&txtKdNummer=K-30-1401&txtPLZKdNr=&cmdLoadAddress=OK",
                               "HIDDENCurrentAction=5&cmdPayment=OK", "HIDDENCurrentAction=7&optPayment=1401&cmdFinal=OK"}
                msPage("Shop=14&Type=-2&Language=D", sForm)
            Next
            Dim sThanks = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=8&cboMail=0&cmdThanks=OK")
            Assert.Contains("Ihre Belegnummer lautet:", sThanks)
            Dim sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", sClause)
            Assert.NotEqual("", sNumber)
            Assert.Contains(sNumber, sThanks)
        Finally
            mRemoveOrder(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "max(OrderID)", "tdSalesOrders", sClause))
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The address step's title (cboAddressTitel, data combo AddressTitles) offers the address titles.
    <Fact>
    Public Sub AddressStepOffersTheAddressTitles()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddressTitles (TitleID) VALUES ('Frau14')")
        Try
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Dim sAddress = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=-1&ProductID1401=1&HIDDEN1401=Webshop+Lampe&chkAGBOK=on&cmdOrder=OK")
            Assert.Contains("<SELECT ID=""cboAddressTitel""", sAddress)
            Assert.Contains("<OPTION  VALUE=""Frau14"" >Frau14</OPTION>", sAddress)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdAddressTitles", "TitleID='Frau14'")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The order route by the shop's own buttons: the cart's order button (cmdOrder) shows the address
    ' step (2), whose "Weiter" (cmdShipping) keeps the address and shows the delivery address step (6),
    ' whose "Weiter" (cmdPayment) shows the payment step.
    <Fact>
    Public Sub OrderButtonLeadsThroughTheAddressStepsToPayment()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Dim sAddress = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=-1&ProductID1401=1&HIDDEN1401=Webshop+Lampe&chkAGBOK=on&cmdOrder=OK")
            Assert.Contains("name=""HIDDENCurrentAction"" Value=""2""", sAddress)
            Assert.Contains("name=""cmdShipping""", sAddress)
            Dim sDelivery = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=2&cboAddressTitel=Herr&txtName1=Max+Weg&txtStreet=Hauptstr.+1&txtPostalCode=10115&txtCity=Berlin&cboCountries=DE&cmdShipping=OK")
            Assert.Contains("name=""chkShipping""", sDelivery)
            Assert.Contains("Name=""optPayment""", msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=6&cboAddressTitel=&txtName1=&cmdPayment=OK"))
            Assert.Contains("<Name1>Max Weg</Name1>", ClientValues.gsGetClientValue(oClientInfo, "WebShopAddress", ""))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' A logged-in shop customer (K-30-1402, here with a street) orders: the address step shows his
    ' address, and the order is booked on him, not on a new customer.
    <Fact>
    Public Sub LoggedInCustomersOrderIsBookedOnHim()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001402")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWebshopCustomerPassword (CustomerID, CustomerPWD) VALUES (3001402, @PWD)", New QueryParams("PWD", New ASPWebShopItem().gsEncrypt("geheim30")))
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET Street='Weg 2', PostalCode='10117', City='Berlin' WHERE AddressID=3001402")
        Dim lCustomers = DataMethods.glGetDBValue(oClientInfo, "count(*)", "tdCustomers", "1=1")
        Dim sNumber As String = ""
        Try
            msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-30-1402&txtB2BLoginPWD=geheim30")
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Assert.Contains("Bert Shop", msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=-1&ProductID1401=1&HIDDEN1401=Webshop+Lampe&chkAGBOK=on&cmdOrder=OK"))
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=2&txtKdNummer=K-30-1402&cmdShipping=OK")
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=6&cmdFinal=OK")
            sNumber = Text.RegularExpressions.Regex.Match(msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=8&cboMail=1&cmdThanks=OK"), "Belegnummer lautet:.*?<B>([^<]+)</B>").Groups(1).Value
            Assert.Equal(3001402, DataMethods.glGetDBValuePQ(oClientInfo, "CustomerID", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
            Assert.Equal(lCustomers, DataMethods.glGetDBValue(oClientInfo, "count(*)", "tdCustomers", "1=1"))
        Finally
            mRemoveOrder(oClientInfo, DataMethods.glGetDBValuePQ(oClientInfo, "OrderID", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET Street=NULL, PostalCode=NULL, City=NULL WHERE AddressID=3001402")
            DataMethods2.glDBDelete(oClientInfo, "tdWebshopCustomerPassword", "CustomerID=3001402")
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The address check found customer K-30-1401 (Anna Shop) for the visitor's new address and keeps
    ' him in the stored address (DoubleCheckID), whose "get double" button (cmdGetDouble) posts his ID
    ' in txtDoubleCheckID: that ID loads his address, the ID of another customer (K-30-1402, Bert
    ' Shop) loads none.
    <Fact>
    Public Sub GetDoubleLoadsOnlyTheCustomerTheAddressCheckFound()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            ClientValues.gbSetClientValue(oClientInfo, "WebShopAddress", "<Address><DoubleCheckID>3001401</DoubleCheckID></Address>")
            Assert.DoesNotContain("Bert Shop", msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=2&txtDoubleCheckID=3001402&cmdGetDouble=OK"))
            Assert.Contains("Anna Shop", msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=2&txtDoubleCheckID=3001401&cmdGetDouble=OK"))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The seeded customer 12211, made a shop customer with a password, logs in and orders: the
    ' address step shows his stored address (street, postal code, country), which it takes on to the
    ' delivery address step, and the thanks page names his order and the shop (WebShopName); the order is priced from his price list
    ' (1401) with his taxation's tax.
    <Fact>
    Public Sub SeededCustomersLoggedInOrderReachesTheThanksPage()
        Dim oClientInfo = goSession(sClient)
        Dim asClean = masMakeShopCustomer(oClientInfo, 12211, "geheim64")
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Dim sNumber As String = ""
        Try
            msPage("Shop=14&Type=-2&Language=D", "cmdB2BLogin=OK&txtB2BLoginInput=K-12211&txtB2BLoginPWD=geheim64")
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Assert.Contains("Domstr. 1", msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=-1&ProductID1401=1&HIDDEN1401=Webshop+Lampe&chkAGBOK=on&cmdOrder=OK"))
            Dim sDelivery = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=2&txtKdNummer=K-12211&cmdShipping=OK")
            Assert.DoesNotContain("muss ausgefüllt werden", sDelivery)
            Assert.Contains("name=""chkShipping""", sDelivery)
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=6&cmdFinal=OK")
            Dim sThanks = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=8&cboMail=1&cmdThanks=OK")
            Assert.Contains("/Shop/Shop14'</NOBR>", sThanks)
            sNumber = Text.RegularExpressions.Regex.Match(sThanks, "Belegnummer lautet:.*?<B>([^<]+)</B>").Groups(1).Value
            Assert.Equal(12211, DataMethods.glGetDBValuePQ(oClientInfo, "CustomerID", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
            Assert.Equal(12.5D, DataMethods.gcGetDBValuePQ(oClientInfo, "OrderSum", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
            Assert.Equal(2.38D, DataMethods.gcGetDBValuePQ(oClientInfo, "TaxSum", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
        Finally
            mRemoveOrder(oClientInfo, DataMethods.glGetDBValuePQ(oClientInfo, "OrderID", "tdSalesOrders", "OrderNumber=@Number", New QueryParams("Number", sNumber)))
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The cart's order button without the AGB ticked (chkAGBOK) keeps the visitor in the cart with
    ' shop 14's text for it (wfShopPropAGBError).
    <Fact>
    Public Sub OrderWithoutTheAGBShowsTheShopsMessage()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        Try
            msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK")
            Dim sCart = msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=-1&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdOrder=OK")
            Assert.Contains("Bitte die AGB bestätigen.", sCart)
            Assert.DoesNotContain("name=""cmdShipping""", sCart)
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub

    ' The order confirmation to the buyer's mail address goes out from the shop's own address
    ' (setting 9, which the shop configuration writes), and the shop's copy of the order goes to it.
    <Fact>
    Public Sub OrderConfirmationComesFromTheShopsAddress()
        Dim oClientInfo = goSession(sClient)
        ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        ' The shop's address has an outgoing folder of ADM of its own, with no SMTP server (its mails go
        ' to 127.0.0.1:25): no other folder of ADM, the first one of a sender without its own, takes them.
        mRemoveShopFolders(oClientInfo)
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (1401,'F1401','mfOutgoing','ADM')")
        dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 1401, "EMail", "shop14@example.org")
        Dim oListener As New TcpListener(IPAddress.Loopback, 25)
        Dim sNumber As String = ""
        oListener.Start()
        Try
            For Each sForm In {"HIDDENCurrentAction=4&ProductID1401=1&HIDDEN1401=Webshop+Lampe&cmdAdd=OK",
                               "HIDDENCurrentAction=2&cboAddressTitel=Frau&txtName1=Mia+Post&txtStreet=Hauptstr.+3&txtPostalCode=10115&txtCity=Berlin&cboCountries=DE&txtMail=mia14%40example.org&cmdPayment=OK",
                               "HIDDENCurrentAction=7&optPayment=1401&cmdFinal=OK"}
                msPage("Shop=14&Type=-2&Language=D", sForm)
            Next
            Dim tMails = Threading.Tasks.Task.Run(Function() New String() {msReceiveMail(oListener), msReceiveMail(oListener)})
            sNumber = Text.RegularExpressions.Regex.Match(msPage("Shop=14&Type=-2&Language=D", "HIDDENCurrentAction=8&cboMail=1&cmdThanks=OK"), "Belegnummer lautet:.*?<B>([^<]+)</B>").Groups(1).Value
            Assert.True(tMails.Wait(10000))
            Dim sConfirmation = tMails.Result.First(Function(sMail) sMail.Contains("Subject: Ihre Bestellung: " & sNumber))
            Assert.Contains("From: shop14@example.org", sConfirmation)
            Assert.Contains("<mia14@example.org>", sConfirmation)
            Assert.Contains("To: shop14@example.org", tMails.Result.First(Function(sMail) sMail.Contains("Subject: Neue Webshop-Bestellung")))
        Finally
            oListener.Stop()
            Dim rsOrder = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "o.OrderID, o.CustomerID, c.AddressID", "tdSalesOrders as o inner join tdCustomers as c on c.CustomerID = o.CustomerID",
                                                          "o.OrderNumber=@Number", New QueryParams("Number", sNumber), "", "")
            If Not rsOrder.EOF Then
                mRemoveOrder(oClientInfo, rsOrder("OrderID").lValue)
                DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=" & rsOrder("CustomerID").lValue)
                DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID=" & rsOrder("AddressID").lValue)
            End If
            ClientValues.gbClearClientValue(oClientInfo, "WebShop%")
        End Try
    End Sub
End Class
