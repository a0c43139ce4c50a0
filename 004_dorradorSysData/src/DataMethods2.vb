Imports dorrador.Sys.DataConnection
Imports dorrador.Sys.Tools
Imports System.Data.SqlClient

''' <summary>
''' Dieses Modul beinhaltet die DB-Zugriffsmethoden, die vorwiegend aus der LogikComponente eingesetzt werden.
''' </summary>
''' <remarks>
''' Dieses Modul beinhaltet die DB-Zugriffsmethoden, die vorwiegend aus der LogikComponente eingesetzt werden.
''' </remarks>
Public Class DataMethods2

    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf der Detaildatenbank von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensaetze.
    ''' </returns>
    ''' <remarks>
    ''' <br />   
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo,"UPDATE PEMA SET FEDATEN='XXX'"</pre>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo,"INSERT INTO PEMATAB VALUES (3,7000,'Test','1995-01-17',7000,56,1,3,'1','','0.00','1','0.00','','0.00','1','','0.00','1','6.00','13.00','13.00','14.00','")</pre>
    ''' </remarks>
    Public Shared Function glDBExecute(ByVal oClientInfo As ClientInfo, ByVal sCommand As String) As Integer
        ' Defaults to wfDataSourceData.
        Return glDBExecute(oClientInfo, sCommand, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    '''Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <br />
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo, "UPDATE PEMA SET FEDATEN='XXX'",wfDataSourceDetail </pre>
    ''' </remarks>
    Public Shared Function glDBExecute(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' By default, duplicate-key errors are reported and rethrown.
        Return glDBExecute(oClientInfo, sCommand, nDataSource, False)
    End Function

    Public Shared Function glDBExecute(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal nDataSource As PublicEnums.wfEnumDataSources, ByVal bIgnorePKError As Boolean) As Integer
        ' Nothing means no parameters are bound; the text runs as given.
        Return glDBExecutePQ(oClientInfo, sCommand, Nothing, nDataSource, bIgnorePKError)
    End Function


    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf der Detaildatenbank von oClientInfo aus.<br />
    ''' Im Gegensatz zu glDBExecute() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    '''Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>Verwenden Sie für Filterbefehle und Ausdrücke der Form VARIABEL1, VARIABLE2... für die Variablen in dieser Methode die Konstanten wfFilterVariable1 bis wfFilterVariable20.<br />
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo,"UPDATE PEMA SET FEDATEN='XXX'"</pre>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo,"INSERT INTO PEMATAB VALUES (3,7000,'Test','1995-01-17',7000,56,1,3,'1','','0.00','1','0.00','','0.00','1','','0.00','1','6.00','13.00','13.00','14.00','")</pre>
    ''' </remarks>
    Public Shared Function glDBExecutePQ(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal oParams As QueryParams) As Integer
        Return glDBExecutePQ(oClientInfo, sCommand, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus.<br />
    ''' Im Gegensatz zu glDBExecute() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    '''Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>Verwenden Sie für Filterbefehle und Ausdrücke der Form VARIABEL1, VARIABLE2... für die Variablen in dieser Methode die Konstanten wfFilterVariable1 bis wfFilterVariable20.<br />
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecute oClientInfo, "UPDATE PEMA SET FEDATEN='XXX'",wfDataSourceDetail </pre>
    ''' </remarks>
    Public Shared Function glDBExecutePQ(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Return glDBExecutePQ(oClientInfo, sCommand, oParams, nDataSource, False)
    End Function

    ''' <summary>
    ''' Core of the glDBExecute, glDBDelete and glDBUpdate overloads. It runs the text on the
    ''' client's connection for nDataSource inside its open transaction and returns the affected row
    ''' count. Connection release, duplicate-key reporting, logging and rethrow all happen here.
    ''' </summary>
    Public Shared Function glDBExecutePQ(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources, ByVal bIgnorePKError As Boolean) As Integer
        Dim cnn As IDbConnection = Nothing
        Dim oCmd As IDbCommand
        Try
            cnn = oClientInfo.oDataConn(oClientInfo, nDataSource)
            ' The converted text, not sCommand as passed in, is what runs. Parameters bound later
            ' by SetParams do not pass through this conversion.
            sCommand = DataMethods.msUnicode(oClientInfo, sCommand)
            oCmd = DBConnection.GetCommand(sCommand, cnn)
            oCmd.CommandType = CommandType.Text
            ' The command joins whatever transaction is open for this client and data source.
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command carries that transaction. Every command built on this connection
            ' therefore needs this assignment.
            oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)
            If Not oParams Is Nothing Then
                ' Placeholders in the command text are filled from oParams only after the command
                ' exists. With Nothing, the text runs exactly as converted above.
                oParams.SetParams(oCmd)
            End If
            ' ExecuteNonQuery gives the rows affected by INSERT, UPDATE or DELETE, and -1 for
            ' other statements.
            glDBExecutePQ = oCmd.ExecuteNonQuery()
            oCmd.Dispose()
            ' A pooled connection is closed only when no transaction is open. SqlConnection.Close
            ' rolls back a pending transaction, so closing it inside one would discard the
            ' caller's work. A connection that is not pooled is never closed here.
            If DBConnection.bIsPooled And Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
        Catch ex As Exception
            ' cnn is still Nothing here when getting the connection failed, hence the extra check
            ' compared with the success path.
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
			' A duplicate key is recognised only by the text "PRIMARY KEY" in the exception
			' message, not by an error number. Any other exception whose message contains that
			' text takes the same path.
			If StringFunctions.InStr(1, ex.Message, "PRIMARY KEY", False) > 0 Then
				If bIgnorePKError Then
					' With bIgnorePKError set, a duplicate key returns 0. That is the same value
					' as a statement that matched no rows. The error is then not logged, not added
					' to oErrors and not rethrown. The line above has already closed a pooled
					' connection by the time this rule applies.
					Return 0
				Else
					' Error 3631 is recorded before the exception is rethrown. Callers can read
					' oErrors to tell a duplicate key from other database errors.
					oClientInfo.oErrors.bAdd(3631, "PrimaryKey", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
				End If
			End If
            ' Every overload that ends here logs under the name "glDBExecute". If the failure came
            ' after msUnicode, sCommand holds the converted text rather than the text the caller
            ' passed.
            DataMethods.gLogDBError(oClientInfo, "glDBExecute", ex, sCommand, oParams)
            ' No statement follows this call. If it returns instead of throwing, the function
            ' result stays at its default of 0.
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function


    ''' <summary>
    ''' Macht dasselbe wie glDBExecute, aber mit Angabe eines TimeOuts. Dieser wird direkt an das SQL Command weitergegeben.
    ''' <br/>Diese Funktion ist vorwiegend für die Reorganisationen gedacht.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <param name="lTimeOut">Timeout in Sekunden</param>
    ''' <returns>Anzahl der von der Datenbank zurückgegebenen Datensätze.</returns>
    ''' <remarks></remarks>
    Public Shared Function glDBExecuteTimeout(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal nDataSource As PublicEnums.wfEnumDataSources, ByVal lTimeOut As Integer) As Integer
        ' No parameters are bound.
        Return glDBExecuteTimeoutPQ(oClientInfo, sCommand, Nothing, nDataSource, lTimeOut)
    End Function

    ''' <summary>
    ''' Macht dasselbe wie glDBExecute, aber mit Angabe eines TimeOuts. Dieser wird direkt an das SQL Command weitergegeben.
    ''' Im Gegensatz zu glDBExecuteTimeout() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <param name="lTimeOut">Timeout in Sekunden</param>
    ''' <returns>Anzahl der von der Datenbank zurückgegebenen Datensätze.</returns>
    ''' <remarks>Verwenden Sie für Filterbefehle und Ausdrücke der Form VARIABEL1, VARIABLE2... für die Variablen in dieser Methode die Konstanten wfFilterVariable1 bis wfFilterVariable20.</remarks>
    Public Shared Function glDBExecuteTimeoutPQ(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources, ByVal lTimeOut As Integer) As Integer
        ' Same steps as glDBExecutePQ, plus a per-command timeout and no option to ignore
        ' duplicate keys. Here the error is logged before the connection is closed, the reverse of
        ' glDBExecutePQ.
        Dim cnn As IDbConnection = Nothing
        Dim oCmd As IDbCommand
        Try
            cnn = oClientInfo.oDataConn(oClientInfo, nDataSource)
            sCommand = DataMethods.msUnicode(oClientInfo, sCommand)
            oCmd = DBConnection.GetCommand(sCommand, cnn)
            oCmd.CommandType = CommandType.Text
            ' lTimeOut is in seconds. In ADO.NET, 0 waits without limit and a negative value is
            ' rejected with an ArgumentException.
            oCmd.CommandTimeout = lTimeOut
            oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)
            If oParams IsNot Nothing Then
                oParams.SetParams(oCmd)
            End If
            glDBExecuteTimeoutPQ = oCmd.ExecuteNonQuery()
            oCmd.Dispose()
            If DBConnection.bIsPooled And Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
        Catch ex As Exception
            DataMethods.gLogDBError(oClientInfo, "glDBExecuteTimeout", ex, sCommand, oParams)
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
            ' A duplicate key always records error 3631 and is rethrown; this path has no way to
            ' ignore it.
            If StringFunctions.InStr(1, ex.Message, "PRIMARY KEY", False) > 0 Then oClientInfo.oErrors.bAdd(3631, "PrimaryKey", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function

    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus und ignoriert die laufende Transaktion.<br />
    ''' ACHTUNG: Es wird empfohlen, diesen Aufruf ausserhalb der Geschaeftslogikkomponenten einzusetzen!
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    '''Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' Führt ein INSERT, UPDATE oder DELETE auf der Detaildatenbank von oClientInfo aus und ignoriert die laufende Transaktion.<br />
    ''' ACHTUNG: Es wird empfohlen, diesen Aufruf ausserhalb der Geschaeftslogikkomponenten einzusetzen!
    ''' <br />
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecuteNoTrans oClientInfo, "UPDATE PEMA SET FEDATEN='XXX'",wfDataSourceDetail</pre></remarks>
    Public Shared Function glDBExecuteNoTrans(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' Runs outside the client's transaction, with no parameters.
        Return glDBExecuteNoTransPQ(oClientInfo, sCommand, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Führt ein INSERT, UPDATE oder DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus und ignoriert die laufende Transaktion.
    ''' Im Gegensatz zu glDBExecuteNoTrans() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' <br/>ACHTUNG: Es wird empfohlen, diesen Aufruf ausserhalb der Geschaeftslogikkomponenten einzusetzen!
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sCommand">SQL-Kommando, das ausgeführt wird.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    '''Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>Verwenden Sie für Filterbefehle und Ausdrücke der Form VARIABEL1, VARIABLE2... für die Variablen in dieser Methode die Konstanten wfFilterVariable1 bis wfFilterVariable20.<br />
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBExecuteNoTrans oClientInfo, "UPDATE PEMA SET FEDATEN='XXX'",wfDataSourceDetail</pre></remarks>
    Public Shared Function glDBExecuteNoTransPQ(ByVal oClientInfo As ClientInfo, ByVal sCommand As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' The statement runs on the connection from cnnNoTr, and no transaction is ever assigned
        ' to the command. The work is therefore not tied to the transaction from oTrn that the
        ' other methods use.
        Dim cnn As IDbConnection = Nothing
        Dim oCmd As IDbCommand
        Try
            cnn = oClientInfo.oDataConn.cnnNoTr(oClientInfo, nDataSource)
            sCommand = DataMethods.msUnicode(oClientInfo, sCommand)
            oCmd = DBConnection.GetCommand(sCommand, cnn)
            oCmd.CommandType = CommandType.Text
            If Not oParams Is Nothing Then
                oParams.SetParams(oCmd)
            End If
            glDBExecuteNoTransPQ = oCmd.ExecuteNonQuery()
            oCmd.Dispose()
            ' This command carries no transaction, so a pooled connection is closed after every
            ' call, unlike in the transactional methods.
            If DBConnection.bIsPooled Then cnn.Close()
        Catch ex As Exception
            ' cnn is Nothing if cnnNoTr itself failed.
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing Then cnn.Close()
            DataMethods.gLogDBError(oClientInfo, "glDBExecuteNoTrans", ex, sCommand, oParams)
            ' There is no duplicate-key ignore option here; error 3631 is recorded and the
            ' exception rethrown.
            If StringFunctions.InStr(1, ex.Message, "PRIMARY KEY", False) > 0 Then oClientInfo.oErrors.bAdd(3631, "PrimaryKey", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function
    ''' <summary>
    ''' Führt ein DELETE auf der Detaildatenbank von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDelete oClientInfo, "PEMA", "PENR=1 And AUFTNR='A-1' "</pre>
    ''' </remarks>
    ''' <summary>Deletes every row of the table on the data database.</summary>
    Public Shared Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String) As Integer
        Return glDBDelete(oClientInfo, sTable, "")
    End Function
    Public Shared Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String) As Integer
        Return glDBDelete(oClientInfo, sTable, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function
    ''' <summary>
    ''' Führt ein DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDelete oClientInfo, "PEMA", "PENR=1 And AUFTNR='A-1' " ,wfDataSourceDetail</pre>
    ''' </remarks>
    Public Shared Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Return glDBDeletePQ(oClientInfo, sTable, sClause, Nothing, nDataSource)
    End Function

    ''' <summary>
    ''' Führt ein DELETE-JOIN aus
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <param name="sDeleteTableName">Die Namen der Tabellen oder Formulierungen, aus denen die zu entfernenden Zeilen stammen. Lassen Sie diesen Parameter leer, wenn das Ergebnis des Delete-Join-Statements ein einzelner Datensatz ist, bei dem nicht zu erkennen ist, welche Tabelle gelöscht werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDelete(oClientInfo,"FATEXPO JOIN FABARCODE ON FXA_EAN=FBC_BARC","FBC_BEZ='XYZ'",'FATEXPO')</pre>
    ''' </remarks>
    Public Shared Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal sDeleteTableName As String) As Integer
        ' The type of the fourth argument selects the overload. A data-source value picks the
        ' plain delete, and a String picks this join form with sDeleteTableName.
        Return glDBDelete(oClientInfo, sTable, sClause, sDeleteTableName, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Führt ein DELETE-JOIN aus
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <param name="sDeleteTableName">Die Namen der Tabellen oder Formulierungen, aus denen die zu entfernenden Zeilen stammen. Lassen Sie diesen Parameter leer, wenn das Ergebnis des Delete-Join-Statements ein einzelner Datensatz ist, bei dem nicht zu erkennen ist, welche Tabelle gelöscht werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDelete(oClientInfo,"FATEXPO JOIN FABARCODE ON FXA_EAN=FBC_BARC","FBC_BEZ='XYZ'",'FATEXPO',wfDataSourceData)</pre>
    ''' </remarks>
	Public Shared Function glDBDelete(ByVal oClientInfo as ClientInfo, ByVal sTable as String, byval sClause as String, ByVal sDeleteTableName as String, ByVal nDataSource as PublicEnums.wfEnumDataSources) As Integer
		Return glDBDeletePQ(oClientInfo, sTable, sClause, sDeleteTableName, Nothing, nDataSource)
	End Function

    ''' <summary>
    ''' Führt ein DELETE auf der Detaildatenbank von oClientInfo aus.
    ''' Im Gegensatz zu glDBDelete() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDeletePQ oClientInfo, "PEMA", "PENR=?" , New Object(){oClientInfo.ifValue("@WhereMandant","1234")}</pre>
    ''' </remarks>
    Public Shared Function glDBDeletePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams) As Integer
        Return glDBDeletePQ(oClientInfo, sTable, sClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Führt ein DELETE auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' Im Gegensatz zu glDBDelete() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, von der Datensätze gelöscht werden.</param>
    ''' <param name="sClause">Condition, die den Löschvorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBDeletePQ oClientInfo, "PEMA", "PENR=?" , New Object(){oClientInfo.ifValue("@WhereMandant","1234")}, wfDataSourceDetail </pre>
    ''' </remarks>
    Public Shared Function glDBDeletePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
		' An empty delete target produces a plain DELETE FROM.
		Return glDBDeletePQ(oClientInfo, sTable, sClause, "", oParams, nDataSource)

    End Function

    Public Shared Function glDBDeletePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sClause As String, ByVal sDeleteTableName As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' The statement is built from the text as given. Example: sDeleteTableName "FATEXPO",
        ' sTable "FATEXPO JOIN FABARCODE ON FXA_EAN=FBC_BARC" and sClause "FBC_BEZ='XYZ'" give
        ' "DELETE FATEXPO FROM FATEXPO JOIN FABARCODE ON FXA_EAN=FBC_BARC WHERE FBC_BEZ='XYZ'". An
        ' empty target gives "DELETE  FROM PEMA", a plain delete.
        Dim sCommand As String = "DELETE " & sDeleteTableName & " FROM " & sTable
        ' An empty sClause leaves out WHERE, so every row of sTable or of the join is deleted.
        ' Names and clause go into the text unchanged; only values supplied through oParams travel
        ' as parameters.
        If sClause <> "" Then sCommand = sCommand & " WHERE " & sClause
        ' Deletes always run inside the open transaction and never ignore duplicate-key errors.
        Return glDBExecutePQ(oClientInfo, sCommand, oParams, nDataSource)
    End Function


    ''' <summary>
    ''' Führt ein UPDATE auf der Detaildatenbank von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdate oClientInfo, "PEMA", "FEDATEN='Neu' " & "WHERE ClientNr=123"</pre>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdate oClientInfo, "PEMA", "FEDATEN='Neu' ", "ClientNr=123"</pre>
    ''' </remarks>
    ''' <summary>Updates every row of the table on the data database.</summary>
    Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String) As Integer
        Return glDBUpdate(oClientInfo, sTable, sUpdateCmd, "")
    End Function
    Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sClause As String) As Integer
        Return glDBUpdate(oClientInfo, sTable, sUpdateCmd, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Führt ein UPDATE-JOIN auf der Detaildatenbank von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sFrom">Dieses Parameter ermöglicht es, von anderen Tabellen oder Sichten als die in das UPDATE eingebundene zu suchen.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdate oClientInfo, "PEMA", "FEDATEN='Neu' ", "ClientNr=123"</pre>
    ''' </remarks>
    Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sFrom As String, ByVal sClause As String) As Integer
        ' sFrom and sClause are both strings here. A fifth argument of the data-source type
        ' selects the overload without FROM instead.
        Return glDBUpdate(oClientInfo, sTable, sUpdateCmd, sFrom, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function



    ''' <summary>
    ''' Führt ein UPDATE auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdate oClientInfo, "PEMA", "FEDATEN='Neu' " & "WHERE ClientNr=123" , wfDataSourceDetail</pre>
    ''' </remarks>
    Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sClause As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Return glDBUpdatePQ(oClientInfo, sTable, sUpdateCmd, sClause, Nothing, nDataSource)
    End Function


    ''' <summary>
    ''' Führt ein UPDATE-JOIN auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    '''<param name="sFrom">Dieses Parameter ermöglicht es, von anderen Tabellen oder Sichten als die in das UPDATE eingebundene zu suchen.</param>
    '''<param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdate oClientInfo, "PEMA", "FEDATEN='Neu' " & "WHERE ClientNr=123" ,wfDataSourceDetail</pre>
    ''' </remarks>
    Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sFrom As String, ByVal sClause As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
		Return glDBUpdatePQ(oClientInfo, sTable, sUpdateCmd, sFrom, sClause, Nothing, nDataSource)
	End Function


    ''' <summary>
    ''' Führt ein UPDATE auf der Detaildatenbank von oClientInfo aus.
    ''' Im Gegensatz zu glDBUpdate() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdatePQ oClientInfo, "PEMA", "FEDATEN=?" , "PENR=?" , New Object(){oClientInfo.ifValue("@CMD","neu"),oClientInfo.ifValue("@Where",1))}</pre>
    ''' </remarks>
    Public Shared Function glDBUpdatePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sClause As String, ByVal oParams As QueryParams) As Integer
        Return glDBUpdatePQ(oClientInfo, sTable, sUpdateCmd, sClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Führt ein UPDATE-JOIN auf der Detaildatenbank von oClientInfo aus.
    ''' Im Gegensatz zu glDBUpdate() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sFrom">Dieses Parameter ermöglicht es, von anderen Tabellen oder Sichten als die in das UPDATE eingebundene zu suchen.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function glDBUpdatePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sFrom As String, ByVal sClause As String, ByVal oParams As QueryParams) As Integer
        Return glDBUpdatePQ(oClientInfo, sTable, sUpdateCmd, sFrom, sClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Führt ein UPDATE auf einem bestimmten Datenbanksystem von oClientInfo aus.
    ''' Im Gegensatz zu glDBUpdate() wird nach Erzeugung des SqlStatments die setParams-Methode mit den
    ''' Parametern aufgerufen um schädlichen SQL Code zu unterbinden.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Datensätze upgedatet werden.</param>
    ''' <param name="sUpdateCmd">Update-Kommando und Condition, die den Update vorgang qualifiziert.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' Anzahl der von der Datenbank zurückgegebenen Datensätze.
    ''' </returns>
    ''' <remarks>
    ''' <pre><h5>Beispiel:</h5>
    ''' glDBUpdatePQ oClientInfo, "PEMA", "FEDATEN=?" , "PENR=?" , New Object(){oClientInfo.ifValue("@CMD","neu"),oClientInfo.ifValue("@Where",1))} , wfDataSourceDetail</pre>
    ''' </remarks>
    Public Shared Function glDBUpdatePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' An empty sFrom leaves out the FROM clause.
        Return glDBUpdatePQ(oClientInfo, sTable, sUpdateCmd, "", sClause, oParams, nDataSource)
    End Function

    Public Shared Function glDBUpdatePQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sUpdateCmd As String, ByVal sFrom As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Integer
        ' Example: "PEMA", "FEDATEN='Neu'", "" and "ClientNr=123" give "UPDATE PEMA SET
        ' FEDATEN='Neu' WHERE ClientNr=123". A non-empty sFrom adds FROM before WHERE, which makes
        ' this an UPDATE-JOIN.
        Dim sCommand As String = "UPDATE " & sTable & " SET " & sUpdateCmd
        If sFrom <> "" Then sCommand = sCommand & " FROM " & sFrom
        ' An empty sClause leaves out WHERE and updates every row.
        If sClause <> "" Then sCommand = sCommand & " WHERE " & sClause
        Return glDBExecutePQ(oClientInfo, sCommand, oParams, nDataSource)
    End Function


    ''' <summary>
    ''' Unterstützt Memo-Updates auf der Datenbank von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="sMemoText">Werte, mit der das Memofeld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateMemo(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sMemoText As String, ByVal sClause As String) As Boolean
        Return gbUpdateMemo(oClientInfo, sTable, sField, sMemoText, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Unterstützt Memo-Updates auf einem bestimmten Datenbanksystem von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="sMemoText">Werte mit der das Memofeld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateMemo(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sMemoText As String, ByVal sClause As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        ' No parameters besides the memo value are bound.
        Return gbUpdateMemoPQ(oClientInfo, sTable, sField, sMemoText, sClause, Nothing, nDataSource)
    End Function


    ''' <summary>
    ''' Unterstützt Memo-Updates auf der Datenbank von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="sMemoText">Werte mit der das Memofeld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateMemoPQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sMemoText As String, ByVal sClause As String, ByVal oParams As QueryParams) As Boolean
        Return gbUpdateMemoPQ(oClientInfo, sTable, sField, sMemoText, sClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Unterstützt Memo-Updates auf einem bestimmten Datenbanksystem von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="sMemoText">Werte mit der das Memofeld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="oParams">Parameterarray mit dem die Befehlstextplatzhalter befüllt werden.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateMemoPQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sMemoText As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        ' By default, the update runs inside the open transaction.
        Return gbUpdateMemoPQ(oClientInfo, sTable, sField, sMemoText, sClause, oParams, nDataSource, False)
    End Function

    ''' <summary>
    ''' Core of the memo overloads. Empty text goes through the plain execute methods, and any other
    ''' text is bound as a parameter. bNoTrans switches both the connection and the transaction
    ''' handling.
    ''' </summary>
    Public Shared Function gbUpdateMemoPQ(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sMemoText As String, ByVal sClause As String, ByVal oParams As QueryParams, ByVal nDataSource As PublicEnums.wfEnumDataSources, ByVal bNoTrans As Boolean) As Boolean
        Dim cnn As IDbConnection = Nothing
        Dim cmd As IDbCommand
        Dim sCommand As String = ""

        ' An empty or Nothing sMemoText writes NULL, since VB compares Nothing equal to "". An
        ' empty string is therefore never stored. This branch runs outside the Try, so errors are
        ' logged and reported only by the execute method it calls, under that method's name.
        If sMemoText = "" Then
            sCommand = "UPDATE " & sTable & " SET " & sField & "=NULL"
            If sClause <> "" Then sCommand = sCommand & " WHERE " & sClause
            If bNoTrans Then
                glDBExecuteNoTransPQ(oClientInfo, sCommand, oParams, nDataSource)
            Else
                glDBExecutePQ(oClientInfo, sCommand, oParams, nDataSource)
            End If
            ' Reached only if the statement did not throw. The affected row count is discarded, so
            ' True also results when the clause matched no rows.
            gbUpdateMemoPQ = True
            Exit Function
        End If
        Try
            If bNoTrans Then
                cnn = oClientInfo.oDataConn.cnnNoTr(oClientInfo, nDataSource)
            Else
                cnn = oClientInfo.oDataConn(oClientInfo, nDataSource)
            End If
            ' The name @NewMemo is taken by the text value, so oParams must not supply a parameter
            ' with that name.
            sCommand = "UPDATE " & sTable & " SET " & sField & "=@NewMemo "
            If sClause <> "" Then sCommand = sCommand & " WHERE " & sClause

            sCommand = DataMethods.msUnicode(oClientInfo, sCommand)
            cmd = DBConnection.GetCommand(sCommand, cnn)
            ' MemoText (neue Werte) als Parameter anhaengen
            cmd.CommandType = CommandType.Text

            ' The text travels as an NText parameter, not inside the statement. Quotes in
            ' sMemoText need no escaping, and the text does not pass through msUnicode.
            cmd.Parameters.Add(DBConnection.GetParameter("@NewMemo", System.Data.SqlDbType.NText))
            CType(cmd.Parameters("@NewMemo"), IDataParameter).Value = sMemoText

            ' With bNoTrans the command gets no transaction and uses the connection from cnnNoTr
            ' chosen above. The two choices must always agree.
            If Not bNoTrans Then cmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)
            If Not oParams Is Nothing Then
                oParams.SetParams(cmd)
            End If
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            ' With bNoTrans the transaction state is not consulted, and a pooled connection is
            ' always closed.
            If DBConnection.bIsPooled AndAlso (bNoTrans OrElse Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource)) Then cnn.Close()
            ' True only after success; the row count is ignored. If gThrowDBException returns
            ' rather than throws, the result stays False.
            gbUpdateMemoPQ = True
        Catch ex As Exception
            DataMethods.gLogDBError(oClientInfo, "gbUpdateMemo", ex, sCommand, oParams)
            If StringFunctions.InStr(1, ex.Message, "PRIMARY KEY", False) > 0 Then oClientInfo.oErrors.bAdd(3631, "PrimaryKey", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso (bNoTrans OrElse Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource)) Then cnn.Close()
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function

    ''' <summary>
    ''' Unterstützt Binäre Feld-Updates auf der Detaildatenbank von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="abyBinary">Werte mit der das Binäre Feld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateBinary(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal abyBinary() As Byte, ByVal sClause As String) As Boolean
        Return gbUpdateBinary(oClientInfo, sTable, sField, abyBinary, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Unterstützt Binäre Feld-Updates auf einem bestimmten Datenbanksystem von oClientInfo.
    ''' </summary>
    ''' <param name="oClientInfo">Clientinfo von dem Client, der diese Funktion angesprochen hat.</param>
    ''' <param name="sTable">Name der Tabelle, in der Memofeld upgedatet wird.</param>
    ''' <param name="sField">Name des Memofeldes, das upgedatet wird.</param>
    ''' <param name="abyBinary">Werte mit der das Binäre Feld gefüllt wird.</param>
    ''' <param name="sClause">Condition, die den Update-Vorgang qualifiziert.</param>
    ''' <param name="nDataSource">Gibt das Datenbanksystem an, auf der das Kommando ausgeführt werden soll.</param>
    ''' <returns>
    ''' [bool]true wenn erfolgreich ansonsten false.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateBinary(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal abyBinary() As Byte, ByVal sClause As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        ' Binary counterpart of gbUpdateMemoPQ, with no oParams and no way to run outside the
        ' transaction. Any values in sClause must be written inline.
        Dim cnn As IDbConnection = Nothing
        Dim oCmd As IDbCommand
        Dim sCommand As String = ""

        Try
            ' Nothing and a zero-length array both write NULL, so an empty binary value cannot be
            ' stored through this method.
            Dim bIsNullAction As Boolean = abyBinary Is Nothing OrElse abyBinary.Length = 0
            cnn = oClientInfo.oDataConn(oClientInfo, nDataSource)
            If bIsNullAction Then
                sCommand = "UPDATE " & sTable & " SET " & sField & "=NULL "
            Else
                sCommand = "UPDATE " & sTable & " SET " & sField & "=@NewMemo "
            End If
            If sClause <> "" Then sCommand = sCommand & " WHERE " & sClause

            sCommand = DataMethods.msUnicode(oClientInfo, sCommand)
            oCmd = DBConnection.GetCommand(sCommand, cnn)
            oCmd.CommandType = CommandType.Text
            ' MemoText (neue Werte) als Parameter anhaengen
            If Not bIsNullAction Then
                ' Image sollte Binary heissen, image ist Legacy ber ntext wird ein Fehler in SQL Server angezeigt.
                oCmd.Parameters.Add(DBConnection.GetParameter("@NewMemo", System.Data.SqlDbType.Image))
                CType(oCmd.Parameters("@NewMemo"), IDataParameter).Value = abyBinary
            End If
            ' The command always joins the open transaction. Even the NULL case builds its own
            ' command here instead of calling glDBExecutePQ.
            oCmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)
            oCmd.ExecuteNonQuery()
            oCmd.Dispose()
            If DBConnection.bIsPooled And Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
            ' True only after success; the row count is ignored.
            gbUpdateBinary = True

        Catch ex As Exception
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then cnn.Close()
            ' This method takes no parameter object, so Nothing is logged in its place.
            DataMethods.gLogDBError(oClientInfo, "gbUpdateBinary", ex, sCommand, Nothing)
            If StringFunctions.InStr(1, ex.Message, "PRIMARY KEY", False) > 0 Then oClientInfo.oErrors.bAdd(3631, "PrimaryKey", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function

End Class
