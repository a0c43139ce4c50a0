Imports dorrador.FrontendApp.CMS
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

''' <summary>
''' Content type that renders a row of tab headers from tdCMSTabRegisters and, below it, the design
''' of the selected tab.
''' </summary>
Public Class TabPage
    Implements ICMSContentTypeClass

    'Spaltenbenennung innerhalb tdCMSTabRegisters
    Private Const fldRegisterPosID As Int32 = 0
    ''' <summary>
    ''' Column indexes follow the field order "PosID,TabDesc,LayoutID,Submit" of the register query,
    ''' so that list and these constants must change together.
    ''' </summary>
    Private Const fldRegisterTabDesc As Int32 = 1
    Private Const fldRegisterLayoutID As Int32 = 2
    Private Const fldRegisterSubmit As Int32 = 3

    ''' <summary>
    ''' Loads the tdCMSTabs configuration and throws if gbInit fails. It resolves header and tab
    ''' formats, works out the selected tab from status -9 and the optional saved state, and appends
    ''' the block header and the tab register table.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Int32) As String Implements ICMSContentTypeClass.gsGetContent

        Dim oCMSInfo As ASPCMS.ASPCMSInfo
        Dim oTab As DynamicObject
        Dim oFormat As ASPCMS.ASPCMSFormat
        Dim sHTML As New FastString
        Dim lTabStatus As Int32
        Dim oRSTab As Recordset

        oCMSInfo = oInfo
        oTab = New DynamicObject
        'Config holen
        oRSTab = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                "*", _
                                "tdCMSTabs", _
                                "ContentID=" & DataTypeFunctions.gsCStr(lContentID), _
                                "", _
                                "", _
                                wfEnumDataSources.wfDataSourceData)
        ' The recordset is closed on both paths, before the throw and before continuing.
        If Not DynamicObjectTools.gbInit(oTab, oRSTab) Then
            oRSTab.Close()
            Throw New System.Exception
        End If
        oRSTab.Close()
        'Komponent Formate laden
        oFormat = New ASPCMS.ASPCMSFormat
        ' Each format ID yields a class attribute string, and the tab header IDs also yield a font
        ' string. The helpers splice these into TR, TD and FONT tags.
        oTab.Prop("HeaderFormatClass") = oFormat.sGetFormat(oCMSInfo, oTab.lProp("HeaderFormatID"))
        oTab.Prop("TabHeaderFormatClass") = oFormat.sGetFormat(oCMSInfo, oTab.lProp("TabHeaderFormatID"))
        oTab.Prop("TabHeaderFormatClassFont") = oFormat.sGetFont(oCMSInfo, oTab.lProp("TabHeaderFormatID"))
        oTab.Prop("TabHeaderSelectedFormatClass") = oFormat.sGetFormat(oCMSInfo, oTab.lProp("TabHeaderSelectedFormatID"))
        oTab.Prop("TabHeaderSelectedFormatClassFont") = oFormat.sGetFont(oCMSInfo, oTab.lProp("TabHeaderSelectedFormatID"))
        oTab.Prop("TabSelectedFormatClass") = oFormat.sGetFormat(oCMSInfo, oTab.lProp("TabSelectedFormatID"))
        oFormat = Nothing
        'Tab ermitteln und Rücksetzen
        'Tab aus Selektion
        lTabStatus = ASPCMSFunctions.glStatusGetValue(oCMSInfo, -9)
        'Bei erneuter Verarbeitung Status rücksetzen
        Call ASPCMSFunctions.gbStatusSetValue(oCMSInfo, -9, 0)
        'Letztes Tab selektieren (nur img. HTML)
        If oTab.bProp("SaveState") Then
            ' Status -9 holds the PosID set by a tab link and is reset to 0 right after reading.
            ' With SaveState, a zero value means no new click, so the tab stored under "Tab_" plus
            ' the content ID is used. A nonzero value is saved there instead, e.g. clicking PosID
            ' 3 on content 7 sets "Tab_7" to 3.
            If lTabStatus = 0 Then
                'Tab aus lokalem State
                lTabStatus = oCMSInfo.oCMSInfos.lProp("Tab_" & lContentID)
            Else
                'Tab im State merken
                oCMSInfo.oCMSInfos.Prop("Tab_" & lContentID) = lTabStatus
            End If
        End If

        'BlockHeader
        oTab.Prop("HeaderDescription") = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, oTab.sProp("HeaderDescription"), lContentID)
        ' The translated description is stored back in the config before the header is built. An
        ' empty description produces no header table.
        sHTML.bAppend(msAddBlockHeader(oTab.sProp("HeaderDescription"), oTab.sProp("HeaderFormatClass")))

        'TabRegister aufbauen
        sHTML.bAppend(msAddTabRegisters(oCMSInfo, lContentID, lTabStatus, oTab))

        'Temps
        oTab.gbClear()
        ' Clears the configuration object before returning the assembled HTML.
        Return sHTML.sString

    End Function

    ''' <summary>
    ''' Builds an outer one-cell table holding an inner table: one row of tab headers, then a row
    ''' with the selected tab's design. Only registers with IsHidden=0 are read, ordered by PosID.
    ''' The recordset is walked twice, which is why MoveFirst is needed between the two loops.
    ''' </summary>
    Private Function msAddTabRegisters(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                        ByVal lContentID As Int32, _
                                        ByVal lSelectedPosID As Int32, _
                                        ByVal oConfig As DynamicObject) As String
        Dim sHTML As New FastString
        Dim oRSRegister As FastRecordset
        Dim bIsSelected As Boolean
        Dim sImage As String = String.Empty
        Dim sSeparatorImage As String = String.Empty
        Dim lFormatID As Integer

        bIsSelected = False

        '' TabRegister ausgeben
        sHTML.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 height=1px width=100%>")
        sHTML.bAppend("<TR><TD>")

        sHTML.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 height=100% width=100%>")


        oRSRegister = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, _
                        "PosID,TabDesc,LayoutID,Submit", "tdCMSTabRegisters", "IsHidden=0 AND ContentID=" & lContentID, _
                        String.Empty, "PosID", wfEnumDataSources.wfDataSourceData)

        ' With no visible registers, returns a translated message row and closes every tag opened
        ' above, so the surrounding page markup stays balanced.
        If oRSRegister.EOF Then
            Return sHTML.sString & "<TR><TD>" & ASPCMSFunctions.gsTranslatePortal(oCMSInfo, "keine Tabregister", lContentID) & "</TD></TR></TABLE></TD></TR></TABLE>"
        Else
            'keine Daten
            If lSelectedPosID = 0 Then
                ' With no selection from status or saved state, the register with the lowest PosID
                ' is selected.
                lSelectedPosID = oRSRegister.Fields(fldRegisterPosID).lValue
            End If

            'Register auslesen
            sHTML.bAppend("<TR " & oConfig.sProp("TabHeaderFormatClass") & ">")

            Do Until oRSRegister.EOF
                ' Before each header is built, the status link for -9 is set to this register's
                ' PosID, and it is cleared at the end of the iteration. The header links therefore
                ' carry the PosID of their own tab.
                bIsSelected = (lSelectedPosID = oRSRegister.Fields(fldRegisterPosID).lValue)
                'Image je nach Status laden
                Call mbGetTabRegisterImages(oCMSInfo, lContentID, oRSRegister.Fields(fldRegisterPosID).lValue, sImage, bIsSelected, sSeparatorImage)

                'Link setzen
                ASPCMSFunctions.gStatusLinkSet(oCMSInfo, -9, oRSRegister.Fields(fldRegisterPosID).sValue)


                'Separator auswerten
                If oConfig.lProp("RegisterDistanceBefore") = -1 And _
                   oConfig.lProp("RegisterDistance") > 0 And _
                    oRSRegister.AbsolutePosition = 0 Then

                    ' When RegisterDistanceBefore is -1, a spacer of half the distance, rounded to
                    ' whole pixels, goes before the first tab only. For example, a distance of 20
                    ' gives a 10px cell.
                    sHTML.bAppend("<TD width=""" & DataTypeFunctions.gcRound(oConfig.cProp("RegisterDistance") / 2, 0) & "px""></TD>")
                End If
                ' Unselected and selected tabs differ only in the class and font strings passed,
                ' and msAddTabRegisterHeader applies the class only for the selected one.
                If bIsSelected = False Then
                    sHTML.bAppend(msAddTabRegisterHeader(oCMSInfo, lContentID, _
                        ASPCMSFunctions.gsTranslatePortal(oCMSInfo, oRSRegister.Fields(fldRegisterTabDesc).sValue, lContentID), _
                        oConfig.sProp("TabHeaderFormatClass"), _
                        oConfig.sProp("TabHeaderFormatClassFont"), _
                        bIsSelected, _
                        sImage, _
                        sSeparatorImage, _
                        oConfig.sProp("SeparatorValue"), _
                        oRSRegister.Fields(fldRegisterSubmit).bValue))
                Else
                    sHTML.bAppend(msAddTabRegisterHeader(oCMSInfo, lContentID, _
                         ASPCMSFunctions.gsTranslatePortal(oCMSInfo, oRSRegister.Fields(fldRegisterTabDesc).sValue, lContentID), _
                         oConfig.sProp("TabHeaderSelectedFormatClass"), oConfig.sProp("TabHeaderSelectedFormatClassFont"), _
                         bIsSelected, _
                         sImage, _
                         sSeparatorImage, _
                         oConfig.sProp("SeparatorValue"), _
                         oRSRegister.Fields(fldRegisterSubmit).bValue))
                End If

                ' Between tabs, but not after the last, a gap of RegisterDistance pixels holds
                ' SeparatorValue when one is set. With no distance, only SeparatorValue in a 1px
                ' cell is written, or nothing at all. The comparison with RecordCount - 1 treats
                ' AbsolutePosition as zero-based.
                If oConfig.lProp("RegisterDistance") > 0 And _
                    oRSRegister.AbsolutePosition <> oRSRegister.RecordCount - 1 Then
                    If oConfig.sProp("SeparatorValue").Length > 0 Then
                        sHTML.bAppend("<TD align=""center"" width=""" & oConfig.lProp("RegisterDistance") & "px"">" & _
                            oConfig.sProp("SeparatorValue") & "</TD>")
                    Else
                        sHTML.bAppend("<TD width=""" & oConfig.lProp("RegisterDistance") & "px""></TD>")
                    End If
                Else
                    If oRSRegister.AbsolutePosition <> oRSRegister.RecordCount - 1 Then
                        If oConfig.sProp("SeparatorValue").Length > 0 Then
                            sHTML.bAppend("<TD width=""1px"" align=""center"">" & oConfig.sProp("SeparatorValue") & "</TD>")
                        End If
                    End If
                End If
                Call ASPCMSFunctions.gStatusLinkClear(oCMSInfo)
                oRSRegister.MoveNext()
            Loop

            'Füllzellen
            sHTML.bAppend("<TD>&nbsp;</TD>")

            sHTML.bAppend("</TR>")
            sHTML.bAppend("</TABLE>")
            sHTML.bAppend("</TD></TR>")

            ' The second pass outputs a design only for the register whose PosID matches the
            ' selection. If a saved PosID no longer exists or is now hidden, no content row
            ' appears.
            oRSRegister.MoveFirst()
            ' Content Register ausgeben, falls vorhanden
            Do Until oRSRegister.EOF
                If lSelectedPosID = oRSRegister.Fields(fldRegisterPosID).lValue Then
                    sHTML.bAppend("<TR " & oConfig.sProp("TabSelectedFormatClass") & ">")
                    sHTML.bAppend("<TD>")
                    lFormatID = oConfig.lProp("TabSelectedFormatID")
                    ' Falls back to the page's current format when no selected-tab format is
                    ' configured.
                    If lFormatID = 0 Then lFormatID = oCMSInfo.lCurrentFormatID
                    With New ASPCMS.ASPCMSDesign
                        sHTML.bAppend(.sGetDesign(oCMSInfo, oRSRegister.Fields(fldRegisterLayoutID).lValue, lFormatID))
                    End With
                    sHTML.bAppend("</TD></TR>")
                End If
                oRSRegister.MoveNext()
            Loop

            sHTML.bAppend("</TABLE>")
            Return sHTML.sString
        End If
    End Function

    ''' <summary>
    ''' Fills sImage and sSeparatorImage from tdCMSImages for one tab. UseType 0 is the normal
    ''' image, 2 the selected image (falling back to 0), and 4 the separator. Lookups use the
    ''' current language first, then fill any gaps from the internal language when it differs. It
    ''' always returns True, and results come back through the ByRef parameters.
    ''' </summary>
    Private Function mbGetTabRegisterImages(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                ByVal lContentID As Int32, _
                                ByVal lContentSubID As Int32, _
                                ByRef sImage As String, _
                                ByVal bIsSelected As Boolean, _
                                ByRef sSeparatorImage As String) As Boolean
        Dim sSelect As String

        sSelect = " AND ContentID=" & lContentID & _
                " AND ContentSubID=" & lContentSubID & _
                " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage)
        If bIsSelected = False Then
            sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
            "UseType=0" & sSelect, "", wfEnumDataSources.wfDataSourceData)
        Else
            sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
            "UseType=2" & sSelect, "", wfEnumDataSources.wfDataSourceData)
            If sImage.Length = 0 Then
                sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
                "UseType=0" & sSelect, "", wfEnumDataSources.wfDataSourceData)
            End If
        End If

        sSeparatorImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
        "UseType=4" & sSelect, "", wfEnumDataSources.wfDataSourceData)

        ' Example: with the current language "en" and the internal language "de", an image missing
        ' for "en" is looked up again with ShowLanguage 'de'. Images already found are kept.
        If oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage Then

            sSelect = " AND ContentID=" & lContentID & _
                " AND ContentSubID=" & lContentSubID & _
                " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal)

            If sImage.Length = 0 Then

                If bIsSelected = False Then
                    sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
                    "UseType=0" & sSelect, "", wfEnumDataSources.wfDataSourceData)
                Else
                    sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
                    "UseType=2" & sSelect, "", wfEnumDataSources.wfDataSourceData)
                    If sImage.Length = 0 Then
                        sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
                        "UseType=0" & sSelect, "", wfEnumDataSources.wfDataSourceData)
                    End If
                End If
            End If

            If sSeparatorImage.Length = 0 Then
                sSeparatorImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", _
                "UseType=4" & sSelect, "", wfEnumDataSources.wfDataSourceData)
            End If
        End If


        Return True
    End Function


    ''' <summary>
    ''' Builds one tab cell containing a link to the current site and group, with an optional image,
    ''' the description and an optional separator image. The class goes on the TD only when the tab
    ''' is selected, while the font is always applied.
    ''' </summary>
    Private Function msAddTabRegisterHeader(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                        ByVal lContentID As Int32, _
                                        ByVal sTabDesc As String, _
                                        ByVal sFormatClass As String, _
                                        ByVal sFormatFont As String, _
                                        ByVal bIsSelected As Boolean, _
                                        ByVal sImage As String, _
                                        ByVal sSeparatorImage As String, _
                                        ByVal sSeparatorValue As String, _
                                        ByVal bSubmit As Boolean) As String
        Dim sHTML As New FastString

        sHTML.bAppend("<TD width=""1px""")
        If bIsSelected Then sHTML.bAppend(" " & sFormatClass)
        sHTML.bAppend(">")
        sHTML.bAppend("<nobr>")
        sHTML.bAppend("<A HREF=""")
        sHTML.bAppend(ASPCMSFunctions.gsActionCMS(oCMSInfo, -1, -1))
        sHTML.bAppend("""")
        ' For tabs marked Submit, clicking also submits the enclosing form, and any script error
        ' is caught in the browser.
        If bSubmit Then
            sHTML.bAppend(" onclick=""try{this.form.submit();}catch(e){}""")
        End If
        sHTML.bAppend(">")
        ' Image paths are stored relative, so the CMS path prefix is prepended.
        If sImage.Length > 0 Then
            sHTML.bAppend("<IMG SRC=""")
            sHTML.bAppend(ASPCMSFunctions.gsGetPathPrefix(oCMSInfo))
            sHTML.bAppend(sImage)
            sHTML.bAppend(""" BORDER=""0""")
            sHTML.bAppend(" href=""" & ASPCMSFunctions.gsActionCMS(oCMSInfo, -1, -1) & """>")
            sHTML.bAppend("</IMG>")
        End If
        sHTML.bAppend("<FONT " & sFormatFont & ">")
        sHTML.bAppend(sTabDesc)
        sHTML.bAppend("</FONT></A>")
        ' The separator image sits after the link but inside nobr, so it stays on the same line as
        ' its tab.
        If sSeparatorImage.Length > 0 Then
            sHTML.bAppend("<IMG SRC=""")
            sHTML.bAppend(ASPCMSFunctions.gsGetPathPrefix(oCMSInfo))
            sHTML.bAppend(sSeparatorImage)
            sHTML.bAppend(""" BORDER=""0"">")
            sHTML.bAppend("</IMG>")
        End If
        sHTML.bAppend("</nobr>")
        sHTML.bAppend("</TD>")

        Return sHTML.sString

    End Function

    ''' <summary>
    ''' Returns an empty string for an empty description, so no header table is emitted.
    ''' </summary>
    Private Function msAddBlockHeader(ByVal sHeaderDescription As String, _
                                        ByVal sFormatClass As String) As String
        Dim sHTML As New FastString

        If sHeaderDescription.Length > 0 Then
            sHTML.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 width=100%>")
            sHTML.bAppend("<TR align=""middle"" " & sFormatClass & "><TD>")
            sHTML.bAppend(sHeaderDescription)
            sHTML.bAppend("</TD></TR>")
            sHTML.bAppend("</TABLE>")
        End If

        Return sHTML.sString
    End Function


End Class
