' Time-management helpers for resources: they expand resource member hierarchies, tidy recordsets
' of time-model or calendar intervals, export and import time models as XML, check availability at
' a given moment, and pick a resource from a group by its planning date. All methods are shared
' and keep no state of their own, and the database access goes through the passed client info. The
' cleanup routines work on a recordset cursor passed ByRef and recurse row by row, so the caller
' decides the row order. gsGetTimeModelXML writes the element layout that glImportTimeModelXML
' reads. The group scoring functions call gdtGetPlanningDate for each resource and report dates
' back through ByRef parameters as well as the returned resource ID.
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools.FileSystem
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.FastString

Partial Public Class ToolFunctions

#Region " Time Mangement"


  ''' <summary>
  ''' Returns the member IDs of the resource and then, recursively, those of each member's own
  ''' members, depth first, with ";" after each ID. Example: if resource 1 has members 2 and 3 and
  ''' resource 2 has member 4, the result is "2;4;3;". A resource without members yields "", and
  ''' each visited resource costs one query.
  ''' </summary>
  Public Shared Function gsGetSubResources(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer) As String
    Dim sResult As String = ""
    Dim rs As Recordset
    Dim sSQL As String
    sSQL = " SELECT ResourceMemberID from tdResourceMembers WHERE ResourceID=" & lResourceID
    rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)
    While Not rs.EOF
      ' The member's own sub-tree is appended right after its ID, before the next sibling row is
      ' read.
      sResult = sResult & rs.Item("ResourceMemberID").sValue & ";" & gsGetSubResources(oClientinfo, rs.Item("ResourceMemberID").lValue)
      rs.MoveNext()
    End While
    rs.Close()

    Return sResult
  End Function


  ''' <summary>
  ''' Adds a Record to a Recordset (fastest Method)
  ''' </summary>
  Public Shared Sub mAddRecord(ByRef rsSource As Recordset, ByRef rsDest As Recordset)
    Dim fld As Field

    ' Copies the current source row into a new destination row, matching columns by name, so the
    ' destination needs a column for every source field name. The source cursor is not moved, and
    ' nothing is added when the source is at EOF.
    If rsSource.EOF Then
      Exit Sub

    End If

    rsDest.addNew()
    For Each fld In rsSource.Fields
      rsDest.Item(fld.Name).Value = fld.Value
    Next fld
  End Sub

  ''' <summary>
  ''' Merges overlapping time intervals in place, starting at the current row. The current row's
  ''' ToTime is compared with the next row's FromTime, and an overlapping next row is either folded
  ''' into the current one or deleted. Only neighbouring rows are compared, so overlaps are found
  ''' reliably only when the rows are ordered by FromTime. Example: 08:00–12:00 followed by
  ''' 11:00–14:00 becomes one row 08:00–14:00, while 08:00–12:00 followed by 09:00–10:00 just loses
  ''' the second row.
  ''' </summary>
  Public Shared Sub gGetCleanTimeModelEntries(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef rs As Recordset)
    Dim LastTo As Date
    If Not rs.EOF Then
      LastTo = rs.Item("ToTime").dtValue
      rs.MoveNext()
    End If
    If Not rs.EOF Then


      ' Because the test uses >=, touching intervals count as overlapping, so 08:00–12:00 and
      ' 12:00–13:00 merge into 08:00–13:00.
      If LastTo >= rs.Item("FromTime").dtValue Then
        'Bereinigung
        Dim newTo As Date = rs.Item("ToTime").dtValue
        If newTo > LastTo Then
          'Bereinigung des Range
          rs.MovePrevious()
          rs.Item("ToTime").Value = newTo
          If Not rs.EOF Then rs.MoveNext()

          rs.Delete()
        Else
          'already included
          rs.Delete()
        End If

      Else

      End If
      ' Recursion continues with the row now under the cursor as the new reference, one call level
      ' per row, until EOF.
      If Not rs.EOF Then
        gGetCleanTimeModelEntries(oClientInfo, rs)
      End If

    Else

    End If


  End Sub

  ''' <summary>
  ''' Follows the same pattern for calendar allocations on AllocFrom and AllocTo, but the overlap
  ''' test compares the starts of the two rows. A following row is merged only when its AllocFrom is
  ''' not later than the previous row's AllocFrom. The previous row's AllocTo then takes the
  ''' following row's AllocTo when that lies after the previous start. Example: 09:00–10:00 followed
  ''' by 09:00–12:00 leaves one row 09:00–12:00.
  ''' </summary>
  Public Shared Sub gGetCleanCalendarEntries(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef rs As Recordset)
    Dim LastFrom As Date
    If Not rs.EOF Then
      LastFrom = rs.Item("AllocFrom").dtValue
      rs.MoveNext()
    End If
    If Not rs.EOF Then


      If LastFrom >= rs.Item("AllocFrom").dtValue Then
        'Bereinigung
        Dim newTo As Date = rs.Item("AllocTo").dtValue
        If newTo > LastFrom Then
          'Bereinigung des Range
          rs.MovePrevious()
          rs.Item("AllocTo").Value = newTo
          rs.MoveNext()
          rs.Delete()
        Else
          'already included
          rs.Delete()
        End If
      Else
      End If
      ' Each further row adds one recursion level, with the row under the cursor taken as the next
      ' reference.
      If Not rs.EOF Then
        gGetCleanCalendarEntries(oClientInfo, rs)
      End If
    Else

    End If

  End Sub

  ''' <summary>
  ''' Deletes every zero-length interval, where FromTime equals ToTime, from the current position to
  ''' EOF, then rewinds to the first row for the caller. The cursor is moved on explicitly only past
  ''' kept rows; after a Delete, the loop tests whatever row the recordset then stands on. The
  ''' result is always True.
  ''' </summary>
  Public Shared Function gbKillEmptyTimeIntervals(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef rs As Recordset) As Boolean
    While Not rs.EOF
      If (rs.Item("FromTime").dtValue = rs.Item("ToTime").dtValue) Then
        rs.Delete()
      Else
        rs.MoveNext()

      End If
    End While
    rs.MoveFirst()

    Return True
  End Function
