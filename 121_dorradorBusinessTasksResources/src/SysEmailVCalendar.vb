Imports System.Collections.Generic
Imports System.Text
Imports dorrador.Sys.Data

' The vCalendar (iCalendar) invitation that resource planning mails to attendees; the program's
' dorrador.Sys.Email holds no such class.
Namespace Global.dorrador.Sys.Email

    Public Class VCalendarHelper
        ''' <summary>
        ''' Selects the METHOD line in ToString; CANCEL also marks each event STATUS:CANCELLED, and
        ''' any other value is written as REQUEST.
        ''' </summary>
        Public Enum wfMethod
            Request = 0
            CANCEL = 1
        End Enum
    End Class

    Public Class Attendee
        Public Email As String = ""
        ''' <summary>
        ''' Written as RSVP=TRUE or RSVP=FALSE on the event's ATTENDEE line.
        ''' </summary>
        Public RSVP As Boolean
    End Class

    Public Class VCalendarEvent
        Public Uid As String = ""
        Public Summary As String = ""
        Public DtStart As Date
        Public DtEnd As Date
        ''' <summary>
        ''' Emitted as SEQUENCE; gbInitFromPlanning leaves it at 0 and the attendee list empty, so
        ''' callers set both.
        ''' </summary>
        Public Sequence As Integer
        Public Attendees As New List(Of Attendee)
    End Class

    Public Class VCalendar
        Private moClientInfo As ClientInfo
        Public CalendarEvents As New List(Of VCalendarEvent)

        Public Sub New(ByVal oClientInfo As ClientInfo)
            moClientInfo = oClientInfo
        End Sub

        ' One event with the times of the planning allocation (or of the whole planning).
        Public Function gbInitFromPlanning(ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer) As Boolean
            Dim oEvent As New VCalendarEvent
            ' The UID depends only on the two ids, so building again for the same allocation
            ' repeats it; for example, planning 12 with allocation id 0 gives planning-12-0.
            oEvent.Uid = "planning-" & lPlanningID & "-" & lPlanningAllocationID
            oEvent.Summary = DataMethods.gsGetDBValue(moClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & lPlanningID, "")
            If lPlanningAllocationID > 0 Then
                ' A missing row leaves Date.MinValue in the times, and the function still returns
                ' True.
                oEvent.DtStart = DataMethods.gdtGetDBValue(moClientInfo, "FromTime", "tdResourcePlanningAllocation", "PlanningAllocationID=" & lPlanningAllocationID, Date.MinValue)
                oEvent.DtEnd = DataMethods.gdtGetDBValue(moClientInfo, "ToTime", "tdResourcePlanningAllocation", "PlanningAllocationID=" & lPlanningAllocationID, Date.MinValue)
            Else
                oEvent.DtStart = DataMethods.gdtGetDBValue(moClientInfo, "StartTime", "tdResourcePlannings", "PlanningID=" & lPlanningID, Date.MinValue)
                oEvent.DtEnd = DataMethods.gdtGetDBValue(moClientInfo, "EndTime", "tdResourcePlannings", "PlanningID=" & lPlanningID, Date.MinValue)
            End If
            ' Any earlier events are discarded, so the calendar holds exactly this one event.
            CalendarEvents.Clear()
            CalendarEvents.Add(oEvent)
            Return True
        End Function

        ''' <summary>
        ''' Overloads rather than overrides, so the parameterless Object.ToString is unchanged;
        ''' every line ends with CRLF as iCalendar requires.
        ''' </summary>
        Public Overloads Function ToString(ByVal lMethod As VCalendarHelper.wfMethod) As String
            Dim sb As New StringBuilder
            sb.Append("BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:-//Resources//Planning//EN" & vbCrLf)
            sb.Append("METHOD:" & If(lMethod = VCalendarHelper.wfMethod.CANCEL, "CANCEL", "REQUEST") & vbCrLf)
            For Each oEvent As VCalendarEvent In CalendarEvents
                sb.Append("BEGIN:VEVENT" & vbCrLf & "UID:" & oEvent.Uid & vbCrLf & "SEQUENCE:" & oEvent.Sequence & vbCrLf)
                ' ToUniversalTime treats Local and Unspecified values as local time, and the
                ' trailing Z marks the result as UTC; for example, 09:00 local at UTC+1 becomes
                ' T080000Z.
                sb.Append("DTSTART:" & oEvent.DtStart.ToUniversalTime.ToString("yyyyMMdd'T'HHmmss'Z'") & vbCrLf)
                sb.Append("DTEND:" & oEvent.DtEnd.ToUniversalTime.ToString("yyyyMMdd'T'HHmmss'Z'") & vbCrLf)
                sb.Append("SUMMARY:" & oEvent.Summary & vbCrLf)
                If lMethod = VCalendarHelper.wfMethod.CANCEL Then sb.Append("STATUS:CANCELLED" & vbCrLf)
                ' One ATTENDEE line per entry, in list order; an empty list writes none.
                For Each oAttendee As Attendee In oEvent.Attendees
                    sb.Append("ATTENDEE;RSVP=" & If(oAttendee.RSVP, "TRUE", "FALSE") & ":mailto:" & oAttendee.Email & vbCrLf)
                Next
                sb.Append("END:VEVENT" & vbCrLf)
            Next
            sb.Append("END:VCALENDAR" & vbCrLf)
            Return sb.ToString()
        End Function
    End Class

End Namespace
