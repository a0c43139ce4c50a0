' Builds a single SQL condition for one field of a data view from a saved user clause. A caller
' first fills the public fields with one of two initializers. bInitUserClause reads the stored row
' from tsUserDataViewClauses. bInitVarUserClause takes the compare values from dialog XML held in
' the ReportParams client value. Both also pick up the optional FieldClause template from
' tsDataViewClauses, and sClause then turns the fields into SQL, wrapping user attribute fields in
' an exists subquery over tdAttributeValues; it rewrites sFieldName and the compare values in
' place, so its result depends on what earlier calls left there.
Imports System

Imports dorrador.Sys.Exceptions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Permissions.Dataview
Imports dorrador.Sys.Permissions.DataviewField
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataConst
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Xml

''' <summary>
''' The clause state is kept in public fields so either initializer can fill it and sClause can read
''' it; nothing resets them between calls, so a reused instance keeps any value an initializer does
''' not overwrite.
''' </summary>
Public Class DataClause

#Region "Properties (Public)"
    Public sDataViewName            As String
    Public sFieldName               As String
    ''' <summary>
    ''' Copied from the ClauseType column; sClause does not read it.
    ''' </summary>
    Public lClauseType              As Integer
    ''' <summary>
    ''' Operator code read by sClause: 0 equal, 1 greater, 2 less, 3 greater or equal, 4 less or
    ''' equal, 5 not equal, 6 between, 7 starts with, 8 contains, 9 soundex; any other value makes
    ''' sClause return an empty string.
    ''' </summary>
    Public lCompareType             As Integer
    Public sCompareValue            As String
    ''' <summary>
    ''' Upper bound, used only when lCompareType is 6 (between).
    ''' </summary>
    Public sCompareValue2           As String
    ''' <summary>
    ''' Type code that decides how sClause formats the compare values: 0 text, 1 integer, 2 decimal,
    ''' 3 date, 4 date and time, 5 time.
    ''' </summary>
    Public lFieldType               As Integer
    ''' <summary>
    ''' Set to 1 when the clause is to be joined with OR; it is only ever raised to 1 here, never
    ''' set back to 0, and sClause does not read it.
    ''' </summary>
    Public lConcatMode              As Integer
    ''' <summary>
    ''' When true, sClause adds an "or field is null" alternative, but only for plain columns
    ''' outside the between branch.
    ''' </summary>
    Public bAllowNull               As Boolean
    ''' <summary>
    ''' Optional SQL template from tsDataViewClauses; sClause replaces its $1$ marker with the
    ''' generated condition, and while it is non-empty the field is written without the table
    ''' prefix.
    ''' </summary>
    Public sFieldClause             As String
#End Region

#Region "Methods (Public)"
    '********************************************************************
    'create a clause for a userdefined datacluase
    Public Function bInitUserClause(oClientInfo As ClientInfo, lUserDataClauseID As Integer) As Boolean
        Dim oRs As Recordset
        Dim oRs2 As Recordset
        Dim sAttributeName As String

        ' Loads the stored clause by ID; when no row exists the function returns False through the
        ' exit label and leaves every field as it was.
        oRs = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewClauses", "UserDataViewClauseID=" & lUserDataClauseID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        If oRs.EOF Then
            oRs.Close()
            GoTo bInitUserClause_Exit
        End If
        sDataViewName = oRs.Fields("DataViewName").sValue
        sFieldName = oRs.Fields("FieldName").sValue
        lClauseType = oRs.Fields("ClauseType").lValue
        lCompareType = oRs.Fields("CompareType").lValue
        sCompareValue = oRs.Fields("CompareValue").sValue
        sCompareValue2 = oRs.Fields("CompareValue2").sValue
        bAllowNull = oRs.Fields("AllowNull").bValue
        ' A true ClauseOR raises lConcatMode to 1; a false flag keeps whatever value the field
        ' already had.
        If oRs.Fields("ClauseOR").bValue Then lConcatMode = 1

        oRs.Close()

        ' Field names made of the UserAttributes prefix plus an attribute name, e.g.
        ' UserAttributesColor, are user attributes: the prefix is cut to give Color, whose
        ' AttributeType in tdattributes is mapped to a field type.
        If StringFunctions.Left(sFieldName, Len("UserAttributes")) = "UserAttributes" Then
            sAttributeName = StringFunctions.Mid(sFieldName, Len("UserAttributes") + 1)
            ' A missing attribute yields -1, and any type outside 0 to 6 matches no case, so
            ' lFieldType keeps its previous value. Decimal and date-and-time attributes map to
            ' numeric here; sClause derives the type again from the same table, where decimal
            ' becomes 2.
            Select Case glGetDBValue(oClientInfo, "AttributeType", "tdattributes", "AttributeName=" & gsStr2Sql(sAttributeName), -1, PublicEnums.wfEnumDataSources.wfDataSourceData)
                Case 0 ' one line text
                    lFieldType = 0 'text
                Case 1 ' numeric (not more decimals)
                    lFieldType = 1 'numeric
                Case 2 'numeric(with decimals allowed)
                    lFieldType = 1 'numeric
                Case 3 'Date
                    lFieldType = 3 'date
                Case 4 'Date and time
                    lFieldType = 1 'numeric
                Case 5 'checkbox
                    lFieldType = 0 'text
                Case 6 ' Multiline
                    lFieldType = 0 'text
            End Select
        Else
            'get the fieldtype for this fieldname
            lFieldType = glGetDBValue(oClientInfo,
                                      "FieldType",
                                      "tsDataViewFields",
                                      "DataViewName=" & gsStr2Sql(sDataViewName) & " AND FieldName=" & gsStr2Sql(sFieldName),
                                      0, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

        ' The template is looked up by the full stored field name, including any UserAttributes
        ' prefix; when no row matches, sFieldClause keeps its earlier value instead of being
        ' cleared.
        oRs2 = grsGetDBRecordset(oClientInfo, "*", "tsDataViewClauses", "DataViewName=" & gsStr2Sql(sDataViewName) & " AND FieldName=" & gsStr2Sql(sFieldName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not oRs2.EOF Then
            sFieldClause = oRs2.Fields("FieldClause").sValue
        End If
        oRs2.Close()
        ' True means only that the clause row existed; the field type and template lookups fall
        ' back silently when their rows are missing.
        bInitUserClause = True
bInitUserClause_Exit:
    End Function
    '********************************************************************
    'create a clause for a userdefined datacluase
    Public Function bInitVarUserClause(oClientInfo As ClientInfo,
                                       lUserDataClauseID As Integer,
                                       Optional ByVal sXMLValues As String = "") As Boolean
        Dim oRs As Recordset
        Dim oRs2 As Recordset
        ' This local hides the lClauseType field and holds the DialogType from tsDataViewClauses,
        ' which decides how values are read from the XML; Me.lClauseType is filled separately from
        ' the stored clause row.
        Dim lClauseType As Integer
        Dim oXMLDoc As New XmlDocument
        Dim oXmlNode As XmlNode
        Dim oContainerNode As XmlNode
        Dim sValue As String = ""
        Dim sValue2 As String = ""
        Dim sFieldName As String

        Try
            ' An explicit XML argument wins; otherwise the dialog values saved in the ReportParams
            ' client value are used, and if both are empty the function returns False without
            ' touching any field.
            If sXMLValues = "" Then sXMLValues = gsGetClientValue(oClientInfo, "ReportParams", "")

            If sXMLValues = "" Then
                bInitVarUserClause = False
                Exit Function
            End If

            ' A parse failure is logged and the function exits with its default result of False.
            If Not oXMLDoc.loadXML(sXMLValues) Then
                oClientInfo.LogSysEvent("bInitVarUserClause, error loading reportparams")
                Exit Function
            End If
            'get the xml
            oContainerNode = oXMLDoc.selectSingleNode("//DlgParams")
            'get the definition for this clause
            oRs = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewClauses", "UserDataViewClauseID=" & lUserDataClauseID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' Without the stored clause there is nothing to fill, so the function returns False;
            ' no field has been changed at this point.
            If oRs.EOF Then
                oRs.Close()
                Exit Function
            End If
            'find the right fieldname

            If InStr(1, sXMLValues, "comparevalue_" & lUserDataClauseID, False) = 0 Then
                ' Picks the XML node that holds the compare value. If the raw XML text contains
                ' the marker comparevalue_ followed by the clause ID, the per-clause control
                ' txtCompareValue_<ID> is used. Otherwise a node named like the field is used when
                ' it exists, else the generic txtCompareValue.
                oXmlNode = oContainerNode.selectSingleNode(oRs.Fields("FieldName").sValue)
                If oXmlNode Is Nothing Then
                    sFieldName = "txtCompareValue"
                Else
                    sFieldName = oRs.Fields("FieldName").sValue
                End If
            Else
                sFieldName = "txtCompareValue_" & lUserDataClauseID
            End If

            ' Fetches the dialog type and template for this field; with no row the dialog type
            ' stays 0 and any earlier sFieldClause is kept.
            oRs2 = grsGetDBRecordset(oClientInfo, "*",
                         "tsDataViewClauses",
                         "DataViewName=" & gsStr2Sql(oRs.Fields("DataViewName").sValue) & " AND FieldName=" & gsStr2Sql(oRs.Fields("FieldName").sValue),
                         "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If Not oRs2.EOF Then
                lClauseType = oRs2.Fields("DialogType").lValue
                sFieldClause = oRs2.Fields("FieldClause").sValue
            End If
            oRs2.Close()

            ' Dialog type 0 reads the chosen node and, for the upper bound, the same name plus 2,
            ' e.g. txtCompareValue_12 and txtCompareValue_122. Type 1 reads the Ext variants of
            ' those names. Types 2 and 3 read cboCompareValue_<ID> and its 2 variant. Type 4 and
            ' any other type read nothing, so both values stay empty.
            Select Case lClauseType
                Case 0
                    oXmlNode = oContainerNode.selectSingleNode(sFieldName)
                    If Not (oXmlNode Is Nothing) Then
                        sValue = oXmlNode.text
                    Else
                        sValue = ""
                    End If


                    oXmlNode = oContainerNode.selectSingleNode(sFieldName & "2")
                    If Not (oXmlNode Is Nothing) Then
                        sValue2 = oXmlNode.text
                    Else
                        sValue2 = ""
                    End If

                Case 1
                    oXmlNode = oContainerNode.selectSingleNode(sFieldName & "Ext")
                    If Not (oXmlNode Is Nothing) Then
                        sValue = oXmlNode.text
                    Else
                        sValue = ""
                    End If

                    oXmlNode = oContainerNode.selectSingleNode(sFieldName & "2Ext")
                    If Not (oXmlNode Is Nothing) Then
                        sValue2 = oXmlNode.text
                    Else
                        sValue2 = ""
                    End If
                Case 2
                    ' For combo dialogs the node name is always built from the clause ID,
                    ' independent of the field name chosen above.
                    If Not oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID) Is Nothing Then
                        sValue = oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID).nodeValue
                    Else
                        sValue = ""
                    End If

                    If Not oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID & "2") Is Nothing Then
                        sValue2 = oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID & "2").nodeValue
                    Else
                        sValue2 = ""
                    End If
                Case 3
                    If Not oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID) Is Nothing Then
                        sValue = oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID).nodeValue
                    Else
                        sValue = ""
                    End If

                    If Not oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID & "2") Is Nothing Then
                        sValue2 = oContainerNode.selectSingleNode("cboCompareValue_" & lUserDataClauseID & "2").nodeValue
                    Else
                        sValue2 = ""
                    End If
                Case 4 'multiselect
            End Select
            'fill in the DataclauseProperties
            Me.sDataViewName = oRs.Fields("DataViewName").sValue
            ' Identity, clause type and operator come from the stored row while the compare values
            ' come from the XML, so one stored clause can run with different dialog input.
            Me.sFieldName = oRs.Fields("FieldName").sValue
            Me.lClauseType = oRs.Fields("ClauseType").lValue
            Me.lCompareType = oRs.Fields("CompareType").lValue
            Me.sCompareValue = sValue
            Me.sCompareValue2 = sValue2
            Try
                ' A missing checkbox node makes the lookup return Nothing and the member access
                ' throw; the empty Catch swallows that, keeping bAllowNull at its previous value.
                Me.bAllowNull = DataTypeFunctions.gbCBool(oContainerNode.selectSingleNode("chkAllowNull_" & lUserDataClauseID).nodeValue)
            Catch ex As Exception
            End Try

            Try
                ' Same pattern for the OR flag: a missing or false checkbox leaves lConcatMode
                ' unchanged.
                If DataTypeFunctions.gbCBool(oContainerNode.selectSingleNode("chkClauseOR_" & lUserDataClauseID).nodeValue) Then Me.lConcatMode = 1
            Catch ex As Exception
            End Try

            oRs.Close()
            ' Clearing the reference after closing keeps the outer handler from closing the
            ' recordset a second time if a later step fails.
            oRs = Nothing

            ' Unlike bInitUserClause, the type is always read from tsDataViewFields with 0 (text)
            ' as fallback; for user attribute fields sClause maps the type again from
            ' tdattributes.
            Me.lFieldType = glGetDBValue(oClientInfo,
                              "FieldType",
                              "tsDataViewFields",
                              "DataViewName=" & gsStr2Sql(Me.sDataViewName) & " AND FieldName=" & gsStr2Sql(Me.sFieldName),
                              0, PublicEnums.wfEnumDataSources.wfDataSourceData)

            bInitVarUserClause = True
        Catch exExc As Exception
            ' Any failure is logged together with the loaded XML and the function returns False;
            ' fields assigned before the failure keep their new values.
            If Not oRs Is Nothing Then oRs.Close()
            oClientInfo.LogSysEvent(exExc, "bInitVarUserClause: " & vbCrLf & oXMLDoc.xml)
        End Try
    End Function
    '********************************************************************
    'return a string that says the clause(where xxxField = compareValue)
    Public Function sClause(oClientInfo As ClientInfo) As String
        Dim sWhereValue As String = ""
        Dim sWhereValue2 As String = ""
        Dim sSql As String = ""
        Dim sCompareType As String = ""
        Dim sAttrWhere As String = ""
        Dim oRS As Recordset
        Dim sPrimaryKeyName As String = ""
        Dim sTableName As String = ""
        Dim lEntityID As Integer
        Dim lAttributeType As Integer


        ' lAttributeType stays -1 for ordinary fields, and any other value routes the condition
        ' through the tdAttributeValues subquery. The ___ replacement turns e.g. Orders___Total
        ' into Orders.Total; it and the prefix cut below change sFieldName itself, so a second
        ' call treats a former attribute field as an ordinary column.
        lAttributeType = -1
        'in some situations replace ___ with .
        sFieldName = StringFunctions.Replace(sFieldName, "___", ".", True)

        ' The type is mapped anew here, with decimal attributes becoming 2 and date-and-time ones
        ' treated as integers; an unknown attribute returns -1, leaving lFieldType as it was and
        ' the field handled as a plain column under its stripped name.
        If StringFunctions.Left(sFieldName, Len("UserAttributes")) = "UserAttributes" Then
            sFieldName = StringFunctions.Mid(sFieldName, Len("UserAttributes") + 1)
            lAttributeType = glGetDBValue(oClientInfo, "AttributeType", "tdattributes", "AttributeName=" & gsStr2Sql(sFieldName), -1, PublicEnums.wfEnumDataSources.wfDataSourceData)
            Select Case lAttributeType
                Case 0 ' one line text
                    lFieldType = 0 'text
                Case 1 ' numeric (not more decimals)
                    lFieldType = 1 'numeric
                Case 2 'numeric(with decimals allowed)
                    lFieldType = 2 'decimal
                Case 3 'Date
                    lFieldType = 3 'date
                Case 4 'Date and time
                    lFieldType = 1 'numeric
                Case 5 'checkbox
                    lFieldType = 0 'text
                Case 6 ' Multiline
                    lFieldType = 0 'text
            End Select
        End If

        ' Between needs both bounds; each is converted by field type, and if either ends up empty
        ' the method returns an empty string.
        If lCompareType = 6 Then 'between
            Select Case lFieldType
                Case 0 'text
                    sWhereValue = gsStr2Sql(sCompareValue)
                    sWhereValue2 = gsStr2Sql(sCompareValue2)
                Case 1 'numeric
                    ' Non-numeric input becomes 0 rather than failing, e.g. bounds "5" and "abc"
                    ' give 5 and 0.
                    If IsNumeric(sCompareValue) Then
                        sWhereValue = CStr(DataTypeFunctions.glCInt(sCompareValue))
                    Else
                        sWhereValue = CStr(0)
                    End If

                    If IsNumeric(sCompareValue2) Then
                        sWhereValue2 = CStr(DataTypeFunctions.glCInt(sCompareValue2))
                    Else
                        sWhereValue2 = CStr(0)
                    End If
                Case 2 'decimal
                    If IsNumeric(sCompareValue) Then
                        ' Str always writes a period as decimal separator and a leading space for
                        ' positive numbers, e.g. 2,5 parsed on a comma locale becomes " 2.5".
                        sWhereValue = Str(CDbl(sCompareValue))
                    Else
                        sWhereValue = CStr(0)
                    End If

                    If IsNumeric(sCompareValue2) Then
                        sWhereValue2 = Str(CDbl(sCompareValue2))
                    Else
                        sWhereValue2 = CStr(0)
                    End If

                Case 3 'date
                    ' The $Date$ placeholder is written back into the field itself, so later calls
                    ' see the concrete date; a value that is not a date leaves the bound empty and
                    ' ends the method.
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Today().ToString
                    If sCompareValue2 = "$Date$" Then Me.sCompareValue2 = Date.Today().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsDate2Sql(sCompareValue)
                    If gbDate(sCompareValue2) Then sWhereValue2 = gsDate2Sql(sCompareValue2)
                Case 4 'datetime
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Now().ToString
                    If sCompareValue2 = "$Date$" Then Me.sCompareValue2 = Date.Now().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsDateTime2Sql(sCompareValue)
                    If gbDate(sCompareValue2) Then sWhereValue2 = gsDateTime2Sql(sCompareValue2)
                Case 5 'time
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Now().ToString
                    If sCompareValue2 = "$Date$" Then Me.sCompareValue2 = Date.Now().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsTime2Sql(gdtCDate(sCompareValue))
                    If gbDate(sCompareValue2) Then sWhereValue2 = gsTime2Sql(gdtCDate(sCompareValue2))
            End Select

            If (sWhereValue = "" Or sWhereValue2 = "") Then
                GoTo clause_exit
            End If

            ' The data view's table row supplies the prefix for plain columns plus the primary key
            ' and entity ID that link attribute rows; with no row these stay empty or 0.
            oRS = grsGetDBRecordset(oClientInfo,
                                                 "TableName,PrimaryKeyName,EntityID",
                                                 "tsDataViewTables",
                                                 "DataViewName=" & gsStr2Sql(sDataViewName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If Not oRS.EOF Then
                sTableName = oRS.Item("TableName").sValue
                sPrimaryKeyName = sTableName & "." & oRS.Item("PrimaryKeyName").sValue
                lEntityID = oRS.Item("EntityID").lValue
            End If
            oRS.Close()

            If lAttributeType = -1 Then
                'not an attribute
                If Not sWhereValue = "NULL" Then
                    ' With a template the bare field name is written; without one the column is
                    ' qualified by the table name, e.g. Orders.Total >= 5.
                    If Not sFieldClause = "" Then
                        sSql = sFieldName & " >= " & sWhereValue
                    Else
                        sSql = sTableName & "." & sFieldName & " >= " & sWhereValue
                    End If
                End If
                If Not sWhereValue2 = "NULL" Then
                    If Not sFieldClause = "" Then
                        sSql = gsClauseAnd(sSql, sFieldName & " <= " & sWhereValue2)
                    Else
                        sSql = gsClauseAnd(sSql, sTableName & "." & sFieldName & " <= " & sWhereValue2)
                    End If
                End If
                If Not sSql = "" Then
                    sSql = "(" & sSql & ")"
                End If
            Else
                ' Attribute values are stored in tdAttributeValues as Attr_<name> columns, matched
                ' by entity ID and by record ID against the outer table's primary key, e.g.
                ' attribute Color on entity 3 gives exists (select Attr_Color ... where EntityID=3
                ' and recordID=Orders.ID and (...)).
                sSql = "(" _
                & "exists (select " _
                & "Attr_" & sFieldName _
                & " from tdAttributeValues  where EntityID=" & lEntityID _
                & "   and recordID=" & sPrimaryKeyName _
                & "   and " & "(Attr_" & sFieldName & " >= " & sWhereValue _
                & " AND Attr_" & sFieldName & " <= " & sWhereValue2 & ")" _
                & "))"
            End If

            ' The template's $1$ marker receives the whole generated condition, so the template
            ' decides where the condition sits in the final SQL.
            If Not sFieldClause = "" Then
                sSql = StringFunctions.Replace(sFieldClause, "$1$", sSql, True)
            End If

        Else
            'not between
            Select Case lFieldType
                Case 0 'text
                    ' Starts-with appends % and contains wraps the value in %, before quoting;
                    ' this changes sCompareValue itself, so each further call adds another %.
                    If lCompareType = 7 Then sCompareValue = sCompareValue & "%"
                    If lCompareType = 8 Then sCompareValue = "%" & sCompareValue & "%"
                    sWhereValue = gsStr2Sql(sCompareValue)
                Case 1 'numeric
                    If IsNumeric(sCompareValue) Then
                        sWhereValue = CStr(CInt(sCompareValue))
                    Else
                        sWhereValue = CStr(0)
                    End If
                Case 2 'decimal
                    If IsNumeric(sCompareValue) Then
                        sWhereValue = Str(CDbl(sCompareValue))
                    Else
                        sWhereValue = CStr(0)
                    End If
                Case 3 'date
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Today().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsDate2Sql(sCompareValue)
                Case 4 'datetime
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Now().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsDateTime2Sql(sCompareValue)
                Case 5 'time
                    If sCompareValue = "$Date$" Then Me.sCompareValue = Date.Now().ToString
                    If gbDate(sCompareValue) Then sWhereValue = gsTime2Sql(gdtCDate(sCompareValue))
            End Select

            ' An empty where value, such as from a text that is not a date, ends the method with
            ' an empty string.
            If sWhereValue = "" Then
                GoTo clause_exit
            End If

            ' Each operator code maps to SQL text; a NULL value turns = into IS and <> into IS
            ' NOT, and an unmapped code leaves sCompareType empty so the method returns nothing.
            Select Case lCompareType
                Case 0 'equal
                    sCompareType = " = "
                    If sWhereValue = "NULL" Then
                        sCompareType = " IS "
                    End If
                    ' Equality strips every % from the value, so a text value 50% compares as 50.
                    sWhereValue = StringFunctions.Replace(sWhereValue, "%", String.Empty, True)
                Case 1 'larger
                    sCompareType = " > "
                Case 2 'smaller
                    sCompareType = " < "
                Case 3 'larger or equal
                    sCompareType = " >= "
                Case 4 'smaller or equal
                    sCompareType = " <= "
                Case 5 'not equal
                    sCompareType = " <> "
                    If sWhereValue = "NULL" Then
                        sCompareType = " IS NOT "
                    End If
                Case 7 ' = Like
                    sCompareType = " like "
                Case 8 'contains
                    sCompareType = " like "
                Case 9 'soundex
                    ' SOUNDEX is a marker that is replaced below by a Soundex comparison on both
                    ' sides.
                    sCompareType = "SOUNDEX"
            End Select

            If sCompareType = "" Then
                GoTo clause_exit
            End If

            ' The table name is first taken from the session cache keyed by the data view name and
            ' filled from tsDataViewTables on a miss; the recordset read that follows overwrites
            ' it whenever the data view has a table row.
            sTableName = oClientInfo.oSessionCache.gsGetValue(
                                    "Cache",
                                    "DataView_TableName",
                                    "DataViewName" & sDataViewName, "<EMPTY>")

            If sTableName = "<EMPTY>" Then
                sTableName = gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", "DataViewName=" & gsStr2Sql(sDataViewName), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
                oClientInfo.oSessionCache.gbSetValue(
                                                "Cache",
                                                "DataView_TableName",
                                                "DataViewName" & sDataViewName, sTableName)
            End If


            oRS = grsGetDBRecordset(oClientInfo,
                                                 "TableName,PrimaryKeyName,EntityID",
                                                 "tsDataViewTables",
                                                 "DataViewName=" & gsStr2Sql(sDataViewName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If Not oRS.EOF Then
                sTableName = oRS.Item("TableName").sValue
                sPrimaryKeyName = sTableName & "." & oRS.Item("PrimaryKeyName").sValue
                lEntityID = oRS.Item("EntityID").lValue
            End If
            oRS.Close()

            ' Two forms are built together: sCompareType becomes the condition on the column and
            ' sAttrWhere the same condition on Attr_<name>; which one is used depends on whether
            ' the field is an attribute.
            If sFieldClause <> "" Then
                If sCompareType = "SOUNDEX" Then
                    sCompareType = "Soundex(" & sFieldName & ") = Soundex(" & sWhereValue & ")"
                    sAttrWhere = "Soundex(" & "Attr_" & sFieldName & ") = Soundex(" & sWhereValue & ")"
                Else
                    sAttrWhere = "Attr_" & sFieldName & " " & sCompareType & sWhereValue
                    sCompareType = sFieldName & sCompareType & sWhereValue
                End If
            Else
                If sCompareType = "SOUNDEX" Then
                    sCompareType = "Soundex(" & sTableName & "." & sFieldName & ") = Soundex(" & sWhereValue & ")"
                    sAttrWhere = "Soundex(" & "Attr_" & sFieldName & ") = Soundex(" & sWhereValue & ")"
                Else
                    sAttrWhere = "Attr_" & sFieldName & " " & sCompareType & sWhereValue
                    sCompareType = sTableName & "." & sFieldName & sCompareType & sWhereValue
                End If
            End If

            ' For plain columns bAllowNull widens the condition, e.g. Orders.Qty > 5 becomes
            ' (Orders.Qty > 5 OR Orders.Qty is null); attribute conditions never get this
            ' alternative.
            If lAttributeType = -1 Then
                If Not bAllowNull Then
                    sSql = sCompareType
                Else
                    If sFieldClause <> "" Then
                        sSql = "(" & sCompareType & " OR " & sFieldName & " is null )"
                    Else
                        sSql = "(" & sCompareType & " OR " & sTableName & "." & sFieldName & " is null )"
                    End If
                End If
            Else
                sSql = "(" _
                & "exists (select " _
                & "Attr_" & sFieldName _
                & " from tdAttributeValues  where EntityID=" & lEntityID _
                & "   and recordID=" & sPrimaryKeyName _
                & "   and " & sAttrWhere & "))"
            End If
            If sFieldClause <> "" Then
                sSql = StringFunctions.Replace(sFieldClause, "$1$", sSql, True)
            End If
        End If
clause_exit:
        ' Every path ends here, so an empty result means no usable condition could be built from
        ' the current fields.
        sClause = sSql

    End Function
#End Region

End Class
