''' <summary>
''' Wraps stored-procedure commands in a clsStoredProc that carries the command, its connection, the
''' data source and the client info. Calls follow a fixed order. goCreateSP builds the command on
''' the client's connection for the data source and attaches that source's transaction. The
''' gbAppendParameter functions add typed parameters, gbExecuteSP runs the command,
''' gvntGetParameterValue reads output values, and gbCloseSP releases the command. A missing "@"
''' prefix is added to parameter names, so a name can be passed with or without it.
''' </summary>
Public Class StoredProc

    ''' <summary>
    ''' Defaults the data source to wfDataSourceData.
    ''' </summary>
    Public Shared Function goCreateSP(ByVal oClientInfo As ClientInfo, ByVal sStoredProc As String) As clsStoredProc
        Return goCreateSP(oClientInfo, sStoredProc, PublicEnums.wfEnumDataSources.wfDataSourceData)
    End Function

    Public Shared Function goCreateSP(ByVal oClientInfo As ClientInfo, ByVal sStoredProc As String, ByVal nDataSource As PublicEnums.wfEnumDataSources) As clsStoredProc

        Dim oCm As System.Data.IDbCommand
        Dim oCn As System.Data.IDbConnection

        oCn = oClientInfo.oDataConn(oClientInfo, nDataSource)

        oCm = Sys.DataConnection.DBConnection.GetCommand(sStoredProc, oCn)

        oCm.CommandType = System.Data.CommandType.StoredProcedure
        oCm.CommandText = sStoredProc
        ' Attaches to the command the transaction that oDataConn.oTrn reports for this data
        ' source.
        oCm.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Dim oSp As New clsStoredProc
        oSp.cmd = oCm
        oSp.cnn = oCn
        oSp.nDataSource = nDataSource
        oSp.oClientInfo = oClientInfo

        goCreateSP = oSp
    End Function


    'Create Input Parameter on Stored Procedure
    Public Shared Function gbAppendParameterLong(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal lValue As Integer) As Boolean
        Return gbAppendParameterLong(oStoredProc, sParameter, lValue, False)
    End Function
    ''' <summary>
    ''' Adds a 4-byte Int parameter; lValue is assigned whether the direction is input or output.
    ''' </summary>
    Public Shared Function gbAppendParameterLong(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal lValue As Integer, ByVal bOutput As Boolean) As Boolean

        Dim oCm As System.Data.IDbCommand
        oCm = oStoredProc.cmd

        If Tools.StringFunctions.Left(sParameter, 1) <> "@" Then sParameter = "@" & sParameter
        Dim oParam As System.Data.IDataParameter

        'ADO: adInteger
        oParam = Sys.DataConnection.DBConnection.GetParameter(sParameter, System.Data.SqlDbType.Int, 4)

        If bOutput Then
            'ADO: adParamOutput
            oParam.Direction = System.Data.ParameterDirection.Output
        Else
            'ADO: adParamInput
            oParam.Direction = System.Data.ParameterDirection.Input
        End If

        oParam.Value = lValue
        oCm.Parameters.Add(oParam)

        Return True

    End Function


    Public Shared Function gbAppendParameterString(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal sValue As String) As Boolean
        Return gbAppendParameterString(oStoredProc, sParameter, sValue, False)
    End Function
    ''' <summary>
    ''' Output parameters take size 255 from the length of the padded buffer string. Input
    ''' parameters are sized to the value's length; for example, "abc" gives 3.
    ''' </summary>
    Public Shared Function gbAppendParameterString(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal sValue As String, ByVal bOutput As Boolean) As Boolean
        ' Only the length of this string is used, as the size of an output parameter.
        Dim sParamValue As New String(" ", 255)
        Dim oCm As System.Data.IDbCommand
        oCm = oStoredProc.cmd

        If Tools.StringFunctions.Left(sParameter, 1) <> "@" Then sParameter = "@" & sParameter
        Dim oParam As System.Data.IDataParameter

        If bOutput Then
            oParam = Sys.DataConnection.DBConnection.GetParameter(sParameter, System.Data.SqlDbType.NVarChar, Tools.StringFunctions.Len(sParamValue))
            'ADO: adParamOutput
            oParam.Direction = System.Data.ParameterDirection.Output
        Else
            oParam = Sys.DataConnection.DBConnection.GetParameter(sParameter, System.Data.SqlDbType.NVarChar, Tools.StringFunctions.Len(sValue))
            'ADO: adParamInput
            oParam.Direction = System.Data.ParameterDirection.Input
        End If

        oParam.Value = sValue
        oCm.Parameters.Add(oParam)

        Return True

    End Function

    Public Shared Function gbAppendParameterCurr(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal cValue As Decimal) As Boolean
        Return gbAppendParameterCurr(oStoredProc, sParameter, cValue, False)
    End Function
    ''' <summary>
    ''' Adds a Decimal parameter of size 8, which stands in for ADO's currency type.
    ''' </summary>
    Public Shared Function gbAppendParameterCurr(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String, ByVal cValue As Decimal, ByVal bOutput As Boolean) As Boolean

        Dim oCm As System.Data.IDbCommand
        oCm = oStoredProc.cmd

        If Tools.StringFunctions.Left(sParameter, 1) <> "@" Then sParameter = "@" & sParameter
        Dim oParam As System.Data.IDataParameter

        'ADO: adCurrency
        oParam = Sys.DataConnection.DBConnection.GetParameter(sParameter, System.Data.SqlDbType.Decimal, 8)

        If bOutput Then
            'ADO: adParamOutput
            oParam.Direction = System.Data.ParameterDirection.Output
        Else
            'ADO: adParamInput
            oParam.Direction = System.Data.ParameterDirection.Input
        End If

        oParam.Value = cValue
        oCm.Parameters.Add(oParam)

        Return True

    End Function


    ''' <summary>
    ''' The result is True only when ExecuteNonQuery returns. On failure the command text and the
    ''' exception are logged through the client's LogSysEvent, then passed to gThrowDBException.
    ''' </summary>
    Public Shared Function gbExecuteSP(ByVal oStoredProc As Sys.Data.clsStoredProc) As Boolean

        Try
            oStoredProc.cmd.ExecuteNonQuery()
            gbExecuteSP = True
        Catch expt As Exception
            oStoredProc.oClientInfo.LogSysEvent("gbExecuteSP:  " & oStoredProc.cmd.CommandText & Tools.StringFunctions.vbCrLf() & expt.ToString)
            DataMethods.gThrowDBException(oStoredProc.oClientInfo, expt)
        End Try

    End Function

    ''' <summary>
    ''' For output parameters, call this after gbExecuteSP; the name gets the same "@" prefix it was
    ''' added with.
    ''' </summary>
    Public Shared Function gvntGetParameterValue(ByVal oStoredProc As Sys.Data.clsStoredProc, ByVal sParameter As String) As Object
        If Tools.StringFunctions.Left(sParameter, 1) <> "@" Then sParameter = "@" & sParameter
        gvntGetParameterValue = CType(oStoredProc.cmd.Parameters(sParameter), System.Data.IDataParameter).Value
    End Function

    ''' <summary>
    ''' Disposes the command. The connection is closed only when connections are pooled and no
    ''' transaction is open for this data source, so a running transaction keeps its connection.
    ''' </summary>
    Public Shared Function gbCloseSP(ByVal oStoredProc As Sys.Data.clsStoredProc) As Boolean
        Dim oClientInfo As Sys.Data.ClientInfo
        Dim oCm As System.Data.IDbCommand
        oClientInfo = oStoredProc.oClientInfo
        oCm = oStoredProc.cmd

        oCm.Dispose()
        oCm = Nothing

        If Sys.DataConnection.DBConnection.bIsPooled = True And oClientInfo.oDataConn.gbInTrans(oClientInfo, oStoredProc.nDataSource) = False Then
            oStoredProc.cnn.Close()
        End If

        Return True
    End Function

End Class
