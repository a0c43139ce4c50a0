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

End Class
