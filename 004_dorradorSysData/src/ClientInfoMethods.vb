''' <summary>
''' Reads single values from a stored client info string (as kept in tsClients) without a ClientInfo.
''' </summary>
Public Class ClientInfoMethods

    Public Shared Function gsGetCurrentUser(ByVal sClientInfo As String) As String
        Dim oProp As New ClientProperties
        oProp.SetClientInfo = sClientInfo
        Return oProp.sCurrentUser
    End Function

    Public Shared Function gsGetCurrentDatabase(ByVal sClientInfo As String) As String
        Dim oProp As New ClientProperties
        oProp.SetClientInfo = sClientInfo
        Return oProp.sCurrentDatabase
    End Function

    ''' <summary>
    ''' A new ClientInfo of the user as the login builds it without a database: the licence check
    ''' (License.gbCreateClientInfo), then the user and password (gbSetUser); Nothing when refused.
    ''' </summary>
    Public Shared Function goCreateClientInfo(ByVal sUser As String, ByVal sPwd As String, ByVal sAppName As String) As ClientInfo
        Dim sClientInfo As String = "", sErrMsg As String = "", sSysUser As String = ""
        If Not dorrador.Sys.License.License.gbCreateClientInfo(sClientInfo, sUser, sPwd, sAppName, sErrMsg, sSysUser) Then Return Nothing
        Dim oClientInfo As New ClientInfo With {.sClientInfo = sClientInfo, .sAppName = sAppName}
        If Not gbSetUser(oClientInfo, sUser, sPwd, sErrMsg) Then Return Nothing
        Return oClientInfo
    End Function

    ''' <summary>
    ''' The login's step after the licence: checks the user's password (UserPwd.gbCheckUserPwd) and
    ''' writes the user and the user's language (tsUsers.UserLanguage) into the client info; False
    ''' with sErrMsg for a wrong or empty user or password, or a user the user dialog deactivated
    ''' (tsUsers.InActive).
    ''' </summary>
    Public Shared Function gbSetUser(ByVal oClientInfo As ClientInfo, ByVal sUser As String, ByVal sPwd As String, ByRef sErrMsg As String) As Boolean
        If sUser = "" OrElse Not UserPwd.gbCheckUserPwd(oClientInfo, sUser, sPwd) Then
            sErrMsg = "Benutzername oder Kennwort ist falsch."
            Return False
        End If
        If DataMethods.gbDBExistsPQ(oClientInfo, "UserInitials", "tsUsers", "UserInitials=@User AND InActive<>0", New QueryParams("User", sUser), PublicEnums.wfEnumDataSources.wfDataSourceGlobal) Then
            sErrMsg = "Der Benutzer ist deaktiviert."
            Return False
        End If
        Dim sLanguage As String = DataMethods.gsGetDBValuePQ(oClientInfo, "UserLanguage", "tsUsers", "UserInitials=@User", New QueryParams("User", sUser), "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Dim sClientInfo As String = gsSetClientInfoValue(oClientInfo.sClientInfo, PublicEnums.wfEnumClientInfo.wfClientInfoUser, sUser)
        If sLanguage <> "" Then sClientInfo = gsSetClientInfoValue(sClientInfo, PublicEnums.wfEnumClientInfo.wfClientInfoLanguage, sLanguage)
        oClientInfo.sClientInfo = sClientInfo
        Return True
    End Function

    ''' <summary>One field of a packed client info string set to sValue.</summary>
    Public Shared Function gsSetClientInfoValue(ByVal sClientInfo As String, ByVal nField As PublicEnums.wfEnumClientInfo, ByVal sValue As String) As String
        Return Sys.Tools.StringFunctions.gsSetParseParameter(sClientInfo, nField, sValue, License.License.wfClientInfoDelimiter)
    End Function

End Class
