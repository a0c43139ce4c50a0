Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.DataConnection

' 004 dorrador.Sys.Data on the database that db/setup.sh prepares: the T-SQL of DataMethods,
' Recordset, QueryParams and DataConnection's transactions, run through the SQL Server stand-in
' on PostgreSQL, from the session that db/schema.sql holds as a successful login leaves it.
Public Class SqlServerStandInTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ' The session in use: a recent last access keeps License.gsGetClientInfo from checking the
    ' licence again, as for any client that is working.

    <Fact>
    Public Sub RecordsetReadsJoinedRowsByParameter()
        Dim oClientInfo = goSession(sClientID)
        Dim rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "c.ClientID, u.UserName", "tsClients c WITH (NOLOCK) INNER JOIN tsUsers u WITH (NOLOCK) ON u.UserInitials=c.UserInitials",
                                                 "c.ClientID=@ClientID", New QueryParams("ClientID", sClientID), "", "", wfEnumDataSources.wfDataSourceGlobal)
        Assert.False(rs.EOF)
        Assert.Equal("Administrator", rs("UserName").sValue)
        Assert.Equal("UserName", rs.Fields(1).Name)
        Assert.Equal(1, DataMethods.glGetDBCountPQ(oClientInfo, "tsClients", "ClientID=@ClientID AND UserInitials='ADM'", New QueryParams("ClientID", sClientID), "*", wfEnumDataSources.wfDataSourceGlobal))
        Assert.False(DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers", "UserInitials='nobody'", wfEnumDataSources.wfDataSourceGlobal))
    End Sub

    <Fact>
    Public Sub TSqlFunctionsGiveSqlServersResults()
        Dim oClientInfo = goSession(sClientID)
        Assert.Equal("01.02.2024", DataMethods.gsGetDBValue(oClientInfo, "CONVERT(nvarchar(10), DATEADD(dd, 1, '20240131'), 104)", ""))
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "DATEDIFF(month, '20240115', '20240301')", ""))
        Assert.Equal(Date.Today, DataMethods.gdtGetDBValue(oClientInfo, "DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))", ""))
        Assert.Equal("ab", DataMethods.gsGetDBValue(oClientInfo, "ISNULL(NULL, 'a') + 'b'", ""))
        Assert.Equal("0|", DataMethods.gsGetDBValue(oClientInfo, "CAST(ISNULL(CAST(NULL AS int), '') AS nvarchar(5)) + '|' + ISNULL(CAST(NULL AS nvarchar(5)), '')", ""))
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "LEN('ab  ')", ""))
    End Sub

    <Fact>
    Public Sub RolledBackTransactionKeepsNothingAndOutlivesADuplicateKey()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams("ClientID", sClientID)
        oParams.AddParamString("ValueName", "StandInTransaction")
        oParams.AddParamString("NewValue", "1")
        Dim sInsert = "INSERT INTO tsClientValues(ClientID,ValueName,ClientValue) VALUES (@ClientID,@ValueName,@NewValue)"
        Dim sWhere = "ClientID=@ClientID AND ValueName=@ValueName"

        oClientInfo.oDataConn.gbBeginTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal)
        Assert.Equal(1, DataMethods2.glDBExecutePQ(oClientInfo, sInsert, oParams, wfEnumDataSources.wfDataSourceGlobal))
        ' A duplicate key reads as SQL Server's PRIMARY KEY violation: ignored when asked, else
        ' recorded as error 3631 and thrown; either way the transaction goes on.
        Assert.Equal(0, DataMethods2.glDBExecutePQ(oClientInfo, sInsert, oParams, wfEnumDataSources.wfDataSourceGlobal, True))
        Assert.ThrowsAny(Of Exception)(Sub() DataMethods2.glDBExecutePQ(oClientInfo, sInsert, oParams, wfEnumDataSources.wfDataSourceGlobal))
        Assert.Equal(3631, oClientInfo.oErrors.oItem(0).lNumber)
        Assert.Equal("1", DataMethods.gsGetDBValuePQ(oClientInfo, "ClientValue", "tsClientValues", sWhere, oParams, "", wfEnumDataSources.wfDataSourceGlobal))
        Assert.True(oClientInfo.oDataConn.gbRollbackTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal))

        Assert.False(DataMethods.gbDBExistsPQ(oClientInfo, "ValueName", "tsClientValues", sWhere, oParams, wfEnumDataSources.wfDataSourceGlobal))
    End Sub

    <Fact>
    Public Sub DisposedConnectionEndsItsOpenTransaction()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.oDataConn.gbBeginTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal)
        oClientInfo.oDataConn.DisposeConnection(wfEnumDataSources.wfDataSourceGlobal)
        Assert.False(oClientInfo.oDataConn.gbInTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal))
        Assert.False(oClientInfo.oDataConn.gbCommitTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal))
    End Sub

    ' A reader left open keeps the global connection busy: the query, the error log's and the
    ' error setting's lookups fail alike, and the query's error is thrown once.
    <Fact>
    Public Sub QueryErrorIsThrownWhenTheErrorSettingCannotBeRead()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.oDataConn.gbBeginTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal)
        Dim cmd = DBConnection.GetCommand("SELECT 1", oClientInfo.oDataConn(oClientInfo, wfEnumDataSources.wfDataSourceGlobal))
        cmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, wfEnumDataSources.wfDataSourceGlobal)
        Using oReader = cmd.ExecuteReader()
            Assert.ThrowsAny(Of Exception)(Sub() DataMethods.glGetDBValue(oClientInfo, "1", "", "", 0, wfEnumDataSources.wfDataSourceGlobal))
        End Using
        Assert.True(oClientInfo.oDataConn.gbRollbackTrans(oClientInfo, wfEnumDataSources.wfDataSourceGlobal))
    End Sub

    <Fact>
    Public Sub RecordIDsComeFromTheStoredProcedureInTurn()
        Dim oClientInfo = goSession(sClientID)
        Dim lFirst = RecordID.glGetNextRecordID(oClientInfo, "tsStandInTest", wfEnumDataSources.wfDataSourceGlobal)
        Assert.Equal(lFirst + 1, RecordID.glGetNextRecordID(oClientInfo, "tsStandInTest", wfEnumDataSources.wfDataSourceGlobal))
    End Sub

End Class
