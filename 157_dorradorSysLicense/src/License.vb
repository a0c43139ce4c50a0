Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.DataConnection

''' <summary>
''' Validates license XML documents read from the database or registry, builds and updates the
''' tab-delimited client info string that carries a session's connection strings, status and edition
''' flags, and counts sessions in tsClients against the license limits. All members are Shared, and
''' the class keeps no state between calls beyond registry values and database rows.
''' </summary>
Public Class License
    ''' <summary>
    ''' One-based field positions in the client info string, read with gsParse and written with
    ''' gsSetParseParameter using wfClientInfoDelimiter. Positions 1, 2 and 3 hold the system, data
    ''' and global connection strings, 7 the user, 9 the status, 10 and 11 the data source type and
    ''' version, and 13 the comma-separated edition flags.
    ''' </summary>
    Private Const wfClientInfoConnSystem As Short = 1
    Private Const wfClientInfoConnData As Short = 2
    Private Const wfClientInfoConnGlobal As Short = 3

    Private Const wfClientInfoUser As Short = 7

    Private Const wfClientInfoStatus As Short = 9
    Private Const wfClientInfoDataSourceType As Short = 10
    Private Const wfClientInfoDataSourceVersion As Short = 11

    Private Const wfClientInfoEditionFlags As Short = 13

    ''' <summary>
    ''' Value written into the status field once gbSetClientInfoDatabase has resolved and stored the
    ''' data connection.
    ''' </summary>
    Private Const wfClientInfoStatusConnected As Short = 2

    ''' <summary>
    ''' Returns False when the registry license is invalid (sErrMsg comes from mbValidLicense) or
    ''' when SysUser is empty. On success sClientInfo holds only fields 10, 11, 1 and 3, and
    ''' sReturnSysUser holds the decrypted system user.
    ''' </summary>
    Public Shared Function gbCreateClientInfo(ByRef sClientInfo As String, ByVal sUser As String, ByVal sPwd As String, ByVal sAppName As String, ByRef sErrMsg As String, ByRef sReturnSysUser As String) As Boolean
        Dim lType As Integer
        Dim oLic As XmlDocument
        Dim sConn As String
        Dim sSysDBServer, sSysDBName As String

        Dim sDBServer As String
        Dim sDBName As String
        Dim sSysUser As String
        Dim sSysPwd As String

        sDBServer = ""
        sDBName = ""
        sSysUser = ""
        sSysPwd = ""
        ' An empty database name means only the registry "Licence" value is checked, never a
        ' license stored per database.
        oLic = moGetLicense(sAppName, "")
        ' Exit Function returns the Boolean default False and leaves sClientInfo untouched.
        If Not mbValidLicense(oLic, sErrMsg) Then Exit Function

        Dim sRegistry As String = "Options"
        ' Settings are read from "Options", or from "Options/<app>" when an app name is given. The
        ' same rule is repeated in most public methods.
        If sAppName <> "" Then sRegistry = sRegistry & "/" & sAppName

        ' The string is rebuilt from empty, so any fields the caller passed in are discarded.
        sClientInfo = ""

        ' Initialize datasource type
        lType = DBConnection.GetDBType
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoDataSourceType, lType, wfClientInfoDelimiter)

        ' Initialize Server/database
        gbGetRegistryValueString(sRegistry, "SysDBServer", sDBServer, True)
        gbGetRegistryValueString(sRegistry, "SysDBName", sDBName, True)
        gbGetRegistryValueString(sRegistry, "SysUser", sSysUser, True)
        gbGetRegistryValueString(sRegistry, "SysPwd", sSysPwd, True)
        ' The check runs on the stored, still-encrypted value, so only a missing or empty registry
        ' entry fails here.
        If sSysUser = "" Then
            LogSysEvent("Error reading SysDBUser in " & sRegistry)
            gbCreateClientInfo = False
            Exit Function
        End If

        ' Decrypt username/password
        sSysUser = gsDecryptString(sSysUser)
        sSysPwd = gsDecryptString(sSysPwd)
        sReturnSysUser = sSysUser

        sSysDBServer = sDBServer
        sSysDBName = sDBName

        ' The version probe gets a plain connection string. The "Provider=SQLOLEDB;" prefix is
        ' added afterwards, only to the copy stored in field 1.
        sConn = "Data Source=" & sSysDBServer & ";Initial Catalog=" & sSysDBName & ";User ID=" & sSysUser & ";Password=" & sSysPwd
        lType = DBConnection.GetDBVersion(sConn)
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoDataSourceVersion, lType, wfClientInfoDelimiter)

        sConn = "Provider=SQLOLEDB;" & sConn
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoConnSystem, sConn, wfClientInfoDelimiter)

        ' sDBServer and sDBName are reused for the global database, which is opened with the same
        ' decrypted system credentials as the system database.
        gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDBServer, True)
        gbGetRegistryValueString(sRegistry, "GlobalDBName", sDBName, True)

        ' Global database
        sConn = "Provider=SQLOLEDB;Data Source=" & sDBServer & ";Initial Catalog=" & sDBName & ";User ID=" & sSysUser & ";Password=" & sSysPwd
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoConnGlobal, sConn, wfClientInfoDelimiter)

        Return True
    End Function

    ''' <summary>
    ''' Reads the user (field 7) and edition flags (field 13) from the incoming sClientInfo, and
    ''' gbCreateClientInfo sets neither, so the caller must already have filled them. Returns False
    ''' on an invalid license, an unknown or locked database, or a failed user-count check, and
    ''' sErrMsg then explains why.
    ''' </summary>
    Public Shared Function gbSetClientInfoDatabase(ByRef sClientInfo As String, ByVal sDatabase As String, ByVal sAppName As String, ByRef sErrMsg As String) As Boolean
        Dim bCheckDBUserCount, bIsDBLicense As Boolean
        Dim oCmd As IDbCommand
        Dim cnn As IDbConnection
        Dim lType, lPackageid As Integer
        Dim oLic As XmlDocument
        Dim oDR As IDataReader
        Dim sConn As String
        Dim sDBServer, sDBName As String
        Dim sDBUser, sDBPwd As String
        Dim sDBServerSYS, sDBNameSYS As String
        Dim sEdition As String
        Dim sUserEdition As String

        ' Get database information for database "Sys", ClientID and edition
        sDBServer = ""
        sDBName = ""
        sDBUser = ""
        sDBPwd = ""
        sEdition = ""
        bIsDBLicense = False
        lPackageid = 0

        ' A license stored for this database in tsDatabases takes precedence over the registry
        ' license and sets bIsDBLicense, which later disables the cross-database user count.
        oLic = moGetLicense(sAppName, sDatabase, bIsDBLicense)
        If Not mbValidLicense(oLic, sErrMsg) Then Exit Function

        Dim sRegistry As String = "Options"
        If sAppName <> "" Then sRegistry = sRegistry & "/" & sAppName

        gbGetRegistryValueString(sRegistry, "SysUser", sDBUser, True)
        gbGetRegistryValueString(sRegistry, "SysPwd", sDBPwd, True)
        sDBUser = gsDecryptString(sDBUser)
        sDBPwd = gsDecryptString(sDBPwd)

        gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDBServer, True)
        gbGetRegistryValueString(sRegistry, "GlobalDBName", sDBName, True)

        ' Sys database
        sConn = "Data Source=" & sDBServer & ";Initial Catalog=" & sDBName & ";User ID=" & sDBUser & ";Password=" & sDBPwd
        ' The connection goes to the global database and stays open after the lookup, because the
        ' count checks below run their queries on it. Every later exit path closes it.
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
        ' Column ordinals used below are 0 ServerName, 1 DBName, 2 Edition, 3 IsLocked and 4
        ' PackageID. A database name that is not found leaves oDR without a row and takes the Else
        ' branch.
        oCmd = DBConnection.GetCommand("SELECT ServerName,DBName,Edition,IsLocked,PackageID FROM tsDatabases WHERE DatabaseName=" & msStr2Sql(sDatabase), cnn)
        cnn.Open()
        oDR = oCmd.ExecuteReader()
        If oDR.Read Then
            sDBName = oDR.GetString(1)
            sDBServer = oDR.GetString(0)
            If Not oDR.IsDBNull(2) Then sEdition = oDR.GetString(2)
            ' Any non-zero IsLocked value rejects the database before anything is written into
            ' sClientInfo.
            If oDR.GetInt16(3) <> 0 Then
                sErrMsg = "Die angegebene Datenbank ist gesperrt."
                oDR.Close()
                cnn.Close()
                gbSetClientInfoDatabase = False
                Exit Function
            End If

            lPackageid = oDR.GetInt32(4)
        Else
            sErrMsg = "Die angegebene Datenbank ist nicht vorhanden."
            oDR.Dispose()
            cnn.Close()
            gbSetClientInfoDatabase = False
            Exit Function
        End If
        oDR.Close()

        ' User database
        sConn = "Data Source=" & sDBServer & ";Initial Catalog=" & sDBName & ";User ID=" & sDBUser & ";Password=" & sDBPwd
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoDataSourceVersion, DBConnection.GetDBVersion(sConn), wfClientInfoDelimiter)

        sConn = "Provider=SQLOLEDB;" & sConn
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoConnData, sConn, wfClientInfoDelimiter)

        ' These fields are written before the count checks. Because sClientInfo is ByRef, the
        ' caller keeps the data connection and connected status even when a later check returns
        ' False.
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoStatus, wfClientInfoStatusConnected, wfClientInfoDelimiter)

        ' Check user/module count
        sUserEdition = gsParse(sClientInfo, wfClientInfoEditionFlags, wfClientInfoDelimiter)
        sUserEdition = gsShrinkUserEdition(sUserEdition, sEdition, sAppName, sDatabase)
        sClientInfo = gsSetParseParameter(sClientInfo, wfClientInfoEditionFlags, sUserEdition, wfClientInfoDelimiter)

        ' Check usercount in Sys-database if using master module 
        bCheckDBUserCount = True
        If bIsDBLicense Then
            ' Do not check against "Sys" database-globals if specified in DB-License
            bCheckDBUserCount = False
        Else
            Dim lCheck As Integer = 0
            gbGetRegistryValueLong(sRegistry, "CheckDBUserCount", lCheck, True)
            If lCheck <> 0 Then bCheckDBUserCount = False
        End If

        ' Check usercount for webcloud-accounts
        Dim lConnectionVersion As Integer
        ' Both bounds are exclusive, so PackageID 21 to 29 selects the extra package check. For
        ' example, 20 or 30 gives 0, and 25 gives 1.
        If lPackageid > 20 And lPackageid < 30 Then
            lConnectionVersion = 1
        Else
            lConnectionVersion = 0
        End If
        If lConnectionVersion <> 0 Then
            ' On failure the method returns the default False with sErrMsg set by
            ' mbCheckUserCountPublicCloud, and the general check below is not reached.
            If Not mbCheckUserCountPublicCloud(oLic, sClientInfo, cnn, sErrMsg, sUserEdition, bCheckDBUserCount) Then
                ' Allways check usercount in database to avoid 
                ' registered sessions of other users on other databases (bug of selfhosted outlook)
                cnn.Close()
                Exit Function
            End If
        End If

        ' Check usercount allways
        If Not mbCheckUserCount(oLic, sClientInfo, cnn, sErrMsg, sUserEdition, bCheckDBUserCount) Then
            cnn.Close()
        Else
            ' Any exception in this block, such as a component that cannot be created, is
            ' swallowed, and the method still returns True.
            Try
                Dim sExternalLicTypeName As String = ""
                Dim sExternalLicComponentName As String = ""
                gbGetRegistryValueString(sRegistry, "ExternalLicTypeName", sExternalLicTypeName, True)
                gbGetRegistryValueString(sRegistry, "ExternalLicComponentName", sExternalLicComponentName, True)
                ' The external check runs only when both registry values are non-empty. Its False
                ' result closes the connection and rejects the session.
                If sExternalLicTypeName <> "" And sExternalLicComponentName <> "" Then

                    ' Call external license manager
                    Dim oELM As IExternalLicenseCheck = CreateObject(sExternalLicComponentName, sExternalLicTypeName)

                    If Not oELM.mbExternalCheckUserCount(oLic, sClientInfo, cnn, sErrMsg, sUserEdition, bCheckDBUserCount, sAppName) Then
                        cnn.Close()
                        Return False
                    End If
                End If
            Catch ex As Exception
                ' No external license check possible / available
            End Try

            cnn.Close()
            gbSetClientInfoDatabase = True
        End If
    End Function

    ''' <summary>
    ''' Returns the stored ClientInfo for the client ID. It returns "" when no row exists, when
    ''' ClientInfo is NULL, or when the heartbeat's license re-check fails.
    ''' </summary>
    Public Shared Function gsGetClientInfo(ByVal sClientID As String, ByVal sAppName As String) As String
        Dim sSysUser, sSysPwd, sErrMsg As String
        Dim sConn As String
        Dim sDBServerSYS, sDBNameSYS As String
        Dim sClientInfo As String
        Dim cnn As IDbConnection
        Dim oCmd As IDbCommand
        Dim oDR As IDataReader
        Dim dLastAccess As Date

        ' get and open database "sys"
        sSysUser = ""
        sSysPwd = ""
        sDBServerSYS = ""
        sDBNameSYS = ""
        sErrMsg = ""
        gsGetClientInfo = ""

        Dim sRegistry As String = "Options"
        If sAppName <> "" Then sRegistry = sRegistry & "/" & sAppName

        gbGetRegistryValueString(sRegistry, "SysUser", sSysUser, True)
        gbGetRegistryValueString(sRegistry, "SysPwd", sSysPwd, True)
        sSysUser = gsDecryptString(sSysUser)
        sSysPwd = gsDecryptString(sSysPwd)

        gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDBServerSYS, True)
        gbGetRegistryValueString(sRegistry, "GlobalDBName", sDBNameSYS, True)
        sConn = "Data Source=" & sDBServerSYS & ";Initial Catalog=" & sDBNameSYS & ";User ID=" & sSysUser & ";Password=" & sSysPwd
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
        ' The ID is embedded as a quoted literal through msStr2Sql. An empty ID becomes the
        ' unquoted NULL keyword.
        oCmd = DBConnection.GetCommand("SELECT ClientInfo,LastAccess FROM tsClients WHERE ClientID=" & msStr2Sql(sClientID), cnn)
        cnn.Open()
        oDR = oCmd.ExecuteReader()
        oCmd.Dispose()

        If oDR.Read Then
            If Not oDR.IsDBNull(0) Then
                sClientInfo = oDR.GetValue(0)
                gsGetClientInfo = sClientInfo
            End If
            ' LastAccess is read with GetDateTime, so the row is expected to hold a non-NULL
            ' value.
            dLastAccess = oDR.GetDateTime(1)
            oDR.Close()

            Dim oTimeDiff As TimeSpan = Date.Now.Subtract(dLastAccess)

            ' Send heartbeat
            If oTimeDiff.TotalMinutes > 9 Then

                ' Record current time as heartbeat
                oCmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=" & msDateTime2Sql(System.DateTime.Now) & " WHERE ClientID=" & msStr2Sql(sClientID), cnn)
                oCmd.ExecuteScalar()
                oCmd.Dispose()

                ' Check for correct license
                Dim oLic As XmlDocument
                Dim bIsDBLicense As Boolean

                bIsDBLicense = False
                ' Re-validates the registry license only. A failure discards the ClientInfo
                ' already read and returns "".
                oLic = moGetLicense(sAppName, "", bIsDBLicense)
                If Not mbValidLicense(oLic, sErrMsg) Then
                    cnn.Close()
                    gsGetClientInfo = ""
                    Exit Function
                End If
            End If
        Else
            oDR.Close()
        End If
        cnn.Close()
    End Function

    Public Shared Function gsGetLicenseInfo(ByVal sAppName As String) As String
        Return gsGetLicenseInfo(sAppName, "")
    End Function

    ''' <summary>
    ''' Returns "demo;serial;customer name;customer address" from the license, or "" when the
    ''' license is invalid. gbIsRegistered and gbProcessVersionInfo split this on ";" and use fields
    ''' 1 to 3 by position, so the order must stay fixed.
    ''' </summary>
    Public Shared Function gsGetLicenseInfo(ByVal sAppName As String, ByVal sDatabaseName As String) As String
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim oLicenseNode As XmlNode
        Dim sErr As String
        Dim sExpire As String
        Dim sDemo As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Return ""

        oLicenseNode = oLic.documentElement
        ' From here, a missing node raises an error that On Error Resume Next skips, so the
        ' affected assignment does not take place.
        On Error Resume Next

        sExpire = oLicenseNode.selectSingleNode("Expire").text
        ' The demo marker is empty only when Demo is exactly "FALSE" and Expire is empty. For
        ' example, Demo "TRUE" with Expire "X" gives "DEMOX", and Demo "FALSE" with Expire "X"
        ' also gives "DEMOX".
        If oLicenseNode.selectSingleNode("Demo").text = "FALSE" And sExpire = "" Then
            sDemo = ""
        Else
            sDemo = "DEMO" & sExpire
        End If

        gsGetLicenseInfo = sDemo & ";" & oLicenseNode.selectSingleNode("SerialID").text & ";" & oLicenseNode.selectSingleNode("Customer/Name").text & ";" & oLicenseNode.selectSingleNode("Customer/Adress").text
    End Function

    Public Shared Function gsGetAppEdition(ByVal sAppName As String) As String
        Return gsGetAppEdition(sAppName, "")
    End Function

    ''' <summary>
    ''' Returns the edition string built by msGetAppEdition from the license's module list, or ""
    ''' when the license is invalid.
    ''' </summary>
    Public Shared Function gsGetAppEdition(ByVal sAppName As String, ByVal sDatabaseName As String) As String
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim sErr As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Return ""
        Return msGetAppEdition(oLic)
    End Function

    Public Shared Function gbValidLicense(ByVal sAppName As String, ByRef sErrMsg As String) As Boolean
        Return gbValidLicense(sAppName, sErrMsg, "")
    End Function

    ''' <summary>
    ''' On success sErrMsg is cleared. On failure it receives the message from mbValidLicense.
    ''' </summary>
    Public Shared Function gbValidLicense(ByVal sAppName As String, ByRef sErrMsg As String, ByVal sDatabaseName As String) As Boolean
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim sErr As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If mbValidLicense(oLic, sErr) Then
            sErrMsg = ""
            Return True
        Else
            sErrMsg = sErr
            Return False
        End If
    End Function

    Public Shared Function gsShrinkUserEdition(ByVal sUserEdition As String, ByVal sDBEdition As String, ByVal sAppName As String) As String
        Return gsShrinkUserEdition(sUserEdition, sDBEdition, sAppName, "")
    End Function

    ''' <summary>
    ''' Applies up to two filters in order: the database edition (skipped when empty), then the
    ''' edition derived from the license. A flag survives only if both allow it. An invalid license
    ''' returns "" and so removes every flag.
    ''' </summary>
    Public Shared Function gsShrinkUserEdition(ByVal sUserEdition As String, ByVal sDBEdition As String, ByVal sAppName As String, ByVal sDatabaseName As String) As String
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim sErr As String
        Dim sShrinkedUserEdition As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Return ""

        sShrinkedUserEdition = sUserEdition
        If sDBEdition <> "" Then sShrinkedUserEdition = msShrinkUserEdition(sShrinkedUserEdition, sDBEdition)
        sShrinkedUserEdition = msShrinkUserEdition(sShrinkedUserEdition, msGetAppEdition(oLic))

        Return sShrinkedUserEdition
    End Function

    ''' <summary>
    ''' Tries three connections in order with the registry system credentials: the master catalog on
    ''' the global server, then the global database, then the system database. It stops at the first
    ''' that does not open, with a message naming that step. Every failure returns Nothing, which
    ''' converts to False for this Boolean function.
    ''' </summary>
    Public Shared Function gbCheckDBConnection(ByVal sAppName As String, ByRef sErrMsg As String) As Boolean
        Dim cnn As IDbConnection
        Dim sConn As String
        Dim sSysUser, sSysPwd As String
        Dim sDBServerSYS, sDBNameSYS As String
        Dim sRegistry As String
        Dim sDBServer As String
        Dim sDBName As String

        sDBServer = ""
        sDBName = ""
        sDBServerSYS = ""
        sDBNameSYS = ""

        sRegistry = "Options"
        If sAppName <> "" Then
            sRegistry = sRegistry & "/" & sAppName
        End If

        ' Check database-user
        gbGetRegistryValueString(sRegistry, "SysUser", sSysUser, True)
        gbGetRegistryValueString(sRegistry, "SysPwd", sSysPwd, True)

        sSysUser = gsDecryptString(sSysUser)
        sSysPwd = gsDecryptString(sSysPwd)
        If sSysUser = "" Then
            sErrMsg = "Kein Datenbank-Systemuser angegeben."
            Return Nothing
        End If

        ' Connect to master database
        gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDBServerSYS, True)
        gbGetRegistryValueString(sRegistry, "GlobalDBName", sDBNameSYS, True)
        ' With On Error Resume Next, a failed Open does not throw, so success is judged only by
        ' the connection State afterwards.
        On Error Resume Next
        ' The catalog is fixed to master, which separates "server unreachable or login rejected"
        ' from "database missing" in the next step.
        sConn = "Data Source=" & sDBServerSYS & ";Initial Catalog=master;User ID=" & sSysUser & ";Password=" & sSysPwd
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
        cnn.Open()
        If cnn.State <> ConnectionState.Open Then
            sErrMsg = "Fehler beim Zugriff auf den angegebenen Datenbank-Server."
            Return Nothing
        End If
        cnn.Close()

        ' Connect to dorrador database
        sConn = "Data Source=" & sDBServerSYS & ";Initial Catalog=" & sDBNameSYS & ";User ID=" & sSysUser & ";Password=" & sSysPwd
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
        cnn.Open()
        If cnn.State <> ConnectionState.Open Then
            sErrMsg = "Fehler beim Zugriff auf die globale Datenbank."
            Return Nothing
        End If
        cnn.Close()

        ' Connect to system database
        gbGetRegistryValueString(sRegistry, "SysDBServer", sDBServer, True)
        gbGetRegistryValueString(sRegistry, "SysDBName", sDBName, True)
        sConn = "Data Source=" & sDBServer & ";Initial Catalog=" & sDBName & ";User ID=" & sSysUser & ";Password=" & sSysPwd
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
        cnn.Open()
        If cnn.State <> ConnectionState.Open Then
            sErrMsg = "Fehler beim Zugriff auf die System-Datenbank."
            Return Nothing
        End If
        cnn.Close()

        Return True
    End Function

    'ClientInfo handling---------------------------------------------------------------------

    Public Shared ReadOnly Property wfClientInfoDelimiter As String
        Get
            ' The tab character separates the numbered fields of every client info string handled
            ' here and in the tsClients rows.
            wfClientInfoDelimiter = vbTab
        End Get
    End Property


    Public Shared Function glGetModuleClients(ByVal sAppName As String, ByVal sModule As String) As Integer
        Return glGetModuleClients(sAppName, sModule, "")
    End Function

    ''' <summary>
    ''' Returns the highest Clients value of any license module whose name starts with sModule. It
    ''' returns 0 when the license is invalid (Exit Function leaves the Integer default) or when no
    ''' module matches.
    ''' </summary>
    Public Shared Function glGetModuleClients(ByVal sAppName As String, ByVal sModule As String, ByVal sDatabaseName As String) As Integer
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim sErr As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Exit Function
        Return mlMaxClients(oLic, sModule)
    End Function

    ''' <summary>
    ''' Returns the license's top-level Clients value, the total limit also enforced by
    ''' mbCheckUserCount, or 0 when the license is invalid.
    ''' </summary>
    Public Shared Function glGetCommonClients(ByVal sAppName As String, ByVal sDatabaseName As String) As Integer
        Dim oLic As XmlDocument
        Dim bIsDBLicense As Boolean
        Dim sErr As String

        sErr = ""
        bIsDBLicense = False
        oLic = moGetLicense(sAppName, sDatabaseName, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Exit Function
        Return glCInt(oLic.documentElement.selectSingleNode("Clients").text)
    End Function

    ''' <summary>
    ''' Registration holds when the RegKey registry value equals the SerialID wrapped in a RegKey
    ''' element and encrypted with the SysDBServer registry value. gbProcessRegister writes RegKey
    ''' the same way from the submitted Key. So a registration validates only if that Key equals the
    ''' license SerialID and SysDBServer has not changed since.
    ''' </summary>
    Public Shared Function gbIsRegistered(ByVal sAppName As String) As Boolean
        Dim asParams() As String
        Dim sSysServer As String
        Dim sRegKey As String
        Dim sCalcKey As String
        Dim sLicenseInfo As String

        sRegKey = ""
        sCalcKey = ""
        sSysServer = ""
        sLicenseInfo = gsGetLicenseInfo(sAppName, "")
        If sLicenseInfo = "" Then
            gbIsRegistered = False
            Exit Function
        End If
        asParams = Split(sLicenseInfo, ";")
        sCalcKey = asParams(1)
        ' The path is always "Options/" plus the app name, even when the name is empty, unlike the
        ' "Options" fallback used elsewhere.
        gbGetRegistryValueString("Options/" & sAppName, "SysDBServer", sSysServer, True)
        sCalcKey = gsXMLEncrypt("<RegKey>" & sCalcKey & "</RegKey>", sSysServer)
        gbGetRegistryValueString("Options/" & sAppName, "RegKey", sRegKey, True)

        If sCalcKey = sRegKey Then
            gbIsRegistered = True
        Else
            gbIsRegistered = False
        End If
    End Function

    ''' <summary>
    ''' Returns False only when the XML does not load, when Key or Name1 is empty, or when the EMail
    ''' value fails gbCheckEmailAdress. Otherwise it returns True whether or not either send attempt
    ''' succeeded, and it stores the encrypted RegKey in both cases.
    ''' </summary>
    Public Shared Function gbProcessRegister(ByVal sAppName As String, ByVal sXmlParams As String) As Boolean
        Dim oXml As New XmlDocument
        Dim oParams As XmlNode
        Dim oItem As XmlNode
        Dim oFs As New FastString
        Dim bOK As Boolean
        Dim sSysServer As String
        Dim sRegKey As String
        Dim sEmail, sSerialKey As String
        Dim sName As String
        Dim sSMTPServer As String

        sSMTPServer = ""
        sSysServer = ""
        If Not oXml.loadXML(sXmlParams) Then Return False
        oParams = oXml.documentElement
        ' The mail body lists each top-level child as "name: text" on its own line. The raw XML is
        ' attached as well.
        For Each oItem In oParams.childNodes
            oFs.bAppend(oItem.nodeName & ": " & oItem.text & vbCrLf)
        Next

        sEmail = gsGetXMLSubNodeText(oParams, "EMail", "")
        sSerialKey = gsGetXMLSubNodeText(oParams, "KeyName", "")
        sName = gsGetXMLSubNodeText(oParams, "Name1", "")
        sRegKey = gsGetXMLSubNodeText(oParams, "Key", "")
        If sRegKey = "" Or sName = "" Then Return False

        If Not gbCheckEmailAdress(sEmail) Then Return False

        Dim oMsg As New Net.Mail.MailMessage
        oMsg.From = New Net.Mail.MailAddress(sEmail)
        oMsg.To.Add(New Net.Mail.MailAddress("registration@vendor.example"))
        oMsg.Subject = "Registration: " & sRegKey & " " & sSerialKey & " / " & sName
        oMsg.Body = oFs.sString
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
        Dim memstr As New IO.MemoryStream(encoding.GetBytes(sXmlParams))
        Dim oAtt As New Net.Mail.Attachment(memstr, "LizenzInfo.txt")
        oMsg.Attachments.Add(oAtt)

        ' Sending using local SMTP-server
        Try
            gbGetRegistryValueString("Options/" & sAppName, "SMTPServer", sSMTPServer, True)
            If sSMTPServer = "" Then sSMTPServer = "localhost"
            ' The first attempt uses the SMTPServer registry value, or localhost when it is empty.
            ' Exceptions are swallowed so the fallback can run.
            Dim oSmtp As New Net.Mail.SmtpClient
            oSmtp.Host = sSMTPServer
            oSmtp.Send(oMsg)
            bOK = True
        Catch ex As Exception
        End Try
        If Not bOK Then
            ' Send using public/shared SMTP-server
            Try
                ' A SmtpClient without an explicit host takes its settings from the application
                ' configuration. It is tried only when the first send failed.
                Dim oSmtp As New Net.Mail.SmtpClient
                oSmtp.Send(oMsg)
                bOK = True
            Catch ex As Exception
            End Try
        End If
        gbGetRegistryValueString("Options/" & sAppName, "SysDBServer", sSysServer, True)
        ' The same encryption and key as in gbIsRegistered, so the stored value can later be
        ' compared by equality.
        sRegKey = gsXMLEncrypt("<RegKey>" & sRegKey & "</RegKey>", sSysServer)
        Try
            gbSetRegistryValueString("Options/" & sAppName, "RegKey", sRegKey, True)
        Catch ex As Exception
            LogSysEvent("Error writing into registry")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' True only when the value equals glGetVersionInfo for today's date, so a token stays valid
    ''' only during the month in which it was produced.
    ''' </summary>
    Public Shared Function gbCheckVersionInfo(ByVal lVersionInfo As Integer) As Boolean
        Dim lToken As Integer
        lToken = CInt(System.DateTime.Today.Month) * 3 + System.DateTime.Today.Year - 1950
        Return (lVersionInfo = lToken)
    End Function

    Public Shared Function glGetVersionInfo() As Integer
        ' Computes month times 3 plus the years since 1950, both taken from today's local date.
        Return CInt(System.DateTime.Today.Month) * 3 + System.DateTime.Today.Year - 1950
    End Function

    ''' <summary>
    ''' sXmlParams must be an unclosed fragment that opens the params root element, because the
    ''' license fields and the closing tag are appended here. Returns False when the result does not
    ''' parse or no Key is present, and True otherwise even if no mail was sent.
    ''' </summary>
    Public Shared Function gbProcessVersionInfo(ByVal sAppName As String, ByVal sXmlParams As String, ByVal sAppPath As String) As Boolean
        Dim oXml As New XmlDocument
        Dim oParams As XmlNode
        Dim oItem As XmlNode
        Dim oFs As New FastString
        Dim bOK As Boolean
        Dim sEmail, sSerialKey, sKeyAdress As String
        Dim sSMTPServer As String
        Dim asParams() As String
        Dim sVersion As String
        Dim oXmlVersion As New dorrador.Sys.Xml.XmlDocument
        Dim sXmlLocal As String

        sSMTPServer = ""
        sVersion = ""

        ' The version text comes from the Version/Desc and Version/Build nodes of a file in
        ' sAppPath. If the file does not load or Desc is empty, an empty Version element is sent.
        Dim bOk1 As Boolean = oXmlVersion.load(sAppPath & "\dorrador.xml")
        If bOk1 Then
            sVersion = gsGetXMLSubNodeText(oXmlVersion.documentElement, "Version/Desc", "")
            If sVersion <> "" Then
                sVersion = sVersion & " (" & gsGetXMLSubNodeText(oXmlVersion.documentElement, "Version/Build", "") & ")"
            End If
        End If

        ' Fields 1, 2 and 3 of the license info (serial, customer name, customer address) become
        ' the Key, KeyName and KeyAddress elements. Name and address are XML-encoded, and the
        ' serial is inserted as is.
        sXmlLocal = gsGetLicenseInfo(sAppName, "")
        asParams = Split(sXmlLocal, ";")
        sXmlParams = sXmlParams & "<Key>" & asParams(1) & "</Key>"
        sXmlParams = sXmlParams & "<KeyName>" & gsXMLEncode(asParams(2)) & "</KeyName>"
        sXmlParams = sXmlParams & "<KeyAddress>" & gsXMLEncode(asParams(3)) & "</KeyAddress>"
        sXmlParams = sXmlParams & "<Version>" & gsXMLEncode(sVersion) & "</Version>"
        sXmlParams = sXmlParams & "<AppName>" & gsXMLEncode(sAppName) & "</AppName>"
        sXmlParams = sXmlParams & "</params>"

        If Not oXml.loadXML(sXmlParams) Then Return False
        oParams = oXml.documentElement
        For Each oItem In oParams.childNodes
            oFs.bAppend(oItem.nodeName & ": " & oItem.text & vbCrLf)
        Next

        ' The subject combines the Key and KeyName values. The EMail parameter, when present,
        ' becomes the sender address; otherwise a fixed sender is used.
        sEmail = gsGetXMLSubNodeText(oParams, "KeyName", "")
        sSerialKey = gsGetXMLSubNodeText(oParams, "Key", "")
        sKeyAdress = gsGetXMLSubNodeText(oParams, "EMail", "")

        If sSerialKey = "" Then Return False

        If sKeyAdress = "" Then sKeyAdress = "versionsinfo@vendor.example"

        Dim oMsg As New Net.Mail.MailMessage
        oMsg.From = New Net.Mail.MailAddress(sKeyAdress)
        oMsg.To.Add(New Net.Mail.MailAddress("versionsinfo@vendor.example"))
        oMsg.Subject = "VersionsInfo: " & sSerialKey & " " & sEmail
        oMsg.Body = oFs.sString
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
        Dim memstr As New IO.MemoryStream(encoding.GetBytes(sXmlParams))
        Dim oAtt As New Net.Mail.Attachment(memstr, "VersionsInfo.txt")
        oMsg.Attachments.Add(oAtt)

        ' Sending using local SMTP-server
        Try
            gbGetRegistryValueString("Options/" & sAppName, "SMTPServer", sSMTPServer, True)
            If sSMTPServer = "" Then sSMTPServer = "localhost"
            Dim oSmtp As New Net.Mail.SmtpClient
            oSmtp.Host = sSMTPServer
            oSmtp.Send(oMsg)
            bOK = True
        Catch ex As Exception
        End Try
        If Not bOK Then
            ' Send using public/shared SMTP-server
            Try
                Dim oSmtp As New Net.Mail.SmtpClient
                oSmtp.Send(oMsg)
                bOK = True
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function


    ' private functions----------------------------------------------------------

    Private Shared Function moGetLicense(ByVal sAppName As String, ByVal sDatabaseName As String, Optional ByRef bHasDBLicense As Boolean = False) As XmlDocument

        Dim oLicDoc As XmlDocument
        Dim sLic As String
        Dim sRegistry As String

        sLic = ""
        sRegistry = "Options"
        If sAppName <> "" Then sRegistry = sRegistry & "/" & sAppName
        If sDatabaseName <> "" Then

            ' First, check for databasespecific license
            Dim sConn As String
            Dim sSysUser, sSysPwd As String
            Dim sDBServerSYS, sDBNameSYS As String
            Dim cnn As IDbConnection
            Dim oCmd As IDbCommand
            Dim oDR As IDataReader

            sSysUser = ""
            sSysPwd = ""
            sDBServerSYS = ""
            sDBNameSYS = ""

            gbGetRegistryValueString(sRegistry, "SysUser", sSysUser, True)
            gbGetRegistryValueString(sRegistry, "SysPwd", sSysPwd, True)
            sSysUser = gsDecryptString(sSysUser)
            sSysPwd = gsDecryptString(sSysPwd)

            gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDBServerSYS, True)
            gbGetRegistryValueString(sRegistry, "GlobalDBName", sDBNameSYS, True)

            sConn = "Data Source=" & sDBServerSYS & ";Initial Catalog=" & sDBNameSYS & ";User ID=" & sSysUser & ";Password=" & sSysPwd
            cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())
            ' Reads from the global database with the registry system credentials. A missing row
            ' and a NULL License value both leave sLic empty and fall through to the registry.
            oCmd = DBConnection.GetCommand("SELECT License FROM tsDatabases WHERE DatabaseName=" & msStr2Sql(sDatabaseName), cnn)

            cnn.Open()
            oDR = oCmd.ExecuteReader
            If oDR.Read Then
                If Not oDR.IsDBNull(0) Then sLic = oDR.GetString(0)
            End If
            oDR.Close()
            oCmd.Dispose()
            cnn.Close()

            If sLic <> "" Then
                bHasDBLicense = True
            End If
        End If
        If sLic = "" Then
            gbGetRegistryValueString(sRegistry, "Licence", sLic, True)
        End If

        moGetLicense = Nothing
        If sLic <> "" Then
            oLicDoc = New XmlDocument
            If oLicDoc.loadXML(sLic) Then
                moGetLicense = oLicDoc
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False, with a German message in sErrMsg, for a null document, a missing root
    ''' element, a key mismatch, a past Expire date, or a module list without the required SYS1 and
    ''' SYS4 entries. A license with no Module node is judged by its key and expiry alone.
    ''' </summary>
    Private Shared Function mbValidLicense(ByVal oLicense As XmlDocument, ByRef sErrMsg As String) As Boolean
        Dim oNode As XmlNode
        Dim oNodes As XmlNode
        Dim oLicenseNode As XmlNode
        Dim sModul As String
        Dim lClients As Integer
        Dim lSum As Integer
        Dim sKey As String
        Dim bValidLizenzschluessel As Boolean
        Dim bFound As Boolean
        Dim bNoSYS4 As Boolean
        Dim i As Integer
        Dim sExpire As String

        sErrMsg = ""
        If oLicense Is Nothing Then
            sErrMsg = "Keine gültige Lizenznummer angegeben!"
            Exit Function
        End If

        oLicenseNode = oLicense.documentElement
        If oLicenseNode Is Nothing Then
            sErrMsg = "Die angegebene Lizenznummer hat ein ungültiges Format!"
            Exit Function
        End If

        ' From here, a missing node raises an error that is skipped, so that node simply adds
        ' nothing to the seed.
        On Error Resume Next
        sExpire = oLicenseNode.selectSingleNode("Expire").text

        Dim sPrime As String
        sPrime = "<LICENSE_KEY_SALT>"
        Dim sSeed As String
        sSeed = ""
        ' The seed concatenates SerialID, Expire, Clients, Demo, the customer number, name and
        ' address, then each module's fields. Changing which values enter the seed, or their
        ' order, changes the computed key, and existing Key values would no longer match.
        sSeed = sSeed & oLicenseNode.selectSingleNode("SerialID").text
        sSeed = sSeed & sExpire
        sSeed = sSeed & oLicenseNode.selectSingleNode("Clients").text
        sSeed = sSeed & oLicenseNode.selectSingleNode("Demo").text
        sSeed = sSeed & oLicenseNode.selectSingleNode("Customer/Number").text
        sSeed = sSeed & oLicenseNode.selectSingleNode("Customer/Name").text
        sSeed = sSeed & oLicenseNode.selectSingleNode("Customer/Adress").text
        oNodes = oLicenseNode.selectSingleNode("Module")

        For Each oNode In oNodes.selectNodes("Modul")
            ' For each Modul element, its first attribute, Titel, Data and Clients are appended in
            ' document order, so reordering modules in the XML also changes the key.
            sSeed = sSeed & oNode.attributes()(0).text
            sSeed = sSeed & oNode.selectSingleNode("Titel").text
            sSeed = sSeed & oNode.selectSingleNode("Data").text
            sSeed = sSeed & ""
            sSeed = sSeed & oNode.selectSingleNode("Clients").text
        Next

        lSum = 0
        ' The seed collapses to the sum of its character codes, rendered as decimal text. For
        ' example, "AB" gives 65 + 66 = 131, which becomes "131".
        For i = 1 To Len(sSeed)
            lSum = lSum + Asc(Mid$(sSeed, i, 1))
        Next i
        sSeed = CStr(lSum)

        sKey = ""
        ' For each digit at position i of the sum, 7 characters of sPrime starting at position 7*i
        ' are inserted, followed by the digit. For "131", the result is the slice at 7, "1", the
        ' slice at 14, "3", the slice at 21, "1". Mid$ returns fewer or no characters past the end
        ' of sPrime.
        For i = 1 To Len(sSeed)
            sKey = sKey & _
                Mid$(sPrime, ((i * 7)), 7) & _
                Mid$(sSeed, i, 1)
        Next i

        bValidLizenzschluessel = False
        If sKey = oLicenseNode.selectSingleNode("Key").text Then
            ' An Expire value that is missing or not a date means no expiry. A date is valid up to
            ' and including that moment.
            If IsDate(sExpire) Then
                If Date.Now <= CDate(sExpire) Then
                    bValidLizenzschluessel = True
                Else
                    sErrMsg = "Die Lizenz ist abgelaufen !"
                End If
            Else
                bValidLizenzschluessel = True
            End If
        Else
            sErrMsg = "Der eingetragene Lizenzschlüssel ist nicht korrekt!"
        End If

        ' This module test runs whatever the key result was, so its message can replace a key or
        ' expiry message.
        bFound = False
        bNoSYS4 = False
        oNodes = oLicenseNode.selectSingleNode("Module")
        If oNodes Is Nothing Then
            mbValidLicense = bValidLizenzschluessel
            Exit Function
        End If

        For Each oNode In oNodes.selectNodes("Modul")
            sModul = oNode.attributes()(0).text
            ' Both conditions must hold: some SYS1 entry whose Clients equals 4 (the length of
            ' "SYS1"), and some SYS4 entry whose Clients exceeds 5. With several entries of the
            ' same name, any one that matches is enough.
            If sModul = "SYS1" Then
                lClients = glCInt(oNode.selectSingleNode("Clients").text)
                If lClients = Len(sModul) Then
                    bFound = True
                End If
            End If
            If sModul = "SYS4" Then
                lClients = glCInt(oNode.selectSingleNode("Clients").text)
                If lClients > Len(sModul) + 1 Then
                    bNoSYS4 = True
                End If
            End If
        Next

        bFound = bFound And bNoSYS4
        If Not bFound Then
            bValidLizenzschluessel = False

            sErrMsg = "Der eingetragene Lizenzschlüssel ist für diese Version nicht geeignet."
        End If

        mbValidLicense = bValidLizenzschluessel
    End Function

    ''' <summary>
    ''' Formats a date as a quoted 'yyyyMMdd HH:mm:ss' literal with leading zeros and the 24-hour
    ''' clock. Nothing, or a value gbDate rejects, becomes the unquoted NULL keyword.
    ''' </summary>
    Private Shared Function msDateTime2Sql(ByVal vntDateTime As Object) As String

        Dim dtmDate As Date

        If vntDateTime Is Nothing Then
            msDateTime2Sql = "NULL"
            Exit Function
        End If

        If Not gbDate(vntDateTime) Then
            msDateTime2Sql = "NULL"
            Exit Function
        End If

        dtmDate = CDate(vntDateTime)
        msDateTime2Sql = "'" & dtmDate.Year.ToString("0000") & dtmDate.Month.ToString("00") & dtmDate.Day.ToString("00") & " " & dtmDate.Hour.ToString("00") & ":" & dtmDate.Minute.ToString("00") & ":" & dtmDate.Second.ToString("00") & "'"

    End Function

    ''' <summary>
    ''' Merges module names into an edition string. A name longer than 3 characters, or a
    ''' 3-character name starting with "SV", is split into a 3-character prefix and a numeric rest.
    ''' Rests with the same prefix are summed, and prefixes keep their first-seen order. For
    ''' example, FIB2 and FIB4 give "FIB6". Names of 1 to 3 characters not starting with "SV" are
    ''' ignored.
    ''' </summary>
    Private Shared Function msGetAppEdition(ByVal oLic As XmlDocument) As String
        Dim oNode, oNodes As XmlNode
        Dim sModule, sSubEdition As String
        Dim sEdition As String
        Dim alSub(30) As Integer
        Dim lPos As Integer
        Dim asSub(30) As String

        sEdition = ""
        If oLic Is Nothing Then Return ""
        oNodes = oLic.documentElement
        If oNodes Is Nothing Then Return ""

        oNodes = oNodes.selectSingleNode("Module")
        If oNodes Is Nothing Then Return ""

        For Each oNode In oNodes.selectNodes("Modul")
            sModule = oNode.attributes()(0).text

            If Len(sModule) > 3 Or (Len(sModule) = 3 And Left$(sModule, 2) = "SV") Then
                sSubEdition = Left$(sModule, 3)
                sModule = Mid$(sModule, 4)
                lPos = 0
                ' Slots 0 to 30 hold the distinct prefixes. A 32nd new prefix finds no free slot
                ' and is dropped.
                Do
                    If asSub(lPos) = "" Then
                        asSub(lPos) = sSubEdition
                        alSub(lPos) = glCInt(sModule)
                        Exit Do

                    ElseIf asSub(lPos) = sSubEdition Then
                        alSub(lPos) = alSub(lPos) + glCInt(sModule)
                        Exit Do
                    End If

                    lPos = lPos + 1
                Loop Until lPos > 30
            End If
        Next

        lPos = 0
        Do
            If asSub(lPos) = "" Then Exit Do
            If sEdition <> "" Then sEdition = sEdition & ","
            sEdition = sEdition & asSub(lPos) & alSub(lPos)
            lPos = lPos + 1
        Loop Until lPos > 30

        Return sEdition
    End Function

    ''' <summary>
    ''' Rejects the session when the total session count exceeds the license Clients value (0 means
    ''' no total limit). Otherwise it removes the user's modules that are at their per-module limit
    ''' from field 13 of sClientInfo. It fails only when no module is left, and then sErrMsg lists
    ''' the modules to buy.
    ''' </summary>
    Private Shared Function mbCheckUserCount(ByVal oLic As XmlDocument, ByRef sClientInfo As String, ByVal cnn As IDbConnection, ByRef sErrMsg As String, ByVal sUserEdition As String, ByVal bCheckGlobal As Boolean) As Boolean
        Dim oCmd As IDbCommand
        Dim collConn As Collection
        Dim lMaxClients As Integer
        Dim lCurrentClients As Integer
        Dim sClientInfoConn As String
        Dim sModules As String
        Dim oDR As IDataReader
        Dim sLicType As String
        Dim lPos As Integer
        Dim sClientInfoConnSysServer As String
        Dim sClientInfoConnSysName As String
        Dim sNewUserModules As String

        sNewUserModules = ""
        sModules = ""
        ' Check connect-user initially connected dbase
        sLicType = gsParse(sClientInfo, wfClientInfoUser, wfClientInfoDelimiter)
        ' Sessions whose user field is "shop" in any casing skip all counting.
        If LCase(sLicType) = "shop" Then
            mbCheckUserCount = True
            Exit Function
        End If

        sClientInfoConn = gsParse(sClientInfo, wfClientInfoConnData, wfClientInfoDelimiter)
        ' The second and third fields of the data connection, as gsParse splits them by default,
        ' hold the server and catalog entries. Only their values, after the first "=", are
        ' compared below.
        sClientInfoConnSysServer = gsParse(sClientInfoConn, 2)
        sClientInfoConnSysName = gsParse(sClientInfoConn, 3)
        If LCase(Right$(sClientInfoConnSysName, 6)) = "wfdata" Then
            ' Exclude wfdata-database from maxclient-check
            mbCheckUserCount = True
            Exit Function
        End If
        ' This separate test is needed because a name ending in "wfdata2" does not end in
        ' "wfdata".
        If LCase(Right$(sClientInfoConnSysName, 7)) = "wfdata2" Then
            ' Exclude wfdata2-database from maxclient-check
            mbCheckUserCount = True
            Exit Function
        End If

        ' Remove "SysServer=" and "SysName=" of connect-user
        Try
            sClientInfoConnSysServer = sClientInfoConnSysServer.Split("=")(1)
        Catch ex As Exception
        End Try
        Try
            sClientInfoConnSysName = sClientInfoConnSysName.Split("=")(1)
        Catch ex As Exception
        End Try

        ' Check for total users
        If bCheckGlobal Then
            lCurrentClients = 0
        Else
            lCurrentClients = 1
        End If

        collConn = New Collection

        Dim sSQL As String
        Dim sClientInfoConn2 As String
        Dim sClientInfoConnSysServer2 As String
        Dim sClientInfoConnSysName2 As String

        ' Every non-Shop session row in the global database is read. The database filter below is
        ' applied in code after extracting each row's server and catalog values.
        sSQL = "SELECT ClientInfo FROM tsClients WHERE UserInitials<>'Shop'"
        oCmd = DBConnection.GetCommand(sSQL, cnn)
        oDR = oCmd.ExecuteReader()
        oCmd.Dispose()
        Do While oDR.Read

            sClientInfoConn2 = gsParse(oDR.GetString(0), wfClientInfoConnData, wfClientInfoDelimiter)
            sClientInfoConnSysServer2 = ""
            sClientInfoConnSysName2 = ""
            Try
                sClientInfoConnSysServer2 = gsParse(sClientInfoConn2, 2).Split("=")(1)
            Catch ex As Exception
            End Try
            Try
                sClientInfoConnSysName2 = gsParse(sClientInfoConn2, 3).Split("=")(1)
            Catch ex As Exception
            End Try

            ' Sessions on wfdata or wfdata2 databases do not raise the total. Their edition flags
            ' are still collected and take part in the per-module counts.
            If bCheckGlobal Or (sClientInfoConnSysName2 = sClientInfoConnSysName And sClientInfoConnSysServer2 = sClientInfoConnSysServer) Then
                If LCase(Right$(sClientInfoConnSysName2, 6)) <> "wfdata" And LCase(Right$(sClientInfoConnSysName2, 7)) <> "wfdata2" Then
                    lCurrentClients = lCurrentClients + 1
                End If
                collConn.Add(gsParse(oDR.GetString(0), wfClientInfoEditionFlags, wfClientInfoDelimiter))
            End If
        Loop
        oDR.Close()

        lMaxClients = glCInt(oLic.documentElement.selectSingleNode("Clients").text)
        If lMaxClients > 0 And lCurrentClients > lMaxClients Then
            sErrMsg = "Die maximale Anzahl von Benutzeranmeldungen ist erreicht." & vbCrLf & "Bitte wenden Sie sich an Ihren Softwarelieferanten, um zusätzliche Lizenzen zu erwerben!"
            Exit Function
        End If

        ' Check for modules
        If sUserEdition = "" Then
            mbCheckUserCount = True
            Exit Function
        Else
            Dim asUserEdition() As String
            Dim sModulName As String

            asUserEdition = Split(sUserEdition, ",")
            For lPos = 0 To UBound(asUserEdition)
                ' Only the first 3 characters, upper-cased, select the module. The module limit
                ' uses ">=" because existing sessions are counted without the caller, so reaching
                ' the limit already blocks a new login.
                sModulName = UCase(Left$(asUserEdition(lPos), 3))
                lMaxClients = mlMaxClients(oLic, sModulName)
                lCurrentClients = mlConnClients(collConn, sModulName)
                If lMaxClients > 0 And lCurrentClients >= lMaxClients Then
                    ' ECO and CMS at their limits are reported under the name B2B.
                    If sModulName = "ECO" Or sModulName = "CMS" Then sModulName = "B2B"
                    If sModulName = "B2B" And InStr(-1, sModules, "B2B", True) <> 0 Then sModulName = ""
                    If sModulName <> "" Then
                        If sModules <> "" Then
                            sModules = sModules & ","
                        End If
                        sModules = sModules & sModulName
                    End If
                Else
                    ' Modules below their limit, or with no limit (0), are kept with their
                    ' original text, level included.
                    If sNewUserModules <> "" Then sNewUserModules = sNewUserModules & ","
                    sNewUserModules = sNewUserModules & asUserEdition(lPos)
                End If
            Next

            If sNewUserModules = "" Then
                sErrMsg = "Die maximal zulässige Anzahl von Anmeldungen an dieser Datenbank ist erreicht." & vbCrLf & "Bitte wenden Sie sich an Ihren Softwarelieferanten, um zusätzliche Lizenzen (" & sModules & ") zu erwerben!"
                mbCheckUserCount = False
            Else
                If sModules = "" Then
                    sErrMsg = ""
                Else
                    sErrMsg = "Die maximal zulässige Anzahl von Anmeldungen an den Modulen " & sModules & " ist erreicht." & vbCrLf & "Die Module werden daher für diese Sitzung deaktiviert."
                End If
                ' Position 13 is wfClientInfoEditionFlags, written with the reduced module list.
                ' Modules at their limit are therefore switched off for this session only, and the
                ' returned message tells the user.
                sClientInfo = gsSetParseParameter(sClientInfo, 13, sNewUserModules, wfClientInfoDelimiter)
                mbCheckUserCount = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the largest Clients value among Modul entries whose upper-cased first 3 characters
    ''' equal sModule, or 0 when none match. For example, FIB2 with 3 clients and FIB4 with 5
    ''' clients give 5 for "FIB". sModule must already be upper case to match.
    ''' </summary>
    Private Shared Function mlMaxClients(ByVal oLic As XmlDocument, ByVal sModule As String) As Integer
        Dim lCount As Integer
        Dim lMaxClients As Integer
        Dim oNode, oNodes As XmlNode
        Dim sModul As String
        Dim oLicense As XmlNode

        oLicense = oLic.documentElement
        If oLicense Is Nothing Then
            Exit Function
        End If

        oNodes = oLicense.selectSingleNode("Module")
        If oNodes Is Nothing Then
            Return lMaxClients
        End If

        For Each oNode In oNodes.selectNodes("Modul")
            sModul = oNode.attributes()(0).text
            If UCase$(Left$(sModul, 3)) = sModule Then
                lCount = glCInt(oNode.selectSingleNode("Clients").text)
                If lCount > lMaxClients Then
                    lMaxClients = lCount
                End If
            End If
        Next

        mlMaxClients = lMaxClients
    End Function

    ''' <summary>
    ''' Counts collected edition strings that contain the module text anywhere, so one session
    ''' counts once per module no matter how many flags it holds.
    ''' </summary>
    Private Shared Function mlConnClients(ByVal colClients As Collection, ByVal sModule As String) As Integer
        Dim vntModule As Object

        For Each vntModule In colClients
            If InStr(1, vntModule, sModule, False) > 0 Then
                mlConnClients = mlConnClients + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' For each user flag (a 3-character prefix plus a numeric level), the first master flag with
    ''' the same prefix supplies a mask, and the level becomes the bitwise And of the two. For
    ''' example, user "FIB7,ABC3" with master "FIB5" gives FIB 7 And 5 = 5, and ABC has no master
    ''' entry, so the result is "FIB5".
    ''' </summary>
    Private Shared Function msShrinkUserEdition(ByVal sUserEdition As String, ByVal sMasterEdition As String) As String
        Dim lMasterLevel As Integer
        Dim lUserLevel As Integer
        Dim sIndex As String
        Dim sMasterIndex As String
        Dim lPosMaster As Integer
        Dim lPos As Integer
        Dim sResult As String
        Dim bIsMasterModule As Boolean
        Dim asMasterEdition() As String
        Dim asUserEdition() As String

        sResult = ""
        asMasterEdition = Split(sMasterEdition, ",")
        asUserEdition = Split(sUserEdition, ",")

        For lPos = 0 To UBound(asUserEdition)
            sIndex = UCase(Left$(asUserEdition(lPos), 3))
            lUserLevel = glCInt(Mid$(asUserEdition(lPos), 4))
            bIsMasterModule = False
            For lPosMaster = 0 To UBound(asMasterEdition)
                sMasterIndex = UCase(Left$(asMasterEdition(lPosMaster), 3))
                lMasterLevel = glCInt(Mid$(asMasterEdition(lPosMaster), 4))
                If sIndex = sMasterIndex Then
                    bIsMasterModule = True
                    Exit For
                End If
            Next

            If bIsMasterModule Then
                lUserLevel = (lUserLevel And lMasterLevel)
                ' A zero result drops the flag, except that a prefix starting with "SV" is kept as
                ' the bare prefix without a level.
                If lUserLevel = 0 Then
                    If Left$(sIndex, 2) = "SV" Then
                        ' Supervisor priviledges are not given by master
                        asUserEdition(lPos) = sIndex
                    Else
                        asUserEdition(lPos) = ""
                    End If
                Else
                    asUserEdition(lPos) = sIndex & lUserLevel
                End If
            Else
                asUserEdition(lPos) = ""
            End If

        Next

        ' Rebuild sEdition
        For lPos = 0 To UBound(asUserEdition)
            If asUserEdition(lPos) <> "" Then
                If sResult <> "" Then sResult = sResult & ","
                sResult = sResult & asUserEdition(lPos)
            End If
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Returns the unquoted NULL keyword for an empty string. Otherwise it wraps the value in
    ''' single quotes after doubling each quote inside, so "it's" becomes 'it''s'.
    ''' </summary>
    Private Shared Function msStr2Sql(ByVal sValue As String) As String
        If sValue = "" Then Return "NULL"
        Return "'" & Replace(sValue, "'", "''", True) & "'"
    End Function


    ''' <summary>
    ''' The pool size is read from "Options" itself, not from an app-specific key. A missing or zero
    ''' value gives 500.
    ''' </summary>
    Private Shared Function mlMaxPoolSize() As Integer
        Dim lVal As Integer = 0
        gbGetRegistryValueLong("Options", "MaxPoolSize", lVal, True)
        If lVal = 0 Then
            Return 500
        Else
            Return lVal
        End If
    End Function

    ''' <summary>
    ''' Counts the non-Shop sessions that use the named database, or all databases when
    ''' bCheckDBUserCount stays True. A non-empty sModule counts only sessions whose edition flags
    ''' match it. An invalid license or an unknown database returns 0. Unlike mbCheckUserCount,
    ''' sessions on wfdata databases are counted here.
    ''' </summary>
    Public Shared Function glGetConnCount(ByVal sAppName As String, ByVal sDatabase As String, ByVal sModule As String) As Integer
        Dim oLic As XmlDocument
        Dim oCmd As IDbCommand
        Dim cnn As IDbConnection
        Dim oDR As IDataReader
        Dim sConn As String
        Dim sDorraDorDBServer As String
        Dim sDorraDorDBName As String
        Dim sSysServer, sSysUser2, sSysPwd2 As String
        Dim sDBName As String
        Dim bIsDBLicense As Boolean
        Dim bCheckDBUserCount As Boolean
        Dim lConnCount As Integer
        Dim sSQL As String
        Dim bCompareOK As Boolean
        Dim sClientInfoConn As String
        Dim sClientInfoConnSysServer As String
        Dim sClientInfoConnSysName As String
        Dim sErr As String

        sErr = ""
        oLic = moGetLicense(sAppName, sDatabase, bIsDBLicense)
        If Not mbValidLicense(oLic, sErr) Then Return 0

        Dim sRegistry As String = "Options"
        If sAppName <> "" Then sRegistry = sRegistry & "/" & sAppName

        ' Check usercount in Sys-database if using master module 
        bCheckDBUserCount = True
        If bIsDBLicense Then
            ' Do not check against "Sys" database-globals if specified in DB-License
            bCheckDBUserCount = False
        Else
            Dim lCheck As Integer = 0
            gbGetRegistryValueLong(sRegistry, "CheckDBUserCount", lCheck, True)
            If lCheck <> 0 Then bCheckDBUserCount = False
        End If

        ' get and open database "sys"

        sSysUser2 = ""
        sSysPwd2 = ""
        sDorraDorDBServer = ""
        sDorraDorDBName = ""

        gbGetRegistryValueString(sRegistry, "SysUser", sSysUser2, True)
        gbGetRegistryValueString(sRegistry, "SysPwd", sSysPwd2, True)
        sSysUser2 = gsDecryptString(sSysUser2)
        sSysPwd2 = gsDecryptString(sSysPwd2)

        gbGetRegistryValueString(sRegistry, "GlobalDBServer", sDorraDorDBServer, True)
        gbGetRegistryValueString(sRegistry, "GlobalDBName", sDorraDorDBName, True)

        sConn = "Data Source=" & sDorraDorDBServer & ";Initial Catalog=" & sDorraDorDBName & ";User ID=" & sSysUser2 & ";Password=" & sSysPwd2
        cnn = DBConnection.GetConnection(sConn, mlMaxPoolSize())

        cnn.Open()
        ' Only ServerName and DBName are used. They are what each session's data connection is
        ' compared with below.
        oCmd = DBConnection.GetCommand("SELECT ServerName,DBName,Edition,IsLocked FROM tsDatabases WHERE DatabaseName=" & msStr2Sql(sDatabase), cnn)
        oDR = oCmd.ExecuteReader()
        If oDR.Read Then
            sDBName = oDR.GetString(1)
            sSysServer = oDR.GetString(0)
        Else
            oDR.Dispose()
            cnn.Dispose()
            glGetConnCount = 0
            Exit Function
        End If
        oDR.Close()

        lConnCount = 0

        sSQL = "SELECT ClientInfo FROM tsClients WHERE UserInitials<>'Shop'"
        oCmd = DBConnection.GetCommand(sSQL, cnn)
        oDR = oCmd.ExecuteReader()
        oCmd.Dispose()
        Do While oDR.Read

            sClientInfoConn = gsParse(oDR.GetString(0), wfClientInfoConnData, wfClientInfoDelimiter)
            sClientInfoConnSysServer = ""
            sClientInfoConnSysName = ""
            Try
                sClientInfoConnSysServer = gsParse(sClientInfoConn, 2).Split("=")(1)
            Catch ex As Exception
            End Try
            Try
                sClientInfoConnSysName = gsParse(sClientInfoConn, 3).Split("=")(1)
            Catch ex As Exception
            End Try

            If bCheckDBUserCount Or (sClientInfoConnSysName = sDBName And sClientInfoConnSysServer = sSysServer) Then
                If sModule = "" Then
                    lConnCount = lConnCount + 1
                Else
                    ' Check for modules
                    Dim sEditionFlags As String = gsParse(oDR.GetString(0), wfClientInfoEditionFlags, wfClientInfoDelimiter)
                    bCompareOK = (InStr(-1, ";" & sEditionFlags, sModule, True) > 0)
                    If bCompareOK Then
                        lConnCount = lConnCount + 1
                    End If
                End If
            End If
        Loop
        oDR.Dispose()
        cnn.Dispose()
        Return lConnCount
    End Function


    ''' <summary>
    ''' For a user with a subscription package, counts the other users' sessions on the same data
    ''' server and database whose package equals this user's. The count starts at 1 for the caller.
    ''' For example, with UserCount 3, two such sessions give 3 and pass, and a third gives 4 and
    ''' fails.
    ''' </summary>
    Private Shared Function mbCheckUserCountPublicCloud(ByVal oLic As XmlDocument, ByVal sClientInfo As String, ByVal cnn As IDbConnection, ByRef sErrMsg As String, ByVal sUserEdition As String, ByVal bCheckGlobal As Boolean) As Boolean
        Dim oCmd As IDbCommand
        Dim cnn2 As IDbConnection
        Dim sClientInfoConn As String
        Dim sModules As String
        Dim oDR As IDataReader
        Dim sLicType As String
        Dim sClientInfoConnSysServer As String
        Dim sClientInfoConnSysName As String
        Dim sClientInfoConn2 As String
        Dim sClientInfoConnSysServer2 As String
        Dim sClientInfoConnSysName2 As String

        sModules = ""
        ' Check connect-user initially connected dbase
        sLicType = gsParse(sClientInfo, wfClientInfoUser, wfClientInfoDelimiter)
        If LCase(sLicType) = "shop" Then
            mbCheckUserCountPublicCloud = True
            Exit Function
        End If

        sClientInfoConn = gsParse(sClientInfo, wfClientInfoConnData, wfClientInfoDelimiter)
        sClientInfoConnSysServer = gsParse(sClientInfoConn, 2)
        sClientInfoConnSysName = gsParse(sClientInfoConn, 3)
        ' Check serveraddress and dbname, Exclude wfdata-database from maxclient-check
        If LCase(Right$(sClientInfoConnSysName, 6)) = "wfdata" Then
            mbCheckUserCountPublicCloud = True
            Exit Function
        End If

        ' Remove "SysServer=" and "SysName=" of connect-user
        Try
            sClientInfoConnSysServer = sClientInfoConnSysServer.Split("=")(1)
        Catch ex As Exception
        End Try
        Try
            sClientInfoConnSysName = sClientInfoConnSysName.Split("=")(1)
        Catch ex As Exception
        End Try

        ' The stored data connection carries the provider prefix, which is removed before opening
        ' it through DBConnection.
        sClientInfoConn = Replace(sClientInfoConn, "Provider=SQLOLEDB;", "", False)
        cnn2 = DBConnection.GetConnection(sClientInfoConn, mlMaxPoolSize())

        oCmd = DBConnection.GetCommand("SELECT PackageID FROM tsSaaSPackageUsers WHERE UserName=" & msStr2Sql(sLicType), cnn2)
        cnn2.Open()
        oDR = oCmd.ExecuteReader()
        Dim lPackageID As Integer
        If oDR.Read Then
            lPackageID = oDR.GetInt32(0)
        Else
            sErrMsg = "Dem Benutzer wurde in der Abo-Verwaltung kein Paket zugewiesen."
            oDR.Dispose()
            cnn2.Close()
            Return False
        End If
        oDR.Close()
        ' A stored PackageID of 0 is treated the same as a missing assignment.
        If lPackageID = 0 Then
            sErrMsg = "Dem Benutzer wurde in der Abo-Verwaltung kein Paket zugewiesen."
            cnn2.Close()
            Return False
        End If

        Dim lCurUsageCount As Integer = 1
        ' The limit is the sum of UserCount over every tsSaaSPackages row with this PackageID.
        oCmd = DBConnection.GetCommand("SELECT SUM(UserCount) FROM tsSaaSPackages WHERE PackageID=" & lPackageID, cnn2)
        oDR = oCmd.ExecuteReader()
        Dim lUsageCount As Integer
        If oDR.Read Then
            lUsageCount = oDR.GetInt32(0)
        Else
            sErrMsg = "Die Benutzeranzahl für das Abo-Paket $1 konnte nicht ermittelt werden."
            sErrMsg = Replace(sErrMsg, "$1", lPackageID, True)
            oDR.Dispose()
            cnn2.Close()
            Return False
        End If
        oDR.Close()

        ' Rows of the same user are excluded, so several sessions of one user count as the
        ' caller's single slot.
        Dim sSQL As String = "SELECT ClientInfo, UserInitials FROM tsClients WHERE UserInitials<>'Shop' AND UserInitials<>" & msStr2Sql(sLicType)
        oCmd = DBConnection.GetCommand(sSQL, cnn)
        oDR = oCmd.ExecuteReader()

        oCmd.Dispose()
        Do While oDR.Read
            Dim sUser As String = oDR.GetString(1)
            sClientInfoConn2 = gsParse(oDR.GetString(0), wfClientInfoConnData, wfClientInfoDelimiter)

            sClientInfoConnSysServer2 = ""
            sClientInfoConnSysName2 = ""
            Try
                sClientInfoConnSysServer2 = gsParse(sClientInfoConn2, 2).Split("=")(1)
            Catch ex As Exception
            End Try
            Try
                sClientInfoConnSysName2 = gsParse(sClientInfoConn2, 3).Split("=")(1)
            Catch ex As Exception
            End Try

            If sClientInfoConnSysName2 = sClientInfoConnSysName And sClientInfoConnSysServer2 = sClientInfoConnSysServer Then
                Dim lPackageUser As Integer = 0
                ' Each matching session needs one extra lookup on the data connection to find that
                ' user's package. Users without a package get 0 and do not raise the count.
                oCmd = DBConnection.GetCommand("SELECT PackageID FROM tsSaaSPackageUsers WHERE UserName=" & msStr2Sql(sUser), cnn2)
                Dim oDR2 As IDataReader = oCmd.ExecuteReader()
                If oDR2.Read Then lPackageUser = oDR2.GetInt32(0)
                oDR2.Close()
                If lPackageUser = lPackageID Then
                    lCurUsageCount = lCurUsageCount + 1
                End If
                ' Checked after each matching row, so the loop stops at the first session that
                ' exceeds the package limit.
                If lCurUsageCount > lUsageCount Then
                    sErrMsg = "Die gebuchte Benutzeranzahl für das Abo-Paket $1 wurde überschritten. Bitte buchen Sie in der Abo-Verwaltung bei Bedarf weitere Pakete hinzu."
                    sErrMsg = Replace(sErrMsg, "$1", msPackageDesc(lPackageID), True)
                    oDR.Dispose()
                    cnn2.Close()
                    Return False
                End If

            End If
        Loop
        oDR.Close()
        cnn2.Close()

        Return True
    End Function

    ''' <summary>
    ''' Fixed display names for package IDs 21 to 26, used in the over-limit message. Any other ID
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function msPackageDesc(ByVal lPackageID As Integer) As String
        Select Case lPackageID
            Case 21
                Return "Team.ON!"
            Case 22
                Return "Business.ON!"
            Case 23
                Return "Global.ON!"
            Case 24
                Return "Factory.ON!"
            Case 25
                Return "Service.ON!"
            Case 26
                Return "HRM"
            Case Else
                Return ""
        End Select
    End Function

End Class
