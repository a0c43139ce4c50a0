' Loads a user-defined data view from its definition tables, lets callers add fields and extra
' filter clauses, and post-processes the result recordset. DataView.bInit reads the view header,
' then its tables, references and clauses, building DataViewTable, DataViewReference and
' DataClause objects. Fields are added afterwards through bAddDataField, which builds
' DataViewField objects and also adds the related fields each one lists. bReadData hands the whole
' DataView to DataViewMethods.gbGetDataViewData, which raises the before and after events, then
' translates and sorts rsData in place.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Permissions

''' <summary>
''' Enumerating a DataView yields its DataViewTable objects, so For Each over the view walks its
''' tables in the order they were added.
''' </summary>
Public Class DataView
    Implements IEnumerable

    Public lUserDataViewID As System.Int32
    Public sUserDataViewDesc As String
    Public sOrderField As String
    ''' <summary>
    ''' Replaced with a fresh object by bClear, so members stored here do not survive a
    ''' re-initialisation.
    ''' </summary>
    Public oUserMembers As DynamicObject
    Public DataViewTables As Collection
    Public DataViewFields As Collection
    Public DataViewReferences As Collection
    Public DataViewClauses As Collection
    ''' <summary>
    ''' Holds AdditionalClauseField objects added through either overload of
    ''' bAddAdditionalClauseField.
    ''' </summary>
    Public DataViewAdditionalClauseFields As Collection 'Neu 23.06
    Public sAdditionalJoinClause As String
    Public sAdditionalClause As String
    Public sAdditionalUserClause As String
    Public sPreferedLanguage As String
    ''' <summary>
    ''' Not assigned by any code here, but gbGetDataViewData calls MoveFirst on it unconditionally,
    ''' so it must hold a recordset by the time translation and sorting run.
    ''' </summary>
    Public rsData As Recordset
    Public lPage As System.Int32
    Public lPageSize As System.Int32
    Public sDataViewLanguage As String

    ''' <summary>
    ''' Empties all five collections and resets the ID, additional clause, preferred language and
    ''' rsData. Fields not touched here, such as the description or order field, keep their values
    ''' until bInit overwrites them.
    ''' </summary>
    Public Function bClear() As Boolean
        DataViewTables = New Collection
        DataViewReferences = New Collection
        DataViewFields = New Collection
        DataViewClauses = New Collection
        DataViewAdditionalClauseFields = New Collection 'Neu 23.06
        oUserMembers = New DynamicObject
        lUserDataViewID = 0
        sAdditionalClause = ""
        sPreferedLanguage = ""
        rsData = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when the header row exists and every table and reference initialises; on
    ''' any earlier exit the Boolean result stays at its default of False. The collections are
    ''' cleared first, so a second call rebuilds the view rather than appending to it.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As ClientInfo, _
                            ByVal lUserDataView As System.Int32) As Boolean

        Dim rsDB As Recordset
        Dim bExist As Boolean
        Dim oReference As DataViewReference
        Dim oDataViewTable As DataViewTable
        Dim oDataClause As DataClause

        Call bClear()
        rsDB = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViews", "UserDataViewID=" & lUserDataView, "", "", wfEnumDataSources.wfDataSourceData)
        ' An unknown view ID is logged and ends the call before anything else is loaded.
        If rsDB.EOF Then
            rsDB.Close()
            Call oClientInfo.LogSysEvent("Unkown UserDataView: " & lUserDataView)
            Exit Function
        End If
        Me.lUserDataViewID = lUserDataView
        Me.sUserDataViewDesc = rsDB.Fields("UserDataViewDesc").sValue
        Me.sOrderField = rsDB.Fields("OrderField").sValue
        Me.sAdditionalUserClause = rsDB.Fields("AdditionalClause").sValue
        rsDB.Close()

        '8.7.2018
        rsDB = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewTables", "UserDataViewID=" & lUserDataView, "", "DataViewName", wfEnumDataSources.wfDataSourceData)
        ' Rows are ordered by DataViewName. Each table name is added once, and that name is also
        ' its collection key, so the linear scan below keeps a repeated row from adding a second
        ' entry.
        Do While Not rsDB.EOF
            bExist = False
            For Each oDataViewTable In DataViewTables
                If oDataViewTable.sDataViewName = rsDB.Fields("DataViewName").sValue Then
                    bExist = True
                    Exit For
                End If
            Next
            If Not bExist Then
                oDataViewTable = New DataViewTable
                ' A single table that fails to initialise aborts the whole load and leaves the
                ' view only partly filled.
                If Not oDataViewTable.bInit(oClientInfo, rsDB.Fields("DataViewName").sValue) Then
                    rsDB.Close()
                    Exit Function
                End If
                Call DataViewTables.Add(oDataViewTable, rsDB.Fields("DataViewName").sValue, -1, -1)
            End If
            rsDB.MoveNext()
        Loop
        rsDB.Close()

        rsDB = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewReferences", "UserDataViewID=" & lUserDataView, "", "", wfEnumDataSources.wfDataSourceData)

        Do While Not rsDB.EOF
            bExist = False
            For Each oReference In DataViewReferences
                ' A reference is identified by the pair of view names, matching the key
                ' "DataViewName_ReferenceViewName" used in the Add below.
                If oReference.sDataViewName = rsDB.Fields("DataViewName").sValue And oReference.sReferenceViewName = rsDB.Fields("ReferenceViewName").sValue Then
                    bExist = True
                    Exit For
                End If
            Next

            If Not bExist Then
                oReference = New DataViewReference
                If Not oReference.bInit(oClientInfo, rsDB.Fields("DataViewName").sValue, rsDB.Fields("ReferenceViewName").sValue) Then
                    rsDB.Close()
                    Exit Function
                End If
                ' Overwrites the join type that DataViewReference.bInit resets to 0, so the
                ' per-view setting is the one that applies.
                oReference.lJoinType = rsDB.Fields("JoinType").lValue
                DataViewReferences.Add(oReference, rsDB.Fields("DataViewName").sValue & "_" & rsDB.Fields("ReferenceViewName").sValue, -1, -1)
            End If

            rsDB.MoveNext()
        Loop

        rsDB.Close()

        'ÄNDERUNG: 3.6.08 UDV mit Objekt-Parameter
        rsDB = grsGetDBRecordset(oClientInfo, "UserDataViewClauseID", "tsUserDataViewClauses", "UserDataViewID=" & lUserDataView & " AND ClauseType=0", "", "", wfEnumDataSources.wfDataSourceData)
        ' Type 0 clauses are added whatever bInitUserClause returns, each keyed by its clause ID.
        Do While Not rsDB.EOF
            oDataClause = New DataClause
            Call oDataClause.bInitUserClause(oClientInfo, rsDB.Fields("UserDataViewClauseID").lValue)
            Call DataViewClauses.Add(oDataClause, rsDB.Fields("UserDataViewClauseID").sValue, -1, -1)
            rsDB.MoveNext()
        Loop
        rsDB.Close()

        'NEU:  17.7.17
        On Error Resume Next
        rsDB = grsGetDBRecordset(oClientInfo, "UserDataViewClauseID", "tsUserDataViewClauses", "UserDataViewID=" & lUserDataView & " AND ClauseType IN (1,2)", "", "", wfEnumDataSources.wfDataSourceData)
        Do While Not rsDB.EOF
            oDataClause = New DataClause
            ' Unlike type 0 clauses, clauses of types 1 and 2 are added only when
            ' bInitVarUserClause reports success.
            If oDataClause.bInitVarUserClause(oClientInfo, rsDB.Fields("UserDataViewClauseID").lValue, "") Then
                Call DataViewClauses.Add(oDataClause, rsDB.Fields("UserDataViewClauseID").sValue, -1, -1)
            End If
            rsDB.MoveNext()
        Loop
        rsDB.Close()

        ' Remembers the language that was current when the definition was loaded.
        Me.sDataViewLanguage = oClientInfo.oClientProperties.sCurrentLanguage
        Return True
    End Function

    ''' <summary>
    ''' Accepts "Table.Field" or, when there is no dot, "Table_Field", for example "Orders_Name"
    ''' becomes table "Orders" and field "Name". Matching against tables and existing fields ignores
    ''' case.
    ''' </summary>
    Public Function bAddDataField(ByVal oClientInfo As ClientInfo, _
                                    ByVal sField As String) As Boolean
        Dim bExist As Boolean
        Dim oDataViewField As DataViewField
        Dim oDataViewTable As DataViewTable
        Dim sTable As String
        Dim sFieldName As String
        Dim sHiddenFieldName As String
        Dim sErr As String

        'nur für mehrsprachige Entitäten
        If InStr(1, sField, ".", True) = 0 Then
            ' Every underscore becomes a dot, so "Orders_Sub_Name" splits into table "Orders" and
            ' field text "Sub.Name". The Replace on the next lines turns that back into field name
            ' "Sub_Name".
            sField = Replace(sField, "_", ".", True)
        End If

        ' A name that still has no dot cannot be split into table and field, so it is logged and
        ' reported as a failure.
        If InStr(1, sField, ".", True) = 0 Then
            sErr = "Dataview: Illegal Field Name " & sField
            Call oClientInfo.LogSysEvent(sErr)
            Exit Function
        End If
        sTable = Split(sField, ".")(0)
        sFieldName = Replace(Mid(sField, Len(sTable) + 2), ".", "_", True)

        ' Test ob Tabelle schon in Datenview vorhanden
        bExist = False
        For Each oDataViewTable In DataViewTables
            If UCase(oDataViewTable.sDataViewName) = UCase(sTable) Then
                bExist = True
                Exit For
            End If
        Next

        ' A field whose table is not part of the view is not added, yet the call still reports
        ' success.
        If Not bExist Then
            bAddDataField = True
        Else

            ' Teste ob Feld schon in Dataview
            bExist = False
            For Each oDataViewField In DataViewFields
                If UCase(oDataViewField.sDataViewName) = UCase(sTable) And UCase(oDataViewField.sFieldName) = UCase(sFieldName) Then
                    bExist = True
                    Exit For
                End If
            Next

            ' A field already present is left alone. A new one is added under the key
            ' "Table.Field" and then brings along every related field its definition lists.
            If Not bExist Then
                oDataViewField = New DataViewField
                If Not oDataViewField.bInit(oClientInfo, sTable, sFieldName) Then Exit Function
                Call DataViewFields.Add(oDataViewField, sTable & "." & sFieldName, -1, -1)
                For Each sHiddenFieldName In oDataViewField.colRelFields
                    oDataViewField = New DataViewField
                    ' If a related field cannot be initialised the function returns False, even
                    ' though the main field was already added.
                    If Not oDataViewField.bInit(oClientInfo, sTable, sHiddenFieldName) Then Exit Function
                    'Falsche Benamung; Änderung von 08_bis 09 3.12.08
                    On Error Resume Next
                    ' Two visible fields can need the same related field, which gives the same
                    ' "Table.HiddenField_" key twice. Errors are suppressed here so such a
                    ' repeated add is simply skipped.
                    Call DataViewFields.Add(oDataViewField, sTable & ".HiddenField_" & sHiddenFieldName, -1, -1)
                    On Error GoTo 0
                Next
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Processes a semicolon-separated list and keeps going after a failure, returning False if any
    ''' single entry failed. A trailing semicolon, as in "a.x;b.y;", yields an empty last entry that
    ''' has no dot, so it is logged and makes the overall result False.
    ''' </summary>
    Public Function bAddDataFields(ByVal oClientInfo As ClientInfo, _
                                    ByVal sFields As String) As Boolean
        Dim sFieldList() As String
        Dim bSuccess As Boolean
        Dim bResult As Boolean
        Dim lIndex As Int32

        bResult = True
        sFieldList = Split(sFields, ";")
        For lIndex = 0 To UBound(sFieldList)
            bSuccess = bAddDataField(oClientInfo, sFieldList(lIndex))
            If Not bSuccess Then
                bResult = False
            End If
        Next
        Return bResult
    End Function
    ''' <summary>
    ''' Every part of the work, including events, translation and sorting, is done by the shared
    ''' gbGetDataViewData, which gets this view passed in.
    ''' </summary>
    Public Function bReadData(ByVal oClientInfo As ClientInfo) As Boolean
        Return DataViewMethods.gbGetDataViewData(oClientInfo, Me)
    End Function

    Private Sub Class_Initialize_Renamed()
        DataViewTables = New Collection
        DataViewFields = New Collection
        DataViewReferences = New Collection
        DataViewClauses = New Collection
        DataViewAdditionalClauseFields = New Collection
    End Sub
    ''' <summary>
    ''' Creates the five collections, so fields can be added without calling bInit first.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Call Class_Initialize_Renamed()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return DataViewTables.GetEnumerator
    End Function

    'Fügt ein AdditionalClauseField-Objekt der Collection DataViewAdditionalClauseFields hinzu.
    Public Function bAddAdditionalClauseField(ByVal oClientInfo As ClientInfo, ByVal sField As String, _
                                              ByVal sValue As String, Optional ByVal lCmpType As Int32 = 0) As Boolean
        bAddAdditionalClauseField = False
        If Not bAddDataField(oClientInfo, sField) Then Exit Function

        Dim oACF As New AdditionalClauseField
        If Not oACF.bInit(oClientInfo, sField, sValue, lCmpType) Then Exit Function

        Me.DataViewAdditionalClauseFields.Add(oACF, "", -1, -1)
        bAddAdditionalClauseField = True
    End Function

    ''' <summary>
    ''' Stores a free-text clause without checking or adding any field, and always returns True.
    ''' </summary>
    Public Function bAddAdditionalClauseField(ByVal oClientInfo As ClientInfo, ByVal sFreeClause As String) As Boolean
        bAddAdditionalClauseField = False
        Dim oACF As New AdditionalClauseField
        oACF.sFreeClause = sFreeClause

        Me.DataViewAdditionalClauseFields.Add(oACF, "", -1, -1)
        bAddAdditionalClauseField = True
    End Function
