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
    ''' A new ClientInfo of the user as the login builds it (the licence check and the user's password in
    ''' License.gbCreateClientInfo); Nothing when refused.
    ''' </summary>
    Public Shared Function goCreateClientInfo(ByVal sUser As String, ByVal sPwd As String, ByVal sAppName As String) As ClientInfo
        Dim sClientInfo As String = "", sErrMsg As String = "", sSysUser As String = ""
        If Not dorrador.Sys.License.License.gbCreateClientInfo(sClientInfo, sUser, sPwd, sAppName, sErrMsg, sSysUser) Then Return Nothing
        Return New ClientInfo With {.sClientInfo = sClientInfo, .sAppName = sAppName}
    End Function

End Class
