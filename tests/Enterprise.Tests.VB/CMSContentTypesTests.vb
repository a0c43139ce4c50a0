Imports Xunit
Imports dorrador.FrontendApp.CMS.ASPCMS

' 030 content types by their class rows, and the value a link carries: site 30001 holds a checkbox,
' an input, a link whose status 3000 names product 3000002, a text area, an option, a combo and a button; site 30002 shows the name of the
' product its request names in that status (S3000 in the link's query) through its SQL content.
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
End Class