End Class
''' <summary>
''' Holds one column of a data view, loaded from one of three definition sources depending on the
''' shape of the field name.
''' </summary>
Public Class DataViewField
    Public sDataViewName As String
    Public sFieldName As String
    Public sFieldDesc As String
    Public lFieldType As System.Int32
    Public bCustomField As Boolean
    Public sEdition As String
    Public sCategory As String
    Public lTranslateMode As Int32
    Public sTranslationParams As String
    Public lEntityIDDesc As Int32
    ''' <summary>
    ''' Filled from the relations table with the names of fields this field needs.
    ''' DataView.bAddDataField adds each of them as a hidden field.
    ''' </summary>
    Public colRelFields As Collection
    Public lFieldMode As Int32
    Public lSortType As Int32
    Public bSortField As Boolean
    Public sCustomDataField As String

    ''' <summary>
    ''' Returns True only when the definition row exists and, for attribute fields, the attribute
    ''' row also exists; otherwise the error is logged and the result stays False.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As ClientInfo, _
                            ByVal sDataViewName As String, _
                            ByVal sFieldName As String) As Boolean

        Dim rsDB As Recordset
        Dim bAttribute As Boolean
        ' This local shadows the member of the same name and stays False for attribute fields.
        ' Those fields therefore take the non-custom branches below, reading Edition and Category
        ' from the row and using the standard relations table.
        Dim bCustomField As Boolean
        Dim lPos As Int32
        Dim sErr As String

        colRelFields = New Collection

        bAttribute = (InStr(1, UCase(sFieldName), "USERATTRIBUTES", True) <> 0)
        If bAttribute Then
            bAttribute = True
            ' lPos points just past the "USERATTRIBUTES" token. For "UserAttributes_Color" the
            ' token starts at 1, lPos is 15, the definition is looked up as "UserAttributes", and
            ' Mid from lPos+1 gives the attribute name "Color".
            lPos = InStr(-1, UCase(sFieldName), "USERATTRIBUTES", True) + Len("USERATTRIBUTES")
            rsDB = grsGetDBRecordset(oClientInfo, "*", "tsDataViewFields", _
                                    "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                    " AND FieldName=" & gsStr2Sql(Left(sFieldName, lPos - 1)), "", "", wfEnumDataSources.wfDataSourceData)
        Else
            ' The "USERDVFIELD_" prefix is 12 characters long, so Mid from 13 strips it. For
            ' example "UserDVField_Total" is looked up as "Total" in tsUserDataViewFields.
            bCustomField = (UCase(Left(sFieldName, 12)) = "USERDVFIELD_")
            If bCustomField Then
                'Customizing-Dataview-Feld
                rsDB = grsGetDBRecordset(oClientInfo, "*", "tsUserDataViewFields", _
                                        "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                        " AND FieldName=" & gsStr2Sql(Mid(sFieldName, 13)), "", "", wfEnumDataSources.wfDataSourceData)
            Else
                rsDB = grsGetDBRecordset(oClientInfo, "*", "tsDataViewFields", _
                                        "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                        " AND FieldName=" & gsStr2Sql(sFieldName), "", "", wfEnumDataSources.wfDataSourceData)
            End If
        End If
        If rsDB.EOF Then
            Call rsDB.Close()
            sErr = "Dataview: Illegal DataView-FieldName " & sDataViewName & "." & sFieldName
            Call oClientInfo.LogSysEvent(sErr)
            Exit Function
        End If
        Me.sDataViewName = sDataViewName
        Me.sFieldName = sFieldName
        Me.lEntityIDDesc = rsDB.Fields("EntityIDDesc").lValue
        Me.lTranslateMode = rsDB.Fields("TranslateMode").lValue
        Me.sTranslationParams = rsDB.Fields("TranslationParams").sValue
        Me.lFieldMode = rsDB.Fields("FieldMode").lValue
        Me.lSortType = rsDB.Fields("SortType").lValue
        Me.sCustomDataField = rsDB.Fields("CustomDataField").sValue
        If bCustomField Then
            'bCustomfield=true bedeutet Customizing-Dataview-Feld
            Me.bCustomField = rsDB.Fields("CustomField").bValue
            ' Customizing fields get "*" for edition and category instead of values read from
            ' their row.
            Me.sEdition = "*"
            Me.sCategory = "*"
        Else
            Me.bCustomField = rsDB.Fields("CustomField").bValue
            Me.sEdition = rsDB.Fields("Edition").sValue
            Me.sCategory = rsDB.Fields("Category").sValue
        End If

        If bAttribute Then
            Call rsDB.Close()
            rsDB = grsGetDBRecordset(oClientInfo, "AttributeDesc,AttributeType", "tdAttributes", "AttributeName=" & gsStr2Sql(Mid(sFieldName, lPos + 1)), "", "", wfEnumDataSources.wfDataSourceData)
            If rsDB.EOF Then
                Call rsDB.Close()
                sErr = "Dataview: Illegal User-Attribute " & Mid(sFieldName, 15)
                Call oClientInfo.LogSysEvent(sErr)
                Exit Function
            End If
            Me.sFieldDesc = rsDB.Fields("AttributeDesc").sValue
            Me.lFieldType = rsDB.Fields("AttributeType").lValue
            ' Attribute types above the date type are stored as strings, so vntResetValue and
            ' other type checks see only the basic types.
            If Me.lFieldType > wfEnumDataTypes.wfDataTypeDate Then Me.lFieldType = wfEnumDataTypes.wfDataTypeString
            Call rsDB.Close()
        Else
            Me.sFieldDesc = rsDB.Fields("FieldDesc").sValue
            ' In FieldType steht neben dem Datentyp bis Version 2..1.1 (wf_part_1_1.mdb)
            ' der Lession-Level
            Me.lFieldType = rsDB.Fields("FieldType").lValue
            Call rsDB.Close()
        End If

        ' Custom fields look up their relations under the name without the prefix, matching the
        ' lookup above.
        If bCustomField Then
            rsDB = grsGetDBRecordset(oClientInfo, "NeededFieldName", "tsUserDataViewFieldRelations", _
                                "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                " AND FieldName=" & gsStr2Sql(Mid(sFieldName, 13)), _
                                "", "", wfEnumDataSources.wfDataSourceData)
        Else
            rsDB = grsGetDBRecordset(oClientInfo, "NeededFieldName", "tsDataViewFieldRelations", _
                                "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                " AND FieldName=" & gsStr2Sql(sFieldName), _
                                "", "", wfEnumDataSources.wfDataSourceData)
        End If
        ' Feld dem Feldmit den CustomData verknüpft ist
        Do While Not rsDB.EOF
            Call Me.colRelFields.Add(rsDB.Fields(0).Value, "", -1, -1)
            Call rsDB.MoveNext
        Loop
        Call rsDB.Close()

        bInit = True
    End Function

    ''' <summary>
    ''' Builds the recordset column name, for example "Orders_Total" for view "Orders" and field
    ''' "Total". gbGetDataViewData uses the same pattern to find the column for translation and
    ''' sorting.
    ''' </summary>
    Public ReadOnly Property sNameRecordSet() As String
        Get
            Return sDataViewName & "_" & sFieldName
        End Get
    End Property

    ''' <summary>
    ''' Gives an empty value matching the field type: "" for strings, 0 for integers and numbers,
    ''' Date.MinValue for dates, and Nothing for any other type.
    ''' </summary>
    Public ReadOnly Property vntResetValue() As Object
        Get
            Dim vntValue As Object
            vntValue = Nothing
            Select Case lFieldType
                Case wfEnumDataTypes.wfDataTypeString
                    vntValue = ""
                Case wfEnumDataTypes.wfDataTypeInt
                    vntValue = 0
                Case wfEnumDataTypes.wfDataTypeNumber
                    vntValue = 0
                Case wfEnumDataTypes.wfDataTypeDate
                    vntValue = Date.MinValue
            End Select
            vntResetValue = vntValue
        End Get
    End Property
