' Methods of the Planning class that recompute, inspect and publish the resource allocations
' stored for one planning. Rows of tdResourcePlanningAllocation hold each resource's FromTime,
' ToTime, Amount and MaxUsage. bOptimizePlan recalculates those times through dtGetPlanningDate,
' which looks up the resource and hands the work to ToolFunctions. bDuplicateAlloc and
' bTransferDirectToAlloc then write rows into tdResourceAllocation and mark each planning
' allocation as Allocated. All methods work on the instance's mlPlanningID and moClientInfo, and
' the transfer methods call bInit first when the instance has no planning yet. Group rows must be
' expanded (bScoreGroups, or bOptimizePlan with its flag) before optimizing, because optimization
' skips them.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports System.Runtime.InteropServices
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DateTimeFunctions
Imports dorrador.Sys.Main.Dictionary


Partial Public Class Planning

#Region "TABLES: tdResourcePlanning"

#Region "Declarations"
#End Region

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Setzt alle Zeiten so, damit maximale Auslastung gewährleistet ist
    ''' </summary>
    ''' <param name="lPlanningAllocationID">Nimmt die gleichnamige Property einer Instanz von PlanningAllocation (Unterklasse von Planning) dankend an</param>
    ''' <param name="bScoreGroups">Wandelt zusätzlich Ressourcengruppen in Ressourcen um</param>
    ''' -----------------------------------------------------------------------------
    Function bOptimizePlan(Optional ByVal lPlanningAllocationID As Int32 = -1, Optional ByVal bScoreGroups As Boolean = False) As Boolean
        ' Setzt eine Planung vorwärts oder rückwärts durch.
        Dim lgrp As Int32
        ' dtToFromOrg receives the plan start and dtFromToOrg the plan end. Both are read once
        ' before the loop, so every row is computed from the same two bounds, even though earlier
        ' rows are updated during the loop.
        Dim dtFromToOrg, dtToFromOrg, dtResult As Date
        Dim lOldDirection As wfEnumPlanningDirection
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Dim rs As dorrador.Sys.Data.Recordset = Nothing
        Try
            ' Clears the planning-level log (both IDs -1) before anything else. Each allocation's
            ' own log is cleared inside the loop, so only messages from this run remain.
            Call bClearLog(moClientInfo, -1, -1)
            If bScoreGroups Then
                sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE  PlanningID=" & mlPlanningID
                If lPlanningAllocationID <> -1 Then
                    sSQL &= " AND PlanningAllocationID=" & lPlanningAllocationID
                End If
                ' Each row whose IsGroup is -1 is expanded through
                ' ToolFunctions.glAddPlanningAllocationFromGroup. The returned value is kept in
                ' lgrp but is not read again.
                rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL)
                Do While Not rs.EOF
                    If rs("IsGroup").lValue = -1 Then lgrp = ToolFunctions.glAddPlanningAllocationFromGroup(moClientInfo, mlPlanningID, rs("PlanningAllocationID").lValue, True)
                    rs.MoveNext()
                Loop
                rs.Close()
                ' The recordset is opened again with the same query, so the optimization loop
                ' reads the table as it stands after group expansion rather than the rows read
                ' before it.
                rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL)
            Else
                ' WHERE-Clausel für optimale Planung sammeln.
                ' Erst mal für alle Einträge dieser Planung.
                sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE  PlanningID=" & mlPlanningID
                If lPlanningAllocationID <> -1 Then
                    sSQL &= " AND PlanningAllocationID=" & lPlanningAllocationID
                End If
                rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL)
            End If

            ' The direction is captured once here, so all rows in this run use the same mode.
            lOldDirection = Me.lDirection
            ' Nun durchgehen, bis alles grün ist....
            If dtGetPlanStart(-1, False) = Nothing Then dtGetPlanStart(-1, True) = dtGetPlanStart(-1, True)
            If dtGetPlanEnd(-1, False) = Nothing Then dtGetPlanEnd(-1, True) = dtGetPlanEnd(-1, True)
            dtToFromOrg = dtGetPlanStart(-1, False)
            dtFromToOrg = dtGetPlanEnd(-1, False)
            ' Only plans inside a window are optimized: the start must be later than one year
            ' before today, and the end must be earlier than two years after today. Outside it the
            ' function leaves with False and writes no "last optimization" entry, while Finally
            ' still closes rs.
            If dtToFromOrg <= DateAdd("yyyy", -1, Date.Today()) OrElse dtFromToOrg >= DateAdd("yyyy", 2, Date.Today()) Then Exit Function
            Do While Not rs.EOF
                ' Clears the log of the current allocation only, so the collision text added
                ' further down describes this run.
                Call bClearLog(moClientInfo, -1, rs("PlanningAllocationID").lValue)

                ' Group rows are compared here through sValue = "-1", while the expansion step
                ' reads lValue. Group rows are never rescheduled; only concrete resource rows get
                ' new times.
                If Not rs("IsGroup").sValue = "-1" Then

                    ' The filter uses both the allocation ID and the planning ID, so an UPDATE can
                    ' only touch this planning's row.
                    sWhere = " PlanningAllocationID = " & rs("PlanningAllocationID").lValue & " AND PlanningID=" & mlPlanningID

                    ' The direction is read once before the loop and applies to every row.
                    ' Forwards counts forward from the plan start and writes ToTime. Backwards
                    ' counts backward from the plan end and writes FromTime. Any other
                    ' direction changes nothing.
                    Select Case lOldDirection
                        Case wfEnumPlanningDirection.Forwards
                            ' Amount and MaxUsage are passed as the field's string text;
                            ' dtGetPlanningDate forwards them unchanged to the ToolFunctions
                            ' calculation.
                            dtResult = dtGetPlanningDate(rs("PlanningAllocationID").lValue, dtToFromOrg, rs("Amount").sValue, rs("MaxUsage").sValue)
                            sSQL = "UPDATE tdResourcePlanningAllocation SET ToTime =" & gsDateTime2Sql(dtResult) & " WHERE " & sWhere
                            Call glDBExecute(moClientInfo, sSQL)
                        Case wfEnumPlanningDirection.Backwards
                            ' The skipped argument keeps bCheckUtilization at True, and the final
                            ' False makes the calculation count backward from the plan end.
                            dtResult = dtGetPlanningDate(rs("PlanningAllocationID").lValue, dtFromToOrg, rs("Amount").sValue, rs("MaxUsage").sValue, , False)
                            sSQL = "UPDATE tdResourcePlanningAllocation SET FromTime =" & gsDateTime2Sql(dtResult) & " WHERE " & sWhere
                            Call glDBExecute(moClientInfo, sSQL)
                        ' Same calculation as Forwards, but ToTime is written only when the
                        ' result does not pass the plan end. Otherwise the row is marked as a
                        ' collision, ToTime keeps its old value, and the overrun is logged.
                        Case wfEnumPlanningDirection.FromTo
                            dtResult = dtGetPlanningDate(rs("PlanningAllocationID").lValue, dtToFromOrg, rs("Amount").sValue, rs("MaxUsage").sValue)
                            sSQL = "UPDATE tdResourcePlanningAllocation SET ToTime =" & gsDateTime2Sql(dtResult) & " WHERE " & sWhere
                            ' The comparison is strict, so a result equal to the plan end is still
                            ' written.
                            If dtResult > dtFromToOrg Then
                                Call bSetState(moClientInfo, wfEnumPlanningState.Collusion, -1, rs("PlanningAllocationID").lValue)
                                Dim sDiff As String = gsTranslate(moClientInfo, "Der berechnete Endzeitpunkt der Ressource <b>$1$ ($2$)</b> überschreitet Ihren <b>Planungs-Endzeitpunkt($3$)</b> um :$4$")
                                sDiff = Replace(sDiff, "$1$", gsGetDBValue(moClientInfo, "ResourceDesc", "tdResources", "ResourceID=" & rs("ResourceID").sValue))
                                sDiff = Replace(sDiff, "$2$", dtResult.ToString)
                                sDiff = Replace(sDiff, "$3$", dtFromToOrg.ToString)
                                ' The overrun text subtracts year, month, day and hour separately
                                ' rather than taking one duration. A result on day 10 at 14:00
                                ' against an end on day 8 at 09:00 of the same month reads (0)
                                ' years, (0) months, (2) days, (5) hours.
                                sDiff = Replace(sDiff, "$4$", "(" & dtResult.Year - dtFromToOrg.Year & ")" & gsTranslate(moClientInfo, "Jahre") & "(" & dtResult.Month - dtFromToOrg.Month & ")" & gsTranslate(moClientInfo, "Monate") & "(" & dtResult.Day - dtFromToOrg.Day & ")" & gsTranslate(moClientInfo, "Tage") & "(" & dtResult.Hour - dtFromToOrg.Hour & ")" & gsTranslate(moClientInfo, "Std"))
                                Call bAddLog(moClientInfo, sDiff, -1, rs("PlanningAllocationID").lValue)
                            Else
                                Call glDBExecute(moClientInfo, sSQL)
                            End If

                    End Select
                End If
                rs.MoveNext()
            Loop
            ' True is set only after every row has been processed. An exception anywhere leaves
            ' the default False.
            bOptimizePlan = True
            ' The timestamp in the log is the client's booking date from its properties, not the
            ' clock time of the run.
            Call bAddLog(moClientInfo, gsTranslate(moClientInfo, "Letzte Optimierung") & ":" & moClientInfo.oClientProperties.dtBookingDate, -1, -1)
        Catch ex As Exception
            ' The last SQL text built is included in the message, which is the group query, the
            ' select or an UPDATE, depending on where the failure happened.
            Call moClientInfo.LogSysEvent("Error in wfResources.Planning.bOptimizePlan:" & sSQL & vbCrLf & ex.Message)
        Finally
            ' In the group branch, the first recordset was already closed, so this closes the one
            ' that was opened again.
            If rs IsNot Nothing Then rs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs only the group-expansion step of bOptimizePlan, for the whole planning or for one
    ''' allocation ID. It returns True when every IsGroup = -1 row has been passed to
    ''' ToolFunctions.glAddPlanningAllocationFromGroup, and False after a logged exception.
    ''' </summary>
    Function bScoreGroups(Optional ByVal lPlanningAllocationID As Int32 = -1) As Boolean
        Dim lgrp As Int32
        Dim sSQL As String = ""
        Dim rs As dorrador.Sys.Data.Recordset

        Try
            sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE  PlanningID=" & mlPlanningID
            If lPlanningAllocationID <> -1 Then
                sSQL &= " AND PlanningAllocationID=" & lPlanningAllocationID
            End If
            rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL)
            Do While Not rs.EOF
                If rs("IsGroup").lValue = -1 Then lgrp = ToolFunctions.glAddPlanningAllocationFromGroup(moClientInfo, mlPlanningID, rs("PlanningAllocationID").lValue, True)
                rs.MoveNext()
            Loop
            rs.Close()
            bScoreGroups = True
        Catch ex As Exception
            Call moClientInfo.LogSysEvent("Error in wfResources.Planning.bScoreGroups:" & sSQL & vbCrLf & ex.Message)
        End Try

    End Function

#Region "GET"
    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' State aller Allocations herausfinden und zusammenfassen
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------------
    Function lGetState(Optional ByVal lPlanningID As Int32 = -1, Optional ByVal lPlanningAllocationID As Int32 = -1) As wfEnumPlanningState
        ' Reads the stored State column directly and does not combine values from several rows.
        ' With lPlanningAllocationID -1 it reads the planning row in tdResourcePlannings;
        ' otherwise it reads that one allocation row. A lPlanningID of -1 means the instance's own
        ' planning.
        Dim sWhere As String

        If lPlanningID = -1 Then lPlanningID = mlPlanningID
        If lPlanningAllocationID = -1 Then
            sWhere = " PlanningID=" & lPlanningID
            Return CType(DataMethods.glGetDBValue(moClientInfo, "State", "tdResourcePlannings", sWhere), wfEnumPlanningState)
        Else
            sWhere = " PlanningID=" & lPlanningID & " AND PlanningAllocationID=" & lPlanningAllocationID
            Return CType(DataMethods.glGetDBValue(moClientInfo, "State", "tdResourcePlanningAllocation", sWhere), wfEnumPlanningState)
        End If
    End Function

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Default Property: Werte je Planning
    ''' </summary>
    ''' <param name="sName">Name des zu holenden Wertes</param>
    ''' <value>Wert des angeforderten Attributes</value>
    ''' --------------------------------------------------------------------------------------------------------
    Default Public Property sProp(ByVal sName As String) As String
        Get
            ' The getter reads the column named sName from the current planning row and returns it
            ' as a string, so any column of tdResourcePlannings can be read through the default
            ' property.
            Dim sWhere As String = " PlanningID=" & mlPlanningID
            Return gsCStr(DataMethods.gsGetDBValue(moClientInfo, sName, "tdResourcePlannings", sWhere))
        End Get
        Set(ByVal Value As String)
            Dim rs As dorrador.Sys.Data.Recordset
            Dim sWhere As String
            Dim sValue As String = ""

            ' One arbitrary row is fetched only to learn the data type of column sName. The type
            ' decides how Value is turned into an SQL literal.
            rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, "SELECT TOP 1 * FROM tdResourcePlannings")
            If Not rs.EOF Then
                ' Dates become a date-time literal, Long values go through glCInt, Double values
                ' go through Val, and strings are quoted. Val reads the leading number, so "3.5h"
                ' becomes 3.5.
                Select Case rs(sName).Type
                    Case wfEnumDataTypes.wfDataTypeDate
                        sValue = gsDateTime2Sql(Value)
                    Case wfEnumDataTypes.wfDataTypeLong
                        sValue = gsCStr(glCInt(Value))
                    Case wfEnumDataTypes.wfTypeDouble
                        sValue = gsCStr(Val(Value))
                    Case wfEnumDataTypes.wfDataTypeString
                        sValue = gsStr2Sql(Value)
                End Select
            End If
            rs.Close()
            sWhere = " PlanningID=" & mlPlanningID
            ' The update is limited to the current planning row; other plannings are never
            ' touched.
            Call glDBUpdate(moClientInfo, "tdResourcePlannings", sName & "=" & sValue, sWhere)
        End Set
    End Property

    ''' --------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Stringcode für Zustände (in Dictionary eintragen: inC)
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------------
    Public ReadOnly Property sStateDesc() As String
        Get
            ' Maps the planning-level state from lGetState to a German keyword and passes it
            ' through gsTranslate. Any state not listed here is translated from an empty string.
            Dim sDesc As String = ""
            Select Case lGetState()
                Case wfEnumPlanningState.Allocated
                    sDesc = "eingetragen"
                Case wfEnumPlanningState.Collusion
                    sDesc = "Kollision"
                Case wfEnumPlanningState.CollusionMaster
                    sDesc = "Kollisionsursache"
                Case wfEnumPlanningState.Modified
                    sDesc = "geändert"
                Case wfEnumPlanningState.Planned
                    sDesc = "möglich"
            End Select
            Return gsTranslate(moClientInfo, sDesc)
        End Get
    End Property

    ''' <summary>
    ''' Adds up MaxUsage over this planning's allocations for one resource that overlap the day
    ''' dtDate. The default time-only literal equals Nothing, which the code replaces with today.
    ''' </summary>
    Function lGetResourceUtilization(ByVal lResourceID As Int32, Optional ByVal dtDate As Date = #12:00:00 AM#) As Int32
        Dim SQL As String
        Dim rs As dorrador.Sys.Data.Recordset

        ' ------------------------------------------------
        '  ANSATZ: Angenommen man braucht das Personal an
        '          einem Tag zu z.B. 80%. Dann summiere
        '          die MaxUsage  im Zeitraum [Datum] bis
        '          [Datum+1] auf.
        ' ------------------------------------------------
        If dtDate = Nothing Then dtDate = Date.Today
        ' A row counts when it starts before the next day and ends on or after dtDate. Two
        ' overlapping rows with MaxUsage 50 and 30 give 80.
        SQL = "SELECT SUM(MaxUsage) as UTILIZATION FROM tdResourcePlanningAllocation WHERE  PlanningID=" & mlPlanningID & " AND ResourceID=" & lResourceID & " AND FromTime <  " & gsDate2Sql(dtDate.AddDays(1)) & " AND ToTime >= " & gsDate2Sql(dtDate)
        rs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, SQL)
        ' With no overlapping rows SUM yields NULL and no value is assigned, so
        ' the result is 0.
        If Not IsDBNull(rs("UTILIZATION")) Then
            lGetResourceUtilization = rs("UTILIZATION").lValue
        End If
        rs.Close()
    End Function

    ''' <summary>
    ''' Finds the ResourceID of the allocation within the current planning and delegates the date
    ''' calculation to ToolFunctions.gdtGetPlanningDate. The last two arguments are fixed to True
    ''' and an empty string.
    ''' </summary>
    Function dtGetPlanningDate(ByVal lPlanningAllocationID As Int32, ByVal dtTo As Date, _
                                Optional ByVal sAmount As String = "0", Optional ByVal sUtilization As String = "100", _
                                Optional ByVal bCheckUtilization As Boolean = True, Optional ByVal bForward As Boolean = True) As Date
        ' |-----------------------------------------------------------------------------------
        ' |
        ' |   BESCHREIBUNG
        ' |   Ansatz:  Es soll ermittelt welche Zeit ausgehend von dtTo z.B. zur Ableistung von 5 Stunden benötigt.
        ' |            Es wird vorwärts gezählt bis die Stunden vorhanden sind. Pro Tag wird auf die MaxUsage der
        ' |            Ressource aufaddiert. Somit kann festgestellt welche MaxUsage bereits verbraucht wurde.
        ' |            ist noch genügend MaxUsage vorhanden so kann eine Allocation erweitert werden.
        ' |            Steht die Ressource eine bestimmte Anzahl zur Verfügung (Amount) so wird bei Erreichen der
        ' |            Anzahl wieder zurückgezählt ohne jedoch in die Vergangenheit (Heute) vorzustossen.
        ' |-----------------------------------------------------------------------------------
        Dim lResourceID As Int32

        lResourceID = DataMethods.glGetDBValue(moClientInfo, "ResourceID", "tdResourcePlanningAllocation", "PlanningAllocationID=" & lPlanningAllocationID & " AND PlanningID=" & mlPlanningID)
        Return ToolFunctions.gdtGetPlanningDate(moClientInfo, lResourceID, dtTo, sAmount, sUtilization, bCheckUtilization, bForward, True, "")
    End Function
#End Region

    ''' <summary>
    ''' Fills tdResourceAllocation for each planning allocation by copying template rows already
    ''' present for this calendar and planning. Each copy gets a fresh AllocationID and takes its
    ''' ResourceID and PlanningAllocationID from the planning row. Times, amount, priority,
    ''' utilization, description and reminder are kept from the template.
    ''' </summary>
    Function bDuplicateAlloc(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, Optional ByVal lPlanningID As Int32 = 0, Optional ByVal lPlanningAllocationID As Int32 = -1, Optional ByVal lCalendarID As Int32 = 0) As Boolean
        ' |-----------------------------------------------------------------------------------
        ' |   BESCHREIBUNG
        ' |   löscht die Allocation einer Planung aus der Alloc Tabelle und füllt die Allloc
        ' |   Tabelle wieder mit den Werten der Planung auf.
        ' |-----------------------------------------------------------------------------------
        Dim sSQL As String = ""
        Dim lDauer As Double
        Dim lAllocID As Int32

        Dim rs As dorrador.Sys.Data.Recordset
        Dim rsTemp As dorrador.Sys.Data.Recordset
        Dim sWhere As String
        Dim oResourceLocal As New BusinessTasks.Resources.Resource

        If lPlanningID = 0 Then lPlanningID = mlPlanningID
        ' When the instance has no planning yet, bInit binds it to lPlanningID, so
        ' grsGetPlanningAllocations and bSetState below work on that planning.
        If mlPlanningID = 0 AndAlso lPlanningID <> 0 Then bInit(oClientInfo, lPlanningID, "", 0)
        rs = grsGetPlanningAllocations(lPlanningID, lPlanningAllocationID, True)
        ' Existing entries are removed only when one specific allocation was requested and it
        ' exists. This runs before the MIN lookup, so that lookup sees the table after removal.
        If Not rs.EOF AndAlso lPlanningAllocationID > 0 Then
            ' Eventuell existierende Einträge löschen
            bRemoveFromAlloc(oClientInfo, lPlanningID, lPlanningAllocationID, lCalendarID, False)
        End If

        ' -----------------------------------------------------------------
        ' Daten in tdResourceAllocation einspeisen...
        ' -----------------------------------------------------------------
        sWhere = "CalendarID = " & lCalendarID & " AND AllocationPlanID = " & lPlanningID
        ' The parameter is reused: from here on it holds the lowest PlanningAllocationID already
        ' in tdResourceAllocation for this calendar and planning. The rows of that allocation
        ' serve as the template for every copy.
        lPlanningAllocationID = glGetDBValue(oClientInfo, "MIN(PlanningAllocationID)", "tdResourceAllocation", sWhere)
        sWhere &= " AND PlanningAllocationID = " & lPlanningAllocationID
        Do While Not rs.EOF
            If IsDBNull(rs.Fields("Priority").Value) Then rs.Fields("Priority").Value = 0
            ' A planning row is copied only when both FromTime and ToTime produce something other
            ' than the SQL NULL literal.
            If gsDateTime2Sql(rs.Fields("FromTime").dtValue) <> "NULL" And _
                    gsDateTime2Sql(rs.Fields("ToTime").dtValue) <> "NULL" Then
                lDauer = DateDiff("s", rs("FromTime").dtValue, rs.Fields("ToTime").dtValue)
                ' The template rows are queried again for each planning row. The filter names the
                ' fixed template ID, so rows inserted in earlier passes carry other IDs and are
                ' not copied again.
                rsTemp = grsGetDBRecordset(oClientInfo, "*", "tdResourceAllocation", sWhere)
                With rsTemp
                    Do While Not .EOF
                        lAllocID = ToolFunctions.glGetNextAllocationID(oClientInfo, lCalendarID)
                        sSQL = "INSERT tdResourceAllocation (AllocationID,AllocFrom,AllocTo,CalendarID,ResourceID,AllocAmount,AllocPriority,AllocationPlanID,PlanningAllocationID,Utilization,AllocDesc,AllocationReminderDate) " & _
                               " VALUES (" & lAllocID & "," & gsDateTime2Sql(.Fields("AllocFrom").dtValue) & "," & gsDateTime2Sql(.Fields("AllocTo").dtValue) & _
                                             ", " & lCalendarID & ", " & rs.Fields("ResourceID").sValue & _
                                             ", " & .Fields("AllocAmount").cValue & _
                                             ", " & .Fields("AllocPriority").sValue & _
                                             ", " & .Fields("AllocationPlanID").sValue & _
                                             ", " & rs.Fields("PlanningAllocationID").sValue & _
                                             ", " & .Fields("Utilization").sValue & _
                                             ", " & gsStr2Sql(.Fields("AllocDesc").sValue) & _
                                               "," & gsDateTime2Sql(.Fields("AllocationReminderDate").dtValue) & ")"
                        Call glDBExecute(oClientInfo, sSQL)
                        .MoveNext()
                    Loop
                End With
                rsTemp.Close()
            End If

            ' Every planning row is marked Allocated, including rows skipped because a time was
            ' missing. The function returns True because no failure is reported here.
            Call bSetState(oClientInfo, wfEnumPlanningState.Allocated, -1, rs.Fields("PlanningAllocationID").lValue)
            rs.MoveNext()
        Loop
        rs.Close()

        Return True
    End Function

    ''' <summary>
    ''' Writes each planning allocation of the planning (or only the given one) as a single new row
    ''' in tdResourceAllocation. The row uses the allocation's own FromTime and ToTime, and every
    ''' processed allocation is then marked Allocated.
    ''' </summary>
    Function bTransferDirectToAlloc(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, Optional ByVal lPlanningID As Int32 = 0, Optional ByVal lPlanningAllocationID As Int32 = -1, Optional ByVal lCalendarID As Int32 = 0) As Boolean
        ' |-----------------------------------------------------------------------------------
        ' |   BESCHREIBUNG
        ' |   Übernimmt die Allocation einer Planung in die Alloc Tabelle. Wenn kein
        ' |   Parameter übergeben wird so werden alle Einträge übertragen.
        ' |-----------------------------------------------------------------------------------
        Dim sSQL As String = ""
        Dim lDauer As Double
        Dim lAllocID As Int32

        Dim rs As dorrador.Sys.Data.Recordset
        Dim sWhere As String
        Dim oResourceLocal As New BusinessTasks.Resources.Resource

        If lPlanningID = 0 Then lPlanningID = mlPlanningID
        If mlPlanningID = 0 AndAlso lPlanningID <> 0 Then bInit(oClientInfo, lPlanningID, "", 0)
        rs = grsGetPlanningAllocations(lPlanningID, lPlanningAllocationID, True)
        ' Earlier entries are cleared only when one specific existing allocation is requested; a
        ' full transfer adds rows next to whatever is already stored.
        If Not rs.EOF AndAlso lPlanningAllocationID > 0 Then
            ' Eventuell existierende Einträge löschen
            bRemoveFromAlloc(oClientInfo, lPlanningID, lPlanningAllocationID, 0)
        End If

        ' -----------------------------------------------------------------
        ' Daten in tdResourceAllocation einspeisen...
        ' -----------------------------------------------------------------

        Do While Not rs.EOF
            ' A missing Priority is set to 0 on the recordset field, so the INSERT below writes 0
            ' instead of an empty value.
            If IsDBNull(rs.Fields("Priority").Value) Then rs.Fields("Priority").Value = 0
            sWhere = " AllocationPlanID=" & lPlanningID

            If gsDateTime2Sql(rs.Fields("FromTime").dtValue) <> "NULL" And _
                    gsDateTime2Sql(rs.Fields("ToTime").dtValue) <> "NULL" Then
                ' A new AllocationID is fetched per calendar only for rows that have both times.
                lAllocID = ToolFunctions.glGetNextAllocationID(oClientInfo, lCalendarID)
                ' The duration in seconds becomes AllocAmount; an allocation from 08:00 to 12:30
                ' gives 16200.
                lDauer = DateDiff("s", rs("FromTime").dtValue, rs.Fields("ToTime").dtValue)

                ' The planning's description is used as a fallback only when a single allocation
                ' is transferred and its own description is empty. In a full transfer an empty
                ' description is written as it is.
                If lPlanningAllocationID <> -1 Then
                    If rs.Fields("PlanningAllocationDesc").sValue = "" Then rs.Fields("PlanningAllocationDesc").Value = _
                                                            gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "Planningid=" & rs.Fields("PlanningID").lValue)
                End If

                ' MaxUsage is written as Utilization and the planning ID as AllocationPlanID,
                ' which links the new row back to this planning.
                sSQL = "INSERT tdResourceAllocation (AllocationID,AllocFrom,AllocTo,CalendarID,ResourceID,AllocAmount,AllocPriority,AllocationPlanID,PlanningAllocationID,Utilization,AllocDesc,AllocationReminderDate) " & _
                       " VALUES (" & lAllocID & "," & gsDateTime2Sql(rs.Fields("FromTime").dtValue) & "," & gsDateTime2Sql(rs.Fields("ToTime").dtValue) & _
                                     ", " & lCalendarID & ", " & rs.Fields("ResourceID").sValue & _
                                     ", " & lDauer & _
                                     ", " & rs.Fields("Priority").sValue & ", " & rs.Fields("PlanningID").sValue & _
                                   ", " & rs.Fields("PlanningAllocationID").sValue & _
                                   ", " & rs.Fields("MaxUsage").sValue & _
                                   ", " & gsStr2Sql(rs.Fields("PlanningAllocationDesc").sValue) & _
                                   "," & gsDateTime2Sql(rs.Fields("AllocationReminderDate").dtValue) & ")"
                Call glDBExecute(oClientInfo, sSQL)

            End If

            ' The state is set for each row, whether or not it had both times and was inserted.
            Call bSetState(oClientInfo, wfEnumPlanningState.Allocated, -1, rs.Fields("PlanningAllocationID").lValue)
            rs.MoveNext()
        Loop
        rs.Close()

        Return True
    End Function

End Class
