' Hands out new record IDs by running the stored procedures spwfGetNextRecordID and
' spwfGetNextRecordIndexID on a connection from the client's oDataConn.cnnNoTr, with the data
' source defaulting to wfDataSourceData. Each method reads the new ID from its output parameter by
' position, so the order in which parameters are added must match those indexes. The connection is
' closed only when bIsPooled is set, both on success and on error. Any failure is logged through
' LogSysEvent and then passed to DataMethods.gThrowDBException.
Imports dorrador.Sys.DataConnection.DBConnection
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports System.Data.SqlClient

Public Class RecordID

    Public Shared Function glGetNextRecordID(oClientInfo As ClientInfo, sTable As String) As Integer
        Return glGetNextRecordID(oClientInfo, sTable, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function
    Public Shared Function glGetNextRecordID(oClientInfo As ClientInfo, sTable As String, nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Dim cnn As IDbConnection = Nothing
        Dim cmd As IDbCommand
        Dim oPara As IDataParameter
        Dim lReturn As Integer

        Try
            cnn = oClientInfo.oDataConn.cnnNoTr(oClientInfo, nDataSource)
            cmd = GetCommand("spwfGetNextRecordID", cnn)
            cmd.CommandType = CommandType.StoredProcedure

            ' The input size is the table name's own length, so "Orders" gives 6.
            oPara = GetParameter("@sTable", SqlDbType.NVarChar, Len(sTable))
            oPara.Direction = ParameterDirection.Input
            oPara.Value = sTable
            cmd.Parameters.Add(oPara)

            oPara = GetParameter("@lRecordID", SqlDbType.Int, 4)
            oPara.Direction = ParameterDirection.Output
            cmd.Parameters.Add(oPara)

            cmd.ExecuteNonQuery()

            ' Index 1 is the output parameter because @sTable was added first.
            lReturn = glCInt(DirectCast(cmd.Parameters(1), IDataParameter).Value)
            If bIsPooled Then cnn.Close()
            ' A zero ID counts as a failure. It is logged here, and the exception thrown is caught
            ' by the Catch below, which logs it again with the full exception text and passes it
            ' to gThrowDBException.
            If lReturn = 0 Then
                oClientInfo.LogSysEvent("  glGetNextRecordID: " & sTable & vbCrLf & " RecordID = 0")
                Throw New Exception("glGetNextRecordID: " & sTable & " RecordID = 0")
            End If
            glGetNextRecordID = lReturn
        Catch ex As Exception
            oClientInfo.LogSysEvent("  glGetNextRecordID:  " & sTable & vbCrLf & ex.ToString)
            ' cnn is still Nothing if getting the connection failed, so it is only closed once it
            ' exists.
            If bIsPooled AndAlso cnn IsNot Nothing Then cnn.Close()
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function

    Public Shared Function glGetNextRecordIndexID(oClientInfo As ClientInfo, sTable As String, lTableIndex As Integer) As Integer
        Return glGetNextRecordIndexID(oClientInfo, sTable, lTableIndex, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function
    Public Shared Function glGetNextRecordIndexID(oClientInfo As ClientInfo, sTable As String, lTableIndex As Integer, nDataSource As PublicEnums.wfEnumDataSources) As Integer
        Dim cnn As IDbConnection = Nothing
        Dim cmd As IDbCommand
        Dim oPara As IDataParameter

        Try
            cnn = oClientInfo.oDataConn.cnnNoTr(oClientInfo, nDataSource)
            cmd = GetCommand("spwfGetNextRecordIndexID", cnn)
            cmd.CommandType = CommandType.StoredProcedure

            oPara = GetParameter("@sTable", SqlDbType.NVarChar, Len(sTable))
            oPara.Direction = ParameterDirection.Input
            oPara.Value = sTable
            cmd.Parameters.Add(oPara)

            oPara = GetParameter("@lTableIndex", SqlDbType.Int, 4)
            oPara.Direction = ParameterDirection.Input
            oPara.Value = lTableIndex
            cmd.Parameters.Add(oPara)

            oPara = GetParameter("@lRecordID", SqlDbType.Int, 4)
            oPara.Direction = ParameterDirection.Output
            cmd.Parameters.Add(oPara)

            cmd.ExecuteNonQuery()

            ' Index 2 is @lRecordID, after the two inputs; unlike glGetNextRecordID, a zero result
            ' is returned without being treated as an error.
            glGetNextRecordIndexID = glCInt(DirectCast(cmd.Parameters(2), IDataParameter).Value)

            If bIsPooled Then cnn.Close()
        Catch ex As Exception
            oClientInfo.LogSysEvent("  glGetNextRecordIndexID:  " & sTable & vbCrLf & ex.ToString)
            If bIsPooled AndAlso cnn IsNot Nothing Then cnn.Close()
            DataMethods.gThrowDBException(oClientInfo, ex)
        End Try
    End Function

End Class
