' Holds one content entry of a web shop's product detail layout, keyed by shop, type, column, row
' and content ID, and moves it between the public fields and the table named by the shop item's
' sProductDetailContentTable. gbSetInfo loads one row, then derives lEntity from "$N$" markers in
' the content, and uses that entity to fetch the shop property text and the per-language image
' paths. gbSetInfo2 fills only the row fields from a recordset the caller already positioned.
' gbSaveInfo rewrites the row by deleting and then inserting it, while gSavePropText, gSaveImage
' and gSaveParam write the derived data back, each keyed by lEntity. So lEntity must be set before
' any text, image or parameter call, and the entity-to-property mapping in gSetPropText and
' gSavePropText must stay identical for a saved text to be read back.
Partial Public Class ASPShopConfigInfo

  ''' <summary>
  ''' Part of the five-column row key; gbSaveInfo and the delete methods filter on this field, not
  ''' on the shop item's lShopID.
  ''' </summary>
  Public lShopID As Integer

  ''' <summary>
  ''' Stored in and filtered on the Type column; gbDeleteAllTypeInfo removes every row sharing this
  ''' value and lShopID.
  ''' </summary>
  Public lType As ASPWebShopEnum.wfEnumEntityType

  Public lColumn As Integer

  Public lRow As Integer

  Public lContentID As Integer

  Public sContent As String

  Public sTagColumn As String

  Public sTagRow As String

  ''' <summary>
  ''' Written to the database as CShort of the Boolean, so True is stored as -1 and False as 0.
  ''' </summary>
  Public bNewColumn As Boolean

  Public bNewRow As Boolean

  ''' <summary>
  ''' Derived by mSetWebEntity from the content markers, not stored in the row; it selects the
  ''' property number, the image type and the entity parameters.
  ''' </summary>
  Public lEntity As ASPWebShopEnum.wfEnumWebEntity

  ''' <summary>
  ''' Filled by gSetPropText from the shop property of the entity and written back by gSavePropText.
  ''' </summary>
  Public sText As String

  ''' <summary>
  ''' A single description shared by all languages; gSetImage keeps the last non-empty one it reads,
  ''' and gSaveImage writes it for every language.
  ''' </summary>
  Public sImageDesc As String

  ''' <summary>
  ''' Image paths per language, keyed "Language" &amp; language code; created lazily by the setter
  ''' and replaced wholesale by the load methods.
  ''' </summary>
  Private mcolImagePath As Sys.Tools.Collection
  Default Public Property sImagePath(ByVal sLanguage As String) As String
    
    Get
      ' Any lookup error, such as a missing key or a collection not yet created, is ignored, so
      ' the getter then returns Nothing instead of throwing.
      On Error Resume Next
      sImagePath = mcolImagePath("Language" & sLanguage)
      On Error GoTo 0
    End Get
    Set(value As String)
      On Error Resume Next
      If mcolImagePath Is Nothing Then mcolImagePath = New Sys.Tools.Collection
      ' Removing first makes Add a replace, because a key may occur only once in the collection;
      ' the error from removing a key that is not there is swallowed.
      mcolImagePath.Remove("Language" & sLanguage)
      mcolImagePath.Add(value, "Language" & sLanguage)
      On Error GoTo 0
    End Set
  End Property

  Public sParam As String

  ''' <summary>
  ''' Read and written only through the entity parameter store, together with sParam.
  ''' </summary>
  Public lShowCase As Integer

  ''' <summary>
  ''' True only after a load found a row; both load methods return it.
  ''' </summary>
  Public bValidInfo As Boolean

  '''''''''''''''''''''''''''''''''''''''''''''
  ' Description:
  '  Set the content info
  ' Parameters:
  '  oShopItem ASPWebShopItem
  '  lEntityType Integer
  '  lRowID Integer
  '  lColumnID Integer
  '  lContentID Integer
  ' Returnvalue:
  '
  ' Date created: 04.02.05
  ''''''''''''''''''''''''''''''''''''''''''''''''
  Public Function gbSetInfo(ByVal oShopItem As ASPWebShopItem, ByVal lEntityType As ASPWebShopEnum.wfEnumEntityType, _
                ByVal lRowID As Integer, ByVal lColumnID As Integer, _
                ByVal lContentID As Integer) As Boolean
    ' Only the first row returned is used; the five "$n$" placeholders are distinct, so replacing
    ' them in any order gives the same SQL, and CompareMethod.Text makes the match
    ' case-insensitive.
    Dim rs As Sys.Data.Recordset
    Dim strSQL As String

    strSQL = "SELECT * from " & oShopItem.sProductDetailContentTable & " where WebshopID=$1$ and Type=$2$ and ColumnID=$3$ AND RowID=$4$ AND ContentID=$5$"
    strSQL = Strings.Replace(strSQL, "$1$", CStr(oShopItem.lShopID), , , CompareMethod.Text)
    strSQL = Strings.Replace(strSQL, "$2$", CStr(lEntityType), , , CompareMethod.Text)
    strSQL = Strings.Replace(strSQL, "$3$", CStr(lColumnID), , , CompareMethod.Text)
    strSQL = Strings.Replace(strSQL, "$4$", CStr(lRowID), , , CompareMethod.Text)
    strSQL = Strings.Replace(strSQL, "$5$", CStr(lContentID), , , CompareMethod.Text)


    ' The shop ID in the filter comes from the shop item, while the key fields below are then
    ' taken from the row itself.
    rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oShopItem.oClientInfo, strSQL)
    If rs.EOF = False Then
      Me.lShopID = rs("WebShopID").lValue
      Me.lType = rs("Type").lValue
      Me.lColumn = rs("ColumnID").lValue
      Me.lRow = rs("RowID").lValue
      Me.lContentID = rs("ContentID").lValue
      Me.sContent = rs("Content").sValue
      Me.sTagColumn = rs("ColumnTags").sValue
      Me.sTagRow = rs("RowTags").sValue
      Me.bNewColumn = rs("NewColumn").bValue
      Me.bNewRow = rs("NewRow").bValue
      Me.bValidInfo = True

      ' Reset to wfWebEntityNo first so that content without any known marker leaves no entity
      ' from an earlier load.
      Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
      ' Order matters: gSetPropText and gSetImage both choose their lookup from lEntity, so the
      ' entity must be derived before either runs.
      mSetWebEntity(oShopItem)
      gSetPropText(oShopItem)
      gSetImage(oShopItem)
    Else
      ' With no row, every field is cleared and the image collection emptied, so stale data from
      ' an earlier load cannot remain.
      Me.lShopID = 0
      Me.lType = 0
      Me.lColumn = 0
      Me.lRow = 0
      Me.lContentID = 0
      Me.sContent = ""
      Me.sTagColumn = ""
      Me.sTagRow = ""
      Me.bNewColumn = False
      Me.bNewRow = False
      Me.bValidInfo = False
      Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
      Me.sText = ""
      Me.sImageDesc = ""
      mcolImagePath = New Sys.Tools.Collection
    End If
    gbSetInfo = Me.bValidInfo
  End Function


  Public Function gbSetInfo2(ByVal oShopItem As ASPWebShopItem, ByVal rsData As Sys.Data.Recordset) As Boolean
    ' Reads the current row of the caller's recordset without moving it; the caller owns
    ' positioning and closing the recordset.
    If rsData.EOF = False Then
      Me.lShopID = rsData("WebShopID").lValue
      Me.lType = rsData("Type").lValue
      Me.lColumn = rsData("ColumnID").lValue
      Me.lRow = rsData("RowID").lValue
      Me.lContentID = rsData("ContentID").lValue
      Me.sContent = rsData("Content").sValue
      Me.sTagColumn = rsData("ColumnTags").sValue
      Me.sTagRow = rsData("RowTags").sValue
      Me.bNewColumn = rsData("NewColumn").bValue
      Me.bNewRow = rsData("NewRow").bValue
      Me.bValidInfo = True

      ' Unlike gbSetInfo, no entity, text or image is derived here; they are cleared, so lEntity
      ' stays wfWebEntityNo until set in some other way.
      Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
      Me.sText = ""
      Me.sImageDesc = ""
      mcolImagePath = New Sys.Tools.Collection
    Else
      Me.lShopID = 0
      Me.lType = 0
      Me.lColumn = 0
      Me.lRow = 0
      Me.lContentID = 0
      Me.sContent = ""
      Me.sTagColumn = ""
      Me.sTagRow = ""
      Me.bNewColumn = False
      Me.bNewRow = False
      Me.bValidInfo = False
      Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
      Me.sText = ""
      Me.sImageDesc = ""
      mcolImagePath = New Sys.Tools.Collection
    End If
    gbSetInfo2 = Me.bValidInfo
  End Function


  ' ''''''''''''''''''''''''''''''''''''''''''''''''
  ' Description:
  '  Save the Config info
  ' Parameters:
  '  oShopItem ASPWebShopItem
  ' Returnvalue:
  '
  ' Date created: 04.02.05
  ''''''''''''''''''''''''''''''''''''''''''''''''''
  Function gbSaveInfo(ByVal oShopItem As ASPWebShopItem) As Boolean
    Dim strSQL As String

    ' The row is saved by deleting any row with the same five key values and then inserting it
    ' again, giving at most one row per key.
    strSQL = "WebshopID=$1$ and Type=$2$ and ColumnID=$3$ AND RowID=$4$ AND ContentID=$5$"
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lShopID), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$2$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lType), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lColumn), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$4$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lRow), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$5$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lContentID), True)
    Sys.Data.DataMethods2.glDBDelete(oShopItem.oClientInfo, oShopItem.sProductDetailContentTable, strSQL)

    ' "$-1$" never matches inside "$-10$", because there "1" is followed by "0", not by "$"; so
    ' replacing $-1$ before $-10$ leaves the latter intact.
    strSQL = "INSERT INTO " & oShopItem.sProductDetailContentTable & " (WebShopID,Type,ColumnID,RowID,ContentID,Content,ColumnTags,RowTags,NewColumn,NewRow) VALUES($-1$,$-2$,$-3$,$-4$,$-5$,'$-6$','$-7$','$-8$',$-9$,$-10$)"
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-1$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lShopID), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-2$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lType), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-3$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lColumn), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-4$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lRow), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-5$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lContentID), True)
    ' The three text columns sit inside single quotes in the template, so each apostrophe is
    ' doubled, e.g. O'Neil becomes O''Neil.
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-6$", Replace(Me.sContent, "'", "''"), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-7$", Replace(Me.sTagColumn, "'", "''"), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-8$", Replace(Me.sTagRow, "'", "''"), True)
    ' CShort(True) is -1 in Visual Basic, so a set flag is inserted as -1 and a cleared one as 0.
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-9$", Sys.Tools.DataTypeFunctions.gsCStr(CShort(Me.bNewColumn)), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$-10$", Sys.Tools.DataTypeFunctions.gsCStr(CShort(Me.bNewRow)), True)
    Sys.Data.DataMethods2.glDBExecute(oShopItem.oClientInfo, strSQL)

    ' The result is True whatever the delete and insert calls did.
    gbSaveInfo = True
  End Function

  'Delete the Info
  Function gbDeleteInfo(ByVal oShopItem As ASPWebShopItem) As Boolean
    Dim strSQL As String

    ' The same five-field filter as in gbSaveInfo, built from this object's fields, so it removes
    ' only this entry; the method always returns True.
    strSQL = "WebshopID=$1$ and Type=$2$ and ColumnID=$3$ AND RowID=$4$ AND ContentID=$5$"
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lShopID), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$2$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lType), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lColumn), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$4$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lRow), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$5$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lContentID), True)
    Sys.Data.DataMethods2.glDBDelete(oShopItem.oClientInfo, oShopItem.sProductDetailContentTable, strSQL)

    gbDeleteInfo = True
  End Function


  'Delete all infos of the type
  Function gbDeleteAllTypeInfo(ByVal oShopItem As ASPWebShopItem) As Boolean
    Dim strSQL As String

    ' Only shop and type are filtered, so every column, row and content entry of that type in the
    ' shop is removed; always returns True.
    strSQL = "WebshopID=$1$ and Type=$2$"
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lShopID), True)
    strSQL = Sys.Tools.StringFunctions.Replace(strSQL, "$2$", Sys.Tools.DataTypeFunctions.gsCStr(Me.lType), True)
    Sys.Data.DataMethods2.glDBDelete(oShopItem.oClientInfo, oShopItem.sProductDetailContentTable, strSQL)

    gbDeleteAllTypeInfo = True
  End Function


  ''' <summary>
  ''' Each test below assigns independently, so when the content holds several markers the last
  ''' matching test wins; e.g. content with "$1$" and "$2$" ends as wfWebEntityShoppingCart.
  ''' </summary>
  Private Sub mSetWebEntity(ByVal oShopItem As ASPWebShopItem)
    Dim i As Integer

    Try
      ' The surrounding "$" signs keep numbers apart: "$1$" is not found inside "$11$" or
      ' "$1003$".
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 1 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHome
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 2 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShoppingCart
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 3 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityAGB
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 53 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityWRR
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 4 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityProductgroups
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 5 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLogo
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 6 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNews
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 7 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityContact
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 8 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 10 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHotTopic
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 25 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHelp
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 9 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLanguages
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 42 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLanguagesHorizontal
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 54 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityCartInfoProductCombo
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 55 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityCartInfoSum

      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 27 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShowDetail
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 26 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityInfo
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 28 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityJobs
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 29 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMess
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 30 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityPress
      If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & 31 & "$", True) Then Me.lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySearchPage

      ' Numbered entities are set straight from the marker value: "$13$" gives lEntity 13, with no
      ' named enum member involved.
      For i = 0 To 4
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (11 + i) & "$", True) Then Me.lEntity = 11 + i
      Next

      ' The value 15 is tested by both this loop and the previous one; either way lEntity becomes
      ' 15.
      For i = 0 To 4
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (15 + i) & "$", True) Then Me.lEntity = 15 + i
      Next

      For i = 0 To 8
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (32 + i) & "$", True) Then Me.lEntity = 32 + i
      Next

      ' Four blocks of sixteen numbered markers, 1000-1015, 2000-2015, 3000-3015 and 4000-4015,
      ' checked last so they override any earlier match; e.g. "$2004$" gives 2004.
      For i = 1000 To 1015
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (i) & "$", True) Then Me.lEntity = i
      Next
      For i = 2000 To 2015
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (i) & "$", True) Then Me.lEntity = i
      Next

      For i = 3000 To 3015
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (i) & "$", True) Then Me.lEntity = i
      Next

      For i = 4000 To 4015
        If Sys.Tools.StringFunctions.InStr(1, sContent, "$" & (i) & "$", True) Then Me.lEntity = i
      Next

    Catch ex As Exception
      oShopItem.oClientInfo.LogSysEvent("mSetWebEntity " & ex.Message)
    End Try
  End Sub


  Sub gSetPropText(ByVal oShopItem As ASPWebShopItem)
    Dim lProp As ASPWebShopEnum.wfEnumShopProperties
    Try
      ' 0 means no property for this entity; it then clears sText rather than reading a property.
      lProp = 0
      ' This mapping must match the one in gSavePropText, or text saved for an entity would be
      ' read from a different property.
      Select Case Me.lEntity
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLogo
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLogo
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHome
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHome
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShoppingCart
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBasket
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityAGB
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAGB
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityWRR
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextWRR
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNews
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextNews
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityContact
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextContact
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHelp
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHelp
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityInfo
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextInfo
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextService
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink1
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink1
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink2
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink2
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink3
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink3
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink4
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink4
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink5
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink5

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink6
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink6
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink7
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink7
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink8
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink8
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink9
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink9

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHotTopic
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHotTopic

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityFeedBack
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextFeedback
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShowDetail
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextShowDetail
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityJobs
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextJobs
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMess
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMess
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityPress
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextPress
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild1
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild1
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild2
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild2
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild3
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild3
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild4
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild4
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild5
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild5

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild6
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild6
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild7
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild7
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild8
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild8
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild9
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild9
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild10
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild10

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySearchPage
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchPage
      End Select

      ' The numbered blocks map by fixed offset and are checked after the Select, so they decide
      ' the result: entity 1000-1015 becomes property 4000-4015, 2000 block 5000, 3000 block 6000,
      ' 4000 block 7000, 5000 block 8000; e.g. entity 2004 reads property 5004.
      If Me.lEntity >= 1000 And Me.lEntity <= 1015 Then
        lProp = 4000 + Me.lEntity - 1000
      End If
      If Me.lEntity >= 2000 And Me.lEntity <= 2015 Then
        lProp = 5000 + Me.lEntity - 2000
      End If
      If Me.lEntity >= 3000 And Me.lEntity <= 3015 Then
        lProp = 6000 + Me.lEntity - 3000
      End If
      If Me.lEntity >= 4000 And Me.lEntity <= 4015 Then
        lProp = 7000 + Me.lEntity - 4000
      End If

      If Me.lEntity >= 5000 And Me.lEntity <= 5015 Then
        lProp = 8000 + Me.lEntity - 5000
      End If

      If lProp <> 0 Then
        ' Reads the property with the fixed arguments 0 and False for the entity's property
        ' number.
        Me.sText = oShopItem.oProp.gsGetProperty(oShopItem, lProp, 0, False)
      Else
        Me.sText = ""
      End If
    Catch ex As Exception
      ' The logged name differs from the method name; errors are logged, and sText may keep its
      ' earlier value.
      oShopItem.oClientInfo.LogSysEvent("mSetPropText " & ex.Message)
    End Try
  End Sub

  Sub gSaveParam(ByVal oShopItem As ASPWebShopItem)
    ' Stores the parameter string and show case under the current lEntity, so lEntity must already
    ' be derived.
    oShopItem.oEntityParams.gbSetParam(oShopItem, Me.lEntity, Me.sParam, Me.lShowCase)
  End Sub

  Sub gSetParam(ByVal oShopItem As ASPWebShopItem)
    ' Reads both values back under the same lEntity key that gSaveParam wrote them to.
    Me.sParam = oShopItem.oEntityParams.gsGetParam(oShopItem, Me.lEntity)
    Me.lShowCase = oShopItem.oEntityParams.glGetShowCase(oShopItem, Me.lEntity)
  End Sub

  'Save the PropText
  Sub gSavePropText(ByVal oShopItem As ASPWebShopItem)
    Dim lProp As ASPWebShopEnum.wfEnumShopProperties
    Try
      ' When no property is mapped nothing is written, whereas the reading counterpart clears
      ' sText in that case.
      lProp = 0
      Select Case Me.lEntity
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLogo
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLogo
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHome
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHome
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShoppingCart
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBasket
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityAGB
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAGB
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityWRR
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextWRR
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNews
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextNews
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityContact
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextContact
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHelp
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHelp
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityInfo
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextInfo
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextService
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink1
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink1
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink2
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink2
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink3
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink3
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink4
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink4
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink5
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink5

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink6
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink6
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink7
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink7
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink8
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink8
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink9
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLink9

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHotTopic
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextHotTopic

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityFeedBack
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextFeedback
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShowDetail
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextShowDetail
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityJobs
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextJobs
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMess
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMess
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityPress
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextPress

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild1
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild1
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild2
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild2
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild3
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild3
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild4
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild4
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild5
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild5
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild6
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild6
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild7
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild7
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild8
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild8
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild9
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild9
        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild10
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBild10

        Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySearchPage
          lProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchPage
      End Select
      ' Same offsets as in gSetPropText, e.g. entity 3010 writes property 6010; the two blocks
      ' must stay identical.
      If Me.lEntity >= 1000 And Me.lEntity <= 1015 Then
        lProp = 4000 + Me.lEntity - 1000
      End If
      If Me.lEntity >= 2000 And Me.lEntity <= 2015 Then
        lProp = 5000 + Me.lEntity - 2000
      End If
      If Me.lEntity >= 3000 And Me.lEntity <= 3015 Then
        lProp = 6000 + Me.lEntity - 3000
      End If
      If Me.lEntity >= 4000 And Me.lEntity <= 4015 Then
        lProp = 7000 + Me.lEntity - 4000
      End If

      If Me.lEntity >= 5000 And Me.lEntity <= 5015 Then
        lProp = 8000 + Me.lEntity - 5000
      End If

      If lProp <> 0 Then
        ' The property write result is discarded; any failure shows only through an exception,
        ' which is logged below.
        Call oShopItem.oProp.gbSetProperty(oShopItem, lProp, Me.sText)
      End If
    Catch ex As Exception
      oShopItem.oClientInfo.LogSysEvent("mSavePropText " & ex.Message)
    End Try
  End Sub


  ''''''''''''''''''''''''''''''''''''''''''''''''
  ' Description:
  '  Save the Image
  ' Parameters:
  '  oShopItem As ASPWebShopItem
  ' Returnvalue:
  '
  ' Date created: 03.03.05
  ''''''''''''''''''''''''''''''''''''''''''''''''''
  ''' <summary>
  ''' The image type of the entry's entity; 0 when the entity has no image.
  ''' </summary>
  Private Function mlGetImageType() As ASPWebShopEnum.wfEnumImageType
    ' The numbered blocks use offsets one thousand higher than the property mapping: entity
    ' 1000-1015 gives image type 5000-5015 through 5000 block 9000; e.g. entity 2003 gives image
    ' type 6003, while its property is 5003.
    Dim ImgType As ASPWebShopEnum.wfEnumImageType
    ImgType = 0
    Select Case Me.lEntity
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLogo
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLogo
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHome
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeHome
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShoppingCart
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBasket
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityAGB
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeAGB
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityWRR
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeWRR
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNews
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeNews
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityContact
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeContact
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHelp
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeHelp
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityInfo
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeInfo
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink1
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink1
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink2
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink2
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink3
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink3
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink4
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink4
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink5
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink5
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink6
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink6
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink7
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink7
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink8
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink8
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityLink9
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeLink9

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHotTopic
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeHotTopic

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityFeedBack
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeFeedback

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild1
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild1
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild2
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild2
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild3
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild3
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild4
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild4
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild5
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild5

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild6
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild6
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild7
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild7
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild8
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild8
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild9
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild9
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityBild10
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeBild10

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityShowDetail
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeShowDetail
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityJobs
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeJobs
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMess
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeMess
      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntityPress
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypePress

      Case ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySearchPage
        ImgType = ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPage
    End Select
    If Me.lEntity >= 1000 And Me.lEntity <= 1015 Then
      ImgType = 5000 + Me.lEntity - 1000
    End If
    If Me.lEntity >= 2000 And Me.lEntity <= 2015 Then
      ImgType = 6000 + Me.lEntity - 2000
    End If
    If Me.lEntity >= 3000 And Me.lEntity <= 3015 Then
      ImgType = 7000 + Me.lEntity - 3000
    End If
    If Me.lEntity >= 4000 And Me.lEntity <= 4015 Then
      ImgType = 8000 + Me.lEntity - 4000
    End If
    If Me.lEntity >= 5000 And Me.lEntity <= 5015 Then
      ImgType = 9000 + Me.lEntity - 5000
    End If
    Return ImgType
  End Function

  ''' <summary>
  ''' Reads the image path and description of every language (the counterpart of gSaveImage).
  ''' </summary>
  Sub gSetImage(ByVal oShopItem As ASPWebShopItem)
    ' The collection is replaced first so languages no longer listed cannot keep old paths; there
    ' is no error handling here, so failures reach the caller.
    Dim ImgType As ASPWebShopEnum.wfEnumImageType = mlGetImageType()
    Dim asInfo() As String
    mcolImagePath = New Sys.Tools.Collection
    For Each LangEntity As Object In oShopItem.colLanguages
      ' The image info is split on ";" as path then description; a string without ";" yields only
      ' the path and leaves sImageDesc unchanged.
      asInfo = Split(oShopItem.oImageRef.gsGetImageInfo(oShopItem, ImgType, True, CStr(LangEntity)), ";")
      Me.sImagePath(CStr(LangEntity)) = asInfo(0)
      ' Because sImageDesc is shared, the last language with a non-empty description wins, e.g.
      ' "de" giving "Logo" then "en" giving "" keeps "Logo".
      If UBound(asInfo) > 0 AndAlso asInfo(1) <> "" Then Me.sImageDesc = asInfo(1)
    Next
  End Sub

  ''' <summary>
  ''' Writes each language's path together with the one shared description under the entity's image
  ''' type; a language with no stored path passes Nothing from the getter.
  ''' </summary>
  Sub gSaveImage(ByVal oShopItem As ASPWebShopItem)
    Dim LangEntity As Object
    Dim ImgType As ASPWebShopEnum.wfEnumImageType = mlGetImageType()
    Try
      ' The loop is inside the Try, so the first failing language stops the remaining ones from
      ' being saved, and the error is only logged.
      For Each LangEntity In oShopItem.colLanguages
        oShopItem.oImageRef.gbSetImage(oShopItem, Me.sImagePath(LangEntity), _
                                       Me.sImageDesc, ImgType, CStr(LangEntity))
      Next
    Catch ex As Exception
      oShopItem.oClientInfo.LogSysEvent("mSaveImage " & ex.Message)
    End Try
  End Sub

End Class
