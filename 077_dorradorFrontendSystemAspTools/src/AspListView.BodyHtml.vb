Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports dorrador.Sys.Tools

Imports dorrador.Sys.Document
Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Main.Entities
Imports dorrador.Sys.Main.WF

Imports dorrador.BsgGeneral.Document
Imports dorrador.Sys.File
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.SysOptions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Main.User
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Tools

Imports dorrador.BaseAppTypes
Imports dorrador.Sys.Document.SysEMailFunctions

Partial Public Class AspListView


#Region "Body"

  ''' <summary>
  ''' Renders the list body as one HTML table and returns it as a string. It emits the TABLE tag,
  ''' then a COL for each visible line-0 column, then for each row in range one TR per column line,
  ''' with cells built by their effective type, and optional separator rows. An lInternalPage of
  ''' zero or more limits output to that print page of lPrintPageSize rows; a negative value renders
  ''' every row. While rendering it resets and advances each column's lRowIndex, temporarily encodes
  ''' oRow.sID, and may cache mlUIVersion and translated column tooltips.
  ''' </summary>
  Public Function msGetBodyHTML(ByVal lInternalPage As Integer) As String
    ' The markup is appended piece by piece to this buffer and read once through sString at the
    ' end.
    Dim sSubstring As New Sys.Tools.FastString

    Dim bFirstLine As Boolean = True
    Dim bIsIE As Boolean
    Dim bIsIEAny As Boolean
    Dim bIsIENew As Boolean
    Dim bIsFireFox As Boolean
    Dim bIsSafariNew As Boolean
    Dim bIsEdge As Boolean
    Dim lStrCount As Integer = 0
    Dim sColAttr() As String
    Dim sColStyle() As String
    Dim sBgClass As String
    Dim sDefaultBGClass As String = ""
    Dim sStyle As String
    Dim iCol As Integer
    Dim lCol As Integer
    Dim iLine As Integer
    Dim sCol As String
    Dim lTmpColType As wfEnumAspListViewColTypes
    Dim sColWidthStyle As String

    Dim lItemPadding As Integer

    Dim sEntity As String = ""
    Dim sEntityDesc As String
    Dim lEntityDescType As Integer
    Dim sEntityInputID As String
    Dim sEntityLinkCol As String
    Dim lEntityLinkCol As Integer
    Dim sItemID As String

    Dim sInputID As String
    Dim sRowContextMenu As String
    Dim sColContextMenu As String
    Dim sDragDrop As String
    Dim sMouseEvents As String
    Dim oRow As AspListViewRow

    Dim p_lRowIndex As Integer
    Dim p_sValue As String
    Dim p_sValueCell As String
    Dim p_sWidth As String
    Dim sClipWidth As String
    Dim sAlignStyle As String
    Dim sSearchDesc As String
    Dim sComboSrc As String
    Dim bFieldOutputed As Boolean

    ' The browser flags are evaluated once per call. Below they choose table positioning and
    ' outline, tabindex, drag attributes, clip widths and the events of HTML-edit cells.
    bIsIE = gbIsIE(moClientInfo)
    bIsIEAny = gbIsIEAny(moClientInfo)
    bIsIENew = gbIsIENew(moClientInfo)
    bIsFireFox = gbIsFireFox(moClientInfo)
    bIsEdge = gbIsEdge(moClientInfo)
    bIsSafariNew = gbIsSafariNew(moClientInfo)

    ' Zero means the UI version is not known yet, so it is fetched once and kept in the field for
    ' later calls. The thresholds 59/60 used further down pick button classes and the draggable
    ' attribute.
    If mlUIVersion = 0 Then mlUIVersion = glGetUIVersion(moClientInfo)

    ' Example: Firefox, not tablet, not print gives "position:absolute;outline:0;" wrapped as a
    ' style attribute. Print mode replaces whatever was built with " width:100%;", so printed
    ' tables are never absolutely positioned.
    sColWidthStyle = ""
    If Not bTabletMode Then
      If bIsIENew OrElse bIsFireFox OrElse bIsEdge OrElse bIsSafariNew Then
        sColWidthStyle = "position:absolute;"
      End If
    End If

    If Not bIsIEAny Then
      sColWidthStyle = sColWidthStyle & "outline:0;"
    End If

    If bPrintMode Then sColWidthStyle = " width:100%;"
    If sColWidthStyle <> "" Then
      sColWidthStyle = " style=""" & sColWidthStyle & """ "
    End If
    ' The opening tag is left unclosed so that onresize and tabindex can still be added;
    ' sContextMenu is appended verbatim at this point. The ">" follows once those optional
    ' attributes are in.
    sSubstring.bAppend("<TABLE id=""tblListBody_" & sID & """ class=""clsBrowserTable""   cellspacing=0 cellpadding=0 " & sColWidthStyle & sContextMenu)
    ' The resize hook is added only for the IE family in interactive, non-tablet output. The
    ' attached note explains why the table carries an ID and no fixed width.
    If Not bPrintMode AndAlso Not bTabletMode AndAlso gbIsIEAny(moClientInfo) Then
      'Width detection in gListViewResize
      'only works if ID is assigned and table has no fixed width
      sSubstring.bAppend(" onresize=""gListViewResizeStart('" & sID & "');""")
    End If
    ' Outside IE the table gets tabindex 0 so it can take keyboard focus.
    If Not bIsIEAny Then sSubstring.bAppend(" tabindex=""0"" ")
    sSubstring.bAppend(" >" & vbCrLf)

    'Add Cols
    ReDim sColAttr(moCols.lCount)
    ' Both arrays are indexed by column index, not display position, and have one entry more than
    ' there are columns. They hold per-column defaults here but are rewritten cell by cell in the
    ' row loop, so they are shared state across all rows of this call.
    ReDim sColStyle(moCols.lCount)
    ' This loop sets the column's default text alignment. In tablet mode it also sets a matching
    ' align attribute. It translates a column tooltip once per column only when no translated text
    ' exists yet, so rows reuse the cached translation.
    For iCol = 0 To moCols.lCount - 1
      If moCols(iCol).lAlign = wfEnumAligns.wfAlignCenter Then
        sColStyle(iCol) = "text-align:center;"
        If bTabletMode Then sColAttr(iCol) = "align=""center"" "
      ElseIf moCols(iCol).lAlign = wfEnumAligns.wfAlignRight Then
        sColStyle(iCol) = "text-align:right;"
        If bTabletMode Then sColAttr(iCol) = "align=""right"" "
      End If
      If moCols(iCol).sTranslatedToolTip = "" And moCols(iCol).sToolTip <> "" Then
        moCols(iCol).sTranslatedToolTip = gsTranslate(moClientInfo, moCols(iCol).sToolTip)
      End If
    Next
    For lCol = 0 To moCols.lCount - 1
      iCol = glGetCol(lCol)
      If moCols(iCol).bHidden = False And moCols(iCol).lLine = 0 Then
        sSubstring.bAppend("<COL width='" & moCols(iCol).sWidth & "'" & sColAttr(iCol) & " valign='center' ")
        ' A column that spans several tracks declares SPAN, so the COL layout lines up with the
        ' COLSPAN its cells emit at 414.
        If oCols(iCol).lColSpan > 1 Then
          sSubstring.bAppend(" SPAN=" & moCols(iCol).lColSpan)
        End If
        sSubstring.bAppend("></COL>")
      End If
    Next

    Dim p_lRowStart As Integer
    Dim p_lRowEnd As Integer

    'Reset Rowindexes for oCols (EntityInput) and Line 0
    For iCol = 0 To moCols.lCount - 1
      moCols(iCol).lRowIndex = 0
    Next


    Dim sBGColorCell As String

    ' p_lRowEnd is the row count, an exclusive bound; lRowEnd is the inclusive last index used by
    ' the loop.
    p_lRowStart = 0
    p_lRowEnd = oRows.lCount
    Dim lRowStart, lRowEnd As Integer
    lRowStart = 0
    lRowEnd = oRows.lCount - 1

    ' Example: lPrintPageSize 50 and page 2 give rows 100..149; with only 120 rows lRowEnd is
    ' clamped to 119. A start at or past the row count, or a page size of 0, leaves the loop empty
    ' and yields a table with no rows.
    If lInternalPage >= 0 Then
      lRowStart = lInternalPage * lPrintPageSize
      lRowEnd = lRowStart + lPrintPageSize - 1
      If lRowEnd >= p_lRowEnd Then
        lRowEnd = p_lRowEnd - 1
      End If
    End If
    Dim sAddCellPadding As String = ""

    Dim sAddCellPaddingBottom As String = ""
    ' The first non-zero source wins: the UserItemPadding setting, then lRowPadding, then the user
    ' preference. A negative value becomes 0 and still emits explicit 0px padding. Example: 3
    ' gives "padding-top:3px;" and "padding-bottom:3px;", which apply only where neither the cell
    ' nor the column sets its own padding.
    lItemPadding = goGetSettings().lProp("UserItemPadding", 0)
    If lItemPadding = 0 Then lItemPadding = lRowPadding
    If lItemPadding = 0 Then lItemPadding = glGetUserPreference(moClientInfo, "GeneralListViewItemPadding", False, False, 0)
    If lItemPadding <> 0 Then
      If lItemPadding < 0 Then lItemPadding = 0
      sAddCellPadding = "padding-top:" & lItemPadding & "px;"
      sAddCellPaddingBottom = "padding-bottom:" & lItemPadding & "px;"
    End If

    For p_lRowIndex = lRowStart To lRowEnd

      oRow = oRows(p_lRowIndex)
      oRow.sID = Replace(oRow.sID, "'", "&apos;", True)

      'Background Color
      sBGColorCell = ""
      ' A row background beats the list-wide sBGColor, and the row foreground is added after it.
      ' These collect as raw CSS that 325 wraps into the style attribute of every TR of the row.
      If oRow.sBGColor <> "" Then
        sBGColorCell = "Background-Color:" & oRow.sBGColor & ";"
      ElseIf sBGColor <> "" Then
        sBGColorCell = "Background-Color:" & sBGColor & ";"
      End If

      'Foreground Color
      If oRow.sColor <> "" Then
        sBGColorCell = sBGColorCell & "Color:" & oRow.sColor & ";"
      End If

      'Set BackGround Classes
      If sDefaultBGClass = "clsItem" And Not bNoLineColorChange Then
        sDefaultBGClass = "clsItem1"
      Else
        sDefaultBGClass = "clsItem"
      End If

      ' A selected row shows clsItemSel, while the unselected class is still written into
      ' wfBGClass on its TRs.
      If oRow.bSelected Then
        sBgClass = "clsItemSel"
      Else
        sBgClass = sDefaultBGClass
      End If


      ' A row's own menu overrides the list menu. In print mode, or with no menu, the attribute is
      ' left out. The handler gets the list ID, both menu names and the row ID, and it stops
      ' bubbling and the browser's own menu.
      If oRow.sContextMenu <> "" Then
        sRowContextMenu = oRow.sContextMenu
      Else
        sRowContextMenu = sContextMenu
      End If
      If sRowContextMenu <> "" And Not bPrintMode Then
        sRowContextMenu = " oncontextmenu=' wfListViewContextMenuMulti(""" & sID & """,""" & sRowContextMenu & """,""" & sContextMenuMulti & """,""" & oRow.sID & """);  event.cancelBubble=true;return(false);'"
      Else
        sRowContextMenu = ""
      End If

      ' The drag attributes are rebuilt for each row. Drag sources get dragstart and mousedown
      ' handlers. Outside IE they instead get -webkit drag CSS in the row style, and under IE with
      ' UI version 60 or later they get draggable. Drop targets get enter, over and drop handlers
      ' keyed by list and row ID.
      sDragDrop = ""
      If bDragDropSource Then
        sDragDrop = sDragDrop & " ondragstart='wfListViewDragStart(""" & sID & """,""" & oRow.sID & """);'"
        sDragDrop = sDragDrop & " onmousedown='wfListViewMouseDown(""" & sID & """,""" & oRow.sID & """);'"
        If Not bIsIEAny Then
          sBGColorCell = sBGColorCell & ";-webkit-user-drag: element; -webkit-user-select:none;"
        Else
          If mlUIVersion >= 60 Then
            sDragDrop = sDragDrop & " draggable=""true"" "
          End If
        End If
      End If
      If bDragDropTargetItem Then
        sDragDrop = sDragDrop & " ondragenter='wfListViewDragEnter(""" & sID & """,""" & oRow.sID & """);'"
        sDragDrop = sDragDrop & " ondragover='wfListViewDragOver(""" & sID & """,""" & oRow.sID & """);'"
        sDragDrop = sDragDrop & " ondrop='wfListViewDrop(""" & sID & """,""" & oRow.sID & """);'"
      End If

      If oRow.bLineTop Then
        Dim sWebPageRoot As String = moClientInfo.sWebPageRoot
        If Not bIsIE Then
          sWebPageRoot = sWebRootName(moClientInfo.bSSLRequest, moClientInfo.sAppName)
          If InStr(-1, sWebPageRoot, "localhost/", False) > 0 Then
            sWebPageRoot = moClientInfo.sWebPageRoot  'Testlösung, wenn auf localhost mit Config Backends auf eigenem Server (63 0219/1)
          End If
        End If
        ' In print mode the top separator is one gray 1px TD per visible column. Interactively it
        ' is a single TD spanning all visible columns.
        If bPrintMode Then
          sSubstring.bAppend("<TR height=1px>")

          For iCol = 1 To moCols.lCountVisible()
            sSubstring.bAppend("<TD style=""Background-Color:#b7b7b7;height:1px;"" >")
            sSubstring.bAppend("</TD>")
          Next
          sSubstring.bAppend("</TR>")
        Else
          sSubstring.bAppend("<TR height=1px><TD COLSPAN=" & moCols.lCountVisible() & " style=""Background-Color:#b7b7b7;height:1px;"">")
          sSubstring.bAppend("</TD></TR>")
        End If
      End If

      Dim sSelect As String = ""
      Dim sBtnSelect As String = ""

      ' sSelect is the row's click handler. Outside IE, sBtnSelect repeats the same call as a
      ' script prefix that buttons in the row run before their own handler, so clicking a button
      ' also selects the row.
      If bSelectable Then
        sSelect = " onclick='wfListViewClick(""" & sID & """,""" & oRow.sID & """);'"
        If Not bIsIEAny Then
          sBtnSelect = "wfListViewClick(""" & sID & """,""" & oRow.sID & """);"
        End If
      End If

      ' The collected row CSS becomes a style attribute only when something was set; otherwise the
      ' TR carries no style.
      If sBGColorCell <> "" Then
        sBGColorCell = " style=""" & sBGColorCell & """ "
      End If
      ' This opens the row's first TR. wfSubItem 0 marks it as the main line and wfItemID links it
      ' to the row. Quotes in the user data are encoded because the attribute is double-quoted.
      ' Every TR uses the id trItem_ plus the list ID, and onselectstart blocks text selection in
      ' the row.
      sSubstring.bAppend( _
                 "<TR class='" & sBgClass & "' " & _
                 "id='trItem_" & sID & "' " & _
                 sBGColorCell & _
                 " wfItemID='" & oRow.sID & "' " & _
                 "wfSubItem='0' " & _
                 "wfBGClass='" & sDefaultBGClass & "' " & _
                 " wfUserData=""" & Replace(oRow.sUserData, """", "&quot;", True) & """ " & _
                 sSelect & _
                 " ondblclick='wfListViewDblClick(""" & sID & """,""" & oRow.sID & """);'" & _
                 sRowContextMenu & _
                 sDragDrop & _
                 " onselectstart='return false;'" & _
                 ">")
      'Fill Standard Cols

      lStrCount = 0
      For iLine = 0 To moCols.lLineCount() - 1

        If iLine > 0 Then

          ' This recomputes sSelect for the extra line's TR from bSelectable.
          If bSelectable Then
            sSelect = " onclick='wfListViewClick(""" & sID & """,""" & oRow.sID & """);'"
          Else
            sSelect = ""
          End If

          sSubstring.bAppend( _
                     "<TR class='" & sBgClass & "' " & _
                     "id='trItem_" & sID & "' " & _
                     sBGColorCell & _
                     " wfItemID='" & oRow.sID & "' " & _
                     "wfSubItem='-1' " & _
                     "height='*' " & _
                     " wfBGClass='" & sDefaultBGClass & "' " & _
                     " wfUserData=""" & Replace(oRow.sUserData, """", "&quot;", True) & """ " & _
                     sSelect & _
                     " ondblclick='wfListViewDblClick(""" & sID & """,""" & oRow.sID & """);'" & _
                     sRowContextMenu & _
                     sDragDrop & _
                     " onselectstart='return false;' ")
          sSubstring.bAppend(">")
        End If

        ' Cells are emitted in display order. A visible column on the current line becomes a real
        ' cell. A hidden column on this line is handled in the ElseIf branch outside print mode
        ' only.
        For lCol = 0 To moCols.lCount - 1
          iCol = glGetCol(lCol)
          If moCols(iCol).bHidden = False And moCols(iCol).lLine = iLine Then

            p_sValueCell = ""
            sStyle = ""
            'Background Color
            If oRow.sBGColorCell(iCol) <> "" Then
              sStyle = "Background-Color:" & oRow.sBGColorCell(iCol) & ";"
            End If

            'Foreground Color
            If oRow.sColorCell(iCol) <> "" Then
              sStyle = sStyle & "Color:" & oRow.sColorCell(iCol) & ";"
            ElseIf oRow.sColor <> "" Then
              sStyle = sStyle & "Color:" & oRow.sColor & ";"
            End If

            'Alignment
            'Calculate by Value from Iten then by Col Attributes
            If oRow.lAlign(iCol) = wfEnumAligns.wfAlignEmpty Then
              'Alignment not defined by Itens
              If moCols(iCol).lAlign = wfEnumAligns.wfAlignCenter Then
                sColStyle(iCol) = "text-align:center;"
                If bTabletMode Then sColAttr(iCol) = "align=""center"" "
              ElseIf moCols(iCol).lAlign = wfEnumAligns.wfAlignRight Then
                sColStyle(iCol) = "text-align:right;"
                If bTabletMode Then sColAttr(iCol) = "align=""right"" "
              End If
            ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignCenter Then
              sColStyle(iCol) = "text-align:center;"
              If bTabletMode Then sColAttr(iCol) = "align=""center"" "
            ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignRight Then
              sColStyle(iCol) = "text-align:right;"
              If bTabletMode Then sColAttr(iCol) = "align=""right"" "
            End If


            'Never use a fixed width at the cell, causes bugs under windows7/inet9
            sSubstring.bAppend("<TD " & sColAttr(iCol) & " valign='center' ")


            ' A spanning cell gets COLSPAN and no tdListField ID. Other cells are numbered by
            ' lStrCount across all lines of the row, so with three such cells every row uses _0,
            ' _1 and _2.
            If oCols(iCol).lColSpan > 1 Then
              sSubstring.bAppend(" COLSPAN=" & moCols(iCol).lColSpan)
            Else
              sSubstring.bAppend(" id=""tdListField_" & sID & "_" & lStrCount & """ ")
              lStrCount = lStrCount + 1
            End If

            ' The alignment CSS joins the cell style after the colors.
            sStyle = sStyle & sColStyle(iCol)

            'Set new Attributes, because FX isn't able to manipulate Table Width (Bug)
            sSubstring.bAppend(" wfColID='" & oCols(iCol).sID & "'")

            ' The effective type is the cell's own type unless that is Default, in which case the
            ' column type applies. Bold, italic, underline and font size are applied at cell level
            ' only for Text; input types put their own styling on the control.
            lTmpColType = oRow.lColType(iCol)
            If lTmpColType = wfEnumAspListViewColTypes.wfColTypeDefault Then
              lTmpColType = moCols(iCol).lType
            End If

            If lTmpColType = wfEnumAspListViewColTypes.wfColTypeText Then
              If oRow.bBold(iCol) Or oRow.bRowBold Then
                sStyle = sStyle & "font-weight:bold;"
              End If
              If oRow.bItalic(iCol) Or oRow.bRowItalic Then
                sStyle = sStyle & "font-style:italic;"
              End If
              If oRow.bUnderline(iCol) Then
                sStyle = sStyle & "text-decoration:underline;"
              End If

              If oRow.sFontSize(iCol) <> "" Then
                sStyle = sStyle & "font-size:" & oRow.sFontSize(iCol) & ";"
              ElseIf oRow.sRowFontSize <> "" Then
                sStyle = sStyle & "font-size:" & oRow.sRowFontSize & ";"
              End If

            End If

            ' Vertical alignment falls back from cell to column to middle. Each padding side falls
            ' back from cell to column; only top and bottom have the list-wide item padding as a
            ' last resort.
            If oRow.sVerticalAlign(iCol) <> "" Then
              sStyle = sStyle & "vertical-align:" & oRow.sVerticalAlign(iCol) & ";"
            ElseIf moCols(iCol).sVerticalAlign <> "" Then
              sStyle = sStyle & "vertical-align:" & moCols(iCol).sVerticalAlign & ";"
            Else
              sStyle = sStyle & "vertical-align:middle;"
            End If
            If oRow.sPaddingTop(iCol) <> "" Then
              sStyle = sStyle & "padding-top:" & oRow.sPaddingTop(iCol) & ";"
            ElseIf moCols(iCol).sPaddingTop <> "" Then
              sStyle = sStyle & "padding-top:" & moCols(iCol).sPaddingTop & ";"
            ElseIf sAddCellPadding <> "" Then
              sStyle = sStyle & sAddCellPadding
            End If
            If oRow.sPaddingBottom(iCol) <> "" Then
              sStyle = sStyle & "padding-bottom:" & oRow.sPaddingBottom(iCol) & ";"
            ElseIf moCols(iCol).sPaddingBottom <> "" Then
              sStyle = sStyle & "padding-bottom:" & moCols(iCol).sPaddingBottom & ";"
            ElseIf sAddCellPaddingBottom <> "" Then
              sStyle = sStyle & sAddCellPaddingBottom
            End If
            If oRow.sPaddingLeft(iCol) <> "" Then
              sStyle = sStyle & "padding-left:" & oRow.sPaddingLeft(iCol) & ";"
            ElseIf moCols(iCol).sPaddingLeft <> "" Then
              sStyle = sStyle & "padding-left:" & moCols(iCol).sPaddingLeft & ";"
            End If
            If oRow.sPaddingRight(iCol) <> "" Then
              sStyle = sStyle & "padding-right:" & oRow.sPaddingRight(iCol) & ";"
            ElseIf moCols(iCol).sPaddingRight <> "" Then
              sStyle = sStyle & "padding-right:" & moCols(iCol).sPaddingRight & ";"
            End If

            ' The style attribute is written only when some CSS was collected.
            If sStyle <> "" Then
              p_sValueCell = " style=""" & sStyle & """ "
            End If

            sSubstring.bAppend(p_sValueCell)

            'Generate ListField
            sCol = oRow.sTranslatedTooltip(iCol)
            If sCol = "" Then sCol = moCols(iCol).sTranslatedToolTip
            If sCol = "" And moCols(iCol).bClip Then sCol = oRow.sValue(iCol)
            If sCol = "$EMPTY$" Then sCol = "" 'Für leeres Feld
            sCol = Replace(sCol, """", "&quot;", True)
            If sCol <> "" Then sSubstring.bAppend(" title=""" & sCol & """ ")
            sSubstring.bAppend(" >")

            ' The control width defaults to 100% unless the column sets sCtlWidth; some types
            ' below override it.
            p_sWidth = IIf(moCols(iCol).sCtlWidth = "", "100%", moCols(iCol).sCtlWidth)
            p_sValue = ""

            sInputID = ""
            ' A control stays in the tab order only when both the column and the row cell allow
            ' it. Otherwise sInputID carries TabIndex -1 and wfTabStop 0, and it is appended to
            ' the controls built below.
            If moCols(iCol).bTabStop AndAlso oRow.bTabStop(iCol) Then
            Else
              sInputID = " TabIndex=""-1"" wfTabStop=""0"" "
            End If

            ' For print, inputs render as plain text. Passwords render as buttons, which the
            ' button case turns into &nbsp;, so a password value never reaches printed output.
            If bPrintMode Then
              If lTmpColType = wfEnumAspListViewColTypes.wfColTypeInput Or lTmpColType = wfEnumAspListViewColTypes.wfColTypeInputNumber Then
                lTmpColType = wfEnumAspListViewColTypes.wfColTypeText
              ElseIf lTmpColType = wfEnumAspListViewColTypes.wfColTypePassword Then
                lTmpColType = wfEnumAspListViewColTypes.wfColTypeButton
              End If
            End If

            Select Case lTmpColType
              ' An empty value becomes a single space, or &nbsp; when bFillEmptyText is set.
              ' Unless the column or the whole list allows HTML, "<" and ">" are encoded;
              ' ampersands are left as they are.
              Case wfEnumAspListViewColTypes.wfColTypeText
                p_sValue = oRow.sValue(iCol)
                If p_sValue = "" Then p_sValue = " "
                If p_sValue = " " AndAlso moCols(iCol).bFillEmptyText Then p_sValue = "&nbsp;"

                If Not moCols(iCol).bHtml And Not bHTML Then
                  p_sValue = Replace(p_sValue, "<", "&lt;", True)
                  p_sValue = Replace(p_sValue, ">", "&gt;", True)
                End If
                ' A leading space is kept visible: " 12" becomes "&nbsp;12". A lone space is left
                ' for the cell as it is.
                If Left(p_sValue, 1) = " " AndAlso Len(p_sValue) > 1 Then
                  p_sValue = "&nbsp;" + Mid(p_sValue, 2)
                End If

                ' A clipped value is wrapped in a 15px-high div that hides overflow and does not
                ' wrap. In print mode it is 100% wide; interactively IE gets 10px and other
                ' browsers 100%.
                If moCols(iCol).bClip Then
                  If bPrintMode Then
                    p_sValue = "<div id=""divList_" & sID & "_" & moCols(iCol).sID & """ nowrap style=""width:100%;height:15px;overflow-x:hidden;overflow-y:hidden;white-space:nowrap;"" >" & p_sValue & "</div>"
                  Else
                    sClipWidth = "100%"
                    If bIsIE Then sClipWidth = "10px"
                    p_sValue = "<div id=""divList_" & sID & "_" & moCols(iCol).sID & """ name=""divList_" & sID & "_" & moCols(iCol).sID & """ nowrap style=""width:" & sClipWidth & ";height:15px;overflow-x:hidden;overflow-y:hidden;white-space:nowrap;"" >" & p_sValue & "</div>"
                  End If
                End If
                If moCols(iCol).bNoBr AndAlso p_sValue <> "" Then
                  p_sValue = "<nobr>" & p_sValue & "</nobr>"
                End If

              ' Values starting with http: or https: are used as they are. A value containing "/"
              ' or "\" is taken as a path under the web root. A bare name is looked up in
              ' /images/listview, so "ok.gif" becomes root + "/images/listview/ok.gif". An empty
              ' value leaves the cell empty.
              Case wfEnumAspListViewColTypes.wfColTypeImage
                p_sValue = oRow.sValue(iCol)
                If LCase(Left(p_sValue, 5)) = "http:" Or LCase(Left(p_sValue, 6)) = "https:" Then
                  'Value over internet
                ElseIf InStr(-1, p_sValue, "/", True) <> 0 Or InStr(-1, p_sValue, "\", True) <> 0 Then
                  p_sValue = moClientInfo.sWebPageRoot + p_sValue
                ElseIf p_sValue <> "" Then
                  p_sValue = moClientInfo.sWebPageRoot + "/images/listview/" + p_sValue
                End If
                If p_sValue <> "" Then
                  p_sValue = "<IMG src='" & p_sValue & "'></IMG>"
                End If

              ' The button caption is the cell value, else the column's sButtonImage. sStyle is
              ' reused here for the button's own attributes, since the cell style was already
              ' written out at 486.
              Case wfEnumAspListViewColTypes.wfColTypeButton
                p_sValue = oRow.sValue(iCol)

                If p_sValue = "" Then
                  p_sValue = moCols(iCol).sButtonImage
                End If

                If bTabletMode Then
                  sStyle = " style=""width:40px;height:28px;"" "
                Else
                  If mlUIVersion > 59 Then
                    sStyle = " class=""clsListViewBtn"" "
                  Else
                    sStyle = " style=""width:15px;height:15px;"" "
                  End If
                End If

                ' The values "...", "x", "!", "+" and "-" map to fixed images. The prefixes image_
                ' and image2_ name files in /images/listview; image2_ also gets an 18px square
                ' outside tablet mode. Any other text is a caption sized by the control width and
                ' by sCtlHeight or 18px.
                If p_sValue = "..." Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmddetails.gif'></IMG>"
                ElseIf p_sValue = "x" Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmddelete.gif'></IMG>"
                ElseIf p_sValue = "!" Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmdexclamation.gif'></IMG>"
                ElseIf p_sValue = "+" Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmdadd.gif'></IMG>"
                ElseIf p_sValue = "-" Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmdsub.gif'></IMG>"
                ElseIf LCase(Left(p_sValue, 6)) = "image_" Then
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/" & p_sValue & "'></IMG>"
                ElseIf LCase(Left(p_sValue, 7)) = "image2_" Then
                  If Not bTabletMode Then
                    sStyle = " style=""width:18px;height:18px;padding:0px;"" "
                  End If
                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/" & p_sValue & "'></IMG>"
                Else
                  'Taste mit Buttons bei normalem Listview
                  If moCols(iCol).sCtlHeight <> "" Then
                    sStyle = " style=""width:" & p_sWidth & ";height:" & moCols(iCol).sCtlHeight & ";"" "
                  Else
                    sStyle = " style=""width:" & p_sWidth & ";height:18px;padding:0px;"" "
                  End If
                  If moCols(iCol).bSmallButton AndAlso mlUIVersion > 59 Then
                    sStyle = sStyle + " class=""clsListViewBtn"" "
                  End If
                End If

                ' A disabled row, cell or column disables the control and adds wfDisabled, which
                ' script can read.
                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                  'Row or col disabled = True
                  sStyle = sStyle + " DISABLED wfDisabled=""true"" "
                End If

                ' The click runs sBtnSelect first, then the button handler with list, column and
                ' row ID; returning false cancels the default action. In print mode the whole
                ' button is replaced by &nbsp;.
                p_sValue = "<button id=""cmdList_" & sID & "_" & moCols(iCol).sID & """ " & sStyle & sInputID & "onclick='" & sBtnSelect & "wfListViewBtnClick(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """);return false;' >" & p_sValue & "</button>"
                If bPrintMode Then
                  p_sValue = "&nbsp;"
                End If

              ' Only "", "0" and "False" leave the box unchecked. Any other value, for example
              ' "1", "True" or "false", renders CHECKED, because the comparison is case-sensitive.
              Case wfEnumAspListViewColTypes.wfColTypeCheckbox
                p_sValue = oRow.sValue(iCol)
                'For a checkbox Empty=False
                If p_sValue = "0" Or p_sValue = "False" Then p_sValue = ""

                If p_sValue <> "" Then
                  p_sValue = " CHECKED "
                End If

                ' A disabled row, cell or column adds DISABLED with wfDisabled. Print mode adds
                ' only DISABLED, so the box shows its state without taking input.
                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                  'Row or col disabled = True
                  p_sValue = p_sValue & " DISABLED  wfDisabled=""true"" "
                ElseIf bPrintMode Then
                  p_sValue = p_sValue & " DISABLED "
                End If
                p_sValue = "<input type=""checkbox"" id=""chkList_" & sID & "_" & moCols(iCol).sID & """ " & p_sValue & " onclick='wfListViewChkClick(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)'" & sInputID & " onblur='wfListViewChkOnBlur(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)' ></input>"

              ' The value is quote-encoded for the double-quoted value attribute. Alignment is
              ' worked out again from row then column into sAlignStyle, which has no trailing
              ' semicolon; the style adds one after it.
              Case wfEnumAspListViewColTypes.wfColTypeInput, wfEnumAspListViewColTypes.wfColTypePassword, wfEnumAspListViewColTypes.wfColTypeInputNumber
                p_sValue = oRow.sValue(iCol)
                p_sValue = Replace(p_sValue, """", "&quot;", True)

                sAlignStyle = ""
                'Alignment
                'Calculate by Value from Iten then by Col Attributes
                If oRow.lAlign(iCol) = wfEnumAligns.wfAlignEmpty Then
                  'Alignment not defined by Itens
                  If moCols(iCol).lAlign = wfEnumAligns.wfAlignCenter Then
                    sAlignStyle = "text-align:center"
                  ElseIf moCols(iCol).lAlign = wfEnumAligns.wfAlignRight Then
                    sAlignStyle = "text-align:right"
                  End If
                ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignCenter Then
                  sAlignStyle = "text-align:center"
                ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignRight Then
                  sAlignStyle = "text-align:right"
                End If

                ' A star-width column with no control width fills the cell. A clipped fixed-width
                ' column with no control width takes the column width, for example "80px", so the
                ' input does not stretch the clip.
                If moCols(iCol).sWidth = "*" AndAlso moCols(iCol).sCtlWidth = "" Then
                  p_sWidth = "100%"
                End If
                If moCols(iCol).bClip AndAlso moCols(iCol).sWidth <> "*" AndAlso moCols(iCol).sCtlWidth = "" Then
                  p_sWidth = moCols(iCol).sWidth
                End If
                sStyle = " style=""width:" & p_sWidth & ";" & sAlignStyle & ";"
                If oRow.sColorCell(iCol) <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColorCell(iCol) & ";"
                ElseIf oRow.sColor <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColor & ";"
                End If
                If moCols(iCol).sCtlHeight <> "" Then
                  sStyle = sStyle & "height:" & moCols(iCol).sCtlHeight & ";"
                End If

                ' Of the text styles, the input itself gets only bold and font size; sAddStyle is
                ' raw CSS appended just before the style attribute closes.
                If oRow.bBold(iCol) Or oRow.bRowBold Then
                  sStyle = sStyle + "font-weight:bold;"
                End If

                If oRow.sFontSize(iCol) <> "" Then
                  sStyle = sStyle & "font-size:" & oRow.sFontSize(iCol) & ";"
                ElseIf oRow.sRowFontSize <> "" Then
                  sStyle = sStyle & "font-size:" & oRow.sRowFontSize & ";"
                End If
                sStyle = sStyle & oRow.sAddStyle(iCol)
                sStyle = sStyle & """ "

                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                  'Row or col disabled = True
                  sStyle = sStyle + " DISABLED  wfDisabled=""true"" "
                End If

                'Used maximum LEngth
                If moCols(iCol).lMaxLength <> 0 Then
                  sStyle = sStyle & " MAXLENGTH=""" & moCols(iCol).lMaxLength & """ "
                End If

                Dim sInputType As String = " "
                ' Only password sets an input type. A number column falls through and renders a
                ' plain text input.
                If lTmpColType = wfEnumAspListViewColTypes.wfColTypePassword Then
                  sInputType = " type=""password"" "
                ElseIf lTmpColType = wfEnumAspListViewColTypes.wfColTypeInputNumber Then
                  'By mobile use type=number, for the numeric pad
                  'Not really usefull
                End If
                Dim sAddData As String = ""
                If moCols(iCol).bSpellcheck Then
                  sAddData = "Spellcheck=true"
                End If

                Dim sDragDropAdd As String = ""
                Dim sGreyDragDropAdd As String = ""
                ' For drag sources outside IE, focusing the input turns off webkit dragging on its
                ' grandparent (the TR), so text in the input can be selected; blur turns dragging
                ' back on.
                If bDragDropSource AndAlso Not bIsIEAny Then
                  sDragDropAdd = "this.parentElement.parentElement.style.webkitUserDrag=""none"";"
                  sGreyDragDropAdd = "this.parentElement.parentElement.style.webkitUserDrag=""element"";"
                End If
                p_sValue = "<input " & sInputType & " id=""txtList_" & sID & "_" & moCols(iCol).sID & """ " & sAddData & " value=""" & p_sValue & """  onchange='wfListViewInputChange(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """, this)'" & sStyle & sInputID & " onfocus='" & sDragDropAdd & "wfListViewInputOnFocus(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)' onblur='" & sGreyDragDropAdd & "wfListViewInputOnBlur(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)' onselectstart='event.cancelBubble=true;return true;'></input>"
                ' Each input emitted advances the column's counter, so the next row's control gets
                ' the next index.
                moCols(iCol).lRowIndex = moCols(iCol).lRowIndex + 1


                ' On tablets a number input with bInputButtons sits between minus and plus buttons
                ' that pass -step and +step. Str writes the decimal with a period and a leading
                ' space for non-negative values, for example " 0.5".
                If lTmpColType = wfEnumAspListViewColTypes.wfColTypeInputNumber AndAlso bTabletMode AndAlso moCols(iCol).bInputButtons Then
                  'Variable step value, adds step buttons to the number input
                  Dim stepValue As Decimal = oRow.cStepValue(iCol)
                  p_sValue = "<div style=""width:100%;display:-webkit-flex;display:flex;"" wfItemID=""" & oRow.sID & """>" +
                    "    <button style=""width:25px;"" onclick='" + sBtnSelect + "wfListViewInputStepBtnClick(""" + sID + """,""" + moCols(iCol).sID + """,""" + oRow.sID + """," & Str(-stepValue) & ");return false;' ><IMG src='" + moClientInfo.sWebPageRoot + "/images/listview/cmdsub.gif'></IMG></button>" +
                    "    <div style=""-webkit-flex: 1;flex:1;"">" + p_sValue + "</div>" +
                    "    <button style=""width:25px;"" onclick='" + sBtnSelect + "wfListViewInputStepBtnClick(""" + sID + """,""" + moCols(iCol).sID + """,""" + oRow.sID + """," & Str(stepValue) & ");return false;' ><IMG src='" + moClientInfo.sWebPageRoot + "/images/listview/cmdadd.gif'></IMG></button></div>"
                End If


              ' The entity comes from the cell, else the column. A description type of 0 becomes
              ' 1. With type 3, a looked-up description that is only a comma is blanked.
              Case wfEnumAspListViewColTypes.wfColTypeEntityInput
                lEntityDescType = moCols(iCol).lEntityDescType
                p_sValue = oRow.sValue(iCol)
                p_sValue = Replace(p_sValue, """", "&quot;", True)

                sEntity = oRow.sEntity(iCol)
                If sEntity = "" Then sEntity = moCols(iCol).sEntity

                If lEntityDescType = 0 Then lEntityDescType = 1
                sEntityDesc = gsGetEntityDesc(moClientInfo, sEntity, p_sValue, lEntityDescType)
                If lEntityDescType = 3 And sEntityDesc = "," Then sEntityDesc = ""

                sEntityDesc = Replace(sEntityDesc, """", "&quot;", True)

                sAlignStyle = ""
                'Alignment
                'Calculate by Value from Iten then by Col Attributes
                If oRow.lAlign(iCol) = wfEnumAligns.wfAlignEmpty Then
                  'Alignment not defined by Itens
                  If moCols(iCol).lAlign = wfEnumAligns.wfAlignCenter Then
                    sAlignStyle = "text-align:center"
                  ElseIf moCols(iCol).lAlign = wfEnumAligns.wfAlignRight Then
                    sAlignStyle = "text-align:right"
                  End If
                ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignCenter Then
                  sAlignStyle = "text-align:center"
                ElseIf oRow.lAlign(iCol) = wfEnumAligns.wfAlignRight Then
                  sAlignStyle = "text-align:right"
                End If

                If moCols(iCol).sWidth = "*" And moCols(iCol).sCtlWidth = "" Then
                  p_sWidth = "100%"
                End If

                sStyle = " style=""width:" & p_sWidth & ";" & sAlignStyle & ";"
                If oRow.sColorCell(iCol) <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColorCell(iCol) & ";"
                ElseIf oRow.sColor <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColor & ";"
                End If
                If moCols(iCol).sCtlHeight <> "" Then
                  sStyle = sStyle & ";height:" + moCols(iCol).sCtlHeight & ";"
                End If
                If oRow.sFontSize(iCol) <> "" Then
                  sStyle = sStyle & "font-size:" & oRow.sFontSize(iCol) & ";"
                ElseIf oRow.sRowFontSize <> "" Then
                  sStyle = sStyle & "font-size:" & oRow.sRowFontSize & ";"
                End If
                sStyle = sStyle & """ "

                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                  'Row or col disabled = True
                  sStyle = sStyle + " DISABLED  wfDisabled=""true"" "
                End If

                sEntityInputID = "txtList_" & sID & "_" & moCols(iCol).sID

                ' Interactively the key value goes into a hidden input (value and wfValue).
                ' Optional wfAddClause and wfUserFilter attributes are added, each taken from the
                ' cell and else from the column. A visible "Ext" input then holds the description,
                ' and its change starts the search dialog for this control index. In print mode
                ' only the description text is shown.
                If bPrintMode = False Then
                  p_sValue = "<input type=""hidden"" id=""" + sEntityInputID & """ value=""" & p_sValue & """ wfValue=""" & p_sValue & """ "

                  sSearchDesc = oRow.sAddClause(iCol)
                  If sSearchDesc = "" Then sSearchDesc = moCols(iCol).sAddClause
                  If sSearchDesc <> "" Then
                    p_sValue = p_sValue & " wfAddClause=""" & Replace(sSearchDesc, """", "&quot;", True) & """ "
                  End If

                  If oRow.sUserFilter(iCol) = "" Then
                    sSearchDesc = moCols(iCol).sUserFilter
                  Else
                    sSearchDesc = oRow.sUserFilter(iCol)
                  End If

                  If sSearchDesc <> "" Then
                    p_sValue = p_sValue & " wfUserFilter=""" & Replace(sSearchDesc, """", "&quot;", True) & """ "
                  End If


                  ' Under IE with a UI version below 60, one property-change handler opens the
                  ' index dialog and reports the change to the list. Otherwise the hidden input
                  ' carries the dialog call plus an onpropertychangeLV attribute holding
                  ' "listID;colID;rowID".
                  If gbIsIEAny(moClientInfo) And lUIVersion < 60 Then

                    p_sValue = p_sValue & _
                      "onpropertychange=""gbSysShowDlgEntityIndex2('" & sEntity & "', '" & sEntityInputID & "'," & moCols(iCol).lRowIndex & ");wfListViewEntityInputChange('" & sID & "','" & moCols(iCol).sID & "','" & oRow.sID & "', this); "" ></input>"

                  Else
                    p_sValue = p_sValue & _
                        "onpropertychange=""gbSysShowDlgEntityIndex2('" & sEntity & "', '" & sEntityInputID & "'," & moCols(iCol).lRowIndex & ")"" "
                    p_sValue = p_sValue & _
                        "onpropertychangeLV=""" & sID & ";" & moCols(iCol).sID & ";" & oRow.sID & """ >"
                    p_sValue = p_sValue & "</input>"
                  End If

                  p_sValue = p_sValue & _
                           "<input id=""" + sEntityInputID + "Ext"" value=""" & sEntityDesc & """ " & _
                           " onchange='gbSysSearchDlgControlInt(""" & sEntity & """, """ & sEntityInputID & """,false," & moCols(iCol).lRowIndex & ");'" & _
                           sStyle & sInputID & _
                           " onfocus='wfListViewInputOnFocus(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)' onselectstart='event.cancelBubble=true;return true;'></input>"
                Else
                  p_sValue = sEntityDesc
                End If

                ' The counter advances for every entity cell, in print and interactive output
                ' alike.
                moCols(iCol).lRowIndex = moCols(iCol).lRowIndex + 1

              Case wfEnumAspListViewColTypes.wfColTypeContextMenu

                ' The menu name comes from the cell, else the column, and is used both as a script
                ' argument and as the suffix of an mOpenContextMenu function name.
                If oRow.sContextMenuName(iCol) <> "" Then
                  sColContextMenu = oRow.sContextMenuName(iCol)
                Else
                  sColContextMenu = moCols(iCol).sContextMenuName
                End If

                ' An entity context menu shows an exclamation icon. The link column, taken from
                ' the cell or else the column, names another column whose entity (cell, else
                ' column) is passed to script with the row ID and the control index.
                If moCols(iCol).bEntityContextMenu Or oRow.bEntityContextMenu(iCol) Then

                  'Ermittle freies Icon
                  If bTabletMode Then
                    sStyle = " style=""width:40px;height:28px;"" "
                  Else
                    If mlUIVersion > 59 Then
                      sStyle = " class=""clsListViewBtn"" "
                    Else
                      sStyle = " style=""width:15px;height:15px;"" "
                    End If
                  End If
                  If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                    'Row or col disabled = True
                    sStyle = sStyle + " DISABLED  wfDisabled=""true"" "
                  End If

                  p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmdexclamation.gif'></IMG>"

                  sEntityLinkCol = oRow.sLinkCol(iCol)
                  If sEntityLinkCol = "" Then sEntityLinkCol = moCols(iCol).sLinkCol

                  If sEntityLinkCol <> "" Then
                    lEntityLinkCol = moCols.lCol(sEntityLinkCol)
                    ' An unknown link column name is written to the system event log, and the
                    ' button is still rendered.
                    If lEntityLinkCol < 0 Then
                      Call moClientInfo.LogSysEvent("ListView: sLinkCol " & sEntityLinkCol & " not found")
                    Else
                      sEntity = oRow.sEntity(lEntityLinkCol)
                      If sEntity = "" Then sEntity = moCols(lEntityLinkCol).sEntity
                    End If

                    sItemID = oRow.sID

                    p_sValue = "<button id=""cmdList_" & Me.sID & "_" & moCols(iCol).sID & """ " & sStyle & sInputID & "onclick='" & sBtnSelect & "wfListViewOpenEntityContextMenu(""" & Me.sID & """,""" & sItemID & """,""" & sColContextMenu & """,""" & sEntityLinkCol & """,""" & moCols(iCol).lRowIndex & """,""" & sEntity & """);return false;' >" & p_sValue & "</button>"
                    moCols(iCol).lRowIndex = moCols(iCol).lRowIndex + 1

                  Else
                    ' Without a link column, the button calls mOpenContextMenu plus the menu name
                    ' with the cell value. With bNoNull, a number column whose value converts to
                    ' 0, or any other column with an empty value, shows &nbsp; instead of a
                    ' button.
                    p_sValue = "<button id=""cmdList_" & Me.sID & "_" & moCols(iCol).sID & """ " & sStyle & sInputID & "onclick='" & sBtnSelect & "mOpenContextMenu" & sColContextMenu & "(""" & oRow.sValue(iCol) & """);return false;' >" & p_sValue & "</button>"

                    'No Context Field, but only context menu
                    If moCols(iCol).bNoNull Then
                      If moCols(iCol).lDataType = wfEnumDataTypes.wfDataTypeNumber Then
                        If glCInt(oRow.sValue(iCol)) = 0 Then
                          p_sValue = "&nbsp;"
                        End If
                      Else
                        If oRow.sValue(iCol) = "" Then
                          p_sValue = "&nbsp;"
                        End If
                      End If
                    End If
                  End If
                Else

                  ' A plain context-menu button uses the same caption shortcuts as buttons, except
                  ' "+" and "-". Its handler gets the row ID rather than the cell value. When
                  ' disabled it gets only DISABLED, without wfDisabled.
                  p_sValue = oRow.sValue(iCol)

                  'Ermittle freies Icon
                  If bTabletMode Then
                    sStyle = " style=""width:40px;height:28px;"" "
                  Else
                    If mlUIVersion > 59 Then
                      sStyle = " class=""clsListViewBtn"" "
                    Else
                      sStyle = " style=""width:15px;height:15px;"" "
                    End If
                  End If
                  If p_sValue = "..." Then
                    p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmddetails.gif'></IMG>"
                  ElseIf p_sValue = "x" Then
                    p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmddelete.gif'></IMG>"
                  ElseIf p_sValue = "!" Then
                    p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/cmdexclamation.gif'></IMG>"
                  ElseIf LCase(Left(p_sValue, 6)) = "image_" Then
                    p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/" & p_sValue & "'></IMG>"
                  ElseIf LCase(Left(p_sValue, 7)) = "image2_" Then
                    'Legt nur height 18px fest, da die Standardhöhe später verändert wird
                    sStyle = " style=""width:18px;height:18px;"" "
                    p_sValue = "<IMG src='" & moClientInfo.sWebPageRoot & "/images/listview/" & p_sValue & "'></IMG>"
                  Else
                    sStyle = " style=""width:" & p_sWidth + ";height:18px;"" "
                  End If

                  If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled Then
                    'Row or col disabled = True
                    sStyle = sStyle + " DISABLED "
                  End If

                  p_sValue = "<button id=""cmdList_" & Me.sID & "_" & moCols(iCol).sID & """ " & sStyle & sInputID & "onclick='" & sBtnSelect & "mOpenContextMenu" & sColContextMenu & "(""" & oRow.sID & """);return false;' >" & p_sValue & "</button>"

                End If

                ' Menu buttons have no meaning on paper, so print output shows &nbsp;.
                If bPrintMode Then
                  p_sValue = "&nbsp;"
                End If


              Case wfEnumAspListViewColTypes.wfColTypeCombo

                p_sValue = oRow.sValue(iCol)

                ' A combo's style carries only width and color, plus change and focus handlers
                ' with list, column and row ID. It is disabled for a disabled row, cell or column,
                ' and in print mode.
                sStyle = " style=""width:" & p_sWidth & ";"
                If oRow.sColorCell(iCol) <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColorCell(iCol) & ";"
                ElseIf oRow.sColor <> "" Then
                  sStyle = sStyle & "Color:" & oRow.sColor & ";"
                End If

                sStyle = sStyle & """ "
                sStyle = sStyle & sInputID & " onchange='wfListViewCboChange(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """,this)' " & " onfocus='wfListViewCboOnFocus(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """)'"

                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) OrElse moCols(iCol).bDisabled OrElse bPrintMode Then
                  'Row or col disabled = True
                  sStyle = sStyle & " DISABLED  wfDisabled=""true"" "
                End If

                If sCol <> "" Then
                  sStyle = sStyle & " title=""" & sCol & """ "
                End If

                ' The combo's data and source come from the cell, else the column.
                ' gsWriteListCombo renders the select with the cell value as the current value,
                ' with ";" passed as the separator.
                p_sValue = oRow.sComboData(iCol)
                If p_sValue = "" Then p_sValue = moCols(iCol).sComboData

                sComboSrc = oRow.sComboSrc(iCol)
                If sComboSrc = "" Then sComboSrc = moCols(iCol).sComboSrc
                p_sValue = AspCombo.gsWriteListCombo(moClientInfo, "cboList_" & sID & "_" & moCols(iCol).sID, p_sValue, sComboSrc, sStyle, oRow.sValue(iCol), ";")

              Case wfEnumAspListViewColTypes.wfColTypeHTML

                ' The value is inserted as HTML, unescaped. The div is editable unless the row,
                ' cell or column is disabled.
                p_sValue = oRow.sValue(iCol)
                If moCols(iCol).sWidth = "*" And moCols(iCol).sCtlWidth = "" Then
                  p_sWidth = "100%"
                End If

                sStyle = " style=""width:" & p_sWidth & ";"
                sStyle = sStyle & """ "
                If oRow.bRowDisabled = True OrElse oRow.bDisabled(iCol) = True OrElse moCols(iCol).bDisabled = True Then
                Else
                  sStyle = sStyle & " contenteditable=""true"" "
                End If

                ' IE uses activate and deactivate events. Other browsers use focus and blur; blur
                ' also clears the page selection, and click returns false.
                If bIsIEAny Then
                  sMouseEvents = " onactivate='wfListViewEditHTMLActivate(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """, this)'" & sStyle & sInputID & " ondeactivate='wfListViewEditHTMLDeActivate(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """, this)'"
                Else
                  sMouseEvents = " onclick='return(false);' " & _
                  " onfocus='wfListViewEditHTMLActivateCtl(this);wfListViewEditHTMLActivate(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """, this);return(false);'" & sStyle & sInputID & _
                  " onblur='wfListViewEditHTMLDeActivate(""" & sID & """,""" & moCols(iCol).sID & """,""" & oRow.sID & """, this);window.getSelection().removeAllRanges();'"
                End If

                p_sValue = "<div class=""clsEditHTML"" id=""divList_" & sID & "_" & moCols(iCol).sID & """ " & sMouseEvents & " >" & p_sValue & "</div>"

            End Select

            ' The control markup fills the cell, and the cell is closed.
            sSubstring.bAppend(p_sValue)
            sSubstring.bAppend("</TD>")

          ElseIf moCols(iCol).lLine = iLine And Not bPrintMode Then

            'Fill Non Standard Col

            lTmpColType = oRow.lColType(iCol)
            If lTmpColType = wfEnumAspListViewColTypes.wfColTypeDefault Then
              lTmpColType = moCols(iCol).lType
            End If
            p_sValue = ""

            Select Case lTmpColType
              Case wfEnumAspListViewColTypes.wfColTypeInput, wfEnumAspListViewColTypes.wfColTypePassword
                p_sValue = oRow.sValue(iCol)
                p_sValue = Replace(p_sValue, """", "&quot;", True)
                sStyle = " style=""display:none"" "
                p_sValue = "<input id=""txtList_" & sID & "_" & moCols(iCol).sID & """ value=""" & p_sValue & """ " & sStyle & " ></input>"
                bFieldOutputed = True
                If bFieldOutputed Then
                  p_sValue = "<td " & sStyle & ">" & p_sValue & "</td>"
                End If

              Case wfEnumAspListViewColTypes.wfColTypeEntityInput
            End Select

            sSubstring.bAppend(p_sValue)

          End If

        Next
        ' Each column line ends its own TR.
        sSubstring.bAppend("</TR>" & vbCrLf)

      Next

      ' The bottom separator is a full-width cell holding a gray div. The spacer image is left out
      ' in print mode.
      If oRow.bLineBottom Then
        sSubstring.bAppend("<TR height=1px><TD COLSPAN=" & moCols.lCountVisible() & " height=100%><DIV style=""Background-Color:#b7b7b7"" width=100% height=1px>")
        If Not bPrintMode Then sSubstring.bAppend("<IMG src=""" + moClientInfo.sWebPageRoot + "/images/gray.gif"">")
        sSubstring.bAppend("</DIV></TD></TR>")
      End If

      ' This restores the apostrophes encoded at 235, now that every attribute of the row is
      ' written.
      oRow.sID = Replace(oRow.sID, "&apos;", "'", True)

      bFirstLine = False

    Next

    ' This closes the table; the buffer's text becomes the function result.
    sSubstring.bAppend("</TABLE>" & vbCrLf)

    msGetBodyHTML = sSubstring.sString

  End Function

#End Region


End Class
