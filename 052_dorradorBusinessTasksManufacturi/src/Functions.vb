' Reads and copies work processes through the WorkProcess business object and the shared database
' helpers. One helper lists the component positions that point at a work process, so a caller can
' see where it is used. The other loads a work process with all its child rows, re-saves
' everything under a new ID and wraps the whole copy in a single transaction on the client's data
' connection.
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Manufacturing.Production

Public Class Functions

    ''' <summary>
    ''' Builds one line per matching tdComponentPos row, joined by vbCrLf, and returns an empty
    ''' string when nothing matches.
    ''' </summary>
    Public Shared Function msCheckWorkProcessUsage(ByVal oClientInfo As ClientInfo, ByVal lWorkProcessID As Integer) As String

        Dim oRs As Recordset
        Dim sRes As String = ""

        ' Only rows with ComponentPosTypeID 3 whose ReferenceKeyID equals the given work process
        ' ID are read.
        oRs = grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentPosTypeID=3 AND ReferenceKeyID=" & lWorkProcessID)

        While Not oRs.EOF
            If sRes <> "" Then sRes &= vbCrLf
            ' Each line is the position ID, the separator "$!$" and the component's
            ' DescriptionText, which takes one extra lookup per row; for example, rows 12 and 15
            ' give "12$!$<text>" and "15$!$<text>" on two lines.
            sRes &= oRs.Fields("ComponentPosID").lValue & "$!$" & gsGetDBValue(oClientInfo, "DescriptionText", "tdComponents", "ComponentID=" & oRs.Fields("ComponentID").lValue)
            oRs.MoveNext()

        End While
        Return sRes
    End Function

    ''' <summary>
    ''' Returns the new WorkprocessID, or 0 when any step throws, because the return value is only
    ''' assigned after the commit.
    ''' </summary>
    Public Shared Function mlCopyWorkprocess(ByVal oClientInfo As ClientInfo, ByVal lWorkProcessID As Integer, ByVal sWorkProcessDesc As String, ByVal bAsTemplate As Boolean) As Integer

        Try
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            Dim oWorkProcess As New WorkProcess
            Dim oWorkProcessCost As WorkProcessCost
            Dim oWorkProcessRes As WorkProcessRes
            Dim oWorkProcessResCost As WorkProcessResCost
            Dim oWorkProcessResTime As WorkProcessResTime
            Dim oWorkProcessTime As WorkProcessTime

            oWorkProcess.gbLoad(oClientInfo, lWorkProcessID)
            ' Clearing the ID makes gbSave take its insert branch, so the copy gets a fresh ID
            ' from glGetNextRecordID.
            oWorkProcess.oMember.Prop("WorkProcessID") = 0

            ' A template copy has no template reference, while a normal copy records the source ID
            ' as its template.
            If bAsTemplate Then
                oWorkProcess.oMember.Prop("RefTemplateID") = 0
                oWorkProcess.oMember.Prop("IsTemplate") = True
            Else
                oWorkProcess.oMember.Prop("RefTemplateID") = lWorkProcessID
                oWorkProcess.oMember.Prop("IsTemplate") = False
            End If

            ' An empty description keeps the Name1 loaded from the source.
            If Not sWorkProcessDesc = "" Then
                oWorkProcess.oMember.Prop("Name1") = sWorkProcessDesc
            End If

            ' This must run before the child loops, because they read lWorkprocessID, which holds
            ' the new ID only after the insert.
            oWorkProcess.gbSave(oClientInfo)

            For Each oWorkProcessRes In oWorkProcess.WorkprocessResources
                oWorkProcessRes.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
                oWorkProcessRes.gbSave(oClientInfo, oWorkProcess.lWorkprocessID)
                For Each oWorkProcessResTime In oWorkProcessRes.WorkProcessResTimes
                    oWorkProcessResTime.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
                    ' Each child row's own ID is zeroed, just as the parent's was, and its
                    ' WorkProcessID is pointed at the copy.
                    oWorkProcessResTime.oMember.Prop("WorkProcessResourceTimeID") = 0
                    oWorkProcessResTime.gbSave(oClientInfo)
                Next
                For Each oWorkProcessResCost In oWorkProcessRes.WorkProcessResCosts
                    oWorkProcessResCost.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
                    oWorkProcessResCost.oMember.Prop("WorkProcessResourceCostID") = 0
                    oWorkProcessResCost.gbSave(oClientInfo)
                Next
            Next

            For Each oWorkProcessTime In oWorkProcess.WorkProcessTimes
                oWorkProcessTime.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
                oWorkProcessTime.oMember.Prop("WorkProcessTimeID") = 0
                oWorkProcessTime.gbSave(oClientInfo)
            Next

            For Each oWorkProcessCost In oWorkProcess.WorkProcessCosts
                oWorkProcessCost.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
                oWorkProcessCost.oMember.Prop("WorkProcessCostID") = 0
                oWorkProcessCost.gbSave(oClientInfo)
            Next

            ' External production is saved under the new ID and is not keyed by a row ID of its
            ' own.
            oWorkProcess.WorkProcessExternalProduction.oMember.Prop("WorkProcessID") = oWorkProcess.lWorkprocessID
            oWorkProcess.WorkProcessExternalProduction.gbSave(oClientInfo, oWorkProcess.lWorkprocessID)

            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

            mlCopyWorkprocess = oWorkProcess.lWorkprocessID

        Catch ex As Exception
            oClientInfo.LogSysEvent("mlCopyWorkProcess:" & ex.Message)
            ' A rollback is attempted only while a transaction is still open, so a failure after
            ' the commit does not call it.
            If oClientInfo.oDataConn.gbInTrans(oClientInfo) Then oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)

        End Try


    End Function

End Class
