' Fills a tree view on demand with report menu entries, one parent level per call. An empty
' ParentNodeID adds a single "MIS_CustomReports" root node. That root expands into report group
' nodes plus reports that have no group. A "MIS_CustomReportGroup_<id>" node expands into the
' reports of that group. Custom reports appear only when the user has read permission on the item,
' and each leaf's sData packs a page URL, a command name and 0, separated by "$;$".
Imports dorrador.FrontendSystem
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

Public Class MenuTree
	Implements dorrador.Sys.Main.ISysEvents2

	Private Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo
	End Sub

	Private Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
	End Sub

	Private Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter
		Try
			' When EditionTools.bKaufmann returns True, the handler adds no nodes at all.
			If dorrador.Sys.Permissions.EditionTools.bKaufmann(oClientInfo) = True Then Exit Sub
			Dim oDyn As dorrador.Sys.Tools.DynamicObject = CType(oParam, dorrador.Sys.Tools.DynamicObject)
			Dim oRS As Recordset
			Dim sSql As String
			' The EntityID of the CustomReports entity is the entity number used in every item
			' permission check below.
			Dim lEntNo As Int32 = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName='CustomReports'")
			Dim sParentNodeID As String = oDyn.sProp("ParentNodeID")
			Dim sParentNodeData As String = oDyn.sProp("ParentNodeData")
			Dim sUserData As String = oDyn.sProp("UserData")
			Dim aryNodes As dorrador.Sys.Tools.Collection = CType(oDyn.vntProp("Nodes"), dorrador.Sys.Tools.Collection)
			Dim sData As String
			' Root request: the root node is added only if at least one readable custom report or
			' one smart report flagged ShowInMenu exists.
			If sParentNodeID = "" Then
				Dim oNode As FrontendSystem.AspTools.AspTreeViewNode
				sSql = "SELECT * FROM tdCustomReports WHERE CreateMenu=-1 ORDER BY ReportDesc"
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					'kein Massendruck und der Benutzer hat keine Rechte auf diese Daten
					If Not dorrador.Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, lEntNo, oRS.Item("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly) Then
						oRS.Delete()
					Else
						oRS.MoveNext()
					End If
				Loop
				If oRS.RecordCount > 0 OrElse DataMethods.gbDBExists(oClientInfo, "*", "tdSmartReports", "ShowInMenu=-1", wfEnumDataSources.wfDataSourceData) Then
					oNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReports", Dictionary.gsTranslate(oClientInfo, "Eigene Berichte"), True, False)
					aryNodes.Add(oNode)
				End If
				oRS.Close()
			End If
			' Group level: a group is listed only if it contains at least one menu custom report
			' or one menu smart report, so empty groups never appear.
			If sParentNodeID = "MIS_CustomReports" Then
				Dim oNode As FrontendSystem.AspTools.AspTreeViewNode
				sSql = "SELECT * FROM tdCustomReportGroups as t1 WHERE Exists( SELECT * FROM tdCustomReports WHERE CustomReportGroup=t1.CustomReportGroupID  AND CreateMenu=-1 ) OR Exists( SELECT * FROM tdSmartReports WHERE ReportGroup=t1.CustomReportGroupID  AND ShowInMenu=-1 )"
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					oNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReportGroup_" & oRS.Item("CustomReportGroupID").sValue, oRS.Item("CustomReportGroupDesc").sValue, True, False)
					aryNodes.Add(oNode)
					oRS.MoveNext()
				Loop
				oRS.Close()
			End If
			' Reports whose group id has no row in tdCustomReportGroups are placed directly under
			' the root. Custom reports are permission-checked here, and smart reports are added
			' without an item permission check.
			If sParentNodeID = "MIS_CustomReports" Then
				Dim oNode As FrontendSystem.AspTools.AspTreeViewNode
				sSql = "SELECT * FROM tdCustomReports as t1 WHERE NOT Exists( SELECT * FROM tdCustomReportGroups WHERE CustomReportGroupID=t1.CustomReportGroup)  AND CreateMenu=-1  ORDER BY ReportDesc"
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					If dorrador.Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, lEntNo, oRS.Item("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly) Then
						oNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_" & oRS.Item("ReportID").sValue, oRS.Item("ReportDesc").sValue, False, False)
						sData = "System/CustomReporting/reportprintchoice.aspx?ReportID=" & oRS.Item("ReportID").sValue
						' For ReportID 12, sData becomes
						' "System/CustomReporting/reportprintchoice.aspx?ReportID=12$;$CustomReportPrintChoice_12$;$0".
						oNode.sData = sData & "$;$CustomReportPrintChoice_" & oRS.Item("ReportID").sValue & "$;$0"
						oNode.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
						aryNodes.Add(oNode)
					End If
					oRS.MoveNext()
				Loop
				oRS.Close()
				sSql = "SELECT * FROM tdSmartReports as t1 WHERE NOT Exists( SELECT * FROM tdCustomReportGroups WHERE CustomReportGroupID=t1.ReportGroup)  AND ShowInMenu=-1  ORDER BY ReportDesc"
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					oNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_SR_" & oRS.Item("ReportID").sValue, oRS.Item("ReportDesc").sValue, False, False)
					oNode.sData = "system/reports/Main/ReportPrint.aspx?SmartReportID=" & oRS.Item("ReportID").lValue & "$;$SmartReportPrint_" & oRS.Item("ReportID").lValue & "$;$0"
					oNode.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
					aryNodes.Add(oNode)
					oRS.MoveNext()
				Loop
				oRS.Close()
			End If
			' "MIS_CustomReportGroup_" is exactly 22 characters. Leaf ids such as
			' "MIS_CustomReport_SR_5" therefore do not match.
			If Left(sParentNodeID, 22) = "MIS_CustomReportGroup_" Then
				' The group id is the third "_"-separated part of the node id. For
				' "MIS_CustomReportGroup_7" the parts are MIS, CustomReportGroup and 7, so the
				' filter becomes CustomReportGroup=7.
				sSql = "SELECT * FROM tdCustomReports WHERE CreateMenu=-1 " & _
						" AND CustomReportGroup=" & dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Tools.StringFunctions.Split(sParentNodeID, "_")(2)) & _
						" ORDER BY ReportDesc "
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					'kein Massendruck und der Benutzer hat keine Rechte auf diese Daten
					If Not dorrador.Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, lEntNo, oRS.Item("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly) Then
						oRS.Delete()
					Else
						oRS.MoveNext()
					End If
				Loop
				' The permission pass leaves the cursor at EOF, so it must rewind before building
				' nodes. The RecordCount guard avoids MoveFirst on an empty set.
				If oRS.RecordCount > 0 Then oRS.MoveFirst()
				Do While Not oRS.EOF
					Dim oNode As FrontendSystem.AspTools.AspTreeViewNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_" & oRS.Item("ReportID").sValue, oRS.Item("ReportDesc").sValue, False)
					sData = "System/CustomReporting/reportprintchoice.aspx?ReportID=" & oRS.Item("ReportID").sValue
					oNode.sData = sData & "$;$CustomReportPrintChoice_" & oRS.Item("ReportID").sValue & "$;$0"
					oNode.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
					aryNodes.Add(oNode)
					oRS.MoveNext()
				Loop
				oRS.Close()
				sSql = "SELECT * FROM tdSmartReports WHERE ShowInMenu=-1 " & _
						" AND ReportGroup=" & dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Tools.StringFunctions.Split(sParentNodeID, "_")(2)) & _
						" ORDER BY ReportDesc "
				oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
				Do While Not oRS.EOF
					Dim oNode As FrontendSystem.AspTools.AspTreeViewNode = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_SR_" & oRS.Item("ReportID").sValue, oRS.Item("ReportDesc").sValue, False)
					oNode.sData = "system/reports/Main/ReportPrint.aspx?SmartReportID=" & oRS.Item("ReportID").lValue & "$;$SmartReportPrint_" & oRS.Item("ReportID").lValue & "$;$0"
					oNode.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
					aryNodes.Add(oNode)
					oRS.MoveNext()
				Loop
				oRS.Close()
			End If
		Catch ex As Exception
			oClientInfo.LogSysEvent("error in sys.print.menutree.ISysEvents2_OnBefore:" & ex.Message)
		End Try
	End Sub
End Class
