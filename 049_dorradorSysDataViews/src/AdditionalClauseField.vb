Imports dorrador.Sys.Data

''' <summary>
''' A condition that code (a data-event handler) adds to a data view: a field of the view
''' ("View.Field") compared with a value, built into SQL like a stored user clause, or a free SQL
''' condition.
''' </summary>
Public Class AdditionalClauseField
    Inherits DataClause

    Public sFreeClause As String = ""
    ''' <summary>
    ''' Set by a handler that takes the value itself (temp-table views); the field then adds no
    ''' condition.
    ''' </summary>
    Public bTempField As Boolean
    Private moClientInfo As ClientInfo

    Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sValue As String, ByVal lCmpType As Integer) As Boolean
        moClientInfo = oClientInfo
        sDataViewName = Split(sField, ".")(0)
        sFieldName = Mid(sField, Len(sDataViewName) + 2)
        sCompareValue = sValue
        lCompareType = lCmpType
        lFieldType = DataMethods.glGetDBValue(oClientInfo, "FieldType", "tsDataViewFields", "DataViewName=" & DataTools.gsStr2Sql(sDataViewName) & " AND FieldName=" & DataTools.gsStr2Sql(sFieldName), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
        Return True
    End Function

    Public Overloads Function sClause() As String
        If sFreeClause <> "" Then Return sFreeClause
        If bTempField Then Return ""
        Return MyBase.sClause(moClientInfo)
    End Function
End Class
