' Checks a plan's allocations, creates follow-up tasks for them, gathers invitation mail
' recipients and fills appointment placeholders. bCheckPlanningAllocation computes each
' allocation's end time and compares it with the plan window and with the allocation's own end. It
' sets the allocation to Collusion or Planned and writes log entries explaining any collision.
' bCreateUserAllocationReminderTasks and bCreateUserAgreementTasks create one task per allocation
' for resources with user initials, and the agreement variant also collects recipient addresses
' for mbSendUserAgreementMails. All methods work on the plan held in mlPlanningID and use
' moClientInfo for every database, log and cache call.
Option Explicit On


Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Partial Public Class Planning

#Region "Planning Methods"

#Region "User Methods and Constants"
	''' <summary>
	''' Returns True when the given allocation's stored State is 0, or when the plan as a whole is
	''' in state Planned; otherwise it returns False. The state and log changes made in the loop
	''' happen in either case.
	''' </summary>
	Public Function bCheckPlanningAllocation(Optional ByVal lPlanningAllocationID As Integer = -1, Optional ByVal lCalendarID As Integer = 0) As Boolean
		Dim lCheck As Boolean
		Dim bCalendarEntry As Boolean
		Dim bCollusion As Boolean
		Dim dtCheckPlanData As Date
		Dim dtCheckCalendarData As Date
		Dim oResource As New Resource
		Dim rs As Sys.Data.Recordset
		Dim rs2 As Sys.Data.Recordset
		Dim sSQL As String
		Dim sLog As String
		Dim sReason As String
		Dim oCalendar As Calendar

		Try
			oCalendar = New Calendar
			' Clears the plan-wide log once at the start; each allocation's own log is cleared
			' again inside the loop before its new entries are written.
			Call bClearLog(Me.moClientInfo, -1, -1)
			rs = Me.grsGetPlanningAllocations(mlPlanningID, lPlanningAllocationID, True)
			Do Until rs.EOF
				' Reset for each row, so a collision found for one allocation cannot stop a later
				' allocation from being set to Planned.
				bCollusion = False

				' Rows whose FromTime or ToTime converts to the SQL text NULL are skipped
				' entirely: their state is not changed and nothing is logged for them.
				If DataTools.gsDateTime2Sql(rs.Fields("FromTime").dtValue) <> "NULL" And
				   DataTools.gsDateTime2Sql(rs.Fields("ToTime").dtValue) <> "NULL" Then

					' A null Priority is replaced by 0 in the current row of the recordset.
					If IsDBNull(rs.Fields("Priority").Value) Then
						rs.Fields("Priority").Value = 0
					End If
					'***
					' Prüfen ob in einer MÖGLICHEN Plandauer die Ressource bereits
					' mit einer anderen Allocation belegt ist.
					' die berechnete MAXIMALE Plandauer der Ressource wird als AllocationsZeit angenommen,
					' da ja in dieser Plandauer keine weitere Allokation erfolgen darf
					' Die Vorgabedauer wird zur Prüfung herangezogen

					dtCheckPlanData = ToolFunctions.gdtGetPlanningDate(Me.moClientInfo,
																	   rs.Fields("ResourceID").lValue,
																	   rs.Item("FromTime").dtValue,
																	   rs.Item("Amount").sValue,
																	   rs.Item("MaxUsage").sValue,
																	   True, True, True, "")

					'--- Kollisionen rausschmeissen
					Call Me.bClearLog(Me.moClientInfo, -1, rs.Item("PlanningAllocationID").lValue)
					' A bound equal to Date.MinValue counts as unset and disables that side of the
					' check. FromTo checks only when both bounds are set.
					Select Case Me.lDirection
						' dtCheckPlanData is the end computed from FromTime, Amount and MaxUsage
						' with all flags on. From-to planning flags it when it falls outside the
						' plan window. Example: plan 08:00-17:00 and computed end 18:00 gives a
						' collision; if the plan end is unset, there is no check even though the
						' start is set.
						Case wfEnumPlanningDirection.FromTo
							If (dtCheckPlanData > Me.dtGetPlanEnd(-1, False) Or
								 dtCheckPlanData < Me.dtGetPlanStart(-1, False)) And
								Me.dtGetPlanEnd(-1, False) <> Date.MinValue And
								Me.dtGetPlanStart(-1, False) <> Date.MinValue Then
								Call Me.bSetState(Me.moClientInfo, Planning.wfEnumPlanningState.Collusion, -1, rs.Fields("PlanningAllocationID").lValue)
								' Only the from-to case also writes a plan-wide entry (allocation
								' -1) naming the resource by its ResourceDesc and today's date.
								Call bAddLog(Me.moClientInfo,
															 Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Von-/Bis Planung: Prüfung nicht erfolgreich für :") & DataMethods.gsGetDBValue(
																	Me.moClientInfo,
																	"ResourceDesc",
																	"tdResources",
																	"ResourceID=" & rs.Item("ResourceID").sValue,
																	"",
																	PublicEnums.wfEnumDataSources.wfDataSourceData) & "&nbsp" & Date.Today.ToShortDateString(),
															 -1,
															 -1)
								sLog = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Von-/Bis Planung: Die Ressourcenbelegung kollidiert mit den Plandaten.")
								Call bAddLog(Me.moClientInfo, sLog, -1, rs.Item("PlanningAllocationID").lValue)
								bCollusion = True
							End If
						' Forward planning checks only the lower bound. An end of 07:00 against a
						' plan start of 08:00 collides, but any end after the plan end passes this
						' test.
						Case wfEnumPlanningDirection.Forwards
							If dtCheckPlanData < Me.dtGetPlanStart(-1, False) And
								Me.dtGetPlanStart(-1, False) <> Date.MinValue Then
								Call Me.bSetState(Me.moClientInfo, Planning.wfEnumPlanningState.Collusion, -1, rs.Fields("PlanningAllocationID").lValue)
								sLog = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Vorwärts Planug: Die Ressourcenbelegung kollidiert mit den Plandaten.")
								Call bAddLog(Me.moClientInfo, sLog, -1, rs.Item("PlanningAllocationID").lValue)
								bCollusion = True
							End If
						' Backward planning checks only the upper bound: the computed end must not
						' lie after the plan end.
						Case wfEnumPlanningDirection.Backwards
							If dtCheckPlanData > Me.dtGetPlanEnd(-1, False) And
								Me.dtGetPlanEnd(-1, False) <> Date.MinValue Then
								Call Me.bSetState(Me.moClientInfo, Planning.wfEnumPlanningState.Collusion, -1, rs.Fields("PlanningAllocationID").lValue)
								sLog = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Rückwärts Planug: Die Ressourcenbelegung kollidiert mit den Plandaten.")
								Call bAddLog(Me.moClientInfo, sLog, -1, rs.Item("PlanningAllocationID").lValue)
								bCollusion = True
							End If
					End Select

					'--- Prüfen daß die Dauer der Allocation IMMER in der PLandauer liegt
					If dtCheckPlanData > rs.Item("ToTime").dtValue Then
						'--- Berechnung erfolgt ohne Kalender
						dtCheckCalendarData = ToolFunctions.gdtGetPlanningDate(Me.moClientInfo,
																		   rs.Fields("ResourceID").lValue,
																		   rs.Item("FromTime").dtValue,
																		   rs.Item("Amount").sValue,
																		   rs.Item("MaxUsage").sValue,
																		   False, True, False, "")

						' The end is recomputed with the calendar flag off. If that end fits
						' inside ToTime, the calendar caused the overrun; otherwise the time model
						' did. Example: From 08:00, To 12:00, end with calendar 14:00, end without
						' calendar 11:00, so the reason is "wegen Kalenderbelegung".
						If dtCheckCalendarData <= rs.Item("ToTime").dtValue Then
							sReason = "<b>" & Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "wegen Kalenderbelegung") & "</b>"
						Else
							sReason = "<b>" & Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "wegen Zeitmodell") & "</b>"
						End If
						' An allocation that runs past its ToTime is always set to Collusion,
						' whatever the direction check found.
						Call Me.bSetState(Me.moClientInfo,
										  Planning.wfEnumPlanningState.Collusion,
										  -1,
										  rs.Fields("PlanningAllocationID").lValue)
						' Finds tdResourceAllocation rows of the same resource whose AllocFrom or
						' AllocTo lies within this allocation's From-To; BETWEEN includes both
						' ends. An allocation that starts before FromTime and ends after ToTime
						' has neither end inside, so it is not matched.
						sSQL = " ResourceID=" & rs.Fields("ResourceID").lValue &
								" AND( ( AllocFrom BETWEEN " & DataTools.gsDateTime2Sql(rs.Fields("FromTime").dtValue) &
								"               AND " & DataTools.gsDateTime2Sql(rs.Fields("ToTime").dtValue) & " )" &
								" OR  ( AllocTo  BETWEEN " & DataTools.gsDateTime2Sql(rs.Fields("FromTime").dtValue) &
								"                   AND " & DataTools.gsDateTime2Sql(rs.Fields("ToTime").dtValue) & " ) )"
						rs2 = Sys.Data.DataMethods.grsGetDBRecordset(Me.moClientInfo, "AllocationPlanID", "tdResourceAllocation", sSQL, "AllocationPlanID", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
						sLog = ""
						' Translation happens before substitution, so every translated text must
						' keep the tokens $1$ (amount), $2$ (interval), $3$ (computed end) and
						' $Reason$.
						sLog = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Angeforderte Menge($1$) $Reason$ zu groß für Intervall $2$, berechnetes Ende:&nbsp$3$&nbsp")
						sLog = Replace(sLog, "$1$", rs.Item("Amount").sValue, True)
						sLog = Replace(sLog, "$2$", "(" & rs.Fields("FromTime").sValue & "-" & rs.Fields("ToTime").sValue & ")", True)
						sLog = Replace(sLog, "$3$", "(" & DataTypeFunctions.gsCStr(dtCheckPlanData) & ")", True)
						sLog = Replace(sLog, "$Reason$", sReason, True)
						Call bAddLog(Me.moClientInfo,
									 sLog,
									 -1,
									 rs.Item("PlanningAllocationID").lValue)
						sLog = ""
						' Plan-wide log entry naming the failing resource, followed below by the
						' list of other plans that use the resource.
						Call bAddLog(Me.moClientInfo,
									 Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Prüfung nicht erfolgreich für :") & DataMethods.gsGetDBValue(
												Me.moClientInfo,
												"ResourceDesc",
												"tdResources",
												"ResourceID=" & rs.Item("ResourceID").sValue,
												"",
												PublicEnums.wfEnumDataSources.wfDataSourceData) & "&nbsp" & Date.Today.ToShortDateString(),
									 -1,
									 -1)
						sLog = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Die Ressource $1$ wird noch in folgenden Plänen verwendet:&nbsp")
						sLog = Replace(sLog, "$1$", "<b>" & DataMethods.gsGetDBValue(
												Me.moClientInfo,
												"ResourceDesc",
												"tdResources",
												"ResourceID=" & rs.Item("ResourceID").sValue,
												"",
												PublicEnums.wfEnumDataSources.wfDataSourceData) & "</b>", True)
						Call bAddLog(Me.moClientInfo,
									 sLog,
									 -1,
									 rs.Item("PlanningAllocationID").lValue)
						' Each plan found in rs2 is logged under this allocation by its
						' PlanningDesc, one entry per row, each on a new HTML line.
						Do Until rs2.EOF
							sLog = DataMethods.gsGetDBValue(
												 Me.moClientInfo,
												 "PlanningDesc",
												 "tdResourcePlannings",
												 "PlanningID=" & rs2.Item("AllocationPlanID").lValue,
												 "",
												 PublicEnums.wfEnumDataSources.wfDataSourceData)
							Call bAddLog(Me.moClientInfo,
										 "<br>"" " & sLog & " "" ",
										 -1,
										 rs.Item("PlanningAllocationID").lValue)
							sLog = ""
							rs2.MoveNext()
						Loop
						rs2.Close()
					Else
						' Planned is set only when neither the direction check nor the ToTime
						' check flagged this row; otherwise the Collusion state set above remains.
						If Not bCollusion Then
							Call Me.bSetState(Me.moClientInfo,
											  Planning.wfEnumPlanningState.Planned,
											  -1,
											  rs.Fields("PlanningAllocationID").lValue)
						End If
					End If
				End If
				rs.MoveNext()
			Loop
			rs.Close()
			' if PlanningAllocationID given, then check if this entry is really PLANNED
			' PLANNED means that the State of the allocation is set to "0"
			If lPlanningAllocationID > 0 Then
				' Reads the stored State of the single allocation after the loop, so it reflects
				' the state just written by bSetState.
				bCalendarEntry = DataMethods.glGetDBValue(Me.moClientInfo,
														  "State",
														  "tdResourcePlanningAllocation",
														  "PlanningAllocationID=" & lPlanningAllocationID,
														  0,
														  PublicEnums.wfEnumDataSources.wfDataSourceData) = 0
				If bCalendarEntry Then
					lCheck = True
					' Exit Try skips the plan-level state check below, and the function returns
					' True.
					Exit Try
				End If
			End If
			'ein eingetragener Termin darf keinesfalls gesucht werden
			If Me.lGetState(-1, -1) = Planning.wfEnumPlanningState.Planned Then
				lCheck = True
			End If
		Catch ex As Exception
			' The error is logged with the method name and then rethrown to the caller.
			Me.moClientInfo.LogSysEvent("Error in wfResources.Planning.bCheckPlanningAllocation:" & vbCrLf & ex.Message)
			Throw ex
		End Try

		bCheckPlanningAllocation = lCheck
	End Function

	''' <summary>
	'''  gibt eine Fragerunde an die diversen DV´s raus
	''' </summary>
	''' <param name="lPlanningAllocationID"></param>
	''' <param name="sDesc"></param>
	''' <param name="lStateInfo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function bCreateUserAllocationReminderTasks(Optional ByVal lPlanningAllocationID As Integer = -1,
											   Optional ByVal sDesc As String = "",
											   Optional ByVal lStateInfo As Planning.wfEnumPlanningState = Planning.wfEnumPlanningState.Planned) As Boolean
		' One Task object is reused for every row; gbNew is called per row before the properties
		' are set, so each saved task starts from a fresh record.
		Dim oTask As New Base.General.Task
		Dim rs As Sys.Data.Recordset
		Dim sSQL As String
		Dim sUserInitials As String
		Dim lState As Planning.wfEnumPlanningState
		Dim sDescGiven As String = sDesc

		' The result is True on every path that does not throw, including when the plan has no
		' allocations.
		bCreateUserAllocationReminderTasks = True
		Try
			' 0 is treated like -1, so the recordset holds all allocations of the plan.
			If lPlanningAllocationID = 0 Then
				lPlanningAllocationID = -1
			End If
			rs = Me.grsGetPlanningAllocations(mlPlanningID, lPlanningAllocationID, True)
			'--- nur wenn ein Planentry drinn steht, kann weitergemacht werden
			If rs.EOF Then
				' With no allocation rows nothing is created and the function returns True.
				rs.Close()
				Exit Function
			End If
			Do Until rs.EOF
				sUserInitials = DataMethods.gsGetDBValue(Me.moClientInfo,
														 "UserInitials",
														 "tdResources",
														 "ResourceID=" & rs.Item("ResourceID").sValue,
														 "",
														 PublicEnums.wfEnumDataSources.wfDataSourceData)
				' Only resources that have UserInitials get a task, addressed to those initials;
				' other rows are passed over.
				If sUserInitials <> "" Then
					Call oTask.gbNew(Me.moClientInfo)
					'--- Eintrag definieren    0 = Fragestellung, 1 = Aufgabe, 2 = Planungseintrag
					oTask.oMember.Prop("TaskType") = "2"
					'--- wiederholend  0 = nein oder Binärsumme aus 0= Mo, 1=Di, 2=Mi, 4=Do, 8=Fr, 16=Sa, 32=So
					oTask.oMember.Prop("TaskCycle") = "0"
					' Despite its name, sSQL here holds the task description text, with $1$
					' marking where the status goes.
					sSQL = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Teilnahme an Planung:") & msPlanningDesc & "-Status: $1$"
					' The task command carries only the plan ID, unlike the agreement tasks, which
					' also carry the allocation ID.
					oTask.oMember.Prop("TaskCommand") = "Plannings;" & mlPlanningID
					oTask.oMember.Prop("UserName") = sUserInitials
					oTask.oMember.Prop("CreatorName") = Me.moClientInfo.oClientProperties.sCurrentUser
					oTask.oMember.Prop("TaskDate") = Me.moClientInfo.oClientProperties.dtBookingDate

					' A caller-given state overrides every row's own state, except Planned (the
					' default), which means use each row's State. Example: passing Collusion makes
					' every task say "Kollision".
					If lStateInfo <> Planning.wfEnumPlanningState.Planned Then
						lState = lStateInfo
					Else
						lState = rs.Item("State").lValue
					End If

					' sDesc is reset to the caller's text for each row, so a status text chosen
					' for one row is not reused for later rows. State Planned has no case, so
					' its status text stays empty.
					sDesc = sDescGiven
					If sDesc = "" Or sDesc = Nothing Then
						'noch eine Unterscheidung vornehmen, damit die Daten
						'für den User leichter zu verstehen sind und davon abweichend sind
						Select Case lState
							Case Planning.wfEnumPlanningState.Allocated
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Kalendereintrag")
							Case Planning.wfEnumPlanningState.Collusion
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Kollision")
							Case Planning.wfEnumPlanningState.UnderReservation
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Planentwurf")
						End Select
					End If
					' With no caller text and state Planned, no case matches and the description
					' ends in "-Status: " with nothing after it.
					sSQL = Replace(sSQL, "$1$", "" & sDesc & "", True)
					oTask.oMember.Prop("TaskDesc") = sSQL
					oTask.glSave(Me.moClientInfo, False, False)
				End If
				rs.MoveNext()
			Loop
			rs.Close()

			Exit Function

		Catch ex As Exception
			Me.moClientInfo.LogSysEvent("Error in wfResources.Planning.bCreateUserAllocationReminderTasks:" & vbCrLf & ex.Message)
			' rs can still be Nothing here if reading the allocations threw, hence the check
			' before Close.
			If rs IsNot Nothing Then rs.Close()
			Throw ex
		End Try

	End Function

	''' <summary>
	'''  gibt eine Fragerunde an die diversen DV´s rausfür die Teilnehmer, die von den externen Attendes
	''' mitgeteilt wurden
	''' </summary>
	''' <param name="lPlanningAllocationID"></param>
	''' <param name="sDesc"></param>
	''' <param name="lStateInfo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function bCreateUserAgreementTasks(Optional ByVal lPlanningAllocationID As Integer = -1,
											   Optional ByVal sDesc As String = "",
											   Optional ByVal lStateInfo As Planning.wfEnumPlanningState = Planning.wfEnumPlanningState.Planned,
											   Optional ByVal sFromUserInitials As String = "") As Boolean

		' Both constant queries end in "= " and are completed by appending an ID.
		Const sSQLAddress As String = "SELECT EMail, Matchcode FROM tdAddresses WHERE AddressID = "
		' Collects one entry per mailable address in the form
		' email$,$AddressID$,$0$,$0$,$0$,$Matchcode$;$, all appended into a single string.
		Dim sRGTMail As String = String.Empty
		Const sSQL As String = " SELECT    AppointmentEMail,   EntityName,   EntityID FROM   tdResources WHERE ResourceID = "
		Dim lState As Planning.wfEnumPlanningState
		Dim rs As Sys.Data.Recordset
		Dim rsMails As Sys.Data.Recordset
		Dim sInsertSQL As String
		Dim sUserInitials As String
		Dim lAddressID As Integer
		Dim sTo As String
		Dim sDescription As String
		Dim sDescGiven As String = sDesc

		bCreateUserAgreementTasks = True
		Try
			If lPlanningAllocationID = 0 Then
				lPlanningAllocationID = -1
			End If
			rs = Me.grsGetPlanningAllocations(mlPlanningID, lPlanningAllocationID, True)

			' With a specific allocation, bRemoveFromAlloc runs after the allocations have already
			' been read into rs, so the loop still sees the earlier data.
			If lPlanningAllocationID > 0 Then Me.bRemoveFromAlloc(Me.moClientInfo, mlPlanningID, lPlanningAllocationID, 0)

			'--- nur wenn ein Planentry drinn steht, kann weitergemacht werden
			If rs.EOF Then
				rs.Close()
				Exit Function
			End If
			Do Until rs.EOF
				sUserInitials = DataMethods.gsGetDBValue(Me.moClientInfo,
														 "UserInitials",
														 "tdResources",
														 "ResourceID=" & rs.Item("ResourceID").sValue,
														 "",
														 PublicEnums.wfEnumDataSources.wfDataSourceData)
				If sUserInitials <> "" Then
					' Inserts a task of type 3 with a new ID from glGetNextRecordID. The plan
					' description is cut to 50 characters plus "..." when longer; for example, 60
					' characters keep the first 50. The sender is the description of
					' sFromUserInitials, or Me(True) when none is given. TaskDate and TaskDueDate
					' are both the booking date combined with the current time of day.
					sInsertSQL = "INSERT INTO tsTasks " &
								"(TaskID," &
								"TaskType," &
								"TaskCycle," &
								"TaskDesc," &
								"TaskCommand," &
								"UserName," &
								"CreatorName," &
								"TaskDate," &
								"TaskDueDate," &
								"CreationDate) " &
								"VALUES (" & dorrador.Sys.Data.RecordID.glGetNextRecordID(Me.moClientInfo, "tsTasks") & "," &
								"3," &
								"0," &
								DataTools.gsStr2Sql(Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Terminanfrage") & ":" &
												Sys.Tools.StringFunctions.Left(msPlanningDesc, 50) & (IIf(Len(msPlanningDesc) > 50, "...", "")) &
												" Status: $1$ (" & rs.Item("FromTime").sValue & "-" & rs.Item("ToTime").sValue & ") " &
												Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "von") & ":" & (IIf(sFromUserInitials <> "", Sys.Main.User.gsGetUserDesc(Me.moClientInfo, sFromUserInitials), Me(True))), 200) & "," &
												DataTools.gsStr2Sql("Plannings;" & mlPlanningID & ";" & rs.Item("PlanningAllocationID").lValue) & "," &
												DataTools.gsStr2Sql(sUserInitials) & "," &
												DataTools.gsStr2Sql(Me.moClientInfo.oClientProperties.sCurrentUser) & "," &
												DataTools.gsDateTime2Sql(ToolFunctions.goMakeDate(Me.moClientInfo.oClientProperties.dtBookingDate,
																						  DataTypeFunctions.gdtTime(System.DateTime.Now))) & "," &
												DataTools.gsDateTime2Sql(ToolFunctions.goMakeDate(Me.moClientInfo.oClientProperties.dtBookingDate,
																						  DataTypeFunctions.gdtTime(System.DateTime.Now))) & "," &
												DataTools.gsDateTime2Sql(System.DateTime.Now) & ")"

					' Same state override as in the reminder tasks: Planned means use the row's
					' own State.
					If lStateInfo <> Planning.wfEnumPlanningState.Planned Then
						lState = lStateInfo
					Else
						lState = rs.Item("State").lValue
					End If

					' sDesc is filled for each row here as well. Draft asks for
					' agreement instead of showing "Planentwurf".
					sDesc = sDescGiven
					If sDesc = "" Or sDesc = Nothing Then
						'noch eine Unterscheidung vornehmen, damit die Daten
						'für den User leichter zu verstehen sind und davon abweichend sind
						Select Case lState
							Case Planning.wfEnumPlanningState.Allocated
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Kalendereintrag")
							Case Planning.wfEnumPlanningState.Collusion
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Kollision")
							Case Planning.wfEnumPlanningState.UnderReservation
								sDesc = Sys.Main.Dictionary.gsTranslate(Me.moClientInfo, "Bitte um Zustimmung")
						End Select
					End If

					' The status is inserted after the SQL literal was already quoted, so single
					' quotes in it are doubled here to keep the statement valid.
					sInsertSQL = Replace(sInsertSQL, "$1$", Replace("" & sDesc & "", "'", "''"), True)
					Sys.Data.DataMethods2.glDBExecute(Me.moClientInfo, sInsertSQL)
				End If
				' The mail lookup runs for every allocation row, including resources without user
				' initials that got no task.
				rsMails = Sys.Data.DataMethods.grsGetDBRecordsetDirect(Me.moClientInfo, sSQL & rs.Item("ResourceID").sValue)

				' Only resources whose AppointmentEMail equals -1 are mailed; their address is
				' found through the entity they are linked to.
				If rsMails.Item("AppointmentEMail").lValue = -1 Then
					lAddressID = Sys.Main.Entities.glGetAddressID(Me.moClientInfo, rsMails.Item("EntityName").sValue,
															rsMails.Item("EntityID").lValue)
					If lAddressID > 0 Then
						Dim rsAddress As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordsetDirect(Me.moClientInfo, sSQLAddress & lAddressID)

						If Not rsAddress.EOF Then
							sTo = rsAddress.Fields("EMail").sValue
							sDescription = rsAddress.Fields("Matchcode").sValue

							' Addresses with an empty or blank e-mail are left out of the
							' recipient string.
							If Not String.IsNullOrWhiteSpace(sTo) Then
								sRGTMail &= String.Format("{0}$,${1}$,$0$,$0$,$0$,${2}$;$", sTo, lAddressID, sDescription)
							End If

						End If
						rsAddress.Close()

					End If
				End If
				rsMails.Close()

				rs.MoveNext()
			Loop
			rs.Close()

			' All collected recipients are sent in one call after the loop, with cancel and
			' external both False.
			If sRGTMail <> String.Empty Then
				Call mbSendUserAgreementMails(sRGTMail, mlPlanningID, lPlanningAllocationID, False, False)
			End If

			Exit Function

		Catch ex As Exception
			Me.moClientInfo.LogSysEvent("Error in wfResources.Planning.bCreateUserAgreementTasks:" & vbCrLf & ex.Message)
			Throw ex
		End Try

	End Function

	''' <summary>
	''' Compares the stored ExtAttendeesInvited of the plan's task (tCurrentList) with the given
	''' list (tNewList), both split on $;$ without empty parts. Returns the added entries, then $|$,
	''' then the removed ones. Example: stored "a$;$b", given "b$;$c" returns "c$|$a". Matching is
	''' exact, case-sensitive string comparison, and duplicates are kept.
	''' </summary>
	Public Function gsGetExtAttendeeDifferences(ByVal sCurrentAttendees As String) As String

		Dim lList1, lList2 As List(Of String)
		Dim tCurrentList, tNewList As List(Of String)
		Const CSListSeparator As String = "$;$"
		Dim sNewList, sCurrentList As String

		lList1 = New List(Of String)
		lList2 = New List(Of String)
		sNewList = Sys.Data.DataMethods.gsGetDBValue(Me.moClientInfo, "ExtAttendeesInvited", "tsTasks", "ResourcePlanningID = " & mlPlanningID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
		tCurrentList = New List(Of String)(sNewList.Split(New String() {CSListSeparator}, StringSplitOptions.RemoveEmptyEntries))
		tNewList = New List(Of String)(sCurrentAttendees.Split(New String() {CSListSeparator}, StringSplitOptions.RemoveEmptyEntries))

		'bestimme neue Liste
		For Each sCurrentList In tNewList
			If Not tCurrentList.Contains(sCurrentList) Then
				lList1.Add(sCurrentList)
			End If
		Next
		'bestimme gestrichene Liste
		For Each sNewList In tCurrentList
			If Not tNewList.Contains(sNewList) Then
				lList2.Add(sNewList)
			End If
		Next
		'Rückgabe zweier Listen: Neue(Ergänzte) Attendees und gelöschte Attendees, getrennt durch $|$
		gsGetExtAttendeeDifferences = String.Join(CSListSeparator, lList1) & "$|$" & String.Join(CSListSeparator, lList2)

	End Function

	''' <summary>
	''' sendet im Zusammenhang mit einer Planung eine Mail-Einladung
	''' </summary>
	''' <remarks>
	''' mlPlanningID muss gesetzt sein.
	''' Die empfangenden Addressdaten müssen im Format email$,$AddressID$,$0$,$0$,$0$,$Matchcode$$;$ vorliegen
	''' </remarks>
	Public Function gsSendUserAgreementMail(ByVal sBCC As String, Optional ByVal bCancel As Boolean = False, Optional ByVal bExternal As Boolean = True) As String
		' Sends for the whole plan (allocation 0) and returns "OK;" plus the stored
		' ExtAttendeesInvited read after sending. Any exception is turned into "ERR;" plus its
		' message instead of being thrown.
		Try

			mbSendUserAgreementMails(sBCC, mlPlanningID, 0, bCancel, bExternal)

			Return "OK;" & Sys.Data.DataMethods.gsGetDBValue(moClientInfo, "ExtAttendeesInvited", "tsTasks", "ResourcePlanningID = " & mlPlanningID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)

		Catch ex As Exception
			Return "ERR;" & ex.Message
		End Try

	End Function

	''' <summary>
	''' Returns the plan's task joined with its series. Only the current row is reformatted into
	''' display strings: dates and times are written as short date and time text in the current
	''' culture, and the cycle becomes a translated name.
	''' </summary>
	Private Function mrsGetAppointmentData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourcePlanningID As Integer) As Sys.Data.Recordset

		Dim sFields As String
		Dim sTable As String
		' Only cycle values 0, 1, 2, 4 and 6 have names; any other value is shown as an empty
		' string.
		Dim sTaskCycles As New Dictionary(Of Integer, String) From {{0, "Keine"}, {1, "Täglich"}, {2, "Wöchentlich"}, {4, "Monatlich"}, {6, "Jährlich"}}
		Dim rs As Sys.Data.Recordset
		Dim lCycleID As Integer
		Dim dtDateTime As Date

		sFields = "  ts.TaskDesc, ts.TaskLocation, ts.TaskDate, ts.TaskDate AS TaskTime, ts.TaskDueDate, ts.TaskDueDate AS TaskDueTime, ts.TaskCycle, " &
				 "tss.TaskCycleCount, tss.SeriesEndDate "
		sTable = " tsTasks ts LEFT JOIN tsTaskSeries tss ON ts.TaskSeriesID = tss.TaskSeriesID "

		rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, "ResourcePlanningID = " & lResourcePlanningID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

		If rs.EOF = False Then
			rs.Item("TaskDate").Value = rs.Item("TaskDate").dtValue.ToShortDateString
			rs.Item("TaskTime").Value = rs.Item("TaskTime").dtValue.ToShortTimeString
			rs.Item("TaskDueDate").Value = rs.Item("TaskDueDate").dtValue.ToShortDateString
			rs.Item("TaskDueTime").Value = rs.Item("TaskDueTime").dtValue.ToShortTimeString

			lCycleID = rs.Item("TaskCycle").lValue
			If sTaskCycles.ContainsKey(lCycleID) Then
				rs.Item("TaskCycle").Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, sTaskCycles(lCycleID))
			Else : rs.Item("TaskCycle").Value = ""
			End If

			dtDateTime = rs.Item("SeriesEndDate").dtValue
			' A SeriesEndDate that gbDate rejects is blanked rather than shown as a date.
			If DataTypeFunctions.gbDate(dtDateTime) Then
				rs.Item("SeriesEndDate").Value = dtDateTime.ToShortDateString
			Else
				rs.Item("SeriesEndDate").Value = ""
			End If

		End If

		Return rs

	End Function

	''' <summary>
	''' Fill Dictionary with Placeholders
	''' </summary>
	''' <param name="oClientInfo">clientinfo</param>
	''' <param name="sPlaceholderTable">TablePlaceholder</param>
	''' <returns>KeyValuePair with code and placeholder name as key</returns>
	''' <remarks></remarks>
	Private Function moGetPlaceholders(ByVal oClientInfo As ClientInfo, ByVal sPlaceholderTable As String) As Dictionary(Of String, String)

		' Keys are PlaceholderField (column 1) and values are PlaceholderDesc (column 0). Only
		' rows with a null PartnerID are read, from the system data source.
		Dim dicPlaceholders As New Dictionary(Of String, String)
		Dim rs As Sys.Data.Recordset
		Dim sFields As String
		Dim sWhere As String

		sFields = "PlaceholderDesc, PlaceholderField"
		sWhere = "PartnerID IS NULL AND PlaceholderTable = " & Sys.Data.Extensions.gs2Sql(sPlaceholderTable)
		rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tsPlaceholders", sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem)

		Do Until rs.EOF
			With dicPlaceholders
				' The first row for a field wins; later duplicates of the same field are ignored.
				If Not .ContainsKey(rs.Item(1).sValue) Then
					.Add(rs.Item(1).sValue, rs.Item(0).sValue)
				End If
			End With
			rs.MoveNext()
		Loop
		rs.Close()

		Return dicPlaceholders

	End Function

	''' <summary>
	''' save all placeholders in SessionCache
	''' </summary>
	''' <param name="oClientInfo"></param>
	''' <remarks>
	''' to replace all placeholders, use Placeholder.gbReplace instead of Dictionary.gsTranslate
	''' </remarks>
	Private Sub mStorePlaceHoldersAppointment(ByVal oClientInfo As ClientInfo, ByVal lTypeID As Integer)

		' lTypeID is used as the ResourcePlanningID of the appointment task; 0 returns without
		' touching the session cache.
		Dim rsData As Sys.Data.Recordset
		Dim sKey As String
		Dim sDBField As String
		Dim dicPlaceholders As Dictionary(Of String, String)

		If lTypeID = 0 Then
			Return
		End If

		rsData = mrsGetAppointmentData(oClientInfo, lTypeID)

		With rsData
			If Not .EOF Then
				dicPlaceholders = moGetPlaceholders(oClientInfo, "tsTasks")

				' Each placeholder is stored twice under the same value, once as $PlaceholderDesc$
				' and once as $PlaceholderField$. The value is read from the column named by
				' PlaceholderField, so that name must be one of the columns selected in
				' mrsGetAppointmentData.
				For Each sKey In dicPlaceholders.Keys
					sDBField = dicPlaceholders(sKey)
					oClientInfo.oSessionCache.gbSetValue("Placeholder", "Replace", "$" & sDBField & "$", .Fields(sKey).sValue)
					oClientInfo.oSessionCache.gbSetValue("Placeholder", "Replace", "$" & sKey & "$", .Fields(sKey).sValue)
				Next sKey

			End If
		End With
		' The recordset is closed whether or not it contained a row.
		rsData.Close()

	End Sub

#End Region

#End Region

End Class
