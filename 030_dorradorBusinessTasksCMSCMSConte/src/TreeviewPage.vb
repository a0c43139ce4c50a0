' Renders a tree view content item as HTML. gsGetContent reads the item's settings from
' tdCMSTreeview and fills an AspTreeView, either from a hierarchical entity table through
' mbInitTableValues and the recursive mInitTreeNodes, or from mail folders. It then rewrites the
' image and text placeholders in the generated HTML into links. Expanded nodes are tracked in a
' status string of IDs separated by "$_$", and each node's image link toggles its own ID in that
' string. mbInitTableValues must fill the module fields before mInitTreeNodes runs.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendControls.AspControls
Imports dorrador.FrontendApp.ASPMailTools

Public Class TreeviewPage
	Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

	''' <summary>
	''' Entity metadata loaded by mbInitTableValues: the table, its index field and that field's
	''' type, the tree-path field and the description field. mInitTreeNodes builds its queries from
	''' these.
	''' </summary>
	Private msEntityTable As String
	Private msNameField As String
	Private mlNameFieldType As Integer
	Private msTreeField As String
	Private msDescField As String
	Private mbStringType As Boolean
	Private msMainTree As String
	''' <summary>
	''' Node image HTML for expanded and collapsed nodes. gsGetContent sets these only when the
	''' configured image IDs are nonzero.
	''' </summary>
	Private msImageOpen As String
	Private msImageClose As String

	Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

		Dim sContent As String = ""
		Dim lStartTagContentPos As Integer, lEndTagContentPos As Integer
		Dim lStartTagTitlePos As Integer, lEndTagTitlePos As Integer
		Dim oCMSInfo As ASPCMSInfo
		Dim oTree As AspTreeView
		Dim rs As Recordset
		Dim asTmp() As String
		Dim sContentText As String = ""
		Dim sLink As String = ""
		Dim sImgHTML As String = ""
		Dim sTitleHTML As String = ""
		Dim sStatusLink As String = ""
		Dim lImageIDStatus As Integer
		Dim lStatusImage As Integer
		Dim lStatusDesc As Integer
		Dim lTargetSiteGroupID As Integer
		Dim lTargetSiteID As Integer
		Dim sTreeTable As String = ""
		Dim sTreeIDField As String = ""
		Dim sTreeStatusGet As String = ""
		Dim sTreeChosenNameValue As String = ""
		Dim sTreeChosenDBValue As String = ""

		Try
			oCMSInfo = DirectCast(oInfo, ASPCMSInfo)

			rs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSTreeview", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
			' The position variables are reused here to hold settings. lEndTagContentPos holds
			' ShowLines, lStartTagContentPos holds the open image ID and lStartTagTitlePos holds
			' the close image ID. They become string positions only after the tree HTML is built.
			If Not rs.EOF Then
				sTreeTable = rs.Fields("TreeSource").sValue
				sTreeIDField = rs.Fields("TreeType").sValue
				lStatusImage = rs.Fields("TargetStatus").lValue
				lStatusDesc = rs.Fields("ClauseStatus").lValue
				lEndTagContentPos = rs.Fields("ShowLines").lValue
				lStartTagContentPos = rs.Fields("ImageOpen").lValue
				lStartTagTitlePos = rs.Fields("ImageClose").lValue
				lTargetSiteGroupID = rs.Fields("TargetSiteGroupID").lValue
				lTargetSiteID = rs.Fields("TargetSiteID").lValue
				lImageIDStatus = rs.Fields("IDStatus").lValue

			End If
			rs.Close()


			' A missing source, or the Groups source without an entity name, yields empty content.
			' An unknown source does the same in the Case Else below.
			If (sTreeTable = "Groups" And sTreeIDField = "") Or sTreeTable = "" Then
				gsGetContent = ""
				Exit Function
			End If
			' This is the current expanded-state string, for example "$_$12$_$7$_$". It sets the
			' initial expansion and is the basis for the toggle links built below.
			sTreeStatusGet = ASPCMSFunctions.gsStatusGetValue(oCMSInfo, lStatusImage)

			If lStartTagContentPos <> 0 Then
				msImageOpen = ImagePage.gsGetImage(oInfo, lStartTagContentPos)
			End If
			If lStartTagTitlePos <> 0 Then
				msImageClose = ImagePage.gsGetImage(oInfo, lStartTagTitlePos)
			End If

			oTree = New AspTreeView(oCMSInfo.oClientInfo, "tvwTree_" & lContentID)

			Select Case sTreeTable
				Case "Groups"
					mbInitTableValues(oCMSInfo, sTreeIDField)
					' For site groups with no description status configured, the tree starts at
					' the current group. Otherwise the key comes from that status value and is
					' quoted or converted according to the index field type. Other types leave the
					' filter empty, so msMainTree is not looked up.
					If sTreeIDField = "CMSSiteGroups" And lStatusDesc = 0 Then
						sTreeChosenDBValue = CStr(oCMSInfo.lGroupID)
						sTreeChosenNameValue = msNameField & "=" & sTreeChosenDBValue
					Else
						sTreeChosenDBValue = ASPCMSFunctions.gsStatusGetValue(oCMSInfo, lStatusDesc)
						Select Case mlNameFieldType
							Case 0
								sTreeChosenNameValue = msNameField & "=" & DataTools.gsStr2Sql(sTreeChosenDBValue)
							Case 1
								sTreeChosenNameValue = msNameField & "=" & DataTypeFunctions.glCInt(sTreeChosenDBValue)
						End Select
					End If

					If sTreeChosenNameValue <> "" Then

						msMainTree = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, msTreeField, msEntityTable, sTreeChosenNameValue, "", wfEnumDataSources.wfDataSourceData)

					End If

					oTree.bDrawLines = DataTypeFunctions.gbCBool(lEndTagContentPos)
					mInitTreeNodes(oCMSInfo, oTree.Nodes, msMainTree, sTreeStatusGet)

				Case "MailFolderPublic"

					MailEditor.gbSetSubNodes(oCMSInfo.oClientInfo, "", oTree.Nodes, "-1", "*", oCMSInfo.sUserInitals)
					oTree.bDrawLines = DataTypeFunctions.gbCBool(lEndTagContentPos)
					' MailEditor fills the mail folders, with "*" for public folders and the
					' user's initials for private ones. Expansion uses the same status string.
					oTree.bSetExpandedNodes(sTreeStatusGet, "$_$", False)

				Case "MailFolderPrivate"

					MailEditor.gbSetSubNodes(oCMSInfo.oClientInfo, "", oTree.Nodes, "-1", oCMSInfo.sUserInitals, oCMSInfo.sUserInitals)
					oTree.bDrawLines = DataTypeFunctions.gbCBool(lEndTagContentPos)
					oTree.bSetExpandedNodes(sTreeStatusGet, "$_$", False)

				Case Else
					gsGetContent = ""
					Exit Function
			End Select

			' The plain HTML holds the placeholders $StartImage$id@;@src$EndImage$ and
			' $StartText$id@;@text$EndText$ for each node. The loop below turns them into links.
			sContent = oTree.sGetHTMLPlain()

			lStartTagContentPos = StringFunctions.InStr(0, sContent, "$StartImage$", True)
			lStartTagTitlePos = lStartTagContentPos

			lStartTagContentPos = lStartTagContentPos + StringFunctions.Len("$StartImage$")
			lEndTagContentPos = StringFunctions.InStr(lStartTagContentPos, sContent, "$EndImage$", True)
			lStartTagTitlePos = StringFunctions.InStr(0, sContent, "$StartText$", True)
			lEndTagTitlePos = lStartTagTitlePos

			lStartTagTitlePos = lStartTagTitlePos + StringFunctions.Len("$StartText$")
			lEndTagTitlePos = StringFunctions.InStr(lStartTagTitlePos, sContent, "$EndText$", True)

			' Each pass handles the first image placeholder and the first text placeholder,
			' replaces them, and then searches again from the start. Start positions are offset by
			' the marker length, so they are never 0 after a search. The end-position tests are
			' what stop the loop once no marker remains.
			Do While (lStartTagContentPos > 0 And lEndTagContentPos > 0) Or (lStartTagTitlePos > 0 And lEndTagTitlePos > 0)

				If lStartTagContentPos > 0 And lEndTagContentPos > 0 Then
					sImgHTML = StringFunctions.Mid(sContent, lStartTagContentPos, lEndTagContentPos - lStartTagContentPos)

					asTmp = StringFunctions.Split(sImgHTML, "@;@")
					sLink = "<IMG id=""" & asTmp(0) & """ BORDER=""0"" src=""" _
					& asTmp(1)

					sLink = sLink & """></IMG>"

					' The image link carries the status with this node toggled. With status
					' "$_$12$_$", node 12 yields "" and node 7 yields "$_$12$_$7$_$".
					sStatusLink = sTreeStatusGet
					If sStatusLink = "" Then
						sStatusLink = "$_$" & asTmp(0) & "$_$"
					Else
						If StringFunctions.InStr(0, sStatusLink, "$_$" & asTmp(0) & "$_$", True) > 0 Then
							sStatusLink = StringFunctions.Replace(sStatusLink, "$_$" & asTmp(0) & "$_$", "$_$", True)
							If sStatusLink = "$_$" Then
								sStatusLink = ""
							End If
						Else
							sStatusLink = sTreeStatusGet & asTmp(0) & "$_$"
						End If
					End If
					' The status is set only while gsGetLink runs and is cleared right after, so
					' it applies to this one link.
					ASPCMSFunctions.gStatusLinkSet(oCMSInfo, lStatusImage, sStatusLink)

					' In site-group trees the image link targets the node's own group; otherwise
					' it targets the current group.
					If sTreeIDField = "CMSSiteGroups" Then
						sLink = ASPCMSFunctions.gsGetLink(oCMSInfo, sLink, oCMSInfo.lSiteID, DataTypeFunctions.glCInt(asTmp(0)), oCMSInfo.lCurrentFormatID)
					Else
						sLink = ASPCMSFunctions.gsGetLink(oCMSInfo, sLink, oCMSInfo.lSiteID, oCMSInfo.lGroupID, oCMSInfo.lCurrentFormatID)
					End If
					ASPCMSFunctions.gStatusLinkClear(oCMSInfo)

				Else
					sImgHTML = ""
					sLink = ""
				End If

				If lStartTagTitlePos > 0 And lEndTagTitlePos > 0 Then

					sTitleHTML = StringFunctions.Mid(sContent, lStartTagTitlePos, lEndTagTitlePos - lStartTagTitlePos)

					asTmp = StringFunctions.Split(sTitleHTML, "@;@")
					' Without a target site or group the text stays plain. Otherwise the node ID
					' is passed as status lImageIDStatus to a link on the target.
					If lTargetSiteGroupID = 0 And lTargetSiteID = 0 Then
						sContentText = asTmp(1)
					Else
						ASPCMSFunctions.gStatusLinkSet(oCMSInfo, lImageIDStatus, asTmp(0))
						sContentText = ASPCMSFunctions.gsGetLink(oCMSInfo, asTmp(1), lTargetSiteID, lTargetSiteGroupID, oCMSInfo.lCurrentFormatID)
						ASPCMSFunctions.gStatusLinkClear(oCMSInfo)
					End If
				Else
					sTitleHTML = ""
					sContentText = ""
				End If

				' The whole placeholder, including its payload, is replaced, so identical
				' placeholders elsewhere are replaced in the same pass.
				sContent = StringFunctions.Replace(sContent, "$StartImage$" & sImgHTML & "$EndImage$", sLink, True)
				sContent = StringFunctions.Replace(sContent, "$StartText$" & sTitleHTML & "$EndText$", sContentText, True)

				lStartTagContentPos = StringFunctions.InStr(0, sContent, "$StartImage$", True)

				lStartTagContentPos = lStartTagContentPos + StringFunctions.Len("$StartImage$")
				lEndTagContentPos = StringFunctions.InStr(lStartTagContentPos, sContent, "$EndImage$", True)

				lStartTagTitlePos = StringFunctions.InStr(0, sContent, "$StartText$", True)
				lStartTagTitlePos = lStartTagTitlePos + StringFunctions.Len("$StartText$")
				lEndTagTitlePos = StringFunctions.InStr(lStartTagTitlePos, sContent, "$EndText$", True)
				sStatusLink = ""
			Loop

			gsGetContent = sContent

		Catch ex As Exception
			gsGetContent = ""
			Throw New wfAppException("Fehler bei Content Treeview (" & lContentID & "):" & ex.Message)

		End Try
	End Function

	''' <summary>
	''' Loads the entity's table metadata from tsEntities into the module fields. It returns False,
	''' leaving the fields unchanged, when the entity is unknown.
	''' </summary>
	Private Function mbInitTableValues(ByVal oCMSInfo As ASPCMSInfo, ByVal sEntity As String) As Boolean
		Dim rs As Recordset

		rs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tsEntities", "EntityName=" & DataTools.gsStr2Sql(sEntity), "", "", wfEnumDataSources.wfDataSourceData)
		If rs.EOF Then
			rs.Close()
			Return False
		Else
			msEntityTable = rs("DBTableName").sValue
			msNameField = rs("DBIndexField").sValue
			mlNameFieldType = rs("DBIndexFieldType").lValue
			msDescField = rs("DescriptionField").sValue
			msTreeField = rs("GroupTreeField").sValue
			' Without a configured tree field, the field name is derived by dropping the entity's
			' last character and adding "Tree", so "CMSSiteGroups" gives "CMSSiteGroupTree".
			If msTreeField = "" Then
				msTreeField = StringFunctions.Left(sEntity, StringFunctions.Len(sEntity) - 1) & "Tree"
			End If
			mbStringType = (rs("DBIndexFieldType").lValue = 0)
			rs.Close()
			Return True
		End If

	End Function

	''' <summary>
	''' Adds one level of nodes whose tree path is the parent path plus four characters and a dot,
	''' since SQL LIKE "_" matches one character. For example, parent "0001." finds "0001.0002.".
	''' Nodes come ordered by path, and the method recurses into nodes that have children.
	''' </summary>
	Private Sub mInitTreeNodes(ByVal oCMSInfo As ASPCMSInfo, ByVal oNodes As AspTreeViewNodes, ByVal sParentTree As String, ByVal sExpanded As String)

		Dim bHasChilds As Boolean
		Dim oNode As AspTreeViewNode
		Dim rs As Recordset
		Dim sFilter As String, sValue As String, sDescription As String = "", sTag As String, sTreeTag As String

		sFilter = msTreeField & " Like " & DataTools.gsStr2Sql(sParentTree & "____.")
		rs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, msTreeField & " AS GroupTree," & msNameField & " AS GroupName," & msDescField & " AS GroupDesc", msEntityTable, sFilter, "", msTreeField, wfEnumDataSources.wfDataSourceData)
		sTag = oCMSInfo.oFormat.sGetFormat(oCMSInfo, oCMSInfo.lCurrentFormatID)

		Do While Not rs.EOF
			bHasChilds = False
			' A separate count query per row decides whether the node shows children.
			If DataMethods.glGetDBCount(oCMSInfo.oClientInfo, msEntityTable, msTreeField & " Like " & DataTools.gsStr2Sql(rs("GroupTree").sValue & "____."), "*", wfEnumDataSources.wfDataSourceData) > 0 Then bHasChilds = True
			sValue = rs("GroupName").sValue
			sDescription = ""
			If sTag <> "" Then sDescription = "<FONT " & sTag & " >"
			sDescription = sDescription & rs("GroupDesc").sValue
			If sTag <> "" Then sDescription = sDescription & "</FONT>"
			oNode = oNodes.Add(sValue, sDescription, bHasChilds, -1)
			' Only an expanded node passes the status string to its children, so every descendant
			' of a collapsed node stays collapsed.
			If StringFunctions.InStr(0, sExpanded, "$_$" & sValue & "$_$", True) > 0 Then
				oNode.bExpanded = True
				sTreeTag = sExpanded
			Else
				oNode.bExpanded = False
				sTreeTag = ""
			End If
			oNode.sExpandedImage = msImageOpen
			oNode.sImage = msImageClose

			If bHasChilds Then mInitTreeNodes(oCMSInfo, oNode.Nodes, rs("GroupTree").sValue, sTreeTag)

			rs.MoveNext()
		Loop
		rs.Close()

	End Sub

End Class
