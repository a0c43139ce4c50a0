' Builds HTML table-row fragments for a settings dialog and returns them as strings. The composite
' dialog builders write an intro row and open a nested table. They then append rows from the
' private ms… helpers and close the tags in reverse order. Every returned string starts with a TR,
' so callers append it inside a table they have opened themselves. Control ids are built as a
' fixed prefix plus sCtlName. The onchange/onClick handlers written into the markup (SetDirty,
' mSetOption, mGetImage, mGetColor) find those controls by these ids, so each sCtlName should be
' used only once per page. Most public builders wrap their work in a handler that rethrows as
' wfAppException with the function name prepended.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem.AspTools

''' <summary>
''' The only state is compile-time constants, so one instance can serve any number of calls; each
''' method builds and returns a new string from its own FastString.
''' </summary>
Public Class ASPShopComponent
    ''' <summary>
    ''' Label and entry column widths in percent, separated by ';'. Methods Split this and read
    ''' parts 0 and 1, so it must keep two parts. The image rows subtract 12 or 15 from part 1 for
    ''' their button column: with 80, that gives 68 or 65.
    ''' </summary>
    Const wfShopColumnWidthMaster As String = "20;80"
    ''' <summary>
    ''' Written with a trailing "%" so the nested detail tables come out as width="75%".
    ''' </summary>
    Const wfShopTableWidthDetail As String = "75"
    Const wfTableBorder = "0"
    ''' <summary>
    ''' CSS class names written into class attributes; the combo, option-button, background and font
    ''' rows all share clsTitel, so changing one constant restyles only the rows that use it.
    ''' </summary>
    Const wfShopClassTRCombo = "clsTitel"
    Const wfShopClassTROptionButton = "clsTitel"
    Const wfShopClassSpace = "clsSpace"
    Const wfShopClassIntroText = "clsIntroText"
    Const wfShopClassBackground = "clsTitel"
    Const wfShopClassFiller = "clsFiller"
    Const wfShopClassTRFont = "clsTitel"
    Const wfShopClassSubText = "clsDescription"
    Const wfShopClassEntry = "clsEntry"
    'Anweisungsdialoge
    '===================
    Public Function gsWriteDialogOptionCombo(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sIntroText As String, ByVal sColValues As String, ByVal sColEntries As String, Optional ByVal nColSpan As Short = 2) As String

        ' Writes an intro row, then one row holding a 75% table with two radio rows: image
        ' (checked) and action combo. Both radios share the name optAction plus sCtlName, so the
        ' browser lets only one be selected. sColValues and sColEntries are ';'-separated lists
        ' that must pair up one to one.
        Dim sbRet As New FastString
        Dim sWidth As String
        Try

            ' Only the image row uses this width string; the combo row places itself with nColSpan
            ' alone.
            sWidth = wfShopColumnWidthMaster

            'Einleitungstext
            'Erste Zeile (Merkmal)
            sbRet.bAppend(gsWriteOptionTextIntro(oClientInfo, sIntroText, nColSpan))

            'Optionsfeld
            sbRet.bAppend("<TR class=""" & wfShopClassTRCombo & """ height=""10px"">")
            ' nColSpan defaults to 2, matching the two parts of the width constant, so the row
            ' spans both master columns.
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ > ")

            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"">")

            'Bilddatei
            sbRet.bAppend(msWriteOptionSelectImage(oClientInfo, sCtlName, 1, sWidth))

            'Aktion
            sbRet.bAppend(msWriteOptionSelectCombo(oClientInfo, sCtlName, sColValues, sColEntries, nColSpan))

            ' Closing order mirrors the opening order (TABLE, then TD, then TR); moving any of
            ' these lines leaves the caller's table malformed.
            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogOptionCombo = sbRet.sString
        Catch myException As Exception
            ' Only the Message text of the caught exception survives in the new wfAppException;
            ' its type and stack are not carried over.
            Throw New wfAppException("Fehler gsWriteDialogOptionCombo:" & myException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Variant with a text radio and a data combo radio. Their group is named opt plus sCtlName,
    ''' not optAction plus sCtlName, so client script must use the ids optXText and optXCombo.
    ''' sOptionText and sComboText pass through gsTranslate inside the helpers; sCombo goes
    ''' unchanged to AspCombo.gsWriteDataCombo.
    ''' </summary>
    Public Function gsWriteDialogOptionCombo2(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, _
                ByVal sIntroText As String, ByVal sOptionText As String, ByVal sComboText As String, _
                ByVal sCombo As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim sWidth As String
        Try
            ' Passed to the list-combo row, where part 0 becomes the radio's width attribute and
            ' part 1 the combo cell's width.
            sWidth = wfShopColumnWidthMaster

            'Einleitungstext
            'Erste Zeile (Merkmal)
            sbRet.bAppend(gsWriteOptionTextIntro(oClientInfo, sIntroText, nColSpan))

            'Optionsfeld
            sbRet.bAppend("<TR class=""" & wfShopClassTRCombo & """ height=""10px"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ > ")

            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"">")

            'Option Text
            sbRet.bAppend(msWriteOptionText(oClientInfo, sCtlName, sOptionText, nColSpan))

            'Option List + Combobox
            sbRet.bAppend(msWriteOptionListCombo(oClientInfo, sCtlName, sComboText, sCombo, sWidth, 1))

            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogOptionCombo2 = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogOptionCombo2:" & myException.Message)
        End Try
    End Function


    ''' <summary>
    ''' Writes an image row, with its radio checked by default, and a free-text row in the same
    ''' optAction radio group. Typing in the text field calls mSetOption, which moves the selection
    ''' to the Text radio, so the user never has to click it.
    ''' </summary>
    Public Function gsWriteDialogOptionButton(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sIntroText As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim sWidth As String
        Try
            sWidth = wfShopColumnWidthMaster

            'Einleitungstext
            'Erste Zeile (Merkmal)
            sbRet.bAppend(gsWriteOptionTextIntro(oClientInfo, sIntroText, nColSpan))

            'Optionsfeld
            sbRet.bAppend("<TR class=""" & wfShopClassTROptionButton & """ height=""10px"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")

            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"">")

            'Bilddatei
            sbRet.bAppend(msWriteOptionSelectImage(oClientInfo, sCtlName, 1, sWidth))
            'Text
            sbRet.bAppend(msWriteOptionSelectText(oClientInfo, sCtlName, nColSpan))

            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogOptionButton = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogOptionButton:" & myException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Produces three rows: an empty row, a clsSpace row with an empty cell, and another empty row,
    ''' all spanning nColSpan.
    ''' </summary>
    Public Function gsWriteDialogSpaceLine(ByVal oClientInfo As ClientInfo, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Try
            sbRet.bAppend(gsWriteDialogEmptyLine(oClientInfo, nColSpan))
            sbRet.bAppend("<TR class=""" & wfShopClassSpace & """ height=""10px"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")
            sbRet.bAppend(gsWriteDialogEmptyLine(oClientInfo, nColSpan))

            gsWriteDialogSpaceLine = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogSpaceLine:" & myException.Message)
        End Try
    End Function

    ' lType 1=Titel 2=Hintergrundfarbe 3=Schriftfarbe 4=Titel+Hg 5=Titel+Schriftfarbe
    '       6= Vollständiger Absender 7=Adress-Blöcke
    '       8= Adress-Blöcke Schriftfarbe
    Public Function gsWriteDialogFont(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal lType As Integer, Optional ByVal sSubText As String = "", Optional ByVal nColSpan As Short = 2) As String

        ' Writes one row: a label cell and an entry cell holding an inner table with
        ' font-family/size combos and style checkboxes. More rows follow depending on lType.
        ' Traced through the tests below: 1 adds underline and background colour; 2 adds
        ' background and alignment; 3 adds underline, font colour and background; 4 adds alignment
        ' only; 5 adds underline only; 6 adds everything plus margin; 7 is like 6 without margin;
        ' 8 adds underline and font colour. Any other value behaves like 1.
        Dim sbRet As New FastString
        Try
            ' Entries read here by index: 0 is the row label, 1 and 2 are the inner row labels, 4
            ' to 6 are the style captions, and 10 is the row label for type 7.
            Dim asLanguage() As String = {"Schrift:", _
                    "Schrift:", "Schriftart:", _
                    "Schriftstil:", "Fett", "Kursiv", "Unterstrichen", _
                    "Schriftfarbe:", "Auswahl", "Hintergrundfarbe:", "Schrift (selektiert):"}
            Dim sWidth As String
            Dim asWidth() As String

            sWidth = wfShopColumnWidthMaster
            asWidth = Split(sWidth, ";")

            ' The custom label replaces entry 0 before translation, so it also goes through
            ' gbTranslateArray; for type 7 it is never shown because entry 10 is used instead.
            If sSubText <> "" Then
                asLanguage(0) = sSubText
            End If

            ' Runs before any entry is read, so whatever this call leaves in the array is what
            ' gets written below.
            gbTranslateArray(oClientInfo, asLanguage)

            'Erste Zeile (Merkmal)
            sbRet.bAppend("<TR class=""" & wfShopClassTRFont & """ valign=""TOP"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ height=""10px"">")
            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"" height=""100%"" >")
            sbRet.bAppend("<TR>")
            sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" valign=""Top"" class=""" & wfShopClassSubText & """>")
            ' Type 7 uses its own row label and ignores entry 0, including any sSubText.
            If lType = 7 Then 'adresse
                sbRet.bAppend(asLanguage(10))
            Else
                sbRet.bAppend(asLanguage(0))
            End If
            sbRet.bAppend("</TD>")

            sbRet.bAppend("<TD width=""" & asWidth(1) & "%"" class=""" & wfShopClassEntry & """>")
            'Schriftart, Schriftstil, Schriftfarbe

            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">")

            sbRet.bAppend("<TR>")
            ' The inner table repeats the same 20/80 split inside the 80% entry cell.
            sbRet.bAppend("<TD width=""" & asWidth(0) & "%"">")
            sbRet.bAppend(asLanguage(1))
            sbRet.bAppend("</TD>")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ width=""" & asWidth(1) & "%"">")
            ' Values are CSS font-family lists that contain commas, so both lists are joined with
            ' ';', matching the ';' passed last; value and caption lists must have the same count
            ' (three here).
            sbRet.bAppend(AspCombo.gsWriteListCombo(oClientInfo, "cboFont" & sCtlName, "Arial,sans-serif;verdana,sans-serif;Times New Roman,sans-serif", "Arial;Verdana;Times New Roman", " onchange=""SetDirty();"" width=""*""", , ";"))
            ' Sizes 8 to 36 serve as both value and caption, so the submitted value is the number
            ' shown.
            sbRet.bAppend(AspCombo.gsWriteListCombo(oClientInfo, "cboFontSize" & sCtlName, "8;10;12;14;18;24;36", "8;10;12;14;18;24;36", " onchange=""SetDirty();"" width=""*""", , ";"))

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")
            sbRet.bAppend("<TR>")
            sbRet.bAppend("<TD width=""" & asWidth(0) & "%"">")
            sbRet.bAppend(asLanguage(2))
            sbRet.bAppend("</TD>")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ width=""" & asWidth(1) & "%"">")
            sbRet.bAppend("<INPUT Type=""Checkbox"" ID=""chkStyleBold" & sCtlName & """ Name=""chkStyleBold" & sCtlName & """ onchange=""SetDirty();"">")
            sbRet.bAppend("<B>")
            sbRet.bAppend(asLanguage(4))
            sbRet.bAppend("</B>")
            sbRet.bAppend("</INPUT>")

            sbRet.bAppend("&nbsp;")
            sbRet.bAppend("<INPUT Type=""Checkbox"" ID=""chkStyleItalic" & sCtlName & """ Name=""chkStyleItalic" & sCtlName & """ onchange=""SetDirty();"">")
            sbRet.bAppend("<I>")
            sbRet.bAppend(asLanguage(5))
            sbRet.bAppend("</I>")
            sbRet.bAppend("</INPUT>")

            ' Types 2 and 4 get no underline checkbox; every other type does.
            If lType <> 2 And lType <> 4 Then
                sbRet.bAppend("&nbsp;")
                sbRet.bAppend("<INPUT Type=""Checkbox"" ID=""chkStyleUnderline" & sCtlName & """ Name=""chkStyleUnderline" & sCtlName & """ onchange=""SetDirty();"">")
                sbRet.bAppend("<U>")
                sbRet.bAppend(asLanguage(6))
                sbRet.bAppend("</U>")
                sbRet.bAppend("</INPUT>")
            End If
            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            ' The "Font" prefix makes the colour ids txtColorFont, cmdColorFont and TDColorFont
            ' plus sCtlName; colour type 2 selects the font-colour label.
            If lType = 3 Or lType = 6 Or lType = 7 Or lType = 8 Then
                'Schriftfarbe
                sbRet.bAppend(msWriteColorSelect(oClientInfo, "Font" & sCtlName, 2, sWidth, nColSpan))
            End If

            ' The "FontBack" prefix keeps these ids apart from the font-colour row written just
            ' above in the same call.
            If lType <> 4 And lType <> 5 And lType <> 8 Then
                'Hintergrundfarbe
                sbRet.bAppend(msWriteColorSelect(oClientInfo, "FontBack" & sCtlName, 1, sWidth, nColSpan))
            End If

            ' The "Back" prefix gives the combo id cboAlignBack plus sCtlName.
            If lType = 2 Or lType = 4 Or lType = 6 Or lType = 7 Then
                'Ausrichtung
                sbRet.bAppend(msWriteAlignSelect(oClientInfo, "Back" & sCtlName, sWidth, nColSpan))
            End If

            ' Only type 6 gets the margin combo, with id cboDifferenceLeft plus sCtlName.
            If lType = 6 Then
                'Differenz zu linken Rand
                sbRet.bAppend(msWriteDiffenceSelect(oClientInfo, "Left" & sCtlName, sWidth, nColSpan))
            End If

            ' Closes the inner table, entry cell, inner row, detail table, outer cell and outer
            ' row, in the reverse of the opening order.
            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")

            sbRet.bAppend("</TR>")

            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogFont = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogFont:" & myException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes an optional intro row, then one row whose table holds a background-colour row and a
    ''' background-image row (no radio), plus width and no-border rows when bButtons is true. A
    ''' non-empty sIntroTextSub adds a label cell and wraps those rows in another nested table.
    ''' </summary>
    Public Function gsWriteDialogBackground(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sIntroText As String, ByVal sIntroTextSub As String, Optional ByVal nColSpan As Short = 2, Optional ByVal bButtons As Boolean = False) As String

        Dim sbRet As New FastString
        Try
            Dim sWidth As String
            Dim asWidth() As String

            sWidth = wfShopColumnWidthMaster
            asWidth = Split(sWidth, ";")

            'Einleitungstext
            If sIntroText <> "" Then
                sbRet.bAppend(gsWriteOptionTextIntro(oClientInfo, sIntroText, nColSpan))
            End If

            'Erste Zeile (Merkmal)
            sbRet.bAppend("<TR class=""" & wfShopClassBackground & """ height=""10px"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
            sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"" CELLSPACING=""0"" CELLPADDING=""0"">")

            ' The same test guards the closing tags further down, so opening and closing stay
            ' balanced; changing one condition without the other breaks the markup.
            If sIntroTextSub <> "" Then
                sbRet.bAppend("<TR>")
                sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" valign=""Top"" class=""" & wfShopClassSubText & """>")
                sbRet.bAppend(sIntroTextSub)
                sbRet.bAppend("</TD>")

                sbRet.bAppend("<TD width=""" & asWidth(1) & "%"" class=""" & wfShopClassEntry & """>")
                sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""100%"" height=""100%"">")
            End If


            'Hintergrundfarbe
            sbRet.bAppend(msWriteColorSelect(oClientInfo, "Back" & sCtlName, 1, sWidth, nColSpan))

            'Image
            sbRet.bAppend(msWriteOptionSelectImage(oClientInfo, "Back" & sCtlName, 2, sWidth))

            ' These rows use sCtlName without the Back prefix (txtWidth and chkNoBorder plus
            ' sCtlName), and their cells always span 2 columns whatever nColSpan is.
            If bButtons Then
                'Original Etc.
                sbRet.bAppend(msWriteButtonDetail(oClientInfo, sCtlName, sWidth, 2))
            End If

            If sIntroTextSub <> "" Then
                sbRet.bAppend("</TABLE>")

                sbRet.bAppend("</TD>")
                sbRet.bAppend("</TR>")
            End If


            sbRet.bAppend("</TABLE>")

            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogBackground = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogBackground :" & myException.Message)
        End Try
    End Function

    ''' <summary>
    ''' The non-breaking space keeps the otherwise empty cell from collapsing, so the row keeps its
    ''' height.
    ''' </summary>
    Public Function gsWriteDialogEmptyLine(ByVal oClientInfo As ClientInfo, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Try
            sbRet.bAppend("<TR valign=""TOP"">")
            sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ height=""10px"">")
            sbRet.bAppend("&nbsp;")
            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogEmptyLine = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogEmptyLine:" & myException.Message)
        End Try
    End Function
    ''' <summary>
    ''' Asks for height "*" with the clsFiller class, and its one cell spans nColSpan columns like
    ''' the other rows.
    ''' </summary>
    Public Function gsWriteDialogFiller(ByVal oClientInfo As ClientInfo, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Try
            sbRet.bAppend("<TR height=""*"">")
            sbRet.bAppend("<TD class=""" & wfShopClassFiller & """ colspan=""" & CStr(nColSpan) & """>")
            sbRet.bAppend("&nbsp;")
            sbRet.bAppend("</TD>")
            sbRet.bAppend("</TR>")

            gsWriteDialogFiller = sbRet.sString
        Catch myException As Exception
            Throw New wfAppException("Fehler gsWriteDialogFiller:" & myException.Message)
        End Try

    End Function

    ''' <summary>
    ''' Has no error handler of its own. sIntroText is appended exactly as given and does not go
    ''' through gsTranslate, unlike the radio captions in msWriteOptionText.
    ''' </summary>
    Public Function gsWriteOptionTextIntro(ByVal oClientInfo As ClientInfo, ByVal sIntroText As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString

        'Zeile Einleitungstext
        sbRet.bAppend("<TR height=""10px"">")
        sbRet.bAppend("<TD class=""" & wfShopClassIntroText & """ colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend(sIntroText)
        sbRet.bAppend("</TD>")
        sbRet.bAppend("</TR>")

        gsWriteOptionTextIntro = sbRet.sString

    End Function

    'lType 1=Deckblatt 2=Zusatz
    Public Function gsWriteSelectImage(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal lType As Integer, Optional ByVal nColSpan As Short = 2) As String

        ' Public standalone image row in its own 75% table, with no radio. Its button column is
        ' 12% wide, not 15%, and mGetImage always gets '' as its second argument. Type 1 gives the
        ' "Bilddatei" label and type 2 the background-image label. Any other value leaves
        ' haveLanguage at 0, so it also gets "Bilddatei".
        Dim sbRet As New FastString
        Dim haveLanguage As Integer
        Dim asLanguage() As String = {"Bilddatei", _
                                "Auswahl", _
                                "Hintergrundbild:", _
                                "Sprache"}
        Dim sWidth As String
        Dim asWidth() As String

        gbTranslateArray(oClientInfo, asLanguage)

        sWidth = wfShopColumnWidthMaster
        asWidth = Split(sWidth, ";")

        Select Case lType
            Case 1
                haveLanguage = 0
            Case 2
                haveLanguage = 2
        End Select

        sbRet.bAppend("<TR class=""" & wfShopClassTRCombo & """ height=""10px"">")
        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend("<TABLE border=""" & wfTableBorder & """ width=""" & wfShopTableWidthDetail & "%"" CELLSPACING=""0"" CELLPADDING=""0"">")
        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" height=""10px"">")
        sbRet.bAppend(asLanguage(haveLanguage))
        sbRet.bAppend("</TD>")

        ' With the 80 from the width constant this gives 68%, so 20 + 68 + 12 fills the table's
        ' 100%.
        sbRet.bAppend("<TD  width=""" & CStr(glCInt(asWidth(1)) - 12) & "%"">")
        sbRet.bAppend("<INPUT STYLE=""width:100%;"" id=""txtImage" & sCtlName & """ name=""txtImage" & sCtlName & """ onchange=""SetDirty();""></INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD align=""center"" width=""12%"">")
        sbRet.bAppend("<BUTTON id=""cmdImage" & sCtlName & """ name=""cmdImage" & sCtlName & """ onClick=""mGetImage('txtImage" & sCtlName & "','');"">")
        sbRet.bAppend(asLanguage(1))
        sbRet.bAppend("</BUTTON>")
        ' parent.oXML and sKey are names in the emitted script, resolved in the browser when the
        ' button is clicked, not here.
        sbRet.bAppend("<BUTTON id=""cmdLanguage" & sCtlName & """ name=""cmdLanguage" & sCtlName & """ onClick=""mGetImageLanguage('txtImage" & sCtlName & "',parent.oXML,sKey);"">")
        sbRet.bAppend(asLanguage(3))
        sbRet.bAppend("</BUTTON>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")
        sbRet.bAppend("</TABLE>")

        sbRet.bAppend("</TD>")
        sbRet.bAppend("</TR>")

        gsWriteSelectImage = sbRet.sString

    End Function

    ''' <summary>
    ''' Writes one four-cell row keyed by lPropID: a checkbox calling mChangeType, the property
    ''' label, a 255-character text input, and a cell hidden at first. The hidden cell holds a
    ''' language combo, a change button calling mChangeText, and a hidden txtXmlMemo input. Each id
    ''' ends in lPropID, so each property id should appear once per page.
    ''' </summary>
    Public Function gsWriteMessageText(ByVal oClientInfo As ClientInfo, ByVal lPropID As Integer, ByVal sPropText As String) As String
        Dim sbRet As New FastString

        ' On any error this function throws wfAppException as the other builders do.
        On Error GoTo ErrorGSWriteMessageText

        'First row
        sbRet.bAppend("<TR height=""10px"">")

        'Checkbox Spalte 1
        sbRet.bAppend("<TD nowrap width=""10px"">")
        sbRet.bAppend("<INPUT Type=""Checkbox""")
        sbRet.bAppend(" id=""chkMemo" & CStr(lPropID) & """")
        sbRet.bAppend(" Name=""chkMemo" & CStr(lPropID) & """")
        sbRet.bAppend(" onClick=""mChangeType(" & CStr(lPropID) & ");"">")
        sbRet.bAppend("</INPUT>")
        sbRet.bAppend("</TD>")

        'Prop Spalte 2
        sbRet.bAppend("<TD nowrap width=""10%"">")
        ' sPropText is appended as given, without gsTranslate.
        sbRet.bAppend(sPropText)
        sbRet.bAppend("</TD>")

        'Property Spalte 3
        sbRet.bAppend("<TD nowrap name=""tdProp" & CStr(lPropID) & """ id=""tdProp" & CStr(lPropID) & """  width=""90%"">")
        sbRet.bAppend("<INPUT")
        sbRet.bAppend(" Style = ""width:100%;""")
        sbRet.bAppend(" id=""txtProp" & CStr(lPropID) & """")
        sbRet.bAppend(" Name=""txtProp" & CStr(lPropID) & """")
        sbRet.bAppend(" maxlength=255")
        sbRet.bAppend(" onchange=""SetDirty()"">")
        sbRet.bAppend("</INPUT>")
        sbRet.bAppend("</TD>")

        'Spalte 4
        sbRet.bAppend("<TD Style = ""display='none'"" nobreak name=""tdMemoLanguage" & CStr(lPropID) & """ id=""tdMemoLanguage" & CStr(lPropID) & """ align=""left"">")

        'Sprachen Combo
        sbRet.bAppend(AspCombo.gsWriteDataCombo(oClientInfo, "cboLanguage" & CStr(lPropID), _
                     "UserLanguages", _
                     " onchange='' ", , "D", False))

        sbRet.bAppend("&nbsp;")

        'Ändern Knopf
        sbRet.bAppend("<BUTTON")
        sbRet.bAppend(" Class = ""cmdButton""")
        sbRet.bAppend(" id=""cmdChangeText" & CStr(lPropID) & """")
        sbRet.bAppend(" Name=""cmdChangeText" & CStr(lPropID) & """")
        sbRet.bAppend(" onClick=""mChangeText(" & CStr(lPropID) & ");"">")
        ' The button caption is translated here directly, not through an array like the other
        ' builders.
        sbRet.bAppend(gsTranslate(oClientInfo, "Ändern"))
        sbRet.bAppend("</BUTTON>")

        'HTML Control
        sbRet.bAppend("<INPUT")
        sbRet.bAppend(" Type=HIDDEN")
        sbRet.bAppend(" id=""txtXmlMemo" & CStr(lPropID) & """")
        sbRet.bAppend(" Name=""txtXmlMemo" & CStr(lPropID) & """")
        sbRet.bAppend(" >")
        sbRet.bAppend("</INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        gsWriteMessageText = sbRet.sString
        ' Leaves before the label below; without it, the normal path would fall into the handler
        ' and always throw.
        Exit Function

ErrorGSWriteMessageText:

        ' Only the Err description is kept in the new exception.
        Throw New wfAppException("Fehler gsWriteMessageText:" & Err.Description)
    End Function


    '==============
    'Sonstige Funktionen
    '=================
    Private Function msWriteOptionSelectImage(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal lType As Integer, _
                    ByVal sColumnWidth As String) As String

        ' Type 1 writes a checked radio in the optAction group and passes that radio's quoted id
        ' to mGetImage. Type 2 writes no radio, uses the background-image label and passes ''. The
        ' row spans three cells: label, text input and a 15% button column.
        Dim sbRet As New FastString

        'Array der Sprachtexte
        Dim haveLanguage As Integer
        Dim asLanguage() As String = {"Bilddatei", _
                             "Auswahl", _
                              "Hintergrundbild:", _
                              "Sprache"}
        Dim asWidth() As String
        Dim sOption As String = ""

        'Übersetzen
        gbTranslateArray(oClientInfo, asLanguage)

        ' Spaltenbreite ermitteln
        asWidth = Split(sColumnWidth, ";")

        Select Case lType
            Case 1
                haveLanguage = 0
                ' The single quotes make the id a script string literal once it is spliced into
                ' the onClick attribute.
                sOption = "'optAction" & sCtlName & "Image'"
            Case 2
                haveLanguage = 2
                sOption = "''"
        End Select

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" height=""10px"">")
        ' CHECKED makes the image the default choice of the radio group when the dialog opens.
        If lType = 1 Then
            sbRet.bAppend("<INPUT type=""radio"" name=""optAction" & sCtlName & """ id=""optAction" & sCtlName & "Image"" CHECKED onchange=""SetDirty();"">")
        End If
        sbRet.bAppend(asLanguage(haveLanguage))
        If lType = 1 Then
            sbRet.bAppend("</Input>")
        End If
        sbRet.bAppend("</TD>")

        ' With 80 from the width constant: 80 - 15 = 65, so the label, input and button cells add
        ' up to 100%.
        sbRet.bAppend("<TD  width=""" & CStr(glCInt(asWidth(1)) - 15) & "%"">")
        sbRet.bAppend("<INPUT STYLE=""width:100%;"" id=""txtImage" & sCtlName & """ name=""txtImage" & sCtlName & """ onchange=""SetDirty();""></INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD align=""center"" width=""15%"">")
        sbRet.bAppend("<BUTTON id=""cmdImage" & sCtlName & """ name=""cmdImage" & sCtlName & """ onClick=""mGetImage('txtImage" & sCtlName & "'," & sOption & ");"">")
        sbRet.bAppend(asLanguage(1))
        sbRet.bAppend("</BUTTON>")
        sbRet.bAppend("<BUTTON id=""cmdLanguage" & sCtlName & """ name=""cmdLanguage" & sCtlName & """ onClick=""mGetImageLanguage('txtImage" & sCtlName & "',parent.oXML,sKey);"">")
        sbRet.bAppend(asLanguage(3))
        sbRet.bAppend("</BUTTON>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteOptionSelectImage = sbRet.sString

    End Function
    ''' <summary>
    ''' Writes a text radio, not checked, in the same optAction group as the image radio. Its
    ''' input's onchange calls SetDirty and then mSetOption, so editing the text selects this
    ''' option.
    ''' </summary>
    Private Function msWriteOptionSelectText(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim asLanguage() As String = {"Text"}

        gbTranslateArray(oClientInfo, asLanguage)

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD>")
        sbRet.bAppend("<INPUT type=radio name=""optAction" & sCtlName & """ id=""optAction" & sCtlName & "Text"" onchange=""SetDirty();"">")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</Input>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend("<INPUT STYLE=""width:100%;"" id=""txtText" & sCtlName & """ name=""txtText" & sCtlName & """ onchange=""SetDirty();mSetOption('optAction" & sCtlName & "Text');""></INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteOptionSelectText = sbRet.sString
    End Function

    ''' <summary>
    ''' One radio in the opt plus sCtlName group spanning the whole row, captioned with the
    ''' translated sOptionText.
    ''' </summary>
    Private Function msWriteOptionText(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sOptionText As String, _
                                    Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend("<INPUT type=radio name=""opt" & sCtlName & """ id=""opt" & sCtlName & "Text"" onchange=""SetDirty();"">")
        sbRet.bAppend(gsTranslate(oClientInfo, sOptionText))
        sbRet.bAppend("</Input>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteOptionText = sbRet.sString
    End Function

    ''' <summary>
    ''' Writes an action radio in the optAction group next to a list combo with id cboType plus
    ''' sCtlName; changing the combo marks the page dirty and selects the action radio.
    ''' </summary>
    Private Function msWriteOptionSelectCombo(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sColValues As String, ByVal sColEntries As String, _
                                    Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim asLanguage() As String = {"Aktion"}

        gbTranslateArray(oClientInfo, asLanguage)

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD>")
        sbRet.bAppend("<INPUT type=""radio"" name=""optAction" & sCtlName & """ id=""optAction" & sCtlName & "Action"" onchange=""SetDirty();"">")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</Input>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend(AspCombo.gsWriteListCombo(oClientInfo, "cboType" & sCtlName, sColValues, sColEntries, " onchange=""SetDirty(); mSetOption('optAction" & sCtlName & "Action');"" width=""*""", , ";"))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteOptionSelectCombo = sbRet.sString
    End Function
    ''' <summary>
    ''' Writes the combo radio for the opt group and a data combo with id cbo plus sCtlName;
    ''' changing the combo selects the radio through mSetOption.
    ''' </summary>
    Private Function msWriteOptionListCombo(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, _
             ByVal sComboText As String, ByVal sCombo As String, ByVal sColumnWidth As String, _
             Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim asWidth As String()

        asWidth = Split(sColumnWidth, ";")

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD>")
        sbRet.bAppend("<INPUT type=""radio"" width=""" & asWidth(0) & "%"" name=""opt" & sCtlName & """ id=""opt" & sCtlName & "Combo"" onchange=""SetDirty();"">")
        sbRet.bAppend(gsTranslate(oClientInfo, sComboText))

        sbRet.bAppend("</Input>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """ width=""" & asWidth(1) & "%"">")
        sbRet.bAppend(AspCombo.gsWriteDataCombo(oClientInfo, "cbo" & sCtlName, sCombo, " onchange=""SetDirty(); mSetOption('opt" & sCtlName & "Combo');"" width=""*""", , , True))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteOptionListCombo = sbRet.sString
    End Function

    'Type 1 - Hintergrundfarbe, 2 - Schriftfarbe
    Private Function msWriteColorSelect(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal lColorType As Integer, ByVal sColumnWidth As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim asLanguage() As String = {"Auswahl", _
                       "Hintergrundfarbe:", _
                        "Schriftfarbe:", "ungültige Farbauswahl"}
        Dim sColor As String
        Dim sCmd As String
        Dim sTd As String
        Dim asWidth() As String

        sColor = "txtColor" & sCtlName
        sCmd = "cmdColor" & sCtlName
        sTd = "TDColor" & sCtlName

        asWidth = Split(sColumnWidth, ";")

        gbTranslateArray(oClientInfo, asLanguage)

        'Zeile
        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" height=""10px"">")
        sbRet.bAppend(asLanguage(lColorType))
        sbRet.bAppend("</TD>")
        sbRet.bAppend("<TD width=""" & asWidth(1) & "%"" colspan=""" & CStr(nColSpan) & """>")
        ' Both the onchange and the button handler get the text-field id and the swatch id, so the
        ' script can update one from the other.
        sbRet.bAppend("<INPUT size=""7"" id=""" & sColor & """ name=""" & sColor & """  onchange=""SetDirty();mChangeColor('" & sTd & "','" & sColor & "','" & asLanguage(3) & "');""></INPUT>")
        sbRet.bAppend("&nbsp;")
        sbRet.bAppend("<INPUT disabled size=""3"" id=""" & sTd & """ name=""" & sTd & """></INPUT>")
        sbRet.bAppend("<BUTTON id=""" & sCmd & """ name=""" & sCmd & """ onClick=""mGetColor('" & sColor & "','" & sTd & "');"">")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</BUTTON>")
        sbRet.bAppend("</TD>")
        sbRet.bAppend("</TR>")

        msWriteColorSelect = sbRet.sString
    End Function

    ''' <summary>
    ''' Writes two rows: a width text input (txtWidth plus sCtlName) and a no-border checkbox
    ''' (chkNoBorder plus sCtlName), each with a translated label.
    ''' </summary>
    Private Function msWriteButtonDetail(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sColumnWidth As String, Optional ByVal nColSpan As Short = 2) As String


        Dim sbRet As New FastString
        Dim asLanguage() As String = {"Breite", "Kein Rand"}
        Dim sWidth As String
        Dim sNoBorder As String
        Dim asWidth() As String

        sWidth = "txtWidth" & sCtlName
        sNoBorder = "chkNoBorder" & sCtlName

        'Spaltenbreite ermitteln
        asWidth = Split(sColumnWidth, ";")

        gbTranslateArray(oClientInfo, asLanguage)

        'Zeile 1 (Breite)

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" height=""10px"">")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD width=""" & asWidth(1) & "%"" colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend("<INPUT size=""60px"" id=""" & sWidth & """ name=""" & sWidth & """  onchange=""SetDirty();""></INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        'Zeile 2 (Kein Rand)
        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD width=""" & asWidth(0) & "%"" height=""10px"">")
        sbRet.bAppend(asLanguage(1))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD width=""" & asWidth(1) & "%"" colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend("<INPUT type=""checkbox""  size=""60px"" id=""" & sNoBorder & """ name=""" & sNoBorder & """  onchange=""SetDirty();""></INPUT>")
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteButtonDetail = sbRet.sString
    End Function

    ''' <summary>
    ''' Submitted values are the fixed words left, center and right, while the captions are the
    ''' translated entries 1 to 3, so translation never changes the stored value.
    ''' </summary>
    Private Function msWriteAlignSelect(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sColumnWidth As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim asWidth
        Dim asLanguage() As String = {"Ausrichtung", "links", "zentriert", "rechts"}

        asWidth = Split(sColumnWidth, ";")
        gbTranslateArray(oClientInfo, asLanguage)

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD>")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend(AspCombo.gsWriteListCombo(oClientInfo, "cboAlign" & sCtlName, "left;center;right", _
                      asLanguage(1) & ";" & asLanguage(2) & ";" & asLanguage(3), _
                                                  " onchange=""SetDirty();"" width=""*""", "", ";"))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteAlignSelect = sbRet.sString
    End Function

    ''' <summary>
    ''' Writes a margin combo whose values 0 to 5 pair one to one with the six translated captions
    ''' joined below.
    ''' </summary>
    Private Function msWriteDiffenceSelect(ByVal oClientInfo As ClientInfo, ByVal sCtlName As String, ByVal sColumnWidth As String, Optional ByVal nColSpan As Short = 2) As String

        Dim sbRet As New FastString
        Dim sEntries As String = ""
        Dim asWidth
        Dim asLanguage() As String = {"Randabstand", "kein", "sehr klein", "klein", "mittel", "groß", "sehr groß"}
        Dim i As Integer

        asWidth = Split(sColumnWidth, ";")
        gbTranslateArray(oClientInfo, asLanguage)

        ' Joins entries 1 to 6 with ';' and adds the separator only once sEntries is non-empty:
        ' after i = 1 it is "kein", after i = 2 "kein;sehr klein", and so on, ending with six
        ' captions for the six values.
        For i = 1 To 6
            If sEntries <> "" Then
                sEntries = sEntries & ";"
            End If
            sEntries = sEntries & asLanguage(i)
        Next i

        sbRet.bAppend("<TR>")
        sbRet.bAppend("<TD>")
        sbRet.bAppend(asLanguage(0))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("<TD colspan=""" & CStr(nColSpan) & """>")
        sbRet.bAppend(AspCombo.gsWriteListCombo(oClientInfo, "cboDifference" & sCtlName, "0;1;2;3;4;5", _
                                                 sEntries, " onchange=""SetDirty();"" width=""*""", "", ";"))
        sbRet.bAppend("</TD>")

        sbRet.bAppend("</TR>")

        msWriteDiffenceSelect = sbRet.sString
    End Function

End Class
