' Applies saved per-setting column preferences from the tsListViewSettingCols table to the list
' view's columns. It also maintains malColPos, which maps a display position to an index in
' moCols. gSetSettings applies the stored visibility, width, caption, tooltip and clip values,
' then rebuilds the display order from the ColPos order of the saved rows, hiding and appending
' any column that has no row. glCreateSettings writes those rows, either by copying the user-group
' setting into a new one or by inserting a row for each visible column not yet stored. glGetCol
' reads malColPos, and gbSetColPos fills it directly and marks the order as manual so gSetSettings
' skips its identity reset.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys
Imports dorrador.ASPCMS
Imports System.Web.UI.WebControls
Imports dorrador.BaseGeneral

Imports dorrador.FrontendSystem
Imports dorrador.BaseGeneral.Admin.TableFramework

Partial Public Class AspListView

#Region "Settings"


  ''' <summary>
  ''' Sets the columns from the setting settings. Hidden settings win over the shown settings.
  ''' </summary>
  Public Sub gSetSettings()
    ' Optional columns start hidden, and a saved row can show them again below; detail buttons
    ' labelled "Det." get a width of at least 25.
    For Each oCol As AspListViewCol In moCols
      If oCol.bOptional Then oCol.bHidden = True
      If oCol.lType = wfEnumAspListViewColTypes.wfColTypeButton Then
        If oCol.sText = "Det." Then
          If glCInt(oCol.sWidth) < 25 Then oCol.sWidth = "25"
        End If
      End If
    Next

    ' Without a manual order, each display position maps to the same column index; the array has
    ' one spare slot, running from 0 to lCount.
    If Not mbManualColPos Then
      Dim lColPosMax As Integer = moCols.lCount
      ReDim malColPos(0 To lColPosMax)
      For l As Integer = 0 To lColPosMax - 1
        malColPos(l) = l
      Next
    End If

    Dim lSettingID = lSettingIDUserGroup
    ' With no setting for the user group, only the defaults above and the identity order apply,
    ' and neither filters nor print options are read.
    If lSettingID = 0 Then Exit Sub

    gHandleSettingFilters() 'This scenario is currently only used for the Module Start filters. And if the user was shown them once

    Dim iColMax As Integer = moCols.lCount
    If iColMax = 0 Then Exit Sub

    For Each oCol As AspListViewCol In moCols
      Dim sSearch As String
      If oCol.sSettingID <> "" Then
        ' A row may be stored under either the column ID or its setting ID, so both names are
        ' matched.
        sSearch = "SettingID=" & lSettingID & " AND (ColumnName=" & gsStr2Sql(oCol.sID) & " OR ColumnName=" & gsStr2Sql(oCol.sSettingID) & ")"
      Else
        sSearch = "SettingID=" & lSettingID & " AND ColumnName=" & gsStr2Sql(oCol.sID)
      End If
      Dim frsCol As FastRecordset = gfrsGetFastRecordset(moClientInfo, "ShowCol,ColWidth,Tooltip,UserColumnDesc,ForceClip",
                                                         "tsListViewSettingCols", sSearch, "", "", wfEnumDataSources.wfDataSourceData)
      If Not frsCol.EOF Then
        ' Optional columns were hidden above, so this branch only keeps columns hidden by their
        ' own definition; such columns ignore the stored row entirely, including its width and
        ' captions.
        If oCol.bHidden And Not oCol.bOptional Then 'Hidden settings win over the shown settings for non-optional cols (Star Rating in S&S)
          'Hidden settings win over the shown settings
        Else
          oCol.bHidden = Not frsCol(0).bValue
          oCol.sWidth = frsCol(1).sValue
          If frsCol(2).sValue <> "" Then oCol.sTranslatedToolTip = frsCol(2).sValue
          If frsCol(3).sValue <> "" Then oCol.sTranslatedText = frsCol(3).sValue
          ' ForceClip -1 forces clipping and 2 turns it off; any other value, such as the 0 that
          ' glCreateSettings writes for unclipped columns, leaves bClip unchanged.
          If frsCol(4).lValue = -1 Then
            oCol.bClip = True
          ElseIf frsCol(4).lValue = 2 Then
            oCol.bClip = False
          End If
        End If

      End If
    Next

    Dim oFTS As New FastString

    ' Collects the saved column names in ColPos order as ";A;B;C"; with the closing ";" added, the
    ' list can be searched for ";name;".
    Dim sSQL As String = "SettingID=" & lSettingID
    Dim frs As FastRecordset = gfrsGetFastRecordset(moClientInfo, "ColumnName",
                                                    "tsListViewSettingCols", sSQL, "", "ColPos", wfEnumDataSources.wfDataSourceData)
    While Not frs.EOF
      oFTS.bAppend(";")
      oFTS.bAppend(frs(0).sValue)
      frs.MoveNext()
    End While
    Dim sCols As String = oFTS.sString & ";"

    'Alle im Setting nicht Vorhandenen Cols werden ausgeblendet und am Ende gesetzt
    For Each oCol As AspListViewCol In moCols
      ' A column also counts as present when its setting ID is in the list, so it keeps its saved
      ' place instead of being hidden and moved to the end.
      If InStr(-1, sCols, ";" & oCol.sID & ";", True) < 1 Then
        If oCol.sSettingID <> "" AndAlso InStr(-1, sCols, ";" & oCol.sSettingID & ";", True) >= 1 Then
          'Dies wird sonst bei Spalten die entfernt wurden (via D&D) falsch geladen die Spalte wird dadurch noch ausgeblendet und deren Nachfolgen wurden falsch gecached
        Else
          ' sCols is refreshed after each append so that later lookups see the columns already
          ' added.
          oFTS.bAppend(";")
          oFTS.bAppend(oCol.sID)
          sCols = oFTS.sString & ";"
          oCol.bHidden = True
        End If
      End If
    Next

    ' Entries that match no column are removed so they cannot take a display slot.
    sCols = oFTS.sString
    Dim asRows() As String = Split(sCols, ";")
    Dim lUB As Integer = UBound(asRows)
    For lRowLoop As Integer = 0 To lUB
      Dim sCurrCol As String = asRows(lRowLoop)
      Dim bColFound As Boolean = False
      For lColLoop As Integer = 0 To iColMax - 1
        Dim oCol As AspListViewCol = moCols(lColLoop)
        If sCurrCol = oCol.sID OrElse ((oCol.sSettingID <> "") AndAlso (sCurrCol = oCol.sSettingID)) Then
          bColFound = True
          Exit For
        End If
      Next
      If Not bColFound Then sCols = Replace(sCols, ";" & sCurrCol & ";", ";", True)
    Next

    ' Drops the leading separator. For example, columns A, B, C with saved rows C then A give
    ' "C;A;B", with B appended and hidden, so malColPos becomes 2, 0, 1.
    If sCols <> "" Then sCols = Mid(sCols, 2)
    asRows = Split(sCols, ";")
    lUB = UBound(asRows)

    ' Grows the array when the saved list is longer than it; positions beyond the list keep their
    ' earlier values.
    If lUB > UBound(malColPos) Then ReDim malColPos(0 To lUB + 1)
    For lRowLoop As Integer = 0 To lUB
      Dim sCurrCol As String = asRows(lRowLoop)
      For lColLoop As Integer = 0 To iColMax - 1
        Dim oCol As AspListViewCol = moCols(lColLoop)
        If sCurrCol = oCol.sID OrElse ((oCol.sSettingID <> "") AndAlso (sCurrCol = oCol.sSettingID)) Then
          malColPos(lRowLoop) = lColLoop
          Exit For
        End If
      Next
    Next

    ' Print options come from goGetSettings, not from the setting rows. A page size is only taken
    ' when positive, and for each flag 1 or 2 picks one of its two states while 0 keeps the
    ' current value.
    Dim lVal As Integer = goGetSettings.lProp("PrintPageSize", 0)
    If lVal > 0 Then
      lPrintPageSize = lVal
    End If
    lVal = goGetSettings.lProp("PrintLandscape", 0)
    If lVal = 1 Then
      bPrintLandscape = False
    ElseIf lVal = 2 Then
      bPrintLandscape = True
    End If
    lVal = goGetSettings.lProp("PrintCompanyInfo", 0)
    If lVal = 1 Then
      bPrintCompanyInfo = True
    ElseIf lVal = 2 Then
      bPrintCompanyInfo = False
    End If
  End Sub

  Public Function gbSettingHidden(ByVal oCol As AspListViewCol) As Boolean
    Dim lSettingID = lSettingIDUserGroup

    ' Without a setting, a column counts as hidden when it is either hidden or optional.
    If lSettingID = 0 Then
      If oCol.bHidden Then Return True
      If oCol.bOptional Then Return True
      Return False
    End If
    Dim sSearch As String
    If oCol.sSettingID <> "" Then
      sSearch = "SettingID=" & lSettingID & " AND (ColumnName=" & gsStr2Sql(oCol.sID) & " OR ColumnName=" & gsStr2Sql(oCol.sSettingID) & ")"
    Else
      sSearch = "SettingID=" & lSettingID & " AND ColumnName=" & gsStr2Sql(oCol.sID)
    End If
    ' The default of False means that a column with no stored row reports as hidden.
    Dim bShowCol As Boolean = gbGetDBValue(moClientInfo, "ShowCol",
                                           "tsListViewSettingCols", sSearch, False, wfEnumDataSources.wfDataSourceData)
    Return Not bShowCol
  End Function

  Public Function gsSettingWidth(ByVal oCol As AspListViewCol) As String
    Dim lSettingID = lSettingIDUserGroup
    ' Without a setting the column's own width is returned; with one, a missing row yields an
    ' empty string.
    If lSettingID = 0 Then Return oCol.sWidth
    Dim sSearch As String
    If oCol.sSettingID <> "" Then
      sSearch = "SettingID=" & lSettingID & " AND (ColumnName=" & gsStr2Sql(oCol.sID) & " OR ColumnName=" & gsStr2Sql(oCol.sSettingID) & ")"
    Else
      sSearch = "SettingID=" & lSettingID & " AND ColumnName=" & gsStr2Sql(oCol.sID)
    End If
    Return gsGetDBValue(moClientInfo, "ColWidth",
                        "tsListViewSettingCols", sSearch, "", wfEnumDataSources.wfDataSourceData)
  End Function

  ''' <summary>
  ''' Checks, if Setting with lID aleady exist. If not, it will be created
  ''' </summary>
  Public Function glCreateSettings() As Integer
    ' Returns 0 when settings are off; otherwise returns the setting ID in use, whether existing
    ' or new.
    If Not bSettings Then Return 0

    Dim lNewSettingID As Integer = lSettingID
    Dim sSQL As String = ""

    Dim lColPosMax As Integer = 0
    Dim bNewSetting As Boolean = False

    ' Creates a setting row for the current user when no setting is assigned yet.
    If lNewSettingID = 0 Then
      lNewSettingID = glGetNextRecordID(moClientInfo, "tsListViewSettings")
      Dim lOrigSettingID = lSettingIDUserGroup
      sSQL = "INSERT INTO tsListViewSettings(SettingID, ListViewName, UserName) VALUES (" & lNewSettingID & "," & gsStr2Sql(sSettingName) & ", " & gsStr2Sql(moClientInfo.oClientProperties.sCurrentUser) & ")"
      glDBExecute(moClientInfo, sSQL)
      bNewSetting = True

      ' If the user-group setting already has column rows, they are copied whole, including
      ' positions and user captions, and the per-column inserts below are skipped.
      If lOrigSettingID <> 0 AndAlso gbDBExists(moClientInfo, "SettingID", "tsListViewSettingCols", "SettingID=" & lOrigSettingID, wfEnumDataSources.wfDataSourceData) Then
        sSQL = "INSERT INTO tsListViewSettingCols (SettingID, ColumnName, ShowCol, ColWidth, ColPos, ColumnDesc, UserColumnDesc, Tooltip, ForceClip) SELECT " & lNewSettingID & ", ColumnName, ShowCol, ColWidth, ColPos, ColumnDesc, UserColumnDesc, Tooltip, ForceClip " & _
          " FROM  tsListViewSettingCols WHERE SettingID=" & lOrigSettingID
        glDBExecute(moClientInfo, sSQL)
        Return lNewSettingID
      End If
    End If
    ' New rows are numbered after the highest existing ColPos, so added columns land at the end of
    ' the order; with no rows the maximum defaults to 0 and numbering starts at 1.
    lColPosMax = glGetDBValue(moClientInfo, "MAX(ColPos)",
                              "tsListViewSettingCols", "SettingID=" & lNewSettingID, 0, wfEnumDataSources.wfDataSourceData)

    Dim sColumnName As String
    Dim bShowAll As Integer
    Dim sColDesc As String
    Dim lClip As Integer

    For Each oCol As AspListViewCol In moCols
      sColumnName = oCol.sSettingID
      If sColumnName = "" Then sColumnName = oCol.sID
      ' The stored name prefers the setting ID, matching the lookups in gSetSettings. Hidden
      ' columns get no row, so gSetSettings later hides them and moves them to the end.
      If sColumnName <> "" AndAlso Not oCol.bHidden Then
        sSQL = "SettingID=" & lNewSettingID & " AND ColumnName=" & gsStr2Sql(sColumnName)
        If Not gbDBExists(moClientInfo, "SettingID",
                      "tsListViewSettingCols", sSQL, wfEnumDataSources.wfDataSourceData) Then
          If oCol.bOptional Then
            bShowAll = 0
          Else
            bShowAll = -1
          End If

          ' Columns added to an existing setting start unshown, as do optional columns; only
          ' non-optional columns in a brand-new setting are stored as shown (-1).
          If bNewSetting = False Then
            bShowAll = 0
          End If
          sColDesc = oCol.sText
          If oCol.sSettingText <> "" Then
            sColDesc = oCol.sSettingText
          End If
          lClip = 0
          If oCol.bClip Then lClip = -1
          lColPosMax += 1
          ' The description is cut to 50 characters, and ForceClip is written as -1 or 0.
          sSQL = "INSERT INTO tsListViewSettingCols (SettingID, ColumnName, ShowCol, ColWidth, ColPos, ColumnDesc, ForceClip) VALUES(" &
                  lNewSettingID & ", " & gsStr2Sql(sColumnName) & ", " & bShowAll & ", " & gsStr2Sql(oCol.sWidth) & ", " & lColPosMax & ", " & gsStr2Sql(Left(sColDesc, 50)) & ", " & lClip & ")"
          glDBExecute(moClientInfo, sSQL)
        End If
      End If
    Next

    Return lNewSettingID
  End Function
