' Builds lists of placeholder codes for print forms and fetches the data those forms print.
' Placeholders have the form $Name,Arg$. gsGetMemberDataCodes reads a member's stored action texts
' from tdPrintFormsMemberContent, and the recursive parser msGetFieldDataCodes collects the name
' part of each placeholder into a semicolon-separated list. grsGetDataSourceFieldNames works the
' other way: it fills a recordset shaped like tdPrintFormsActions, and each row offers one
' placeholder text for a field of a report, a user data view or a reminder. grsGetDataViewData
' loads all fields of a data view and returns its records, optionally limited to one page.
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataViews
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.Sys.Common
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.ClientValues

Partial Public Class ToolFunctions

#Region "datacodes"

    ''' <summary>
    ''' returns semicolon-seperated list of all datacodes for the given members of the report
    ''' </summary>
    Public Shared Function gsGetMemberDataCodes(oClientInfo As ClientInfo, Optional lMemberID As Integer = 0) As String
        Dim sSql As String
        Dim sWhere As String
        Dim rs As Recordset
        Dim sOutput As String
        Dim sText As String
        sOutput = ""
        Try
            ' lMemberID defaults to 0, so a call without it selects the rows whose MemberID is 0.
            ' The id is concatenated straight into the SQL text.
            sWhere = " MemberID=" + gsCStr(lMemberID)
            sSql = "SELECT * FROM tdPrintFormsMemberContent WHERE " & sWhere
            rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
            ' Each row's ActionText is parsed on its own. Its codes are appended with a semicolon
            ' only between non-empty parts, so rows without placeholders add nothing. Example:
            ' rows "$A,0$ and $B,1$", "plain" and "$C,0$" give "A;B;C". Codes repeated across rows
            ' are kept as duplicates.
            While Not rs.EOF
                ' A NULL ActionText is treated as an empty string, which the parser turns into an
                ' empty result.
                sText = msGetFieldDataCodes(IIf(IsDBNull(rs.Fields("ActionText").Value), "", rs.Fields("ActionText").sValue))
                If sText <> "" Then sOutput = sOutput & IIf(sOutput <> "", ";", "") & sText
                rs.MoveNext()
            End While

            rs.Close()

            Return sOutput

        Catch ex As Exception
            ' Errors are logged with the method name and passed on to the caller, so unlike
            ' grsGetDataSourceFieldNames this method never returns a partial list.
            oClientInfo.LogSysEvent("Error in gsGetMemberDataCodes:" + vbCrLf + ex.Message)
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Recursively extracts the name part of every $...$ pair in sText. The text between a pair of
    ''' dollar signs is cut at its first comma, then the rest after the closing dollar is parsed the
    ''' same way and joined with ";". Example: "Sum $Amount,0$ of $Qty,2$" gives "Amount" for the
    ''' first pair and "Qty" from the recursive call on " of $Qty,2$", so the result is
    ''' "Amount;Qty". Text outside pairs is ignored, and an unmatched final dollar sign contributes
    ''' nothing.
    ''' </summary>
    Private Shared Function msGetFieldDataCodes(sText As String) As String
        Dim sOutput As String
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim iPos3 As Integer
        Dim sLeft As String

        sOutput = ""

        ' InStr with a compare argument of False compares in binary mode. A result of 0 means
        ' there is no dollar sign, so no placeholder is left.
        iPos1 = InStr(1, sText, "$", False)

        If iPos1 = 0 Then
            sOutput = ""
            Return sOutput
        End If

        iPos2 = InStr(iPos1 + 1, sText, "$", False)

        ' Without a closing dollar sign the opening one is not a placeholder, and the whole
        ' remainder yields nothing.
        If iPos2 <> 0 Then
            sLeft = Mid$(sText, iPos1 + 1, iPos2 - iPos1 - 1)
        Else
            sOutput = ""
            Return sOutput
        End If

        ' A placeholder without a comma, such as $REPORTCAPTION$, keeps its whole inner text as
        ' the code.
        iPos3 = InStr(1, sLeft, ",", False)
        If iPos3 > 0 Then

            sLeft = Left$(sLeft, iPos3 - 1)

        End If

        ' Recursion continues only while characters follow the closing dollar sign. An empty
        ' result from the rest adds no separator, so trailing plain text leaves no dangling
        ' semicolon.
        If Len(sText) > iPos2 Then
            Dim sReturn As String
            sReturn = msGetFieldDataCodes(Mid$(sText, iPos2 + 1))

            sOutput = sLeft & IIf(sReturn = "", "", ";" & sReturn)
        Else
            ' sOutput is still empty at this point, so this yields just sLeft.
            sOutput = IIf(sOutput = "", "", ";") & sLeft
        End If

        Return sOutput


    End Function

    ''' <summary>
    ''' Works like msGetFieldDataCodes, but returns each placeholder whole, with its dollar signs
    ''' and argument, and drops the markers $TRA$ and $TRE$. Example: for "$TRA$$Name,0$ x $TRE$",
    ''' the first pair gives way to the recursive result and the final $TRE$ produces nothing, so
    ''' the result is "$Name,0$".
    ''' </summary>
    Private Shared Function msGetFieldActions(sText As String) As String
        Dim sOutput As String
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sLeft As String

        sOutput = ""

        iPos1 = InStr(1, sText, "$", False)

        If iPos1 = 0 Then
            sOutput = ""
            Return sOutput
        End If

        iPos2 = InStr(iPos1 + 1, sText, "$", False)

        If iPos2 <> 0 Then
            ' Taking iPos2 - iPos1 + 1 characters from iPos1 keeps both delimiters, so the marker
            ' checks below compare against the exact strings $TRA$ and $TRE$.
            sLeft = Mid$(sText, iPos1, iPos2 - iPos1 + 1)
        Else
            sOutput = ""
            Return sOutput
        End If

        If Len(sText) > iPos2 Then
            Dim sReturn As String
            sReturn = msGetFieldActions(Mid$(sText, iPos2 + 1))

            If sLeft <> "$TRA$" And sLeft <> "$TRE$" Then
                sOutput = sLeft & IIf(sReturn = "", "", ";" & sReturn)
            Else
                sOutput = sReturn
            End If

        Else
            If sLeft <> "$TRA$" And sLeft <> "$TRE$" Then sOutput = IIf(sOutput = "", "", ";") & sLeft
        End If

        Return sOutput


    End Function

    ''' <summary>
    ''' Strips the listed navigation and layout keywords from a semicolon list of codes, then tidies
    ''' the separators. Removal works on substrings, not on whole entries, so a code that merely
    ''' contains one of these words is shortened as well.
    ''' </summary>
    Private Shared Function msRemoveFunctionalCodes(sFields As String) As String
        Dim sOutput As String
        sOutput = sFields
        sOutput = Replace(sOutput, "MoveNext", "", False)
        sOutput = Replace(sOutput, "MovePrevious", "", False)
        sOutput = Replace(sOutput, "MoveFirst", "", False)
        sOutput = Replace(sOutput, "MoveLast", "", False)
        sOutput = Replace(sOutput, "ReOrder", "", False)
        sOutput = Replace(sOutput, "ReGroup", "", False)
        sOutput = Replace(sOutput, "MAKEPAGEBREAKBEFORE", "", False)
        sOutput = Replace(sOutput, "COUNTER", "", False)
        ' Emptied entries leave doubled separators. One pass replaces each non-overlapping ";;"
        ' with ";", and the step below cuts off a leading separator left by a removed first entry.
        sOutput = Replace(sOutput, ";;", ";", True)
        If Left(sOutput, 1) = ";" Then
            sOutput = Mid(sOutput, 2)
        End If

        Return sOutput

    End Function

