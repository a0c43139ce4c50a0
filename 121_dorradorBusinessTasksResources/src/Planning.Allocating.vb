' Turns a resource planning's allocation requests into concrete bookings in tdResourceAllocation
' and keeps the planning records in step with them. bTransferToAlloc reads the requests through
' grsGetPlanningAllocations, which adds a row for each sub-resource. When a whole planning is
' transferred it first clears earlier bookings with bRemoveFromAlloc. It then asks the calendar
' for time slots for each request, inserts one booking per slot, and writes the planning and
' request times back. bRemoveFromAlloc deletes bookings and resets the state to Planned, and can
' mail the resource first. The two task methods copy a task's dates and description onto its
' planning and its allocation requests.
Option Strict Off
Option Explicit On


Imports dorrador.Sys.Data.sysDBHelper
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods2

Imports dorrador.Sys.CultureInfoHelper
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools.sysEMail

Imports dorrador.FileManagement.InfoShareModel

Imports dorrador.Documents.DocumentFunctions

Partial Public Class Planning

#Region "Allocating"

	''' <summary>
	''' A planning allocation ID of -1 means every request of the planning; only that case deletes
	''' existing bookings first. Returns True on success; any exception is logged and the function
	''' falls through, returning False.
	''' </summary>
	Function bTransferToAlloc(ByVal oClientInfo As ClientInfo, Optional ByVal lPlanningID As Integer = 0, _
 Optional ByVal lPlanningAllocationID As Integer = -1, _
 Optional ByVal lCalendarID As Integer = 0, _
 Optional ByVal bCheckUtilization As Boolean = True, _
 Optional ByVal bCheckSpecialDayes As Boolean = True, _
 Optional ByVal bUpdatePlanningAllocations As Boolean = True, _
 Optional ByVal bIgnoreTimeModel As Boolean = False) As Boolean
		Dim lCount As Double
		Dim sSql As String = ""
		Dim oResource As New Resource
		Dim lAllocationID As Integer
		Dim sClause As String
		Try
			Dim oCalendar As New Calendar

			' A zero ID falls back to the loaded planning, and bInit runs only when no planning is
			' loaded yet. The start and end updates after the loop key on mlPlanningID, not on
			' lPlanningID.
			If lPlanningID = 0 Then lPlanningID = mlPlanningID
			If mlPlanningID = 0 And lPlanningID <> 0 Then
				bInit(oClientInfo, lPlanningID)
			End If

			Dim oPlanningAllocationRecordset As Recordset = grsGetPlanningAllocations(lPlanningID, lPlanningAllocationID)

			' A transfer of one request leaves existing bookings in place and adds new ones.
			If lPlanningAllocationID = -1 Then bRemoveFromAlloc(oClientInfo, lPlanningID, , lCalendarID)   'remove previous allocations

			While Not oPlanningAllocationRecordset.EOF()
				' A null priority is replaced by 0 on the row before its text is concatenated into
				' the INSERT below.
				If IsDBNull(oPlanningAllocationRecordset("Priority").Value) Then oPlanningAllocationRecordset("Priority").Value = 0

				' The calendar splits the request's Amount into slots for the resource, starting
				' at FromTime and bounded by MaxUsage and AmountPerDay. A result of Nothing skips
				' the request entirely, including its state change.
				Dim oAllocationRecordset As Recordset = grsGetCalendarAllocationsForAmount(oClientInfo, _
												oPlanningAllocationRecordset("ResourceID").lValue,
												oPlanningAllocationRecordset.Item("FromTime").dtValue,
												oPlanningAllocationRecordset.Item("Amount").cValue,
												oPlanningAllocationRecordset.Item("MaxUsage").sValue,
												bCheckUtilization, bCheckSpecialDayes, , oPlanningAllocationRecordset.Item("AmountPerDay").cValue, bIgnoreTimeModel)

				If Not oAllocationRecordset Is Nothing Then
					While Not oAllocationRecordset.EOF()
						sClause = " AllocationPlanID=" & CStr(lPlanningID)

                           ''Only add resource allocations with workload !!!
                           If gsDateTime2Sql(oPlanningAllocationRecordset("FromTime").dtValue) <> "NULL" And gsDateTime2Sql(oPlanningAllocationRecordset("ToTime").dtValue) <> "NULL" Then

                               ' Each slot gets a new allocation ID from the calendar's counter.
                               lAllocationID = glGetNextallocationID(oClientInfo, lCalendarID)
                               ' AllocAmount is stored in seconds; for example, a slot from 08:00
                               ' to 12:00 gives 14400.
                               lCount = DateDiff("s", oAllocationRecordset("FromTime").dtValue, oAllocationRecordset("ToTime").dtValue)
                               If lPlanningAllocationID <> -1 Then
                                   ' For a single-request transfer, an empty request description
                                   ' is filled from the planning's PlanningDesc on the recordset
                                   ' row so the INSERT picks it up.
                                   If oPlanningAllocationRecordset("PlanningAllocationDesc").sValue = "" Then oPlanningAllocationRecordset("PlanningAllocationDesc").Value = gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "Planningid=" & oPlanningAllocationRecordset("PlanningID").lValue)
                               End If

                               ' Utilization takes the request's MaxUsage. AllocationPlanID and
                               ' PlanningAllocationID link the booking back, so the delete and
                               ' refresh methods can filter on them.
                               sSql = " INSERT tdResourceAllocation " &
                                  "(AllocationID," &
                                  "AllocFrom," &
                                  "AllocTo," &
                                  "CalendarID," &
                                  "ResourceID," &
                                  "AllocAmount," &
                                  "AllocPriority," &
                                  "AllocationPlanID," &
                                  "PlanningAllocationID," &
                                  "Utilization," &
                                  "AllocDesc" &
                                  ") " &
                                  " VALUES " &
                                  "(" & lAllocationID & "," &
                                  gsDateTime2Sql(oAllocationRecordset("FromTime").dtValue) & "," &
                                  gsDateTime2Sql(oAllocationRecordset("ToTime").dtValue) & ", " &
                                  lCalendarID & ", " &
                                  oPlanningAllocationRecordset("ResourceID").sValue & ", " &
                                  lCount & ", " &
                                  oPlanningAllocationRecordset("Priority").sValue & ", " &
                                  oPlanningAllocationRecordset("PlanningID").sValue & ", " &
                                  oPlanningAllocationRecordset("PlanningAllocationID").sValue & ", " &
                                  oPlanningAllocationRecordset("MaxUsage").sValue & ", " &
                                  gsStr2Sql(oPlanningAllocationRecordset("PlanningAllocationDesc").sValue) &
                                      ")"
                               glDBExecute(oClientInfo, sSql)
                           End If

                           oAllocationRecordset.MoveNext()
					End While

					oAllocationRecordset.Close()
					' The request is marked Allocated once its slots have been walked, whether or
					' not any row passed the time check and was inserted.
					bSetState(oClientInfo, wfEnumPlanningState.Allocated, , oPlanningAllocationRecordset("PlanningAllocationID").lValue)
				End If
				oPlanningAllocationRecordset.MoveNext()
			End While

			oPlanningAllocationRecordset.Close()

			' FromTo takes both start and end from the bookings. Forwards keeps the start and
			' moves the end. Backwards keeps the end and moves the start.
			Select Case lDirection
				Case wfEnumPlanningDirection.FromTo
                       Call glDBUpdate(oClientInfo, "tdResourcePlannings", "StartTime=" & gsDateTime2Sql(dtGetPlanStart()), "PlanningID=" & CStr(mlPlanningID))
                       Call glDBUpdate(oClientInfo, "tdResourcePlannings", "EndTime=" & gsDateTime2Sql(dtGetPlanEnd()), "PlanningID=" & CStr(mlPlanningID))
                   Case wfEnumPlanningDirection.Forwards
                       Call glDBUpdate(oClientInfo, "tdResourcePlannings", "EndTime=" & gsDateTime2Sql(dtGetPlanEnd()), "PlanningID=" & CStr(mlPlanningID))
                   Case wfEnumPlanningDirection.Backwards
                       Call glDBUpdate(oClientInfo, "tdResourcePlannings", "StartTime=" & gsDateTime2Sql(dtGetPlanStart()), "PlanningID=" & CStr(mlPlanningID))
               End Select

               ' The refresh covers all requests of the planning (ID -1) in the same calendar that
               ' was just booked.
               If bUpdatePlanningAllocations Then
                   Call bUpdatePlanningAllocationsFromCalendar(oClientInfo, lPlanningID, , lCalendarID)
               End If

               Return True

		Catch ex As Exception
			' The last SQL text built is logged with the error, so a failing INSERT shows its
			' statement.
			oClientInfo.LogSysEvent("Error in wfResources.Planning.bTransferToAlloc:" & sSql & vbCrLf & ex.Message)
		End Try

	End Function

	''' <summary>
	''' For each request row the same query runs, reading the planning's bookings in the calendar
	''' ordered by AllocFrom. The first booking's AllocFrom becomes FromTime and the last booking's
	''' AllocTo becomes ToTime, each on the request named by that booking. With ID -1 the bookings
	''' of all requests are mixed: request 1 booked 08:00–10:00 and request 2 booked 10:00–12:00
	''' gives request 1 FromTime 08:00 and request 2 ToTime 12:00.
	''' </summary>
	Function bUpdatePlanningAllocationsFromCalendar(ByVal oClientInfo As ClientInfo, Optional ByVal lPlanningID As Integer = 0, _
 Optional ByVal lPlanningAllocationID As Integer = -1, _
 Optional ByVal lCalendarID As Integer = 0) As Boolean
		Dim oResource As New Resource
		Try
			Dim sSql As String


			If lPlanningID = 0 Then lPlanningID = mlPlanningID
			If mlPlanningID = 0 And lPlanningID <> 0 Then
				bInit(oClientInfo, lPlanningID)
			End If

			Dim oPlanningAllocationRecordset As Recordset = grsGetPlanningAllocations(lPlanningID, lPlanningAllocationID)
			While Not oPlanningAllocationRecordset.EOF()

				sSql = "Select * from tdResourceAllocation where " &
					   "CalendarID=" & lCalendarID &
						" AND AllocationPlanID=" & lPlanningID &
						IIf(lPlanningAllocationID <> -1, " AND PlanningAllocationID=" & lPlanningAllocationID, "") &
						" ORDER BY AllocFrom "

				Dim orsAllocations As Recordset = grsGetDBRecordsetDirect(oClientInfo, sSql)

				If Not orsAllocations.EOF Then
					glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "FromTime=" & gsDateTime2Sql(orsAllocations("AllocFrom").dtValue), "PlanningID=" & lPlanningID & " AND PlanningAllocationID=" & orsAllocations("PlanningAllocationID").lValue)

				End If
				' MoveLast reaches the booking with the latest AllocFrom because of the ORDER BY.
				If Not orsAllocations.EOF Then orsAllocations.MoveLast()

				If Not orsAllocations.EOF Then
					glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "ToTime=" & gsDateTime2Sql(orsAllocations("AllocTo").dtValue), "PlanningID=" & lPlanningID & " AND PlanningAllocationID=" & orsAllocations("PlanningAllocationID").lValue)
				End If

				orsAllocations.Close()

				oPlanningAllocationRecordset.MoveNext()
			End While

			oPlanningAllocationRecordset.Close()

			Return True

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in wfResources.Planning.bUpdatePlanningAllocationsFromCalendar:" & vbCrLf & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Group rows (IsGroup = -1) are never returned. On error the result is Nothing, so a caller's
	''' EOF test throws and lands in its own Catch.
	''' </summary>
	Function grsGetPlanningAllocations(Optional ByVal lPlanningID As Integer = 0, Optional ByVal lPlanningAllocationID As Integer = -1, Optional ByVal bWithSubResources As Boolean = True) As Recordset
		Dim sResources() As String
		Dim lMaxUsagePercent As Integer
		Dim oNewRs As Recordset = Nothing
		Dim oResource As New Resource
		Dim sSql As String = ""
		Try
			If lPlanningID = 0 Then lPlanningID = mlPlanningID
			sSql = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & lPlanningID & " AND IsGroup<>-1"
			If lPlanningAllocationID <> -1 Then sSql = sSql & " AND PlanningAllocationID=" & lPlanningAllocationID
			oNewRs = grsGetDBRecordsetDirect(moClientInfo, sSql)

			If bWithSubResources Then
				' WHERE 0=1 yields the table's columns with no rows, an empty template that the
				' expanded result is built into.
				sSql = "SELECT * FROM tdResourcePlanningAllocation WHERE 0=1"
				Dim orsPlanningAlloc As Recordset = grsGetDBRecordsetDirect(moClientInfo, sSql)

				While Not oNewRs.EOF()
					' Each request is added as it is, then one extra row per sub-resource whose
					' ResourceID, description and MaxUsage are overwritten.
					mAddRecord(oNewRs, orsPlanningAlloc)
					oResource.bInit(moClientInfo, oNewRs.Item("ResourceID").lValue)
					' Sub-resources come back as a ';'-separated list; empty pieces, such as from
					' a trailing separator, are skipped below.
					sResources = Split(oResource.gsGetSubResources(oNewRs.Item("ResourceID").lValue), ";")

					For Each sResource As String In sResources
						If sResource <> "" Then
							mAddRecord(oNewRs, orsPlanningAlloc)
							orsPlanningAlloc.Item("ResourceID").Value = sResource
							orsPlanningAlloc.Item("PlanningAllocationDesc").Value = gsTranslate(moClientInfo, "Teil von :") & gsGetDBValue(moClientInfo, "ResourceDesc", "tdResources", "ResourceID=" & oNewRs.Item("ResourceID").lValue)

							' The member's MaxUsage percentage defaults to 100 when no
							' tdResourceMembers row exists. The sub-resource then gets parent
							' MaxUsage × percentage / 100; for example, a parent of 80 and a
							' member of 50 give 40.
							lMaxUsagePercent = glGetDBValue(moClientInfo, "MaxUsage", "tdResourceMembers", "ResourceID=" & oNewRs.Item("ResourceID").sValue & _
								" AND ResourceMemberID=" & glCInt(sResource), 100)
							orsPlanningAlloc.Item("MaxUsage").Value = glCInt(oNewRs.Item("MaxUsage").lValue * (lMaxUsagePercent / 100))
						End If
					Next

					oNewRs.MoveNext()
				End While

				' The expanded set replaces the direct query result and is rewound so callers
				' start at the first row.
				oNewRs = orsPlanningAlloc
				oNewRs.MoveFirst()

			End If

			Return oNewRs
		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in wfResources.Planning.grsGetPlanningAllocations:" & sSql & vbCrLf & ex.Message)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Overload that always sends the agreement mail when a specific request is removed.
	''' </summary>
	Function bRemoveFromAlloc(ByVal oClientInfo As ClientInfo, Optional ByVal lPlanningID As Integer = 0, Optional ByVal lPlanningAllocationID As Integer = -1, Optional ByVal lCalendarID As Integer = 0) As Boolean
		Return bRemoveFromAlloc(oClientInfo, lPlanningID, lPlanningAllocationID, lCalendarID, True)
	End Function

	''' <summary>
	''' A nonzero planning ID becomes the loaded planning, and deletion then uses mlPlanningID.
	''' Unlike bTransferToAlloc, errors are rethrown after logging.
	''' </summary>
	Function bRemoveFromAlloc(oClientInfo As ClientInfo, lPlanningID As Integer, lPlanningAllocationID As Integer, lCalendarID As Integer, bSendUserAgreementMail As Boolean) As Boolean
		Try
			Dim sSql As String

			If lPlanningID <> 0 Then mlPlanningID = lPlanningID

			If moClientInfo Is Nothing Then moClientInfo = oClientInfo

			' The mail is only attempted for one request (ID > 0) whose resource has
			' AppointmentEmail = -1, an address and a non-blank email.
			If bSendUserAgreementMail = True AndAlso lPlanningAllocationID > 0 Then
				Try
					Dim iResourceID As Integer = glGetDBValue(oClientInfo, "ResourceID", "tdResourcePlanningAllocation", "PlanningID = " & mlPlanningID & " AND PlanningAllocationID = " & lPlanningAllocationID)

					If iResourceID > 0 Then

						Dim oTempRS As Recordset = grsGetDBRecordset(oClientInfo, "EntityName, EntityID", "tdResources", "AppointmentEmail = -1 AND ResourceID = " & iResourceID)

						If Not oTempRS.EOF Then
							Dim lResourceAddressID As Integer = glGetAddressID(oClientInfo, oTempRS.Item("EntityName").sValue, oTempRS.Item("EntityID").lValue)

							If lResourceAddressID > 0 Then

								Dim oAddressRS As Recordset = grsGetDBRecordset(oClientInfo, "EMail, Matchcode", "tdAddresses", "AddressID = " & lResourceAddressID)

								If Not oAddressRS.EOF Then
									Dim sResourceEmail As String = oAddressRS.Fields("EMail").sValue
									Dim sResourceMatchCode As String = oAddressRS.Fields("Matchcode").sValue

									If Not String.IsNullOrWhiteSpace(sResourceEmail) Then
										' The receipt text must match an entry in the task's
										' IntAttendeesInvited exactly, because it is found by
										' substring search; only invited resources are mailed.
										Dim sReceipt As String = String.Format("{0}$,${1}$,$0$,$0$,$0$,${2}", sResourceEmail, lResourceAddressID, sResourceMatchCode)

										Dim sAttendeesInvited As String = gsGetDBValue(oClientInfo, "IntAttendeesInvited", "tsTasks", "ResourcePlanningID = " & mlPlanningID)

										If Not sAttendeesInvited = "" AndAlso sAttendeesInvited.IndexOf(sReceipt) > -1 Then
											mbSendUserAgreementMails(sReceipt, mlPlanningID, lPlanningAllocationID)
										End If

									End If

								End If

							End If

						End If

					End If

				Catch ex As Exception
					oClientInfo.LogSysEvent("Error in wfResources.Planning.bRemoveFromAlloc:" & CStr(lPlanningID) & vbCrLf & ex.Message)
					' Mail failures are logged and cleared so the bookings are still deleted.
					oClientInfo.oErrors.bClear()
				End Try

			End If

			' The delete is always limited to one calendar, and also to one request when an ID
			' other than -1 is given.
			sSql = "DELETE tdResourceAllocation WHERE AllocationPlanID=" & mlPlanningID
			sSql = sSql & " AND CalendarID=" & lCalendarID
			If lPlanningAllocationID <> -1 Then
				sSql = sSql & " AND PlanningAllocationID=" & lPlanningAllocationID
			End If
			Call glDBExecute(oClientInfo, sSql)

			Dim bResult As Boolean = True

			' The state goes back to Planned for just the removed request, or for the whole
			' planning when all bookings were removed.
			If lPlanningAllocationID <> -1 Then
				bSetState(oClientInfo, wfEnumPlanningState.Planned, , lPlanningAllocationID)
			Else
				bSetState(oClientInfo, wfEnumPlanningState.Planned)
			End If

			Return bResult

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in wfResources.Planning.bRemoveFromAlloc:" & CStr(lPlanningID) & vbCrLf & ex.Message)
			Throw ex
		End Try

	End Function

	''' <summary>
	''' The left join yields one row per allocation request of the task's planning. Returns False
	''' without changes when the task is missing or has no planning. An unknown time unit exits
	''' mid-loop, leaving the rows already processed updated.
	''' </summary>
	Public Function bUpdateTaskPlanningAllocation(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As Boolean
		Dim sSql, sCondition, sUnit As String
		Dim dTaskManhours As Decimal
		Dim lRessourceTypeID As Integer
		Dim orstsTasksData, rsTimeUnits As Recordset

		Try

			sSql = "SELECT * FROM tsTasks left join tdResourcePlanningAllocation " & _
			   " ON tsTasks.ResourcePlanningID=tdResourcePlanningAllocation.PlanningID " & _
			   " WHERE TaskID=" & lTaskID & ""

			orstsTasksData = grsGetDBRecordsetDirect(oClientInfo, sSql)
			If orstsTasksData.EOF Then Exit Function
			If IsDBNull(orstsTasksData.Fields("ResourcePlanningID").Value) Then Exit Function

			While Not orstsTasksData.EOF
				sCondition = " PlanningID=" & orstsTasksData.Fields("ResourcePlanningID").sValue
				' The condition targets every request of the planning for that resource, so
				' duplicate requests for one resource all receive the same values.
				sCondition = gsClauseAnd(sCondition, "ResourceID=" & orstsTasksData.Item("ResourceID").lValue)
				lRessourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", " ResourceID=" & orstsTasksData.Item("ResourceID").lValue)
				sUnit = gsGetDBValue(oClientInfo, "Unit", "tdResourceTypes", " ResourceTypeID=" & lRessourceTypeID)

				rsTimeUnits = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & gsStr2Sql(sUnit))
				If rsTimeUnits.EOF Then Exit Function

				' The task length is taken in seconds and then scaled by the resource type's unit.
				' IsDivide = -1 multiplies by UnitFactor; otherwise it divides. For example, a
				' two-hour task is 7200 seconds, which a non-dividing factor of 3600 turns into 2.
				dTaskManhours = DateDiff("s", orstsTasksData.Fields("Taskdate").dtValue, orstsTasksData.Fields("TaskDueDate").dtValue)
				If rsTimeUnits.Item("IsDivide").lValue = -1 Then
					dTaskManhours = dTaskManhours * rsTimeUnits.Item("UnitFactor").lValue
				Else
					dTaskManhours = dTaskManhours / rsTimeUnits.Item("UnitFactor").lValue
				End If
				rsTimeUnits.Close()
				' Str writes the amount with a period as the decimal separator whatever the
				' culture, so the SQL number parses. MaxUsage is reset to 100.
				sSql = " UPDATE tdResourcePlanningAllocation " & _
						" SET FromTime=" & gsDateTime2Sql(orstsTasksData.Fields("Taskdate").dtValue) & " ," & _
								"PlanningAllocationDesc=" & gsStr2Sql(orstsTasksData.Fields("TaskDesc").sValue) & " ," & _
								"ToTime=" & gsDateTime2Sql(orstsTasksData.Fields("TaskDueDate").dtValue) & " ," & _
								"MaxUsage=100 ," & _
								"Amount=" & Str(dTaskManhours) & " WHERE " & sCondition
				glDBExecute(oClientInfo, sSql)
				orstsTasksData.MoveNext()
			End While
			orstsTasksData.Close()

			Return True
		Catch ex As Exception

			oClientInfo.LogSysEvent("Error in wfResources.Planning.bUpdateTaskPlanningAllocation:" & lTaskID & vbCrLf & ex.Message)
			Throw ex
		End Try

	End Function

	''' <summary>
	''' Copies the task's date, due date and description onto the planning's StartTime, EndTime and
	''' PlanningDesc. Returns False when the task is missing or has no planning.
	''' </summary>
	Public Function bUpdateTaskPlanning(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As Boolean
		Dim sSql, sCondition As String
		Dim orstsTasksData As Recordset
		Try

			sSql = "SELECT * FROM tsTasks WHERE TaskID=" & lTaskID & ""

			orstsTasksData = grsGetDBRecordsetDirect(oClientInfo, sSql)
			If orstsTasksData.EOF Then Exit Function
			If IsDBNull(orstsTasksData.Fields("ResourcePlanningID").Value) Then Exit Function
			While Not orstsTasksData.EOF
				sCondition = " PlanningID=" & orstsTasksData.Fields("ResourcePlanningID").sValue
				sSql = " UPDATE tdResourcePlannings " & _
						" SET StartTime=" & gsDateTime2Sql(orstsTasksData.Fields("Taskdate").dtValue) & _
								", EndTime=" & gsDateTime2Sql(orstsTasksData.Fields("TaskDueDate").dtValue) & _
								", PlanningDesc=" & gsStr2Sql(orstsTasksData.Fields("TaskDesc").sValue) & _
								" WHERE " & sCondition
				glDBExecute(oClientInfo, sSql)
				orstsTasksData.MoveNext()
			End While
			orstsTasksData.Close()

			Return True
		Catch ex As Exception

			oClientInfo.LogSysEvent("Error in wfResources.Planning.bUpdateTaskPlanning:" & lTaskID & vbCrLf & ex.Message)
			Throw ex
		End Try
	End Function

#End Region

End Class
