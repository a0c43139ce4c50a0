' Builds the header row of the shopping-cart product table as one HTML string. Two shop properties
' decide whether a delivery-date column and a flag column appear. The flag column can also be
' dropped after a database check against the current customer. Each label is translated into the
' user's language, and each fragment ends with a line break.
Imports dorrador.Sys
Imports dorrador.Sys.Data

Partial Public Class ASPWebShopShoppingCart

    ''' <summary>
    ''' Returns a lone &lt;TR&gt; with no enclosing table, so the caller must place it inside one.
    ''' Property values are turned into Booleans with gbCBool before use.
    ''' </summary>
    Private Shared Function msGetBasketProductsHeader(ByVal oItem As ASPWebShopItem) As String
        Dim sHTML As New Tools.FastString()
        Dim isBasket As Boolean
        Dim isLastPOEditable As Boolean
        isBasket = Tools.DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.Basket, 0, False))
        isLastPOEditable = Tools.DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.OrderHistoryAllowEdit, 0, False))
        If isLastPOEditable Then
            Dim sDeliveryAddressQuery As String
            sDeliveryAddressQuery = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.PurOrdHistoryDeliverAddressQuery, 0, False)
            ' An empty query skips the lookup, so the flag column then depends only on the
            ' OrderHistoryAllowEdit property.
            If sDeliveryAddressQuery <> "" Then
                ' The stored query text is appended after "AND" to a filter on this customer's ID.
                ' For customer 42 the filter is "CustomerID=42 AND <query>". If any tdCustomers
                ' row matches, the flag column is hidden.
                If DataMethods.gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sDeliveryAddressQuery, PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                    isLastPOEditable = False
                End If
            End If
        End If

        sHTML.bAppend("<TR>" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Menge", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)

        sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""20%"">" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Artikelnummer", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)

        ' The fixed columns take 5+20+35+20+20 = 100 percent. Each optional column below adds 20
        ' percent more, so with both shown the widths total 140.
        sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ colspan=2 width=""35%"">" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Bezeichnung", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)

        ' The delivery-date column appears only when the Basket property is true.
        If isBasket Then
            sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""20%"" align=""left"">" & Tools.StringFunctions.vbCrLf)
            sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Lieferdatum", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
            sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)
        End If
        ' This uses the value left after the database check, not the raw property.
        If isLastPOEditable Then
            sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""20%"" align=""left"">" & Tools.StringFunctions.vbCrLf)
            ' The label text comes from a shop property and is translated like the fixed
            ' labels. The trailing &nbsp; follows it.
            sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.ShoppingCartHeaderDeliverFlagName, 0, False), oItem.sLanguage) & "&nbsp;" & Tools.StringFunctions.vbCrLf)
            sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)
        End If
        sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""20%"" align=""right"">" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Einzelpreis", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)

        sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""20%"" align=""right"">" & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend(Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Gesamtpreis", oItem.sLanguage) & Tools.StringFunctions.vbCrLf)
        sHTML.bAppend("</TD>" & Tools.StringFunctions.vbCrLf)

        sHTML.bAppend("</TR>" & Tools.StringFunctions.vbCrLf)
        ' The result holds exactly one row, ending with a line break after </TR>.
        Return sHTML.sString
    End Function

End Class
