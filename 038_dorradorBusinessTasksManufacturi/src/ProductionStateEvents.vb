' Deletes a production state when the event system reports a delete, but refuses if the state is
' still in use. OnAfter passes the event's parameter string as the record ID to bDelete. bDelete
' reads the state's flags from tdProductionStates, checks the one usage table they select, and
' deletes only if no row there uses the state. A False result is reported through bError and sMsg;
' OnBefore and OnInfo do nothing.
Option Explicit On
Option Strict On

Imports System
Imports Microsoft.VisualBasic
Imports dorrador.Sys

' Delete Oninfo OnBefore OnAfter
Public Class ProductionStateEvents
    Implements Sys.Main.ISysEvents

    Public Function bDelete(oClientInfo As dorrador.Sys.Data.ClientInfo, sRecordID As String) As Boolean
        Dim bUsed As Boolean
        Dim oRst As dorrador.Sys.Data.Recordset
        Dim iIsWhat As Integer
        Dim lStateID As Long
        ' A non-numeric ID returns False before any query. Writing the parsed value back means the
        ' filters below hold only digits, e.g. " 42" becomes "42".
        If Not Long.TryParse(sRecordID, lStateID) Then
            Return False
        End If
        sRecordID = CStr(lStateID)
        oRst = Sys.data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", "StateID=" & sRecordID, "", "")
        With oRst
            If Not .EOF Then
                ' A later flag overrides an earlier one, so IsProposalState plus IsPosState gives
                ' 3. With no flag set, iIsWhat stays 0, no usage table is checked and the delete
                ' goes ahead.
                If .Fields("IsProposalState").bValue = True Then
                    iIsWhat = 1
                End If
                If .Fields("IsOrderState").bValue = True Then
                    iIsWhat = 2
                End If
                If .Fields("IsPosState").bValue = True Then
                    iIsWhat = 3
                End If
                .Close()
                Select Case iIsWhat
                    Case 1
                        bUsed = Sys.data.DataMethods.gbDBExists(oClientInfo, "StateID", "tdProductionProposalStates", "StateID=" & sRecordID)
                    Case 2
                        bUsed = Sys.data.DataMethods.gbDBExists(oClientInfo, "StateID", "tdProductionOrderStates", "StateID=" & sRecordID)
                    Case 3
                        bUsed = Sys.data.DataMethods.gbDBExists(oClientInfo, "StateID", "tdProductionOrderPositionStates", "StateID=" & sRecordID)
                End Select
                If bUsed = False Then
                    ' True only when at least one row was deleted.
                    Return Sys.data.DataMethods2.glDBDelete(oClientInfo, "tdProductionStates", "StateID=" & sRecordID) > 0
                Else
                    Return False
                End If
            Else
                .Close()
            End If
        End With
        ' Reached when no state has that ID.
        Return False
    End Function

    Public Sub OnAfter(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents.OnAfter
        ' A bad ID or a missing record also reports the in-use message.
        If bDelete(oClientInfo, sParams) = False Then
            bError = True
            sMsg = "Der Status wird in den Produktionstabellen noch verwendet"
        End If
    End Sub

    Public Sub OnBefore(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents.OnBefore

    End Sub

    Public Sub OnInfo(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef sMsg As String) Implements Sys.Main.ISysEvents.OnInfo

    End Sub

End Class
