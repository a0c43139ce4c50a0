' Caches, per web entity, a text parameter and an integer showcase value stored in
' tdWebShopEntityParams for the item's shop, keyed "ID" plus the entity number in two collections.
' The getters try the cache first and query the database only on a miss, then store the result.
' The setter rewrites the row and refreshes both caches. gbCacheParams reloads every row for a
' shop, replacing both collections.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums

Public Class ASPWebShopEntityParams
    Private mcolValues As New Collection
    Private mcolShowCases As New Collection

    Public Function gsGetParam(ByVal oItem As ASPWebShopItem, ByVal lEntity As ASPWebShopEnum.wfEnumWebEntity) As String
        Try
            ' A missing key makes the Collection lookup throw, which sends control to the Catch
            ' branch and the database read.
            gsGetParam = gsCStr(mcolValues("ID" & lEntity))
        Catch
            gsGetParam = gsGetDBValue(oItem.oClientInfo, "Param", _
                                      "tdWebShopEntityParams", _
                                      "WebShopID=" & oItem.lShopID & _
                                      " AND WebEntity=" & lEntity, "", wfEnumDataSources.wfDataSourceData)
            ' The default is stored too, so an entity with no row is not queried again.
            mcolValues.Add(gsGetParam, "ID" & lEntity)
        End Try
    End Function

    Public Function glGetShowCase(ByVal oItem As ASPWebShopItem, ByVal lEntity As ASPWebShopEnum.wfEnumWebEntity) As Integer
        Try
            glGetShowCase = glCInt(mcolShowCases("ID" & lEntity))
        Catch
            ' With no matching row the result is 0.
            glGetShowCase = glGetDBValue(oItem.oClientInfo, "ShowCase", _
                                         "tdWebShopEntityParams", _
                                         "WebShopID=" & oItem.lShopID & _
                                         " AND WebEntity=" & lEntity, 0, wfEnumDataSources.wfDataSourceData)
            mcolShowCases.Add(glGetShowCase, "ID" & lEntity)
        End Try
    End Function

    Public Function gbSetParam(ByVal oItem As ASPWebShopItem, ByVal lEntity As ASPWebShopEnum.wfEnumWebEntity, ByVal sParam As String) As Boolean
        ' The showcase defaults to 0.
        gbSetParam = gbSetParam(oItem, lEntity, sParam, 0)
    End Function

    Public Function gbSetParam(ByVal oItem As ASPWebShopItem, ByVal lEntity As ASPWebShopEnum.wfEnumWebEntity, ByVal sParam As String, ByVal lShowCase As Integer) As Boolean
        ' Deleting first keeps at most one row per shop and entity. An empty parameter with
        ' showcase 0 just clears the row.
        glDBDelete(oItem.oClientInfo, "tdWebShopEntityParams", "WebShopID=" & oItem.lShopID & " AND WebEntity=" & lEntity)
        If sParam <> "" Or lShowCase > 0 Then
            Dim sSQL As String
            sSQL = "Insert into tdWebShopEntityParams(WebShopID,WebEntity,Param,ShowCase) Values($1$,$2$,'$3$',$4$)"
            sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID), True)
            sSQL = Replace(sSQL, "$2$", gsCStr(lEntity), True)
            ' Single quotes are doubled so the text stays inside its SQL literal.
            sSQL = Replace(sSQL, "$3$", Strings.Replace(sParam, "'", "''"), True)
            sSQL = Replace(sSQL, "$4$", lShowCase, True)
            glDBExecute(oItem.oClientInfo, sSQL)
        End If
        ' Remove raises an error for an absent key; this ignores it.
        On Error Resume Next
        mcolValues.Remove("ID" & lEntity)
        mcolShowCases.Remove("ID" & lEntity)
        On Error GoTo 0
        ' The caches are updated even when nothing was inserted, so the getters then return "" and
        ' 0.
        mcolValues.Add(sParam, "ID" & lEntity)
        mcolShowCases.Add(lShowCase, "ID" & lEntity)
        gbSetParam = True
    End Function

    Public Function gbCacheParams(ByVal oItem As ASPWebShopItem) As String
        Dim rs As Recordset

        rs = grsGetDBRecordset(oItem.oClientInfo, "WebEntity,Param,ShowCase", "tdWebShopEntityParams", "WebShopID=" & oItem.lShopID, "", "", wfEnumDataSources.wfDataSourceData)
        mcolValues = New Collection
        mcolShowCases = New Collection
        Do Until rs.EOF
            mcolValues.Add(CStr(rs.Fields("Param").Value), "ID" & rs.Fields("WebEntity").sValue)
            ' ShowCase is cached as a string; glGetShowCase converts it back with glCInt.
            mcolShowCases.Add(CStr(rs.Fields("ShowCase").Value), "ID" & rs.Fields("WebEntity").sValue)
            rs.MoveNext()
        Loop
        gbCacheParams = gsCStr(True)
    End Function
End Class
