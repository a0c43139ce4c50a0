Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions

''' <summary>
''' Shared helpers that render HTML for ASP pages: select boxes filled from configured data combos
''' or delimited lists, entity and option buttons with their context menus, and the
''' semicolon-separated value and description strings those menus and combos are built from.
''' </summary>
Public Class AspCombo

#Region "DataCombo load and build"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Backend sub for creating select control content with Selectlist
	''' </summary>
	''' <param name="oClientInfo">Clientcontext</param>
	''' <param name="sCtlName">Controlname with in .ASP</param>
	''' <param name="sDataCombo">DataCombo from DB</param>
	''' <param name="sCtlTags">Additional tags for this control (in .ASP)</param>
	''' <param name="sParams">Parameters for the sourcequery combos</param>
	''' <param name="sValue">Actual value of the select box (in .ASP)</param>
	''' <param name="bNullEntry">Adds a null entre in the combo</param>
	''' <returns>completes the selection string</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, Optional ByVal sCtlTags As String = "", Optional ByVal sParams As String = "", Optional ByVal sValue As String = "", Optional ByVal bNullEntry As Boolean = False) As String
		' Each gsWriteDataCombo overload converts Int32 arguments with CStr or fills the next
		' missing argument with an empty string, then forwards. Every chain ends in the
		' thirteen-argument version, which does all the work.
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal lValue As Int32, Optional ByVal bNullEntry As Boolean = False) As String
		' Lets callers pass the current value as a number. It is compared as text later, so 7
		' becomes "7" and selects the option whose field 0 reads "7".
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, CStr(lValue), bNullEntry, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal lParam As Int32, ByVal lValue As Int32, Optional ByVal bNullEntry As Boolean = False) As String
		' A single numeric parameter becomes the whole sParams string, so it can only fill the $P1
		' placeholder of the source query.
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, CStr(lParam), CStr(lValue), bNullEntry, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal lParam As Int32, ByVal sValue As String, Optional ByVal bNullEntry As Boolean = False) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, CStr(lParam), sValue, bNullEntry, "")
	End Function


	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, sNullEntry, "")
	End Function


	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String, ByVal sOptionTags As String) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, sNullEntry, sOptionTags, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String, ByVal sOptionTags As String, ByVal sLanguage As String) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, sNullEntry, sOptionTags, sLanguage, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String, ByVal sOptionTags As String, ByVal sLanguage As String, ByVal sCategory As String) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, sNullEntry, sOptionTags, sLanguage, sCategory, "")
	End Function

	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String, ByVal sOptionTags As String, ByVal sLanguage As String, ByVal sCategory As String, ByVal sNullData As String) As String
		Return gsWriteDataCombo(oClientInfo, sCtlName, sDataCombo, sCtlTags, sParams, sValue, bNullEntry, sNullEntry, sOptionTags, sLanguage, sCategory, sNullData, "")
	End Function

	''' <summary>
	''' Returns a complete SELECT element, or "" when the combo is not configured. The steps run in
	''' order: fetch the tsDataCombo row, rewrite the SQL (placeholders, probe columns, system
	''' event, permission and extra clauses), run it, optionally translate and re-sort, then emit
	''' one OPTION per row the user is allowed to see. Field 0 of each row is the option value and
	''' field 1 is the label.
	''' </summary>
	Public Shared Function gsWriteDataCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sDataCombo As String, ByVal sCtlTags As String, ByVal sParams As String, ByVal sValue As String, ByVal bNullEntry As Boolean, ByVal sNullEntry As String, ByVal sOptionTags As String, ByVal sLanguage As String, ByVal sCategory As String, ByVal sNullData As String, ByVal sAddClause As String) As String
		' sCtlname : Name of returned control, usually Cboxxxx
		' sCtlTags additional tags for control. (to be put inside SELECT tag) Warning: If a language needs to be set that has to be in here
		' sParams: Parameter about the actual data combo (if necessary)
		' sValue: Initial value of Select

		Dim sOptionValue As String
		Dim iAnz As Int32
		Dim bIsMac As Boolean

		Dim bIsEmpl As Boolean
		Dim bModuleFields As Boolean
		Dim aField As Sys.Data.Field
		Dim aField2 As Sys.Data.Field

		Dim sReturn As String
		Dim oFastString As Sys.Tools.FastString
		Dim rsCombo As Sys.Data.Recordset
		Dim sSorteintrag As String
		Dim sInactiveField As String = ""
		Dim iSortType As Int32
		Dim iDataSource As wfEnumDataSources
		Dim iTranslateDesc As Int32
		Dim sSourceQuery As String
		Dim sQueryCount As String
		Dim sPermissionEntity As String
		Dim aParams As String()
		Dim asInactive As String()
		Dim lCounter As Int32
		Dim bUseSysEvent As Boolean
		Dim sWhere As String
		Dim lPos As Int32
		Dim bNoEditions As Boolean
		Dim objectProperties As Sys.Tools.DynamicObject

		' Only used near the end, where inactive entries on these clients get a translated
		' "inaktiv" prefix in their label.
		bIsMac = Main.Tools.gbIsMac(oClientInfo)
		sReturn = ""

		' Get SQL statement for combo
		sSourceQuery = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SourceQuery", "tsDataCombo", "DataComboName=" & gs2Sql(sDataCombo), "", wfEnumDataSources.wfDataSourceData)

		' No SourceQuery means the combo name is unknown. The event is logged and control jumps to
		' EndSub, so the caller receives an empty string instead of HTML.
		If sSourceQuery = "" Then
			oClientInfo.LogSysEvent(vbCrLf & "Illegal DataComboName: """ & sDataCombo & """ at sCtlName: " & sCtlName & vbCrLf & "May be you've forgotten the <SRC>DataComboName</SRC> in the .XML that matches the SourceQuery-field in the DB for this DataCombo?")
			GoTo EndSub
		End If

		' A leading "$" marks a built-in list. The rest of the text names the list, and the SQL
		' rewriting below is skipped entirely.
		If Left(sSourceQuery, 1) = "$" Then
			' DataCombo is built-in list

			rsCombo = Main.DataCombo.grsDataComboList(oClientInfo, Mid(sSourceQuery, 2))

			' Built-in lists still honour InActiveField and SortType from their tsDataCombo row.
			' iTranslateDesc and iDataSource keep their default 0, so the translation branch
			' further down is not taken for them.
			sInactiveField = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "InActiveField", "tsDataCombo", "DataComboName=" & gs2Sql(sDataCombo), "", wfEnumDataSources.wfDataSourceData)
			iSortType = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SortType", "tsDataCombo", "DataComboName=" & gs2Sql(sDataCombo), 0, wfEnumDataSources.wfDataSourceData)

		Else
			' rsCombo first holds the single configuration row of the combo. It is reassigned to
			' the probe query and later to the real data, so the configuration values must be
			' copied out before that.
			rsCombo = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "DataSource,SortType,TranslateDesc,PermissionEntity,InActiveField,UseSysEvent", "tsDataCombo", "DataComboName=" & DataTools.gsStr2Sql(sDataCombo), "", "", wfEnumDataSources.wfDataSourceData)
			' A source query exists but the configuration row was not found. The event is logged
			' and "" is returned through EndSub.
			If rsCombo.EOF Then
				oClientInfo.LogSysEvent(vbCrLf & "Illegal DataComboName: """ & sDataCombo & """ at sCtlName: " & sCtlName & vbCrLf & "May be the SourceQuery doesn't return values?")
				GoTo EndSub
			End If

			' These six settings drive everything below: DataSource, TranslateDesc (0 = none, 2 =
			' user language with category, other = plain translation), SortType (1 = re-sort after
			' relabelling), PermissionEntity, InActiveField and UseSysEvent.
			iDataSource = CType(rsCombo.Item("DataSource").lValue, wfEnumDataSources)
			iTranslateDesc = rsCombo.Item("TranslateDesc").lValue
			iSortType = rsCombo.Item("SortType").lValue
			sPermissionEntity = rsCombo.Item("PermissionEntity").sValue
			sInactiveField = rsCombo.Item("InActiveField").sValue
			bUseSysEvent = rsCombo.Item("UseSysEvent").bValue

			' Add params
			sSourceQuery = Replace(sSourceQuery, "$1", CStr(oClientInfo.oClientProperties.lDivisionNr), True)
			' $1 has already been replaced by the division number. Here sParams is split on ";"
			' and each piece replaces its positional token, so "5;abc" turns $P1 into 5 and $P2
			' into abc.
			If sParams <> "" Then
				aParams = Split(sParams, ";")
				iAnz = UBound(aParams)
				For lCounter = 0 To iAnz
					sSourceQuery = Replace(sSourceQuery, "$P" & CStr(lCounter + 1), aParams(lCounter), True)
				Next
			Else
				' Without parameters, a query that needs $P1 is swapped for a statement that
				' returns no rows. The combo then renders with no data options instead of running
				' a query with an unresolved token.
				If InStr(-1, sSourceQuery, "$P1", True) > 0 Then sSourceQuery = "SELECT 1 WHERE 1=2" ' Damit die Combo nicht mehrfach aufgerufen wird und dann abstürzt
			End If


			' Replace Database-Constants
			sSourceQuery = Replace(sSourceQuery, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase(False), True)
			' The constants are substituted after the parameters, so a parameter value that
			' contains $User$, $Division$ or $Language$ is expanded as well.
			sSourceQuery = Replace(sSourceQuery, "$User$", oClientInfo.oClientProperties.sCurrentUser, True)
			sSourceQuery = Replace(sSourceQuery, "$Division$", CStr(oClientInfo.oClientProperties.lDivisionNr), True)
			sSourceQuery = Replace(sSourceQuery, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage, True)


			' Add Licensing for UseSysDef
			If iDataSource = wfEnumDataSources.wfDataSourceData Then

				' Only queries on the data source are probed. For other sources bModuleFields
				' stays False and the module permission check in the output loop is skipped.
				aField = Nothing
				aField2 = Nothing

				' Ermitteln, ob Datenquelle Modulbezug enthält, ModuleID und PartnerID sind reservierte Variablen, die in der UseSysDef mit dem Pseudocode ~ aufgenommen werden können
				sQueryCount = Replace(sSourceQuery, " FROM ", ",* FROM ", False)			' Hack!! Otherwise replacing " FROM" in data within the sql will not work
				sQueryCount = Replace(sQueryCount, "_FROM ", " FROM ", False)

				' The probe must return no rows, only its column list. "1=2" is attached with
				' WHERE, or with AND when the query already contains "where".
				If InStr(-1, sSourceQuery, "where", False) = 0 Then
					sWhere = " WHERE 1=2 "
				Else
					sWhere = " AND 1=2 "
				End If
				' An existing ORDER BY is cut off before the false condition is appended. Left up
				' to lPos keeps the space before "Order", so "...WHERE x=1 Order By Name" becomes
				' "...WHERE x=1 " followed by " AND 1=2 ".
				lPos = InStr(-1, sQueryCount, " Order By ", False)
				If lPos > 0 Then sQueryCount = Left(sQueryCount, lPos)
				sQueryCount = sQueryCount & sWhere

				' Runs the probe only to inspect its field collection. The recordset is closed
				' right after the ModuleID and PartnerID lookups.
				rsCombo = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQueryCount, iDataSource)

				' A column that is missing leaves its field variable at Nothing, because any error
				' from Item is swallowed. Module fields count as present only when both ModuleID
				' and PartnerID were found.
				Try
					aField = rsCombo.Item("ModuleID")
					aField2 = rsCombo.Item("PartnerID")
				Catch
				End Try

				If Not aField Is Nothing And Not aField2 Is Nothing Then
					bModuleFields = True
				End If
				rsCombo.Close()

				' The literal '*' column is added after the query's own columns. When the source
				' selects exactly two columns, it becomes field index 2, which the output loop
				' passes to the edition check. ModuleID and PartnerID are added so
				' gbModulePermission can read them per row.
				If bModuleFields Then
					sSourceQuery = Replace(sSourceQuery, " FROM ", ",'*' AS wfSysEdition,ModuleID,PartnerID FROM ", False)
				Else
					sSourceQuery = Replace(sSourceQuery, " FROM ", ",'*' AS wfSysEdition FROM ", False)
				End If

				' Restores the "_FROM " markers now that the column insertion is done.
				sSourceQuery = Replace(sSourceQuery, "_FROM ", " FROM ", False)
			End If


			' Add attribute for inactive entries
			If Not sInactiveField = "" Then
				' Adds the inactive-flag column (and another '*' column) to the select list, so
				' the loops below can read it by name from each row.
				sSourceQuery = Replace(sSourceQuery, " FROM ", ",'*' AS wfSysEdition2," & sInactiveField & " FROM ", False)
			End If

			' calling sub system event
			If bUseSysEvent Then
				' Object for properties, instance of any altered value in a class
				objectProperties = New Sys.Tools.DynamicObject()

				' When UseSysEvent is set, the query, clause, permission entity, parameters and
				' data source are exposed to a before-event handler under these property names.
				objectProperties.Prop("DataCombo") = sDataCombo
				objectProperties.Prop("AddClause") = sAddClause
				objectProperties.Prop("PermissionEntity") = sPermissionEntity
				objectProperties.Prop("Qry") = sSourceQuery
				objectProperties.Prop("Params") = sParams
				objectProperties.Prop("DataSource") = iDataSource

				' Only when the event call returns True are the handler's values read back. Params
				' and DataCombo are passed in but not read back, so changing them in the handler
				' has no effect here.
				If Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspCombo", "gsWriteDataCombo", sDataCombo, objectProperties) Then

					sAddClause = objectProperties.sProp("AddClause", "")
					sPermissionEntity = objectProperties.sProp("PermissionEntity", "")
					sSourceQuery = objectProperties.sProp("Qry", "")
					iDataSource = CType(objectProperties.lProp("DataSource", 0), wfEnumDataSources)
				End If
			End If


			' Insert permission clause, when query contains 'where'
			If sPermissionEntity <> "" Then

				' The entity permission clause restricts rows to what the user may see. An empty
				' clause leaves the query unchanged.
				sWhere = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, sPermissionEntity, "")
				If sWhere <> "" Then
					If InStr(-1, sSourceQuery, "where", False) = 0 Then
						sWhere = " WHERE " & sWhere
					Else
						sWhere = " AND " & sWhere
					End If

					' The clause has to come before any ORDER BY, so it is inserted by replacing
					' "order by" with the clause plus " ORDER BY "; without an ORDER BY it is
					' simply appended.
					If InStr(-1, sSourceQuery, "order by", False) = 0 Then
						sSourceQuery = sSourceQuery & sWhere
					Else
						sSourceQuery = Replace(sSourceQuery, "order by", sWhere & " ORDER BY ", False)
					End If

				End If
			End If

			' Insert additional clause, when query contains 'where'
			If sAddClause <> "" Then
				' The caller's extra clause is wrapped in parentheses so an OR inside it cannot
				' escape the permission clause. It is placed the same way as the permission
				' clause, before "order by" or at the end.
				If InStr(-1, sSourceQuery, "where", False) = 0 Then
					sAddClause = " WHERE (" & sAddClause & ") "
				Else
					sAddClause = " AND (" & sAddClause & ") "
				End If

				If InStr(-1, sSourceQuery, "order by", False) = 0 Then
					sSourceQuery = sSourceQuery & sAddClause
				Else
					sSourceQuery = Replace(sSourceQuery, "order by", sAddClause & " ORDER BY ", False)
				End If
			End If

			' Create Recordset based on sourcequery of DataCombo
			rsCombo = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSourceQuery, iDataSource)
		End If


		' A qualified inactive field such as "t.Inactive" is reduced to "Inactive", because the
		' recordset exposes columns without the table prefix. Only the part after the first dot is
		' kept.
		If InStr(-1, sInactiveField, ".", True) > 0 Then
			asInactive = Split(sInactiveField, ".")
			sInactiveField = asInactive(1)
		End If


		' datacombo with item translation 0 ==> do not translate
		If iTranslateDesc <> 0 Then

			' translate all items from combobox
			While Not rsCombo.EOF
				' Field 1 is the label column. Each label is translated in place in the recordset
				' before any sorting happens.
				sSorteintrag = rsCombo.Fields(1).sValue

				' An explicit sLanguage wins. Otherwise TranslateDesc 2 uses the user-language
				' dictionary with sCategory, and any other non-zero value uses the plain
				' translation.
				If sLanguage <> "" Then
					sSorteintrag = Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sSorteintrag, sLanguage, sCategory)
				Else

					If iTranslateDesc = 2 Then
						sSorteintrag = Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sSorteintrag, "", sCategory)
					Else
						sSorteintrag = Main.Dictionary.gsTranslate(oClientInfo, sSorteintrag)
					End If
				End If

				If sInactiveField <> "" Then

					' inactiveField handling
					If rsCombo.Item(sInactiveField).bValue Then
						' Inactive rows get a "zzz" prefix so a re-sort on the label puts them
						' after the active ones. The output loop removes these three characters
						' again with Mid(..., 4).
						sSorteintrag = "zzz" & sSorteintrag
					End If
				End If

				' The changed label is written back into the recordset, so the later re-sort and
				' the output loop both see it.
				rsCombo.Fields(1).Value = sSorteintrag
				rsCombo.MoveNext()
			End While

			' The cursor is rewound because the translation loop has consumed the recordset and
			' the output loop must start from the first row.
			rsCombo.MoveFirst()

			' allways sorting after translation
			If iSortType = 1 Then
				' Sorting happens after translation, so SortType 1 orders by the translated (and
				' possibly "zzz"-prefixed) labels rather than by the source text.
				DataTools.gbReOrderRs(rsCombo, 1)
			End If


		Else
			' datacombo without item translation 
			If sInactiveField <> "" Then

				' To sort behind active entries
				bNoEditions = False

				' Without translation, only inactive rows are touched, by prefixing "zzz" to their
				' label. bNoEditions records whether at least one row was changed.
				While Not rsCombo.EOF

					If rsCombo.Item(sInactiveField).bValue Then
						rsCombo.Fields(1).Value = "zzz" & rsCombo.Fields(1).sValue
						bNoEditions = True
					End If

					rsCombo.MoveNext()
				End While

				rsCombo.MoveFirst()

				' The re-sort is skipped when no row was inactive, because the query's own order
				' is then still valid.
				If bNoEditions And iSortType = 1 Then
					DataTools.gbReOrderRs(rsCombo, 1)
				End If

			End If

		End If

		' FastString collects the whole SELECT element and is turned into the return value at the
		' end.
		oFastString = New Sys.Tools.FastString

		' build select header with events 
		oFastString.bAppend("<SELECT ID=""" & sCtlName & """ NAME=""" & sCtlName & """ " & sCtlTags & " >" & vbCrLf)

		' The optional null entry comes first. Its value is sNullData and its label is sNullEntry
		' with angle brackets escaped, so an empty sNullEntry gives a blank first option.
		If bNullEntry Then
			If sNullEntry <> "" Then
				sNullEntry = Replace(sNullEntry, "<", "&lt;", True)
				sNullEntry = Replace(sNullEntry, ">", "&gt;", True)
			End If

			oFastString.bAppend("   <OPTION " & sOptionTags & " VALUE=""" & sNullData & """ >" & sNullEntry & "</OPTION>" & vbCrLf)
		End If

		' These are resolved once, before the row loop. sLangInactive is only used for the label
		' prefix and bDisableCombos only for inactive rows.
		Dim bDisableCombos As Boolean = False
		Dim sDisableCombos As String
		Dim sStyleGrey As String = ""
		Dim sLangInactive As String = Main.Dictionary.gsTranslate(oClientInfo, "inaktiv")

		' The general property BaseData_DisableInactiveComboValues is only consulted when a
		' current database is set. When it is true, inactive options also get disabled="disabled"
		' and cannot be chosen.
		If Not oClientInfo.oClientProperties.sCurrentDatabase(False) = "" Then
			sDisableCombos = Main.GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "BaseData_DisableInactiveComboValues", 0)
			If sDisableCombos.bIsNotNullOrEmpty() Then
				bDisableCombos = Tools.DataTypeFunctions.gbCBool(sDisableCombos)
			End If
		End If
		If bDisableCombos Then sStyleGrey = " disabled=""disabled"" "

		' Output loop. Each row passes the edition check and then the module check before an
		' OPTION is written, and the value, selection, inactive styling and label are added in
		' that order.
		While Not rsCombo.EOF

			' Field 2 holds the edition requirement when the query returns more than two columns.
			' A column named DBEdition is checked against database editions; any other field 2
			' value is checked against the user's editions.
			If rsCombo.Fields.Count() > 2 Then
				If rsCombo.Fields(2).Name = "DBEdition" Then
					' DBEdition kann auch Sonderzeichen enthalten, die der UserEditions-Check nicht parsen kann
					bIsEmpl = Permissions.Editions.gbCheckDBEditions(oClientInfo, rsCombo.Fields(2).sValue)
				Else
					bIsEmpl = Permissions.Editions.gbCheckUserEditions(oClientInfo, rsCombo.Fields(2).sValue) ' Edition wird gecheckt
				End If
			Else
				bIsEmpl = True
			End If

			' Checking addin
			If bIsEmpl And bModuleFields Then
				' When the probe found ModuleID and PartnerID, a row is also hidden if the user
				' lacks permission for that add-in module.
				bIsEmpl = Permissions.AddInModules.gbModulePermission(oClientInfo, rsCombo.Item("PartnerID").sValue, rsCombo.Item("ModuleID").sValue, "")
			End If


			' System right (Permission) to show this entry?
			If bIsEmpl Then

				' Field 0 is the option value. Double quotes become &quot; because the value is
				' written inside a double-quoted VALUE attribute.
				sOptionValue = rsCombo.Fields(0).sValue

				' Anführungszeichen escapen, sonst funktioniert die Combo nicht
				sOptionValue = Replace(sOptionValue, """", "&quot;", True)
				oFastString.bAppend("   <OPTION " & sOptionTags & " VALUE=""" & sOptionValue & """")
				' Selection compares sValue with the unescaped field 0 in upper case, so "abc"
				' selects "ABC". An empty sValue selects nothing, and several matching rows would
				' each get SELECTED.
				If Not sValue = "" Then
					If UCase(sValue) = UCase(rsCombo.Fields(0).sValue) Then
						oFastString.bAppend(" SELECTED ")
					End If
				End If

				' The label is read again here because the translation and inactive loops above
				' may have rewritten field 1.
				sSorteintrag = rsCombo.Fields(1).sValue

				' An inactive row is greyed out and optionally disabled. Mid(…, 4) drops the "zzz"
				' prefix added earlier, so "zzzOld" is shown as "Old".
				If sInactiveField <> "" Then
					If rsCombo.Item(sInactiveField).bValue Then

						oFastString.bAppend(" style=""color:#d0d0d0"" " & sStyleGrey)
						sSorteintrag = Mid(sSorteintrag, 4)

						' On these clients the grey colour is backed up by a text marker, so "Old"
						' is shown as "(<translated inaktiv>) Old".
						If bIsMac Then sSorteintrag = "(" & sLangInactive & ") " & sSorteintrag

					End If
				End If

				' Labels are HTML-escaped for angle brackets only. Quotes are left alone because
				' the label is element text, not an attribute.
				sSorteintrag = Replace(sSorteintrag, "<", "&lt;", True)
				sSorteintrag = Replace(sSorteintrag, ">", "&gt;", True)

				oFastString.bAppend(" >" & sSorteintrag & "</OPTION>" & vbCrLf)
			End If

			rsCombo.MoveNext()
		End While

		' build select footer
		oFastString.bAppend("</SELECT>" & vbCrLf)

		' free all object and memory
		rsCombo.Close()
		' The data recordset is closed only on the success path. The early exits jump past this
		' point before any data query has run.
		rsCombo = Nothing

		' sReturn stays "" unless this line is reached, which is how unknown or broken combos
		' produce no markup.
		sReturn = oFastString.sString

' Both configuration errors jump here, which makes them return "".
EndSub:
		Return sReturn

	End Function

#End Region

#Region "ListCombo"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' creates ListCombo in options
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo,
											ByVal sCtlName As String,
											ByVal sValues As String,
											ByVal sDesc As String,
											Optional ByVal sCtlTags As String = "",
											Optional ByVal sValue As String = "",
											Optional ByVal sDelimiter As String = ";") As String

		' The gsWriteListCombo overloads add sOptionTags, sLanguage, sCategory, bNoTranslate and
		' sEntryEditions one at a time as "" or False, ending in the twelve-argument version.
		Return gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, sValue, sDelimiter, "")
	End Function

	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo,
										   ByVal sCtlName As String,
										   ByVal sValues As String,
										   ByVal sDesc As String,
										   ByVal sCtlTags As String,
										   ByVal sValue As String,
										   ByVal sDelimiter As String,
										   ByVal sOptionTags As String) As String

		Return gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, sValue, sDelimiter, sOptionTags, "")
	End Function

	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo,
											ByVal sCtlName As String,
											ByVal sValues As String,
											ByVal sDesc As String,
											ByVal sCtlTags As String,
											ByVal sValue As String,
											ByVal sDelimiter As String,
											ByVal sOptionTags As String,
											ByVal sLanguage As String) As String

		Return gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, sValue, sDelimiter, sOptionTags, sLanguage, "")
	End Function

	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo,
											ByVal sCtlName As String,
											ByVal sValues As String,
											ByVal sDesc As String,
											ByVal sCtlTags As String,
											ByVal sValue As String,
											ByVal sDelimiter As String,
											ByVal sOptionTags As String,
											ByVal sLanguage As String,
											ByVal sCategory As String) As String

		Return gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, sValue, sDelimiter, sOptionTags, sLanguage, sCategory, False)
	End Function

	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo,
											ByVal sCtlName As String,
											ByVal sValues As String,
											ByVal sDesc As String,
											ByVal sCtlTags As String,
											ByVal sValue As String,
											ByVal sDelimiter As String,
											ByVal sOptionTags As String,
											ByVal sLanguage As String,
											ByVal sCategory As String,
											ByVal bNoTranslate As Boolean) As String

		Return gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, sValue, sDelimiter, sOptionTags, sLanguage, sCategory, bNoTranslate, "")
	End Function

	''' <summary>
	''' Builds a SELECT from two parallel delimited strings: sValues supplies the option values and
	''' sDesc the labels at the same positions. sEntryEditions is a ";"-list of edition requirements
	''' per entry, and an empty requirement means the entry is always shown.
	''' </summary>
	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sValues As String, ByVal sDesc As String, ByVal sCtlTags As String, ByVal sValue As String, ByVal sDelimiter As String, ByVal sOptionTags As String, ByVal sLanguage As String, ByVal sCategory As String, ByVal bNoTranslate As Boolean, ByVal sEntryEditions As String) As String
		Dim sLabel As String
		Dim asValues() As String
		Dim asDesc() As String
		Dim asEditions() As String
		Dim bIsEmpl As Boolean
		Dim lCounter As Int32
		Dim iAnz As Int32
		Dim sReturn As String
		Dim sEdition As String


		' An empty delimiter falls back to ";". sEntryEditions is always split on ";", whatever
		' delimiter the values use.
		If sDelimiter = "" Then sDelimiter = ";"

		asValues = Split(sValues, sDelimiter)
		asDesc = Split(sDesc, sDelimiter)

		' Labels are translated as a whole array, with the user-language dictionary when sLanguage
		' is given. bNoTranslate skips translation for labels that are already final.
		If Not bNoTranslate Then
			If Not sLanguage = "" Then
				Main.Dictionary.gbTranslateUserLanguageArray(oClientInfo, asDesc, sLanguage, sCategory)
			Else
				Main.Dictionary.gbTranslateArray(oClientInfo, asDesc)
			End If
		End If

		' The editions string is padded with one ";" per value, so asEditions always has at least
		' as many elements as asValues. For example, "A;B" with three values becomes "A;B;;;",
		' which splits into A, B and three empty entries that pass unchecked.
		sEntryEditions = sEntryEditions & New String(";"c, asValues.Length)

		asEditions = Split(sEntryEditions, ";")

		' build select header 
		sReturn = "<SELECT ID=""" & sCtlName & """ NAME=""" & sCtlName & """ " & sCtlTags & " >" & vbCrLf

		iAnz = UBound(asValues)
		For lCounter = 0 To iAnz
			' Each entry starts out visible and is hidden only if it has a non-empty edition that
			' the user's editions fail.
			bIsEmpl = True
			sEdition = asEditions(lCounter)
			If Not sEdition = "" Then bIsEmpl = Permissions.Editions.gbCheckUserEditions(oClientInfo, sEdition)
			If bIsEmpl Then
				' The value is escaped for the double-quoted attribute. Selection compares the raw
				' value case-insensitively with sValue, as in the data combo.
				sReturn = sReturn & "   <OPTION " & sOptionTags & " VALUE=""" & asValues(lCounter).Replace("""", "&quot;") & """"
				If Not sValue = "" Then
					If UCase(sValue) = UCase(asValues(lCounter)) Then
						sReturn = sReturn & " SELECTED "
					End If
				End If
				sLabel = asDesc(lCounter)

				' Zeigt Combo-Eintrag in Grau an, wenn er durch den Existierenden Wert freigegeben ist
				If Left(sLabel, 6) = "$GRAY$" Then
					' A label starting with "$GRAY$" is drawn grey, and the six-character marker
					' is removed, so "$GRAY$Old" is shown as "Old".
					sReturn = sReturn & "  style=""color:#d0d0d0"" "
					sLabel = Mid(sLabel, 7)
				End If
				sReturn = sReturn & ">" & sLabel & "</OPTION>" & vbCrLf
			End If
		Next

		' build select footer
		sReturn = sReturn & "</SELECT>" & vbCrLf

		gsWriteListCombo = sReturn

	End Function

	''' <summary>
	''' A numeric current value is converted with CStr and passed to the first overload, so the
	''' option tags, language and editions all keep their defaults.
	''' </summary>
	Public Shared Function gsWriteListCombo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sValues As String, ByVal sDesc As String, ByVal sCtlTags As String, ByVal lValue As Int32, Optional ByVal sDelimiter As String = ";") As String

		gsWriteListCombo = gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, sCtlTags, CStr(lValue), sDelimiter)

	End Function


