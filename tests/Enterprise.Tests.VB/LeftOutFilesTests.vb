Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

' 031's content types PayPal and ProductAvailability, back in the build: created from their content
' type class rows as the CMS engine does.
Public Class LeftOutFilesTests

    Private Shared Function goContent(ByVal oInfo As ASPCMSInfo, ByVal lClassID As Integer) As ICMSContentTypeClass
        Dim sClause = "ContentTypeClassID=" & lClassID
        Return BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oInfo.oClientInfo, "AssemblyName", "tdCMSContentTypeClasses", sClause),
                                           DataMethods.gsGetDBValue(oInfo.oClientInfo, "ClassName", "tdCMSContentTypeClasses", sClause))
    End Function

    ' The sales order in status 32 goes to the payment form position by position: two rollers at
    ' 10.00 each.
    <Fact>
    Public Sub PayPalFormListsTheOrdersPositions()
        Dim oInfo = CMSTests.goCMSInfo()
        ASPCMSFunctions.gbStatusSetValue(oInfo, 32, 6601)
        Dim sHTML = goContent(oInfo, 3101).gsGetContent(oInfo, 3101)
        Assert.Contains("<input type=""hidden"" name=""business"" value=""shop@example.org"">", sHTML)
        Assert.Contains("<input type=""hidden"" name=""quantity_1"" value=""2"">", sHTML)
        Assert.Contains("<input type=""hidden"" name=""amount_1"" value=""10.00"">", sHTML)
        ' PayPal calls the cancel link from outside: the page's absolute address on the web root the
        ' settings name, with the session in place of the cache token.
        Assert.Contains("<input type=""hidden"" name=""cancel_return"" value=""" & SysOptions.sWebRootName(False, "") & "/CMS/CMS.aspx?ClientID=" &
                        oInfo.oClientInfo.sClientID & "&SiteID=0&GroupID=0"">", sHTML)
    End Sub

    ' Without a configured currency the amounts go in euros, and the form names that currency.
    <Fact>
    Public Sub PayPalFormNamesTheCurrencyOfItsAmountsWithoutAConfiguredOne()
        Dim oInfo = CMSTests.goCMSInfo()
        ASPCMSFunctions.gbStatusSetValue(oInfo, 32, 6601)
        DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSPayPal SET CurrencyCode='' WHERE ContentID=3101")
        Try
            Assert.Contains("<input type=""hidden"" name=""currency_code"" value=""EUR"">", goContent(oInfo, 3101).gsGetContent(oInfo, 3101))
        Finally
            DataMethods2.glDBExecute(oInfo.oClientInfo, "UPDATE tdCMSPayPal SET CurrencyCode='EUR' WHERE ContentID=3101")
        End Try
    End Sub

    ' The product comes from the link status the content names. Product 9711 has 3 in stock: below the sufficient 10, from the still-available 1 on.
    <Fact>
    Public Sub ProductAvailabilityShowsTheTextOfTheProductsStockState()
        Dim oInfo = CMSTests.goCMSInfo()
        ASPCMSFunctions.gStatusLinkSet(oInfo, 31, 9711)
        Dim sHTML = goContent(oInfo, 3102).gsGetContent(oInfo, 3102)
        Assert.Matches("<TR><TD>\s*Noch vorhanden</TD></TR>", sHTML)
    End Sub

End Class
