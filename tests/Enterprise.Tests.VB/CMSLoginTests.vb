Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSAddIn.CMSAddInLogin

' 026 visitor login: a customer registered as CMS user logs in on the login page (site 26) with
' his number, e-mail and CMS password, and logs off again.
Public Class CMSLoginTests

    ''' <summary>
    ''' Replaces the form collection on every call, so the logoff post does not carry the logon
    ''' fields along. FormSiteTypeClass3 is always added with value 26, and the remaining arguments
    ''' are read in name/value pairs; an odd count would index past the array's end.
    ''' </summary>
    Private Shared Function goPost(ByVal oInfo As ASPCMSInfo, ParamArray asFields() As String) As ASPCMSInfo
        oInfo.colFormParameter = New dorrador.Sys.Tools.Collection
        oInfo.colFormParameter.Add(New ASPCMSParameter("FormSiteTypeClass3", {"26"}), "FormSiteTypeClass3")
        For i = 0 To asFields.Length - 1 Step 2
            oInfo.colFormParameter.Add(New ASPCMSParameter(asFields(i), {asFields(i + 1)}), asFields(i))
        Next
        ASPCMSMain.gsGetPage(oInfo, 26, 1)
        Return oInfo
    End Function

    <Fact>
    Public Sub CustomerLogsInWithHisCMSPasswordAndLogsOff()
        Dim oInfo = CMSTests.goCMSInfo()
        ' The password must be stored for account 12211 first, so the posted password has
        ' something to match.
        Assert.True(New Login().gbSetPWD(oInfo.oClientInfo, 1000, 12211, "Geheim7"))

        goPost(oInfo, "cmdLogon", "OK", "txtUser", "K-12211", "txtEMail", "einkauf@mueller.example", "txtPwd", "Geheim7")
        Assert.Equal(12211, oInfo.oCMSInfos.lProp("AccountID", 0))
        Assert.Equal("Customers", oInfo.oCMSInfos.sProp("Login_Entity", ""))
        Assert.Equal(12211, oInfo.oCMSInfos.lProp("Global_CustomerID", 0))

        goPost(oInfo, "cmdLogoff", "OK")
        ' After logoff, AccountID falls back to the default 0 passed to lProp.
        Assert.Equal(0, oInfo.oCMSInfos.lProp("AccountID", 0))
        Assert.Equal("", oInfo.oCMSInfos.sProp("Login_Entity", ""))
    End Sub

    <Fact>
    Public Sub WrongPasswordLogsNobodyIn()
        Dim oInfo = CMSTests.goCMSInfo()
        Assert.True(New Login().gbSetPWD(oInfo.oClientInfo, 1000, 12211, "Geheim7"))
        ' The account and e-mail are the same as in the login test, and only the password differs,
        ' so AccountID must stay at 0.
        goPost(oInfo, "cmdLogon", "OK", "txtUser", "K-12211", "txtEMail", "einkauf@mueller.example", "txtPwd", "falsch")
        Assert.Equal(0, oInfo.oCMSInfos.lProp("AccountID", 0))
    End Sub
End Class
