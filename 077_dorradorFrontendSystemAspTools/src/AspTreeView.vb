Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

Public Class AspTreeView

	''' <summary>
	''' Depth limit for sGetHTML; nodes at level 200 or deeper are silently left out of the markup.
	''' </summary>
	Private Const MAXLEVELS As Integer = 200
	''' <summary>
	''' Depth limit for sGetHTMLPlain; deeper nodes are skipped, and the value also sets the COLSPAN
	''' of the text cell.
	''' </summary>
	Private Const MAXLEVELSPLAIN As Integer = 30

	Public sTreeDataPage As String
	Public sUserData As String
	Public sStyles As String
       Public bInsertNotUniqueNodes As Boolean
	Public sContextMenu As String
	Public bDragDropSource As Boolean
       Public bDragDropTarget As Boolean
       Public bDragDropCopyTarget As Boolean
	Public bHighFirstLevel As Boolean

	''' <summary>
	''' Supplies the web page root for image, CSS and script URLs, the browser detection and the
	''' system event log.
	''' </summary>
	Friend moClientInfo As Sys.Data.ClientInfo
	''' <summary>
	''' Prefixed with "tv" in every element ID the tree emits, so two trees on one page need
	''' different IDs to keep their element IDs apart.
	''' </summary>
	Private msID As String
	Private moNodes As AspTreeViewNodes
	' mbDrawLines: Fügt vor jedem Node immer alle Linien ein (verlängerung der Verbindung der oberen Ebene)
	Private mbDrawLines As Boolean
	Private mbNoSelectMode As Boolean
	' mbNoUnderline: Bei Mouseover Underline anzeigen
	Private mbNoUnderline As Boolean


	Public ReadOnly Property Nodes() As AspTreeViewNodes
		Get
			' Created on first access, so the tree always has a root collection even when nothing
			' was loaded.
			If moNodes Is Nothing Then
				moNodes = New AspTreeViewNodes(Me, Nothing)
			End If
			Return moNodes
		End Get

	End Property

       ''' <summary>
       ''' Returns False when the XML does not parse (after logging the parser reason) or when any
       ''' node lacks an ID; nodes added before such a failure stay in the tree.
       ''' </summary>
       Public Function bInitFromXml(ByVal sXml As String) As Boolean

           Dim oXmlDoc As New Sys.Xml.XmlDocument

           If Not oXmlDoc.loadXML(sXml) Then

               moClientInfo.LogSysEvent("AspTreeView - Error reading Xml - " & oXmlDoc.parseError.reason)

               Exit Function

           End If

           bInitFromXml = mbInitFromXml(oXmlDoc.documentElement, Nodes)

       End Function

       ''' <summary>
       ''' Uses ";" as the default separator and also expands all ancestors of each listed node.
       ''' </summary>
       Public Function bSetExpandedNodes(ByVal sIDs As String) As Boolean
           Return bSetExpandedNodes(sIDs, ";")
       End Function

       Public Function bSetExpandedNodes(ByVal sIDs As String, ByVal sDelimiter As String) As Boolean
           Return bSetExpandedNodes(sIDs, sDelimiter, True)
       End Function

       ''' <summary>
       ''' IDs that match no node are ignored, and the result is always True. Expanding the
       ''' ancestors makes a deep node actually reachable, because a child row is only shown when
       ''' its parent is expanded.
       ''' </summary>
       Public Function bSetExpandedNodes(ByVal sIDs As String, ByVal sDelimiter As String, ByVal bWithParentNodes As Boolean) As Boolean
           ' An empty sIDs still yields one empty element, which is looked up like any other ID.
           Dim arrNodes() As String = Split(sIDs, sDelimiter)
           For i As Integer = 0 To UBound(arrNodes)
               Dim oNode As AspTreeViewNode = oGetNode(arrNodes(i))
               If Not oNode Is Nothing Then
                   oNode.bExpanded = True
                   If bWithParentNodes Then
                       ' Walks up through oParent until the root level, whose parent is Nothing,
                       ' and expands each node passed.
                       While Not oNode.oParent Is Nothing
                           oNode = oNode.oParent
                           oNode.bExpanded = True
                       End While
                   End If
               End If
           Next
           Return True
       End Function

	''' <summary>
	''' Sets bExpanded on every node at every depth; the result is always True.
	''' </summary>
	Public Function bExpandedAllNodes() As Boolean
		mSetExpanded(Me.Nodes, True)
		Return True
	End Function

	Public Function bCollapseAllNodes() As Boolean
		mSetExpanded(Me.Nodes, False)
		Return True
	End Function

	Public Property bDrawLines() As Boolean
		Get
			Return mbDrawLines
		End Get
		Set(ByVal bNewValue As Boolean)
			mbDrawLines = bNewValue
		End Set
	End Property

	Public Property bNoSelectMode() As Boolean
		Get
			Return mbNoSelectMode
		End Get
		Set(ByVal bNewValue As Boolean)
			mbNoSelectMode = bNewValue
		End Set
	End Property

	Public Property bNoUnderline() As Boolean
		Get
			Return mbNoUnderline
		End Get
		Set(ByVal bNewValue As Boolean)
			mbNoUnderline = bNewValue
		End Set
	End Property

	''' <summary>
	''' Searches depth first and returns the first node whose sID matches, or Nothing; with
	''' duplicate IDs, the one earliest in document order wins.
	''' </summary>
	Public Function oGetNode(ByVal sNodeID As String) As AspTreeViewNode
		oGetNode = moGetNode(Nodes, sNodeID)
	End Function

	''' <summary>
	''' The table tag carries the tree-wide flags as attributes set to "-1" (the same true marker
	''' the XML uses), followed by the data page, the user data and the currently selected node. The
	''' rows are then appended by mGetHTMLNode, starting at level 0 and visible.
	''' </summary>
	Public Function sGetHTML() As String

		Dim osHTML As New FastString
           ' Upper bound MAXLEVELS gives 201 slots; slot k holds the most recently rendered
           ' ancestor at level k.
           Dim ahLevels(MAXLEVELS) As AspTreeViewNode
		Dim bIsFireFox As Boolean
		osHTML.bAppend("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & moClientInfo.sWebPageRoot & "/css/wfStyleTreeView.css"">" & vbCrLf)
		osHTML.bAppend("<SCRIPT src=""" & moClientInfo.sWebPageRoot & "/ie50/js/wfAspTreeView.js""></SCRIPT>" & vbCrLf)
		osHTML.bAppend("<TABLE id=""tv" & msID & """ class=""clsTreeView"" ")
		If bDrawLines Then
			osHTML.bAppend(" wfDrawLines=""-1"" ")
		End If
           If mbNoSelectMode Then
               osHTML.bAppend(" wfNoSelectMode=""-1"" ")
           End If
           If bDragDropCopyTarget Then
               osHTML.bAppend(" wfDragDropCopyTarget=""-1"" ")
           End If
           If bDragDropTarget Then
               osHTML.bAppend(" wfDragDropTarget=""-1"" ")
           End If
           If bDragDropSource Then
			osHTML.bAppend(" wfDragDropSource=""-1"" ")
           End If
           If mbNoUnderline Then
               osHTML.bAppend(" wfNoUnderline=""-1"" ")
           End If
           If bHighFirstLevel Then
               osHTML.bAppend(" wfHighFirstLevel=""-1"" ")
           End If

           osHTML.bAppend(" wfTreeDataPage=""" & sTreeDataPage & """ ")
           osHTML.bAppend(" wfUserData=""" & sUserData & """ ")
           ' Gives the client the ID of the first selected node in depth-first order, or an empty
           ' value when none is selected.
           osHTML.bAppend(" wfTreeViewPrevSelectedNode=""" & sAttr(Me.sSelectedNode(Me.Nodes)) & """ ")
           ' The flag covers several browsers, not only the one in its name, and is passed down to
           ' change how bold text is rendered.
           bIsFireFox = (gbIsFireFox(moClientInfo) OrElse gbIsIENew(moClientInfo) OrElse gbIsEdge(moClientInfo) OrElse gbIsSafariNew(moClientInfo)) ' No names support
           ' This assignment writes to the public field, so later render calls reuse the default
           ' style even for a browser that would not have received it.
           If sStyles = "" AndAlso bIsFireFox Then sStyles = " style=""max-height:100%;"" "
           osHTML.bAppend(sStyles)
           osHTML.bAppend(" CELLSPACING=""0"" CELLPADDING=""0"" >" & vbCrLf)
           ' Root nodes start at level 0 with no indentation columns and are always rendered with
           ' the visible class.
           mGetHTMLNode(osHTML, Me.Nodes, ahLevels, 0, True, bIsFireFox)
           osHTML.bAppend(vbCrLf & "</TABLE>" & vbCrLf)
           sGetHTML = osHTML.sString
       End Function


       ''' <summary>
       ''' Renders the same tree as a table in which the indentation, icon and text each sit in
       ''' their own cells. Images and text are written as $StartImage$…$EndImage$ and
       ''' $StartText$…$EndText$ tokens holding the node ID and the value separated by "@;@". No
       ''' script include and fewer flags are emitted than in sGetHTML.
       ''' </summary>
       Public Function sGetHTMLPlain() As String
		Dim osHTML As New FastString
		Dim ahLevels(MAXLEVELSPLAIN) As AspTreeViewNode

		osHTML.bAppend("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & moClientInfo.sWebPageRoot & "/css/wfStyleTreeView.css"">" & vbCrLf)
		osHTML.bAppend("<TABLE id=""tv" & msID & """ class=""clsTreeView"" ")
		If bDrawLines Then
			osHTML.bAppend(" wfDrawLines=""-1"" ")
		End If
		If mbNoSelectMode Then
			osHTML.bAppend(" wfNoSelectMode=""-1"" ")
           End If
           osHTML.bAppend(" wfTreeDataPage=""" & sTreeDataPage & """ ")
           osHTML.bAppend(" wfUserData=""" & sUserData & """ ")
           osHTML.bAppend(sStyles)
		' The table takes the full width so that the COLSPAN of each text cell can fill the
		' remaining columns.
		osHTML.bAppend(" CELLSPACING=""0"" CELLPADDING=""0"" WIDTH=""100%"" border=0 >" & vbCrLf)
		Me.mGetHTMLNodePlain(osHTML, Me.Nodes, ahLevels, 0, True)
		osHTML.bAppend(vbCrLf & "</TABLE>" & vbCrLf)
		sGetHTMLPlain = osHTML.sString
	End Function


	''' <summary>
	''' Numbers the nodes depth first, in document order, starting at 1.
	''' </summary>
	Public Function bCreateAutoIDs() As Boolean
		bCreateAutoIDs = mbCreateAutoIDs(Me.Nodes, 0)
	End Function

	''' <summary>
	''' A selected node is returned without searching its children; otherwise the children are
	''' searched before the next sibling. The result is an empty string when nothing is selected.
	''' </summary>
	Public Function sSelectedNode(ByVal oNodes As AspTreeViewNodes) As String

		' Get Selected
		Dim oNode As AspTreeViewNode
		Dim sSelected As String = ""
		Dim sSelected2 As String

		For Each oNode In oNodes
			If oNode.bSelected Then
				sSelected = oNode.sID
				Exit For
			ElseIf oNode.Nodes.lCount > 0 Then
				sSelected2 = Me.sSelectedNode(oNode.Nodes)
				If sSelected2 <> "" Then
					sSelected = sSelected2
					Exit For
				End If
			End If
		Next

		sSelectedNode = sSelected

	End Function

       ''' <summary>
       ''' Emits one TR per node and then recurses into its children. bVisible picks the shown or
       ''' hidden row class and, for the children, comes only from this node's bExpanded. bFF turns
       ''' off the conversion of leading &lt;b&gt; text into a bold style.
       ''' </summary>
       Private Sub mGetHTMLNode(ByVal osHTML As FastString, ByVal oNodes As AspTreeViewNodes, ByVal oNodeArray() As AspTreeViewNode, ByVal lLevel As Integer, ByVal bVisible As Boolean, ByVal bFF As Boolean)

           Dim bIsIE As Boolean = gbIsIE(moClientInfo)
           Dim lMaxLines As Integer
           Dim lLoop As Integer

           ' Stops the recursion at the depth limit, so the row array is never indexed beyond its
           ' bound.
           If lLevel >= MAXLEVELS Then Exit Sub

           lMaxLines = MAXLEVELS - lLevel

           Dim oNode As AspTreeViewNode
           Dim sContextMenu As String
           Dim sEvents As String
           ' Each iteration writes the row attributes, the indentation and connector spans, the
           ' icon span and the text span, in that order.
           For Each oNode In oNodes

               osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf())
               osHTML.bAppend("<TR id=""tv" & msID & "_tr" & sAttr(oNode.sID) & """ wfNodeID=""" & sAttr(oNode.sID) & """ ")
               If oNode.oParent Is Nothing Then
                   osHTML.bAppend(" wfNodeParentID="""" ")
               Else
                   osHTML.bAppend(" wfNodeParentID=""" & sAttr(oNode.oParent.sID) & """ ")
               End If
               If bVisible Then
                   osHTML.bAppend(" class=""clsTreeNode"" ")
               Else
                   osHTML.bAppend(" class=""clsTreeNodeHide"" ")
               End If

               ' Delay-loaded nodes are forced to collapsed here, and their children are also
               ' skipped below, so their subtree never appears in this markup.
               If oNode.bCanHaveChilds Then
                   osHTML.bAppend(" wfExpandable=""-1"" ")
                   If oNode.bLoadDelayed Then
                       osHTML.bAppend(" wfLoadDelayed=""-1"" ")
                       ' This write changes the node itself, so later renders and sSelectedNode
                       ' calls see it collapsed too.
                       oNode.bExpanded = False
                   End If
               End If

               If oNode.bExpanded Then
                   osHTML.bAppend(" wfExpanded=""-1"" ")
               End If
               If Not oNode.sData = "" Then
                   osHTML.bAppend(" wfNodeData=""" & sAttr(oNode.sData) & """ ")
               End If

               ' A node's own context menu name overrides the tree-wide one; when both are empty,
               ' no handler is emitted.
               If Not oNode.sContextMenu = "" Then
                   sContextMenu = oNode.sContextMenu
               Else
                   sContextMenu = Me.sContextMenu
               End If
               If Not sContextMenu = "" Then
                   ' The menu name is appended to form the function name; for example a menu
                   ' "Folder" calls mOpenContextMenuFolder with the node ID, after first selecting
                   ' the node through wfTreeNodeTextClick.
                   sContextMenu = " oncontextmenu=' wfTreeNodeTextClick(""" & msID & """,""" & sJsAttr(oNode.sID) & """);  mOpenContextMenu" & sContextMenu & "(""" & sJsAttr(oNode.sID) & """);  event.cancelBubble=true;return(false);'"
                   osHTML.bAppend(sContextMenu)
               End If

               ' The client can read the depth here; roots are 0.
               osHTML.bAppend(" wfLevel=""" & lLevel & """ ")


               sEvents = ""
			' Drag handlers are added per row only for the roles enabled on the tree; the
			' copy-target flag is emitted only on the table.
			If bDragDropSource Then
				sEvents = sEvents & " ondragstart='wfTreeViewDragStart(""" & msID & """,""" & sJsAttr(oNode.sID) & """);'"
				sEvents = sEvents & " onmousedown='wfTreeViewMouseDown(""" & msID & """,""" & sJsAttr(oNode.sID) & """);'"
			End If
			If bDragDropTarget Then
				sEvents = sEvents & " ondragenter='wfTreeViewDragEnter(""" & msID & """,""" & sJsAttr(oNode.sID) & """);'"
				sEvents = sEvents & " ondragover='wfTreeViewDragOver(""" & msID & """,""" & sJsAttr(oNode.sID) & """);'"
				sEvents = sEvents & " ondrop='wfTreeViewDrop(""" & msID & """,""" & sJsAttr(oNode.sID) & """);'"
			End If
			osHTML.bAppend(sEvents)

               osHTML.bAppend(" >")

               osHTML.bAppend("<TD align=""left"">")
               If bIsIE Then
                   osHTML.bAppend("<DIV NOWRAP style=""height:20px;overflow-y:hidden;white-space:nowrap;"">")
               Else
                   osHTML.bAppend("<DIV style=""white-space:nowrap;height:20px;overflow-y:hidden;overflow-x:hidden;"">")
               End If

               Dim sImage As String
               Dim sImagePlaceHolder As String
			Dim sEvent As String
               ' One 20px column per level. Columns 1 to lLevel-1 continue the ancestors' vertical
               ' lines, and column lLevel holds this node's own connector.
               For lLoop = 1 To lLevel

                   sImage = ""
                   sEvent = ""
                   sImagePlaceHolder = "tv" & msID & "_iml" & lLoop & "_" & sAttr(oNode.sID)
                   If mbDrawLines Then
                       ' oNodeArray(lLoop) is the ancestor at level lLoop, so a line is drawn only
                       ' while that ancestor has a later sibling. Example: a level-2 node whose
                       ' level-1 parent has a next sibling gets "I" in column 1.
                       If lLoop < lLevel Then
                           If oNodeArray(lLoop).bHasSuccessor Then
                               sImage = "I"
                           End If
                       Else
                           ' "T" joins to a following sibling and "L" closes the last child;
                           ' expandable nodes get Plus or Minus appended, such as "TPlus" or
                           ' "LMinus", and only then become clickable.
                           If oNode.bHasSuccessor Then
                               sImage = "T"
                           Else
                               sImage = "L"
                           End If
                           If oNode.bCanHaveChilds Then
                               sEvent = "onclick=""wfTreeNodeExpandImageClick('" & msID & "','" & sJsAttr(oNode.sID) & "')"" "
                               If oNode.bExpanded Then
                                   sImage = sImage & "Minus"
                               Else
                                   sImage = sImage & "Plus"
                               End If
                           End If
                           ' Only the connector image gets the "_imt" ID, so the client can swap
                           ' the plus and minus image on it; the ancestor columns keep "_iml" IDs.
                           sImagePlaceHolder = "tv" & msID & "_imt" & sAttr(oNode.sID)
                       End If

                       ' With lines on, every column gets an image, and columns without a line use
                       ' "empty.gif" to keep the 20px width.
                       osHTML.bAppend("<SPAN " & sEvent & " style=""width:20px;display:inline-block;"" >")
                       If sImage = "" Then sImage = "empty"
                       sImage = moClientInfo.sWebPageRoot & "/images/treeview/" & sImage & ".gif"

                       osHTML.bAppend("<IMG id=""" & sImagePlaceHolder & """ src=""")
                       osHTML.bAppend(sImage)
                       osHTML.bAppend("""" & " />")
                   Else
                       ' With lines off, the column is an empty inline-block span that only
                       ' indents.
                       osHTML.bAppend("<SPAN  style=""width:20px;display:inline-block;"" >")
                   End If
                   osHTML.bAppend("</SPAN>")
               Next


			' The default icons are written into the node, so they persist after this call.
			If oNode.sImage = "" Then
				If Not oNode.bCanHaveChilds Then
					oNode.sImage = "item.gif"
				Else
					oNode.sImage = "folder.gif"
				End If
			End If
			If oNode.sExpandedImage = "" Then
				oNode.sExpandedImage = "folderopen.gif"
			End If
               ' Clicking the icon of an expandable node toggles it the same way as clicking its
               ' connector.
               If oNode.bCanHaveChilds Then
                   osHTML.bAppend("<SPAN onclick=""wfTreeNodeExpandImageClick('" & msID & "','" & sJsAttr(oNode.sID) & "')""  style=""display:inline;"" >")
               Else
                   osHTML.bAppend("<SPAN style=""display:inline;"" >")
               End If

               sImage = ""
               If Not oNode.bCanHaveChilds Then
                   sImage = oNode.sImage
               ElseIf oNode.bExpanded Then
                   sImage = oNode.sExpandedImage
               Else
                   sImage = oNode.sImage
               End If
               ' A name without "/" is treated as a file in the tree's image folder; a value that
               ' contains "/" is used unchanged.
               If Not sImage = "" Then
                   If Sys.Tools.StringFunctions.InStr(1, sImage, "/", True) = 0 Then
                       sImage = moClientInfo.sWebPageRoot & "/images/treeview/" & sImage
                   End If
                   osHTML.bAppend("<IMG id=""tv" & msID & "_img" & sAttr(oNode.sID) & """ src=""")
                   osHTML.bAppend(sAttr(sImage))
                   ' Both the collapsed and the expanded image URLs are stored on the IMG tag so
                   ' the client can switch icons without asking the server.
                   osHTML.bAppend("""" & " wfImage=""")
                   If Sys.Tools.StringFunctions.InStr(1, oNode.sImage, "/", True) = 0 Then
                       osHTML.bAppend(moClientInfo.sWebPageRoot & "/images/treeview/")
                   End If
                   osHTML.bAppend(sAttr(oNode.sImage) & """" & " wfExpandedImage=""")
                   If Sys.Tools.StringFunctions.InStr(1, oNode.sExpandedImage, "/", True) = 0 Then
                       osHTML.bAppend(moClientInfo.sWebPageRoot & "/images/treeview/")
                   End If
                   osHTML.bAppend(sAttr(oNode.sExpandedImage) & """" & " ")

                   osHTML.bAppend(" style=""display:inline;"" />")
               End If

               osHTML.bAppend("</SPAN>")

               osHTML.bAppend("<SPAN id=""tv" & msID & "_td" & sAttr(oNode.sID) & """ ")
			If oNode.bSelected Then
				osHTML.bAppend("class=""clsTreeNodeSel"" ")
			Else
				osHTML.bAppend("class=""clsTreeNode"" ")
               End If
               ' Single and double clicks on the text pass the tree ID and the node ID to the
               ' client script.
               osHTML.bAppend(" onclick=""wfTreeNodeTextClick('" & msID & "','" & sJsAttr(oNode.sID) & "')"" ")
               osHTML.bAppend(" ondblclick=""wfTreeNodeTextDblClick('" & msID & "','" & sJsAttr(oNode.sID) & "')"" ")
               ' The underline handlers are added only while mbNoUnderline is False.
               If Not mbNoUnderline Then
                   osHTML.bAppend(" onmouseover=""this.style.textDecoration = 'underline';"" ")
                   osHTML.bAppend(" onmouseout=""this.style.textDecoration = '';"" ")
               End If
               Dim sText As String
               sText = oNode.sText
               ' The text is inserted as markup, and its div tags are turned into spans because it
               ' is placed inside a SPAN.
               sText = Sys.Tools.StringFunctions.Replace(sText, "<div", "<span", False)
               sText = Sys.Tools.StringFunctions.Replace(sText, "</div", "</span", False)
               ' Compares the first three characters case-insensitively; for example "<B>Name</b>"
               ' becomes a bold style on the span, and the bold tags are removed from the text.
               If Not bFF AndAlso Sys.Tools.StringFunctions.LCase(Sys.Tools.StringFunctions.Left(sText, 3)) = "<b>" Then
                   osHTML.bAppend(" style=""font-weight:bold"" ")
                   sText = Sys.Tools.StringFunctions.Replace(sText, "<b>", "", False)
                   sText = Sys.Tools.StringFunctions.Replace(sText, "</b>", "", False)
               End If
               osHTML.bAppend(" >" & sText & "</SPAN>")

               osHTML.bAppend("</DIV>")
               osHTML.bAppend("</TD>")
			osHTML.bAppend("</TR>")
			' oNodeArray(lLevel) is set before descending, so the child rows read this node as
			' their ancestor at this level when choosing the "I" lines.
			If oNode.Nodes.lCount > 0 And Not oNode.bLoadDelayed Then
				oNodeArray(lLevel) = oNode
				Me.mGetHTMLNode(osHTML, oNode.Nodes, oNodeArray, lLevel + 1, oNode.bExpanded, bFF)
			End If
		Next
	End Sub

	''' <summary>
	''' Depth-first search in preorder: a node is compared before its children, and the loop stops
	''' at the first hit.
	''' </summary>
	Private Function moGetNode(ByVal oNodes As AspTreeViewNodes, ByVal sNodeID As String) As AspTreeViewNode

		Dim oNode As AspTreeViewNode

		moGetNode = Nothing
		For Each oNode In oNodes
			If oNode.sID = sNodeID Then
				moGetNode = oNode
				Exit For
			ElseIf oNode.Nodes.lCount > 0 Then
				Dim oChildNode As AspTreeViewNode
				oChildNode = moGetNode(oNode.Nodes, sNodeID)
				If Not oChildNode Is Nothing Then
					moGetNode = oChildNode
					Exit For
				End If
			End If
		Next

	End Function

	''' <summary>
	''' Reads each direct "TreeViewNode" child element into a node and adds it to oTreeNodes.
	''' Missing optional elements give an empty string or False. Returns False as soon as a node
	''' without an ID is met at any depth.
	''' </summary>
	Private Function mbInitFromXml(ByVal oParentXmlNode As Sys.Xml.XmlNode, ByVal oTreeNodes As AspTreeViewNodes) As Boolean

		Dim oXmlNode As Sys.Xml.XmlNode
		Dim oXmlSubNode As Sys.Xml.XmlNode
		Dim oTreeNode As AspTreeViewNode

		Dim sSubID As String
           Dim bIsExpanded As Boolean
           Dim bSelected As Boolean
		Dim bCanHaveChilds As Boolean
		Dim bLoadDelayed As Boolean
		Dim sText As String
		Dim sData As String
		Dim sImage As String
		Dim sExpandedImage As String
           Dim sContextMenu As String


		' Only direct children named TreeViewNode are read; other elements at this level are
		' ignored.
		For Each oXmlNode In oParentXmlNode.selectNodes("TreeViewNode")

			oXmlSubNode = oXmlNode.selectSingleNode("ID")
			' Logs and leaves with the default False; sibling nodes after this one are not read.
			If oXmlSubNode Is Nothing Then
				moClientInfo.LogSysEvent("AspTreeView - Error in Xml - Node without ID")
				Exit Function
			End If
			sSubID = oXmlSubNode.text

			sText = ""
			oXmlSubNode = oXmlNode.selectSingleNode("Text")
               If Not oXmlSubNode Is Nothing Then
                   sText = oXmlSubNode.text
               End If

			sData = ""
			oXmlSubNode = oXmlNode.selectSingleNode("Data")
			If Not oXmlSubNode Is Nothing Then
				sData = oXmlSubNode.text
			End If

			sImage = ""
			oXmlSubNode = oXmlNode.selectSingleNode("Image")
			If Not oXmlSubNode Is Nothing Then
				sImage = oXmlSubNode.text
			End If

			sExpandedImage = ""
			oXmlSubNode = oXmlNode.selectSingleNode("ExpandedImage")
			If Not oXmlSubNode Is Nothing Then
				sExpandedImage = oXmlSubNode.text
			End If

			bIsExpanded = False
			oXmlSubNode = oXmlNode.selectSingleNode("Expanded")
			If Not oXmlSubNode Is Nothing Then
				' Only the exact text "-1" counts as true, so "1" or "true" leave the flag False;
				' the same holds for the other flags below.
				If oXmlSubNode.text = "-1" Then
					bIsExpanded = True
				End If
			End If

			bSelected = False
			oXmlSubNode = oXmlNode.selectSingleNode("Selected")
			If Not oXmlSubNode Is Nothing Then
				If oXmlSubNode.text = "-1" Then
					bSelected = True
				End If
			End If

			bCanHaveChilds = False
			oXmlSubNode = oXmlNode.selectSingleNode("CanHaveChilds")
			If Not oXmlSubNode Is Nothing Then
				If oXmlSubNode.text = "-1" Then
					bCanHaveChilds = True
				End If
			End If

			bLoadDelayed = False
			oXmlSubNode = oXmlNode.selectSingleNode("LoadDelayed")
			If Not oXmlSubNode Is Nothing Then
				If oXmlSubNode.text = "-1" Then
					bLoadDelayed = True
				End If
			End If

               sContextMenu = ""
               oXmlSubNode = oXmlNode.selectSingleNode("ContextMenu")
               If Not oXmlSubNode Is Nothing Then
                   sContextMenu = oXmlSubNode.text
               End If

			' The node is created with the values read above; image, data, expand, select and menu
			' values are set after construction.
			oTreeNode = New AspTreeViewNode(sSubID, sText, bCanHaveChilds, bLoadDelayed)

			oTreeNode.sData = sData
			oTreeNode.sImage = sImage
			oTreeNode.sExpandedImage = sExpandedImage
               oTreeNode.bExpanded = bIsExpanded
               oTreeNode.bSelected = bSelected
               oTreeNode.sContextMenu = sContextMenu

			' The node is added with -1 as the second argument of Add.
			oTreeNodes.Add(oTreeNode, -1)

			' Having child elements makes a node expandable even when CanHaveChilds is missing or
			' not "-1".
			If oXmlNode.selectNodes("TreeViewNode").length > 0 Then
				oTreeNode.mbCanHaveChilds = True
				' Children of a delay-loaded node stay in the XML and are not added, but the node
				' still becomes expandable. A failure deeper down is passed up as False.
				If Not bLoadDelayed Then
					If Not mbInitFromXml(oXmlNode, oTreeNode.Nodes) Then
						Exit Function
					End If
				End If
			End If

		Next

		mbInitFromXml = True
	End Function

	''' <summary>
	''' Sets bExpanded on every node of the given collection and all of its descendants.
	''' </summary>
	Public Sub mSetExpanded(ByVal oNodes As AspTreeViewNodes, ByVal bExpanded As Boolean)
		Dim oNode As AspTreeViewNode
		For Each oNode In oNodes
			oNode.bExpanded = bExpanded
			mSetExpanded(oNode.Nodes, bExpanded)
		Next

	End Sub

	''' <summary>
	''' lNode is ByRef so the counter carries across the recursion. Example: a root A with child B
	''' and a second root C become "A;1", "B;2" and "C;3".
	''' </summary>
	Private Function mbCreateAutoIDs(ByVal oNodes As AspTreeViewNodes, ByRef lNode As Integer) As Boolean

		If Me.Nodes Is Nothing Then
			mbCreateAutoIDs = True
			Exit Function
		End If

		Dim oNode As AspTreeViewNode

		For Each oNode In oNodes
			lNode = lNode + 1
			' Writes the new ID straight into the node's msID as the current sID, a ";" and the
			' running number, so repeated calls keep appending numbers.
			oNode.msID = oNode.sID & ";" & lNode

			' The children are numbered right after their parent and before the parent's next
			' sibling.
			mbCreateAutoIDs(oNode.Nodes, lNode)
		Next

		mbCreateAutoIDs = True

	End Function

	''' <summary>
	''' Unlike mGetHTMLNode, rows are written only when bVisible is True. A hidden node produces no
	''' row at all, and its descendants are collapsed instead.
	''' </summary>
	Private Sub mGetHTMLNodePlain(ByVal osHTML As FastString, ByVal oNodes As AspTreeViewNodes, ByVal oNodeArray() As AspTreeViewNode, ByVal lLevel As Integer, ByVal bVisible As Boolean)

		If lLevel >= MAXLEVELSPLAIN Then Exit Sub
           Dim lLoop As Integer
           Dim lMaxLines As Integer = MAXLEVELSPLAIN - lLevel
           ' lMaxLines shrinks with depth so that the indentation cells plus the text cell add up
           ' to about MAXLEVELSPLAIN columns.
           For Each oNode As AspTreeViewNode In oNodes

			If bVisible Then

				osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf())
				osHTML.bAppend("<TR id=""tv" & msID & "_tr" & sAttr(oNode.sID) & """ wfNodeID=""" & sAttr(oNode.sID) & """ ")
				If oNode.oParent Is Nothing Then
					osHTML.bAppend(" wfNodeParentID="""" ")
				Else
					osHTML.bAppend(" wfNodeParentID=""" & sAttr(oNode.oParent.sID) & """ ")
				End If
				If bVisible Then
                       osHTML.bAppend(" class=""clsTreeNode"" ")
				Else
                       osHTML.bAppend(" class=""clsTreeNodeHide"" ")
				End If
				If oNode.bCanHaveChilds Then
					osHTML.bAppend(" wfExpandable=""-1"" ")
					If oNode.bLoadDelayed Then
						osHTML.bAppend(" wfLoadDelayed=""-1"" ")
						oNode.bExpanded = False
					End If
				End If
				If oNode.bExpanded Then
					osHTML.bAppend(" wfExpanded=""-1"" ")
				End If
				If Not oNode.sData = "" Then
					osHTML.bAppend(" wfNodeData=""" & sAttr(oNode.sData) & """ ")
				End If

                   Dim sContextMenu As String

                   If Not oNode.sContextMenu = "" Then
                       sContextMenu = oNode.sContextMenu
                   Else
                       sContextMenu = Me.sContextMenu
				End If

				osHTML.bAppend(" wfLevel=""" & lLevel & """ ")

				osHTML.bAppend(" >")

				Dim sImage As String
                   Dim sEvent As String
                   For lLoop = 1 To lLevel
                       sImage = ""
                       sEvent = ""

                       ' The connector choice matches mGetHTMLNode, but no click handler is
                       ' attached because sEvent stays empty.
                       If mbDrawLines Then
                           If lLoop < lLevel Then
                               If oNodeArray(lLoop).bHasSuccessor Then
                                   sImage = "I"
                               End If
                           Else
                               If oNode.bHasSuccessor Then
                                   sImage = "T"
                               Else
                                   sImage = "L"
                               End If
                               If oNode.bCanHaveChilds Then
                                   If oNode.bExpanded Then
                                       sImage = sImage & "Minus"
                                   Else
                                       sImage = sImage & "Plus"
                                   End If
                               End If
                           End If

                           ' The image is written as a token instead of an IMG tag; when lines are
                           ' off, an empty cell keeps the column.
                           osHTML.bAppend("<TD width=""20px"" " & sEvent & " >")
                           If sImage = "" Then sImage = "empty"
                           sImage = moClientInfo.sWebPageRoot & "/images/treeview/" & sImage & ".gif"
                           ' Token format: $StartImage$, then the node ID, "@;@", the image URL
                           ' and $EndImage$.
                           osHTML.bAppend("$StartImage$" & oNode.sID & "@;@" & sImage & "$EndImage$")

                       Else
                           osHTML.bAppend("<TD>")
                       End If
                       osHTML.bAppend("</TD>")
                   Next


				If oNode.sImage = "" Then
					If Not oNode.bCanHaveChilds Then
						oNode.sImage = "item.gif"
					Else
						oNode.sImage = "folder.gif"
					End If
				End If
				If oNode.sExpandedImage = "" Then
					oNode.sExpandedImage = "folderopen.gif"
				End If
				' The icon cell follows the same default and prefix rules as sGetHTML, but is also
				' written as a token.
				osHTML.bAppend("<TD width=""20px"" >")
				sImage = ""
				If Not oNode.bCanHaveChilds Then
                       sImage = oNode.sImage
				ElseIf oNode.bExpanded Then
                       sImage = oNode.sExpandedImage
				Else
                       sImage = oNode.sImage
                   End If
                   If Not sImage = "" Then
                       If Sys.Tools.StringFunctions.InStr(1, sImage, "/", True) = 0 Then
                           sImage = moClientInfo.sWebPageRoot & "/images/treeview/" & sImage
                       End If
                   End If
                   osHTML.bAppend("$StartImage$" & oNode.sID & "@;@" & sImage & "$EndImage$")

                   osHTML.bAppend("</TD>")

				osHTML.bAppend("<TD id=""tv" & msID & "_td" & sAttr(oNode.sID) & """ ")
				If oNode.bSelected Then
                       osHTML.bAppend("class=""clsTreeNodeSel"" ")
                   Else
                       osHTML.bAppend("class=""clsTreeNode"" ")
                   End If
                   ' The text cell spans the remaining columns; for example at level 2 with the
                   ' limit of 30, COLSPAN is 28.
                   osHTML.bAppend("COLSPAN = """ & lMaxLines & """ >$StartText$" & oNode.sID & "@;@" & oNode.sText & "$EndText$</TD>")
                   osHTML.bAppend("</TR>")
                   ' Children of a collapsed node are passed bVisible False, so their rows are
                   ' left out.
                   If oNode.Nodes.lCount > 0 And Not oNode.bLoadDelayed Then
                       oNodeArray(lLevel) = oNode
                       Me.mGetHTMLNodePlain(osHTML, oNode.Nodes, oNodeArray, lLevel + 1, oNode.bExpanded)
                   End If

               Else
                   ' Collapses every descendant of a node that was not rendered, so the stored
                   ' expand state matches what was emitted.
                   Me.mSetExpanded(oNode.Nodes, False)
			End If
		Next
	End Sub

	''' <summary>
	''' Encodes a value for use inside a double-quoted HTML attribute.
	''' </summary>
	Private Shared Function sAttr(ByVal sValue As String) As String
		Return Global.System.Web.HttpUtility.HtmlAttributeEncode(sValue)
	End Function

	''' <summary>
	''' The ID sits inside a JavaScript string literal inside an HTML attribute, so it is encoded
	''' for JavaScript first and then for the attribute.
	''' </summary>
	Private Shared Function sJsAttr(ByVal sValue As String) As String
		Return Global.System.Web.HttpUtility.HtmlAttributeEncode(Global.System.Web.HttpUtility.JavaScriptStringEncode(sValue))
	End Function

	''' <summary>
	''' Both values are needed before any render or XML load, because those paths read the client
	''' info and use the ID in element names.
	''' </summary>
	Public Sub New(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sID As String)
           Me.msID = sID
           Me.moClientInfo = oClientInfo
	End Sub


End Class
