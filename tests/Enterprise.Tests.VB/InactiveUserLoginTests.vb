Imports Xunit
Imports dorrador.Sys.Data

' 004 ClientInfoMethods.gbSetUser, the login's step behind the licence (158 Tools.gbLogin; the
' licence itself refuses every login here, so the login starts on the client info it would build):
' a user whom the user dialog deactivated (tsUsers.InActive, 022 UserBasics) is refused.
Public Class InactiveUserLoginTests

    Private Shared Function moLicensedClientInfo() As ClientInfo
        Dim c = "Provider=SQLOLEDB;Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"
        Return New ClientInfo With {.sClientInfo = String.Join(vbTab, c, c, c, "", "", "", "", "", "2", "0", "70", "", ""), .sAppName = ""}
    End Function

    <Fact>
    Public Sub LoginRefusesAUserTheUserDialogDeactivated()
        Dim oAdmin = goSession("wf00000000-0000-0000-0000-000000000001")
        Dim nGlobal = PublicEnums.wfEnumDataSources.wfDataSourceGlobal
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsUsers WHERE UserInitials IN ('U381','U382')", nGlobal)
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUsers (UserInitials, UserName, UserDesc, InActive) VALUES ('U381', 'User 381', 'User 381', 0), ('U382', 'User 382', 'User 382', -1)", nGlobal)
        Try
            Assert.True(UserPwd.gbSetUserPwd(oAdmin, "U381", "geheim381", False))
            Assert.True(UserPwd.gbSetUserPwd(oAdmin, "U382", "geheim382", False))
            Dim sErr = ""
            Dim oLogin = moLicensedClientInfo()
            Assert.True(dorrador.Sys.Main.Tools.gbLogin(oLogin, "U381", "geheim381", 0, Date.MinValue, "", sErr), sErr)
            Assert.Equal("U381", goSession(oLogin.sClientID).oClientProperties.sCurrentUser)

            Assert.False(dorrador.Sys.Main.Tools.gbLogin(moLicensedClientInfo(), "U382", "geheim382", 0, Date.MinValue, "", sErr))
            Assert.Equal("Der Benutzer ist deaktiviert.", sErr)
            ' A wrong password is refused as such, for an inactive user too.
            Assert.False(dorrador.Sys.Main.Tools.gbLogin(moLicensedClientInfo(), "U382", "falsch", 0, Date.MinValue, "", sErr))
            Assert.Equal("Benutzername oder Kennwort ist falsch.", sErr)
        Finally
            DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsClients WHERE UserInitials IN ('U381','U382')", nGlobal)
            DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsUsers WHERE UserInitials IN ('U381','U382')", nGlobal)
        End Try
    End Sub
End Class
