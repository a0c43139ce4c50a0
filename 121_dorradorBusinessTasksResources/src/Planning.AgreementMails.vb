' Sends appointment invitations or cancellations for a resource planning by mail, and reads and
' writes planning-level values stored in the database. To send, it picks a mail template through a
' chain of fallbacks, collects the template's fixed recipients, and fills the body's appointment
' placeholders. Then, for each attendee, it stores an iCalendar attachment as a document, saves
' the mail and records the attendee on the linked task. A counter on that task row is read and
' advanced once per send, so each batch carries a higher calendar sequence. The other members work
' on planning and allocation rows keyed by mlPlanningID, which is also the default whenever an
' optional id argument is -1.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.SQL

Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.SystemFunctions
Imports dorrador.Sys.Tools.PathFunctions
Imports System.Text

Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main.Dictionary

Imports dorrador.BusinessTasks.Resources.ToolFunctions

Partial Public Class Planning

#Region "Private Properties"

#End Region

#Region "Eigenschaften"

	''' <summary>
	''' Replaces each "$FieldName$" in the template with that field's value from the first record
	''' mrsGetAppointmentData returns, so the column names of that query are the placeholder names.
	''' Only the first row is used. When no row exists, the template comes back unchanged, as it
	''' does when lTypeID is 0. The mail sender passes the planning id here. For example, a field
	''' Subject with value "Review" turns "$Subject$ at 10" into "Review at 10".
	''' </summary>
	Private Function msReplaceEnglishPlaceHoldersAppointment(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, lTypeID As Integer, ByVal sTextTemplate As String) As String
		'--------------------------------------------------
		'Übersetzung placeholders englisch nach deutsch
		'Ersetzt englische ($Event$) Platzhalter durch deutsche ($Termin$)
		'--------------------------------------------------


		If (lTypeID = 0) Then
			Return sTextTemplate
		End If

		Dim rs = mrsGetAppointmentData(oClientInfo, lTypeID)

		Dim i As Integer

		With rs
			If Not .EOF Then
				' Each field is applied in column order, so a value that itself contains another
				' column's placeholder may be replaced again by a later field.
				For i = 0 To .Fields.Count - 1
					sTextTemplate = sTextTemplate.Replace("$" & .Fields(i).Name & "$", .Fields(i).sValue)
				Next
			End If
		End With
		' The recordset is closed whether or not a row was found.
		rs.Close()

		Return sTextTemplate

	End Function

	'Tracking Teilnehmer
	Private Sub mUpdateAttendeesInvited(ByVal sAddresses As String, ByVal bCancel As Boolean, bExternal As Boolean)
		' Keeps the task's list of invited addresses in step with the mails just sent: it adds the
		' addresses on an invite and removes them on a cancel. Stored entries are joined with
		' "$;$", while the incoming addresses are split on a single ";". For example, with stored
		' "a$;$b" and input "b;c", an invite stores "a$;$b$;$c", and a cancel stores "a".
		Dim sField As String
		Dim lTaskID As Integer
		Dim sTaskFilter As String
		Dim sSearch As String
		Dim sAttendees As String
		Dim asAddresses As String()
		Dim lsAttendees As List(Of String)

		'Initialisieren
		sSearch = "$;$"

		'Termindaten ermitteln
		lTaskID = glGetDBValue(moClientInfo, "TaskID", "tsTasks", "ResourcePlanningID = " & mlPlanningID, 0)

		' Nothing is tracked when no task is linked to this planning through ResourcePlanningID.
		If lTaskID = 0 Then Exit Sub

		'Taskfilter setzen
		sTaskFilter = "TaskID = " & lTaskID


		asAddresses = sAddresses.Split(";"c)

		' External and internal attendees are tracked in separate columns of the same task row.
		If bExternal Then
			sField = "ExtAttendeesInvited"
		Else
			sField = "IntAttendeesInvited"
		End If

		'eingeladene Teilnehmer lesen
		sAttendees = gsGetDBValue(moClientInfo, sField, "tsTasks", sTaskFilter, "")

		'sList bestimmen
		lsAttendees = New List(Of String)(sAttendees.Split(New String() {sSearch}, StringSplitOptions.RemoveEmptyEntries))

		' Matching is exact and case-sensitive. An invite never adds a duplicate, and a cancel of
		' an unknown address changes nothing.
		For Each sAddress In asAddresses
			With lsAttendees
				If .Contains(sAddress) Then
					If bCancel Then
						' List.Remove drops only the first match, which is enough because the add
						' branch never stores a duplicate.
						.Remove(sAddress)
					End If
				Else
					If Not bCancel Then
						.Add(sAddress)
					End If
				End If
			End With
		Next


		' An empty list is written back as an empty string.
		sAttendees = String.Join(sSearch, lsAttendees)

		'sAttendees speichern
		glDBUpdate(moClientInfo, "tsTasks", sField & "=" & gs2SQL(sAttendees), sTaskFilter)

	End Sub

	''' <summary>
	''' Returns the current AttendeesSequence of the planning's task and stores the value plus one.
	''' The first call for a task returns the default 0 when the column has no value. For example, a
	''' stored 3 returns 3 and leaves 4. Because "+" binds tighter than "&amp;" in VB, the update
	''' text is "AttendeesSequence=4", not "...=31".
	''' </summary>
	Private Function mlGetAttendeeSequence() As Integer
		Dim sField As String
		Dim sTable As String
		Dim sFilter As String
		Dim lSequence As Integer


		'SEQUENCE bestimmen
		sField = "AttendeesSequence"
		sTable = "tsTasks"
		sFilter = "ResourcePlanningID = " & mlPlanningID
		lSequence = glGetDBValue(moClientInfo, sField, sTable, sFilter, 0)

		'Sequence um 1 erhöhen
		glDBUpdate(moClientInfo, sTable, sField & "=" & lSequence + 1, sFilter)

		' The value before the increment is returned, so the mails of this send carry the old
		' number and the next send gets a higher one.
		Return lSequence

	End Function

	'Einladungsmail versenden
	Private Function mbSendUserAgreementMails(ByVal sBCCAttendees As String, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer, Optional bCancel As Boolean = False, Optional bExternal As Boolean = False) As Boolean
		' The recipient strings hold entries of the form
		' "email$,$AddressID$,$0$,$0$,$0$,$Matchcode;", concatenated in the format that gbSaveMail
		' takes for addresses.
		Dim sSQLAddresses As String = String.Empty
		Dim sCCAddresses As String = String.Empty
		Dim sBCCAddresses As String = String.Empty
		Dim lDocID As Integer
		Dim sContext As String = String.Empty
		Dim sContactType As String = String.Empty
		Dim sContactTopic As String = String.Empty
		Dim sContactResult As String = String.Empty
		Dim sMailBody As String = String.Empty
		Dim sMailBodyNoSignature As String = String.Empty
		Dim sAddress As String
		Dim sSignature As String
		Dim rsAdresses As dorrador.Sys.Data.Recordset
		Dim sMailSubject As String = String.Empty
		Dim lSequence As Integer
		Dim lAddressID As Integer
		Dim sMatchcode As String
		' Every attendee mail attaches a calendar stored under this file name and content type.
		Dim sFileName As String = "invite.ics"
		Dim sMail As String
		Dim sContentType As String = "text/calendar"
		Dim sMailTemplateFrom As String
		Dim sContext2 As String = String.Empty
		Dim sContact As String
		Dim rsContact As Recordset
		Dim sSendErrMessage As String
		Dim lMethod As dorrador.Sys.Email.VCalendarHelper.wfMethod
		Dim lMailTemplateIDIntern As Integer
		Dim lMailTemplateID As Integer
		Dim oDefProp As BusinessTasks.Base.MailTools.MailDefaultProperties
		Dim oDefPropIntern As BusinessTasks.Base.MailTools.MailDefaultProperties
		Dim sFromMail As String
		Dim as_Attendees As String()
		Dim bMailSent As Boolean
		Dim lsIntAttendees As List(Of String)
		Dim lDocument As Integer
		Dim lDocTypeID As Integer
		Try
			sSendErrMessage = "Fehler beim Senden von Mail."
			' Request is the default; only a cancel switches the method to CANCEL further down.
			lMethod = dorrador.Sys.Email.VCalendarHelper.wfMethod.Request

			' oDefProp is built with "ALL" and acts as the global fallback for template ids, while
			' oDefPropIntern holds the values without that scope.
			oDefProp = New BusinessTasks.Base.MailTools.MailDefaultProperties(moClientInfo, "ALL")
			oDefPropIntern = New BusinessTasks.Base.MailTools.MailDefaultProperties(moClientInfo)

			sFromMail = dorrador.Sys.Email.EMailAddress.GetDefaultAddress(moClientInfo)


			'MailTemplate Intern (standard) lesen
			lMailTemplateIDIntern = oDefPropIntern.oDyn.lProp("DefaultMailTemplateID")

			' An id of 0 means "not set", so the global default template is taken instead.
			If lMailTemplateIDIntern = 0 Then
				lMailTemplateIDIntern = oDefProp.oDyn.lProp("DefaultMailTemplateID")
			End If

			' The signature text is read once and appended to the body later only when needed.
			sSignature = BusinessTasks.Base.MailTools.MailTools.gsGetSignatureText(moClientInfo)


			'MailTemplate aufgrund von ID97ID auswählen
			'MailTemplate extern (Appointment) oder intern (default falls dort $Signature Tag fehlt)
			'Falls keine Resource und kein Appointment-MailTemplate -> Global Appointment
			lMailTemplateID = oDefPropIntern.oDyn.lProp("AppointmentMailTemplateID")

			' Template order: the appointment template, first unscoped and then global, followed
			' by the default template in the same order. The first non-zero id wins. When all are
			' 0, the id stays 0.
			If lMailTemplateID = 0 Then
				lMailTemplateID = oDefProp.oDyn.lProp("AppointmentMailTemplateID")
			End If

			If lMailTemplateID = 0 Then
				lMailTemplateID = oDefPropIntern.oDyn.lProp("DefaultMailTemplateID")
			End If

			If lMailTemplateID = 0 Then
				lMailTemplateID = oDefProp.oDyn.lProp("DefaultMailTemplateID")
			End If

			'tdAddressList/Addressesg lesen, falls AddressListID gesetzt ist
			rsAdresses = grsGetDBRecordset(moClientInfo, "ad.EMail, ad.AddressID, ad.Matchcode, mt.AddressType", "tdMailTemplateAddressListPos mt JOIN tdAddresses ad ON mt.AddressID = ad.AddressID", "mt.MailTemplateID IN (" & lMailTemplateID & ", " & lMailTemplateIDIntern & ")", "", "")

			' Address-list entries of both the chosen template and the internal default template
			' are read. Entries with an empty email are skipped, and each AddressType fills the
			' To, CC or BCC string.
			Do Until rsAdresses.EOF
				sAddress = rsAdresses.Fields("EMail").sValue
				If Not String.IsNullOrEmpty(sAddress) Then
					lAddressID = rsAdresses.Fields("AddressID").lValue
					sMatchcode = rsAdresses.Fields("Matchcode").sValue
					' The formatted entry is built before the duplicate check, so two rows count
					' as the same only if email, AddressID and Matchcode all match.
					sAddress = String.Format("{0}$,${1}$,$0$,$0$,$0$,${2};", sAddress, lAddressID, sMatchcode)

					' Only types 1, 2 and 3 are used; any other AddressType is ignored.
					Select Case rsAdresses.Item("AddressType").lValue
						Case 1	'Empfänger sAddress
							If sSQLAddresses.IndexOf(sAddress) = -1 Then
								sSQLAddresses = sSQLAddresses & sAddress
							End If
						Case 2	'cc
							If sCCAddresses.IndexOf(sAddress) = -1 Then
								sCCAddresses = sCCAddresses & sAddress
							End If
						Case 3	'bcc
							If sBCCAddresses.IndexOf(sAddress) = -1 Then
								sBCCAddresses = sBCCAddresses & sAddress
							End If
					End Select
				End If
				rsAdresses.MoveNext()
			Loop
			rsAdresses.Close()

			'Kontakt erfassen
			If lMailTemplateID > 0 AndAlso gbGetDBValue(moClientInfo, "CreateContact", "tdMailTemplates", "MailTemplateID = " & lMailTemplateID, False) Then
				' Contact data and an alternative sender are read only when the template exists
				' and has CreateContact set. Otherwise the contact strings stay empty and the
				' default sender address is kept.
				sContact = "  SELECT   ContactDesc," &
						   "   ContactType," &
						   "   ContactTopic," &
						   "   ContactResult," &
						   "   MailTemplateFrom" &
						   " FROM    tdMailTemplates" &
						   " WHERE tdMailTemplates.MailTemplateID = " & lMailTemplateID

				rsContact = grsGetDBRecordsetDirect(moClientInfo, sContact)

				If Not rsContact.EOF Then
					sContext = rsContact.Fields("ContactDesc").sValue
					sContactType = rsContact.Fields("ContactType").sValue
					sContactTopic = rsContact.Fields("ContactTopic").sValue
					sContactResult = rsContact.Fields("ContactResult").sValue
					sMailTemplateFrom = rsContact.Fields("MailTemplateFrom").sValue

					If Not String.IsNullOrWhiteSpace(sMailTemplateFrom) Then
						sFromMail = String.Format("{0}$,$0$,$0$,$0$,$0$,$0;", sMailTemplateFrom)
					End If

				End If
				rsContact.Close()

			End If

			' Runs before the template text is read so the appointment placeholders are ready when
			' the template is rendered.
			mStorePlaceHoldersAppointment(moClientInfo, lPlanningID)

			'MailTemplate holen
			'Zuerst das (externe bzw. interne) Appointment MailTemplate, falls nicht vorhanden  (bzw. Signaturtext fehlt) -> Default MailTemplate
			sMailBodyNoSignature = gsCStr(BusinessTasks.Base.MailTools.MailTools.gsGetTemplateText(moClientInfo, lMailTemplateID, Nothing, sMailSubject, sContext2))
			' The planning id is passed as the type id, so a planning id of 0 leaves the
			' appointment placeholders unreplaced.
			sMailBodyNoSignature = msReplaceEnglishPlaceHoldersAppointment(moClientInfo, lPlanningID, sMailBodyNoSignature)


			' The signature is appended only when the body does not already contain a "$Signature"
			' tag and the template is not the internal default one. For example, if the chain fell
			' back to the internal default template, its id equals lMailTemplateIDIntern and no
			' signature is added.
			If lMailTemplateID = lMailTemplateIDIntern OrElse InStr(1, sMailBodyNoSignature, "$Signature", True) > 0 Then
				sMailBody = sMailBodyNoSignature
			Else
				sMailBody = sMailBodyNoSignature & sSignature
			End If


			'Text festlegen
			lSequence = mlGetAttendeeSequence()

			' One calendar is built from the planning and allocation and then reused for every
			' attendee; only its first event's attendee list and sequence change per mail.
			Dim ccCalendar As New dorrador.Sys.Email.VCalendar(moClientInfo)

			ccCalendar.gbInitFromPlanning(lPlanningID, lPlanningAllocationID)

			' A cancel keeps the template's subject but prefixes it with the translated
			' cancellation word. An empty template subject leaves only that word, with no ": ".
			If bCancel Then
				lMethod = dorrador.Sys.Email.VCalendarHelper.wfMethod.CANCEL
				sMailSubject = gsTranslate(moClientInfo, "Terminabsage") & IIf(String.IsNullOrWhiteSpace(sMailSubject), "", ": " & gsCStr(sMailSubject))
			Else
				sMailSubject = gsTranslate(moClientInfo, "Termineinladung") & IIf(String.IsNullOrWhiteSpace(sMailSubject), "", ": " & gsCStr(sMailSubject))
			End If

			'Attendees aufarbeiten
			lsIntAttendees = New List(Of String)(sBCCAttendees.Split(New String() {"$;$"}, StringSplitOptions.RemoveEmptyEntries))

			' Attendees arrive as "$;$"-separated entries whose first "$,$" part is the email
			' address. Each entry gets its own mail, so no attendee sees the others in the
			' calendar.
			For Each sMail In lsIntAttendees
				'separieren
				as_Attendees = sMail.Split(New String() {"$,$"}, StringSplitOptions.RemoveEmptyEntries)


				' Entries without an email part are skipped: no mail is sent, no document is
				' stored and no tracking happens for them.
				If as_Attendees.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(as_Attendees(0)) Then
					'Versand an Einzelpersonen oder an Gruppenverantwortlichen
					'aktuell als einer pro Mail!
					With ccCalendar.CalendarEvents(0)
						' All mails of one call share the same sequence number taken earlier.
						.Sequence = lSequence
						With .Attendees
							' Clearing first ensures the stored calendar names only the current
							' attendee.
							.Clear()
							'hinzufügen
							Dim oAttendee As New dorrador.Sys.Email.Attendee

							With oAttendee

								.Email = as_Attendees(0)
								.RSVP = True

							End With

							.Add(oAttendee)
						End With
					End With

					'Calendar in Tabelle Dokumente erfassen
					lDocument = dorrador.Sys.Document.DocStorage.glStoreBinary(moClientInfo, System.Text.Encoding.UTF8.GetBytes( _
											 ccCalendar.ToString(lMethod)), "")

					'Dokumentenart festlegen
					lDocTypeID = dorrador.Sys.Document.DocDocumentsT.glGetDocType(moClientInfo, sContentType, sFileName)

					'Dokument in tdDocuments erfassen
					lDocID = dorrador.Sys.Document.DocDocumentsT.glAddDocument(moClientInfo, _
											sFileName, _
											sContext, _
											sContentType, _
											lDocTypeID, _
											14, 0, _
											True, _
											lDocument, _
										  False, 1)

					'Als E-Mail-Attachment, Attachment nicht löschen
					glDBUpdate(moClientInfo, "tdDocuments", "FromMail = -1", "PrivateDocID = " & lDocument)

					'Benutzer versenden
					bMailSent = BusinessTasks.Base.MailTools.MailTools.gbSaveMail(moClientInfo,
										Nothing,
										Nothing,
										sFromMail,
										sSQLAddresses,
										sCCAddresses,
										If(String.IsNullOrEmpty(sBCCAddresses), sMail, sBCCAddresses & ";" & sMail),
										sMailSubject,
										sMailBody,
										0,
										True,
										sContext,
										sContactType,
										sContactTopic,
										sContactResult,
										If(String.IsNullOrEmpty(sContext2), lDocID.ToString(), sContext2 & "," & lDocID))

					' A failed save stops the whole loop with an exception. Attendees already
					' mailed stay tracked, and later ones are not sent. The client's error text
					' replaces the generic message when it is set.
					If Not bMailSent Then
						If Not String.IsNullOrWhiteSpace(moClientInfo.oErrors.sErrText) Then
							sSendErrMessage = moClientInfo.oErrors.sErrText
						End If
						Throw New Exception(gsTranslate(moClientInfo, sSendErrMessage))
					End If

					' The whole attendee entry, not only its email, is passed on for tracking, and
					' only after its mail was saved.
					mUpdateAttendeesInvited(sMail, bCancel, bExternal)

				End If

			Next

			' Returns the result of the last mail sent. It is False when no attendee entry had an
			' email, because then no mail was sent.
			Return bMailSent

		Catch ex As Exception
			'---------------------------------------------------------------
			moClientInfo.LogSysEvent("Error in wfResources.Planning.mbCreateUserAgreementMails:" & vbCrLf & ex.Message)
			'---------------------------------------------------------------
			Throw ex
		End Try

	End Function

	''' <summary>
	''' Lists the users behind the planning's allocations as "INITIALS,UserDesc" pairs joined by
	''' ";", for example "AB,Anna;CD,Carl". A 0 or -1 allocation id covers all allocations of the
	''' planning. Resources without UserInitials are left out, and an empty string comes back when
	''' nothing matches.
	''' </summary>
	Public Function sGetUserResourcePlanningMembers(Optional ByVal lPlanningAllocationID As Integer = -1) As String

		Dim sResult As String = ""
		Dim sSQL As String
		Try
			If lPlanningAllocationID = 0 Then
				lPlanningAllocationID = -1
			End If
			sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & mlPlanningID
			If lPlanningAllocationID <> -1 Then
				sSQL = sSQL & " AND PlanningallocationID =" & lPlanningAllocationID
			End If


			Dim rsAlloc As Recordset = grsGetDBRecordsetDirect(moClientInfo, sSQL)
			If rsAlloc.EOF Then
				rsAlloc.Close()
				Return ""
			End If

			Dim sUserInitials As String
			Dim sUserDesc As String
			Do Until rsAlloc.EOF

				' ResourceID is inserted as text into the filter, and an allocation whose resource
				' has no UserInitials gets the default "".
				sUserInitials = gsGetDBValue(moClientInfo, "UserInitials", "tdResources", "ResourceID=" & rsAlloc.Item("ResourceID").sValue, "")

				If sUserInitials <> "" Then
					' User descriptions are read from the data source named by wfDataSourceData
					' rather than the default one.
					sUserDesc = gsGetDBValue(moClientInfo, "UserDesc", "tsUsers", "UserInitials=" & gsStr2Sql(sUserInitials), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
					sResult = sResult & IIf(sResult = "", "", ";") & sUserInitials & "," & sUserDesc
				End If

				rsAlloc.MoveNext()
			Loop
			rsAlloc.Close()


		Catch ex As Exception
			'----------------------------------------------------------
			moClientInfo.LogSysEvent("Error in wfResources.Planning.sGetUserResourcePlanningMembers:" & vbCrLf & ex.Message)
			'----------------------------------------------------------
			Throw ex
		End Try
		Return sResult

	End Function
	''' <summary>
	''' Lists the descriptions of the group allocations of the planning, joined by ";". A 0 or -1
	''' allocation id again means all allocations, and an empty string comes back when there are
	''' none.
	''' </summary>
	Public Function sGetGroupResourcePlanningMembers(Optional ByVal lPlanningAllocationID As Integer = -1) As String

		Dim sResult As String = ""
		Dim sSQL As String
		Try
			If lPlanningAllocationID = 0 Then
				lPlanningAllocationID = -1
			End If

			'Wenn ein Planungseintrag übergeben wird kann abgefragt werden, ob der Eintrag ein GruppeneEintrag ist 

			sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & mlPlanningID
			If lPlanningAllocationID <> -1 Then
				sSQL = sSQL & " AND PlanningallocationID =" & lPlanningAllocationID
			End If


			Dim rsAlloc As Recordset = grsGetDBRecordsetDirect(moClientInfo, sSQL)
			If rsAlloc.EOF Then
				rsAlloc.Close()
				Return ""
			End If

			Dim sGroupDesc As String
			Do Until rsAlloc.EOF

				' Comparing with True works because VB converts True to -1, the same group marker
				' the plan start and end properties filter on.
				If rsAlloc.Item("IsGroup").lValue = True Then
					' For group rows, ResourceID holds the id of a resource group.
					sGroupDesc = gsGetDBValue(moClientInfo, "ResourceGroupDesc", "tdResourceGroups", "ResourceGroupID=" & rsAlloc.Item("ResourceID").sValue, "")
					sResult = sResult & IIf(sResult = "", "", ";") & sGroupDesc

				End If

				rsAlloc.MoveNext()
			Loop
			rsAlloc.Close()


		Catch ex As Exception
			'----------------------------------------------------------
			moClientInfo.LogSysEvent("Error in wfResources.Planning.sGetGroupResourcePlanningMembers:" & vbCrLf & ex.Message)
			'----------------------------------------------------------
			Throw ex
		End Try
		Return sResult

	End Function

