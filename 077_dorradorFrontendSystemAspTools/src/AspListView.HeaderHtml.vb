' Builds the HTML table that forms the list view's column header and returns it as a string. It
' writes one TR per header line in moCols and places each visible column into the line given by
' its lLine. Each cell carries a width, data attributes, a sort icon and a filter icon, and every
' row ends with an options cell. Print mode replaces CSS class names with inline styles from
' msGetStyle and omits the clickable icons. The method also changes state as it runs: it hides
' NoPrint columns in print mode and switches off bEnablePrint when there is no data page.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Web
Imports dorrador.Sys

Partial Public Class AspListView

    '' Klasse:         clsAspListView
    '' Beschreibung:   Erstellen einer AspListView.

    '' Spalten-Objekt

    '' Version der GUI

    '' Spalte und Art der Sortierung

    '''   HTML-Fragment mit der Kopfzeile (bzw. den Kopfzeilen) der Listview.
    Public Function msGetHeaderHTML() As String
        Dim lCol, lColUI As Integer
        Dim lLine As Integer
        Dim bStd As Boolean
        Dim bListHead As Boolean
        Dim sAlign As String
        Dim sCell, sIcon, sWidth As String
        Dim lWidth As Integer
        Dim oFilter As AspListViewFilter
        Dim sFilterFunct As String
        Dim lFuncType As Integer
        Dim oCell As AspListViewCol
        Dim sSourceID As String
        Dim oFastString As New Sys.Tools.FastString
        Dim sFastString As Sys.Tools.FastString
        Dim lOrder As Integer

        ' lColUI numbers only the cells without a column span, across all lines, so their ids run
        ' tdListHead_<sID>_0, _1, and so on. bStd lets only the first emitted cell of a
        ' single-line header take clsHeadFieldL.
        lColUI = 0
        bStd = True

        If Not bPrintMode Then
            oFastString.bAppend("<TABLE id=""tblListHead_" & sID & """ class=""clsBrowserTableHead"" cellspacing=0 cellpadding=0>" & Sys.Tools.StringFunctions.vbCrLf)
            oFastString.bAppend("<TR class=""clsListHead"">" & Sys.Tools.StringFunctions.vbCrLf)
        Else
            oFastString.bAppend("<TABLE id=""tblListHead_" & sID & """ " & msGetStyle("clsBrowserTable") & " cellspacing=0 cellpadding=0>" & Sys.Tools.StringFunctions.vbCrLf)
            oFastString.bAppend("<TR " & msGetStyle("clsListHead") & ">" & Sys.Tools.StringFunctions.vbCrLf)
        End If
        bListHead = False
        ' The resize marker (wfResize) is only emitted when settings are enabled, the UI version
        ' is 60 or higher, and the user has the ListView_Options task permission.
        If bSettings AndAlso mlUIVersion >= 60 Then
            If Sys.Permissions.Permissions.gbCheckTaskPermission(moClientInfo, "ListView_Options", "", "ListViews anpassen") Then
                bListHead = True
            End If
        End If
        '' Für alle Zeilen
        For lLine = 0 To moCols.lLineCount - 1
            If lLine > 0 Then
                If Not bPrintMode Then
                    oFastString.bAppend("<TR class=""clsListHead"" ")
                Else
                    oFastString.bAppend("<TR " & msGetStyle("clsListHead"))
                End If
                ' When bOnlyOneTitleLine is set, every header line after the first is still
                ' written but hidden with display:none.
                If bOnlyOneTitleLine Then oFastString.bAppend(" style=""height:0px;display:none;"" ")
                oFastString.bAppend(">" & Sys.Tools.StringFunctions.vbCrLf)
            End If
            '' Für jede Spalte
            For lCol = 0 To moCols.lCount - 1
                ' Columns are visited in the order produced by glGetCol rather than directly by
                ' the index lCol.
                oCell = oCols(glGetCol(lCol))

                '' Bei Print NoPrint - Spalten nicht drucken
                If bPrintMode And oCell.bNoPrint Then
                    ' Marking the column hidden here makes the visibility check below skip it in
                    ' print mode.
                    oCell.bHidden = True
                End If

                If Not oCell.bHidden And oCell.lLine = lLine Then
                    sAlign = ""
                    If oCell.lAlign = wfEnumAligns.wfAlignCenter Then
                        sAlign = " style=""text-align:center"""
                    ElseIf oCell.lAlign = wfEnumAligns.wfAlignRight Then
                        sAlign = " style=""text-align:right"""
                    End If
                    sCell = oCell.sTranslatedText
                    ' If no pre-translated text is set, the raw sText is translated through the
                    ' dictionary for this client.
                    If sCell = "" Then
                        sCell = Main.Dictionary.gsTranslateKeepApos(moClientInfo, oCell.sText)
                    End If

                    sFastString = New Sys.Tools.FastString

                    '' Für Überschriften in Tabellen mit mehr als einer Zeile
                    If moCols.lLineCount > 1 Then
                        If Not bPrintMode Then
                            sFastString.bAppend("<TD class='clsHeadFieldA' ")
                        Else
                            sFastString.bAppend("<TD " & msGetStyle("clsHeadFieldA", oCell.lAlign) & " ")
                        End If
                    ElseIf bStd Then
                        '' Erste Spalte der ersten Zeile
                        If Not bPrintMode Then
                            sFastString.bAppend("<TD class='clsHeadFieldL' ")
                        Else
                            sFastString.bAppend("<TD " & msGetStyle("clsHeadFieldL", oCell.lAlign) & " ")
                        End If

                        bStd = False
                    Else
                        '' Default - Hintergrundfarbe der Titelzeile, normale Schrift
                        If Not bPrintMode Then
                            sFastString.bAppend("<TD class='clsHeadField' ")
                        Else
                            sFastString.bAppend("<TD " & msGetStyle("clsHeadField", oCell.lAlign) & " ")
                        End If

                    End If

                    sWidth = oCell.sWidth

                    ' For UI version 60 and above, fixed widths are reduced by 6. For example,
                    ' "120" becomes "114". A value of "5" stays unchanged, and "*" or "30%" are
                    ' never altered.
                    If mlUIVersion > 59 AndAlso sWidth <> "*" AndAlso Sys.Tools.StringFunctions.InStr(-1, sWidth, "%", True) < 1 Then
                        ' Sonst wird der Rand der Zellen nicht angezeigt (bei IE8):
                        lWidth = Sys.Tools.DataTypeFunctions.glCInt(sWidth)
                        If lWidth > 6 Then
                            lWidth -= 6
                            sWidth = lWidth.ToString()
                        End If
                    End If

                    sFastString.bAppend(" width='" & sWidth & "'" & sAlign & " ")

                    ' A spanning cell gets COLSPAN but no id and does not advance lColUI. A
                    ' non-spanning cell gets an id plus wfWidth, which holds the original,
                    ' unreduced width.
                    If oCell.lColSpan > 1 Then
                        sFastString.bAppend(" COLSPAN=" & oCell.lColSpan)
                    Else
                        '' Spalten-ID
                        sFastString.bAppend(" id=""tdListHead_" & sID & "_" & lColUI & """ wfWidth='" & oCell.sWidth & "' ")
                        lColUI += 1
                    End If

                    'Spalten-Id
                    sFastString.bAppend(" wfColID=""" & oCell.sID & """")

                    'Spalten-Datentyp
                    sFastString.bAppend(" wfColDataType=""" & CStr(oCell.lDataType) & """")
                    '' Spaltensetting-ID (ID, unter der die Spalteneinstellungen gespeichert sind).

                    sSourceID = oCell.sSettingID
                    ' If the column has no separate setting ID, its own column ID is used as the
                    ' key for its settings.
                    If sSourceID = "" Then
                        sSourceID = oCell.sID
                    End If
                    sFastString.bAppend(" wfColSettingID=""" & sSourceID & """")
                    If bListHead Then
                        '' Spaltenbreite bei jedem, der die Einstellungen Öffnen kann, ändern
                        sFastString.bAppend(" wfResize=""h"" ")
                    End If

                    ' Quotes are turned into &quot; so the user data cannot end the attribute
                    ' early.
                    sFastString.bAppend(" wfUserData=""" & Sys.Tools.StringFunctions.Replace(oCell.sUserData, """", "&quot;", True) & """ ")
                    sFastString.bAppend(" >")

                    ' The style attribute is left open here. Both branches below close it: the
                    ' sortable branch first appends the cursor style and the click handlers.
                    sFastString.bAppend("<DIV style=""overflow:hidden;")
                    If bPrintMode And oCell.sWidth <> "*" Then
                        sFastString.bAppend(";width=" & oCell.sWidth)
                    End If

                    ' The value passed to wfListViewOrder is 2 only when this column is the
                    ' current sort column and lOrderType is wfOrderTypeOrdered. Otherwise it is 1,
                    ' including for columns that are not currently sorted.
                    If oCell.bOrder And sListViewDataPage <> "" And Not bPrintMode Then
                        If sOrderCol = oCell.sID Then
                            If lOrderType = wfEnumAspListViewOrderTypes.wfOrderTypeOrdered Then
                                lOrder = 2
                            Else
                                lOrder = 1
                            End If
                        Else
                            lOrder = 1
                        End If
                        sFastString.bAppend(";cursor:pointer;"" ")
                        sFastString.bAppend(" onclick=""wfListViewOrder('" & sID & "','" & oCell.sID & "'," & lOrder & ")"" ")
                        sFastString.bAppend(" onmouseover=""this.style.textDecoration='underline';""  onmouseout=""this.style.textDecoration='none';"" ")
                    Else
                        sFastString.bAppend(""" ")
                    End If
                    sFastString.bAppend("><NOBR>" & sCell)

                    ' The icon choice repeats the order logic above: orderup.gif with 2,
                    ' orderdown.gif with 1, or order.gif for unsorted columns. On hover the icon
                    ' swaps to the _s variant, for example order.gif to order_s.gif.
                    If oCell.bOrder And sListViewDataPage <> "" And Not bPrintMode Then
                        If sOrderCol = oCell.sID Then
                            If lOrderType = wfEnumAspListViewOrderTypes.wfOrderTypeOrdered Then
                                sIcon = "orderup.gif"
                                lOrder = 2
                            Else
                                sIcon = "orderdown.gif"
                                lOrder = 1
                            End If
                        Else
                            sIcon = "order.gif"
                            lOrder = 1
                        End If
                        sIcon = moClientInfo.sWebPageRoot & "/images/listview/" & sIcon
                        sSourceID = Sys.Tools.StringFunctions.Replace(sIcon, ".gif", "_s.gif", True)
                        sFastString.bAppend("<IMG src=""" & sIcon & """ onclick=""wfListViewOrder('" & sID & "','" & oCell.sID & "'," & lOrder & ")"" onmouseover=""this.src='" & sSourceID & "';"" onmouseout=""this.src='" & sIcon & "';"" ></IMG>")
                    ElseIf bPrintMode Then
                        sFastString.bAppend("<span style=""height:16px"">&nbsp;</span>")
                    Else
                        sIcon = moClientInfo.sWebPageRoot & "/images/listview/orderempty.gif"
                        sFastString.bAppend("<IMG src=""" & sIcon & """ ></IMG>")
                    End If
                    If oCell.bFilter And sListViewDataPage <> "" And Not bPrintMode Then
                        oFilter = Nothing
                        ' A failed lookup is swallowed and leaves oFilter as Nothing, so the
                        ' column is treated as unfiltered.
                        Try
                            oFilter = oFilters(oCell.sID)
                        Catch
                        End Try
                        If oFilter Is Nothing Then
                            sIcon = "filter_dis.gif"
                            ' The filter spec passed to the client has the form
                            ' compareType;dataType;method;value. An unfiltered column with data
                            ' type 3 sends "0;3;0;" with an empty value.
                            sFilterFunct = "0;" & CStr(oCell.lDataType) & ";0;"
                        Else
                            sIcon = "filter.gif"
                            sSourceID = oFilter.sValue
                            ' The filter value ends up inside a single-quoted JavaScript argument
                            ' within a double-quoted onclick attribute. Single quotes are
                            ' therefore backslash-escaped and double quotes become &quot;.
                            sSourceID = Sys.Tools.StringFunctions.Replace(sSourceID, "'", "\'", True)
                            sSourceID = Sys.Tools.StringFunctions.Replace(sSourceID, """", "&quot;", True)
                            sFilterFunct = CStr(oFilter.lCompareType) & ";" & CStr(oCell.lDataType) & ";" & CStr(oFilter.lFilterMethod) & ";" & sSourceID
                        End If
                        '' Überschrift: Hochkommata maskieren.
                        sCell = Sys.Tools.StringFunctions.Replace(sCell, "'", "\'", True)
                        ' The caption text was already written into the cell above, so this
                        ' escaped form only reaches the wfListViewFilter call.
                        sCell = Sys.Tools.StringFunctions.Replace(sCell, """", "\""", True)
                        lFuncType = Sys.Tools.DataTypeFunctions.glCInt(oCell.lFilterFieldSelectType)
                        sIcon = moClientInfo.sWebPageRoot & "/images/listview/" & sIcon
                        sSourceID = Sys.Tools.StringFunctions.Replace(sIcon, ".gif", "_s.gif", True)
                        sFastString.bAppend("<IMG src=""" & sIcon & """ onclick=""gSetEventVariable(event);wfListViewFilter('" & sID & "','" & oCell.sID & "','" & sFilterFunct & "','" & sCell & "','" & oCell.sFilterEntity & "'," & lFuncType & ")"" onmouseover=""this.src='" & sSourceID & "';"" onmouseout=""this.src='" & sIcon & "';"" ></IMG>")
                    End If

                    sFastString.bAppend("</NOBR></DIV></TD>")

                    oFastString.bAppend(sFastString.sString & Sys.Tools.StringFunctions.vbCrLf)
                End If
            Next lCol

            ' Because And binds tighter than Or, this reads as (not print and not tablet) or
            ' tablet-on-desktop. Tablet-on-desktop therefore gets the options cell even in print
            ' mode, and each header line receives its own options cell.
            If Not bPrintMode And Not bTabletMode Or bTabletModeOnDesktop Then
                '' Spalte für die Optionen
                oFastString.bAppend("<TD class='clsHeadField' ")
                oFastString.bAppend(" id=""tdListHeadOptions_" & sID & """ Width='16px' ")
                If mlUIVersion > 59 Then
                    If Main.Tools.gbIsIENew(moClientInfo) Then
                        oFastString.bAppend(" style=""width:12px;padding:2px;"" ")
                    Else
                        oFastString.bAppend(" style=""width:12px;padding:0px;"" ")
                    End If
                End If
                oFastString.bAppend(">")
                Dim bRefreshOption As Boolean = Not bNoRefreshMenu

                ' Without a data page, printing and refresh are both disabled. bEnablePrint is a
                ' member, so this change persists beyond this call.
                If sListViewDataPage = "" Then
                    bEnablePrint = False
                    bRefreshOption = False
                End If

                ' The settings icon appears only outside tablet-on-desktop mode and only when at
                ' least one option (settings, print or refresh) remains. Otherwise a non-breaking
                ' space keeps the cell from collapsing.
                If bTabletModeOnDesktop = False And (bSettings Or bEnablePrint Or bRefreshOption) Then

                    sIcon = moClientInfo.sWebPageRoot & "/images/listview/settings.gif"
                    sSourceID = sIcon
                    ' The click handler name is mOpenContextMenuListHeadOptions with sID appended,
                    ' so the page must provide a function with that exact name for this list view.
                    ' The hover image equals the normal image.
                    sFilterFunct = "<img src='" & sIcon & "' onclick='gSetEventVariable(event);mOpenContextMenuListHeadOptions" & sID & "(""" & sID & """)' onmouseover=""this.src='" & sSourceID & "';""  onmouseout=""this.src='" & sIcon & "';""  />"
                    oFastString.bAppend("<div style=""overflow-x:hidden;""><NOBR>")
                    oFastString.bAppend(sFilterFunct)
                    oFastString.bAppend("</NOBR></div>")

                Else
                    oFastString.bAppend("&nbsp;")
                End If
                oFastString.bAppend("</TD>")
            End If
            oFastString.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)

        Next lLine
        oFastString.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)
        ' The accumulated header markup is returned, ending with the closing TABLE tag.
        msGetHeaderHTML = oFastString.sString
    End Function

    ''' <summary>
    ''' The parameterless overload passes -1 to the other msGetBodyHTML overload.
    ''' </summary>
    Public Function msGetBodyHTML() As String
        Return msGetBodyHTML(-1)
    End Function

End Class
