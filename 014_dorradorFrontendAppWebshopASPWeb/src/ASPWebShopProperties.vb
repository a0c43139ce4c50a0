' Caches one webshop's tdWebShopProperties rows in two collections keyed "ID" plus the property
' number: ShopValue text and the integer ShopValue2. gbCacheProperty preloads every row of the
' shop, while gsGetProperty fills missing entries one at a time from the database. gbSetProperty
' and gbUpdateValue2 write to the table first and then replace the cached entry.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

'
' Webshop-Modul - Properties
'

'
' ********************************************************************
' object module level variables
' ********************************************************************
'
Public Class ASPWebShopProperties

    ''' <summary>
    ''' ShopValue text per property, keyed like "ID1005". Collection.Add throws on a key that is
    ''' already present, so writes remove the old key first and gbCacheProperty starts from new
    ''' collections.
    ''' </summary>
    Private mcolValues As New Collection
    ''' <summary>
    ''' ShopValue2 per property under the same keys; a value of -1 lets gsGetProperty return memo
    ''' text instead of ShopValue.
    ''' </summary>
    Private mcolValueMemos As New Collection

''' -----------------------------------------------------------------------------
''' Get Property
''' -----------------------------------------------------------------------------
Public Function gsGetProperty(ByVal oItem As ASPWebShopItem, ByVal lPropID As wfEnumShopProperties, _
                             Optional ByRef lValue2 As Integer = Nothing, Optional ByVal bWithMemo As Boolean = False) As String
Dim psTmp As String = ""
Dim rs As Recordset

Try
    ' A missing key makes the Collection lookup throw, which sends control to the Catch that reads
    ' the row from the database.
    psTmp = gsCStr(mcolValues("ID" & lPropID))
Catch
    rs = grsGetDBRecordset(oItem.oClientInfo, "ShopValue,ShopValue2", "tdWebShopProperties", "WebShopID=" & oItem.lShopID & " AND ShopProperty=" & lPropID, nDataSource:=wfEnumDataSources.wfDataSourceData)
        ' With no row, nothing is cached and psTmp stays empty, so the next call for this property
        ' queries again.
        If Not rs.EOF Then
            psTmp = rs.Fields("ShopValue").sValue
            mcolValues.Add(psTmp, "ID" & lPropID)
            lValue2 = rs.Fields("ShopValue2").lValue
            ' gbUpdateValue2 may have cached ShopValue2 without a text entry, so the old key is
            ' removed to avoid a duplicate-key error.
            If mcolValueMemos.bItemExists("ID" & lPropID) Then mcolValueMemos.Remove("ID" & lPropID)
            mcolValueMemos.Add(lValue2, "ID" & lPropID)
        End If
End Try

' Only numbers in 1000–1999, 4000–6999 and 20000–100000 are translated, on every call; e.g. 1500
' is translated, 3000 is returned as stored.
If ((lPropID >= 1000 And lPropID <= 1999) Or (lPropID >= 4000 And lPropID <= 6999) Or (lPropID >= 20000 And lPropID <= 100000)) Then psTmp = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, psTmp, oItem.sLanguage)

Try
    ' Overwrites the caller's lValue2 from the cache; if there is no entry, the value passed in (0
    ' by default) is kept.
    lValue2 = glCInt(mcolValueMemos("ID" & lPropID))
Catch

End Try

If lValue2 = -1 And bWithMemo Then psTmp = ASPWebShopMemoRef.sGetMemoText(oItem, lPropID, oItem.sLanguage)

gsGetProperty = psTmp

End Function

''' -----------------------------------------------------------------------------
''' Get Property as Integer
''' -----------------------------------------------------------------------------
Public Function glGetProperty(ByVal oItem As ASPWebShopItem, ByVal lPropID As wfEnumShopProperties, _
                             Optional ByRef lValue2 As Integer = Nothing, Optional ByVal bWithMemo As Boolean = False) As Integer

    glGetProperty = glCInt(gsGetProperty(oItem, lPropID, lValue2, bWithMemo))
End Function

''' -----------------------------------------------------------------------------
''' Set Property (delete and insert)
''' -----------------------------------------------------------------------------
Public Function gbSetProperty(ByVal oItem As ASPWebShopItem, ByVal lPropID As wfEnumShopProperties, ByVal sPropValue As String) As Boolean
Dim sSql As String
Dim lValue2 As Integer = 0

  On Error Resume Next
  ' Carries the existing ShopValue2 across the delete and insert; it is 0 when the memo cache has
  ' no entry.
  lValue2 = glCInt(mcolValueMemos("ID" & lPropID))
  On Error GoTo 0

  glDBDelete(oItem.oClientInfo, "tdWebShopProperties", "WebShopID=" & oItem.lShopID & " AND " & _
                                "ShopProperty=" & lPropID)

  sSql = "Insert into tdWebShopProperties(WebShopID,ShopProperty,ShopValue,ShopValue2) " & _
         "Values($1$,$2$,$3$,$4$)"
  sSql = Replace(sSql, "$1$", gsCStr(oItem.lShopID), True)
  sSql = Replace(sSql, "$2$", gsCStr(lPropID), True)
  ' Values are cut to 255 characters, and the same cut value is cached below so cache and table
  ' agree.
  sSql = Replace(sSql, "$3$", gsStr2Sql(Left(sPropValue, 255)), True)
  sSql = Replace(sSql, "$4$", gsCStr(lValue2), True)

  glDBExecute(oItem.oClientInfo, sSql)

  'Cache Modification
  On Error Resume Next
        mcolValues.Remove("ID" & lPropID)
  On Error GoTo 0
  mcolValues.Add(Left(sPropValue, 255), "ID" & lPropID)

gbSetProperty = True
End Function

''' -----------------------------------------------------------------------------
''' Update only 2nd Property-Value  (Integer)
''' -----------------------------------------------------------------------------
Public Function gbUpdateValue2(ByVal oItem As ASPWebShopItem, ByVal lPropID As wfEnumShopProperties, ByRef lValue2 As Integer) As Boolean

  ' Only an existing row is changed, yet the cache below takes the new value either way.
  glDBUpdate(oItem.oClientInfo, "tdWebshopProperties", "ShopValue2=" & lValue2, "WebshopID=" & oItem.lShopID & " AND " & _
                                "ShopProperty=" & lPropID)

  'Cache Modification
  On Error Resume Next
        mcolValueMemos.Remove("ID" & lPropID)
  On Error GoTo 0
  mcolValueMemos.Add(lValue2, "ID" & lPropID)

gbUpdateValue2 = True
End Function


''' -----------------------------------------------------------------------------
''' Cache Properties
''' -----------------------------------------------------------------------------
Public Function gbCacheProperty(ByVal oItem As ASPWebShopItem) As String
Dim rs As Recordset

    rs = grsGetDBRecordset(oItem.oClientInfo, "ShopValue,ShopProperty,ShopValue2", "tdWebShopProperties", "WebShopID=" & oItem.lShopID, _
                           nDataSource:=wfEnumDataSources.wfDataSourceData)

    mcolValues = New Collection
    mcolValueMemos = New Collection

    Do While Not rs.EOF
        ' This expects at most one row per ShopProperty, since a repeated key makes Collection.Add
        ' throw.
        mcolValues.Add(rs.Fields("ShopValue").sValue, "ID" & rs.Fields("ShopProperty").sValue)
        mcolValueMemos.Add(rs.Fields("ShopValue2").sValue, "ID" & rs.Fields("ShopProperty").sValue)
        rs.MoveNext()
    Loop

    gbCacheProperty = gsCStr(True)
End Function

End Class
