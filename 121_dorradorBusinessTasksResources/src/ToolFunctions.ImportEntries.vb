' Synchronises task and appointment entries from an XML document into the tsTasks table, and keeps
' each user's category list in tsTaskUserCategories in step with those tasks. gbImportEntryXML
' walks every child of each wfTasks node and matches it on its EntryID against the OutlookEntryID
' column. A matching row is updated; otherwise a new row is inserted, along with any spawned
' recurrence tasks. Each entry then either refreshes the user's categories through
' gbUpdateUserTaskCategories, when its type is TASK, or refreshes its Calendar allocation. The IDs
' of all touched tasks are collected, and when the XML carries a Tasks/Filter date range, the
' current user's untouched entry-linked rows in that range are loaded as Appointment objects and
' deleted. Both functions log failures through the client info and rethrow them.
Imports System
Imports System.Data.SqlClient
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.NumberFunctions
Imports dorrador.Sys.Tools.DateFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Web.Asp.Internet.calendar
Imports dorrador.BusinessTasks.Base.General
Imports System.Collections.Generic
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Data.DataTools


Partial Public Class ToolFunctions

    ''' <summary>
    ''' Works in two modes chosen by sCategoriesAll. When it is empty, categories are harvested from
    ''' the user's tasks (all of them when lTaskID is 0, else only that task) and added without
    ''' removing any existing ones. When it is not empty, the user's list is replaced by its
    ''' contents. An empty sUserInitials means the current user. Returns True on success; any
    ''' failure is logged and rethrown.
    ''' </summary>
    Public Shared Function gbUpdateUserTaskCategories(ByVal oClientInfo As ClientInfo, Optional ByVal lTaskID As Integer = 0, Optional ByVal sCategoriesAll As String = "", Optional ByVal sUserInitials As String = "") As Boolean
        Dim sCategories() As String
        Dim oRs As Recordset
        Dim sCategory As String
        Dim sSql As String

        Try
            If sUserInitials = "" Then
                sUserInitials = oClientInfo.oClientProperties.sCurrentUser
            End If
            If sCategoriesAll = "" Then
                If lTaskID = 0 Then
                    sSql = "SELECT * FROM tsTasks WHERE UserName=" & gs2Sql(sUserInitials)
                Else
                    sSql = "SELECT * FROM tsTasks WHERE UserName=" & gs2Sql(sUserInitials) & "  AND TaskID=" & gsCStr(lTaskID)
                End If
                oRs = grsGetDBRecordsetDirect(oClientInfo, sSql)
                While Not oRs.EOF
                    ' The Category column holds a semicolon-separated list, so "Work; Home" yields
                    ' "Work" and "Home" after trimming. Rows with an empty Category add nothing.
                    If oRs("Category").sValue <> "" Then
                        sCategories = Split(oRs("Category").sValue, ";")
                        For Each sCategory In sCategories
                            sCategory = Trim(sCategory)
                            ' Apostrophes are stripped before both the existence check and the
                            ' insert, so the stored value and the lookup key always agree.
                            sCategory = Replace(sCategory, "'", "", True)
                            ' Each category is inserted only if the user does not already have it.
                            ' Because the insert happens immediately, a repeat within the same
                            ' list, such as "A;A", is also caught. An empty piece, like the one
                            ' after a trailing semicolon, goes through the same check and insert.
                            If glGetDBCount(oClientInfo, "tsTaskUserCategories", "UserInitials=" & gs2Sql(sUserInitials) & " AND Category=" & gs2Sql(sCategory), "*", wfEnumDataSources.wfDataSourceData) = 0 Then
                                sSql = "INSERT INTO tsTaskUserCategories (Category, UserInitials) VALUES (" & gs2Sql(sCategory) & "," & gs2Sql(sUserInitials) & ")"
                                glDBExecute(oClientInfo, sSql)
                            End If
                        Next
                    End If
                    oRs.MoveNext()
                End While
                oRs.Close()
                gbUpdateUserTaskCategories = True
            Else
                sCategories = Split(sCategoriesAll, ";")
                ' Deleting the user's rows first makes this mode a full replacement rather than a
                ' merge. The count check below then only guards against repeats inside
                ' sCategoriesAll itself.
                glDBDelete(oClientInfo, "tsTaskUserCategories", "UserInitials=" & gs2Sql(sUserInitials))
                For Each sCategory In sCategories
                    sCategory = Trim(sCategory)
                    sCategory = Replace(sCategory, "'", "", True)
                    If glGetDBCount(oClientInfo, "tsTaskUserCategories", "UserInitials=" & gs2Sql(sUserInitials) & " AND Category=" & gs2Sql(sCategory), "*", wfEnumDataSources.wfDataSourceData) = 0 Then
                        sSql = "INSERT INTO tsTaskUserCategories (Category, UserInitials) VALUES (" & gs2Sql(sCategory) & "," & gs2Sql(sUserInitials) & ")"
                        glDBExecute(oClientInfo, sSql)
                    End If
                Next
                gbUpdateUserTaskCategories = True
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.gbUpdateUserTaskCategories:" & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True once every entry and the optional cleanup have been processed. It returns False
    ''' without touching the database when the document has no root element. Any exception is logged
    ''' together with the last task ID and rethrown.
    ''' </summary>
    Public Shared Function gbImportEntryXML(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Boolean

        Dim oNode As XmlNode
        Dim oRootNode As XmlNode
        Dim sSql As String
        Dim lTaskID As Integer
        Dim oCal As Calendar
        Dim sFilterFrom, sFilterTo As String
        Dim oFilterNode As XmlNode
        Dim sExistingIDs As String
        Dim sDueDate As String
        Dim lPercentComplete As Integer
        Dim sImportance As String
        Dim sIsPrivate As String
        Dim sRemind As String
        Dim dRemindTime As DateTime
        Dim sRemindDate As String
        Dim sEntryID As String
        Dim lMinutesBeforeStart As Integer
        Dim dTaskDate As DateTime
        Dim oRes As Appointment
        Dim oRs As Recordset
        Dim sWhere As String

        Try
            oRootNode = oXML.documentElement
            If oRootNode Is Nothing Then
                Exit Function
            End If
            oCal = New Calendar
            sFilterFrom = ""
            sFilterTo = ""
            sExistingIDs = ""
            ' When a Filter node exists, its DateFrom and DateTo children are read. The
            ' stale-entry deletion at the end runs only if both are non-empty.
            oFilterNode = oRootNode.selectSingleNode("//Tasks/Filter")
            If Not oFilterNode Is Nothing Then
                sFilterFrom = oRootNode.selectSingleNode("//Tasks/Filter/DateFrom").text
                sFilterTo = oRootNode.selectSingleNode("//Tasks/Filter/DateTo").text
            End If
            If Not oRootNode.selectNodes("//wfTasks") Is Nothing Then
                For Each oNode0 As XmlNode In oRootNode.selectNodes("//wfTasks")
                    ' Each child of a wfTasks node is one entry. The entry's sub-nodes are read by
                    ' name, and the code expects EntryID, StartDate, EndDate, Importance, Subject,
                    ' Body, Complete, Status and OutlookTypeID to be present.
                    For Each oNode1 As XmlNode In oNode0.childNodes()
                        sWhere = "OutlookEntryID=" & gs2Sql(oNode1.selectSingleNode("EntryID").text)
                        ' The default of -1 signals that no tsTasks row carries this EntryID,
                        ' which selects the insert branch below.
                        lTaskID = glGetDBValue(oClientInfo, "TaskID", "tsTasks", sWhere, -1, wfEnumDataSources.wfDataSourceData)
                        If lTaskID <> -1 Then
                            'Task exists
                            sExistingIDs = sExistingIDs & "," & lTaskID
                            ' An empty start date, or one equal to 4501-01-01, counts as missing.
                            ' It then takes the end date if that is usable, otherwise today's
                            ' date. After that, a missing end date takes the start date, so both
                            ' values always parse below.
                            If oNode1.selectSingleNode("StartDate").text = "" OrElse CDate(oNode1.selectSingleNode("StartDate").text) = DateSerial(4501, 1, 1) Then
                                If oNode1.selectSingleNode("EndDate").text <> "" AndAlso CDate(oNode1.selectSingleNode("EndDate").text) <> DateSerial(4501, 1, 1) Then
                                    oNode1.selectSingleNode("StartDate").text = oNode1.selectSingleNode("EndDate").text
                                Else
                                    ' The date is written back into the XML node as
                                    ' culture-formatted text, and CDate parses it again later
                                    ' under the same culture.
                                    oNode1.selectSingleNode("StartDate").text = Date.Today.Date.ToString
                                End If
                            End If
                            If oNode1.selectSingleNode("EndDate").text = "" OrElse CDate(oNode1.selectSingleNode("EndDate").text) = DateSerial(4501, 1, 1) Then
                                oNode1.selectSingleNode("EndDate").text = oNode1.selectSingleNode("StartDate").text
                            End If

                            sIsPrivate = "0"
                            If Not (oNode1.selectSingleNode("IsPrivate") Is Nothing) Then
                                sIsPrivate = gsCStr(glCInt(oNode1.selectSingleNode("IsPrivate").text))
                            End If
                            sImportance = "0"
                            ' Incoming importance is remapped: 0 becomes 1, 1 becomes 0, 2 stays
                            ' 2, and any other value falls back to 0.
                            Select Case oNode1.selectSingleNode("Importance").text
                                Case "1"
                                    sImportance = "0"
                                Case "2"
                                    sImportance = "2"
                                Case "0"
                                    sImportance = "1"
                            End Select
                            sRemind = "0"
                            If Not (oNode1.selectSingleNode("ReminderSet") Is Nothing) Then
                                Dim sTemp As String
                                ' Only "true", in any letter case, switches the reminder on,
                                ' stored as -1. A missing node or any other text leaves it at 0.
                                sTemp = oNode1.selectSingleNode("ReminderSet").text.ToLower
                                If sTemp = "true" Then
                                    sRemind = "-1"
                                ElseIf sTemp = "false" Then
                                    sRemind = "0"
                                Else
                                    sRemind = "0"
                                End If
                            End If
                            ' The literal Null goes straight into the SQL when no reminder date
                            ' applies. ReminderMinutesBeforeStart is subtracted from the start
                            ' date, so a 10:00 start with 15 minutes gives 09:45. A ReminderTime
                            ' node, when present, overrides that result.
                            sRemindDate = "Null"
                            If sRemind <> "0" Then
                                If Not (oNode1.selectSingleNode("ReminderMinutesBeforeStart") Is Nothing) Then
                                    dRemindTime = CDate(oNode1.selectSingleNode("StartDate").text)
                                    dRemindTime = dRemindTime.AddMinutes(glCInt(oNode1.selectSingleNode("ReminderMinutesBeforeStart").text) * -1)
                                    sRemindDate = gsDtToSql(dRemindTime)
                                End If
                                If Not (oNode1.selectSingleNode("ReminderTime") Is Nothing) Then
                                    dRemindTime = CDate(oNode1.selectSingleNode("ReminderTime").text)
                                    sRemindDate = gsDtToSql(dRemindTime)
                                End If
                            End If
                            lPercentComplete = 0
                            If Not (oNode1.selectSingleNode("PercentComplete") Is Nothing) Then
                                lPercentComplete = glCInt(oNode1.selectSingleNode("PercentComplete").text)
                            End If
                            ' Subject and Body are set only when non-empty, so an empty value
                            ' keeps the stored text; the subject is cut to 200 characters.
                            ' Location and Category become empty strings when their nodes are
                            ' missing. Complete maps to -1 or 0, and the row is matched through
                            ' the same OutlookEntryID clause used for the lookup.
                            sSql = "UPDATE tsTasks " & _
                                " SET " & IIf(oNode1.selectSingleNode("Subject").text = "", "", " TaskDesc=" & gsStr2Sql(Left(oNode1.selectSingleNode("Subject").text, 200)) & ",") & IIf(oNode1.selectSingleNode("Body").text = "", "", " TaskText=" & gsStr2Sql(oNode1.selectSingleNode("Body").text) & ",") & _
                            " TaskDate=" & gsDtToSql(CDate(oNode1.selectSingleNode("StartDate").text)) & ", TaskDueDate=" & gsDtToSql(CDate(oNode1.selectSingleNode("EndDate").text)) & ", TaskDone=" & IIf(CBool(oNode1.selectSingleNode("Complete").text), -1, 0) & ", TaskState=" & glCInt(oNode1.selectSingleNode("Status").text) & ", TaskLocation=" & IIf(Not oNode1.selectSingleNode("Location") Is Nothing, gs2Sql(oNode1.selectSingleNode("Location").text, 100), "''") & _
                            ", Category=" & IIf(Not oNode1.selectSingleNode("Category") Is Nothing, gs2Sql(oNode1.selectSingleNode("Category").text, 150), "''") & ", Importance=" & glCInt(sImportance) & _
                            ", IsPrivate=" & glCInt(sIsPrivate) & ", Remind=" & glCInt(sRemind) & ", ReminderDate=" & sRemindDate & ", PercentComplete=" & lPercentComplete & _
                            " WHERE " & sWhere
                            glDBExecute(oClientInfo, sSql)
                            ' A TASK-type entry refreshes the user's categories from this task
                            ' only. Any other type has its existing calendar allocation updated
                            ' through a freshly initialised Calendar.
                            If UCase(oNode1.selectSingleNode("OutlookTypeID").text) = "TASK" Then
                                gbUpdateUserTaskCategories(oClientInfo, lTaskID)
                            Else
                                oCal = New Calendar
                                oCal.bInit(oClientInfo, 0, -1)
                                oCal.bUpdateTaskAllocation(oClientInfo, lTaskID, 0)
                                oCal = Nothing
                            End If
                        Else
                            'Task does not exist
                            lTaskID = glGetNextRecordID(oClientInfo, "tsTasks")
                            ' A new ID is added to the kept list straight away, so the cleanup
                            ' step cannot delete the row just inserted.
                            sExistingIDs = sExistingIDs & "," & lTaskID
                            If oNode1.selectSingleNode("StartDate").text = "" OrElse CDate(oNode1.selectSingleNode("StartDate").text) = DateSerial(4501, 1, 1) Then
                                If oNode1.selectSingleNode("EndDate").text <> "" AndAlso CDate(oNode1.selectSingleNode("EndDate").text) <> DateSerial(4501, 1, 1) Then
                                    oNode1.selectSingleNode("StartDate").text = oNode1.selectSingleNode("EndDate").text
                                Else
                                    oNode1.selectSingleNode("StartDate").text = Date.Today.Date.ToString
                                End If
                            End If
                            If oNode1.selectSingleNode("EndDate").text = "" OrElse CDate(oNode1.selectSingleNode("EndDate").text) = DateSerial(4501, 1, 1) Then
                                oNode1.selectSingleNode("EndDate").text = oNode1.selectSingleNode("StartDate").text
                            End If

                            sIsPrivate = "0"
                            If Not (oNode1.selectSingleNode("IsPrivate") Is Nothing) Then
                                sIsPrivate = gsCStr(glCInt(oNode1.selectSingleNode("IsPrivate").text))
                            End If
                            sImportance = "0"
                            Select Case oNode1.selectSingleNode("Importance").text
                                Case "1"
                                    sImportance = "0"
                                Case "2"
                                    sImportance = "2"
                                Case "0"
                                    sImportance = "1"
                            End Select
                            sRemind = "0"
                            If Not (oNode1.selectSingleNode("ReminderSet") Is Nothing) Then
                                Dim sTemp As String
                                sTemp = oNode1.selectSingleNode("ReminderSet").text.ToLower
                                If sTemp = "true" Then
                                    sRemind = "-1"
                                ElseIf sTemp = "false" Then
                                    sRemind = "0"
                                Else
                                    sRemind = "0"
                                End If
                            End If
                            sRemindDate = "Null"
                            If sRemind <> "0" Then
                                dRemindTime = CDate(oNode1.selectSingleNode("StartDate").text)
                                If Not (oNode1.selectSingleNode("ReminderMinutesBeforeStart") Is Nothing) Then
                                    dRemindTime = dRemindTime.AddMinutes(glCInt(oNode1.selectSingleNode("ReminderMinutesBeforeStart").text) * -1)
                                    sRemindDate = gsDtToSql(dRemindTime)
                                End If
                                If Not (oNode1.selectSingleNode("ReminderTime") Is Nothing) Then
                                    dRemindTime = CDate(oNode1.selectSingleNode("ReminderTime").text)
                                    sRemindDate = gsDtToSql(dRemindTime)
                                End If
                            End If
                            lPercentComplete = 0
                            If Not (oNode1.selectSingleNode("PercentComplete") Is Nothing) Then
                                lPercentComplete = glCInt(oNode1.selectSingleNode("PercentComplete").text)
                            End If
                            ' New rows get TaskCycle and TaskType 0 and the current user as both
                            ' UserName and CreatorName. OutlookTypeID is stored as 0 for TASK and
                            ' 1 for anything else, and CreationDate is now. Unlike the update,
                            ' Subject and Body are always written, even when empty.
                            sSql = "INSERT tsTasks (TaskID,TaskDesc,TaskText,TaskDate,TaskDueDate," & _
                                "  TaskDone,TaskCycle,TaskType,UserName,CreatorName,Importance,TaskState,TaskLocation,OutlookTypeID,Category,OutlookEntryID,IsPrivate,Remind,ReminderDate,PercentComplete,CreationDate) VALUES (" & gsCStr(lTaskID) & "," & gs2Sql(oNode1.selectSingleNode("Subject").text, 200) & "," & gsStr2Sql(oNode1.selectSingleNode("Body").text) & "," & gsDateTime2Sql(oNode1.selectSingleNode("StartDate").text) & "," & gsDateTime2Sql(oNode1.selectSingleNode("EndDate").text) & "," & IIf(gbCBool(oNode1.selectSingleNode("Complete").text), -1, 0) & _
                                ",0,0," & gs2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & gs2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & sImportance & "," & glCInt(oNode1.selectSingleNode("Status").text) & _
                                "," & IIf(Not oNode1.selectSingleNode("Location") Is Nothing, gs2Sql(oNode1.selectSingleNode("Location").text, 100) & ",", "'',") & IIf(UCase(oNode1.selectSingleNode("OutlookTypeID").text) = "TASK", 0, 1) & _
                                "," & IIf(Not oNode1.selectSingleNode("Category") Is Nothing, gs2Sql(oNode1.selectSingleNode("Category").text, 150) & ",", "'',") & "" & _
                                gs2Sql(oNode1.selectSingleNode("EntryID").text) & "," & sIsPrivate & "," & _
                                sRemind & "," & sRemindDate & "," & lPercentComplete & "," & gsDateTime2Sql(Date.Now) & ")"
                            glDBExecute(oClientInfo, sSql)
                            ' This match is case-sensitive, unlike ReminderSet, so only the exact
                            ' text "true" triggers recurrence. The series tasks are inserted
                            ' first, then their IDs are appended to the kept list with no
                            ' separator added here.
                            If gsGetXMLSubNodeText(oNode1, "IsRecurring", "") = "true" Then
                                ' Add the spawned recurrence tasks and return a string of the task IDs
                                mbInsertRecurrenceAppointments(oClientInfo, lTaskID, oNode1)
                                sExistingIDs = sExistingIDs & sGetTaskSeriesTasks(oClientInfo, lTaskID)
                            End If
                            If UCase(oNode1.selectSingleNode("OutlookTypeID").text) = "TASK" Then
                                gbUpdateUserTaskCategories(oClientInfo, lTaskID)
                            Else
                                oCal = New Calendar
                                oCal.bInit(oClientInfo, 0, -1)
                                ' New non-task entries get a fresh allocation through
                                ' lMakeTaskAllocation, while existing ones above use
                                ' bUpdateTaskAllocation.
                                oCal.lMakeTaskAllocation(oClientInfo, lTaskID, "", 0)
                                oCal = Nothing
                            End If
                        End If
                    Next
                Next
            End If
            ' Removes the leading comma, so ",12,15" becomes "12,15", ready for the NOT IN list.
            sExistingIDs = Mid(sExistingIDs, 2)
            ' Both filter dates must be present; with only one, nothing is deleted.
            If sFilterFrom <> "" And sFilterTo <> "" Then
                ' delete appointments that are not in the appointment list from Outlook
                sWhere = "UserName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                sWhere = gsClauseAnd(sWhere, "CreatorName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                sWhere = gsClauseAnd(sWhere, "TaskDate>=" & gsDate2Sql(sFilterFrom))
                sWhere = gsClauseAnd(sWhere, "TaskDate<=" & gsDate2Sql(sFilterTo))
                ' Keeps only rows that are either series occurrences (non-zero cycle with a series
                ' ID) or standalone tasks (zero cycle and no series ID).
                sWhere = gsClauseAnd(sWhere, "((TaskCycle <> 0) AND NOT (TaskSeriesID IS NULL) OR (TaskCycle = 0) AND (TaskSeriesID IS NULL))")
                sWhere = gsClauseAnd(sWhere, "NOT (OutlookEntryID IS NULL)")
                ' When no entry was touched, the NOT IN clause is left out, so every other
                ' matching row in the date range is deleted.
                If Not String.IsNullOrEmpty(sExistingIDs) Then sWhere = gsClauseAnd(sWhere, "TaskID NOT IN(" & sExistingIDs & ")")
                ' Rows without an entry ID or without a ResourcePlanningID are never deleted by
                ' this cleanup.
                sWhere = gsClauseAnd(sWhere, "ResourcePlanningID IS NOT NULL")
                oRs = grsGetDBRecordset(oClientInfo, "TaskID", "tsTasks", sWhere, "", "", wfEnumDataSources.wfDataSourceData)
                ' A single Appointment object is reused, loading and deleting each stale task in
                ' turn.
                oRes = New Appointment
                While Not oRs.EOF
                    oRes.gbLoad(oClientInfo, oRs("TaskID").lValue)
                    oRes.gbDel()
                    oRs.MoveNext()
                End While
                oRs.Close()
            End If
            oCal = Nothing
            gbImportEntryXML = True
        Catch ex As Exception
            ' lTaskID in the message identifies the entry being processed when the failure
            ' happened.
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.gbImportEntryXML:" & lTaskID & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function

End Class
