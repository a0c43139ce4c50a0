' Builds a SQL filter on the CreationDate, LastAccessDate and AccessCounter columns from a
' serialized parameter string. Each usable condition is joined to the clause through gsClauseAnd,
' and the result is empty when none applies.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Class UsageTypeMethods

  Public Shared Function gsParamClause(oClientInfo As ClientInfo, sParams As String) As String
    Return gsParamClause(oClientInfo, sParams, "")
  End Function

  ''' <summary>
  ''' sDBAlias is prefixed verbatim, so it must carry its own dot, e.g. "b." gives "b.CreationDate".
  ''' </summary>
  Public Shared Function gsParamClause(oClientInfo As ClientInfo, sParams As String, sDBAlias As String) As String


    Dim oParams As New DynamicObject
    DynamicObjectTools.gbInit(oParams, sParams)

    Dim sClause As String = ""

    ' Dates apply only when non-empty and parseable. The upper bounds add one day and compare with
    ' <, so a To date includes every time on that day.
    If oParams.sProp("txtDateFrom", "").Length > 0 And
    DataTypeFunctions.IsDate(oParams.sProp("txtDateFrom", "")) Then
      sClause = sClause.gsClauseAnd(sDBAlias & "CreationDate>=" & DataTools.gsDateTime2Sql(oParams.dtProp("txtDateFrom")))
    End If

    If oParams.sProp("txtDateTo", "").Length > 0 And
    DataTypeFunctions.IsDate(oParams.sProp("txtDateTo", "")) Then
      sClause = sClause.gsClauseAnd(sDBAlias & "CreationDate<" & DataTools.gsDateTime2Sql(oParams.dtProp("txtDateTo").AddDays(1)))
    End If

    If oParams.sProp("txtLastAccessDateFrom", "").Length > 0 And
    DataTypeFunctions.IsDate(oParams.sProp("txtLastAccessDateFrom", "")) Then
      sClause = sClause.gsClauseAnd(sDBAlias & "LastAccessDate>=" & DataTools.gsDateTime2Sql(oParams.dtProp("txtLastAccessDateFrom")))
    End If

    If oParams.sProp("txtLastAccessDateTo", "").Length > 0 And
    DataTypeFunctions.IsDate(oParams.sProp("txtLastAccessDateTo", "")) Then
      sClause = sClause.gsClauseAnd(sDBAlias & "LastAccessDate<" & DataTools.gsDateTime2Sql(oParams.dtProp("txtLastAccessDateTo").AddDays(1)))
    End If


    ' Only emptiness is checked here. A null AccessCounter counts as 0, so never-read documents
    ' match any limit of 0 or more.
    If oParams.sProp("txtMaxNumberOfAccess", "").Length > 0 Then
      sClause = sClause.gsClauseAnd("isNull(" & sDBAlias & "AccessCounter,0)<=" & oParams.lProp("txtMaxNumberOfAccess"))
    End If

    Return sClause

  End Function

End Class
