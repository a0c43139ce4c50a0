Imports dorrador.FrontendApp.CMS
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes


''' <summary>
''' Content type that reads a single value from a table named in its configuration, can store that
''' value in a CMS status slot, and returns it as the content output.
''' </summary>
Public Class SQLPage
    Implements ICMSContentTypeClass


    ''' <summary>
    ''' Reads the tdCMSSQL row for lContentID, builds a field expression and WHERE clause from it,
    ''' and fetches one value with gsGetDBValue. An empty result falls back to DefaultValue, and the
    ''' value is returned unless ActionType is 1. A missing row or a blank SQLTable returns an empty
    ''' string without running any query.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Int32) As String Implements ICMSContentTypeClass.gsGetContent

        Dim oCMSInfo As ASPCMS.ASPCMSInfo
        Dim oRSsql As Recordset
        Dim sSelectTable As String = ""
        Dim sSelectFields As String = ""
        Dim sSelectWhere As String = ""
        Dim sFreeClause As String = ""
        Dim sFieldAggregation As String = ""
        Dim sResult As String
        Dim sWhereAdd As String = ""
        Dim lStatusID As Integer = 0
        Dim lActionType As Integer = 0
        Dim lSQLTableFieldsClauseStatus As Integer
        Dim sDefaultValue As String = String.Empty
        Try
            oCMSInfo = oInfo
            ' Only the current row is read. With no row for the content ID, every setting keeps
            ' its empty or zero default, and the SQLTable check below ends the call.
            oRSsql = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                    "*", _
                                    "tdCMSSQL", _
                                    "ContentID=" & lContentID, _
                                    "", _
                                    "", _
                                    wfEnumDataSources.wfDataSourceData)

            'Inhalt direkt haben
            If Not oRSsql.EOF Then
                sSelectTable = oRSsql.Fields("SQLTable").sValue
                sSelectFields = oRSsql.Fields("SQLTableFields").sValue
                sSelectWhere = oRSsql.Fields("SQLTableFieldsClause").sValue
                lSQLTableFieldsClauseStatus = oRSsql.Fields("SQLTableFieldsClauseStatus").lValue
                sFreeClause = oRSsql.Fields("FreeClause").sValue
                sFieldAggregation = oRSsql.Fields("FieldAggregation").sValue
                lActionType = oRSsql.Fields("ActionType").lValue
                lStatusID = oRSsql.Fields("ActionStatusID").lValue
                sDefaultValue = oRSsql.Item("DefaultValue").sValue
            End If
            oRSsql.Close()

            'Keine Daten > es kann nichts gefunden werden
            If String.IsNullOrEmpty(sSelectTable) Then
                gsGetContent = String.Empty
                Exit Function
            End If

            'SQL-Case
            sSelectTable = "dbo." & sSelectTable
            'Aggregation
            If Not String.IsNullOrEmpty(sFieldAggregation) Then
                ' Wraps the field list in the aggregate, e.g. FieldAggregation "SUM" and
                ' SQLTableFields "Amount" give "SUM(Amount)".
                sSelectFields = sFieldAggregation & "(" & sSelectFields & ")"
            End If
            'FreeClause
            If Not String.IsNullOrEmpty(sFreeClause) Then
                sFreeClause = oCMSInfo.oSite.sReplaceCMSInfo(oCMSInfo, sFreeClause)
                sFreeClause = oCMSInfo.oSite.sReplaceCMSInfo(oCMSInfo, sFreeClause)
            End If

            ' Errors in this block are caught and give an empty result. Only failures in the
            ' configuration read reach the outer handler, which raises wfAppException.
            Try
                'Bedingung für SQL-Selekt ermitteln
                If lSQLTableFieldsClauseStatus <> 0 Then
                    'Bedingung selber generieren, da nur ID übergeben wurde
                    'Typ ermitteln
                    oRSsql = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                            sSelectFields, _
                                            sSelectTable, _
                                            "0=1", _
                                            "", _
                                            "", _
                                            wfEnumDataSources.wfDataSourceData)
                    ' The "0=1" query above returns no rows and is used only for the type of its
                    ' first field. The value to compare comes from the CMS info property "Status_"
                    ' plus the status ID, so status 3 reads "Status_3".
                    sWhereAdd = oCMSInfo.oCMSInfos.sProp("Status_" & lSQLTableFieldsClauseStatus)
                    'Typ validieren
                    Select Case oRSsql.Fields(0).Type
                        Case wfEnumDataTypes.wfDataTypeDate
                            sWhereAdd = sSelectWhere & "=" & DataTools.gsDate2Sql(sWhereAdd)
                        Case wfEnumDataTypes.wfDataTypeInt
                            sWhereAdd = sSelectWhere & "=" & DataTypeFunctions.glCInt(sWhereAdd)
                        Case wfEnumDataTypes.wfDataTypeNumber
                            ' Str always uses a period as the decimal separator and adds a leading
                            ' space for non-negative numbers, so 12.5 becomes " 12.5".
                            sWhereAdd = sSelectWhere & "=" & Str(DataTypeFunctions.gcCCur(sWhereAdd))
                        Case wfEnumDataTypes.wfDataTypeString
                            sWhereAdd = sSelectWhere & "=" & DataTools.gsStr2Sql(sWhereAdd)
                    End Select
                    oRSsql.Close()
                End If

                ' FreeClause is appended directly after the generated condition. It forms the
                ' whole WHERE clause when there is no status condition, and it needs its own
                ' leading connector such as " AND ..." when there is one.
                sWhereAdd = sWhereAdd & sFreeClause

                'SQL Recordset öffnen
                sResult = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                        sSelectFields, _
                                        sSelectTable, _
                                        sWhereAdd, _
                                        "", _
                                        wfEnumDataSources.wfDataSourceData)

                ' DefaultValue replaces only an empty result, and only when a default is
                ' configured.
                If String.IsNullOrEmpty(sResult) AndAlso _
                    Not String.IsNullOrEmpty(sDefaultValue) Then

                    sResult = sDefaultValue
                End If

                'Wert zurückschreiben
                Select Case lActionType
                    ' Types 1 and 2 both write the result into status lStatusID. Any other type
                    ' leaves the status untouched and only returns the value.
                    Case 1, 2
                        'Keine Action = Dann nur State setzen
                        gbStatusSetValue(oCMSInfo, lStatusID, sResult)
                End Select

                'Ausgabe nur Action abhängig machen
                If lActionType = 1 Then
                    ' With ActionType 1, the value is stored in the status but nothing is
                    ' rendered.
                    sResult = String.Empty
                End If


            Catch
                sResult = String.Empty
            End Try

        Catch oEx As Exception
            sResult = String.Empty
            ' The message includes the content ID, e.g. "(42)", so the failing content block can
            ' be identified.
            Throw New wfAppException("Fehler bei Content SQL (" & lContentID & "):" & oEx.Message)
        End Try

        gsGetContent = sResult

    End Function

End Class
