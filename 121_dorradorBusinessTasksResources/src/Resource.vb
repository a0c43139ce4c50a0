' Represents one schedulable resource row of tdResources and turns its availability and planning
' allocations into times, a bitmap, and HTML or XML markup. An instance must go through bInit
' first. bInit stores the resource ID and client context that later calls read. It also loads
' display colors once per session into the session cache, so later instances take them from there.
' Availability questions go either to shared helpers such as grsGetAvailablesOfDay and
' gdtGetAvailableBoundaryDate or to per-second TimeLine objects loaded day by day. The calendar
' views build HTML in a FastString buffer with $1$ placeholders that are later replaced by
' event-handler attributes; bar indicators flow from gsGetResourceHTML through gsGetHTML, and the
' member tree flows from sTreeNodeXML into the recursive msGetTreeNodes.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Tools.Objects.Vectors
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.Tools
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.FrontendSystem.Calendar
Imports dorraDor.Sys.Data.ClientInfo
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Permissions.Permissions
Imports dorrador.Sys.Data.SessionCache
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Xml
Imports dorrador.Sys

Public Class Resource
    ''' <summary>
    ''' Key of this resource in tdResources, assigned only in bInit; the lookups and helper calls
    ''' below filter on it.
    ''' </summary>
    Dim mlResourceID As Integer
    ''' <summary>
    ''' Client context for database, translation and logging calls; it stays Nothing until bInit
    ''' runs, so members that take no ClientInfo argument of their own need bInit first.
    ''' </summary>
    Dim moClientInfo As ClientInfo

    ''' <summary>
    ''' Display colors for calendar cells. bInit replaces the reserved, free, time-model and work
    ''' colors from general properties or the session cache, so these literals serve until then and
    ''' are passed along on the first load of a session.
    ''' </summary>
    Public sReservedColor As String = "white"
    Public sFreeColor As String = "white"
    Public sTimeModelFreeColor As String = "#dfffc8"
    Public sTimeModelAllocatedColor As String = "silver"
    ''' <summary>
    ''' When True, days without allocations in the long allocation view still show the time-model
    ''' free-time table; when False they show an empty block in sFreeColor.
    ''' </summary>
    Public bShowAlwayesTimeModels As Boolean = True
    Public sWorkColor As String = "white"
    ''' <summary>
    ''' sResourceAllocationsHTML copies one of these two into sWorkColor for each planning row,
    ''' depending on whether that planning is in the Allocated state.
    ''' </summary>
    Public sWorkColorAllocated As String = "#e5e5e5"
    Public sWorkColorNotAllocated As String = "#0066ff"
    ''' <summary>
    ''' The utilization colors are not loaded by bInit; sResourceAllocationsHTML switches
    ''' sUtilizationColor between the two variants below per planning state, and
    ''' sResourceAllocationsHTML1 fills its usage bars with it.
    ''' </summary>
    Public sUtilizationColor As String = "#0b97bd"
    Public sUtilizationColorAllocated As String = "#e5e5e5"
    Public sUtilizationColorNotAllocated As String = "#0b97bd"

    ''' <summary>
    ''' High-water mark of indicator bar heights, written through MaxHeight; starts at 0.
    ''' </summary>
    Private mlMaxHeight As Integer
    ''' <summary>
    ''' Class and type keys under which bInit stores the color settings in the session cache; being
    ''' Shared, all instances read and write the same cache entries.
    ''' </summary>
    Private Shared msSessionCacheClass As String = "Resource"
    Private Shared msSessionCacheType As String = "GlobalProperties"

    ''' <summary>
    ''' The setter only ever raises the stored value: setting 40 and then 30 leaves 40. gsGetHTML
    ''' assigns each primary bar height here, so after rendering it holds the tallest bar drawn by
    ''' this instance.
    ''' </summary>
    Public Property MaxHeight() As Integer
        Get
            Return mlMaxHeight
        End Get
        Set(ByVal Value As Integer)
            If Value > mlMaxHeight Then
                mlMaxHeight = Value
            End If
        End Set

    End Property


    ''' <summary>
    ''' Binds the instance to a resource and client context and loads the colors and the time-model
    ''' display flag. The first call in a session reads general properties and writes them, plus a
    ''' Loaded flag, into the session cache; later calls in the same session read the cached values
    ''' instead. lResourceID is only read, and the function returns True in every case.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As ClientInfo, ByRef lResourceID As Integer) As Boolean

        moClientInfo = oClientInfo
        mlResourceID = lResourceID

        ' The Loaded flag chooses between the two paths; it is written last below, after all
        ' values are cached.
        If Not oClientInfo.oSessionCache.gbExistsValue(msSessionCacheClass, msSessionCacheType, "Loaded") Then
            ' Each read passes the field's current value along, so the class defaults above travel
            ' with the request for a setting that may not exist.
            sTimeModelFreeColor = gsGetGeneralProperty(moClientInfo, "TimeModelFreeColor", sTimeModelFreeColor, 0, 0)
            sTimeModelAllocatedColor = gsGetGeneralProperty(moClientInfo, "TimeModelAllocatedColor", sTimeModelAllocatedColor, 0, 0)

            sWorkColorAllocated = gsGetGeneralProperty(moClientInfo, "WorkColorAllocated", sWorkColorAllocated, 0, 0)
            sWorkColorNotAllocated = gsGetGeneralProperty(moClientInfo, "WorkColorNotAllocated", sWorkColorNotAllocated, 0, 0)
            sWorkColor = gsGetGeneralProperty(moClientInfo, "WorkColor", sWorkColor, 0, 0)
            sFreeColor = gsGetGeneralProperty(moClientInfo, "FreeColor", sFreeColor, 0, 0)
            sReservedColor = gsGetGeneralProperty(moClientInfo, "ReservedColor", sReservedColor, 0, 0)

            bShowAlwayesTimeModels = gbGetGeneralProperty(moClientInfo, "ShowAlwayesTimeModels", bShowAlwayesTimeModels, 0, 0)

            With oClientInfo.oSessionCache
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "TimeModelFreeColor", sTimeModelFreeColor)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "TimeModelAllocatedColor", sTimeModelAllocatedColor)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColorAllocated", sWorkColorAllocated)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColorNotAllocated", sWorkColorNotAllocated)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColor", sWorkColor)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "FreeColor", sFreeColor)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "ReservedColor", sReservedColor)
                ' The flag is cached in its string form and turned back into a Boolean with
                ' gbCBool on the cached path.
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "ShowAlwayesTimeModels", bShowAlwayesTimeModels.ToString)
                .gbSetValue(msSessionCacheClass, msSessionCacheType, "Loaded", True)
            End With
        Else
            ' Cached path: each value is read with the current field value as the fallback
            ' argument, matching the set of keys written on the first load.
            sTimeModelFreeColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "TimeModelFreeColor", sTimeModelFreeColor)
            sTimeModelAllocatedColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "TimeModelAllocatedColor", sTimeModelAllocatedColor)

            sWorkColorAllocated = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColorAllocated", sWorkColorAllocated)
            sWorkColorNotAllocated = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColorNotAllocated", sWorkColorNotAllocated)
            sWorkColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColor", sWorkColor)
            sFreeColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "FreeColor", sFreeColor)
            sReservedColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "ReservedColor", sReservedColor)

            bShowAlwayesTimeModels = gbCBool(oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "ShowAlwayesTimeModels", bShowAlwayesTimeModels.ToString))
        End If

        Return True


    End Function

    ''' <summary>
    ''' Returns the start of the first stretch in the range where the resource has enough spare
    ''' capacity for lFreeSeconds. It returns Nothing (Date's default value) when the range is empty
    ''' or no stretch is found before the loop ends. Each day gets a fresh load of a per-second
    ''' TimeLine. In the default mode, lUtilization is the free percentage each slot must offer.
    ''' With bCheckOnlyAverage, lUtilization is instead an upper bound on the average utilization of
    ''' a window of lFreeSeconds slots, so single busy slots inside the window can still pass.
    ''' </summary>
    Public Function gdtGetFreeInterval(ByVal oClientInfo As ClientInfo, ByVal dtDateFrom As Date, ByVal dtDateTo As Date, ByVal lUtilization As Integer, ByVal lFreeSeconds As Integer, Optional ByVal bCheckOnlyAverage As Boolean = False) As Date

        ' A range whose end is not at least one second after its start returns Nothing without
        ' loading any timeline.
        If DateDiff("s", dtDateFrom, dtDateTo) <= 0 Then
            Return Nothing
        End If

        Dim bIsFreeInterval As Boolean
        Dim lFreeBegin As Integer
        Dim d As Date
        Dim lIdx As Integer
        Dim lDayID As Integer
        Dim lDays As Integer
        Dim oTimeLine As New TimeLine


        lDayID = 0
        lDays = DateDiff("d", dtDateFrom, dtDateTo) + 1
        ' The timeline is set up once with a one-second interval; bLoad below refills it for each
        ' day of the loop.
        oTimeLine.bInit(oClientInfo, TimeLine.wfTimeLineInterval.Seconds, 100, True)

        ' d keeps the time of day of dtDateFrom and moves forward one day per pass; the running
        ' value, time included, is what bLoad receives.
        d = dtDateFrom
        Do While d <= dtDateTo

            oTimeLine.bLoad(oClientInfo, mlResourceID, d, True, 100, True, True, 0, False)

            For lIdx = 0 To oTimeLine.MaxIndex
                If bCheckOnlyAverage Then
                    ' The averaged window must end inside the current day, so near the end of the
                    ' day windows that would run past MaxIndex are not tested.
                    If lIdx + lFreeSeconds - 1 <= oTimeLine.MaxIndex Then
                        ' Example: with lUtilization 30 and lFreeSeconds 600, the first index
                        ' whose next 600 slots average below 30% utilization gives the result.
                        If oTimeLine.lGetAverageUtilization(lIdx, lIdx + lFreeSeconds - 1) < lUtilization Then
                            Return goMakeDate(gsCStr(d), gsCStr(oTimeLine(lIdx)))
                        End If
                    End If
                Else
                    ' Free capacity is 100 minus the slot's utilization. With lUtilization 50, a
                    ' slot at 60% (40 free) fails and one at 30% (70 free) passes. lFreeBegin
                    ' counts the current run of passing slots and drops to zero on a failing slot.
                    If 100 - oTimeLine.lGetUtilization(lIdx) >= lUtilization Then
                        bIsFreeInterval = True
                        lFreeBegin += 1
                    Else
                        bIsFreeInterval = False
                        lFreeBegin = 0
                    End If

                    ' Example: lFreeSeconds 3, slot utilizations 60, 40, 30, 20 and lUtilization
                    ' 50. Slot 0 fails, and slots 1 to 3 bring the count to 3 at index 3. The
                    ' result is the time of slot 3 - 3 + 1 = 1 on that date.
                    If lFreeBegin = lFreeSeconds Then
                        Return goMakeDate(gsCStr(d.Date), gsCStr(oTimeLine(lIdx - lFreeBegin + 1)))
                    End If

                End If
            Next lIdx

            d = DateAdd("d", 1, d)
        Loop
    End Function
    ''' <summary>
    ''' Draws a utilization chart for dtDateFrom through dtDateTo into a new 32-bit ARGB bitmap,
    ''' lWidth pixels per day and lHeight pixels plus a title strip high. For each day it loads a
    ''' per-second TimeLine and samples it into one vertical line per pixel column. When asked, it
    ''' overlays a planning's share, a marker range and the first free stretch found by
    ''' gdtGetFreeInterval, plus hour gridlines and labels. Color arguments are "r,g,b" strings. The
    ''' Graphics, font, brush and pen are disposed here; the returned bitmap is left for the caller
    ''' to dispose.
    ''' </summary>
    Public Function goTimeLineBitmap(ByVal oClientInfo As ClientInfo, ByVal dtDateFrom As Date, ByVal dtDateTo As Date, Optional ByVal lHeight As Integer = 50, Optional ByVal lWidth As Integer = 400, Optional ByVal sUtilizationColor As String = "255,0,0", Optional ByVal sFreeColor As String = "240,240,240", Optional ByVal bMarkHuors As Boolean = True, Optional ByVal lShowFreeSeconds As Integer = 3600, Optional ByVal lShowFreeUtilization As Integer = 100, Optional ByVal lPlanningID As Integer = 0, Optional ByVal dtMarkFrom As Date = Nothing, Optional ByVal dtMarkTo As Date = Nothing, Optional ByVal sMarkerColor As String = "0,255,0", Optional ByVal bMakeTitle As Boolean = True, Optional ByVal bShading As Boolean = True) As Bitmap

        Dim lIdx As Integer
        Dim dtFreeStart As Date
        Dim lFreeEnd As Integer
        Dim lFreeStart As Integer
        Dim lTotalHeight As Integer
        Dim r As Integer
        Dim g As Integer
        Dim b As Integer
        Dim lTitleHeight As Integer

        Dim ln As Integer
        Dim xpix As Integer
        Dim lplanut As Integer
        Dim oState As Planning.wfEnumPlanningState


        ' A non-positive lHeight falls back to 60 pixels for the chart area.
        If lHeight > 0 Then
            lTotalHeight = lHeight
        Else
            lTotalHeight = 60
        End If

        ' Without a title only a 1-pixel strip is reserved, so the chart area starts at y = 1
        ' instead of y = 12.
        If bMakeTitle Then
            lTitleHeight = 12
        Else
            lTitleHeight = 1
        End If

        Dim dtmpDateFrom As Date
        Dim lnext As Integer
        Dim lprev As Integer
        Dim npix As Integer
        Dim bSkip As Integer
        Dim lDays As Integer

        Dim dtAct As Date

        ' lDays is the whole days between the two values plus one; with both at midnight two days
        ' apart it is 3, so lWidth 400 gives a 1200-pixel-wide bitmap, and lHeight 50 with a title
        ' gives 62 pixels of height.
        lDays = DateDiff("d", dtDateFrom, dtDateTo) + 1

        Dim bmpGr As New Bitmap(lDays * lWidth, lTotalHeight + lTitleHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim gImage As Graphics

        gImage = Graphics.FromImage(bmpGr)

        ' Each color argument needs at least three comma-separated parts, or the indexing below
        ' throws.
        Dim a() As String = Split(sFreeColor, ",")

        r = glCInt(a(0))
        g = glCInt(a(1))
        b = glCInt(a(2))

        ' Alpha 2 makes the cleared background nearly transparent; the fills below then paint over
        ' the chart and title areas.
        Dim Gr As Color = Color.FromArgb(2, r, g, b)



        gImage.Clear(Gr)

        ' With shading, the chart area gets a white-to-light-gray vertical gradient and the title
        ' strip a white-to-silver one. Without shading, both are filled plain white through
        ' same-colored gradient brushes.
        If bShading Then

            Using br2 As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(New Point(lTitleHeight, 0), New Point(lTitleHeight, lTotalHeight + lTitleHeight), Color.White, Color.LightGray)
                gImage.FillRectangle(br2, New Rectangle(0, lTitleHeight, lWidth * lDays, lTotalHeight))
            End Using

            Using br2 As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, lTitleHeight), Color.White, Color.Silver)
                gImage.FillRectangle(br2, New Rectangle(0, 0, lWidth * lDays, lTitleHeight))
            End Using


        Else
            Using br2 As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(New Point(lTitleHeight, 0), New Point(lTitleHeight, lTotalHeight + lTitleHeight), Color.White, Color.White)
                gImage.FillRectangle(br2, New Rectangle(0, lTitleHeight, lWidth * lDays, lTotalHeight))
            End Using


            Using br2 As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, lTitleHeight), Color.White, Color.White)
                gImage.FillRectangle(br2, New Rectangle(0, 0, lWidth * lDays, lTitleHeight))
            End Using

        End If

        ' oTimeLinePlan is created per day only when a planning ID is given; it is loaded with
        ' lPlanningID in the position where the main timeline passes 0.
        Dim oTimeLine As New TimeLine, oTimeLinePlan As TimeLine

        oTimeLine.bInit(oClientInfo, TimeLine.wfTimeLineInterval.Seconds, 100, True)

        dtmpDateFrom = dtDateFrom

        ' -1 turns the free-stretch search off. Otherwise the stretch is searched once for the
        ' whole range, and its start time becomes a slot index. Since slots are seconds, adding
        ' lShowFreeSeconds gives the end index, 3600 slots after the start for the default.
        If lShowFreeSeconds <> -1 Then
            dtFreeStart = gdtGetFreeInterval(oClientInfo, dtDateFrom, dtDateTo, lShowFreeUtilization, lShowFreeSeconds, False)
            lFreeStart = oTimeLine.IndexFromTime(gdtTime(dtFreeStart))
            lFreeEnd = lFreeStart + lShowFreeSeconds

        End If
        Dim lMarkFromIdx As Integer
        Dim lMarkToIdx As Integer
        ' Only the times of the marker bounds become slot indexes here; the day loop compares the
        ' dates separately and applies these indexes only on the first and last marked day.
        If dtMarkFrom <> Nothing And dtMarkTo <> Nothing Then
            lMarkFromIdx = oTimeLine.IndexFromTime(gdtTime(dtMarkFrom))
            lMarkToIdx = oTimeLine.IndexFromTime(gdtTime(dtMarkTo))
        End If

        ' The font, brush and silver gridline pen are shared by all days and disposed after the
        ' loop.
        Dim f As New FontFamily("Arial")
        Dim o As New Font(f, 7, FontStyle.Regular)

        Dim oBrush As New SolidBrush(Color.Black)

        Dim pn As New Pen(Color.Silver)

        lnext = 0
        lprev = 0

        Dim oPlan As Planning
        oPlan = New Planning

        ' The planning's state matters only for the free-stretch highlight, which an allocated
        ' planning suppresses; with no planning ID, oState keeps its default enum value.
        If lPlanningID > 0 Then
            Call oPlan.bInit(oClientInfo, lPlanningID, "", 0)
            oState = oPlan.lGetState(-1, -1)
        End If


        a = Split(sUtilizationColor, ",")

        r = glCInt(a(0))
        g = glCInt(a(1))
        b = glCInt(a(2))

        ' Utilization lines use alpha 200 and marker lines alpha 160, so both are partly
        ' transparent over the background and gridlines.
        Dim UtilizationColor As Color = Color.FromArgb(200, r, g, b)

        a = Split(sMarkerColor, ",")

        r = glCInt(a(0))
        g = glCInt(a(1))
        b = glCInt(a(2))

        Dim MarkerColor As Color = Color.FromArgb(160, r, g, b)


        Do While dtmpDateFrom <= dtDateTo

            ' lprev = -1 makes the first sampled slot of each day count as a new hour, so each day
            ' starts with a gridline and label.
            lprev = -1
            ' Only the date part is passed here, unlike gdtGetFreeInterval, which passes its
            ' running value with the time of day.
            oTimeLine.bLoad(oClientInfo, mlResourceID, dtmpDateFrom.Date, True, 100, True, True, 0, False)

            If lPlanningID > 0 Then
                oTimeLinePlan = New TimeLine
                oTimeLinePlan.bInit(oClientInfo, TimeLine.wfTimeLineInterval.Seconds, 100, False)
                oTimeLinePlan.bLoad(oClientInfo, mlResourceID, dtmpDateFrom.Date, True, 100, True, True, lPlanningID, False)
            End If


            bSkip = 0

            ' npix is the number of slots per pixel column and serves as the loop step; with
            ' MaxIndex 86399 and lWidth 400 it rounds to about 216.
            npix = glCInt(oTimeLine.MaxIndex / lWidth)

            For lIdx = 0 To oTimeLine.MaxIndex Step npix
                ' Column x is the slot's share of the day scaled to lWidth, plus lWidth for each
                ' earlier day: slot 43200 of 86400 on the second day (lnext 1) with lWidth 400
                ' lands at 200 + 400 = 600.
                xpix = glCInt((lIdx / oTimeLine.MaxIndex) * lWidth) + lWidth * lnext

                ' bSkip holds the previously sampled index, so each column shows the average
                ' utilization of all slots since the last column rather than one slot.
                ln = oTimeLine.lGetAverageUtilization(bSkip, lIdx)


                With gImage
                    Using mPen As New Pen(UtilizationColor)
                        ' The line rises from the bottom edge by ln percent of the chart height:
                        ' 40% of 50 px is 20 px.
                        .DrawLine(mPen, xpix, lTotalHeight + lTitleHeight, xpix, lTotalHeight + lTitleHeight - glCInt(lTotalHeight * ln / 100))
                    End Using
                End With


                lplanut = 0
                If lPlanningID > 0 Then
                    ' The planning's share is drawn from the top of the utilization line downwards
                    ' by lplanut percent of the height, inside the bar already drawn, in a
                    ' translucent yellow.
                    lplanut = oTimeLinePlan.lGetAverageUtilization(bSkip, lIdx)

                    If lplanut > 0 Then

                        With gImage
                            Using mPen As New Pen(Color.FromArgb(90, 255, 255, 20))
                                .DrawLine(mPen, xpix, lTotalHeight + lTitleHeight - glCInt(lTotalHeight * ln / 100), xpix, lTotalHeight + lTitleHeight - glCInt(lTotalHeight * ln / 100) + glCInt(lTotalHeight * lplanut / 100) - 1)
                            End Using
                        End With
                    End If
                End If

                If dtMarkFrom <> Nothing And dtMarkTo <> Nothing Then
                    If dtmpDateFrom.Date <= dtMarkTo.Date AndAlso dtmpDateFrom.Date >= dtMarkFrom.Date Then
                        ' The two empty branches skip columns after the end time on the last
                        ' marked day and before the start time on the first; columns on days
                        ' strictly between are marked over their full width.
                        If dtmpDateFrom.Date = dtMarkTo.Date AndAlso lIdx > lMarkToIdx Then
                        ElseIf dtmpDateFrom.Date = dtMarkFrom.Date AndAlso lIdx < lMarkFromIdx Then
                        Else
                            ' Where a planning overlay was drawn in this column, the marker line
                            ' is left out.
                            If Not lplanut > 0 Then
                                Using pn2 As New Pen(MarkerColor)
                                    gImage.DrawLine(pn2, xpix, lTitleHeight, xpix, lTotalHeight + lTitleHeight)
                                End Using
                            End If
                        End If
                    End If
                End If

                ' The light-blue stretch is drawn only on the day the free stretch starts, for
                ' slots between its start and end index. It stacks on top of the utilization line,
                ' lShowFreeUtilization percent of the height tall, and an allocated planning
                ' suppresses it.
                If lShowFreeSeconds <> 0 AndAlso dtFreeStart.Date = dtmpDateFrom.Date Then
                    If oState <> Planning.wfEnumPlanningState.Allocated Then
                        If lIdx >= lFreeStart AndAlso lIdx <= lFreeEnd Then
                            Using pn2 As New Pen(Color.LightBlue)
                                gImage.DrawLine(pn2, xpix, lTotalHeight + lTitleHeight - glCInt(lTotalHeight * ln / 100), xpix, lTotalHeight + lTitleHeight - glCInt(lTotalHeight * ln / 100) - glCInt(lTotalHeight * lShowFreeUtilization / 100))
                            End Using
                        End If
                    End If
                End If


                ln = 0
                dtAct = oTimeLine(lIdx)
                ' A gridline and hour label are drawn when the sampled slot's hour differs from
                ' the last one; the label sits at the vertical middle with a title, or at 35% of
                ' the chart height without.
                If dtAct.Hour <> lprev Then

                    dtAct = oTimeLine(lIdx)
                    lprev = dtAct.Hour
                    gImage.DrawLine(pn, xpix, lTitleHeight, xpix, lTotalHeight + lTitleHeight)

                    If bMakeTitle Then
                        gImage.DrawString(dtAct.Hour.ToString, o, oBrush, xpix, glCInt((lTotalHeight + lTitleHeight) / 2))
                    Else
                        gImage.DrawString(dtAct.Hour.ToString, o, oBrush, xpix, glCInt(lTotalHeight * 0.35))
                    End If
                End If


                ' Set after drawing, so the next column's average starts where this one ended.
                bSkip = lIdx

            Next lIdx

            ' Day headers show the day description and, 50 px further right, the short date, with
            ' a full-height separator at the day's left edge.
            If bMakeTitle Then
                gImage.DrawString(gsGetDayDesc(oClientInfo, 0, False, dtmpDateFrom), o, oBrush, lWidth * lnext, 0)
                gImage.DrawString(dtmpDateFrom.ToShortDateString, o, oBrush, lWidth * lnext + 50, 0)
                gImage.DrawLine(pn, lWidth * lnext, 0, lWidth * lnext, lTotalHeight + lTitleHeight)
            End If

            lnext += 1
            dtmpDateFrom = DateAdd("d", 1, dtmpDateFrom)

        Loop

        ' The line under the title strip spans all days.
        If bMakeTitle Then
            gImage.DrawLine(pn, 0, lTitleHeight, lWidth * lDays, lTitleHeight)
        End If

        ' The drawing objects created here are released; bmpGr is returned undisposed.
        oBrush.Dispose()
        o.Dispose()
        f.Dispose()

        pn.Dispose()
        gImage.Dispose()

        Return bmpGr
    End Function

    ''' <summary>
    ''' Creates a resource for an employee with the fixed type 99, group 0 and entity name
    ''' "Employees", and returns the new ID; the temporary instance is created with bInit False and
    ''' is never bound.
    ''' </summary>
    Public Shared Function glCreateEmployeeResource(ByVal oClientInfo As ClientInfo, ByVal lEmployeeID As Integer, ByVal sResourceDesc As String, ByVal lTimeModelID As Integer) As Integer

        Dim oResource As New Resource
        Return oResource.glCreateResource(oClientInfo, 99, sResourceDesc, lTimeModelID, 0, "Employees", lEmployeeID, False)


    End Function

    ''' <summary>
    ''' Inserts a new tdResources row and returns its ID. The ID comes from
    ''' RecordID.glGetNextRecordID, and a zero result skips the insert and returns 0. UserInitials
    ''' is always written as NULL. EntityID and EntityName are added only when both are set. An
    ''' exception is logged through moClientInfo and the function returns 0. With bInit, the
    ''' instance is bound to the new resource afterwards.
    ''' </summary>
    Public Function glCreateResource(ByVal oClientInfo As ClientInfo, Optional ByVal lResourceTypeID As Integer = 0, Optional ByVal sResourceDesc As String = "", Optional ByVal lTimeModelID As Integer = 0, Optional ByVal lResourceGroupID As Integer = 0, Optional ByVal sEntityName As String = "", Optional ByVal lEntityID As Integer = 0, Optional ByVal bInit As Boolean = True) As Integer

        Try

            Dim lResourceID As Integer

            lResourceID = RecordID.glGetNextRecordID(oClientInfo, "tdResources")
            If Not lResourceID = Nothing Then
                Dim sStmt As String
                Dim sValues As String

                sStmt = "INSERT INTO tdResources (ResourceID,ResourceTypeID,ResourceDesc,TimeModelID,ResourceGroupID,UserInitials"

                ' Column and value lists are built separately so the optional entity columns can
                ' be appended to both. Example: INSERT INTO tdResources
                ' (ResourceID,...,UserInitials,EntityID,EntityName) VALUES (17,99,<description>,3,
                ' 0,NULL,42,<entity name>). Text values go through gs2Sql with the length
                ' arguments 200 and 20.
                sValues = " VALUES (" & lResourceID & "," & lResourceTypeID & "," & gs2Sql(sResourceDesc, 200) & "," & lTimeModelID & ", " & lResourceGroupID & ",NULL"

                If Not lEntityID = Nothing AndAlso Not sEntityName = "" Then
                    sStmt &= ",EntityID,EntityName)"
                    sValues &= "," & lEntityID & "," & gs2Sql(sEntityName, 20)
                Else
                    sStmt &= ")"
                End If

                sStmt &= sValues & ")"

                glDBExecute(oClientInfo, sStmt)

                ' The shared creators pass False here.
                If bInit Then
                    Me.bInit(oClientInfo, lResourceID)
                End If

            End If
            Return lResourceID

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfResources.Resource.glCreateResource:" & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Performs two lookups: first the resource's ResourceTypeID (0 as the fallback), then that
    ''' type's Unit from tdResourceTypes. An exception is logged and yields an empty string.
    ''' </summary>
    Public Function sUnit() As String
        Dim lResourceTypeID As Integer
        Try
            Dim sWhere As String
            sWhere = "ResourceID=" & mlResourceID

            lResourceTypeID = glGetDBValue(moClientInfo, "ResourceTypeID", "tdResources", sWhere, 0, wfEnumDataSources.wfDataSourceData)
            sWhere = "ResourceTypeID=" & lResourceTypeID

            sUnit = gsGetDBValue(moClientInfo, "Unit", "tdResourceTypes", sWhere, "", wfEnumDataSources.wfDataSourceData)

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfResources.Resource.sUnit:" & vbCrLf & ex.Message)
            sUnit = ""
        End Try
    End Function

    ''' <summary>
    ''' Binds the shared helper to this resource; the rows of the returned recordset carry FromTime
    ''' and ToTime, which the day views below read.
    ''' </summary>
    Public Function rsGetAvailablesOfDay(ByVal oClientInfo As ClientInfo, ByVal dtDateGiven As Date, Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal lPlanningIDNotChecking As Integer = -1) As Recordset 'array(to, from, lutil)

        Return grsGetAvailablesOfDay(oClientInfo, mlResourceID, dtDateGiven, sUtilization, bCheckUtilization, bCheckSpecialDayes, lPlanningIDNotChecking, False)

    End Function

    ''' <summary>
    ''' Renders an HTML table with one row per hour from the first to the last available hour of
    ''' dtCurrDate. A row whose hour contains the start of an available block gets a cell spanning
    ''' down to the block's end hour, showing the times and the duration and calling
    ''' mResourceFreeTimeClick on click. Other rows get an empty cell. If no block cell was written,
    ''' a translated notice is returned instead of the table.
    ''' </summary>
    Public Function sDayFreeTimeTableHTML(ByVal dtCurrDate As Date, Optional ByVal lFontSize As Integer = 8) As String
        Dim bWasAvailableBlock As Boolean

        Dim rsAvailables As Recordset

        Dim lHours As Integer
        Dim lMinutes As Integer
        Dim lSeconds As Integer

        Dim lhIdx As Integer

        Dim sHtml As String
        Dim sOnClick As String
        Dim oStr As New FastString

        Dim lFromH As Integer
        Dim lValidTimeTo As Integer

        ' Both bounds are reduced to whole hours, so a day available from 07:30 to 16:15 yields
        ' rows 7 to 16.
        lFromH = gdtGetAvailableBoundaryDate(moClientInfo, mlResourceID, dtCurrDate, True, False, 100).Hour

        lValidTimeTo = gdtGetAvailableBoundaryDate(moClientInfo, mlResourceID, dtCurrDate, False, False, 100).Hour
        rsAvailables = rsGetAvailablesOfDay(moClientInfo, dtCurrDate)

        oStr.bAppend("<table style='BORDER: silver solid 1pt;font-size:" & lFontSize & "pt'  cellpadding=0 cellspacing=0 height=100% width=100%>")

        For lhIdx = lFromH To lValidTimeTo

            oStr.bAppend("<tr>")
            oStr.bAppend("<td valign=top style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' >" & lhIdx)
            oStr.bAppend("</td>")
            ' mbFindDate leaves the recordset on the first block starting in this hour, so the
            ' field reads below refer to that block.
            If mbFindDate(rsAvailables, lhIdx) Then    'kommt vor

                ' Blocks whose start equals their end get an empty one-row cell, like hours
                ' without a block.
                If Not (rsAvailables("FromTime").dtTimeValue = rsAvailables("ToTime").dtTimeValue) Then
                    Try

                        ' The duration is split into whole hours, then the minutes and seconds
                        ' left after removing them: 08:50:00 to 10:10:30 gives 1 h, 20 min, 30 s.
                        lHours = DateDiff("h", rsAvailables("FromTime").dtTimeValue, rsAvailables("ToTime").dtTimeValue)
                        lMinutes = DateDiff("n", rsAvailables("FromTime").dtTimeValue, rsAvailables("ToTime").dtTimeValue.AddHours(lHours * -1))
                        lSeconds = DateDiff("s", rsAvailables("FromTime").dtTimeValue, rsAvailables("ToTime").dtTimeValue.AddHours(lHours * -1).AddMinutes(lMinutes * -1))

                        ' A negative part borrows from the next larger unit, so 2 h and -40 min
                        ' become 1 h and 20 min.
                        If lMinutes < 0 Then
                            lHours = lHours - 1
                            lMinutes = 60 + lMinutes
                        End If

                        If lSeconds < 0 Then
                            lMinutes = lMinutes - 1
                            lSeconds = 60 + lSeconds
                        End If

                    Catch ex As Exception
                    End Try


                    ' ROWSPAN is the end hour minus the current hour, so a block from 08:50 to
                    ' 10:10 in row 8 spans 2 rows. $1$ marks where the click handler goes.
                    oStr.bAppend("<td $1$ style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' BGCOLOR='" & sTimeModelFreeColor & "' valign=top ROWSPAN=" & rsAvailables("ToTime").dtTimeValue.Hour - lhIdx & " >")
                    oStr.bAppend(gsCStr(rsAvailables("FromTime").dtTimeValue) & "&nbsp;" & gsTranslate(moClientInfo, "bis") & "&nbsp;" & gsCStr(rsAvailables("ToTime").dtTimeValue))
                    oStr.bAppend("<br>(" & gsTranslate(moClientInfo, "Dauer:") & "&nbsp;" & lHours & "h," & lMinutes & "min," & lSeconds & "s)")
                    oStr.bAppend("</td>")

                    ' The handler passes the day, the resource ID and the block's times as strings
                    ' to the page script.
                    sOnClick = " onClick = 'try {mResourceFreeTimeClick(""" & dtCurrDate.ToString & """," & mlResourceID & ",""" & rsAvailables("FromTime").dtTimeValue & """,""" & rsAvailables("ToTime").dtTimeValue & """)}catch(e){};' "
                    ' Replace runs over the whole buffer, but earlier placeholders have already
                    ' been filled, so only this cell's $1$ is replaced.
                    sHtml = oStr.sString

                    sHtml = Replace(sHtml, "$1$", sOnClick, True)
                    oStr.bClear()
                    oStr.bAppend(sHtml)

                    bWasAvailableBlock = True

                Else
                    oStr.bAppend("<td ROWSPAN=1 1BGCOLOR=green >")
                    oStr.bAppend("</td>")
                End If


            Else
                oStr.bAppend("<td ROWSPAN=1 1BGCOLOR=green >")
                oStr.bAppend("</td>")
            End If


            oStr.bAppend("</tr>")
            ' Rewinding after each hour lets mbFindDate start from the first block again, even
            ' after a miss left the cursor at EOF.
            If rsAvailables.RecordCount > 0 Then
                rsAvailables.MoveFirst()
            End If
        Next

        oStr.bAppend("</table>")

        ' bWasAvailableBlock is set only when a block with distinct start and end was written.
        If bWasAvailableBlock Then
            Return oStr.sString
        Else
            Return "<DIV color=red ><b>" & gsTranslate(moClientInfo, "Keine freien Zeiten") & "!</b></DIV>"
        End If
    End Function

    ''' <summary>
    ''' Builds a TreeViewNode for each member of lResourceID in tdResourceMembers and recurses into
    ''' each member's own members, so nested membership becomes nested nodes. Node IDs are
    ''' "member;parent", e.g. "12;7". With bUtilizationInputTags, Text holds XML-encoded HTML: an
    ''' editable usage box calling mSave for direct members of this instance's resource, or a
    ''' read-only effective usage at deeper levels. An exception is logged and no markup is
    ''' returned.
    ''' </summary>
    Private Function msGetTreeNodes(ByVal oClientinfo As ClientInfo, ByVal lResourceID As Integer, Optional ByVal lUtilization As Integer = 100, Optional ByVal bUtilizationInputTags As Boolean = True) As String

        Try
            Dim lMaxUsage As Integer
            Dim lUsage As Integer
            Dim bFirst As Boolean
            Dim oXML As New FastString

            ' bFirst is true only on the first level, where lResourceID is this instance's own
            ' resource; recursive calls pass member IDs.
            bFirst = mlResourceID = lResourceID
            Dim sSQL As String
            Dim rsMembers As Recordset
            sSQL = "SELECT * FROM tdResourceMembers WHERE ResourceID=" & lResourceID
            rsMembers = grsGetDBRecordsetDirect(oClientinfo, sSQL)

            Do While Not rsMembers.EOF
                oXML.bAppend("<TreeViewNode>" & vbCrLf)
                oXML.bAppend("<ID>" & rsMembers.Fields("ResourceMemberID").sValue & ";" & rsMembers.Fields("ResourceID").sValue & "</ID>" & vbCrLf)
                oXML.bAppend("<Text>")

                If bUtilizationInputTags Then

                    oXML.bAppend(gsXMLEncode("<Table><tr>"))
                    oXML.bAppend(gsXMLEncode("<td>"))
                    ' MaxUsage is read again for this pair and handed down as lUtilization to the
                    ' recursive call, so a child's effective usage scales by its parent's raw
                    ' MaxUsage.
                    lMaxUsage = glGetDBValue(oClientinfo, "MaxUsage", "tdResourceMembers", "ResourceID=" & lResourceID & " AND ResourceMemberID=" & rsMembers.Fields("ResourceMemberID").sValue, 0, wfEnumDataSources.wfDataSourceData)

                    If bFirst Then
                        lUsage = glCInt(rsMembers.Fields("MaxUsage").lValue)
                    Else
                        ' Example: a parent member with MaxUsage 50 and a child with MaxUsage 80
                        ' make the child show 50 × 80 / 100 = 40%. A third level multiplies by the
                        ' parent's raw 80, not by the 40 shown.
                        lUsage = glCInt(lUtilization * glCInt(rsMembers.Fields("MaxUsage").lValue) / 100)
                    End If


                    If bFirst And bUtilizationInputTags Then

                        ' The input's ID and name carry the member ID (txtUtilization_12), and its
                        ' change handler passes the same ID to mSave.
                        oXML.bAppend(gsXMLEncode("<input style='width:30px' style='font-size:9px' type=text  id=txtUtilization_" & rsMembers.Fields("ResourceMemberID").sValue & " name=txtUtilization_" & rsMembers.Fields("ResourceMemberID").sValue & " value='" & lUsage.ToString & "'  onchange = 'mSave(" & rsMembers.Fields("ResourceMemberID").sValue & ")'>" & "%"))

                    Else

                        oXML.bAppend(gsTranslate(oClientinfo, "effektiv:"))
                        oXML.bAppend(gsXMLEncode(lUsage.ToString & "%"))
                        oXML.bAppend(gsXMLEncode("&nbsp;") & gsTranslate(oClientinfo, "von") & gsXMLEncode("&nbsp;"))
                    End If

                    oXML.bAppend(gsXMLEncode("</td>"))
                    oXML.bAppend(gsXMLEncode("<td>"))
                    ' Members below the first level are shown in gray italics.
                    oXML.bAppend(gsXMLEncode("<DIV " & IIf(bFirst, "", "style='font-style:italic;Color:gray'") & " style='font-size:9px' >"))
                    oXML.bAppend(gsXMLEncode(gsGetDBValue(oClientinfo, "ResourceDesc", "tdResources", "ResourceID=" & rsMembers.Fields("ResourceMemberID").sValue, "", wfEnumDataSources.wfDataSourceData)))

                    oXML.bAppend(gsXMLEncode("</DIV>"))
                    oXML.bAppend(gsXMLEncode("</td>"))
                    oXML.bAppend(gsXMLEncode("</tr></table>"))
                Else
                    ' Without input tags, only the encoded description goes into Text.
                    oXML.bAppend(gsXMLEncode(gsGetDBValue(oClientinfo, "ResourceDesc", "tdResources", "ResourceID=" & rsMembers.Fields("ResourceMemberID").sValue, "", wfEnumDataSources.wfDataSourceData)))

                End If

                oXML.bAppend("</Text><Data></Data>" & vbCrLf)

                ' The child subtree is appended inside this member's node, before its closing tag.
                oXML.bAppend(msGetTreeNodes(oClientinfo, rsMembers.Fields("ResourceMemberID").lValue, lMaxUsage, bUtilizationInputTags))

                oXML.bAppend("</TreeViewNode>")

                rsMembers.MoveNext()
            Loop

            rsMembers.Close()
            msGetTreeNodes = oXML.sString
            oXML = Nothing

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfResources.Resource.sGetTreeNodes:" & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sums AllocAmount in tdResourceAllocation for this resource and calendar on dtDateGiven. Only
    ''' rows whose AllocFrom and AllocTo both lie within that day are counted, so allocations
    ''' crossing midnight are left out. A positive lPlanningID also filters on AllocationPlanID,
    ''' while the default -1 includes all plannings. Both ByRef parameters are only read. Errors are
    ''' logged and return 0.
    ''' </summary>
    Public Function lGetDayWorkingTime(ByVal dtDateGiven As Date, Optional ByRef lCalendarID As Integer = 0, Optional ByRef lPlanningID As Integer = -1) As Integer

        Try

            Dim sWhere As String
            Dim sSql As String
            Dim rs As Recordset
            Dim dtDate As Date
            Dim dtDateEnd As Date

            dtDate = dtDateGiven.Date
            ' The day window runs from midnight to one millisecond before the next midnight, and
            ' BETWEEN includes both ends.
            dtDateEnd = dtDate.AddDays(1)
            dtDateEnd = dtDateEnd.AddMilliseconds(-1)

            sWhere = "( AllocFrom BETWEEN " & gsDateTime2Sql(dtDate) & " AND " & gsDateTime2Sql(dtDateEnd) & " AND " _
                    & " AllocTo BETWEEN " & gsDateTime2Sql(dtDate) & " AND " & gsDateTime2Sql(dtDateEnd) & ") AND ResourceID=" & gsCStr(mlResourceID) _
                    & " AND CalendarID = " & gsCStr(lCalendarID) _
                    & IIf(lPlanningID > 0, " AND AllocationPlanID=" & lPlanningID, "")

            sSql = "SELECT SUM(AllocAmount) FROM tdResourceAllocation WHERE " & sWhere

            rs = grsGetDBRecordsetDirect(moClientInfo, sSql)
            If Not rs.EOF Then
                lGetDayWorkingTime = rs.Fields(0).lValue
            Else
                lGetDayWorkingTime = 0
            End If

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfresources.resource.lGetDayWorkingTime:" & vbCrLf & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Totals, in seconds, the available blocks that grsGetAvailablesOfDay reports for the day with
    ''' its default utilization check. An error is logged and the sum reached so far is returned.
    ''' </summary>
    Public Function lGetDayFreeTime(ByVal dtDateGiven As Date) As Integer

        Dim rs As Recordset
        Dim dtDate As Date
        Dim dtDateEnd As Date

        dtDate = dtDateGiven.Date
        dtDateEnd = dtDate.AddDays(1)

        Try
            rs = rsGetAvailablesOfDay(moClientInfo, dtDateGiven)

            Do While Not rs.EOF

                ' Example: blocks 08:00–12:00 and 13:00–15:30 add 14400 + 9000 = 23400 seconds.
                lGetDayFreeTime = lGetDayFreeTime + DateDiff("s", rs("FromTime").dtValue, rs("ToTime").dtValue)

                rs.MoveNext()
            Loop
            rs.Close()

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfresources.resource.lGetDayFreeTime:" & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Works like lGetDayFreeTime but passes False for bCheckUtilization, so it totals the blocks
    ''' returned without that check. gsGetResourceHTML uses the result as the day's capacity. There
    ''' is no error handler here, so failures reach the caller.
    ''' </summary>
    Public Function lGetDayMaxTimeModelTime(ByVal dtCurrDate As Date) As Integer

        Dim rs As Recordset
        rs = rsGetAvailablesOfDay(moClientInfo, dtCurrDate, , False)

        Do While Not rs.EOF
            lGetDayMaxTimeModelTime = lGetDayMaxTimeModelTime + glCInt(DateDiff("s", rs.Fields("FromTime").dtValue, rs.Fields("ToTime").dtValue))
            rs.MoveNext()
        Loop
        rs.Close()

    End Function

    ''' <summary>
    ''' Delegates to the shared helper for this resource, with the same trailing False that
    ''' rsGetAvailablesOfDay passes.
    ''' </summary>
    Public Function dGetAvailableAmountInIntervall(ByVal dtFrom As Date, ByVal dtTo As Date, Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal lPlanningIDNotChecking As Integer = -1) As Decimal
        Return gdGetAvailableAmountInIntervall(moClientInfo, mlResourceID, dtFrom, dtTo, sUtilization, bCheckUtilization, bCheckSpecialDayes, lPlanningIDNotChecking, False)

    End Function

    Public Function bIsAvailableAtDateTime(ByVal dt As Date, Optional ByVal bCkeckCalendar As Boolean = True, Optional ByVal lUtilizationToCheck As Integer = 100) As Boolean
        Return gbCheckResIsAvailableAtDateTime(moClientInfo, mlResourceID, dt, bCkeckCalendar, lUtilizationToCheck)
    End Function

    ''' <summary>
    ''' Default property, so resource(dt) returns the start boundary gdtGetAvailableBoundaryDate
    ''' computes for dt (True selects the start); dtAvailableEndDate passes False for the end.
    ''' </summary>
    Default Public ReadOnly Property dtAvailableStartDate(ByVal dt As Date, Optional ByVal bCkeckCalendar As Boolean = True, Optional ByVal lUtilizationToCheck As Integer = 100) As Date
        Get
            Return gdtGetAvailableBoundaryDate(moClientInfo, mlResourceID, dt, True, bCkeckCalendar, lUtilizationToCheck)
        End Get
    End Property


    Public ReadOnly Property dtAvailableEndDate(ByVal dt As Date, Optional ByVal bCkeckCalendar As Boolean = True, Optional ByVal lUtilizationToCheck As Integer = 100) As Date
        Get
            Return gdtGetAvailableBoundaryDate(moClientInfo, mlResourceID, dt, False, bCkeckCalendar, lUtilizationToCheck)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when any allocation of the resource in lCalendarID starts or ends within
    ''' dtFrom..dtTo, both ends inclusive, and 100 when none does. An error is logged and returns 0.
    ''' A zero lResourceID is replaced by this instance's ID, and because the parameter is ByRef the
    ''' caller's variable receives that ID.
    ''' </summary>
    Public Function glCheckResourceFree(ByVal dtFrom As Date, ByVal dtTo As Date, Optional ByRef lCalendarID As Integer = 0, Optional ByRef lResourceID As Integer = 0) As Integer

        Dim sSql As String
        Dim sWhere As String
        Dim rs As Recordset
        If lResourceID = 0 Then
            lResourceID = mlResourceID
        End If
        Try
            sWhere = "( ( AllocFrom >=" & gsDateTime2Sql(dtFrom) & " AND AllocFrom <=" & gsDateTime2Sql(dtTo) & ") OR ( AllocTo>=" _
                    & gsDateTime2Sql(dtFrom) & " AND AllocTo<=" & gsDateTime2Sql(dtTo) & ") )" & " AND ResourceID=" & gsCStr(lResourceID) _
                    & " AND CalendarID = " & gsCStr(lCalendarID)

            sSql = "SELECT * FROM tdResourceAllocation WHERE " & sWhere

            rs = grsGetDBRecordsetDirect(moClientInfo, sSql)

            If Not rs.EOF Then
                glCheckResourceFree = 0
                Exit Function
            End If

            glCheckResourceFree = 100

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in wfResources.Resource.glCheckResourceFree:" & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Grants access when the resource has no UserInitials, when they match the given or current
    ''' user, or when the current database name is one of the two listed. Otherwise the Task_User
    ''' task permission of that user decides. An empty sUserInitials stands for the current user.
    ''' </summary>
    Public Function bCheckResourcePermission(Optional ByVal sUserInitials As String = "") As Boolean
        Dim bIsDBOwner As Boolean

        ' sResourceUserInitials queries the database on each access, so it is read once here.
        Dim sUser As String = sResourceUserInitials

        If sUserInitials = "" Then
            sUserInitials = moClientInfo.oClientProperties.sCurrentUser
        End If

        If Not sUser = "" Then
            If sUser = sUserInitials Then
                Return True
            End If

            bIsDBOwner = (moClientInfo.oClientProperties.sCurrentDatabase = "wfData" Or moClientInfo.oClientProperties.sCurrentDatabase = "wfData2")

            If bIsDBOwner Then
                bIsDBOwner = True
            Else
                bIsDBOwner = False
            End If

            If Not bIsDBOwner Then
                Return gbCheckTaskPermission(moClientInfo, "Task_User", sUserInitials)
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds the TreeViewNode for this resource with its member subtree. With a planning ID and
    ''' bAppendDetails, Text adds From, To and Amount inputs for one row of
    ''' tdResourcePlanningAllocation, reporting changes through mResourcePlanningChange, then the
    ''' unit and optional sHTMLAdd. That path reads the row's fields without an EOF check, so the
    ''' query must return a row. Otherwise Text is just the encoded description. Children come from
    ''' msGetTreeNodes with the default usage of 100.
    ''' </summary>
    Public ReadOnly Property sTreeNodeXML(Optional ByVal bUtilizationInputTags As Boolean = True, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocation As Integer = -1, Optional ByVal sHTMLAdd As String = "", Optional ByVal bAppendDetails As Boolean = True) As String 'groupnames
        Get
            Dim rs As Recordset
            Dim sSql As String
            Dim sXML As String

            If Not (lPlanningID = -1) And bAppendDetails Then
                Dim sBoldStyle As String = String.Empty
                sSql = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & lPlanningID & " AND PlanningAllocationID=" & lPlanningAllocation & " AND IsGroup<>-1 "

                rs = grsGetDBRecordsetDirect(moClientInfo, sSql)


                sXML = "<TreeViewNode>" & vbCrLf
                sXML &= "<ID>" & mlResourceID & "</ID>" & vbCrLf
                sXML &= "<Text>" & gsXMLEncode(gsGetDBValue(moClientInfo, "ResourceDesc", "tdResources", "ResourceID=" & mlResourceID, "", wfEnumDataSources.wfDataSourceData)) & ","

                sXML &= "<Table><TR><TD>"

                sXML &= "</TD><TD>"
                sXML &= gsTranslate(moClientInfo, " von")

                ' Input IDs carry the PlanningAllocationID (txtFrom_5, txtTo_5, txtAmount_5), and
                ' the handler names the field changed, so one script function serves all three
                ' boxes.
                sXML &= gsXMLEncode("<input style='width:95px;font-size:9px;border:1px solid silver;" & sBoldStyle & "' type=text   id=txtFrom_" & rs("PlanningAllocationID").lValue & " name=txtFrom_" & rs("PlanningAllocationID").lValue & " value='" & rs("FromTime").sValue & "'  onchange = ""try{mResourcePlanningChange(" & rs("PlanningAllocationID").lValue & ",'FromTime',this.value)}catch(e){}"">") & gsTranslate(moClientInfo, "bis")
                sXML &= gsXMLEncode("<input style='width:95px;font-size:9px;border:1px solid silver;" & sBoldStyle & "' type=text    id=txtTo_" & rs("PlanningAllocationID").lValue & " name=txtTo_" & rs("PlanningAllocationID").lValue & " value='" & rs("ToTime").sValue & "'  onchange = ""try{mResourcePlanningChange(" & rs("PlanningAllocationID").lValue & ",'ToTime',this.value)}catch(e){}""> ")
                sXML &= gsXMLEncode("<input style='width:25px;font-size:9px;border:1px solid silver;" & sBoldStyle & "' type=text    id=txtAmount_" & rs("PlanningAllocationID").lValue & " name=txtAmount_" & rs("PlanningAllocationID").lValue & " value='" & rs("Amount").sValue & "'  onchange = ""try{mResourcePlanningChange(" & rs("PlanningAllocationID").lValue & ",'Amount',this.value)}catch(e){}""> ")

                sXML &= sUnit()

                sXML &= "</TD>" & IIf(Not sHTMLAdd = "", "<TD>" & gsXMLEncode(sHTMLAdd) & "</TD>", "")
                sXML &= "</TR></Table>"
                sXML &= "</Text>" & vbCrLf
            Else

                sXML = "<TreeViewNode>" & vbCrLf
                sXML &= "<ID>" & mlResourceID & "</ID>" & vbCrLf
                sXML &= "<Text>" & gsXMLEncode(gsGetDBValue(moClientInfo, "ResourceDesc", "tdResources", "ResourceID=" & mlResourceID, "", wfEnumDataSources.wfDataSourceData)) & "</Text>" & vbCrLf
            End If


            sXML &= msGetTreeNodes(moClientInfo, mlResourceID, , bUtilizationInputTags)
            sXML &= "</TreeViewNode>"

            Return sXML
        End Get
    End Property

    ''' <summary>
    ''' Wraps the node in the wfTreeView root element, without planning details.
    ''' </summary>
    Public Function sGetSubResourcesTreeXML(Optional ByVal bUtilizationInputTags As Boolean = True) As String 'groupnames
        Return "<wfTreeView>" & Me.sTreeNodeXML(bUtilizationInputTags) & "</wfTreeView>"
    End Function

    ''' <summary>
    ''' Reads ResourceTypeID from the database on every access, passing 0 as the fallback.
    ''' </summary>
    Public ReadOnly Property lResourceTypeID() As Integer
        Get
            Dim sWhere As String
            sWhere = "ResourceID=" & mlResourceID
            lResourceTypeID = glGetDBValue(moClientInfo, "ResourceTypeID", "tdResources", sWhere, 0, wfEnumDataSources.wfDataSourceData)
        End Get
    End Property


    ''' <summary>
    ''' Read from the database on every access; an empty value makes bCheckResourcePermission grant
    ''' access.
    ''' </summary>
    Public ReadOnly Property sResourceUserInitials() As String
        Get
            Dim sWhere As String
            sWhere = "ResourceID=" & mlResourceID
            Return gsGetDBValue(moClientInfo, "UserInitials", "tdResources", sWhere, "", wfEnumDataSources.wfDataSourceData)
        End Get
    End Property


    ''' <summary>
    ''' Renders an HTML calendar of this resource's planning allocations between dtStartDate and
    ''' dtEndDate, stepped by lInterval. The rows are month headers, period labels, weekday-colored
    ''' day names, a row of the resource's own allocations per period, a caption row, then one row
    ''' per planning using the resource, with a double-click name cell and one cell per period. With
    ''' no matching planning rows it returns a translated message. sWorkColor and sUtilizationColor
    ''' are overwritten per planning and keep the last planning's values.
    ''' </summary>
    Public ReadOnly Property sResourceAllocationsHTML(ByVal oClientinfo As ClientInfo, Optional ByVal bShort As Boolean = False, Optional ByVal sMode As String = "", Optional ByVal dtStartDate As Date = Nothing, Optional ByVal dtEndDate As Date = Nothing, Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day) As String
        Get
            Dim lMaxHeight As Integer
            Dim npos As Integer
            Dim dtDate As Date
            Dim dtmpDate As Date
            Dim oPlanIn As New Planning
            Dim bEnabled As Boolean
            Dim bReserved As Boolean
            Dim iLastID As Integer

            Dim oStr As New FastString
            Dim oDay As New Day
            Dim oMonth As New Month
            Dim rsAlloc As Recordset
            Dim rsa As Recordset
            Dim sSQL As String
            Dim sHeight As String
            Dim sWidth As String
            Dim sScript As String
            Dim sHtml As String
            Dim lResMaxHeight As Integer

            Dim sWhere As String

            sWhere = "ResourceID=" & mlResourceID

            ' Missing bounds are taken from the resource's planning allocations and widened to
            ' whole months: the end moves to the end of its month and the start to the first of
            ' its month.
            If dtEndDate = Nothing Then
                dtEndDate = gdtGetDBValue(oClientinfo, "MAX(ToTime)", "tdResourcePlanningAllocation", sWhere, dtEndDate, wfEnumDataSources.wfDataSourceData)
                dtEndDate = gdtEndOfMonth(dtEndDate)
            End If
            If dtStartDate = Nothing Then
                dtStartDate = gdtGetDBValue(oClientinfo, "MIN(FromTime)", "tdResourcePlanningAllocation", sWhere, dtStartDate, wfEnumDataSources.wfDataSourceData)
                dtStartDate = gdtStartOfMonth(dtStartDate)
            End If

            ' A planning allocation qualifies when it starts or ends within the range (through
            ' 23:59:59 of the end day) or spans it entirely. Group rows (IsGroup -1) are excluded.
            ' Ordering by PlanningID keeps the rows of one planning together, which the iLastID
            ' check below relies on to draw one row per planning.
            sWhere = "(( FromTime BETWEEN " & gsDate2Sql(dtStartDate) & " AND " & gsDateTime2Sql(dtEndDate.AddHours(23).AddMinutes(59).AddSeconds(59)) & " )" _
                    & "  OR  (ToTime BETWEEN " & gsDate2Sql(dtStartDate) & " AND " & gsDateTime2Sql(dtEndDate.AddHours(23).AddMinutes(59).AddSeconds(59)) & ")" _
                    & "OR (FromTime < " & gsDate2Sql(dtStartDate) & " AND ToTime >=" & gsDate2Sql(dtEndDate.AddDays(1)) & ")) AND tdResourcePlanningAllocation.ResourceID=" & mlResourceID _
                    & " AND IsGroup<>-1 "
            sSQL = "SELECT * FROM tdResourcePlanningAllocation Join tdResourcePlannings ON  tdResourcePlanningAllocation.PlanningID=tdResourcePlannings.PlanningID WHERE " & sWhere & " ORDER BY tdResourcePlanningAllocation.PlanningID"

            rsa = grsGetDBRecordsetDirect(oClientinfo, sSQL)


            If rsa.EOF Then
                sResourceAllocationsHTML = gsTranslate(moClientInfo, "Diese Ressource wurde noch in keiner Planung verwendet.")
                Exit Property
            End If


            dtDate = dtStartDate

            ' In the long view sHeight is empty, so Val(sHeight) is 0 wherever a pixel height is
            ' derived from it.
            If bShort Then
                sWidth = "90px"
                sHeight = "85px"
            Else
                sWidth = "130px"
                sHeight = ""
            End If

            oStr.bAppend("<TABLE style='BORDER: black solid 1pt' id='tblPlanCalendar' name='tblCalMonth' style='width:100%' cellspacing=0 cellpadding=0>" & vbCrLf)

            oStr.bAppend("<TR>")
            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            npos = 0
            Do While dtDate.Date <= dtEndDate.Date
                Select Case lInterval
                    Case ToolFunctions.wfEnumViewInterval.day
                        ' A month header starts when the month changes. The first spans the days
                        ' left in its month, so starting on the 20th of a 30-day month gives 11;
                        ' later headers span whole months. The week view spans the month's week
                        ' count, and the month view writes no header cells.
                        If Not dtDate.Month = npos Then
                            oMonth.bInit(oClientinfo, dtDate.Month, dtDate.Year)

                            oStr.bAppend("<TD style='color:white;BACKGROUND-IMAGE: url(" & oClientinfo.sWebPageRoot & "/images/mgrad.gif);BACKGROUND-REPEAT: repeat-x'  id='tdDayDesc_" & dtDate.ToString & "'  name='tdDayDesc_" & dtDate.ToString & "'  COLSPAN=" & IIf(npos = 0, oMonth.glDaysInMonth - dtDate.Day + 1, oMonth.glDaysInMonth) & ">")
                            oStr.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtDate))
                            oStr.bAppend("</TD>")

                            npos = dtDate.Month
                        End If
                    Case ToolFunctions.wfEnumViewInterval.week
                        If Not dtDate.Month = npos Then
                            oMonth.bInit(oClientinfo, dtDate.Month, dtDate.Year)

                            oStr.bAppend("<TD id='tdDayDesc_" & dtDate.ToString & "' name='tdDayDesc_" & dtDate.ToString & "'  COLSPAN=" & mlGetWeeksOfMonth(dtDate) & ">")
                            oStr.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtDate))
                            oStr.bAppend("</TD>")

                            npos = dtDate.Month
                        End If
                    Case ToolFunctions.wfEnumViewInterval.month
                End Select

                dtDate = mdtIncDate(dtDate, lInterval)
            Loop

            ' The final cell takes the remaining width, so the period columns keep their own
            ' widths.
            oStr.bAppend("<TD style='width:100%'>")
            oStr.bAppend("</TD>")
            oStr.bAppend("</TR>")
            dtDate = dtStartDate

            oStr.bAppend("<TR >")
            oStr.bAppend("<TD>")

            oStr.bAppend(IIf(bShort, gsTranslate(oClientinfo, "KW"), ""))

            oStr.bAppend("</TD>")

            Do While dtDate.Date <= dtEndDate.Date

                Select Case lInterval
                    Case ToolFunctions.wfEnumViewInterval.day
                        oStr.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtDate.ToString & "' name='tdDayID_" & dtDate.ToString & "' ")
                        oStr.bAppend(" 1style='height:" & sHeight & ";width:" & sWidth & "'")
                        ' Numbers below 10 get a leading zero, so 5 becomes 05; the week view does
                        ' the same for glDateToWeek and adds the translated week prefix in the
                        ' long view.
                        oStr.bAppend(" >" & IIf(Len(gsCStr(dtDate.Day)) = 1, "0" & gsCStr(dtDate.Day), gsCStr(dtDate.Day)))
                        oStr.bAppend("</TD>")
                    Case ToolFunctions.wfEnumViewInterval.week
                        oStr.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtDate.ToString & "' name='tdDayID_" & dtDate.ToString & "' ")
                        oStr.bAppend(" 1style='height:" & sHeight & ";width:" & sWidth & "'")
                        oStr.bAppend(" >" & IIf(bShort, "", gsTranslate(oClientinfo, "KW") & "&nbsp;") & IIf(Len(gsCStr(glDateToWeek(dtDate))) = 1, "0" & gsCStr(glDateToWeek(dtDate)), gsCStr(glDateToWeek(dtDate))))
                        oStr.bAppend("</TD>")
                    Case ToolFunctions.wfEnumViewInterval.month
                        oStr.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtDate.ToString & "' name='tdDayID_" & dtDate.ToString & "' ")
                        oStr.bAppend(" 1style='height:" & sHeight & ";width:" & sWidth & "'")
                        oStr.bAppend(" >")
                        oStr.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtDate))
                        oStr.bAppend("</TD>")
                End Select

                dtDate = mdtIncDate(dtDate, lInterval)

            Loop

            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            oStr.bAppend("</TR>")

            dtDate = dtStartDate

            oStr.bAppend("<TR>")
            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            Do While dtDate.Date <= dtEndDate.Date

                ' oDay colors each period's cell by weekday through the Weekend display mode; the
                ' day description is written only for the daily interval.
                oDay.bInit(oClientinfo, dtDate, "")
                oDay.DisplayMode = "Weekend"
                oStr.bAppend("<TD  BGCOLOR=" & oDay.sDayColor(oClientinfo, False, -1) & " id='tdMonthDesc_" & dtDate.ToString & "' name='tdMonthDesc_" & dtDate.ToString & "'>")

                If lInterval = ToolFunctions.wfEnumViewInterval.day Then
                    oStr.bAppend(gsGetDayDesc(oClientinfo, 0, True, dtDate))
                End If
                oStr.bAppend("</TD>")

                dtDate = mdtIncDate(dtDate, lInterval)

            Loop

            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")
            oStr.bAppend("</TR>")
            dtDate = dtStartDate

            'free areas of the resource per day
            oStr.bAppend("<TR>")
            ' Row caption: the long view names the resource, and the short view also explains the
            ' bar colors (yellow for time-model capacity, green for allocations, red for
            ' overbooking).
            oStr.bAppend("<TD style='border-left: 1px black solid;border-bottom: 1px black solid' bgcolor=silver id='tdName_" & mlResourceID & "' name='tdTime_" & mlResourceID & " '>")

            If Not bShort Then
                oStr.bAppend("<nobr>" & gsTranslate(oClientinfo, "Noch freie Bereiche im Kalender") & "</nobr>" & gsTranslate(oClientinfo, "am jeweiligen Tag für:") & "<br><b>" & System.Net.WebUtility.HtmlEncode(gsGetDBValue(oClientinfo, "ResourceDesc", "tdResources", "ResourceID=" & mlResourceID, "", wfEnumDataSources.wfDataSourceData)) & "</b>")
            Else
                oStr.bAppend("<nobr>" & gsTranslate(oClientinfo, "Zeitsummen") & ":<b><font color=yellow>'" & gsTranslate(oClientinfo, "gelb") & "'=</font>" & gsTranslate(oClientinfo, "verfügbar aus Zeitmodell") & ",</nobr><br><font color=green>'" & gsTranslate(oClientinfo, "grün") & "'=</font>" & gsTranslate(oClientinfo, "Belegungen") & ",<br><font color=red>'" & gsTranslate(oClientinfo, "rot") & "'=</font>" & gsTranslate(oClientinfo, "Überbelegung") & "<br></b>&nbsp;" & gsTranslate(oClientinfo, "am jeweiligen Tag für:") & "<br><b>" & System.Net.WebUtility.HtmlEncode(gsGetDBValue(oClientinfo, "ResourceDesc", "tdResources", "ResourceID=" & mlResourceID, "", wfEnumDataSources.wfDataSourceData)) & "</b>")
            End If

            oStr.bAppend("</TD>")

            Do While dtDate.Date <= dtEndDate.Date

                ' The query window is always the single day starting at dtDate, whatever lInterval
                ' is: allocations that start or end that day, or span it.
                sWhere = "(( AllocFrom BETWEEN " & gsDate2Sql(dtDate) & " AND " & gsDateTime2Sql(dtDate.AddHours(23).AddMinutes(59).AddSeconds(59)) & " )" _
                        & "  OR  (AllocTo BETWEEN " & gsDate2Sql(dtDate) & " AND " & gsDateTime2Sql(dtDate.AddHours(23).AddMinutes(59).AddSeconds(59)) & ")" _
                        & "OR (AllocFrom < " & gsDate2Sql(dtDate) & " AND AllocTo >=" & gsDate2Sql(dtDate.AddDays(1)) & ")) AND ResourceID=" & mlResourceID
                sSQL = "SELECT * FROM tdResourceAllocation WHERE " & sWhere & " "
                rsAlloc = grsGetDBRecordsetDirect(oClientinfo, sSQL)

                oDay.moDate = dtDate

                oStr.bAppend("<TD style='BORDER: silver solid 1pt' valign=bottom id='tdTime_" & mlResourceID & "_" & dtDate.ToString & "' name='tdTime_" & mlResourceID & "_" & dtDate.ToString & "'")
                oStr.bAppend(" height=" & sHeight & " width=" & sWidth)
                oStr.bAppend(" style='height:" & sHeight & ";width:" & sWidth & "' ")
                oStr.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                oStr.bAppend(" onmouseout = 'this.style.backgroundColor="""";'")
                oStr.bAppend(" style='cursor:default' ")

                ' Any overlapping allocation colors the cell sWorkColor; with none, the cell gets
                ' sReservedColor.
                bEnabled = Not rsAlloc.EOF
                If bEnabled Then
                    oStr.bAppend(" BGCOLOR='" & sWorkColor & "' " & vbCrLf)
                Else
                    oStr.bAppend(" BGCOLOR='" & sReservedColor & "' " & vbCrLf)
                End If

                oStr.bAppend(">" & vbCrLf)

                If bEnabled Then
                    lResMaxHeight = rsAlloc("Utilization").lValue
                    lMaxHeight = glCInt(glCInt(Val(sHeight)) * (lResMaxHeight / 100))

                    ' Only the long daily view embeds the free-time table; short, weekly and
                    ' monthly views show the bar indicators with hover handlers for the day
                    ' details.
                    If Not bShort And Not lInterval = ToolFunctions.wfEnumViewInterval.week And Not lInterval = ToolFunctions.wfEnumViewInterval.month Then
                        oStr.bAppend("<table  height=100% width=100%><tr><TD>" & sDayFreeTimeTableHTML(dtDate, 8) & "<TD></tr></table>")
                    Else
                        oStr.bAppend("<table cellspacing=0 cellpadding=0 valign=bottom style='height:" & sHeight & ";width:" & sWidth & "'><tr><td ")
                        oStr.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowFreeDayDetails(""" & dtDate.ToString & """," & mlResourceID & ")}catch(e){};' ")
                        oStr.bAppend(" onmouseout = 'this.style.backgroundColor="""";try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & ")}catch(e){};' ")
                        oStr.bAppend(" > <DIV>" & Me.sResourceAllocationIdicatorsHTML(oClientinfo, dtDate, True, -1, -1, 80) & "&nbsp</DIV></td></tr></table>")
                    End If
                Else
                    ' Without allocations, the long view shows the free-time table or, when
                    ' bShowAlwayesTimeModels is False, a plain block in sFreeColor. The short view
                    ' shows the bars inside a block with its own hover handlers.
                    If Not bShort Then
                        If bShowAlwayesTimeModels Then
                            oStr.bAppend("<table  height=100% width=100%><tr><TD>" & sDayFreeTimeTableHTML(dtDate, 8) & "<TD></tr></table>")
                        Else
                            oStr.bAppend("<div style='height:" & sHeight & ";width:" & sWidth & "; background-color:" & sFreeColor & "'></DIV>")
                        End If

                        ' Any $1$ still in the buffer gets hover handlers naming the planning and
                        ' allocation of rsa's current row, which at this point is still its first
                        ' row.
                        sScript = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowAllocatedDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};'  onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};' "
                        sHtml = oStr.sString

                        sHtml = Replace(sHtml, "$1$", sScript, True)
                        oStr.bClear()
                        oStr.bAppend(sHtml)
                    Else
                        oStr.bAppend("<div  style='height:" & sHeight & ";width:" & sWidth & "; background-color:" & sFreeColor & "' ")
                        oStr.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowFreeDayDetails(""" & dtDate.ToString & """," & mlResourceID & ")}catch(e){};' ")
                        oStr.bAppend(" onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & ")}catch(e){};' ")
                        oStr.bAppend(">")
                        oStr.bAppend(Me.sResourceAllocationIdicatorsHTML(oClientinfo, dtDate, True, -1, -1, 80))
                        oStr.bAppend("</DIV>")
                    End If
                End If

                oStr.bAppend("</TD>" & vbCrLf)

                dtDate = mdtIncDate(dtDate, lInterval)
            Loop

            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")
            oStr.bAppend("</TR>" & vbCrLf)

            dtDate = dtStartDate

            oStr.bAppend("<TR>" & vbCrLf)

            ' Caption row for the planning rows below; it names the resource, HTML-encoded.
            oStr.bAppend("<TD bgcolor=" & sTimeModelAllocatedColor & " COLSPAN=1>" & vbCrLf)
            oStr.bAppend(gsTranslate(oClientinfo, "Pläne mit Ressource $1$ :").Replace("$1$", "<br><b>" & System.Net.WebUtility.HtmlEncode(gsGetDBValue(oClientinfo, "ResourceDesc", "tdResources", "ResourceID=" & mlResourceID, "", wfEnumDataSources.wfDataSourceData)) & "</b>"))
            oStr.bAppend("</TD>" & vbCrLf)
            oStr.bAppend("</TR>" & vbCrLf)

            'retrieve all planings of resource in a  given period
            Do While Not rsa.EOF
                'check current planning id
                If Not iLastID = rsa("PlanningID").lValue Then

                    ' Runs only for the first rsa row of each PlanningID. oPlanIn is
                    ' re-initialised for that planning and supplies its state, description,
                    ' utilization and daily timetables below.
                    Call oPlanIn.bInit(oClientinfo, rsa("PlanningID").lValue, "", 0)

                    oStr.bAppend("<TR>")
                    'first col:planning members
                    oStr.bAppend("<TD  id='tdResourceName_" & rsa("PlanningID").lValue & "' name='tdResourceName_" & rsa("PlanningID").lValue & "'" & IIf(oPlanIn.lGetState(-1, -1) = Planning.wfEnumPlanningState.Allocated, " onDblclick='try {mDeAllocPlan(" & rsa("PlanningID").lValue & ")}catch(e){}'", " onDblclick='try {mAllocPlan(" & rsa("PlanningID").lValue & ")}catch(e){}'") & IIf(oPlanIn.lGetState(-1, -1) = Planning.wfEnumPlanningState.Allocated, " style='background-Color:" & sWorkColorAllocated & ";'", "") & " style='border-left: 2px black solid;border-bottom: 2px black solid'> <Table width=100%><tr> <td id='tdName_" & mlResourceID & " ' name='tdTime_" & mlResourceID & "' >")

                    oStr.bAppend("<nobr>")
                    oStr.bAppend(System.Net.WebUtility.HtmlEncode(gsGetDBValue(oClientinfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & rsa("PlanningID").sValue, "", wfEnumDataSources.wfDataSourceData)))
                    oStr.bAppend("</nobr>")
                    oStr.bAppend("<br>")
                    oStr.bAppend(gsTranslate(oClientinfo, "Status: $1$").Replace("$1$", "<b>" & oPlanIn.sStateDesc & "</b>"))
                    oStr.bAppend("</TD>")

                    oStr.bAppend("<TD align=right>")
                    ' The button hands the resource and planning IDs to mOnPlanMemberClick.
                    oStr.bAppend("<BUTTON height=10px onClick='try{ mOnPlanMemberClick(" & mlResourceID & "," & rsa("PlanningID").lValue & "); } catch(e){}' >...</BUTTON>")
                    oStr.bAppend("</TD></TR></table></td>")

                    ' These assignments persist on the instance, so later calls and callers see
                    ' the last planning's variant.
                    If oPlanIn.lGetState(-1, -1) = Planning.wfEnumPlanningState.Allocated Then
                        sWorkColor = sWorkColorAllocated
                        sUtilizationColor = sUtilizationColorAllocated
                    Else
                        sWorkColor = sWorkColorNotAllocated
                        sUtilizationColor = sUtilizationColorNotAllocated

                    End If

                    Do While dtDate.Date <= dtEndDate.Date

                        oDay.moDate = dtDate

                        oStr.bAppend("<TD  style='BORDER: silver solid 1pt' valign=bottom id='tdTime_" & mlResourceID & "_" & dtDate.ToString & "' name='tdTime_" & mlResourceID & "_" & dtDate.ToString & "'")


                        oStr.bAppend(" height=100% " & sHeight & " width=" & sWidth)
                        oStr.bAppend(" style='height:" & sHeight & ";width:" & sWidth & "' ")

                        oStr.bAppend(" 1onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                        oStr.bAppend(" style='cursor:default' ")

                        ' bCheckResourceIsReserved is asked with the daily interval, for the
                        ' period's first day only.
                        bReserved = bCheckResourceIsReserved(moClientInfo, rsa("PlanningID").lValue, dtDate, rsa("ResourceID").lValue, ToolFunctions.wfEnumViewInterval.day)
                        If bReserved Then
                            dtmpDate = dtDate
                            ' For a reserved period, each day up to the next period start is
                            ' checked with a freshly bound Resource. bEnabled ends up reflecting
                            ' only the last of those days, the seventh in the week view.
                            Do While Not dtmpDate = mdtIncDate(dtDate, lInterval)
                                Dim oRes As New Resource

                                oRes.bInit(oClientinfo, rsa("ResourceID").lValue)

                                bEnabled = oRes.lGetDayWorkingTime(dtmpDate) > 0
                                oRes = Nothing
                                dtmpDate = DateAdd("d", 1, dtmpDate)
                            Loop
                            If bEnabled Then
                                oStr.bAppend(" BGCOLOR='" & sWorkColor & "' " & vbCrLf)
                            Else
                                oStr.bAppend(" BGCOLOR='" & sReservedColor & "' " & vbCrLf)
                            End If
                        End If


                        If bEnabled Then
                            oStr.bAppend(" BGCOLOR='" & sWorkColor & "' " & vbCrLf)
                        Else
                            oStr.bAppend(" BGCOLOR='" & sReservedColor & "' " & vbCrLf)
                        End If

                        oStr.bAppend(">" & vbCrLf)

                        If bEnabled Then

                            ' The planning's utilization of the resource on the period's first
                            ' day.
                            lResMaxHeight = oPlanIn.lGetResourceUtilization(rsa("ResourceID").lValue, dtDate)
                            lMaxHeight = lResMaxHeight

                            If Not bShort And Not lInterval = ToolFunctions.wfEnumViewInterval.week And Not lInterval = ToolFunctions.wfEnumViewInterval.month Then
                                ' The long daily view shows the planning description, cut to 20
                                ' characters and HTML-encoded, above the planning's own timetable
                                ' for the day.
                                oStr.bAppend("<table style='vertical-align:bottom;' height=100% width=100%><tr><td><font style='font-size:7px'>" & System.Net.WebUtility.HtmlEncode(Left(rsa("PlanningDesc").sValue, 20)) & "...</font></td></tr><tr height=100% style='vertical-align:bottom'><TD>" & oPlanIn.sGetDayTimeTableHTML(oClientinfo, 6, rsa, dtDate) & "<TD></tr></table>")
                            Else
                                oStr.bAppend(Me.sResourceAllocationIdicatorsHTML(oClientinfo, dtDate, True, rsa("PlanningID").lValue, rsa("PlanningAllocationID").lValue, 80))
                                sScript = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowAllocatedDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};'  onmouseout = 'this.style.backgroundColor=""" & sWorkColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};' "
                                sHtml = oStr.sString


                                sHtml = Replace(sHtml, "$1$", sScript, True)
                                oStr.bClear()
                                oStr.bAppend(sHtml)
                            End If
                        Else

                            ' Not enabled: the long view shows a reserved block, or a free block
                            ' that accepts drag-and-drop and reports the day through mDragOver.
                            ' The short view shows the bars for a reserved period and a free block
                            ' otherwise, each with hover handlers filled in through $1$.
                            If Not bShort Then

                                If bReserved Then
                                    oStr.bAppend("<div style='height:" & sHeight & ";width:" & sWidth & "; background-color:" & sReservedColor & "'></DIV>")
                                Else
                                    oStr.bAppend("<div $1$ style='height:100%;width:" & sWidth & "; background-color:" & sFreeColor & "'")
                                    oStr.bAppend(" 1onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                                    oStr.bAppend(" 1onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;'")
                                    oStr.bAppend(" onDragOver = 'try{this.style.backgroundColor=""#AAC455"";event.returnValue = false;window.event.dataTransfer.dropEffect=""copy"";mDragOver("" " & dtDate.Date.ToString & " "");}catch(e){};'")
                                    oStr.bAppend(" onDragLeave= 'this.style.backgroundColor=""" & sFreeColor & """;'")
                                    oStr.bAppend(" onDrop = 'this.style.backgroundColor="""";'")

                                    oStr.bAppend(">&nbsp;</DIV>")
                                    sScript = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowFreeDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};'  onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};' "

                                    sHtml = oStr.sString


                                    sHtml = Replace(sHtml, "$1$", sScript, True)
                                    oStr.bClear()
                                    oStr.bAppend(sHtml)
                                End If

                            Else
                                If bReserved Then


                                    lResMaxHeight = oPlanIn.lGetResourceUtilization(rsa("ResourceID").lValue, dtDate)
                                    lMaxHeight = glCInt(glCInt(Val(sHeight)) * (lResMaxHeight / 100))

                                    oStr.bAppend(Me.sResourceAllocationIdicatorsHTML(oClientinfo, dtDate, True, rsa("PlanningID").lValue, rsa("PlanningAllocationID").lValue, 80))
                                    sScript = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowAllocatedDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};'  onmouseout = 'this.style.backgroundColor=""" & sReservedColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};' "
                                    sHtml = oStr.sString

                                    sHtml = Replace(sHtml, "$1$", sScript, True)
                                    oStr.bClear()
                                    oStr.bAppend(sHtml)

                                Else
                                    oStr.bAppend("<div $1$ style='height:" & sHeight & ";width:" & sWidth & "; background-color:" & sFreeColor & "'></DIV>")
                                    sScript = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowFreeDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};'  onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & rsa("PlanningID").lValue & "," & rsa("PlanningAllocationID").lValue & ")}catch(e){};' "
                                    sHtml = oStr.sString

                                    sHtml = Replace(sHtml, "$1$", sScript, True)
                                    oStr.bClear()
                                    oStr.bAppend(sHtml)
                                End If
                            End If

                        End If

                        oStr.bAppend("</TD>" & vbCrLf)
                        ' Reset per cell, so the next period's unreserved branch starts from
                        ' False.
                        bEnabled = False

                        dtDate = mdtIncDate(dtDate, lInterval)
                    Loop


                    oStr.bAppend("<TD>")
                    oStr.bAppend("</TD>")
                    oStr.bAppend("</TR>" & vbCrLf)

                    ' Recorded after the row is written; rsa then advances and dtDate rewinds to
                    ' the start for the next planning.
                    iLastID = rsa("PlanningID").lValue
                End If

                rsa.MoveNext()
                dtDate = dtStartDate
            Loop

            oStr.bAppend("</TABLE>" & vbCrLf)
            sResourceAllocationsHTML = oStr.sString

            oStr = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps gsGetResourceHTML's bar table and fills its $1$ placeholder. With both a planning and
    ''' an allocation ID it inserts hover handlers for the allocated day details; otherwise it
    ''' inserts an empty string. When gsGetResourceHTML returns only a non-breaking space, there is
    ''' nothing to replace.
    ''' </summary>
    Public ReadOnly Property sResourceAllocationIdicatorsHTML(ByVal oClientinfo As ClientInfo, ByVal dtDate As Date, Optional ByVal bShort As Boolean = True, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocationID As Integer = -1, Optional ByVal lPXHeight As Integer = 80) As String
        Get
            Dim sMouseOver As String = String.Empty
            If lPlanningID > 0 And lPlanningAllocationID > 0 Then


                sMouseOver = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {mShowAllocatedDayDetails(""" & dtDate.ToString & """," & mlResourceID & "," & lPlanningID & "," & lPlanningAllocationID & ")}catch(e){};' "
                sMouseOver &= " onmouseout = 'this.style.backgroundColor="""";try {mHideDayDetails(""" & dtDate.ToString & """," & mlResourceID & ")}catch(e){};' "


            End If

            Return Replace(gsGetResourceHTML(oClientinfo, dtDate, lPXHeight, lPlanningID), "$1$", sMouseOver, True)
        End Get
    End Property

    ''' <summary>
    ''' Chooses the bar data for one day, both sums using calendar 0. Capacity is the time-model
    ''' total from lGetDayMaxTimeModelTime. Primary work is the allocated amount for lPlanningID, or
    ''' for all plannings at the default -1. With a positive planning ID, all allocations minus this
    ''' planning's are passed as the other plannings' work. Example: 6 h allocated in total and 4 h
    ''' in this planning give lDayWorkTime2 = 21600 − 14400 = 7200 s. With capacity and work both
    ''' zero, only a non-breaking space is returned.
    ''' </summary>
    Public Function gsGetResourceHTML(ByVal oClientInfo As ClientInfo, ByVal dtCurrDate As Date, ByVal lMaxHeight As Integer, Optional ByVal lPlanningID As Integer = -1) As String

        Dim lDayWorkTime As Integer
        Dim lDayWorkTime2 As Integer
        Dim lFreeTime As Integer

        lFreeTime = lGetDayMaxTimeModelTime(dtCurrDate)

        lDayWorkTime = lGetDayWorkingTime(dtCurrDate, , lPlanningID)

        If lDayWorkTime + lFreeTime > 0 Then
            If lPlanningID > 0 Then
                lDayWorkTime2 = lGetDayWorkingTime(dtCurrDate) - lDayWorkTime
                gsGetResourceHTML = gsGetHTML(lFreeTime, lDayWorkTime, lMaxHeight, lDayWorkTime2)
            Else
                gsGetResourceHTML = gsGetHTML(lFreeTime, lDayWorkTime, lMaxHeight)
            End If
        Else
            gsGetResourceHTML = "&nbsp;"
        End If

    End Function

    ''' <summary>
    ''' Builds a one-row table of bars: a capacity bar, then an optional bar for other plannings'
    ''' work, then the primary work bar with its hours label. Full-capacity bars are lMaxHeight − 8
    ''' px tall, and smaller loads scale linearly. When gbIsIE is true the styles use a gradient
    ''' filter; otherwise they use flat colors. The table tag carries the $1$ placeholder. Hours are
    ''' seconds / 3600 with one decimal, so 27000 s shows 7.5.
    ''' </summary>
    Private Function gsGetHTML(ByVal lFreeTime As Integer, ByVal lWorkTime As Integer, ByVal lMaxHeight As Integer, Optional ByVal lWorkTime2 As Integer = -1) As String

        Dim bIsIE As Boolean
        Dim lHeight As Integer
        Dim oStr As FastString
        Dim sbackgr As String = ""

        bIsIE = gbIsIE(moClientInfo)

        oStr = New FastString

        oStr.bAppend("<TABLE width=100% height=100% cellpadding=0 cellspacing=0 $1$>")

        oStr.bAppend("<TR width=100% >")
        oStr.bAppend("<TD vAlign='bottom' height=100% >")

        If bIsIE Then
            ' The capacity bar has a fixed height of lMaxHeight − 8, 72 px for 80, whatever its
            ' value; only its label shows the hours.
            oStr.bAppend("<DIV align=right style=""border-left:1px solid #666600;border-right:1px solid #FFFF66;color:black;font-size:10px;width:35px;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr='#FF999900', EndColorStr='#FFFFFF00');height:" & lMaxHeight - 8 & "px"">" & gsFormatNumber(lFreeTime / 3600, 1) & "</DIV>")
        Else
            oStr.bAppend("<DIV align=right style=""border-left:1px solid #666600;border-right:1px solid #FFFF66;color:black;font-size:10px;width:35px;background-color:#FFFF66;height:" & lMaxHeight - 8 & "px"">" & gsFormatNumber(lFreeTime / 3600, 1) & "</DIV>")
        End If
        oStr.bAppend("</TD>")

        ' lWorkTime2 is -1 when gsGetResourceHTML passed no planning; 0 or more means a planning
        ' comparison.
        If lWorkTime2 >= 0 Then

            If lWorkTime2 > 0 Then

                ''''''''''''''''''''''''''''''''''    second color   '''''''''''''''''''''''''''''''''
                oStr.bAppend("<TD vAlign='bottom' height=100% >&nbsp;")
                oStr.bAppend("</TD>")
                oStr.bAppend("<TD vAlign='bottom' height=100% >")

                ' Over capacity: red, lMaxHeight − 1 tall minus 7 px for each whole capacity
                ' exceeded, rounded; with zero capacity the bar is just lMaxHeight − 1.
                If lWorkTime2 > lFreeTime Then
                    sbackgr = "background-color:red"
                    If bIsIE Then
                        sbackgr = "border-left:1px solid #660000;border-right:1px solid #FF0066;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""gray"", EndColorStr=""silver"")"
                    End If

                    If lFreeTime = 0 Then
                        lHeight = lMaxHeight - 1
                    Else
                        lHeight = lMaxHeight - 1 - glCInt(((lWorkTime2 / lFreeTime) - 1) * 7)
                    End If

                ElseIf lWorkTime2 = lFreeTime Then
                    sbackgr = "background-color:#cccccc"

                    If bIsIE Then
                        sbackgr = "border-left:1px solid #666600;border-right:1px solid #FFFF66;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""gray"", EndColorStr=""silver"")"
                    End If
                    lHeight = lMaxHeight - 8
                Else    ' workTime < FreeTime 
                    sbackgr = "background-color:silver"

                    If bIsIE Then
                        sbackgr = "border-left:1px solid #006600;border-right:1px solid #00FF66;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""gray"", EndColorStr=""silver"")"
                    End If
                    ' lFreeTime is positive here, since 0 < lWorkTime2 < lFreeTime. Example: 14400
                    ' of 28800 s with lMaxHeight 80 gives 0.5 × 72 = 36 px.
                    lHeight = glCInt((lWorkTime2 / lFreeTime) * (lMaxHeight - 8))
                End If

                oStr.bAppend("<DIV style='font-size:10px;width:35px;" & sbackgr & ";height:" & lHeight & "px'>" & gsFormatNumber(lWorkTime2 / 3600, 1) & "</DIV>")
                oStr.bAppend("</TD>")

            Else

                'negativ
                sbackgr = "border-left:1px solid #006600;border-right:1px solid #00FF66;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""gray"", EndColorStr=""silver"")"
                ' An other-plannings value of 0 shows its label above a zero-height bar.
                sbackgr = "background-Color:#dcdcdc"
                lHeight = 0
                oStr.bAppend("<TD vAlign='bottom' height=100% >")

                oStr.bAppend("<Table height=100% cellpadding=0 cellspacing=0>")
                oStr.bAppend("<TR>")
                oStr.bAppend("<TD align=left vAlign='bottom' height=100% style='font-size:10px;width:30px;'>&nbsp;" & gsFormatNumber(lWorkTime2 / 3600, 1))
                oStr.bAppend("</TD></TR>")
                oStr.bAppend("<TR><TD vAlign='bottom'>")
                oStr.bAppend("<DIV style='font-size:1px;width:35px;" & sbackgr & ";height:" & lHeight & "px'></DIV>")
                oStr.bAppend("</TD>")
                oStr.bAppend("</TR>")
                oStr.bAppend("</Table>")
                oStr.bAppend("</TD>")

            End If
        Else
            ' Without a planning, an empty column with the same nested layout and a zero-height
            ' bar takes the place of the second bar.
            oStr.bAppend("<TD vAlign='bottom' height=100% >")
            oStr.bAppend("<Table height=100% cellpadding=0 cellspacing=0>")
            oStr.bAppend("<TR>")
            oStr.bAppend("<TD align=left vAlign='bottom' height=100% style='font-size:10px;width:30px;'>&nbsp;")
            oStr.bAppend("</TD></TR>")
            oStr.bAppend("<TR><TD vAlign='bottom'>")
            oStr.bAppend("<DIV style='font-size:1px;width:35px;" & sbackgr & ";height:" & "0px'></DIV>")
            oStr.bAppend("</TD>")
            oStr.bAppend("</TR>")
            oStr.bAppend("</Table>")
            oStr.bAppend("</TD>")
            ' Turning -1 into 0 keeps the combined check lWorkTime + lWorkTime2 below from being
            ' lowered by one.
            lWorkTime2 = 0

        End If


        ''''''''''''''''''''''''''''''''''''' 1. color '''''''''''''''''''''''''''''''''''''
        oStr.bAppend("<TD vAlign='bottom' height=100% >&nbsp;")
        oStr.bAppend("</TD>")
        oStr.bAppend("<TD align=right vAlign='bottom' height=100% >")


        ' Primary work: none gives a zero-height bar, above capacity is red, equal is yellow, and
        ' below is green.
        If Not lWorkTime > 0 Then
            sbackgr = "background-Color:green"
            lHeight = 0
        Else
            If lWorkTime > lFreeTime Then

                sbackgr = "background-color:red"

                If bIsIE Then
                    sbackgr = "border-left:1px solid #660000;border-right:1px solid #FF0066;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""#FF990000"", EndColorStr=""#FFFF0000"")"
                End If

                If lFreeTime = 0 Then
                    lHeight = lMaxHeight - 1
                Else
                    ' Example: capacity 28800 s, work 36000 s and lMaxHeight 80 give a ratio of
                    ' 1.25, so the height is 80 − 1 − CInt(0.25 × 7) = 79 − 2 = 77 px.
                    lHeight = lMaxHeight - 1 - CInt(((lWorkTime / lFreeTime) - 1) * 7)
                End If

            ElseIf lWorkTime = lFreeTime Then
                sbackgr = "background-color:yellow"

                If bIsIE Then
                    sbackgr = "border-left:1px solid #666600;border-right:1px solid #FFFF66;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""#FF009900"", EndColorStr=""#FFDDFFDD"")"
                End If
                lHeight = lMaxHeight - 8

            Else    ' workTime < FreeTime 
                sbackgr = "background-color:green"
                ' Below capacity alone but over capacity with the other plannings added: the
                ' gradient style switches to red, while the flat style stays green.
                If lWorkTime + lWorkTime2 > lFreeTime Then

                    If bIsIE Then
                        sbackgr = "border-left:1px solid #660000;border-right:1px solid #FF0066;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""#FF990000"", EndColorStr=""#FFFF0000"")"
                    End If

                Else
                    If bIsIE Then
                        sbackgr = "border-left:1px solid #006600;border-right:1px solid #00FF66;filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=1, StartColorStr=""#FF009900"", EndColorStr=""#FF00FF00"")"
                    End If
                End If
                ' lFreeTime is positive here because 0 < lWorkTime < lFreeTime; 7200 of 28800 s at
                ' lMaxHeight 80 gives 18 px.
                lHeight = CInt(((lWorkTime / lFreeTime) * (lMaxHeight - 8)))
            End If
        End If

        oStr.bAppend("<DIV style='font-size:1px;width:35px;" & sbackgr & ";height:" & lHeight & "px'></DIV>")
        oStr.bAppend("</TD>")

        oStr.bAppend("<TD align=right vAlign='bottom' height=100% style='font-size:10px;width:30px;'>" & gsFormatNumber(lWorkTime / 3600, 1))

        oStr.bAppend("</TD>")
        oStr.bAppend("</TABLE>")
        ' Feeds the MaxHeight high-water mark with the primary bar's height.
        Me.MaxHeight = lHeight
        Return oStr.sString

    End Function

    ''' <summary>
    ''' Delegates to glGetWeeksOfMonth with the month and year of dt; the week view uses the result
    ''' as the month header's COLSPAN.
    ''' </summary>
    Private Function mlGetWeeksOfMonth(ByVal dt As Date) As Integer
        Return glGetWeeksOfMonth(dt.Month, Year(dt))
    End Function

    ''' <summary>
    ''' -1 selects this instance's resource.
    ''' </summary>
    Public Function gsGetSubResources(Optional ByVal lResourceID As Integer = -1) As String
        If lResourceID = -1 Then lResourceID = mlResourceID
        Return ToolFunctions.gsGetSubResources(moClientInfo, lResourceID)
    End Function

    ''' <summary>
    ''' Moves rs to the first row whose FromTime hour equals lhour and returns True, leaving the
    ''' cursor there for the caller. On a miss the loop ends at EOF. Both rewinds run only when not
    ''' at EOF, so the cursor stays there. A later call then finds nothing until the caller rewinds,
    ''' as sDayFreeTimeTableHTML does after each hour.
    ''' </summary>
    Private Function mbFindDate(ByVal rs As Recordset, ByVal lhour As Integer) As Boolean
        Dim dtFrom As Date


        If Not rs.EOF Then
            rs.MoveFirst()
        End If

        Do While Not rs.EOF
            dtFrom = rs("FromTime").dtValue
            If dtFrom.Hour = lhour Then

                mbFindDate = True
                Exit Function

            End If
            rs.MoveNext()
        Loop

        If Not rs.EOF Then
            rs.MoveFirst()
        End If

    End Function


    ''' <summary>
    ''' Steps a date by one view interval: 1 day, 7 days, 1 month or 1 year. DateAdd keeps month
    ''' steps inside the target month, so the 31st moves to the last day of a shorter month. Any
    ''' other value returns the default Date.
    ''' </summary>
    Private Function mdtIncDate(ByVal dt As Date, Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day) As Date
        Select Case lInterval
            Case ToolFunctions.wfEnumViewInterval.day
                mdtIncDate = DateAdd("d", 1, dt)
            Case ToolFunctions.wfEnumViewInterval.week
                mdtIncDate = DateAdd("d", 7, dt)
            Case ToolFunctions.wfEnumViewInterval.month
                mdtIncDate = DateAdd("m", 1, dt)
            Case ToolFunctions.wfEnumViewInterval.year
                mdtIncDate = DateAdd("yyyy", 1, dt)
        End Select
    End Function

    ''' <summary>
    ''' A simpler daily grid: the same header rows as sResourceAllocationsHTML, then one row per
    ''' tdResourcePlanningAllocation record ordered by FromTime, so one planning can take several
    ''' rows. A day cell is colored when an allocation of that planning covers the day. It is darker
    ''' blue, with a bar of MaxUsage percent of the cell height, when grsGetAvailablesOfDay reports
    ''' availability, and lighter blue without a bar otherwise. Missing bounds come from MIN/MAX of
    ''' the allocation times, without month widening.
    ''' </summary>
    Public ReadOnly Property sResourceAllocationsHTML1(ByVal oClientinfo As ClientInfo, Optional ByVal bShort As Boolean = True, Optional ByVal sMode As String = "", Optional ByVal dtStartDate As Date = Nothing, Optional ByVal dtEndDate As Date = Nothing) As String
        Get
            Dim bAllocated As Boolean
            Dim dtDate As Date
            Dim npos As Integer
            Dim lUsage As Integer
            Dim lHeight As Integer
            Dim oDay As Day
            Dim oStr As FastString
            Dim oMonth As Month
            Dim rsAlloc As Recordset
            Dim sWhere As String
            Dim sFreeColors As String = "#0099ff"
            Dim sHeight As String
            Dim sSQL As String
            Dim sWidth As String
            Dim sReservedColors As String = "#0066ff"

            sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE ResourceID=" & mlResourceID & " AND IsGroup<>-1 ORDER BY FromTime"
            rsAlloc = grsGetDBRecordsetDirect(oClientinfo, sSQL)

            oStr = New FastString
            oDay = New Day
            oMonth = New Month

            sWhere = "ResourceID=" & mlResourceID

            If dtEndDate = Nothing Then
                dtEndDate = gdtGetDBValue(oClientinfo, "MAX(ToTime)", "tdResourcePlanningAllocation", sWhere, Date.MinValue, wfEnumDataSources.wfDataSourceData)
            End If
            If dtStartDate = Nothing Then
                dtStartDate = gdtGetDBValue(oClientinfo, "MIN(FromTime)", "tdResourcePlanningAllocation", sWhere, Date.MinValue, wfEnumDataSources.wfDataSourceData)
            End If

            dtDate = dtStartDate

            If bShort Then
                sWidth = "20px"
                sHeight = "20px"
            Else
                sWidth = "80px"
                sHeight = "80px"
            End If

            oStr.bAppend("<TABLE border id='tblPlanCalendar' name='tblCalMonth' style='width:100%' cellspacing=0 cellpadding=0>" & vbCrLf)

            oStr.bAppend("<TR>")
            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            npos = 0
            Do While dtDate.Date <= dtEndDate.Date
                If Not dtDate.Month = npos Then
                    oMonth.bInit(oClientinfo, dtDate.Month, dtDate.Year)

                    oStr.bAppend("<TD id='tdDayDesc_" & dtDate.ToString & "' name='tdDayDesc_" & dtDate.ToString & "'  COLSPAN=" & IIf(npos = 0, oMonth.glDaysInMonth - dtDate.Day + 1, oMonth.glDaysInMonth) & ">")
                    oStr.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtDate))
                    oStr.bAppend("</TD>")

                    npos = dtDate.Month
                End If

                dtDate = DateAdd("d", 1, dtDate)
            Loop

            oStr.bAppend("</TR>")
            dtDate = dtStartDate

            oStr.bAppend("<TR >")
            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            Do While dtDate.Date <= dtEndDate.Date

                oStr.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtDate.ToString & "' name='tdDayID_" & dtDate.ToString & "' ")
                oStr.bAppend(" style='height:" & sHeight & ";width:" & sWidth & "'")
                oStr.bAppend(" >" & IIf(Len(gsCStr(dtDate.Day)) = 1, "0" & gsCStr(dtDate.Day), gsCStr(dtDate.Day)))
                oStr.bAppend("</TD>")

                dtDate = DateAdd("d", 1, dtDate)
            Loop

            oStr.bAppend("</TR>")
            dtDate = dtStartDate

            oStr.bAppend("<TR>")
            oStr.bAppend("<TD>")
            oStr.bAppend("</TD>")

            Do While dtDate.Date <= dtEndDate.Date

                oDay.bInit(oClientinfo, dtDate, "")
                oDay.DisplayMode = "Weekend"
                oStr.bAppend("<TD  BGCOLOR=" & oDay.sDayColor(oClientinfo, False, -1) & " id='tdMonthDesc_" & dtDate.ToString & "' name='tdMonthDesc_" & dtDate.ToString & "'>")

                oStr.bAppend(gsGetDayDesc(oClientinfo, 0, True, dtDate))
                oStr.bAppend("</TD>")

                dtDate = DateAdd("d", 1, dtDate)
            Loop

            oStr.bAppend("</TR>")
            dtDate = dtStartDate

            Do While Not rsAlloc.EOF

                oStr.bAppend("<TR>")
                oStr.bAppend("<TD id='tdName_" & mlResourceID & "' name='tdTime_" & mlResourceID & "'><nobr>")
                oStr.bAppend(System.Net.WebUtility.HtmlEncode(gsGetDBValue(oClientinfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & rsAlloc("PlanningID").sValue, "", wfEnumDataSources.wfDataSourceData)))
                oStr.bAppend("</nobr></TD>")

                Do While dtDate.Date <= dtEndDate.Date

                    oDay.moDate = dtDate

                    oStr.bAppend("<TD valign=bottom id='tdTime_" & mlResourceID & "_" & dtDate.ToString & "' name='tdTime_" & mlResourceID & "_" & dtDate.ToString & "'")
                    oStr.bAppend(" style='height:" & sHeight & ";width:" & sWidth & "' ")
                    oStr.bAppend(" 1onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                    oStr.bAppend(" style='cursor:default' ")

                    ' Covering means FromTime ≤ dtDate and ToTime ≥ dtDate minus one day, compared
                    ' as date-times.
                    sWhere = " PlanningID=" & rsAlloc("PlanningID").sValue & "  AND ResourceID=" & mlResourceID & "  AND FromTime <=" & gsDateTime2Sql(dtDate) & "  AND ToTime >=" & gsDateTime2Sql(DateAdd("d", -1, dtDate))

                    If gbDBExists(oClientinfo, "ResourceID", "tdResourcePlanningAllocation", sWhere, wfEnumDataSources.wfDataSourceData) Then
                        ' The record's MaxUsage is passed as the utilization string, so
                        ' availability is checked at that record's usage.
                        If grsGetAvailablesOfDay(oClientinfo, rsAlloc("ResourceID").lValue, dtDate, rsAlloc("MaxUsage").sValue, True, True, -1, False).RecordCount > 0 Then
                            oStr.bAppend(" BGCOLOR='" & sReservedColors & "' " & vbCrLf)
                            bAllocated = True
                        Else
                            oStr.bAppend(" BGCOLOR='" & sFreeColors & "' " & vbCrLf)
                        End If
                    End If

                    oStr.bAppend(">" & vbCrLf)

                    If bAllocated Then
                        lUsage = rsAlloc("MaxUsage").lValue
                        ' Example: bShort gives sHeight "20px", Val reads 20, and MaxUsage 50
                        ' yields a 10 px bar.
                        lHeight = glCInt(glCInt(Val(sHeight)) * (lUsage / 100))
                        oStr.bAppend("<table style='height:" & lHeight.ToString & "px; background-color:" & sUtilizationColor & "'><tr><td></td></tr></table>")
                    End If

                    oStr.bAppend("</TD>" & vbCrLf)
                    ' Reset so the next day's bar depends only on its own check.
                    bAllocated = False

                    dtDate = DateAdd("d", 1, dtDate)
                Loop

                oStr.bAppend("</TR>" & vbCrLf)

                rsAlloc.MoveNext()
                dtDate = dtStartDate
            Loop

            oStr.bAppend("</TABLE>" & vbCrLf)
            sResourceAllocationsHTML1 = oStr.sString

            oStr = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Performs the same lookup as sUnit, but goes through lResourceTypeID and has no error
    ''' handler; an empty or missing unit returns an empty string.
    ''' </summary>
    Public ReadOnly Property sTimeUnit() As String
        Get
            Dim sWhere As String
            sWhere = "ResourceTypeID=" & lResourceTypeID
            sTimeUnit = gsGetDBValue(moClientInfo, "Unit", "tdResourceTypes", sWhere, "", wfEnumDataSources.wfDataSourceData)
            If Not sTimeUnit = "" Then
                Exit Property
            End If

            sTimeUnit = ""

        End Get
    End Property


    ''' <summary>
    ''' Converts an amount using the tdTimeUnits row named by sTimeUnit: IsDivide -1 divides by
    ''' UnitFactor, and any other value multiplies. Example: UnitFactor 60 with IsDivide -1 turns
    ''' 120 into 2, while IsDivide 0 makes it 7200. Without a matching row the amount is returned
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property dAmountInBaseUnit(ByVal dAmountGiven As Decimal) As Decimal
        Get
            dAmountInBaseUnit = dAmountGiven

            Dim rs As Recordset
            rs = grsGetDBRecordsetDirect(moClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & gs2Sql(sTimeUnit))

            If rs.EOF Then
                Exit Property
            End If

            If rs("IsDivide").lValue = -1 Then

                dAmountInBaseUnit = dAmountInBaseUnit / rs("UnitFactor").lValue
            Else
                dAmountInBaseUnit = dAmountInBaseUnit * rs("UnitFactor").lValue
            End If
            rs.Close()

        End Get
    End Property

    ''' <summary>
    ''' Leaves the instance unbound; call bInit before members that use the resource ID or client
    ''' context.
    ''' </summary>
    Public Sub New()
        MyBase.New()


    End Sub

    ''' <summary>
    ''' Returns the resource linked to an employee through EntityName 'Employees' and EntityID,
    ''' creating one when none exists; a zero lEmployeeID returns 0. For an existing resource, a
    ''' zero lEmployeeTimeModelID is replaced by the employee's EmployeeTimeModelID, and a non-zero
    ''' value that differs from the stored TimeModelID updates the row. A new resource receives
    ''' lEmployeeTimeModelID as passed, without that lookup.
    ''' </summary>
    Public Shared Function glGetEmployeeResource(ByVal oClientInfo As ClientInfo, ByVal lEmployeeID As Integer, ByVal sResourceDesc As String, ByVal lEmployeeTimeModelID As Integer) As Integer
        Dim lResourceID As Integer
        Dim rs As Recordset
        Dim sSql As String

        If lEmployeeID = Nothing Then
            Return Nothing
        Else

            sSql = "SELECT ResourceID,TimeModelID FROM tdResources WHERE EntityName ='Employees' AND EntityID=" & lEmployeeID
            rs = grsGetDBRecordsetDirect(oClientInfo, sSql)

            If rs.EOF Then
                Dim oResource As New Resource
                lResourceID = oResource.glCreateResource(oClientInfo, 99, sResourceDesc, lEmployeeTimeModelID, 0, "Employees", lEmployeeID, False)
            Else
                ' rs(0) and rs(1) follow the SELECT order: ResourceID, then TimeModelID.
                lResourceID = rs(0).lValue


                If lEmployeeTimeModelID = Nothing Then
                    lEmployeeTimeModelID = glGetDBValue(oClientInfo, "EmployeeTimeModelID", "tdEmployees", "EmployeeID=" & lEmployeeID, 0, wfEnumDataSources.wfDataSourceData)
                End If


                If Not lEmployeeTimeModelID = Nothing Then
                    If Not lEmployeeTimeModelID = rs(1).lValue Then
                        glDBUpdate(oClientInfo, "tdResources", "TimeModelID=" & lEmployeeTimeModelID, "ResourceID=" & lResourceID)
                    End If
                End If

            End If
            Return lResourceID
        End If

    End Function


End Class
