' Models one day of a resource's capacity as an array of per-slot utilization values, with one
' slot per second, minute or hour. It fills the array from time-model and allocation recordsets,
' then turns the free stretches back into a recordset of FromTime/ToTime rows. bInit must run
' first: it sizes the array and by default marks every slot fully used. bLoad then clears
' available time-model periods to 0, adds blocked periods and allocations on top, and scans for
' runs whose free capacity meets a threshold. Loads never reset the array, so each day needs its
' own bInit. The last load's result is kept in mRsFinalOfDay and handed out by the second
' grsGetAvailables overload.
Imports System.Drawing
Imports System.Drawing.Imaging

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorraDor.BusinessTasks.Resources.ToolFunctions

Public Class TimeLine

	''' <summary>
	''' One Byte per time slot holding how much of it is used, from 0 up to mlMaxUtilization; bInit
	''' sizes it with one spare element beyond MaxIndex.
	''' </summary>
	Private moTimeLine() As Byte

	''' <summary>
	''' Slot length chosen in bInit; TimeFromIndex and IndexFromTime convert with it, so it has to
	''' match the array size.
	''' </summary>
	Private mlInterval As wfTimeLineInterval
	''' <summary>
	''' Value meaning fully booked; a slot's free capacity is this minus its stored value, and
	''' additions saturate here.
	''' </summary>
	Private mlMaxUtilization As Integer
	''' <summary>
	''' Free-period recordset from the last successful bLoad or bLoadOnlyTimeModel, returned by the
	''' second grsGetAvailables.
	''' </summary>
	Private mRsFinalOfDay As Recordset

	''' <summary>
	''' Slot granularity; a day has 86400, 1440 or 24 usable slots respectively.
	''' </summary>
	Public Enum wfTimeLineInterval As Integer
		Seconds = 1
		Minutes = 2
		Hours = 3
	End Enum


	''' <summary>
	''' Sets interval and ceiling, then reallocates the array. Because bEraseTimeline drops the old
	''' array first, ReDim Preserve has nothing to keep and every slot starts at 0. Bounds 0 To
	''' 86400 give 86401 elements, of which MaxIndex uses 0..86399.
	''' </summary>
	Public Function bInit(ByVal oclientinfo As ClientInfo, Optional ByVal lInterval As wfTimeLineInterval = wfTimeLineInterval.Seconds, Optional ByVal lMaxUtilization As Integer = 100, Optional ByVal bInitAsAllNONAvailable As Boolean = True) As Boolean

		mlMaxUtilization = lMaxUtilization
		mlInterval = lInterval

		Me.bEraseTimeline()
		Select Case mlInterval
			Case wfTimeLineInterval.Seconds
				ReDim Preserve moTimeLine(0 To 86400)
			Case wfTimeLineInterval.Minutes
				ReDim Preserve moTimeLine(0 To 1440)
			Case wfTimeLineInterval.Hours
				ReDim Preserve moTimeLine(0 To 24)
		End Select

		' Default start is every slot fully used, so later loads only need to open up available
		' periods.
		If bInitAsAllNONAvailable Then Me.bSetTimelineToMaxUtil()
		Return True

	End Function

	Private Function bEraseTimeline() As Boolean
		moTimeLine = Nothing

	End Function

	''' <summary>
	''' Fills slots 0..MaxIndex with the ceiling, leaving the spare last element at 0.
	''' </summary>
	Private Function bSetTimelineToMaxUtil() As Boolean
		Dim lIndex As Integer
		For lIndex = 0 To Me.MaxIndex
			moTimeLine(lIndex) = mlMaxUtilization
		Next
	End Function

	''' <summary>
	''' Applies lValue to the inclusive slot range lPointer1..lPointer2; a reversed range changes
	''' nothing. Value 0 clears slots to fully free, while any other value is added and capped at
	''' mlMaxUtilization. For example, with ceiling 100, slot 70 plus 50 gives 100, while slot 20
	''' plus 30 gives 50. Values above 128 are first cut to 128, and indices are not range-checked
	''' here.
	''' </summary>
	Public Function bSetUtilization(ByVal lPointer1 As Integer, ByVal lPointer2 As Integer, ByVal lValue As Integer) As Boolean
		Dim lIndex As Integer
		Dim lIndexMax As Integer
		If lValue > 128 Then
			lValue = 128
		End If

		If lPointer1 <= lPointer2 Then
			For lIndex = lPointer1 To lPointer2
				If lValue = 0 Then
					moTimeLine(lIndex) = 0
				Else
					If moTimeLine(lIndex) + lValue >= mlMaxUtilization Then
						moTimeLine(lIndex) = mlMaxUtilization
					Else
						moTimeLine(lIndex) = moTimeLine(lIndex) + lValue
					End If
				End If
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' The end time is exclusive, so 08:00 to 12:00 in seconds mode covers slots 28800..43199. An
	''' end mapping to index 0 is read as end of day, so midnight to midnight covers 0..MaxIndex. A
	''' start after the end does nothing and returns False, and equal nonzero slots give an empty
	''' range.
	''' </summary>
	Public Function bSetUtilization(ByVal dtTimeFrom As Date, ByVal dtTimeTo As Date, ByVal lValue As Integer) As Boolean
		Dim lPointer1 As Integer
		Dim lPointer2 As Integer
		If lValue > 128 Then
			lValue = 128
		End If
		If dtTimeFrom <= dtTimeTo Then
			lPointer1 = Me.IndexFromTime(dtTimeFrom)
			lPointer2 = Me.IndexFromTime(dtTimeTo)
			If lPointer2 = 0 Then
				lPointer2 = MaxIndex() + 1
			End If
			lPointer2 -= 1
			Return bSetUtilization(lPointer1, lPointer2, lValue)
		End If
	End Function

	''' <summary>
	''' Out-of-range indices read as 0, i.e. fully free.
	''' </summary>
	Public Function lGetUtilization(ByVal lPointer1 As Integer) As Integer
		If lPointer1 < 0 Or lPointer1 > MaxIndex() Then
			Return 0
		Else
			Return moTimeLine.GetValue(lPointer1)
		End If
	End Function

	''' <summary>
	''' Integer mean over the inclusive range after clamping the ends to 0..MaxIndex. For example,
	''' slots 100, 50 and 0 average 150 \ 3 = 50, with remainders dropped. A reversed range returns
	''' 0.
	''' </summary>
	Public Function lGetAverageUtilization(ByVal lPointer1 As Integer, ByVal lPointer2 As Integer) As Integer
		Dim lUtilization As Integer
		Dim lIndex As Integer
		Dim lIndexMax As Integer
		Dim lNumber As Integer

		If lPointer1 < 0 Then
			lPointer1 = 0
		End If
		If lPointer2 > MaxIndex() Then
			lPointer2 = MaxIndex()
		End If

		If lPointer2 - lPointer1 < 0 Then
			lUtilization = 0
		Else
			If lPointer2 = lPointer1 Then
				lUtilization = CInt(moTimeLine.GetValue(lPointer1))
			Else
				lUtilization = 0

				For lIndex = lPointer1 To lPointer2
					lUtilization += CInt(moTimeLine.GetValue(lIndex))
				Next

				lUtilization = lUtilization \ (lPointer2 - lPointer1 + 1)
			End If
		End If

		Return lUtilization

	End Function

	''' <summary>
	''' Applies one fixed value to each row's FromTime..ToTime, from the recordset's current
	''' position through EOF, and leaves it at EOF. bLoad passes 0 to clear available periods and
	''' 100 to block unavailable ones; order matters because 0 overwrites while 100 adds.
	''' </summary>
	Public Function bUpdateFromTimeModelAvailablesRs(ByVal rs As Recordset, Optional ByVal lUtilization As Integer = 100) As Boolean

		Do While Not rs.EOF
			Call bSetUtilization(rs("FromTime").dtTimeValue, _
							rs("ToTime").dtTimeValue, lUtilization)

			rs.MoveNext()
		Loop

	End Function

	''' <summary>
	''' Adds each allocation row's own Utilization over AllocFrom..AllocTo, so overlapping
	''' allocations stack up to the ceiling.
	''' </summary>
	Public Function bUpdateFromCalendarRs(ByVal rs As Recordset) As Boolean

		Do While Not rs.EOF
			Call bSetUtilization(rs("AllocFrom").dtTimeValue, _
							rs("AllocTo").dtTimeValue, _
							rs("Utilization").lValue)
			rs.MoveNext()
		Loop

	End Function


	''' <summary>
	''' Starts from the default Date (midnight, 1 January of year 1) and adds lIndex slots, so only
	''' the time of day is meaningful; index 90 in minutes mode gives 01:30.
	''' </summary>
	Default Public ReadOnly Property TimeFromIndex(ByVal lIndex As Integer) As Date
		Get

			Dim dt As Date
			Select Case mlInterval
				Case wfTimeLineInterval.Seconds
					dt = dt.AddSeconds(lIndex)
				Case wfTimeLineInterval.Minutes
					dt = dt.AddMinutes(lIndex)
				Case wfTimeLineInterval.Hours
					dt = dt.AddHours(lIndex)
			End Select

			Return dt

		End Get
	End Property

	''' <summary>
	''' Counts seconds, minutes or hours from midnight to the time returned by gdtTime(dt); 08:30:45
	''' gives 30645, 510 or 8.
	''' </summary>
	Public ReadOnly Property IndexFromTime(ByVal dt As Date) As Integer
		Get

			Select Case mlInterval
				Case wfTimeLineInterval.Seconds
					Return DateDiff("s", #12:00:00 AM#, gdtTime(dt))
				Case wfTimeLineInterval.Minutes
					Return DateDiff("n", #12:00:00 AM#, gdtTime(dt))
				Case wfTimeLineInterval.Hours
					Return DateDiff("h", #12:00:00 AM#, gdtTime(dt))
			End Select

		End Get

	End Property

	''' <summary>
	''' Length minus 2 because bInit allocates one extra element, so 86401 elements give 86399.
	''' </summary>
	Public ReadOnly Property MaxIndex() As Integer
		Get
			Return moTimeLine.Length - 2

		End Get
	End Property


	''' <summary>
	''' Builds an empty recordset with the time-model-entry columns (WHERE 0=1 returns no rows). It
	''' then fills the recordset with runs of slots whose free capacity, ceiling minus value, is at
	''' least lFreeUtilization.
	''' </summary>
	Public Function grsGetAvailables(ByVal oClientInfo As ClientInfo, _
			Optional ByVal lFreeUtilization As Integer = 100, _
			Optional ByVal dtTimeFrom As Date = #12:00:00 AM#, _
			Optional ByVal dtTimeTo As Date = #12:00:00 AM#) As Recordset

		Dim rs As Recordset
		Dim bFromDone As Boolean
		Dim lIndex As Integer

		rs = grsGetDBRecordsetDirect(oClientInfo, _
		"SELECT TimeModelEntryID, TimeModelEntryDesc, TimeModelID, " & _
		"IsDate, IsDay, " & _
		" FromTime, ToTime, DayDesc, " & _
		"IsWorkingDay, IsHighDay, IsNonWorkingDay, " & _
		"IsBreakTime, " & _
		" Available, ReasonID " & _
		"FROM tdTimeModelEntries " & _
		"WHERE 0=1")

		bFromDone = False

		' A run opens at the first qualifying slot, and its ToTime is the first slot that falls
		' short, so ToTime is exclusive; a run still open at MaxIndex gets no ToTime here.
		For lIndex = 0 To Me.MaxIndex
			If mlMaxUtilization - lGetUtilization(lIndex) >= lFreeUtilization And (Not bFromDone) Then
				rs.AddNew()
				rs("FromTime").Value = Me.TimeFromIndex(lIndex)
				bFromDone = True
			Else
				If bFromDone Then
					If mlMaxUtilization - lGetUtilization(lIndex) < lFreeUtilization Then
						rs("ToTime").Value = Me.TimeFromIndex(lIndex)
						bFromDone = False
					End If
				End If
			End If
		Next

		rs.MoveFirst()

		Return rs

	End Function

	''' <summary>
	''' Draws a white image 1440 pixels wide and as high as the ceiling. Once every 59 slots it
	''' samples that slot and draws a red vertical line from the top down to the sampled value at x
	''' = index \ 60. In seconds mode, the first samples fall at slots 58 and 117, giving x = 0 and
	''' 1.
	''' </summary>
	Public Function goTimeLineBitmap() As Bitmap

		Dim dt As DateTime
		Dim g As Graphics
		Dim lIndex As Integer
		Dim lUtilization As Integer
		Dim lHourCount As Integer
		Dim bmp As Bitmap
		Dim pen As Pen

		bmp = New Bitmap(1440, mlMaxUtilization, Imaging.PixelFormat.Format24bppRgb)
		g = Graphics.FromImage(bmp)
		g.Clear(Color.White)

		For lIndex = 0 To Me.MaxIndex
			lHourCount += 1
			If lHourCount = 59 Then
				lUtilization = lGetUtilization(lIndex)
				pen = New Pen(Color.Red)
				g.DrawLine(pen, lIndex \ 60, 0, lIndex \ 60, lUtilization)
				pen.Dispose()
				lUtilization = 0
				lHourCount = 0
			End If

		Next

		' The bitmap is returned and also written to disk as a JPEG whose name includes the
		' current long time string with colons removed.
		goTimeLineBitmap = bmp
		bmp.Save("c:\test" & DateTime.Now.ToLongTimeString.Replace(":", "") & ".jpg", Imaging.ImageFormat.Jpeg)

	End Function

	''' <summary>
	''' Runs bLoad with no plan filter and returns its free-period recordset; when bLoad reports
	''' failure the result stays Nothing, and exceptions are logged.
	''' </summary>
	Public Function grsGetAvailables(ByVal oClientInfo As ClientInfo, _
				ByVal lResourceID As Integer, _
				ByVal dtDateGiven As Date, _
				ByVal bForward As Boolean, _
				Optional ByVal lFreeUtilization As Integer = 100, _
				Optional ByVal bCheckUtilization As Boolean = True, _
				Optional ByVal bCheckSpecialDayes As Boolean = True, _
				Optional ByVal bIgnoreTimeModel As Boolean = False) As Recordset

		grsGetAvailables = Nothing

		Try

			If bLoad(oClientInfo, lResourceID, dtDateGiven, bForward, lFreeUtilization, bCheckUtilization, bCheckSpecialDayes, 0, bIgnoreTimeModel) Then

				grsGetAvailables = mRsFinalOfDay

			End If

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in TimeLine.grsGetAvailables: " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Loads one day for a resource into the timeline bInit prepared. The array is not reset here,
	''' so a second load adds to the first. The steps free available time-model periods, block
	''' unavailable ones, add booked allocations, then collect sufficiently free runs into
	''' mRsFinalOfDay. Returns True only when all steps ran; a caught exception is logged and leaves
	''' False.
	''' </summary>
	Public Function bLoad(ByVal oClientInfo As ClientInfo, _
			 ByVal lResourceID As Integer, _
			 ByVal dtDateGiven As Date, _
			 ByVal bForward As Boolean, _
			 Optional ByVal lFreeUtilization As Integer = 100, _
			 Optional ByVal bCheckUtilization As Boolean = True, _
			 Optional ByVal bCheckSpecialDayes As Boolean = True, _
			 Optional ByVal lLoadOnlyPlanningID As Integer = 0, _
			 Optional ByVal bIgnoreTimeModel As Boolean = False) As Boolean

		Dim rsTM As Recordset
		Dim rsAllocs As Recordset
		Dim rsAvail As Recordset
		Dim rsFinal As Recordset
		Dim bFromDone As Boolean
		Dim dtNoTimeDate As Date
		Dim lIndex As Integer
		Dim lTimeModelID As Integer
		Dim sIN As String
		Dim s1H As String
		Dim s24h As Boolean
		Dim lResourceTypeID As Integer
		Dim sSQL As String

		Try
			' s24h is the negation of gbCheckIs24hWorking. When True, only the model's own
			' available entries are queried; otherwise a whole-day available row is added.
			s24h = Not gbCheckIs24hWorking(oClientInfo, lResourceID)
			sIN = " ResourceID=" & lResourceID
			lResourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sIN, 0)
			dtNoTimeDate = dtDateGiven.Date
			' The time model is resolved for the date without its time part.
			lTimeModelID = glGetResourceTimeModel(oClientInfo, lResourceID, dtNoTimeDate)

			' With special days, entries for the exact date join the weekday ones, but only in the
			' s24h branch; the other branch queries weekday entries only.
			If bCheckSpecialDayes Then
				If s24h Then
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND (IsDay=" & WeekDay(dtNoTimeDate) & " OR " & _
						"IsDate=" & gsDate2Sql(dtNoTimeDate) & " ) " & _
						"ORDER BY FromTime,ToTime ")
				Else
					' The UNION adds one synthetic available row from 00:00:00 to 23:59:59 per
					' table row; duplicate removal leaves a single copy, and an empty table adds
					' none.
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND IsDay=" & WeekDay(dtNoTimeDate) & _
						" UNION " & _
			"SELECT 1,'',0,NULL,-1," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 00:00:00")) & _
			"," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 23:59:59")) & _
			",Null,Null,Null,Null,Null,-1,Null " & _
			"FROM tdTimeModelEntries " & _
						" ORDER BY FromTime,ToTime ")

				End If

			Else

				If s24h Then
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND IsDay=" & WeekDay(dtNoTimeDate) & _
						" ORDER BY FromTime,ToTime ")
				Else
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND IsDay=" & WeekDay(dtNoTimeDate) & _
						" UNION " & _
			"SELECT 1,'',0,NULL,-1," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 00:00:00")) & _
			"," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 23:59:59")) & _
			",Null,Null,Null,Null,Null,-1,Null " & _
			"FROM tdTimeModelEntries " & _
						" ORDER BY FromTime,ToTime ")
				End If


			End If

			' Ignoring the time model replaces the query above with weekday entries plus a
			' whole-day row ending at 23:59:59:999, and later skips blocking unavailable periods.
			If bIgnoreTimeModel Then
				rsTM = grsGetDBRecordsetDirect(oClientInfo, _
					"SELECT TimeModelEntryID, " & _
					"TimeModelEntryDesc, " & _
					"TimeModelID, " & _
					"IsDate, " & _
					"IsDay, " & _
					" FromTime, " & _
					"ToTime, " & _
					"DayDesc, " & _
					"IsWorkingDay, " & _
					"IsHighDay, " & _
					"IsNonWorkingDay, " & _
					"IsBreakTime, " & _
					" Available, " & _
					"ReasonID " & _
					"FROM tdTimeModelEntries " & _
					"WHERE TimeModelID=" & lTimeModelID & _
					" AND Available=-1 " & _
					" AND IsDay=" & WeekDay(dtNoTimeDate) & _
					" UNION " & _
					"SELECT 1,'',0,NULL,-1," & _
					gsDateTime2Sql(gdtCDate("1.1.1900 00:00:00")) & _
					"," & _
					gsDateTime2Sql(gdtCDate("1.1.1900 23:59:59:999")) & _
					",Null,Null,Null,Null,Null,-1,Null " & _
					"FROM tdTimeModelEntries " & _
					" ORDER BY FromTime,ToTime ")

			End If
			' gGetCleanTimeModelEntries is called only when s24h is True, while empty intervals
			' are removed in every case.
			If s24h Then
				gGetCleanTimeModelEntries(oClientInfo, rsTM)
			End If
			gbKillEmptyTimeIntervals(oClientInfo, rsTM)

			rsTM.MoveFirst()
			' Value 0 clears these periods to fully free. With a plan filter the time model is not
			' applied, so slots keep their bInit state and only that plan's allocations are added.
			If lLoadOnlyPlanningID = 0 Then
				bUpdateFromTimeModelAvailablesRs(rsTM, 0)
			End If

			' Unavailable entries (Available=0) for the weekday and, with special days, for the
			' exact date.
			rsAvail = grsGetDBRecordsetDirect(oClientInfo, _
				"SELECT TimeModelEntryID, " & _
				"TimeModelEntryDesc, " & _
				"TimeModelID, " & _
				"IsDate, " & _
				"IsDay, " & _
				" FromTime, " & _
				"ToTime, " & _
				"DayDesc, " & _
				"IsWorkingDay, " & _
				"IsHighDay, " & _
				"IsNonWorkingDay, " & _
				"IsBreakTime, " & _
				" Available, " & _
				"ReasonID " & _
				"FROM tdTimeModelEntries " & _
				"WHERE TimeModelID=" & lTimeModelID & _
				" AND Available=0 " & _
				IIf(bCheckSpecialDayes, _
				" AND ( IsDay=" & WeekDay(dtNoTimeDate) & _
				" OR IsDate=" & gsDate2Sql(dtNoTimeDate) & ")", _
				" AND IsDay=" & WeekDay(dtNoTimeDate)) & _
				" ORDER BY FromTime,ToTime ")
			gGetCleanTimeModelEntries(oClientInfo, rsAvail)
			gbKillEmptyTimeIntervals(oClientInfo, rsAvail)

			rsAvail.MoveFirst()

			' Adding 100 blocks these periods; it runs after the clearing above so that a blocked
			' period inside an available one stays blocked.
			If Not bIgnoreTimeModel Then
				If lLoadOnlyPlanningID = 0 Then
					bUpdateFromTimeModelAvailablesRs(rsAvail, 100)
				End If
			End If

			' Only allocations that both start and end inside this day are read, for CalendarID 0
			' and optionally one plan; an allocation crossing midnight is skipped entirely.
			If bCheckUtilization Then
				sSQL = "SELECT * FROM tdResourceAllocation " & _
				"WHERE " & _
				" ResourceID=" & lResourceID & _
				" AND CalendarID=0 " & _
				IIf(lLoadOnlyPlanningID > 0, " AND AllocationPlanID=" & lLoadOnlyPlanningID, "") & _
				" AND ( AllocFrom >= " & gsDate2Sql(dtNoTimeDate) & _
				"  AND AllocFrom < " & gsDate2Sql(dtNoTimeDate.AddDays(1)) & " ) " & _
				" AND ( AllocTo >= " & gsDate2Sql(dtNoTimeDate) & _
				"  AND AllocTo < " & gsDate2Sql(dtNoTimeDate.AddDays(1)) & " ) " & _
				" ORDER BY AllocFrom, AllocTo"
				rsAllocs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
				rsAllocs.MoveFirst()
				bUpdateFromCalendarRs(rsAllocs)
			End If

			' Empty recordset with the time-model-entry columns, used as the container for the
			' free runs.
			rsFinal = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE 0=1")

			bFromDone = False

			' Same run scan as grsGetAvailables, but a run still open at MaxIndex is closed there.
			' If that last slot is fully free, its ToTime gets 999 ms added, so in seconds mode a
			' run to the day's end stops at 23:59:59.999. A run that starts exactly at MaxIndex
			' gets no ToTime.
			For lIndex = 0 To Me.MaxIndex
				If mlMaxUtilization - lGetUtilization(lIndex) >= lFreeUtilization And (Not bFromDone) Then
					rsFinal.AddNew()
					rsFinal("FromTime").Value = Me.TimeFromIndex(lIndex)
					bFromDone = True
				Else
					If bFromDone Then
						If mlMaxUtilization - lGetUtilization(lIndex) < lFreeUtilization Or lIndex = MaxIndex Then
							rsFinal("ToTime").Value = Me.TimeFromIndex(lIndex)
							If lIndex = MaxIndex And lGetUtilization(lIndex) = 0 Then
								rsFinal("ToTime").Value = rsFinal("ToTime").dtValue.AddMilliseconds(999)
							End If
							bFromDone = False
						End If
					End If
				End If
			Next

			rsFinal.MoveFirst()
			' Replaced on each successful load and read by grsGetAvailables.
			mRsFinalOfDay = rsFinal

			bLoad = True

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in TimeLine.bLoad: " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Like bLoad, but takes a time model id directly and reads no allocations; bCheckUtilization
	''' only sets the threshold.
	''' </summary>
	Public Function bLoadOnlyTimeModel(ByVal oClientInfo As ClientInfo, _
			 ByVal lTimeModelID As Integer, _
			 ByVal dtDateGiven As Date, _
			 Optional ByVal lFreeUtilization As Integer = 100, _
			 Optional ByVal bCheckUtilization As Boolean = True, _
			 Optional ByVal bCheckSpecialDayes As Boolean = True) As Boolean

		Dim rsTM As Recordset
		Dim rsFinal As Recordset
		Dim rsAvail As Recordset
		Dim bFromDone As Boolean
		Dim dtNoTimeDate As Date
		Dim lIndex As Integer
		Dim s1H As String
		Dim s24h As Boolean

		Try

			' Without utilization checks the threshold becomes 0. Slot values never exceed the
			' ceiling, so every slot qualifies and the scan yields one run for the whole day.
			If bCheckUtilization Then
			Else
				lFreeUtilization = 0
			End If

			dtNoTimeDate = dtDateGiven.Date

			If bCheckSpecialDayes Then
				If s24h Then
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND (IsDay=" & WeekDay(dtNoTimeDate) & " OR " & _
						"IsDate=" & gsDate2Sql(dtNoTimeDate) & " ) " & _
						"ORDER BY FromTime,ToTime ")
				Else
					rsTM = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE TimeModelID=" & lTimeModelID & _
						" AND Available=-1 " & _
						" AND IsDay=" & WeekDay(dtNoTimeDate) & _
						" UNION " & _
			"SELECT 1,'',0,NULL,-1," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 00:00:00")) & _
			"," & _
			gsDateTime2Sql(gdtCDate("1.1.1900 23:59:59")) & _
			",Null,Null,Null,Null,Null,-1,Null " & _
			"FROM tdTimeModelEntries " & _
						" ORDER BY FromTime,ToTime ")
				End If

			Else

				rsTM = grsGetDBRecordsetDirect(oClientInfo, _
					"SELECT TimeModelEntryID, " & _
					"TimeModelEntryDesc, " & _
					"TimeModelID, " & _
					"IsDate, " & _
					"IsDay, " & _
					" FromTime, " & _
					"ToTime, " & _
					"DayDesc, " & _
					"IsWorkingDay, " & _
					"IsHighDay, " & _
					"IsNonWorkingDay, " & _
					"IsBreakTime, " & _
					" Available, " & _
					"ReasonID " & _
					"FROM tdTimeModelEntries " & _
					"WHERE TimeModelID=" & lTimeModelID & _
					" AND Available=-1 " & _
					" AND IsDay=" & WeekDay(dtNoTimeDate) & _
					" ORDER BY FromTime,ToTime ")


			End If
			gGetCleanTimeModelEntries(oClientInfo, rsTM)
			gbKillEmptyTimeIntervals(oClientInfo, rsTM)

			rsTM.MoveFirst()

			rsAvail = grsGetDBRecordsetDirect(oClientInfo, _
				"SELECT TimeModelEntryID, " & _
				"TimeModelEntryDesc, " & _
				"TimeModelID, " & _
				"IsDate, " & _
				"IsDay, " & _
				" FromTime, " & _
				"ToTime, " & _
				"DayDesc, " & _
				"IsWorkingDay, " & _
				"IsHighDay, " & _
				"IsNonWorkingDay, " & _
				"IsBreakTime, " & _
				" Available, " & _
				"ReasonID " & _
				"FROM tdTimeModelEntries " & _
				"WHERE TimeModelID=" & lTimeModelID & _
				" AND Available=0 " & _
				IIf(bCheckSpecialDayes, _
				" AND ( IsDay=" & WeekDay(dtNoTimeDate) & _
				" OR IsDate=" & gsDate2Sql(dtNoTimeDate) & ")", _
				" AND IsDay=" & WeekDay(dtNoTimeDate)) & _
				" ORDER BY FromTime,ToTime ")
			gGetCleanTimeModelEntries(oClientInfo, rsAvail)
			gbKillEmptyTimeIntervals(oClientInfo, rsAvail)

			rsAvail.MoveFirst()

			' Unavailable entries add 100 on top of whatever state bInit left.
			bUpdateFromTimeModelAvailablesRs(rsAvail, 100)


			rsFinal = grsGetDBRecordsetDirect(oClientInfo, _
						"SELECT TimeModelEntryID, " & _
						"TimeModelEntryDesc, " & _
						"TimeModelID, " & _
						"IsDate, " & _
						"IsDay, " & _
						" FromTime, " & _
						"ToTime, " & _
						"DayDesc, " & _
						"IsWorkingDay, " & _
						"IsHighDay, " & _
						"IsNonWorkingDay, " & _
						"IsBreakTime, " & _
						" Available, " & _
						"ReasonID " & _
						"FROM tdTimeModelEntries " & _
						"WHERE 0=1")

			bFromDone = False

			' Run scan as in bLoad, closing a run at MaxIndex but without the 999 ms extension.
			For lIndex = 0 To Me.MaxIndex
				If mlMaxUtilization - lGetUtilization(lIndex) >= lFreeUtilization And (Not bFromDone) Then
					rsFinal.AddNew()
					rsFinal("FromTime").Value = Me.TimeFromIndex(lIndex)
					bFromDone = True
				Else
					If bFromDone Then
						If mlMaxUtilization - lGetUtilization(lIndex) < lFreeUtilization Or lIndex = MaxIndex Then
							rsFinal("ToTime").Value = Me.TimeFromIndex(lIndex)
							bFromDone = False
						End If
					End If
				End If
			Next

			rsFinal.MoveFirst()
			mRsFinalOfDay = rsFinal

			bLoadOnlyTimeModel = True

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in TimeLine.bLoadTimeModel: " & ex.Message)
		End Try

	End Function

End Class