#End Region


  ''' <summary>
  ''' Serialises one time model as XML. A TimeModel element holds the ID and the escaped
  ''' description, then a TimeModelEntries list with one child element per column of each entry row,
  ''' then a TimeModelEntryReasons list with the reasons those entries reference. Element names are
  ''' taken unchanged from the column names, and only the values go through SecurityElement.Escape.
  ''' </summary>
  Public Shared Function gsGetTimeModelXML(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lTimeModelID As Integer) As String
    Dim fld As Field
    Dim oFastString As New Sys.Tools.FastString
    Dim rs As Recordset
    Dim sSQL As String
    Dim lCounter As Integer
    sSQL = " SELECT * from tdTimeModels WHERE " & _
           " tdTimeModels.TimeModelID=" & lTimeModelID

    rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)

    oFastString.bAppend("<TimeModel>")

    oFastString.bAppend("<TimeModelID>")
    oFastString.bAppend(Sys.Tools.DataTypeFunctions.gsCStr(lTimeModelID))
    oFastString.bAppend("</TimeModelID>")

    oFastString.bAppend("<TimeModelDesc>")
    oFastString.bAppend(Global.System.Security.SecurityElement.Escape(rs.Item("TimeModelDesc").sValue))
    oFastString.bAppend("</TimeModelDesc>")

    rs.Close()

    sSQL = " SELECT * from tdTimeModelEntries WHERE " & _
              " TimeModelID=" & lTimeModelID
    rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)

    oFastString.bAppend("<TimeModelEntries>")
    While Not rs.EOF

      oFastString.bAppend("<TimeModelEntry>")
      ' Every column is written, IDs included, so the element set follows the table layout rather
      ' than a fixed list.
      For lCounter = 0 To rs.Fields.Count - 1
        fld = rs.Fields(lCounter)
        oFastString.bAppend("<" & fld.Name & ">")
        oFastString.bAppend(Global.System.Security.SecurityElement.Escape(DataTypeFunctions.gsCStr(fld.sValue)))
        oFastString.bAppend("</" & fld.Name & ">")
      Next
      oFastString.bAppend("</TimeModelEntry>")
      rs.MoveNext()
    End While
    rs.Close()
    oFastString.bAppend("</TimeModelEntries>")

    ' The subquery limits the reasons to those used by this model's entries, so a reason shared by
    ' many entries is still written once.
    sSQL = " SELECT * from tdTimeModelEntryReasons WHERE " & _
           " ReasonID IN (SELECT ReasonID FROM tdTimeModelEntries WHERE " & _
           " TimeModelID=" & lTimeModelID & ") "
    oFastString.bAppend("<TimeModelEntryReasons>")
    rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)
    While Not rs.EOF

      oFastString.bAppend("<TimeModelEntryReason>")
      For lCounter = 0 To rs.Fields.Count - 1
        fld = rs.Fields(lCounter)
        oFastString.bAppend("<" & fld.Name & ">")
        oFastString.bAppend(Global.System.Security.SecurityElement.Escape(DataTypeFunctions.gsCStr(fld.sValue)))
        oFastString.bAppend("</" & fld.Name & ">")
      Next
      oFastString.bAppend("</TimeModelEntryReason>")
      rs.MoveNext()
    End While
    rs.Close()
    oFastString.bAppend("</TimeModelEntryReasons>")

    oFastString.bAppend("</TimeModel>")

    Return oFastString.sString
  End Function


  ''' <summary>
  ''' Creates a new time model from XML in the layout produced by gsGetTimeModelXML and returns its
  ''' new ID. It returns 0 when the XML does not load or when any step throws, and the exception is
  ''' only logged. The model and entry IDs are newly allocated with glGetNextRecordID, so those IDs
  ''' in the XML are not used. Inserts that ran before an error stay in place, because no rollback
  ''' is done here.
  ''' </summary>
  Public Shared Function glImportTimeModelXML(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal sXML As String) As Integer
    Dim xmlDoc As New XmlDocument

    Try
      If Not xmlDoc.loadXML(sXML) Then
        Return 0

      End If

      Dim lTimeModelID As Integer = RecordID.glGetNextRecordID(oClientinfo, "tdTimeModels")
      Dim sSQL As String
      sSQL = " INSERT INTO tdTimeModels (TimeModelID,TimeModelDesc) VALUES ( " & _
             lTimeModelID & "," & DataTools.gsStr2Sql(xmlDoc.selectSingleNode("//TimeModelDesc").text) & " ) "
      DataMethods2.glDBExecute(oClientinfo, sSQL)

      Dim xmlEntry As XmlNode
      Dim lReasonID As Integer
      Dim rs As Recordset
      Dim sReasonSQL As String
      For Each xmlEntry In xmlDoc.selectNodes("//TimeModelEntry")

        ' The ReasonID is left as the $ReasonID$ marker because it is only known after the reason
        ' lookup below.
        sSQL = " INSERT INTO tdTimeModelEntries " & _
                " (TimeModelEntryID,TimeModelID,TimeModelEntryDesc,IsDate,IsDay,FromTime,ToTime, " & _
                "  DayDesc,IsWorkingDay,IsHighDay,IsNonWorkingDay,IsBreakTime,Available,ReasonID) " & _
               "VALUES ( " & _
               RecordID.glGetNextRecordID(oClientinfo, "tdTimeModelEntries") & "," & _
               lTimeModelID & "," & _
             DataTools.gsStr2Sql(xmlEntry.selectSingleNode("TimeModelEntryDesc").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsDate").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsDay").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("FromTime").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("ToTime").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("DayDesc").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsWorkingDay").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsHighDay").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsNonWorkingDay").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("IsBreakTime").text) & _
             "," & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("Available").text) & _
             ",$ReasonID$ ) "

        ' A reason is reused only if a row with the same ReasonID, ReasonDesc and Available
        ' already exists. Otherwise a new reason with a new ID is created, so an entry is linked
        ' only to a reason whose description and Available value match the XML.
        sReasonSQL = " SELECT * from tdTimeModelEntryReasons WHERE " & _
                     " ReasonID =" & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("ReasonID").text) & _
                     " AND ReasonDesc =" & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("ReasonDesc").text) & _
                     " AND Available =" & DataTools.gsStr2Sql(xmlEntry.selectSingleNode("Available").text)
        rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sReasonSQL)
        If rs.EOF Then
          lReasonID = RecordID.glGetNextRecordID(oClientinfo, "tdTimeModelEntryReasons")
          sReasonSQL = " INSERT INTO tdTimeModelEntryReasons " & _
                       "(ReasonID,ReasonDesc, Available) " & _
                       "VALUES ( " & _
                       lReasonID & "," & _
                       DataTools.gsStr2Sql(xmlEntry.selectSingleNode("ReasonDesc").text) & "," & _
                       DataTools.gsStr2Sql(xmlEntry.selectSingleNode("Available").text) & _
                       " ) "
          DataMethods2.glDBExecute(oClientinfo, sReasonSQL)
          ' The new reason ID is numeric and goes in as is; in the reuse branch the XML ReasonID
          ' goes in through gsStr2Sql, as in the lookup.
          sSQL = StringFunctions.Replace(sSQL, "$ReasonID$", DataTypeFunctions.gsCStr(lReasonID), True)
        Else
          sSQL = StringFunctions.Replace(sSQL, "$ReasonID$", DataTools.gsStr2Sql(xmlEntry.selectSingleNode("ReasonID").text), True)
        End If
        DataMethods2.glDBExecute(oClientinfo, sSQL)
      Next
      Return lTimeModelID

    Catch ex As Exception
      oClientinfo.LogSysEvent("Error in wfResources.Toolfunctions.glImportTimeModelXML:" & vbCrLf & ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Returns true, If a Group is Generell Available at that time
  ''' </summary>
  Shared Function gbCheckResGroupIsAvailableAtDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceGroupID As Integer, ByVal dtDate As DateTime) As Boolean
    ' Uses the group's time model. An entry counts if it is marked Available=-1 and applies either
    ' to the weekday of dtDate or to that exact date. The moment is available when its time of day
    ' lies within an entry's FromTime–ToTime, both ends inclusive, or when any such entry runs
    ' from 00:00:00 to 00:00:00, which matches every time of day. Example: 10:30 against an entry
    ' 08:00–12:00 returns True, but against only 13:00–17:00 returns False.
    Dim lTimeModelID As Integer
    Dim rsTimeEntries As Recordset

    lTimeModelID = glGetResourceGroupTimeModel(oClientInfo, lResourceGroupID)

    'Get the TimeModelEntries
    rsTimeEntries = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeModelEntries " &
                                                        "WHERE TimeModelID=" & lTimeModelID &
                                                        " AND Available=-1 " &
                                                        " AND (IsDay=" & DataTypeFunctions.WeekDay(dtDate) &
                                                        " OR IsDate=" & DataTools.gsDate2Sql(dtDate) &
                                                        " ) ORDER BY FromTime,ToTime ")
    While Not rsTimeEntries.EOF
      If rsTimeEntries.Item("FromTime").dtTimeValue <= DataTypeFunctions.gdtTime(dtDate) And DataTypeFunctions.gdtTime(dtDate) <= rsTimeEntries.Item("ToTime").dtTimeValue Then
        rsTimeEntries.Close()
        Return True
      ElseIf Sys.Tools.DataTypeFunctions.gsCStr(rsTimeEntries.Item("FromTime").dtTimeValue) = "00:00:00" And Sys.Tools.DataTypeFunctions.gsCStr(rsTimeEntries.Item("ToTime").dtTimeValue) = "00:00:00" Then
        rsTimeEntries.Close()
        Return True
      End If
      rsTimeEntries.MoveNext()

    End While
    rsTimeEntries.Close()
    Return False
  End Function

  ''' <summary>
  ''' Get's True, if the Resource is Available at that time Regards Calendar and Timemodel
  ''' </summary>
  Shared Function gbCheckResIsAvailableAtDateTime(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer, ByVal dt As DateTime, Optional ByVal bCkeckCalendar As Boolean = True, Optional ByVal lUtilizationToCheck As Int32 = 100) As Boolean

    ' With the calendar check, the day's available slots come from grsGetAvailablesOfDay for the
    ' given utilization. If there are no slots, or no slot contains the time, the function ends
    ' with the Boolean default False. This branch has no 00:00:00 whole-day rule.
    If bCkeckCalendar Then
      Dim rs As Recordset
      rs = grsGetAvailablesOfDay(oClientInfo, lResourceID, dt, DataTypeFunctions.gsCStr(lUtilizationToCheck), bCkeckCalendar, True, -1, False)
      If rs.EOF Then
        rs.Close()
        Exit Function

      End If

      While Not rs.EOF
        If (rs.Item("FromTime").dtTimeValue <= DataTypeFunctions.gdtTime(dt)) And
            (DataTypeFunctions.gdtTime(dt) <= rs.Item("ToTime").dtTimeValue) Then
          rs.Close()
          Return True
        End If
        rs.MoveNext()
      End While
      rs.Close()
    Else
      Dim lTimeModelID As Integer
      Dim rsTimeEntries As Recordset

      ' Without the calendar check, the same rules as in gbCheckResGroupIsAvailableAtDate apply,
      ' but the time model is looked up for the resource at dt instead of for a group. Leaving the
      ' loop without a match returns False.
      lTimeModelID = glGetResourceTimeModel(oClientInfo, lResourceID, dt)

      'Get the TimeModelEntries
      rsTimeEntries = DataMethods.grsGetDBRecordsetDirect(oClientInfo,
                                                          "SELECT * FROM tdTimeModelEntries " &
                                                          "WHERE TimeModelID=" & lTimeModelID &
                                                          " AND Available=-1 " &
                                                          " AND (IsDay=" & DataTypeFunctions.WeekDay(dt) &
                                                          " OR IsDate=" & DataTools.gsDate2Sql(dt) & " ) " &
                                                          "ORDER BY FromTime,ToTime ")
      While Not rsTimeEntries.EOF
        If rsTimeEntries.Item("FromTime").dtTimeValue <= DataTypeFunctions.gdtTime(dt) And DataTypeFunctions.gdtTime(dt) <= rsTimeEntries.Item("ToTime").dtTimeValue Then
          rsTimeEntries.Close()
          Return True
        ElseIf DataTypeFunctions.gsCStr(rsTimeEntries.Item("FromTime").dtTimeValue) = "00:00:00" And DataTypeFunctions.gsCStr(rsTimeEntries.Item("ToTime").dtTimeValue) = "00:00:00" Then
          rsTimeEntries.Close()
          Return True
        End If
        rsTimeEntries.MoveNext()
      End While
      rsTimeEntries.Close()
    End If
  End Function


  ''' <summary>
  ''' Get's End or Start of a Resourcevailability (First Day in Timemodel and No End Found )
  ''' </summary>
  Shared Function gdtGetAvailableBoundaryDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer, ByVal dt As DateTime, Optional ByVal bStart As Boolean = True, Optional ByVal bCkeckCalendar As Boolean = True, Optional ByVal lUtilizationToCheck As Int32 = 100) As Date
    ' Returns the FromTime of the first slot when bStart is set, otherwise the ToTime of the last
    ' slot, in the order grsGetAvailablesOfDay delivers them. A day without slots returns the Date
    ' default (Nothing).
    Dim rs As Recordset
    rs = grsGetAvailablesOfDay(oClientInfo, lResourceID, dt, DataTypeFunctions.gsCStr(lUtilizationToCheck), bCkeckCalendar, True, -1, False)
    If rs.EOF Then
      rs.Close()
      Exit Function
    End If

    ' For the end case the loop only walks to EOF; MoveLast then puts the cursor on the final
    ' slot.
    While Not rs.EOF
      If bStart Then
        gdtGetAvailableBoundaryDate = rs.Item("FromTime").dtTimeValue
        rs.Close()
        Exit Function
      Else
        'Return last entry
        rs.MoveNext()
      End If
    End While
    rs.MoveLast()
    gdtGetAvailableBoundaryDate = rs.Item("ToTime").dtTimeValue
    rs.Close()

  End Function

  ''' <summary>
  ''' Picks the group resource with the earliest planning date from gdtGetPlanningDate, comparing
  ''' all of them, and reports dates through the ByRef parameters. A Date of Nothing marks dtFrom or
  ''' dtTo as unset and selects one of four modes. It returns -1 for an empty group or when dtFrom
  ''' equals dtTo with a non-zero lAmount, and 0 when resources exist but none qualifies, because
  ''' minResID keeps its default.
  ''' </summary>
  Shared Function glGetResourceGroupScoring2(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lResourceGroupID As Integer, Optional ByRef dtFrom As Date = Nothing, Optional ByRef dtTo As Date = Nothing, Optional ByVal lAmount As Integer = 0, Optional ByVal lUtilizazion As Integer = 100, Optional ByVal lCalendarID As Integer = 0, Optional ByRef dtCalcFrom As Date = Nothing, Optional ByRef dtCalcTo As Date = Nothing) As Integer
    Dim sSQL As String
    Dim rsRes As Recordset
    Dim minScore As Date = Nothing
    Dim minResID As Integer
    Try
      Dim TempResult As Date
      Dim res As Integer
      res = -1
      Dim dtResult As Date = Nothing


      'bei From&To=0: wenn in Gruppe ein Mitarbeiter gefunden wird, Minimum ermitteln
      If dtFrom = dtTo And Not lAmount = 0 Then
        Return res
      End If


      ' Callers get their own dates back unchanged unless a mode below overwrites one of them.
      dtCalcFrom = dtFrom
      dtCalcTo = dtTo
      sSQL = "SELECT * FROM tdResources WHERE ResourceGroupID=" & lResourceGroupID
      rsRes = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)
      If rsRes.EOF Then
        Return -1
      End If


      ' Forward mode plans from dtFrom and accepts only resources that finish by dtTo. dtCalcTo is
      ' overwritten by each accepted resource in row order, so it holds the last accepted date,
      ' not necessarily that of the returned resource. Example: results 09:00, 10:00 and 11:00
      ' with dtTo 10:30 return the first resource but leave dtCalcTo at 10:00.
      If Not dtFrom = Nothing And Not dtTo = Nothing Then
        While Not rsRes.EOF
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
          If TempResult <= dtTo Then
            dtCalcTo = TempResult
            ' minScore = Nothing acts as the not-yet-set marker, so the first accepted result
            ' always becomes the minimum.
            If minScore > TempResult Or minScore = Nothing Then
              minResID = rsRes.Item("ResourceID").lValue
              minScore = TempResult
            End If
          End If
          rsRes.MoveNext()
        End While
        'Score backwards (mostly late)
      ElseIf dtFrom = Nothing And Not dtTo = Nothing Then
        While Not rsRes.EOF
          ' Backward mode plans back from dtTo; this call differs from the forward ones only in
          ' the sixth argument. A result is accepted only if it is not after the client's
          ' dtBookingDate.
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtTo, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, False, True, "")
          If TempResult <= oClientinfo.oClientProperties.dtBookingDate Then
            dtCalcFrom = TempResult
            If minScore > TempResult Or minScore = Nothing Then
              minResID = rsRes.Item("ResourceID").lValue
              minScore = TempResult
            End If
          End If
          rsRes.MoveNext()
        End While
        'From Only...
      ElseIf Not dtFrom = Nothing And dtTo = Nothing Then
        'Get Most early
        While Not rsRes.EOF
          ' From-only mode accepts every resource; dtCalcTo ends with the last resource's date,
          ' while the returned ID belongs to the earliest.
          dtResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
          'Get Last
          If minScore > dtResult Or minScore = Nothing Then
            minResID = rsRes.Item("ResourceID").lValue
            minScore = dtResult
          End If
          dtCalcTo = dtResult
          rsRes.MoveNext()
        End While
        'To Only
      Else
        ' This branch is reached only when both dates are Nothing and lAmount is 0, because the
        ' earlier check returns in every other such case.
        While Not rsRes.EOF
          'Start date is Calendar ...
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
          'get First
          If TempResult < dtResult Then
            dtCalcTo = TempResult
            res = rsRes.Item("ResourceID").lValue
            If minScore > TempResult Or minScore = Nothing Then
              minResID = rsRes.Item("ResourceID").lValue
              minScore = TempResult
            End If
          End If

          rsRes.MoveNext()
        End While
      End If

      rsRes.Close()
      'Now we have mostearly resource
      'dtResult contains mostearly date
      Return minResID

    Catch ex As Exception
      ' The error is logged with a method name and rethrown, so callers still receive the
      ' exception.
      oClientinfo.LogSysEvent("Error in wfResources.Toolfunctions.glGetResourceGroupScoring:" & vbCrLf & ex.Message)
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' First-fit variant of glGetResourceGroupScoring2 with the same modes and early checks. It
  ''' returns the first resource, in the order of the tdResources query, that meets the mode's
  ''' condition instead of comparing all of them. When none qualifies it returns -1 rather than 0.
  ''' </summary>
  Shared Function glGetResourceGroupScoring(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lResourceGroupID As Integer, Optional ByRef dtFrom As Date = Nothing, Optional ByRef dtTo As Date = Nothing, Optional ByVal lAmount As Integer = 0, Optional ByVal lUtilizazion As Integer = 100, Optional ByVal lCalendarID As Integer = 0, Optional ByRef dtCalcFrom As Date = Nothing, Optional ByRef dtCalcTo As Date = Nothing) As Integer
    Dim sSQL As String
    Dim rsRes As Recordset
    Try
      Dim TempResult As Date
      Dim res As Integer
      res = -1
      Dim dtResult As Date = Nothing


      'bei From&To=0: wenn in Gruppe ein Mitarbeiter gefunden wird, Minimum ermitteln
      If dtFrom = dtTo And Not lAmount = 0 Then
        Return res
      End If


      dtCalcFrom = dtFrom
      dtCalcTo = dtTo
      sSQL = "SELECT * FROM tdResources WHERE ResourceGroupID=" & lResourceGroupID
      rsRes = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)
      If rsRes.EOF Then
        Return -1
      End If


      While Not rsRes.EOF
        If Not dtFrom = Nothing And Not dtTo = Nothing Then
          ' Sets dtCalcTo and returns at once for the first resource whose forward plan ends by
          ' dtTo, so later resources are never evaluated.
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
          If TempResult <= dtTo Then
            dtCalcTo = TempResult
            Return rsRes.Item("ResourceID").lValue
          End If
          'Score backwards (mostly late)
        ElseIf dtFrom = Nothing And Not dtTo = Nothing Then
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtTo, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, False, True, "")
          ' The first resource whose backward plan lies on or before dtBookingDate wins, and its
          ' start goes into dtCalcFrom.
          If TempResult <= oClientinfo.oClientProperties.dtBookingDate Then
            dtCalcFrom = TempResult
            Return rsRes.Item("ResourceID").lValue
          End If
          'From Only...
        ElseIf Not dtFrom = Nothing And dtTo = Nothing Then
          'Get Most early
          If rsRes.AbsolutePosition = 0 Then
            dtResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
            ''Get Last
            res = rsRes.Item("ResourceID").lValue
            dtCalcTo = dtResult
            Return res
          End If
          'To Only
        Else
          'Start date is Calendar ...
          TempResult = gdtGetPlanningDate(oClientinfo, rsRes.Item("ResourceID").lValue, dtFrom, Sys.Tools.DataTypeFunctions.gsCStr(lAmount), Sys.Tools.DataTypeFunctions.gsCStr(lUtilizazion), True, True, True, "")
          'get First
          If TempResult < dtResult Then
            dtCalcTo = TempResult
            res = rsRes.Item("ResourceID").lValue
          End If
        End If

        rsRes.MoveNext()
      End While

      rsRes.Close()
      'Now we have mostearly resource
      'dtResult contains mostearly date
      Return res
    Catch ex As Exception
      oClientinfo.LogSysEvent("Error in wfResources.ToolFunctions.glGetResourceGroupScoring:" & vbCrLf & ex.Message)
      Throw ex
    End Try
  End Function
End Class
