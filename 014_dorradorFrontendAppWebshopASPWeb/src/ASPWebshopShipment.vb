' Keeps a webshop's shipment condition names in tdWebshopShipment. gDeleteShipment removes all of
' the shop's rows, gAdd inserts one name per call, and gsGetShipment reads them back as one
' string.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Class ASPWebshopShipment

    '****************************************************************
    'Delete record
    '****************************************************************
    Public Shared Sub gDeleteShipment(ByVal oItem As ASPWebShopItem)

        ' Removes every shipment row of the shop; calling it before gAdd replaces the whole list.
        glDBDelete(oItem.oClientInfo, "tdWebshopShipment", "WebShopID=" & oItem.lShopID)

    End Sub

    Public Shared Sub gAdd(ByVal oItem As ASPWebShopItem, ByVal sShipmentCondName As String)

    Dim sSql As String

        sSql = "INSERT tdWebshopShipment(WebShopID, ShipmentCondName) Values($1,$2)"
        sSql = Replace(sSql, "$1", gsCStr(oItem.lShopID), True)
        sSql = Replace(sSql, "$2", gsStr2Sql(sShipmentCondName), True)
        glDBExecute(oItem.oClientInfo, sSql)

    End Sub

    '********************************************************************
    'Get Shipment for the Webshop
    '********************************************************************
    Public Shared Function gsGetShipment(ByVal oItem As ASPWebShopItem) As String

    Dim sShipment As String = ""
    Dim rs As Recordset

        rs = grsGetDBRecordset(oItem.oClientInfo, "ShipmentCondName", "tdWebshopShipment", "WebShopID=" & oItem.lShopID, nDataSource:=wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            ' A ';' goes only between names, so A and B give "A;B", and no rows give an empty
            ' string.
            If sShipment <> "" Then sShipment &= ";"
            sShipment &= rs.Fields("ShipmentCondName").sValue
            rs.MoveNext()
        Loop

        rs = Nothing
        gsGetShipment = sShipment

    End Function

End Class
