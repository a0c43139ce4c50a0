' Edits the cell grid of a print form member, stored as one tdPrintFormsMemberContent record per
' cell keyed by MemberID, Row and Col, with a Params tag string whose ColSpan and RowHeight tags
' are read and written through gsGetTagValue and gsSetTagValue. Every operation builds SQL text,
' first renumbers neighbouring cells by shifting Row or Col so that 1-based positions stay free or
' contiguous, and only then inserts, deletes or updates the affected cells. The methods build on
' each other: gbSplitField runs gbInsertSectionCol and then gbDelSectionField, gbMergeField
' removes absorbed cells through gbDelSectionField, and gbDelSectionField falls back to
' gbDeleteSectionRow when it removes the last cell of a row. Most methods log errors through
' oClientInfo.LogSysEvent and rethrow them, while gbDelSectionField and gbInsertSectionField have
' no handler of their own.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Partial Public Class ToolFunctions

#Region " -- Hilfsfunktionen zur Erstellung des Druckformulars"

    ''' ----------------------------------------------------------------------------
    ''' Function : gbCopySectionRow
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbCopySectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sCurrRow As String, _
                                           ByVal sCurrCol As String, Optional ByVal sDesignType As String = "0") As Boolean
        ''---------------------------------------------------------------------------
        Dim sSQL As String
        Dim oRecordset As Recordset
        ' Duplicates row sCurrRow directly beneath itself: rows below are pushed down one, then
        ' each cell of the row is inserted again at row sCurrRow+1 with its Col, Content,
        ' ActionID, ActionText, Align, Params and CustomFieldParams. The result is True only when
        ' every insert affected a row; if the source row has no cells the loop never runs and the
        ' default False is returned.
        Try


            ' The shift must come first because it frees row sCurrRow+1: with rows 1 to 4 and
            ' sCurrRow 2, old rows 3 and 4 become 4 and 5 and the copies land in the empty row 3.
            ' Inserting first would put the copies into a row the shift then moves as well.
            sSQL = "Update tdPrintFormsMemberContent  SET Row=Row +1 " & _
                " WHERE Row >" & DataTypeFunctions.glCInt(sCurrRow) & " AND MemberID = " & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE " & _
                "MemberID=" & DataTypeFunctions.glCInt(sMemberID) & " And " & _
                "Row=" & DataTypeFunctions.glCInt(sCurrRow) & " ORDER by COL"
            ' Reading in column order makes the copies go in left to right.
            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            While Not oRecordset.EOF
                sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,ActionText,Align,Params,CustomFieldParams) " & _
                    " VALUES ($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"
                sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sMemberID)), True)
                sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCurrRow) + 1), True)


                sSQL = StringFunctions.Replace(sSQL, "$3$", oRecordset.Item("Col").lValue, True)
                sSQL = StringFunctions.Replace(sSQL, "$4$", DataTools.gsStr2Sql(oRecordset.Item("Content").sValue), True)
                sSQL = StringFunctions.Replace(sSQL, "$5$", oRecordset.Item("ActionID").lValue, True)
                sSQL = StringFunctions.Replace(sSQL, "$6$", DataTools.gsStr2Sql(oRecordset.Item("ActionText").sValue), True)
                sSQL = StringFunctions.Replace(sSQL, "$7$", DataTools.gsStr2Sql(oRecordset.Item("Align").sValue), True)
                sSQL = StringFunctions.Replace(sSQL, "$8$", DataTools.gsStr2Sql(oRecordset.Item("Params").sValue), True)
                sSQL = StringFunctions.Replace(sSQL, "$9$", DataTools.gsStr2Sql(oRecordset.Item("CustomFieldParams").sValue), True)
                If DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0 Then
                    gbCopySectionRow = True
                Else
                    gbCopySectionRow = False
                    ' Leaving the loop stops further copies but keeps the rows shifted and keeps
                    ' any copies already inserted.
                    Exit While
                End If
                oRecordset.MoveNext()
            End While
            oRecordset.Close()

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionRow:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try

    End Function


    ''' ----------------------------------------------------------------------------
    ''' Function : gbInsertSectionRow
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbInsertSectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sCurrRow As String, _
                                           ByVal sCurrCol As String, Optional ByVal sDesignType As String = "0") As Boolean
        ''---------------------------------------------------------------------------
        Dim sSQL As String
        Dim sCond As String
        Dim iMaxCols As Integer
        Dim oRecordset As Recordset
        Dim iRow As Integer

        Dim sParams As String

        Try

            ' Max(Col) is taken over all rows of the member, so the new row gets as many cells as
            ' the highest column number anywhere in the form, for example 3 when the widest row
            ' reaches column 3, even if the current row has fewer cells.
            sSQL = "SELECT Max(Col) AS MaxCol FROM tdPrintFormsMemberContent WHERE " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRecordset.EOF() Then
                iMaxCols = oRecordset.Fields("MaxCol").lValue
            Else
                iMaxCols = 0
            End If
            oRecordset.Close()

            ' This is the same shift as in gbCopySectionRow: rows below sCurrRow move down one so
            ' that row sCurrRow+1 is free for the new cells.
            sSQL = "Update tdPrintFormsMemberContent  SET Row=Row +1 " & _
                " WHERE Row >" & DataTypeFunctions.glCInt(sCurrRow) & " AND MemberID = " & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            sCond = " Row=" & DataTypeFunctions.glCInt(sCurrRow) & " AND " & _
                    "Col=" & DataTypeFunctions.glCInt(sCurrCol) & " AND " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            sParams = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", sCond, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            sParams = BasicFunctions.IIf(sDesignType = "0" Or sDesignType = "1", sParams, csDefParamsElse)
            sParams = csDefParamsElse

            ' iRow counts columns here, not rows. Every new cell is an empty "&nbsp;" cell in row
            ' sCurrRow+1.
            For iRow = 1 To iMaxCols
                ' Unlike in the copy routine, these placeholders sit inside quotes, so the values
                ' are substituted raw: Content "&nbsp;", ActionID 0, the csDefAlign alignment and
                ' the params string.
                sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,Align,Params) " & _
                    "VALUES ($1$,$2$,$3$,'$4$',$5$,'$6$','$7$')"
                sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sMemberID)), True)
                sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCurrRow) + 1), True)
                ' $3$ takes the loop counter, so with iMaxCols 3 and sCurrRow 2 the new cells are
                ' (3,1), (3,2) and (3,3); when iMaxCols is 0 nothing is inserted and the default
                ' False is returned.
                sSQL = StringFunctions.Replace(sSQL, "$3$", DataTypeFunctions.gsCStr(iRow), True)
                sSQL = StringFunctions.Replace(sSQL, "$4$", "&nbsp;", True)
                sSQL = StringFunctions.Replace(sSQL, "$5$", "0", True)
                sSQL = StringFunctions.Replace(sSQL, "$6$", csDefAlign, True)
                sSQL = StringFunctions.Replace(sSQL, "$7$", sParams, True)

                If DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0 Then
                    gbInsertSectionRow = True
                Else
                    gbInsertSectionRow = True
                End If
            Next


        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionRow:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try

    End Function

    ''' ----------------------------------------------------------------------------
    ''' Function : gbDeleteSectionRow
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbDeleteSectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sCurrRow As String, _
                                           ByVal sCurrCol As String) As Boolean
        ''---------------------------------------------------------------------------
        Dim sSQL As String

        Try

            ' Removes every cell of row sCurrRow and reports True when at least one was deleted;
            ' the result does not depend on the renumbering that follows.
            sSQL = "DELETE tdPrintFormsMemberContent " & _
                " WHERE Row= " & DataTypeFunctions.glCInt(sCurrRow) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            gbDeleteSectionRow = DataMethods2.glDBExecute(oClientInfo, sSQL) > 0

            ' Closes the gap: with rows 1 to 5 and row 2 deleted, rows 3, 4 and 5 become 2, 3 and
            ' 4. This runs even when nothing was deleted, so a call for a missing row still pulls
            ' the rows below it up by one.
            sSQL = "Update tdPrintFormsMemberContent  SET Row=Row -1 " & _
                " WHERE Row >" & DataTypeFunctions.glCInt(sCurrRow) & " AND MemberID = " & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteSectionRow:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try

    End Function


    ''' ----------------------------------------------------------------------------
    ''' Function : gbInsertSectionCol
    ''' </summary>
    ''' bCopy = True -> RowHeight wird aus der ersten Spalte der Zeile übernommen
    ''' bCopy = False -> Params bleiben leer
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbInsertSectionCol(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sCurrRow As String, _
                                           ByVal sCurrCol As String, _
                                           Optional ByVal sDesignType As String = "0", Optional ByVal bCopy As Boolean = True) As Boolean
        ''---------------------------------------------------------------------------
        Dim sSQL As String
        Dim sCond As String
        Dim iMaxRows As Integer
        Dim oRecordset As Recordset
        Dim iCol As Integer
        Dim iRow As Integer

        Dim iCount As Integer
        Dim sParams, sHeight As String

        Dim lCol As Integer
        Dim lCurCol As Integer
        Dim lMax As Integer


        Try
            ' Inserts a new column at sCurrCol+1 in every row from 1 to the member's highest row
            ' number, then compacts each row so that its column numbers run 1..n without holes.
            sSQL = "SELECT Max(Row) AS MaxRow FROM tdPrintFormsMemberContent WHERE " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRecordset.EOF() Then
                iMaxRows = oRecordset.Fields("MaxRow").lValue
            Else
                iMaxRows = 0
            End If
            oRecordset.Close()

            ' Cells right of sCurrCol move right in every row, which frees position sCurrCol+1 in
            ' each row before the inserts.
            sSQL = "Update tdPrintFormsMemberContent  SET Col=Col +1 " & _
                " WHERE Col >" & DataTypeFunctions.glCInt(sCurrCol) & " AND MemberID = " & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            sCond = " Row=" & DataTypeFunctions.glCInt(sCurrRow) & " AND " & _
                    "Col=" & DataTypeFunctions.glCInt(sCurrCol) & " AND " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            ' The current cell's Params serve as the template for every new cell when bCopy is
            ' True.
            sParams = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", sCond, "", PublicEnums.wfEnumDataSources.wfDataSourceData)

            For iRow = 1 To iMaxRows
                sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,Align,Params) " & _
                    "VALUES ($1$,$2$,$3$,'$4$',$5$,'$6$',$7$)"

                sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sMemberID)), True)
                sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.gsCStr(iRow), True)
                sSQL = StringFunctions.Replace(sSQL, "$3$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCurrCol) + 1), True)
                sSQL = StringFunctions.Replace(sSQL, "$4$", "&nbsp;", True)
                sSQL = StringFunctions.Replace(sSQL, "$5$", "0", True)
                sSQL = StringFunctions.Replace(sSQL, "$6$", csDefAlign, True)


                ' For each row, the RowHeight tag is read from that row's column-1 cell, falling
                ' back to csDefParamsElse when the cell is missing, so each new cell carries its
                ' own row's height rather than the height of the current cell's row.
                sCond = " Row=" & DataTypeFunctions.gsCStr(iRow) & " AND " & _
                    "Col=" & 1 & " AND " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
                sHeight = gsGetTagValue(DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", _
                                                    sCond, csDefParamsElse, PublicEnums.wfEnumDataSources.wfDataSourceData), "RowHeight")
                ' With bCopy False the Params column gets the SQL literal of an empty string; $7$
                ' is unquoted, so gsStr2Sql supplies the whole literal in both cases.
                sSQL = StringFunctions.Replace(sSQL, "$7$", DataTools.gsStr2Sql(BasicFunctions.IIf(bCopy, gsSetTagValue(sParams, "RowHeight", sHeight), "")), True)
                If DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0 Then
                    gbInsertSectionCol = True
                Else
                    gbInsertSectionCol = False
                End If
            Next

            ' Compaction pass: rows whose cells span several columns have fewer cells than
            ' columns, so an insert at sCurrCol+1 can leave a hole. For example, a row with cells
            ' at 1 and 2 and sCurrCol 3 gets no shift and a new cell at 4; its count is 3, column
            ' 3 is missing, Min(Col) above 3 is 4, and lMax 1 moves the cell from 4 to 3.
            For iRow = 1 To iMaxRows
                sCond = " Row=" & DataTypeFunctions.gsCStr(iRow) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
                iCount = DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sCond, "*", PublicEnums.wfEnumDataSources.wfDataSourceData)
                For iCol = 1 To iCount
                    sCond = " Row=" & DataTypeFunctions.gsCStr(iRow) & " AND Col=" & DataTypeFunctions.gsCStr(iCol) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
                    If DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sCond, "*", PublicEnums.wfEnumDataSources.wfDataSourceData) = 0 Then

                        lCurCol = iCol
                        sCond = " Row=" & DataTypeFunctions.gsCStr(iRow) & " AND Col>" & iCol & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
                        lCol = DataMethods.glGetDBValue(oClientInfo, "Min(Col)", "tdPrintFormsMemberContent", sCond, 0, PublicEnums.wfEnumDataSources.wfDataSourceData)

                        ' If lCol is 0 it is replaced by the current column, lMax becomes 0 and
                        ' the following update moves nothing.
                        If lCol = 0 Then lCol = lCurCol
                        lMax = lCol - lCurCol
                        sSQL = "Update tdPrintFormsMemberContent  SET Col=Col-" & lMax & _
                            " WHERE Col >" & DataTypeFunctions.glCInt(DataTypeFunctions.gsCStr(iCol)) & " AND  " & _
                            "Row =" & DataTypeFunctions.glCInt(DataTypeFunctions.gsCStr(iRow)) & " AND " & _
                            "MemberID = " & DataTypeFunctions.glCInt(sMemberID)
                        DataMethods2.glDBExecute(oClientInfo, sSQL)
                    End If
                Next iCol
            Next iRow

            ' Whatever the individual inserts returned, the result is True whenever no exception
            ' is raised.
            gbInsertSectionCol = True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionCol:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try
    End Function


    ''' ----------------------------------------------------------------------------
    ''' Function : gbSplitField
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbSplitField(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sRow As String, _
                                           ByVal sCol As String, _
                                           Optional ByVal sDesignType As String = "0") As Boolean
        ''---------------------------------------------------------------------------

        Dim oRS As Recordset
        Dim sSQL As String
        Dim sColSpan As String
        Dim sCurParams, sParams As String

        Dim sNewColRows As String = ""
        Dim sAllColRows() As String
        Dim i As Integer

        Try

            ' Splitting adds a whole column with empty Params after sCol and then undoes it in
            ' every other row, where the sCol cell is widened instead, so only row sRow ends up
            ' with an extra cell. For example, splitting cell (2,2) in a three-row form widens the
            ' column-2 cells of rows 1 and 3.
            Call gbInsertSectionCol(oClientInfo, sMemberID, sRow, sCol, sDesignType, False)

            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE " & _
                "MemberID=" & DataTypeFunctions.glCInt(sMemberID) & " AND " & _
                "Row<>" & DataTypeFunctions.glCInt(sRow) & " AND " & _
                "Col=" & DataTypeFunctions.glCInt(sCol)
            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            While Not oRS.EOF
                ' A missing ColSpan tag counts as 1, and the span grows by one to cover the new
                ' column, so 1 becomes 2.
                sColSpan = gsGetTagValue(oRS.Fields("Params").sValue, "ColSpan")
                If sColSpan = "" Then sColSpan = "1"

                sCurParams = oRS.Fields("Params").sValue
                sParams = gsSetTagValue(sCurParams, "ColSpan", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sColSpan) + 1))

                sSQL = "UPDATE tdPrintFormsMemberContent SET Params=" & sParams.gs2Sql() & " WHERE " & _
                    "Row=" & DataTypeFunctions.gsCStr(oRS.Fields("Row").lValue) & " AND " & _
                    "Col= " & DataTypeFunctions.gsCStr(oRS.Fields("Col").lValue) & " AND " & _
                    "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
                DataMethods2.glDBExecute(oClientInfo, sSQL)

                ' The row numbers of the widened cells are collected as a comma list so that their
                ' redundant new cells can be removed after the recordset is closed.
                sNewColRows = sNewColRows & BasicFunctions.IIf(sNewColRows <> "", ",", "") & DataTypeFunctions.gsCStr(oRS.Fields("Row").lValue)

                oRS.MoveNext()
            End While
            oRS.Close()

            sAllColRows = StringFunctions.Split(sNewColRows, ",")
            For i = 0 To BasicFunctions.UBound(sAllColRows)
                ' Removes the cell at sCol+1 in each collected row, and gbDelSectionField shifts
                ' that row's later cells left again. Rows without a cell at sCol are not in the
                ' list and keep the inserted cell.
                Call gbDelSectionField(oClientInfo, sMemberID, sAllColRows(i), DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCol) + 1))
            Next

            Return True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbSplitField:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try
    End Function


    ''' ----------------------------------------------------------------------------
    ''' Function : gbMergeField
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbMergeField(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sRow As String, _
                                           ByVal sCol As String, _
                                           Optional ByVal sDesignType As String = "0", _
                                           Optional ByVal lCount As Integer = 1) As Boolean

        Dim oRS As Recordset
        Dim sSQL As String
        Dim sColSpan As String
        Dim sCurParams, sParams As String

        Dim iCount As Integer
        Dim sNewColRows As String = ""
        Dim sAllColRows() As String
        Dim i As Integer

        Dim sCont As String = ""
        Dim sText As String = ""

        Try

            iCount = 0
            ' Reads the cell at sCol and the lCount cells after it, both ends included, so the
            ' default lCount of 1 merges two neighbouring cells; ordering by Col makes the first
            ' record the leftmost cell.
            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE " & _
                "MemberID=" & DataTypeFunctions.glCInt(sMemberID) & " AND " & _
                "Row=" & DataTypeFunctions.glCInt(sRow) & " AND " & _
                "Col>=" & DataTypeFunctions.glCInt(sCol) & " AND " & _
                "Col<=" & DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCol) + lCount) & " ORDER BY Col"
            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            While Not oRS.EOF

                ' The Content and ActionText of all merged cells are concatenated left to right
                ' into the surviving cell.
                sCont = sCont & oRS.Fields("Content").sValue
                sText = sText & oRS.Fields("ActionText").sValue

                sColSpan = gsGetTagValue(oRS.Fields("Params").sValue, "ColSpan")
                If sColSpan = "" Then sColSpan = "1"
                ' iCount sums the spans, so merging a cell of ColSpan 1 with one of ColSpan 2
                ' gives ColSpan 3 and keeps the row's total width unchanged.
                iCount = iCount + DataTypeFunctions.glCInt(sColSpan)

                If oRS.Fields("Col").lValue > DataTypeFunctions.glCInt(sCol) Then
                    sNewColRows = sNewColRows & BasicFunctions.IIf(sNewColRows <> "", ",", "") & DataTypeFunctions.gsCStr(oRS.Fields("Col").lValue)
                End If
                oRS.MoveNext()
            End While

            ' The recordset is rewound so that the leftmost cell's Params become the base for the
            ' new ColSpan.
            oRS.MoveFirst()
            sCurParams = oRS.Fields("Params").sValue
            sParams = gsSetTagValue(sCurParams, "ColSpan", DataTypeFunctions.gsCStr(iCount))

            oRS.Close()

            sAllColRows = StringFunctions.Split(sNewColRows, ",")
            ' Deletion runs from the highest column down because each gbDelSectionField call
            ' shifts later cells left. When merging columns 2 to 4, deleting column 3 first would
            ' turn the old column 4 into 3, and deleting column 4 next would then hit the old
            ' column 5.
            For i = BasicFunctions.UBound(sAllColRows) To 0 Step -1
                Call gbDelSectionField(oClientInfo, sMemberID, sRow, DataTypeFunctions.gsCStr(sAllColRows(i)))
            Next
            ' The leftmost cell is updated after its neighbours are gone; its Col stays sCol
            ' because those deletions only shift higher columns.
            sSQL = "UPDATE tdPrintFormsMemberContent  SET Params=" & sParams.gs2Sql() & ", " & _
                " Content=" & sCont.gs2Sql() & ", " & _
                " ActionText=" & sText.gs2Sql() & " " & _
                " WHERE Row=" & DataTypeFunctions.glCInt(sRow) & " AND " & _
                "Col= " & DataTypeFunctions.glCInt(sCol) & " AND " & _
                "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbMergeField:" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        Finally
        End Try
    End Function

    ''' ----------------------------------------------------------------------------
    ''' Function : gbDelSectionField
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbDelSectionField(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sRow As String, _
                                           ByVal sCol As String) As Boolean
        ''---------------------------------------------------------------------------
        Dim sCond As String
        Dim iCount As Integer
        Dim sSQL As String
        ' Counts the cells in the row to decide between removing one cell and removing the whole
        ' row.
        sCond = " Row=" & DataTypeFunctions.glCInt(sRow) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
        iCount = DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sCond, "*", PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' The last cell of a row is removed by deleting the row, which also pulls the rows below
        ' up by one. The result is True only when that delete removed something; otherwise the
        ' function exits with the default False.
        If iCount = 1 Then
            If gbDeleteSectionRow(oClientInfo, sMemberID, sRow, sCol) Then gbDelSectionField = True Else Exit Function
        Else
            sCond = " Row=" & DataTypeFunctions.glCInt(sRow) & " AND Col=" & DataTypeFunctions.glCInt(sCol) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            ' Otherwise the cell is deleted and later cells in the same row move left by one so
            ' the column numbers stay contiguous. ColSpan of the remaining cells is not changed,
            ' and the result is True whether or not a cell was found.
            DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsMemberContent", sCond)
            sSQL = "UPDATE tdPrintFormsMemberContent  SET COL=COL-1  WHERE " & _
                " Row=" & DataTypeFunctions.glCInt(sRow) & " AND Col >" & DataTypeFunctions.glCInt(sCol) & " AND " & _
                "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)
            gbDelSectionField = True
        End If

    End Function

    ''' ----------------------------------------------------------------------------
    ''' Function : gbInsertSectionField
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Shared Function gbInsertSectionField(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, _
                                           ByVal sRow As String, _
                                           ByVal sCol As String, Optional ByVal bCopy As Boolean = False, Optional ByVal sDesignType As String = "0") As Boolean
        ''---------------------------------------------------------------------------
        Dim oRS As Recordset
        Dim sSQL As String
        Dim sParams As String = ""

        ' The current cell supplies MemberID, Row and, when bCopy is True, the Params for the new
        ' cell; if no such cell exists nothing is changed and False is returned.
        sSQL = "SELECT * FROM tdPrintFormsMemberContent  WHERE Row=" & DataTypeFunctions.glCInt(sRow) & " AND Col=" & DataTypeFunctions.glCInt(sCol) & " AND MemberID=" & DataTypeFunctions.glCInt(sMemberID)
        oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

        If oRS.EOF Then
            gbInsertSectionField = False
            oRS.Close()
        Else
            ' Later cells in the same row move right by one so that Col+1 is free, and other rows
            ' are untouched.
            sSQL = "UPDATE tdPrintFormsMemberContent  SET COL=COL+1  WHERE " & _
           " Row=" & DataTypeFunctions.glCInt(sRow) & " AND Col >" & DataTypeFunctions.glCInt(sCol) & " AND " & _
           "MemberID=" & DataTypeFunctions.glCInt(sMemberID)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            ' The new cell gets ActionID 0, an empty ActionText, a single-space Content and Align
            ' '-1;-1'. Its Params is the current cell's value as a SQL literal when bCopy is True,
            ' and an empty string otherwise.
            sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,ActionID,ActionText" & _
                ",Content,Align,Params)" & _
                " VALUES  ( " & _
                DataTypeFunctions.gsCStr(oRS.Item("MemberID")) & " , " & _
                DataTypeFunctions.gsCStr(oRS.Item("Row")) & " , " & _
                DataTypeFunctions.gsCStr(oRS.Item("Col").lValue + 1) & " , " & _
                "0 ," & _
                "'' ," & _
                "' ' ," & _
                "'-1;-1' ," & _
                BasicFunctions.IIf(bCopy, oRS.Item("Params").sValue.gs2Sql(), "''") & _
                " )"
            ' The result is True only when the insert affected a row; the shift of later cells has
            ' already been applied either way.
            If DataMethods2.glDBExecute(oClientInfo, sSQL) > 0 Then
                gbInsertSectionField = True
            Else
                gbInsertSectionField = False
            End If
            oRS.Close()

        End If

    End Function

#End Region

End Class
