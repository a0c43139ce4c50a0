' Builds one XML string of a user's tasks for synchronisation by querying the database twice and
' concatenating a wfTask element per row under a wfTasks root. The first pass takes tasks linked
' through resource planning to the user's resource ID, filters them on allocation dates, and drops
' repeated TaskIDs. The second pass takes tasks assigned by user name with no planning link and
' filters them on due date. OutlookTypeID tells the two kinds apart: 1 for planned entries, 0 for
' plain tasks. Any exception is logged with its message and then rethrown to the caller.
Imports dorrador.BusinessTasks.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.XML
Imports dorrador.Web.Tools
Imports dorrador.Sys.Permissions
Imports dorrador.BusinessTasks.mail
Imports dorrador.BusinessTasks.database.tools
Imports dorrador.Sys.Email
Imports dorrador.Sys.documents


Partial Public Class ToolFunctions

#Region "Synchroization"

#Region "Get Private Entrys"

    ''' <summary>
    ''' Empty initials fall back to the current user of the client; date strings that are empty or
    ''' not parseable as dates add no filter, so both passes then return every matching task.
    ''' </summary>
    Public Shared Function gsGetEntryXML(ByVal oClientInfo As ClientInfo, _
                                         Optional ByVal sDateFrom As String = "", _
                                         Optional ByVal sDateTo As String = "", _
                                         Optional ByVal sUserInitials As String = "") As String

        Dim sSql As String = ""
        Dim icount As Integer
        ' Keyed by TaskID so that a task joined to several allocation rows is written only once in
        ' the first pass.
        Dim oID As Collection
        Dim oRs As Recordset
        oID = New Collection

        Try
            If sUserInitials = "" Then
                sUserInitials = oClientInfo.oClientProperties.sCurrentUser
            End If

            Dim sTasksQuery As String
            Dim sResult As String
            Dim iResourceID As Integer

            'get Id of User
            iResourceID = glGetDBValue(oClientInfo, "ResourceID", "tdResources", "Userinitials=" & gsStr2Sql(sUserInitials))

            ' The lower bound is inclusive on the allocation start.
            If (sDateFrom <> "") And IsDate(sDateFrom) Then
                sSql = gsClauseAnd(sSql, " AllocFrom>=" & gsDtToSql(CDate(sDateFrom)))
            End If

            If (sDateTo <> "") And IsDate(sDateTo) Then
                ' Adding one day and using "<" makes the To date inclusive: a To of some day
                ' becomes "before midnight of the next day", so allocations ending at any time on
                ' that day still match.
                sSql = gsClauseAnd(sSql, " AllocTo<" & gsDtToSql(CDate(sDateTo).AddDays(1)))
            End If

            ' Limits rows to the allocations of the resource found for the initials; planned tasks
            ' need a positive planning ID, and tasks belonging to a series are left out.
            sSql = gsClauseAnd(sSql, "ResourceID =" & iResourceID)
            sSql = gsClauseAnd(sSql, "ResourcePlanningID >0")
            sSql = gsClauseAnd(sSql, "TaskSeriesID IS NULL")

            'Get Entries
            sTasksQuery = "SELECT * FROM tdResourceAllocation RIGHT JOIN tsTasks ON tdResourceAllocation.AllocationPlanID=tsTasks.ResourcePlanningID" & _
                                " WHERE " & sSql

            ' The join matches each task's ResourcePlanningID to an allocation plan, so one task
            ' can appear in as many rows as it has allocations.
            oRs = grsGetDBRecordsetDirect(oClientInfo, sTasksQuery)

            icount = oRs.RecordCount

            sResult = "<wfTasks>"

            While Not oRs.EOF

                ' The TaskID serves as both value and key; a repeated ID is skipped instead of
                ' raising the duplicate-key error that Add would give.
                If Not oID.bItemExists(oRs.Fields("TaskID").sValue) Then
                    oID.Add(oRs.Fields("TaskID").sValue, oRs.Fields("TaskID").sValue)
                    sResult += "<wfTask>"
                    ' CreationTime is filled with today's date at export time, not with a value
                    ' stored on the task.
                    sResult += "<CreationTime>" & gsFormatDateTime(DateTime.Today, DateTime.Today) & "</CreationTime>"
                    sResult += "<UserName>" & System.Security.SecurityElement.Escape(sUserInitials) & "</UserName>"
                    sResult += "<CreatorName>" & System.Security.SecurityElement.Escape(oRs.Fields("CreatorName").sValue) & "</CreatorName>"
                    sResult += "<StartDate>" & oRs.Fields("Taskdate").sValue & "</StartDate>"
                    sResult += "<EndDate>" & oRs.Fields("TaskDueDate").sValue & "</EndDate>"
                    sResult += "<DateCompleted></DateCompleted>"
                    sResult += "<Duration></Duration>"
                    ' A null Importance or PercentComplete is written as "0" so the element always
                    ' holds a number.
                    sResult += "<Importance>" & IIf(IsDBNull(oRs.Fields("Importance").Value), "0", oRs.Fields("Importance").sValue) & "</Importance>"
                    sResult += "<Status>" & gsCStr(oRs.Fields("TaskState").Value) & "</Status>"
                    ' TaskDone holds "-1" for true, so only that exact string gives "true";
                    ' anything else, including empty, gives "false".
                    sResult += "<Complete>" & IIf(oRs.Fields("TaskDone").sValue = "-1", "true", "false") & "</Complete>"
                    ' Free-text fields go into CDATA sections instead of being escaped like the
                    ' name and category fields.
                    sResult += "<Subject><![CDATA[" & oRs.Fields("TaskDesc").sValue & "]]></Subject>"
                    sResult += "<Body><![CDATA[" & oRs.Fields("TaskText").sValue & "]]></Body>"
                    sResult += "<Location><![CDATA[" & oRs.Fields("TaskLocation").sValue & "]]></Location>"
                    sResult += "<PercentComplete>" & IIf(IsDBNull(oRs.Fields("PercentComplete").Value), "0", oRs.Fields("PercentComplete").sValue) & "</PercentComplete>"
                    sResult += "<EntryID>" & oRs.Fields("OutlookEntryID").sValue & "</EntryID>"
                    ' Marks entries that come from resource planning; the second pass writes 0.
                    sResult += "<OutlookTypeID>1</OutlookTypeID>"
                    sResult += "<Category>" & System.Security.SecurityElement.Escape(oRs.Fields("Category").sValue) & "</Category>"
                    sResult += "<TaskID>" & oRs.Fields("TaskID").sValue & "</TaskID>"
                    sResult += "<IsPrivate>" & oRs.Fields("IsPrivate").sValue & "</IsPrivate>"
                    sResult += "</wfTask>"
                    sResult += vbCrLf
                End If

                oRs.MoveNext()
            End While

            'Get Entries
            sSql = " UserName=" & gsStr2Sql(sUserInitials)

            ' The second pass rebuilds the filter from scratch around the user name and applies
            ' the date range to the due date instead of allocation dates, again with an inclusive
            ' To date.
            If (sDateFrom <> "") And IsDate(sDateFrom) Then
                sSql = gsClauseAnd(sSql, " TaskDueDate>=" & gsDtToSql(CDate(sDateFrom)))
            End If

            If (sDateTo <> "") And IsDate(sDateTo) Then
                sSql = gsClauseAnd(sSql, " TaskDueDate<" & gsDtToSql(CDate(sDateTo).AddDays(1)))
            End If

            ' Only tasks with no planning link are taken here, so tasks already written by the
            ' first pass are not repeated.
            sSql = gsClauseAnd(sSql, "(ResourcePlanningID IS NULL) OR (ResourcePlanningID =0)")

            sTasksQuery = "SELECT * FROM tsTasks " & _
                                        " WHERE " & sSql

            oRs = grsGetDBRecordsetDirect(oClientInfo, sTasksQuery)

            ' This query reads one table, so each TaskID appears once and no duplicate check is
            ' needed.
            While Not oRs.EOF

                sResult += "<wfTask>"
                sResult += "<CreationTime>" & gsFormatDateTime(DateTime.Today, DateTime.Today) & "</CreationTime>"
                sResult += "<UserName>" & System.Security.SecurityElement.Escape(sUserInitials) & "</UserName>"
                sResult += "<CreatorName>" & System.Security.SecurityElement.Escape(oRs.Fields("CreatorName").sValue) & "</CreatorName>"
                sResult += "<StartDate>" & oRs.Fields("Taskdate").sValue & "</StartDate>"
                sResult += "<EndDate>" & oRs.Fields("TaskDueDate").sValue & "</EndDate>"
                sResult += "<DateCompleted></DateCompleted>"
                sResult += "<Duration></Duration>"
                sResult += "<Importance>" & IIf(IsDBNull(oRs.Fields("Importance").Value), "0", oRs.Fields("Importance").sValue) & "</Importance>"
                sResult += "<Status>" & gsCStr(oRs.Fields("TaskState").Value) & "</Status>"
                sResult += "<Complete>" & IIf(oRs.Fields("TaskDone").sValue = "-1", "true", "false") & "</Complete>"
                sResult += "<Subject><![CDATA[" & oRs.Fields("TaskDesc").sValue & "]]></Subject>"
                sResult += "<Body><![CDATA[" & oRs.Fields("TaskText").sValue & "]]></Body>"
                sResult += "<Location><![CDATA[" & oRs.Fields("TaskLocation").sValue & "]]></Location>"
                sResult += "<PercentComplete>" & IIf(IsDBNull(oRs.Fields("PercentComplete").Value), "0", oRs.Fields("PercentComplete").sValue) & "</PercentComplete>"
                sResult += "<EntryID>" & oRs.Fields("OutlookEntryID").sValue & "</EntryID>"
                sResult += "<OutlookTypeID>0</OutlookTypeID>"
                sResult += "<Category>" & System.Security.SecurityElement.Escape(oRs.Fields("Category").sValue) & "</Category>"
                sResult += "<TaskID>" & oRs.Fields("TaskID").sValue & "</TaskID>"
                sResult += "<IsPrivate>" & oRs.Fields("IsPrivate").sValue & "</IsPrivate>"
                sResult += "</wfTask>"
                sResult += vbCrLf

                oRs.MoveNext()
            End While

            ' The root is closed only after both passes, so an empty result is just an empty
            ' wfTasks element.
            sResult += "</wfTasks>"

            gsGetEntryXML = sResult

        Catch ex As Exception
            ' The error is logged with its message before being rethrown, so the caller still sees
            ' the failure.
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.gsGetEntryXML" & vbCrLf &
                                    ex.Message)
            Throw ex
        End Try

    End Function

#End Region

#End Region

End Class
