Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataConnection
Imports System.Runtime.CompilerServices
Imports dorrador.Sys.Xml

''' <summary>
''' Shared helpers with no fields of their own. They compare XML value sets and turn them into SQL
''' change lists, SET lists and INSERT lists. They also format values as SQL literals, write
''' recordsets as XML or spreadsheet XML, copy, sort and group recordsets, build WHERE clauses from
''' filter XML, and copy the tables of one database into another. State passes only through
''' arguments, the database reached through ClientInfo or explicit connections, and, for the
''' database copy, registry values.
''' </summary>
Public Class DataTools


    '***********************************************************************************
    ' Vergleicht die Values aus zwei Value-Sets
    '################################################
    ' Change-Log
    '------------------------------------------------
    ' 17.03.2002
    '************************************************
    Public Shared Function gbGetChangeValues(ByVal sXMLValuesOrig As String, _
                                             ByVal sXMLValuesNew As String, _
                                             ByVal sTableDefFile As String, _
                                             ByRef sFields As String, _
                                             ByRef sNewValues As String, _
                                             ByRef sOldValues As String, _
                                             Optional ByVal bDialogCtl As Boolean = False, _
                                             Optional ByVal lDialogRow As Integer = -1) As Boolean
        ' This overload reads the table definition from the file path and hands the work to the
        ' XmlDocument overload with the same dialog options. If the file does not load, False
        ' comes back before the ByRef outputs are touched, so they keep whatever the caller passed
        ' in.
        Dim oXmlTableDef As New XmlDocument
        If oXmlTableDef.load(sTableDefFile) = False Then
            Return False
        Else
            Return gbGetChangeValues(sXMLValuesOrig, sXMLValuesNew, oXmlTableDef, _
                                    sFields, sNewValues, sOldValues, bDialogCtl, lDialogRow)
        End If
    End Function
    '***********************************************************************************
    ' Vergleicht die Values aus zwei Value-Sets
    '################################################
    ' Change-Log
    '------------------------------------------------
    ' 08.11.2006
    '************************************************
    Public Shared Function gbGetChangeValues(ByVal sXMLValuesOrig As String, _
                                             ByVal sXMLValuesNew As String, _
                                             ByVal oXmlTableDefFile As XmlDocument, _
                                             ByRef sFields As String, _
                                             ByRef sNewValues As String, _
                                             ByRef sOldValues As String, _
                                             Optional ByVal bDialogCtl As Boolean = False, _
                                             Optional ByVal lDialogRow As Integer = -1) As Boolean
        ' Produces three parallel lists joined by "$;$": field names, new values and old values. A
        ' field appears only if the table definition knows it and its value differs between the
        ' two sets. Example: original <V><Name>A</Name><Age>3</Age></V> and new
        ' <V><Name>B</Name><Age>3</Age></V> give sFields "Name", sNewValues "B" and sOldValues
        ' "A". Entry k of each list belongs to the same field, so callers split all three and pair
        ' them by index.
        Dim oXmlTableDef As XmlDocument = oXmlTableDefFile, oXmlValuesOrig As XmlDocument
        Dim oXmlValuesNew As XmlDocument, oTableElement As XmlNode, oValueElement As XmlNode
        Dim oElementDef As XmlNode = Nothing
        Dim sKey As String, sField As String
        Dim sValue1 As String, sValue2 As String
        Dim lType As Integer, sRow As String
        Dim bCompare As Boolean

        ' The outputs are cleared before any check, so the False returns below report empty lists
        ' rather than whatever the caller passed in.
        sOldValues = ""
        sNewValues = ""
        sFields = ""

        ' A missing definition raises an exception, whereas value XML that fails to parse only
        ' returns False.
        If oXmlTableDef Is Nothing Then
            Throw New Exception("gbGetChangeValues oXmlTable is nothing")
        End If

        oXmlValuesOrig = New XmlDocument
        If oXmlValuesOrig.loadXML(sXMLValuesOrig) = False Then
            Return False
        Else
            oXmlValuesNew = New XmlDocument
            If oXmlValuesNew.loadXML(sXMLValuesNew) = False Then
                Return False
            Else
                ' The first pass walks every element of the original set. It catches changed
                ' values and elements that disappeared from the new set.
                For Each oTableElement In oXmlValuesOrig.documentElement.childNodes()
                    sKey = oTableElement.nodeName
                    If bDialogCtl Then
                        ' With bDialogCtl, Mid(sKey, 4) keeps everything from the fourth
                        ' character, so "txtName" becomes "Name". The unstripped sKey is still
                        ' used below to find the partner element in the new set.
                        sField = Mid(sKey, 4)
                    Else
                        sField = sKey
                    End If
                    ' This fixes the Problem with the MemoFieldEdit-Control-Names
                    oElementDef = Nothing
                    ' With a dialog row given, only names ending in "_R" plus that row number
                    ' count. For row 2, "Name_R2" is cut to "Name" and looked up, while "Name_R3"
                    ' or plain "Name" get no definition and are skipped. Without a row, every name
                    ' is looked up as it is. oElementDef is reset just before, so a skipped
                    ' element never inherits the previous field's definition.
                    If lDialogRow <> -1 Then
                        sRow = "_R" & lDialogRow
                        If Right(sField, Len(sRow)) = sRow Then
                            sField = Left(sField, Len(sField) - Len(sRow))
                            oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                        End If
                    Else
                        oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                    End If

                    If Not oElementDef Is Nothing Then
                        ' The new set is searched with the original key sKey, so both sets must
                        ' use the same prefixed and suffixed element names.
                        oValueElement = oXmlValuesNew.documentElement.selectSingleNode(sKey)
                        ' An element that vanished from the new set is reported as a change to an
                        ' empty value, with its old text kept in sOldValues.
                        If oValueElement Is Nothing Then
                            sFields = sFields & "$;$" & sField
                            sNewValues = sNewValues & "$;$"
                            sOldValues = sOldValues & "$;$" & oTableElement.text
                        Else
                            sValue1 = oTableElement.text
                            sValue2 = oValueElement.text
                            ' The DBTYPE in the field definition decides how values are compared.
                            ' Type 2 values are compared after gcCCur conversion; all other types
                            ' are compared as exact text. So for any other type, "1.0" against "1"
                            ' already counts as a change.
                            lType = glCInt(gsGetXMLSubNodeText(oElementDef, "DBTYPE", ""))
                            If lType = 2 Then ' Currency-Type
                                bCompare = gcCCur(sValue1) <> gcCCur(sValue2)
                            Else
                                bCompare = sValue1 <> sValue2
                            End If
                            If bCompare Then
                                sFields = sFields & "$;$" & sField
                                sNewValues = sNewValues & "$;$" & oValueElement.text
                                sOldValues = sOldValues & "$;$" & oTableElement.text
                            End If
                        End If
                    End If
                Next
                ' The second pass adds fields that exist only in the new set. Elements found in
                ' both sets were handled above. New-only elements with empty text are ignored, so
                ' an added but empty control does not show up as a change.
                For Each oValueElement In oXmlValuesNew.documentElement.childNodes()
                    sKey = oValueElement.nodeName
                    sValue2 = oValueElement.text
                    oTableElement = oXmlValuesOrig.documentElement.selectSingleNode(sKey)
                    If oTableElement Is Nothing And sValue2 <> "" Then
                        If bDialogCtl Then
                            sField = Mid(sKey, 4)
                        Else
                            sField = sKey
                        End If ' This fixes the Problem with the MemoFieldEdit-Control-Names
                        oElementDef = Nothing
                        If lDialogRow <> -1 Then
                            sRow = "_R" & lDialogRow
                            If Right(sField, Len(sRow)) = sRow Then
                                sField = Left(sField, Len(sField) - Len(sRow))
                                oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                            End If
                        Else
                            oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                        End If
                        ' A new-only field is reported only when the table definition knows it. It
                        ' gets an empty old value so the three lists stay aligned.
                        If Not oElementDef Is Nothing Then
                            sFields = sFields & "$;$" & sField
                            sNewValues = sNewValues & "$;$" & sValue2
                            sOldValues = sOldValues & "$;$"
                        End If
                    End If
                Next
                ' Every entry was written with a leading "$;$", so dropping the first three
                ' characters removes the surplus separator: "$;$Name$;$Age" becomes "Name$;$Age".
                ' With no changes, all three strings stay empty and True is still returned.
                sFields = Mid(sFields, 4)
                sNewValues = Mid(sNewValues, 4)
                sOldValues = Mid(sOldValues, 4)
                Return True
            End If
        End If
    End Function

    '***********************************************************************************
    ' Baut aus einem Values-XML-Dokument eine Update-Expression
    '************************************************
    Public Shared Function gbBuildUpdateExpression(ByVal sXMLValuesOrig As String, _
                                                   ByVal sXMLValuesNew As String, _
                                                   ByVal sTableDefFile As String, _
                                                   ByRef sUpdateExpression As String, _
                                                   ByRef sErrorMessage As String, _
                                                   Optional ByVal bDialogCtl As Boolean = False, _
                                                   Optional ByVal lDialogRow As Integer = -1) As Boolean
        ' Builds the SET part of an UPDATE statement, such as "Name='B',Age=3", from the fields
        ' whose values changed. It checks REQUIRED flags and converts each value by the DBTYPE in
        ' the table definition. True is set only at the very end. Every failure leaves the default
        ' False and puts into sErrorMessage a parser reason, the definition's MESSAGE text, or a
        ' code such as "Missing;Name", "NoInt;Age", "NoNumber;Price" or "NoDate;Start".
        Dim oXmlValuesOrig As New XmlDocument, oXmlValuesNew As New XmlDocument
        Dim oXmlTableDef As New XmlDocument
        Dim oElementOrig As XmlNode, oElementNew As XmlNode
        Dim oElementDef As XmlNode = Nothing
        Dim sKey As String, sValue1 As String, sValue2 As String
        Dim bRequired As Boolean
        Dim lType As Integer
        Dim sField As String, sRow As String


        ' On a validation failure the function leaves early, and sUpdateExpression may then
        ' already hold the assignments built before the failing field. Callers must check the
        ' return value before using the expression.
        sUpdateExpression = ""
        sErrorMessage = ""

        ' Lade die Values in das Dokument
        If oXmlValuesOrig.loadXML(sXMLValuesOrig) = False Then
            ' All three documents must load. The first one that fails supplies its parser reason,
            ' and nothing else is done.
            sErrorMessage = oXmlValuesOrig.parseError.reason
        Else
            If oXmlValuesNew.loadXML(sXMLValuesNew) = False Then
                sErrorMessage = oXmlValuesNew.parseError.reason
            Else
                If oXmlTableDef.load(sTableDefFile) = False Then
                    sErrorMessage = oXmlTableDef.parseError.reason
                Else
                    ' Durchlaufe die neuen Values und suche beim Original, 
                    ' bzw. beim TableDef
                    For Each oElementOrig In oXmlValuesOrig.documentElement.childNodes()
                        ' Field names are mapped as in gbGetChangeValues: first the optional
                        ' three-character dialog prefix is dropped, then the "_R<row>" suffix is
                        ' checked when lDialogRow is set.
                        sKey = oElementOrig.nodeName
                        If bDialogCtl Then
                            sField = Mid(sKey, 4)
                        Else
                            sField = sKey
                        End If
                        ' This fixes the Problem with the MemoFieldEdit-Control-Names
                        oElementDef = Nothing
                        If lDialogRow <> -1 Then
                            sRow = "_R" & lDialogRow
                            If Right(sField, Len(sRow)) = sRow Then
                                sField = Left(sField, Len(sField) - Len(sRow))
                                oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                            End If
                        Else
                            oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                        End If
                        ' Elements without a definition are ignored, so extra controls in the
                        ' value XML produce no SQL.
                        If Not oElementDef Is Nothing Then
                            Try
                                ' bRequired is reset before each read, and any error while reading
                                ' REQUIRED is swallowed, so a definition without a readable flag
                                ' counts as optional. Val turns "1" into 1, which converts to
                                ' True; "0" or non-numeric text give False.
                                bRequired = False
                                bRequired = Val(oElementDef.selectSingleNode("REQUIRED").text)
                            Catch
                            End Try
                            oElementNew = oXmlValuesNew.documentElement.selectSingleNode(sKey)
                            ' The field was present before but is missing from the new set. A
                            ' required field stops the build. Any other field is reset: to 0 for
                            ' DBTYPE 1 and 2, to NULL for every other type.
                            If oElementNew Is Nothing Then ' Wert geloescht
                                If bRequired Then
                                    Try
                                        ' The definition's own MESSAGE text is preferred. When it
                                        ' cannot be read, the Catch leaves sErrorMessage empty and
                                        ' the generic "Missing;<field>" code is used instead.
                                        sErrorMessage = oElementDef.selectSingleNode("MESSAGE").text
                                    Catch
                                    End Try
                                    If sErrorMessage = "" Then
                                        sErrorMessage = "Missing;" & sField
                                    End If
                                    Exit Function
                                End If
                                Try
                                    ' lType is reset so that a definition without a readable
                                    ' DBTYPE is handled as type 0 (quoted text) instead of reusing
                                    ' the previous field's type.
                                    lType = 0
                                    lType = glCInt(oElementDef.selectSingleNode("DBTYPE").text)
                                Catch
                                End Try
                                If lType = 1 Or lType = 2 Then
                                    sUpdateExpression = sUpdateExpression & sField & "=0,"
                                Else
                                    sUpdateExpression = sUpdateExpression & sField & "=NULL,"
                                End If
                            Else
                                sValue1 = oElementOrig.text
                                sValue2 = oElementNew.text
                                ' Only values whose text differs produce an assignment. Unlike
                                ' gbGetChangeValues there is no gcCCur comparison here, so "1.50"
                                ' against "1.5" is written again.
                                If sValue1 <> sValue2 Then
                                    ' Clearing a required field is rejected the same way as
                                    ' removing it, with MESSAGE or "Missing;<field>".
                                    If sValue2 = "" And bRequired Then
                                        Try
                                            sErrorMessage = oElementDef.selectSingleNode("MESSAGE").text
                                        Catch
                                        End Try
                                        If sErrorMessage = "" Then
                                            sErrorMessage = "Missing;" & sField
                                        End If
                                        Exit Function
                                    End If
                                    Try
                                        lType = 0
                                        lType = glCInt(oElementDef.selectSingleNode("DBTYPE").text)
                                    Catch
                                    End Try
                                    ' Each DBTYPE turns the new text into a SQL literal. Empty
                                    ' text becomes 0 for types 1 and 2, NULL for types 3 to 5, and
                                    ' NULL through gsStr2Sql for type 0. Values a type cannot
                                    ' accept end the build with an error code. A DBTYPE outside 0
                                    ' to 5 matches no case, and the changed field is left out of
                                    ' the expression without an error.
                                    Select Case lType
                                        Case 0
                                            sUpdateExpression = sUpdateExpression & sField & "=" & gsStr2Sql(sValue2) & ","
                                        Case 1
                                            If IsNumeric(sValue2) Then
                                                ' CInt rounds to the nearest integer with ties to
                                                ' even, so "3.7" is written as 4 and "2.5" as 2.
                                                ' Numeric text outside the Integer range raises an
                                                ' overflow exception to the caller.
                                                sUpdateExpression = sUpdateExpression & sField & "=" & CInt(sValue2) & ","
                                            ElseIf LCase(sValue2) = "true" Then
                                                ' Boolean texts are accepted in any case: "true"
                                                ' becomes -1 and "false" becomes 0. The space before
                                                ' the comma does no harm in SQL and survives the
                                                ' final trim, which removes only the last character.
                                                sUpdateExpression = sUpdateExpression & sField & "=-1 ,"
                                            ElseIf LCase(sValue2) = "false" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                            ElseIf sValue2 = "" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                            Else
                                                sErrorMessage = "NoInt;" & sField
                                                Exit Function
                                            End If
                                        Case 2
                                            If IsNumeric(sValue2) Then
                                                ' Str uses a period as the decimal separator and
                                                ' puts a leading space before non-negative numbers.
                                                ' An input that CDbl reads as 1.5 under the current
                                                ' culture is therefore written as " 1.5" whatever
                                                ' that culture is.
                                                sUpdateExpression = sUpdateExpression & sField & "=" & Str(CDbl(sValue2)) & ","
                                            ElseIf sValue2 = "" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                            Else
                                                sErrorMessage = "NoNumber;" & sField
                                                Exit Function
                                            End If
                                        Case 3
                                            ' gbDate decides whether the text is a date. Accepted
                                            ' values are written by gsDate2Sql as a quoted
                                            ' eight-digit year-month-day literal.
                                            If gbDate(sValue2) Then
                                                sUpdateExpression = sUpdateExpression & sField & "=" & gsDate2Sql(sValue2) & ","
                                            ElseIf sValue2 = "" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                            Else
                                                sErrorMessage = "NoDate;" & sField
                                                Exit Function
                                            End If
                                        Case 4
                                            If gbDate(sValue2) Then
                                                sUpdateExpression = sUpdateExpression & sField & "=" & gsDateTime2Sql(sValue2) & ","
                                            ElseIf sValue2 = "" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                            Else
                                                sErrorMessage = "NoDate;" & sField
                                                Exit Function
                                            End If
                                        Case 5
                                            ' Time text is parsed with gdtTime and written by
                                            ' gsTime2Sql as 'HH:mm:ss.fff'. An unparsable time
                                            ' reports the same "NoDate" code as the date types.
                                            If gbTime(sValue2) Then
                                                sUpdateExpression = sUpdateExpression & sField & "=" & gsTime2Sql(gdtTime(sValue2)) & ","
                                            ElseIf sValue2 = "" Then
                                                sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                            Else
                                                sErrorMessage = "NoDate;" & sField
                                                Exit Function
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                    Next
                    ' Durchlaufe die neuen Values, und suche ob im Original ein Feld fehlt
                    For Each oElementNew In oXmlValuesNew.documentElement.childNodes()
                        ' This pass picks up fields that exist only in the new set and carry a
                        ' non-empty value. They get the same DBTYPE conversions, but no REQUIRED
                        ' check, since their value is non-empty. Removed and unchanged fields were
                        ' handled in the first pass.
                        sKey = oElementNew.nodeName
                        sValue2 = oElementNew.text
                        oElementOrig = oXmlValuesOrig.documentElement.selectSingleNode(sKey)
                        If oElementOrig Is Nothing And sValue2 <> "" Then
                            If bDialogCtl Then
                                sField = Mid(sKey, 4)
                            Else
                                sField = sKey
                            End If ' This fixes the Problem with the MemoFieldEdit-Control-Names
                            oElementDef = Nothing
                            If lDialogRow <> -1 Then
                                sRow = "_R" & lDialogRow
                                If Right(sField, Len(sRow)) = sRow Then
                                    sField = Left(sField, Len(sField) - Len(sRow))
                                    oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                                End If
                            Else
                                oElementDef = oXmlTableDef.documentElement.selectSingleNode(sField)
                            End If
                            ' Only fields known to the definition are added; others are dropped
                            ' without error.
                            If Not oElementDef Is Nothing Then
                                ' Hinzufügen
                                Try
                                    lType = 0
                                    lType = glCInt(oElementDef.selectSingleNode("DBTYPE").text)
                                Catch
                                End Try
                                Select Case lType
                                    Case 0
                                        sUpdateExpression = sUpdateExpression & sField & "=" & gsStr2Sql(sValue2) & ","
                                    Case 1
                                        If IsNumeric(sValue2) Then
                                            sUpdateExpression = sUpdateExpression & sField & "=" & CInt(sValue2) & ","
                                        ElseIf LCase(sValue2) = "true" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=-1 ,"
                                        ElseIf LCase(sValue2) = "false" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                        ElseIf sValue2 = "" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                        Else
                                            sErrorMessage = "NoInt;" & sField
                                            Exit Function
                                        End If
                                    Case 2
                                        If IsNumeric(sValue2) Then
                                            sUpdateExpression = sUpdateExpression & sField & "=" & Str(CDbl(sValue2)) & ","
                                        ElseIf sValue2 = "" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=0 ,"
                                        Else
                                            sErrorMessage = "NoNumber;" & sField
                                            Exit Function
                                        End If
                                    Case 3
                                        If gbDate(sValue2) Then
                                            sUpdateExpression = sUpdateExpression & sField & "=" & gsDate2Sql(sValue2) & ","
                                        ElseIf sValue2 = "" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                        Else
                                            sErrorMessage = "NoDate;" & sField
                                            Exit Function
                                        End If
                                    Case 4
                                        If gbDate(sValue2) Then
                                            sUpdateExpression = sUpdateExpression & sField & "=" & gsDateTime2Sql(sValue2) & ","
                                        ElseIf sValue2 = "" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                        Else
                                            sErrorMessage = "NoDate;" & sField
                                            Exit Function
                                        End If
                                    Case 5
                                        If gbTime(sValue2) Then
                                            sUpdateExpression = sUpdateExpression & sField & "=" & gsTime2Sql(gdtTime(sValue2)) & ","
                                        ElseIf sValue2 = "" Then
                                            sUpdateExpression = sUpdateExpression & sField & "=NULL ,"
                                        Else
                                            sErrorMessage = "NoDate;" & sField
                                            Exit Function
                                        End If
                                End Select
                            End If
                        End If
                    Next
                    ' Every assignment ended with a comma, so the last character is cut off:
                    ' "Name='B',Age=3," becomes "Name='B',Age=3". An empty expression means
                    ' nothing changed, which still counts as success.
                    If sUpdateExpression <> "" Then
                        sUpdateExpression = Left(sUpdateExpression, Len(sUpdateExpression) - 1)
                    End If
                    gbBuildUpdateExpression = True
                    sErrorMessage = ""
                End If
            End If
        End If

    End Function

    '***********************************************************************************
    ' Baut aus einem Values XML-Dokument zwei Strings
    ' InsertFields und InsertValues
    '************************************************
    Public Shared Function gbBuildInsertExpression(ByVal sXMLValues As String, _
                                                   ByVal sTableDefFile As String, _
                                                   ByRef sInsertFields As String, _
                                                   ByRef sInsertValues As String, _
                                                   ByRef sErrorMessage As String, _
                                                   Optional ByVal bDialogCtl As Boolean = False, _
                                                   Optional ByVal lDialogRow As Integer = -1) As Boolean
        ' Errors outside the Resume Next sections jump to PROC_ERR, which replaces them with a
        ' wfSysException carrying a fixed message. Value and definition files that fail to parse
        ' only return False with the parser reason.
        On Error GoTo PROC_ERR

        ' Produces two comma lists for an INSERT: column names in sInsertFields and matching
        ' literals in sInsertValues, e.g. "Name,Age" and "'A',3". It first makes sure every
        ' REQUIRED field of the table definition has a non-empty value. On any failure the result
        ' stays False and sErrorMessage holds a parser reason, the definition's MESSAGE, or a code
        ' such as "Missing;Name" or "NoInt;Age".
        Dim oXmlValues As New XmlDocument, oTableDef As New XmlDocument
        Dim oElement As XmlNode, oElementDef As XmlNode
        Dim sValue As String, bFound As Boolean
        Dim sFieldName As String, lField As Integer, sFieldRow As String
        Dim sTableFieldName As String

        sInsertFields = ""
        sInsertValues = ""
        sErrorMessage = ""

        ' Lade die Values in das Dokument
        If oXmlValues.loadXML(sXMLValues) = False Then
            sErrorMessage = oXmlValues.parseError.reason
            Exit Function
        End If

        If oTableDef.load(sTableDefFile) = False Then
            sErrorMessage = oTableDef.parseError.reason
            Exit Function
        End If

        ' Resume Next lets missing REQUIRED or MESSAGE nodes pass without jumping to PROC_ERR. The
        ' failing statement is skipped and its variable keeps its earlier value.
        On Error Resume Next    ' Das Suchen von Elemente ist relativ lange und versaut Debug

        ' Überpüfen ob alle erwarteten Felder da sind
        For Each oElementDef In oTableDef.documentElement.childNodes()
            ' sValue is reset for each definition, so a missing REQUIRED node leaves "" instead of
            ' the previous field's flag. Val("") is 0, so such a field is treated as optional.
            sValue = ""
            sValue = oElementDef.selectSingleNode("REQUIRED").text
            sTableFieldName = oElementDef.nodeName
            ' For each required field the value elements are scanned. A match needs the same name,
            ' ignoring case, after the prefix and row-suffix mapping, and it needs non-empty text.
            ' An element that is present but empty counts as missing.
            If Val(sValue) <> 0 Then ' Required
                bFound = False
                For Each oElement In oXmlValues.documentElement.childNodes()
                    sFieldName = oElement.nodeName
                    If bDialogCtl Then
                        sFieldName = Mid(sFieldName, 4)
                    End If
                    ' This fixes the Problem with the MemoFieldEdit-Control-Names
                    If lDialogRow <> -1 Then
                        sFieldRow = "_R" & lDialogRow
                        If Right(sFieldName, Len(sFieldRow)) = sFieldRow Then
                            sFieldName = Left(sFieldName, Len(sFieldName) - Len(sFieldRow))
                        Else
                            ' With a row set, elements of another row or without a suffix are
                            ' mapped to "", which matches no definition name. For row 1, "Name_R1"
                            ' counts as Name while "Name_R2" is ignored.
                            sFieldName = ""
                        End If
                    End If
                    If (UCase(sTableFieldName) = UCase(sFieldName)) Then
                        If oElement.text <> "" Then
                            bFound = True
                            Exit For
                        End If
                    End If
                Next
                If Not bFound Then
                    ' sErrorMessage is still empty here. If reading MESSAGE fails under Resume
                    ' Next, the generic "Missing;<field>" code is used.
                    sErrorMessage = oElementDef.selectSingleNode("MESSAGE").text
                    If sErrorMessage = "" Then
                        sErrorMessage = "Missing;" & sTableFieldName
                    End If
                    Exit Function
                End If
            End If
        Next

        ' Normal error handling is restored for the second pass. Inside it, Resume Next is
        ' switched on only around the definition lookup and the value conversion.
        On Error GoTo PROC_ERR

        ' Second pass: every element with non-empty text whose mapped name has a definition adds
        ' one column and one value. Empty elements add nothing, which leaves that column to the
        ' database default.
        For Each oElement In oXmlValues.documentElement.childNodes()
            sValue = oElement.text
            If sValue <> "" Then
                sFieldName = oElement.nodeName
                If bDialogCtl Then
                    sFieldName = Mid(sFieldName, 4)
                End If
                ' This fixes the Problem with the MemoFieldEdit-Control-Names
                If lDialogRow <> -1 Then
                    sFieldRow = "_R" & lDialogRow
                    If Right(sFieldName, Len(sFieldRow)) = sFieldRow Then
                        sFieldName = Left(sFieldName, Len(sFieldName) - Len(sFieldRow))
                    Else
                        sFieldName = ""
                    End If
                End If
                ' Jetzt erst den FieldNamen haben
                On Error Resume Next
                ' This reset means an element whose lookup fails or is skipped is not paired with
                ' the previous element's definition.
                oElementDef = Nothing
                If sFieldName <> "" Then
                    oElementDef = oTableDef.documentElement.selectSingleNode(sFieldName)
                End If
                If Not oElementDef Is Nothing Then
                    ' The column name comes from the definition node, so the INSERT uses its
                    ' spelling and case rather than the control name.
                    sTableFieldName = oElementDef.nodeName
                    ' A missing DBTYPE keeps 0, and the value is written as quoted text.
                    lField = 0
                    lField = glCInt(oElementDef.selectSingleNode("DBTYPE").text)
                    ' The column is added before the type switch, and each case 0 to 5 that
                    ' succeeds adds one literal at the same position. The conversions match
                    ' gbBuildUpdateExpression: booleans become -1 or 0, numbers go through Str,
                    ' and dates and times go through gsDate2Sql, gsDateTime2Sql and gsTime2Sql.
                    sInsertFields = sInsertFields & sTableFieldName & ","
                    Select Case lField
                        Case 0
                            sInsertValues = sInsertValues & gsStr2Sql(sValue) & ","
                        Case 1
                            If IsNumeric(sValue) Then
                                sInsertValues = sInsertValues & CInt(sValue) & ","
                            ElseIf LCase(sValue) = "true" Then
                                sInsertValues = sInsertValues & "-1 ,"
                            ElseIf LCase(sValue) = "false" Then
                                sInsertValues = sInsertValues & "0 ,"
                            ElseIf sValue = "" Then
                                sInsertValues = sInsertValues & "0 ,"
                            Else
                                sErrorMessage = "NoInt;" & sTableFieldName
                                Exit Function
                            End If
                        Case 2
                            If IsNumeric(sValue) Then
                                sInsertValues = sInsertValues & Str(CDbl(sValue)) & ","
                            ElseIf sValue = "" Then
                                sInsertValues = sInsertValues & "0 ,"
                            Else
                                sErrorMessage = "NoNumber;" & sTableFieldName
                                Exit Function
                            End If
                        Case 3
                            If gbDate(sValue) Then
                                sInsertValues = sInsertValues & gsDate2Sql(sValue) & ","
                            ElseIf sValue = "" Then
                                sInsertValues = sInsertValues & "NULL ,"
                            Else
                                sErrorMessage = "NoDate;" & sTableFieldName
                                Exit Function
                            End If
                        Case 4
                            If gbDate(sValue) Then
                                sInsertValues = sInsertValues & gsDateTime2Sql(sValue) & ","
                            ElseIf sValue = "" Then
                                sInsertValues = sInsertValues & "NULL ,"
                            Else
                                sErrorMessage = "NoDate;" & sTableFieldName
                                Exit Function
                            End If
                        Case 5
                            If gbTime(sValue) Then
                                sInsertValues = sInsertValues & gsTime2Sql(gdtTime(sValue)) & ","
                            ElseIf sValue = "" Then
                                sInsertValues = sInsertValues & "NULL ,"
                            Else
                                sErrorMessage = "NoDate;" & sTableFieldName
                                Exit Function
                            End If
                    End Select
                End If
                On Error GoTo PROC_ERR
            End If
        Next

        ' Trailing commas are removed from both lists, so "Name,Age," and "'A',3," become
        ' "Name,Age" and "'A',3".
        If sInsertFields <> "" Then
            sInsertFields = Left(sInsertFields, Len(sInsertFields) - 1)
        End If
        If sInsertValues <> "" Then
            sInsertValues = Left(sInsertValues, Len(sInsertValues) - 1)
        End If

        gbBuildInsertExpression = True
        sErrorMessage = ""
        Exit Function
