Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions.ItemApprovals
Public Class MailFolderPermission

    ''' <summary>
    ''' Returns "OK" when the read-only check on the resolved folder passes, otherwise the
    ''' translated refusal text, so callers must compare against the literal "OK".
    ''' </summary>
    Public Shared Function gsCheckFolderPermission(ByVal oClientInfo As ClientInfo, ByVal lMailFolderID As Integer, ByVal lMailID As Integer) As String
        ' A nonzero folder ID is used as given and the mail ID is then ignored; if both are zero,
        ' the check runs against folder 0.
        If lMailFolderID = 0 And lMailID <> 0 Then
            lMailFolderID = mlGetMailFolderID(oClientInfo, lMailID)
        End If

        If gbCheckItemPermission(oClientInfo, 9800, glCInt(lMailFolderID), wfEnumPermissions.wfPermissionReadOnly, oClientInfo.oClientProperties.sCurrentUser, 0, True, True) = False Then
            Return gsTranslate(oClientInfo, "Sie haben keine ausreichenden Berechtigungen.")
        Else
            Return "OK"
        End If
    End Function


    ''' <summary>
    ''' Same flow as gsCheckFolderPermission, but the check asks for wfPermissionAllowed and passes
    ''' False as its last flag.
    ''' </summary>
    Public Shared Function gsCheckDeletePermission(ByVal oClientInfo As ClientInfo, ByVal lMailFolderID As Integer, ByVal lMailID As Integer) As String
        If lMailFolderID = 0 And lMailID <> 0 Then
            lMailFolderID = mlGetMailFolderID(oClientInfo, lMailID)
        End If

        If gbCheckItemPermission(oClientInfo, 9800, glCInt(lMailFolderID), wfEnumPermissions.wfPermissionAllowed, oClientInfo.oClientProperties.sCurrentUser, 0, True, False) = False Then
            Return gsTranslate(oClientInfo, "Sie haben keine ausreichenden Berechtigungen.")
        Else
            Return "OK"
        End If
    End Function

    Private Shared Function mlGetMailFolderID(ByVal oClientInfo As ClientInfo, ByVal lMailID As Integer) As Integer
        If lMailID <> 0 Then
            ' The mail ID is appended to the filter as text, so mail 42 gives MailID=42; 0 is
            ' passed as the fifth argument to glGetDBValue.
            Return glGetDBValue(oClientInfo, "FolderID", "tdMailInfos", "MailID=" & lMailID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Else
            Return 0
        End If
    End Function
End Class
