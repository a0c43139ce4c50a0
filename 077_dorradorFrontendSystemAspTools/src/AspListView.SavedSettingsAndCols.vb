' Builds inline CSS for list-view elements, loads and switches saved list-view settings, exports
' the list rows as semicolon-separated CSV, and defines the column object and column collection
' the list view reads. goGetSettings loads the settings once into the shared moSettings cache,
' falling back from the current setting ID to the user-group setting ID. gbSetSettingCurrent and
' glCopySettings are shared and work only through the database for a given ClientInfo.
' GetSettingList reads the current user's own settings first, then those of a user group's setting
' user. sGetCSV walks AspListViewCols by layout line and then by display position, in the same
' order for the header and for every row, so each value lands under its caption.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions


Partial Public Class AspListView

    '##################################################################################
    '# Klassenvariablen 

    '##################################################################################
#Region "HTML-Design"
    '# HTML-Design für ShowListView 

    ''' <summary>
    ''' Erzeugen des Style-Eintrages, besser gesagt des Teils in Klammern.
    ''' Für Font-Styles.
    ''' </summary>
    ''' <param name="sClass">CSS-Style.
    ''' Je nach sicht ist eine andere Style notw.
    ''' </param>
    ''' <returns>style</returns>
    Private Function msGetStyle(ByVal sClass As String, ByVal lAlign As wfEnumAligns) As String
        ' Collects the CSS declarations for the given class name into oFS. An unknown class name
        ' matches no case, so only the alignment part, if any, ends up in the attribute.
        Dim oFS As New FastString

        Select Case sClass
            Case "clsBrowserTable"
                oFS.bAppend("    BORDER-RIGHT: 0px;")
                oFS.bAppend("    BORDER-TOP: 0px;")
                oFS.bAppend("    BORDER-LEFT: 0px;")
                oFS.bAppend("    WIDTH: 100%;")
                oFS.bAppend("    BORDER-BOTTOM: 0px")
            Case "clsListHead"
                oFS.bAppend("    BACKGROUND-COLOR: #e8e8e8")
            Case "clsItemSel"
                oFS.bAppend("    PADDING-LEFT: 3px;")
                oFS.bAppend("    VERTICAL-ALIGN: top;")
                oFS.bAppend("    CURSOR: default;")
                oFS.bAppend("    COLOR: white;")
                oFS.bAppend("    BACKGROUND-COLOR: #426faa")
            Case "clsItem"
                oFS.bAppend("    PADDING-LEFT: 3px;")
                oFS.bAppend("    VERTICAL-ALIGN: top;")
                oFS.bAppend("    CURSOR: default;")
                oFS.bAppend("    COLOR: black;")
                oFS.bAppend("    BACKGROUND-COLOR: white")
            Case "clsItem1"
                oFS.bAppend("    PADDING-LEFT: 3px;")
                oFS.bAppend("    VERTICAL-ALIGN: top;")
                oFS.bAppend("    CURSOR: default;")
                oFS.bAppend("    COLOR: black;")
                oFS.bAppend("    BACKGROUND-COLOR: #f8f8f8")
            Case "clsHeadFieldL"
                oFS.bAppend("    PADDING-LEFT: 3px; ")
                oFS.bAppend("    FONT-WEIGHT: bold;")
                oFS.bAppend("    BORDER-LEFT-COLOR: #b7b7b7;")
                oFS.bAppend("    BORDER-BOTTOM-COLOR: #b7b7b7;")
                oFS.bAppend("    COLOR: black;")
                oFS.bAppend("    BORDER-TOP-COLOR: #b7b7b7;")
                ' A UI version above 59 gets 8px top and bottom padding plus right padding on
                ' header cells. Any other value, including 59 itself, gets only 1px bottom
                ' padding; the same rule is repeated in the two header cases below.
                If mlUIVersion > 59 Then
                    oFS.bAppend("    padding-top:8px;")
                    oFS.bAppend("    padding-bottom:8px;")
                    oFS.bAppend("    padding-right:3px;")
                Else
                    oFS.bAppend("    padding-bottom:1px;")
                End If
            Case "clsHeadField"
                oFS.bAppend("    BORDER-LEFT: #b7b7b7 1px solid;")
                oFS.bAppend("    PADDING-LEFT: 3px;")
                oFS.bAppend("    FONT-WEIGHT: bold;")
                oFS.bAppend("    COLOR: black;")
                If mlUIVersion > 59 Then
                    oFS.bAppend("    padding-top:8px;")
                    oFS.bAppend("    padding-bottom:8px;")
                    oFS.bAppend("    padding-right:3px;")
                Else
                    oFS.bAppend("    padding-bottom:1px;")
                End If
            Case "clsHeadFieldA"
                oFS.bAppend("    BORDER-RIGHT: #b7b7b7 1px solid;")
                oFS.bAppend("    BORDER-BOTTOM: #b7b7b7 1px solid;")
                oFS.bAppend("    PADDING-LEFT: 3px;")
                oFS.bAppend("    FONT-WEIGHT: bold;")
                oFS.bAppend("    COLOR: black;")
                If mlUIVersion > 59 Then
                    oFS.bAppend("    padding-top:8px;")
                    oFS.bAppend("    padding-bottom:8px;")
                    oFS.bAppend("    padding-right:3px;")
                Else
                    oFS.bAppend("    padding-bottom:1px;")
                End If
            Case "DefaultTD"
                oFS.bAppend("    FONT-SIZE: 8pt;")
                oFS.bAppend("    FONT-FAMILY: arial,sans-serif")
            Case "clsItemTD"
                oFS.bAppend("    PADDING-LEFT: 3px;")
            Case "clsItemSum"
                oFS.bAppend("    COLOR: black;")
                oFS.bAppend("    BACKGROUND-COLOR: #d6d3ce;")
                oFS.bAppend("    TEXT-DECORATION: underline overline")
            Case "clsItemDisabled"
                ' A disabled item gets a single space, which gives an almost empty style attribute
                ' unless an alignment is added below.
                oFS.bAppend(" ")
        End Select
        ' Alignment is added after the class declarations, so any class can be combined with
        ' center or right alignment. Left alignment, the column default, adds nothing.
        If lAlign = wfEnumAligns.wfAlignCenter Then
            oFS.bAppend("    text-align:center")
        ElseIf lAlign = wfEnumAligns.wfAlignRight Then
            oFS.bAppend("    text-align:right")
        End If

        ' The result includes the attribute name and a space on each side, so a caller can put it
        ' straight inside a tag, for example between "<td" and ">".
        msGetStyle = " style=""" & oFS.sString & """ "

    End Function

#End Region
    '##################################################################################


    '##################################################################################
#Region "Einstellungen"

    ''' <summary>
    ''' Returns the cached settings object. The first call decides which setting ID to use and fills
    ''' moSettings; later calls return the same object without a database read, even if
    ''' mlCurrentSettingID has changed since then.
    ''' </summary>
    Public Function goGetSettings() As DynamicObject
        Dim lSettingID As Integer
        Dim rs As Recordset

        lSettingID = Me.mlCurrentSettingID

        If Not moSettings Is Nothing Then
            goGetSettings = moSettings
        Else
            ' A current ID of zero or below falls back to lSettingIDUserGroup. If that is also
            ' zero or below, an empty DynamicObject is cached and returned.
            If lSettingID <= 0 Then lSettingID = Me.lSettingIDUserGroup
            ' The object is created before the lookup, so the cache is set even when no record is
            ' found, and that empty result is not queried again.
            moSettings = New DynamicObject
            If lSettingID <= 0 Then
                goGetSettings = moSettings
            Else
                rs = DataMethods.grsGetDBRecordset(Me.moClientInfo,
                                                    "*",
                                                    "tsListViewSettings",
                                                    "SettingID=" & lSettingID,
                                                    "", "",
                                                    wfEnumDataSources.wfDataSourceData)
                ' No row for the ID: the empty object stays cached and is returned.
                If rs.EOF Then
                    goGetSettings = moSettings
                Else
                    ' Fills the cached object from the tsListViewSettings recordset, so its
                    ' members reflect that table's columns for the chosen SettingID.
                    DynamicObjectTools.gbInit(moSettings, rs)
                    goGetSettings = moSettings
                End If

            End If

        End If

    End Function


    ''' <summary>
    ''' Marks lSettingID as current for the user and list view in three steps. First it clears
    ''' IsCurrent on all of the user's settings for that list. Then it sets IsCurrent only if the
    ''' setting belongs to that user. Finally it updates or inserts the user's row in
    ''' tsListViewDefaultSettings.
    ''' </summary>
    Public Shared Function gbSetSettingCurrent(oClientInfo As ClientInfo, _
                                                    ByVal sListViewName As String, _
                                                    ByVal sUserName As String, _
                                                    ByVal lSettingID As Integer _
                                                    ) As Boolean
        Dim sWhere As String

        ' One condition on list view name and user name serves both the IsCurrent reset and the
        ' default-settings lookup and update, because both tables are keyed by that pair.
        sWhere = "ListViewName=" & sListViewName.gs2Sql _
                    & " AND UserName=" & sUserName.gs2Sql

        'Aktuelle zurücksetzen
        DataMethods2.glDBUpdate(oClientInfo, _
                            "tsListViewSettings",
                            "IsCurrent=0", _
                            sWhere)

        'Aktuelle setzen
        Dim sSettingUserName As String = DataMethods.gsGetDBValue(oClientInfo,
                                                               "UserName",
                                                               "tsListViewSettings", _
                                                               "SettingID=" & lSettingID, _
                                                               "", _
                                                               wfEnumDataSources.wfDataSourceData)
        ' A setting owned by another name, such as a user-group setting, is not flagged. After the
        ' reset the user then has no IsCurrent row, while the default entry below still points to
        ' lSettingID. The value -1 matches what VB uses for True.
        If sSettingUserName = sUserName Then
            'User - Einstellung setzen
            DataMethods2.glDBUpdate(oClientInfo, _
                                "tsListViewSettings", _
                                "IsCurrent=-1", _
                                "SettingID=" & lSettingID)
        Else
            'User-Gruppen Einstellung 
            '--> nichts geändert
        End If

        'Als aktuelle merken:

        If DataMethods.gbDBExists(oClientInfo, _
                             "UserName", _
                             "tsListViewDefaultSettings", _
                             sWhere, _
                             wfEnumDataSources.wfDataSourceData) Then
            'aktualisieren
            DataMethods2.glDBUpdate(oClientInfo, _
                                "tsListViewDefaultSettings", _
                                "DefaultSettingID=" & lSettingID, _
                                sWhere)
        Else
            'hinzufügen
            DataMethods2.glDBExecute(oClientInfo, _
                    "INSERT INTO tsListViewDefaultSettings(ListViewName,UserName,DefaultSettingID)" & _
                    "VALUES(" & _
                    sListViewName.gs2Sql(200) & "," & _
                    sUserName.gs2Sql(5) & "," & _
                    lSettingID & ")")
        End If

        ' Reached after the default entry has been updated when one exists for the list view and
        ' user, or inserted otherwise. Repeated calls therefore change the existing row instead of
        ' adding another.
        gbSetSettingCurrent = True


    End Function

    Public Shared Function glCopySettings(ByVal oClientInfo As ClientInfo, _
                                ByVal lOldSettingID As Integer, _
                                ByVal sSettingDesc As String) As Integer

        'copiert alle Einstellungen aus lOldSettingID in eine neue
        'Einstellung. Rückgabewert SettingID

        Dim sSql As String
        Dim sWhere As String
        Dim sListViewName As String
        Dim lNewSettingID As Integer

        ' The same condition is used to read the source setting's list view name and to select its
        ' column rows below.
        sWhere = "SettingID=" & lOldSettingID

        'Name der Einstellungen holen
        sListViewName = DataMethods.gsGetDBValue(oClientInfo, _
                                                          "ListViewName", _
                                                          "tsListViewSettings", _
                                                          sWhere, _
                                                          "", _
                                                           wfEnumDataSources.wfDataSourceData)
        ' An empty ListViewName is treated as a missing source. The function returns 0 with a
        ' translated error in oClientInfo.oErrors, before any new ID is drawn or any row is
        ' written.
        If sListViewName = "" Then
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren der Einstellungen: Quelle nicht gefunden."))
            Return 0
        End If


        'Ist-Einstellungen anlegen:

        'Neue SettingID holen

        lNewSettingID = RecordID.glGetNextRecordID(oClientInfo, _
                    "tsListViewSettings")

        'tsListViewSettings anlegen

        sSql = "INSERT INTO tsListViewSettings(SettingID, ListViewName, UserName, SettingDesc, SettingChanged) VALUES (" & _
                lNewSettingID & "," & _
                sListViewName.gs2Sql & _
                ", " & oClientInfo.oClientProperties.sCurrentUser.gs2Sql & _
                ", " & sSettingDesc.gs2Sql & _
                ", -1)"
        ' The new setting gets SettingChanged=-1 and the caller's description. Its owner is the
        ' current user, not the source's owner, so copying a group setting gives a personal one.
        DataMethods2.glDBExecute(oClientInfo, sSql)

        'Spalteneinstellungen:
        sSql = _
                "INSERT INTO tsListViewSettingCols(SettingID,ColumnName,ShowCol,ColWidth,ColPos,ColumnDesc,ToolTip,ForceClip) " & _
                " SELECT " & lNewSettingID & ",ColumnName,ShowCol,ColWidth,ColPos,ColumnDesc,ToolTip,ForceClip " & _
                " FROM tsListViewSettingCols WHERE SettingID=" & lOldSettingID

        ' One INSERT ... SELECT copies every column row of the old setting under the new ID. It
        ' keeps visibility, width, position, description, tooltip and clipping, so the copy starts
        ' out looking the same as the source.
        DataMethods2.glDBExecute(oClientInfo, sSql)

        'Sollzustand anlegen:

        'tsListViewCols: daten bleiben unverändert
        glCopySettings = lNewSettingID


    End Function

    ''' <summary>
    ''' Liefert die SettingIDs und SettingDesc mit ; getrennt 
    ''' </summary>
    Public Sub GetSettingList(ByRef sSettingIDs As String, _
                                        ByRef sSettingDesc As String, _
                                        ByRef lSettingCount As Integer, _
                                        ByVal sDataPrefix As String)


        ' Fills two parallel lists, IDs and descriptions, that share one order and one separator.
        ' The caller splits them by position.
        Dim sUserName As String
        Dim bFirstSetting As Boolean
        Dim sSettingUser As String
        Dim sSettingTitle As String
        Dim sListViewName As String
        Dim rsSettings As FastRecordset
        Dim sWhere As String

        'Einstellungen für User User laden:
        sUserName = moClientInfo.oClientProperties.sCurrentUser
        sListViewName = Me.sSettingName

        ' The outputs are reset first. A user with no settings and no groups leaves the early Exit
        ' Sub below with empty strings and a count of 0.
        bFirstSetting = True
        lSettingCount = 0
        sSettingIDs = ""
        sSettingDesc = ""

        ' Looks up the current user's own settings for the list view named by sSettingName.
        sWhere = _
                    "ListViewName=" & sListViewName.gs2Sql & _
                    " AND UserName=" & sUserName.gs2Sql
        rsSettings = DataMethods.gfrsGetFastRecordset(Me.moClientInfo, _
                                                           "SettingID,SettingDesc", _
                                                           "tsListViewSettings", _
                                                           sWhere, _
                                                           "", "", _
                                                           wfEnumDataSources.wfDataSourceData)

        ' Only when the user has none of their own are the groups searched.
        If rsSettings.EOF Then
            'Wir haben keine User Einstellungen, daher scuhen wir die von der Usergroup
            Dim sUserGroup As String
            Dim asUserGroups() As String
            Dim lCnt As Integer
            Dim sUserGroupInitials As String

            ' Group initials come back separated by ";". An empty result means the user has no
            ' groups, and the outputs stay empty.
            sUserGroupInitials = PermissionInfos.gsGetUserGroups(Me.moClientInfo, "")
            If sUserGroupInitials = "" Then Exit Sub

            asUserGroups = Split(sUserGroupInitials, ";")
            For lCnt = 0 To UBound(asUserGroups)
                sUserGroup = asUserGroups(lCnt)

                ' A group can name a ListViewSettingUser in tsUserGroups. That user's settings for
                ' this list view stand in for the current user's own.
                sSettingUser = DataMethods.gsGetDBValue(Me.moClientInfo, _
                                                        "ListViewSettingUser", _
                                                        "tsUserGroups", _
                                                        "UserGroupInitials=" & sUserGroup.gs2Sql, _
                                                        "", _
                                                        wfEnumDataSources.wfDataSourceData)
                If sSettingUser <> "" Then
                    sWhere = _
                        "ListViewName=" & sListViewName.gs2Sql & _
                        " AND UserName=" & sSettingUser.gs2Sql
                    rsSettings = DataMethods.gfrsGetFastRecordset(Me.moClientInfo, _
                                                                  "SettingID,SettingDesc", _
                                                                  "tsListViewSettings", _
                                                                  sWhere, _
                                                                  "", "", _
                                                                  wfEnumDataSources.wfDataSourceData)
                    ' The first group, in the returned order, whose setting user has settings
                    ' wins, and later groups are not queried. If no group matches, rsSettings
                    ' stays at end of file and the loop below adds nothing.
                    If Not rsSettings.EOF Then Exit For
                End If
            Next lCnt
        End If

        ' The count is taken from RecordCount before iterating, so it covers all rows found. It
        ' stays 0 when nothing was found.
        If Not rsSettings.EOF Then lSettingCount = rsSettings.RecordCount
        Do While Not rsSettings.EOF
            If bFirstSetting Then
                bFirstSetting = False
            Else
                sSettingIDs = sSettingIDs & ";"
                sSettingDesc = sSettingDesc & ";"
            End If
            ' Example: with prefix "S" and rows (12,"Mine") and (15,""), sSettingIDs becomes
            ' "S12;S15", and sSettingDesc becomes "Mine;" followed by the translated "Angepasste
            ' Ansicht".
            sSettingIDs = sSettingIDs & sDataPrefix & rsSettings.Item(0).sValue
            sSettingTitle = rsSettings.Item(1).sValue
            ' A blank description is replaced by a translated default, so no entry in the list
            ' shows up empty.
            If sSettingTitle = "" Then sSettingTitle = Dictionary.gsTranslate(Me.moClientInfo, "Angepasste Ansicht")
            sSettingDesc = sSettingDesc & sSettingTitle
            rsSettings.MoveNext()
        Loop

    End Sub
#End Region
    '##################################################################################


    ''' <summary>
    ''' Liefert einen CSV-String der urpsrünglichen Listview.
    ''' </summary>
    Public Function sGetCSV() As String
        ' The CSV uses ";" between cells and CRLF after each record. It holds an optional "sep=;"
        ' line, one header record, and then one record per row, with all layout lines of a row
        ' placed side by side in that record.
        Dim lCount As Integer
        Dim lCount1 As Integer
        Dim lCount2 As Integer
        Dim lCol As Integer
        Dim lCntRow As Integer
        Dim lType As wfEnumAspListViewColTypes
        Dim oCol As AspListViewCol
        Dim oRow As AspListViewRow
        Dim bFirstCol As Boolean
        Dim sText As String


        Dim sCSV As New FastString

        ' gSetSettings runs before the loops below read bHidden, lLine and the column texts.
        Me.gSetSettings()


        'Spaltenüberschriften schreiben:
        If Not GeneralProperties.gbGetGeneralProperty(Me.moClientInfo, "CSVReportNoSepLine", False, 0, 0) Then
            ' The "sep=;" line tells spreadsheet software which separator to use. It is left out
            ' when the general property CSVReportNoSepLine is set.
            sCSV.bAppend("sep=;" & vbCrLf)
        End If

        bFirstCol = True
        For lCount = 0 To Me.moCols.lLineCount - 1
            For lCol = 0 To Me.moCols.lCount - 1
                oCol = Me.oCols(glGetCol(lCol))

                ' A non-printing column is hidden on the column object itself. The change outlives
                ' the export, and the row loop also skips that column through its bHidden test.
                If oCol.bNoPrint = True Then oCol.bHidden = True

                If Not oCol.bHidden And oCol.lLine = lCount Then
                    Dim sTranslatedText = oCol.sTranslatedText
                    ' A stored translated caption is used as it is. Only when it is empty is sText
                    ' translated, keeping apostrophes.
                    If sTranslatedText = "" Then
                        sTranslatedText = Dictionary.gsTranslateKeepApos(Me.moClientInfo, oCol.sText)
                    End If
                    If Not bFirstCol Then
                        sCSV.bAppend(";")
                    End If
                    sCSV.bAppend("""" & sTranslatedText & """")
                    bFirstCol = False
                End If
            Next lCol
        Next lCount

        sCSV.bAppend(vbCrLf)

        'Datenzeilen:
        For lCntRow = 0 To oRows.lCount - 1
            ' bFirstCol is reset for each row, so no row starts with a separator.
            oRow = oRows(lCntRow)
            bFirstCol = True
            ' Same loop order and visibility test as the header, so each cell lines up with its
            ' caption.
            For lCount = 0 To Me.moCols.lLineCount - 1

                For lCount1 = 0 To Me.moCols.lCount - 1
                    lCount2 = glGetCol(lCount1)
                    If Not moCols.oCol(lCount2).bHidden And moCols.oCol(lCount2).lLine = lCount Then

                        ' A row can override the column type cell by cell. wfColTypeDefault means
                        ' the column's own type applies.
                        lType = oRow.lColType(lCount2)

                        If lType = wfEnumAspListViewColTypes.wfColTypeDefault Then
                            lType = Me.moCols(lCount2).lType
                        End If

                        sText = ""
                        ' Input columns export like text. Password is mapped to button, which the
                        ' Select exports as an empty cell, so password values are never written.
                        If lType = wfEnumAspListViewColTypes.wfColTypeInput Or _
                                lType = wfEnumAspListViewColTypes.wfColTypeInputNumber Then
                            lType = wfEnumAspListViewColTypes.wfColTypeText
                        ElseIf lType = wfEnumAspListViewColTypes.wfColTypePassword Then
                            lType = wfEnumAspListViewColTypes.wfColTypeButton
                        End If

                        Select Case lType
                            Case wfEnumAspListViewColTypes.wfColTypeText, wfEnumAspListViewColTypes.wfColTypeUnknown
                                sText = oRow.sValue(lCount2)
                                ' In plain-text mode a space is put before each closing cell tag,
                                ' so text from neighbouring cells of embedded tables stays apart
                                ' once gsConvertHTML2Plain removes the markup.
                                If bCSVPlainText Then
                                    'Tabellenzeilen mit Leerzeichen trennen.
                                    sText = Replace(sText, "</td>", " </td>", False)
                                    sText = gsConvertHTML2Plain(sText)
                                End If
                            ' HTML columns export their raw markup, whatever bCSVPlainText is set
                            ' to.
                            Case wfEnumAspListViewColTypes.wfColTypeHtml
                                sText = oRow.sValue(lCount2)
                            Case wfEnumAspListViewColTypes.wfColTypeHtmlEmpty
                                sText = ""
                            Case wfEnumAspListViewColTypes.wfColTypeEntityInput
                                sText = oRow.sValue(lCount2)
                            ' Buttons, checkboxes and passwords contribute an empty quoted cell,
                            ' which keeps the column count in line with the header.
                            Case wfEnumAspListViewColTypes.wfColTypeButton, wfEnumAspListViewColTypes.wfColTypeCheckbox, wfEnumAspListViewColTypes.wfColTypePassword
                            Case wfEnumAspListViewColTypes.wfColTypeEntityCombo
                                Dim lEntityDescType As Integer
                                Dim sEntityID As String
                                Dim sEntityDesc As String

                                ' The stored value is an entity key, and the exported text is its
                                ' description. An entity named on the cell takes precedence over
                                ' the column's sEntity.
                                lEntityDescType = Me.moCols(lCount2).lEntityDescType

                                sText = oRow.sValue(lCount2)
                                sEntityID = oRow.sEntity(lCount2)

                                If sEntityID = "" Then
                                    sEntityID = Me.moCols(lCount2).sEntity
                                End If

                                ' An unset description type (0) defaults to 1.
                                If lEntityDescType = 0 Then lEntityDescType = 1

                                sEntityDesc = Entities.gsGetEntityDesc(Me.moClientInfo, sEntityID, sText, lEntityDescType)

                                ' With description type 3, a result that is only "," is exported
                                ' as empty.
                                If lEntityDescType = 3 And sEntityDesc = "," Then sEntityDesc = ""
                                sText = sEntityDesc
                            ' Progress cells have no text to export.
                            Case wfEnumAspListViewColTypes.wfColTypeProgress
                                sText = ""
                            Case wfEnumAspListViewColTypes.wfColTypeRating
                                sText = oRow.sValue(lCount2)
                            Case wfEnumAspListViewColTypes.wfColTypeFileLink
                                sText = oRow.sValue(lCount2)
                        End Select

                        If Not bFirstCol Then
                            sCSV.bAppend(";")
                        End If

                        ' Quotes inside the text are doubled, then the whole cell is quoted. For
                        ' example, He said "hi" becomes "He said ""hi""".
                        sText = Replace(sText, """", """""", True)
                        sText = """" & sText & """"

                        sCSV.bAppend(sText)
                        bFirstCol = False

                    End If
                Next lCount1
            Next lCount

            sCSV.bAppend(vbCrLf)

        Next lCntRow

        ' Returns the complete CSV text, header and data records together.
        sGetCSV = sCSV.sString

    End Function

    ''' <summary>
    ''' Gives the row limit for list views. It uses the general property MaxListViewRows first, then
    ''' the setting of the same name, then 1000 when both give 0 or when oClientInfo is Nothing.
    ''' </summary>
    Public Shared Function glMaxPageSize(oClientInfo As ClientInfo) As Integer
        'Erzeugt eine einheitliche Grenze für Listen im System.
        If Not oClientInfo Is Nothing Then
            glMaxPageSize = GeneralProperties.glGetGeneralProperty(oClientInfo, "MaxListViewRows", Nothing, 0, 0)
            If glMaxPageSize = 0 Then
                ' The setting is read only when the general property gives 0. Its text goes
                ' through glCInt before use.
                glMaxPageSize = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MaxListViewRows", ""))
            End If
        End If

        ' Covers a missing ClientInfo as well as both sources giving 0.
        If glMaxPageSize = 0 Then glMaxPageSize = 1000
    End Function

End Class

''' <summary>
''' Data holder for one list-view column: identity, captions, layout, type, entity, combo and filter
''' options. The list view reads these fields when it renders and exports.
''' </summary>
Public Class AspListViewCol

    Public sID As String
    Public sText As String '(Übersetzt)
    ''' <summary>
    ''' When set, this caption is used as it is in the CSV header, and sText is not translated.
    ''' </summary>
    Public sTranslatedText As String
    Public sSettingText As String
    Public sSettingID As String
    Public sWidth As String
    Public sCtlWidth As String
    Public sCtlHeight As String
    Public lAlign As wfEnumAligns = wfEnumAligns.wfAlignLeft
    Public sVerticalAlign As String
    Public sPaddingTop As String       'Über diese Properties wird der Text in der Spalte eingerückt! (Je nach Browserunterstützung!)
    Public sPaddingBottom As String
    Public sPaddingLeft As String
    Public sPaddingRight As String
    ''' <summary>
    ''' The column type can be overridden per cell by the row. Cells of type wfColTypeDefault fall
    ''' back to this value.
    ''' </summary>
    Public lType As wfEnumAspListViewColTypes = wfEnumAspListViewColTypes.wfColTypeText
    Public lDataType As wfEnumDataTypes = wfEnumDataTypes.wfDataTypeString 'Standard
    Public bMemoText As Boolean 'Auf True stellen, wenn mehrzeiliger Text
    Public sFormat As String
    Public bOrder As Boolean
    Public bFilter As Boolean
    Public bHidden As Boolean
    Public bTabStop As Boolean = True
    Public sContextMenuName As String
    Public bEntityContextMenu As Boolean
    Public sEntity As String
    Public sLinkCol As String
    Public sAddClause As String
    Public sUserFilter As String
    Public lEntityDescType As Integer 'Wenn Col ein(e) (mehrere) Entity(s) anzeigt: Entity=..., lEntityDescType= 1=Desc, 2=GetListDesc, 3=GetControlDesc, 4=GetMenuDesc, 5=GetAccountNo
    Public sComboSrc As String 'wfEnumAspListViewColTypes.wfColTypeCombo
    Public sComboData As String 'wfEnumAspListViewColTypes.wfColTypeCombo
    Public lLine As Integer 'Wenn Colspan>Spalte, dann ist lLine der Index der aktuellen Zeile
    Public lColSpan As Integer
    Public lMaxLength As Integer 'für Strings
    Public bClip As Boolean '(Jedenfalls if lColSpan>1) 
    Public bNoNull As Boolean
    Public bOptional As Boolean
    Public bFillEmptyText As Boolean
    ''' <summary>
    ''' During CSV export this flag also sets bHidden on the column.
    ''' </summary>
    Public bNoPrint As Boolean
    Public bHtml As Boolean
    Public bDisabled As Boolean
    Public bSpellcheck As Boolean = False
    Public bNoBr As Boolean
    Public bSmallButton As Boolean
    Public bInputButtons As Boolean = False 'Nur beim lType=number: Soll jedenfalls ein Kleines Eingabefeld mit kleinen Auf-Ab Bttons werden. 
    Public sButtonImage As String
    Public sToolTip As String
    Public sTranslatedToolTip As String
    Public sFilterFieldName As String
    Public sUserData As String
    Public sFilterEntity As String
    Public lFilterFieldSelectType As wfEnumFilterFieldSelectTypes
    Friend lRowIndex As Integer = 0 'Wird nur gebraucht falls Custimized Col verwendet wird.

    Public Sub SetDefaultButton(ByVal lType As wfEnumAspListViewButtonTypes)

        ' The parameter shadows the field, so the field is assigned through Me. The column becomes
        ' a centered, non-printing 20px button with an empty caption. Each known kind except
        ' wfButtonChoose500 sets the setting text and tooltip to the same German label, plus an
        ' image; wfButtonChoose500 sets only the image, and unknown kinds leave those fields
        ' unchanged.
        Me.lType = wfEnumAspListViewColTypes.wfColTypeButton

        sText = ""
        sTranslatedText = ""
        lAlign = wfEnumAligns.wfAlignCenter
        sWidth = "20px"
        ' Non-printing keeps button columns out of the CSV export, because export turns this flag
        ' into bHidden.
        bNoPrint = True
        Select Case lType
            Case wfEnumAspListViewButtonTypes.wfButtonDelete
                sSettingText = "Löschen"
                sButtonImage = "x"
                sToolTip = "Löschen"
            Case wfEnumAspListViewButtonTypes.wfButtonDetails
                sSettingText = "Details"
                sButtonImage = "..."
                sToolTip = "Details"
            Case wfEnumAspListViewButtonTypes.wfButtonAppointment
                sSettingText = "Termin"
                sButtonImage = "image_AppointmentNew.gif"
                sToolTip = "Termin"
            Case wfEnumAspListViewButtonTypes.wfButtonEMail
                sSettingText = "E-Mail"
                sButtonImage = "image_MailNew.gif"
                sToolTip = "E-Mail"
            Case wfEnumAspListViewButtonTypes.wfButtonSalesContact
                sSettingText = "Kontakt"
                sButtonImage = "image_SalesContactNew.gif"
                sToolTip = "Kontakt"
            Case wfEnumAspListViewButtonTypes.wfButtonTask
                sSettingText = "Aufgabe"
                sButtonImage = "image_TaskNew.gif"
                sToolTip = "Aufgabe"
            Case wfEnumAspListViewButtonTypes.wfButtonClipboard
                sSettingText = "Zwischenablage"
                sButtonImage = "image_Clipboard.gif"
                sToolTip = "Zwischenablage"
            Case wfEnumAspListViewButtonTypes.wfButtonSearch
                sSettingText = "Suche"
                sButtonImage = "image_Search.gif"
                sToolTip = "Suche"
            Case wfEnumAspListViewButtonTypes.wfButtonNew
                sSettingText = "Neu"
                sButtonImage = "image_New.gif"
                sToolTip = "Neu"
            Case wfEnumAspListViewButtonTypes.wfButtonInfo
                sSettingText = "Info"
                sButtonImage = "image_Info.gif"
                sToolTip = "Info"
            Case wfEnumAspListViewButtonTypes.wfButtonChoose
                sSettingText = "Auswahl"
                sButtonImage = "image_Choose.gif"
                sToolTip = "Auswahl"
            Case wfEnumAspListViewButtonTypes.wfButtonChoose500
                sButtonImage = "!"
            Case wfEnumAspListViewButtonTypes.wfButtonUp
                sSettingText = "Nach oben"
                sButtonImage = "image_arrow_up.gif"
                sToolTip = "Nach oben"
            Case wfEnumAspListViewButtonTypes.wfButtonDown
                sSettingText = "Nach unten"
                sButtonImage = "image_arrow_down.gif"
                sToolTip = "Nach unten"
            Case Else
        End Select
    End Sub

End Class

''' <summary>
''' Ordered collection of AspListViewCol, looked up by position or by sID. Most members create the
''' inner Collection on first use. The owning AspListView is kept only to resolve the current order
''' column.
''' </summary>
Public Class AspListViewCols
    Implements System.Collections.IEnumerable

    Dim moListView As AspListView
    ''' <summary>
    ''' Created lazily by most members, so a new instance reports 0 columns and enumerates nothing
    ''' instead of failing.
    ''' </summary>
    Dim mcolCols As Collection

    Public ReadOnly Property lCount() As Integer
        Get
            If mcolCols Is Nothing Then mcolCols = New Collection
            lCount = mcolCols.Count
        End Get
    End Property

    Public ReadOnly Property lCountVisible() As Integer
        Get
            Dim lCount As Integer
            Dim lCnt As Integer

            If mcolCols Is Nothing Then mcolCols = New Collection
            For lCnt = 0 To mcolCols.Count - 1
                If Me.oCol(lCnt).lLine = 0 AndAlso Me.oCol(lCnt).bHidden = False Then
                    lCount = lCount + 1
                End If
            Next lCnt

            lCountVisible = lCount
        End Get
    End Property

    Default Public ReadOnly Property oCol(ByVal lCol As Integer) As AspListViewCol
        Get
            If mcolCols Is Nothing Then mcolCols = New Collection
            ' The integer goes straight to the inner Collection. The loops in this class pass
            ' positions 0 to lCount-1.
            oCol = mcolCols.Item(lCol)
        End Get
    End Property

    Default Public ReadOnly Property oCol(ByVal sColID As String) As AspListViewCol
        Get
            If mcolCols Is Nothing Then mcolCols = New Collection
            ' Key lookup; this relies on the sID given as key when the column was added.
            oCol = mcolCols.Item(sColID)
        End Get
    End Property

    ''' <summary>
    ''' Linear search by sID that returns the position, or -1 when no column matches.
    ''' </summary>
    Public ReadOnly Property lCol(ByVal sColID As String) As Integer
        Get
            Dim lCnt As Integer

            For lCnt = 0 To mcolCols.Count - 1
                If Me.oCol(lCnt).sID = sColID Then
                    lCol = lCnt
                    Exit Property
                End If
            Next lCnt

            lCol = -1
        End Get
    End Property

    Public Function oAddCol(ByVal oCol As AspListViewCol) As AspListViewCol
        If mcolCols Is Nothing Then mcolCols = New Collection
        ' sID is used as the collection key, so it must be unique for the string lookups and
        ' oOrderCol to find the column.
        mcolCols.Add(oCol, oCol.sID, -1, -1)
        oAddCol = oCol
    End Function

    Public Function oAddCol(ByVal sID As String, _
                                ByVal sText As String, _
                                Optional ByVal sWidth As String = "*", _
                                Optional ByVal lDataType As wfEnumDataTypes = wfEnumDataTypes.wfDataTypeString, _
                                Optional ByVal lAlign As wfEnumAligns = wfEnumAligns.wfAlignLeft, _
                                Optional ByVal bOrder As Boolean = False, _
                                Optional ByVal bFilter As Boolean = False) As AspListViewCol
        ' Convenience overload that creates the column from the given values. Width defaults to
        ' "*", type to string and alignment to left.
        Dim oCol As AspListViewCol

        oCol = New AspListViewCol
        oCol.sID = sID
        oCol.sText = sText
        oCol.sWidth = sWidth
        oCol.lAlign = lAlign
        oCol.lDataType = lDataType
        oCol.bOrder = bOrder
        oCol.bFilter = bFilter
        If mcolCols Is Nothing Then mcolCols = New Collection
        mcolCols.Add(oCol, oCol.sID, -1, -1)
        oAddCol = oCol
    End Function

    Public ReadOnly Property oOrderCol() As AspListViewCol
        Get
            ' Returns Nothing when the list view has no order column set, or when no column has
            ' been added yet.
            If moListView.sOrderCol = "" Then Exit Property
            If mcolCols Is Nothing Then Exit Property
            oOrderCol = mcolCols.Item(moListView.sOrderCol)
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        If mcolCols Is Nothing Then mcolCols = New Collection
        GetEnumerator = mcolCols.GetEnumerator()

    End Function

    ''' <summary>
    ''' Number of layout lines: the highest lLine plus one. An empty collection, or one with only
    ''' line-0 columns, gives 1, so the export loops always run at least once.
    ''' </summary>
    Public Function lLineCount() As Integer
        Dim oCol As AspListViewCol

        For Each oCol In Me
            If oCol.lLine > lLineCount Then
                lLineCount = oCol.lLine
            End If
        Next

        lLineCount = lLineCount + 1

    End Function

    Public ReadOnly Property bHasEntityInput() As Boolean
        Get
            Dim lCount As Integer

            ' True as soon as any column is an entity input, otherwise False.
            For lCount = 0 To Me.lCount - 1
                If Me.oCol(lCount).lType = wfEnumAspListViewColTypes.wfColTypeEntityInput Then
                    bHasEntityInput = True
                    Exit Property
                End If
            Next
            bHasEntityInput = False
        End Get

    End Property

    ''' <summary>
    ''' Keeps the owning list view, which oOrderCol needs for its sOrderCol value.
    ''' </summary>
    Public Sub New(oAspListView As AspListView)
        moListView = oAspListView
    End Sub


End Class
