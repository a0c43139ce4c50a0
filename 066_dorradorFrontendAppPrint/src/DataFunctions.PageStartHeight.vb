' Works out how far down a print form's page the content starts, by summing the row heights of the
' form's members of type 4 (plus type 99 when asked) and caching the total in
' mnCurrPageStartHeight. Sequences are read first, then the members at each sequence, then each
' member's content rows, so heights add up in sequence order. A short msGetPageBreak overload
' forwards to the fuller one with False.
Imports dorrador.Sys.Tools.StringFunctions
Imports wfPrintTools = Interop.wfPrintTools
Imports wfASPpdf
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.ConversionFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DBConst
Imports dorrador.BaseProducts.ProductMethods

Partial Public Class DataFunctions

    ''' <summary>
    ''' Returns the summed row heights for sFormID; bWithPosTabHeader widens the member types
    ''' considered from 4 to 99 and 4.
    ''' </summary>
    Private Function mnGetPageStartHeight(ByRef sFormID As String, ByRef bWithPosTabHeader As Boolean) As Double
        Try

            ' A non-zero cached total is returned without looking at the arguments; a total of 0
            ' is never cached, so it is recomputed on each call.
            If mnCurrPageStartHeight <> 0 Then Return mnCurrPageStartHeight
            mnGetPageStartHeight = 0

            Dim sSql As String
            Dim oRs As Sys.Data.Recordset, oRsCont As Sys.Data.Recordset, oRsSeq As Sys.Data.Recordset
            Dim sMemberID As String, sSequ As String, sRowHeight As String, sMemberTypeView As String

            If bWithPosTabHeader Then
                sMemberTypeView = "(99,4)"
            Else
                sMemberTypeView = "(4)"
            End If

            ' Gets each distinct Sequence of the matching members in ascending order, so members
            ' are visited sequence by sequence.
            sSql = "SELECT DISTINCT Sequence FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
        " WHERE FormID=" & glCInt(sFormID) &
        " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
        " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
        " AND tdPrintFormsMemberTypes.MemberTypeID IN " & sMemberTypeView & " ORDER by Sequence"

            oRsSeq = grsGetDBRecordsetDirect(moClientInfo, sSql)

            While Not oRsSeq.EOF()
                sSequ = oRsSeq.Fields("Sequence").sValue
                ' Gets the members of the matching types that sit at the current sequence.
                sSql = "SELECT tdPrintFormMembers.MemberID, tdPrintFormMembers.MemberTypeID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
            " WHERE FormID=" & glCInt(sFormID) &
            " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
            " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                " AND tdPrintFormsMemberTypes.MemberTypeID IN " & sMemberTypeView &
                " AND tdPrintFormsSettings.Sequence = " & glCInt(sSequ) & " ORDER by Sequence"

                oRs = grsGetDBRecordsetDirect(moClientInfo, sSql)

                While Not oRs.EOF()

                    ' Members for which mbCheckSectionPageDisplay returns False add no height.
                    If mbCheckSectionPageDisplay(moClientInfo, oRs.Fields("MemberID").lValue, sFormID, "") Then
                        sMemberID = oRs.Fields("MemberID").sValue

                        ' For type 4, the subquery keeps each ROW's cell at its lowest COL, so
                        ' every row adds its height once; type 99 takes TOP 1 of that set, so only
                        ' one row counts.
                        If oRs.Fields("MemberTypeID").lValue <> 99 Then
                            sSql = " SELECT * FROM tdPrintFormsMemberContent as t1 " &
                                   " WHERE MemberID=" & glCInt(sMemberID) &
                                   " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(sMemberID) & " AND ROW=t1.row ) "
                        Else
                            'pos. daten suchen col! 
                            sSql = " SELECT TOP 1 * FROM tdPrintFormsMemberContent as t1 " &
                   " WHERE MemberID=" & glCInt(sMemberID) &
                   " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(sMemberID) & " AND ROW=t1.row ) "

                        End If

                        oRsCont = grsGetDBRecordsetDirect(moClientInfo, sSql)


                        While Not oRsCont.EOF()

                            sRowHeight = ToolFunctions.gsGetTagValue(oRsCont.Fields("Params").sValue, "RowHeight")
                            ' Rows sized "MAX", in any case, or "*" add nothing; a comma decimal
                            ' such as "2,5" becomes "2.5" before myVal reads it.
                            If UCase(sRowHeight) = "MAX" Or sRowHeight = "*" Then sRowHeight = "0"
                            sRowHeight = Replace(sRowHeight, ",", ".")

                            mnGetPageStartHeight = mnGetPageStartHeight + myVal(sRowHeight)

                            oRsCont.MoveNext()
                        End While
                        oRsCont.Close()
                    End If

                    oRs.MoveNext()
                End While

                oRs.Close()

                oRsSeq.MoveNext()

            End While
            oRsSeq.Close()
            ' Stores the total so later calls can skip the queries.
            mnCurrPageStartHeight = mnGetPageStartHeight
        Catch exc As Exception
            ' The error is logged through the client info and then rethrown, so callers still see
            ' it.
            moClientInfo.LogSysEvent("Error in mnCurrPageStartHeight:" & vbCrLf & exc.Message)
            Throw exc
        End Try
    End Function

    ''' <summary>
    ''' checks if a PageBreak needs to be set based on the  MaxPrintHeight in the PrintFormsMember
    ''' </summary>
    ''' <returns>String containing the Code for the PageBreak</returns>
    Private Function msGetPageBreak(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As String
        ' Forwards to the five-argument overload with False as the last argument.
        Return msGetPageBreak(oClientInfo, nMemberId, sFormID, sPreview, False)
    End Function

End Class
