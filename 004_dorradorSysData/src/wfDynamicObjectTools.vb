' Builds SQL INSERT and UPDATE text from a DynamicObject, using a Recordset's field list to decide
' which properties become columns and how each value is quoted for its type. The update builder
' compares each property with the recordset's current row and emits only changed columns when a
' row exists. The insert builder emits every matching column. gbInsertTable and gbUpdateTable
' fetch that recordset through DataMethods, build the text and execute it. The remaining helpers
' copy values between DynamicObjects, recordset rows and a flat XML element, and the Extensions
' module adds SQL-quoting and string shortcuts.
Option Explicit On
Option Strict On

Imports System.Runtime.CompilerServices
Imports objDataTypeFunctions = dorrador.Sys.Tools.DataTypeFunctions

Public Class DynamicObjectTools

    Public Shared Function gbBuildUpdateExpression(oClientInfo As ClientInfo, oDynObj As dorrador.Sys.Tools.DynamicObject, rs As Recordset, sExcludeFields As String, ByRef sUpdateExpression As String) As Boolean

        ' Passes String.Empty for the ByRef memo list, so the memo field names collected by the
        ' full overload are discarded.
        Return gbBuildUpdateExpression(oClientInfo, oDynObj, rs, sExcludeFields, sUpdateExpression, False, String.Empty)

    End Function

    ''' <summary>
    ''' A column is considered only when the object has a property of the same name and the name is
    ''' not in sExcludeFields. Expressions have the form "Name = value" and are joined by commas.
    ''' </summary>
    Public Shared Function gbBuildUpdateExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                    rs As Recordset,
                                                    sExcludeFields As String,
                                                    ByRef sUpdateExpression As String,
                                                    bExcludeMemoFields As Boolean,
                                                    ByRef sMemoFields As String) As Boolean

        Dim oField As Field
        Dim sbAllFields As New dorrador.Sys.Tools.FastString
        Dim sSingleExp As String
        Dim bAddField As Boolean
        Dim bDoCompareOnly As Boolean
        Dim bDBIDField As Boolean

        Dim sbMemoFields As New dorrador.Sys.Tools.FastString

        ' Wrapping the list in commas lets each name be matched as ",Name,", so "Id" does not
        ' match inside "ParentId". "rowguid" is always excluded. For example, "A,B" becomes
        ' ",A,B,rowguid,".
        sExcludeFields = "," & sExcludeFields & ",rowguid,"

        ' bDBIDField is True only when the recordset has a current row. In that case only columns
        ' whose stored value differs from the property are emitted. With no row, every matching
        ' column is written without comparison.
        If Not rs.EOF Then
            bDBIDField = True
        End If

        For Each oField In rs.Fields

            If oDynObj.bPropExists(oField.Name) Then

                If dorrador.Sys.Tools.StringFunctions.InStr(1, sExcludeFields, "," & oField.Name & ",", True) = 0 Then

                    bAddField = False
                    bDoCompareOnly = False

                    Select Case oField.Type

                        ' A null stored value always counts as changed here, even if the property
                        ' is also empty, because cProp is compared only against non-null values.
                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber
                            If bDBIDField Then
                                If objDataTypeFunctions.IsDBNull(oField.Value) Then
                                    bAddField = True
                                Else
                                    If (objDataTypeFunctions.gcCCur(oField.Value) <> oDynObj.cProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                End If
                            End If
                            sSingleExp = oField.Name & " = " & objDataTypeFunctions.Str(oDynObj.cProp(oField.Name))

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeInt
                            If bDBIDField Then
                                If objDataTypeFunctions.IsDBNull(oField.Value) Then
                                    If ("" <> oDynObj.sProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                ElseIf (objDataTypeFunctions.gsCStr(oField.Value) = "0") AndAlso (oDynObj.sProp(oField.Name) = "") AndAlso oField.IsNullable Then
                                    bAddField = True
                                Else

                                    If (objDataTypeFunctions.glCInt(oField.Value) <> oDynObj.lProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                End If
                            End If
                            ' An empty property on a nullable column writes NULL. Otherwise the
                            ' number from lProp is written, including for an empty property on a
                            ' non-nullable column.
                            If (oDynObj.sProp(oField.Name) = "") And oField.IsNullable Then
                                sSingleExp = oField.Name & " = NULL"
                            Else
                                sSingleExp = oField.Name & " = " & CStr(oDynObj.lProp(oField.Name))
                            End If

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeLong
                            If bDBIDField Then
                                If objDataTypeFunctions.IsDBNull(oField.Value) Then
                                    If ("" <> oDynObj.sProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                ElseIf (objDataTypeFunctions.gsCStr(oField.Value) = "0") AndAlso (oDynObj.sProp(oField.Name) = "") AndAlso oField.IsNullable Then
                                    bAddField = True
                                Else
                                    If (objDataTypeFunctions.gqCLong(oField.Value) <> oDynObj.qProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                End If
                            End If
                            If (oDynObj.sProp(oField.Name) = "") And oField.IsNullable Then
                                sSingleExp = oField.Name & " = NULL"
                            Else
                                sSingleExp = oField.Name & " = " & CStr(oDynObj.qProp(oField.Name))
                            End If

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime
                            If bDBIDField Then
                                If objDataTypeFunctions.IsDBNull(oField.Value) Then
                                    If ("" <> oDynObj.sProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                Else
                                    If (objDataTypeFunctions.gdtCDate(oField.Value, True) <> oDynObj.dtDateOrTimeProp(oField.Name)) Then
                                        bAddField = True
                                    End If
                                End If
                            End If
                            sSingleExp = oField.Name & " = " & DataTools.gsDateTime2Sql(oDynObj.dtDateOrTimeProp(oField.Name))

                        ' Byte-array columns get an empty expression, which the check after the
                        ' Select drops, so they are never part of an update.
                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeSQLByteArray
                            sSingleExp = ""

                        Case Else
                            ' Memo names are collected whether or not the value changed, so
                            ' sMemoFields lists every non-excluded memo column.
                            If oField.IsMemo Then
                                Call sbMemoFields.bAppend("," & oField.Name)
                            End If

                            If bDBIDField Then
                                If objDataTypeFunctions.IsDBNull(oField.Value) Then
                                    If "" <> oDynObj.sProp(oField.Name) Then
                                        bAddField = True
                                    End If
                                Else
                                    If objDataTypeFunctions.gsCStr(oField.Value) <> oDynObj.sProp(oField.Name) Then
                                        bAddField = True
                                    End If
                                End If
                            End If
                            ' With bExcludeMemoFields set, a memo column that would otherwise be
                            ' written is suppressed. This applies whether it changed or there is
                            ' no row. bDoCompareOnly keeps it out even when bDBIDField is False,
                            ' leaving the caller to handle it through sMemoFields.
                            If (bAddField Or Not bDBIDField) And bExcludeMemoFields And oField.IsMemo Then
                                bAddField = False
                                bDoCompareOnly = True
                            End If
                            sSingleExp = oField.Name & " = " & DataTools.gsStr2Sql(oDynObj.sProp(oField.Name))
                    End Select

                    ' Emits the expression when it is not suppressed, when there is either no row
                    ' to compare against or the value changed, and when it is non-empty.
                    If Not bDoCompareOnly AndAlso (Not bDBIDField Or bAddField) AndAlso sSingleExp <> "" Then
                        Call sbAllFields.bAppend("," & sSingleExp)
                    End If

                End If
            End If
        Next
        ' The ByRef outputs are appended to, not replaced. Existing text receives the new list
        ' with its leading comma, so "A = 1" plus ",B = 2" gives "A = 1,B = 2". Empty text
        ' receives the list with its leading comma removed by Mid(..., 2).
        If sUpdateExpression <> "" Then
            sUpdateExpression = sUpdateExpression & sbAllFields.sString
        Else
            sUpdateExpression = dorrador.Sys.Tools.StringFunctions.Mid(sbAllFields.sString, 2)
        End If
        If sMemoFields <> "" Then
            sMemoFields = sMemoFields & sbMemoFields.sString
        Else
            sMemoFields = dorrador.Sys.Tools.StringFunctions.Mid(sbMemoFields.sString, 2)
        End If

        ' There is no False path; failures can only surface as exceptions.
        Return True
    End Function

    Public Shared Function gbInsertTable(oClientInfo As ClientInfo,
                                            oDyn As dorrador.Sys.Tools.DynamicObject,
                                            sTable As String, sExcludeFields As String) As Boolean

        Dim rs As Recordset
        Dim sInsertFields As String = ""
        Dim sInsertValues As String = ""

        ' The clause "1=2" matches no rows, so the recordset supplies only the column metadata the
        ' insert builder needs.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        If gbBuildInsertExpression(oClientInfo, oDyn, rs, sExcludeFields, sInsertFields, sInsertValues) Then
            If Extensions.bIsNotNullOrEmpty(sInsertFields) Then
                ' Returns True only when at least one column was produced and the INSERT was
                ' executed.
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " & sTable & " (" & sInsertFields & ") VALUES(" & sInsertValues & ")")
                Return True
            End If
        End If

        Return False

    End Function

    Public Shared Function gbUpdateTable(oClientInfo As ClientInfo,
                                            oDyn As dorrador.Sys.Tools.DynamicObject,
                                            sTable As String, sClause As String, sExcludeFields As String) As Boolean

        Dim rs As Recordset
        Dim sUpdateExpression As String = ""

        ' sClause both selects the row used for comparison and becomes the WHERE of the UPDATE.
        ' The UPDATE therefore affects every row the clause matches, while comparison uses only
        ' the recordset's current row.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' No matching row returns False and runs nothing.
        If rs.EOF Then
            Return False
        Else
            Call gbBuildUpdateExpression(oClientInfo, oDyn, rs, sExcludeFields, sUpdateExpression)
            If sUpdateExpression <> "" Then
                Call DataMethods2.glDBUpdate(oClientInfo, sTable, sUpdateExpression, sClause)
            End If
            ' Returns True even when nothing differed and no UPDATE was issued.
            Return True
        End If

    End Function


    Public Shared Function gbBuildInsertExpression(oClientInfo As ClientInfo, oDynObj As dorrador.Sys.Tools.DynamicObject, rs As Recordset, sExcludeFields As String, ByRef sInsertFields As String, ByRef sInsertValues As String) As Boolean

        ' As with the update overload, the memo names are not returned to the caller.
        Return gbBuildInsertExpression(oClientInfo, oDynObj, rs, sExcludeFields, sInsertFields, sInsertValues, False, String.Empty)

    End Function

    ''' <summary>
    ''' Returns the complete INSERT statement, or an empty string when no column of the recordset
    ''' matched a property.
    ''' </summary>
    Public Shared Function gsBuildInsertExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                   rs As Recordset, sTable As String, sExcludeFields As String) As String

        Dim sInsertFields As String = String.Empty
        Dim sInsertValues As String = String.Empty

        If gbBuildInsertExpression(oClientInfo, oDynObj, rs, sExcludeFields, sInsertFields, sInsertValues) Then
            If Not String.IsNullOrEmpty(sInsertFields) Then
                Dim osb = New dorrador.Sys.Tools.FastString()
                osb.bAppend("INSERT INTO ")
                osb.bAppend(sTable)
                osb.bAppend(" (")
                osb.bAppend(sInsertFields)
                osb.bAppend(") VALUES(")
                osb.bAppend(sInsertValues)
                osb.bAppend(")")
                Return osb.sString
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds and INSERT statement that can be used to insert the given DynamicObject into the given table.
    ''' </summary>
    ''' <param name="bFixFieldLengths">
    ''' If set to True then the Values of the DynamicObject will be shortened, if necessary, in order
    ''' not to violate the length restriction of the corresponding DB field.
    ''' If set to False then an error will be raised if any string value of the DynamicObject is too
    ''' long for the corresponding DB field (if the length restriction is violated you'll get an error
    ''' from SQL Server when executing the INSERT statement, but treating errors is easier in VB.NET).
    ''' </param>
    Public Shared Function gsBuildInsertExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                   sTable As String, sExcludeFields As String, bFixFieldLengths As Boolean) As String
        ' Get a Recordset
        Dim rs As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Make sure that no field value is too long
        If (bFixFieldLengths) Then
            ' Truncation writes back into oDynObj, so the caller's object keeps the shortened
            ' values after the call.
            Call gbFixFieldLengths(oClientInfo, oDynObj, rs)
        End If
        Return gsBuildInsertExpression(oClientInfo, oDynObj, rs, sTable, sExcludeFields)
    End Function

    Public Shared Function gsBuildInsertExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                   sTable As String, bFixFieldLengths As Boolean) As String
        Return gsBuildInsertExpression(oClientInfo, oDynObj, sTable, String.Empty, bFixFieldLengths)
    End Function

    Public Shared Function gsBuildInsertExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                   sTable As String) As String
        Return gsBuildInsertExpression(oClientInfo, oDynObj, sTable, String.Empty, False)
    End Function

    ''' <summary>
    ''' No comparison is done here: every matching, non-excluded column receives the property's
    ''' value. The ByRef outputs are appended to in the same way as in the update builder.
    ''' </summary>
    Public Shared Function gbBuildInsertExpression(oClientInfo As ClientInfo,
                                                   oDynObj As dorrador.Sys.Tools.DynamicObject,
                                                   rs As Recordset, sExcludeFields As String,
                                                   ByRef sInsertFields As String, ByRef sInsertValues As String,
                                                   bExcludeMemoFields As Boolean, ByRef sMemoFields As String) As Boolean


        Dim oField As Field
        Dim sbInsertFields As New dorrador.Sys.Tools.FastString
        Dim sbInsertValues As New dorrador.Sys.Tools.FastString
        Dim sbMemoFields As New dorrador.Sys.Tools.FastString


        ' Fails early with a message because every later step iterates rs.Fields.
        If rs Is Nothing Then
            Throw New Exception("gbBuildInsertExpression rs is nothing")
        End If

        sExcludeFields = "," & sExcludeFields & ",rowguid,"

        For Each oField In rs.Fields

            If oDynObj.bPropExists(oField.Name) Then

                If dorrador.Sys.Tools.StringFunctions.InStr(1, sExcludeFields, "," & oField.Name & ",", True) = 0 Then

                    Select Case oField.Type
                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber
                            Call sbInsertFields.bAppend("," & oField.Name)
                            Call sbInsertValues.bAppend("," & objDataTypeFunctions.Str(oDynObj.cProp(oField.Name)))

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeInt
                            Call sbInsertFields.bAppend("," & oField.Name)
                            Call sbInsertValues.bAppend("," & CStr(oDynObj.lProp(oField.Name)))

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeLong
                            Call sbInsertFields.bAppend("," & oField.Name)
                            Call sbInsertValues.bAppend("," & CStr(oDynObj.qProp(oField.Name)))

                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime
                            Call sbInsertFields.bAppend("," & oField.Name)
                            Call sbInsertValues.bAppend("," & DataTools.gsDateTime2Sql(oDynObj.dtProp(oField.Name)))

                        ' Byte-array columns are left out of both the field list and the value
                        ' list.
                        Case objDataTypeFunctions.wfEnumDataTypes.wfDataTypeSQLByteArray

                        Case Else
                            If oField.IsMemo Then
                                Call sbMemoFields.bAppend("," & oField.Name)
                            End If
                            ' A memo column is written unless bExcludeMemoFields is set. Its name
                            ' is recorded in sMemoFields in either case.
                            If Not bExcludeMemoFields Or Not oField.IsMemo Then
                                Call sbInsertFields.bAppend("," & oField.Name)
                                Call sbInsertValues.bAppend("," & DataTools.gsStr2Sql(oDynObj.sProp(oField.Name)))
                            End If

                    End Select
                End If
            End If
        Next
        ' Fields and values are appended in the same order by each case above, so positions in the
        ' two lists stay paired. Each list keeps its own leading-comma handling.
        If sInsertFields <> "" Then
            sInsertFields = sInsertFields & sbInsertFields.sString
        Else
            sInsertFields = dorrador.Sys.Tools.StringFunctions.Mid(sbInsertFields.sString, 2)
        End If
        If sInsertValues <> "" Then
            sInsertValues = sInsertValues & sbInsertValues.sString
        Else
            sInsertValues = dorrador.Sys.Tools.StringFunctions.Mid(sbInsertValues.sString, 2)
        End If
        If sMemoFields <> "" Then
            sMemoFields = sMemoFields & sbMemoFields.sString
        Else
            sMemoFields = dorrador.Sys.Tools.StringFunctions.Mid(sbMemoFields.sString, 2)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Checks the length of the dynamic object's Value for string fields and shortens them, if necessary.
    ''' </summary>
    Public Shared Function gbFixFieldLengths(oClientInfo As ClientInfo,
                                             oDynObj As dorrador.Sys.Tools.DynamicObject,
                                             rs As Recordset) As Boolean
        For Each oField As Field In rs.Fields
            If oDynObj.bPropExists(oField.Name) Then
                ' Only non-memo string columns are checked, against the field's Size. With Size
                ' 10, a 12-character value keeps its first 10 characters.
                If oField.Type = objDataTypeFunctions.wfEnumDataTypes.wfDataTypeString And Not oField.IsMemo Then
                    Dim sstr As String = oDynObj.sProp(oField.Name)
                    If (dorrador.Sys.Tools.StringFunctions.Len(sstr) > oField.Size) Then
                        oDynObj.Prop(oField.Name) = dorrador.Sys.Tools.StringFunctions.Left(sstr, oField.Size)
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clears the dynamic object and adds properties and values according
    ''' to the fields of the given record.
    ''' </summary>
    ''' <remarks>
    ''' This method is not robust (no error handling).
    ''' </remarks>
    Public Shared Function gbInit(oDyn As dorrador.Sys.Tools.DynamicObject, rs As Recordset) As Boolean
        ' The object is cleared first, so properties not present in this row do not survive. Null
        ' fields create no property, so bPropExists returns False for them afterwards.
        oDyn.gbClear()

        For Each field As Field In rs.Fields
            If Not objDataTypeFunctions.IsNull(field.Value) Then
                oDyn.Prop(field.Name) = field.Value
            End If
        Next

        Return True
    End Function

    Public Shared Function gbInit(oDyn As dorrador.Sys.Tools.DynamicObject, sXml As String) As Boolean

        Dim oXmlDOM As New dorrador.Sys.Xml.XmlDocument
        Dim oNode As dorrador.Sys.Xml.XmlNode
        ' Unparsable XML returns False before clearing, so oDyn keeps its previous contents.
        If Not oXmlDOM.loadXML(sXml) Then
            Return False
        End If
        oDyn.gbClear()
        ' Each direct child of the root element becomes a property named after the element,
        ' holding its text as a string.
        For Each oNode In oXmlDOM.documentElement.childNodes
            oDyn.Prop(oNode.nodeName) = oNode.text
        Next

        Return True

    End Function

    Public Shared Function gsXml(oDyn As dorrador.Sys.Tools.DynamicObject) As String

        Dim oDynObjectProperty As dorrador.Sys.Tools.DynamicObjectProperty
        Dim osb As New dorrador.Sys.Tools.FastString

        ' Produces a root element named Values with one child element per property, each on its
        ' own line. Property names are written unescaped, and values come from
        ' msFormatVariantValue. The output fits the shape read by the XML overload of gbInit,
        ' though values come back as strings.
        osb.bAppend("<" & "Values" & ">" & dorrador.Sys.Tools.StringFunctions.vbCrLf())
        For Each oDynObjectProperty In oDyn
            osb.bAppend("<" & oDynObjectProperty.sName & ">" & msFormatVariantValue(oDynObjectProperty.vntValue) & "</" & oDynObjectProperty.sName & ">" & dorrador.Sys.Tools.StringFunctions.vbCrLf())
        Next
        osb.bAppend("</" & "Values" & ">" & dorrador.Sys.Tools.StringFunctions.vbCrLf())

        Return osb.sString

    End Function

    Public Shared Function gbFillRecordSet(oDyn As dorrador.Sys.Tools.DynamicObject, rs As Recordset) As Boolean
        Dim i As Integer
        Dim oProp As dorrador.Sys.Tools.DynamicObjectProperty

        ' Copies only properties that have a same-named field into the recordset's current row.
        ' Other properties are ignored, and the row position does not move.
        For i = 0 To oDyn.lPropertyCount - 1
            oProp = oDyn.oProperty(i)
            If rs.Fields.bItemExists(oProp.sName) Then
                rs(oProp.sName).Value = oProp.vntValue
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Turns a property value into element text. DB null gives "". A value that glGetDataType
    ''' classes as a date but gbDate rejects also gives "". Only the Guid branch and the final
    ''' fallback branch pass through gsXMLEncode.
    ''' </summary>
    Private Shared Function msFormatVariantValue(vntValue As Object) As String

        Dim sValue As String
        Dim wfDataType As objDataTypeFunctions.wfEnumDataTypes

        sValue = ""
        If objDataTypeFunctions.IsDBNull(vntValue) Then
            sValue = ""
        Else
            wfDataType = objDataTypeFunctions.glGetDataType(vntValue)
            If wfDataType = objDataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime Then
                If objDataTypeFunctions.gbDate(vntValue) Then
                    ' The value is converted to a string, parsed back with gdtCDate, and then
                    ' turned into text again.
                    sValue = CStr(objDataTypeFunctions.gdtCDate(CStr(vntValue)))
                Else

                End If
            ElseIf (wfDataType = objDataTypeFunctions.wfEnumDataTypes.wfDataTypeInt) OrElse (wfDataType = objDataTypeFunctions.wfEnumDataTypes.wfDataTypeLong) Then
                sValue = CStr(vntValue)
            ElseIf wfDataType = objDataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber Then
                ' A value with at most two decimals is shown with grouping and two decimals, so
                ' 1234.5 becomes "1,234.50". A value such as 1.2345 keeps all its digits through
                ' CStr.
                If (objDataTypeFunctions.gcRound(CType(vntValue, Decimal), 2) = CDec(vntValue)) Then
                    sValue = dorrador.Sys.Tools.StringFunctions.Format(CDec(vntValue), "#,##0.00")
                Else
                    sValue = CStr(CDec(vntValue))
                End If
            Else
                If vntValue.GetType().FullName = "System.Guid" Then
                    Return Xml.XmlFunctions.gsXMLEncode(vntValue.ToString)
                Else
                    ' If CStr cannot convert the value, the exception is swallowed and an empty
                    ' string is returned.
                    Try
                        sValue = Xml.XmlFunctions.gsXMLEncode(CStr(vntValue))
                    Catch
                    End Try
                End If
            End If
        End If

        Return sValue

    End Function

End Class

''' <summary>
''' Extension methods that forward to DataTools for SQL quoting and clause joining, plus small
''' string helpers and a recordset-to-list conversion.
''' </summary>
Public Module Extensions

    ''' <summary>
    ''' Sql quotes a string
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(sString As String) As String

        Return DataTools.gsStr2Sql(sString)

    End Function

    ''' <summary>
    ''' Sql quotes a string and cuts it off if necessary.
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(sString As String, lMaxLen As Integer) As String

        Return DataTools.gsStr2Sql(sString, lMaxLen)

    End Function

    ''' <summary>
    ''' Converts an integer to a SQL string
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(lValue As Integer) As String

        Return lValue.ToString()

    End Function

    ''' <summary>
    ''' Converts a decimal value to a SQL string
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(cValue As Decimal) As String

        ' Decimal text comes from Str, the same conversion the builders use for number columns.
        Return objDataTypeFunctions.Str(cValue)

    End Function

    ''' <summary>
    ''' Quotes a date (not datetime) to use it in SQL
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(dtDate As Date) As String

        Return DataTools.gsDate2Sql(dtDate)

    End Function

    ''' <summary>
    ''' Quotes a date and time to use it in SQL
    ''' </summary>
    <Extension()>
    Public Function gs2Sql(dtDate As Date, bDateTime As Boolean) As String

        ' The Boolean selects date-and-time quoting; otherwise this behaves like the date-only
        ' overload.
        If bDateTime Then
            Return DataTools.gsDateTime2Sql(dtDate)
        Else
            Return DataTools.gsDate2Sql(dtDate)
        End If

    End Function

    <Extension()>
    Public Function gs2Sql(dtDateTimeOffset As DateTimeOffset) As String

        Return DataTools.gsDateTimeOffset2Sql(dtDateTimeOffset)

    End Function

    <Extension()>
    Public Function gsClauseAnd(sClause As String, sSubClause As String) As String

        Return DataTools.gsClauseAnd(sClause, sSubClause)

    End Function

    <Extension()>
    Public Function gsClauseAnd(sClause As String, sSubClause As String, bAdd As Boolean) As String

        Return DataTools.gsClauseAnd(sClause, sSubClause, bAdd)

    End Function

    <Extension()>
    Public Function gsClauseOr(sClause As String, sSubClause As String) As String

        Return DataTools.gsClauseOr(sClause, sSubClause)

    End Function

    <Extension()>
    Public Function gsClauseOr(sClause As String, sSubClause As String, bAdd As Boolean) As String

        Return DataTools.gsClauseOr(sClause, sSubClause, bAdd)

    End Function

    ''' <summary>
    ''' Returns the first specified characters of a given string.
    ''' </summary>
    ''' <remarks>
    ''' This is a straight forward alternative to VB's ugly Left.
    ''' </remarks>
    <Extension()>
    Public Function gsLeft(sString As String, lLen As Integer) As String
        Return Left(sString, lLen)
    End Function


    ''' <summary>
    ''' Tests if the given string is nothing or an empty string.
    ''' </summary>
    <Extension()>
    Public Function bIsNullOrEmpty(sString As String) As Boolean
        Return String.IsNullOrEmpty(sString)
    End Function

    ''' <summary>
    ''' Tests if the given string is neither nothing nor an empty string.
    ''' </summary>
    <Extension()>
    Public Function bIsNotNullOrEmpty(sString As String) As Boolean
        Return Not String.IsNullOrEmpty(sString)
    End Function

    ''' <summary>
    ''' The string, or an empty string for nothing.
    ''' </summary>
    <Extension()>
    Public Function gsNzl(sString As String) As String
        ' If returns "" when sString is Nothing and the string itself otherwise.
        Return If(sString, "")
    End Function

    ''' <summary>
    ''' Creates a list of dynamic objects from a given recordset.
    ''' </summary>
    <Extension()>
    Public Function goDynObjectList(rs As Recordset) As List(Of dorrador.Sys.Tools.DynamicObject)
        Dim oList = New List(Of dorrador.Sys.Tools.DynamicObject)
        ' A Nothing recordset yields an empty list rather than an error.
        If rs Is Nothing Then
            Return oList
        End If
        ' The cursor position is saved, the rows are walked from the first, and the position is
        ' restored afterwards, so the caller's current row is unchanged. Each row becomes one
        ' DynamicObject through gbInit.
        Dim lOrigAbsPos As Integer = rs.AbsolutePosition
        rs.MoveFirst()
        While Not rs.EOF
            Dim oDyn = New dorrador.Sys.Tools.DynamicObject
            DynamicObjectTools.gbInit(oDyn, rs)
            oList.Add(oDyn)
            rs.MoveNext()
        End While
        rs.AbsolutePosition = lOrigAbsPos
        Return oList
    End Function

    ''' <summary>
    ''' Does the string contain the search string while
    ''' ignoring upper-case/lower-case?
    ''' </summary>
    <Extension()>
    Public Function bContainsIgnoreCase(sString As String, sSearch As String) As Boolean
        ' An empty or Nothing string gives False, even when sSearch is empty. Matching uses the
        ' current culture and ignores case.
        If String.IsNullOrEmpty(sString) Then
            Return False
        End If
        Return (sString.IndexOf(sSearch, StringComparison.CurrentCultureIgnoreCase) >= 0)
    End Function

    <Extension()>
    Public Function NullIfEmpty(sString As String) As String
        ' Only Nothing and "" map to Nothing; "  " is returned unchanged.
        If String.IsNullOrEmpty(sString) Then
            Return Nothing
        Else
            Return sString
        End If
    End Function

    <Extension()>
    Public Function NullIfWhiteSpace(sString As String) As String
        ' Whitespace-only text such as "  " also maps to Nothing, unlike NullIfEmpty.
        If String.IsNullOrWhiteSpace(sString) Then
            Return Nothing
        Else
            Return sString
        End If
    End Function

End Module