End Class
Public Class DataViewMethods
    ''' <summary>
    ''' Runs in a fixed order: expand client placeholders in the reference clauses, raise the before
    ''' events, then the after events, then post-process rsData. Any failing event handler adds its
    ''' message to oClientInfo.oErrors and returns False before rsData is touched.
    ''' </summary>
    Public Shared Function gbGetDataViewData(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As Boolean


        Dim bSuccess As Boolean
        Dim bSorted As Boolean
        Dim oDataViewReference As DataViewReference
        Dim oDataViewField As DataViewField

        'ä 16.6.07
        Dim oTransView As DataViewTable
        Dim sErr As String

        'ä 7.7.07
        Dim sLanguage As String

        Dim sWhereClause As String

        'ä 5.12.07
        Dim sTransParams2() As String
        Dim sTransValue As String

        sErr = ""

        sWhereClause = ""

        For Each oDataViewReference In oDataView.DataViewReferences
            ' Placeholders are replaced in place on the reference objects, so the event handlers
            ' below see the expanded clauses.
            oDataViewReference.sAdditionalClause = gsReplaceClientInfos(oClientInfo, oDataViewReference.sAdditionalClause)
        Next

        ' The "Common" handler runs first, then one handler per table through the view's
        ' enumerator. The after events repeat this pattern and end with "CommonAll".
        bSuccess = gbRaiseBeforeEventObject(oClientInfo, "DataViewData", "Common", "", oDataView, sErr)
        If Not bSuccess Then
            oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0)
            Exit Function
        End If

        For Each oTransView In oDataView
            bSuccess = gbRaiseBeforeEventObject(oClientInfo, "DataViewData", oTransView.sDataViewName, "", oDataView, sErr)
            If Not bSuccess Then
                oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                Exit Function
            End If
        Next

        bSuccess = gbRaiseAfterEventObject(oClientInfo, "DataViewData", "Common", "", oDataView, sErr)
        If Not bSuccess Then
            oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0)
            Exit Function
        End If

        For Each oTransView In oDataView
            bSuccess = gbRaiseAfterEventObject(oClientInfo, "DataViewData", oTransView.sDataViewName, "", oDataView, sErr)
            If Not bSuccess Then
                oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                Exit Function
            End If
        Next

        bSuccess = gbRaiseAfterEventObject(oClientInfo, "DataViewData", "CommonAll", "", oDataView, sErr)
        If Not bSuccess Then
            oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0)
            Exit Function
        End If

        'ä 7.7.07
        sLanguage = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_UserLanguage", oClientInfo.oClientProperties.sCurrentLanguage)

        'Translation durchführen
        For Each oDataViewField In oDataView.DataViewFields

            ' Replaces each stored value in the column with the description of the entity named by
            ' lEntityIDDesc. When lTranslateMode is also set, the translation below then works on
            ' that description.
            If oDataViewField.lEntityIDDesc <> 0 Then
                With oDataView.rsData
                    .MoveFirst()
                    Do While Not .EOF
                        .Fields(oDataViewField.sNameRecordSet).Value = Entities.gsGetEntityDesc(oClientInfo, Entities.gsGetEntityName(oClientInfo, oDataViewField.lEntityIDDesc), .Fields(oDataViewField.sNameRecordSet).sValue, 2)
                        .MoveNext()
                    Loop
                End With
            End If

            ' Each translation pass starts from the first row again, so a field with both settings
            ' makes two full passes over rsData.
            If oDataViewField.lTranslateMode <> 0 Then
                With oDataView.rsData
                    .MoveFirst()
                    Do While Not .EOF
                        Select Case oDataViewField.lTranslateMode
                            Case 1
                                .Fields(oDataViewField.sNameRecordSet).Value = gsTranslate(oClientInfo, .Fields(oDataViewField.sNameRecordSet).sValue, sLanguage)
                            Case 2
                                .Fields(oDataViewField.sNameRecordSet).Value = gsTranslateUserLanguage(oClientInfo, .Fields(oDataViewField.sNameRecordSet).sValue, sLanguage)
                            Case 3 'ä 8.7.2018
                                ' Parameter positions used below: 0 and 1 are passed to
                                ' gsGetDBValue, 2 is the key column, 3 selects how the key is
                                ' quoted, and 4 is the language column. The row key is read from
                                ' the column "PK_" followed by the view name.
                                sTransParams2 = Split(oDataViewField.sTranslationParams, ";")
                                Try
                                    Select Case sTransParams2(3) 'Translation via DB
                                        Case "0" 'UDV PK levelÜbersetzung
                                            sWhereClause = sTransParams2(2) & " = " & gsStr2Sql(.Fields.Item("PK_" & oDataViewField.sDataViewName).sValue) & " AND " _
                                                            & sTransParams2(4) & " = " & gsStr2Sql(sLanguage)
                                        Case "1" 'non-UDV PK levelÜbersetzung
                                            Dim lPKValue As System.Int64
                                            Dim sPKValue As String = .Fields.Item("PK_" & oDataViewField.sDataViewName).sValue
                                            ' A numeric key goes into the clause unquoted, so "42"
                                            ' becomes 42, while a non-numeric one such as "A7" is
                                            ' passed through gsStr2Sql.
                                            If System.Int64.TryParse(sPKValue, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lPKValue) Then
                                                sPKValue = lPKValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            Else
                                                sPKValue = gsStr2Sql(sPKValue)
                                            End If
                                            sWhereClause = sTransParams2(2) & " = " & sPKValue & " AND " _
                                                            & sTransParams2(4) & " = " & gsStr2Sql(sLanguage)

                                    End Select
                                    sTransValue = gsGetDBValue(oClientInfo, sTransParams2(0), sTransParams2(1), sWhereClause, "", wfEnumDataSources.wfDataSourceData)
                                    ' Wenn kein Transalted-Value vorhanden, dann wird OriginalWert durchgeschoben
                                    If sTransValue <> "" Then
                                        .Fields(oDataViewField.sNameRecordSet).Value = sTransValue
                                    End If
                                Catch ex As Exception
                                End Try
                        End Select
                        .MoveNext()
                    Loop
                End With
            End If
        Next

        oDataView.rsData.MoveFirst()

        Dim lIndex As Int32
        Dim oDVField As Data.Field
        For Each oDataViewField In oDataView.DataViewFields

            ' Only the first field marked bSortField is used; bSorted stops any later one. lIndex
            ' is the position of the matching column, for example 1 when sorting on "Orders_Total"
            ' in columns "Orders_ID" and "Orders_Total".
            If Not bSorted And oDataViewField.bSortField Then
                lIndex = 0
                For Each oDVField In oDataView.rsData.Fields
                    If Not bSorted Then
                        If oDVField.Name = oDataViewField.sDataViewName & "_" & oDataViewField.sFieldName Then
                            Call gbReOrderRs(oDataView.rsData, lIndex)
                            bSorted = True
                        End If
                        lIndex = lIndex + 1
                    End If
                Next

            End If
        Next
        ' Once the events have passed, the result is True whether or not any translation or sort
        ' took place.
        Return True

    End Function
End Class
''' <summary>
''' Holds the join definition between two data views, loaded from tsDataViewReferences.
''' </summary>
Public Class DataViewReference
    Public sDataViewName As String
    Public sReferenceViewName As String
    Public sReferenceSource As String
    Public sReferenceTarget As String
    Public sAdditionalClause As String
    Public lJoinType As System.Int32
    Public sSpecialClause As String

    ''' <summary>
    ''' Returns False and logs the error when no definition row exists for the pair of view names.
    ''' The stored names come from the row rather than from the arguments.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As ClientInfo, _
                            ByVal sDataViewName As String, _
                            ByVal sReferenceViewName As String) As Boolean

        Dim rsDB As Recordset

        rsDB = grsGetDBRecordset(oClientInfo, "*", "tsDataViewReferences", _
                                "DataViewName=" & gsStr2Sql(sDataViewName) & _
                                " AND ReferenceViewName=" & gsStr2Sql(sReferenceViewName) _
                                , "", "", wfEnumDataSources.wfDataSourceData)

        If rsDB.EOF Then
            Call rsDB.Close()
            Dim sErr As String
            sErr = "Dataview: Illegal DataViewReference " & sDataViewName & "," & sReferenceViewName
            Call oClientInfo.LogSysEvent(sErr)
            Exit Function
        End If
        Me.sDataViewName = rsDB.Fields("DataViewName").sValue
        Me.sReferenceViewName = rsDB.Fields("ReferenceViewName").sValue
        Me.sReferenceSource = rsDB.Fields("ReferenceSource").sValue
        Me.sReferenceTarget = rsDB.Fields("ReferenceTarget").sValue
        Me.sAdditionalClause = rsDB.Fields("AdditionalClause").sValue
        ' DataView.bInit sets the per-view JoinType after this call, so 0 only remains when the
        ' object is used on its own.
        Me.lJoinType = 0 'Erstmal Konstante Left Join
        Me.sSpecialClause = rsDB.Fields("SpecialClause").sValue
        Call rsDB.Close()
        bInit = True
    End Function
End Class