PROC_ERR:
        ' Any unexpected error ends here. Its original text is not carried into the
        ' wfSysException.
        Throw New wfSysException("Error in gbBuildInsert Expression")
    End Function

    '***********************************************************************************
    ' Konvertiert einen String in einen SQL-String
    '************************************************
    Public Shared Function gsStr2Sql(ByVal sValue As String) As String
        ' Same as the two-argument form with no length limit.
        Return gsStr2Sql(sValue, 0)
    End Function

    '***********************************************************************************
    ' Konvertiert einen String in einen SQL-String
    '************************************************
    Public Shared Function gsStr2Sql(ByVal sValue As String, ByVal lMaxLen As Integer) As String
        ' An empty string becomes the unquoted keyword NULL; so does Nothing, which VB compares
        ' equal to "". Any other text is cut to lMaxLen characters when lMaxLen is positive, then
        ' wrapped in single quotes with embedded quotes doubled. Example: "O'Neil" gives
        ' 'O''Neil', and ("Hello", 3) gives 'Hel'. The cut happens before the doubling, so the
        ' literal can hold more than lMaxLen characters.
        If sValue = "" Then
            gsStr2Sql = "NULL"
        Else
            If lMaxLen > 0 Then
                sValue = Left(sValue, lMaxLen)
            End If
            gsStr2Sql = "'" & Replace(sValue, "'", "''") & "'"
        End If
    End Function

    '***********************************************************************************
    ' Erzeugt aus einem Suchbegiff eineSQL-WhereClause, dabei wird auch die Anzahl Leer-Stringts aufgelöst
    '************************************************
    Public Shared Function gsStr2SqlClause(ByVal sValue As String) As String
        Dim sSqlValue As String

        ' Returns a ready comparison fragment. An empty value gives " IS NULL ", because "= NULL"
        ' never matches in SQL; any other value gives " = 'text'". The text "NULL" itself comes
        ' back quoted as 'NULL', so it is not mistaken for the keyword.
        sSqlValue = gsStr2Sql(sValue)
        If sSqlValue = "NULL" Then
            Return " IS NULL "
        Else
            Return " = " & sSqlValue
        End If
    End Function

    '***********************************************************************************
    ' Concatiert eine Liste von Strings, die mit Delimiter getrennt sind
    ' in einen SQL-String
    '************************************************
    Public Shared Function gsSeparetedStringToSQL(ByVal sString As String, _
                                                  ByVal sDelimiter As String) As String
        Dim iCount As Integer
        Dim asSplitValues As String()

        ' Splits on the delimiter, converts each item with gs2Sql and joins the items with commas
        ' for use in an IN list. When the string or the delimiter is empty, the input comes back
        ' unchanged.
        If sString <> "" AndAlso sDelimiter <> "" Then
            asSplitValues = Split(sString, sDelimiter)

            For iCount = 0 To UBound(asSplitValues)
                asSplitValues(iCount) = gs2Sql(asSplitValues(iCount))
            Next iCount

            gsSeparetedStringToSQL = Join(asSplitValues, ",")
        Else
            gsSeparetedStringToSQL = sString
        End If

    End Function

    '***********************************************************************************
    ' Concatiert eine Liste von Str, die mit Delimiter getrennt sind
    ' in einen SQL-String
    '************************************************
    Public Shared Function gsSeparetedIntStringToSQL(ByVal sString As String, _
                                                     ByVal sDelimiter As String) As String
        Dim iCount As Integer
        Dim asSplitValues As String()

        ' Same as gsSeparetedStringToSQL, but each item goes through glCInt and is written as a
        ' bare number, so "1;2;3" with ";" gives "1,2,3".
        If sString <> "" AndAlso sDelimiter <> "" Then
            asSplitValues = Split(sString, sDelimiter)

            For iCount = 0 To UBound(asSplitValues)
                asSplitValues(iCount) = glCInt(asSplitValues(iCount)).ToString()
            Next iCount

            gsSeparetedIntStringToSQL = Join(asSplitValues, ",")
        Else
            gsSeparetedIntStringToSQL = sString
        End If

    End Function

    ''' <summary>
    ''' Fills placeholders in an SQL template from the client's properties. $Database$, $User$ and
    ''' $Language$ become quoted literals via gsStr2Sql, while $Division$ is inserted as the bare
    ''' division number. So "Div=$Division$ AND Usr=$User$" becomes a usable clause.
    ''' </summary>
    Public Shared Function gsReplaceClientInfos(ByVal oClientInfo As ClientInfo, ByVal sInfo As String) As String
        sInfo = Replace(sInfo, "$Database$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
        sInfo = Replace(sInfo, "$User$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
        sInfo = Replace(sInfo, "$Division$", oClientInfo.oClientProperties.lDivisionNr, True)
        sInfo = Replace(sInfo, "$Language$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentLanguage), True)
        Return sInfo
    End Function

    '*********************************************************************************************************
    ' Erzeugt aus einem übergebenen Rs eine neue Kopie
    ' Wenn bOnlyStructure = TRUE, dann wird eine Rs kopiert, selbst wenn der Source leer sein sollte
    '********************************************************************************************************
    Public Shared Function grsCopyRecordset(ByVal rsSource As Recordset) As Recordset
        ' Copies both the structure and all rows.
        Return grsCopyRecordset(rsSource, False)
    End Function
    ''' <summary>
    ''' Builds a new recordset with the source's field names, sizes and types in the same order,
    ''' then copies every row by position. Unnamed source fields are numbered in their own sequence,
    ''' so fields "", "Name", "" become "fld1", "Name", "fld2". With bOnlyStructure, the empty
    ''' recordset is returned right after the fields are created, which gbReOrderRs relies on.
    ''' </summary>
    Public Shared Function grsCopyRecordset(ByVal rsSource As Recordset, ByVal bOnlyStructure As Boolean) As Recordset
        Dim rsDest As New Recordset
        Dim lCount As Integer = 1
        Dim oField As Field, oNewField As Field
        Dim sFieldname As String
        Dim lFields As Integer

        ' Rs aufbauen
        For Each oField In rsSource.Fields
            If oField.Name = "" Then
                sFieldname = "fld" & lCount
                lCount += 1
            Else
                sFieldname = oField.Name
            End If
            oNewField = New Field(rsDest, -1, sFieldname, oField.Size, oField.Type)
            ' When adding under the name raises wfSysException, the same field is added again with
            ' an empty key, so a name the collection rejects does not stop the copy.
            Try
                rsDest.Fields.Add(oNewField, sFieldname, -1, -1)
            Catch ex As wfSysException
                rsDest.Fields.Add(oNewField, "", -1, -1) ' Dasselbe nochmals mit leeren Namen aufrufen
            End Try
        Next
        If bOnlyStructure Then
            Return rsDest
        End If

        ' Errors from MoveFirst are ignored, so if rewinding fails the copy starts from wherever
        ' the cursor stands.
        Try
            rsSource.MoveFirst()
        Catch
        End Try
        While Not rsSource.EOF
            rsDest.AddNew()
            lFields = rsSource.Fields.Count - 1
            ' Values are copied by index. This works because the destination fields were created
            ' in the source's order just above.
            For lCount = 0 To lFields
                rsDest(lCount).Value = rsSource(lCount).Value
            Next
            rsSource.MoveNext()
        End While

        ' Both recordsets are rewound afterwards, so the caller's source is not left at EOF and
        ' the copy starts on its first row.
        Try
            rsSource.MoveFirst()
        Catch
        End Try

        ' Nach dem Kopieren den ersten Record wieder aktiv setzen
        Try
            rsDest.MoveFirst()
        Catch

        End Try

        Return rsDest

    End Function
    ''' <summary>
    ''' Copies the structure and only lPositionCount rows, starting at AbsolutePosition
    ''' lStartPosition. The count is clamped to the rows that remain: with 10 records, start 8 and
    ''' count 5, it becomes 2. A start at or beyond the record count leaves nothing to copy.
    ''' </summary>
    Public Shared Function grsCopyRecordset(ByVal rsSource As Recordset, _
                                            ByVal lStartPosition As Integer, _
                                            ByVal lPositionCount As Integer) As Recordset
        Dim rsDest As New Recordset
        ' lCount starts at 1 to number unnamed fields and is reused later as a field index.
        Dim lCount As Integer = 1
        Dim oField As Field, oNewField As Field
        Dim sFieldname As String
        Dim lFields As Integer, lCurPos As Integer

        ' Rs aufbauen
        For Each oField In rsSource.Fields
            If oField.Name = "" Then
                sFieldname = "fld" & lCount
                lCount += 1
            Else
                sFieldname = oField.Name
            End If
            oNewField = New Field(rsDest, -1, sFieldname, oField.Size, oField.Type)
            Try
                rsDest.Fields.Add(oNewField, sFieldname, -1, -1)
            Catch ex As wfSysException
                rsDest.Fields.Add(oNewField, "", -1, -1) ' Dasselbe nochmals mit leeren Namen aufrufen
            End Try
        Next

        Try
            rsSource.MoveFirst()
        Catch
        End Try

        If rsSource.RecordCount < lStartPosition + lPositionCount Then
            lPositionCount = rsSource.RecordCount - lStartPosition
        End If
        ' The source is placed directly on the start row; the loop then reads onward with
        ' MoveNext.
        rsSource.AbsolutePosition = lStartPosition

        For lCurPos = 0 To lPositionCount - 1
            rsDest.AddNew()
            lFields = rsSource.Fields.Count - 1
            For lCount = 0 To lFields
                rsDest(lCount).Value = rsSource(lCount).Value
            Next
            rsSource.MoveNext()
        Next

        Try
            rsSource.MoveFirst()
        Catch
        End Try

        ' Nach dem Kopieren den ersten Record wieder aktiv setzen
        Try
            rsDest.MoveFirst()
        Catch

        End Try

        Return rsDest

    End Function

    '*********************************************************************************************************
    ' Kopiert die Daten in einen bestehenden oder leeren Rs
    ' Wenn der Dest leer ist, dann wird einer gebildet, ist er aber vorhanden, so wird er weitergefüllt
    '********************************************************************************************************
    Public Shared Function gbCopyIntoRecordset(ByVal rsSource As Recordset, _
                                               ByRef rsDest As Recordset) As Boolean
        Dim oField As Field, oNewField As Field
        Dim lCount As Integer
        Dim sFieldname As String

        ' When no destination exists, one is created with the source structure and the source is
        ' rewound. An existing destination is filled from the source's current position onward,
        ' without rewinding. It must hold the source's fields in the same order, because values
        ' are copied by index.
        If rsDest Is Nothing Then
            rsDest = New Recordset
            lCount = 1
            For Each oField In rsSource.Fields
                If oField.Name = "" Then
                    sFieldname = "fld" & lCount
                    lCount += 1
                Else
                    sFieldname = oField.Name
                End If
                oNewField = New Field(rsDest, -1, sFieldname, oField.Size, oField.Type)
                rsDest.Fields.Add(oNewField, sFieldname, -1, -1)
            Next
            ' Only the rewind may fail silently; On Error GoTo 0 restores normal exception flow.
            On Error Resume Next
            rsSource.MoveFirst()
            On Error GoTo 0
        End If

        While Not rsSource.EOF
            rsDest.AddNew()
            For lCount = 0 To rsSource.Fields.Count - 1
                rsDest(lCount).Value = rsSource(lCount).Value
            Next
            rsSource.MoveNext()
        End While

        ' Both cursors are rewound after copying, and errors there are ignored. True is returned
        ' whenever the loop finishes.
        On Error Resume Next
        rsSource.MoveFirst()
        rsDest.MoveFirst()
        On Error GoTo 0

        gbCopyIntoRecordset = True
    End Function

    '*********************************************************************************************************
    ' Wandelt ein Datum in den SQL-konformen Datums-String um, datumstring so übzergeben werden, wie es auf dem Server ist
    '********************************************************************************************************
    Public Shared Function gsDate2Sql(ByVal vntDate As Object) As String
        Dim dtDate As DateTime

        ' Nothing gives NULL. A string ending in "." loses that dot first, so a date typed with a
        ' trailing period still parses.
        If vntDate Is Nothing Then
            Return "NULL"
        End If

        If TypeOf vntDate Is String Then
            If Right(vntDate, 1) = "." Then
                vntDate = Left(vntDate, Len(vntDate) - 1)
            End If
        End If

        ' Values that gbDate rejects become NULL rather than an error. Accepted values are read
        ' with CDate under the current culture.
        If gbDate(vntDate) = False Then
            gsDate2Sql = "NULL"
        Else
            'Wenn Client und Server einen unterschiedlichen DateFormat haben
            'sollte hier eine Strategie dazu kommen
            dtDate = CDate(vntDate)
            ' The literal is the eight-digit year-month-day form without separators, e.g.
            ' 'yyyyMMdd'. Its reading does not depend on a day-month order setting.
            gsDate2Sql = "'" & dtDate.Year.ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00") & "'"
        End If

    End Function

    '*********************************************************************************************************
    ' Wandelt ein Datumszeit in den SQL-konformen Datums-String um, datumstring so übzergeben werden, wie es auf dem Server ist
    '********************************************************************************************************
    Public Shared Function gsDateTime2Sql(ByVal vntDateTime As Object) As String
        ' Includes milliseconds.
        Return gsDateTime2Sql(vntDateTime, True)
    End Function
    Public Shared Function gsDateTime2Sql(ByVal vntDateTime As Object, ByVal bMilliseconds As Boolean) As String
        Dim dtDateTime As DateTime

        If vntDateTime Is Nothing Then
            Return "NULL"
        End If

        If TypeOf vntDateTime Is String Then
            If Right(vntDateTime, 1) = "." Then
                vntDateTime = Left(vntDateTime, Len(vntDateTime) - 1)
            End If
        End If

        ' Wenn Client und Server einen unterschiedlichen DateFormat haben
        ' sollte hier eine Strategie dazu kommen
        If gbDate(vntDateTime) Then
            dtDateTime = CDate(vntDateTime)
            gsDateTime2Sql = "'" & dtDateTime.Year.ToString("0000") & dtDateTime.Month.ToString("00") & dtDateTime.Day.ToString("00") & " "
            gsDateTime2Sql &= dtDateTime.Hour.ToString("00") & ":" & dtDateTime.Minute.ToString("00") & ":" & dtDateTime.Second.ToString("00")
            If bMilliseconds Then
                gsDateTime2Sql &= "." & dtDateTime.Millisecond.ToString("000")
            End If
            gsDateTime2Sql &= "'"
        ElseIf gbTime(vntDateTime) Then
            dtDateTime = gdtTime(CStr(vntDateTime))
            gsDateTime2Sql = "'" & dtDateTime.Hour.ToString("00") & ":" & dtDateTime.Minute.ToString("00") & ":" & dtDateTime.Second.ToString("00")
            If bMilliseconds Then
                gsDateTime2Sql &= "." & dtDateTime.Millisecond.ToString("000")
            End If
            gsDateTime2Sql &= "'"
        Else
            gsDateTime2Sql = "NULL"
        End If

    End Function

    '*********************************************************************************************************
    ' Wandelt ein Datum in den SQL-konformen Datums-String um, datumstring so übzergeben werden, wie es auf dem Server ist
    '********************************************************************************************************
    Public Shared Function gsTime2Sql(ByVal dtTime As Date) As String
        ' Only the time of day is written, always with milliseconds, as 'HH:mm:ss.fff'. The date
        ' part of dtTime is ignored.
        gsTime2Sql = "'" & dtTime.Hour.ToString("00") & ":" & dtTime.Minute.ToString("00") & ":" & dtTime.Second.ToString("00")
        gsTime2Sql &= "." & dtTime.Millisecond.ToString("000")
        gsTime2Sql &= "'"
    End Function
    '*********************************************************************************************************
    ' Wandelt ein DateTimeOffset in den SQL-konformen Datetimeoffeset-String um, datumstring so übzergeben werden, wie es auf dem Server ist
    '********************************************************************************************************
    Public Shared Function gsDateTimeOffset2Sql(ByVal vntDateTimeOffset As DateTimeOffset?) As String
        ' A null value gives NULL. Otherwise the value is turned into text and parsed back with
        ' the current culture, converted to UTC and written with the "u" pattern as 'yyyy-MM-dd
        ' HH:mm:ssZ'. The original offset is folded into the UTC time and milliseconds are
        ' dropped. If the round trip fails, the result is NULL.
        If vntDateTimeOffset Is Nothing Then
            Return "NULL"
        Else
            ' Wenn Client und Server einen unterschiedlichen DateFormat haben
            ' sollte hier eine Strategie dazu kommen
            Dim dtndtoValue As DateTimeOffset
            Dim boReslt As Boolean = DateTimeOffset.TryParse(vntDateTimeOffset.ToString, dtndtoValue)
            If boReslt Then
                Return "'" & dtndtoValue.ToUniversalTime.ToString("u", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                Return "NULL"
            End If
        End If
    End Function

    '*********************************************************************************************************
    ' Wandelt ein Einzel-Rs in eine XML-Struktur, anstelle von DBNULL wird <Fieldname></fieldname> geschrieben
    '********************************************************************************************************
    Public Shared Function gsRecord2Xml(ByVal rs As Recordset) As String
        ' Writes empty elements for null fields.
        Return gsRecord2Xml(rs, True)
    End Function
    ''' <summary>
    ''' Writes only the current record, as a &lt;RECORD&gt; element with one child per field;
    ''' rowguid is skipped in any letter case. Unnamed fields become &lt;Empty&gt;. DBNull fields
    ''' appear as &lt;Field/&gt; only when bEmptyValues is set. At EOF, and only with bEmptyValues,
    ''' an empty child is written for every field, rowguid included.
    ''' </summary>
    Public Shared Function gsRecord2Xml(ByVal rs As Recordset, ByVal bEmptyValues As Boolean) As String
        Dim oString As New FastString
        Dim oField As Field
        Dim sValue As String, sFieldname As String

        If rs Is Nothing Then
            Throw New Exception("gsRecord2Xml: rs is nothing")
        End If

        oString.bAppend("<RECORD>" & vbCrLf)

        If Not rs.EOF Then
            For Each oField In rs.Fields
                If LCase(oField.Name) <> "rowguid" Then
                    sFieldname = oField.Name
                    If sFieldname = "" Then
                        sFieldname = "Empty"
                    End If
                    If IsDBNull(oField.Value) Then
                        If bEmptyValues Then
                            oString.bAppend("    <" & sFieldname & "/>" & vbCrLf)
                        End If
                    Else
                        sValue = oField.sValue
                        ' "&" must be escaped first; doing it later would turn the "&lt;" produced
                        ' by the next line into "&amp;lt;". Example: A&B<C becomes A&amp;B&lt;C.
                        sValue = Replace(sValue, "&", "&amp;")
                        sValue = Replace(sValue, "<", "&lt;")
                        sValue = Replace(sValue, ">", "&gt;")
                        sValue = Replace(sValue, "'", "&apos;")
                        sValue = Replace(sValue, """", "&quot;")
                        oString.bAppend("    <" & sFieldname & ">" & sValue & "</" & sFieldname & ">" & vbCrLf)
                    End If
                End If
            Next
        Else
            If bEmptyValues Then
                For Each oField In rs.Fields
                    sFieldname = oField.Name
                    If sFieldname = "" Then
                        sFieldname = "Empty"
                    End If
                    oString.bAppend("    <" & sFieldname & "/>" & vbCrLf)
                Next
            End If
        End If

        oString.bAppend("</RECORD>" & vbCrLf)

        Return oString.sString

    End Function
    Public Shared Function gsRecord2XmlCData(ByVal rs As Recordset) As String
        Return gsRecord2XmlCData(rs, True)
    End Function
    ''' <summary>
    ''' Like gsRecord2Xml, but memo fields are written inside a CDATA section with their raw sValue
    ''' text, unescaped and without line breaks. Other fields are escaped as usual. A null memo
    ''' field with bEmptyValues still gets a CDATA section filled from sValue. There is no check for
    ''' a missing recordset here.
    ''' </summary>
    Public Shared Function gsRecord2XmlCData(ByVal rs As Recordset, ByVal bEmptyValues As Boolean) As String
        Dim oString As New FastString
        Dim oField As Field
        Dim sValue As String, sFieldname As String

        oString.bAppend("<RECORD>" & vbCrLf)

        If Not rs.EOF Then
            For Each oField In rs.Fields
                If LCase(oField.Name) <> "rowguid" Then
                    sFieldname = oField.Name
                    If sFieldname = "" Then
                        sFieldname = "Empty"
                    End If
                    If IsDBNull(oField.Value) Then
                        If bEmptyValues Then
                            If Not oField.IsMemo Then
                                oString.bAppend("        <" & sFieldname & "/>" & vbCrLf)
                            Else
                                oString.bAppend("<" & sFieldname & ">")
                                oString.bAppend("<![CDATA[")
                                oString.bAppend(oField.sValue)
                                oString.bAppend("]]>")
                                oString.bAppend("</" & sFieldname & ">")
                            End If
                        End If
                    Else
                        sValue = oField.sValue
                        sValue = Replace(sValue, "&", "&amp;")
                        sValue = Replace(sValue, "<", "&lt;")
                        sValue = Replace(sValue, ">", "&gt;")
                        sValue = Replace(sValue, "'", "&apos;")
                        sValue = Replace(sValue, """", "&quot;")
                        If Not oField.IsMemo Then
                            oString.bAppend("        <" & sFieldname & ">" & sValue & "</" & sFieldname & ">" & vbCrLf)
                        Else
                            oString.bAppend("<" & sFieldname & ">")
                            oString.bAppend("<![CDATA[")
                            oString.bAppend(oField.sValue)
                            oString.bAppend("]]>")
                            oString.bAppend("</" & sFieldname & ">")
                        End If
                    End If
                End If
            Next
        Else
            If bEmptyValues Then
                For Each oField In rs.Fields
                    sFieldname = oField.Name
                    If sFieldname = "" Then
                        sFieldname = "Empty"
                    End If
                    oString.bAppend("    <" & sFieldname & "/>" & vbCrLf)
                Next
            End If
        End If

        oString.bAppend("</RECORD>" & vbCrLf)

        Return oString.sString

    End Function
    '*********************************************************************************************************
    ' Wandelt ein Rs in eine XML-Struktur, anstelle von DBNULL wird <Fieldname></fieldname> geschrieben
    '********************************************************************************************************
    Public Shared Function gsRecordset2XmlCData(ByVal rs As Recordset) As String
        Return gsRecordset2XmlCData(rs, True)
    End Function
    ''' <summary>
    ''' Writes every record from the current cursor position to EOF, each as a &lt;RECORD&gt; inside
    ''' &lt;RECORDSET&gt;, with the CDATA handling of gsRecord2XmlCData. The cursor is not rewound
    ''' before or after. Callers must position it first and will find it at EOF afterwards.
    ''' </summary>
    Public Shared Function gsRecordset2XmlCData(ByVal rs As Recordset, ByVal bEmptyValues As Boolean) As String
        Dim oString As New FastString
        Dim oField As Field
        Dim sValue As String, sFieldname As String

        oString.bAppend("<RECORDSET>" & vbCrLf)

        While Not rs.EOF()
            oString.bAppend("    <RECORD>" & vbCrLf)
            For Each oField In rs.Fields
                If LCase(oField.Name) <> "rowguid" Then
                    sFieldname = oField.Name
                    If sFieldname = "" Then
                        sFieldname = "Empty"
                    End If
                    If IsDBNull(oField.Value) Then
                        If bEmptyValues Then
                            If Not oField.IsMemo Then
                                oString.bAppend("        <" & sFieldname & "/>" & vbCrLf)
                            Else
                                oString.bAppend("<" & sFieldname & ">")
                                oString.bAppend("<![CDATA[")
                                oString.bAppend(oField.sValue)
                                oString.bAppend("]]>")
                                oString.bAppend("</" & sFieldname & ">")
                            End If
                        End If
                    Else
                        sValue = oField.sValue
                        sValue = Replace(sValue, "&", "&amp;")
                        sValue = Replace(sValue, "<", "&lt;")
                        sValue = Replace(sValue, ">", "&gt;")
                        sValue = Replace(sValue, "'", "&apos;")
                        sValue = Replace(sValue, """", "&quot;")
                        If Not oField.IsMemo Then
                            oString.bAppend("        <" & sFieldname & ">" & sValue & "</" & sFieldname & ">" & vbCrLf)
                        Else
                            oString.bAppend("<" & sFieldname & ">")
                            oString.bAppend("<![CDATA[")
                            oString.bAppend(oField.sValue)
                            oString.bAppend("]]>")
                            oString.bAppend("</" & sFieldname & ">")
                        End If
                    End If
                End If
            Next
            oString.bAppend("    </RECORD>" & vbCrLf)
            rs.MoveNext()
        End While

        oString.bAppend("</RECORDSET>" & vbCrLf)

        Return oString.sString

    End Function
    '*********************************************************************************************************
    ' Wandelt ein Rs in eine XML-Struktur, anstelle von DBNULL wird <Fieldname></fieldname> geschrieben
    '********************************************************************************************************
    Public Shared Function gsRecordset2Xml(ByVal rs As Recordset) As String
        Return gsRecordset2Xml(rs, True)
    End Function
    ''' <summary>
    ''' Same walk as gsRecordset2XmlCData without CDATA: rows from the current position to EOF,
    ''' rowguid skipped, nulls as empty elements when bEmptyValues is set, values escaped. The
    ''' recordset is left at EOF.
    ''' </summary>
    Public Shared Function gsRecordset2Xml(ByVal rs As Recordset, ByVal bEmptyValues As Boolean) As String
        Dim oString As New FastString
        Dim oField As Field
        Dim sValue As String, sFieldname As String

        If rs Is Nothing Then
            Throw New Exception("gsRecordset2Xml: rs is nothing")
        End If

        oString.bAppend("<RECORDSET>" & vbCrLf)

        While Not rs.EOF()
            oString.bAppend("    <RECORD>" & vbCrLf)
            For Each oField In rs.Fields
                sFieldname = oField.Name
                If sFieldname = "" Then
                    sFieldname = "Empty"
                End If
                If LCase(oField.Name) <> "rowguid" Then
                    If IsDBNull(oField.Value) Then
                        If bEmptyValues Then
                            oString.bAppend("        <" & sFieldname & "/>" & vbCrLf)
                        End If
                    Else
                        sValue = oField.sValue
                        sValue = Replace(sValue, "&", "&amp;")
                        sValue = Replace(sValue, "<", "&lt;")
                        sValue = Replace(sValue, ">", "&gt;")
                        sValue = Replace(sValue, "'", "&apos;")
                        sValue = Replace(sValue, """", "&quot;")
                        oString.bAppend("        <" & sFieldname & ">" & sValue & "</" & sFieldname & ">" & vbCrLf)
                    End If
                End If
            Next
            oString.bAppend("    </RECORD>" & vbCrLf)
            rs.MoveNext()
        End While

        oString.bAppend("</RECORDSET>" & vbCrLf)

        Return oString.sString

    End Function

    '*********************************************************************************************************
    ' Wandelt ein Filter-XML in einen SQL-WhereClause string
    '********************************************************************************************************
    Public Shared Function gsBuildTableClause(ByVal oClientInfo As ClientInfo, ByVal sTables As String, ByVal sXmlClause As String) As String
        ' Turns filter XML into a WHERE clause. Each child of the root supplies TableField, CmpOp
        ' and CmpValue; each entry becomes one condition from msFilterClause, and all are joined
        ' with AND. Field types come from an empty query on sTables. Example: a text field Status
        ' with "=" and "A;B", plus an integer Age with "gt" and "30", gives "(Status = 'A' OR
        ' Status = 'B') AND Age > 30".
        Dim rsSrcTables As Recordset
        Dim sClause As String = ""
        Dim sFields As String = ""
        Dim sOps As String = ""
        Dim sValues As String = ""
        Dim lCount As Integer
        Dim sFiel As String
        Dim asFields() As String, asValues() As String, asOps() As String
        Dim lMax As Integer

        Dim sTmpClause As String

        ' collect all clauses
        Dim oXmlClause As New XmlDocument, oClauseNode As XmlNode

        ' A filter that fails to parse is logged and yields an empty clause instead of an
        ' exception.
        If oXmlClause.loadXML(sXmlClause) = False Then
            ' error in load of xml
            oClientInfo.LogSysEvent("Xml parse error in gsBuildTableClause:" & oXmlClause.parseError.reason)
            Return ""
        End If

        ' collect parts 
        Try
            ' The three parts are collected into comma lists matched by position, so field names,
            ' operators and values must not contain commas. An exception while reading a node
            ' stops the collection, and the parts gathered so far are kept.
            For Each oClauseNode In oXmlClause.documentElement.childNodes()
                If sFields <> "" Then
                    sFields = sFields & ","
                End If
                sFields = sFields & oClauseNode.selectSingleNode("TableField").text
                If sOps <> "" Then
                    sOps = sOps & ","
                End If
                sOps = sOps & oClauseNode.selectSingleNode("CmpOp").text
                If sValues <> "" Then
                    sValues = sValues & ","
                End If
                sValues = sValues & oClauseNode.selectSingleNode("CmpValue").text
            Next
        Catch
        End Try

        If sFields = "" Then
            Return ""
        End If

        ' bestimme typen (zu schaun: assoziationen ergänzen)
        asFields = Split(sFields, ",")
        ' One extra comma per field makes asValues at least as long as asFields, so a trailing
        ' empty value still has an index. Two fields with values "5" and "" give "5,", padded to
        ' "5,,,", which splits into four entries.
        sValues = sValues & New String(","c, UBound(asFields) + 1)
        asValues = Split(sValues, ",")
        asOps = Split(sOps, ",")

        ' The "1=2" condition returns no rows but exposes the type of each listed field in the
        ' listed order. lCount therefore indexes the type, operator, value and field name
        ' together.
        rsSrcTables = grsGetDBRecordset(oClientInfo, sFields, sTables, "1=2")
        For lCount = 0 To rsSrcTables.Fields.Count - 1
            ' An "=" with ";" in the value means several alternatives for one field. Each part
            ' gets its own condition, and the non-empty ones are ORed inside parentheses.
            If asOps(lCount) = "=" And InStr(1, asValues(lCount), ";") <> 0 Then
                ' multivalue für 1 feld
                Dim asSplitValues() As String

                asSplitValues = Split(asValues(lCount), ";")
                sTmpClause = ""
                For lMax = 0 To UBound(asSplitValues)
                    sFiel = msFilterClause(oClientInfo, rsSrcTables(lCount).Type, _
                                           asSplitValues(lMax), asFields(lCount), asOps(lCount))
                    If sFiel <> "" Then
                        If sTmpClause <> "" Then
                            sTmpClause = sTmpClause & " OR "
                        End If
                        sTmpClause = sTmpClause & sFiel
                    End If
                Next
                If sTmpClause <> "" Then
                    If sClause <> "" Then
                        sClause = sClause & " AND "
                    End If
                    sClause = sClause & "(" & sTmpClause & ")"
                End If
            Else
                sFiel = msFilterClause(oClientInfo, rsSrcTables(lCount).Type, _
                                       asValues(lCount), asFields(lCount), asOps(lCount))
                ' Empty conditions, such as non-numeric input for a number field, are left out of
                ' the AND chain.
                If sFiel <> "" Then
                    If sClause <> "" Then
                        sClause = sClause & " AND "
                    End If
                    sClause = sClause & sFiel
                End If
            End If
        Next
        Return sClause

    End Function

    '*********************************************************************************************************
    ' Fügt einen Filter mit AND ein
    '********************************************************************************************************
    Public Shared Function gsClauseAnd(ByVal sClause As String, ByVal sSubClause As String) As String
        Return gsClauseAnd(sClause, sSubClause, True)
    End Function
    ''' <summary>
    ''' Joins with " AND " only when both parts are non-empty; otherwise the concatenation returns
    ''' whichever part is filled. With bAdd False, sClause comes back unchanged. Neither side is
    ''' parenthesised, so a part containing OR must already be wrapped: "A=1" and "B=2" give "A=1
    ''' AND B=2".
    ''' </summary>
    Public Shared Function gsClauseAnd(ByVal sClause As String, ByVal sSubClause As String, ByVal bAdd As Boolean) As String
        If bAdd Then
            If sClause <> "" And sSubClause <> "" Then
                gsClauseAnd = sClause & " AND " & sSubClause
            Else
                gsClauseAnd = sClause & sSubClause
            End If
        Else
            gsClauseAnd = sClause
        End If
    End Function

    '*********************************************************************************************************
    ' Fügt einen Filter mit OR ein
    '********************************************************************************************************
    Public Shared Function gsClauseOr(ByVal sClause As String, ByVal sSubClause As String) As String
        Return gsClauseOr(sClause, sSubClause, True)
    End Function
    ''' <summary>
    ''' Both parts are wrapped in parentheses when both are present, so a later AND keeps the OR
    ''' grouped: "A=1" and "B=2" give "(A=1) OR (B=2)". An empty side, or bAdd False, behaves as in
    ''' gsClauseAnd.
    ''' </summary>
    Public Shared Function gsClauseOr(ByVal sClause As String, ByVal sSubClause As String, ByVal bAdd As Boolean) As String
        If bAdd Then
            If sClause <> "" And sSubClause <> "" Then
                gsClauseOr = "(" & sClause & ") OR (" & sSubClause & ")"
            Else
                gsClauseOr = sClause & sSubClause
            End If
        Else
            gsClauseOr = sClause
        End If
    End Function

    '*********************************************************************************************************
    ' Liest die DateFormat-Art des Servers aus
    '********************************************************************************************************
    Public Shared Function glGetServerDateFirst(ByVal oClientInfo As ClientInfo) As Integer

        ' Reads the server's @@DateFirst setting through glGetDBValue. The query takes it from a
        ' row of tdCurrencies, so an empty tdCurrencies returns no row.
        glGetServerDateFirst = glGetDBValue(oClientInfo, _
                                            "TOP 1 @@DateFirst AS lFirst", _
                                            "tdCurrencies")
        'Unter Deutsch ist DateFirst 1, für Amerikanisch ist es 7 !!!
    End Function

    '*********************************************************************************************************
    ' Kopiert alle Tabelleninhalte von einer DB in eine Andere
    ' Hilfsfunktionen: mbPrepareCopyDBTable, mrsOpenRecordset, mExecute, mbInsertRS, gsGetInsertStmt
    '********************************************************************************************************
    Public Shared Function gbCopyDatabase(ByVal sServerTarget As String, ByVal sDBTarget As String, _
                                          ByVal sServerSource As String, ByVal sDBSource As String, _
                                          ByVal sAppName As String) As Boolean
        ' Copies the rows of every table from the source database into the target database under
        ' the same table names. mbPrepareCopyDBTable orders the tables so referenced tables are
        ' filled before the tables that refer to them. The target tables are first emptied in the
        ' reverse order. Rows are inserted one by one with statements from gsGetInsertStmt. On an
        ' error, open objects are closed and the original exception is rethrown.
        Dim sSysuser As String = "", sSyspwd As String = ""
        Dim sRegSysUser As String = "Options"
        Dim cnnTarget As IDbConnection, cnnSource As IDbConnection
        Dim rsTables As Recordset, rsDat As Recordset, rsTrg As Recordset
        Dim aTab As String
        Dim colTab As Collection, i As Integer
        Dim fldSrc As Field, fldTrg As Field
        Dim exCopy As Exception = Nothing

        ' The login name and password come from the registry section "Options", or
        ' "Options/<sAppName>" when an application name is given. They pass through
        ' gsDecryptString before being placed in both connection strings.
        If sAppName <> "" Then
            sRegSysUser = sRegSysUser & "/" & sAppName
        End If
        RegistryFunctions.gbGetRegistryValueString(sRegSysUser, "SysUser", sSysuser)
        RegistryFunctions.gbGetRegistryValueString(sRegSysUser, "SysPwd", sSyspwd)
        sSysuser = StringFunctions.gsDecryptString(sSysuser)
        sSyspwd = StringFunctions.gsDecryptString(sSyspwd)
        cnnTarget = DBConnection.GetConnection("Data Source=" & sServerTarget & ";Initial Catalog=" & sDBTarget & ";User ID=" & sSysuser & ";Password=" & sSyspwd)
        cnnSource = DBConnection.GetConnection("Data Source=" & sServerSource & ";Initial Catalog=" & sDBSource & ";User ID=" & sSysuser & ";Password=" & sSyspwd)
        ' From here every error jumps to PROC_ERR, which closes what is open and rethrows.
        On Error GoTo PROC_ERR
        cnnTarget.Open()
        cnnSource.Open()
        colTab = New Collection
        ' sp_tables lists the source objects. Only rows of type TABLE are copied, skipping
        ' dtproperties and any name starting with "trace_x" in any letter case.
        rsTables = mrsOpenRecordset("sp_tables", cnnSource)
        Do Until rsTables.EOF()
            If rsTables("TABLE_TYPE").sValue = "TABLE" AndAlso _
                    rsTables("TABLE_NAME").sValue <> "dtproperties" AndAlso _
                    Not rsTables("TABLE_NAME").sValue.ToLower().StartsWith("trace_x") Then
                ' mbPrepareCopyDBTable reads foreign keys through the target connection, so the
                ' copy order follows the target schema. A False result closes everything and
                ' returns False.
                If Not mbPrepareCopyDBTable(cnnTarget, rsTables("TABLE_NAME").sValue, colTab) Then
                    rsTables.Close()
                    cnnTarget.Close()
                    cnnSource.Close()
                    Exit Function
                End If
            End If
            rsTables.MoveNext()
        Loop
        rsTables.Close()
        ' clear DatenBanken
        On Error Resume Next
        ' Deleting walks the ordered list backwards, so referring tables are emptied before the
        ' tables they point to. A DELETE that fails is skipped under Resume Next.
        For i = colTab.Count - 1 To 0 Step -1
            mExecute("DELETE FROM " & colTab.Item(i), cnnTarget)
        Next i
        On Error GoTo PROC_ERR
        ' und jetzt die daten von einer DB in die andere kopieren
        For i = 0 To colTab.Count - 1
            ' The source table is read in full. The target is opened with "WHERE 1=2" only to get
            ' its column layout; if the target lacks the table, rsTrg stays Nothing and the table
            ' is skipped.
            rsDat = mrsOpenRecordset("SELECT * FROM " & colTab.Item(i), cnnSource)
            On Error Resume Next
            rsTrg = Nothing
            rsTrg = mrsOpenRecordset("SELECT * FROM " & colTab.Item(i) & " WHERE 1=2", cnnTarget)
            On Error GoTo PROC_ERR
            If Not rsTrg Is Nothing Then
                Do Until rsDat.EOF()
                    ' For each source row, a new row is added to the target layout and filled by
                    ' field name. Source fields the target lacks are logged as warnings. Read-only
                    ' target fields are left unset, and gsGetInsertStmt leaves them out of the
                    ' INSERT.
                    rsTrg.AddNew()
                    For Each fldSrc In rsDat.Fields()
                        fldTrg = Nothing
                        On Error Resume Next
                        fldTrg = rsTrg(fldSrc.Name)
                        On Error GoTo PROC_ERR
                        If fldTrg Is Nothing Then
                            ' fld-Name ist in Target nicht vorhanden
                            LogSysEvent("gbCopyDatabase: Unknown Field " & fldSrc.Name & " in Table " & CStr(colTab.Item(i)), "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
                        Else
                            If Not fldTrg.IsReadOnly Then
                                fldTrg.Value = fldSrc.Value
                            End If
                        End If
                    Next
                    rsDat.MoveNext()
                    ' Insert errors for tdgeneralproperties are ignored. For all other tables they
                    ' go to PROC_ERR and end the copy.
                    aTab = CStr(colTab.Item(i))
                    If LCase(aTab) = "tdgeneralproperties" Then
                        On Error Resume Next
                        mbInsertRS(aTab, rsTrg, cnnTarget)
                        On Error GoTo PROC_ERR
                    Else
                        mbInsertRS(aTab, rsTrg, cnnTarget)
                    End If
                Loop
                rsTrg.Close()
            End If
            rsDat.Close()
        Next i
        cnnTarget.Close()
        cnnSource.Close()
        Return True
' The handler keeps the exception, then Resume moves on to the cleanup block. Closing runs under
' Resume Next so a failing Close does not replace the original error, which is thrown at the end.
PROC_ERR:
        exCopy = Err.GetException()
        Resume PROC_CLEANUP
PROC_CLEANUP:
        On Error Resume Next
        If Not rsTrg Is Nothing Then rsTrg.Close()
        If Not rsDat Is Nothing Then rsDat.Close()
        If Not rsTables Is Nothing Then rsTables.Close()
        cnnTarget.Close()
        cnnSource.Close()
        On Error GoTo 0
        Throw exCopy

    End Function

    '*********************************************************************************************************
    ' Baut aus dem aktuellen Record ein Insert-Statement
    '********************************************************************************************************
    Public Shared Function gsGetInsertStmt(ByVal rs As Recordset, ByVal sTargetTable As String) As String
        ' Builds an INSERT for the current record only, leaving out DBNull, read-only and rowguid
        ' fields. Int and Long fields are written as their text, with "true"/"True" turned into
        ' -1. wfDataTypeDate goes through gsDateTime2Sql, numbers through Str (or 0 when not
        ' numeric), and all other types through gsStr2Sql. Example: ID 5, Name "A" and a null Note
        ' give "INSERT INTO T(ID,Name) VALUES(5,'A')". A missing recordset gives an empty string.
        Dim lCount As Integer
        Dim sFields As String
        Dim sValues As String = ""
        Dim sFieldName As String, sValue As String

        If rs Is Nothing Then
            Return ""
        End If

        sFields = ""
        For lCount = 0 To rs.Fields.Count - 1
            If Not IsDBNull(rs(lCount).Value) And Not rs(lCount).IsReadOnly And LCase(rs(lCount).Name) <> "rowguid" Then
                Select Case rs(lCount).Type
                    Case wfEnumDataTypes.wfDataTypeInt, wfEnumDataTypes.wfDataTypeLong
                        sValue = CStr(rs(lCount).Value)
                        sFieldName = rs(lCount).Name
                        If sValue = "true" Or sValue = "True" Then
                            sValue = "-1"
                        End If
                    Case wfEnumDataTypes.wfDataTypeDate
                        sValue = gsDateTime2Sql(CDate(rs(lCount).Value))
                        sFieldName = rs(lCount).Name
                    Case wfEnumDataTypes.wfDataTypeNumber
                        If IsNumeric(rs(lCount).Value) Then
                            sValue = Str(CDbl(rs(lCount).Value))
                        Else
                            sValue = "0"
                        End If
                        sFieldName = rs(lCount).Name
                    Case Else
                        sValue = gsStr2Sql(CStr(rs(lCount).Value))
                        sFieldName = rs(lCount).Name
                End Select
                ' A separator goes before every entry except the first, and both lists grow
                ' together, so positions match.
                If sValues <> "" Then
                    sValues = sValues & ","
                    sFields = sFields & ","
                End If
                sFields = sFields & sFieldName
                sValues = sValues & sValue
                sValue = ""
                sFieldName = ""
            End If
        Next

        Return "INSERT INTO " & sTargetTable & "(" & sFields & ") VALUES(" & sValues & ")"
    End Function

    '*********************************************************************************************************
    ' Fügt die Records eines XML-Knotens in eine Tabelle ein
    '********************************************************************************************************
    Public Shared Function gbInsertFromXML(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oNode As XmlNode) As Boolean
        ' Same as the full overload with no fixed fields, insert errors ending the run, and
        ' auto-increment columns included.
        Return gbInsertFromXML(oClientInfo, sTable, oNode, "", "", False)
    End Function
    Public Shared Function gbInsertFromXML(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oNode As XmlNode, _
                                           ByVal sFieldsAdd As String, ByVal sValuesAdd As String) As Boolean
        ' Insert errors end the run and auto-increment columns are included.
        Return gbInsertFromXML(oClientInfo, sTable, oNode, sFieldsAdd, sValuesAdd, False)
    End Function
    Public Shared Function gbInsertFromXML(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oNode As XmlNode, _
                                           ByVal sFieldsAdd As String, ByVal sValuesAdd As String, _
                                           ByVal bNoInsertError As Boolean) As Boolean
        ' Auto-increment columns are included.
        Return gbInsertFromXML(oClientInfo, sTable, oNode, sFieldsAdd, sValuesAdd, bNoInsertError, False)
    End Function
    Public Shared Function gbInsertFromXML(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oNode As XmlNode, _
                                           ByVal sFieldsAdd As String, ByVal sValuesAdd As String, _
                                           ByVal bNoInsertError As Boolean, ByVal bNoAutoIncFields As Boolean) As Boolean
        ' Inserts one row into sTable for each child element of oNode, taking each column's value
        ' from the same-named child of that element. Columns named in sFieldsAdd get the matching
        ' literal from sValuesAdd instead. rowguid is skipped, and with bNoAutoIncFields so are
        ' auto-increment columns. Memo columns are written after the INSERT through gbUpdateMemo,
        ' addressed by a WHERE clause built from the primary-key values. Any exception outside the
        ' bNoInsertError block is logged and returns False.
        Dim rs As Recordset
        Dim sValues As String, sFields As String
        Dim sValue As String = ""
        Dim sFieldName As String = ""
        Dim lCount As Integer
        Dim oRecordNode As XmlNode
        Dim sSql As String
        Dim oFieldNode As XmlNode
        Dim sMemoField As String, sMemoValue As String
        Dim sKeyClause As String = ""
        Dim sKeyFields As String, sKeyField As String
        Dim asKeyFields() As String
        Dim colMemoFields As Collection, colMemoValues As Collection
        Dim lMemo As Integer
        Dim asFieldsAdd() As String, asValuesAdd() As String
        Dim lAdd As Integer, lRecordID As Integer
        Dim bInsertField As Boolean

        Try
            asFieldsAdd = Split(sFieldsAdd, ",")
            asValuesAdd = Split(sValuesAdd, ",")
            ' The empty query supplies the column list with types and the nullable, memo and
            ' auto-increment flags. gsGetPrimaryKeyFields supplies the key names, split on ";".
            rs = grsGetDBRecordset(oClientInfo, "*", sTable, "1=2")
            sKeyFields = gsGetPrimaryKeyFields(oClientInfo, sTable)
            asKeyFields = Split(sKeyFields, ";")

            If oNode Is Nothing Then
                Throw New Exception("gbInsertFromXML: oNode is nothing")
            End If

            For Each oRecordNode In oNode.childNodes()
                colMemoFields = New Collection
                colMemoValues = New Collection
                ' Each record starts from the fixed lists. sValuesAdd must therefore already hold
                ' SQL literals in the order of sFieldsAdd, e.g. "ClientID,Kind" with "7,'X'".
                sValues = sValuesAdd
                sFields = sFieldsAdd
                ' "$RECORDID$" in the fixed values is replaced, for each record, by a new number
                ' from RecordID.glGetNextRecordID, so each inserted row gets its own ID.
                If InStr(1, sValuesAdd, "$RECORDID$") > 0 Then
                    lRecordID = RecordID.glGetNextRecordID(oClientInfo, sTable)
                    sValues = Replace(sValues, "$RECORDID$", lRecordID)
                End If

                For lCount = 0 To rs.Fields.Count - 1
                    ' Wrapping both sides in commas makes the test match whole names only. With
                    ' sFieldsAdd "ID,Kind", ",Kind," is found but ",Ki," is not.
                    bInsertField = InStr(1, "," & sFieldsAdd & ",", "," & rs(lCount).Name & ",") = 0
                    If LCase(rs(lCount).Name) = "rowguid" Then
                        bInsertField = False
                    End If
                    If bNoAutoIncFields AndAlso rs(lCount).IsAutoIncrement Then
                        bInsertField = False
                    End If

                    If bInsertField Then
                        ' A missing child element makes the lookup or the .text read fail, and the
                        ' Catch turns that into an empty value.
                        Try
                            oFieldNode = oRecordNode.selectSingleNode(rs(lCount).Name)
                            sValue = oFieldNode.text
                        Catch
                            sValue = ""
                        End Try
                        If Not rs(lCount).IsMemo Then
                            ' An empty value for a nullable column leaves the column out, so the
                            ' database stores NULL or its default. For a non-nullable column, the
                            ' empty text still goes through the type conversion below.
                            If Not (sValue = "" And rs(lCount).IsNullable) Then
                                Select Case rs(lCount).Type
                                    Case wfEnumDataTypes.wfDataTypeInt
                                        sValue = CStr(glCInt(sValue))
                                        sFieldName = rs(lCount).Name
                                    Case wfEnumDataTypes.wfDataTypeLong
                                        sValue = CStr(gqCLong(sValue))
                                        sFieldName = rs(lCount).Name
                                    Case wfEnumDataTypes.wfDataTypeDate
                                        sValue = gsDateTime2Sql(gdtCDate(sValue))
                                        sFieldName = rs(lCount).Name
                                    Case wfEnumDataTypes.wfDataTypeNumber
                                        sValue = Str(gcCCur(sValue))
                                        sFieldName = rs(lCount).Name
                                    Case wfEnumDataTypes.wfDataTypeString
                                        sValue = gsStr2Sql(sValue)
                                        sFieldName = rs(lCount).Name
                                End Select
                                ' Key column literals are collected into sKeyClause, e.g. "OrderID
                                ' = 12 AND LineNo = 3", to address the row for the deferred memo
                                ' updates.
                                For Each sKeyField In asKeyFields
                                    If sKeyField = sFieldName Then
                                        If sKeyClause <> "" Then
                                            sKeyClause = sKeyClause & " AND "
                                        End If
                                        sKeyClause = sKeyClause & sFieldName & " = " & sValue
                                        Exit For
                                    End If
                                Next
                                sKeyField = ""
                                If sValues <> "" Then
                                    sValues = sValues & ","
                                    sFields = sFields & ","
                                End If
                                sFields = sFields & sFieldName
                                sValues = sValues & sValue
                                sValue = ""
                                sFieldName = ""
                            End If
                            oFieldNode = Nothing
                        Else
                            ' Memo values are kept out of the INSERT and stored for gbUpdateMemo,
                            ' which runs once the row exists.
                            colMemoFields.Add(rs(lCount).Name, "", -1, -1)
                            colMemoValues.Add(sValue, "", -1, -1)
                        End If
                    Else
                        ' A column filled from sFieldsAdd still joins the key clause when it is a
                        ' key. Its literal comes from the unreplaced sValuesAdd, which is why a
                        ' "$RECORDID$" placeholder is replaced in sKeyClause after the insert.
                        sFieldName = rs(lCount).Name
                        For Each sKeyField In asKeyFields
                            If sKeyField = sFieldName Then
                                For lAdd = 0 To asFieldsAdd.Length - 1
                                    If asFieldsAdd(lAdd) = sFieldName Then
                                        sValue = asValuesAdd(lAdd)
                                    End If
                                Next
                                If sKeyClause <> "" Then
                                    sKeyClause = sKeyClause & " AND "
                                End If
                                sKeyClause = sKeyClause & sFieldName & " = " & sValue
                                Exit For
                            End If
                        Next
                        sKeyField = ""
                    End If
                Next

                sSql = "INSERT INTO " & sTable & "(" & sFields & ") VALUES(" & sValues & ")"
                ' With bNoInsertError, a failing INSERT or memo update is swallowed and the loop
                ' goes on with the next record. Otherwise the error reaches the outer Catch and
                ' ends the whole run with False.
                If bNoInsertError Then
                    Try
                        glDBExecute(oClientInfo, sSql)
                        If lRecordID <> 0 Then
                            sKeyClause = Replace(sKeyClause, "$RECORDID$", lRecordID)
                        End If
                        ' Memo names and values were added in pairs, so the same index reads a
                        ' matching pair.
                        For lMemo = 0 To colMemoFields.Count - 1
                            sMemoField = gsCStr(colMemoFields.Item(lMemo))
                            sMemoValue = gsCStr(colMemoValues.Item(lMemo))
                            If sMemoField <> "" Then
                                gbUpdateMemo(oClientInfo, sTable, sMemoField, sMemoValue, sKeyClause)
                                sMemoField = ""
                                sMemoValue = ""
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Else
                    glDBExecute(oClientInfo, sSql)
                    If lRecordID <> 0 Then
                        sKeyClause = Replace(sKeyClause, "$RECORDID$", lRecordID)
                    End If
                    For lMemo = 0 To colMemoFields.Count - 1
                        sMemoField = gsCStr(colMemoFields.Item(lMemo))
                        sMemoValue = gsCStr(colMemoValues.Item(lMemo))
                        If sMemoField <> "" Then
                            gbUpdateMemo(oClientInfo, sTable, sMemoField, sMemoValue, sKeyClause)
                            sMemoField = ""
                            sMemoValue = ""
                        End If
                    Next
                End If
                ' The key clause is cleared so the next record builds its own.
                sKeyClause = ""
            Next

            gbInsertFromXML = True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler in DataTools.gbInsertFromXML" & ex.Message)
            gbInsertFromXML = False
        End Try
    End Function

    '*********************************************************************************************************
    ' Liefert die Primärschlüssel-Felder einer Tabelle, getrennt mit ;
    '********************************************************************************************************
    Public Shared Function gsGetPrimaryKeyFields(ByVal oClientInfo As ClientInfo, ByVal sTable As String) As String
        ' Uses the data source wfDataSourceData.
        Return gsGetPrimaryKeyFields(oClientInfo, sTable, wfEnumDataSources.wfDataSourceData)
    End Function
    Public Shared Function gsGetPrimaryKeyFields(ByVal oClientInfo As ClientInfo, ByVal sTable As String, _
                                                 ByVal nDataSource As wfEnumDataSources) As String
        Dim sSql As String
        Dim cnn As IDbConnection = Nothing
        Dim cmd As IDbCommand
        Dim idr As IDataReader = Nothing
        Dim dtSchema As DataTable
        Dim oRow As DataRow
        Dim lRow As Integer
        Dim sKeyFields As String = ""

        ' Key columns are read from schema metadata. A "WHERE 1=2" query run with
        ' CommandBehavior.KeyInfo returns no rows but gives a schema table whose IsKey column
        ' marks the primary-key columns. Their names are joined with ";", e.g. "OrderID;LineNo";
        ' an empty string means no key was reported.
        sSql = "SELECT * FROM " & sTable & " WHERE 1=2"
        cnn = oClientInfo.oDataConn(oClientInfo, nDataSource)
        cmd = DBConnection.GetCommand(sSql, cnn)
        cmd.CommandType = CommandType.Text
        ' The command joins the client's current transaction for this data source, if there is
        ' one.
        cmd.Transaction = oClientInfo.oDataConn.oTrn(oClientInfo, nDataSource)

        Try
            idr = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        Catch ex As Exception
            ' On failure the SQL is logged and the reader disposed. The connection is closed only
            ' when connections are pooled and no transaction is open for the data source; then
            ' gThrowDBException is called with the exception.
            oClientInfo.LogSysEvent("gsGetPrimaryKeyFields: " & vbCrLf & ex.Message & vbCrLf & sSql)
            If Not idr Is Nothing Then
                idr.Dispose()
            End If
            If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
                cnn.Close()
            End If
            gThrowDBException(oClientInfo, ex)
        End Try

        dtSchema = idr.GetSchemaTable()
        For lRow = 0 To dtSchema.Rows.Count - 1
            oRow = dtSchema.Rows(lRow)
            If CBool(oRow("IsKey")) Then
                If sKeyFields <> "" Then
                    sKeyFields = sKeyFields & ";"
                End If
                sKeyFields = sKeyFields & CStr(oRow("ColumnName"))
            End If
        Next

        idr.Close()
        If Not idr Is Nothing Then
            idr.Dispose()
        End If
        ' Same closing rule as on the error path: a connection that carries an open transaction
        ' stays open for the caller.
        If DBConnection.bIsPooled AndAlso Not cnn Is Nothing AndAlso Not oClientInfo.oDataConn.gbInTrans(oClientInfo, nDataSource) Then
            cnn.Close()
        End If

        Return sKeyFields
    End Function

    '*********************************************************************************************************
    ' Sortiert ein Rs nach einer Spalte um
    '********************************************************************************************************
    Public Shared Function gbReOrderRs(ByRef rs As Recordset, ByVal lCol As Integer) As Boolean
        ' Sorts in ascending order.
        Return gbReOrderRs(rs, lCol, False)
    End Function
    ''' <summary>
    ''' Builds one string key per row: the value text, three spaces, and the zero-padded row index.
    ''' The keys are sorted with Array.Sort, then rows are copied in key order into a new recordset
    ''' that replaces rs. The index suffix keeps rows with equal values in their original order and
    ''' tells which row to copy. Array.Sort on strings uses the default culture-aware comparer.
    ''' </summary>
    Public Shared Function gbReOrderRs(ByRef rs As Recordset, ByVal lCol As Integer, ByVal bDesc As Boolean) As Boolean
        Dim asSort() As String
        Dim lCount As Integer
        Dim rsNew As Recordset
        Dim lMax As Integer, lPos As Integer
        Dim bNumeric As Boolean, bDate As Boolean

        rs.MoveFirst()

        If Not rs.EOF Then
            ' Int and Long columns, and date columns, get fixed-width encodings below so that
            ' their text order matches their value order.
            If rs(lCol).Type = wfEnumDataTypes.wfDataTypeInt OrElse rs(lCol).Type = wfEnumDataTypes.wfDataTypeLong Then
                bNumeric = True
            ElseIf rs(lCol).Type = wfEnumDataTypes.wfDataTypeDate Or rs(lCol).Type = wfEnumDataTypes.wfDataTypeDateTime Then
                bDate = True
            End If
        End If

        ' The key array is sized from RecordCount, which must equal the number of rows walked
        ' below.
        ReDim asSort(rs.RecordCount - 1)

        Do While Not rs.EOF
            If bNumeric Then
                ' Subtracting Integer.MinValue shifts the value by 2147483648, so negatives become
                ' non-negative and, padded to ten digits, sort correctly as text: -5 becomes
                ' 2147483643 and 7 becomes 2147483655.
                asSort(lCount) = Format(CLng(rs(lCol).lValue) - Integer.MinValue, "0000000000") & "   " & Format(lCount, "000000")
            ElseIf bDate Then
                ' Dates are written as "yyyyMMdd HHmmss", which sorts in date order as text.
                asSort(lCount) = Format(rs(lCol).dtValue, "yyyyMMdd HHmmss") & "   " & Format(lCount, "000000")
            Else
                asSort(lCount) = rs(lCol).sValue & "   " & Format(lCount, "000000")
            End If
            lCount += 1
            rs.MoveNext()
        Loop
        lMax = lCount - 1

        Array.Sort(asSort)

        ' rsNew gets only the structure. Rows are then appended by position with gbAddRecord, so
        ' both recordsets share the same field order.
        rsNew = grsCopyRecordset(rs, True)
        If bDesc Then
            For lCount = lMax To 0 Step -1
                ' The last six characters hold the original row index, which is used as
                ' AbsolutePosition. Indexes start at 0, and six digits cover up to 999999.
                ' Descending order walks the sorted keys backwards, which also reverses rows with
                ' equal values.
                lPos = CInt(Right(asSort(lCount), 6))
                rs.AbsolutePosition = lPos
                gbAddRecord(rs, rsNew, True)
            Next
        Else
            For lCount = 0 To lMax
                lPos = CInt(Right(asSort(lCount), 6))
                rs.AbsolutePosition = lPos
                gbAddRecord(rs, rsNew, True)
            Next
        End If

        rsNew.MoveFirst()
        ' The ByRef parameter now points to the sorted copy, placed on its first row. The original
        ' object keeps its row order.
        rs = rsNew
        Return True
    End Function
    ''' <summary>
    ''' Multi-column variant: sCols is a comma list of field names. Only the first column gets the
    ''' numeric or date encoding. Each further column's sValue text is appended directly, with no
    ''' separator, before the row-index suffix.
    ''' </summary>
    Public Shared Function gbReOrderRs(ByRef rs As Recordset, ByVal sCols As String, ByVal bDesc As Boolean) As Boolean
        Dim asSort() As String
        Dim lCount As Integer
        Dim rsNew As Recordset
        Dim lMax As Integer, lPos As Integer, lCol As Integer, lCols As Integer
        Dim asCols() As String
        Dim sKey As String
        Dim bNumeric As Boolean = False
        Dim bDate As Boolean = False

        rs.MoveFirst()
        ReDim asSort(rs.RecordCount - 1)
        asCols = Split(sCols, ",")
        lCols = UBound(asCols)

        ' Type detection is wrapped in Try, so an error there leaves the first column encoded as
        ' plain text.
        Try
            If Not rs.EOF Then
                If rs(asCols(0)).Type = wfEnumDataTypes.wfDataTypeInt OrElse rs(asCols(0)).Type = wfEnumDataTypes.wfDataTypeLong Then
                    bNumeric = True
                ElseIf rs(asCols(0)).Type = wfEnumDataTypes.wfDataTypeDate Or rs(asCols(0)).Type = wfEnumDataTypes.wfDataTypeDateTime Then
                    bDate = True
                End If
            End If
        Catch ex As Exception
        End Try

        Do While Not rs.EOF
            sKey = ""
            For lCol = 0 To lCols
                If bNumeric And lCol = 0 Then
                    sKey = sKey & Format(CLng(rs(asCols(lCol)).lValue) - Integer.MinValue, "0000000000")
                ElseIf bDate And lCol = 0 Then
                    sKey = sKey & Format(rs(asCols(lCol)).dtValue, "yyyyMMdd HHmmss")
                Else
                    sKey = sKey & rs(asCols(lCol)).sValue
                End If
            Next
            sKey = sKey & "   " & Format(lCount, "000000")
            asSort(lCount) = sKey
            lCount += 1
            rs.MoveNext()
        Loop
        lMax = lCount - 1

        Array.Sort(asSort)

        rsNew = grsCopyRecordset(rs, True)
        If bDesc Then
            For lCount = lMax To 0 Step -1
                lPos = CInt(Right(asSort(lCount), 6))
                rs.AbsolutePosition = lPos
                gbAddRecord(rs, rsNew, True)
            Next
        Else
            For lCount = 0 To lMax
                lPos = CInt(Right(asSort(lCount), 6))
                rs.AbsolutePosition = lPos
                gbAddRecord(rs, rsNew, True)
            Next
        End If

        rsNew.MoveFirst()
        rs = rsNew
        Return True
    End Function

    '*********************************************************************************************************
    ' Gruppiert ein Rs nach einer Spalte, optional mit Funktionen (SUM, AVG, MAX, MIN)
    '********************************************************************************************************
    Public Shared Function gbReGroupRs(ByRef rs As Recordset, ByVal lCol As Integer) As Boolean
        Return gbReGroupRs(rs, lCol, "")
    End Function
    ''' <summary>
    ''' Regroups rows so that rows sharing a value in column lCol come together. Groups follow the
    ''' sorted order of that value, and rows inside a group keep their original order. sFunctions
    ''' such as "SUM(Amount);MAX(3)" adds one numeric field per function, named "SUM_Amount" (a
    ''' numeric argument is replaced by that column's name), filled per group. The input recordset's
    ''' rows are deleted while grouping, and rs finally points to the new recordset.
    ''' </summary>
    Public Shared Function gbReGroupRs(ByRef rs As Recordset, ByVal lCol As Integer, ByVal sFunctions As String) As Boolean
        Dim lCount As Integer
        Dim rsSorted As Recordset, rsGroup As Recordset
        Dim asFunctions() As String = Nothing
        Dim sFunction As String
        Dim adValues() As Double = Nothing
        Dim colFunctionFields As New Collection
        Dim oField As Field
        Dim sLastValue As String
        Dim lRecords As Integer, lFunction As Integer

        If sFunctions <> "" Then
            asFunctions = Split(sFunctions, ";")
            ' One slot per function plus a spare, since ReDim takes the upper bound.
            ReDim adValues(asFunctions.Length)
        End If

        rs.MoveFirst()
        ' The sorted copy only supplies the order of distinct group values; the rows themselves
        ' are taken from rs.
        rsSorted = grsCopyRecordset(rs)
        gbReOrderRs(rsSorted, lCol)
        rsSorted.MoveFirst()

        ' rsGroup starts as a full copy, emptied by calling Delete once per record, which keeps
        ' the field layout.
        rsGroup = grsCopyRecordset(rs)
        For lCount = 1 To rsGroup.RecordCount
            rsGroup.Delete()
        Next

        If sFunctions <> "" Then
            For Each sFunction In asFunctions
                Dim sFieldPart As String = ""
                Dim sFunctionName As String = ""
                Try
                    ' "SUM(Amount)" is split into "SUM" and "Amount". Without "(", InStr returns 0
                    ' and Left gets length -1 and throws; the empty Catch then leaves both parts
                    ' empty.
                    sFunctionName = Left(sFunction, InStr(1, sFunction, "(") - 1)
                    sFieldPart = Mid(sFunction, InStr(1, sFunction, "(") + 1).Replace(")", "")
                Catch
                End Try
                ' A numeric argument is a column index and is replaced by that column's name.
                If IsNumeric(sFieldPart) Then
                    sFieldPart = rs(glCInt(sFieldPart)).Name
                End If
                oField = New Field(rsGroup, -1, sFunctionName & "_" & sFieldPart, 30, wfEnumDataTypes.wfDataTypeNumber)
                colFunctionFields.Add(oField, sFunctionName & "_" & sFieldPart, -1, -1)
                rsGroup.Fields.Add(oField, sFunctionName & "_" & sFieldPart, -1, -1)
            Next
        End If

        sLastValue = ""
        Do While Not rsSorted.EOF
            ' sLastValue remembers the group already handled, so later rows of the sorted copy
            ' with the same value are passed over.
            If sLastValue <> rsSorted(lCol).sValue Then
                lRecords = 0
                lFunction = 0
                ' rs is scanned from the start. Each matching row is appended to rsGroup by field
                ' name and deleted from rs, so later scans see fewer rows. rs is rewound once the
                ' group is complete.
                Do While Not rs.EOF
                    If rs(lCol).sValue = rsSorted(lCol).sValue Then
                        gbAddRecord(rs, rsGroup)
                        lRecords += 1
                        If sFunctions <> "" Then
                            For Each oField In colFunctionFields
                                Dim sSrcField As String
                                ' The field name is split at the first underscore: Split(...)(0)
                                ' gives the function, and Mid after the first "_" gives the rest.
                                ' So "SUM_Net_Amount" yields "SUM" and the source field
                                ' "Net_Amount".
                                Dim sFuncType As String = Split(oField.Name, "_")(0)
                                sSrcField = Mid(oField.Name, InStr(1, oField.Name, "_") + 1)
                                Select Case UCase(sFuncType)
                                    Case "SUM", "AVG"
                                        ' The value is read from the row just appended to rsGroup,
                                        ' not from rs.
                                        adValues(lFunction) = adValues(lFunction) + rsGroup(sSrcField).dValue
                                    Case "MAX"
                                        ' MAX compares against a running value that starts at 0
                                        ' for each group.
                                        If rsGroup(sSrcField).dValue > adValues(lFunction) Then
                                            adValues(lFunction) = rsGroup(sSrcField).dValue
                                        End If
                                    Case "MIN"
                                        ' MIN seeds its running value with 1.0E+100 at the group's
                                        ' first row, so any real value is lower. If the seed is
                                        ' still there at output, 0 is written.
                                        If lRecords = 1 Then
                                            adValues(lFunction) = 1.0E+100
                                        End If
                                        If rsGroup(sSrcField).dValue < adValues(lFunction) Then
                                            adValues(lFunction) = rsGroup(sSrcField).dValue
                                        End If
                                End Select
                                lFunction += 1
                            Next
                            lFunction = 0
                        End If
                        rs.Delete()
                    Else
                        rs.MoveNext()
                    End If
                Loop

                ' Results are written through the Field objects after all rows of the group have
                ' been added, and the accumulators are then reset for the next group. AVG divides
                ' the sum by the group's row count: 10, 20 and 30 give 20.
                If sFunctions <> "" Then
                    lFunction = 0
                    For Each oField In colFunctionFields
                        Dim sFuncName As String = UCase(Split(oField.Name, "_")(0))
                        Select Case sFuncName
                            Case "AVG"
                                If lRecords > 0 Then
                                    oField.Value = adValues(lFunction) / lRecords
                                Else
                                    oField.Value = adValues(lFunction)
                                End If
                            Case "MIN"
                                If adValues(lFunction) = 1.0E+100 Then
                                    oField.Value = 0
                                Else
                                    oField.Value = adValues(lFunction)
                                End If
                            Case Else
                                oField.Value = adValues(lFunction)
                        End Select
                        adValues(lFunction) = 0
                        lFunction += 1
                    Next
                    lFunction = 0
                End If

                sLastValue = rsSorted(lCol).sValue
                rs.MoveFirst()
            End If
            rsSorted.MoveNext()
        Loop

        rsGroup.MoveFirst()
        rs = rsGroup
        Return True
    End Function

    '*********************************************************************************************************
    ' Hängt den aktuellen Record des Source-Rs an den Dest-Rs an
    '********************************************************************************************************
    Public Shared Function gbAddRecord(ByVal rsSource As Recordset, ByVal rsDest As Recordset) As Boolean
        ' Copies by field name.
        Return gbAddRecord(rsSource, rsDest, False)
    End Function
    ''' <summary>
    ''' Appends the current record of rsSource to rsDest. A missing recordset returns False; at EOF
    ''' nothing is added and the default False comes back. With bSameStructure values are copied by
    ''' index, otherwise by name, so rsDest must contain every source field name.
    ''' </summary>
    Public Shared Function gbAddRecord(ByVal rsSource As Recordset, ByVal rsDest As Recordset, ByVal bSameStructure As Boolean) As Boolean
        Dim oField As Field
        Dim lCount As Integer, lFields As Integer

        If rsSource Is Nothing OrElse rsDest Is Nothing Then
            Return False
        End If

        If rsSource.EOF Then
            Exit Function
        End If

        rsDest.AddNew()
        If bSameStructure Then
            lFields = rsSource.Fields.Count - 1
            For lCount = 0 To lFields
                rsDest(lCount).Value = rsSource(lCount).Value
            Next
        Else
            For Each oField In rsSource.Fields
                rsDest(oField.Name).Value = oField.Value
            Next
        End If

        Return True
    End Function

    '*********************************************************************************************************
    ' Prüft ob ein Feld in einer Tabelle existiert
    '********************************************************************************************************
    Public Shared Function gbExistDBField(ByVal oClientInfo As ClientInfo, ByVal sTableName As String, ByVal sFieldName As String) As Boolean
        Return gbExistDBField(oClientInfo, sTableName, sFieldName, wfEnumDataSources.wfDataSourceData)
    End Function
    ''' <summary>
    ''' Looks in syscolumns for a row whose id is the table's OBJECT_ID and whose name equals
    ''' sFieldName. Both names are passed as quoted literals through gsStr2Sql.
    ''' </summary>
    Public Shared Function gbExistDBField(ByVal oClientInfo As ClientInfo, ByVal sTableName As String, ByVal sFieldName As String, _
                                          ByVal nDataSource As wfEnumDataSources) As Boolean
        Return gbDBExists(oClientInfo, "id", "syscolumns", _
                          "id = OBJECT_ID(" & gsStr2Sql(sTableName) & ") AND name = " & gsStr2Sql(sFieldName), _
                          nDataSource)
    End Function

    Private Shared Function mbPrepareCopyDBTable(ByVal cnn As IDbConnection, ByVal sTableName As String, ByVal oCol As Collection) As Boolean
        Dim rsFkeys As Recordset
        Dim sParentTable As String

        rsFkeys = mrsOpenRecordset("sp_fkeys @fktable_name=" & gsStr2Sql(sTableName), cnn)
        Do Until rsFkeys.EOF()
            sParentTable = rsFkeys("PKTABLE_NAME").sValue
            If LCase(sParentTable) <> LCase(sTableName) Then
                If Not mbPrepareCopyDBTable(cnn, sParentTable, oCol) Then
                    rsFkeys.Close()
                    Exit Function
                End If
            End If
            rsFkeys.MoveNext()
        Loop
        rsFkeys.Close()

        'Ist der Tablename bereits im oCOl enthalten ?
        On Error Resume Next
        ' The table name is also the Collection key. If adding a name that is already present
        ' raises an error, Resume Next skips it, so the table keeps its earlier position.
        oCol.Add(sTableName, sTableName, -1, -1)
        On Error GoTo 0

        Return True
    End Function
    ''' <summary>
    ''' Every query passes through msUnicode before it runs. The reader is wrapped in a Recordset,
    ''' which the calling methods close.
    ''' </summary>
    Private Shared Function mrsOpenRecordset(ByVal sQry As String, ByVal cnn As IDbConnection) As Recordset
        Dim cmd As IDbCommand
        Dim idr As IDataReader

        sQry = msUnicode(sQry)
        cmd = DBConnection.GetCommand(sQry, cnn)
        cmd.CommandType = CommandType.Text
        idr = cmd.ExecuteReader()
        Return New Recordset(idr)

    End Function
    ''' <summary>
    ''' Same N-prefixing as mrsOpenRecordset, run without a result set.
    ''' </summary>
    Private Shared Sub mExecute(ByVal sQry As String, ByVal cnn As IDbConnection)
        Dim cmd As IDbCommand

        sQry = msUnicode(sQry)
        cmd = DBConnection.GetCommand(sQry, cnn)
        cmd.CommandType = CommandType.Text
        cmd.ExecuteNonQuery()

    End Sub
    Private Shared Function mbInsertRS(ByVal sTable As String, ByVal rs As Recordset, ByVal cnn As IDbConnection) As Boolean
        Dim sStmt As String

        ' Builds the INSERT from the current record of rs and runs it on cnn.
        sStmt = gsGetInsertStmt(rs, sTable)
        mExecute(sStmt, cnn)
    End Function
    ''' <summary>
    ''' Puts N in front of each string literal so it is sent as a Unicode string. The scan toggles
    ''' bInStr at quotes: an opening quote gets the N, a doubled quote inside a literal is skipped
    ''' as an escaped quote, and a single quote closes the literal. Example: "a='O''Neil' AND b='x'"
    ''' becomes "a=N'O''Neil' AND b=N'x'".
    ''' </summary>
    Private Shared Function msUnicode(ByVal sQry As String) As String
        Dim bInStr As Boolean
        Dim i As Integer
        msUnicode = sQry
        i = InStr(1, msUnicode, "'")
        Do Until i = 0
            If bInStr Then ' unmittelbar nach einem ' keine bearbeitung
                If Mid(msUnicode, i + 1, 1) <> "'" Then
                    bInStr = False
                Else
                    i = i + 1 ' übergehe zweites '
                End If
            Else ' Sonstige ' aud Blöcken wegwandeln
                msUnicode = Left(msUnicode, i - 1) & "N" & Mid(msUnicode, i)
                ' The inserted N shifts the text by one, so i moves forward to stay on the quote
                ' just prefixed.
                i = i + 1
                bInStr = True
            End If
            i = InStr(i + 1, msUnicode, "'")
        Loop
    End Function

    '*********************************************************************************************************
    ' Baut eine Clause aus einem Suchbegiff
    '********************************************************************************************************
    Private Shared Function msFilterClause(ByVal oClientInfo As ClientInfo, ByVal lType As wfEnumDataTypes, _
                                           ByVal sSrcValue As String, ByVal sField As String, ByVal sOperator As String) As String
        Dim sCmpValue As String
        Dim asFieldSplit() As String
        Dim sEntityName As String
        Dim rsSrcEntities As Recordset
        Dim sCmpString As String

        sCmpValue = ""
        asFieldSplit = Split(sField, ".")
        sEntityName = ""
        If UBound(asFieldSplit) = 1 Then
            sEntityName = gsGetDBValue(oClientInfo, _
                                       "EntityName", "tsFilterFieldsPrivate", _
                                       "TableName=" & asFieldSplit(0).gs2Sql() & " AND FieldName=" & asFieldSplit(1).gs2Sql, , _
                                       wfEnumDataSources.wfDataSourceSystem)
        End If

        msFilterClause = ""

        ' Short operator codes from the filter XML are mapped to SQL operators. Any other text,
        ' such as "like" or "not like", is used as it is.
        Select Case sOperator
            Case "lt" : sOperator = "<"
            Case "le" : sOperator = "<="
            Case "gt" : sOperator = ">"
            Case "ge" : sOperator = ">="
            Case "ne" : sOperator = "<>"
            Case "e" : sOperator = "="
            Case Else
        End Select
        If (sEntityName <> "") Then
            ' hole infos aus der Datenbank
            rsSrcEntities = grsGetDBRecordset(oClientInfo, _
                                              "DBIndexField, ExternalIndexField, DBTableName", _
                                              "tsEntities", _
                                              "EntityName=" & sEntityName.gs2Sql, , , _
                                              wfEnumDataSources.wfDataSourceSystem)
            ' An entity name with no tsEntities row gives no condition.
            If rsSrcEntities.EOF Then
                msFilterClause = ""
            Else
                ' For entity search text, "*" becomes "%", and a "%" together with "=" switches to
                ' like. Like values get one more "%" appended, so "Mei*" becomes like 'Mei%%'. An
                ' empty value with "=" or "<>" tests the field itself against 0 through ISNULL.
                sCmpValue = Trim(sSrcValue) ' Suchbegriff
                sCmpValue = Replace(sCmpValue, "*", "%")
                If InStr(1, sCmpValue, "%") <> 0 And sOperator = "=" Then
                    sOperator = "like"
                End If
                If LCase(sOperator) = "like" Then
                    sCmpValue = gsStr2Sql(sCmpValue & "%")
                Else
                    If sCmpValue = "" And sOperator = "=" Then
                        Return "ISNULL(" & sField & ",0) = 0"
                    End If
                    If sCmpValue = "" And sOperator = "<>" Then
                        Return "ISNULL(" & sField & ",0) <> 0"
                    End If
                    sCmpValue = gsStr2Sql(sCmpValue)
                End If

                sCmpString = rsSrcEntities("DBTableName").sValue & "." & rsSrcEntities("ExternalIndexField").sValue & _
                                    " " & sOperator & " " & sCmpValue

                If IsNumeric(sCmpValue) AndAlso (sOperator = "=" Or sOperator = "<>") Then
                    sCmpString = "(" & sCmpString & " OR " & _
                                 rsSrcEntities("DBTableName").sValue & "." & rsSrcEntities("DBIndexField").sValue & _
                                 " " & sOperator & " " & sCmpValue & ")"
                End If

                ' The result reads EXISTS(SELECT * FROM T WHERE T.<DBIndexField> = <field> AND
                ' T.<ExternalIndexField> <op> <value>). It matches rows whose referenced entity
                ' fits the search text.
                msFilterClause = "EXISTS(SELECT * FROM " & rsSrcEntities("DBTableName").sValue & _
                                 " WHERE " & rsSrcEntities("DBTableName").sValue & "." & rsSrcEntities("DBIndexField").sValue & _
                                 " = " & sField & "  AND " & sCmpString & ")"

                ' Negative comparisons also accept rows whose field is NULL, since an EXISTS on a
                ' NULL key finds nothing.
                If sOperator = "not like" Or sOperator = "<>" Then
                    msFilterClause = "(" & msFilterClause & " OR " & sField & " IS NULL)"
                End If
            End If
        Else
            Select Case lType
                ' Integer fields: non-numeric text becomes -1 and empty text becomes 0, then CInt
                ' applies. So "abc" gives "<field> = -1" and "" gives "<field> = 0".
                Case wfEnumDataTypes.wfDataTypeInt, wfEnumDataTypes.wfDataTypeLong
                    If Not IsNumeric(sSrcValue) Then
                        If sSrcValue <> "" Then
                            sSrcValue = -1
                        Else
                            sSrcValue = 0
                        End If
                    End If
                    sCmpValue = CStr(CInt(sSrcValue))
                Case wfEnumDataTypes.wfDataTypeDate
                    ' "DATUM(d.m)" input matches day and month in any year and ignores the
                    ' operator: "DATUM(5.3)" becomes "DAY(f)=5 AND MONTH(f)=3". Without a "."
                    ' inside, no condition is produced.
                    If Left(sSrcValue, 6) = "DATUM(" Then ' Direkte Eingabe
                        sSrcValue = Mid(sSrcValue, 7)
                        If Len(sSrcValue) > 1 Then
                            sSrcValue = Left(sSrcValue, Len(sSrcValue) - 1)
                        End If
                        Dim asSplit() As String
                        asSplit = Split(sSrcValue, ".")
                        If UBound(asSplit) > 0 Then
                            Return "DAY(" & sField & ")=" & glCInt(asSplit(0)) & " AND MONTH(" & sField & ")=" & glCInt(asSplit(1))
                        End If
                    Else
                        ' Other dates compare only the field's date part against the yyyyMMdd
                        ' literal from gsDate2Sql. The DATEADD/DATEDIFF pair removes the time.
                        sField = "DATEADD(dd, 0, DATEDIFF(dd, 0, " & sField & "))"
                        sCmpValue = gsDate2Sql(sSrcValue)
                    End If
                Case wfEnumDataTypes.wfDataTypeNumber
                    ' Numbers are written with Str. Non-numeric input leaves the value empty, and
                    ' no condition is built.
                    If IsNumeric(sSrcValue) Then
                        sCmpValue = Str(CDbl(sSrcValue))
                    Else
                        sCmpValue = ""
                    End If
                Case Else
                    ' Text search uses the same wildcard rules as entities. An empty value turns
                    ' into "IS NULL" for "=" and "IS NOT NULL" for any other operator. The
                    ' operator is cleared, so the condition reads "<field>  IS NULL".
                    sCmpValue = Trim(sSrcValue) ' Suchbegriff
                    sCmpValue = Replace(sCmpValue, "*", "%")
                    If InStr(1, sCmpValue, "%") <> 0 And sOperator = "=" Then
                        sOperator = "like"
                    End If
                    If LCase(sOperator) = "like" Then
                        sCmpValue = gsStr2Sql(sCmpValue & "%")
                    ElseIf sCmpValue = "" Then
                        If sOperator = "=" Then
                            sCmpValue = "IS NULL"
                        Else
                            sCmpValue = "IS NOT NULL"
                        End If
                        sOperator = ""
                    Else
                        sCmpValue = gsStr2Sql(sCmpValue)
                        ' For "<>" with a value, the field is wrapped in ISNULL(field,'') so rows
                        ' with NULL count as different from the value.
                        If sOperator = "<>" AndAlso sCmpValue.bIsNotNullOrEmpty() Then
                            sField = "ISNULL(" & sField & ",'')"
                        End If
                    End If
            End Select
            ' No condition is produced when the compared value is empty or only spaces.
            If Trim(sCmpValue) <> "" Then

                ' "not like" also matches NULL fields, which a plain NOT LIKE would drop.
                If sOperator = "not like" Then
                    msFilterClause = "(" & sField & " " & sOperator & " " & sCmpValue & " OR " & sField & " IS NULL)"
                Else
                    msFilterClause = sField & " " & sOperator & " " & sCmpValue
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes the recordset to sFileName as a UTF-8 XML spreadsheet in the SpreadsheetML format
    ''' named by the mso-application processing instruction. The sheet has an optional header row of
    ''' field names, then one row per record from the first to EOF, and every cell is typed String.
    ''' The writer is closed in Finally even when writing fails. Exceptions reach the caller, and
    ''' True is returned only after a complete write.
    ''' </summary>
    Public Shared Function gbRecordset2ExcelXMLFile(ByVal oClientInfo As ClientInfo, ByVal rs As Recordset, ByVal sFileName As String, ByVal bWithHeader As Boolean) As Boolean

        Dim oWriter As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(sFileName, System.Text.Encoding.UTF8)
        Dim oField As Field
        Dim lRows As Integer

        Try
        oWriter.Formatting = System.Xml.Formatting.Indented
        oWriter.WriteStartDocument()
        oWriter.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")

        oWriter.WriteStartElement("Workbook", "urn:schemas-microsoft-com:office:spreadsheet")

        oWriter.WriteAttributeString("xmlns", "o", Nothing, "urn:schemas-microsoft-com:office:office")
        oWriter.WriteAttributeString("xmlns", "x", Nothing, "urn:schemas-microsoft-com:office:excel")
        oWriter.WriteAttributeString("xmlns", "ss", Nothing, "urn:schemas-microsoft-com:office:spreadsheet")
        oWriter.WriteAttributeString("xmlns", "html", Nothing, "http://www.w3.org/TR/REC-html40")

        oWriter.WriteStartElement("DocumentProperties", "urn:schemas-microsoft-com:office:office")
        oWriter.WriteElementString("Author", Environment.UserName)
        oWriter.WriteElementString("LastAuthor", Environment.UserName)
        oWriter.WriteElementString("Created", Date.UtcNow.ToString("u"))
        oWriter.WriteElementString("Company", "Unknown")
        oWriter.WriteElementString("Version", "11.8122")
        oWriter.WriteEndElement()

        oWriter.WriteStartElement("ExcelWorkbook", "urn:schemas-microsoft-com:office:excel")
        oWriter.WriteElementString("WindowHeight", "13170")
        oWriter.WriteElementString("WindowWidth", "17580")
        oWriter.WriteElementString("WindowTopX", "120")
        oWriter.WriteElementString("WindowTopY", "60")
        oWriter.WriteElementString("ProtectStructure", "False")
        oWriter.WriteElementString("ProtectWindows", "False")
        oWriter.WriteEndElement()

        oWriter.WriteStartElement("Styles")
        oWriter.WriteStartElement("Style")
        oWriter.WriteAttributeString("ss", "ID", Nothing, "Default")
        oWriter.WriteAttributeString("ss", "Name", Nothing, "Normal")
        oWriter.WriteStartElement("Alignment")
        oWriter.WriteAttributeString("ss", "Vertical", Nothing, "Bottom")
        oWriter.WriteEndElement()
        oWriter.WriteElementString("Borders", Nothing)
        oWriter.WriteElementString("Font", Nothing)
        oWriter.WriteElementString("Interior", Nothing)
        oWriter.WriteElementString("NumberFormat", Nothing)
        oWriter.WriteElementString("Protection", Nothing)
        oWriter.WriteEndElement()
        oWriter.WriteEndElement()

        oWriter.WriteStartElement("Worksheet")
        oWriter.WriteAttributeString("ss", "Name", Nothing, "Name")

        ' ExpandedRowCount must equal the rows actually written, so the header row is counted in.
        lRows = rs.RecordCount
        If bWithHeader Then
            lRows = lRows + 1
        End If

        oWriter.WriteStartElement("Table")
        oWriter.WriteAttributeString("ss", "ExpandedColumnCount", Nothing, rs.Fields.Count.ToString)
        oWriter.WriteAttributeString("ss", "ExpandedRowCount", Nothing, lRows.ToString)
        oWriter.WriteAttributeString("x", "FullColumns", Nothing, "1")
        oWriter.WriteAttributeString("x", "FullRows", Nothing, "1")
        oWriter.WriteAttributeString("ss", "DefaultColumnWidth", Nothing, "60")

        If bWithHeader Then
            oWriter.WriteStartElement("Row")
            For Each oField In rs.Fields
                oWriter.WriteStartElement("Cell")
                oWriter.WriteStartElement("Data")
                oWriter.WriteAttributeString("ss", "Type", Nothing, "String")
                oWriter.WriteValue(oField.Name)
                oWriter.WriteEndElement()
                oWriter.WriteEndElement()
            Next
            oWriter.WriteEndElement()
        End If

        ' The recordset is rewound here and left at EOF afterwards.
        rs.MoveFirst()
        While Not rs.EOF
            oWriter.WriteStartElement("Row")
            For Each oField In rs.Fields
                oWriter.WriteStartElement("Cell")
                oWriter.WriteStartElement("Data")
                oWriter.WriteAttributeString("ss", "Type", Nothing, "String")
                ' Cell text comes from sValue, so numbers and dates arrive as text cells.
                oWriter.WriteValue(oField.sValue)
                oWriter.WriteEndElement()
                oWriter.WriteEndElement()
            Next
            oWriter.WriteEndElement()
            rs.MoveNext()
        End While

        oWriter.WriteEndElement()

        oWriter.WriteStartElement("WorksheetOptions", "urn:schemas-microsoft-com:office:excel")

        oWriter.WriteStartElement("PageSetup")
        oWriter.WriteStartElement("Header")
        oWriter.WriteAttributeString("x", "Margin", Nothing, "0.4921259845")
        oWriter.WriteEndElement()
        oWriter.WriteStartElement("Footer")
        oWriter.WriteAttributeString("x", "Margin", Nothing, "0.4921259845")
        oWriter.WriteEndElement()
        oWriter.WriteStartElement("PageMargins")
        oWriter.WriteAttributeString("x", "Bottom", Nothing, "0.984251969")
        oWriter.WriteAttributeString("x", "Left", Nothing, "0.78740157499999996")
        oWriter.WriteAttributeString("x", "Right", Nothing, "0.78740157499999996")
        oWriter.WriteAttributeString("x", "Top", Nothing, "0.984251969")
        oWriter.WriteEndElement()
        oWriter.WriteEndElement()

        oWriter.WriteElementString("Selected", Nothing)
        oWriter.WriteStartElement("Panes")
        oWriter.WriteStartElement("Pane")
        oWriter.WriteElementString("Number", "1")
        oWriter.WriteElementString("ActiveRow", "1")
        oWriter.WriteElementString("ActiveCol", "1")
        oWriter.WriteEndElement()
        oWriter.WriteEndElement()
        oWriter.WriteElementString("ProtectObjects", "False")
        oWriter.WriteElementString("ProtectScenarios", "False")

        oWriter.WriteEndElement()

        oWriter.WriteEndElement()

        oWriter.WriteEndElement()
        ' Buffered output is flushed before Finally closes the writer.
        oWriter.Flush()
        Finally
            oWriter.Close()
        End Try

        Return True

    End Function

    '*********************************************************************************************************
    ' Packt die SQL-Anfrage in eine temporäre Datenbank ab, wateet alle Anfragen ab
    ' oder sucht die vorhandene heraus
    '********************************************************************************************************
    Public Shared Function gsHandleINStatementInt(ByVal oClientInfo As ClientInfo, ByVal sTempName As String, ByVal sValues As String) As String

        ' Lets long integer lists be used in an IN clause without putting them into the SQL text.
        ' Lists of up to 100 items come back unchanged. Longer lists are stored in tsTempGeneral
        ' under the current user and a TempType built from sTempName, and a subquery "SELECT
        ' MainID FROM tsTempGeneral WHERE ..." is returned instead. A client value remembers the
        ' last list per TempType, so an unchanged list reuses the stored rows without rewriting
        ' them.
        Dim asInts() As String
        Dim sClause As String, sSql As String
        Dim sSqlTemp As String

        ' Überprüfe ob der sValues ein Array ist
        asInts = Split(sValues, ",")
        ' UBound is the item count minus one. So 100 items give 99 and return directly, while 101
        ' items take the table path.
        If UBound(asInts) < 100 Then
            Return sValues ' < 100 return quick
        Else

            ' TempType is "ReplaceIN_" plus the name, cut to 30 characters, so names that agree in
            ' their first 20 characters share the same rows.
            sTempName = Left("ReplaceIN_" & sTempName, 30)

            ' Wird unter den Initialen des aktuellen USer abgelegt, dann tempType = "Temp"
            sClause = "UserInitials=" & oClientInfo.oClientProperties.sCurrentUser.gs2Sql & " AND TempType=" & sTempName.gs2Sql

            'Abklären ob die Werte sich geändert haben
            sSqlTemp = gsGetClientValue(oClientInfo, "HandleSQLInStatement_" & sTempName)

            'Wenn Sysvalue in datenbank und werte gleich sind mit übergebenen gleich und subQuery zurückgeben
            If sSqlTemp = sValues Then
                ' The list matches the one stored last time for this TempType, so the rows written
                ' then are used as they are.
                Return "SELECT MainID FROM tsTempGeneral WHERE " & sClause
            Else 'Wenn nicht löschen und abfüllen

                'Löschen tsTempGeneral 
                glDBDelete(oClientInfo, "tsTempGeneral", sClause)

                'Abfüllen tsTempGeneral
                sSql = "INSERT INTO tsTempGeneral(UserInitials,TempType,MainID)" & _
                        " SELECT @UserInitials,@TempType,@MainID" & _
                        " WHERE NOT EXISTS (SELECT 1 FROM tsTempGeneral WHERE UserInitials=@UserInitials AND TempType=@TempType AND MainID=@MainID)"

                ' Each call inserts one MainID, and the NOT EXISTS guard skips a row already
                ' stored. oIDList also skips repeated numbers in the input, so "5,5,7" writes 5
                ' and 7 once each.
                Dim oParams As New QueryParams
                oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser)
                oParams.AddParam("TempType", sTempName)

                Dim oIDList As New List(Of Integer)
                For i As Integer = 0 To UBound(asInts)
                    ' Items are converted with glCInt before they are stored or compared.
                    Dim iKey As Integer = glCInt(asInts(i))
                    If oIDList.Contains(iKey) = False Then
                        oParams.AddParam("MainID", iKey)
                        glDBExecutePQ(oClientInfo, sSql, oParams)
                        oIDList.Add(iKey)
                    End If
                Next

                'neue Werte in den SysVal abfüllen
                gbSetClientValue(oClientInfo, "HandleSQLInStatement_" & sTempName, sValues)

                ' The new list has just been saved as the client value, so the next call with the
                ' same list takes the quick path.
                Return "SELECT MainID FROM tsTempGeneral WHERE " & sClause
            End If

        End If
    End Function

    '*********************************************************************************************************
    ' End of class
    '********************************************************************************************************
End Class