#End Region

#Region "EntityContextMenu"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Creates Data and Desc Strings for EntityButton Combo
	''' </summary>
	''' <param name="oClientInfo">Client context information</param>
	''' <param name="bBaseEdit">If True: BaseEdit is scope</param>
	'''	<param name="sData">Return data string to pas on to BuildMethod"</param>
	'''	<param name="sDesc">Return denominator string to pass on to BuildMethod"</param>
	''' <remarks>
	''' 	Shared function
	''' </remarks>
	''' -----------------------------------------------------------------------------

	Public Shared Function gbGetEntityContextMenuData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByRef sData As String, ByRef sDesc As String) As Boolean

		' Forwards with bNew False. The next overload adds lType -1, which means methods of every
		' type are listed and the pages and task entries are included.
		Return gbGetEntityContextMenuData(oClientInfo, sEntity, bSearch, bEdit, bBaseEdit, bShowMethods, sData, sDesc, False)

	End Function

	Public Shared Function gbGetEntityContextMenuData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByRef sData As String, ByRef sDesc As String, ByVal bNew As Boolean) As Boolean

		Return gbGetEntityContextMenuData(oClientInfo, sEntity, bSearch, bEdit, bBaseEdit, bShowMethods, sData, sDesc, bNew, -1)

	End Function

	''' <summary>
	''' Fills the ByRef sData (commands) and sDesc (labels) as parallel ";"-lists. The final order
	''' is Search, New, Edit, entity methods, edit pages, Task and Appointment. An empty element
	''' produced by ";;" separates groups, and the old menu writer renders it as a horizontal rule.
	''' Labels are German source texts that the menu writers translate.
	''' </summary>
	Public Shared Function gbGetEntityContextMenuData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByRef sData As String, ByRef sDesc As String, ByVal bNew As Boolean, ByVal lType As Int32) As Boolean

		Dim sSetting As String
		Dim asMethodYes As String = ""
		Dim asMethodNo As String = ""
		Dim sWhere As String
		Dim bValue As Boolean
		Dim bEntry As Boolean
		Dim sCheck As String
		Dim rsEdit As Sys.Data.Recordset
		Dim bFirstLoop As Boolean
		Dim sEdition As String
		Dim sName As String
		Dim objectProperties As Sys.Tools.DynamicObject

		' # Methods from tsEntityMethods
		If bShowMethods Then
			' Methods are read from tsEntityMethods for this entity in MethodIndex order,
			' optionally limited to one MethodType.
			sWhere = "EntityName=" & gs2Sql(sEntity)

			If lType <> -1 Then
				sWhere = sWhere & " AND MethodType=" & CStr(lType)
			End If

			' Get Settings
			mGetBaseEditSettingsMethods(oClientInfo, sEntity, bBaseEdit, asMethodYes, asMethodNo)

			' The user's per-entity method settings have already been loaded into asMethodYes and
			' asMethodNo, which the visibility filter below compares against.
			rsEdit = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "MethodIndex,MethodDesc,Edition,NotEdition,MethodName,PartnerID,ModuleID,ShowInBaseDialog,ShowInContext", "tsEntityMethods", sWhere, "", "MethodIndex", wfEnumDataSources.wfDataSourceData)

			While Not rsEdit.EOF

				' A method must pass the Edition check and the task permission
				' "EntityMethod_<entity>_<method>". It is then dropped again if its NotEdition
				' (anything other than "*" or "0") matches the user's editions.
				bEntry = False

				' Methods for this user in this scope (context / basedata)
				If Permissions.Editions.gbCheckUserEditions(oClientInfo, rsEdit.Fields("Edition").sValue) Then
					' generic Permission
					If Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "EntityMethod_" & sEntity & "_" & rsEdit.Fields("MethodName").sValue, "") Then
						bEntry = True
						If Not rsEdit.Fields("NotEdition").sValue = "*" And Not rsEdit.Fields("NotEdition").sValue = "0" Then
							' decline this method, if active edition fits.
							If Permissions.Editions.gbCheckUserEditions(oClientInfo, rsEdit.Fields("NotEdition").sValue) Then
								bEntry = False
							End If
						End If
					End If
				End If

				' An entry that survived so far is also subject to the add-in module permission
				' for its PartnerID and ModuleID.
				If bEntry Then
					' Methods for this Module
					bEntry = Permissions.AddInModules.gbModulePermission(oClientInfo, rsEdit.Item("PartnerID").sValue, rsEdit.Item("ModuleID").sValue, "")
				End If

				If bEntry Then

					' The scope flag (ShowInBaseDialog or ShowInContext) gives the default
					' visibility. A name found in the "no" list hides the method, and a name in
					' the "yes" list shows it even when the flag is off. Wrapping the name as
					' ";Name;" matches only whole names in lists such as ";A;B;".
					sCheck = ";" & rsEdit.Item("MethodName").sValue & ";"

					If bBaseEdit Then
						bEntry = rsEdit.Item("ShowInBaseDialog").bValue
					Else
						bEntry = rsEdit.Item("ShowInContext").bValue
					End If

					' White list --> Die Methoden im Settingstring nicht anzeigen
					If InStr(-1, asMethodNo, sCheck, True) = 0 Then

						' Black List -->  Die Methoden im Settingsstring immer anzeigen
						bEntry = bEntry Or InStr(-1, asMethodYes, sCheck, True) <> 0
					Else

						' also hide entry if sCheck is in Setting-NO
						bEntry = False
					End If
				End If

				' bValue records that at least one method was listed, which later decides whether
				' separators are needed before the pages and after Edit or New.
				If bEntry Then
					bValue = True
					If Not sDesc = "" Then sDesc = sDesc & ";"
					sDesc = sDesc & rsEdit.Fields("MethodDesc").sValue

					If Not sData = "" Then sData = sData & ";"
					sData = sData & rsEdit.Fields("MethodIndex").sValue
				End If
				rsEdit.MoveNext()
			End While

			rsEdit.Close()

			' # Pages from tsBaseEditPages
			If lType = -1 Or lType = 0 Then
				' Edit pages are added only when every type is requested or type 0 is. bFirstLoop
				' makes only the first page add the separator after the methods.
				bFirstLoop = True
				sSetting = ""
				sName = ""

				' Get settings
				sWhere = "s.UserName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
					   "   AND s.EntityName=" & DataTools.gsStr2Sql(sEntity)
				If bBaseEdit Then
					sWhere = sWhere & " AND r.ShowInDialog=-1"
				Else
					sWhere = sWhere & " AND r.ShowInContext=-1"
				End If

				' The user's settings rows for this entity join their registers, and only
				' registers flagged -1 for the current scope (dialog or context) are kept.
				rsEdit = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "r.TabName,s.BaseEditName", "tsBaseEditSettings s INNER JOIN tsBaseEditSettingRegisters r ON s.SettingID=r.SettingID", sWhere, "", "", wfEnumDataSources.wfDataSourceData)

				While Not rsEdit.EOF
					If Not sSetting = "" Then sSetting = sSetting & ","
					' Tab names are quoted into an IN list for the page query. sName ends up as
					' the BaseEditName of the last row, which is used to pick the dialog whose
					' pages are listed.
					sSetting = sSetting & DataTools.gsStr2Sql(rsEdit.Item(0).sValue)
					sName = rsEdit.Item(1).sValue
					rsEdit.MoveNext()
				End While

				If Not sSetting = "" Then
					' get Pages of dialog
					rsEdit = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "PageDesc,PageName,Edition,PartnerID,ModuleID", "tsBaseEditPages", "BaseEditName=" & DataTools.gsStr2Sql(sName) & " AND PageName IN (" & sSetting & ")", "", "PageIndex", wfEnumDataSources.wfDataSourceData)
					While Not rsEdit.EOF
						' only show if user has the corresponding edition and editionfeature
						bEntry = Permissions.Editions.gbCheckUserEditions(oClientInfo, rsEdit.Item("Edition").sValue)

						If bEntry Then
							bEntry = Permissions.AddInModules.gbModulePermission(oClientInfo, rsEdit.Item("PartnerID").sValue, rsEdit.Item("ModuleID").sValue, "")
						End If
						If bEntry Then
							' When methods already exist, the first page adds an extra ";", which,
							' together with the normal ";", yields one empty separator element,
							' e.g. "3;;EDITPAGE_Main".
							If bValue And bFirstLoop Then
								sData = sData & ";"
								sDesc = sDesc & ";"
							End If
							If Not sDesc = "" Then sDesc = sDesc & ";"
							sDesc = sDesc & rsEdit.Item("PageDesc").sValue

							If Not sData = "" Then sData = sData & ";"
							' Page commands are prefixed "EDITPAGE_" so the click handler can tell
							' them apart from method indexes.
							sData = sData & "EDITPAGE_" & rsEdit.Item("PageName").sValue

							bFirstLoop = False
							bValue = True
						End If
						rsEdit.MoveNext()
					End While
				End If
			End If
		End If


		' # Edit
		If bEdit Then
			' Set EditEdition Off
			sEdition = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EditEdition", "tsEntities", "EntityName=" & DataTools.gsStr2Sql(sEntity), "", wfEnumDataSources.wfDataSourceData)
			' EditEdition "-1" turns editing off for the entity. Otherwise the user needs that
			' edition and read permission on "BaseEdit_<entity>".
			If sEdition = "-1" Then
				bEdit = False
			Else
				bEdit = Permissions.Editions.gbCheckUserEditions(oClientInfo, sEdition)
			End If

			' Generic Permission: BaseEdit_{ENTITYNAME}  
			If bEdit And Not Sys.Permissions.Permissions.gbCheckDataPermissionRead(oClientInfo, "BaseEdit_" & sEntity, "") Then
				bEdit = False
			End If

			If bEdit Then
				' Edit is prepended, and when methods or pages follow, ";;" leaves a separator
				' between them. For example, "3" becomes "Edit;;3".
				If bValue Then
					sData = ";;" & sData
					sDesc = ";;" & sDesc
				End If
				sDesc = "Bearbeiten" & sDesc
				sData = "Edit" & sData
			End If
		End If

		' # New
		If bNew Then
			' Set EditEdition Off
			sEdition = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EditEdition", "tsEntities", "EntityName=" & gs2Sql(sEntity), "", wfEnumDataSources.wfDataSourceData)
			' New uses the same edition gate as Edit, but needs insert permission and a tsBaseEdit
			' row with AllowNewRecords=-1 for the entity.
			If sEdition = "-1" Then
				bNew = False
			Else
				bNew = Permissions.Editions.gbCheckUserEditions(oClientInfo, sEdition)
			End If

			' Generic Permission: BaseEdit_{ENTITYNAME}  
			If bNew And Not Sys.Permissions.Permissions.gbCheckDataPermissionInsert(oClientInfo, "BaseEdit_" & sEntity, "") Then
				bNew = False
			End If

			If bNew Then
				' Check whether the base-edit for this entity allows adding new records
				bNew = Sys.Data.DataMethods.gbDBExists(oClientInfo, "BaseEditName", "tsBaseEdit", "AllowNewRecords=-1 AND EntityName=" & DataTools.gsStr2Sql(sEntity), wfEnumDataSources.wfDataSourceData)
			End If

			If bNew Then
				' New is prepended without a separator when Edit follows, since the two belong
				' together. When only methods follow, ";;" is used. For example, "Edit;;3" becomes
				' "New;Edit;;3".
				If bEdit Then
					sData = ";" & sData
					sDesc = ";" & sDesc
				Else
					If bValue Then
						sData = ";;" & sData
						sDesc = ";;" & sDesc
					End If
				End If
				sDesc = "Neu" & sDesc
				sData = "New" & sData
			End If
		End If

		' # Search
		If bSearch Then
			' Search goes first with its own separator. Continuing the example, the result is
			' "Search;;New;Edit;;3", which splits into Search, separator, New, Edit, separator, 3.
			If bNew Or bEdit Or bValue Then
				sData = ";;" & sData
				sDesc = ";;" & sDesc
			End If
			sDesc = "Suchen" & sDesc
			sData = "Search" & sData
		End If

		' After the standard entries are built, an after-event receives the type, lists and entity
		' name and may rewrite Data and Desc before the task entries are added.
		objectProperties = New Sys.Tools.DynamicObject()
		objectProperties.Prop("Type") = lType
		objectProperties.Prop("Desc") = sDesc
		objectProperties.Prop("Data") = sData
		objectProperties.Prop("EntityName") = sEntity

		Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "EntityMethod", "BuildMenuCombo", String.Empty, objectProperties)

		' Whatever the handler leaves in Data and Desc replaces the built strings.
		sData = objectProperties.sProp("Data", "")
		sDesc = objectProperties.sProp("Desc", "")


		' With methods shown and type -1 or 2, a separator and the "Neue Aufgabe" (Task) entry are
		' appended whenever anything came before them.
		If (lType = -1 Or lType = 2) And bShowMethods Then
			If bNew Or bValue Or bEdit Or bSearch Then
				sData = sData & ";"
				sDesc = sDesc & ";"
			End If
			If Not sDesc = "" Then sDesc = sDesc & ";"
			sDesc = sDesc & "Neue Aufgabe"

			If Not sData = "" Then sData = sData & ";"
			sData = sData & "Task"

			' The Appointment entry also needs the general property EntityMenu_Appointments to be
			' true, and the entity must be "Addresses" or an address entity.
			Dim sEntriesEMenu As String = Sys.Main.GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "EntityMenu_Appointments", 0)
			Dim bEntriesEMenu As Boolean
			If sEntriesEMenu.bIsNotNullOrEmpty Then bEntriesEMenu = Tools.DataTypeFunctions.gbCBool(sEntriesEMenu)

			If bEntriesEMenu Then
				If Not sEntity = "Addresses" Then
					If Not Main.Entities.gbAddressEntity(oClientInfo, sEntity) Then
						bEntriesEMenu = False
					End If
				End If
			End If

			If bEntriesEMenu Then
				If Not sDesc = "" Then sDesc = sDesc & ";"
				sDesc = sDesc & "Neuer Termin"

				If Not sData = "" Then sData = sData & ";"
				sData = sData & "Appointment"
			End If
		End If

		' The result is True on every path. The useful output is in the ByRef strings, which are
		' only appended to, so callers must pass them in empty.
		gbGetEntityContextMenuData = True
	End Function


	' Creates Button and Div layer. This function will not produce any output
	' in case no information is present!
	Public Shared Function gsWriteEntityContextMenu(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, Optional ByVal bSearch As Boolean = True, Optional ByVal bEdit As Boolean = True, Optional ByVal lWidth As Integer = 115, Optional ByVal bBaseEdit As Boolean = False, Optional ByVal bShowMethods As Boolean = True) As String

		' These overloads forward with sUserData "", then sParentElement "", then bNew False.
		Return gsWriteEntityContextMenu(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, "")

	End Function

	Public Shared Function gsWriteEntityContextMenu(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String) As String

		Return gsWriteEntityContextMenu(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, sUserData, "")

	End Function

	' Creates Button and Div layer. This function will not produce any output
	' in case no information is present!
	Public Shared Function gsWriteEntityContextMenu(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String, ByVal sParentElement As String) As String

		Return gsWriteEntityContextMenu(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, sUserData, sParentElement, False)
	End Function

	' Creates Button and Div layer. This function will not produce any output
	' in case no information is present!
	Public Shared Function gsWriteEntityContextMenu(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String, ByVal sParentElement As String, ByVal bNew As Boolean) As String

		' Builds an AspContextMenu from the entity menu data and returns its script wrapped in a
		' script tag. Nothing is produced in design mode.
		Dim oAspContextMenu As New AspContextMenu

		Dim sData As String
		Dim sDesc As String = ""

		sData = ""

		' With the developer design mode active in the session cache, the menu is suppressed and
		' an empty string is returned.
		If oClientInfo.oSessionCache.gsGetValue("Developer", "DesignMode", "Active", "") = "True" Then
			Return ""
		End If

		' The width passed to the menu is the caller's width plus 25.
		oAspContextMenu.sMenuName = sCtlName
		' additional width in context menus because of shadow and border
		oAspContextMenu.lWidth = lWidth + 25

		' Caller user data selects the second default click function, which presumably receives
		' that data; without it, the first default function is used.
		If sUserData = "" Then
			oAspContextMenu.bDefaultFunction = True
		Else
			oAspContextMenu.bDefaultFunction2 = True
		End If

		oAspContextMenu.sParentElement = sParentElement

		' The return value is ignored because gbGetEntityContextMenuData always returns True. Only
		' sData and sDesc are used.
		gbGetEntityContextMenuData(oClientInfo, sEntity, bSearch, bEdit, bBaseEdit, bShowMethods, sData, sDesc, bNew)

		oAspContextMenu.sData = sData
		oAspContextMenu.sDesc = sDesc

		' The menu widens itself by 25 here, while gsWriteOptionButton passes 0 to the same call.
		oAspContextMenu.bAdjustWidth(25)
		Return "<script language=""javascript"">" & oAspContextMenu.gsWriteContextMenu(oClientInfo) & "</script>"
	End Function

	Public Shared Function gsWriteEntityButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, Optional ByVal bSearch As Boolean = True, Optional ByVal bEdit As Boolean = True, Optional ByVal bSmall As Boolean = False, Optional ByVal sStyles As String = "", Optional ByVal bMethods As Boolean = True) As String

		' These overloads forward with sUserData "", then sEntityCtlType "", bNew False and
		' sMenuName "", then lCtlIndex -1.
		Return gsWriteEntityButton(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, "")

	End Function

	Public Shared Function gsWriteEntityButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String) As String

		Return gsWriteEntityButton(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, "")

	End Function

	' sEntityCtlType for other parent control types, for Edit functionality, not only Cbo
	Public Shared Function gsWriteEntityButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String, ByVal sEntityCtlType As String) As String

		Return gsWriteEntityButton(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, sEntityCtlType, False, "")

	End Function

	Public Shared Function gsWriteEntityButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String, ByVal sEntityCtlType As String, ByVal bNew As Boolean, ByVal sMenuName As String) As String

		Return gsWriteEntityButton(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, sEntityCtlType, bNew, sMenuName, -1)

	End Function


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Returns EntityButton HTML and JavaScript Code
	''' </summary>
	''' <param name="oClientInfo">Client context information</param>
	''' -----------------------------------------------------------------------------
	Public Shared Function gsWriteEntityButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String, ByVal sEntityCtlType As String, ByVal bNew As Boolean, ByVal sMenuName As String, ByVal lCtlIndex As Integer) As String

		' Returns the button HTML followed by one context menu, or two when a parent control type
		' is given. Only tablet mode and IE browsers use this path; all other clients get
		' gsWriteEntityButtonOld.
		Dim lUIVersion As Integer
		Dim sReturn As Tools.FastString
		lUIVersion = Main.Tools.glGetUIVersion(oClientInfo)

		' #UI# Compatibility 
		If Not (oClientInfo.bTabletMode Or Main.Tools.gbIsIEAny(oClientInfo)) Then
			Return gsWriteEntityButtonOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, bNew, sMenuName)
		End If

		sReturn = New Sys.Tools.FastString()

		' The menu name defaults to the control name. Both names lose a leading "cmd", and "cmd"
		' is re-added in the id, so "cmdFoo" and "Foo" both yield the button id "cmdFoo" and menu
		' names such as "mnuFoo".
		If sMenuName = "" Then sMenuName = sCtlName

		' Create html-element
		' The name has to be grouped in the post message again (cmd is not in the name)
		If Left(sCtlName, 3) = "cmd" Then
			sCtlName = Mid(sCtlName, 4)
		End If

		If Left(sMenuName, 3) = "cmd" Then
			sMenuName = Mid(sMenuName, 4)
		End If

		sReturn.bAppend("<button type=""button"" id=""cmd" & sMenuName & """ name=""cmd" & sMenuName & """ " & sStyles)

		' UI version 60 sizes the button through the cmdEntityButton class. Other versions use an
		' inline 15px width with a 15px or 17px height, depending on bSmall.
		If lUIVersion = 60 Then
			sReturn.bAppend(" class=""cmdEntityButton"" ")
		Else
			If bSmall Then
				sReturn.bAppend(" style=""width:15px;height:15px;padding:0px;"" ")
			Else
				sReturn.bAppend(" style=""width:15px;height:17px;padding:0px;"" ")
			End If
		End If

		' Add event if not in designmode
		If oClientInfo.oSessionCache.gsGetValue("Developer", "DesignMode", "Active", "") <> "True" Then

			' ParentCtlType cbo's have an empty textbox == value
			If sEntityCtlType = "txt" Or sEntityCtlType = "cbo" Then

				' texteinträge in der Combobox werden durch dieses Script mitgenommen
				If lCtlIndex > -1 Then
					' For txt and cbo parents, the click opens the "EntEmp" menu when the parent
					' control's value is empty and the normal menu otherwise. lCtlIndex selects
					' one control when several share the name in document.all.
					sReturn.bAppend(" onclick=""if(document.all." & sCtlName & "[" & CStr(lCtlIndex) & "].value=='') ")
				Else
					sReturn.bAppend(" onclick=""if(document.all." & sCtlName & ".value=='') ")
				End If

				' The called function names follow the menu names written below, mnuEntEmp<name>
				' and mnu<name>. sUserData is passed as a single-quoted string.
				sReturn.bAppend(" {mOpenContextMenumnuEntEmp" & sMenuName & "('" & sUserData & "');} ")

				sReturn.bAppend(" else ")

				sReturn.bAppend(" {mOpenContextMenumnu" & sMenuName & "('" & sUserData & "'); }"" ")

			Else
				' Without a parent control type, the click always opens the normal menu.
				sReturn.bAppend(" onclick=""mOpenContextMenumnu" & sMenuName & "('" & sUserData & "')"" ")
			End If
		End If

		sReturn.bAppend("><img src=""" & oClientInfo.sWebPageRoot & "/images/button_menu.gif""></button>")

		' The main menu uses the caller's search, edit, methods and new flags with a fixed width
		' of 115 in the context scope, anchored to the button "cmd<name>".
		sReturn.bAppend(gsWriteEntityContextMenu(oClientInfo, "mnu" & sMenuName, sEntity, bSearch, bEdit, 115, False, bMethods, sUserData, "cmd" & sMenuName, bNew))
		' ParentCtlType additional Menu for editable txt or combo-Fields in base-data tables (double click until edit funktionality)

		If sEntityCtlType <> "" Then
			' The EntEmp menu for an empty parent value offers only Search and New, because it is
			' written with edit and methods off.
			sReturn.bAppend(gsWriteEntityContextMenu(oClientInfo, "mnuEntEmp" & sMenuName, sEntity, bSearch, False, 115, False, False, sUserData, "cmd" & sMenuName, bNew))
		End If

		Return sReturn.sString
	End Function

	''' <summary>
	''' These overloads forward with sUserData "", then bDisabled False, then sIcon "".
	''' </summary>
	Public Shared Function gsWriteOptionButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, Optional ByVal sStyles As String = "", Optional ByVal lWidth As Integer = 115, Optional ByVal bImage As Boolean = False) As String

		Return gsWriteOptionButton(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, "")

	End Function

	Public Shared Function gsWriteOptionButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, ByVal sStyles As String, ByVal lWidth As Integer, ByVal bImage As Boolean, ByVal sUserData As String) As String

		Return gsWriteOptionButton(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, sUserData, False)

	End Function

	Public Shared Function gsWriteOptionButton(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, ByVal sStyles As String, ByVal lWidth As Integer, ByVal bImage As Boolean, ByVal sUserData As String, ByVal bDisabled As Boolean) As String

		Return gsWriteOptionButton(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, sUserData, bDisabled, "")

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Creates Button and Div layer. This function will not produce any output
	''' in case no information is present!
	''' </summary>
	''' -----------------------------------------------------------------------------

	Public Shared Function gsWriteOptionButton(ByVal oClientInfo As Sys.Data.ClientInfo,
											   ByVal sCtlName As String,
											   ByVal sCtlDesc As String,
											   ByVal sData As String,
											   ByVal sDesc As String,
											   ByVal sStyles As String,
											   ByVal lWidth As Integer,
											   ByVal bImage As Boolean,
											   ByVal sUserData As String,
											   ByVal bDisabled As Boolean,
											   ByVal sIcon As String) As String

		' lUIVersion is 0 for tablet mode or IE and 1 otherwise. Any other client is served by
		' gsWriteOptionButtonOld.
		Dim lUIVersion As Integer = If(oClientInfo.bTabletMode OrElse Main.Tools.gbIsIEAny(oClientInfo), 0, 1)
		Dim oAspContextMenu As AspContextMenu
		Dim lCounter1 As Integer
		Dim sReturn As Tools.FastString
		Dim asData As String()
		Dim asDesc As String()

		' #UI# Compatibility 
		If lUIVersion <> 0 Then
			Return gsWriteOptionButtonOld(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, sUserData, bDisabled, sIcon)
		End If

		sReturn = New Sys.Tools.FastString()
		oAspContextMenu = New AspContextMenu

		' Create html-element
		If oClientInfo.bTabletMode Then
			' The name has to be grouped in the post message again (cmd is not in the name)
			If Left(sCtlName, 3) = "cmd" Then
				' Tablet mode renders a CSS popup inside the button instead of a script menu. The
				' popup div takes the name without "cmd", so it does not clash with the button id.
				sCtlName = Mid(sCtlName, 4)
			End If

			Dim sUp As String = ""
			' A name ending in "MenuUp" appends "Up " to the popup class names, giving an
			' upward-opening variant.
			If sCtlName.EndsWith("MenuUp") Then
				sUp = "Up "
			End If

			sReturn.bAppend("<button type=""button"" id=""cmd" & sCtlName & """ name=""cmd" & sCtlName & """ " & sStyles)
			If bDisabled Then
				sReturn.bAppend(" DISABLED ")
			End If
			sReturn.bAppend(" onclick=""document.getElementById('" & sCtlName & "').style.display='block';"">")

			' chk if sCtlDesc starts wth <img. If yes, then do not translate
			If Not LCase(Left(sCtlDesc, 4)) = "<img" Then
				' Button captions are translated unless they start with an img tag, since markup
				' would not match a dictionary entry.
				sCtlDesc = Main.Dictionary.gsTranslate(oClientInfo, sCtlDesc)
			End If

			sReturn.bAppend(sCtlDesc)

			asData = Split(sData, ";")
			asDesc = Split(sDesc, ";")

			' The popup is only written when the data and description lists have the same number
			' of entries.
			If asData.Length = asDesc.Length AndAlso asData.Length > 0 Then

				Dim sH As String = ""

				' Each entry is allotted 65px. For example, 3 entries give height 195px. More than
				' 10 entries use the full height (bottom:20px) and a scrolling content area
				' instead.
				If asData.Length > 10 Then
					' Use maximum popup size
					sH = "bottom:20px"
				Else
					' Take exact popup size
					sH = "height:" & CStr(asData.Length * 65) & "px"
				End If

				sReturn.bAppend("<style type=""text/css"">" & vbCrLf)
				sReturn.bAppend("#" & sCtlName & "{" & vbCrLf)
				sReturn.bAppend("	display: none;" & vbCrLf)
				sReturn.bAppend("}" & vbCrLf)
				sReturn.bAppend("button:focus #" & sCtlName & "{" & vbCrLf)
				sReturn.bAppend("	display: block;" & vbCrLf)
				sReturn.bAppend("}" & vbCrLf)
				sReturn.bAppend("#popup-wrap" & sCtlName & "{" & vbCrLf)
				' The wrapper is shifted up by its height minus 33px, so with 3 entries it sits at
				' top -162px and opens above the button.
				sReturn.bAppend("	top: -" & CStr(asData.Length * 65 * 1 - 33) & "px !important;" & vbCrLf)
				sReturn.bAppend("	height: " & CStr(asData.Length * 65) & "px;" & vbCrLf)
				sReturn.bAppend("}" & vbCrLf)
				sReturn.bAppend("</style>" & vbCrLf)

				sReturn.bAppend("<div id=""" & sCtlName & """ class=""popup" & sUp & """ style=""" & sH & """>")
				sReturn.bAppend("<div class=""pointer-wrap" & sUp & """>")
				sReturn.bAppend("<div class=""pointer" & sUp & """></div>")
				sReturn.bAppend("</div>")
				sReturn.bAppend("<div id=""popup-wrap" & sCtlName & """ class=""popup-wrap" & sUp & """ style=""" & sH & """>")
				sReturn.bAppend("<h1>" & sCtlDesc & "</h1>")

				If asData.Length > 10 Then
					' Use maximum popup size
					sReturn.bAppend("<div class=""popup-content" & sUp & " scroll-area"">")
				Else
					sReturn.bAppend("<div class=""popup-content" & sUp & """>")
				End If

				sReturn.bAppend("<ul>")
				' Each item calls mnu<name>Click with its data value, so the page must define that
				' handler. Data values are written into a single-quoted JS string.
				For lCounter1 = 0 To asData.Length - 1
					' Call js handler instead of input-onchange (test if this fits for button as well (onchange is never triggered in this context))
					sReturn.bAppend("<li onclick=""mnu" & sCtlName & "Click('" & asData(lCounter1) & "')"">")
					sReturn.bAppend("<h1>" & asDesc(lCounter1) & "</h1>")
					sReturn.bAppend("</li>")
				Next lCounter1
				sReturn.bAppend("</ul>")
				sReturn.bAppend("</div>")
				sReturn.bAppend("</div>")
				sReturn.bAppend("</div>")
			End If

			sReturn.bAppend("</button>")

			Return sReturn.sString
		End If

		' Remove "cmd" to group in post message correctly
		If (Left(sCtlName, 3)) = "cmd" Then sCtlName = Mid(sCtlName, 4)

		' <button> tag for string
		sReturn.bAppend("<button type=""button"" id=""cmd" & sCtlName & """ name=""cmd" & sCtlName & """ " & sStyles)

		If bDisabled Then
			sReturn.bAppend(" DISABLED ")
		End If

		' In the IE path, the button opens the script menu mnu<name> built at the end of this
		' function, passing sUserData.
		sReturn.bAppend(" onclick=""mOpenContextMenumnu" & sCtlName & "('" & sUserData & "')"">")

		' Build Button Icon
		If Not sIcon = "" Then
			' First test for inbuilt icon if sIcon does not start with "/"
			If Left(sIcon, 1) <> "/" Then sIcon = "/images/button/" & sIcon
			' An icon name without a leading "/" is taken from the built-in folder, so "save.gif"
			' becomes <root>/images/button/save.gif. The icon and caption are then laid out in a
			' one-row table.
			sReturn.bAppend("<table cellpadding=0 cellspacing=0><tr>")
			sReturn.bAppend("<td><img src=""" & oClientInfo.sWebPageRoot & sIcon & """></td><td><nobr>&nbsp;")
		End If

		' chk if sCtlDesc starts wth <img. If yes, then do not translate
		If Not LCase(Left(sCtlDesc, 4)) = "<img" Then sCtlDesc = Main.Dictionary.gsTranslate(oClientInfo, sCtlDesc)
		sReturn.bAppend(sCtlDesc)

		' bImage adds a drop-down arrow, using the greyed image when the button is disabled. It
		' gets its own table cell only when an icon table is open.
		If bImage Then
			If Not sIcon = "" Then
				sReturn.bAppend("</nobr></td><td>")
			End If
			If bDisabled Then
				sReturn.bAppend("<img src=""" & oClientInfo.sWebPageRoot & "/images/arrow_down_dis.gif"">")
			Else
				sReturn.bAppend("<img src=""" & oClientInfo.sWebPageRoot & "/images/arrow_down.gif"">")
			End If
		End If
		If Not sIcon = "" Then
			sReturn.bAppend("</nobr></td></tr></table>")
		End If

		sReturn.bAppend("</button>")

		' # New implementation (just create div tag)
		oAspContextMenu.sMenuName = "mnu" & sCtlName
		' The menu receives the caller's data and description lists unchanged, named mnu<name>,
		' anchored to the button and 25px wider than requested.
		oAspContextMenu.sData = sData
		oAspContextMenu.sDesc = sDesc
		' additional width in context menus because of shadow and border
		oAspContextMenu.lWidth = lWidth + 25
		oAspContextMenu.sParentElement = "cmd" & sCtlName
		If sUserData = "" Then
			oAspContextMenu.bDefaultFunction = True
		Else
			oAspContextMenu.bDefaultFunction2 = True
		End If
		oAspContextMenu.bAdjustWidth(0)
		sReturn.bAppend("<script language=""javascript"">" & oAspContextMenu.gsWriteContextMenu(oClientInfo) & "</script>")

		Return sReturn.sString
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Builds data- and description strings of a DataCombo
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbGetDataComboValues(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDataCombo As String, ByVal bNullEntry As Boolean, ByRef sData As String, ByRef sSrc As String, Optional ByVal sParams As String = "") As Boolean

		' Forwards with bTranslate True. Translation still only happens when the combo's
		' TranslateDesc allows it, except for built-in lists.
		Return gbGetDataComboValues(oClientInfo, sDataCombo, bNullEntry, sData, sSrc, sParams, True)

	End Function

	''' <summary>
	''' Returns the combo entries as ";"-lists in sData (field 0) and sSrc (field 1) instead of
	''' HTML. It uses the same query rewriting as gsWriteDataCombo, without the inactive field or an
	''' additional clause, and returns False when the combo is unknown.
	''' </summary>
	Public Shared Function gbGetDataComboValues(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDataCombo As String, ByVal bNullEntry As Boolean, ByRef sData As String, ByRef sSrc As String, ByVal sParams As String, ByVal bTranslate As Boolean) As Boolean

		Dim bModuleFields As Boolean
		Dim bResult As Boolean
		Dim aParams As String()
		Dim bIsEmpl As Boolean
		Dim lCounter As Int32
		Dim iAnz As Int32
		Dim iDataSource As wfEnumDataSources
		Dim iSortType As Int32
		Dim rsCombo As Sys.Data.Recordset
		Dim sEntry As String
		Dim sWhere As String
		Dim sPermissionEntity As String
		Dim sSourceQuery As String
		Dim bUseSysEvent As Boolean
		Dim lPos As Int32
		Dim aField As Sys.Data.Field
		Dim aField2 As Sys.Data.Field
		Dim sQueryCount As String
		Dim objectProperties As Sys.Tools.DynamicObject

		' The ByRef outputs are cleared first, so a False result leaves them empty rather than
		' holding stale values.
		sData = ""
		sSrc = ""

		' Get SQL statement for combo
		sSourceQuery = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SourceQuery", "tsDataCombo", "DataComboName=" & gs2Sql(sDataCombo), "", wfEnumDataSources.wfDataSourceData)

		If sSourceQuery = "" Then
			oClientInfo.LogSysEvent(vbCrLf & "Illegal DataComboName: " & sDataCombo & vbCrLf)
		Else
			If Left(sSourceQuery, 1) = "$" Then
				' DataCombo is built-in list
				rsCombo = Main.DataCombo.grsDataComboList(oClientInfo, Mid(sSourceQuery, 2))
				' For built-in lists, bTranslate keeps the caller's value, so these lists are
				' translated by default while configured queries depend on TranslateDesc.
				iSortType = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SortType", "tsDataCombo", "DataComboName=" & gs2Sql(sDataCombo), 0, wfEnumDataSources.wfDataSourceData)
			Else
				rsCombo = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "DataSource,SortType,TranslateDesc,PermissionEntity,InActiveField,UseSysEvent", "tsDataCombo", "DataComboName=" & DataTools.gsStr2Sql(sDataCombo), "", "", wfEnumDataSources.wfDataSourceData)
				If rsCombo.EOF Then
					oClientInfo.LogSysEvent(vbCrLf & "Illegal DataComboName: " & sDataCombo & vbCrLf)
					Return False
				End If

				iDataSource = CType(rsCombo.Item("DataSource").lValue, wfEnumDataSources)
				' Any non-zero TranslateDesc counts as "translate", and the dictionary used is
				' always the plain one; the language and category variants of the HTML combo are
				' not used here.
				If bTranslate Then bTranslate = rsCombo.Item("TranslateDesc").bValue
				iSortType = rsCombo.Item("SortType").lValue
				sPermissionEntity = rsCombo.Item("PermissionEntity").sValue
				bUseSysEvent = rsCombo.Item("UseSysEvent").bValue

				' Add params
				sSourceQuery = Replace(sSourceQuery, "$1", CStr(oClientInfo.oClientProperties.lDivisionNr), True)

				' If param not passed : get default values
				If InStr(-1, sSourceQuery, "$P1", True) <> 0 AndAlso sParams = "" Then sParams = "0;0;0;0"

				' A query that needs $P1 but gets no parameters receives "0;0;0;0", so $P1 to $P4
				' become 0 instead of an empty combo being returned.
				If sParams <> "" Then
					aParams = Split(sParams, ";")
					iAnz = UBound(aParams)
					For lCounter = 0 To iAnz
						sSourceQuery = Replace(sSourceQuery, "$P" & CStr(lCounter + 1), aParams(lCounter), True)
					Next
				End If

				' Replace Database-Constants
				sSourceQuery = Replace(sSourceQuery, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase(False), True)
				sSourceQuery = Replace(sSourceQuery, "$User$", oClientInfo.oClientProperties.sCurrentUser, True)
				sSourceQuery = Replace(sSourceQuery, "$Division$", CStr(oClientInfo.oClientProperties.lDivisionNr), True)
				sSourceQuery = Replace(sSourceQuery, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage, True)

				' Add Licensing for UseSysDef
				If iDataSource = wfEnumDataSources.wfDataSourceData Then

					aField = Nothing
					aField2 = Nothing

					' The same column probe as in gsWriteDataCombo detects ModuleID and PartnerID
					' and adds the '*' edition column before FROM.
					sQueryCount = Replace(sSourceQuery, " FROM ", ",* FROM ", False)
					sQueryCount = Replace(sQueryCount, "_FROM ", " FROM ", False)

					If InStr(-1, sSourceQuery, "where", False) = 0 Then
						sWhere = " WHERE 1=2 "
					Else
						sWhere = " AND 1=2 "
					End If
					lPos = InStr(-1, sQueryCount, " Order By ", False)
					If lPos > 0 Then sQueryCount = Left(sQueryCount, lPos)
					sQueryCount = sQueryCount & sWhere

					rsCombo = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQueryCount, iDataSource)

					Try
						aField = rsCombo.Item("ModuleID")
						aField2 = rsCombo.Item("PartnerID")
					Catch
					End Try

					If Not aField Is Nothing And Not aField2 Is Nothing Then
						bModuleFields = True
					End If
					rsCombo.Close()

					If bModuleFields Then
						sSourceQuery = Replace(sSourceQuery, " FROM ", ",'*' AS wfSysEdition,ModuleID,PartnerID FROM ", False)
					Else
						sSourceQuery = Replace(sSourceQuery, " FROM ", ",'*' AS wfSysEdition FROM ", False)
					End If

					sSourceQuery = Replace(sSourceQuery, "_FROM ", " FROM ", False)
				End If

				' calling sub system event
				If bUseSysEvent Then
					objectProperties = New Sys.Tools.DynamicObject()

					objectProperties.Prop("DataCombo") = sDataCombo
					objectProperties.Prop("PermissionEntity") = sPermissionEntity
					objectProperties.Prop("Qry") = sSourceQuery
					objectProperties.Prop("Params") = sParams
					objectProperties.Prop("DataSource") = iDataSource

					' The event name here is gbGetDataComboValues, and only PermissionEntity, Qry
					' and DataSource are read back.
					If Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspCombo", "gbGetDataComboValues", sDataCombo, objectProperties) Then
						sPermissionEntity = objectProperties.sProp("PermissionEntity", "")
						sSourceQuery = objectProperties.sProp("Qry", "")
						iDataSource = CType(objectProperties.lProp("DataSource", 0), wfEnumDataSources)
					End If
				End If

				' Insert permission clause, when query contains 'where'
				If sPermissionEntity <> "" Then
					' The permission clause goes before any "order by", or at the end, exactly as
					' in the HTML combo.
					sWhere = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, sPermissionEntity, "")
					If sWhere <> "" Then
						If InStr(-1, sSourceQuery, "where", False) = 0 Then
							sWhere = " WHERE " & sWhere
						Else
							sWhere = " AND " & sWhere
						End If

						If InStr(-1, sSourceQuery, "order by", False) = 0 Then
							sSourceQuery = sSourceQuery & sWhere
						Else
							sSourceQuery = Replace(sSourceQuery, "order by", sWhere & " ORDER BY ", False)
						End If
					End If
				End If

				rsCombo = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSourceQuery, iDataSource)
			End If

			' Labels are translated in place, and SortType 1 re-sorts afterwards. When translation
			' is off, the query's own order stands.
			If bTranslate Then
				While Not rsCombo.EOF
					rsCombo.Fields(1).Value = Main.Dictionary.gsTranslate(oClientInfo, rsCombo.Fields(1).sValue)
					rsCombo.MoveNext()
				End While

				rsCombo.MoveFirst()

				If iSortType = 1 Then
					DataTools.gbReOrderRs(rsCombo, 1)
				End If
			End If

			' Rows are filtered with the same edition and module checks as the HTML combo.
			While Not rsCombo.EOF

				If rsCombo.Fields.Count() > 2 Then
					If rsCombo.Fields(2).Name = "DBEdition" Then
						bIsEmpl = Permissions.Editions.gbCheckDBEditions(oClientInfo, rsCombo.Fields(2).sValue)
					Else
						bIsEmpl = Permissions.Editions.gbCheckUserEditions(oClientInfo, rsCombo.Fields(2).sValue)
					End If
				Else
					bIsEmpl = True
				End If

				' Checking addin
				If bIsEmpl And bModuleFields Then
					bIsEmpl = Permissions.AddInModules.gbModulePermission(oClientInfo, rsCombo.Item("PartnerID").sValue, rsCombo.Item("ModuleID").sValue, "")
				End If

				If bIsEmpl Then
					' Each entry is prefixed with ";", and semicolons inside a label become commas
					' so they cannot split the list. For example, rows (1,"A") and (2,"B;C") give
					' ";1;2" and ";A;B,C".
					sData = sData & ";" & rsCombo.Fields(0).sValue
					sEntry = rsCombo.Fields(1).sValue
					sEntry = Replace(sEntry, ";", ",", True)
					sSrc = sSrc & ";" & sEntry
				End If

				rsCombo.MoveNext()
			End While

			rsCombo.Close()
			rsCombo = Nothing

			' Without a null entry the leading ";" is dropped, giving "1;2". With one it is kept,
			' so the first element of each list is empty and serves as the blank choice.
			If Not bNullEntry Then
				sData = Mid(sData, 2)
				sSrc = Mid(sSrc, 2)
			End If

			bResult = True
		End If

		' True only when a source query was found and processed. An unknown name returns False.
		Return bResult
	End Function

	' Creates Button and Div layer. This function will not produce any output
	' in case no information is present!
	Public Shared Function gsWriteEntityContextMenuOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, Optional ByVal bSearch As Boolean = True, Optional ByVal bEdit As Boolean = True, Optional ByVal lWidth As Integer = 115, Optional ByVal bBaseEdit As Boolean = False, Optional ByVal bShowMethods As Boolean = True) As String

		' These overloads forward with sUserData "", then bNew False, then sMenuName "".
		Return gsWriteEntityContextMenuOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, "")

	End Function

	Public Shared Function gsWriteEntityContextMenuOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String) As String

		Return gsWriteEntityContextMenuOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, sUserData, False)

	End Function

	Public Shared Function gsWriteEntityContextMenuOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String, ByVal bNew As Boolean) As String

		Return gsWriteEntityContextMenuOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, lWidth, bBaseEdit, bShowMethods, sUserData, bNew, "")

	End Function

	''' <summary>
	''' Older menu renderer: a div of anchor items and hr separators, driven by the same entity menu
	''' data, where an empty data element becomes a separator.
	''' </summary>
	Public Shared Function gsWriteEntityContextMenuOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal lWidth As Integer, ByVal bBaseEdit As Boolean, ByVal bShowMethods As Boolean, ByVal sUserData As String, ByVal bNew As Boolean, ByVal sMenuName As String) As String

		Dim asData As String()
		Dim asDesc As String()
		Dim lCounter As Integer
		Dim lItemWidth As Integer
		Dim oFastString As New Sys.Tools.FastString
		Dim sLabel As String
		Dim sData As String
		Dim sDesc As String
		Dim sItemStyle As String

		If oClientInfo.oSessionCache.gsGetValue("Developer", "DesignMode", "Active", "") = "True" Then
			Return ""
		End If

		' The div id uses sMenuName. sCtlName is only its fallback here.
		If sMenuName = "" Then sMenuName = sCtlName

		sData = ""
		sDesc = ""
		gbGetEntityContextMenuData(oClientInfo, sEntity, bSearch, bEdit, bBaseEdit, bShowMethods, sData, sDesc, bNew)

		asData = Split(sData, ";")
		' The descriptions are padded with 30 extra ";" so indexing them alongside asData stays in
		' range even if sDesc has fewer elements.
		asDesc = Split(sDesc & ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;", ";")

		' Calculate width of the menu
		For lCounter = 0 To asData.Length - 1
			If asData(lCounter) <> "" Then
				sLabel = Main.Dictionary.gsTranslate(oClientInfo, asDesc(lCounter))
				' The menu grows to fit its longest translated label at 6px per character plus 15.
				' For example, a 20-character label gives 135, which replaces the default 115.
				lItemWidth = Len(sLabel) * 6 + 15
				If lItemWidth > lWidth Then lWidth = lItemWidth
			End If
		Next

		oFastString.bAppend("<div class=""clsContextMenu"" id=""" & sMenuName & """ name=""" & sMenuName & """ style=""width:" & CStr(lWidth) & ";"">" & vbCrLf)

		' Items are 13px narrower than the div to leave room for its border. A result below 0 is
		' reset to 20.
		lWidth = lWidth - 13
		If lWidth < 0 Then lWidth = 20

		sItemStyle = ""
		sItemStyle = " style=""width:" & CStr(lWidth) & "px;overflow:hidden;display:inline-block;"" "

		For lCounter = 0 To asData.Length - 1
			' An empty data element, produced by ";;" in the menu data, is drawn as a horizontal
			' rule.
			If asData(lCounter) = "" Then
				oFastString.bAppend("<hr style=""padding:0px;"">" & vbCrLf)
			Else
				sLabel = Main.Dictionary.gsTranslate(oClientInfo, asDesc(lCounter))
				' Each item stores its menu name and command in wfCtlName and wfMethod.
				' msContextMenuEvents reads these attributes back in its handlers, so both
				' attributes must stay on the element.
				oFastString.bAppend("<a class=""clsContextMenuItem"" " & sItemStyle & " tabindex=-1 " & msContextMenuEvents(sUserData) & "wfCtlName=""" & sMenuName & """ wfMethod=""" & asData(lCounter) & """ >" & sLabel & "</a><br>" & vbCrLf)
			End If
		Next

		oFastString.bAppend("</div>" & vbCrLf)

		Return oFastString.sString
	End Function

	Public Shared Function gsWriteEntityButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, Optional ByVal bSearch As Boolean = True, Optional ByVal bEdit As Boolean = True, Optional ByVal bSmall As Boolean = False, Optional ByVal sStyles As String = "", Optional ByVal bMethods As Boolean = True) As String

		' These overloads forward with sUserData "", then bNew False, then sMenuName "".
		Return gsWriteEntityButtonOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, "")

	End Function

	Public Shared Function gsWriteEntityButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String) As String

		Return gsWriteEntityButtonOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, False)

	End Function

	Public Shared Function gsWriteEntityButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String, ByVal bNew As Boolean) As String

		Return gsWriteEntityButtonOld(oClientInfo, sCtlName, sEntity, bSearch, bEdit, bSmall, sStyles, bMethods, sUserData, bNew, "")

	End Function

	Public Shared Function gsWriteEntityButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sEntity As String, ByVal bSearch As Boolean, ByVal bEdit As Boolean, ByVal bSmall As Boolean, ByVal sStyles As String, ByVal bMethods As Boolean, ByVal sUserData As String, ByVal bNew As Boolean, ByVal sMenuName As String) As String

		Dim sReturn As String

		If sMenuName = "" Then sMenuName = sCtlName

		' The name has to be grouped in the post message again (cmd is not in the name)
		If Left(sCtlName, 3) = "cmd" Then sCtlName = Mid(sCtlName, 4)
		If Left(sMenuName, 3) = "cmd" Then sMenuName = Mid(sMenuName, 4)

		' sStyles ends up as an unquoted style attribute. "" becomes "style=width:15px;...", and
		' 'style="color:red"' loses its quotes and becomes "style=color:red;width:15px;...".
		If sStyles = "" Then
			sStyles = "style="
		Else
			sStyles = Replace(sStyles, """", "", True)
			sStyles = sStyles & ";"
		End If

		If bSmall Then
			sStyles = sStyles & "width:15px;height:15px;padding:0px; "
		Else
			sStyles = sStyles & "width:15px;height:17px;padding:0px; "
		End If

		' The click calls gSetEventVariable with the event and then EntityButtonClick with the
		' menu id "mnu<menu>", which is the div written by gsWriteEntityContextMenuOld.
		sReturn = "<button type=""button"" id=""cmd" & sMenuName & """ name=""cmd" & sMenuName & """ " & sStyles
		sReturn = sReturn & " onclick=""gSetEventVariable(event);EntityButtonClick('mnu" & sMenuName & "')""><img src=""" & oClientInfo.sWebPageRoot & "/images/button_menu.gif""></button>"

		' The menu is built with the control name as "mnu<ctl>", but its div id and item names use
		' "mnu<menu>", which matches the id the button opens.
		Return sReturn & gsWriteEntityContextMenuOld(oClientInfo, "mnu" & sCtlName, sEntity, bSearch, bEdit, 115, False, bMethods, sUserData, bNew, "mnu" & sMenuName)
	End Function

	''' <summary>
	''' These overloads forward with sUserData "", then bDisabled False and sIcon "".
	''' </summary>
	Public Shared Function gsWriteOptionButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, Optional ByVal sStyles As String = "", Optional ByVal lWidth As Integer = 115, Optional ByVal bImage As Boolean = False) As String

		Return gsWriteOptionButtonOld(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, "")

	End Function

	Public Shared Function gsWriteOptionButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, ByVal sStyles As String, ByVal lWidth As Integer, ByVal bImage As Boolean, ByVal sUserData As String) As String

		Return gsWriteOptionButtonOld(oClientInfo, sCtlName, sCtlDesc, sData, sDesc, sStyles, lWidth, bImage, sUserData, False, "")

	End Function

	''' <summary>
	''' Older option button: a button plus a hidden context-menu div whose items come from the
	''' caller's ";"-lists. An empty description becomes a separator.
	''' </summary>
	Public Shared Function gsWriteOptionButtonOld(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sCtlName As String, ByVal sCtlDesc As String, ByVal sData As String, ByVal sDesc As String, ByVal sStyles As String, ByVal lWidth As Integer, ByVal bImage As Boolean, ByVal sUserData As String, ByVal bDisabled As Boolean, ByVal sIcon As String) As String

		Dim asData As String()
		Dim asDesc As String()
		Dim lCounter As Integer
		Dim lUIVersion As Integer
		Dim oFastString As New Sys.Tools.FastString
		Dim sItemStyle As String
		Dim lStringLen As Integer
		Dim lMaxLen As Integer

		asData = Split(sData, ";")
		' The descriptions are padded with 11 extra ";" before translation, so each data element
		' has a matching description slot.
		asDesc = Split(sDesc & ";;;;;;;;;;;", ";")
		Main.Dictionary.gbTranslateArray(oClientInfo, asDesc)

		lUIVersion = Main.Tools.glGetUIVersion(oClientInfo)

		' Adjust width to the longest entry
		If lWidth = 115 AndAlso lUIVersion >= 60 Then
			lMaxLen = 0
			For lCounter = 0 To UBound(asDesc)
				lStringLen = Len(asDesc(lCounter))
				If lStringLen > lMaxLen Then lMaxLen = lStringLen
			Next
			' With the default width of 115 and UI version 60 or higher, the menu widens for long
			' labels: a longest description over 16 characters sets the width to length × 7 + 10,
			' so 20 characters give 150.
			If lMaxLen > 16 Then lWidth = lMaxLen * 7 + 10
		End If

		' Remove "cmd" to group in post message correctly
		If Left(sCtlName, 3) = "cmd" Then sCtlName = Mid(sCtlName, 4)

		oFastString.bAppend("<button type=""button"" id=""cmd" & sCtlName & """ name=""cmd" & sCtlName & """ " & sStyles)

		If bDisabled Then oFastString.bAppend(" DISABLED ")

		' The button opens its menu through EntityButtonClick with the id "mnu<name>".
		oFastString.bAppend(" onclick=""gSetEventVariable(event);EntityButtonClick('mnu" & sCtlName & "')"">")

		' Build Button Icon
		If Not sIcon = "" Then
			' First test for inbuilt icon if sIcon does not start with "/"
			If Left(sIcon, 1) <> "/" Then sIcon = "/images/button/" & sIcon
			oFastString.bAppend("<table cellpadding=0 cellspacing=0><tr>")
			oFastString.bAppend("<td><img src=""" & oClientInfo.sWebPageRoot & sIcon & """></td><td><nobr>&nbsp;")
		End If

		' chk if sCtlDesc starts wth <img. If yes, then do not translate
		If Not LCase(Left(sCtlDesc, 4)) = "<img" Then sCtlDesc = Main.Dictionary.gsTranslate(oClientInfo, sCtlDesc)
		oFastString.bAppend(sCtlDesc)

		If bImage Then
			If Not sIcon = "" Then oFastString.bAppend("</nobr></td><td>")
			If bDisabled Then
				oFastString.bAppend("<img src=""" & oClientInfo.sWebPageRoot & "/images/arrow_down_dis.gif"">")
			Else
				oFastString.bAppend("<img src=""" & oClientInfo.sWebPageRoot & "/images/arrow_down.gif"">")
			End If
		End If
		If Not sIcon = "" Then oFastString.bAppend("</nobr></td></tr></table>")

		oFastString.bAppend("</button>")

		' Unlike the entity menu div, this one takes a px unit, a tabindex and left-aligned text.
		oFastString.bAppend("<div class=""clsContextMenu"" id=""mnu" & sCtlName & """ name=""mnu" & sCtlName & """ tabindex=0 style=""width:" & CStr(lWidth) & "px;text-align:left;"">" & vbCrLf)

		lWidth = lWidth - 13
		If lWidth < 0 Then lWidth = 20

		sItemStyle = ""
		sItemStyle = " style=""width:" & CStr(lWidth) & "px;overflow:hidden;display:inline-block;"" "

		For lCounter = 0 To UBound(asData)
			' Here the separator test is on the description, not the data value, so an entry
			' without a label is drawn as a rule.
			If asDesc(lCounter) = "" Then
				oFastString.bAppend("<hr style=""padding:0px;"">")
			Else
				' Descriptions are escaped for angle brackets before being written as anchor text.
				' Data values are written into wfMethod unchanged.
				asDesc(lCounter) = Replace(asDesc(lCounter), "<", "&lt;", True)
				asDesc(lCounter) = Replace(asDesc(lCounter), ">", "&gt;", True)
				oFastString.bAppend("<a class=""clsContextMenuItem"" " & sItemStyle & " tabindex=-1 " & msContextMenuEvents(sUserData) & "wfCtlName=""mnu" & sCtlName & """ wfMethod=""" & asData(lCounter) & """ >" & asDesc(lCounter) & "</a><br>" & vbCrLf)
			End If
		Next

		oFastString.bAppend("</div>" & vbCrLf)

		Return oFastString.sString
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Builds data- and descriptionparameterstrings for User-SystemTasks
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbGetUserComboValues(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDataCombo As String, ByVal sParams As String, ByRef sDescriptions As String, ByRef sValues As String) As Boolean

		' Resolves a user combo to an object that implements IAspUserCombo, then lets that object
		' fill the descriptions and values. Returns False, with a logged event, when the
		' tsUserCombo row is missing or the object cannot be created.
		Dim oUserCombo As IAspUserCombo
		Dim rsUserCombo As Sys.Data.Recordset
		Dim sDataComboName As String
		Dim asHelp() As String
		Dim oError As System.Exception

		' Only the last dotted segment is the lookup key, so "Module.MyCombo" is looked up as
		' "MyCombo".
		If InStr(-1, sDataCombo, ".", True) = 0 Then
			sDataComboName = sDataCombo
		Else
			asHelp = Split(sDataCombo, ".")
			sDataComboName = asHelp(UBound(asHelp))
		End If

		rsUserCombo = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "BusinessComponent,BusinessTaskFullName", "tsUserCombo", "UserComboName=" & DataTools.gsStr2Sql(sDataComboName), "", "", wfEnumDataSources.wfDataSourceData)

		If rsUserCombo.EOF Then
			oClientInfo.LogSysEvent("UserCombo missing in table tsUserCombo: " & sDataCombo)
			Return False
		Else
			Try
				' The object is created from the row's BusinessComponent and BusinessTaskFullName
				' columns and cast to IAspUserCombo. Any failure in creation or casting is logged
				' and reported as False.
				oUserCombo = CType(CreateObject(rsUserCombo.Item(0).sValue, rsUserCombo.Item(1).sValue), IAspUserCombo)
			Catch oError
				oClientInfo.LogSysEvent("Error Creating object for UserCombo: " & sDataCombo)
				Return False
			End Try
			' The result and both ByRef strings come directly from the user combo object.
			Return oUserCombo.gbGetUserCombo(oClientInfo, sParams, sDescriptions, sValues)
		End If
	End Function
#End Region


#Region "Private Functions, Classes, Subs, Enum and Structures"
	''' <summary>
	''' Builds the event attributes shared by every old-style menu item: hover and focus switch the
	''' CSS class, a key press calls gOnContextMenuKeyDown, and a click evaluates
	''' &lt;wfCtlName&gt;Click('&lt;wfMethod&gt;','&lt;userdata&gt;'). For example, mnuX with
	''' command Edit and data 42 calls mnuXClick('Edit','42'). Apostrophes are removed from
	''' sUserData first, because it is embedded in single-quoted JS strings.
	''' </summary>
	Private Shared Function msContextMenuEvents(ByVal sUserData As String) As String

		Dim sCheck As String

		' Anführungszeichen (Apostrophe) aus dem Argument sUserData entfernen
		sUserData = Replace(sUserData, "'", "", True)
		sCheck = ""

		' allways use mouseover and mouseout ... to have underliend links on non active browsers
		sCheck = sCheck & " onmouseover=""this.className='clsContextMenuItemHover';"" "
		sCheck = sCheck & " onmouseout=""this.className='clsContextMenuItem';"" "
		sCheck = sCheck & " onfocus=""this.className='clsContextMenuItemHover';"" "
		sCheck = sCheck & " onblur=""this.className='clsContextMenuItem';"" "

		sCheck = sCheck & " onkeydown=""gOnContextMenuKeyDown(this.getAttribute('wfCtlName'),this.getAttribute('wfMethod'),'" & sUserData & "')"" "
		sCheck = sCheck & " onclick=""eval(this.getAttribute('wfCtlName') + 'Click(\'' + this.getAttribute('wfMethod') + '\',\'" & sUserData & "\')')"" "

		Return sCheck
	End Function

	'  Sub for bringing SettingsString for ContextMenu back to calling sub
	Friend Shared Sub mGetBaseEditSettingsMethods(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEntity As String, ByVal bBaseEdit As Boolean, ByRef sSettingYes As String, ByRef sSettingNo As String)
		' sSettingYes : Settings which have to be displayed in any case
		' sSettingNo : Settings which may not be shown
		' Both Settings are returned after processing here via Reference

		Dim lSettingsID As Int32
		' The sub returns, through ByRef, the user's per-entity method settings for the chosen
		' scope as ";"-delimited name lists: shown methods in sSettingYes and hidden methods in
		' sSettingNo.
		Dim rs As Sys.Data.FastRecordset
		Dim sFields As String

		' Get settings from tsSettings to find SettingID
		lSettingsID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SettingID", "tsBaseEditSettings", "EntityName=" & DataTools.gsStr2Sql(sEntity) & " AND UserName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, wfEnumDataSources.wfDataSourceData)

		' The scope picks the flag column: ShowInDialog for base edit or detail, ShowInContext for
		' the context menu.
		If bBaseEdit Then
			' BaseEdit / Detail Methods
			sFields = "MethodName,ShowInDialog"
		Else
			' Context Methods
			sFields = "MethodName,ShowInContext"
		End If

		' Both lists start with ";" and every name is followed by ";", so a caller can search for
		' ";Name;" and match whole names only. For example, A shown and B hidden give ";A;" and
		' ";B;".
		sSettingYes = ";"
		sSettingNo = ";"

		' SettingID 0 means the user has no settings for the entity. Both lists then remain ";",
		' and no method is forced to show or hide.
		If lSettingsID = 0 Then
			' there are no entries in tsSettings
		Else
			rs = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, "tsBaseEditSettingMethods", "SettingID=" & CStr(lSettingsID), "", "", wfEnumDataSources.wfDataSourceData)
			While Not rs.EOF
				' Each method with a true flag goes to the yes list and every other method to the
				' no list.
				If rs.Item(1).bValue Then
					sSettingYes = sSettingYes & rs.Item(0).sValue & ";"
				Else
					sSettingNo = sSettingNo & rs.Item(0).sValue & ";"
				End If
				rs.MoveNext()
			End While
		End If
	End Sub

#End Region

End Class
