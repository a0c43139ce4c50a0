Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

' 004 dorrador.Sys.Data: the jobs that need no database.
Public Class SysDataTests

    <Fact>
    Public Sub SqlTextIsQuotedAndClausesJoined()
        ' gs2Sql doubles inner quotes and wraps the text in quotes, gives an unquoted NULL for an
        ' empty string, and with a length cuts the text first: "abc" with 2 gives 'ab'.
        Assert.Equal("'O''Neil'", "O'Neil".gs2Sql())
        Assert.Equal("NULL", "".gs2Sql())
        Assert.Equal("'ab'", "abc".gs2Sql(2))
        ' gsClauseAnd on an empty clause returns only the new part, then joins later parts with "
        ' AND " and no brackets, while gsClauseOr brackets both sides.
        Dim sClause As String = "".gsClauseAnd("A=1").gsClauseAnd("B=" & "x".gs2Sql())
        Assert.Equal("A=1 AND B='x'", sClause)
        Assert.Equal("(A=1) OR (C=2)", "A=1".gsClauseOr("C=2"))
        ' With False as the third argument the second clause is left out and the first comes back
        ' unchanged.
        Assert.Equal("A=1", DataTools.gsClauseAnd("A=1", "D=4", False))
    End Sub

    <Fact>
    Public Sub QueryParamsKeepOneEntryPerNameAndSendEmptyAsNull()
        Dim oParams As New QueryParams
        oParams.AddParamString("Name", "Meier")
        oParams.AddParamInt("ID", 7)
        ' Adding "Name" a second time replaces its entry instead of adding one, so the count stays
        ' 2; the empty string is stored as DBNull with type NVarChar.
        oParams.AddParamString("Name", "")

        Assert.Equal(2, oParams.oParams().Count)
        Dim oName As QueryParam = oParams.oParams()("Name")
        Assert.Equal(SqlDbType.NVarChar, oName.lDBType)
        Assert.Equal(DBNull.Value, oName.oValue)
        Dim oID As QueryParam = oParams.oParams()(1)
        Assert.Equal("ID", oID.sName)
        Assert.Equal(7, oID.oValue)
    End Sub

    <Fact>
    Public Sub ReOrderRsPutsNegativeNumbersBeforePositive()
        ' The same check runs for both overloads of gbReOrderRs, by field index and by field name.
        For Each bByName As Boolean In {False, True}
            Dim rs As New Recordset
            rs.Fields.Add(New Field(rs, -1, "Nr", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt), "Nr", -1, -1)
            For Each lNr As Integer In {3, -1, -20, 0}
                rs.AddNew()
                rs(0).Value = lNr
            Next
            ' The rows hold 3, -1, -20 and 0; both calls must sort them as numbers ascending,
            ' negatives first, not as text.
            If bByName Then DataTools.gbReOrderRs(rs, "Nr", False) Else DataTools.gbReOrderRs(rs, 0)
            Dim sOrder As String = ""
            Do While Not rs.EOF
                sOrder &= rs(0).sValue & ";"
                rs.MoveNext()
            Loop
            Assert.Equal("-20;-1;0;3;", sOrder)
        Next
    End Sub

    <Fact>
    Public Sub ReGroupRsKeepsZeroAsMinimum()
        Dim rs As New Recordset
        rs.Fields.Add(New Field(rs, -1, "Grp", 10, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString), "Grp", -1, -1)
        rs.Fields.Add(New Field(rs, -1, "Qty", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt), "Qty", -1, -1)
        For Each lQty As Integer In {0, 5, 7}
            rs.AddNew()
            rs(0).Value = "A"
            rs(1).Value = lQty
        Next
        ' Grouping on column 0 with "MIN(1)" gives a MIN_Qty column; over quantities 0, 5 and 7 it
        ' must be 0, so the zero is counted and not skipped.
        DataTools.gbReGroupRs(rs, 0, "MIN(1)")
        rs.MoveLast()
        Assert.Equal(0.0, rs("MIN_Qty").dValue)
    End Sub

End Class
