Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class DataViewTools
#Region "Create DataView Clause, Tables, Fields"
    ''' <summary>
    ''' Collects the selectable fields of one data view from tsDataViewFields and then appends the
    ''' user-defined fields from tsUserDataViewFields. Each entry is a DynamicObject with FieldName
    ''' and FieldDesc. An empty sCategory skips the category filter. Any other value is matched as a
    ''' substring of Category.
    ''' </summary>
    Public Shared Function gcolGetDataViewFields(ByVal oClientInfo As ClientInfo, ByVal sDataViewName As String, Optional ByVal sCategory As String = "*") As Tools.Collection
        Dim colReturn As Tools.Collection
        Dim objField As Tools.DynamicObject
        Dim rsSource As Recordset
        Dim rsAttributes As Recordset

        Dim sClause As String = "DataViewName=" & gsStr2Sql(sDataViewName)
        ' The category is wrapped in % on both sides, so "Adr" matches any Category that contains
        ' Adr anywhere.
        If sCategory <> "" Then sClause &= " AND Category Like " & gsStr2Sql("%" & sCategory & "%")

        colReturn = New Tools.Collection
        rsSource = grsGetDBRecordset(oClientInfo, "*", "tsDataViewFields", sClause, , , wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            ' Rows rejected by gbCheckDBEditions are dropped completely, including any attribute
            ' expansion they would have produced.
            If gbCheckDBEditions(oClientInfo, rsSource.Fields("Edition").sValue) Then
                ' The test is case-insensitive on the first or last 14 characters, so both
                ' "UserAttributes" and "Adr_UserAttributes" expand into one entry per attribute
                ' instead of being listed as a single field.
                If Left(LCase(rsSource.Fields("FieldName").sValue), 14) = "userattributes" Or Right(LCase(rsSource.Fields("FieldName").sValue), 14) = "userattributes" Then
                    ' FieldEntityID is concatenated without quoting, so it is expected to be
                    ' numeric. One extra query runs for each attribute field.
                    rsAttributes = grsGetDBRecordset(oClientInfo, "a.AttributeName,a.AttributeDesc", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName", "at.AttributeEntity=" & rsSource.Fields("FieldEntityID").sValue, , , wfEnumDataSources.wfDataSourceData)
                    Do While Not rsAttributes.EOF
                        objField = New Tools.DynamicObject
                        ' The field name gets the attribute name as a suffix, e.g.
                        ' "UserAttributes" with attribute COLOR becomes "UserAttributes_COLOR".
                        objField.Prop("FieldName") = rsSource.Fields("FieldName").sValue & "_" & rsAttributes.Fields("AttributeName").sValue
                        objField.Prop("FieldDesc") = Replace(rsSource.Fields("FieldName").sValue, "UserAttributes", rsSource.Fields("FieldDesc").sValue & "_" & rsAttributes.Fields("AttributeDesc").sValue, True)
                        colReturn.Add(objField)
                        rsAttributes.MoveNext()
                    Loop
                    ' The attribute recordset is closed before the outer recordset advances, so
                    ' only one attribute query is open at a time.
                    rsAttributes.Close()
                Else
                    objField = New Tools.DynamicObject
                    objField.Prop("FieldName") = rsSource.Fields("FieldName").sValue
                    objField.Prop("FieldDesc") = rsSource.Fields("FieldDesc").sValue
                    colReturn.Add(objField)
                End If
            End If
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        ' Second pass: user-defined fields are appended after all standard fields. Neither the
        ' category nor the edition check applies to them.
        rsSource = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewFields", "DataViewName=" & gsStr2Sql(sDataViewName), , , wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            objField = New Tools.DynamicObject
            ' The "UserDVField_" prefix (12 characters) marks these fields.
            ' gcolGetUserDataViewFields and gsGetDataViewDBFields recognise it and strip it again
            ' to reach the real column name.
            objField.Prop("FieldName") = "UserDVField_" & rsSource.Fields("FieldName").sValue
            objField.Prop("FieldDesc") = rsSource.Fields("FieldDesc")
            colReturn.Add(objField)
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        Return colReturn
    End Function
    ''' <summary>
    ''' Multi-view variant of gcolGetDataViewFields that also stores DataViewName on every entry.
    ''' sDataViewNames is inserted verbatim into IN (...), so the caller must pass an already
    ''' quoted, comma-separated list such as 'Adr','Art'.
    ''' </summary>
    Public Shared Function gcolGetDataViewFieldsAll(ByVal oClientInfo As ClientInfo, ByVal sDataViewNames As String, Optional ByVal sCategory As String = "*") As Tools.Collection
        Dim colReturn As Tools.Collection
        Dim objField As Tools.DynamicObject
        Dim rsSource As Recordset
        Dim rsAttributes As Recordset

        Dim sClause As String = "DataViewName IN (" & sDataViewNames & ")"
        If sCategory <> "" Then sClause &= " AND Category Like " & gsStr2Sql("%" & sCategory & "%")

        colReturn = New Tools.Collection

        ' Rows are sorted by DataViewName, then FieldDesc. The user-defined fields form a second
        ' sorted block after all standard fields instead of being merged with them.
        rsSource = grsGetDBRecordset(oClientInfo, "*", "tsDataViewFields", sClause, , "DataViewName,FieldDesc", wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            If gbCheckDBEditions(oClientInfo, rsSource.Fields("Edition").sValue) Then
                If Left(LCase(rsSource.Fields("FieldName").sValue), 14) = "userattributes" Or Right(LCase(rsSource.Fields("FieldName").sValue), 14) = "userattributes" Then
                    rsAttributes = grsGetDBRecordset(oClientInfo, "a.AttributeName,a.AttributeDesc", "tdAttributes a INNER JOIN tdAttributeTargets at ON a.AttributeName=at.AttributeName", "at.AttributeEntity=" & rsSource.Fields("FieldEntityID").sValue, , , wfEnumDataSources.wfDataSourceData)
                    Do While Not rsAttributes.EOF
                        objField = New Tools.DynamicObject
                        objField.Prop("DataViewName") = rsSource.Fields("DataViewName").sValue
                        objField.Prop("FieldName") = rsSource.Fields("FieldName").sValue & "_" & rsAttributes.Fields("AttributeName").sValue
                        ' Unlike the single-view function, the description here is simply
                        ' FieldDesc_AttributeDesc rather than being derived from the field name.
                        objField.Prop("FieldDesc") = rsSource.Fields("FieldDesc").sValue & "_" & rsAttributes.Fields("AttributeDesc").sValue
                        colReturn.Add(objField)
                        rsAttributes.MoveNext()
                    Loop
                    rsAttributes.Close()
                Else
                    objField = New Tools.DynamicObject
                    objField.Prop("DataViewName") = rsSource.Fields("DataViewName").sValue
                    objField.Prop("FieldName") = rsSource.Fields("FieldName").sValue
                    objField.Prop("FieldDesc") = rsSource.Fields("FieldDesc").sValue
                    colReturn.Add(objField)
                End If
            End If
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        rsSource = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewFields", "DataViewName IN (" & sDataViewNames & ")", , "DataViewName,FieldDesc", wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            objField = New Tools.DynamicObject
            objField.Prop("DataViewName") = rsSource.Fields("DataViewName").sValue
            objField.Prop("FieldName") = "UserDVField_" & rsSource.Fields("FieldName").sValue
            objField.Prop("FieldDesc") = rsSource.Fields("FieldDesc").sValue
            colReturn.Add(objField)
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        Return colReturn
    End Function
    '***************************************************************************************************************************
    'Ermittlung der verfügbaren DataView-Felder für eine User Dataview
    '***************************************************************************************************************************
    Public Shared Function gcolGetUserDataViewFields(ByVal oClientInfo As ClientInfo, ByVal lUserDataViewID As Integer, ByVal sDataViewName As String, Optional ByVal sCategory As String = "*") As Tools.Collection
        ' Resolves the field list stored for one user data view and one of its data views in
        ' tsUserDataViewFieldUsage. Each usage row yields zero, one or many entries, and the row
        ' order of the usage table is kept.
        Dim colReturn As New Tools.Collection
        Dim colSourceFieldList As Tools.Collection
        Dim objField As Tools.DynamicObject
        Dim rsSource As Recordset
        Dim sClause As String = "UserDataViewID=" & lUserDataViewID & " AND DataViewName=" & gsStr2Sql(sDataViewName)
        Dim sFieldName, sFieldDesc As String
        rsSource = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewFieldUsage", sClause, , , wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            sFieldName = rsSource.Fields("FieldName").sValue
            Select Case sFieldName
                Case "*"
                    'Auswahl aller Felder
                    colSourceFieldList = gcolGetDataViewFields(oClientInfo, sDataViewName, sCategory)
                    For Each objField In colSourceFieldList
                        colReturn.Add(objField)
                    Next
                Case Else
                    ' "UserDVField_Total" is reduced by Mid(…, 13) to "Total" and looked up in
                    ' tsUserDataViewFields. The entry is skipped when no description is found.
                    If LCase(Left(sFieldName, 12)) = "userdvfield_" Then
                        sFieldDesc = gsGetDBValue(oClientInfo, "FieldDesc", _
                           "tsUserDataViewFields", _
                           "DataViewName=" & gsStr2Sql(sDataViewName) & " AND " & _
                             "FieldName=" & gsStr2Sql(Mid(sFieldName, 13)), , wfEnumDataSources.wfDataSourceData)
                        If sFieldDesc <> "" Then
                            objField = New Tools.DynamicObject
                            objField.Prop("FieldName") = sFieldName
                            objField.Prop("FieldDesc") = sFieldDesc
                            colReturn.Add(objField)
                        End If
                    ElseIf Left(LCase(sFieldName), 14) = "userattributes" Or Right(LCase(sFieldName), 14) = "userattributes" Then
                        objField = New Tools.DynamicObject
                        objField.Prop("FieldName") = sFieldName
                        objField.Prop("FieldDesc") = Replace(sFieldName, "UserAttributes", gsTranslate(oClientInfo, "Kennzeichen"), True)
                        colReturn.Add(objField)
                    Else
                        ' The session cache key is "DataViewName" & view & "_" & field, e.g.
                        ' "DataViewNameAdr_Name". The "<EMPTY>" default separates a cache miss
                        ' from a cached empty description.
                        sFieldDesc = oClientInfo.oSessionCache.gsGetValue("Cache", "DataView_FieldDesc", "DataViewName" & sDataViewName & "_" & sFieldName, "<EMPTY>")
                        If sFieldDesc = "<EMPTY>" Then
                            sFieldDesc = gsGetDBValue(oClientInfo, "FieldDesc", _
                             "tsDataViewFields", _
                             "DataViewName=" & gsStr2Sql(sDataViewName) & " AND " & _
                               "FieldName=" & gsStr2Sql(sFieldName))
                            ' Empty results are cached too, so fields without a description are
                            ' not queried again during the session.
                            oClientInfo.oSessionCache.gbSetValue("Cache", "DataView_FieldDesc", "DataViewName" & sDataViewName & "_" & sFieldName, sFieldDesc)
                        End If
                        ' Fields whose description is empty are left out of the result.
                        If sFieldDesc <> "" Then
                            objField = New Tools.DynamicObject
                            objField.Prop("FieldName") = sFieldName
                            objField.Prop("FieldDesc") = sFieldDesc
                            colReturn.Add(objField)
                        End If
                    End If
            End Select
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        Return colReturn
    End Function
    ''' <summary>
    ''' Walks every data view listed in tsUserDataViewTables for the user data view and gathers each
    ''' view's resolved fields. Each entry is tagged with DVName and DVDesc, and the description is
    ''' cached per data view in the session cache.
    ''' </summary>
    Public Shared Function gcolGetUserDataViewFieldsAll(ByVal oClientInfo As ClientInfo, ByVal lUserDataViewID As Integer, Optional ByVal sCategory As String = "*") As Tools.Collection
        Dim colReturn As New Tools.Collection
        Dim colSourceFieldList As Tools.Collection
        Dim rsSource As Recordset
        Dim objField As Tools.DynamicObject

        Dim sDataViewName, sDataViewDesc As String
        rsSource = grsGetDBRecordset(oClientInfo, "DataViewName", "tsUserDataViewTables", "UserDataViewID=" & lUserDataViewID, , , wfEnumDataSources.wfDataSourceData)
        Do While Not rsSource.EOF
            sDataViewName = rsSource.Fields("DataViewName").sValue
            sDataViewDesc = oClientInfo.oSessionCache.gsGetValue("Cache", "DataView_DataViewDesc", "DataViewName" & sDataViewName, "<EMPTY>")
            If sDataViewDesc = "<EMPTY>" Then
                sDataViewDesc = gsGetDBValue(oClientInfo, "DataViewDesc", "tsDataViewTables", "DataViewName=" & gsStr2Sql(sDataViewName))
                oClientInfo.oSessionCache.gbSetValue("Cache", "DataView_DataViewDesc", "DataViewName" & sDataViewName, sDataViewDesc)
            End If
            ' The entries returned here are tagged in place before being copied into the combined
            ' collection.
            colSourceFieldList = gcolGetUserDataViewFields(oClientInfo, lUserDataViewID, sDataViewName, sCategory)
            For Each objField In colSourceFieldList
                objField.Prop("DVName") = sDataViewName
                objField.Prop("DVDesc") = sDataViewDesc
                colReturn.Add(objField)
            Next
            rsSource.MoveNext()
        Loop
        rsSource.Close()
        Return colReturn
    End Function
    ''' <summary>
    ''' Adds every resolved field to oDataView as "DVName.FieldName", e.g. "Adr.Name". It stops at
    ''' the first field bAddDataField rejects and returns False, while fields added before stay on
    ''' the view. An empty field list returns True.
    ''' </summary>
    Public Shared Function gbSetDataViewFieldsAll(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView, ByVal lUserDataView As Integer, Optional ByVal sCategory As String = "*") As Boolean
        Dim colFields As Tools.Collection
        Dim bReturn As Boolean
        Dim objField As Tools.DynamicObject
        colFields = gcolGetUserDataViewFieldsAll(oClientInfo, lUserDataView, sCategory)
        For Each objField In colFields
            bReturn = oDataView.bAddDataField(oClientInfo, objField.sProp("DVName") & "." & objField.sProp("FieldName"))
            If Not bReturn Then Exit Function
        Next
        gbSetDataViewFieldsAll = True
    End Function
    '***************************************************************************************************************************
    'Erzeugen FROM-Clause
    '***************************************************************************************************************************
    Public Shared Function gsGetDataViewDBTables(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
        ' Builds the FROM clause. The first table acts as the master, and msGetDataViewDBTables
        ' then joins every table reachable through the view's references. sAdditionalJoinClause is
        ' appended at the end.
        Dim sTableCols, sReturn As String
        Dim oDVTable As DataViewTable

        ' A view without tables yields an empty string, and in that case sAdditionalJoinClause is
        ' not appended.
        If oDataView.DataViewTables.Count < 1 Then
            gsGetDataViewDBTables = ""
            Exit Function
        End If
        oDVTable = oDataView.DataViewTables(0) 'First Table = Master-Table
        sReturn = oDVTable.sTableName
        ' sTableCols is a ;-delimited list of tables already in the FROM text, e.g. ";tdAdr;". The
        ' surrounding semicolons make InStr match whole table names only.
        sTableCols = ";" & oDVTable.sTableName & ";"
        sReturn = msGetDataViewDBTables(oClientInfo, oDataView, sReturn, oDVTable, sTableCols)
        gsGetDataViewDBTables = sReturn & " " & oDataView.sAdditionalJoinClause
    End Function
    ''' <summary>
    ''' Depth-first join builder. For the current table it looks at every other table, finds a
    ''' reference keyed "Current_Other" or else "Other_Current" (inverse), joins tables not yet
    ''' listed and recurses from each newly joined table. sTableCol is ByRef so joins made deeper in
    ''' the recursion are visible to the caller's loop, which keeps a table from being joined twice.
    ''' </summary>
    Private Shared Function msGetDataViewDBTables(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView, ByVal sTables As String, ByVal oDVTable As DataViewTable, ByRef sTableCol As String) As String
        Dim bInverseReference As Boolean
        Dim oDVRef As DataViewReference
        Dim oDVTableC As DataViewTable

        For Each oDVTableC In oDataView.DataViewTables
            If oDVTable.sDataViewName <> oDVTableC.sDataViewName Then
                bInverseReference = False
                oDVRef = Nothing
                ' A lookup of a missing key raises an error that is suppressed here, so oDVRef
                ' keeps the Nothing it was given just before.
                On Error Resume Next
                oDVRef = oDataView.DataViewReferences(oDVTable.sDataViewName & "_" & oDVTableC.sDataViewName)
                If oDVRef Is Nothing Then
                    oDVRef = oDataView.DataViewReferences(oDVTableC.sDataViewName & "_" & oDVTable.sDataViewName)
                    bInverseReference = True
                End If
                On Error GoTo 0
                ' A join is only written when a reference exists, the other table is not yet
                ' joined and the current table is already part of the FROM text.
                If Not oDVRef Is Nothing And _
                    InStr(1, sTableCol, ";" & oDVTableC.sTableName & ";", True) = 0 And _
                    InStr(1, sTableCol, ";" & oDVTable.sTableName & ";", True) <> 0 Then
                    ' Inner joins read the same from either side. Outer joins are mirrored for
                    ' inverse references: a Left reference "Art_Adr" reached while walking from
                    ' Adr becomes "RIGHT OUTER JOIN", which still keeps all Art rows.
                    If oDVRef.lJoinType = wfEnumDataViewJoinTypes.IFW_DataViewJoinTypes_Inner Then
                        sTables &= " INNER JOIN "
                    Else
                        If bInverseReference Then
                            Select Case oDVRef.lJoinType
                                Case wfEnumDataViewJoinTypes.IFW_DataViewJoinTypes_Left
                                    sTables &= " RIGHT OUTER JOIN "
                                Case wfEnumDataViewJoinTypes.IFW_DataViewJoinTypes_Right
                                    sTables &= " LEFT OUTER JOIN "
                            End Select
                        Else
                            Select Case oDVRef.lJoinType
                                Case wfEnumDataViewJoinTypes.IFW_DataViewJoinTypes_Left
                                    sTables &= " LEFT OUTER JOIN "
                                Case wfEnumDataViewJoinTypes.IFW_DataViewJoinTypes_Right
                                    sTables &= " RIGHT OUTER JOIN "
                            End Select
                        End If
                    End If

                    ' sReferenceSource belongs to the first view named in the reference key and
                    ' sReferenceTarget to the second. For an inverse reference the table prefixes
                    ' are therefore swapped so each column stays on its own table.
                    If oDVRef.sSpecialClause = "" Then
                        If bInverseReference Then
                            sTables &= oDVTableC.sTableName & " ON " & _
                               oDVTableC.sTableName & "." & oDVRef.sReferenceSource & " = " & _
                               oDVTable.sTableName & "." & oDVRef.sReferenceTarget
                        Else
                            sTables &= oDVTableC.sTableName & " ON " & _
                               oDVTable.sTableName & "." & oDVRef.sReferenceSource & " = " & _
                               oDVTableC.sTableName & "." & oDVRef.sReferenceTarget
                        End If
                    Else
                        ' A special clause replaces the generated column equality completely.
                        ' sAdditionalClause is still added after it.
                        sTables &= oDVTableC.sTableName & " ON " & oDVRef.sSpecialClause
                    End If
                    If oDVRef.sAdditionalClause <> "" Then
                        sTables &= " AND " & oDVRef.sAdditionalClause
                    End If


                    ' Language filters for both tables go into the ON condition here.
                    ' gsGetDataViewDBClause adds the language filter to the WHERE clause only for
                    ' single-table views.
                    If oDVTable.sLanguageField <> "" Then sTables = gsClauseAnd(sTables, oDVTable.sLanguageField & "=" & gsStr2Sql(oDataView.sDataViewLanguage))
                    If oDVTableC.sLanguageField <> "" Then sTables = gsClauseAnd(sTables, oDVTableC.sLanguageField & "=" & gsStr2Sql(oDataView.sDataViewLanguage))
                    ' The table is registered before recursing, so deeper calls and later siblings
                    ' see it as already joined.
                    sTableCol &= oDVTableC.sTableName & ";"
                    sTables = msGetDataViewDBTables(oClientInfo, oDataView, sTables, oDVTableC, sTableCol)
                End If
            End If
        Next
        Return sTables
    End Function
    '***************************************************************************************************************************
    'Erzeugen SELECT-Clause
    '***************************************************************************************************************************
    Public Shared Function gsGetDataViewDBFields(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
        ' Builds the SELECT list. It first makes sure the primary sort field is marked or added,
        ' then emits one primary-key column per data view plus each field aliased
        ' DataViewName_FieldName. Finally it lets "GetDataViewDBFields" event handlers rewrite the
        ' result.
        Dim sReturn As String = ""
        Dim bHaveSortField As Boolean
        Dim sReturn2 As String = ""
        Dim sReturn3 As String
        Dim asField() As String
        Dim sField As String
        Dim bRet As Boolean
        Dim oParams As Tools.DynamicObject
        Dim oDVField As DataViewField, oDVTable As DataViewTable
        Dim asTmp() As String
        ' Only the first entry of sOrderField is examined, and " DESC" is removed. It is expected
        ' as TableName.FieldName, e.g. "tdAdr.Name DESC, tdAdr.City" gives sField "tdAdr.Name" and
        ' asField ("tdAdr", "Name").
        If oDataView.sOrderField <> "" Then
            'Suche Sortierfeld im Feldarray:
            asTmp = StringFunctions.Split(oDataView.sOrderField, ",")
            sField = asTmp(0)
            sField = Replace(sField, " DESC", "")
            asField = StringFunctions.Split(sField, ".")
            bHaveSortField = False
            For Each oDVField In oDataView.DataViewFields
                oDVTable = oDataView.DataViewTables.Item(oDVField.sDataViewName)
                ' A field whose data view has no table aborts the whole SELECT list with an empty
                ' string.
                If oDVTable Is Nothing Then
                    gsGetDataViewDBFields = ""
                    Exit Function
                End If

                If oDVTable.sTableName & "." & oDVField.sFieldName = sField Then
                    ' bHaveSortField is set for any matching field, but the field is only flagged
                    ' as a sort field when its lSortType is positive.
                    If oDVField.lSortType > 0 Then oDVField.bSortField = True
                    bHaveSortField = True
                End If
            Next
            ' When the sort column is not among the selected fields, a new field is created for
            ' each table with that table name. It is added to oDataView.DataViewFields only if
            ' sortable, so it also appears in the SELECT built below. sField must contain a dot
            ' for asField(1) to exist.
            If Not bHaveSortField Then
                For Each oDVTable In oDataView.DataViewTables
                    If oDVTable.sTableName = asField(0) Then
                        oDVField = New DataViewField
                        oDVField.bInit(oClientInfo, oDVTable.sDataViewName, asField(1))
                        If oDVField.lSortType > 0 Then
                            oDVField.bSortField = True
                            oDataView.DataViewFields.Add(oDVField, sField) 'Trick to add empty-named Field
                        End If
                    End If
                Next
            End If
        End If

        For Each oDVField In oDataView.DataViewFields
            oDVTable = CType(oDataView.DataViewTables.Item(oDVField.sDataViewName), DataViewTable)
            If oDVTable Is Nothing Then
                Return ""
            End If
            ' sReturn2 collects ";PK_VIEW;" markers so each data view's key is selected once, just
            ' before its first field. Fields Adr.Name and Art.No give "tdAdr.AdrID AS
            ' PK_Adr,tdAdr.Name AS Adr_Name,tdArt.ArtID AS PK_Art,tdArt.No AS Art_No".
            If InStr(1, sReturn2, ";PK_" & UCase(oDVTable.sDataViewName) & ";", True) = 0 Then
                sReturn2 = sReturn2 & ";PK_" & UCase(oDVTable.sDataViewName) & ";"
                If sReturn <> "" Then sReturn = sReturn & ","  'Add comma
                sReturn = sReturn & oDVTable.sTableName & "." & oDVTable.sPrimaryKeyName & " AS PK_" & oDVTable.sDataViewName
            End If
            If sReturn <> "" Then sReturn = sReturn & ","  'Add comma
            ' Custom fields are cast by lFieldType: integer, money, or nvarchar(255) for every
            ' other type. Without a source column, a typed constant 0 or '' keeps the column
            ' present with the expected type.
            If oDVField.bCustomField Then
                Select Case oDVField.lFieldType
                    Case wfEnumDataTypes.wfDataTypeInt
                        If oDVField.sCustomDataField = "" Then
                            sReturn = sReturn & " CONVERT(integer,0) AS "
                        Else
                            sReturn = sReturn & " CONVERT(integer," & oDVTable.sTableName & "." & oDVField.sCustomDataField & ") AS "
                        End If
                    Case wfEnumDataTypes.wfDataTypeNumber
                        If oDVField.sCustomDataField = "" Then
                            sReturn = sReturn & " CONVERT(money,0) AS "
                        Else
                            sReturn = sReturn & " CONVERT(money," & oDVTable.sTableName & "." & oDVField.sCustomDataField & ") AS "
                        End If
                    Case Else
                        If oDVField.sCustomDataField = "" Then
                            sReturn = sReturn & " CONVERT(nvarchar(255),'') AS "
                        Else
                            sReturn = sReturn & " CONVERT(nvarchar(255)," & oDVTable.sTableName & "." & oDVField.sCustomDataField & ") AS "
                        End If
                End Select
            Else
                ' The column name drops the 12-character prefix, but the alias keeps the full
                ' name, e.g. "tdAdr.Total AS Adr_UserDVField_Total".
                If UCase(Left(oDVField.sFieldName, 12)) = "USERDVFIELD_" Then
                    sReturn &= oDVTable.sTableName & "." & Mid(oDVField.sFieldName, 13) & " AS "
                Else
                    ' Mode 1 wraps the column in Sum(). Every other mode, including zero or
                    ' negative values, emits the plain column.
                    If oDVField.lFieldMode > 0 Then
                        Select Case oDVField.lFieldMode
                            Case 1
                                sReturn &= "Sum(" & oDVTable.sTableName & "." & oDVField.sFieldName & ") AS "
                            Case Else
                                sReturn &= oDVTable.sTableName & "." & oDVField.sFieldName & " AS "
                        End Select
                    Else
                        sReturn &= oDVTable.sTableName & "." & oDVField.sFieldName & " AS "
                    End If
                End If
            End If
            sReturn = sReturn & oDVField.sDataViewName & "_" & oDVField.sFieldName
        Next
        sReturn3 = ""
        oParams = New Tools.DynamicObject
        oParams.Prop("Dataview") = oDataView
        oParams.Prop("Fields") = sReturn
        ' Handlers receive the DataView and the field list in oParams and return their version
        ' through the "Fields" property. On failure the message in sReturn3 is added to oErrors
        ' and the unmodified list is returned.
        bRet = gbRaiseAfterEventObject(oClientInfo, "DataViewData", "GetDataViewDBFields", sReturn, oParams, sReturn3)
        If Not bRet Then
            oClientInfo.oErrors.bAdd(0, sReturn3, , wfEnumErrorTypes.wfErrorTypeError)
            Return sReturn
        Else
            sReturn = oParams.sProp("Fields")
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Builds the WHERE clause in a fixed order: AND-mode clauses, then all OR-mode clauses as one
    ''' parenthesised group, then additional clause fields, then per-table default, language and
    ''' permission clauses, and finally the view's sAdditionalClause and sAdditionalUserClause.
    ''' </summary>
    Public Shared Function gsGetDataViewDBClause(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
        Dim sClause As String = ""
        Dim sClauseOr As String = ""
        Dim sClauseTmp As String
        Dim oClause As DataClause
        Dim oAdditionalField As AdditionalClauseField

        For Each oClause In oDataView.DataViewClauses
            sClauseTmp = oClause.sClause(oClientInfo)
            Select Case oClause.lConcatMode
                Case wfEnumDataClauseConcatMode.IFW_DataClauseConcatMode_And
                    sClause = gsClauseAnd(sClause, sClauseTmp, (sClauseTmp <> ""))
                Case wfEnumDataClauseConcatMode.IFW_DataClauseConcatMode_Or
                    If sClauseOr <> "" Then sClauseOr = sClauseOr & " OR "
                    sClauseOr = sClauseOr & sClauseTmp
            End Select
        Next
        ' With OR-mode clauses B and C the group becomes "(B OR C)", which is then combined with
        ' the AND part as a single term.
        If sClauseOr <> "" Then sClauseOr = "(" & sClauseOr & ")"
        sClause = gsClauseAnd(sClause, sClauseOr, sClauseOr <> "")

        For Each oAdditionalField In oDataView.DataViewAdditionalClauseFields
            sClauseTmp = oAdditionalField.sClause
            sClause = gsClauseAnd(sClause, sClauseTmp, (sClauseTmp <> ""))
        Next

        Dim oTable As DataViewTable
        For Each oTable In oDataView.DataViewTables
            sClauseTmp = oTable.sDefaultClause
            sClause = gsClauseAnd(sClause, sClauseTmp, (sClauseTmp <> ""))
            ' Language filters for multi-table views are placed in the join conditions by
            ' msGetDataViewDBTables rather than here.
            If oDataView.DataViewTables.Count = 1 Then    'Only make this when single-table dataview
                If oTable.sLanguageField <> "" Then sClause = gsClauseAnd(sClause, oTable.sLanguageField & "=" & gsStr2Sql(oDataView.sDataViewLanguage))
            End If
            ' Only tables with bEntityPermissions contribute a permission clause, built from their
            ' sEntityName.
            If oTable.bEntityPermissions Then
                sClauseTmp = gsGetEntityPermissionClause(oClientInfo, oTable.sEntityName)
                sClause = gsClauseAnd(sClause, sClauseTmp, (sClauseTmp <> ""))
            End If
        Next
        sClause = gsClauseAnd(sClause, oDataView.sAdditionalClause)
        sClause = gsClauseAnd(sClause, oDataView.sAdditionalUserClause)
        Return sClause
    End Function
#End Region
#Region "Create other DataView Properties"
    '***************************************************************************************************************************
    'Erzeugen ORDER-Clause (ist nur z.Zt. DataView.sOrderField)
    '***************************************************************************************************************************
    Public Shared Function gsGetDataViewDBOrder(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
        ' The ORDER BY text is returned unchanged. gsGetDataViewDBFields looks only at its first
        ' entry.
        Return oDataView.sOrderField
    End Function
#End Region
#Region "XML Import / Export"
    ''' <summary>
    ''' Exports one user data view as an element named "DATAVIEW" plus the ID, e.g.
    ''' &lt;DATAVIEW42&gt;. It holds one child element per table, named after that table, so
    ''' gbImportDataView can use each child's node name as the target table.
    ''' </summary>
    Public Shared Function gsXMLExportDataView(ByVal oClientInfo As ClientInfo, ByVal lDataViewID As Integer) As String
        Dim sBuf As New FastString
        sBuf.bAppend("<DATAVIEW" & lDataViewID & ">")
        'Clauses:
        sBuf.bAppend(msXMLExportDataViewTable(oClientInfo, lDataViewID, "tsUserDataViewClauses"))
        sBuf.bAppend(msXMLExportDataViewTable(oClientInfo, lDataViewID, "tsUserDataViewFieldUsage"))
        sBuf.bAppend(msXMLExportDataViewTable(oClientInfo, lDataViewID, "tsUserDataViewReferences"))
        sBuf.bAppend(msXMLExportDataViewTable(oClientInfo, lDataViewID, "tsUserDataViews"))
        sBuf.bAppend(msXMLExportDataViewTable(oClientInfo, lDataViewID, "tsUserDataViewTables"))
        sBuf.bAppend("</DATAVIEW" & lDataViewID & ">")
        Return sBuf.sString
    End Function
    ''' <summary>
    ''' Imports the XML produced by gsXMLExportDataView. Each child of the root names a target
    ''' table, and its RECORDSET node is inserted with UserDataViewID forced to the new ID. A
    ''' failing table is logged and processing continues, so the result is False if any table
    ''' failed.
    ''' </summary>
    Public Shared Function gbImportDataView(ByVal oClientInfo As ClientInfo, ByRef lNewDataViewID As Integer, ByVal sXML As String) As Boolean
        Dim xmlDoc As New XmlDocument
        xmlDoc.loadXML(sXML)
        Dim xmlRoot As XmlNode = xmlDoc.documentElement
        Dim xmlElem As XmlNode
        Dim sNodeName As String
        ' lNewDataViewID is ByRef: zero draws the next record ID and hands it back to the caller,
        ' while a non-zero value is used as given.
        If lNewDataViewID = 0 Then
            lNewDataViewID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViews")
        End If
        gbImportDataView = True
        For Each xmlElem In xmlRoot.childNodes
            sNodeName = xmlElem.nodeName
            If sNodeName = "tsUserDataViewClauses" Then
                ' The column list and value list are parallel:
                ' "UserDataViewID,UserDataViewClauseID" pairs with "42,$RECORDID$", so each
                ' imported clause row also gets a placeholder clause ID.
                If Not DataTools.gbInsertFromXML(oClientInfo, xmlElem.nodeName, xmlElem.selectSingleNode("RECORDSET"), "UserDataViewID,UserDataViewClauseID", lNewDataViewID & ",$RECORDID$") Then
                    gbImportDataView = False
                    oClientInfo.LogSysEvent("Fehler DataView Import - Tabelle:" & xmlElem.nodeName)
                End If
            Else
                If Not DataTools.gbInsertFromXML(oClientInfo, xmlElem.nodeName, xmlElem.selectSingleNode("RECORDSET"), "UserDataViewID", lNewDataViewID) Then
                    gbImportDataView = False
                    oClientInfo.LogSysEvent("Fehler DataView Import - Tabelle:" & xmlElem.nodeName)
                End If
            End If
        Next
        Return gbImportDataView
    End Function
    ''' <summary>
    ''' Wraps all rows of one table belonging to the user data view in an element named after the
    ''' table, with the recordset serialised by gsRecordset2XmlCData.
    ''' </summary>
    Private Shared Function msXMLExportDataViewTable(ByVal oClientInfo As ClientInfo, ByVal lDataViewID As Integer, ByVal sTable As String) As String
        Dim sBuf As New FastString
        Dim rsTable As Recordset
        sBuf.bAppend("<" & sTable & ">")
        rsTable = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, "UserDataViewID=" & lDataViewID, , , wfEnumDataSources.wfDataSourceData)
        sBuf.bAppend(DataTools.gsRecordset2XmlCData(rsTable))
        sBuf.bAppend("</" & sTable & ">")
        Return sBuf.sString
    End Function
#End Region
End Class
