' Builds the complete HTML markup of a list view as one string and loads or saves its sort order
' and filters. sGetInnerHTML appends to a FastString in a fixed order: inline stylesheets for
' print, an outer table whose attributes carry paging, order, filter and user data for client
' script, then a print header, a column header row, the body and an optional navigation footer.
' When printing with a page size, each page gets its own table in place of the outer one. The
' constructor sets the defaults that sGetInnerHTML relies on. gHandleSettingFilters reads saved
' order and filters when mbFirstCall is set, and otherwise writes the current values back to the
' tsListViewSettings row for a setting id.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data

Partial Public Class AspListView
		
		
	Private mbManualColPos As Boolean = False
		
	''' <summary>
	''' CSS length used as max-height of the body container, only in tablet scroll mode; when empty,
	''' no max-height is set.
	''' </summary>
	Public sTabletScrollHeight As String = ""

		
	Public bSelectable As Boolean = True

	'PageNavigation:


	Private mbSettingsRead As Boolean = False
	Private mlSettingsRead As Integer = 0
	Private mbGroupSettingsRead As Boolean = False
	Private mlGroupSettingsRead As Integer = 0
	''' <summary>
	''' Returns the list view's full markup. Tags are opened and closed across separate blocks, so
	''' every block that opens a row or table must keep its matching close further down. Header and
	''' body markup come from msGetHeaderHTML and msGetBodyHTML, and the footer from
	''' msGetFooterHTML.
	''' </summary>
	Public Function sGetInnerHTML() As String

		Dim fs As dorrador.Sys.Tools.FastString
		dim bAll as Boolean
		Dim i As Integer

		Dim sStyle As String
		Dim sContextMenuAdd As String
		Dim sDragDropAdd As String
		Dim sTmp As String
		Dim fr As dorrador.Sys.FileObjects.FileReader
		Dim sPath As String

		fs= new dorrador.Sys.Tools.FastString()
		sContextMenuAdd= ""
		sDragDropAdd = ""


		' The UI version is looked up only while still 0 and is then kept on the object. It
		' decides below whether the version-60 stylesheets and the 30px minimum header height
		' apply.
		If mlUIVersion = 0 Then mlUIVersion = Sys.Main.Tools.glGetUIVersion(moClientInfo)
		gSetSettings()

		'INIT:
		Dim sTmpHeader As String
		' Print output with styles inlines the CSS files from the application's css folder, so the
		' printed page carries its own styles.
		If bPrintMode And (Not bPrintModeNoStyles) Then
			fs.bAppend("<HTML><HEAD><STYLE>")
			sPath = moClientInfo.sAppPath & "\css\wfStyleDefault.css"
			fr = Sys.FileObjects.FileSystem.OpenTextFile(sPath)
			fs.bAppend(fr.ReadAll)

			sPath = moClientInfo.sAppPath & "\css\wfStyleBrowserTable.css"
			fr = Sys.FileObjects.FileSystem.OpenTextFile(sPath)
			fs.bAppend(fr.ReadAll)
			fs.bAppend(sys.Tools.StringFunctions.vbCrLf)

			' From UI version 60 upward, the two extra stylesheets are added and cell borders are
			' removed. lHeaderLineHeight is raised to at least 30, and that raise stays on the
			' field for later calls.
			If mlUIVersion > 59 Then
				sPath = moClientInfo.sAppPath & "\css\wfUIVersion60.css"
				fr = Sys.FileObjects.FileSystem.OpenTextFile(sPath)
				fs.bAppend(fr.ReadAll)
				sPath = moClientInfo.sAppPath & "\css\wfUIVersion60ListView.css"
				fr = Sys.FileObjects.FileSystem.OpenTextFile(sPath)
				fs.bAppend(fr.ReadAll)

				fs.bAppend("td {border:0px;}")
				If (lHeaderLineHeight < 30)Then lHeaderLineHeight = 30
			End If
			fs.bAppend("</STYLE></HEAD><BODY>")
		End If

		' bAll is set when printing with a positive page size. For example, bPrintMode True and
		' lPrintPageSize 25 give bAll True, which skips the outer table, the top print header and
		' the shared header row, because each page writes its own. With lPrintPageSize 0,
		' everything goes into one table.
		bAll = bPrintMode And (lPrintPageSize > 0)

		If (Not bAll) Then
			fs.bAppend("<TABLE id=""tblListView_" & sID & """ width=""100%"" ")
			' Height 100% is left out only in tablet scroll mode on non-IE browsers, so the body
			' can shrink to its max-height.
			If bTabletScrollMode = False Or sys.Main.Tools.gbIsIE(moClientInfo) Then
				fs.bAppend(" height=""100%""  ")
			End If
			fs.bAppend(" CELLSPACING=""0"" CELLPADDING=""0"" ")

			Dim sListViewDataPageEx As String = sListViewDataPage
			' A data page path starting with "/ie50" (in any case) gets the web page root
			' prefixed; any other path is written unchanged.
			If (sys.Tools.StringFunctions.lcase(sys.Tools.StringFunctions.Left(sListViewDataPageEx , 5)) = "/ie50" )Then sListViewDataPageEx  = moClientInfo.sWebPageRoot & sListViewDataPageEx 
			fs.bAppend(" wfListViewDataPage=""" & sListViewDataPageEx & """ ")
			Dim sOrderColEx As String = sOrderCol
			' Ampersands must be escaped before quotes. Otherwise the ampersand of each new &quot;
			' would be escaped a second time. The same order applies to the user data and the
			' filter XML below.
			sOrderColEx = Sys.Tools.StringFunctions.Replace(sOrderColEx , "&" , "&amp;", True)
			sOrderColEx = Sys.Tools.StringFunctions.Replace(sOrderColEx , """" , "&quot;", True)
			fs.bAppend(" wfOrderCol=""" & sOrderColEx & """ ")
			fs.bAppend(" wfOrderType=""" & lOrderType & """ ")
			fs.bAppend(" wfPage=""" & lPage & """ ")
			fs.bAppend(" wfPages=""" & lPageCount & """ ")
			Dim sUserDataEx As String = sUserData
			sUserDataEx = Sys.Tools.StringFunctions.Replace(sUserDataEx , "&" , "&amp;", True)
			sUserDataEx = Sys.Tools.StringFunctions.Replace(sUserDataEx , """" , "&quot;", True)
			fs.bAppend(" wfUserData=""" & sUserDataEx & """ ")
			Dim sXmlFilterEx As String = oFilters.sXmlFilter
				sXmlFilterEx = Sys.Tools.StringFunctions.Replace(sXmlFilterEx , "&" , "&amp;", True)
			sXmlFilterEx = Sys.Tools.StringFunctions.Replace(sXmlFilterEx , """" , "&quot;", True)
			fs.bAppend(" wfFilter=""" & sXmlFilterEx & """ ")
			' CInt of a VB Boolean gives -1 for True and 0 for False, which matches the "-1"
			' written for the drag-drop and landscape flags below.
			fs.bAppend(" wfMultiSelect=""" & CInt(bMultiselect)  & """ ")
			fs.bAppend(" wfLineCount=""" & oCols.lLineCount  & """ ")
			fs.bAppend(" wfGuid=""" & sGuid  & """ ")
			if bDragDropCopyTarget Then fs.bAppend(" wfDragDropCopyTarget=""-1"" ")
			if bPrintLandscape Then fs.bAppend(" wfPrintLandscape=""-1"" ")

			fs.bAppend(">" & sys.Tools.StringFunctions.vbCrLf)
		End If


		'Browser Print:
		If bPrintMode And (Not bAll) Then

			' This print header is written only in the single-table print case; the paged loop
			' repeats it per page. A translated header takes precedence over translating
			' sPrintHeader, and when both are empty no header lines are written.
			sTmpHeader = "" 
			If sTranslatedPrintHeader <> "" then
				sTmpHeader = sTranslatedPrintHeader 
			elseif sPrintHeader <> "" then
				sTmpHeader = Sys.Main.Dictionary.gsTranslate(moClientInfo, sPrintHeader)
			End If 

			if sTmpHeader <> "" then
				fs.bAppend("<TR><TD><B>" & sTmpHeader & "</B></TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
				fs.bAppend("<TR><TD>" & _
				Sys.Main.Dictionary.gsTranslate(moClientInfo, "Gedruckt am") & " " &  System.DateTime.Today.ToShortDateString & " " & System.DateTime.Now.ToShortTimeString & " " & _
				Sys.Main.Dictionary.gsTranslate(moClientInfo, "von") & " " & _
				Sys.Main.User.gsGetUserDesc(moClientInfo))
				' Looks up the description of the client's current division. When the lookup
				' returns an empty string, the division text is left off the line.
				sTmp = sys.Data.DataMethods.gsGetDBValue(moClientInfo, "DivisionDesc" , "tdDivisions" , "DivisionID=" & moClientInfo.oClientProperties.lDivisionNr, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
				if (sTmp <> "")Then  fs.bAppend(", " & Sys.Main.Dictionary.gsTranslate(moClientInfo, "Betriebsstätte") & " " & sTmp  )
				fs.bAppend("</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
				if (bPrintCompanyInfo = True)Then
					fs.bAppend("<TR><TD>" & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "DatabaseDesc", Nothing, 0, 0)  & ", " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "Street", Nothing, 0, 0) & ", " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "PostalCode", Nothing, 0, 0) & " " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "City", Nothing, 0, 0) )
					fs.bAppend("<BR></TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
				End If
				fs.bAppend("<TR><TD>&nbsp;</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)

				' The PrintTextAdd setting is written into the cell as it is, followed by a blank
				' spacer row.
				if (goGetSettings.sProp("PrintTextAdd", "") <> "") Then
					fs.bAppend("<TR><TD>" & goGetSettings.sProp("PrintTextAdd", "") & "</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
					fs.bAppend("<TR><TD>&nbsp;</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
				End If
			End If

		End If

		'Print Header:
		If (False)Then
			Dim sPageNoAdd As String = Sys.Main.Dictionary.gsTranslate(moClientInfo, "Seite $1 von $2")
			sPageNoAdd = Sys.Tools.StringFunctions.Replace(sPageNoAdd, "$1", 1, True)
			sPageNoAdd = Sys.Tools.StringFunctions.Replace(sPageNoAdd, "$2", lPrintPageCount, True)
			fs.bAppend("<TR><TD align=""right"">" & sPageNoAdd & "</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
		End If

		'Header:
		if (Not bHideHeader And (Not bAll ))Then
			Dim lHeaderHeight As Integer = lHeaderLineHeight
			' Multiplication binds before subtraction, so with a line height of 19 and three
			' header lines the row height is 19*3-1 = 56px. With one line, or with
			' bOnlyOneTitleLine set, the height stays 19.
			if (oCols.lLineCount > 1  And Not bOnlyOneTitleLine) Then lHeaderHeight =  lHeaderHeight * oCols.lLineCount - 1
			fs.bAppend("<TR height=""" & lHeaderHeight & "px"">" & sys.Tools.StringFunctions.vbCrLf)

			' The header cell has no border in tablet mode or when mb50 is set, and a grey border
			' otherwise.
			If bTabletMode Then
				fs.bAppend("<TD >" & sys.Tools.StringFunctions.vbCrLf)
			ElseIf (mb50)Then
				fs.bAppend("<TD>" & sys.Tools.StringFunctions.vbCrLf)
			Else
				fs.bAppend("<TD style=""border:1 solid;border-color: #B7B7B7;"">" & sys.Tools.StringFunctions.vbCrLf)
			End If
			' Outside print mode, the header is wrapped in a div that clips overflow in both
			' directions.
			if (Not bPrintMode)Then fs.bAppend("<DIV style = ""height:100%;width:100%;overflow-x:hidden;overflow-y:hidden;"">" & sys.Tools.StringFunctions.vbCrLf)

			fs.bAppend(msGetHeaderHTML)
			if (Not bPrintMode )Then fs.bAppend("</DIV>" & sys.Tools.StringFunctions.vbCrLf)
			fs.bAppend("</TD>" & sys.Tools.StringFunctions.vbCrLf)
			fs.bAppend("</TR>" & sys.Tools.StringFunctions.vbCrLf)
		End IF

		if (Not bAll )Then
            ' The body row takes 99% of the height, so the header and footer rows keep their own
            ' fixed heights.
            fs.bAppend("<TR valign=""top"" height=""99%"">" & sys.Tools.StringFunctions.vbCrLf)

			fs.bAppend("<TD valign=""top"" ")
			' The inset border is used only on screen, outside tablet mode and without mb50.
			' Tablet mode gets only a bottom border.
			If bPrintMode = False And bTabletMode = False And Not mb50 Then
				fs.bAppend(" style=""border:1 inset;"" ")
			End If
			If bTabletMode Then
				fs.bAppend(" style=""border-bottom-width: 1px; border-bottom-style: inset;"" ")
			End If
			fs.bAppend(" >" & sys.Tools.StringFunctions.vbCrLf)
		End If

		' The context menu handler is added only when a menu is set and the view is not printing.
		' Setting cancelBubble and returning false stops the event from reaching outer handlers
		' and the browser menu.
		If (sContextMenu <> "") And (bPrintMode = False)Then
			sContextMenuAdd = " oncontextmenu='  wfListViewContextMenuMulti(""" & _
			sID & """,""" & sContextMenu & """,""" & sContextMenuMulti & """,""""); " & _
			" event.cancelBubble=true;return(false);'"
		End If

		' Drag-enter, drag-over and drop handlers are all attached together when
		' bDragDropTargetNew is set, and are then placed on the body div.
		If (bDragDropTargetNew = True)Then
			sDragDropAdd = sDragDropAdd & " ondragenter='wfListViewDragEnter(""" & sID & ""","""");'"
			sDragDropAdd = sDragDropAdd & " ondragover='wfListViewDragOver(""" & sID & ""","""");'"
			sDragDropAdd = sDragDropAdd & " ondrop='wfListViewDrop(""" & sID & ""","""");'"
		End If

		' In tablet scroll mode only the width and an optional max-height are set. Otherwise the
		' body fills its cell, scrolls horizontally and is positioned relative for the listed
		' browsers.
		If bTabletScrollMode = True Then
			sStyle = "width:100%;"
			If (sTabletScrollHeight .Length > 0)  Then sStyle = sStyle & "max-height:" & sTabletScrollHeight & ";"
		Else
			sStyle = "height:100%;width:100%;"
			sStyle = sStyle & "overflow-x:auto;"
				If sys.Main.Tools.gbIsIENew(moClientInfo) OrElse sys.Main.Tools.gbIsFireFox(moClientInfo) OrElse sys.Main.Tools.gbIsEdge(moClientInfo) OrElse sys.Main.Tools.gbIsSafariNew(moClientInfo) Then
				sStyle = sStyle & "position:relative;"
			End If
		End If

		If sBGColor <> "" Then sStyle = sStyle & "Background-Color:" & sBGColor & ";"
		' Both branches above set a width, so sStyle is never empty here and always becomes a
		' style attribute.
		If sStyle <> "" Then sStyle = " style=""" & sStyle & """ "

		If (bPrintMode )Then

			If lPrintPageSize > 0 Then
				' Pages run from 0 to lPrintPageCount-1. Before every page after the first, the
				' previous table is closed and a page-break div is inserted. For example, three
				' pages give two breaks and the texts "Seite 1 von 3" through "Seite 3 von 3".
				' With a page count of 0 the loop does not run.
				For i = 0 To lPrintPageCount - 1
					If (i > 0 )Then
						fs.bAppend("<TR><TD>&nbsp;</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("</TABLE>" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("<DIV style=""page-break-after:always"">&nbsp</DIV>" & sys.Tools.StringFunctions.vbCrLf)
					End If
					fs.bAppend("<TABLE id=""tblListView_" & sID & """ width=""100%"" ")
					fs.bAppend(" CELLSPACING=""0"" CELLPADDING=""0"" >")

					sTmpHeader = ""
					if (sTranslatedPrintHeader <> "")Then
						sTmpHeader = sTranslatedPrintHeader 
					elseif (sPrintHeader <> "")Then
						sTmpHeader = Sys.Main.Dictionary.gsTranslate(moClientInfo, sPrintHeader) 
					End If

					if sTmpHeader  <> "" Then
						fs.bAppend("<TR><TD><B>" & sTmpHeader & "</B></TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("<TR><TD>" &  Sys.Main.Dictionary.gsTranslate(moClientInfo, "Gedruckt am") & " " & System.DateTime.Today.ToShortDateString & " " & System.DateTime.Now.ToShortTimeString & " " & Sys.Main.Dictionary.gsTranslate(moClientInfo, "von") & " " &  Sys.Main.User.gsGetUserDesc(moClientInfo) )
						sTmpHeader  = sys.Data.DataMethods.gsGetDBValue(moClientInfo, "DivisionDesc" , "tdDivisions" ,  "DivisionID=" & moClientInfo.oClientProperties.lDivisionNr, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
						If sTmpHeader <> "" Then fs.bAppend(", " & Sys.Main.Dictionary.gsTranslate(moClientInfo, "Betriebsstätte") & " " & sTmpHeader)
						fs.bAppend("</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						if (bPrintCompanyInfo = True)Then
							fs.bAppend("<TR><TD>" & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "DatabaseDesc", Nothing, 0, 0)  & ", " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "Street", Nothing, 0, 0) & ", " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "PostalCode", Nothing, 0, 0) & " " & Sys.Main.GeneralProperties.gsGetGeneralProperty(moClientInfo, "City", Nothing, 0, 0))
							fs.bAppend("<BR></TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						End If
						fs.bAppend("<TR><TD>&nbsp;</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						If goGetSettings.sProp("PrintTextAdd", "") <> "" Then
							fs.bAppend("<TR><TD>" & goGetSettings.sProp("PrintTextAdd", "") & "</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
							fs.bAppend("<TR><TD>&nbsp;</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)
						End If
					End If

					Dim sPageNoAdd As String = Sys.Main.Dictionary.gsTranslate(moClientInfo, "Seite $1 von $2")
					sPageNoAdd = sys.Tools.StringFunctions.Replace(sPageNoAdd, "$1", i + 1, True)
					sPageNoAdd = sys.Tools.StringFunctions.Replace(sPageNoAdd, "$2", lPrintPageCount, True)
					fs.bAppend("<TR><TD align=""right"">" & sPageNoAdd & "</TD></TR>" & sys.Tools.StringFunctions.vbCrLf)

					if (Not bHideHeader)Then
						Dim lHeaderHeight As Integer = lHeaderLineHeight
						if (oCols.lLineCount > 1  And Not bOnlyOneTitleLine)Then lHeaderHeight = lHeaderHeight * oCols.lLineCount - 1
						fs.bAppend("<TR height=""" & lHeaderHeight & "px"">" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("<TD style=""border:1 solid;border-color: #B7B7B7;"">" & sys.Tools.StringFunctions.vbCrLf)
						if (Not bPrintMode )Then fs.bAppend("<DIV style = ""height:100%;width:100%;overflow-x:hidden;overflow-y:hidden;"">" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend(msGetHeaderHTML)
						if (Not bPrintMode)Then fs.bAppend("</DIV>" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("</TD>" & sys.Tools.StringFunctions.vbCrLf)
						fs.bAppend("</TR>" & sys.Tools.StringFunctions.vbCrLf)
					End If
                        ' msGetBodyHTML receives the zero-based page index, so each table holds
                        ' only that page's rows.
                        fs.bAppend(msGetBodyHTML(i))

                    Next

				Else
					' Printing without a page size writes the whole body once into the outer
					' table's body cell.
					fs.bAppend(msGetBodyHTML)
				End If
			Else
				' On screen, the body goes into a div named after sID that carries the keyboard,
				' context-menu and drag-drop handlers built above.
				fs.bAppend("<DIV id=""divListViewBody_" & sID & """ class=""clsContainer"" " & sStyle & " onkeydown=""wfListViewKeyDown('" & sID & "')"" " & sContextMenuAdd & sDragDropAdd & " >" & sys.Tools.StringFunctions.vbCrLf)
                fs.bAppend(msGetBodyHTML)
                fs.bAppend("</DIV>" & sys.Tools.StringFunctions.vbCrLf)
			End If

			' These tags close the body cell and row. In paged print they follow the last page's
			' body.
			fs.bAppend("</TD>" & sys.Tools.StringFunctions.vbCrLf)
			fs.bAppend("</TR>" & sys.Tools.StringFunctions.vbCrLf)

			'INIT:
			Dim bShowNavigation As Boolean = False
			Dim bNaviOut As Boolean = False

			'Navigatoin:
			If (bPageNavigation)  Then
				bShowNavigation = True
				If (bAutoHideNavigation)Then
					If (lRecordCountTotal  < lPageSize)Then
						If bForceFooter Then
							bShowNavigation = True
							bNaviOut = True
						Else
							bShowNavigation = False
						End If
					End If
				End If
			ElseIf bForceFooter Then
				bShowNavigation = True
				bNaviOut = True
			End If

			' The footer is never written in basic or print mode. Its row is 10px high, or 32px in
			' tablet mode.
			If bShowNavigation And Not bBasicMode And Not bPrintMode Then
                Dim lNaviHeight As Integer = 10
                If bTabletMode Then lNaviHeight = 32
                fs.bAppend("<TR height=""" & lNaviHeight & "px"" >" & sys.Tools.StringFunctions.vbCrLf)
                fs.bAppend("<TD height=""" & lNaviHeight & "px"" >" & sys.Tools.StringFunctions.vbCrLf)
                fs.bAppend(msGetFooterHTML(bNaviOut))
                fs.bAppend("</TD>" & sys.Tools.StringFunctions.vbCrLf)
                fs.bAppend("</TR>" & sys.Tools.StringFunctions.vbCrLf)
            End If

            ' Closes the outer table, or the last page's table in paged print.
            fs.bAppend("</TABLE>" & sys.Tools.StringFunctions.vbCrLf)
            Return fs.sString

    End Function


		''' <summary>
		''' Stores the id and client info, takes the page size from the browser page-size setting
		''' and sets the header line height to 19. It also creates a new GUID, written out as
		''' wfGuid. Tablet mode is copied only when the client reports it, so it is never reset to
		''' False here. mb50 starts as True, which drops the header and body cell borders outside
		''' tablet mode.
		''' </summary>
		Public Sub New(oClientInfo As dorrador.Sys.Data.ClientInfo, sID As String)

			msID = sID
            moClientInfo = oClientInfo
			lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeBrowser)
			lHeaderLineHeight = 19
			sGuid = System.Guid.NewGuid.ToString()

			'TabletMode Init -
			If (oClientInfo.bTabletMode)Then bTabletMode = oClientInfo.bTabletMode

			mb50 = True

		End Sub

		Public Sub gHandleSettingFilters()
			' Uses 0, which makes the overload below fall back to the user-group setting id.
			gHandleSettingFilters(0)
		End Sub
		''' <summary>
		''' An id of 0 falls back to lSettingIDUserGroup; if that is also 0, nothing is read or
		''' written.
		''' </summary>
		Public Sub gHandleSettingFilters(lSettID As Integer)

			Dim sTmp As String
			Dim lSettID_Orig As Integer

			lSettID_Orig = lSettID
			If (lSettID = 0)Then lSettID = lSettingIDUserGroup

			If (lSettID = 0)Then
			Else
				'Order:
				If (goGetSettings.bProp("SaveOrder", False) = True)Then
					'ONLY FIRST CALL
					If (mbFirstCall)Then
						' On the first call, the saved order replaces sOrderCol and lOrderType. On
						' later calls, the current order is written to the setting row.
						sOrderCol = goGetSettings.sProp("OrderCol", "")
						lOrderType = goGetSettings.lProp("OrderType", 0)
					Else
						' lOrderType passes through glCInt, and sOrderCol through gs2Sql, before
						' both are joined into the update text.
						sys.Data.DataMethods2.glDBUpdate(moClientInfo, "tsListViewSettings", "OrderType=" & sys.Tools.DataTypeFunctions.glCInt(  lOrderType ) & ",OrderCol=" & sOrderCol .gs2Sql , "SettingID=" & lSettID)
					End If
				End If

				'Filters:
				If (goGetSettings.bProp("SaveFilter", False) = True)Then

					'IF First LOAD OR LastbFilter
					If (mbFirstCall)Then
						sTmp = sys.Data.DataMethods.gsGetDBValue(moClientInfo, "FilterXml", "tsListViewSettings", "SettingID=" & lSettID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
						' A saved filter is applied when it is non-empty, unless filters already
						' exist and the id came from the user-group fallback. For example,
						' gHandleSettingFilters(5) replaces existing filters, while a call with 0
						' keeps them.
						If (sTmp <> "" AndAlso Not (oFilters.lCount <> 0 AndAlso lSettID_Orig = 0))Then
							oFilters.gbInitFromXml(sTmp)
						End If
					ElseIf (bFilterChanged = True)Then
						' On later calls, the filter XML is written back only when bFilterChanged
						' is True.
						sys.Data.DataMethods2.gbUpdateMemo(moClientInfo, "tsListViewSettings", "FilterXml", oFilters.sXmlFilter, "SettingID=" & lSettID)
					End If
				End If
			End If

		End Sub


    End Class