#End Region

#Region "Columns"
  ''' <summary>
  ''' Get the column based on the column position int the view.
  ''' </summary>
  Public Function glGetCol(ByVal lColPos As Integer) As Integer
    Dim lCount As Integer = moCols.lCount
    ' Makes sure malColPos covers every column by filling new slots with the identity mapping; a 0
    ' at any index is treated as unset.
    If malColPos Is Nothing Then ReDim malColPos(0)
    If malColPos.Length < moCols.lCount Then
      ReDim Preserve malColPos(lCount)
      For lLoop As Integer = 0 To lCount - 1
        If malColPos(lLoop) = 0 Then malColPos(lLoop) = lLoop
      Next
    End If

    ' Positions past the last column fall back to column 0.
    If lColPos >= lCount Then Return 0

    Return malColPos(lColPos)
  End Function

  Public Function gbSetColPos(ByVal sCols As String) As Boolean
    Dim lCount As Integer = moCols.lCount
    If malColPos Is Nothing Then ReDim malColPos(0)
    If malColPos.Length < moCols.lCount Then
      ReDim Preserve malColPos(lCount)
      For lLoop As Integer = 0 To lCount - 1
        If malColPos(lLoop) = 0 Then malColPos(lLoop) = lLoop
      Next
    End If
    Dim asCols As String() = Split(sCols, ";")
    For lLoop As Integer = 0 To asCols.Length - 1
      ' A list with more entries than columns returns False, and the entries already written stay
      ' in place.
      If lLoop >= lCount Then Return False
      malColPos(lLoop) = glCInt(asCols(lLoop))
    Next
    ' This only skips the identity reset in gSetSettings; when a setting exists, its saved order
    ' still overwrites these positions.
    mbManualColPos = True
    Return True
  End Function
#End Region

End Class
