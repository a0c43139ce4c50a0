' Keeps one database connection per data source slot, plus a second connection for work that must
' stay outside an open transaction, and runs a counted nesting scheme over a single real
' transaction per slot. Callers get connections through the cnn indexer, which creates and opens
' them on demand, then call gbBeginTrans with gbCommitTrans or gbRollbackTrans in matched pairs;
' only the outermost commit or rollback reaches the database. The per-slot arrays share one index,
' the data source value, and must stay in step: opening a connection resets that slot's
' transaction flags, and disposing a slot rolls back and clears them.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataConnection

''' <summary>
''' Base class for connections
''' </summary>
Public Class DataConnection
    Implements IDisposable

    ''' <summary>
    ''' Main connection per data source slot; this and the arrays below each hold eight entries,
    ''' indices 0 to 7, addressed by the data source value.
    ''' </summary>
    Private mcnn As IDbConnection() = New IDbConnection(7) {}
    ''' <summary>
    ''' Extra connection handed out by cnnNoTr while the slot's main connection is inside a
    ''' transaction.
    ''' </summary>
    Private mcnnNoTr As IDbConnection() = New IDbConnection(7) {}
    ''' <summary>
    ''' The one real transaction per slot, held only while mbInTrans is set for that slot.
    ''' </summary>
    Private moTrans As IDbTransaction() = New IDbTransaction(7) {}

    Private mbInTrans As Boolean() = New Boolean(7) {}
    ''' <summary>
    ''' Set by a nested rollback so that the outermost commit rolls back instead of committing.
    ''' </summary>
    Private mbTransFailed As Boolean() = New Boolean(7) {}
    ''' <summary>
    ''' Nesting depth: 1 after the outermost gbBeginTrans, plus one per nested call, and 0 when no
    ''' transaction is open.
    ''' </summary>
    Private mlTransCount As Integer() = New Integer(7) {}

    ''' <summary>
    ''' Pool size passed to DBConnection.GetConnection; stays 500 unless the registry supplies a
    ''' non-zero value.
    ''' </summary>
    Private mlMaxPoolSize As Integer = 500


    Public Sub New()
        Dim lMaxPoolSize As Integer = 0

        ' If lMaxPoolSize is still 0 after the registry read, the default of 500 is kept.
        RegistryFunctions.gbGetRegistryValueLong("Options", "MaxPoolSize", lMaxPoolSize, True, "")
        If lMaxPoolSize <> 0 Then mlMaxPoolSize = lMaxPoolSize
    End Sub

#Region "Property cnn"

    ''' <summary>
    ''' Uses the main data source, wfDataSourceData.
    ''' </summary>
    Default Public ReadOnly Property cnn(oClientInfo As ClientInfo) As IDbConnection
        Get
            Return cnn(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Default Public ReadOnly Property cnn(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As IDbConnection
        Get
            Dim cnnTemp As IDbConnection = Nothing
            Dim szConn As String

            ' A cached connection that is still open is returned as is, and its transaction state
            ' is left untouched.
            If (Not mcnn(nDataSource) Is Nothing) Then
                cnnTemp = mcnn(nDataSource)
                If (cnnTemp.State = ConnectionState.Open) Then
                    Return cnnTemp
                End If
            End If

            ' Slots above 4 are external databases read from client values: slot 6 looks up
            ' ExternalDatabase2, because the subtraction binds before the concatenation.
            If (nDataSource > 4) Then
                szConn = ClientValues.gsGetClientValue(oClientInfo, "ExternalDatabase" & nDataSource - 4, "")
            Else
                szConn = oClientInfo.oClientProperties(nDataSource)
            End If

            ' A cached but closed connection object is reopened rather than replaced; a new one is
            ' created only when none exists.
            If (cnnTemp Is Nothing) Then
                cnnTemp = DBConnection.GetConnection(szConn, mlMaxPoolSize)
                mcnn(nDataSource) = cnnTemp
            End If

            cnnTemp.Open()

            'TRANSACTIONAL INFORMATION
            'HERE WE COVER THE DISASTER CASE OF A CONNECTION THAT BRAKES 
            '(FOR WHATSOEVER REASON) WITHIN A TRANSACTION
            '...THEREFORE WHEN A NEW TRANSACTION IS OPENED WE "PRE-SET" THE VALUES...

            mbInTrans(nDataSource) = False
            mbTransFailed(nDataSource) = False
            mlTransCount(nDataSource) = 0

            Return cnnTemp

        End Get
    End Property

#End Region

#Region "Property cnnNoTransaction"

    Public ReadOnly Property cnnNoTr(oClientInfo As ClientInfo) As IDbConnection
        Get
            Return cnnNoTr(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Public ReadOnly Property cnnNoTr(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As IDbConnection
        Get
            Dim szConn As String
            Dim cnnTemp As IDbConnection = Nothing

            If (Not mcnnNoTr(nDataSource) Is Nothing) Then
                cnnTemp = mcnnNoTr(nDataSource)
                If (cnnTemp.State = ConnectionState.Open) Then
                    Return cnnTemp
                End If
            End If

            ' A separate connection is needed only while a transaction runs on the main one, so
            ' work done here stays outside it.
            If (mbInTrans(nDataSource)) Then
                If (cnnTemp Is Nothing) Then
                    If (nDataSource > 4) Then
                        szConn = ClientValues.gsGetClientValue(oClientInfo, "ExternalDatabase" & nDataSource - 4, "")
                    Else
                        szConn = oClientInfo.oClientProperties(nDataSource)
                    End If
                    cnnTemp = DBConnection.GetConnection(szConn, mlMaxPoolSize)
                    mcnnNoTr(nDataSource) = cnnTemp
                End If

                cnnTemp.Open()
                Return mcnnNoTr(nDataSource)
            Else
                ' Outside a transaction the main connection serves both purposes; cnn reopens it
                ' if needed.
                Return cnn(oClientInfo, nDataSource)
            End If
        End Get
    End Property

#End Region

#Region "Properties for the transaction stuff"

    Public ReadOnly Property gbInTrans(oClientInfo As ClientInfo) As Boolean
        Get
            Return gbInTrans(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Public ReadOnly Property gbInTrans(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        Get
            Return mbInTrans(nDataSource)
        End Get
    End Property


    Public ReadOnly Property gbTransFailed(oClientInfo As ClientInfo) As Boolean
        Get
            Return gbTransFailed(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Public ReadOnly Property gbTransFailed(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        Get
            Return mbTransFailed(nDataSource)
        End Get
    End Property

    Public ReadOnly Property glTransCount(oClientInfo As ClientInfo) As Integer
        Get
            Return glTransCount(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Public ReadOnly Property glTransCount(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Get
            Return mlTransCount(nDataSource)
        End Get
    End Property


#End Region

#Region "Methods for the transaction stuff"

    ''' <summary>
    ''' Each parameterless overload in this class acts on wfDataSourceData.
    ''' </summary>
    Public Function gbBeginTrans(oClientInfo As ClientInfo) As Boolean
        Return gbBeginTrans(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Function gbBeginTrans(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        Dim cnnTemp As IDbConnection

        ' Fetching through cnn makes sure the connection is open; nested calls only raise the
        ' counter and share the existing transaction, so the method returns True whenever it
        ' completes.
        cnnTemp = cnn(oClientInfo, nDataSource)

        If (mbInTrans(nDataSource)) Then
            mlTransCount(nDataSource) += 1
        Else
            moTrans(nDataSource) = cnnTemp.BeginTransaction
            mbInTrans(nDataSource) = True
            mbTransFailed(nDataSource) = False
            mlTransCount(nDataSource) = 1
        End If

        Return True
    End Function

    Public Function gbCommitTrans(oClientInfo As ClientInfo) As Boolean
        Return gbCommitTrans(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Function gbCommitTrans(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        Dim bReturnValue As Boolean

        ' Returns False when no transaction is open, or when a failed transaction is rolled back
        ' instead of committed.
        If (Not mbInTrans(nDataSource)) Then
            'NO TRANSACTION OPEN
        ElseIf (mlTransCount(nDataSource) > 1) Then
            'HERE WE HAVE A NESTED TRANSACTION...THEREFORE NOTHING WILL BE COMMITED
            'AS THE DEEPEST TRANSACTION IS ALSO A COMMIT CASE
            mlTransCount(nDataSource) -= 1
            bReturnValue = True
        Else
            'HERE WE COMMIT EVERYTHING
            If (mbTransFailed(nDataSource)) Then
                ' Example: Begin (count 1), Begin (count 2), Rollback (count 1, failed set), then
                ' Commit finds count 1 with failed set, so everything is rolled back and False is
                ' returned.
                moTrans(nDataSource).Rollback()
            Else
                moTrans(nDataSource).Commit()
                bReturnValue = True
            End If

            ' The transaction is released and the slot reset whichever way it ended, so the next
            ' gbBeginTrans starts a fresh one.
            moTrans(nDataSource).Dispose()
            moTrans(nDataSource) = Nothing

            mbInTrans(nDataSource) = False
            mbTransFailed(nDataSource) = False
            mlTransCount(nDataSource) = 0
        End If

        Return bReturnValue
    End Function

    Public Function gbRollbackTrans(oClientInfo As ClientInfo) As Boolean
        Return gbRollbackTrans(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Function gbRollbackTrans(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
        Dim bReturnValue As Boolean

        ' Returns False only when no transaction is open; a nested rollback undoes nothing yet, it
        ' only lowers the count and marks the slot failed.
        If (Not mbInTrans(nDataSource)) Then
            'NO TRANSACTION OPEN
        ElseIf (mlTransCount(nDataSource) > 1) Then
            'HERE WE HAVE A NESTED TRANSACTION...THEREFORE THE DEEPER TRANSACTIONS
            'MUST BE ABORTED (CONSISTENCY INSIDE OF NESTED DATA!)
            mlTransCount(nDataSource) -= 1
            mbTransFailed(nDataSource) = True    'HACK TO "SIMULATE" AN ERROR
            'SO EVERY DEEPER TRANSACTION WILL BE ROLLED BACK...
            bReturnValue = True
        Else
            'HERE WE ROLLBACK EVERYTHING
            moTrans(nDataSource).Rollback()
            bReturnValue = True

            moTrans(nDataSource).Dispose()
            moTrans(nDataSource) = Nothing

            mbInTrans(nDataSource) = False
            mbTransFailed(nDataSource) = False
            mlTransCount(nDataSource) = 0
        End If

        Return bReturnValue
    End Function

#End Region

#Region "Getter-Methods for the Transactions"

    Public ReadOnly Property oTrn(oClientInfo As ClientInfo) As IDbTransaction
        Get
            Return oTrn(oClientInfo, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End Get
    End Property

    Public ReadOnly Property oTrn(oClientInfo As ClientInfo, nDataSource As PublicEnums.wfEnumDataSources) As IDbTransaction
        Get
            ' Callers attach this to their commands to run them inside the open transaction;
            ' Nothing means the slot has none.
            If (mbInTrans(nDataSource)) Then
                Return moTrans(nDataSource)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The client info argument is not used.
    ''' </summary>
    Public ReadOnly Property glCommandTimeout(oClientInfo As ClientInfo) As Integer
        Get
            'at the moment returns a fix timeout of 600
            Return 600
        End Get
    End Property
#End Region

#Region "Destructor"

    Public Sub DisposeConnection(nDataSource As PublicEnums.wfEnumDataSources)
        Dim iIndex As Integer

        iIndex = nDataSource
        ' Nothing is done for a slot whose main connection was never created; the no-transaction
        ' connection is released only inside this branch.
        If (Not mcnn(iIndex) Is Nothing) Then
            If (mbInTrans(iIndex)) Then
                ' Errors while rolling back are swallowed so the connections below still get
                ' closed; the transaction state is reset either way.
                Try
                    moTrans(iIndex).Rollback()
                    moTrans(iIndex).Dispose()
                    moTrans(iIndex) = Nothing
                Catch
                End Try
                moTrans(iIndex) = Nothing
                mbInTrans(iIndex) = False
                mbTransFailed(iIndex) = False
                mlTransCount(iIndex) = 0
            End If
            ' Close and Dispose failures are ignored and the slot is cleared anyway, so a later
            ' cnn call builds a new connection.
            Try
                If Not mcnn(iIndex) Is Nothing Then
                    mcnn(iIndex).Close()
                    mcnn(iIndex).Dispose()
                End If
            Catch
            End Try
            mcnn(iIndex) = Nothing

            Try
                If Not mcnnNoTr(iIndex) Is Nothing Then
                    mcnnNoTr(iIndex).Close()
                    mcnnNoTr(iIndex).Dispose()
                End If
            Catch
            End Try
            mcnnNoTr(iIndex) = Nothing

        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim iCount As Integer

        ' Releases data sources 1 through 7 in turn; slot 0 is not visited by this loop.
        For iCount = 1 To 7
            DisposeConnection(iCount)
        Next

    End Sub
#End Region

End Class
