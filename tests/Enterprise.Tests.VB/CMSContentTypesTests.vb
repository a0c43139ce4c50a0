Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 030 content types by their class rows, and the value a link carries: site 30001 holds a checkbox,
' an input, a link whose status 3000 names product 3000002, a text area, an option, a combo, a
' button and a layout; site 30002 shows the name of the product its request names in that status
' (S3000 in the link's query) through its SQL content;
' site 30003 lists the best sellers of catalog 3000, each linking to its detail on site 30004;
' site 30005 shows a news feed (031); site 30006 holds tabs; site 30007 the catalog menu;
' site 30008 a layout, a page navigation and an event content.
Public Class CMSContentTypesTests

    <Fact>
    Public Sub FormFieldsAndALinkCarryingAStatusValue()
        Dim sHTML = ASPCMSMain.gsGetPage(CMSTests.goCMSInfo(), 30001, 1)
        Assert.Matches("<INPUT\s+ID=""chkNews""\s+NAME=""chkNews""\s+Type=""Checkbox""\s+Checked", sHTML)
        ' The visitor may change the site: the input is not read-only, and no permission mark is left.
        Assert.Matches("<INPUT\s+ID=""txtMenge""\s+NAME=""txtMenge""\s+Maxlength=""5""\s+Type=""TEXT""\s+Value=""1""\s+>", sHTML)
        Assert.DoesNotContain("wfPermission", sHTML)
        Assert.Contains("SiteID=30002&GroupID=1&S3000=3000002""", sHTML)
        Assert.Matches("<TEXTAREA\s+ID=""txtBemerkung""\s+NAME=""txtBemerkung""\s+COLS=""40""\s+ROWS=""3""[^>]*>\s*Ohne</TEXTAREA>", sHTML)
        Assert.Matches("<INPUT\s+ID=""optVersand""\s+NAME=""optVersand""\s+Type=""Radio""\s+Value = ""Post""", sHTML)
        Assert.Matches("<SELECT ID=""cboAnrede"" NAME=""cboAnrede""[^>]*>\s*<OPTION[^>]*VALUE=""F"">Frau</OPTION>\s*<OPTION[^>]*VALUE=""H"" SELECTED >Herr</OPTION>", sHTML)
        Assert.Matches("<INPUT\s+Type=""BUTTON""\s+ID=""cmdWeiter""\s+NAME=""cmdWeiter""\s+VALUE=""Weiter""", sHTML)
        ' The layout of the detail-layout content follows.
        Assert.EndsWith("<P>Versandkostenfrei ab 50 EUR</P></FORM>", sHTML)
    End Sub

    <Fact>
    Public Sub DetailPageReadsTheStatusValueOfItsLink()
        Dim oInfo = CMSTests.goCMSInfo()
        oInfo.oRequest = New System.Web.HttpRequest("", "http://127.0.0.1/CMS/CMS.aspx", "SiteID=30002&GroupID=1&S3000=3000001")
        Assert.EndsWith(">Tasse</FORM>", ASPCMSMain.gsGetPage(oInfo, 30002, 1))
        ' The value stays the visitor's status for the next pages.
        oInfo.oRequest = Nothing
        Assert.EndsWith(">Tasse</FORM>", ASPCMSMain.gsGetPage(oInfo, 30002, 1))
    End Sub

    <Fact>
    Public Sub BestSellerListLinksEachProductToItsDetailPage()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim sPositions = "OrderPosID IN (3000011,3000012,3000013)"
        DataMethods2.glDBDelete(oInfo.oClientInfo, "tdSalesOrderPos", sPositions)
        DataMethods2.glDBExecute(oInfo.oClientInfo, "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, ProductID, Quantity, PosType) VALUES " &
                                 "(3000011, 3000010, 3000002, 1, 1), (3000012, 3000010, 3000002, 1, 1), (3000013, 3000010, 3000001, 1, 1)")
        Try
            ' Teller is sold more often than Tasse (the CMS order tests sell one of each).
            Dim sHTML = ASPCMSMain.gsGetPage(oInfo, 30003, 1)
            Assert.Matches("1\.&nbsp;<A HREF=""[^""]*SiteID=30004&GroupID=1&S_8=3000002""><FONT >Teller</A>.*2\.&nbsp;<A HREF=""[^""]*S_8=3000001""><FONT >Tasse</A>", sHTML)
        Finally
            DataMethods2.glDBDelete(oInfo.oClientInfo, "tdSalesOrderPos", sPositions)
        End Try
        oInfo.oRequest = New System.Web.HttpRequest("", "http://127.0.0.1/CMS/CMS.aspx", "SiteID=30004&GroupID=1&S_8=3000002")
        Assert.EndsWith(">Teller</FORM>", ASPCMSMain.gsGetPage(oInfo, 30004, 1))
    End Sub

    <Fact>
    Public Sub NewsFeedContentListsTheItemsOfItsFeed()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim sFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cms30feed.xml")
        System.IO.File.WriteAllText(sFile, "<rss version=""2.0""><channel><title>Shop</title>" &
            "<item><title>Neue Tassen</title><description>Ab heute</description><link>http://127.0.0.1/tassen</link></item>" &
            "<item><title>Teller &amp; Co</title><link>http://127.0.0.1/teller</link></item></channel></rss>")
        DataMethods2.glDBExecutePQ(oInfo.oClientInfo, "UPDATE tdCMSRSSFeeds SET RSSURL=@URL WHERE ContentID=30013", New QueryParams("URL", New Uri(sFile).AbsoluteUri))
        Dim sHTML = ASPCMSMain.gsGetPage(oInfo, 30005, 1).Replace(vbCr, "").Replace(vbLf, "")
        Assert.Matches("<td\s*>Neue Tassen</td>.*<td\s*>Ab heute</td>.*href=""http://127.0.0.1/tassen"".*<td\s*>Teller &amp; Co</td>", sHTML)
    End Sub

    ' The feed's description is text: its signs show as written, as the title's do.
    <Fact>
    Public Sub NewsFeedShowsTheDescriptionOfAnItemAsText()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim sFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cms30feeddesc.xml")
        System.IO.File.WriteAllText(sFile, "<rss version=""2.0""><channel><title>Shop</title>" &
            "<item><title>Becher</title><description>Unter 5 EUR: Tassen &amp; Becher</description></item></channel></rss>")
        DataMethods2.glDBExecutePQ(oInfo.oClientInfo, "UPDATE tdCMSRSSFeeds SET RSSURL=@URL WHERE ContentID=30013", New QueryParams("URL", New Uri(sFile).AbsoluteUri))
        Dim sHTML = ASPCMSMain.gsGetPage(oInfo, 30005, 1).Replace(vbCr, "").Replace(vbLf, "")
        Assert.Matches("<td\s*>Unter 5 EUR: Tassen &amp; Becher</td>", sHTML)
    End Sub

    <Fact>
    Public Sub TabsShowTheLayoutOfTheRegisterTheirLinkChose()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim sHTML = ASPCMSMain.gsGetPage(oInfo, 30006, 1)
        ' Each tab links back to this page with its position in status -9; the first one is shown.
        Assert.Contains("SiteID=30006&GroupID=1&S_9=2""><FONT >Zahlung</FONT>", sHTML)
        Assert.Contains("<P>Versand mit Post</P>", sHTML)
        oInfo.oRequest = New System.Web.HttpRequest("", "http://127.0.0.1/CMS/CMS.aspx", "SiteID=30006&GroupID=1&S_9=2")
        sHTML = ASPCMSMain.gsGetPage(oInfo, 30006, 1)
        Assert.Contains("<P>Zahlung auf Rechnung</P>", sHTML)
        Assert.DoesNotContain("Versand mit Post", sHTML)
        ' The chosen tab is kept for the visitor (SaveState).
        oInfo.oRequest = Nothing
        Assert.Contains("<P>Zahlung auf Rechnung</P>", ASPCMSMain.gsGetPage(oInfo, 30006, 1))
    End Sub

    <Fact>
    Public Sub TabsWithoutVisibleRegistersSayItInsideTheirOwnTable()
        Dim oInfo = CMSTests.goCMSInfo()
        DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSTabRegisters SET IsHidden=-1 WHERE ContentID=30014")
        Try
            Assert.Matches("<TABLE [^>]*><TR><TD><TABLE [^>]*><TR><TD>keine Tabregister</TD></TR></TABLE></TD></TR></TABLE></FORM>$", ASPCMSMain.gsGetPage(oInfo, 30006, 1))
        Finally
            DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSTabRegisters SET IsHidden=0 WHERE ContentID=30014")
        End Try
    End Sub

    <Fact>
    Public Sub CatalogMenuLinksEachCatalogWithItsProductCount()
        Dim sHTML = ASPCMSMain.gsGetPage(CMSTests.goCMSInfo(), 30007, 1)
        Assert.Contains("SiteID=30003&GroupID=1&S_7=3000&S_8=""><FONT >Geschirr</A> (2)", sHTML)
    End Sub

    <Fact>
    Public Sub LayoutPageNavigationAndUnansweredEventContents()
        ' The event content adds nothing while no handler answers its event.
        Assert.EndsWith(">" & "<P>Versandkostenfrei ab 50 EUR</P><INPUT ID=""cboCurrentPage1"" NAME=""cboCurrentPage1"" Size=""3"" Type=""TEXT"" VALUE=""1""></INPUT></FORM>",
                        ASPCMSMain.gsGetPage(CMSTests.goCMSInfo(), 30008, 1))
    End Sub
End Class
