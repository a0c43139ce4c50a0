' Collects named, typed parameters for a SQL command, with one entry per name. Adding a name that
' already exists updates that entry's type, length and value instead of adding a second one. Each
' AddParam variant fixes the SQL type and length for its .NET type, and empty strings and dates
' that fail gbDate become DBNull. SetParams later copies the entries onto an IDbCommand, and
' sGetCacheKey folds the values into the query text to make a key.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataConnection
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

Public Class QueryParams


    'collection handled as class
    Private moQueryParams As Collection


    ''' <summary>
    ''' Uses the name as the collection key, and on first use creates and registers a blank entry,
    ''' so callers always get an entry to fill.
    ''' </summary>
    Private Function mParam(ByVal sName As String) As QueryParam
        Dim oParam As QueryParam

        If moQueryParams.bItemExists(sName) Then
            Return moQueryParams(sName)
        Else
            oParam = New QueryParam
            oParam.sName = sName
            moQueryParams.Add(oParam, sName, -1, -1)
            Return oParam
        End If
    End Function
    Public Sub New()
        moQueryParams = New Collection
    End Sub
    Public Sub New(sName As String, sValue As String)
        Me.New()
        AddParamString(sName, sValue)
    End Sub
    Public Sub New(sName As String, lValue As Integer)
        Me.New()
        AddParamInt(sName, lValue)
    End Sub
    Public Sub New(sName As String, cValue As Decimal)
        Me.New()
        AddParamCurr(sName, cValue)
    End Sub
    Public Sub New(sName As String, dtValue As Date)
        Me.New()
        AddParamDate(sName, dtValue)
    End Sub


    Public Sub AddParam(sName As String, sValue As String)
        AddParamString(sName, sValue)
    End Sub
    ''' <summary>
    ''' Routes to AddParamLong, which sets the same Int type, length 4 and value as AddParamInt.
    ''' </summary>
    Public Sub AddParam(sName As String, lValue As Integer)
        AddParamLong(sName, lValue)
    End Sub
    Public Sub AddParam(sName As String, cValue As Decimal)
        AddParamCurr(sName, cValue)
    End Sub
    Public Sub AddParam(sName As String, dtValue As Date)
        AddParamDate(sName, dtValue)
    End Sub


    Public Sub AddParamString(sName As String, sValue As String)
        Dim oParam As QueryParam

        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.NVarChar
        ' In VB a Nothing string also equals "", so both are sent as NULL; lLen is left unchanged
        ' in this branch.
        If sValue = "" Then
            oParam.oValue = DBNull.Value
        Else
            oParam.lLen = Len(sValue)
            oParam.oValue = sValue
        End If
    End Sub


    Public Sub AddParamInt(sName As String, lValue As Integer)
        Dim oParam As QueryParam


        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.Int
        oParam.lLen = 4
        oParam.oValue = lValue
    End Sub


    Public Sub AddParamLong(sName As String, lValue As Integer)
        Dim oParam As QueryParam


        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.Int
        oParam.lLen = 4
        oParam.oValue = lValue
    End Sub


    Public Sub AddParamBigInt(sName As String, qValue As Long)
        Dim oParam As QueryParam


        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.BigInt
        oParam.lLen = 8
        oParam.oValue = qValue
    End Sub


    Public Sub AddParamCurr(sName As String, cValue As Decimal)
        Dim oParam As QueryParam

        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.Decimal
        oParam.lLen = 8
        oParam.oValue = cValue
    End Sub


    Public Sub AddParamDate(sName As String, dtValue As Date)
        Dim oParam As QueryParam


        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.DateTime
        If gbDate(dtValue) Then
            oParam.lLen = 8
            ' Only the date part is kept, so a value at 14:30 is stored as midnight of the same
            ' day.
            oParam.oValue = New Date(dtValue.Year, dtValue.Month, dtValue.Day)
        Else
            oParam.oValue = DBNull.Value
        End If
    End Sub


    Public Sub AddParamDateTime(sName As String, dtValue As Date)
        Dim oParam As QueryParam

        oParam = mParam(sName)
        oParam.lDBType = SqlDbType.DateTime
        ' Unlike AddParamDate, this keeps the time of day, and a value that passes only gbTime is
        ' still stored.
        If gbDate(dtValue) OrElse gbTime(dtValue) Then
            oParam.lLen = 8
            oParam.oValue = dtValue
        Else
            oParam.oValue = DBNull.Value
        End If
    End Sub

    ''' <summary>
    ''' Removing a name that was never added does nothing.
    ''' </summary>
    Public Sub RemoveParam(sName As String)
        If moQueryParams.bItemExists(sName) Then moQueryParams.Remove(sName)
    End Sub

    ''' <summary>
    ''' Returns the live collection, so changes made through it affect later SetParams calls.
    ''' </summary>
    Public Function oParams() As Collection
        Return moQueryParams
    End Function


    Friend Sub SetParams(cmd As IDbCommand)
        Dim oQueryParam As QueryParam
        Dim oParameter As IDataParameter


        For Each oQueryParam In moQueryParams
            oParameter = DBConnection.GetParameter(oQueryParam.sName, oQueryParam.lDBType, oQueryParam.lLen)
            ' A parameter whose value was never set is sent as SQL NULL instead of having no value
            ' at all.
            If oQueryParam.oValue Is Nothing Then
                oParameter.Value = DBNull.Value
            Else
                oParameter.Value = oQueryParam.oValue
            End If
            cmd.Parameters.Add(oParameter)
        Next oQueryParam
    End Sub

    ''' <summary>
    ''' For each parameter, the text "@" plus its name in the query is replaced by the value's
    ''' string form, so the same query with different values yields different keys.
    ''' </summary>
    Friend Function sGetCacheKey(sQry As String) As String
        Dim oParam As QueryParam

        For Each oParam In moQueryParams
            sQry = Replace(sQry, "@" & oParam.sName, gsCStr(oParam.oValue), False)
        Next
        Return sQry
    End Function

End Class
