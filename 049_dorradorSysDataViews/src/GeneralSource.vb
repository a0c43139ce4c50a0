' Loads the rows of a data view when a system event fires on it. OnInfo does nothing, and OnBefore
' hands off to OnAfter. OnAfter takes the fields, tables, clause and order from the data view and
' counts the matching rows into the session cache. It then fetches either one page or all rows,
' and may log the equivalent SELECT. Finally it stores a copy of the recordset on the data view.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions.Editions

Public Class GeneralSource
    Implements ISysEvents2


#Region " ISysEvents2 Implementation "

    ''' <summary>
    ''' OnInfo Event implementation
    ''' </summary>
    Private Sub ISysEvents2_OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo
    End Sub

    ''' <summary>
    ''' OnBefore Event implementation
    ''' </summary>
    Private Sub ISysEvents2_OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
        ' The data view is loaded during the before event itself. bCancel is passed as OnAfter's
        ' bError, so it comes back False, and sMsg comes back empty.
        ISysEvents2_OnAfter(oClientInfo, sPublisher, sEventName, sParams, oParam, bCancel, sMsg)
    End Sub

    ''' <summary>
    ''' OnAfter Event implementation
    ''' </summary>
    Private Sub ISysEvents2_OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter
        Dim lRecordCount As Integer
        Dim oDataView As DataView
        Dim oRs As Recordset
        Dim sSelect As String
        Dim sDBOrder As String

        ' oParam must hold a DataView, or CType throws InvalidCastException.
        oDataView = CType(oParam, DataView)

        ' These four parts feed the row count, the fetch and the logged SELECT alike.
        Dim sDBFields As String = DataViewTools.gsGetDataViewDBFields(oClientInfo, oDataView)
        Dim sDBTables As String = DataViewTools.gsGetDataViewDBTables(oClientInfo, oDataView)
        Dim sDBClause As String = DataViewTools.gsGetDataViewDBClause(oClientInfo, oDataView)
        sDBOrder = DataViewTools.gsGetDataViewDBOrder(oClientInfo, oDataView)

        'Recordline count
        lRecordCount = glGetDBCount(oClientInfo, sDBTables, sDBClause, "*", wfEnumDataSources.wfDataSourceData)
        ' The count covers all matching rows, not just one page. It is cached under the user data
        ' view id and the "RecordCount" key.
        oClientInfo.oSessionCache.gbSetValue("DataView", CStr(oDataView.lUserDataViewID), "RecordCount", lRecordCount)

        ' A page size of zero or less fetches all rows. A page below 1 is raised to 1, so page 0
        ' with size 20 reads rows 1 to 20.
        If oDataView.lPageSize > 0 Then
            If oDataView.lPage < 1 Then oDataView.lPage = 1
            oRs = grsGetDBRecordsetPage(oClientInfo, oDataView.lPage, oDataView.lPageSize, sDBFields, sDBTables, sDBClause, "", sDBOrder, wfEnumDataSources.wfDataSourceData)
        Else
            oRs = grsGetDBRecordset(oClientInfo, sDBFields, sDBTables, sDBClause, "", sDBOrder, wfEnumDataSources.wfDataSourceData)
        End If

        ' The SELECT text is built only for the log, and only when the "DBG" edition check passes.
        ' The fetch above uses the separate parts.
        If gbCheckDBEditions(oClientInfo, "DBG") Then
            sSelect = "SELECT " & sDBFields & " FROM " & sDBTables
            If sDBClause <> "" Then sSelect = sSelect & " WHERE " & sDBClause
            If sDBOrder <> "" Then sSelect = sSelect & " ORDER BY " & sDBOrder

            oClientInfo.LogSysEvent(sSelect)
        End If

        ' A copy is kept on the data view, so the source recordset can be closed right after.
        oDataView.rsData = grsCopyRecordset(oRs)
        oRs.Close()
        oRs = Nothing

        ' Both outputs are reset on every run that gets this far.
        bError = False
        sMsg = ""
    End Sub

#End Region

End Class
