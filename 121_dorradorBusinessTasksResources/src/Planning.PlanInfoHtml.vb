' Renders a resource plan as HTML tables for the Planning class. msPlanCompleteHTMLShort builds a
' time grid: a row of month captions, a row of period labels and a row of day colours, then one
' row for each consecutive resource/plan pair read from tdResourcePlanningAllocation, with one
' cell per period. sPlanInfoHTML builds a narrower table that lists only resource names, with plan
' captions where they apply. Both fill a missing start or end date from the plan's own dates, put
' any extra plan IDs through msSafeIDList before they go into SQL, and set the shared sWorkColor
' and sUtilizationColor fields from the plan state. Every date loop steps with mdtIncDate and
' restarts from a saved start date.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data.DataMethods

Imports dorrador.BusinessTasks.Resources.ToolFunctions
Imports dorrador.FrontendSystem.Calendar.ToolFunctions

Partial Public Class Planning

	'###################################################################################
	Private ReadOnly Property msPlanCompleteHTMLShort(oClientinfo As Sys.Data.ClientInfo, sMode As String,
			dtStartDate As Date, dtEndDate As Date, lInterval As wfEnumViewInterval, sAddPlanIDs As String) As String
		'###################################################################################
		Get
			Dim orsPlannings As Sys.Data.Recordset
			' Together with lLastResourceID, this holds the key of the last written row. Both
			' start at 0 and are compared with each record to decide whether it opens a new row.
			Dim lTmpPlanningID As Integer
			Dim lTmpResourceID As Integer
			Dim lLastResourceID As Integer
			Dim sSQL As String
			Dim o As FastString
			Dim oDay As FrontendSystem.Calendar.Day = New FrontendSystem.Calendar.Day()
			Dim omonth As FrontendSystem.Calendar.Month = New FrontendSystem.Calendar.Month()
			Dim oResource As Resource
			Dim sMouseOverScript As String
			Dim bIsReserved As Boolean
			Dim lNewMonth As Integer
			Dim sCellWidth As String
			Dim sCellHeight As String
			Dim sResourceColWidth As String
			' Holds the plan ID of the previously written row. It is used only to decide whether
			' the next row repeats the plan caption.
			Dim iFirstPlanID As Integer

			' Date.MinValue means no end date was given, so the plan end is used instead after it
			' passes through gdtEndOfMonth. The start date is handled the same way with
			' gdtStartOfMonth.
			If dtEndDate = Date.MinValue Then
				dtEndDate = Me.dtGetPlanEnd(-1, True)
				dtEndDate = gdtEndOfMonth(dtEndDate)
			End If
			If dtStartDate = Date.MinValue Then
				dtStartDate = Me.dtGetPlanStart(-1, True)
				dtStartDate = gdtStartOfMonth(dtStartDate)
			End If

			' Each header loop and each row loop advances dtStartDate in place, so every loop
			' restarts from this saved value.
			Dim dtStartDateTrace = dtStartDate

			' These fixed sizes are shared by every period cell and by the inner allocation
			' tables.
			sCellWidth = "125px"
			sCellHeight = "80px"

			sResourceColWidth = "200px"
			o = New FastString()
			' The name cells below are positioned absolutely at left 0 with a width of 200px. The
			' 230px left margin of this scrolling div keeps the period cells from sliding under
			' them.
			o.bAppend("<div id='divPlanAllocation' name='divPlanAllocation' style='height:100%;width:100%;overflow:auto;margin-left:230px;'>")
			o.bAppend("<TABLE style='cellspacing:0; cellpadding:0' id='tblPlanCalendar' name='tblCalMonth' >")
			o.bAppend("<TR>")
			o.bAppend("<TD style='left:0px;position:absolute;width:" & sResourceColWidth & "'>")
			o.bAppend("&nbsp;")
			o.bAppend("</TD>")

			' lNewMonth holds the month of the last caption written. Its value 0 means no caption
			' has been written yet, and that case also selects the shortened first colspan in day
			' view.
			lNewMonth = 0
			Do While dtStartDate.Date <= dtEndDate.Date
				Select Case lInterval
					Case wfEnumViewInterval.day
						' In day view, the first caption spans the rest of its month and each
						' later caption spans a whole month. For example, a start of 15 March
						' gives a first span of 31 - 15 + 1 = 17 cells, and April then gets 30.
						If dtStartDate.Month <> lNewMonth Then
							omonth.bInit(oClientinfo, dtStartDate.Month, dtStartDate.Year)
							o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt;" &
								"BACKGROUND-IMAGE: url(" & oClientinfo.sWebPageRoot & "/images/mgrad.gif);" &
								"BACKGROUND-REPEAT: repeat-x' id='tdDayDesc_" & "" & dtStartDate.ToString & "' " &
								"name='tdDayDesc_" & "" & dtStartDate.ToString & "' " &
								" COLSPAN='" & IIf(lNewMonth = 0, omonth.glDaysInMonth() - dtStartDate.Day + 1, omonth.glDaysInMonth()) & "'>")
							o.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtStartDate))
							o.bAppend("</TD>")
							lNewMonth = dtStartDate.Month
						End If
					Case wfEnumViewInterval.week
						' In week view, every month's caption spans the week count from
						' mlGetWeeksOfMonth, including the first month.
						If dtStartDate.Month <> lNewMonth Then
							omonth.bInit(oClientinfo, dtStartDate.Month, dtStartDate.Year)
							o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt' " &
										" id='tdDayDesc_" & "" & dtStartDate.ToString & "' " &
										"name='tdDayDesc_" & "" & dtStartDate.ToString & "' " &
										" COLSPAN=" & mlGetWeeksOfMonth(dtStartDate) & ">")
							o.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtStartDate))
							o.bAppend("</TD>")
							lNewMonth = dtStartDate.Month
						End If
					' Month view writes no caption cells in this row, because the month names
					' appear in the label row below.
					Case wfEnumViewInterval.month
				End Select
				dtStartDate = mdtIncDate(dtStartDate, lInterval)
			Loop
			' This trailing cell takes up the remaining table width, so the period cells keep
			' their set widths.
			o.bAppend("<TD style='width:100%'>")
			o.bAppend("</TD>")
			o.bAppend("</TR>")

			dtStartDate = dtStartDateTrace

			'################################################################
			' Zeile 1
			'################################################################
			o.bAppend("<TR>")
			o.bAppend("<TD style='left:0px;position:absolute;width:" & sResourceColWidth & "'>")
			o.bAppend(gsTranslate(moClientInfo, "Ressourcen-Belegungen"))
			o.bAppend("</TD>")

			Do While dtStartDate.Date <= dtEndDate.Date
				Select Case lInterval
					Case wfEnumViewInterval.day
						o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: silver solid 1pt' " _
								& "id='tdDayID_" & "" & dtStartDate.ToString & "' " _
								& "name='tdDayID_" & "" & dtStartDate.ToString & "' ")
						o.bAppend(" 1style='" & "height:" & sCellHeight & ";width:" & sCellWidth & "'")
						' Day numbers are padded to two digits, so 5 is shown as "05". Week
						' numbers from glDateToWeek are padded the same way.
						o.bAppend(" >" & IIf(Len(gsCStr(dtStartDate.Day)) = 1, "0" & gsCStr(dtStartDate.Day), gsCStr(dtStartDate.Day)))
						o.bAppend("</TD>")
					Case wfEnumViewInterval.week
						o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: silver solid 1pt' " _
								& "id='tdWeekID_" & "" & dtStartDate.ToString & "' " _
								& "name='tdWeekID_" & "" & dtStartDate.ToString & "' ")
						o.bAppend(" 1style='" & "height:" & sCellHeight & ";width:" & sCellWidth & "'")
						o.bAppend(" >" & IIf(Len(gsCStr(glDateToWeek(dtStartDate))) = 1, "0" & gsCStr(glDateToWeek(dtStartDate)), gsCStr(glDateToWeek(dtStartDate))))
						o.bAppend("</TD>")
					Case wfEnumViewInterval.month
						o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: silver solid 1pt' " _
								& "id='tdMonthID_" & "" & dtStartDate.ToString & "' " _
								& "name='tdMonthID_" & "" & dtStartDate.ToString & "' ")
						o.bAppend(" 1style='" & "height:" & sCellHeight & ";width:" & sCellWidth & "'")
						o.bAppend(" >")
						o.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtStartDate))
						o.bAppend("</TD>")
				End Select
				dtStartDate = mdtIncDate(dtStartDate, lInterval)
			Loop
			o.bAppend("<TD>")
			o.bAppend("</TD>")
			o.bAppend("</TR>")
			'################################################################
			' Zeile 1 ende
			'################################################################

			dtStartDate = dtStartDateTrace

			'################################################################
			' Zeile 2
			'################################################################
			o.bAppend("<TR>")
			o.bAppend("<TD style='left:0px;position:absolute; width:" & sResourceColWidth & "'>")
			o.bAppend("&nbsp;")
			o.bAppend("</TD>")

			Do While dtStartDate.Date <= dtEndDate.Date
				' oDay is re-initialised for each period, and its Weekend display mode supplies
				' the cell background. In week and month views the colour comes from the period's
				' first day and the cell stays without text.
				oDay.bInit(oClientinfo, dtStartDate, "")
				oDay.DisplayMode = "Weekend"
				o.bAppend("<TD style='BORDER-bottom: silver solid 1pt; BORDER-right: silver solid 1pt;' BGCOLOR='" & oDay.sDayColor(oClientinfo, False, -1) & "'" _
							& " id='tdMonthDesc_" & "" & dtStartDate.ToString & "' " _
							& "name='tdMonthDesc_" & "" & dtStartDate.ToString & "'>")
				If lInterval = wfEnumViewInterval.day Then
					o.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetDayDesc(oClientinfo, 0, True, dtStartDate))
				End If
				o.bAppend("</TD>")
				dtStartDate = mdtIncDate(dtStartDate, lInterval)
			Loop
			o.bAppend("<TD>")
			o.bAppend("</TD>")
			o.bAppend("</TR>")
			'################################################################
			' Zeile 2 ende
			'################################################################

			dtStartDate = dtStartDateTrace

			' With extra plan IDs, the rows of all those plans are read ordered by PlanningID and
			' ResourceID. Otherwise only this plan is read, ordered by ResourceID. Rows with IsGroup = -1
			' are left out in both cases.
			If sAddPlanIDs <> "" Then
				' The extra IDs pass through msSafeIDList, so only integer values reach the IN
				' list. Ordering by plan first keeps each plan's resources together.
				sSQL = "SELECT * " _
					  & "FROM tdResourcePlanningAllocation " _
					  & "WHERE PlanningID IN(" & msSafeIDList(sAddPlanIDs) & ") AND IsGroup<>-1 " _
					  & "ORDER BY PlanningID, ResourceID"
			Else
				sSQL = "SELECT * " _
					  & "FROM tdResourcePlanningAllocation JOIN tdResourcePlannings " _
					  & "ON tdResourcePlanningAllocation.PlanningID=tdResourcePlannings.PlanningID " _
					  & " WHERE tdResourcePlanningAllocation.PlanningID=" & Me.mlPlanningID _
					  & " AND IsGroup<>-1 " _
					  & "ORDER BY tdResourcePlanningAllocation.ResourceID"
			End If
			' The rows are consumed sequentially with EOF and MoveNext, so the ORDER BY above
			' determines which records count as repeats.
			orsPlannings = grsGetDBRecordsetDirect(oClientinfo, sSQL)

			' A single Resource object is re-initialised for every row instead of being created
			' per row.
			oResource = New Resource

			' Only consecutive records with the same ResourceID and PlanningID are merged into
			' one row, so the query order decides which records count as repeats.
			lLastResourceID = 0
			iFirstPlanID = 0

			While Not orsPlannings.EOF
				lTmpResourceID = orsPlannings.Item("ResourceID").lValue
				' A row opens when either the resource or the plan differs from the last written
				' row. With extra plans, resource 3 in plans 5 and 7 gives two rows, while two
				' allocations of resource 3 in plan 5 give one row.
				If lTmpResourceID <> lLastResourceID OrElse orsPlannings.Item("PlanningID").lValue <> lTmpPlanningID Then
					lTmpPlanningID = orsPlannings.Item("PlanningID").lValue
					oResource.bInit(oClientinfo, lTmpResourceID)

					' lGetState is called with fixed arguments, so every row gets the same
					' colours. sWorkColor is read further down for reserved cells.
					If lGetState(-1, -1) = wfEnumPlanningState.Allocated Then
						sWorkColor = sWorkColorAllocated
						sUtilizationColor = sUtilizationColorAllocated
					Else
						sWorkColor = sWorkColorNotAllocated
						sUtilizationColor = sUtilizationColorNotAllocated
					End If

					o.bAppend("<TR style='height:" & sCellHeight & "'>")

					o.bAppend("<TD style='left:0px;position:absolute;width:" & sResourceColWidth & ";' " _
							& "id='tdName_" & lTmpResourceID & "' " _
							& "name='tdTime_" & lTmpResourceID & "'>")

					o.bAppend("<Table width='100%'><tr>")

					' A plan caption goes above the resource name only when extra plans are shown
					' and this row's plan differs from the previous row's. For rows (5,1), (5,2),
					' (7,1), the first row shows plan 5's caption and the third shows plan 7's.
					Dim iGroupByProject As Integer = If(iFirstPlanID = lTmpPlanningID OrElse sAddPlanIDs = "", 0, 1)
					If iGroupByProject Then
						o.bAppend("<td valign='top'><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
												"PlanningDesc", "tdResourcePlannings", "PlanningID=" & lTmpPlanningID, "", wfEnumDataSources.wfDataSourceData)))
						o.bAppend("</nobr></td></tr>")

						o.bAppend("<tr><td><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
												"ResourceDesc", "tdResources", "ResourceID=" & lTmpResourceID, "", wfEnumDataSources.wfDataSourceData)))
					Else
						'doppelte Anzeige bei zwei Plänen mit derselben Ressource eliminiert
						o.bAppend("<td><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
												"ResourceDesc", "tdResources", "ResourceID=" & lTmpResourceID, "", wfEnumDataSources.wfDataSourceData)))
					End If
					o.bAppend("</nobr></TD>")

					o.bAppend("<TD align='right'>")

					' The button passes the resource and plan to the page's mOnResourcePlanClick.
					' The try/catch swallows any script error raised by that call.
					o.bAppend("<BUTTON height='10px' onClick='try{ mOnResourcePlanClick(" & lTmpResourceID & "," & lTmpPlanningID & "); } catch(e){}' >...</BUTTON>")
					o.bAppend("</TD></TR></table></td>")

					' This is stored for the caption decision of the next row, not for the
					' condition that opens rows.
					iFirstPlanID = lTmpPlanningID

					' Writes one cell per period from the saved start to the end date, so each row
					' has the same number of cells as the label row.
					While dtStartDate.Date <= dtEndDate.Date
						oDay.moDate = dtStartDate

						o.bAppend("<TD style='width:" & sCellWidth & ";cursor:default; BORDER-bottom: silver solid 1pt; BORDER-right: silver solid 1pt' " _
								& "valign='bottom' id='tdTime_" & lTmpResourceID & "_" & dtStartDate.ToString & "' " _
								& "name='tdTime_" & lTmpResourceID & "_" & dtStartDate.ToString & "'")

						' The reservation check uses this object's mlPlanningID together with the
						' row's resource, the period start and the interval. Only a reserved cell
						' gets the sWorkColor background.
						bIsReserved = bCheckResourceIsReserved(moClientInfo, Me.mlPlanningID, dtStartDate, lTmpResourceID, lInterval)
						If bIsReserved Then
							o.bAppend(" BGCOLOR='" & sWorkColor & "' " & vbCrLf)
						End If

						o.bAppend(">" & vbCrLf)
						If bIsReserved Then

							' The hover handlers receive the date, resource, plan and
							' PlanningAllocationID. The ID comes from the record that opened the
							' row, because the records merged into the row are never read here.
							sMouseOverScript = " onmouseover = 'try {mShowAllocatedDayDetails(""" & dtStartDate.ToString & """," & lTmpResourceID & "," & lTmpPlanningID & "," & orsPlannings.Item("PlanningAllocationID").lValue & ")}catch(e){};' " _
											 & " onmouseout = 'try {mHideDayDetails(""" & dtStartDate.ToString & """," & lTmpResourceID & "," & lTmpPlanningID & "," & orsPlannings.Item("PlanningAllocationID").lValue & ")}catch(e){};' "

							' The $1$ placeholder in the inner cell is replaced by the hover
							' script. That places the handlers on the cell that holds the
							' allocation indicators from sResourceAllocationIdicatorsHTML.
							o.bAppend(Replace("<table style='" & "height:" & sCellHeight & ";width:" & sCellWidth & "'" _
								& " cellspacing=0 cellpadding=0 valign=bottom style='background-color:" & sReservedColor & "'>" _
								& "<tr>" _
								& "<td $1$ valign=bottom  height=100% width=100%>" _
								& oResource.sResourceAllocationIdicatorsHTML(oClientinfo, dtStartDate, True, lTmpPlanningID, orsPlannings("PlanningAllocationID").lValue, 80) _
								& "</td>" _
								& "</tr></table>", "$1$", sMouseOverScript, True))

						Else
							' Unreserved cells get the same inner table, indicators and handlers.
							' Only the outer background differs.
							sMouseOverScript = " onmouseover = 'try {mShowAllocatedDayDetails(""" & dtStartDate.ToString & """," & lTmpResourceID & "," & lTmpPlanningID & "," & orsPlannings.Item("PlanningAllocationID").lValue & ")}catch(e){};' " _
											 & " onmouseout = ';try {mHideDayDetails(""" & dtStartDate.ToString & """," & lTmpResourceID & "," & lTmpPlanningID & "," & orsPlannings.Item("PlanningAllocationID").lValue & ")}catch(e){};' "

							o.bAppend(Replace("<table style='" & "height:" & sCellHeight & ";width:" & sCellWidth & "'" _
								& " cellspacing=0 cellpadding=0 valign=bottom style='background-color:" & sReservedColor & "'>" _
								& "<tr>" _
								& "<td $1$ valign=bottom  height=100% width=100%>" _
								& oResource.sResourceAllocationIdicatorsHTML(oClientinfo, dtStartDate, True, lTmpPlanningID, orsPlannings("PlanningAllocationID").lValue, 80) _
								& "</td>" _
								& "</tr></table>", "$1$", sMouseOverScript, True))

						End If

						o.bAppend("</TD>" & vbCrLf)

						dtStartDate = mdtIncDate(dtStartDate, lInterval)
					End While

					o.bAppend("<TD>")
					o.bAppend("</TD>")

					o.bAppend("</TR>" & vbCrLf)
					' This is updated only when a row is written, so records that repeat the key
					' are skipped without output.
					lLastResourceID = lTmpResourceID
				End If

				' The date is reset after every record, including skipped ones, so the next row's
				' period loop starts at the first period.
				dtStartDate = dtStartDateTrace
				orsPlannings.MoveNext()

			End While

			o.bAppend("</TABLE>")
			o.bAppend("</div>")

			Return o.sString
		End Get
	End Property
	'######################################################################

	'###################################################################################
	Public ReadOnly Property sPlanInfoHTML(ByVal oClientinfo As Sys.Data.ClientInfo,
										   Optional ByVal bShort As Boolean = False,
										   Optional ByVal sMode As String = "",
										   Optional ByVal dtStartDate As Date = Nothing,
										   Optional ByVal dtEndDate As Date = Nothing,
										   Optional lInterval As wfEnumViewInterval = wfEnumViewInterval.day,
										   Optional sAddPlanIDs As String = ""
										   ) As String
		'###################################################################################
		Get
			' Holds the plan of the last written row, used for the caption decision. Because it
			' starts at 0, the first row shows its plan caption when extra plans are given.
			Dim sCurrPLanID As Integer = 0
			' Holds the resource of the last written row. It starts at 0, and only a change of
			' ResourceID writes a new row.
			Dim sCurrResourceID As Integer
			Dim sSQL As String
			Dim o As FastString
			Dim oDay As FrontendSystem.Calendar.Day
			Dim omonth As FrontendSystem.Calendar.Month
			Dim sCellHeigth As String
			Dim sCellWidth As String

			' Extra plans are ordered by ResourceID only. A resource that appears in several plans
			' therefore gets one row, built from its first record.
			If sAddPlanIDs <> "" Then
				sSQL = "SELECT * " _
					  & "FROM tdResourcePlanningAllocation " _
					  & "WHERE PlanningID IN(" & msSafeIDList(sAddPlanIDs) & ") AND IsGroup<>-1 " _
					  & "ORDER BY ResourceID"
			Else
				sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & Me.mlPlanningID & " AND IsGroup<>-1 " _
					 & "Order by ResourceID "
			End If

			Dim orsPlannings As Sys.Data.Recordset = grsGetDBRecordsetDirect(oClientinfo, sSQL)
			o = New dorrador.Sys.Tools.FastString
			oDay = New FrontendSystem.Calendar.Day
			omonth = New FrontendSystem.Calendar.Month

			If dtEndDate = Date.MinValue Then
				dtEndDate = Me.dtGetPlanEnd(-1, True)
				dtEndDate = gdtEndOfMonth(dtEndDate)
			End If
			If dtStartDate = Date.MinValue Then
				dtStartDate = Me.dtGetPlanStart(-1, True)
				dtStartDate = gdtStartOfMonth(dtStartDate)
			End If

			Dim dtStartDateTrace = dtStartDate

			' bShort chooses between compact and tall cells. The resource rows below use the
			' height.
			If bShort Then
				sCellWidth = "90px"
				sCellHeigth = "84px"
			Else
				sCellWidth = "130px"
				sCellHeigth = "161px"
			End If

			' Moving the pointer over the table writes the pointer's client coordinates into the
			' browser's status bar.
			o.bAppend("<TABLE onmousemove='window.status=window.event.clientX+"":""+window.event.clientY' " _
				 & "style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt' id='tblPlanCalendar' name='tblCalMonth'" _
				 & " style='width:100%;height:100%' cellspacing=0 cellpadding=0>" & vbCrLf)

			Dim lNewMonth As Integer
			'###############################################################
			' Zeile 1
			'###############################################################
			o.bAppend("<TR>")
			' Three placeholder rows come before the heading row.
			o.bAppend("<TD>")
			o.bAppend("&nbsp;")
			o.bAppend("</TD>")
			lNewMonth = 0

			o.bAppend("</TR>")

			dtStartDate = dtStartDateTrace

			'###############################################################
			' Zeile 2
			'###############################################################
			o.bAppend("<TR >")
			o.bAppend("<TD>")
			o.bAppend("&nbsp;")
			o.bAppend("</TD>")

			o.bAppend("</TR>")
			'###############################################################
			' Zeile 2 ende
			'###############################################################

			dtStartDate = dtStartDateTrace

			'###############################################################
			' Zeile 3
			'###############################################################
			o.bAppend("<TR>")
			o.bAppend("<TD>")
			o.bAppend("</TD>")
			o.bAppend("</TR>")
			'###############################################################
			' Zeile 3 ende
			'###############################################################

			dtStartDate = dtStartDateTrace

			' The state is checked once here, and the colour fields are set for whatever reads
			' them afterwards.
			If lGetState(-1, -1) = wfEnumPlanningState.Allocated Then
				sWorkColor = sWorkColorAllocated
				sUtilizationColor = sUtilizationColorAllocated
			Else
				sWorkColor = sWorkColorNotAllocated
				sUtilizationColor = sUtilizationColorNotAllocated
			End If

			o.bAppend("<TR>")
			o.bAppend("<TD bgcolor=silver>")
			o.bAppend(gsTranslate(moClientInfo, "Ressourcen-Belegungen"))
			o.bAppend("</TD>")

			o.bAppend("</TR>")

			Do While Not orsPlannings.EOF
				' Only the resource is compared, unlike the grid version, which also compares the
				' plan.
				If orsPlannings.Item("ResourceID").lValue <> sCurrResourceID Then

					o.bAppend("<TR style='height:" & sCellHeigth & "'>")
					o.bAppend("<TD style='border-left: 1px black solid;border-bottom: 1px black solid' " _
						& "id='tdName_" & orsPlannings.Item("ResourceID").sValue & "' " _
						& "name='tdTime_" & orsPlannings.Item("ResourceID").sValue & "'>")

					'#####################################################################
					'ressource in html tabelle einbetten
					o.bAppend("<Table width=100%><tr>")

					' When extra plans are given and this record's plan differs from the last
					' written row's plan, the plan description goes above the resource name. With
					' a single plan, only the name is shown.
					Dim iGroupByProject As Integer = If(sCurrPLanID = orsPlannings.Fields("PlanningID").lValue OrElse sAddPlanIDs = "", 0, 1)
					If iGroupByProject Then
						o.bAppend("<td valign=top><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
												"PlanningDesc", "tdResourcePlannings", "PlanningID=" & orsPlannings.Fields("PlanningID").sValue, "", wfEnumDataSources.wfDataSourceData)))
						o.bAppend("</nobr></td></tr>")

						o.bAppend("<tr><td><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
											"ResourceDesc", "tdResources", "ResourceID=" & orsPlannings.Item("ResourceID").sValue, "", wfEnumDataSources.wfDataSourceData)))
					Else
						'doppelte Anzeige bei zwei Plänen mit derselben Ressource eliminiert
						o.bAppend("<td><nobr>")
						o.bAppend(gsEncodeStringHTML(gsGetDBValue(oClientinfo,
											"ResourceDesc", "tdResources", "ResourceID=" & orsPlannings.Item("ResourceID").sValue, "", wfEnumDataSources.wfDataSourceData)))
					End If
					o.bAppend("</nobr></TD>")
					o.bAppend("<TD align=right>")
					' The button gets the resource and plan from the record that opened the row.
					o.bAppend("<BUTTON height=10px onClick='try{ mOnResourcePlanClick(" & orsPlannings.Item("ResourceID").sValue & "," & orsPlannings.Fields("PlanningID").lValue & "); } catch(e){}' >...</BUTTON>")
					o.bAppend("</TD></TR></table></td>")

					o.bAppend("</TR>" & vbCrLf)

					' The keys are taken from the record that opened the row, and the next records
					' are compared against them.
					sCurrPLanID = orsPlannings.Fields("PlanningID").lValue
					sCurrResourceID = orsPlannings.Item("ResourceID").lValue

				End If

				orsPlannings.MoveNext()

				dtStartDate = dtStartDateTrace
			Loop

			o.bAppend("</TABLE>" & vbCrLf)

			Return o.sString
		End Get
	End Property

	'###################################################################################
	Private Function mdtIncDate(ByVal dt As Date,
								Optional ByVal lInterval As wfEnumViewInterval = wfEnumViewInterval.day) As Date
		'###################################################################################
		Select Case lInterval
			' Each case advances the date by one period: 1 day, 7 days, 1 calendar month or 1
			' year. DateAdd with "m" clamps to the month's last day, so 31 January becomes 28 or
			' 29 February.
			Case wfEnumViewInterval.day
				Return DateAdd("d", 1, dt)
			Case wfEnumViewInterval.week
				Return DateAdd("d", 7, dt)
			Case wfEnumViewInterval.month
				Return DateAdd("m", 1, dt)
			Case wfEnumViewInterval.year
				Return DateAdd("yyyy", 1, dt)
		End Select

		' Any other interval returns the default Date value, Date.MinValue.
		Return Nothing
	End Function

	'###################################################################################
	Private Function mlGetWeeksOfMonth(dt As Date) As Integer
		'###################################################################################
		Return (FrontendSystem.Calendar.ToolFunctions.glGetWeeksOfMonth(dt.Month, DataTypeFunctions.Year(dt)))
	End Function

	'###################################################################################
	Private Function msSafeIDList(ByVal sIDs As String) As String
		'###################################################################################
		Dim sResult As String = ""
		Dim lID As Integer

		' Nothing or an empty string returns an empty list.
		If String.IsNullOrEmpty(sIDs) Then Return ""

		' Only comma-separated pieces that parse as Integer after trimming are kept, and they are
		' rewritten in plain form. For example, "12, x,007," becomes "12,7", and empty pieces are
		' dropped.
		For Each sPart As String In sIDs.Split(","c)
			If Integer.TryParse(sPart.Trim(), lID) Then
				' Commas are placed only between kept values, so the result never starts or ends
				' with one.
				If sResult <> "" Then sResult &= ","
				' Invariant formatting keeps the written numbers independent of the server
				' culture.
				sResult &= lID.ToString(Globalization.CultureInfo.InvariantCulture)
			End If
		Next

		Return sResult
	End Function

End Class
