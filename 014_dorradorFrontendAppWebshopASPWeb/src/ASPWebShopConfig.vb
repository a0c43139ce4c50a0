' Keeps a web shop's online flag and name in step across the shop table, the marketplace table and
' the general property store, and checks whether a shop name is free for this shop. Setting the
' shop online clears the flag on every shop before writing this one's, so at most one shop stays
' online. Setting the name writes the marketplace row for the current database, then the
' WebShopName property that gsGetShopName reads back.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods

Public Class ASPWebShopConfig
	Public Shared Function gbSetShopOnline(ByVal oItem As ASPWebShopItem, _
	ByVal bOnline As Boolean) As Boolean
		
		Dim sSQL As String
		sSQL = "Select * from tdWebShop Where WebShopID=$1"
		sSQL = Replace(sSQL, "$1", gsCStr(oItem.lShopID))
		
		'reset all online flags
		glDBUpdate(oItem.oClientInfo, "tdWebShop", "IsOnline=0", "")
		Dim sWebShopOnline As String
		
		' After the reset an existing row reads 0, so "1" here comes only from the default,
		' meaning no row exists yet for this shop.
		sWebShopOnline = gsCStr(glGetDBValue(oItem.oClientInfo, "IsOnline", "tdWebShop", "WebShopID=" & oItem.lShopID, "1"))
		If sWebShopOnline = "1" Then
			sSQL = "insert into tdWebShop(WebShopID, IsOnline) Values($1,$2)"
			sSQL = Replace(sSQL, "$1", gsCStr(oItem.lShopID))
			' CShort(True) is -1, so an online shop stores IsOnline = -1 and an offline one stores
			' 0.
			sSQL = Replace(sSQL, "$2", gsCStr(CShort(bOnline)))
			glDBExecute(oItem.oClientInfo, sSQL)
		Else
			glDBUpdate(oItem.oClientInfo, "tdWebShop", "IsOnline=" & CShort(bOnline), "WebShopID=" & oItem.lShopID)
		End If
		
		gbSetShopOnline = True
		
	End Function
	
	Public Shared Function gbSetShopName(ByVal oItem As ASPWebShopItem, ByVal sName As String, ByVal sRootPath As String) As Boolean
		Dim sQuery As String
		Dim lMarketPlaceID As Integer
		Dim sOldShopName As String
		
		sOldShopName = gsGetShopName(oItem)
		' The marketplace row is matched on both shop ID and current database name, so the same
		' shop ID in another database is left alone.
		lMarketPlaceID = glGetDBValue(oItem.oClientInfo, "MarketShopID", "tsMarketPlace", "ShopID=" & oItem.lShopID & " AND DatabaseName='" & oItem.oClientInfo.oClientProperties.sCurrentDatabase & "'")
		
		If lMarketPlaceID > - 1 Then
			' An empty name falls back to the current database name in the marketplace table,
			' while the general property below still gets the empty string.
			glDBUpdate(oItem.oClientInfo, "tsMarketPlace", "ShopName=" & IIf(sName = "", gsStr2Sql(oItem.oClientInfo.oClientProperties.sCurrentDatabase), gsStr2Sql(sName)), "ShopID=" & oItem.lShopID & " AND DatabaseName='" & oItem.oClientInfo.oClientProperties.sCurrentDatabase & "'")
		Else
			lMarketPlaceID = glGetNextRecordID(oItem.oClientInfo, "tsMarketPlace")
			sQuery = "INSERT tsMarketPlace(TakePart,MarketShopID,ShopName, ShopDesc, ShopID,DatabaseName, Category) Values(0,$1$,'$2$','$3$',$4$,'$5$','$6$')"
			sQuery = Replace(sQuery, "$1$", lMarketPlaceID)
			sQuery = Replace(sQuery, "$2$", Replace(sName, "'", "''"))
			sQuery = Replace(sQuery, "$3$", "")
			sQuery = Replace(sQuery, "$4$", oItem.lShopID)
			sQuery = Replace(sQuery, "$5$", oItem.oClientInfo.oClientProperties.sCurrentDatabase)
			sQuery = Replace(sQuery, "$6$", "")
			' Any matching rows are deleted before the insert, so the shop ends up with a single
			' marketplace row.
			glDBDelete(oItem.oClientInfo, "tsMarketPlace", "ShopID=" & oItem.lShopID & " AND Databasename='" & oItem.oClientInfo.oClientProperties.sCurrentDatabase & "'")
			glDBExecute(oItem.oClientInfo, sQuery)
		End If
		
		gbSetGeneralProperty(oItem.oClientInfo, "WebShopName", sName)
		
		gbSetShopName = True
		
	End Function
	
	Public Shared Function glGetShopOnline(ByVal oItem As ASPWebShopItem) As Integer
		Dim sRes As String
		sRes = gsCStr(glGetDBValue(oItem.oClientInfo, "IsOnline", "tdWebShop", "WebShopID=" & oItem.lShopID, "0"))
		' An online shop returns -1, not 1, because the setter stores CShort(True).
		glGetShopOnline = CInt(sRes)
	End Function
	
	Public Shared Function gsGetShopName(ByVal oItem As ASPWebShopItem) As String
		Dim sRes As String
		sRes = gsGetGeneralProperty(oItem.oClientInfo, "WebShopName", "")
		gsGetShopName = sRes
	End Function
	
	Public Shared Function gbCheckFolder(ByVal oItem As ASPWebShopItem, ByVal sRootPath As String, ByVal sName As String) As Boolean
		Dim oRs As Recordset
		Dim bRes As Boolean
		
		oRs = grsGetDBRecordset(oItem.oClientInfo, "*", "tsMarketPlace", "ShopName=" & gsStr2Sql(sName), nDataSource:=wfEnumDataSources.wfDataSourceData)
		bRes = oRs.EOF
		If bRes Then
			gbCheckFolder = True
		Else
			' Only the first row with this name is checked; the name counts as free when it
			' belongs to this shop in the current database.
			bRes = oRs.Fields("DatabaseName").sValue = oItem.oClientInfo.oClientProperties.sCurrentDatabase And oRs.Fields("ShopID").lValue = oItem.lShopID
			If bRes Then
				gbCheckFolder = True
			Else
				gbCheckFolder = False
			End If
		End If
		
	End Function
End Class
