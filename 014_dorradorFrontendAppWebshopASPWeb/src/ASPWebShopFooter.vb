' Builds the optional footer of a shop page: a one-cell, full-width HTML table with a translated
' cart label, a dropdown of the basket items topped by a count entry, and a translated value label
' followed by the basket value. gsGetFooter decides whether to render and picks the cell style.
' msGetFooter turns the string from ASPWebShopShoppingCart.gsGetBasketProductDetail into the combo
' content.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

Public Class ASPWebShopFooter

    Public Shared Function gsGetFooter(ByVal oItem As ASPWebShopItem) As String
        Dim osb As New FastString
        Dim sStyleDetail As String = ""
        ' Product lists and reseller pages share the list style class; any other action type
        ' leaves the class attribute empty.
        Select Case oItem.lType
            Case wfEnumActionType.wfActionProducts
                sStyleDetail = oItem.wfStyleDetailProductList

            Case wfEnumActionType.wfActionProductDetails
                sStyleDetail = oItem.wfStyleDetailProductDetail

            Case wfEnumActionType.wfActionResellers
                sStyleDetail = oItem.wfStyleDetailProductList
        End Select

        ' The footer is emitted only when this shop property is the string "-1"; otherwise the
        ' method returns an empty string.
        If oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfPropertyShopShowFooter, 0, False) = "-1" Then
            osb.bAppend("<!-- BEGIN FOOTER -->" & vbCrLf)
            osb.bAppend(oItem.wfCommentStartNotDetailOnly)
            osb.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
            osb.bAppend("<TR>")
            osb.bAppend("<TD Class=""" & sStyleDetail & """ align=""center"" >")
            osb.bAppend(msGetFooter(oItem) & vbCrLf)
            osb.bAppend("</TD>")
            osb.bAppend("</TR>")
            osb.bAppend("</TABLE>" & vbCrLf)
            osb.bAppend(oItem.wfCommentEndNotDetailOnly)

            osb.bAppend("<!-- END FOOTER -->" & vbCrLf)
        End If
        gsGetFooter = osb.sString
    End Function

    Private Shared Function msGetFooter(ByVal oItem As ASPWebShopItem) As String
        Dim osb As New FastString()
        Dim sLabel As String = ""
        Dim sLabels() As String = {"Warenkorb:", "Warenwert:", "*** derzeit $1$ Positionen ***"}
        ' The three labels are translated in place for the item's language before the $1$
        ' placeholder in the third one is filled with the count.
        gbTranslateUserLanguageArray(oItem.oClientInfo, sLabels, oItem.sLanguage)
        Dim sFooterBasket As String
        Dim sFooterProductList As String
        Select Case oItem.lType
            Case ASPWebshop.ASPWebShopEnum.wfEnumActionType.wfActionProducts
                sFooterProductList = "Footer Products"

            Case ASPWebshop.ASPWebShopEnum.wfEnumActionType.wfActionProductDetails
                sFooterProductList = "Footer ProductDetail"
        End Select

        sFooterBasket = ASPWebShopShoppingCart.gsGetBasketProductDetail(oItem, True)

        ' The basket string carries two sections split by "$-2-$". The first holds the items
        ' separated by "$-1-$". The second is the basket value written after the value label.
        Dim aTmp() As String = Split(sFooterBasket, "$-2-$")

        ' Laenge der wirklichen Artikel ermitteln
        Dim aDummy() As String = Split(aTmp(0), "$-1-$")
        sFooterBasket = Replace(aTmp(0), "$-1-$", ";", True)
        ' The item count is UBound + 1. For example "a$-1-$b" gives UBound 1, so 2 items. An
        ' empty item list maps to 0.
        Dim lArticleNumber As Integer = UBound(aDummy)

        If lArticleNumber = -1 OrElse aTmp(0) = "" Then
            lArticleNumber = 0
        Else
            lArticleNumber = lArticleNumber + 1
        End If

        sLabels(2) = Replace(sLabels(2), "$1$", gsCStr(lArticleNumber), True)

        ' A leading separator lets the count label, prepended below, become its own first list
        ' entry; for items a and b the list reads countlabel;a;b.
        If sFooterBasket <> "" Then
            sFooterBasket = ";" & sFooterBasket
        End If

        Dim i As Integer
        ' One "l" marker per list entry, counting the extra count entry, so two items give "l;l;l"
        ' and an empty basket gives "l".
        For i = 1 To lArticleNumber + 1
            If sLabel <> "" Then
                sLabel = sLabel & ";"
            End If

            sLabel = sLabel & "l"
        Next i

        ' Anzahl der Artikel in Listfields-string einfuegen
        sFooterBasket = sLabels(2) & sFooterBasket
        ' Liste zusammenstellen
        osb.bAppend(sLabels(0))
        osb.bAppend("&nbsp;")
        osb.bAppend(AspCombo.gsWriteListCombo(oItem.oClientInfo, "cboInfoProducts", sLabel, sFooterBasket, "", "", ";"))
        osb.bAppend("&nbsp;")
        osb.bAppend(sLabels(1))
        ' The value section follows the value label directly, with no separator in between.
        osb.bAppend(aTmp(1))
        Return osb.sString
    End Function
End Class
