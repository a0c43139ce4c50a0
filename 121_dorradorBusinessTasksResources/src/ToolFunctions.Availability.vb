' Works out when and where a resource is available by walking calendar days through the time slots
' that TimeLine.grsGetAvailables returns for each day. From these slots it finds the finish (or
' start) date for a required amount, builds concrete dated allocations for an amount, or totals
' the available amount between two instants. The three amount functions convert between the
' resource type's unit and seconds through its tdTimeUnits row (UnitFactor, IsDivide), trim the
' first or last day's slots at the given time of day, and give up after mlMaxYears calendar years.
' The time model helpers pick a resource's model: its own, its type's default, a member valid on a
' date, or a default model that is found or created. Most functions catch exceptions, log them
' through LogSysEvent and return a default value instead of throwing.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data

Partial Public Class ToolFunctions


    ''' <summary> Date of resource availability </summary>
    Public Shared Function gdtGetPlanningDate(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal dtDateGiven As Date, _
                        Optional ByVal sAmount As String = "0", Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, _
                        Optional ByVal bForward As Boolean = True, Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal sTimeUnit As String = "") As Date
        ' Left at the Date default when no slot satisfies the amount, when the unit row is
        ' missing, when the year limit is hit, when the amount is zero or less, or after an
        ' exception; callers receive that default.
        Dim dtPlanningDate As Date
        Try
            ' Initialization
            Dim lAmountLeft As Integer
            ' The amount arrives as a string in the resource type's unit; CDec throws on
            ' non-numeric text, which the Catch below logs.
            Dim dAmount As Decimal = CDec(sAmount)
            Dim dtCurrentDate As Date
            Dim dAmountCurrent As Decimal
            Dim dAmountCurrentTotal As Decimal = 0
            Dim sSelect As String

            ' Get Unit and make a factor
            sUtilization = CStr(DataTypeFunctions.glCInt(sUtilization))

            ' Resolves the unit in two lookups, resource to resource type and resource type to
            ' Unit, unless sTimeUnit overrides it.
            sSelect = " ResourceID=" & lResourceID
            Dim lResourceTypeID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sSelect, , wfEnumDataSources.wfDataSourceData)
            sSelect = " ResourceTypeID=" & lResourceTypeID
            Dim sUnitName As String
            If sTimeUnit = "" Then
                sUnitName = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdResourceTypes", sSelect, , wfEnumDataSources.wfDataSourceData)
            Else
                sUnitName = sTimeUnit
            End If
            ' Converts the amount into seconds so it can be compared with slot lengths from
            ' DateDiff("s"). Example: UnitFactor 3600 with IsDivide not -1 turns "2" into 7200;
            ' with IsDivide -1 the amount is divided instead. Without a matching unit row the
            ' function returns the default date.
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & gs2Sql(sUnitName))
            If rs.EOF Then Exit Try
            If rs("IsDivide").lValue = -1 Then
                dAmount = dAmount / rs("UnitFactor").lValue
            Else
                dAmount = dAmount * rs("UnitFactor").lValue
            End If
            rs.Close()

            ' Determine dates
            dtCurrentDate = dtDateGiven.Date

            ' Each pass handles one calendar day, moving forward or backward, and keeps adding
            ' slot lengths in seconds to dAmountCurrentTotal until they reach the converted
            ' amount.
            While dAmountCurrentTotal < dAmount
                ' Stops the search once the current day is mlMaxYears or more calendar years away
                ' from the given date, so a resource with no availability cannot loop forever.
                If DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("yyyy", dtDateGiven.Date, dtCurrentDate))) >= mlMaxYears Then Exit While

                ' A fresh TimeLine is built and initialised with a seconds interval for every day
                ' searched.
                Dim oTimeLine As TimeLine = New TimeLine
                oTimeLine.bInit(oClientInfo, TimeLine.wfTimeLineInterval.Seconds, 100, True)

                ' The final False sits in the argument position that grsGetAvailablesOfDay fills
                ' with its bIgnoreTimeModel flag.
                Dim rsTimeLine As Recordset = oTimeLine.grsGetAvailables(oClientInfo, lResourceID, dtCurrentDate, bForward, DataTypeFunctions.glCInt(sUtilization), bCheckUtilization, bCheckSpecialDayes, False)

                If bForward Then
                    ' Only on the given day: slots ending before the given time of day are
                    ' deleted, then the first remaining slot's FromTime is raised to that time.
                    ' Example: given 10:30 with slots 08:00-12:00 and 13:00-17:00 leaves
                    ' 10:30-12:00 and 13:00-17:00.
                    If dtCurrentDate.Date = dtDateGiven.Date Then

                        ' Processing of start record for current date (user given)
                        While Not rsTimeLine.BOF
                            If rsTimeLine("ToTime").dtTimeValue >= gdtTime(dtDateGiven) Then Exit While
                            rsTimeLine.Delete()
                        End While
                        If Not rsTimeLine.EOF Then
                            If rsTimeLine("FromTime").dtTimeValue < gdtTime(dtDateGiven) Then
                                rsTimeLine("FromTime").Value = gdtTime(dtDateGiven)
                            End If
                        End If
                        If Not rsTimeLine.EOF Then rsTimeLine.MoveFirst()

                    End If
                    rsTimeLine.MoveFirst()
                    While Not rsTimeLine.EOF

                        ' Slot length in seconds, taken from the time-of-day values of FromTime
                        ' and ToTime.
                        dAmountCurrent = DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("s", rsTimeLine("FromTime").dtTimeValue, rsTimeLine("ToTime").dtTimeValue)))

                        ' Uses a strict less-than, so a slot that exactly completes the amount
                        ' goes to the Else branch and the result is that slot's end.
                        If dAmountCurrentTotal + dAmountCurrent < dAmount Then
                            dAmountCurrentTotal += dAmountCurrent
                        Else
                            ' Seconds still needed inside this slot; the result is the slot's
                            ' start plus these seconds.
                            lAmountLeft = DataTypeFunctions.glCInt(dAmount - dAmountCurrentTotal)
                            ' Rebuilds the slot start on the current day by adding its hour,
                            ' minute and second to the day's midnight. Example: need 7200, 5400
                            ' collected earlier, slot 08:00-12:00 gives 1800 left and a result of
                            ' 08:30.
                            dtPlanningDate = DataTypeFunctions.DateAdd("h", DataTypeFunctions.DatePart("h", rsTimeLine.Item("FromTime").dtValue), dtCurrentDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("n", DataTypeFunctions.DatePart("n", rsTimeLine.Item("FromTime").dtValue), dtPlanningDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("s", DataTypeFunctions.DatePart("s", rsTimeLine.Item("FromTime").dtValue), dtPlanningDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("s", lAmountLeft, dtPlanningDate)
                            Exit Try
                        End If

                        rsTimeLine.MoveNext()
                    End While
                    ' The next forward day starts at midnight, because only the given day is
                    ' trimmed.
                    dtCurrentDate = DataTypeFunctions.DateAdd("d", 1, dtCurrentDate)

                Else
                    ' Backward mode processes the day's slots from last to first.
                    If Not rsTimeLine.EOF Then rsTimeLine.MoveLast()

                    If dtCurrentDate.Date = dtDateGiven.Date Then
                        ' Processing of start record for current date (user given)
                        While Not rsTimeLine.BOF

                            ' Only on the given day: slots starting after the given time of day
                            ' are deleted from the end, then the last remaining slot's ToTime is
                            ' lowered to that time. Example: given 15:00 with slots 08:00-12:00
                            ' and 13:00-17:00 leaves 08:00-12:00 and 13:00-15:00.
                            If rsTimeLine("FromTime").dtTimeValue <= gdtTime(dtDateGiven) Then
                                Exit While
                            End If
                            rsTimeLine.Delete()

                        End While
                        If Not rsTimeLine.EOF Then
                            If rsTimeLine("ToTime").dtTimeValue > gdtTime(dtDateGiven) Then
                                rsTimeLine("ToTime").Value = gdtTime(dtDateGiven)
                            End If
                        End If
                        If Not rsTimeLine.EOF Then rsTimeLine.MoveLast()
                    End If
                    Dim lCnt As Integer
                    ' Walks backward exactly RecordCount times using MovePrevious instead of
                    ' testing BOF.
                    lCnt = rsTimeLine.RecordCount
                    While lCnt <> 0

                        dAmountCurrent = DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("s", rsTimeLine("FromTime").dtTimeValue, rsTimeLine("ToTime").dtTimeValue)))

                        If dAmountCurrentTotal + dAmountCurrent < dAmount Then
                            dAmountCurrentTotal += dAmountCurrent
                        Else
                            ' Seconds still needed inside this slot, counted back from its end.
                            ' Example with the slots above and 10800 needed: 13:00-15:00 adds
                            ' 7200, then 08:00-12:00 leaves 3600, giving 11:00.
                            lAmountLeft = DataTypeFunctions.glCInt(dAmount - dAmountCurrentTotal)
                            ' Compares the day after ToTime's date with the date reached by adding
                            ' one second to ToTime's time-of-day value; when they match, one
                            ' second less is subtracted, so the result lies one second later.
                            If rsTimeLine("ToTime").dtValue.AddDays(1).Date = rsTimeLine("ToTime").dtTimeValue.AddSeconds(1).Date Then lAmountLeft -= 1
                            dtPlanningDate = DataTypeFunctions.DateAdd("h", DataTypeFunctions.DatePart("h", rsTimeLine.Item("ToTime").dtValue), dtCurrentDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("n", DataTypeFunctions.DatePart("n", rsTimeLine.Item("ToTime").dtValue), dtPlanningDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("s", DataTypeFunctions.DatePart("s", rsTimeLine.Item("ToTime").dtValue), dtPlanningDate)
                            dtPlanningDate = DataTypeFunctions.DateAdd("s", lAmountLeft * -1, dtPlanningDate)
                            Exit Try
                        End If

                        rsTimeLine.MovePrevious()
                        lCnt -= 1
                    End While
                    ' The previous backward day is taken whole, from its last slot onward.
                    dtCurrentDate = DataTypeFunctions.DateAdd("d", -1, dtCurrentDate)
                End If
                oTimeLine = Nothing
            End While
        Catch ex As Exception
            ' The exception is logged and swallowed; the function still returns dtPlanningDate as
            ' far as it was set.
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.gdtGetPlanningDate: " & ex.Message)
        End Try
        Return dtPlanningDate
    End Function


    ''' <summary> Available times of resource for given date </summary>
    Public Shared Function grsGetCalendarAllocationsForAmount(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, _
                        ByVal dtDateGiven As Date, Optional ByVal dAmount As Decimal = 0, _
                        Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, _
                        Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal lPlanningIDNotChecking As Integer = -1, _
                        Optional ByVal dAmountPerDay As Decimal = 0, Optional ByVal bIgnoreTimeModel As Boolean = False) As Recordset
        Try
            ' Initialization
            Dim bRecordAdded As Boolean
            ' bRecordAdded is assigned here but not read afterwards.
            bRecordAdded = True

            Dim sSelect As String
            sSelect = " ResourceID=" & lResourceID
            Dim lResourceTypeID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sSelect, , wfEnumDataSources.wfDataSourceData)
            sSelect = " ResourceTypeID=" & lResourceTypeID
            Dim sUnitName As String
            sUnitName = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdResourceTypes", sSelect, , wfEnumDataSources.wfDataSourceData)

            ' Converts both the total amount and the optional per-day cap into seconds with the
            ' same unit factor, so they stay comparable. Returns Nothing when the unit has no
            ' tdTimeUnits row.
            Dim rsTmp As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & gs2Sql(sUnitName))
            If rsTmp.EOF Then Return Nothing
            If rsTmp("IsDivide").lValue = -1 Then
                dAmount = dAmount / rsTmp("UnitFactor").lValue
                dAmountPerDay = dAmountPerDay / rsTmp("UnitFactor").lValue
            Else
                dAmount = dAmount * rsTmp("UnitFactor").lValue
                dAmountPerDay = dAmountPerDay * rsTmp("UnitFactor").lValue
            End If
            rsTmp.Close()

            ' The always-false WHERE gives an empty recordset with the tdTimeModelEntries columns,
            ' which collects the allocations that are returned.
            Dim rsCalAlloc As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE 0=1")

            ' Determine dates
            Dim dtCurrentDate As Date = dtDateGiven
            Dim lAmountSeconds As Decimal
            Dim dAmountSeconds As Decimal
            ' lAmountSeconds holds the seconds allocated so far. dtCurrentDate keeps the given
            ' time of day on the first pass and is midnight on later passes.
            While lAmountSeconds < dAmount
                If DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("yyyy", dtDateGiven.Date, dtCurrentDate))) >= mlMaxYears Then Exit While

                ' The day's slots come from grsGetAvailablesOfDay, so utilization, special days,
                ' an excluded planning and the time model flag all shape them.
                Dim rsTimeLine As Recordset = grsGetAvailablesOfDay(oClientInfo, lResourceID, dtCurrentDate, sUtilization, bCheckUtilization, bCheckSpecialDayes, lPlanningIDNotChecking, bIgnoreTimeModel)

                ' Deletes leading slots that end before the current time of day. The loop stops at
                ' the first slot that starts after that time or contains it. On later days the
                ' time is 00:00, so usually nothing is removed.
                rsTimeLine.MoveFirst()
                While (Not rsTimeLine.EOF)
                    ' Check if planningtime is smaller then found timeline
                    If (rsTimeLine("FromTime").dtTimeValue > gdtTime(dtCurrentDate)) Then Exit While
                    ' Cut timeline if given date is equal to date in timeline
                    If (rsTimeLine("FromTime").dtTimeValue <= gdtTime(dtCurrentDate) And _
                    rsTimeLine("ToTime").dtTimeValue >= gdtTime(dtCurrentDate)) Then Exit While
                    ' If given date is greater then date in timeline delete it
                    rsTimeLine.Delete()
                End While

                If Not rsTimeLine.EOF Then
                    ' The first slot is cut at the start time only before anything is allocated
                    ' and on the start day, compared by day of month. A slot that becomes zero
                    ' length is deleted.
                    If lAmountSeconds = 0 And gdtTime(rsTimeLine("FromTime").dtValue) < gdtTime(dtCurrentDate) And dtDateGiven.Day = dtCurrentDate.Day Then
                        rsTimeLine("FromTime").Value = gdtTime(dtCurrentDate)
                        If rsTimeLine("FromTime").dtValue = rsTimeLine("ToTime").dtValue Then
                            rsTimeLine.Delete()
                        End If
                    End If
                End If
                ' New Decimal is zero, and it is declared inside the day loop, so the per-day
                ' counter restarts every day.
                Dim dAmountPerDayAdded As New Decimal
                While (Not rsTimeLine.EOF)

                    dAmountSeconds = DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("s", rsTimeLine("FromTime").dtTimeValue, rsTimeLine("ToTime").dtTimeValue)))
                    Dim bAmountPerDayReached As Boolean = False

                    ' With a per-day cap, a slot longer than the remaining daily quota is
                    ' shortened to it and the day then ends after this slot. Example: cap 7200 and
                    ' slot 08:00-12:00 gives 08:00-10:00. Once the quota is used up, later slots
                    ' are cut to zero seconds.
                    If dAmountPerDay > 0 Then
                        If dAmountSeconds > (dAmountPerDay - dAmountPerDayAdded) Then
                            dAmountSeconds = dAmountPerDay - dAmountPerDayAdded
                            If dAmountSeconds < 0 Then dAmountSeconds = 0
                            rsTimeLine("ToTime").Value = DataTypeFunctions.DateAdd("s", DataTypeFunctions.glCInt(dAmountSeconds), rsTimeLine("FromTime").dtTimeValue)
                            bAmountPerDayReached = True
                        End If
                        dAmountPerDayAdded = dAmountPerDayAdded + dAmountSeconds
                    End If

                    ' Zero-length slots are skipped and never copied into the result.
                    If (dAmountSeconds > 0) Then
                        If dAmountSeconds + lAmountSeconds <= dAmount Then
                            lAmountSeconds += dAmountSeconds
                            ' A whole slot is copied, then its times are rewritten as full
                            ' date-times on the current day through goMakeDate.
                            mAddRecord(rsTimeLine, rsCalAlloc)
                            rsCalAlloc("FromTime").Value = goMakeDate(dtCurrentDate, rsCalAlloc("FromTime").dtTimeValue)
                            rsCalAlloc("ToTime").Value = goMakeDate(dtCurrentDate, rsCalAlloc("ToTime").dtTimeValue)
                        Else
                            ' The slot that would pass the total is cut to the missing seconds.
                            ' Example: 10800 still needed and slot 08:00-12:00 gives 08:00-11:00.
                            ' Setting lAmountSeconds to dAmount then ends the outer loop.
                            Dim lAmountSecondsPartly As Integer
                            lAmountSecondsPartly = DataTypeFunctions.glCInt(dAmount - lAmountSeconds)
                            rsTimeLine("ToTime").Value = DataTypeFunctions.DateAdd("s", lAmountSecondsPartly, rsTimeLine("FromTime").dtValue)
                            mAddRecord(rsTimeLine, rsCalAlloc)
                            rsCalAlloc("FromTime").Value = goMakeDate(dtCurrentDate, rsCalAlloc("FromTime").dtTimeValue)
                            rsCalAlloc("ToTime").Value = goMakeDate(dtCurrentDate, rsCalAlloc("ToTime").dtTimeValue)
                            lAmountSeconds = dAmount
                            Exit While
                        End If
                    End If
                    If bAmountPerDayReached Then Exit While
                    rsTimeLine.MoveNext()
                End While
                ' Later days always start at midnight, so the start-time cutting above applies
                ' only to the given day.
                dtCurrentDate = dtCurrentDate.AddDays(1).Date
            End While
            ' The result is positioned on its first allocation. Nothing is returned when an
            ' exception is caught.
            rsCalAlloc.MoveFirst()
            Return rsCalAlloc

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.grsGetCalendarAllocationsForAmount: " & ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary> Bestimmt die gesamte verfügbare Menge an Material im angegebenen Zeitraum </summary>
    Public Shared Function gdGetAvailableAmountInIntervall(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, _
                                                           Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, _
                                                           Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal lPlanningIDNotChecking As Integer = -1, _
                                                           Optional ByVal bIgnoreTimeModel As Boolean = False) As Decimal
        Try

            ' Initialization
            Dim dAmount As Decimal = 0
            Dim bRecordAdded As Boolean
            bRecordAdded = True

            Dim sSelect As String
            sSelect = " ResourceID=" & lResourceID
            ' Only the unit name is read up front. The conversion to that unit happens after all
            ' seconds are summed.
            Dim lResourceTypeID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sSelect, , wfEnumDataSources.wfDataSourceData)
            sSelect = " ResourceTypeID=" & lResourceTypeID
            Dim sUnitName As String
            sUnitName = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdResourceTypes", sSelect, , wfEnumDataSources.wfDataSourceData)

            Dim rsCalAlloc As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE 0=1")


            ' Iterates over calendar days from dtFrom through dtTo. After the first day the date
            ' moves to midnight, so dtTo's date is still visited when its time is later than
            ' midnight.
            Dim dtCalAlloc As Date = dtFrom
            While (dtCalAlloc <= dtTo)
                If DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("yyyy", dtFrom.Date, dtCalAlloc))) >= mlMaxYears Then Exit While

                Dim rsTimeLine As Recordset = grsGetAvailablesOfDay(oClientInfo, lResourceID, dtCalAlloc, sUtilization, bCheckUtilization, bCheckSpecialDayes, lPlanningIDNotChecking, bIgnoreTimeModel)

                rsTimeLine.MoveFirst()

                While (Not rsTimeLine.EOF) AndAlso dtCalAlloc.Date = dtFrom.Date
                    ' On the first day, slots that lie wholly before dtFrom's time of day are
                    ' removed, and the pass stops at the slot that contains that time.
                    If (rsTimeLine("FromTime").dtValue <= gdtTime(dtFrom) And rsTimeLine("ToTime").dtValue >= gdtTime(dtFrom)) Then
                        Exit While
                    Else
                        If (rsTimeLine("FromTime").dtValue <= gdtTime(dtFrom) And rsTimeLine("ToTime").dtValue <= gdtTime(dtFrom)) Then rsTimeLine.Delete() Else rsTimeLine.MoveNext()
                    End If
                End While

                ' On the first day the first remaining slot starts no earlier than dtFrom's time
                ' of day. A slot left with equal From and To is deleted.
                rsTimeLine.MoveFirst()
                If (Not rsTimeLine.EOF) Then
                    If dtCalAlloc.Date = dtFrom.Date Then
                        If rsTimeLine("FromTime").dtTimeValue < gdtTime(dtFrom) Then
                            rsTimeLine("FromTime").Value = gdtTime(dtFrom)
                        End If
                        If rsTimeLine("FromTime").dtValue = rsTimeLine("ToTime").dtValue Then
                            rsTimeLine.Delete()
                        End If
                    End If
                End If
                If (Not rsTimeLine.EOF) Then
                    ' On the last day, slots starting after dtTo's time of day are deleted and the
                    ' last remaining slot's ToTime is cut to that time. A resulting zero-length
                    ' slot is dropped.
                    If dtCalAlloc.Date = dtTo.Date Then
                        rsTimeLine.MoveFirst()
                        While (Not rsTimeLine.EOF)
                            If (rsTimeLine("FromTime").dtTimeValue > gdtTime(dtTo)) Then
                                rsTimeLine.Delete()
                            Else
                                rsTimeLine.MoveNext()
                            End If
                        End While
                        rsTimeLine.MoveFirst()
                        If (rsTimeLine.RecordCount <> 0) Then
                            rsTimeLine.MoveLast()
                            If Not (rsTimeLine.EOF) AndAlso rsTimeLine("ToTime").dtTimeValue > gdtTime(dtTo) Then
                                rsTimeLine("ToTime").Value = gdtTime(dtTo)
                            End If
                            If rsTimeLine("FromTime").dtValue = rsTimeLine("ToTime").dtValue Then
                                rsTimeLine.Delete()
                            End If
                        End If
                    End If
                End If
                If Not rsTimeLine.EOF Then rsTimeLine.MoveFirst()

                ' Adds up the remaining slots in seconds. Example: dtFrom day 1 at 10:00, dtTo day
                ' 2 at 11:00, slots 08:00-12:00 on both days gives 7200 + 10800 = 18000.
                While (Not rsTimeLine.EOF)

                    Dim dAmountSeconds As Decimal
                    dAmountSeconds = DataTypeFunctions.Abs(CDec(DataTypeFunctions.DateDiff("s", rsTimeLine("FromTime").dtTimeValue, rsTimeLine("ToTime").dtTimeValue)))
                    dAmount = dAmount + dAmountSeconds
                    mAddRecord(rsTimeLine, rsCalAlloc)

                    rsTimeLine.MoveNext()
                End While

                dtCalAlloc = dtCalAlloc.Date.AddDays(1)
            End While

            ' Converts seconds back to the unit with the inverse of the other functions: it
            ' multiplies when IsDivide is -1 and divides otherwise. With UnitFactor 3600, 18000
            ' seconds become 5. Without a unit row the result is 0.
            Dim rsTmp As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & gs2Sql(sUnitName))
            If rsTmp.EOF Then Return 0
            If rsTmp("IsDivide").lValue = -1 Then
                dAmount = dAmount * rsTmp("UnitFactor").lValue
            Else
                dAmount = dAmount / rsTmp("UnitFactor").lValue
            End If
            rsTmp.Close()

            Return dAmount


        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.gdGetAvailableAmountInIntervall: " & ex.Message)
            ' Nothing converts to 0 for the Decimal return type, so an error looks the same as no
            ' availability.
            Return Nothing
        End Try
    End Function

    ''' <summary> Available times of resource for given date </summary>
    Public Shared Function grsGetAvailablesOfDay(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal dtDateGiven As Date, _
                        Optional ByVal sUtilization As String = "100", _
                        Optional ByVal bCheckUtilization As Boolean = True, Optional ByVal bCheckSpecialDayes As Boolean = True, _
                        Optional ByVal lPlanningIDNotChecking As Integer = -1, Optional ByVal bIgnoreTimeModel As Boolean = False) As Recordset

        ' Initialization

        Dim bForward As Boolean = True


        ' Get Unit and make a factor
        sUtilization = CStr(DataTypeFunctions.glCInt(sUtilization))

        ' Determine dates
        dtDateGiven = dtDateGiven.Date
        ' The slots are always requested forward for the whole day at midnight. Callers trim them
        ' to a time of day themselves.
        Dim dtCurrentDate As Date = dtDateGiven.Date

        Dim oTimeLine As TimeLine = New TimeLine
        oTimeLine.bInit(oClientInfo, TimeLine.wfTimeLineInterval.Seconds, 100, True)

        Return oTimeLine.grsGetAvailables(oClientInfo, lResourceID, dtCurrentDate, bForward, DataTypeFunctions.glCInt(sUtilization), bCheckUtilization, bCheckSpecialDayes, bIgnoreTimeModel)
    End Function

    ''' <summary> Get Temtaktmodell von Resource or Ressourcengruppe </summary>
    ''' <returns>TimeModelID</returns>
    Public Shared Function glGetResourceGroupTimeModel(ByVal oClientInfo As ClientInfo, ByVal lResourceGroupID As Integer) As Integer
        ' The group's model is the DefaultTimeModelID of the resource type the group references.
        ' The group's own row supplies no model.
        Dim lTimeModelID As Integer = DataMethods.glGetDBValue(oClientInfo, "DefaultTimeModelID", _
                                                    "tdResourceGroups rg INNER JOIN tdResourceTypes rt ON rg.ResourceTypeID=rt.ResourceTypeID", _
                                                    "rg.ResourceGroupID=" & lResourceGroupID, , wfEnumDataSources.wfDataSourceData)
        Return lTimeModelID
    End Function

    ''' <summary> Get Temtaktmodell von Resource or Ressourcengruppe </summary>
    ''' <returns>TimeModelID</returns>
    Public Shared Function glGetResourceTimeModel(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, Optional ByVal dt As Date = Nothing) As Integer
        Dim lTimeModelID As Integer
        Try
            ' Initialisieren
            Dim sSelect As String
            sSelect = " ResourceID=" & lResourceID
            Dim lResourceTypeID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sSelect, , wfEnumDataSources.wfDataSourceData)

            sSelect = " ResourceID=" & lResourceID
            ' A model set on the resource itself wins. The -1 default marks a missing value, and a
            ' stored 0 is treated the same way, falling back to the resource type's default model.
            Dim lTimeModelIDCustom As Integer = DataMethods.glGetDBValue(oClientInfo, "TimeModelID", "tdResources", sSelect, -1, wfEnumDataSources.wfDataSourceData)
            If lTimeModelIDCustom <> -1 And lTimeModelIDCustom <> 0 Then
                lTimeModelID = lTimeModelIDCustom
            Else
                sSelect = " ResourceTypeID=" & lResourceTypeID
                Dim lTimeModelIDResourceType As Integer = DataMethods.glGetDBValue(oClientInfo, "DefaultTimeModelID", "tdResourceTypes", sSelect, -1, wfEnumDataSources.wfDataSourceData)
                lTimeModelID = lTimeModelIDResourceType
            End If

            ' A Date compared with Nothing means Date.MinValue, so the member lookup runs only
            ' when a date was passed and a model was found.
            If dt <> Nothing And lTimeModelID <> -1 And lTimeModelID <> 0 Then
                lTimeModelID = glGetLeastTimeModelMember(oClientInfo, lTimeModelID, dt)
            End If

            ' When no model is found: resource 0 with a configured DefaultTimeModelDesc uses the
            ' model ID cached in the session, creating and caching it on first use. Otherwise a
            ' default model is found or created and written to the resource.
            If lTimeModelID = 0 Or lTimeModelID = -1 Then
                Dim sDesc As String = oClientInfo.oSessionCache.gsGetValue("PPSOrder", "Planning", "DefaultTimeModelDesc", "")
                If lResourceID = 0 And sDesc <> "" Then
                    ' check specific default
                    Dim lDefaultID As Integer = oClientInfo.oSessionCache.glGetValue("PPSOrder", "Planning", "DefaultTimeModelID", -1)
                    If lDefaultID = -1 Then
                        lDefaultID = glCreateDefaultTimeModel(oClientInfo, lResourceID, sDesc)
                        oClientInfo.oSessionCache.gbSetValue("PPSOrder", "Planning", "DefaultTimeModelID", lDefaultID)
                    End If
                    lTimeModelID = lDefaultID

                Else
                    lTimeModelID = glCreateDefaultTimeModel(oClientInfo, lResourceID)
                End If
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.glGetResourceTimeModel: " & ex.Message)
        End Try

        ' Function Return
        Return lTimeModelID
    End Function

    ''' <summary> Create Temtaktmodell </summary>
    ''' <returns>TimeModelID</returns>
    Public Shared Function glCreateDefaultTimeModel(ByVal oClientInfo As ClientInfo, Optional ByVal lResourceID As Integer = -1, _
                                                     Optional ByVal sDesc As String = "Standard") As Integer
        Dim lTimeModelID As Integer
        Try

            ' Initialisieren
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * from tdTimeModels WHERE TimeModelDesc LIKE " & gs2Sql("%" & sDesc & "%"))
            If Not rs.EOF Then
                lTimeModelID = rs.Item("TimeModelID").lValue
            Else
                Dim lNewTimeModelID As Integer
                lNewTimeModelID = glCreateTimeModel(oClientInfo, sDesc)
                Dim lItemNo As Integer
                ' A newly created model receives entries with item numbers 1 to 5, each with
                ' Date.MinValue and 00:00:00 as both times.
                For lItemNo = 1 To 5
                    gbAddTimeModelEntry(oClientInfo, lNewTimeModelID, lItemNo, Date.MinValue, 1, "", "00:00:00", "00:00:00", True, True)
                Next
                lTimeModelID = lNewTimeModelID
            End If

            ' With the default -1 nothing is written. Any other ID, including 0, gets the model
            ' assigned in tdResources.
            If lResourceID <> -1 Then
                DataMethods2.glDBUpdate(oClientInfo, "tdResources", "TimeModelID=" & lTimeModelID, "ResourceID=" & lResourceID)
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.glCreateDefaultTimeModel: " & ex.Message)
        End Try

        ' Function Return
        Return lTimeModelID
    End Function


    ''' <summary> Get Temtaktmodell von Resource or Ressourcengruppe </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function gbCheckIs24hWorking(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer) As Boolean
        Dim bIs24hWorking As Boolean
        Try
            ' Get Temtaktmodell von Resource or Ressourcengruppe
            bIs24hWorking = glGetResourceTimeModel(oClientInfo, lResourceID) <= 0
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.gbCheckIs24hWorking: " & ex.Message)
        End Try
        Return bIs24hWorking
    End Function

    ''' <summary>
    ''' Follows tdTimeModelMembers recursively: a member valid on dt (UseFrom &lt;= dt &lt;= UseTo)
    ''' becomes the model searched next, and the deepest ID with no valid member is returned.
    ''' Example: model 5 with member 8 valid on dt, and 8 without members, gives 8.
    ''' </summary>
    Public Shared Function glGetLeastTimeModelMember(ByVal oClientInfo As ClientInfo, ByVal lTimeModelID As Integer, ByVal dt As Date) As Integer
        If dt <> Nothing Then
            Dim sCommand As String
            sCommand = " SELECT * from tdTimeModelMembers WHERE TimeModelID=" & lTimeModelID
            Dim sFilter As String = " AND  UseFrom <= " & gsDateTime2Sql(dt) & " AND UseTo >=" & gsDateTime2Sql(dt) & " "
            sCommand = sCommand & sFilter
            Dim rsTimeModelMembers As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sCommand)
            If Not rsTimeModelMembers.EOF Then
                Return glGetLeastTimeModelMember(oClientInfo, rsTimeModelMembers("TimeModelMemberID").lValue, dt)
            Else
                Return lTimeModelID
            End If

        Else

        End If
    End Function

End Class
