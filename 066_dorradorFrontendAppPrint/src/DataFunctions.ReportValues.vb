' Turns rows of the body recordset into report text. msGetRsValue reads a field, either directly
' or through a FUNCTION[field] prefix that keeps running sums or raises the page-break flag, and
' then formats it by a numeric format code. Running sums and last-seen values are kept in
' moColFunctionValues, keyed by field name, written by mbAddToSumValue and read back by
' msGetSumValue; they are only output when the cursor is on the last row. Several helpers look at
' the next row by moving the cursor forward and back again, so they expect a current row and
' return to it. Other helpers detect group changes, check field names, strip reporting markers,
' fetch footer lines and build the payment slip coding line.
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Partial Public Class DataFunctions

    'Property:  Encapsulates private member variable oDynOrderMember.

    'Property:  Encapsulates private member variable moBodyRs.

    'Property:  Encapsulates private member variable glDataSourceMode.

    'Property:  Encapsulates private member variable msRptGroupValue.

    'Property:  Encapsulates private member variable msRptGroupName.

    'Property:  To summarise NUmbervalues

    'Property:  PageBreak for ReportData

    'OKtoChange ---------Start
    'Check if GorupFieldValue from GroupField has to change.
    Private Function mbCheckGroupChange() As Boolean

        Dim sFValue As String

        ' Returns False when no group field is set. On the first call the current row's value
        ' becomes the group value, which is then compared with the next row's value. For example,
        ' group "A" followed by a row with "B" gives True, so the group ends on this row.
        If msRptGroupName <> "" Then
            If msRptGroupValue = "" Then
                msRptGroupValue = moBodyRs.Fields(msRptGroupName).sValue
            End If
            If Not mbCheckRsEof(moBodyRs) Then

                ' Looks at the next row's group value, then steps back so the caller's cursor is
                ' unchanged.
                moBodyRs.MoveNext()

                sFValue = gsCStr(moBodyRs.Fields(msRptGroupName).Value)

                moBodyRs.MovePrevious()
            Else
                ' mbCheckRsEof does not step back itself when reading the next row fails, so the
                ' cursor is moved back here.
                moBodyRs.MovePrevious()
                sFValue = ""
            End If

            ' On the last row sFValue is "", so any non-empty group value reports a change, which
            ' closes the final group.
            If sFValue <> msRptGroupValue Then
                mbCheckGroupChange = True
            End If
        End If
    End Function
    'OKtoChange ---------End

    'OKtochange ---------Start
    Private Function msGetRsValue(ByRef sName As String, Optional ByRef rs As Recordset = Nothing, Optional ByRef lFormatNum As Integer = 0) As String

        Dim oField As Field
        Dim bIsNumeric As Boolean
        Dim bIsDate As Boolean
        Dim bIsDateTime As Boolean

        Dim sFunctionName As String
        Dim lPosFunctionStart As Integer
        Dim vntTmp As Object

        Dim Template As String = sName

        Try

            If rs Is Nothing Then
                rs = Me.moBodyRs
            End If

            ' A name such as "REPORTSUM[Amount]" splits into the function "REPORTSUM" and the
            ' field "Amount". Names without "[" are read as plain fields.
            lPosFunctionStart = InStr(1, sName, "[", False)
            If lPosFunctionStart > 0 Then
                sFunctionName = UCase(Left(sName, lPosFunctionStart - 1))

                sName = Replace(Mid(sName, lPosFunctionStart + 1), "]", "", False)
                Select Case sFunctionName
                    ' Both sum functions add the current row's value to the same running total,
                    ' kept per field name.
                    Case "REPORTSUM"
                        mbAddToSumValue(sName, rs.Fields(sName).Value)
                    Case "GROUPESUM"
                        mbAddToSumValue(sName, rs.Fields(sName).Value)
                    Case "CHECKPAGEBREAK"
                        ' The expected value follows "=" in the full template. For example,
                        ' CHECKPAGEBREAK[Status]="A" gives the field "Status" and the value "A"
                        ' once the quotes are removed. Without "=", the value "-1" is used.
                        Dim lPosComma As Integer = InStr(1, Template, "=", True)
                        Dim sPageBreakValue As String

                        If lPosComma > 0 Then
                            Try
                                sPageBreakValue = Mid(Template, lPosComma + 1)
                            Catch e As Exception
                                sPageBreakValue = "-1"
                            End Try
                            sName = Left(sName, InStr(1, sName, "=", True) - 1)
                        Else
                            sPageBreakValue = "-1"
                        End If

                        ' The match ignores case, and it only sets the page-break flag when
                        ' AbsolutePosition is above zero.
                        If UCase(rs.Fields(sName).sValue) = Replace(UCase(sPageBreakValue), """", "", True) And rs.AbsolutePosition > 0 Then
                            mbReportDataCodePB = True
                        End If

                    Case "CHECKDIFFERENCEPAGEBREAK"
                        ' The first value seen for a field is stored. Each later row whose value
                        ' differs, ignoring case, sets the page-break flag and becomes the new
                        ' stored value.
                        If Not mbIsInCol(sName) Then
                            moColFunctionValues.Add(rs.Fields(sName).sValue, sName, -1, -1)
                        End If
                        If UCase(rs.Fields(sName).sValue) <> UCase(gsCStr(moColFunctionValues(sName))) And rs.AbsolutePosition > 0 Then
                            mbReportDataCodePB = True
                            moColFunctionValues.Remove(sName)
                            moColFunctionValues.Add(rs.Fields(sName).sValue, sName, -1, -1)
                        End If
                    Case Else
                End Select

                oField = rs.Fields(sName)

                ' Function fields only produce output on the last row. On any other row they
                ' return "". On the last row the field's value is replaced by the accumulated
                ' entry from moColFunctionValues, except for CHECKPAGEBREAK, which keeps the row's
                ' own value.
                If mbCheckRsEof(rs) Then
                    rs.MovePrevious()
                    If sFunctionName <> "CHECKPAGEBREAK" Then
                        oField.Value = msGetSumValue(sName)
                    End If
                Else
                    Return ""
                End If


            Else
                oField = rs.Fields(sName)
            End If

            If Not IsDBNull(oField.Value) Then

                ' wfDataTypeDateTime only sets bIsDate, while wfDate sets both date flags. Every
                ' other type, strings included, counts as numeric for the format cases below.
                Select Case oField.Type
                    Case wfEnumDataTypes.wfDataTypeDateTime
                        bIsDate = True
                    Case wfEnumDataTypes.wfDate
                        bIsDateTime = True
                        bIsDate = True
                    Case Else
                        bIsNumeric = True
                End Select
            Else
                Return ""
            End If

            vntTmp = oField.sValue

            'lFormatNum = 0 String
            'lFormatNum = 1 Integer
            'lFormatNum = 2 Amounts
            'lFormatNum = 3 DateString
            'lFormatNum = 4 Amount without Zero-values
            'lFormatNum = 5 Integer without Zero-values
            'lFormatNum = 7 Postcheck Payment Orders
            'lFormatNum = 8 Kanton XML Takes last 2 digits from a number
            'lFormatNum = 18 Week Format 9901
            'lFormatNum = 21 Week Format 99

            Select Case lFormatNum

                ' Plain text unless it contains both "<" and ">". In plain text, CRLF and LF line
                ' breaks become "<br>", without doubling a "<br>" that already ends a line.
                Case 0
                    Dim s As String
                    s = oField.sValue
                    If InStr(-1, s, "<", True) = 0 OrElse InStr(-1, s, ">", True) = 0 Then
                        s = Replace(s, "<br>" & Sys.Tools.StringFunctions.vbCrLf(), "<br>", True)
                        s = Replace(s, Sys.Tools.StringFunctions.vbCrLf(), "<br>", True)
                        s = Replace(s, Chr(10), "<br>", True)
                    End If
                    Return s

                Case 1
                    If bIsNumeric Then vntTmp = gsCStr(glCInt(vntTmp))

                Case 2
                    If bIsNumeric Then vntTmp = gsFormatNumber(gcCCur(vntTmp), 2)

                Case 3
                    If bIsDate Then vntTmp = gsFormatDate(gdtCDate(vntTmp))

                Case 4
                    vntTmp = IIf(gcCCur(vntTmp) = 0, "", gsFormatNumber(gcCCur(vntTmp), 2))

                Case 5
                    vntTmp = IIf(glCInt(vntTmp) = 0, "", gsCStr(glCInt(vntTmp)))

                Case 6
                    'Disabled in 4.9.7

                Case 7
                    ' Fix truncates toward zero, so 12.75 becomes "12".
                    vntTmp = gsCStr(Fix(gcCCur(vntTmp)))

                Case 8
                    ' Keeps only the last two characters of the two-decimal text, e.g. "75" from
                    ' 12.75 when the format ends in the decimals.
                    vntTmp = gsFormatNumber(gcCCur(vntTmp), 2)
                    vntTmp = Right(gsCStr(vntTmp), 2)

                Case 9
                    ' Changes the decimal comma to a dot and drops apostrophe thousands
                    ' separators, so "1'234,50" becomes "1234.50".
                    vntTmp = Replace(gsCStr(vntTmp), ",", ".", True)
                    vntTmp = Replace(gsCStr(vntTmp), "'", "", True)

                Case 18
                    If gbDate(vntTmp) Then vntTmp = gsDateToWeek(gdtCDate(vntTmp), 4)

                Case 21
                    If gbDate(vntTmp) Then vntTmp = gsDateToWeek(gdtCDate(vntTmp), 2)

                Case Else
                    vntTmp = gsCStr(vntTmp)

            End Select
            Return gsCStr(vntTmp)

        Catch e As Exception
            ' Any failure, such as an unknown field name, gives an empty string and a logged event
            ' instead of an exception.
            msGetRsValue = ""
            moClientInfo.LogSysEvent("Error is msGetRsValue")
        End Try

    End Function
    'OKtoChange ---------End

    Private Function mbAddToSumValue(ByRef sName As String, ByRef vntValue As Object) As Boolean

        Dim vntFValue As Object

        ' The stored entry is replaced rather than changed in place. Both values go through
        ' gcCCur, so 10 then 5.5 gives 15.5. The first value is stored as given.
        If mbIsInCol(sName) Then
            vntFValue = moColFunctionValues(sName)
            moColFunctionValues.Remove(sName)
            moColFunctionValues.Add(gcCCur(vntFValue) + gcCCur(vntValue), sName, -1, -1)
        Else
            moColFunctionValues.Add(vntValue, sName, -1, -1)
        End If

        Return True
    End Function

    Private Function msGetSumValue(ByRef sName As String) As String
        If mbIsInCol(sName) Then
            Return gsCStr(moColFunctionValues(sName))
        End If

        Return ""
    End Function

    Private Function mbIsInCol(ByRef sName As String) As Boolean
        Dim vntName As Object

        Try
            ' Existence is tested by looking up the key; a failed lookup means the key is absent.
            vntName = moColFunctionValues(sName)
            mbIsInCol = True
        Catch e As Exception
            mbIsInCol = False
        End Try
    End Function

    Private Function mbCheckRsEof(ByRef rs As Recordset) As Boolean
        Try
            'If happens with tempfields
            rs.MoveNext()
            ' Reports whether the current row is the last one. It steps forward and reads the
            ' first field; on success it steps back and returns False, and any error returns True.
            Dim tmp As Object = rs.Fields(0).Value
            rs.MovePrevious()
            mbCheckRsEof = False
        Catch e As Exception
            mbCheckRsEof = True
        End Try
    End Function

    Private Function msReplaceReportingCodes(ByVal sText As String) As String

        'show colname from table or view if we are in the data function mode design (the actual value "1")
        If glDataSourceMode = wfDesignModeEnum.DataView Then
            Return sText
        End If

        'Remove entity markers

        Dim lPos As Integer = InStr(1, sText, "$entity", False)
        ' Removes the marker named by the first "$entity" found. For example, "a$entityOrder$b"
        ' gives the name "Order" and becomes "ab".
        If lPos > 0 Then
            lPos = lPos + 7
            Dim lLenght As Integer = InStr(lPos, sText, "$", True)
            Dim sEntityName As String = Mid(sText, lPos, lLenght - lPos)
            sText = Replace(sText, "$entity" & sEntityName & "$", "", False)
        End If

        ' "checkboxchecked" must be removed first; removing "checkbox" first would leave "checked"
        ' in the text.
        sText = Replace(sText, "checkboxchecked", "", False)
        sText = Replace(sText, "checkbox", "", False)

        Return sText

    End Function

    'Get Rpt-Group Footer value for a given position
    Private Function msGetGroupFooterField(ByVal oClientInfo As ClientInfo, _
                                            ByRef oRpt As IRptInterface, _
                                           ByVal sParams As String, _
                                           ByVal vntGroupval As Object, _
                                           ByVal lPos As Integer) As String

        Dim oRptFooter As clsRptFooter
        Dim oRptFooterItem As clsRptFooterItem
        Dim lActualPos As Integer
        Dim sReturn As String = ""

        oRptFooter = oRpt.goGetRptGroupFooter(oClientInfo, sParams, vntGroupval)

        ' Positions are 1-based. The sDesc of the item at lPos is returned, or "" when the footer
        ' has fewer items.
        For Each oRptFooterItem In oRptFooter.gcolGetItems
            lActualPos = lActualPos + 1
            If lActualPos = lPos Then
                sReturn = oRptFooterItem.sDesc
            End If
        Next

        oRptFooter = Nothing

        Return sReturn

    End Function

    Private Function msGetRptFooterField(ByVal oClientInfo As ClientInfo, _
                                           ByRef oRpt As IRptInterface, _
                                           ByVal sParams As String, _
                                           ByVal lPos As Integer) As String

        Dim oRptFooter As clsRptFooter
        Dim oRptFooterItem As clsRptFooterItem
        Dim lActualPos As Integer
        Dim sOID As String = ""
        Dim sReturn As String = ""

        ' The loop repeats while sOID is non-empty after the call. It starts empty, so another
        ' pass depends on goGetRptFooter setting it. lActualPos keeps counting across passes, so
        ' lPos counts items across all fetched footers in order.
        Do
            oRptFooter = oRpt.goGetRptFooter(oClientInfo, sParams, sOID)

            If Not oRptFooter Is Nothing Then

                If oRptFooter.gcolGetItems.Count > 0 Then
                    For Each oRptFooterItem In oRptFooter.gcolGetItems
                        lActualPos = lActualPos + 1
                        If lActualPos = lPos Then
                            sReturn = sReturn & IIf(sReturn <> "", "<br>", "") & oRptFooterItem.sDesc
                        End If
                    Next
                End If

            End If

        Loop While sOID <> ""

        oRptFooter = Nothing

        Return sReturn

    End Function

    Private Function msGetGroupFieldName() As String

        Dim oFld As Sys.Data.Field

        msGetGroupFieldName = ""

        ' Returns the first field whose name contains "RPTGROUP", ignoring case, or "" if there is
        ' none.
        For Each oFld In moBodyRs.Fields
            If InStr(1, UCase(oFld.Name), "RPTGROUP", False) > 0 Then
                Return oFld.Name
            End If
        Next

    End Function

    Private Function mbCheckRsField(ByVal sFieldName As String, Optional ByRef rs As Recordset = Nothing) As Boolean

        Dim oFld As Sys.Data.Field
        Dim i As Integer
        Dim lFieldNr As Integer
        Dim lLenPos As Integer

        If rs Is Nothing Then
            rs = Me.moBodyRs
        End If

        ' A bracketed name is reduced to its content, so "REPORTSUM[Amount]" checks "Amount".
        lLenPos = InStr(1, sFieldName, "[", False)
        If lLenPos > 0 Then
            i = InStr(1, sFieldName, "]", False)
            If i > 0 Then
                sFieldName = Mid(sFieldName, lLenPos + 1, i - lLenPos - 1)
            End If
        End If

        If Not IsNumeric(sFieldName) Then
            For Each oFld In rs.Fields
                If UCase(oFld.Name) = UCase(sFieldName) Then
                    Return True
                End If
            Next
        Else
            ' A numeric name is taken as a 0-based index. For example, "3" is valid when there are
            ' at least 4 fields. Names are matched ignoring case, and no match returns False.
            lFieldNr = CInt(sFieldName)
            Return lFieldNr >= 0 And lFieldNr <= rs.Fields.Count - 1
        End If

    End Function

    Private Function mbCheckRsFieldFast(ByVal sFieldName As String) As Boolean

        ' Checks by reading the field: any error returns False. Unlike mbCheckRsField, brackets
        ' are not stripped.
        On Error GoTo L0

        Dim vnt As Object
        If IsNumeric(sFieldName) Then
            vnt = moBodyRs.Fields(CInt(sFieldName)).Value
        Else
            vnt = moBodyRs.Fields(sFieldName).Value
        End If
        Return True
L0:
        Return False

    End Function

    Private Function msBuildBESRCode() As String

        'Build esr code until 46 char's
        Dim lPos As Integer
        Dim sBuf As String
        Dim sMember As String
        Dim lRefNrSize As Integer

        'Var: Bearbeitungszeilen

        Dim sGiroNr As String 'From GeneralProperties: "BESR_pc_account":  Not realy used, just the text field to the right of the line.
        Dim sBankGiro As String 'From GeneralProperties: "PTT Account":  Banknummer in einer Zahlungsbestätigung ist immer die PTT Nummer
        Dim sTeilnehmerNr As String 'From GeneralProperties BESR_member': Bank account number, whole line
        Dim sTN1 As String
        Dim sTN2 As String
        Dim sTN2CD As String
        Dim sRefNr As String 'Ref Nr
        Dim sCode As String
        Dim sAmount As String 'Amount

        Dim sCD1, sCD2, sCD3 As String

        'Get all Generalproperties
        sGiroNr = gsGetGeneralPropertyDefault(moClientInfo, "BESR_pc_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sBankGiro = gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sTeilnehmerNr = gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", moClientInfo.oClientProperties.lDivisionNr)
        lRefNrSize = glCInt(gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "", moClientInfo.oClientProperties.lDivisionNr))

        ' A participant number like "01-12345-6" splits into "01", "12345" and the check digit
        ' "6". Without two hyphens the whole string is the number, with prefix "01" and a computed
        ' check digit.
        Dim iPos1 As Integer = InStr(1, sTeilnehmerNr, "-", True)
        Dim iPos2 As Integer = InStr(iPos1 + 1, sTeilnehmerNr, "-", True)
        If iPos2 > 0 And iPos1 > 0 Then
            sTN1 = Left(sTeilnehmerNr, 2)
            sTN2 = IIf(iPos2 - iPos1 > 0, Mid(sTeilnehmerNr, iPos1 + 1, iPos2 - iPos1 - 1), "")
            sTN2CD = Right(sTeilnehmerNr, 1)
        Else
            sTN1 = "01"
            sTN2 = sTeilnehmerNr
            sTN2CD = ToolFunctions.gsGetCheckSum(sTeilnehmerNr)
        End If

        sBankGiro = gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sTeilnehmerNr = gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", moClientInfo.oClientProperties.lDivisionNr)
        lRefNrSize = glCInt(gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "", moClientInfo.oClientProperties.lDivisionNr))

        ' The gross order sum is formatted with two decimals and then all separators are removed,
        ' so "1'234.50" becomes "123450", which is the amount in hundredths.
        sAmount = msAddNodeProp("ORDERSUMGROSS", oDynOrderMember, 2)
        sAmount = Replace(sAmount, ",", "", True)
        sAmount = Replace(sAmount, ".", "", True)
        sAmount = Replace(sAmount, "'", "", True)

        sRefNr = msGetRefNumber(False, False, True)

        sGiroNr = Replace(sGiroNr, ",", "", True)
        sGiroNr = Replace(sGiroNr, ".", "", True)

        ' The line is built as "01", the amount padded with zeros to 10 digits, a check digit over
        ' that prefix, ">", the reference number, "+ ", the two-digit prefix, the number padded to
        ' 6 digits, its check digit and a closing ">".
        sCode = ""
        sCode = sCode & "01"
        sCode = sCode & ToolFunctions.gsCharToString("0", 10 - Len(sAmount))
        sCode = sCode & sAmount
        sCode = sCode & ToolFunctions.gsGetCheckSum(sCode)
        sCode = sCode & ">"
        sCode = sCode & sRefNr
        sCode = sCode & "+"
        sCode = sCode & " "
        sCode = sCode & sTN1
        sCode = sCode & ToolFunctions.gsCharToString("0", 6 - Len(sTN2))
        sCode = sCode & sTN2
        sCode = sCode & sTN2CD
        sCode = sCode & ">"

        Return sCode
    End Function


End Class