#End Region

    ''' <summary>
    ''' Overload without a record limit. Passing 0 leaves the data view's own paging untouched.
    ''' </summary>
    Public Shared Function grsGetDataViewData(oClientInfo As ClientInfo, lDataView As Integer, Optional lMemberID As Integer = 0) As Recordset
        Return grsGetDataViewData(oClientInfo, lDataView, lMemberID, 0)
    End Function

    Public Shared Function grsGetDataViewData(oClientInfo As ClientInfo, lDataView As Integer, lMemberID As Integer, lMaxRecords As Integer) As Recordset

        Dim oDVTemp As New dorrador.Sys.DataViews.DataView
        Dim oDVFTemp As New dorrador.Sys.DataViews.DataViewField
        Dim oDVMTemp As New dorrador.Sys.DataViews.DataViewMethods
        Dim oDVTTemp As New dorrador.Sys.DataViews.DataViewTools

        'Setting query
        oDVTemp.bInit(oClientInfo, lDataView)

        ' A record limit is applied only when the data view has no page size of its own. The limit
        ' then becomes the page size and page 1 is requested. Example: lMaxRecords 50 on a view
        ' with lPageSize 0 asks for the first page of 50 rows, while a view already paged by 20
        ' keeps its setting.
        If lMaxRecords > 0 AndAlso oDVTemp.lPageSize = 0 Then
            oDVTemp.lPageSize = lMaxRecords
            oDVTemp.lPage = 1
        End If

        ' Selects every field of the data view ("*") before loading, so the returned records carry
        ' all columns.
        dorrador.Sys.DataViews.DataViewTools.gbSetDataViewFieldsAll(oClientInfo, oDVTemp, lDataView, "*")

        Try

            ' A False result is only logged. rsData is returned anyway, so callers must cope with
            ' whatever the data view holds after a failed load.
            If Not dorrador.Sys.DataViews.DataViewMethods.gbGetDataViewData(oClientInfo, oDVTemp) Then
                oClientInfo.LogSysEvent("Error getting DataViewData in printing")
            End If


            Return oDVTemp.rsData


        Catch ex As Exception

            ' On an exception, the field setup and the load are repeated once on the same data
            ' view object. If the retry also throws, the message of the first exception is logged
            ' and the method still returns rsData instead of rethrowing.
            Try

                dorrador.Sys.DataViews.DataViewTools.gbSetDataViewFieldsAll(oClientInfo, oDVTemp, lDataView, "*")

                If Not dorrador.Sys.DataViews.DataViewMethods.gbGetDataViewData(oClientInfo, oDVTemp) Then
                    oClientInfo.LogSysEvent("Error getting DataViewData in printing")
                End If

            Catch encapsulated As Exception
                oClientInfo.LogSysEvent("grsGetDataViewData" & vbCrLf & ex.Message)
            End Try

            Return oDVTemp.rsData

        End Try

    End Function

    'gets the fields to be selected by the user
    Public Shared Function grsGetDataSourceFieldNames(oClientInfo As ClientInfo, sReportID As String, Optional ByVal lCurrGroupID As Integer = 0, Optional sParams As String = "", Optional ByVal sCurrOrderType As String = "", Optional ByVal lCurrMemberType As Integer = -1) As Recordset
        Dim rsTemp As Recordset
        Dim rsMain As Recordset = Nothing
        Dim rsOutput As Recordset
        Dim sFieldName As String
        Dim sBusinessTaskName As String
        Dim sBusinessTaskFullName As String
        Dim sModulName As String
        Dim oRpt As IRptInterface
        Dim sDataFields As String = ""
        Dim oRptHead As clsRptHeader
        Dim i As Integer
        Dim j As Integer
        Dim RptFoot As clsRptFooter
        Dim oRptFootItem As clsRptFooterItem
        Dim sParam As String
        Dim lDV As Integer
        Dim oDVTemp As New dorrador.Sys.DataViews.DataView
        Dim oDVFTemp As New dorrador.Sys.DataViews.DataViewField
        Dim oDVMTemp As New dorrador.Sys.DataViews.DataViewMethods
        Dim oDVTTemp As New dorrador.Sys.DataViews.DataViewTools
        Dim sCurrDV As String = ""
        Dim i2 As Integer = 0
        Dim colFieldProperties As Collection
        Dim oFieldProperties As DynamicObject

        ' The result stays Nothing for data source type 0, for any other unhandled type value, for
        ' order types not handled below, and after an error.
        grsGetDataSourceFieldNames = Nothing

        Try

            ' sCurrOrderType selects the source. An empty value, "CustomReports" and "Report" read
            ' the report definition from tdCustomReports, while "Reminder" treats sReportID as a
            ' reminder id.
            Select Case sCurrOrderType

                Case "", "CustomReports", "Report"

                    ' DataSourceType decides how fields are found: 1 asks a report component for
                    ' its body, 2 reads the fields of a user data view, and 0 adds nothing.
                    Select Case glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & glCInt(sReportID), 0, wfEnumDataSources.wfDataSourceData)
                        Case 0
                        Case 1
                            ' The report's page name keys three lookups in tsReportingPage: the
                            ' component name, the task class name, and an optional full class
                            ' name. The task class name is held in sFieldName until it is turned
                            ' into the full class name below.
                            sModulName = gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", "ReportID=" & glCInt(sReportID), "", wfEnumDataSources.wfDataSourceData)

                            sBusinessTaskName = gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName=" & gs2Sql(sModulName), "", wfEnumDataSources.wfDataSourceSystem)

                            sFieldName = gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName=" & gs2Sql(sModulName), "", wfEnumDataSources.wfDataSourceSystem)

                            sBusinessTaskFullName = gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName=" & gs2Sql(sModulName), "", wfEnumDataSources.wfDataSourceSystem)

                            ' Without a configured business component the standard report
                            ' class is used. Otherwise a configured full name wins. Failing
                            ' that, the name is built from the component, dropping a "wfRpt"
                            ' prefix in any letter case. Example: component "wfRptSales" with
                            ' task "SalesRpt" gives
                            ' dorrador.BusinessTasks.Reporting.Sales.SalesRpt.
                            If sBusinessTaskName = "" Then
                                sBusinessTaskName = "wfRptStandard"
                                sFieldName = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
                            Else
                                If sBusinessTaskFullName <> "" Then
                                    sFieldName = sBusinessTaskFullName
                                Else
                                    If LCase(Left(sBusinessTaskName, 5)) = "wfrpt" Then
                                        sFieldName = "dorrador.BusinessTasks.Reporting." & Mid$(sBusinessTaskName, 6) & "." & sFieldName
                                    Else
                                        sFieldName = "dorrador.BusinessTasks.Reporting." & sBusinessTaskName & "." & sFieldName
                                    End If
                                End If
                            End If

                            ' The report object is created from the component and the full class
                            ' name. It is held as IRptInterface because the body, header and
                            ' footers are all read through that interface.
                            oRpt = CreateObject(sBusinessTaskName, sFieldName)

                            ' Explicit sParams take precedence; otherwise the parameters stored in
                            ' the client values under "ReportParams" are used.
                            If sParams = "" Then
                                sParam = gsGetClientValue(oClientInfo, "ReportParams", "")

                            Else
                                sParam = sParams

                            End If

                            rsMain = oRpt.grsGetRptBody(oClientInfo, sParam, -1)

                            ' The WHERE 0=1 query returns no rows but yields a recordset with the
                            ' columns of tdPrintFormsActions, which is then filled row by row with
                            ' AddNew.
                            rsOutput = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")
                            rsMain.MoveFirst()

                            'gets fieldnames in actiontext
                            If Not rsMain.EOF Then

                                oRptHead = oRpt.goGetRptHeader(oClientInfo, sParam)

                                ' Each body column becomes one selectable field with Actionid 150
                                ' plus its column index, so skipped columns leave gaps in the ids.
                                ' Column names containing "hidden" or "Entity" are skipped; the
                                ' binary comparison makes this case-sensitive.
                                For i = 0 To rsMain.Fields.Count - 1

                                    If InStr(1, rsMain.Fields(i).Name, "hidden", False) = 0 And InStr(1, rsMain.Fields(i).Name, "Entity", False) = 0 Then

                                        rsOutput.AddNew()
                                        rsOutput.Fields("Actionid").Value = 150 + i

                                        ' A column without a name is addressed by its index; for
                                        ' example, column 3 gets "$3,0$".
                                        If rsMain.Fields(i).Name = "" Then
                                            rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Feld") & "(" & gsCStr(i) & ")"
                                            rsOutput.Fields("ActionText").Value = "$" & gsCStr(i) & ",0$"
                                        ElseIf InStr(1, rsMain.Fields(i).Name, "rptGroup", False) > 0 Then
                                            ' Group title columns decrement i2 before the shared
                                            ' increment below, so they do not advance the header
                                            ' position, while unnamed and ordinary columns do.
                                            ' Example: for columns Name, rptGroup1 and Amount,
                                            ' Name reads header item 0 and Amount reads header
                                            ' item 1.
                                            i2 = i2 - 1
                                            rsOutput.Fields("ActionDesc").Value = Replace(gsCStr(rsMain.Fields(i).Name), "rptGroup", "Gruppentitel-", False)
                                            rsOutput.Fields("ActionText").Value = "$" & gsCStr(rsMain.Fields(i).Name) & ",0$"
                                            ' The hint tells the user to put this group title
                                            ' command on its own line below the heading row.
                                            rsOutput.Fields("ActionInfoText").Value = gsTranslate(oClientInfo, "Hinweis: Fügen Sie diesen Befehl in eine gesonderte Zeile unterhalb der Überschrift-Zeile ein.")
                                        Else

                                            ' Descriptions come from the report header when one
                                            ' exists. If reading the header item at position i2
                                            ' fails, the error is swallowed and ActionDesc stays
                                            ' unset for that row.
                                            If oRptHead Is Nothing Then
                                                rsOutput.Fields("ActionDesc").Value = rsMain.Fields(i).Name
                                            Else
                                                Try
                                                    rsOutput.Fields("ActionDesc").Value = gsCStr(oRptHead.gcolGetItems()(i2).sDesc)
                                                Catch

                                                End Try
                                            End If

                                            rsOutput.Fields("ActionText").Value = "$" & rsMain.Fields(i).Name & ",0$"
                                        End If

                                        rsOutput.Fields("Edition").Value = "*"
                                        i2 = i2 + 1

                                    End If

                                Next i

                                'Add some custom fields to the list

                                rsOutput.AddNew()
                                ' Fixed entries with ids 997 to 999 follow the columns: the report
                                ' caption, the report's selection, and a free user command that
                                ' can hold any text or further codes.
                                rsOutput.Fields("Actionid").Value = 997
                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Berichtskopf")
                                rsOutput.Fields("ActionText").Value = "$REPORTCAPTION,0$"
                                rsOutput.Fields("ActionInfoText").Value = gsTranslate(oClientInfo, "Kopf des Berichts.")

                                rsOutput.AddNew()
                                rsOutput.Fields("Actionid").Value = 998
                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Auswahl")
                                rsOutput.Fields("ActionText").Value = "$REPORTSELECTION,0$"
                                rsOutput.Fields("ActionInfoText").Value = gsTranslate(oClientInfo, "Zeigt die gemachten Einschränkugen des Berichts.")

                                rsOutput.AddNew()
                                rsOutput.Fields("Actionid").Value = 999
                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Benutzer-Befehl")
                                rsOutput.Fields("ActionText").Value = "$DataCode,0$"
                                rsOutput.Fields("ActionInfoText").Value = gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")

                                ' Group footer items get ids from 171 and codes
                                ' "$RPTGROUPFOOTER,n$", where n counts the items from 1.
                                ' sDataFields is passed empty because nothing above fills it.
                                RptFoot = oRpt.goGetRptGroupFooter(oClientInfo, sParam, sDataFields)

                                j = 1
                                If Not RptFoot Is Nothing Then
                                    If RptFoot.gcolGetItems.Count > 0 Then

                                        For Each oRptFootItem In RptFoot.gcolGetItems
                                            rsOutput.AddNew()
                                            rsOutput.Fields("Actionid").Value = 170 + j
                                            If oRptFootItem.sName = "" Then
                                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Gruppenfuß-Feld") & "(" & gsCStr(j) & ")"
                                            Else
                                                ' A named footer item shows its name and description
                                                ' joined by a comma.
                                                rsOutput.Fields("ActionDesc").Value = oRptFootItem.sName & "," & oRptFootItem.sDesc
                                            End If

                                            rsOutput.Fields("ActionText").Value = "$RPTGROUPFOOTER," & gsCStr(j) & "$"

                                            rsOutput.Fields("Edition").Value = "*"
                                            j = j + 1
                                        Next oRptFootItem

                                    End If
                                End If

                                RptFoot = Nothing

                                ' Report footer items follow the same pattern, with ids from 191
                                ' and codes "$RPTFOOTER,n$", and n restarts at 1.
                                RptFoot = oRpt.goGetRptFooter(oClientInfo, sParam, sDataFields)
                                j = 1
                                If Not RptFoot Is Nothing Then

                                    If RptFoot.gcolGetItems.Count > 0 Then

                                        For Each oRptFootItem In RptFoot.gcolGetItems
                                            rsOutput.AddNew()
                                            rsOutput.Fields("Actionid").Value = 190 + j
                                            If oRptFootItem.sName = "" Then
                                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Berichtsfuß-Feld") & "(" & gsCStr(j) & ")"
                                            Else
                                                rsOutput.Fields("ActionDesc").Value = oRptFootItem.sName & "," & oRptFootItem.sDesc
                                            End If

                                            rsOutput.Fields("ActionText").Value = "$RPTFOOTER," & gsCStr(j) & "$"

                                            rsOutput.Fields("Edition").Value = "*"
                                            j = j + 1
                                        Next oRptFootItem
                                    End If
                                End If
                                RptFoot = Nothing

                            Else

                                ' A body with no rows still yields one row, which carries a
                                ' message instead of a code. i is still 0 here, so its Actionid is
                                ' 150.
                                rsOutput.AddNew()
                                rsOutput.Fields("Actionid").Value = 150 + i
                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Es wurden keine Felder in der Datenquelle gefunden.")
                                rsOutput.Fields("ActionText").Value = ""
                            End If

                            ' The output is rewound to its first row before it is returned, and
                            ' the report body recordset is closed once the list is built.
                            rsOutput.MoveFirst()
                            grsGetDataSourceFieldNames = rsOutput

                            rsMain.Close()
                            oRpt = Nothing

                        Case 2
                            ' For a user data view, each field known to the view is listed with a
                            ' code of the form "$View_Field,0$". For example, DVName "Orders" and
                            ' FieldName "Total" give "$Orders_Total,0$".
                            lDV = glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & glCInt(sReportID), 0, wfEnumDataSources.wfDataSourceData)
                            oDVTemp.bInit(oClientInfo, lDV)

                            colFieldProperties = DataViewTools.gcolGetUserDataViewFieldsAll(oClientInfo, lDV, "*")
                            rsOutput = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                            ' A non-zero lCurrGroupID limits the list to the data view table at
                            ' that index, by comparing the table's name with each field's DVName.
                            ' With 0, all fields are taken.
                            If lCurrGroupID <> 0 Then
                                sCurrDV = oDVTemp.DataViewTables(lCurrGroupID).sDataViewName
                            End If

                            ' Numbering starts at 1 here, so ids begin at 151 and have no gaps.
                            i = 1

                            If Not colFieldProperties Is Nothing Then

                                If colFieldProperties.Count > 0 Then

                                    For Each oFieldProperties In colFieldProperties
                                        If oFieldProperties.sProp("DVName", "") = sCurrDV Or lCurrGroupID = 0 Then
                                            rsOutput.AddNew()
                                            rsOutput.Fields("Actionid").Value = 150 + i
                                            rsOutput.Fields("ActionDesc").Value = oFieldProperties.sProp("FieldDesc", "")
                                            rsOutput.Fields("ActionText").Value = "$" & oFieldProperties.sProp("DVName", "") & "_" & oFieldProperties.sProp("FieldName", "") & "," & gsCStr(0) & "$"
                                            rsOutput.Fields("ActionInfoText").Value = oFieldProperties.sProp("DVDesc", "")
                                            rsOutput.Fields("Edition").Value = "*"
                                            i = i + 1
                                        End If
                                    Next
                                End If
                            Else
                                ' The message row is added only when no field collection came
                                ' back. An empty collection gives an empty list with no message.
                                rsOutput.AddNew()
                                rsOutput.Fields("Actionid").Value = 150 + i
                                rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Sorry, there are no fields in current dataview.")
                                rsOutput.Fields("ActionText").Value = ""
                            End If
                            rsOutput.MoveFirst()
                            grsGetDataSourceFieldNames = rsOutput


                    End Select
                Case "Reminder"

                    Dim sSQLReminder As String
                    Dim lReminderID As Integer

                    ' The reminder id is the converted sReportID. Member type 99 lists the fields
                    ' of the reminder's individual positions; any other value lists those of the
                    ' reminder itself, with customer, address, texts, amounts and due date.
                    lReminderID = glCInt(sReportID)
                    If lCurrMemberType <> 99 Then
                        sSQLReminder = "SELECT tdReminderBatches.ProcessDate, tdReminderBatches.UserName, tdCustomers.CustomerNumber, " &
                                      "(select max(ContactNumber) from tdContacts co where co.AddressID=tdCustomers.AddressID and UseForReminders=-1) AS ContactNumber, " &
                                          "tdReminderResults.LevelID, a.Name1, a.Name2, a.Street, a.Street2, a.Country, a.PostalCode, a.City, a.FormOfAddress, " &
                                          "tdReminderTexts.GeneralFormOfAddress, Title, Prolog, Epilog, " &
                                          "tdReminderResults.CurrUnit, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed AS Remainder, tdReminderResults.SumInterest, " &
                                          "tdReminderResults.ReminderFee, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed+tdReminderResults.SumInterest+tdReminderResults.ReminderFee AS RemainderComplete, " &
                                          "a.Language, tdReminderConditions.InterestRate, " _
                                          & " tdReminderBatches.ProcessDate + tdReminderLevels.PaymentPeriod AS ReminderDueDate , " _
                                          & " tdReminderBatches.IncomingPaymentsDate, tdReminderBatches.BatchID, c.ContactName " _
                                          & " FROM tdReminderResults INNER JOIN tdReminderBatches ON tdReminderResults.BatchID=tdReminderBatches.BatchID " _
                                          & " INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID " _
                                          & " INNER JOIN tdAddresses a ON a.AddressID=tdCustomers.AddressID " _
                                          & " LEFT JOIN tdReminderTexts ON (tdReminderTexts.LevelID=tdReminderResults.LevelID AND tdReminderTexts.Language=a.Language)" _
                                          & " LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResults.LevelID " _
                                          & " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
                                          & " LEFT JOIN tdContacts c ON c.ContactID=tdReminderResults.ContactID" _
                                          & " WHERE tdReminderResults.ReminderID=" & lReminderID
                    Else
                        ' hiddenBalance is left out of the field list by the name filter below,
                        ' while Balance is a text column that is always NULL and stays selectable.
                        sSQLReminder = "SELECT CONVERT(VARCHAR, tdReminderResultsPos.ReminderLevel) AS ReminderLevel, tdReminderResultsPos.DueDate, " _
                                       & "tdReminderResultsPos.InterestDays, tdReminderResultsPos.Invoiced, tdReminderResultsPos.Payed, tdOpenItemsDebtMain.OpenItemNr," _
                                       & " tdOpenItemsDebtSub.DocumentDate," _
                                       & " tdOpenItemsDebtMain.SumInvoiced-tdOpenItemsDebtMain.SumPayed-tdOpenItemsDebtMain.SumCashDiscount AS hiddenBalance, CONVERT(VARCHAR, NULL) AS Balance, " _
                                           & " tdReminderResultsPos.Interest, tdReminderResultsPos.DocumentNr, tdReminderConditions.InterestRate AS InterestRatePos " _
                                       & " FROM tdReminderResultsPos INNER JOIN tdOpenItemsDebtMain ON tdOpenItemsDebtMain.OpenItemID=tdReminderResultsPos.OpenItemID " _
                                       & " INNER JOIN tdOpenItemsDebtSub ON tdOpenItemsDebtSub.OpenItemSubID=tdReminderResultsPos.OpenItemSubID " _
                                       & " LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResultsPos.ReminderLevel " _
                                          & " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
                                       & " WHERE ReminderID=" & lReminderID & " ORDER BY tdReminderResultsPos.ReminderLevel DESC, tdReminderResultsPos.DueDate, tdOpenItemsDebtMain.OpenItemNr"
                    End If

                    ' The reminder query is run only to learn its columns, so a reminder without
                    ' results offers no fields.
                    rsTemp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLReminder)
                    rsTemp.MoveFirst()
                    rsOutput = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                    If Not rsTemp.EOF Then
                        For i = 0 To rsTemp.Fields.Count - 1
                            ' Besides the "hidden" and "Entity" name filters, a column is dropped
                            ' when its name is listed in tsFilterFieldsPrivate. This costs one
                            ' count query per column.
                            If (InStr(1, rsTemp.Fields(i).Name, "hidden", False) = 0 And InStr(1, rsTemp.Fields(i).Name, "Entity", False) = 0) _
                            And DataMethods.glGetDBCount(oClientInfo, "tsFilterFieldsPrivate", "FieldName=" & gsStr2Sql(rsTemp.Fields(i).Name), "*", wfEnumDataSources.wfDataSourceSystem) = 0 Then

                                rsOutput.AddNew()
                                rsOutput.Fields("Actionid").Value = 150 + i
                                ' Descriptions come from the database field descriptions instead
                                ' of a report header. As in the report branch, the ids are 150
                                ' plus the column index.
                                rsOutput.Fields("ActionDesc").Value = gsGetDBFieldDescription(oClientInfo, rsTemp.Fields(i).Name)
                                rsOutput.Fields("ActionText").Value = "$" & rsTemp.Fields(i).Name & ",0$"
                                rsOutput.Fields("Edition").Value = "*"
                                i2 = i2 + 1
                            End If
                        Next i

                        'Add some custom fields to the list
                        rsOutput.AddNew()
                        ' Reminders get only the free user command; there are no caption,
                        ' selection or footer entries.
                        rsOutput.Fields("Actionid").Value = 999
                        rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Benutzer-Befehl")
                        rsOutput.Fields("ActionText").Value = "$DataCode,0$"
                        rsOutput.Fields("ActionInfoText").Value = gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")

                    Else

                        ' When the reminder has no result row, a single message row asks the user
                        ' to create at least one reminder. Its Actionid is 150 because i is still
                        ' 0.
                        rsOutput.AddNew()
                        rsOutput.Fields("Actionid").Value = 150 + i
                        rsOutput.Fields("ActionDesc").Value = gsTranslate(oClientInfo, "Bitte erstellen Sie mindestens eine Mahnung, um das Design zu ermöglichen.")
                        rsOutput.Fields("ActionText").Value = ""

                    End If

                    rsOutput.MoveFirst()
                    grsGetDataSourceFieldNames = rsOutput

                    rsTemp.Close()

            End Select

        Catch ex As Exception
            ' Any error is logged and turns the result into Nothing, and the report body recordset
            ' is closed if it was assigned.
            oClientInfo.LogSysEvent("Error in grsGetDataSourceFieldNames:" + vbCrLf + ex.Message)
            If rsMain IsNot Nothing Then rsMain.Close()
            grsGetDataSourceFieldNames = Nothing
        End Try

    End Function

End Class
