' Builds the HTML footer table of a list view: an optional cell of refresh, print and settings
' icons, a cell with the record-range text, and a cell with paging controls whose click handlers
' call client-side functions with page numbers computed here. The record range comes from lPage,
' lPageSize and lRecordCountTotal, computed first because both the text and the Prev/Next
' decisions use them. The paging markup takes one of three forms: tablet buttons when bTabletMode
' is set, background-highlight images when mlUIVersion is 60 or more, and image-swap images
' otherwise. The method writes lPage back when it is not above 1.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports dorrador.Sys.Data
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.xml
Imports dorrador.Sys.File

Partial Public Class AspListView
    
    'internal is accessed from AspListViewColumn:


    Public Function msGetFooterHTML() As String
        ' Passes False, so the full footer with record range and paging controls is produced.
        Return msGetFooterHTML(False)
    End Function

    ''' <summary>
    ''' With bShortFooter True the text shows only the total count and the paging cell holds a
    ''' single hidden element with no navigation handlers.
    ''' </summary>
    Public Function msGetFooterHTML(ByVal bShortFooter As Boolean) As String

        Dim sWebPageRoot As String
        Dim lStartRecord As Integer
        Dim lendRecord As Integer
        Dim lNumberOfPages As Integer

        Dim oHTML As New FastString

        Dim sEvent As String
        ' Cached once for the paging images; the icon paths read moClientInfo.sWebPageRoot
        ' directly, which is the same value.
        sWebPageRoot = moClientInfo.sWebPageRoot


        'Calculate footer text values
        lStartRecord = 1
        ' Example: lPage 3, lPageSize 20, lRecordCountTotal 45 gives lStartRecord 41; lPage 5
        ' gives 81, which exceeds 45, so the start falls back to 1 while lPage stays 5.
        If lPage > 1 Then
            lStartRecord = (lPage - 1) * lPageSize + 1
            If lStartRecord > lRecordCountTotal Then
                lStartRecord = 1
            End If
        Else
            ' Side effect on the field: a page of 0 or below is stored as 1, so the Prev/Next
            ' checks further down see 1.
            lPage = 1
        End If
        ' Continuing the example, 41 + 20 - 1 = 60 is clamped to 45, so the text reads 41 - 45 of
        ' 45.
        lendRecord = lStartRecord + lPageSize - 1
        If lendRecord > lRecordCountTotal Then
            lendRecord = lRecordCountTotal
        End If

        'Write out footer
        oHTML.bAppend("<TABLE id=""tblListFoot_" & sID & """ class=""clsBrowserTable clsBrowserTableFooter"" cellspacing=0 cellpadding=0>" & vbCrLf)
        ' Every cell written below goes into this single row; the table id is tblListFoot_
        ' followed by sID.
        oHTML.bAppend("<TR>" & vbCrLf)


        ' Width of the icon cell; widened to 75px for UI version 60 and above.
        Dim sButtonWidth As String = "50px"

        Dim sMenuAction As String
        Dim sMenuImage As String
        Dim sMenu As String
        ' The icon cell exists only outside tablet mode and only when mb50 is True; otherwise the
        ' row starts with the text cell.
        If (bTabletMode = False) AndAlso (mb50 = True) Then

            If mlUIVersion >= 60 Then
                sButtonWidth = "75px"
            End If
            oHTML.bAppend("<TD style=""width:" & sButtonWidth & "; "" ><NOBR>")

            ' Refresh needs both the menu enabled and a data page set; without sListViewDataPage
            ' no icon is written.
            If bNoRefreshMenu = False And sListViewDataPage <> "" Then

                ' Below version 60 the icon swaps to the image with a d suffix on mouse down and
                ' back on up or out; from 60 on the image stays and only its background colour
                ' changes.
                If mlUIVersion < 60 Then
                    sMenuImage = moClientInfo.sWebPageRoot & "/images/workplace50/refresh15"
                    sMenuAction = " onmousedown=""this.src='" & sMenuImage & "d.png'""  onmouseup  =""this.src='" & sMenuImage & ".png'""  onmouseout =""this.src='" & sMenuImage & ".png'"" "
                Else
                    'V6 images
                    sMenuImage = moClientInfo.sWebPageRoot & "/images/listview60/refresh"
                    sMenuAction = " onmouseover=""this.style.backgroundColor='#a0d0ff';""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor='';"" "
                End If

                ' Each footer icon calls mOnContextMenuListHeadOptions with its action name and
                ' sID, and gets the id imglListFoot_ plus sID plus the action name, so client code
                ' can find it per list.
                sMenu = "<IMG src='" & sMenuImage & ".png' id='imglListFoot_" & sID & "_Refresh' onclick='mOnContextMenuListHeadOptions(""Refresh"", """ & sID & """)'" & sMenuAction & "title=""" & gsTranslate(moClientInfo, "Aktualisieren") & """ ></IMG>"
                oHTML.bAppend(sMenu)
            End If

            ' Print also needs a data page, like refresh.
            If bEnablePrint And sListViewDataPage <> "" Then
                Dim bTaskPermission As Boolean
                ' The general ListView_Print permission is checked first; only when that passes
                ' and per-page print permissions are in use is a second, page-specific permission
                ' also required.
                bTaskPermission = gbCheckTaskPermission(moClientInfo, "ListView_Print", "")
                If bTaskPermission = True Then
                    If gbUseListViewPrintPermissions(moClientInfo) = True Then
                        Dim sAllowPrintOfThisPage As String
                        ' The per-page permission name is LVPrint_ plus the part of sPagePath that
                        ' StringFunctions.Mid returns from position 8, with .aspx replaced by .asp
                        ' and the whole cut to 90 characters by StringFunctions.Left.
                        sAllowPrintOfThisPage = "LVPrint_" & StringFunctions.Mid(Me.sPagePath, 8)
                        sAllowPrintOfThisPage = Replace(sAllowPrintOfThisPage, ".aspx", ".asp", False)
                        sAllowPrintOfThisPage = StringFunctions.Left(sAllowPrintOfThisPage, 90)
                        bTaskPermission = gbCheckTaskPermission(moClientInfo, sAllowPrintOfThisPage, "")
                    End If
                End If
                ' Reached with False when either check failed, in which case no print icon is
                ' written.
                If bTaskPermission = True Then
                    If mlUIVersion < 60 Then
                        sMenuImage = moClientInfo.sWebPageRoot & "/images/workplace50/print15"
                        sMenuAction = " onmousedown=""this.src='" & sMenuImage & "d.png'""  onmouseup  =""this.src='" & sMenuImage & ".png'""  onmouseout =""this.src='" & sMenuImage & ".png'"" "
                    Else
                        sMenuImage = moClientInfo.sWebPageRoot & "/images/listview60/printMenu"
                        sMenuAction = " onmouseover=""this.style.backgroundColor='#a0d0ff';""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor='';"" "
                    End If
                    ' The left margin separates it from the refresh icon that may precede it.
                    sMenu = "<IMG style=""margin-left:2px"" src='" & sMenuImage & ".png' id='imglListFoot_" & sID & "_Print' onclick='mOnContextMenuListHeadOptions(""Print"", """ & sID & """)'" & sMenuAction & "title=""" & gsTranslate(moClientInfo, "Drucken") & """ ></IMG>"
                    oHTML.bAppend(sMenu)
                End If
            End If

            ' AndAlso skips the permission lookup entirely when bSettings is False.
            If bSettings AndAlso gbCheckTaskPermission(moClientInfo, "ListView_Options", "", "ListViews anpassen") Then
                If mlUIVersion < 60 Then
                    sMenuImage = moClientInfo.sWebPageRoot & "/images/workplace50/settings15"
                    sMenuAction = " onmousedown=""this.src='" & sMenuImage & "d.png'""  onmouseup  =""this.src='" & sMenuImage & ".png'""  onmouseout =""this.src='" & sMenuImage & ".png'"" "
                Else
                    sMenuImage = moClientInfo.sWebPageRoot & "/images/listview60/settings"
                    sMenuAction = " onmouseover=""this.style.backgroundColor='#a0d0ff';""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor='';"" "
                End If
                sMenu = "<IMG style=""margin-left:2px"" src='" & sMenuImage & ".png' id='imglListFoot_" & sID & "_Options' onclick='mOnContextMenuListHeadOptions(""Options"", """ & sID & """)'" & sMenuAction & "title=""" & gsTranslate(moClientInfo, "Einstellungen") & """ ></IMG>"
                oHTML.bAppend(sMenu)
            End If
            ' Closes the icon cell opened above; the NOBR keeps the icons on one line.
            oHTML.bAppend("</NOBR></TD>")
        End If
        'now the text:
        oHTML.bAppend("<TD style=""padding-left:2px;")
        oHTML.bAppend(""">" & vbCrLf)

        ' A caller-supplied sFooterText replaces the computed record text completely, whatever the
        ' counts.
        If sFooterText = "" Then
            'calculate a name...
            If lRecordCountTotal < 1 Then
                ' Taken for a total of 0 or below, in both short and full mode.
                oHTML.bAppend(gsTranslate(moClientInfo, "Keine Datensätze in der aktuellen Auswahl"))
            Else
                ' Short mode chooses the singular label for exactly one record and the plural
                ' otherwise.
                If bShortFooter AndAlso lRecordCountTotal = 1 Then
                    oHTML.bAppend(" " & CStr(lRecordCountTotal) & " " & gsTranslate(moClientInfo, "Datensatz"))
                ElseIf bShortFooter AndAlso lRecordCountTotal > 1 Then
                    oHTML.bAppend(" " & CStr(lRecordCountTotal) & " " & gsTranslate(moClientInfo, "Datensätze"))
                ElseIf lPageSize = 1 Then
                    ' With one record per page the text shows a single position, such as record 7
                    ' of 45, rather than a range.
                    oHTML.bAppend(gsTranslate(moClientInfo, "Datensatz") & " " & CStr(lStartRecord) & " " & gsTranslate(moClientInfo, "von", "", "of") & " " & CStr(lRecordCountTotal))
                Else
                    ' Uses the clamped values from above, such as 41 - 45 of 45.
                    oHTML.bAppend(gsTranslate(moClientInfo, "Datensätze") & " " & CStr(lStartRecord) & " - " & CStr(lendRecord) & " " & gsTranslate(moClientInfo, "von", "", "of") & " " & CStr(lRecordCountTotal))
                End If
            End If
        Else
            oHTML.bAppend(sFooterText)
        End If

        oHTML.bAppend("</TD>" & vbCrLf)

        '12.4.06: New Navigation Panel based on Image Buttons rather than AddOnTabs
        '--------------------------------------------------------------------------
        'Write out new Navigation Panel

        oHTML.bAppend("<TD>" & vbCrLf)

        ' Short mode writes no working navigation, only the hidden first-button element in the
        ' tablet or desktop style.
        If bShortFooter Then
            If bTabletMode Then
                ' no Buttons !

                oHTML.bAppend("<table ALIGN='right' cellspacing=0 cellpadding=1><tr> " & vbCrLf)
                oHTML.bAppend("<td> <button id='cmdListFirst' style=""height:30px;width:50px;visibility:hidden;"" ><img ID='btnFirst' SRC='" & sWebPageRoot & "/images/ListView/tab/navigate_beginning.png'></button></td>" & vbCrLf)
                oHTML.bAppend("</tr></table>" & vbCrLf)

            Else
                oHTML.bAppend("<table ALIGN='right' cellspacing=0 cellpadding=1 style=""margin-top:3px""><tr> " & vbCrLf)
                oHTML.bAppend("<td> <img ID='btnFirst' style='visibility:hidden' SRC='" & sWebPageRoot & "/images/button_first.gif'> </td>" & vbCrLf)
                oHTML.bAppend("</tr></table>" & vbCrLf)
            End If
            'find out how many pages there will be (as an integral number)
            'if >1 then more than one page is possible
        Else
            ' Integer division rounds down: 45 records at 20 per page give 44 \ 20 + 1 = 3 pages,
            ' 40 give 2, and a total of 0 gives 1 because -1 \ 20 is 0.
            lNumberOfPages = (lRecordCountTotal - 1) \ lPageSize + 1
            'insert buttons

            'determine further navigate-able pages
            'buttons: |<  Prev  Detail-List  Next  >|

            If bTabletMode Then
                ' full metro buttons

                Dim bDisabled As String = ""
                ' Tablet mode uses real button elements, which can be switched off with the
                ' disabled attribute instead of a separate image.
                oHTML.bAppend("<table ALIGN='right' cellspacing=0 cellpadding=1><tr> " & vbCrLf)

                ' First and Last are written without a disabled attribute, even on the first or
                ' last page.
                sEvent = " onclick = ""wfListViewNavigate('" & sID & "',1)"" "
                oHTML.bAppend("<td> <button id='cmdListFirst' style=""height:30px;width:50px"" " & sEvent & ">" & _
                              "<img ID='btnFirst' SRC='" & sWebPageRoot & "/images/ListView/tab/navigate_beginning.png'></button></td>" & vbCrLf)

                ' On page 1 Prev is disabled; its handler still carries lPage - 1, which the
                ' disabled button does not fire.
                If lPage < 2 Then
                    bDisabled = " disabled "
                End If
                sEvent = " onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage - 1) & ")"" "
                oHTML.bAppend("<td> <button id='cmdListPrev' style=""height:30px;width:50px"" " & bDisabled & sEvent & ">" & _
                              "<img ID='btnPrev' SRC='" & sWebPageRoot & "/images/ListView/tab/navigate_left.png'></button></td>" & vbCrLf)

                ' Reset is needed because the value from Prev would otherwise carry over to Next.
                bDisabled = ""
                ' Next is disabled on the last page and beyond, for example lPage 5 with only 3
                ' pages.
                If lPage >= lNumberOfPages Then
                    bDisabled = " disabled "
                End If
                sEvent = " onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage + 1) & ")"" "
                oHTML.bAppend("<td> <button id='cmdListNext' style=""height:30px;width:50px"" " & bDisabled & sEvent & ">" & _
                              "<img ID='btnNext' SRC='" & sWebPageRoot & "/images/ListView/tab/navigate_right.png'></button></td>" & vbCrLf)

                sEvent = " onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lNumberOfPages) & ")"" "
                oHTML.bAppend("<td> <button id='cmdListLast' style=""height:30px;width:50px"" " & sEvent & ">" & _
                              "<img ID='btnLast' SRC='" & sWebPageRoot & "/images/ListView/tab/navigate_end.png'></button></td>" & vbCrLf)

                oHTML.bAppend("</tr></table>" & vbCrLf)


            ElseIf mlUIVersion >= 60 Then

                ' Version 60 and above: every active image highlights its background on hover and
                ' press and clears it on mouse up or out.
                oHTML.bAppend("<table ALIGN='right' cellspacing=0 cellpadding=1 style=""padding-right:10px;""><tr> " & vbCrLf)

                sEvent = " onmouseover=""this.style.backgroundColor='#a0d0ff'""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor=''""  onclick = ""wfListViewNavigate('" & sID & "',1);return false;"" "
                oHTML.bAppend("<td> <img ID='btnFirst' SRC='" & sWebPageRoot & "/images/listview60/button_first.gif'" & sEvent & "> </td>" & vbCrLf)

                ' On page 1 Prev becomes the _dis image with no handlers at all, so it cannot be
                ' clicked.
                If lPage < 2 Then
                    oHTML.bAppend("<td> <img ID='btnPrev' SRC='" & sWebPageRoot & "/images/listview60/button_prev_dis.gif'> </td>" & vbCrLf)
                Else
                    sEvent = " onmouseover=""this.style.backgroundColor='#a0d0ff'""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor=''""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage - 1) & ");return false;"" "
                    oHTML.bAppend("<td> <img ID='btnPrev' SRC='" & sWebPageRoot & "/images/listview60/button_prev.gif'" & sEvent & "> </td>" & vbCrLf)
                End If
                ' The middle button calls wfListViewNavigatePage with only the list id and no page
                ' number.
                sEvent = " onmouseover=""this.style.backgroundColor='#a0d0ff'""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor=''""  onclick = ""wfListViewNavigatePage('" & sID & "');return false;"" "
                oHTML.bAppend("<td> <img ID='btnDet' SRC='" & sWebPageRoot & "/images/listview60/button_det.gif'" & sEvent & "> </td>" & vbCrLf)

                ' Next is active only while pages remain; otherwise the _dis image is written
                ' without handlers.
                If lPage < lNumberOfPages Then
                    sEvent = " onmouseover=""this.style.backgroundColor='#a0d0ff'""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor=''""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage + 1) & ");return false;"" "
                    oHTML.bAppend("<td> <img ID='btnNext' SRC='" & sWebPageRoot & "/images/listview60/button_next.gif'" & sEvent & "> </td>" & vbCrLf)
                Else
                    oHTML.bAppend("<td> <img ID='btnNext' SRC='" & sWebPageRoot & "/images/listview60/button_next_dis.gif'> </td>" & vbCrLf)
                End If
                ' Last always receives the page count computed above, for example 3 for 45 records
                ' at 20 per page.
                sEvent = " onmouseover=""this.style.backgroundColor='#a0d0ff'""  onmousedown =""this.style.backgroundColor='#aaa'""  onmouseup  =""this.style.backgroundColor=''""  onmouseout =""this.style.backgroundColor=''""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lNumberOfPages) & ");return false;"" "
                oHTML.bAppend("<td> <img ID='btnLast' SRC='" & sWebPageRoot & "/images/listview60/button_last.gif'" & sEvent & "> </td>" & vbCrLf)

                oHTML.bAppend("</tr></table>" & vbCrLf)
            Else
                ' Before version 60 outside tablet mode the images swap to a _down variant on
                ' mouse down and return to the normal image on up or out.
                oHTML.bAppend("<table ALIGN='right' cellspacing=0 cellpadding=1 style=""margin-top:3px""><tr> " & vbCrLf)
                sEvent = " onmousedown=""this.src='" & sWebPageRoot & "/images/button_first_down.gif'""  onmouseup  =""this.src='" & sWebPageRoot & "/images/button_first.gif'""  onmouseout =""this.src='" & sWebPageRoot & "/images/button_first.gif'""  onclick = ""wfListViewNavigate('" & sID & "',1);return false;"" "
                oHTML.bAppend("<td> <img ID='btnFirst' SRC='" & sWebPageRoot & "/images/button_first.gif'" & sEvent & "> </td>" & vbCrLf)

                ' Same rule as the newer branch: no handlers on the first page, only the _dis
                ' image.
                If lPage < 2 Then
                    oHTML.bAppend("<td> <img ID='btnPrev' SRC='" & sWebPageRoot & "/images/button_prev_dis.gif'> </td>" & vbCrLf)
                Else
                    sEvent = " onmousedown=""this.src='" & sWebPageRoot & "/images/button_prev_down.gif'""  onmouseup  =""this.src='" & sWebPageRoot & "/images/button_prev.gif'""  onmouseout =""this.src='" & sWebPageRoot & "/images/button_prev.gif'""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage - 1) & ");return false;"" "
                    oHTML.bAppend("<td> <img ID='btnPrev' SRC='" & sWebPageRoot & "/images/button_prev.gif'" & sEvent & "> </td>" & vbCrLf)
                End If
                ' Same page-less call as in the version 60 branch, with the image-swap effect.
                sEvent = " onmousedown=""this.src='" & sWebPageRoot & "/images/button_det_down.gif'""  onmouseup  =""this.src='" & sWebPageRoot & "/images/button_det.gif'""  onmouseout =""this.src='" & sWebPageRoot & "/images/button_det.gif'""  onclick = ""wfListViewNavigatePage('" & sID & "');return false;"" "
                oHTML.bAppend("<td> <img ID='btnDet' SRC='" & sWebPageRoot & "/images/button_det.gif'" & sEvent & "> </td>" & vbCrLf)

                ' Next keeps the _dis image without handlers once lPage reaches the page count.
                If lPage < lNumberOfPages Then
                    sEvent = " onmousedown=""this.src='" & sWebPageRoot & "/images/button_next_down.gif'""  onmouseup  =""this.src='" & sWebPageRoot & "/images/button_next.gif'""  onmouseout =""this.src='" & sWebPageRoot & "/images/button_next.gif'""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lPage + 1) & ");return false;"" "
                    oHTML.bAppend("<td> <img ID='btnNext' SRC='" & sWebPageRoot & "/images/button_next.gif'" & sEvent & "> </td>" & vbCrLf)
                Else
                    oHTML.bAppend("<td> <img ID='btnNext' SRC='" & sWebPageRoot & "/images/button_next_dis.gif'> </td>" & vbCrLf)
                End If
                ' Last navigates to lNumberOfPages like the other two layouts.
                sEvent = " onmousedown=""this.src='" & sWebPageRoot & "/images/button_last_down.gif'""  onmouseup  =""this.src='" & sWebPageRoot & "/images/button_last.gif'""  onmouseout =""this.src='" & sWebPageRoot & "/images/button_last.gif'""  onclick = ""wfListViewNavigate('" & sID & "'," & CStr(lNumberOfPages) & ");return false;"" "
                oHTML.bAppend("<td> <img ID='btnLast' SRC='" & sWebPageRoot & "/images/button_last.gif'" & sEvent & "> </td>" & vbCrLf)

                oHTML.bAppend("</tr></table>" & vbCrLf)
            End If
        End If

        'complete navigation panels HTML
        oHTML.bAppend("</TD>" & vbCrLf)

        ' Closes the single row and the footer table opened at the start, so all branches above
        ' must leave their inner tables closed.
        oHTML.bAppend("</TR>" & vbCrLf)
        oHTML.bAppend("</TABLE>" & vbCrLf)


        ' Assigning to the function name returns the accumulated markup.
        msGetFooterHTML = oHTML.sString


    End Function

    ''' <summary>
    ''' Forwards to the two-argument overload with wfAlignEmpty, so callers without an alignment get
    ''' that default.
    ''' </summary>
    Private Function msGetStyle(ByVal sClass As String) As String

        Return msGetStyle(sClass, wfEnumAligns.wfAlignEmpty)

    End Function

End Class
