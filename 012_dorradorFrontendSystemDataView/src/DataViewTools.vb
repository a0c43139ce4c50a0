Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

''' <summary>
''' A set of stateless Shared helpers that keep a user-defined data view in the database: its header
''' row in tsUserDataViews (sort order, description), its chosen views in tsUserDataViewTables, the
''' joins between them in tsUserDataViewReferences, its selected fields in tsUserDataViewFieldUsage
''' and its filter clauses in tsUserDataViewClauses. Most methods catch exceptions, log them through
''' oClientInfo.LogSysEvent, and then return the default value of their return type (False, 0 or an
''' empty string). bDeleteUnused has no handler of its own.
''' </summary>
Public Class DataViewTools

  ''' <summary>
  ''' Sets one column of the stored sort list to ascending. It reads the current OrderField, turns
  ''' the selected "DataView_Field" token into "Table.Field", and strips a trailing " DESC" if that
  ''' column is already listed. It leaves an ascending entry as it is and appends the column if it
  ''' is missing. Example: with OrderField "Cust.Name DESC,Cust.City", and with "Customers"
  ''' resolving to table "Cust", the token "Customers_Name" gives "Cust.Name,Cust.City".
  ''' </summary>
  Public Shared Function gbMakeUserDataViewOrderFieldAsc(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedField As String) As Boolean
    Dim lPos As Integer
    Dim sClause As String
    Dim sDataView As String
    Dim sFieldName As String
    Dim sTableName As String
    Dim sField As String
    Dim sOrderField As String = ""
    Dim sSQL As String
    Try
      ' OrderField is a comma-separated list of "Table.Field" entries, each optionally followed by
      ' " DESC". The default "" is used when no header row matches, so the first column appended
      ' starts a new list.
      sOrderField = DataMethods.gsGetDBValue(oClientInfo, "OrderField", "tsUserDataViews", "UserDataViewID=" & lUserDataViewID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      ' Only the first underscore splits the token, so "Orders_Ship_Date" gives view "Orders" and
      ' field "Ship_Date". If the token has no underscore, the list is left unchanged but is still
      ' written back below.
      lPos = StringFunctions.InStr(1, sSelectedField, "_", True)
      If lPos > 0 Then
        ' Tokens containing "UserAttributes" are put into the list exactly as given, without
        ' looking up a table name.
        If StringFunctions.InStr(1, sSelectedField, "UserAttributes", True) > 0 Then
          sField = sSelectedField
        Else
          ' Single quotes are removed because the view name is placed inside a quoted literal in
          ' the clause built on the next lines.
          sDataView = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, lPos + 1), "'", "", True)
          sClause = "DataViewName='" & sDataView & "'"
          ' If tsDataViewTables has no row for the view, the lookup default "" makes the entry
          ' ".Field".
          sTableName = DataMethods.gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", sClause, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
          sField = sTableName & "." & sFieldName
        End If
        ' The presence test is a plain substring search over the whole list, so an entry such as
        ' "T.NameShort" also counts as containing "T.Name".
        If StringFunctions.InStr(0, sOrderField, sField, True) > 0 Then
          If StringFunctions.InStr(0, sOrderField, sField & " DESC", True) > 0 Then
            ' Replacing "T.F DESC" with "T.F" is how the column is flipped to ascending without
            ' changing its position in the list.
            sOrderField = StringFunctions.Replace(sOrderField, sField & " DESC", sField, True)
          Else
            'bleibt so wie es ist
          End If
        Else
          ' A comma is added only between entries. For example, "" becomes "T.A", and "T.A"
          ' becomes "T.A,T.B".
          sOrderField = sOrderField & IIf(sOrderField <> "", ",", "") & sField
        End If
      End If
      ' A list of 150 characters or more is not saved at all, yet the method still returns True.
      ' Below that limit, Left(...,150) keeps the whole string.
      If StringFunctions.Len(sOrderField) < 150 Then
        sSQL = "UPDATE tsUserDataViews " & " SET OrderField= $0$ " & " WHERE UserDataViewID=" & lUserDataViewID
        ' The $0$ placeholder is replaced by the gsStr2Sql form of the list, so the value is
        ' written as an SQL string literal.
        sSQL = StringFunctions.Replace(sSQL, "$0$", DataTools.gsStr2Sql(StringFunctions.Left(sOrderField, 150)), True)
        DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      End If
      Return True
    Catch ex As Exception
      ' After logging, the function ends without a Return, so callers receive False.
      oClientInfo.LogSysEvent("gbAddUserDataViewOrderField: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' The descending counterpart of gbMakeUserDataViewOrderFieldAsc. It resolves the token the same
  ''' way, then marks the column " DESC" in place, or appends it as "Table.Field DESC" if it is
  ''' missing. Example: with "T.A,T.B", selecting the token that maps to "T.B" gives "T.A,T.B DESC".
  ''' Selecting it again changes nothing because " DESC" is already present.
  ''' </summary>
  Public Shared Function gbMakeUserDataViewOrderFieldDesc(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedField As String) As Boolean
    Dim lPos As Integer
    Dim sClause As String
    Dim sDataView As String
    Dim sFieldName As String
    Dim sTableName As String
    Dim sField As String
    Dim sOrderField As String = ""
    Dim sSQL As String
    Try
      ' The same OrderField read as in the ascending variant, defaulting to "" when the header row
      ' is missing.
      sOrderField = DataMethods.gsGetDBValue(oClientInfo, "OrderField", "tsUserDataViews", "UserDataViewID=" & lUserDataViewID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      lPos = StringFunctions.InStr(1, sSelectedField, "_", True)
      If lPos > 0 Then
        ' User-attribute tokens bypass the table lookup, as in the other order-field methods.
        If StringFunctions.InStr(1, sSelectedField, "UserAttributes", True) > 0 Then
          sField = sSelectedField
        Else
          sDataView = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, lPos + 1), "'", "", True)
          sClause = "DataViewName='" & sDataView & "'"
          ' The table name found for the view becomes the prefix of the "Table.Field" entry that
          ' is searched for and written.
          sTableName = DataMethods.gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", sClause, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
          sField = sTableName & "." & sFieldName
        End If
        If StringFunctions.InStr(0, sOrderField, sField, True) > 0 Then
          ' The " DESC" check runs first so that a column already sorted descending does not get a
          ' second suffix.
          If StringFunctions.InStr(0, sOrderField, sField & " DESC", True) = 0 Then
            ' Every occurrence of "T.F" in the list gets " DESC" appended, including occurrences
            ' that are substrings of longer entries.
            sOrderField = StringFunctions.Replace(sOrderField, sField, sField & " DESC", True)
          Else
            'bleibt so wie es ist
          End If
        Else
          ' A missing column is appended with its descending suffix already attached, after a
          ' comma when the list is not empty.
          sOrderField = sOrderField & IIf(sOrderField <> "", ",", "") & sField & " DESC"
        End If
      End If
      ' The same 150-character limit applies: longer lists are silently left unsaved.
      If StringFunctions.Len(sOrderField) < 150 Then
        sSQL = "UPDATE tsUserDataViews " & " SET OrderField= $0$ " & " WHERE UserDataViewID=" & lUserDataViewID
        sSQL = StringFunctions.Replace(sSQL, "$0$", DataTools.gsStr2Sql(StringFunctions.Left(sOrderField, 150)), True)
        DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      End If
      Return True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbAddUserDataViewOrderField: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Adds a column to the sort list without touching its direction. The list is changed only when
  ''' the resolved "Table.Field" is not already found in it, and the result is written back under
  ''' the same 150-character limit.
  ''' </summary>
  Public Shared Function gbAddUserDataViewOrderField(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedField As String) As Boolean
    Dim lPos As Integer
    Dim sClause As String
    Dim sDataView As String
    Dim sFieldName As String
    Dim sTableName As String
    Dim sField As String
    Dim sOrderField As String = ""
    Dim sSQL As String

    Try
      ' The current sort list for this view, or "" when no header row exists.
      sOrderField = DataMethods.gsGetDBValue(oClientInfo, "OrderField", "tsUserDataViews", "UserDataViewID=" & lUserDataViewID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      lPos = StringFunctions.InStr(1, sSelectedField, "_", True)
      If lPos > 0 Then
        ' A user-attribute token is compared and appended verbatim.
        If StringFunctions.InStr(1, sSelectedField, "UserAttributes", True) > 0 Then
          sField = sSelectedField
        Else
          sDataView = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, lPos + 1), "'", "", True)
          sClause = "DataViewName='" & sDataView & "'"
          ' If the view has no table mapping, the resolved entry is ".Field", and that is what
          ' gets appended.
          sTableName = DataMethods.gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", sClause, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
          sField = sTableName & "." & sFieldName
        End If
        ' Because the test is a substring match, an existing "T.F DESC" entry also blocks the add
        ' and keeps its descending direction.
        If StringFunctions.InStr(0, sOrderField, sField, True) = 0 Then
          sOrderField = sOrderField & IIf(sOrderField <> "", ",", "") & sField
        End If
      End If
      ' Changes that would push the list to 150 characters or more are dropped. The function still
      ' returns True.
      If StringFunctions.Len(sOrderField) < 150 Then
        sSQL = "UPDATE tsUserDataViews " & " SET OrderField= $0$ " & " WHERE UserDataViewID=" & lUserDataViewID
        sSQL = StringFunctions.Replace(sSQL, "$0$", DataTools.gsStr2Sql(StringFunctions.Left(sOrderField, 150)), True)
        DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      End If
      Return True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbAddUserDataViewOrderField: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Removes a column from the sort list in either direction and tidies the commas left behind.
  ''' Example: "T.A,T.B DESC,T.C" with "T.B" selected becomes "T.A,,T.C" after the removals, then
  ''' "T.A,T.C".
  ''' </summary>
  Public Shared Function gbDelUserDataViewOrderField(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedField As String) As Boolean
    Dim lPos As Integer
    Dim sClause As String
    Dim sDataView As String
    Dim sFieldName As String
    Dim sTableName As String
    Dim sField As String
    Dim sOrderField As String = ""
    Dim sSQL As String

    Try
      ' The list read here is the one edited and saved back. A missing header row gives "".
      sOrderField = DataMethods.gsGetDBValue(oClientInfo, "OrderField", "tsUserDataViews", "UserDataViewID=" & lUserDataViewID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      lPos = StringFunctions.InStr(1, sSelectedField, "_", True)
      If lPos > 0 Then
        ' A user-attribute token is removed using its exact text.
        If StringFunctions.InStr(1, sSelectedField, "UserAttributes", True) > 0 Then
          sField = sSelectedField
        Else
          sDataView = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(sSelectedField, lPos + 1), "'", "", True)
          sClause = "DataViewName='" & sDataView & "'"
          ' The resolved table name must match the prefix stored in the list, or nothing is
          ' removed.
          sTableName = DataMethods.gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", sClause, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
          sField = sTableName & "." & sFieldName
        End If
        If StringFunctions.InStr(0, sOrderField, sField, True) > 0 Then
          ' The " DESC" form is removed before the bare name. Doing it in the other order would
          ' leave an orphaned " DESC" fragment in the list.
          sOrderField = StringFunctions.Replace(sOrderField, sField & " DESC", "", False)
          sOrderField = StringFunctions.Replace(sOrderField, sField, "", True)
          ' Only one pass is made, so the single gap left by one removed entry is closed. Three
          ' commas in a row would still leave ",,".
          sOrderField = StringFunctions.Replace(sOrderField, ",,", ",", True)
          ' Trims a leading comma left when the first entry was removed. A list that is just ","
          ' stays as it is because of the length guard.
          If StringFunctions.Left(sOrderField, 1) = "," And StringFunctions.Len(sOrderField) > 1 Then sOrderField = StringFunctions.Mid(sOrderField, 2)
          ' Trims a trailing comma left when the last entry was removed, for example "T.A,T.B"
          ' minus "T.B" gives "T.A," and then "T.A".
          If StringFunctions.Right(sOrderField, 1) = "," And StringFunctions.Len(sOrderField) > 1 Then sOrderField = StringFunctions.Mid(sOrderField, 1, StringFunctions.Len(sOrderField) - 1)
        End If
      End If

      ' The cleaned list is saved only when shorter than 150 characters. Removing the only entry
      ' saves "".
      If StringFunctions.Len(sOrderField) < 150 Then
        sSQL = "UPDATE tsUserDataViews " & " SET OrderField= " & "$0$" & " WHERE UserDataViewID=" & lUserDataViewID
        sSQL = StringFunctions.Replace(sSQL, "$0$", DataTools.gsStr2Sql(StringFunctions.Left(sOrderField, 150)), True)

        DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      End If
      Return True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbAddUserDataViewOrderField: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Convenience overload that rebuilds the sort list with no descending suffix.
  ''' </summary>
  Public Shared Function gbSaveUserDataViewOrderFields(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedFields As String) As Boolean
    Return gbSaveUserDataViewOrderFields(oClientInfo, lUserDataViewID, sSelectedFields, False)
  End Function

  ''' <summary>
  ''' Replaces the whole sort list with the fields given in sSelectedFields, a comma-separated list
  ''' of "DataView_Field" tokens. Unlike the single-column methods, it ignores the current
  ''' OrderField and has no special case for "UserAttributes" tokens. Example:
  ''' "Orders_Date,Orders_ID", with "Orders" resolving to "Ord" and bDesc True, is stored as
  ''' "Ord.Date,Ord.ID DESC".
  ''' </summary>
  Public Shared Function gbSaveUserDataViewOrderFields(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sSelectedFields As String,
                                                       bDesc As Boolean) As Boolean
    Dim sFields() As String
    Dim lPos As Integer
    Dim i As Integer
    Dim sClause As String
    Dim sDataView As String
    Dim sFieldName As String
    Dim sTableName As String
    Dim sOrderField As String = ""
    Dim sSQL As String

    Try
      ' Each element of the split is resolved separately. An empty input yields no resolvable
      ' tokens, so OrderField is cleared to "".
      sFields = StringFunctions.Split(sSelectedFields, ",")
      For i = 0 To BasicFunctions.UBound(sFields)
        ' Tokens without an underscore are skipped, so they leave no empty slot in the list.
        lPos = StringFunctions.InStr(1, sFields(i), "_", True)
        If lPos > 0 Then
          sDataView = StringFunctions.Replace(StringFunctions.Mid(sFields(i), 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(sFields(i), lPos + 1), "'", "", True)
          sClause = "DataViewName='" & sDataView & "'"
          ' One table lookup is made per token. Tokens of the same view repeat the same query.
          sTableName = DataMethods.gsGetDBValue(oClientInfo, "TableName", "tsDataViewTables", sClause, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
          sOrderField = sOrderField & IIf(sOrderField <> "", ",", "") & sTableName & "." & sFieldName
        End If
      Next
      If StringFunctions.Len(sOrderField) < 150 Then
        sSQL = "UPDATE tsUserDataViews " & " SET OrderField= $0$ " & " WHERE UserDataViewID=" & lUserDataViewID
        ' The suffix is added once, at the end of the whole list, so only the last column is
        ' marked descending.
        If bDesc Then sOrderField = sOrderField & " DESC"
        ' Left(...,150) caps the stored value at 150 characters.
        sSQL = StringFunctions.Replace(sSQL, "$0$", DataTools.gsStr2Sql(StringFunctions.Left(sOrderField, 150)), True)
        DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      End If
      Return True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbSaveUserDataViewOrderFields: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Speichert die Werte der geänderten Klauseln
  ''' </summary>
  Public Shared Function gbUpdateUserDataViewClauses(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer,
                                                     oXML As Sys.Xml.XmlDocument) As Boolean
    ' Saves edited clause values sent by the client. Each child of //Call/Params/wfDataViewClauses
    ' describes one clause and must carry UserDataViewClauseID, DataViewName, FieldName,
    ' ClauseType, CompareType, CompareValue, CompareValue2, AllowNull and ClauseOR child nodes.
    ' The row to update is chosen only by UserDataViewClauseID.
    Dim sSQL As String
    Dim oParams As Sys.Xml.XmlNode
    Dim oClause As Sys.Xml.XmlNode
    Dim sTab As String

    Debug.Print(oXML.xml)
    Try
      ' The XPath starts with //, so the first wfDataViewClauses node at that path anywhere in the
      ' document is used.
      oParams = oXML.selectSingleNode("//Call/Params/wfDataViewClauses")
      ' Each clause is updated in its own statement. An exception ends the loop, leaving earlier
      ' clauses updated and later ones unchanged.
      For Each oClause In oParams.childNodes
        sTab = "tsUserDataViewClauses"
        sSQL = "UPDATE " & sTab & _
         " SET DataViewName  = $1$," & _
         " FieldName    = $2$," & _
         " ClauseType   = $3$," & _
         " CompareType  = $4$," & _
         "CompareValue = $5$," & _
         " CompareValue2 = $6$, AllowNull = $7$, ClauseOR = $8$ WHERE UserDataViewClauseID=" & DataTypeFunctions.glCInt(oClause.selectSingleNode("UserDataViewClauseID").text)
        sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClause.selectSingleNode("DataViewName").text), True)
        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(oClause.selectSingleNode("FieldName").text), True)
        ' Numeric columns are substituted as converted integers, while the text columns use
        ' gsStr2Sql so they become SQL string literals.
        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTypeFunctions.glCInt(oClause.selectSingleNode("ClauseType").text), True)
        sSQL = StringFunctions.Replace(sSQL, "$4$", DataTypeFunctions.glCInt(oClause.selectSingleNode("CompareType").text), True)
        sSQL = StringFunctions.Replace(sSQL, "$5$", DataTools.gsStr2Sql(oClause.selectSingleNode("CompareValue").text), True)
        sSQL = StringFunctions.Replace(sSQL, "$6$", DataTools.gsStr2Sql(oClause.selectSingleNode("CompareValue2").text), True)
        ' Boolean flags go through gbCBool and then glCInt, so they are stored as integers.
        sSQL = StringFunctions.Replace(sSQL, "$7$", DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(oClause.selectSingleNode("AllowNull").text)), True)
        sSQL = StringFunctions.Replace(sSQL, "$8$", DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(oClause.selectSingleNode("ClauseOR").text)), True)
        Debug.Print(sSQL)
        DataMethods2.glDBExecute(oClientInfo, sSQL)
      Next
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbUpdateUserDataViewClauses: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Builds the XML for the dialog in which a user enters comparison values for this view's
  ''' clauses. Clauses of ClauseType 1 get one input and ClauseType 2 gets a "from"/"to" pair. The
  ''' kind of control depends on DialogType in tsDataViewClauses: 0 is a plain input, 1 is an input
  ''' with an ENTITY, 2 is a DATACOMBON with a SRC, and 3 is a LISTCOMBO with DATA and SRC. Field
  ''' names are "CompareValue_&lt;clause ID&gt;", with "2" appended for the upper bound. Example:
  ''' range clause 17 gives CompareValue_17 and CompareValue_172.
  ''' </summary>
  Public Shared Function gsGetClauseDialogXML(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer) As String
    Dim sXML As String = ""
    Dim lUseReferences As Integer
    Dim oRs As Data.Recordset
    Dim sName As String
    Dim sValueFieldName As String
    Dim sReferenceSrc As String
    Dim sReferenceData As String
    Dim sCaptionTo As String
    Dim sCaptionFrom As String
    Dim sPostFix As String
    Dim sSQL As String

    ' On an exception, the function returns this "".
    gsGetClauseDialogXML = ""
    Try
      ' This suffix marks the second field of a range pair. It is added both to the field name and
      ' to the label shown.
      sPostFix = "2"
      ' Captions for the lower and upper bound are translated, then followed by a space so they
      ' sit in front of the field description.
      sCaptionFrom = Main.Dictionary.gsTranslate(oClientInfo, "von")
      sCaptionFrom = sCaptionFrom & " "
      sCaptionTo = Main.Dictionary.gsTranslate(oClientInfo, "bis")
      sCaptionTo = sCaptionTo & " "
      sSQL = "SELECT * FROM tsUserDataViewClauses " &
             "WHERE UserDataViewID=" & lUserDataViewID & " AND ClauseType IN (1,2) "
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      sXML = sXML & "<?xml version='1.0' encoding='iso-8859-1' ?>" & StringFunctions.vbCrLf
      sXML = sXML & "<wfDialogPage>" & StringFunctions.vbCrLf
      Do While Not oRs.EOF
        ' DialogType defaults to 0 when the view/field pair has no row in tsDataViewClauses, which
        ' gives a plain input field.
        lUseReferences = DataMethods.glGetDBValue(oClientInfo, "DialogType", "tsDataViewClauses", "DataViewName=" & DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & " AND FieldName=" & DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue), 0, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        sReferenceSrc = DataMethods.gsGetDBValue(oClientInfo, "ReferenceSrc", "tsDataViewClauses", "DataViewName=" & DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & " AND FieldName=" & DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        sReferenceData = DataMethods.gsGetDBValue(oClientInfo, "ReferenceData", "tsDataViewClauses", "DataViewName=" & DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & " AND FieldName=" & DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' The label falls back to "DataView_Field" when tsDataViewFields has no FieldDesc for the
        ' pair.
        sValueFieldName = DataMethods.gsGetDBValue(oClientInfo, "FieldDesc", "tsDataViewFields", "DataViewName=" & DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & " AND FieldName=" & DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue), oRs.Fields("DataViewName").sValue & "_" & oRs.Fields("FieldName").sValue, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        sName = "CompareValue_" & DataTypeFunctions.gsCStr(oRs.Fields("UserDataViewClauseID").Value)
        sXML = sXML & "<wfDialogRow>" & StringFunctions.vbCrLf

        ' A DialogType outside 0 to 3 adds only an empty wfDialogRow for that clause.
        Select Case lUseReferences
          Case 0   'Ganzes Feld nutzen 
            Select Case oRs.Fields("ClauseType").lValue
              Case 1
                ' A single plain input spans 10 columns, while the bounds of a range take 1 column
                ' each.
                sXML = sXML & "     <wfDialogField COLSPAN='10'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
              Case 2
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionFrom & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionTo & sValueFieldName & sPostFix & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & sPostFix & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
            End Select
          Case 1 'Eine IDRef ist gesetzt
            Select Case oRs.Fields("ClauseType").lValue
              Case 1
                ' A single reference input spans 2 columns. ReferenceSrc is passed as the ENTITY
                ' for the client to resolve.
                sXML = sXML & "     <wfDialogField COLSPAN='2'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <ENTITY>" & sReferenceSrc & "</ENTITY>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
              Case 2
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionFrom & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <ENTITY>" & sReferenceSrc & "</ENTITY>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionTo & sValueFieldName & sPostFix & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & sPostFix & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>INPUT</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <ENTITY>" & sReferenceSrc & "</ENTITY>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
            End Select
          Case 2 'Kombobox
            Select Case oRs.Fields("ClauseType").lValue
              Case 1
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                ' Combo fields carry ReferenceSrc in SRC, and no ENTITY.
                sXML = sXML & "        <TYPE>DATACOMBON</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
              Case 2
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionFrom & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>DATACOMBON</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionTo & sValueFieldName & sPostFix & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & sPostFix & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>DATACOMBON</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
            End Select
          Case 3 'Tabelle
            Select Case oRs.Fields("ClauseType").lValue
              Case 1
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>LISTCOMBO</TYPE>" & StringFunctions.vbCrLf
                ' List combos carry both ReferenceData and ReferenceSrc.
                sXML = sXML & "        <DATA>" & sReferenceData & "</DATA>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
              Case 2
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionFrom & sValueFieldName & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>LISTCOMBO</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DATA>" & sReferenceData & "</DATA>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
                sXML = sXML & "     <wfDialogField COLSPAN='1'>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DESC>" & sCaptionTo & sValueFieldName & sPostFix & "</DESC>" & StringFunctions.vbCrLf
                sXML = sXML & "        <NAME>" & sName & sPostFix & "</NAME>" & StringFunctions.vbCrLf
                sXML = sXML & "        <TYPE>LISTCOMBO</TYPE>" & StringFunctions.vbCrLf
                sXML = sXML & "        <DATA>" & sReferenceData & "</DATA>" & StringFunctions.vbCrLf
                sXML = sXML & "        <SRC>" & sReferenceSrc & "</SRC>" & StringFunctions.vbCrLf
                sXML = sXML & "     </wfDialogField>" & StringFunctions.vbCrLf
            End Select
          Case 4 'OptionList (Multiselect)
            ' DialogType 4 emits no fields for either clause type, so its row stays empty.
            Select Case oRs.Fields("ClauseType").lValue
              Case 1
              Case 2
            End Select
        End Select
        sXML = sXML & "</wfDialogRow>" & StringFunctions.vbCrLf
        ' The cursor moves inside every pass, including clause types that matched no case, so the
        ' loop always advances.
        oRs.MoveNext()
      Loop
      sXML = sXML & "</wfDialogPage>"
      ' If no field element was written (no clauses, or only empty rows), the caller gets ""
      ' instead of an empty page, which lets it tell that there is nothing to show.
      If (StringFunctions.InStr(1, sXML, "wfDialogField", False) > 0) Then
        Return sXML
      Else
        Return ""
      End If
    Catch ex As Exception
      oClientInfo.LogSysEvent("gsGetClauseDialogXML: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Creates or rewrites a clause and returns its ID. If a row with lUserDataViewClauseID exists,
  ''' it is deleted and re-inserted under the same ID with the values given. Otherwise a fresh ID is
  ''' drawn, and blank view or field names are filled from this view's tables and field usage.
  ''' Returns 0 if anything throws.
  ''' </summary>
  Public Shared Function glSaveDataViewClause(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, Optional lUserDataViewClauseID As Integer = -1, Optional sDataViewName As String = "", Optional sFieldName As String = "", Optional lClauseType As Integer = 0, Optional lCompareType As Integer = 0, Optional sCompareValue1 As String = "", Optional sCompareValue2 As String = "", Optional bAllowNull As Boolean = False) As Integer
    Dim lID As Integer
    Dim sSQL As String

    Try
      ' The existence test checks the clause ID alone, while the delete in gbDeleteDataViewClause
      ' also requires the row to belong to lUserDataViewID.
      If DataMethods.gbDBExists(oClientInfo, "UserDataViewClauseID", "tsUserDataViewClauses", "UserDataViewClauseID=" & lUserDataViewClauseID, Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
        ' Rewriting by delete and insert keeps the ID. Columns missing from the insert list below
        ' take their database defaults afterwards.
        gbDeleteDataViewClause(oClientInfo, lUserDataViewID, lUserDataViewClauseID)
        lID = lUserDataViewClauseID
      Else
        ' The default ID -1 normally lands here, so omitting the ID means "new clause".
        lID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViewClauses")
        If sDataViewName = "" Then
          ' The default view name is whatever this lookup returns for the view's tables. When the
          ' view has several tables, the shown code does not decide which one is chosen.
          sDataViewName = DataMethods.gsGetDBValue(oClientInfo, "DataViewName", "tsUserDataViewTables", "UserDataViewID=" & lUserDataViewID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        If sFieldName = "" Then
          ' The default field is looked up among this view's field usage for the chosen view name.
          ' It is "" if none is found.
          sFieldName = DataMethods.gsGetDBValue(oClientInfo, "FieldName", "tsUserDataViewFieldUsage", "UserDataViewID=" & lUserDataViewID & " AND DataViewName='" & sDataViewName & "'", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
      End If

      ' Text values are written with gsStr2Sql and numbers with gsCStr.
      sSQL = "INSERT tsUserDataViewClauses (UserDataViewClauseID,UserDataViewID,DataViewName," & _
              " FieldName,ClauseType,CompareValue,CompareValue2,CompareType) " & _
              "VALUES ( " & DataTypeFunctions.gsCStr(lID) & "," & _
              DataTypeFunctions.gsCStr(lUserDataViewID) & "," & _
              DataTools.gsStr2Sql(sDataViewName) & "," & _
              DataTools.gsStr2Sql(sFieldName) & "," & _
              DataTypeFunctions.gsCStr(lClauseType) & "," & _
              DataTools.gsStr2Sql(sCompareValue1) & "," & _
              DataTools.gsStr2Sql(sCompareValue2) & "," & _
              DataTypeFunctions.gsCStr(lCompareType) & ")"
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      Return lID
    Catch ex As Exception
      oClientInfo.LogSysEvent("glSaveDataViewClause: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Deletes one clause, requiring both the view ID and the clause ID to match. Returns True even
  ''' when no row matched, and False only after a logged exception.
  ''' </summary>
  Public Shared Function gbDeleteDataViewClause(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, lUserDataViewClauseID As Integer) As Boolean
    Dim sSQL As String
    Try
      sSQL = "DELETE tsUserDataViewClauses " & _
       "WHERE UserDataViewID=" & lUserDataViewID & _
       " AND UserDataViewClauseID=" & lUserDataViewClauseID
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      gbDeleteDataViewClause = True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbDeleteDataViewClause: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the view names of this user view as a comma list, for example "A,B". With bAsInClause
  ''' it returns "'A','B'", ready for an SQL IN (...). It returns "" when the view has no tables.
  ''' </summary>
  Public Shared Function gsGetUserDataViewTables(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, Optional bAsInClause As Boolean = False) As String
    Dim oRs As Data.Recordset
    Dim sSQL As String
    gsGetUserDataViewTables = ""
    Try
      sSQL = "SELECT DataViewName FROM tsUserDataViewTables WHERE UserDataViewID=" & lUserDataViewID
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      Do While Not oRs.EOF
        If Not bAsInClause Then
          ' The function name serves as the accumulator, so the comma is added only after the
          ' first name.
          gsGetUserDataViewTables = gsGetUserDataViewTables & IIf(gsGetUserDataViewTables <> "", ",", "") & oRs.Fields("DataViewName").sValue
        Else
          gsGetUserDataViewTables = gsGetUserDataViewTables & IIf(gsGetUserDataViewTables <> "", ",", "") & "'" & oRs.Fields("DataViewName").sValue & "'"
        End If
        oRs.MoveNext()
      Loop
    Catch ex As Exception
      oClientInfo.LogSysEvent("gsGetUserDataViewTables: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Sets JoinType on one stored join. The pair is matched in the given direction: DataViewName
  ''' must equal sDataViewName and ReferenceViewName must equal sReferenceViewName. Returns False
  ''' without touching the database when either name is blank.
  ''' </summary>
  Public Shared Function gbSetRefJoinType(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sDataViewName As String, sReferenceViewName As String, Optional lJoinType As Integer = 0) As Boolean
    Dim sWhere As String
    Dim sSQL As String

    Try
      If sDataViewName = "" Or sReferenceViewName = "" Then Exit Function

      ' Quotes are removed because both names are placed between literal quotes in the WHERE text.
      sDataViewName = StringFunctions.Replace(sDataViewName, "'", "", True)
      sReferenceViewName = StringFunctions.Replace(sReferenceViewName, "'", "", True)

      sWhere = " UserDataViewID = " & lUserDataViewID & _
           " AND DataViewName ='" & sDataViewName & _
           "' AND ReferenceViewName ='" & sReferenceViewName & "'"

      sSQL = "UPDATE tsUserDataViewReferences " & _
             " SET JoinType=" & DataTypeFunctions.gsCStr(lJoinType) & _
             " WHERE " & sWhere
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      gbSetRefJoinType = True

    Catch ex As Exception
      oClientInfo.LogSysEvent("gbSetRefJoinType: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Deletes one stored join, matched in the given direction. Blank names return False. Any
  ''' exception also returns False, without being logged.
  ''' </summary>
  Public Shared Function gbRemoveRefJoin(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sDataViewName As String, sReferenceViewName As String) As Boolean
    Dim sWhere As String

    Try

      If sDataViewName = "" Or sReferenceViewName = "" Then Exit Function

      sDataViewName = StringFunctions.Replace(sDataViewName, "'", "", True)
      sReferenceViewName = StringFunctions.Replace(sReferenceViewName, "'", "", True)

      sWhere = " UserDataViewID = " & lUserDataViewID & _
            " AND DataViewName =" & DataTools.gsStr2Sql(sDataViewName) & _
            " AND ReferenceViewName =" & DataTools.gsStr2Sql(sReferenceViewName)

      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewReferences", sWhere)
      gbRemoveRefJoin = True

    Catch
      gbRemoveRefJoin = False
    End Try
  End Function

  '   Anzahl der Datensätze kleiner 2 ist abschließender Test ob Ref. entfernbar ist
  ' Nicht anwenden wenn DataViewTable schon obere Ebene erreicht hat

  Public Shared Function gbRefJoinIsRemovable(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sDataViewName As String, sReferenceViewName As String) As Boolean
    ' Decides whether a join can go away without cutting off either side. It counts the references
    ' of this user view that touch each view, in either column, and allows removal only when both
    ' counts exceed 1. Example: with joins A-B and B-C, the pair (A,B) gives counts 1 and 2, so it
    ' is not removable. Adding A-C gives counts 2 and 2, so it is removable. Blank names or any
    ' exception give False.
    Dim sWhere As String
    Dim lRet As Integer
    Dim lRet2 As Integer

    Try

      If sDataViewName = "" Or sReferenceViewName = "" Then Exit Function

      sDataViewName = StringFunctions.Replace(sDataViewName, "'", "", True)
      sReferenceViewName = StringFunctions.Replace(sReferenceViewName, "'", "", True)

      sWhere = " UserDataViewID = " & lUserDataViewID & _
            " AND (DataViewName =" & DataTools.gsStr2Sql(sDataViewName) & _
            " OR ReferenceViewName =" & DataTools.gsStr2Sql(sDataViewName) & ")"
      ' Because the count for each side includes the join being tested, a count of 2 means one
      ' other join remains once it is removed.
      lRet = DataMethods.glGetDBCount(oClientInfo, "tsUserDataViewReferences", sWhere, "*", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      sWhere = " UserDataViewID = " & lUserDataViewID & _
          " AND (DataViewName =" & DataTools.gsStr2Sql(sReferenceViewName) & _
          " OR ReferenceViewName =" & DataTools.gsStr2Sql(sReferenceViewName) & ")"
      lRet2 = DataMethods.glGetDBCount(oClientInfo, "tsUserDataViewReferences", sWhere, "*", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      If lRet > 1 And lRet2 > 1 Then
        gbRefJoinIsRemovable = True
        Exit Function
      End If
      gbRefJoinIsRemovable = False

    Catch
      gbRefJoinIsRemovable = False
    End Try
  End Function

  ''' <summary>
  ''' Adds a view to the user view and wires up the joins to views already present. It does nothing
  ''' and returns True if the view is already listed. Otherwise it inserts the table row, then
  ''' copies every matching global reference from tsDataViewReferences, in either direction, into
  ''' tsUserDataViewReferences with lJoinType. Existing joins keep their join type.
  ''' </summary>
  Public Shared Function gbAddUserDataViewTable(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sTableName As String, Optional lJoinType As Integer = 0) As Boolean
    Dim oRs As Data.Recordset
    Dim sWhere As String
    Dim sSQL As String
    Dim sTables As String

    Try
      If sTableName = "" Then Exit Function

      ' Quotes are removed since the name is placed inside literal quotes in the WHERE clauses and
      ' the insert.
      sTableName = StringFunctions.Replace(sTableName, "'", "", True)
      sWhere = " UserDataViewID = " & lUserDataViewID & _
            " AND DataViewName ='" & sTableName & "'"
      ' An early exit here means the joins of a view that is already present are never re-derived.
      If DataMethods.gbDBExists(oClientInfo, "DataViewName", "tsUserDataViewTables", sWhere, Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
        gbAddUserDataViewTable = True
        Exit Function
      End If

      sSQL = "INSERT tsUserDataViewTables (UserDataViewID,DataViewName) " & _
             "VALUES ($1$,'$2$')"
      sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(lUserDataViewID), True)
      sSQL = StringFunctions.Replace(sSQL, "$2$", sTableName, True)
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

      ' The list is read after the insert, so it already contains the new view as well as the
      ' earlier ones.
      sTables = gsGetUserDataViewTables(oClientInfo, lUserDataViewID, True)
      ' The global reference table is searched in both directions: the new view as source with a
      ' listed view as target, and the reverse.
      sSQL = " SELECT * FROM tsDataViewReferences" & _
             " WHERE  (DataViewName='" & sTableName & "' AND ReferenceViewName IN (" & sTables & "))" & _
             "OR (ReferenceViewName='" & sTableName & "' AND DataViewName IN (" & sTables & "))"
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      Do While Not oRs.EOF
        ' A stored join is skipped when it already exists for this user view in the same
        ' direction, so repeated calls add no duplicates.
        If Not DataMethods.gbDBExists(oClientInfo, "UserDataViewID", "tsUserDataViewReferences", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID) & " AND DataViewName='" & oRs.Fields("DataViewName").sValue & "' AND ReferenceViewName='" & oRs.Fields("ReferenceViewName").sValue & "'", Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
          sSQL = "INSERT tsUserDataViewReferences " & _
                  "(UserDataViewID,DataViewName,ReferenceViewName, JoinType) " & _
                  "VALUES ($1$,'$2$','$3$',$4$)"
          sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(lUserDataViewID), True)
          sSQL = StringFunctions.Replace(sSQL, "$2$", oRs.Fields("DataViewName").sValue, True)
          sSQL = StringFunctions.Replace(sSQL, "$3$", oRs.Fields("ReferenceViewName").sValue, True)
          sSQL = StringFunctions.Replace(sSQL, "$4$", DataTypeFunctions.gsCStr(lJoinType), True)
          DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        oRs.MoveNext()
      Loop
      gbAddUserDataViewTable = True

    Catch ex As Exception
      oClientInfo.LogSysEvent("gbAddUserDataViewTable: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Lists the views that can be added next, as "TableName,Description;..." sorted by the
  ''' translated description. When the XML names selected views, only views joined to one of them by
  ''' a global reference and not already selected are offered. Otherwise every view is offered. A
  ''' view is skipped if it has no row in tsDataViewTables or its module is not available.
  ''' </summary>
  Public Shared Function gsGetRefTables(oClientInfo As Sys.Data.ClientInfo, oXML As Sys.Xml.XmlDocument) As String
    Dim bSep As Boolean
    Dim oNode As Sys.Xml.XmlNode
    Dim oNodeList As Sys.Xml.XmlNodeList
    Dim oFS As Tools.FastString
    Dim oRs As Data.Recordset
    Dim oRs2 As Data.Recordset
    Dim sSQL As String
    Dim sTables As String = ""

    oFS = New Tools.FastString
    gsGetRefTables = ""

    Try
      ' Every wfDataViewTable node at any depth counts as a selected view. Each name is quoted
      ' with gsStr2Sql for the IN lists.
      oNodeList = oXML.selectNodes("//wfDataViewTable")
      For Each oNode In oNodeList
        sTables = sTables & IIf(sTables <> "", ",", "") & DataTools.gsStr2Sql(oNode.text)
      Next
      If sTables <> "" Then
        ' The CASE picks, for each reference, the end that is not in the selection. The outer
        ' query removes selected names and GROUP BY collapses duplicates.
        sSQL = "SELECT T1.TableName " & _
               " FROM (SELECT CASE WHEN tsDataViewReferences.DataViewName IN (" & sTables & ") " & _
               " THEN tsDataViewReferences.ReferenceViewName " & _
               " ELSE tsDataViewReferences.DataViewName END as TableName " & _
               " From tsDataViewTables, tsDataViewReferences " & _
               " WHERE tsDataViewReferences.DataViewName IN (" & sTables & ")  OR tsDataViewReferences.ReferenceViewName IN (" & sTables & ") " & _
               " AND  tsDataViewTables.DataViewName = tsDataViewReferences.DataViewName  ) as T1 where T1.TableName NOT IN (" & sTables & ") group by T1.TableName  order by T1.TableName"
      Else
        sSQL = "SELECT DataViewName as tablename FROM tsDataViewTables ORDER BY DataViewName"
      End If
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      Do While Not oRs.EOF
        ' Description, partner and module are read per view so that the module availability check
        ' can hide views of modules that are not available.
        oRs2 = DataMethods.grsGetDBRecordset(oClientInfo, "DataviewDesc,PartnerID,ModuleID", "tsDataViewTables", "DataViewName='" & oRs.Fields("TableName").sValue & "'", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not oRs2.EOF Then
          If Permissions.AddInModules.gbModuleAvailable(oClientInfo, oRs2.Item("PartnerID").sValue, oRs2.Item("ModuleID").sValue) Then
            ' Entries are first written as "Description,TableName" so that sorting the whole
            ' strings orders them by description.
            If bSep Then oFS.bAppend(";")
            bSep = True
            oFS.bAppend(Main.Dictionary.gsTranslate(oClientInfo, oRs2.Item("DataViewDesc").sValue) & "," & oRs.Item("TableName").sValue)
          End If
        End If
        oRs.MoveNext()
      Loop

      Dim sTMP() As String
      Dim sTMP2() As String
      Dim i As Integer
      sTMP = StringFunctions.Split(oFS.sString, ";")
      ' Sorts the entries in place, by their leading description.
      BasicFunctions.gbOrderStringArray(sTMP)
      oFS = New Tools.FastString
      bSep = False
      For i = 0 To BasicFunctions.UBound(sTMP)
        ' The order is swapped back to "TableName,Description". Descriptions must not contain ","
        ' or ";", because those split the entry at the wrong place.
        sTMP2 = StringFunctions.Split(sTMP(i), ",")
        If bSep Then oFS.bAppend(";")
        bSep = True
        oFS.bAppend(sTMP2(1) & "," & sTMP2(0))
      Next
      gsGetRefTables = oFS.sString

    Catch ex As Exception
      oClientInfo.LogSysEvent("gsGetRefTables: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Replaces the set of views of a user view with the wfDataViewTable names in the XML. It drops
  ''' all tables and joins, drops field usage and clauses of views no longer listed, then re-adds
  ''' each listed view through gbAddUserDataViewTable. Joins are therefore rebuilt from the global
  ''' references with JoinType 0, and any join type set earlier is lost. An empty XML document
  ''' returns False and changes nothing.
  ''' </summary>
  Public Shared Function gbSaveUserDataViewTables(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, oXML As Sys.Xml.XmlDocument) As Boolean
    Dim oNode As Sys.Xml.XmlNode
    Dim oNodeList As Sys.Xml.XmlNodeList
    Dim sTables As String = ""

    Try
      If oXML.xml = "" Then Exit Function

      oNodeList = oXML.selectNodes("//wfDataViewTable")
      ' Tables are removed before the re-add loop. Otherwise gbAddUserDataViewTable would find
      ' them still present and exit before restoring their joins.
      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewTables", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID))
      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewReferences", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID))
      For Each oNode In oNodeList
        sTables = sTables & IIf(sTables <> "", ",", "") & DataTools.gsStr2Sql(oNode.text)
      Next
      ' Field usage and clauses survive only for views still in the new list, so user choices on
      ' unchanged views are kept.
      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewFieldUsage", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID) & " AND DataViewName NOT IN (" & sTables & ")")
      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewClauses", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID) & " AND DataViewName NOT IN (" & sTables & ")")
      For Each oNode In oNodeList
        ' Each view is added in document order, so joins are created once both of their ends have
        ' been added.
        gbAddUserDataViewTable(oClientInfo, DataTypeFunctions.gsCStr(lUserDataViewID), oNode.text, 0)
      Next
      gbSaveUserDataViewTables = True

    Catch ex As Exception
      oClientInfo.LogSysEvent("gbSaveUserDataViewTables: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Replaces the field selection of a user view with the wfDataViewField nodes in the XML, each of
  ''' the form "DataView_Field". The split is at the first underscore and quotes are removed. Nodes
  ''' without an underscore are skipped, and a node listed twice is inserted twice. An empty XML
  ''' document returns False and keeps the old selection.
  ''' </summary>
  Public Shared Function gbSaveUserDataViewFields(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, oXML As Sys.Xml.XmlDocument) As Boolean
    Dim oNode As Sys.Xml.XmlNode
    Dim oNodeList As Sys.Xml.XmlNodeList
    Dim sDataView As String
    Dim sFieldName As String
    Dim lPos As Integer
    Dim sSQL As String
    Try
      If oXML.xml = "" Then Exit Function
      oNodeList = oXML.selectNodes("//wfDataViewField")
      ' All existing usage rows are removed first, so the XML is the complete new selection.
      DataMethods2.glDBDelete(oClientInfo, "tsUserDataViewFieldUsage", "UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewID))
      For Each oNode In oNodeList
        lPos = StringFunctions.InStr(1, oNode.text, "_", True)
        If lPos > 0 Then
          sDataView = StringFunctions.Replace(StringFunctions.Mid(oNode.text, 1, lPos - 1), "'", "", True)
          sFieldName = StringFunctions.Replace(StringFunctions.Mid(oNode.text, lPos + 1), "'", "", True)
          sSQL = "INSERT tsUserDataViewFieldUsage " & _
             "(UserDataViewID,DataViewName,FieldName) " & _
             "VALUES ($0$,'$1$','$2$')"
          sSQL = StringFunctions.Replace(sSQL, "$0$", DataTypeFunctions.gsCStr(lUserDataViewID), True)
          sSQL = StringFunctions.Replace(sSQL, "$1$", sDataView, True)
          sSQL = StringFunctions.Replace(sSQL, "$2$", sFieldName, True)
          DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
      Next
      gbSaveUserDataViewFields = True

    Catch ex As Exception
      oClientInfo.LogSysEvent("gbSaveUserDataViewFields: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Creates an empty user view with only a description and returns its new ID, or 0 after a logged
  ''' exception.
  ''' </summary>
  Public Shared Function glCreateUserDataView(oClientInfo As Sys.Data.ClientInfo, sDataViewDesc As String) As Integer
    Dim sSQL As String
    Dim lID As Integer
    Try
      lID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViews")
      sSQL = "INSERT tsUserDataViews (UserDataViewID,UserDataViewDesc) " &
             "VALUES ($1$,$2$)"
      sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(lID), True)
      sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sDataViewDesc), True)
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
      glCreateUserDataView = lID
    Catch ex As Exception
      oClientInfo.LogSysEvent("glCreateUserDataView: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Deletes a user view. Clauses, joins and tables are removed first and the header row last.
  ''' Returns True unless one of the statements throws, in which case the deletes already run stay
  ''' done.
  ''' </summary>
  Public Shared Function gbDeleteUserDataView(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer) As Boolean
    Dim sSQL As String
    Try
      Dim sID As String = DataTypeFunctions.gsCStr(lUserDataViewID)
      sSQL = "DELETE tsUserDataViewClauses " & _
            " WHERE UserDataViewID=" & sID
      DataMethods2.glDBExecute(oClientInfo, sSQL)
      sSQL = "DELETE tsUserDataViewReferences " & _
            " WHERE UserDataViewID=" & sID
      DataMethods2.glDBExecute(oClientInfo, sSQL)
      sSQL = "DELETE tsUserDataViewTables " & _
            " WHERE UserDataViewID=" & sID
      DataMethods2.glDBExecute(oClientInfo, sSQL)
      sSQL = "DELETE tsUserDataViews " & _
            " WHERE UserDataViewID=" & sID
      DataMethods2.glDBExecute(oClientInfo, sSQL)
      gbDeleteUserDataView = True
    Catch ex As Exception
      oClientInfo.LogSysEvent("gbDeleteUserDataView: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Copies a user view under a new description and returns the new ID. The header row is copied
  ''' with OrderField, DataViewState and AdditionalClause, then tables, joins, field usage and
  ''' clauses are copied. Each clause gets a new ID. Returns 0 if the source does not exist or a
  ''' step throws, and in the second case the rows copied so far remain.
  ''' </summary>
  Public Shared Function glCopyUserDataView(oClientInfo As Sys.Data.ClientInfo, lUserDataViewIDFrom As Integer, sDataViewDesc As String) As Integer
    Dim oRs As Data.Recordset
    Dim sWhere As String
    Dim lToUserDataViewID As Integer
    Dim lUserDataViewClauseID As Integer
    Dim sSQL As String

    Try
      sWhere = " UserDataViewID=" & DataTypeFunctions.gsCStr(lUserDataViewIDFrom)
      ' The new ID is drawn before the source is checked, so it is consumed even when the source
      ' is missing.
      lToUserDataViewID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViews")

      sSQL = "SELECT * FROM tsUserDataViews WHERE " & sWhere
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      If oRs.EOF Then Exit Function

      sSQL = "INSERT tsUserDataViews (UserDataViewID,UserDataViewDesc,OrderField,DataViewState,AdditionalClause)  " &
             "VALUES ( " & DataTypeFunctions.gsCStr(lToUserDataViewID) & "," &
             DataTools.gsStr2Sql(sDataViewDesc) & "," &
             DataTools.gsStr2Sql(IIf(DataTypeFunctions.IsDBNull(oRs.Fields("OrderField").sValue), "", oRs.Fields("OrderField").sValue)) & "," &
             DataTypeFunctions.gsCStr(oRs.Fields("DataViewState").Value) & "," &
             DataTools.gsStr2Sql(IIf(DataTypeFunctions.IsDBNull(oRs.Fields("AdditionalClause").sValue), "", oRs.Fields("AdditionalClause").sValue)) & " )"
      ' The recordset is closed before the insert runs, and the same variable is reused for each
      ' following table.
      oRs.Close()
      DataMethods2.glDBExecute(oClientInfo, sSQL)

      sSQL = "SELECT * FROM tsUserDataViewTables WHERE " & sWhere
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      Do While Not oRs.EOF
        sSQL = "INSERT tsUserDataViewTables (UserDataViewID,DataViewName)  " &
               "VALUES ( " & DataTypeFunctions.gsCStr(lToUserDataViewID) & "," &
               DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & " )"
        DataMethods2.glDBExecute(oClientInfo, sSQL)
        oRs.MoveNext()
      Loop
      oRs.Close()

      sSQL = "SELECT * FROM tsUserDataViewReferences WHERE " & sWhere
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      Do While Not oRs.EOF
        sSQL = "INSERT tsUserDataViewReferences " &
               "(UserDataViewID,DataViewName, ReferenceViewName, JoinType)  " &
               "VALUES ( " & DataTypeFunctions.gsCStr(lToUserDataViewID) & "," &
               DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & "," &
               DataTools.gsStr2Sql(oRs.Fields("ReferenceViewName").sValue) & "," &
               oRs.Fields("JoinType").sValue & " )"
        ' The cursor can advance before executing because the statement text was already built
        ' from the current row.
        oRs.MoveNext()
        DataMethods2.glDBExecute(oClientInfo, sSQL)
      Loop
      oRs.Close()

      sSQL = "SELECT * FROM tsUserDataViewFieldUsage WHERE " & sWhere
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      Do While Not oRs.EOF
        sSQL = "INSERT tsUserDataViewFieldUsage " & _
               "(UserDataViewID,DataViewName,FieldName)  " &
               "VALUES ( " & DataTypeFunctions.gsCStr(lToUserDataViewID) & "," &
               DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & "," &
               DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue) & " )"
        DataMethods2.glDBExecute(oClientInfo, sSQL)
        oRs.MoveNext()
      Loop
      oRs.Close()

      sSQL = "SELECT * FROM tsUserDataViewClauses WHERE " & sWhere
      oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
      Do While Not oRs.EOF
        ' Every copied clause draws its own ID from RecordID, so the copy does not collide with
        ' the source clauses.
        lUserDataViewClauseID = RecordID.glGetNextRecordID(oClientInfo, "tsUserDataViewClauses")
        sSQL = "INSERT tsUserDataViewClauses (UserDataViewClauseID,UserDataViewID," &
               "DataViewName,FieldName,ClauseType,CompareType,CompareValue,CompareValue2,AllowNull) " &
               " VALUES ( " & DataTypeFunctions.gsCStr(lUserDataViewClauseID) & "," &
               DataTypeFunctions.gsCStr(lToUserDataViewID) & "," &
               DataTools.gsStr2Sql(oRs.Fields("DataViewName").sValue) & "," &
               DataTools.gsStr2Sql(oRs.Fields("FieldName").sValue) & "," &
               oRs.Fields("ClauseType").sValue & "," &
               oRs.Fields("CompareType").sValue & "," &
               DataTools.gsStr2Sql(oRs.Fields("CompareValue").sValue) & "," &
               DataTools.gsStr2Sql(oRs.Fields("CompareValue2").sValue) & "," &
               oRs.Fields("AllowNull").lValue & ")"
        DataMethods2.glDBExecute(oClientInfo, sSQL)
        oRs.MoveNext()
      Loop
      oRs.Close()

      glCopyUserDataView = lToUserDataViewID

    Catch ex As Exception
      oClientInfo.LogSysEvent("glCopyUserDataView: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Removes one view from a user view, together with the joins in which it appears on either side.
  ''' Returns False when the name is blank.
  ''' </summary>
  Public Shared Function gbDelUserDataViewTable(oClientInfo As Sys.Data.ClientInfo, lUserDataViewID As Integer, sTableName As String) As Boolean
    Dim sWhere As String
    Dim sSQL As String

    Try
      If sTableName = "" Then Exit Function

      ' Quotes are removed before the name is placed between literal quotes.
      sTableName = StringFunctions.Replace(sTableName, "'", "", True)
      sWhere = " UserDataViewID = " & lUserDataViewID &
            " AND DataViewName ='" & sTableName & "'"

      sSQL = "DELETE tsUserDataViewTables WHERE " & sWhere
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

      sSQL = "DELETE tsUserDataViewReferences" & _
           " WHERE UserDataViewID=@UserDataViewID AND (DataViewName='" & sTableName & "'" & _
           " OR ReferenceViewName='" & sTableName & "')"
      ' Here the view ID is passed as a query parameter through QueryParams, while the view name
      ' is still part of the SQL text.
      DataMethods2.glDBExecutePQ(oClientInfo, sSQL, New QueryParams("UserDataViewID", lUserDataViewID), Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

      ' These deletes on tsDataViewFieldsUsage are keyed on DataViewName alone, with no
      ' UserDataViewID condition.
      sSQL = "DELETE tsDataViewFieldsUsage WHERE DataViewName='" & sTableName & "'"
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

      sSQL = "DELETE tsDataViewFieldsUsage WHERE DataViewName='" & sTableName & "'"
      DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

      gbDelUserDataViewTable = True

    Catch ex As Exception
      oClientInfo.LogSysEvent("gbDelUserDataViewTable: " & StringFunctions.vbCrLf & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Deletes every user view that no configured place refers to. tsDataViewDeleteUnused lists
  ''' (TableName, FieldName) pairs that may hold a user view ID. A view is kept if any of those
  ''' fields equals its ID. Example: with one config row (T, F), view 12 is kept if T has a row with
  ''' F = 12. The function stops at the first failed delete, setting sMsg to "Error;&lt;ID&gt;" and
  ''' returning False. It has no Try block, so exceptions reach the caller.
  ''' </summary>
  Public Shared Function bDeleteUnused(oClientInfo As Sys.Data.ClientInfo, Optional ByRef sMsg As String = "") As Boolean
    Dim oRs As Data.Recordset
    Dim oRsDel As Data.Recordset
    Dim bHasRef As Boolean
    Dim sField As String
    Dim sTable As String

    ' The config list is loaded once and rewound for each user view. This needs a recordset that
    ' supports MoveFirst.
    oRsDel = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsDataViewDeleteUnused", "", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
    oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsUserDataviews", "", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

    Do While Not oRs.EOF
      bHasRef = False
      oRsDel.MoveFirst()
      Do While Not oRsDel.EOF
        sTable = oRsDel.Item("TableName").sValue
        sField = oRsDel.Item("FieldName").sValue
        ' Every config entry is checked even after a reference is found. The result is the same,
        ' since one match is enough to keep the view.
        If DataMethods.gbDBExists(oClientInfo, sField, sTable, sField & " = " & oRs.Item("UserDataViewID").lValue, Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
          bHasRef = True
        End If
        oRsDel.MoveNext()
      Loop
      If Not bHasRef Then
        ' gbDeleteUserDataView returns False only after one of its deletes threw.
        If Not DataViewTools.gbDeleteUserDataView(oClientInfo, oRs.Item("UserDataViewID").lValue) Then
          oClientInfo.LogSysEvent("Löschen:" & oRs.Item("UserDataViewID").lValue)
          sMsg = "Error;" & oRs.Item("UserDataViewID").lValue
          Return False
        End If
      End If
      oRs.MoveNext()
    Loop
    Return True
  End Function

End Class
