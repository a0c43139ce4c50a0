Imports wfSys = dorrador.Sys
Imports wfSysXml = dorrador.SysXml
Imports wfSysData = dorrador.Sys.Data
Imports wfSysTools = dorrador.Sys.Tools
Imports dorrador.Sys.Tools
Imports dorrador.Sys


''' <summary>
''' Shared helpers that build SELECT text, run it on the connection that oClientInfo supplies for a
''' data source, and return the result as a scalar, a Recordset or a FastRecordset, with optional
''' session-level or global-memory caching. Every executing method follows one pattern. msUnicode
''' rewrites literals and runs gbCheckSQL. The command joins the transaction from oDataConn.oTrn. On
''' pooled connections the connection is closed again unless gbInTrans reports an open transaction,
''' so statements inside a transaction keep sharing one open connection. Failures are logged and
''' handed to gThrowDBException, which throws in every case.
''' </summary>
Public Class DataMethods
    Const bWithNoLock As Boolean = False
    ''' <summary>
    ''' Threshold in seconds for the slow-query log, and the elapsed time must be strictly greater.
    ''' A query taking 3.5 s is logged through mLogEventDB with level 1 and its parameters; one
    ''' taking exactly 3 s is not.
    ''' </summary>
    Const LONGQUERYTIME As Integer = 3

    ''' <summary>
    ''' Name of the special SQL parameter that represents the return value of a SQL statement.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const RETURN_VALUE_PARAMETERNAME As String = "@RETURN_VALUE"

    ''' <summary>
    ''' Counts rows with no bound parameters. It is the glGetDBCountPQ call with oParams set to
    ''' Nothing, so any values must be written inline in sClause.
    ''' </summary>
    Public Shared Function glGetDBCount(ByVal oClientInfo As ClientInfo, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sField As String = "*", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Return glGetDBCountPQ(oClientInfo, sTable, sClause, Nothing, sField, nDataSource)
    End Function

    Public Shared Function glGetDBCountPQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sField As String = "*", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim sQry As String
        Dim oDummy As Object
        ' The start time is taken before the text is built, so the slow-query figure also covers
        ' building, Unicode rewriting and the SQL check.
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        ' sField goes into the text unchanged. Passing a column name counts only rows where that
        ' column is not NULL; the default "*" counts all rows.
        sQry = "SELECT COUNT(" & sField & ") AS lCount"
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        ' This must run before the command is built. It prefixes string literals with N, and it
        ' raises through gbCheckSQL when the text fails the check at a low enough check level.
        sQry = msUnicode(oClientInfo, sQry)

        ' The data source decides which connection and transaction oDataConn hands out. The same
        ' nDataSource is passed to oTrn and gbInTrans below, so the close decision matches the
        ' connection actually used.
        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command carries that transaction. This assignment is therefore needed
        ' whenever the caller is inside one.
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            ' Parameters are bound only after the command text is final, so the @names written in
            ' sClause must match those in oParams. A null oParams leaves the command without
            ' parameters.
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            ' On pooled connections the connection goes back to the pool right after the read, but
            ' only when no transaction is open on it. Closing a connection with a pending
            ' transaction would roll back the work the caller is still doing on it.
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If
            ' Timing is measured only on success, so a query that fails after a long wait is not
            ' logged as slow here.
            interval = DateTime.Now - dtStartTime
            If interval.TotalSeconds > LONGQUERYTIME Then
                oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
            End If

            ' ExecuteScalar gives Nothing only when the query returns no rows. COUNT without GROUP
            ' BY returns one row, so this branch mainly guards the CInt conversion.
            If oDummy Is Nothing Then
                glGetDBCountPQ = 0
            Else
                glGetDBCountPQ = CInt(oDummy)
            End If
        Catch ex As System.Exception
            ' This path logs through LogSysEvent with only the query text. The other readers use
            ' gLogDBError, which also lists the bound parameter values.
            oClientInfo.LogSysEvent("glGetDBCount: " & vbCrLf & ex.Message & vbCrLf & sQry)
            ' The error path repeats the pooled close, so a failed count does not leave the
            ' connection open outside a transaction.
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            ' gThrowDBException throws in every case, so the function ends here with an exception
            ' rather than a count.
            gThrowDBException(oClientInfo, ex)
        End Try
    End Function

    ''' <summary>
    ''' The overloads in this group only fill in defaults (no parameters, or the main data source)
    ''' and all end in grsGetDBRecordsetDirectPQ.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As Recordset
        Return grsGetDBRecordsetDirectPQ(oClientInfo, sQry, Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function grsGetDBRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Return grsGetDBRecordsetDirectPQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetDirectPQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams) As Recordset
        Return grsGetDBRecordsetDirectPQ(oClientInfo, sQry, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Runs a complete SELECT text and returns its rows as a Recordset. The reader is opened in one
    ''' Try and the Recordset built in a second, so each stage disposes the reader and closes the
    ''' connection on failure. After success the reader is disposed at once, so the Recordset
    ''' constructor has to take everything it needs from the reader while this method still holds
    ''' it.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetDirectPQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oReader As System.Data.IDataReader = Nothing
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As TimeSpan

        Dim bNoLock As Boolean = False

        ' The Unicode rewrite runs before the hint is appended. The hint's own
        ' 'DISABLE_OPTIMIZER_ROWGOAL' literal is therefore never turned into an N literal and
        ' never passes through gbCheckSQL.
        sQry = msUnicode(oClientInfo, sQry)

        ' The hint is appended at the very end of the text, after ORDER BY or whatever final
        ' clause the caller's query has.
        If mbDisalbeRowGoalOptimizer(oClientInfo) Then
            sQry &= " OPTION (USE HINT('DISABLE_OPTIMIZER_ROWGOAL')) "
        End If
        ' The connection and the transaction below are both looked up for nDataSource, so a reader
        ' on the global or system source joins that source's transaction, not the main one.
        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand()
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            ' Only the reader is kept. The command is disposed right after, so the code relies on
            ' the reader staying usable once its command is gone.
            oReader = oCmd.ExecuteReader()
            oCmd.Dispose()
        Catch ex As Exception
            ' gLogDBError writes the prefix, the exception message, the query and each bound
            ' parameter value before gThrowDBException replaces or rethrows the exception.
            gLogDBError(oClientInfo, "grsGetDBRecordset", ex, sQry, oParams)
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oConn Is Nothing Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            ' Because gThrowDBException always throws, the second Try below runs only with an open
            ' reader.
            gThrowDBException(oClientInfo, ex)
            Return Nothing
        End Try

        Try
            ' Building the Recordset reads from the reader, and a conversion error there gets the
            ' same cleanup as an execution error.
            grsGetDBRecordsetDirectPQ = New Recordset(oReader)
        Catch ex As Exception
            gLogDBError(oClientInfo, "grsGetDBRecordset", ex, sQry, oParams)
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oConn Is Nothing Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
            Return Nothing
        End Try

        ' The reader is disposed before the connection is closed. In the transaction case it must
        ' be disposed so the still-open connection can run the caller's next command, since
        ' SqlClient allows one open reader per connection by default.
        If Not oReader Is Nothing Then
            oReader.Dispose()
        End If

        If (wfSys.DataConnection.DBConnection.bIsPooled) Then
            If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                oConn.Close()
            End If
        End If

        ' Unlike the scalar readers, this slow-query check includes the time spent filling the
        ' Recordset.
        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If

    End Function

    ''' <summary>
    ''' Assembles the SELECT from its parts with no parameters; see grsGetDBRecordsetPQ.
    ''' </summary>
    Public Shared Function grsGetDBRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetPQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    ''' <summary>
    ''' Runs gbCheckSQL with bOrderPart True on the group and order parts before assembly. Those
    ''' parts therefore face the stricter tests for a misplaced semicolon and for keywords right
    ''' after a literal. The full text is checked again later by msUnicode with bOrderPart False.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetPQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Dim sbSQL As System.Text.StringBuilder

        ' gbCheckSQL signals a rejected part by throwing when the check level is below 999, and
        ' otherwise returns True. In practice these lines run the check rather than return
        ' Nothing.
        If Not gbCheckSQL(oClientInfo, sGroup, True) Then Return Nothing
        If Not gbCheckSQL(oClientInfo, sOrder, True) Then Return Nothing

        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)

        Return DataMethods.grsGetDBRecordsetDirectPQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function

    ''' <summary>
    ''' Session-cached variant without parameters; see grsGetDBRecordsetDirectCachePQ.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As Recordset
        Return grsGetDBRecordsetDirectCachePQ(oClientInfo, sQry, Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function grsGetDBRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Return grsGetDBRecordsetDirectCachePQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Returns a Recordset for sQry from the session cache when possible. The key is the query text
    ''' plus parameter values from msGetCacheKey, so two calls that differ only in a bound value are
    ''' cached apart. An unlocked cached entry is rewound with MoveFirst, locked and handed out. If
    ''' the entry is already locked, a fresh Recordset is queried and returned, and the cached one
    ''' is left untouched.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetDirectCachePQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Dim rs As Recordset
        Dim bWasLocked As Boolean
        Dim sCacheKey As String = msGetCacheKey(sQry, oParams)

        If oClientInfo.oSessionCache.gbExistsValue("wfSysData", "GetRecordsetDirectCache", sCacheKey) Then
            rs = oClientInfo.oSessionCache.gvntGetValue("wfSysData", "GetRecordsetDirectCache", sCacheKey, Nothing)
            If Not rs.bIsLocked Then
                rs.MoveFirst()
                rs.bIsLocked = True
                Return rs
            Else
                bWasLocked = True
            End If
        End If

        ' On a miss, the new Recordset is stored, flagged bIsCached and locked. bIsLocked stays
        ' True until code outside these methods clears it, and while it is set every later call
        ' for the same key queries the database again.
        rs = grsGetDBRecordsetDirectPQ(oClientInfo, sQry, oParams, nDataSource)
        ' When the cached copy was locked, the fresh result is returned without bIsCached or
        ' bIsLocked, so it does not replace the entry that is in use.
        If Not bWasLocked Then
            oClientInfo.oSessionCache.gbSetValue("wfSysData", "GetRecordsetDirectCache", sCacheKey, rs)
            rs.bIsCached = True
            rs.bIsLocked = True
        End If
        Return rs
    End Function

    Public Shared Function gsGetDBValueCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Return gsGetDBValueCachePQ(oClientInfo, sField, sTable, sClause, Nothing, sDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Session-cached string lookup. The key joins table, field, clause key, default and data
    ''' source with dots. For example, "Users", "Name", "ID=5" and default "" give
    ''' "Users.Name.ID=5.." followed by the data-source number. The same query with a different
    ''' default is therefore cached separately. Nothing in this class clears these entries.
    ''' </summary>
    Public Shared Function gsGetDBValueCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Dim sCacheKey As String
        Dim sValue As String
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & sDefault & "." & nDataSource
        ' Defaults are cached too. When no row matches, sDefault is what gsGetDBValuePQ returns
        ' and what gets stored, so a row inserted later is not seen while the entry remains.
        If (oClientInfo.oSessionCache.gbExistsValue("wfSysData", "gsGetDBValueCache", sCacheKey)) Then
            Return oClientInfo.oSessionCache.gsGetValue("wfSysData", "gsGetDBValueCache", sCacheKey, "")
        End If
        ' On a miss, the value is loaded through the uncached gsGetDBValuePQ, with the same
        ' parameters and data source that went into the key.
        sValue = gsGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, sDefault, nDataSource)
        oClientInfo.oSessionCache.gbSetValue("wfSysData", "gsGetDBValueCache", sCacheKey, sValue)
        Return sValue
    End Function

    Public Shared Function glGetDBValueCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Return glGetDBValueCachePQ(oClientInfo, sField, sTable, sClause, Nothing, lDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Integer counterpart of gsGetDBValueCachePQ, with the same key layout and the same caching of
    ''' defaults. Hits are read back through glGetValue with 0 as the fallback.
    ''' </summary>
    Public Shared Function glGetDBValueCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Dim sCacheKey As String
        Dim lValue As Integer
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & lDefault & "." & nDataSource
        If (oClientInfo.oSessionCache.gbExistsValue("wfSysData", "glGetDBValueCache", sCacheKey)) Then
            Return oClientInfo.oSessionCache.glGetValue("wfSysData", "glGetDBValueCache", sCacheKey, 0)
        End If
        lValue = glGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, lDefault, nDataSource)
        oClientInfo.oSessionCache.gbSetValue("wfSysData", "glGetDBValueCache", sCacheKey, lValue)
        Return lValue
    End Function

    Public Shared Function gcGetDBValueCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal cDefault As Decimal = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Decimal
        Return gcGetDBValueCachePQ(oClientInfo, sField, sTable, sClause, Nothing, cDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Decimal counterpart. The value is stored as a Decimal and converted back with gcCCur on a
    ''' hit.
    ''' </summary>
    Public Shared Function gcGetDBValueCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal cDefault As Decimal = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Decimal
        Dim sCacheKey As String
        Dim cValue As Decimal
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & cDefault & "." & nDataSource
        If (oClientInfo.oSessionCache.gbExistsValue("wfSysData", "gcGetDBValueCache", sCacheKey)) Then
            Return wfSysTools.DataTypeFunctions.gcCCur(oClientInfo.oSessionCache.gvntGetValue("wfSysData", "gcGetDBValueCache", sCacheKey, 0))
        End If
        cValue = gcGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, cDefault, nDataSource)
        oClientInfo.oSessionCache.gbSetValue("wfSysData", "gcGetDBValueCache", sCacheKey, cValue)
        Return cValue
    End Function

    Public Shared Function gsGetDBValueGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Return gsGetDBValueGlobalCachePQ(oClientInfo, sField, sTable, sClause, Nothing, sDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Like gsGetDBValueCachePQ, but stored in oGlobalMemoryCache instead of the session cache,
    ''' partitioned by a database name. The name is "wfGlobal" for the global source, "wfSystem" for
    ''' the system source, and the client's current database otherwise. Clients of different
    ''' databases therefore do not share entries for the same key.
    ''' </summary>
    Public Shared Function gsGetDBValueGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Dim sCacheKey As String
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & sDefault & "." & nDataSource
        Dim sDatabase As String
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceGlobal Then
            sDatabase = "wfGlobal"
        ElseIf nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceSystem Then
            sDatabase = "wfSystem"
        Else
            sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
        End If
        ' Every cache call here passes the same database name, module name and key, so a hit and
        ' the later store address the same entry.
        If (oClientInfo.oGlobalMemoryCache.gbExistsValue(sDatabase, "wfSysData", "gsGetDBValueGlobalCache", sCacheKey)) Then
            Return oClientInfo.oGlobalMemoryCache.gsGetValue(sDatabase, "wfSysData", "gsGetDBValueGlobalCache", sCacheKey, "")
        End If
        Dim sValue As String = gsGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, sDefault, nDataSource)
        oClientInfo.oGlobalMemoryCache.gbSetValue(sDatabase, "wfSysData", "gsGetDBValueGlobalCache", sCacheKey, sValue)
        Return sValue
    End Function
    ''' <summary>
    ''' Removes the entry gsGetDBValueGlobalCachePQ would have stored. It rebuilds the key and
    ''' database name the same way, so it must be called with the same field, table, clause,
    ''' parameters, default and data source as the read; otherwise a different key is cleared.
    ''' </summary>
    Public Shared Sub gCleargsGetDBValueGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As wfSysData.QueryParams, Optional ByVal sDefault As String = "", Optional ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Dim sCacheKey As String
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & sDefault & "." & nDataSource
        Dim sDatabase As String
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceGlobal Then
            sDatabase = "wfGlobal"
        ElseIf nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceSystem Then
            sDatabase = "wfSystem"
        Else
            sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
        End If

        oClientInfo.oGlobalMemoryCache.gbClearValue(sDatabase, "wfSysData", "gsGetDBValueGlobalCache", sCacheKey)
    End Sub
    Public Shared Function glGetDBValueGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Return glGetDBValueGlobalCachePQ(oClientInfo, sField, sTable, sClause, Nothing, lDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Integer counterpart in the global memory cache, with the same partitioning by database name.
    ''' This class has no matching clear method for these entries.
    ''' </summary>
    Public Shared Function glGetDBValueGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Dim sCacheKey As String
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & lDefault & "." & nDataSource
        Dim sDatabase As String
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceGlobal Then
            sDatabase = "wfGlobal"
        ElseIf nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceSystem Then
            sDatabase = "wfSystem"
        Else
            sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
        End If
        If (oClientInfo.oGlobalMemoryCache.gbExistsValue(sDatabase, "wfSysData", "glGetDBValueGlobalCache", sCacheKey)) Then
            Return oClientInfo.oGlobalMemoryCache.glGetValue(sDatabase, "wfSysData", "glGetDBValueGlobalCache", sCacheKey, 0)
        End If
        Dim lValue As Integer = glGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, lDefault, nDataSource)
        oClientInfo.oGlobalMemoryCache.gbSetValue(sDatabase, "wfSysData", "glGetDBValueGlobalCache", sCacheKey, lValue)
        Return lValue
    End Function

    Public Shared Function grsGetDBRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetCachePQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    ''' <summary>
    ''' Builds the statement with msGetCompleteStatement and uses the session-cached Recordset path.
    ''' Unlike grsGetDBRecordsetPQ, it does not pre-check sGroup and sOrder with bOrderPart True, so
    ''' only the full-text check in msUnicode applies.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetCachePQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Dim sbSQL As System.Text.StringBuilder
        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)
        Return DataMethods.grsGetDBRecordsetDirectCachePQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function

    ''' <summary>
    ''' Paging overloads without parameters; see grsGetDBRecordsetPageDirectPQ.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetPageDirect(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sQry As String) As Recordset
        Return grsGetDBRecordsetPageDirectPQ(oClientInfo, lPage, lPageSize, sQry, Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function grsGetDBRecordsetPageDirect(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Return grsGetDBRecordsetPageDirectPQ(oClientInfo, lPage, lPageSize, sQry, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Returns one page of sQry as a Recordset, with pages numbered from 1. When conditions allow,
    ''' the server cuts the page with OFFSET/FETCH. Otherwise the query is limited with TOP to the
    ''' end of the requested page, and the leading rows are skipped on the reader.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetPageDirectPQ(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oReader As System.Data.IDataReader = Nothing
        Dim lSkip As Integer
        Dim lCount As Integer
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As TimeSpan

        ' A negative page asks for every row. No TOP or OFFSET is added, and lPageSize is ignored.
        If lPage < 0 Then
            grsGetDBRecordsetPageDirectPQ = grsGetDBRecordsetDirectPQ(oClientInfo, sQry, oParams, nDataSource)
            Exit Function
        End If

        ' Page 0 is read as page 1, so the (lPage - 1) terms below are never negative.
        If lPage = 0 Then
            lPage = 1
        End If

        ' Use OFFSET / FETCH sytax for SQL Server >= 2012 (v11.x  SqlServer2012, 
        ' See also https://docs.microsoft.com/en-us/sql/t-sql/queries/select-order-by-clause-transact-sql
        '          https://www.mssqltips.com/sqlservertip/4343/sql-server-offset-and-fetch-options/
        Dim bUseOffsetFetchSyntax = False
        ' Trimming matters because the TOP rewrite looks at the first 7 or 16 characters, and
        ' leading whitespace would hide the SELECT keyword.
        sQry = wfSys.Tools.StringFunctions.Trim(sQry)
        ' Only the main data source is considered for OFFSET/FETCH. The global and system sources
        ' always use the TOP path.
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData Then
            ' Version 110 or higher is required; below that, the TOP path is used.
            If Not (oClientInfo.oClientProperties.lDatabaseVersion < 110) Then
                ' Both searches need a space on each side, so an ORDER BY preceded by a line break
                ' is not found and the TOP path is used. Comparing against the last FROM stops an
                ' ORDER BY inside a subquery before the main FROM from counting.
                Dim lOrderByPos As Integer = sQry.LastIndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase)
                Dim lFromPos As Integer = sQry.LastIndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                If lOrderByPos > lFromPos Then
                    ' only use if ORDER BY
                    bUseOffsetFetchSyntax = True
                End If
            End If
        End If

        If bUseOffsetFetchSyntax = True Then
            ' For example, page 3 of size 20 appends " OFFSET 40 ROWS FETCH NEXT 20 ROWS ONLY",
            ' which returns rows 41 to 60 of the ordered result.
            sQry &= " OFFSET " & (lPage - 1) * lPageSize & " ROWS FETCH NEXT " & lPageSize & " ROWS ONLY"
        Else
            ' Use TOP syntax otherwise
            If (dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sQry, 16)) = "SELECT DISTINCT ") Then
                ' The limit is lPage * lPageSize, e.g. 60 for page 3 of size 20, and the first 40
                ' of those rows are read past below. Right keeps the space after DISTINCT, so the
                ' keyword order stays valid.
                sQry = ("SELECT DISTINCT TOP " & lPage * lPageSize & dorrador.Sys.Tools.StringFunctions.Right(sQry, Len(sQry) - 15))
            ElseIf (dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sQry, 7)) = "SELECT ") Then
                ' "SELECT a FROM t" becomes "SELECT TOP 60 a FROM t". Text starting with neither
                ' prefix gets no limit, and its whole result is read up to the skipped rows.
                sQry = ("SELECT TOP " & lPage * lPageSize & dorrador.Sys.Tools.StringFunctions.Right(sQry, Len(sQry) - 6))
            End If
        End If


        Dim bNoLock As Boolean = False

        ' The Unicode rewrite and the SQL check run after TOP or OFFSET is added, so the
        ' written-in row counts are checked together with the query.
        sQry = msUnicode(oClientInfo, sQry)

        ' The optional row-goal hint lands after the OFFSET/FETCH clause when that path was
        ' chosen.
        If mbDisalbeRowGoalOptimizer(oClientInfo) Then
            sQry &= " OPTION (USE HINT('DISABLE_OPTIMIZER_ROWGOAL')) "
        End If
        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand()
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If
            oReader = oCmd.ExecuteReader()
            oCmd.Dispose()
        Catch ex As Exception
            gLogDBError(oClientInfo, "grsGetDBRecordsetPage", ex, sQry, oParams)
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oConn Is Nothing Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try

        ' Rows before the page are consumed one by one. If the result is shorter, Read returns
        ' False and the loop stops early, leaving the reader at its end.
        If bUseOffsetFetchSyntax = False Then
            If lPage > 1 Then
                lSkip = (lPage - 1) * lPageSize
                For lCount = 1 To lSkip
                    If oReader.Read = False Then Exit For
                Next
            End If
        End If

        ' On the OFFSET path the reader already starts at the first row of the page, so no rows
        ' are skipped.
        grsGetDBRecordsetPageDirectPQ = New Recordset(oReader)

        If Not oReader Is Nothing Then
            oReader.Dispose()
        End If

        If (wfSys.DataConnection.DBConnection.bIsPooled) Then
            If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                oConn.Close()
            End If
        End If

        ' Slow-query timing here includes the rows skipped on the reader.
        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If

    End Function

    Public Shared Function grsGetDBRecordsetPage(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetPagePQ(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetPagePQ(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Dim sbSQL As System.Text.StringBuilder
        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)
        Return DataMethods.grsGetDBRecordsetPageDirectPQ(oClientInfo, lPage, lPageSize, sbSQL.ToString(), oParams, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetPageFast(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sIndexField As String, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal sOrder As String, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetPageFastPQ(oClientInfo, lPage, lPageSize, sIndexField, sFields, sTable, sClause, Nothing, sOrder, nDataSource)
    End Function

    ''' <summary>
    ''' NOT IN paging, for servers or queries without OFFSET. Page 3 of size 20 gives "SELECT TOP 20
    ''' fields FROM t WHERE c AND id NOT IN (SELECT TOP 40 id FROM t WHERE c ORDER BY o) ORDER BY
    ''' o"; page 1 puts TOP 0 in the subquery and excludes nothing. WHERE is always written, so
    ''' sClause must not be empty (1=1 works). sIndexField must be unique, or pages can skip rows.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetPageFastPQ(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sIndexField As String, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal sOrder As String, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetDirectPQ(oClientInfo, String.Format("SELECT TOP {1} {3} FROM {4} WHERE {5} AND {2} NOT IN (SELECT TOP {0} {2} FROM {4} WHERE {5} ORDER BY {6}) ORDER BY {6}", (lPage - 1) * lPageSize, lPageSize, sIndexField, sFields, sTable, sClause, sOrder), oParams, nDataSource)
    End Function

    Public Shared Function gvntGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal vntDefault As Object = Nothing, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Object
        Return gvntGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, vntDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as an Object. No row gives vntDefault, or
    ''' DBNull.Value when no default was passed. A row holding SQL NULL also comes back as
    ''' DBNull.Value from ExecuteScalar, so callers cannot tell it from a missing row without a
    ''' default. The Double, Boolean and Date readers build on this method.
    ''' </summary>
    Public Shared Function gvntGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal vntDefault As Object = Nothing, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Object
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        ' For example, "Name", "Users", "ID=@id" gives "SELECT Name FROM Users WHERE ID=@id". An
        ' empty sTable allows a table-less expression such as "GETDATE()".
        sQry = "SELECT " & sField
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            ' A missing row falls back to vntDefault only when one was passed. Otherwise
            ' DBNull.Value is returned, so the typed wrappers can test the result with IsNull.
            If oDummy Is Nothing Then
                If Not (vntDefault Is Nothing) Then
                    gvntGetDBValuePQ = vntDefault
                Else
                    gvntGetDBValuePQ = System.DBNull.Value
                End If
            Else
                ' The slow-query check runs only when a value came back, so a slow query that
                ' finds no row is not logged.
                interval = DateTime.Now - dtStartTime
                If interval.TotalSeconds > LONGQUERYTIME Then
                    oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
                End If

                gvntGetDBValuePQ = oDummy
            End If

        Catch ex As System.Exception
            gLogDBError(oClientInfo, "gvntGetDBValue", ex, sQry, oParams)
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
            gvntGetDBValuePQ = Nothing
        End Try
    End Function

    Public Shared Function glGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Return glGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, lDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Integer scalar read. No row gives lDefault. Any value that did come back, including DBNull
    ''' for a NULL column, goes through glCInt, so lDefault does not cover NULL columns.
    ''' </summary>
    Public Shared Function glGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal lDefault As Integer = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Integer
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand = Nothing
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        sQry = "SELECT " & sField
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            interval = DateTime.Now - dtStartTime
            If interval.TotalSeconds > LONGQUERYTIME Then
                oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
            End If

            If oDummy Is Nothing Then
                glGetDBValuePQ = lDefault
            Else
                glGetDBValuePQ = wfSysTools.DataTypeFunctions.glCInt(oDummy)
            End If
        Catch ex As System.Exception
            gLogDBError(oClientInfo, "glGetDBValue", ex, sQry, oParams)
            ' oCmd is disposed here because the failure can happen before the Dispose in the Try,
            ' for example in SetParams or ExecuteScalar.
            If Not (oCmd Is Nothing) Then
                oCmd.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try
    End Function

    Public Shared Function gqGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal qDefault As Long = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Long
        Return gqGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, qDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Long counterpart of glGetDBValuePQ, using gqCLong for the conversion and qDefault for the
    ''' no-row case.
    ''' </summary>
    Public Shared Function gqGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal qDefault As Long = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Long
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand = Nothing
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        sQry = "SELECT " & sField
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            If oDummy Is Nothing Then
                Return qDefault
            Else
                Return wfSysTools.DataTypeFunctions.gqCLong(oDummy)
            End If
        Catch ex As System.Exception
            gLogDBError(oClientInfo, "gqGetDBValue", ex, sQry, oParams)
            If Not (oCmd Is Nothing) Then
                oCmd.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try
        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If
    End Function

    Public Shared Function gsGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Return gsGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, sDefault, nDataSource)
    End Function

    ''' <summary>
    ''' String scalar read. No row gives sDefault, and anything else, including DBNull, is converted
    ''' with gsCStr. It is the loader for both string caches.
    ''' </summary>
    Public Shared Function gsGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sDefault As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As String
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        sQry = "SELECT " & sField
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            interval = DateTime.Now - dtStartTime
            If interval.TotalSeconds > LONGQUERYTIME Then
                oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
            End If

            ' Only a missing row yields sDefault; the converted value is returned even when it is
            ' an empty string.
            If oDummy Is Nothing Then
                gsGetDBValuePQ = sDefault
            Else
                gsGetDBValuePQ = wfSysTools.DataTypeFunctions.gsCStr(oDummy)
            End If
        Catch ex As System.Exception
            gLogDBError(oClientInfo, "gsGetDBValue", ex, sQry, oParams)
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
            gsGetDBValuePQ = ""
        End Try
    End Function

    Public Shared Function gcGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal cDefault As Decimal = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Decimal
        Return gcGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, cDefault, nDataSource)
    End Function

    ''' <summary>
    ''' Decimal scalar read, converted with gcCCur. No row gives cDefault. It is the loader for
    ''' gcGetDBValueCachePQ.
    ''' </summary>
    Public Shared Function gcGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal cDefault As Decimal = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Decimal
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        sQry = "SELECT " & sField
        If sTable <> "" Then
            sQry = sQry & " FROM " & sTable
            Dim bNoLock As Boolean = False
        End If
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn)
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            If oDummy Is Nothing Then
                Return cDefault
            Else
                Return wfSysTools.DataTypeFunctions.gcCCur(oDummy)
            End If
        Catch ex As System.Exception
            gLogDBError(oClientInfo, "gcGetDBValue", ex, sQry, oParams)
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try
        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If

    End Function

    Public Shared Function gdGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal dDefault As Double = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Double
        Return gdGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, dDefault, nDataSource)
    End Function

    ''' <summary>
    ''' dDefault is boxed and passed as vntDefault. A boxed Double is never Nothing, so a missing
    ''' row yields dDefault, while a NULL column yields 0.
    ''' </summary>
    Public Shared Function gdGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal dDefault As Double = 0, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Double
        Dim oValue As Object
        oValue = gvntGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, dDefault, nDataSource)
        If wfSysTools.DataTypeFunctions.IsNull(oValue) Then
            Return 0
        Else
            Return CDbl(oValue)
        End If
    End Function

    Public Shared Function gbGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal bDefault As Boolean = False, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Return gbGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, bDefault, nDataSource)
    End Function

    ''' <summary>
    ''' A non-null value counts as true when glCInt gives anything other than 0, so 1 and -1 both
    ''' give True; NULL gives False.
    ''' </summary>
    Public Shared Function gbGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal bDefault As Boolean = False, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Dim oValue As Object
        oValue = gvntGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, bDefault, nDataSource)
        If wfSysTools.DataTypeFunctions.IsNull(oValue) Then
            Return False
        Else
            Return wfSysTools.DataTypeFunctions.glCInt(oValue) <> 0
        End If

    End Function

    Public Shared Function gdtGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal dtDefault As Date = Nothing, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Date
        Return gdtGetDBValuePQ(oClientInfo, sField, sTable, sClause, Nothing, dtDefault, nDataSource)
    End Function

    ''' <summary>
    ''' A Date default of Nothing is the zero Date value, and boxed it is not Nothing. A missing row
    ''' therefore returns that date through gdtCDate rather than DBNull.
    ''' </summary>
    Public Shared Function gdtGetDBValuePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal dtDefault As Date = Nothing, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Date
        Dim oValue As Object
        oValue = gvntGetDBValuePQ(oClientInfo, sField, sTable, sClause, oParams, dtDefault, nDataSource)
        Return wfSysTools.DataTypeFunctions.gdtCDate(oValue)
    End Function

    Public Shared Function gbDBExists(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Return gbDBExistsPQ(oClientInfo, sField, sTable, sClause, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Tests for a row using "SELECT TOP 1 sField". Any returned row counts, even one whose field
    ''' is NULL, because ExecuteScalar then gives DBNull rather than Nothing.
    ''' </summary>
    Public Shared Function gbDBExistsPQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Dim sQry As String
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oDummy As Object
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As New TimeSpan(0)

        sQry = "SELECT TOP 1 " & sField
        ' FROM is left out only when sField is "1" and sTable is blank. gbDBExists(ci, "1", "",
        ' "EXISTS (SELECT …)") therefore runs "SELECT TOP 1 1 WHERE EXISTS (…)".
        If sField <> "1" OrElse Not String.IsNullOrWhiteSpace(sTable) Then
            sQry = sQry & " FROM " & sTable
        End If
        Dim bNoLock As Boolean = False
        If sClause <> "" Then
            sQry = sQry & " WHERE " & sClause
        End If

        sQry = msUnicode(oClientInfo, sQry)

        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oDummy = oCmd.ExecuteScalar
            oCmd.Dispose()

            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If

            ' Only a result with no rows gives Nothing here.
            If oDummy Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As System.Exception
            gLogDBError(oClientInfo, "gbDBExists", ex, sQry, oParams)
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try
        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If
    End Function

    Public Shared Function gbDBExistsCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Return gbDBExistsCachePQ(oClientInfo, sField, sTable, sClause, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Session-cached existence test, keyed like the value caches but without a default. The
    ''' Boolean is stored as the strings "-1" and "0" and compared back to "-1". A false result is
    ''' cached as well, so a row added later is not seen while the entry remains.
    ''' </summary>
    Public Shared Function gbDBExistsCachePQ(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Boolean
        Dim sCacheKey As String
        Dim bValue As Boolean
        Dim sQueryCacheKey As String = msGetCacheKey(sClause, oParams)
        sCacheKey = sTable & "." & sField & "." & sQueryCacheKey & "." & nDataSource
        If (oClientInfo.oSessionCache.gbExistsValue("wfSysData", "gbDBExistsCache", sCacheKey)) Then
            Return oClientInfo.oSessionCache.gsGetValue("wfSysData", "gbDBExistsCache", sCacheKey, "") = "-1"
        End If
        bValue = gbDBExistsPQ(oClientInfo, sField, sTable, sClause, oParams, nDataSource)
        oClientInfo.oSessionCache.gbSetValue("wfSysData", "gbDBExistsCache", sCacheKey, If(bValue, "-1", "0"))
        Return bValue
    End Function

    Public Shared Function gfrsGetFastRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As FastRecordset
        Return gfrsGetFastRecordsetDirect(oClientInfo, sQry, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function gfrsGetFastRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Return gfrsGetFastRecordsetDirectPQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    Public Shared Function gfrsGetFastRecordsetDirectPQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams) As FastRecordset
        Return gfrsGetFastRecordsetDirectPQ(oClientInfo, sQry, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Same flow as grsGetDBRecordsetDirectPQ, but it produces a FastRecordset and wraps only
    ''' execution in a Try.
    ''' </summary>
    Public Shared Function gfrsGetFastRecordsetDirectPQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oReader As System.Data.IDataReader = Nothing
        Dim dtStartTime As DateTime = DateTime.Now
        Dim interval As TimeSpan

        Dim bNoLock As Boolean = False

        sQry = msUnicode(oClientInfo, sQry)

        ' Here the hint is added only when the lower-cased text contains " top ", so a TOP
        ' preceded by a line break or tab is not matched. And does not short-circuit, so the
        ' Contains test runs even when the setting is off.
        If mbDisalbeRowGoalOptimizer(oClientInfo) And sQry.ToLower.Contains(" top ") Then
            sQry &= " OPTION (USE HINT('DISABLE_OPTIMIZER_ROWGOAL')) "
        End If
        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sQry, oConn) 'oConn.CreateCommand()
        oCmd.CommandType = System.Data.CommandType.Text
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If

            oReader = oCmd.ExecuteReader
            oCmd.Dispose()

        Catch ex As Exception
            gLogDBError(oClientInfo, "gfrsGetFastRecordset", ex, sQry, oParams)
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not (oConn Is Nothing) Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try

        ' The FastRecordset takes its rows from the reader before the reader is disposed just
        ' below.
        gfrsGetFastRecordsetDirectPQ = New FastRecordset(oReader)

        If Not oReader Is Nothing Then
            oReader.Dispose()
        End If

        If (wfSys.DataConnection.DBConnection.bIsPooled) Then
            If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                oConn.Close()
            End If
        End If

        interval = DateTime.Now - dtStartTime
        If interval.TotalSeconds > LONGQUERYTIME Then
            oClientInfo.mLogEventDB("LongQuery " & interval.TotalSeconds & "s " & vbCrLf & sQry, 1, oParams)
        End If

    End Function

    Public Shared Function gfrsGetFastRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Return gfrsGetFastRecordsetPQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    ''' <summary>
    ''' Checks the group and order parts with bOrderPart True, like grsGetDBRecordsetPQ, before
    ''' assembling the statement.
    ''' </summary>
    Public Shared Function gfrsGetFastRecordsetPQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Dim sbSQL As System.Text.StringBuilder
        If Not gbCheckSQL(oClientInfo, sGroup, True) Then Return Nothing
        If Not gbCheckSQL(oClientInfo, sOrder, True) Then Return Nothing

        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)

        Return DataMethods.gfrsGetFastRecordsetDirectPQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function

    Public Shared Function gfrsGetFastRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As FastRecordset
        Return gfrsGetFastRecordsetDirectCache(oClientInfo, sQry, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function gfrsGetFastRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Return gfrsGetFastRecordsetDirectCachePQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' The session-cache logic of grsGetDBRecordsetDirectCachePQ applied to FastRecordset. It uses
    ''' its own cache name, so a Recordset and a FastRecordset for the same query are stored apart.
    ''' </summary>
    Public Shared Function gfrsGetFastRecordsetDirectCachePQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Dim frs As FastRecordset
        Dim bWasLocked As Boolean
        Dim sCacheKey As String = msGetCacheKey(sQry, oParams)

        If oClientInfo.oSessionCache.gbExistsValue("wfSysData", "GetFastRecordsetDirectCache", sCacheKey) Then
            frs = oClientInfo.oSessionCache.gvntGetValue("wfSysData", "GetFastRecordsetDirectCache", sCacheKey, Nothing)
            ' Only an unlocked entry is rewound and reused. A locked one makes this call run the
            ' query and return an uncached copy.
            If Not frs.bIsLocked Then
                frs.MoveFirst()
                frs.bIsLocked = True
                Return frs
            Else
                bWasLocked = True
            End If
        End If

        frs = gfrsGetFastRecordsetDirectPQ(oClientInfo, sQry, oParams, nDataSource)
        If Not bWasLocked Then
            oClientInfo.oSessionCache.gbSetValue("wfSysData", "GetFastRecordsetDirectCache", sCacheKey, frs)
            frs.bIsCached = True
            frs.bIsLocked = True
        End If
        Return frs
    End Function

    Public Shared Function gfrsGetFastRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Return gfrsGetFastRecordsetCachePQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function


    Public Shared Function gfrsGetFastRecordsetCachePQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Dim sbSQL As System.Text.StringBuilder
        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)

        Return gfrsGetFastRecordsetDirectCachePQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function


    Public Shared Function gfrsGetFastRecordsetDirectGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As FastRecordset
        Return gfrsGetFastRecordsetDirectGlobalCache(oClientInfo, sQry, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function gfrsGetFastRecordsetDirectGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Return gfrsGetFastRecordsetDirectGlobalCachePQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Global-memory-cache version, partitioned by database name as in gsGetDBValueGlobalCachePQ.
    ''' SyncLock on the cached object makes testing and setting bIsLocked one step, so two threads
    ''' that find the same unlocked entry cannot both take it. The thread that loses falls through
    ''' and queries its own copy.
    ''' </summary>
    Public Shared Function gfrsGetFastRecordsetDirectGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
        Dim frs As FastRecordset
        Dim bWasLocked As Boolean
        Dim sCacheKey As String = msGetCacheKey(sQry, oParams)
        Dim sDatabase As String
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceGlobal Then
            sDatabase = "wfGlobal"
        ElseIf nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceSystem Then
            sDatabase = "wfSystem"
        Else
            sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
        End If
        If oClientInfo.oGlobalMemoryCache.gbExistsValue(sDatabase, "wfSysData", "GetFastRecordsetDirectGlobalCache", sCacheKey) Then
            frs = oClientInfo.oGlobalMemoryCache.goGetValue(sDatabase, "wfSysData", "GetFastRecordsetDirectGlobalCache", sCacheKey, Nothing)
            SyncLock frs
                If Not frs.bIsLocked Then
                    frs.bIsLocked = True
                    frs.MoveFirst()
                    Return frs
                Else
                    bWasLocked = True
                End If
            End SyncLock
        End If

        ' On a miss, or when the entry was locked, the query runs outside any lock. Only the miss
        ' case stores the result.
        frs = gfrsGetFastRecordsetDirectPQ(oClientInfo, sQry, oParams, nDataSource)
        If Not bWasLocked Then
            oClientInfo.oGlobalMemoryCache.gbSetValue(sDatabase, "wfSysData", "GetFastRecordsetDirectGlobalCache", sCacheKey, frs)
            frs.bIsCached = True
            frs.bIsLocked = True
        End If
        Return frs
    End Function


    Public Shared Function gfrsGetFastRecordsetGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Return gfrsGetFastRecordsetGlobalCachePQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    Public Shared Function gfrsGetFastRecordsetGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As FastRecordset
        Dim sbSQL As System.Text.StringBuilder
        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)
        Return gfrsGetFastRecordsetDirectGlobalCachePQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, Optional ByVal sClause As String = "", Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Return grsGetDBRecordsetGlobalCachePQ(oClientInfo, sFields, sTable, sClause, Nothing, sGroup, sOrder, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, Optional ByVal sGroup As String = "", Optional ByVal sOrder As String = "", Optional ByVal nDataSource As PublicEnums.wfEnumDataSources = PublicEnums.wfEnumDataSources.wfDataSourceData) As Recordset
        Dim sbSQL As System.Text.StringBuilder
        sbSQL = msGetCompleteStatement(sFields, sTable, sClause, sGroup, sOrder)
        Return grsGetDBRecordsetDirectGlobalCachePQ(oClientInfo, sbSQL.ToString(), oParams, nDataSource)
    End Function

    Public Shared Function grsGetDBRecordsetDirectGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As Recordset
        Return grsGetDBRecordsetDirectGlobalCachePQ(oClientInfo, sQry, Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function grsGetDBRecordsetDirectGlobalCache(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Return grsGetDBRecordsetDirectGlobalCachePQ(oClientInfo, sQry, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Recordset version of the global-cache read. It uses the name "GetRecordsetDirectCache", like
    ''' the session variant, but in oGlobalMemoryCache under a database partition, so the two stores
    ''' do not collide.
    ''' </summary>
    Public Shared Function grsGetDBRecordsetDirectGlobalCachePQ(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Recordset
        Dim rs As Recordset
        Dim bWasLocked As Boolean
        Dim sCacheKey As String = msGetCacheKey(sQry, oParams)
        Dim sDatabase As String
        If nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceGlobal Then
            sDatabase = "wfGlobal"
        ElseIf nDataSource = wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceSystem Then
            sDatabase = "wfSystem"
        Else
            sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
        End If
        If oClientInfo.oGlobalMemoryCache.gbExistsValue(sDatabase, "wfSysData", "GetRecordsetDirectCache", sCacheKey) Then
            rs = oClientInfo.oGlobalMemoryCache.goGetValue(sDatabase, "wfSysData", "GetRecordsetDirectCache", sCacheKey, Nothing)
            SyncLock rs
                If Not rs.bIsLocked Then
                    rs.bIsLocked = True
                    rs.MoveFirst()
                    Return rs
                Else
                    bWasLocked = True
                End If
            End SyncLock
        End If

        rs = grsGetDBRecordsetDirectPQ(oClientInfo, sQry, oParams, nDataSource)
        If Not bWasLocked Then
            oClientInfo.oGlobalMemoryCache.gbSetValue(sDatabase, "wfSysData", "GetRecordsetDirectCache", sCacheKey, rs)
            rs.bIsCached = True
            rs.bIsLocked = True
        End If
        Return rs
    End Function

#Region "Stored Procedures"

    ''' <summary>
    ''' Retrieves a Recordset from a database by executing a stored procedure with parameters.
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sStoredProcName"></param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="iResult"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function grsGetDBRecordsetFromStoredProc(ByVal oClientInfo As ClientInfo, ByVal sStoredProcName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As PublicEnums.wfEnumDataSources, ByRef iResult As Int32) As Recordset
        Dim oConn As System.Data.IDbConnection = Nothing
        Dim oCmd As System.Data.IDbCommand
        Dim oReader As System.Data.IDataReader = Nothing
        Dim paramIndex As Int32

        ' The procedure name becomes the command text, and CommandType StoredProcedure makes the
        ' provider call it by name with the parameters below.
        oConn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sStoredProcName, oConn)
        oCmd.CommandType = System.Data.CommandType.StoredProcedure
        oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        ' add parameters to SQL command
        paramIndex = 0
        ' paramNames and paramValues are paired by position, so paramValues needs at least as many
        ' items as paramNames. A shorter array raises IndexOutOfRangeException, and extra values
        ' are ignored. The parameters are SqlClient parameters, so the command from GetCommand has
        ' to accept them.
        For Each paramName As String In paramNames
            oCmd.Parameters.Add(New System.Data.SqlClient.SqlParameter(paramName, paramValues(paramIndex)))
            paramIndex += 1
        Next

        ' add return value as a special parameter
        oCmd.Parameters.Add(moCreateSqlReturnValueParameter())

        Try
            oReader = oCmd.ExecuteReader()
            Try
                iResult = wfSysTools.DataTypeFunctions.glCInt(oCmd.Parameters(RETURN_VALUE_PARAMETERNAME))
            Catch
                ' A failure to read the return value is logged as a warning and the rows are still
                ' returned. iResult then keeps the value the caller passed in.
                oClientInfo.LogSysEvent("grsGetDBRecordsetFromStoredProc: RETURN_VALUE wrong!", wfSysTools.wfEnumEventLogEntryTypes.Warning)
            End Try
            oCmd.Dispose()
        Catch ex As Exception
            ' This path logs the procedure name but not the parameter values.
            oClientInfo.LogSysEvent("grsGetDBRecordsetFromStoredProc: " & vbCrLf & ex.Message & vbCrLf & " sStoredProcName: """ & sStoredProcName & """ ")
            If Not oReader Is Nothing Then
                oReader.Dispose()
            End If
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oConn Is Nothing Then
                    If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                        oConn.Close()
                    End If
                End If
            End If
            gThrowDBException(oClientInfo, ex)
        End Try

        ' The rows are copied into a Recordset before the reader is disposed and the connection
        ' closed under the usual pooled rule.
        grsGetDBRecordsetFromStoredProc = New Recordset(oReader)

        If Not oReader Is Nothing Then
            oReader.Dispose()
        End If

        If (wfSys.DataConnection.DBConnection.bIsPooled) Then
            If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                oConn.Close()
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns an Integer (Int32) by executing a SQL Scalar Function (e.g. "SELECT dbo.myScalarFunction()").
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sScalarFunctionName">Must be "[SCHEMA NAME].[SCALARFUNCTION NAME]" (case sensitive!)</param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="nDataSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function glGetDBValueFromDBFnc(ByVal oClientInfo As ClientInfo, ByVal sScalarFunctionName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources) As Integer
        ' The typed wrappers convert the result of goGetDBValueFromDBFnc with plain VB
        ' conversions. A value that cannot be converted raises an InvalidCastException to the
        ' caller, without going through gThrowDBException.
        Return CInt(goGetDBValueFromDBFnc(oClientInfo, sScalarFunctionName, paramNames, paramValues, nDataSource))
    End Function

    ''' <summary>
    ''' Returns a Decimal by executing a SQL Scalar Function (e.g. "SELECT dbo.myScalarFunction()").
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sScalarFunctionName">Must be "[SCHEMA NAME].[SCALARFUNCTION NAME]" (case sensitive!)</param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="nDataSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gcGetDBValueFromDBFnc(ByVal oClientInfo As ClientInfo, ByVal sScalarFunctionName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources) As Decimal
        ' Decimal form, converted with CDec.
        Return CDec(goGetDBValueFromDBFnc(oClientInfo, sScalarFunctionName, paramNames, paramValues, nDataSource))
    End Function

    ''' <summary>
    ''' Returns a Double by executing a SQL Scalar Function (e.g. "SELECT dbo.myScalarFunction()").
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sScalarFunctionName">Must be "[SCHEMA NAME].[SCALARFUNCTION NAME]" (case sensitive!)</param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="nDataSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gdGetDBValueFromDBFnc(ByVal oClientInfo As ClientInfo, ByVal sScalarFunctionName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources) As Double
        ' Double form, converted with CDbl.
        Return CDbl(goGetDBValueFromDBFnc(oClientInfo, sScalarFunctionName, paramNames, paramValues, nDataSource))
    End Function

    ''' <summary>
    ''' Returns a String by executing a SQL Scalar Function (e.g. "SELECT dbo.myScalarFunction()").
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sScalarFunctionName">Must be "[SCHEMA NAME].[SCALARFUNCTION NAME]" (case sensitive!)</param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="nDataSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gsGetDBValueFromDBFnc(ByVal oClientInfo As ClientInfo, ByVal sScalarFunctionName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources) As String
        ' String form, converted with CStr.
        Return CStr(goGetDBValueFromDBFnc(oClientInfo, sScalarFunctionName, paramNames, paramValues, nDataSource))
    End Function

    ''' <summary>
    ''' Returns an Object (any primitive data type) by executing a SQL Scalar Function (e.g. "SELECT dbo.myScalarFunction()").
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sScalarFunctionName">Must be "[SCHEMA NAME].[SCALARFUNCTION NAME]" (case sensitive!)</param>
    ''' <param name="paramNames"></param>
    ''' <param name="paramValues"></param>
    ''' <param name="nDataSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function goGetDBValueFromDBFnc(ByVal oClientInfo As ClientInfo, ByVal sScalarFunctionName As String, ByVal paramNames As String(), ByVal paramValues As Object(), ByVal nDataSource As wfSysData.PublicEnums.wfEnumDataSources) As Object
        ' VB Like with "*?.?*" needs at least one character, a dot, and at least one more
        ' character. "dbo.fnTotal" passes, while "fnTotal" or ".fnTotal" throws before the command
        ' is built.
        If Not sScalarFunctionName Like "*?.?*" Then
            Throw New Exception("sScalarFunctionName is not the expected format '[SCHEMA_NAME].[FUNCTION_NAME]' in goGetDBValueFromDBFnc().")
        End If
        Dim oConn As System.Data.IDbConnection = oClientInfo.oDataConn(oClientInfo, nDataSource)
        Dim oCmd As System.Data.IDbCommand
        Dim paramIndex As Int32
        Dim retVal As Object = Nothing

        oCmd = wfSys.DataConnection.DBConnection.GetCommand(sScalarFunctionName, oConn)
        ' The function is called as a stored-procedure command, so its result is expected through
        ' the ReturnValue parameter added below rather than as a row.
        oCmd.CommandType = System.Data.CommandType.StoredProcedure

        ' add parameters to SQL command
        paramIndex = 0
        ' Same positional pairing of names and values as in grsGetDBRecordsetFromStoredProc.
        For Each paramName As String In paramNames
            oCmd.Parameters.Add(New System.Data.SqlClient.SqlParameter(paramName, paramValues(paramIndex)))
            paramIndex += 1
        Next

        ' add return value as a special parameter
        oCmd.Parameters.Add(moCreateSqlReturnValueParameter())

        Try
            oCmd.ExecuteScalar()
            retVal = oCmd.Parameters(RETURN_VALUE_PARAMETERNAME)
        Catch ex As Exception
            oCmd.Dispose()
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If
            oClientInfo.LogSysEvent("goGetDBValueFromDBFnc: " & vbCrLf & ex.Message & vbCrLf & " sScalarFunctionName: """ & sScalarFunctionName & """")
            gThrowDBException(oClientInfo, ex)
        Finally
            oCmd.Dispose()
            If (wfSys.DataConnection.DBConnection.bIsPooled) Then
                If Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                    oConn.Close()
                End If
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Reads the session value Webportal/SQLQueries/DisableRowGoalOptimzier (default 0), which
    ''' decides whether readers append the DISABLE_OPTIMIZER_ROWGOAL hint. It is looked up on every
    ''' query.
    ''' </summary>
    Private Shared Function mbDisalbeRowGoalOptimizer(ByVal oClientInfo As wfSysData.ClientInfo) As Boolean
        If oClientInfo.oSessionCache.glGetValue("Webportal", "SQLQueries", "DisableRowGoalOptimzier", 0) = True Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Short form of msUnicode, used by every reader in this class.
    ''' </summary>
    Friend Shared Function msUnicode(ByVal oClientInfo As ClientInfo, ByVal sQry As String) As String
        Return msUnicode(oClientInfo, sQry, False)
    End Function

    ''' <summary>
    ''' Rewrites each SQL string literal as a Unicode literal by inserting N before its opening
    ''' quote, e.g. "Name='O''Brien'" becomes "Name=N'O''Brien'". The session flag
    ''' DataMethods/Unicode/NoReplace, when present, skips the rewrite for one call and is cleared
    ''' on the way, so it must be set right before the statement it is meant for.
    ''' </summary>
    Friend Shared Function msUnicode(ByVal oClientInfo As ClientInfo, ByVal sQry As String, ByVal bNoStrictCheck As Boolean) As String
        Dim sTmp As String
        Dim lApo As Integer
        Dim bInString As Boolean

        sTmp = sQry
        If oClientInfo.oSessionCache.gbExistsValue("DataMethods", "Unicode", "NoReplace") Then
            oClientInfo.oSessionCache.gbClearValue("DataMethods", "Unicode", "NoReplace")
        Else

            bInString = False
            ' The loop treats positions as 1-based, with 0 meaning no further quote.
            lApo = wfSysTools.StringFunctions.InStr(1, sTmp, "'", True)
            Do While lApo <> 0
                If bInString Then
                    ' Inside a literal, a quote followed by another quote is an escaped quote. The
                    ' position moves onto the second quote, so the next search starts after the
                    ' pair.
                    If wfSysTools.StringFunctions.Mid(sTmp, lApo + 1, 1) <> "'" Then
                        'closing ...
                        bInString = False
                    Else
                        'escaped quote, don't change bInString
                        lApo = lApo + 1
                    End If
                Else
                    'opening
                    sTmp = wfSysTools.StringFunctions.Left(sTmp, lApo - 1) & "N" & _
                           wfSysTools.StringFunctions.Mid(sTmp, lApo)
                    ' After N is inserted, the opening quote has moved one place right, so lApo is
                    ' advanced onto it. For "a='x'", the quote at 3 becomes "a=N'x'" with lApo 4,
                    ' and the next search from 5 finds the closing quote at 6.
                    lApo = lApo + 1
                    bInString = True
                End If
                ' The next search starts one past lApo, which is now the closing quote, the second
                ' quote of an escaped pair, or the shifted opening quote.
                lApo = wfSysTools.StringFunctions.InStr(lApo + 1, sTmp, "'", True)
            Loop
        End If
        ' The check runs on sQry as received, not on the rewritten text.
        If Not gbCheckSQL(oClientInfo, sQry, False) Then
            Return ""
        End If

        Return sTmp
    End Function

    ''' <summary>
    ''' Strips the contents of string literals, then looks for comment markers, a list of system
    ''' procedure and login names, stacked statements, and keywords right after a literal. When
    ''' something is found and oClientInfo is given, the SQLSyntaxCheckLevel setting decides what
    ''' happens. Below 2000 the text is logged. Below 999 an exception is thrown. At 999 or above
    ''' the method returns True. Every path that does not throw returns True.
    ''' </summary>
    Public Shared Function gbCheckSQL(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal bOrderPart As Boolean) As Boolean
        ' check for illegal SQL commands
        ' if found: Disconnect Client and return with FALSE

        Dim sqc() As Char
        Dim sqs As FastString
        Dim lC As Char
        Dim lCount, lMax As Integer
        Dim StillInString As Boolean
        Dim bIllegalSQL As Boolean
        Dim sCleanSQL As String
        Dim sSQLupper As String

        Dim bStringTerminated As Boolean

        ' Empty text, or Nothing (which VB compares equal to ""), passes at once.
        If sSql = "" Then Return True 'Nothing                                          - ok

        sqc = sSql.ToCharArray
        sqs = New FastString

        'Strings, Strings and Comments Filter out
        lCount = 0
        lMax = sqc.Length
        StillInString = False
        ' Literal contents are dropped but both quotes are kept, so "x='a--b' AND y='c'" becomes
        ' "x='' AND y=''". A doubled quote inside a literal is skipped as content. Every literal
        ' therefore becomes '' in the cleaned text, which the "''SELECT"-style tests below rely
        ' on.
        Do While lCount < lMax
            lC = sqc(lCount)
            If CStr(lC) = "'" Then
                If StillInString Then
                    If lCount + 1 < lMax Then
                        If CStr(sqc(lCount + 1)) = "'" Then
                            'raise lcount, stay in string 'It''s'
                            lCount = lCount + 1
                        Else
                            'close string
                            sqs.bAppend(lC)
                            StillInString = False
                        End If
                    Else
                        'close string
                        sqs.bAppend(lC)
                        StillInString = False
                    End If
                Else
                    sqs.bAppend(lC)
                    StillInString = True
                End If
            Else
                If Not StillInString Then
                    sqs.bAppend(lC)
                End If
            End If
            lCount = lCount + 1
        Loop

        bStringTerminated = False
        ' A literal left open at the end marks the text as illegal. This flag is also used later
        ' to throw without logging the client off.
        If StillInString Then
            bStringTerminated = True
            bIllegalSQL = True
        End If

        ' sCleanSQL keeps the original spacing and case. sSQLupper is the normalized copy used for
        ' keyword searches.
        sCleanSQL = sqs.sString
        ' The upper-case copy has all spaces removed, so "'' select" and "''SELECT" match alike.
        ' Tabs and line breaks are not removed.
        sSQLupper = wfSysTools.StringFunctions.Replace(sCleanSQL, " ", "", True)
        sSQLupper = wfSysTools.StringFunctions.UCase(sSQLupper)

        ' Comment markers are searched in the cleaned text, so "--" inside a literal is ignored.
        ' Below check level 10, any "--" is illegal; from 10 up, only "--" directly followed by a
        ' quote is. The level is looked up only when a marker is present.
        If wfSysTools.StringFunctions.InStr(-1, sCleanSQL, "--", True) > 0 Then
            If (mlGetSQLCheckLevel(oClientInfo) < 10) Then
                bIllegalSQL = True
            Else
                If wfSysTools.StringFunctions.InStr(-1, sCleanSQL, "--'", True) > 0 Then
                    'In New Filter there's only looking for -- at the end of the string + "'"
                    bIllegalSQL = True
                End If
            End If
        End If
        If wfSysTools.StringFunctions.InStr(-1, sCleanSQL, "/*", True) > 0 Then
            If (mlGetSQLCheckLevel(oClientInfo) < 10) Then
                bIllegalSQL = True
            Else
                If wfSysTools.StringFunctions.InStr(-1, sCleanSQL, "/*'", True) > 0 Then
                    'In New Filter there's only looking for /* at the end of the string
                    bIllegalSQL = True
                End If
            End If
        End If
        ' These names are searched in the space-free, upper-case text, so neither spacing nor
        ' letter case hides them.
        If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "XP_CMDSHELL", True) > 0 Then
            bIllegalSQL = True
        End If
        If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "SYS.SQL_LOGINS", True) > 0 Then
            bIllegalSQL = True
        End If
        If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "XP_DIRTREE", True) > 0 Then
            bIllegalSQL = True
        End If
        If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "XP_EXECUTESQL", True) > 0 Then
            bIllegalSQL = True
        End If

        ' For group and order parts, a semicolon is illegal unless the first one is the last
        ' character: "Name;" passes and "Name;DROP TABLE t" fails. A keyword right after a
        ' literal, such as "''SELECT", is illegal too.
        If bOrderPart Then
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, ";", True) > 0 Then
                If wfSysTools.StringFunctions.InStr(-1, sSQLupper, ";", True) < wfSysTools.StringFunctions.Len(sSQLupper) Then
                    bIllegalSQL = True
                End If
            End If

            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''SELECT", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''DELETE", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''DROP", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''ALTER", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''EXEC", True) > 0 Then
                bIllegalSQL = True
            End If
        End If

        ' Full statements beginning with SELECT get the same semicolon and literal-keyword tests.
        ' Statements starting with anything else skip them.
        If wfSysTools.StringFunctions.Left(sSQLupper, 6) = "SELECT" Then
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, ";", True) > 0 Then
                If wfSysTools.StringFunctions.InStr(-1, sSQLupper, ";", True) < wfSysTools.StringFunctions.Len(sSQLupper) Then
                    bIllegalSQL = True
                End If
            End If
            ' there's an old legal Webportal Situation in the view view88ArtikelNotizList !!
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''SELECT", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''DELETE", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''DROP", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''ALTER", True) > 0 Then
                bIllegalSQL = True
            End If
            If wfSysTools.StringFunctions.InStr(-1, sSQLupper, "''EXEC", True) > 0 Then
                bIllegalSQL = True
            End If
        End If

        ' Without oClientInfo, nothing further happens: the text is neither logged nor rejected.
        If bIllegalSQL Then
            If Not (oClientInfo Is Nothing) Then
                Dim lSQLCheckLevel As Integer = mlGetSQLCheckLevel(oClientInfo)

                ' Texts mentioning ErrorLogDB are not logged, and at level 2000 or above nothing
                ' is logged.
                If wfSysTools.StringFunctions.InStr(-1, sSql, "ErrorLogDB", False) = 0 Then
                    If lSQLCheckLevel < 2000 Then
                        oClientInfo.LogSysEvent("Possible Illegal SQL-Statement found: " & sSql)
                    End If
                End If
                ' Below 999 the call throws. The client is logged off first unless a literal was
                ' left open.
                If lSQLCheckLevel < 999 Then
                    If Not bStringTerminated Then
                        ClientLogin.gbLogoff(oClientInfo)
                    End If
                    ' The exception text is fixed and does not include the SQL.
                    Throw New System.Exception("Illegal Database Command - Connection closed")
                End If
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Reads SettingValue for SQLSyntaxCheckLevel from tsSettings on the global source through
    ''' glGetDBValue, on each call; without oClientInfo the level is 0. That lookup passes its own
    ''' text through msUnicode and gbCheckSQL. The text holds no comment marker and nothing illegal,
    ''' so the nested check does not ask for the level again.
    ''' </summary>
    Private Shared Function mlGetSQLCheckLevel(oClientInfo As ClientInfo) As Integer
        If oClientInfo Is Nothing Then Return 0
        Return glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SQLSyntaxCheckLevel'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
    End Function
#Region "private Methods"
    ''' <summary>
    ''' Joins the parts into "SELECT fields FROM table [WHERE …] [GROUP BY …] [ORDER BY …]", leaving
    ''' out each optional clause whose part is empty. FROM is always written, so sTable must not be
    ''' empty. For example, ("ID, Name", "Users", "Active=1", "", "Name") gives "SELECT ID, Name
    ''' FROM Users WHERE Active=1 ORDER BY Name".
    ''' </summary>
    Private Shared Function msGetCompleteStatement(sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As System.Text.StringBuilder
        Dim sbSql As New Text.StringBuilder("SELECT ")
        sbSql.Append(sFields)
        sbSql.Append(" FROM ")
        sbSql.Append(sTable)
        If sClause <> "" Then
            sbSql.Append(" WHERE ")
            sbSql.Append(sClause)
        End If
        If sGroup <> "" Then
            sbSql.Append(" GROUP BY ")
            sbSql.Append(sGroup)
        End If
        If sOrder <> "" Then
            sbSql.Append(" ORDER BY ")
            sbSql.Append(sOrder)
        End If

        Return sbSql
    End Function

    ''' <summary>
    ''' Create a return value param for an SQL DbCommand.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Note: The SQL parameter [RETURN_VALUE_PARAMETERNAME]</remarks>
    Private Shared Function moCreateSqlReturnValueParameter() As System.Data.SqlClient.SqlParameter
        ' The return-value parameter is typed Int because a stored procedure's return value is an
        ' integer. Both stored-procedure methods add it after the caller's parameters and look it
        ' up by RETURN_VALUE_PARAMETERNAME.
        Dim sqlParamName As System.Data.SqlClient.SqlParameter

        sqlParamName = New System.Data.SqlClient.SqlParameter(RETURN_VALUE_PARAMETERNAME, System.Data.SqlDbType.Int)
        ' With Direction ReturnValue, the provider fills this parameter from the procedure's
        ' RETURN rather than sending it as an argument.
        sqlParamName.Direction = System.Data.ParameterDirection.ReturnValue

        Return sqlParamName
    End Function


    ''' <summary>
    ''' Create return value for the Cache-Manager
    ''' </summary>
    ''' <param name="sQry">The SQL-String</param>
    ''' <param name="oPQ">The QueryParams object to get the Params from</param>
    ''' <returns></returns>
    ''' <remarks>Gnerates a string like:
    ''' "SELECT StorageLocationCode FROM Inventory  (@productIdent..NVarchar..x3919x5389x2746x1677x)"
    ''' with the ParamValues</remarks>
    Private Shared Function msGetCacheKey(ByVal sQry As String, oPQ As QueryParams) As String
        ' Without parameters, the query text itself is the key. With parameters,
        ' QueryParams.sGetCacheKey folds the values in, so the same text with different bound
        ' values gives different keys.
        If oPQ Is Nothing Then Return sQry
        Return oPQ.sGetCacheKey(sQry)
    End Function
#End Region
#Region "Exception and log definitions/Error 500"
    ' Set while the setting is read below: a failure of that lookup comes back here and must not read it again.
    <ThreadStatic> Private Shared mbReadingShowDatabaseErrors As Boolean

    ''' <summary>
    ''' Turns a database exception into the exception the caller sees, and throws in every case.
    ''' When the global setting ShowDatabaseErrors is non-zero, the original exception is rethrown.
    ''' Otherwise a fixed bilingual message is thrown, prefixed with "(LogID:n) " when the session
    ''' holds a positive last error-log ID, e.g. "(LogID:42) …".
    ''' </summary>
    Public Shared Sub gThrowDBException(ByVal oClientInfo As ClientInfo, ByVal ex As System.Exception)
        Dim bThrowException As Boolean = False
        Dim sMessage As String
        ' If the lookup fails, the nested call made through glGetDBValue finds the flag set, skips
        ' the lookup and throws the generic message. The empty Catch swallows that, so the outer
        ' call keeps bThrowException False and also throws the generic message.
        If Not mbReadingShowDatabaseErrors Then
            mbReadingShowDatabaseErrors = True
            Try
                ' Any non-zero SettingValue selects the original exception; the setting is read
                ' again on every call.
                Dim lSPsetting As Integer = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='ShowDatabaseErrors'", 0, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
                If lSPsetting <> 0 Then bThrowException = True
            Catch ex2 As Exception
            Finally
                mbReadingShowDatabaseErrors = False
            End Try
        End If

        If bThrowException Then
            ' The original exception object is rethrown, so the caller sees the real database
            ' message.
            Throw ex
        Else
            sMessage = "Es ist ein Fehler bei einer Datenbank-Abfrage aufgetreten. Bitte prüfen Sie die Ereignisanzeige auf dem Server. A database access error occured, please check the eventlog on the server."
            If Not oClientInfo Is Nothing Then
                ' The ID comes from the session entry ClientSession/ErrorLog/LastLogID. A value of
                ' 0, or a missing entry, leaves the message without a prefix.
                Dim lLogID As Integer = oClientInfo.oSessionCache.glGetValue("ClientSession", "ErrorLog", "LastLogID", 0)
                If lLogID > 0 Then sMessage = "(LogID:" & lLogID & ") " & sMessage
            End If
            Throw New Exception(sMessage)
        End If
    End Sub

    Public Shared Sub gLogDBError(ByVal oClientInfo As ClientInfo, ByVal sPrefix As String, ByVal ex As System.Exception, ByVal sQry As String, ByVal oQP As QueryParams)
        Dim sMessage As String
        sMessage = sQry
        If Not oQP Is Nothing Then
            sMessage = sMessage & vbCrLf
            Dim Param As QueryParam
            For Each Param In oQP.oParams
                sMessage = sMessage & vbCrLf & "@" & Param.sName & ": " & wfSysTools.DataTypeFunctions.gsCStr(Param.oValue)
            Next

        End If
        oClientInfo.LogSysEvent(sPrefix & ": " & vbCrLf & ex.Message & vbCrLf & vbCrLf & sMessage & vbCrLf)
    End Sub


#End Region
End Class
