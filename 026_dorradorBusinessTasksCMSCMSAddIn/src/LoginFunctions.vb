Imports dorrador.Sys.Data

''' <summary>Login type of a login site type (tdCMSLogin.SimpleLogin).</summary>
Public Enum wfEnumLoginType
    wfLoginTypeStandard = 0
    wfLoginTypeSimple = 1
    wfLoginTypeSimpleNoCheck = 2
    wfLoginTypeWithoutMail = 3
End Enum

''' <summary>How a visitor's login uses the session of its program user (tsClients.CMSUsed):
''' a session the login opened (logged off with the visitor) or one it took over.</summary>
Public Enum wfEnumLoginSaveState
    wfLoginSaveStateNone = 0
    wfLoginSaveStateUsedLogin = -1
    wfLoginSaveStateUsed = 2
End Enum

''' <summary>The CMS status IDs (ASPCMSFunctions.gbStatusSetValue) the login sets.</summary>
Public Enum wfEnumStatus
    wfStatusCMSUsed = 1
    wfStatusAccountID = 2
End Enum

Public Enum wfEnumStatusGlobals
    wfStatusCMSUsed = wfEnumStatus.wfStatusCMSUsed
End Enum

Public Enum wfEnumStatusAccount
    wfStatusAccountID = wfEnumStatus.wfStatusAccountID
End Enum

''' <summary>Content type of a saved mail (MailTools.gbSaveMail: 0 text, 1 HTML).</summary>
Public Enum wfEnumMailTextTypes
    wfMailTextTypePlain = 0
    wfMailTextTypeHTML = 1
End Enum

''' <summary>The program user behind a visitor who is an employee with a user account.</summary>
Public Module LoginFunctions

    ''' <summary>The stored password of a program user (tsUsers.UserPwd).</summary>
    Public Function gsGetUserPWD(ByVal oClientInfo As ClientInfo, ByVal sAppName As String, ByVal sUserInitials As String) As String
        Return DataMethods.gsGetDBValuePQ(oClientInfo, "UserPwd", "tsUsers", "UserInitials=@User", New QueryParams("User", sUserInitials), "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
    End Function

    ''' <summary>The login name (tsUsers.UserName) of a program user.</summary>
    Public Function gsGetUserLoginName(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String) As String
        Return DataMethods.gsGetDBValuePQ(oClientInfo, "UserName", "tsUsers", "UserInitials=@User", New QueryParams("User", sUserInitials), "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
    End Function

    ''' <summary>Opens a session of the program user through the licence check; its ClientID, empty when refused.</summary>
    Public Function gsLoginUser(ByVal sUser As String, ByVal sPWD As String, ByVal sDatabase As String, ByVal sAppName As String, ByVal lDivisionNr As Integer, ByVal dtBookingDate As Date) As String
        Dim oClientInfo As ClientInfo = dorrador.Sys.Main.Tools.goLoginUser(sUser, sPWD, sDatabase, sAppName, lDivisionNr, dtBookingDate, 0)
        Return If(oClientInfo Is Nothing, "", oClientInfo.sClientID)
    End Function

    ''' <summary>Notes in the system log that a visitor's password was sent (lType 4: by mail).</summary>
    Public Function gbLogSendPwd(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String, ByVal sDatabase As String, ByVal lAddressID As Integer, ByVal lContactID As Integer, ByVal lType As Integer, ByVal sEMail As String, ByVal sRemoteHost As String) As Boolean
        oClientInfo.LogSysEvent("CMS Kennwort gesendet (" & lType & "): " & sEMail & ", Adresse " & lAddressID & ", Kontakt " & lContactID & ", Benutzer " & sUserInitials & ", " & sDatabase & ", " & sRemoteHost)
        Return True
    End Function
End Module
