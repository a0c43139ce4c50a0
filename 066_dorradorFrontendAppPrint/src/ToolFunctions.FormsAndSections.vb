' Maintains print forms, their ordered section slots and the column content of sections by
' building SQL text and running it through the ClientInfo helpers. Forms are in tdPrintForms and
' their slots are in tdPrintFormsSettings, keyed by FormID and Sequence. Sections are in
' tdPrintFormMembers, and their content rows are in tdPrintFormsMemberContent, keyed by MemberID,
' Row and Col. Column and slot routines shift neighbouring numbers up or down so that removing or
' inserting an entry keeps the existing order. gbDeleteForm does no usage check of its own;
' gbCheckFormIsUsed reports where a form is still referenced. Most routines log a failure through
' LogSysEvent and rethrow, while gbSetParams only logs it.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Org.Rates.PaymentConditionsServices
Imports dorrador.AspBase.Reporting
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Xml

Partial Public Class ToolFunctions
    ''' <summary>
    ''' Removes one column from a section and closes the gap. Column numbers above it move down by
    ''' one, so columns 1..4 with column 2 deleted become 1..3, and former column 3 is now 2.
    ''' </summary>
    Public Shared Function gbDeleteSectionCol(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                ByVal sMemberID As String, _
                                ByVal sCurrRow As String, _
                                ByVal sCurrCol As String) As Boolean
        Dim sSql As String

        Dim rs As Recordset = Nothing
        Try

            sSql = "DELETE tdPrintFormsMemberContent " & _
                " WHERE Col= " & glCInt(sCurrCol) & _
                " AND MemberID=" & glCInt(sMemberID)
            ' The result reflects only this delete: True when at least one content row of that
            ' column existed. The renumbering below does not affect it.
            gbDeleteSectionCol = glDBExecute(oClientinfo, sSql) > 0


            ' The shift runs after the delete so that the row now numbered like the deleted column
            ' is not removed as well.
            sSql = "Update tdPrintFormsMemberContent " & _
                " SET Col=Col -1 " & _
                " WHERE Col >" & glCInt(sCurrCol) & _
                " AND MemberID = " & glCInt(sMemberID)
            glDBExecute(oClientinfo, sSql)

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbDeleteSectionCol:" & vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Delegates the copy to the print services section logic, passing the member ID through glCInt
    ''' and returning that call's integer result unchanged.
    ''' </summary>
    Public Shared Function gnCopySection(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                       ByVal sMemberID As String, _
                                       ByVal sNewMemberName As String) As Integer
        gnCopySection = BusinessTasks.PrintServices.Section.glCopySection(oClientinfo, glCInt(sMemberID), sNewMemberName)
    End Function
    ''' <summary>
    ''' Delegates to the print services form copy. Sections are copied only when bCopySections is
    ''' True, which defaults to False.
    ''' </summary>
    Public Shared Function gnCopyForm(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                     ByVal sFormIDFrom As String, _
                                     ByVal sFormName As String, Optional ByVal bCopySections As Boolean = False) As Integer
        gnCopyForm = BusinessTasks.PrintServices.Form.glCopyForm(oClientinfo, glCInt(sFormIDFrom), sFormName, bCopySections)
    End Function
    ''' <summary>
    ''' Deletes a section and its content rows, but only when no form slot still references it. A
    ''' referenced section is left untouched and the function returns False.
    ''' </summary>
    Public Shared Function gbDeleteSection(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal sMemberID As String) As Boolean
        Dim sSql As String

        Try

            ' Counts slots in tdPrintFormsSettings that point at this member. Any count above zero
            ' aborts before anything is deleted.
            If glGetDBCount(oClientinfo, "tdPrintFormsSettings", _
                            "MemberID=" & glCInt(sMemberID), "FormID", wfCnDeffinition) > 0 Then
                Exit Function
            End If
            sSql = "DELETE tdPrintFormMembers " & _
                " WHERE MemberID=" & glCInt(sMemberID)
            gbDeleteSection = glDBExecute(oClientinfo, sSql) > 0

            sSql = "DELETE tdPrintFormsMemberContent " & _
                " WHERE MemberID=" & glCInt(sMemberID)
            ' True only when both deletes removed rows, so a section that had no content rows
            ' returns False even though its member row was removed.
            gbDeleteSection = gbDeleteSection And glDBExecute(oClientinfo, sSql) > 0


        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbDeleteSection:" & vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Removes a form's slots first and then the form row itself. The result is True only when both
    ''' statements affected at least one row, so a form without slots reports False.
    ''' </summary>
    Public Shared Function gbDeleteForm(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                       ByVal sFormID As String) As Boolean
        Dim sSql As String

        Try


            sSql = "DELETE tdPrintFormsSettings " & _
                " WHERE FormID=" & glCInt(sFormID)
            gbDeleteForm = glDBExecute(oClientinfo, sSql) > 0

            sSql = "DELETE tdPrintForms " & _
                " WHERE FormID=" & glCInt(sFormID)
            gbDeleteForm = gbDeleteForm And glDBExecute(oClientinfo, sSql) > 0

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbDeleteForm:" & vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns True at the first place found that still uses the form and adds one translated
    ''' message to oErrors. The places are checked in this order: print batches, customers,
    ''' suppliers, then print variant configuration. It returns False when none match, and the
    ''' caller's error list is untouched in that case.
    ''' </summary>
    Public Shared Function gbCheckFormIsUsed(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                     ByVal sFormID As String) As Boolean
        Dim rs As Recordset
        Dim sSql As String
        Try

            ' Print batches keep the form inside their Parameter text, so the match is a LIKE on
            ' the FormID tag. For form 12 the pattern is '%<FormID>12</FormID>%', which cannot
            ' match form 123 because the closing tag follows directly.
            sSql = "select * from tsprintbatch" & _
                " where Parameter like '%<FormID>" & glCInt(sFormID) & "</FormID>%'"
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            If Not rs.EOF Then
                oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Dieses Formular wird noch in einem Druckstapel verwendet und kann daher nicht gelöscht werden."))
                gbCheckFormIsUsed = True
                Exit Function
            End If

            sSql = "select * from tdCustomers" & _
                " WHERE PrintVariants=" & glCInt(sFormID)
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            If Not rs.EOF Then
                oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Dieses Formular wird noch bei Kunden verwendet und kann daher nicht gelöscht werden."))
                gbCheckFormIsUsed = True
                Exit Function
            End If

            sSql = "select * from tdSuppliers" & _
                " WHERE PrintVariants=" & glCInt(sFormID)
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            If Not rs.EOF Then
                oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Dieses Formular wird noch bei Lieferanten verwendet und kann daher nicht gelöscht werden."))
                gbCheckFormIsUsed = True
                Exit Function
            End If
            sSql = "select * from tdPrintVariantsConfig" & _
                " WHERE FormID=" & glCInt(sFormID)
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            If Not rs.EOF Then
                oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Dieses Formular wird noch in den Druckvorgaben verwendet und kann daher nicht gelöscht werden."))
                gbCheckFormIsUsed = True
                Exit Function
            End If

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbCheckFormIsUsed:" & vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Places a section into a form slot identified by FormID and Sequence. It overwrites the
    ''' slot's MemberID if the slot exists, and inserts a new slot otherwise. Nothing is written and
    ''' False is returned when the member is not in tdPrintFormMembers. sDesignType is not used by
    ''' the code shown.
    ''' </summary>
    Public Shared Function gbSetFormMember(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal sFormID As String, _
                                           ByVal sMemberID As String, _
                                           ByVal sSequence As String, _
                                           Optional ByVal sDesignType As String = "0", _
                                           Optional ByVal sPageDisplayParams As String = "") As Boolean
        Dim sSql As String
        Dim sWhere As String

        Try

            sWhere = "MemberID=" & glCInt(sMemberID)

            If glGetDBCount(oClientinfo, _
                    "tdPrintFormMembers", _
                    sWhere, _
                    "*", wfCnDeffinition) > 0 Then


                ' sWhere is reused here for the slot lookup, and the UPDATE below relies on it to
                ' target exactly that FormID and Sequence pair.
                sWhere = "Sequence=" & glCInt(sSequence) & _
                        " AND FormID=" & glCInt(sFormID)
                If glGetDBCount(oClientinfo, "tdPrintFormsSettings", sWhere, "*", wfCnDeffinition) > 0 Then
                    ' An empty sPageDisplayParams leaves the stored PageDisplayParams unchanged
                    ' instead of clearing it.
                    sSql = "UPDATE tdPrintFormsSettings SET" &
                            " MemberID=" & glCInt(sMemberID) &
                            IIf(sPageDisplayParams <> "", ", PageDisplayParams=" & gsStr2Sql(sPageDisplayParams), "") &
                            " WHERE " & sWhere
                Else
                    ' The INSERT only names the PageDisplayParams column when a value is given, so
                    ' the column otherwise gets whatever the table supplies.
                    If sPageDisplayParams = "" Then
                        sSql = "INSERT tdPrintFormsSettings (" &
                            " FormID,MemberID,Sequence" &
                            " ) VALUES (" &
                            glCInt(sFormID) & "," &
                            glCInt(sMemberID) & "," &
                            glCInt(sSequence) & ")"
                    Else
                        sSql = "INSERT tdPrintFormsSettings (" &
                            " FormID,MemberID,Sequence,PageDisplayParams" &
                            " ) VALUES (" &
                            glCInt(sFormID) & "," &
                            glCInt(sMemberID) & "," &
                            glCInt(sSequence) & "," &
                            gsStr2Sql(sPageDisplayParams) & ")"
                    End If
                End If
                glDBExecute(oClientinfo, sSql, wfCnDeffinition)
                gbSetFormMember = True
            End If

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbSetFormMember:" & vbCrLf() & ex.Message)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Saves the print variant dialog for one entity. It loads every tdPrintVariantsConfig row with
    ''' the entity name from txtEntityName. Each row is updated from dialog nodes whose names end in
    ''' "_" plus the row's JobID. Rows without a cboForm_&lt;JobID&gt; node are skipped.
    ''' </summary>
    Public Shared Function gbConfigSave(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                        ByVal oXML As XmlDocument) As Boolean
        Dim sEntity As String
        Dim oXMLDialogParams As XmlNode
        Dim sSql As String
        Dim oMemberNode As XmlNode
        Dim sMode As String = ""
        Dim rs As Recordset

        Try

            oXMLDialogParams = oXML.selectSingleNode("//Call/Params/DlgParams")
            sSql = "SELECT * FROM tdPrintVariantsConfig WHERE " & _
                       "EntityName=" & gs2Sql(oXMLDialogParams.selectSingleNode("txtEntityName").text)
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            Do Until rs.EOF
                oMemberNode = oXMLDialogParams.selectSingleNode("cboForm_" & rs.Fields("JobID").sValue)
                If Not oMemberNode Is Nothing Then

                    sEntity = "tdPrintVariantsConfig"


                    ' A template with numbered $n$ markers is filled in by the Replace calls
                    ' below. "$1$" does not match inside "$10$" through "$15$" because a digit,
                    ' not "$", follows the "1". The string markers sit inside quotes in the
                    ' template and have their apostrophes doubled where they are filled in.
                    sSql = "UPDATE " & sEntity & _
                            " SET PrintType  = '$1$', " & _
                                "FormID     = $2$,   " & _
                                "BatchID    = $3$,   " & _
                                "Preview    = $4$,    " & _
                                "CustomerFrom = '$5$',   " & _
                                "CustomerTo   = '$6$',   " & _
                                "CustomerGroup = '$7$',  " & _
                                "DivisionID = $8$,   " & _
                                "EmailTo = '$9$',   " & _
                                "EmailSubject = '$10$'   , " & _
                                "UserInitials = '$11$'   , " & _
                                "PrintInfoText = $12$   , " & _
                                "IsNegativ = $13$   , " & _
                                "PrintGroupID = $14$   , " & _
                                "CollectionType = '$15$'   " & _
                                 "WHERE JobID=" & rs.Fields("JobID").sValue
                    ' The mode is taken from the radio text by substring match, tested in the
                    ' order Direct, Batch, Email, Report. Direct becomes Server when chkServer is
                    ' true. If no keyword matches, sMode keeps the value from the previous row,
                    ' because it is declared outside the loop and starts as "".
                    If InStr(1, oXMLDialogParams.selectSingleNode("radioMode_" & rs.Fields("JobID").sValue).text, "Direct", False) Then
                        If gbCBool(oXMLDialogParams.selectSingleNode("chkServer_" & rs.Fields("JobID").sValue).text) = True Then
                            sMode = "Server"
                        Else
                            sMode = "Direct"
                        End If
                    Else
                        If InStr(1, oXMLDialogParams.selectSingleNode("radioMode_" & rs.Fields("JobID").sValue).text, "Batch", False) Then
                            sMode = "Batch"
                        Else
                            If InStr(1, oXMLDialogParams.selectSingleNode("radioMode_" & rs.Fields("JobID").sValue).text, "Email", False) Then
                                sMode = "Email"
                            Else
                                If InStr(1, oXMLDialogParams.selectSingleNode("radioMode_" & rs.Fields("JobID").sValue).text, "Report", False) Then
                                    sMode = "Report"
                                End If
                            End If
                        End If
                    End If
                    sSql = Replace(sSql, "$1$", sMode, True)

                    ' FormID holds the report ID in Report mode and the form ID otherwise, so the
                    ' same column serves both kinds of output.
                    If sMode = "Report" Then
                        sSql = Replace(sSql, "$2$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("cboReport_" & rs.Fields("JobID").sValue).text)), True)
                    Else
                        sSql = Replace(sSql, "$2$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("cboForm_" & rs.Fields("JobID").sValue).text)), True)
                    End If

                    ' An empty batch selection is stored as 0, and the same rule applies to the
                    ' division at $8$.
                    If oXMLDialogParams.selectSingleNode("cboBatches_" & rs.Fields("JobID").sValue).text <> "" Then
                        sSql = Replace(sSql, "$3$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("cboBatches_" & rs.Fields("JobID").sValue).text)), True)
                    Else
                        sSql = Replace(sSql, "$3$", "0", True)
                    End If
                    sSql = Replace(sSql, "$4$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("chkPreview_" & rs.Fields("JobID").sValue).text)), True)
                    sSql = Replace(sSql, "$5$", Replace(oXMLDialogParams.selectSingleNode("txtCustomerIDFrom_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    sSql = Replace(sSql, "$6$", Replace(oXMLDialogParams.selectSingleNode("txtCustomerIDTo_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    sSql = Replace(sSql, "$7$", Replace(oXMLDialogParams.selectSingleNode("cboCustomerGroups_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    If oXMLDialogParams.selectSingleNode("cboDivisions_" & rs.Fields("JobID").sValue).text <> "" Then
                        sSql = Replace(sSql, "$8$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("cboDivisions_" & rs.Fields("JobID").sValue).text)), True)
                    Else
                        sSql = Replace(sSql, "$8$", "0", True)
                    End If
                    sSql = Replace(sSql, "$9$", Replace(oXMLDialogParams.selectSingleNode("txtEmailTo_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    sSql = Replace(sSql, "$10$", Replace(oXMLDialogParams.selectSingleNode("txtEmailSubject_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    ' Reading the user initials node is guarded. If reading it throws, the marker
                    ' becomes an empty string, so the column is set to ''.
                    Try
                        sSql = Replace(sSql, "$11$", Replace(oXMLDialogParams.selectSingleNode("cboUserInitials_" & rs.Fields("JobID").sValue).text, "'", "''", False), True)
                    Catch
                        sSql = Replace(sSql, "$11$", "", True)
                    End Try
                    Try
                        ' The print info text is cut to its first 200 characters before gsStr2Sql
                        ' formats it. If reading the node throws, the marker is replaced by
                        ' nothing.
                        sSql = Replace(sSql, "$12$", gsStr2Sql(Left(oXMLDialogParams.selectSingleNode("txtPrintInfoText_" & rs.Fields("JobID").sValue).text, 200)), True)
                    Catch
                        sSql = Replace(sSql, "$12$", "", True)
                    End Try
                    sSql = Replace(sSql, "$13$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("chkIsNegativ_" & rs.Fields("JobID").sValue).text)), True)
                    sSql = Replace(sSql, "$14$", gsCStr(glCInt(oXMLDialogParams.selectSingleNode("txtPrintGroupID_" & rs.Fields("JobID").sValue).text)), True)
                    sSql = Replace(sSql, "$15$", gsStr2Sql(oXMLDialogParams.selectSingleNode("txtCollectionType_" & rs.Fields("JobID").sValue).text), True)

                    Debug.Print(sSql)
                    glDBExecute(oClientinfo, sSql)
                End If

                rs.MoveNext()
            Loop
            rs.Close()
            ' True is set only after every matching row has been processed. The first failing
            ' UPDATE leaves earlier rows already saved and rethrows.
            gbConfigSave = True

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbConfigSave:" & vbCrLf() & ex.Message)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Opens a slot directly after sSequence and fills it. For slots 1, 2, 3 and sSequence 2, slot
    ''' 3 becomes 4 and the new entry gets Sequence 3.
    ''' </summary>
    Public Shared Function gbInsertSectionAfter(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                          ByVal sFormID As String, _
                                          ByVal sMemberID As String, _
                                          ByVal sSequence As String) As Boolean
        Dim sSql As String
        Dim lSeq As Integer
        Dim lMaxSeq As Integer

        Try
            lSeq = glCInt(sSequence)

            'Move all sections after on after
            sSql = "Update tdPrintFormsSettings " & _
                " SET Sequence=Sequence +1 " & _
                " WHERE FormID=" & glCInt(sFormID) & _
                " AND Sequence > " & gsCStr(lSeq)
            ' The shift must come first; inserting before it would leave two slots with the same
            ' Sequence that the UPDATE would then both move.
            glDBExecute(oClientinfo, sSql)

            ' A member ID of 0 means no section was chosen, so the smallest MemberID in
            ' tdPrintFormMembers is used as a default. The variable holding it is a minimum, not a
            ' maximum.
            If sMemberID = 0 Then
                lMaxSeq = 0
                lMaxSeq = glGetDBValue(oClientinfo, "MIN(MemberID)", "tdPrintFormMembers", "", 0, wfCnDeffinition)
                sMemberID = gsCStr(lMaxSeq)
            Else

            End If

            sSql = "INSERT tdPrintFormsSettings (" & _
                "FormID,MemberID,Sequence) " & _
                " VALUES(" & glCInt(sFormID) & "," & gsCStr(glCInt(sMemberID)) & "," & gsCStr(lSeq + 1) & ")"
            ' Only the insert decides the result; the earlier shift may affect zero rows when
            ' inserting after the last slot.
            gbInsertSectionAfter = glDBExecute(oClientinfo, sSql) > 0
        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbInsertSectionAfter:" & vbCrLf() & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Removes one slot only when FormID, MemberID and Sequence all match. Later slots keep their
    ''' numbers, so a gap remains; for slots 1, 2, 3 with slot 2 removed, the form has slots 1 and
    ''' 3.
    ''' </summary>
    Public Shared Function gbDelSectionRef(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                         ByVal sFormID As String, _
                                         ByVal sMemberID As String, _
                                         ByVal sSequence As String) As Boolean
        Dim sSql As String

        Try
            sSql = "DELETE tdPrintFormsSettings " & _
                    " WHERE Sequence = " & glCInt(sSequence) & _
                    " AND MemberID=" & glCInt(sMemberID) & _
                    " AND FormID=" & glCInt(sFormID)
            gbDelSectionRef = glDBExecute(oClientinfo, sSql) > 0

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbDelSectionRef:" & vbCrLf() & ex.Message)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Sets one named tag inside the Params text of a section's content rows. Row and Col of -1
    ''' mean any row or column, so the filter narrows only for the values that are given.
    ''' </summary>
    Public Shared Function gbSetParams(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                       ByVal lMemberID As Integer, _
                                       ByVal sName As String, _
                                       ByVal sValue As String, _
                                       Optional ByVal lRow As Integer = -1, _
                                       Optional ByVal lCol As Integer = -1) As Boolean
        Dim sSql As String
        Dim sValues As String
        Dim sParams As String
        Dim rs As Recordset

        Try
            sValues = "MemberID=" & lMemberID & _
                        IIf(Not lRow = -1, " AND Row=" & lRow, "") & _
                        IIf(Not lCol = -1, " AND Col=" & lCol, "")

            sSql = "SELECT * FROM tdPrintFormsMemberContent " & _
                    "WHERE " & sValues
            rs = grsGetDBRecordsetDirect(oClientinfo, sSql)
            ' Each matching row's Params is modified and written back with the same filter
            ' sValues. When the filter matches several rows, every pass rewrites all of them, and
            ' the text derived from the last row is what remains.
            Do Until rs.EOF
                sParams = rs.Item("Params").sValue
                sParams = gsSetTagValue(sParams, sName, sValue)
                sSql = "UPDATE tdPrintFormsMemberContent " & _
                       " SET Params=" & gsStr2Sql(sParams) & _
                       " WHERE " & sValues
                glDBExecute(oClientinfo, sSql)
                rs.MoveNext()
            Loop
            ' Errors are logged and not rethrown, so failure shows only as a False result.
            gbSetParams = True
        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in gbSetParams:" & vbCrLf() & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Turns XML entity text back into characters and returns "" for empty input. &amp;amp; is
    ''' handled first. &amp;apos; becomes a backslash followed by an apostrophe, not a bare
    ''' apostrophe.
    ''' </summary>
    Private Shared Function msXMLDecode(ByRef sValue As String) As String
        Dim sReturn As String
        If sValue = "" Then
            Return ""
        End If
        sReturn = sValue
        If sReturn <> "" Then
            sReturn = Replace(sReturn, "&amp;", "&", False)
            sReturn = Replace(sReturn, "&lt;", "<", False)
            sReturn = Replace(sReturn, "&gt;", ">", False)
            sReturn = Replace(sReturn, "&apos;", "\'", False)
            sReturn = Replace(sReturn, "&" & "quot;", """", False)
        End If
        Return sReturn
    End Function
End Class