#End Region

#Region "Funktionen"

	''' <summary>
	''' Creates a new planning of the same type, with no entity master (-1), spanning the stored
	''' start and end of this one, and copies every allocation into it. Returns the new planning id.
	''' </summary>
	Public Function lCopyToNewPlan(Optional ByVal sDesc As String = "") As Integer
		Dim lNewPlanID As Integer
		Dim lAllocID As Integer
		Dim sSQL As String = ""
		Dim rsAlloc As Recordset = Nothing

		'------------------------------
		Try
			'Neue Planung anlegen
			lNewPlanID = ToolFunctions.glCreatePlanning(oClientInfo:=moClientInfo, _
																					sPlanningDesc:=sDesc, _
																					lPlanningTypeID:=mlPlanningTypeID, _
																					lEntityMasterID:=-1, _
																					dtFrom:=dtGetPlanStart(-1, False), _
																					dtTo:=dtGetPlanEnd(-1, False))

			' Unlike the date properties, group rows are copied too, with all their master and
			' group ids unchanged.
			sSQL = " SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & mlPlanningID
			rsAlloc = grsGetDBRecordsetDirect(moClientInfo, sSQL)

			Do Until rsAlloc.EOF
				'Neue Allocation anlegen
				lAllocID = ToolFunctions.glGetNextPlanningAllocationID(moClientInfo, lNewPlanID)

				' The values go as parameters, so an amount with decimals is sent as a number whatever
				' the culture writes as its separator.
				sSQL = "INSERT INTO tdResourcePlanningAllocation (PlanningAllocationID,PlanningID,ResourceID,FromTime,ToTime,PlanningAllocationDesc,Amount, MaxUsage,IsGroup, GroupMasterID, ResourceMasterID) " & _
						" VALUES (@PlanningAllocationID,@PlanningID,@ResourceID,@FromTime,@ToTime,@PlanningAllocationDesc,@Amount,@MaxUsage,@IsGroup,@GroupMasterID,@ResourceMasterID)"
				Dim oParams As New QueryParams()
				oParams.AddParamInt("PlanningAllocationID", lAllocID)
				oParams.AddParamInt("PlanningID", lNewPlanID)
				oParams.AddParamInt("ResourceID", rsAlloc.Item("ResourceID").lValue)
				oParams.AddParamDateTime("FromTime", rsAlloc.Item("FromTime").dtValue)
				oParams.AddParamDateTime("ToTime", rsAlloc.Item("ToTime").dtValue)
				' Descriptions longer than 50 characters are cut to their first 50.
				oParams.AddParamString("PlanningAllocationDesc", Left(rsAlloc.Item("PlanningAllocationDesc").sValue, 50))
				oParams.AddParamCurr("Amount", rsAlloc.Item("Amount").cValue)
				oParams.AddParamInt("MaxUsage", rsAlloc.Item("MaxUsage").lValue)
				oParams.AddParamInt("IsGroup", rsAlloc.Item("IsGroup").lValue)
				oParams.AddParamInt("GroupMasterID", rsAlloc.Item("GroupMasterID").lValue)
				oParams.AddParamInt("ResourceMasterID", rsAlloc.Item("ResourceMasterID").lValue)

				' Each row gets a fresh allocation id from the new planning before it is inserted.
				glDBExecutePQ(moClientInfo, sSQL, oParams)
				rsAlloc.MoveNext()

			Loop
			rsAlloc.Close()
			rsAlloc = Nothing

			Return lNewPlanID
			'------------------------------
		Catch ex As Exception
			'------------------------------
			If rsAlloc IsNot Nothing Then rsAlloc.Close()
			' The recordset is closed before the error is logged and rethrown. The new planning
			' may already exist at that point.
			moClientInfo.LogSysEvent("Error in wfResources.Planning.lCopyToNewPlan:" & vbCrLf & ex.Message)
			'------------------------------
			Throw ex
		End Try
		'------------------------------
	End Function

	''' <summary>
	''' Liefert für die Zeitartenbuchungen die Richtung der Planung.
	''' </summary>
	Public Property lDirection() As wfEnumPlanningDirection
		Get
			' A missing row yields the default 1, and a stored 0 is read as Forwards, so callers
			' always get a direction value.
			Dim lResult As wfEnumPlanningDirection
			Dim sFilter As String

			'---------------------------
			sFilter = " PlanningID=" & mlPlanningID

			lResult = glGetDBValue(moClientInfo, "Direction", "tdResourcePlannings", sFilter, 1)
			If lResult = 0 Then lResult = wfEnumPlanningDirection.Forwards


			'---------------------------
			Return lResult
			'---------------------------

		End Get
		Set(ByVal Value As wfEnumPlanningDirection)
			Dim sFilter As String

			'---------------------------
			sFilter = " PlanningID=" & mlPlanningID

			' The enum is written as its integer value.
			glDBUpdate(moClientInfo, "tdResourcePlannings", "Direction=" & glCInt(Value), sFilter)

		End Set
	End Property

	''' <summary>
	''' A stored 0 and a missing row are both returned as -1, which matches the "no entity master"
	''' value used when copying a plan.
	''' </summary>
	Public Property lGetEntityMasterID(Optional ByVal oClientInfo As dorrador.Sys.Data.ClientInfo = Nothing, Optional ByVal lPlanningID As Integer = -1) As Integer
		Get
			Dim lResult As Integer
			Dim sFilter As String

			'----------------------

			If oClientInfo Is Nothing Then oClientInfo = moClientInfo
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			'---------------------------
			sFilter = " PlanningID=" & lPlanningID

			lResult = glGetDBValue(oClientInfo, "EntityMasterID", "tdResourcePlannings", sFilter, 0)
			If lResult = 0 Then lResult = -1

			'---------------------------
			Return lResult
			'---------------------------

		End Get
		Set(ByVal Value As Integer)
			' The setter writes through moClientInfo even when an oClientInfo argument is passed.
			Dim sFilter As String
			'----------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			'---------------------------
			sFilter = " PlanningID=" & lPlanningID

			glDBUpdate(moClientInfo, "tdResourcePlannings", "EntityMasterID=" & Value, sFilter)

		End Set
	End Property

	''' <summary>
	''' With an allocation id, CheckingLog is read or written on that allocation row; otherwise it
	''' is read or written on the planning row. A missing value is read as an empty string.
	''' </summary>
	Public Property sLog(Optional ByVal oClientInfo As dorrador.Sys.Data.ClientInfo = Nothing, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocationID As Integer = -1) As String
		Get
			Dim sResult As String
			Dim sFilter As String

			'----------------------

			If oClientInfo Is Nothing Then oClientInfo = moClientInfo
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			'---------------------------
			sFilter = " PlanningID=" & lPlanningID

			If lPlanningAllocationID <> -1 Then
				sFilter = sFilter & " AND PlanningAllocationID=" & lPlanningAllocationID
				sResult = gsGetDBValue(oClientInfo, "CheckingLog", "tdResourcePlanningAllocation", sFilter, "")
			Else
				sResult = gsGetDBValue(oClientInfo, "CheckingLog", "tdResourcePlannings", sFilter, "")
			End If
			'---------------------------
			Return sResult
			'---------------------------

		End Get
		Set(ByVal Value As String)
			Dim sFilter As String
			'----------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			'---------------------------
			sFilter = " PlanningID=" & lPlanningID

			If lPlanningAllocationID <> -1 Then
				sFilter = sFilter & " AND PlanningAllocationID=" & lPlanningAllocationID
				' The text is written as an SQL string literal built by gsStr2Sql.
				glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "CheckingLog=" & gsStr2Sql(Value), sFilter)
			Else
				glDBUpdate(moClientInfo, "tdResourcePlannings", "CheckingLog=" & gsStr2Sql(Value), sFilter)
			End If


		End Set
	End Property

	''' <summary>
	''' Gibt den Planungsbeginn wieder.
	''' </summary>
	''' <param name="lPlanningID">Planung. -1 = gespeichertes Planning, mlPlanningID</param>
	''' <param name="bLookFirstAllocation">Falls es Zuordnungen gibt wird das Minimum berücksichtigt</param>
	''' <returns>Planungsbeginn</returns>
	''' <remarks></remarks>
	Public Property dtGetPlanStart(Optional ByVal lPlanningID As Integer = -1, _
															Optional ByVal bLookFirstAllocation As Boolean = True) As Date
		Get
			' With bLookFirstAllocation, the start is the earliest FromTime of the non-group
			' allocations, and Date.MinValue is the default passed for when nothing is found.
			' Otherwise the stored StartTime is read.
			Dim sFilter As String

			'---------------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			If bLookFirstAllocation Then
				sFilter = " PlanningID=" & lPlanningID & " AND IsGroup<>-1"

				Return gdtGetDBValue(moClientInfo, "Min(FromTime)", "tdResourcePlanningAllocation", sFilter, Date.MinValue)

			Else
				sFilter = " PlanningID=" & lPlanningID
				Return gdtGetDBValue(moClientInfo, "StartTime", "tdResourcePlannings", sFilter, Date.MinValue)
			End If
			'---------------------------

		End Get
		Set(ByVal Value As Date)
			' The setter always writes StartTime on the planning row. bLookFirstAllocation has no
			' effect here.
			Dim sFilter As String
			'---------------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			sFilter = " PlanningID=" & lPlanningID

			glDBUpdate(moClientInfo, "tdResourcePlannings", "StartTime=" & gsDateTime2Sql(Value), sFilter)
			'---------------------------

		End Set
	End Property


	''' <summary>
	''' Gibt das Planungsende wieder. 
	''' </summary>
	''' <param name="lPlanningID">Planung. -1 = gespeichertes Planning, mlPlanningID</param>
	''' <param name="bLookLastAllocation">Falls es Zuordnungen gibt wird das Maximum berücksichtigt</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property dtGetPlanEnd(Optional ByVal lPlanningID As Integer = -1, _
															 Optional ByVal bLookLastAllocation As Boolean = True) As Date
		Get
			' Mirrors the start property: the latest ToTime of the non-group allocations, or the
			' stored EndTime. Date.MinValue is passed as the default in both cases.
			Dim sFilter As String


			'---------------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			If bLookLastAllocation Then

				sFilter = " PlanningID=" & lPlanningID & " AND IsGroup<>-1"

				Return gdtGetDBValue(moClientInfo, "Max(ToTime)", "tdResourcePlanningAllocation", sFilter, Date.MinValue)

			Else
				sFilter = " PlanningID=" & lPlanningID

				Return gdtGetDBValue(moClientInfo, "EndTime", "tdResourcePlannings", sFilter, Date.MinValue)

			End If
			'---------------------------

		End Get
		Set(ByVal Value As Date)
			' The setter always writes EndTime on the planning row, whatever bLookLastAllocation
			' says.
			Dim sFilter As String

			'---------------------------
			If lPlanningID = -1 Then lPlanningID = mlPlanningID

			sFilter = " PlanningID=" & lPlanningID

			glDBUpdate(moClientInfo, "tdResourcePlannings", "EndTime=" & gsDateTime2Sql(Value), sFilter)
			'---------------------------
		End Set
	End Property

#End Region

End Class
