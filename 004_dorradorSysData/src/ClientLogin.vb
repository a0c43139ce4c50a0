' Manages client sessions stored in the global tsClients table. It creates a session row under a
' unique ID, rebuilds a ClientInfo from the license store, and ends sessions either on request or
' through a sweep of inactive ones. Each path that creates or ends a session also calls
' gbAutoLogoff. That sweep limits itself to one pass per database every five minutes, using a
' memory cache and tsInstanceParams. Every logoff goes through mbLogoff, which runs the configured
' logoff events, may write tsClientHistory and the event log, and deletes the session's rows;
' mlGetLogoffTime supplies the inactivity thresholds.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.License

Public Class ClientLogin

    ''' <summary>
    ''' Registers a new session under a fresh ID. There are up to ten insert attempts, and each
    ''' draws new IDs until one is absent from tsClients. The method returns False when no insert
    ''' succeeds, and True once the session is registered.
    ''' </summary>
    Public Shared Function gbInitLogin(ByVal oClientInfo As ClientInfo) As Boolean

        ' sClientID is declared outside the retry loop because the ID of the successful insert is
        ' still needed after the loop, for cleanup and for storing on oClientInfo.
        Dim sClientID As String = "", sSQL As String
        Dim bUnique As Boolean, bInserted As Boolean
        'Get the next unique ClientID
        For lCount As Integer = 0 To 9
            bUnique = False
            ' The inner loop only checks that the ID does not exist yet; the outer retries cover
            ' an insert that still throws.
            Do While Not bUnique
                ' The ID is "wf" followed by the GUID text, and a new GUID is drawn on every pass.
                sClientID = "wf" & StringFunctions.Left(System.Guid.NewGuid.ToString, 38)
                Dim oParams As New QueryParams
                oParams.AddParamString("ClientID", sClientID)
                If Not DataMethods.gbDBExistsPQ(oClientInfo, "ClientID", "tsClients", "ClientID=@ClientID", oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal) Then
                    bUnique = True
                End If
            Loop
            'Create new record in tsClients
            sSQL = "INSERT INTO tsClients(ClientID,FirstAccess,LastAccess,ClientInfo,UserInitials) VALUES (" & _
                    DataTools.gsStr2Sql(sClientID) & "," & _
                    DataTools.gsDateTime2Sql(System.DateTime.Now) & "," & _
                    DataTools.gsDateTime2Sql(System.DateTime.Now) & "," & _
                    DataTools.gsStr2Sql(oClientInfo.sClientInfo) & "," & _
                    DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ")"
            ' Any exception from the insert skips to the next outer pass, which draws a fresh ID;
            ' after ten failures bInserted stays False and the method returns False.
            Try
                DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Catch ex As Exception 'Try again
                Continue For
            End Try
            bInserted = True
            Exit For
        Next
        If Not bInserted Then Return False

        'Clear temp data
        DataMethods2.glDBDelete(oClientInfo, "tsClientValues", "ClientID=" & DataTools.gsStr2Sql(sClientID), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        ' Like tsClientValues above, lock rows left under this ID are removed so the session
        ' starts empty. sClientID is assigned to oClientInfo only after gbAutoLogoff, so during
        ' that sweep oClientInfo still carries its previous ID.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "ClientID=" & DataTools.gsStr2Sql(sClientID), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        'Check for AutoLogoff of inactive users
        gbAutoLogoff(oClientInfo, oClientInfo.sAppName)
        'Set client id in cliet info object
        oClientInfo.sClientID = sClientID

        Return True

    End Function
    ''' <summary>
    ''' Writes the current serialized client info back to the session's tsClients row, matching
    ''' ClientID through a parameter; it returns True whatever the number of rows updated.
    ''' </summary>
    Public Shared Function gbUpdateClientInfo(ByVal oClientInfo As ClientInfo) As Boolean
        Dim oParams As New QueryParams("ClientID", oClientInfo.sClientID)
        DataMethods2.glDBUpdatePQ(oClientInfo, "tsClients", "ClientInfo=" & DataTools.gsStr2Sql(oClientInfo.sClientInfo), "ClientID=@ClientID", oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Return True
    End Function
    ''' <summary>
    ''' Resolves the session through goGetClientInfo. When that yields Nothing, because there is no
    ''' license info or the day-change rule has just ended the session, Exit Function returns the
    ''' Boolean default False.
    ''' </summary>
    Public Shared Function gbLogoff(ByVal sClientID As String, ByVal sAppName As String) As Boolean
        Dim oClientInfo As ClientInfo

        oClientInfo = goGetClientInfo(sClientID, sAppName)
        If oClientInfo Is Nothing Then
            Exit Function
        Else
            oClientInfo.sAppName = sAppName
            Return gbLogoff(oClientInfo)
        End If

    End Function
    ''' <summary>
    ''' Ends the caller's own session as a manual logoff, then runs the inactivity sweep and
    ''' disposes oClientInfo, so the object must not be used after a True result. Returns False
    ''' without disposing when mbLogoff finds no tsClients row.
    ''' </summary>
    Public Shared Function gbLogoff(ByVal oClientInfo As ClientInfo) As Boolean

        If Not mbLogoff(oClientInfo, oClientInfo.sClientID, False) Then
            Exit Function
        End If

        gbAutoLogoff(oClientInfo, oClientInfo.sAppName)

        oClientInfo.Dispose()
        Return True

    End Function
    Public Shared Function gbAutoLogoff(ByVal oClientInfo As ClientInfo, ByVal sAppName As String) As Boolean

        Dim oClients As FastRecordset, sWhere As String
        Dim sCacheKey As String
        Dim dtLastRun As Date
        Dim lErrorLogDBDays As Integer
        ' Example: database "Sales" gives the key "AutoLogoff_Sales". The key is cut to 30
        ' characters, so databases whose names share their first 19 characters share one throttle
        ' entry.
        sCacheKey = "AutoLogoff_" & oClientInfo.oClientProperties.sCurrentDatabase
        sCacheKey = StringFunctions.Left(sCacheKey, 30)
        Try
            ' The memory cache is checked first; only when it holds no valid date is the persisted
            ' tsInstanceParams value read.
            dtLastRun = DataTypeFunctions.gdtCDate(oClientInfo.oGlobalMemoryCache.goGetValue("wfGlobal", "ClientLogin", "LastTime", sCacheKey, Nothing))
            If Not DataTypeFunctions.gbDate(dtLastRun) Then dtLastRun = DataMethods.gdtGetDBValue(oClientInfo, "DateValue", "tsInstanceParams", "ParamName=" & DataTools.gsStr2Sql(sCacheKey), Date.MinValue, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            If DataTypeFunctions.gbDate(dtLastRun) Then
                ' Example: a last run at 10:00 and a call at 10:03 give 10:05 > 10:03, so the
                ' sweep is skipped; a call at 10:06 runs it. An error anywhere in this check is
                ' swallowed and the sweep proceeds.
                If dtLastRun.AddMinutes(5) > System.DateTime.Now Then
                    Return True 'Avoid too many calls
                End If
            End If
        Catch ex As System.Exception

        End Try

        'Logoff inactive users
        If oClientInfo.oClientProperties.sCurrentDatabase <> "" Then
            ' Only a caller bound to a database sweeps. Non-Shop sessions expire after the
            ' configured hours (default 8). The inner join leaves out sessions whose UserInitials
            ' have no tsUsers row, and NoAutoLogoff users are excluded.
            Dim oParams As New QueryParams
            oParams.AddParamDateTime("LastAccess", System.DateTime.Now.AddHours(-mlGetLogoffTime(sAppName, False)))
            sWhere = "c.UserInitials<>'Shop' AND c.LastAccess<@LastAccess AND u.NoAutoLogoff=0"
            oClients = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ClientID", "tsClients c WITH (NOLOCK) INNER JOIN tsUsers u WITH (NOLOCK) ON u.UserInitials=c.UserInitials", sWhere, oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Do While Not oClients.EOF
                ' Each expired session is ended as an automatic logoff; mbLogoff itself skips
                ' sessions on another database, and its result is ignored.
                mbLogoff(oClientInfo, oClients(0).Value, True)
                oClients.MoveNext()
            Loop

            oParams = New QueryParams
            ' Shop sessions use a separate threshold counted in minutes (default 60), not the
            ' hours used above.
            oParams.AddParamDateTime("LastAccess", System.DateTime.Now.AddMinutes(-mlGetLogoffTime(sAppName, True)))
            sWhere = "c.UserInitials='Shop' AND c.LastAccess<@LastAccess AND u.NoAutoLogoff=0"
            oClients = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ClientID", "tsClients c WITH (NOLOCK) INNER JOIN tsUsers u WITH (NOLOCK) ON u.UserInitials=c.UserInitials", sWhere, oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Do While Not oClients.EOF
                mbLogoff(oClientInfo, oClients(0).Value, True)
                oClients.MoveNext()
            Loop

        End If

        Try
            ' The run time is persisted even when no sweep ran because the caller had no database.
            ' Write failures are ignored, leaving only the memory cache set below to do the
            ' throttling.
            If DataMethods.gbDBExists(oClientInfo, "DateValue", "tsInstanceParams", "ParamName=" & DataTools.gsStr2Sql(sCacheKey), PublicEnums.wfEnumDataSources.wfDataSourceGlobal) Then
                DataMethods2.glDBUpdate(oClientInfo, "tsInstanceParams", "DateValue=" & DataTools.gsDateTime2Sql(System.DateTime.Now), "ParamName=" & DataTools.gsStr2Sql(sCacheKey), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Else
                Dim sSQL As String = "INSERT INTO tsInstanceParams(ParamName,DateValue) VALUES(" & DataTools.gsStr2Sql(sCacheKey) & "," & DataTools.gsDateTime2Sql(System.DateTime.Now) & ")"
                DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            End If
        Catch ex As System.Exception

        End Try

        oClientInfo.oGlobalMemoryCache.gbSetValue("wfGlobal", "ClientLogin", "LastTime", sCacheKey, System.DateTime.Now)

        'Cleanup tsErrorLog
        Try
            ' A missing setting or a read error leaves lErrorLogDBDays at 0, which disables the
            ' cleanup. A value of 30 deletes error log rows older than 30 days before now.
            lErrorLogDBDays = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='ErrorLogDBDays'", 0, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Catch ex As System.Exception
        End Try
        If lErrorLogDBDays > 0 Then
            Dim dtDate As Date = Date.Now.AddDays(-lErrorLogDBDays)
            DataMethods2.glDBDelete(oClientInfo, "tsErrorLog", "LogDate<" & dtDate.gs2Sql(True), PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Returns Nothing when the license store has no client info for this ID and application.
    ''' Otherwise, for a non-Shop user on a database whose booking date is not today, a session
    ''' first opened before today is ended when AutoLogoffOnDayChange is true.
    ''' </summary>
    Public Shared Function goGetClientInfo(ByVal sClientID As String, ByVal sAppName As String) As ClientInfo

        Dim sClientInfo As String = ""
        goGetClientInfo = New ClientInfo
        sClientInfo = License.License.gsGetClientInfo(sClientID, sAppName)
        If sClientInfo <> "" Then

            goGetClientInfo.sClientInfo = sClientInfo
            goGetClientInfo.sClientID = sClientID
            goGetClientInfo.sAppName = sAppName

        Else

            'Not authorized
            Return Nothing

        End If

        If goGetClientInfo.oClientProperties.sCurrentUser <> "Shop" Then
            If goGetClientInfo.oClientProperties.sCurrentDatabase <> "" Then
                If DataTypeFunctions.gbDate(goGetClientInfo.oClientProperties.dtBookingDate) Then
                    If goGetClientInfo.oClientProperties.dtBookingDate <> System.DateTime.Today Then
                        ' A missing tsClients row yields Date.MinValue, which counts as before
                        ' today. The property is read from the data source with a default of
                        ' False, so the rule applies only when it is set. The logoff counts as
                        ' self and automatic, since the new object carries the same client ID.
                        Dim dtFirstAccess As Date = DataMethods.gdtGetDBValue(goGetClientInfo, "FirstAccess", "tsClients", "ClientID=" & sClientID.gs2Sql, Date.MinValue, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
                        If dtFirstAccess < System.DateTime.Today Then
                            Dim sWhere As String = "PropertyName='AutoLogoffOnDayChange' AND DivisionNr=0 AND FiscalYear=0"
                            If DataMethods.gbGetDBValue(goGetClientInfo, "PropertyValue", "tdGeneralProperties", sWhere, False, PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                                'Logoff clients that began to work in yesterday
                                mbLogoff(goGetClientInfo, sClientID, True)
                                Return Nothing
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return goGetClientInfo

    End Function
    ''' <summary>
    ''' Builds a fresh object by reloading from the license store rather than copying fields, then
    ''' carries over the two path values. It yields Nothing when the input is Nothing or the reload
    ''' fails, because the function then ends without a Return.
    ''' </summary>
    Public Shared Function goGetClientInfoCopy(ByVal oClientInfo As ClientInfo) As ClientInfo

        Dim oC As ClientInfo = Nothing

        If Not oClientInfo Is Nothing Then
            oC = goGetClientInfo(oClientInfo.sClientID, oClientInfo.sAppName)
            If Not oC Is Nothing Then
                oC.sAppPath = oClientInfo.sAppPath
                oC.sDocPath = oClientInfo.sDocPath
                Return oC
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns True both when the session is ended and when it is deliberately left alone: an auto
    ''' logoff by a caller without a database, or a target on another database. It returns False
    ''' only when the tsClients row is missing.
    ''' </summary>
    Private Shared Function mbLogoff(ByVal oClientInfo As ClientInfo, ByVal sClientID As String, ByVal bAutoLogoff As Boolean) As Boolean

        Dim oClients As Recordset, sClientInfo As String, sUser As String, sWhere As String, sDatabase As String
        Dim bLogHistory As Boolean = True
        Dim dtFirstAccess As DateTime, dtLastAccess As DateTime, lLogEventLog As Integer
        Dim sSQL As String, bLogoSelf As Boolean

        ' bLogoSelf marks a caller ending its own session, which enables the cached no-history
        ' shortcut below.
        If oClientInfo.sClientID = sClientID Then bLogoSelf = True

        If bAutoLogoff And oClientInfo.oClientProperties.sCurrentDatabase = "" Then
            'Never log off database instance through AutoLogoff
            Return True
        End If

        'Get ClientInfo
        Dim oParams As New QueryParams
        oParams.AddParamString("ClientID", sClientID)
        ' For the caller's own session, a session cache flag of "NO" skips reading the row and
        ' uses the in-memory client info. No history row is written then, and the first and last
        ' access times stay unset.
        If bLogoSelf And "NO" = oClientInfo.oSessionCache.gsGetValue("Data", "Logoff", "History", "") Then
            bLogHistory = False
            sClientInfo = oClientInfo.sClientInfo
        Else
            oClients = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "FirstAccess,LastAccess,ClientInfo", "tsClients WITH (NOLOCK)", "ClientID=@ClientID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            If oClients.EOF Then
                oClients.Close()
                Exit Function
            End If
            sClientInfo = oClients("ClientInfo").Value
            dtFirstAccess = oClients("FirstAccess").Value
            dtLastAccess = oClients("LastAccess").Value
            ' A manual logoff records now as the last access, while an automatic one keeps the
            ' stored time, so the history shows the real last activity.
            If Not bAutoLogoff Then dtLastAccess = Date.Now
            oClients.Close()
            oClients = Nothing
        End If

        sUser = ClientInfoMethods.gsGetCurrentUser(sClientInfo)
        sDatabase = ClientInfoMethods.gsGetCurrentDatabase(sClientInfo)

        ' An empty target database becomes "*", which passes the next check and is the name
        ' written to the history.
        If sDatabase = "" Then sDatabase = "*"
        If sDatabase <> "*" And sDatabase <> oClientInfo.oClientProperties.sCurrentDatabase Then
            'Client is not using database as programmer wants to log off
            Return True
        End If

        If oClientInfo.oClientProperties.sCurrentDatabase <> "" Then
            'Raise Logoff events (does not apply to GlobalDB)
            mLogoffEvents(oClientInfo, sClientID, bAutoLogoff)
        End If

        'Check whether to add to history
        If bLogHistory And sUser = "Shop" Then bLogHistory = DataTypeFunctions.gbCBool(SysOptions.sOption("LogHistoryShop", oClientInfo.sAppName))

        'Check configuration to maintain EventLog
        lLogEventLog = DataMethods.glGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting='EventLog_Logoff'", 0, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        ' An EventLog_Logoff value of 2 logs every logoff, -1 logs all users except Shop, and any
        ' other value, including the default 0, logs none.
        If (lLogEventLog = 2) OrElse (lLogEventLog = -1 AndAlso sUser <> "Shop") Then
            Dim sEvent As String = "LogOff " & sUser & StringFunctions.vbCrLf()
            oClientInfo.LogSysEvent(sEvent)
        End If

        If bLogHistory Then

            ' CInt(bAutoLogoff) stores -1 for automatic and 0 for manual logoffs, since True
            ' converts to -1 in Visual Basic.
            sSQL = "INSERT INTO tsClientHistory(UserName,DatabaseName,FirstAccess,LastAccess,AutoLogoff) VALUES (" & _
                   DataTools.gsStr2Sql(sUser) & "," & _
                   DataTools.gsStr2Sql(sDatabase) & "," & _
                   DataTools.gsDateTime2Sql(dtFirstAccess) & "," & _
                   DataTools.gsDateTime2Sql(dtLastAccess) & "," & _
                   CInt(bAutoLogoff) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

        End If

        If oClientInfo.oClientProperties.sCurrentDatabase <> "" Then

            'Delete DataView Cache
            'Database bound
            Try
                ' This delete passes no data source and runs only when the caller has a database;
                ' its errors are ignored so the deletes below still run.
                DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" & DataTools.gsStr2Sql(sClientID))
            Catch ex As Exception
            End Try

        End If
        'Delete current database and logon info
        sWhere = "ClientID=@ClientID"
        ' oParams still holds @ClientID from the start of the method and is reused for all three
        ' deletes; the tsClients row goes last.
        DataMethods2.glDBDeletePQ(oClientInfo, "tsClientValues", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        DataMethods2.glDBDeletePQ(oClientInfo, "tsClientSysLocks", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        DataMethods2.glDBDeletePQ(oClientInfo, "tsClients", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

        Return True

    End Function
    ''' <summary>
    ''' The result is in minutes for Shop users and in hours otherwise, matching the AddMinutes and
    ''' AddHours calls in gbAutoLogoff.
    ''' </summary>
    Private Shared Function mlGetLogoffTime(ByVal sApplication As String, ByVal bShop As Boolean) As Integer

        Dim sTime As String

        If bShop Then
            'Shop Users
            mlGetLogoffTime = 60 '60 Minuten
            sTime = SysOptions.sOption("AutoLogoffTimeShopMin", sApplication)
            If sTime = "" Then
                ' Example: an empty AutoLogoffTimeShopMin and an AutoLogoffTimeShop of "2" return
                ' 120 minutes.
                sTime = SysOptions.sOption("AutoLogoffTimeShop", sApplication)
                If sTime <> "" Then
                    mlGetLogoffTime = DataTypeFunctions.glCInt(sTime) * 60
                    Exit Function
                End If
            End If
        Else
            'Normal users
            mlGetLogoffTime = 8 'Hours
            sTime = SysOptions.sOption("AutoLogoffTime", sApplication)
        End If
        ' A nonzero integer from sTime overrides the default, and a value that converts to zero
        ' keeps 60 minutes or 8 hours. For Shop users, sTime here is the AutoLogoffTimeShopMin
        ' value.
        If DataTypeFunctions.glCInt(sTime) Then mlGetLogoffTime = DataTypeFunctions.glCInt(sTime)

    End Function
    ''' <summary>
    ''' Runs the configured logoff actions in EventIndex order. Type 0 rows hold SQL in which "$1"
    ''' is replaced by the client ID formatted through gsStr2Sql. Type 2 rows name a component and
    ''' class implementing IClientLogoff, whose OnLogoff is called. Other types are skipped.
    ''' </summary>
    Private Shared Sub mLogoffEvents(ByVal oClientInfo As ClientInfo, ByVal sClientID As String, ByVal bAutoLogoff As Boolean)

        Dim oEvents As Recordset
        ' An error outside the per-event handlers, such as a failed read of the event table,
        ' silently ends all remaining events.
        Try
            oEvents = DataMethods.grsGetDBRecordsetGlobalCache(oClientInfo, "*", "tsClientLogoffEvents", "", "", "EventIndex", PublicEnums.wfEnumDataSources.wfDataSourceSystem)
            Do While Not oEvents.EOF
                If oEvents("EventType").lValue = 0 And oClientInfo.oClientProperties.sCurrentDatabase <> "" Then
                    Dim sSql As String = oEvents("BusinessTaskFullName").sValue
                    sSql = StringFunctions.Replace(sSql, "$1", DataTools.gsStr2Sql(sClientID), True)
                    Try
                        ' A failing statement is ignored and the remaining actions still run.
                        DataMethods2.glDBExecute(oClientInfo, sSql)
                    Catch ex As System.Exception
                    End Try
                ElseIf oEvents("EventType").lValue = 2 Then
                    Dim oLogoffEvent As IClientLogoff
                    Try
                        ' A component that fails to load, or whose OnLogoff throws, is ignored and
                        ' the loop moves on to the next event.
                        oLogoffEvent = BasicFunctions.CreateObject(oEvents("BusinessComponent").sValue, oEvents("BusinessTaskFullName").sValue)
                        oLogoffEvent.OnLogoff(oClientInfo, sClientID, bAutoLogoff)
                    Catch ex As System.Exception
                    End Try
                End If
                oEvents.MoveNext()
            Loop
            oEvents.Close()
        Catch ex As System.Exception
        End Try

    End Sub

End Class
