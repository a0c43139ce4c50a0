' Builds the client-side JavaScript for a context menu from two parallel semicolon-separated
' lists: sData holds the key passed to each click handler and sDesc holds the label at the same
' index, where an empty label means a separator. gbReadEntityMethods can fill both lists from an
' entity's methods and then fit the width. gsWriteContextMenu cleans the menu name and calls
' msWriteContextMenu. That method chooses one of two renderings: a window.createPopup popup for IE
' with UI version 54 or lower, or a cached DOM div from msWriteContextMenuOld for everything else.
' The same rules decide which handler each item's click calls.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class AspContextMenu
    ''' <summary>
    ''' Becomes part of generated JavaScript identifiers and element ids, so it must not contain
    ''' spaces, dots or backslashes (see gsWriteContextMenu).
    ''' </summary>
    Public sMenuName As String
    ''' <summary>
    ''' Keys that each item passes to its handler, aligned by index with the labels in sDesc.
    ''' </summary>
    Public sData As String
    Public sDesc As String
    Public bEntityCommand As Boolean
    Public sEntityName As String
    ''' <summary>
    ''' Menu width in pixels. The default of 140 equals the 20-character threshold in bAdjustWidth
    ''' times 7.
    ''' </summary>
    Public lWidth As Integer = 140
    Public sEventFunction As String
    Public bDefaultFunction As Boolean
    ''' <summary>
    ''' Like bDefaultFunction, but the generated call also forwards the runtime sUserData argument.
    ''' </summary>
    Public bDefaultFunction2 As Boolean
    ''' <summary>
    ''' When set, the popup opens just below the clicked element instead of at the mouse position.
    ''' </summary>
    Public sParentElement As String
    ''' <summary>
    ''' Leaves out the function header (and the popup variable in the popup rendering), so only the
    ''' braced body is emitted for the caller to wrap.
    ''' </summary>
    Public bWriteOnlyInnerCode As Boolean


    ''' <summary>
    ''' Public entry point; the clean-up runs here and not in msWriteContextMenu, so callers of
    ''' msWriteContextMenu must pass a name that is already clean.
    ''' </summary>
    Public Function gsWriteContextMenu(ByVal oClientInfo As ClientInfo) As String

        sMenuName = Replace(sMenuName, " ", "_")
        sMenuName = Replace(sMenuName, ".", "_")
        sMenuName = Replace(sMenuName, "\", "_")

        gsWriteContextMenu = msWriteContextMenu(oClientInfo)
    End Function

    ''' <summary>
    ''' Clears both lists and switches to entity-command mode before the lookup, so old entries
    ''' never mix with the new ones. sData and sDesc are handed to the lookup to fill. The width is
    ''' then fitted to the resulting labels, and the result is the lookup's success flag, not
    ''' bAdjustWidth's.
    ''' </summary>
    Public Function gbReadEntityMethods(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, Optional ByVal bSearch As Boolean = False, Optional ByVal bEdit As Boolean = True, Optional ByVal bMethods As Boolean = True) As Boolean
        sDesc = ""
        sData = ""
        bEntityCommand = True
        sEntityName = sEntity
        gbReadEntityMethods = AspCombo.gbGetEntityContextMenuData(oClientInfo, sEntity, bSearch, bEdit, False, bMethods, sData, sDesc, False, -1)

        bAdjustWidth()
    End Function

    ''' <summary>
    ''' Sizes the menu to about 7 pixels per character of the longest label. For example, a longest
    ''' label of 30 characters with lAddWidth 0 gives 30 * 7 = 210. Labels of 20 characters or fewer
    ''' leave lWidth unchanged, so an earlier value or the 140 default stays.
    ''' </summary>
    Public Function bAdjustWidth(Optional ByVal lAddWidth As Integer = 0) As Boolean
        Dim sList() As String
        Dim i As Integer
        Dim lMaxLen As Integer = 0
        Dim lLen As Integer

        sList = Split(sDesc, ";")
        For i = 0 To UBound(sList)
            lLen = Len(sList(i))
            If lLen > lMaxLen Then lMaxLen = lLen
        Next i

        If lMaxLen > 20 Then
            lWidth = lMaxLen * 7 + lAddWidth
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handlers shared by every popup item: hover and focus swap between the normal and hover
    ''' classes, and key presses go to the opener's gOnContextMenuPopupKeyDown. The \' escapes are
    ''' needed because the text ends up inside a single-quoted JavaScript string.
    ''' </summary>
    Private Shared Function msContextMenuEvents() As String
        Dim sResult As String

        sResult = ""

        sResult &= " onmouseover=""this.className=\'clsContextMenuItemHover\';this.focus();""  "
        sResult &= " onmouseout=""this.className=\'clsContextMenuItem\';this.blur();"" "
        sResult &= " onfocus=""this.className=\'clsContextMenuItemHover\';""  "
        sResult &= " onblur=""this.className=\'clsContextMenuItem\';"" "
        sResult &= " onkeydown=""parent.gOnContextMenuPopupKeyDown(event)"" "

        msContextMenuEvents = sResult
    End Function

    Public Function msWriteContextMenu(ByVal oClientInfo As ClientInfo) As String
        Dim asStrings() As String
        Dim asStrings2() As String
        Dim sCode As String
        Dim bBigButtons As Boolean
        Dim i, lHeight, lIconWidth As Integer
        Dim FF As New FastString
        Dim sSearchFunction As String = sMenuName
        Dim onC As String
        Dim sKeyId As String = ""
        Dim sKeyPress As String = ""
        Dim bFirstWritten As Boolean
        Dim bContextMenuV2 As Boolean

        ' Always true here, so the mgrad3 background is used and the icon column is 8 pixels wide.
        bBigButtons = True
        lIconWidth = 24

        asStrings = Split(sData, ";")
        asStrings2 = Split(sDesc, ";")
        ' Only IE with UI version 54 or lower keeps bContextMenuV2 False and uses the popup
        ' rendering below; every other client goes to msWriteContextMenuOld.
        If gbIsIEAny(oClientInfo) AndAlso glGetUIVersion(oClientInfo) <= 54 Then
            bContextMenuV2 = False
        Else
            bContextMenuV2 = True
        End If


        If bContextMenuV2 Then
            Return msWriteContextMenuOld(oClientInfo)
        End If

        ' Turns an "mnuEntEmp" prefix into "mnu" for the handler name. For example,
        ' mnuEntEmpOrders calls mnuOrdersClick or mOnContextMenumnuOrders.
        If Left(sMenuName, 9) = "mnuEntEmp" Then sSearchFunction = "mnu" & Mid(sMenuName, 10)

        If Not bWriteOnlyInnerCode Then
            FF.bAppend("var oPopup" & sMenuName & ";" & vbCrLf & vbCrLf)
            FF.bAppend("function mOpenContextMenu" & sMenuName & "(sUserData)" & vbCrLf)
        End If
        FF.bAppend("{" & vbCrLf)

        ' If the split yields no labels, an empty body is emitted so the generated function still
        ' compiles.
        If UBound(asStrings2) < 0 Then
            FF.bAppend("}" & vbCrLf)
            Return FF.sString
        End If

        FF.bAppend("    oPopup" & sMenuName & " = window.createPopup();" & vbCrLf)
        FF.bAppend("    oPopup" & sMenuName & ".document.createStyleSheet('" + oClientInfo.sWebPageRoot + "/css/wfStyleDefault.css');" & vbCrLf)


        ' The whole popup body is built as one concatenated single-quoted JavaScript string, which
        ' is why every quote inside it is escaped.
        FF.bAppend("    oPopup" & sMenuName & ".document.body.innerHTML = '' + " & vbCrLf)

        If bBigButtons Then
            FF.bAppend("        '<div class=""clsContextMenu"" style=""visibility:visible;background-Repeat: repeat-y;background-Image: url(" & oClientInfo.sWebPageRoot & "/images/mgrad3.png);}"" onContextMenu=""return(false);"">' + " & vbCrLf)
            lIconWidth = 8
        Else
            FF.bAppend("        '<div class=""clsContextMenu"" style=""visibility:visible;background-Repeat: repeat-y;background-Image: url(" & oClientInfo.sWebPageRoot & "/images/mgrad2.gif);}"" onContextMenu=""return(false);"">' + " & vbCrLf)
        End If
        FF.bAppend("        '<table cellspacing=0 cellpadding=0 width=100% height=100%>' + " & vbCrLf)

        ' The popup height is counted alongside the rows: a 4-pixel base, plus 16 per separator
        ' and 18 per item. For example, three items and one separator give 4 + 54 + 16 = 74, and
        ' show() uses this value.
        lHeight = 4
        For i = 0 To UBound(asStrings2)

            If asStrings2(i) = "" Then
                FF.bAppend("        '<tr><td width=" & lIconWidth & "px></td><td><hr style=""padding:3px;""></td></tr>' + " & vbCrLf)
                lHeight = lHeight + 16
            Else

                ' When sData has fewer entries than sDesc, the index fails silently and sKeyPress
                ' keeps the previous item's key (an empty string for the first item).
                Try
                    sKeyPress = asStrings(i)
                Catch
                End Try
                ' Labels are translated first, then apostrophes are escaped so they do not end the
                ' surrounding JavaScript string.
                asStrings2(i) = Replace(gsTranslate(oClientInfo, asStrings2(i)), "'", "\'")
                onC = ";parent.oPopup" & sMenuName & ".hide()"

                ' Handler precedence: a default Click function, then Click with user data, then a
                ' named event function, then entity methods (with "search", in any case, sent to
                ' gEntityContextSearch), then mOnContextMenu plus the menu name. Each handler then
                ' hides the popup. The "' + sUserData + '" pieces break out of the string so the
                ' runtime argument is spliced in.
                If bDefaultFunction Then
                    sCode = "onClick=""parent." & sSearchFunction & "Click(\'" & sKeyPress & "\')" & onC & """ "
                ElseIf bDefaultFunction2 Then
                    sCode = "onClick=""parent." & sSearchFunction & "Click(\'" & sKeyPress & "\',\'' + sUserData  + '\')" & onC & """ "
                ElseIf sEventFunction <> "" Then
                    sCode = "onClick=""parent." & sEventFunction & "(\'" & sMenuName & "\',\'" & sKeyPress & "\',\'' + sUserData + '\')" & onC & """ "
                ElseIf bEntityCommand And LCase(sKeyPress) <> "search" Then
                    sCode = "onClick=""parent.gOpenEntityMethod(\'" & sEntityName & "\',\'" & sKeyPress & "\',\'' + sUserData + '\')" & onC & """ "
                ElseIf bEntityCommand And LCase(sKeyPress) = "search" Then
                    sCode = "onClick=""parent.gEntityContextSearch(\'" & sMenuName & "\',\'' + sUserData + '\')" & onC & """ "
                Else
                    sCode = "onClick=""parent.mOnContextMenu" & sSearchFunction & "(\'" & sKeyPress & "\',\'' + sUserData + '\')" & onC & """ "
                End If

                FF.bAppend("    '<tr><td width=" & lIconWidth & "px></td><td>' + " & vbCrLf)
                ' Items are read-only INPUTs so they can take keyboard focus. Their width is
                ' lWidth minus 6 padding minus the icon column; with the defaults that is 140 - 6
                ' - 8 = 126.
                FF.bAppend("        '<INPUT   style=""padding-left:3px;width=" & lWidth - 6 - lIconWidth & """ readonly ")
                ' The first item gets the fixed id lblFirst and starts highlighted, so it can
                ' receive focus once the popup is shown.
                If Not bFirstWritten Then
                    FF.bAppend(" id=""lblFirst"" ")
                    FF.bAppend(" class=""clsContextMenuItemHover"" ")
                    bFirstWritten = True
                Else
                    FF.bAppend(" id=""lblContextMenuItem" & sKeyPress & """ ")
                    FF.bAppend(" class=""clsContextMenuItem"" ")
                End If

                FF.bAppend(msContextMenuEvents() & sCode & " Value=""" & asStrings2(i) & """><BR>' +  " & vbCrLf)
                FF.bAppend("    '</td></tr>' + " & vbCrLf)
                lHeight = lHeight + 18

            End If

        Next i
        FF.bAppend("        '</table>' + " & vbCrLf)
        FF.bAppend("        '</div>'; " & vbCrLf)

        'Position using Coordinates
        FF.bAppend("var oParent = event.srcElement; " & vbCrLf)
        ' With a parent element, coordinates are relative to the clicked element, and top = its
        ' clientHeight puts the popup just below it. Otherwise the click offset is used, but for
        ' SPAN, NOBR and B targets the code switches to screen coordinates and a null parent.
        If sParentElement <> "" Then
            FF.bAppend("var lLeft = 0;" & vbCrLf & vbCrLf)
            FF.bAppend("var lTop = event.srcElement.clientHeight;" & vbCrLf & vbCrLf)
        Else
            FF.bAppend("var lLeft = event.offsetX;" & vbCrLf & vbCrLf)
            FF.bAppend("var lTop = event.offsetY;" & vbCrLf & vbCrLf)
            FF.bAppend("if (oParent.tagName == 'SPAN' || oParent.tagName == 'NOBR' || oParent.tagName == 'B') " & vbCrLf)
            FF.bAppend("{ " & vbCrLf)
            FF.bAppend("    lLeft = event.screenX; " & vbCrLf)
            FF.bAppend("    lTop = event.screenY" & vbCrLf)
            FF.bAppend("    oParent = null;" & vbCrLf)
            FF.bAppend("} " & vbCrLf)
        End If
        ' Moves the popup back on screen when it would overflow, using DPI-scaled screen size. For
        ' example, screenX 1200, width 140 and screen width 1280 give an overflow of 60, so lLeft
        ' drops by 60. The try block keeps failures in these screen properties from stopping the
        ' popup.
        FF.bAppend("try {" & vbCrLf)
        FF.bAppend(" var lScreenWidth = screen.availWidth * screen.deviceXDPI/screen.logicalXDPI; " & vbCrLf)
        FF.bAppend(" var lScreenHeight = screen.availHeight * screen.deviceYDPI/screen.logicalYDPI; " & vbCrLf)
        FF.bAppend("if (((event.screenX + " & lWidth & ") > lScreenWidth ) && (event.screenX < lScreenWidth))" & vbCrLf & vbCrLf)
        FF.bAppend("   lLeft = lLeft - (event.screenX + " & lWidth & ") + lScreenWidth;" & vbCrLf & vbCrLf)
        FF.bAppend("if ((event.screenY + " & lHeight & ") > lScreenHeight)" & vbCrLf & vbCrLf)
        FF.bAppend("   lTop = lTop - (event.screenY + " & lHeight & ") + lScreenHeight;" & vbCrLf & vbCrLf)
        FF.bAppend("} catch(e) {}" + vbCrLf)

        FF.bAppend("try {" + vbCrLf)
        ' Optional page hook that can adjust the popup before it is shown; a missing function is
        ' ignored.
        FF.bAppend(" mOnFrontEndEventPopupMenu(oPopup" & sMenuName & ");" + vbCrLf)
        FF.bAppend("} catch(e) {}" + vbCrLf)
        FF.bAppend("    oPopup" & sMenuName & ".show(lLeft, lTop," & lWidth & "," & lHeight & ",oParent); " & vbCrLf)
        If bFirstWritten Then FF.bAppend("    oPopup" & sMenuName & ".document.all.lblFirst.focus(); " & vbCrLf)
        FF.bAppend("}" & vbCrLf)


        Return FF.sString
    End Function

    ''' <summary>
    ''' Builds a div menu in the current page and reuses it across calls. An existing div is rebuilt
    ''' only when sUserData differs from the wfUserData value stored on it. Returns an empty string
    ''' while the session has developer design mode active or when the menu name is empty.
    ''' </summary>
    Private Function msWriteContextMenuOld(ByVal oClientInfo As ClientInfo) As String
        Dim asData() As String
        Dim asDescription() As String
        Dim i As Integer
        Dim FF As New FastString
        Dim sCode As String
        Dim sSearchFunction As String = sMenuName
        Dim onC As String
        Dim sKeyId As String = ""
        Dim sKeyPress As String = ""
        Dim sHeader As String = ""

        If oClientInfo.oSessionCache.gsGetValue("Developer", "DesignMode", "Active", "") = "True" Then
            Return ""
        End If

        asData = Split(sData, ";")
        asDescription = Split(sDesc, ";")

        If Left(sMenuName, 9) = "mnuEntEmp" Then sSearchFunction = "mnu" & Mid(sMenuName, 10)

        If sMenuName = "" Then Return ""

        ' Unlike the popup rendering, no global variable is declared here, because the div is
        ' found again by its id.
        If Not bWriteOnlyInnerCode Then FF.bAppend("function mOpenContextMenu" & sMenuName & "(sUserData)" & vbCrLf)
        FF.bAppend("{" & vbCrLf)

        If UBound(asDescription) < 0 Then
            FF.bAppend("}" & vbCrLf)
            Return FF.sString
        End If

        FF.bAppend(" var oDiv = document.getElementById('" & sMenuName & "');" & vbCrLf)
        FF.bAppend(" if (oDiv) " & vbCrLf)
        FF.bAppend(" { " & vbCrLf)
        ' A stale menu built for other user data is removed, so each item's closure uses the
        ' current sUserData.
        FF.bAppend("     if (sUserData!=oDiv.getAttribute('wfUserData'))" & vbCrLf)
        FF.bAppend("     { " & vbCrLf)
        FF.bAppend("        document.body.removeChild(oDiv); " & vbCrLf)
        FF.bAppend("        oDiv=null; " & vbCrLf)
        FF.bAppend("     } " & vbCrLf)
        FF.bAppend(" } " & vbCrLf)

        FF.bAppend(" if (!oDiv) " & vbCrLf)
        FF.bAppend(" { " & vbCrLf)
        FF.bAppend("   oDiv = document.createElement('div'); " & vbCrLf)
        FF.bAppend("   oDiv.className = 'clsContextMenu'; " & vbCrLf)
        FF.bAppend("   oDiv.id = '" & sMenuName & "'; " & vbCrLf)
        FF.bAppend("   oDiv.name = '" & sMenuName & "'; " & vbCrLf)
        FF.bAppend("   oDiv.style.width = '" & lWidth & "'; " & vbCrLf)
        FF.bAppend("   oDiv.setAttribute('wfUserData',sUserData); " & vbCrLf)
        FF.bAppend("   document.body.appendChild(oDiv); " & vbCrLf)

        For i = 0 To UBound(asDescription)
            If asDescription(i) = "" Then
                FF.bAppend("   oElem = document.createElement('hr'); " & vbCrLf)
                FF.bAppend("   oElem.style.padding = '0px'; " & vbCrLf)
                FF.bAppend("   oDiv.appendChild(oElem); " & vbCrLf)
            Else

                sHeader = Replace(gsTranslate(oClientInfo, asDescription(i)), "'", "\'")
                Try
                    sKeyPress = asData(i)
                Catch
                End Try

                ' Same precedence as the popup rendering, but these calls run inside a closure in
                ' the page itself. Plain quotes and the real sUserData variable are used instead
                ' of escaped string splicing.
                If bDefaultFunction Then
                    sCode = "" & sSearchFunction & "Click('" & sKeyPress & "')" & onC
                ElseIf bDefaultFunction2 Then
                    sCode = "" & sSearchFunction & "Click('" & sKeyPress & "', sUserData)" & onC
                ElseIf sEventFunction <> "" Then
                    sCode = "" & sEventFunction & "('" & sMenuName & "','" & sKeyPress & "', sUserData )" & onC
                ElseIf bEntityCommand And LCase(sKeyPress) <> "search" Then
                    sCode = "gOpenEntityMethod('" & sEntityName & "','" & sKeyPress & "', sUserData )" & onC
                ElseIf bEntityCommand And LCase(sKeyPress) = "search" Then
                    sCode = "gEntityContextSearch('" & sMenuName & "', sUserData )" & onC
                Else
                    sCode = "mOnContextMenu" & sSearchFunction & "('" & sKeyPress & "', sUserData )" & onC
                End If

                FF.bAppend("   oElem = document.createElement('a'); " & vbCrLf)
                FF.bAppend("   oElem.className = 'clsContextMenuItem'; " & vbCrLf)
                ' 13 pixels narrower than the div, leaving room for padding.
                FF.bAppend("   oElem.style.width = '" & lWidth - 13 & "px'; " & vbCrLf)
                FF.bAppend("   oElem.style.display = 'inline-block'; " & vbCrLf)
                FF.bAppend("   oElem.innerHTML = '" & sHeader & "'; " & vbCrLf)
                FF.bAppend("   oElem.onclick=function () {" & sCode & "}; " & vbCrLf)
                FF.bAppend("   oDiv.appendChild(oElem); " & vbCrLf)

                FF.bAppend("   oElem = document.createElement('br'); " & vbCrLf)
                FF.bAppend("   oDiv.appendChild(oElem); " & vbCrLf)

            End If
        Next i

        FF.bAppend(" } " & vbCrLf)

        ' Runs on every call, for both a new and a reused div, passing the menu name that is also
        ' the div id.
        FF.bAppend(" EntityButtonClick('" & sMenuName & "');")

        FF.bAppend("}" & vbCrLf)

        Return FF.sString
    End Function
End Class
