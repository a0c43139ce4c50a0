' Derives the free working time of a time model from its rows in tdTimeModelEntries. Each row is
' an available (-1) or unavailable (0) time span, tied to a weekday number or to a specific date.
' grsGetAvailablesOfTimeModelDay reads both kinds for one day, subtracts the unavailable spans
' from the available ones, and returns the remaining spans as time-of-day values.
' gdGetAvailablesOfTimeModel calls it for weekdays 1 to 7 and turns the summed spans into hours.
' gbTimeConflict checks one weekday entry for overlap against entries of the opposite kind in the
' same model.
Imports System.Text
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Class TimeModel

#Region "Calculation of available via time model"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Calculates how many hours are available in all days of one week
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Shared Function gdGetAvailablesOfTimeModel(ByVal oClientInfo As ClientInfo,
                                                      ByVal lTimeModelID As Integer,
                                                      Optional ByVal bCheckSpecialDayes As Boolean = True) As Decimal
        ' Holds the running total in seconds across all seven days; a VB Integer starts at zero.
        Dim lAmount As Int32
        Dim oRS As Recordset
        Dim lDay As Int32

        For lDay = 1 To 7
            ' Each call passes no date and always checks special days; the recordset returned for
            ' the day is closed here once it has been summed.
            oRS = grsGetAvailablesOfTimeModelDay(oClientInfo, lTimeModelID, lDay, Nothing, True)
            While Not oRS.EOF
                ' The spans hold only time-of-day values, so DateDiff in seconds gives their
                ' length; for example 08:00-12:00 gives 14400.
                lAmount = lAmount + DateDiff("s", oRS("FromTime").dtValue, oRS("ToTime").dtValue)
                oRS.MoveNext()
            End While
            oRS.Close()

        Next

        ' Converts seconds to hours: 08:00-12:00 and 13:00-17:00 on five days give 144000 s, and
        ' 144000/3600 = 40.
        Return gcCCur(lAmount / 60 / 60)

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Calculates the given weekday of a timemodel how many hours are available in the 
    ''' time model.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Shared Function grsGetAvailablesOfTimeModelDay(ByVal oClientInfo As ClientInfo,
                                                          ByVal lTimeModelID As Integer,
                                                          Optional ByVal IsDay As Int32 = -1,
                                                          Optional ByVal dtDateGiven As Date = Nothing,
                                                          Optional ByVal bCheckSpecialDayes As Boolean = True) As Recordset

        Dim bChanged As Boolean

        Dim rsAvailables As Recordset
        Dim rsUnavailables As Recordset
        Dim rsAvailableTemp As Recordset
        Dim rsUnavailableTemp As Recordset
        ' A missing date (Nothing) becomes the default Date, and that value still goes into the
        ' IsDate filters below.
        Dim dtDate As Date = dtDateGiven.Date
        Dim lDayNo As Int32 = 10
        Dim lMaxDayNo As Int32 = 100
        Dim lPos As Int32
        Dim dtDummy As Date

        'read all available entries
        If bCheckSpecialDayes Then
            ' Available=-1 follows the VB convention that True is -1. With bCheckSpecialDayes,
            ' rows for the weekday and rows for the exact date are both read. Ordering by
            ' FromTime, ToTime lets the subtraction walk the spans in sequence.
            rsAvailables = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lTimeModelID & " AND Available=-1 AND (IsDay=" & IsDay & " OR IsDate=" & gsDate2Sql(dtDate) & " ) ORDER BY FromTime,ToTime ")
        Else
            rsAvailables = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lTimeModelID & " AND Available=-1 AND IsDay=" & IsDay & " ORDER BY FromTime,ToTime ")

        End If
        'clean up the recordset
        Call gGetCleanTimeModelEntries(oClientInfo, rsAvailables)
        'set the first record active
        rsAvailables.MoveFirst()

        'read all unavailable entries
        rsUnavailables = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE Available=0 AND TimeModelID=" & lTimeModelID _
                                                              & IIf(bCheckSpecialDayes, " AND ( IsDay=" & IsDay & " OR IsDate=" & gsDate2Sql(dtDate) & ")", " AND IsDay=" & IsDay) & " ORDER BY FromTime,ToTime ")
        'clean up the recordset
        Call gGetCleanTimeModelEntries(oClientInfo, rsUnavailables)
        'set the first record active
        rsUnavailables.MoveFirst()

        ' WHERE 0=1 returns no rows but gives empty recordsets with the table's columns;
        ' rsAvailableTemp collects the result records.
        rsAvailableTemp = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE 0=1")
        rsUnavailableTemp = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries WHERE 0=1")

        While Not rsAvailables.EOF

            If rsUnavailables.EOF Then
                mAddRecord(rsAvailables, rsAvailableTemp)
            Else
                ' lPos is never reset, so the limit of lMaxDayNo (100) passes holds for the whole
                ' call. Once it is reached, the inner loop is skipped and each later available
                ' entry is added as read.
                While Not (rsUnavailables.EOF Or lPos > lMaxDayNo)

                    lPos = lPos + 1

                    If rsAvailables.EOF Then
                        Exit While
                    End If

                    'Alle Zeiteinträge welche am selben Tag um 12:00 Uhr Nachts sind
                    'werden bis 23:59:59 Uhr verlängert.
                    If rsUnavailables("ToTime").dtTimeValue = gdtTime(CDate("12:00:00 AM")) Then
                        rsUnavailables("ToTime").Value = gdtTime(CDate("23:59:59"))
                    End If
                    If rsUnavailables("FromTime").dtTimeValue < gdtTime(CDate("12:00:00 AM")) And rsUnavailables("ToTime").dtTimeValue >= gdtTime(CDate("12:00:00 AM")) Then
                        rsUnavailables("ToTime").Value = gdtTime(CDate("23:59:59"))
                    End If
                    ' A zero-length unavailable span removes nothing, so it is passed over. Only
                    ' one such entry is skipped per pass, and reaching the end of the list ends
                    ' the pass.
                    If rsUnavailables("FromTime").dtTimeValue = rsUnavailables("ToTime").dtTimeValue And Not rsUnavailables.EOF Then
                        rsUnavailables.MoveNext()
                    End If

                    If rsUnavailables.EOF Then
                        Exit While
                    End If

                    ' Set on every real comparison so that the unavailable cursor advances
                    ' afterwards; only the fully-covered case below clears it.
                    bChanged = True

                    ' call adds record
                    If rsUnavailables("FromTime").dtValue >= rsAvailables("FromTime").dtValue _
                        And rsUnavailables("ToTime").dtValue <= rsAvailables("ToTime").dtValue Then
                        ' The unavailable period lies inside the available one, so the
                        ' available one is split. For 08:00-17:00 minus 12:00-13:00,
                        ' 08:00-12:00 goes to the result. The record is then changed to
                        ' 13:00-17:00 in its place in rsAvailables, where it is checked against
                        ' the next unavailable entries and the available entries after it follow.
                        mAddRecord(rsAvailables, rsAvailableTemp)
                        rsAvailableTemp("ToTime").Value = rsUnavailables("FromTime").dtValue
                        rsAvailables("FromTime").Value = rsUnavailables("ToTime").dtValue

                    Else
                        If rsUnavailables("FromTime").dtValue < rsAvailables("FromTime").dtValue _
                                And rsUnavailables("ToTime").dtValue > rsAvailables("FromTime").dtValue _
                                And rsUnavailables("ToTime").dtValue < rsAvailables("ToTime").dtValue Then
                            ' The unavailable span overlaps the start, so the available span now
                            ' begins 1 ms after it ends; for example 08:00-17:00 minus 07:00-09:00
                            ' leaves 09:00:00.001-17:00.
                            rsAvailables("FromTime").Value = rsUnavailables("ToTime").dtValue.AddMilliseconds(1)

                        ElseIf rsUnavailables("FromTime").dtValue < rsAvailables("ToTime").dtValue _
                                And rsUnavailables("FromTime").dtValue > rsAvailables("FromTime").dtValue _
                                And rsUnavailables("ToTime").dtValue > rsAvailables("ToTime").dtValue Then
                            ' The unavailable span overlaps the end, so the available span stops 1
                            ' ms before it begins; for example 08:00-17:00 minus 16:00-18:00
                            ' leaves 08:00-15:59:59.999.
                            rsAvailables("ToTime").Value = rsUnavailables("FromTime").dtValue.AddMilliseconds(-1)

                        ElseIf rsUnavailables("FromTime").dtValue < rsAvailables("FromTime").dtValue _
                                And rsUnavailables("ToTime").dtValue > rsAvailables("ToTime").dtValue Then
                            ' The available period is fully covered, so it is dropped and the
                            ' next available entry takes its place. The unavailable entries are
                            ' scanned again from the start, and bChanged is cleared so none is
                            ' skipped.
                            rsAvailables.DeletePos()
                            rsUnavailables.MoveFirst()
                            bChanged = False

                        ElseIf rsUnavailables("ToTime").dtValue < rsAvailables("FromTime").dtValue _
                                Or rsUnavailables("FromTime").dtValue > rsAvailables("ToTime").dtValue Then
                        End If

                        'check if the first available entry has changed
                        If bChanged Then
                            rsUnavailables.MoveNext()
                        End If
                    End If

                End While

                ' Whatever remains of the current available span after all unavailable entries is
                ' appended to the result. The next available span is then tested against the full
                ' unavailable list.
                mAddRecord(rsAvailables, rsAvailableTemp)
                'Set unavailable to the first record
                rsUnavailables.MoveFirst()
            End If

            'Move to the next available element.
            If Not rsAvailables.EOF Then
                rsAvailables.MoveNext()
            End If

        End While

        rsAvailableTemp.MoveFirst()

        While Not rsAvailableTemp.EOF
            'Remove all date
            rsAvailableTemp("FromTime").Value = rsAvailableTemp("FromTime").dtTimeValue
            rsAvailableTemp("ToTime").Value = rsAvailableTemp("ToTime").dtTimeValue
            rsAvailableTemp.MoveNext()
        End While

        rsAvailableTemp.MoveFirst()

        'return the recordset
        grsGetAvailablesOfTimeModelDay = rsAvailableTemp

        ' The result recordset stays open because it goes to the caller, which closes it as
        ' gdGetAvailablesOfTimeModel does.
        rsUnavailableTemp.Close()
        rsUnavailables.Close()
        rsAvailables.Close()

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Checks whether time availability entry conflicts with any other in 
    ''' the same timemodel.
    ''' Overlapping unavailability is allowed.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Shared Function gbTimeConflict(ByVal oClientInfo As ClientInfo,
                                          ByVal lTimeModelEntryID As Integer) As Boolean
        Dim lTimeModelID, lIsDay As Integer
        Dim dtFromTime, dtToTime As Date
        Dim bAvailable As Boolean
        Dim strSelectWhereIf As StringBuilder

        Dim oQP As New QueryParams("TimeModelEntryID", lTimeModelEntryID)
        ' Only weekday entries (IsDay>0) are loaded. A date-bound entry or an unknown ID leaves
        ' oRs empty, and the function then returns False, the default a Boolean function gives
        ' when it reaches its end without Return.
        Dim oRs As Recordset = grsGetDBRecordsetPQ(oClientInfo, "TimeModelID,IsDay,Available,FromTime,ToTime", "tdTimeModelEntries",
                                                   "IsDay>0 AND TimeModelEntryID=@TimeModelEntryID", oQP, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not oRs.EOF Then
            dtFromTime = oRs("FromTime").dtValue
            dtToTime = oRs("ToTime").dtValue
            ' Comparing with Nothing here means comparing with the default Date, so both times
            ' must be set and the span must run forwards; otherwise the result is also False.
            If dtFromTime > Nothing AndAlso dtToTime > Nothing AndAlso dtFromTime < dtToTime Then

                lTimeModelID = oRs("TimeModelID").lValue
                bAvailable = oRs("Available").bValue
                lIsDay = oRs("IsDay").lValue
                oQP.AddParamDateTime("FromTime", dtFromTime)
                oQP.AddParamDateTime("ToTime", dtToTime)
                ' The search targets entries of the opposite kind: an available entry is checked
                ' against unavailable ones and the other way round, so two entries of the same
                ' kind may overlap.
                If bAvailable Then
                    oQP.AddParamInt("Available", 0)
                Else
                    oQP.AddParamInt("Available", -1)
                End If
                oQP.AddParamInt("IsDay", lIsDay)
                oQP.AddParamInt("TimeModelID", lTimeModelID)

                strSelectWhereIf = New StringBuilder("TimeModelEntryID<>@TimeModelEntryID AND TimeModelID=@TimeModelID AND IsDay=@IsDay")
                strSelectWhereIf.Append(" AND Available=@Available")
                ' Three overlap tests follow: the other entry starts strictly inside, ends
                ' strictly inside, or encloses this span. For 08:00-12:00, another entry of
                ' 10:00-14:00 conflicts, while 12:00-13:00 only touches the end and does not.
                strSelectWhereIf.Append((" AND ((FromTime > @FromTime AND FromTime < @ToTime)"))
                strSelectWhereIf.Append((" OR (ToTime > @FromTime AND ToTime < @ToTime)"))
                strSelectWhereIf.Append((" OR (FromTime <= @FromTime AND ToTime >= @ToTime))"))

                ' Returns True as soon as one other entry matches the conditions.
                Return gbDBExistsPQ(oClientInfo, "1", "tdTimeModelEntries", strSelectWhereIf.ToString, oQP, PublicEnums.wfEnumDataSources.wfDataSourceData)

            End If
        End If

    End Function

#End Region

End Class
