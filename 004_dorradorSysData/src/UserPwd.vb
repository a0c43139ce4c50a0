''' <summary>
''' Verifies, stores and migrates user passwords held in the UserPwd column of tsUsers in the global
''' data source. Passwords are stored as the Base64 SHA-256 hash from msGetPWDHash. A stored value
''' ending in "O" is treated as an older encrypted form. When gsGetUserPwdHash meets such a value,
''' it decrypts and hashes it, writes the hash back, then converts every other encrypted row, so
''' gbCheckUserPwd compares a hash with a hash.
''' </summary>
Public Class UserPwd

    Private Const wfSaltPassword As String = "15M69" 'Nur zu Beginn

    Public Shared Function gbCheckUserPwd(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPwd As String) As Boolean
        Return gbCheckUserPwd(oClientInfo, sUserName, sPwd, "")
    End Function


    ''' <summary>
    ''' Passing sDBPwd skips the database lookup; otherwise the stored value is read by
    ''' UserInitials.
    ''' </summary>
    Public Shared Function gbCheckUserPwd(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPwd As String, ByVal sDBPwd As String) As Boolean
        Dim sPwdHash As String
        Dim sWhere As String
        Dim oPQ As QueryParams

        If sDBPwd = "" Then
            sWhere = "UserInitials=@UserName"
            oPQ = New QueryParams("UserName", sUserName)
            sDBPwd = DataMethods.gsGetDBValuePQ(oClientInfo, "UserPwd", "tsUsers", sWhere, oPQ, "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        End If


        ' A Base64 SHA-256 hash is 44 characters ending in "=", so a hashed value never ends in
        ' "O" and is never converted again.
        If Sys.Tools.StringFunctions.Right(sDBPwd, 1) = "O" Then
            sDBPwd = gsGetUserPwdHash(oClientInfo, sUserName, sDBPwd)
        End If

        sPwdHash = msGetPWDHash(oClientInfo, sUserName, sPwd)
        If sDBPwd = sPwdHash Then
            gbCheckUserPwd = True
        Else
            gbCheckUserPwd = False
        End If


    End Function


    ''' <summary>
    ''' Returns "" for an empty user name without touching the database. An encrypted value is
    ''' converted and saved; if decryption yields "", the stored string is returned unchanged.
    ''' </summary>
    Public Shared Function gsGetUserPwdHash(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sDBPwd As String) As String

        If sUserName = "" Then
            gsGetUserPwdHash = ""
            Exit Function
        End If

        Dim sWhere As String
        Dim oPQ As QueryParams

        If sDBPwd = "" Then
            sWhere = "UserInitials=@UserName"
            oPQ = New QueryParams("UserName", sUserName)
            sDBPwd = DataMethods.gsGetDBValuePQ(oClientInfo, "UserPwd", "tsUsers", sWhere, oPQ, "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        End If

        If Sys.Tools.StringFunctions.Right(sDBPwd, 1) = "O" Then
            sDBPwd = Sys.Tools.StringFunctions.gsDecryptString(sDBPwd)
            If sDBPwd <> "" Then
                sWhere = "UserInitials=@UserName"
                oPQ = New QueryParams("UserName", sUserName)
                sDBPwd = msGetPWDHash(oClientInfo, sUserName, sDBPwd)
                DataMethods2.glDBUpdatePQ(oClientInfo, "tsUsers", "UserPwd=" & Extensions.gs2Sql(sDBPwd), sWhere, oPQ, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
                ' Once one encrypted value has been found, the rest of tsUsers is converted in the
                ' same call.
                mConvertAllPwds(oClientInfo)
            End If

        End If

        gsGetUserPwdHash = sDBPwd


    End Function


    ''' <summary>
    ''' Stores the hash of sPwd for the user. If no row is updated, an error goes into
    ''' oClientInfo.oErrors and the result is False. With bWithLog set, the change date and a
    ''' history row are also recorded.
    ''' </summary>
    Public Shared Function gbSetUserPwd(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPwd As String, ByVal bWithLog As Boolean) As Boolean

        Dim lRows As Integer

        sPwd = msGetPWDHash(oClientInfo, sUserName, sPwd)

        lRows = DataMethods2.glDBUpdate(oClientInfo, "tsUsers", "UserPWD=" & Extensions.gs2Sql(sPwd), "UserInitials=" & Extensions.gs2Sql(sUserName), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        If lRows <= 0 Then
            oClientInfo.oErrors.bAdd(0, "Datenbank: Es wurde eine ungültige Zeilenzahl zurückgegeben.", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            Exit Function
        End If


        If bWithLog Then

            Dim sSQL As String
            Dim lngMaxID As Integer

            'Save time of LastPwdChange
            DataMethods2.glDBUpdate(oClientInfo, "tsUsers", "LastPwdChangeDate=" & DataTools.gsDateTime2Sql(Date.Now), "UserInitials=" & DataTools.gsStr2Sql(sUserName), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

            ' PosID for the history row comes from glGetNextRecordID; NewPwd receives the hash,
            ' not the plain password.
            lngMaxID = RecordID.glGetNextRecordID(oClientInfo, "tsUserPwdHistory", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

            sSQL = "INSERT INTO tsUserPwdHistory(PosID,UserID,ChangeDate,ChangeUser,NewPwd) " & _
                  "VALUES ( " & lngMaxID & ", " & DataTools.gsStr2Sql(sUserName) & ", " & DataTools.gsDateTime2Sql(Date.Now) & ", " & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ", " & DataTools.gsStr2Sql(sPwd) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

        End If

        gbSetUserPwd = True
    End Function

    ''' <summary>
    ''' Selects every user whose UserPwd ends in "O", ordered by UserInitials. Each value that
    ''' decrypts to non-empty text is replaced by its hash; values that fail to decrypt are left as
    ''' they are.
    ''' </summary>
    Private Shared Sub mConvertAllPwds(ByVal oClientInfo As ClientInfo)
        Dim sPwd As String
        Dim sUserName As String
        Dim frs As New FastRecordset

        frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "UserInitials,UserPwd", "tsUsers", "UserPwd like '%O'", "", "UserInitials", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

        While frs.EOF = False
            sPwd = Sys.Tools.StringFunctions.gsDecryptString(frs.Item(1).sValue)

            If sPwd <> "" Then
                sUserName = frs.Item(0).sValue

                Dim sWhere As String
                Dim oPQ As QueryParams

                sWhere = "UserInitials=@UserName"
                oPQ = New QueryParams("UserName", sUserName)
                sPwd = msGetPWDHash(oClientInfo, sUserName, sPwd)
                DataMethods2.glDBUpdatePQ(oClientInfo, "tsUsers", "UserPwd=" & Extensions.gs2Sql(sPwd), sWhere, oPQ, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            End If


            frs.MoveNext()
        End While

    End Sub

    Public Shared Function gsGetPWDHash(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPWD As String) As String
        gsGetPWDHash = msGetPWDHash(oClientInfo, sUserName, sPWD)
    End Function

    ''' <summary>
    ''' Hashes the constant salt, "A", the password, "B" and the user name together. The same
    ''' password therefore hashes differently for different users, and renaming a user no longer
    ''' matches the stored hash. The 32-byte digest comes back as 44 Base64 characters.
    ''' </summary>
    Private Shared Function msGetPWDHash(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sPWD As String) As String

        Dim secretKey As String = wfSaltPassword & "A" & sPWD & "B" & sUserName

        ' Initialize the crypto provider
        Dim provider As System.Security.Cryptography.HashAlgorithm =
            New System.Security.Cryptography.SHA256Managed()

        ' Compute a 256-bit hash value for the secret key
        Dim arrBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(secretKey)

        Dim arrHash() As Byte = provider.ComputeHash(arrBytes)

        ' Encode the hash value as a base64 string
        Dim hash As String = System.Convert.ToBase64String(arrHash)
        msGetPWDHash = hash

    End Function

End Class
