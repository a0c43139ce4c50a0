' Builds the HTML action area shown under the shopping cart, and dispatches the cart action posted
' back by the browser. msGetBasketActionButton reads shop properties for the minimum order value,
' the terms and withdrawal-right checkboxes and the tax-change option. It then assembles table
' rows whose colspan grows by one for each of the two standard options that is switched on.
' mlRunAction takes the action type from mlGetActionType and changes the cart's state where
' needed: refresh, delete, add, country, shipment and payment updates. It then lets
' mlExecuteLastAction replace the result, except when the result is one of the address-loading or
' duplicate-address outcomes.
Option Strict Off
Option Explicit On

Imports System.Web.HttpContext

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main.MailMethods
Imports dorrador.Sys.Xml

Imports dorrador.BusinessLogic.MailTools
Imports dorrador.BusinessLogic.SalesOrders
Imports dorrador.BusinessLogic.General
Imports dorrador.BusinessLogic.Config
Imports dorrador.BusinessLogic.Components
Imports dorrador.BusinessLogic.Products
Imports dorrador.BusinessLogic.Stocks
Imports dorrador.BusinessLogic.SalesPrices
Imports dorrador.BusinessLogic.Catalog
Imports dorrador.BusinessLogic.Attributes.Attributes
Imports dorrador.BusinessLogic.Shipments
Imports dorrador.BusinessLogic.Payments
Imports dorrador.BusinessLogic.Documents

Partial Public Class ASPWebShopShoppingCart


#Region "Button"

    ''' <summary>
    ''' Returns a run of &lt;TR&gt; rows meant to sit inside the cart's enclosing table, so it opens
    ''' no outer table itself. cOrderSum is compared with the shop's minimum goods price to decide
    ''' whether the order button can be pressed. Every full-width row uses colspan 6 + byAGBOK +
    ''' byWRROK, so with both standard options on the rows span 8 columns, and with neither on they
    ''' span 6.
    ''' </summary>
    Private Shared Function msGetBasketActionButton(ByVal oItem As Webshop.ASPWebshop.ASPWebShopItem, _
            ByVal cOrderSum As Decimal) _
                   As String

        Dim oLine As New Sys.Tools.FastString
        Dim sDisabled As String
        Dim sChangeTax As String = ""
        Dim sNote As String = ""
        Dim sButtons As String
        Dim cMinOrderLimit As Decimal
        Dim sAGBOK As String
        Dim asAGBOK() As String
        Dim asWRROK() As String
        Dim sWRROK As String = ""
        Dim bStandardAGBOK As Boolean
        Dim bStandardWRR As Boolean
        sButtons = ""
        sAGBOK = ""
        sDisabled = ""
        ' Minimum goods value for an order. With a limit of 50 and an order sum of 49.99, the
        ' order button further down is rendered DISABLED whatever sDisabled holds.
        cMinOrderLimit = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopMinGoodsPrice, 0, False))

        ' The standard terms flag does not decide whether the terms checkbox is drawn. It only
        ' adds one column to the colspan through byAGBOK.
        bStandardAGBOK = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopAGB, 0, False))

        Dim byAGBOK As Integer
        If (bStandardAGBOK) Then
            byAGBOK = 1
        Else
            byAGBOK = 0
        End If

        ' The standard withdrawal flag likewise only widens the colspan, but it can be switched
        ' off per customer by the template check below.
        bStandardWRR = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopWRR, 0, False))

        Dim byWRROK As Integer
        If (bStandardWRR) Then
            Dim sAGBTemplate As String
            ' The template property is appended as an extra condition to a lookup of the current
            ' customer in tdCustomers. If that customer matches, the withdrawal column is not
            ' counted.
            sAGBTemplate = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopAGBTemplate, 0, False)
            If (sAGBTemplate <> "") Then
                If (gbDBExists(oItem.oClientInfo, _
                    "CustomerID", "tdCustomers", _
                    "CustomerID=" & CStr(oItem.lCustomerID) & " AND " & sAGBTemplate, _
                    wfEnumDataSources.wfDataSourceData)) Then
                    bStandardWRR = False
                End If
            End If
        End If
        If (bStandardWRR) Then
            byWRROK = 1
        Else
            byWRROK = 0
        End If
        ' The configured text is split on "$1$": the first segment goes before the terms link and
        ' the optional second segment goes after it. Both segments are translated into the
        ' shopper's language before use.
        asAGBOK = Split(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopAGBOK, 0, True), "$1$")
        gbTranslateUserLanguageArray(oItem.oClientInfo, asAGBOK, oItem.sLanguage)
        asWRROK = Split(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopWRROK, 0, True), "$1$")
        gbTranslateUserLanguageArray(oItem.oClientInfo, asWRROK, oItem.sLanguage)

        Try
            sAGBOK = asAGBOK(0)
            If (InStr(1, sAGBOK, "$2$", True) > 0) Then
                sAGBOK = Replace(sAGBOK, "$2$", msGetAGBLink(oItem))
            Else
                sAGBOK = ""
            End If
        Catch exc As Exception
            'keine werte erlauben!!!
        End Try

        If (sAGBOK = "") Then
            sButtons = "<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" >" & vbCrLf
            sButtons = sButtons & "<TR >" & vbCrLf
            sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sButtons = sButtons & "<input type=""checkbox"" name=""chkAGBOK""></INPUT>"
            sButtons = sButtons & "</td>" & vbCrLf
            ' The Length and UBound guards keep a text without "$1$" from indexing a missing
            ' second element. The link cell is written even when no text segment exists.
            If (asAGBOK.Length >= 1) Then
                sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
                sButtons = sButtons & asAGBOK(0) & "&nbsp;"
                sButtons = sButtons & "</td>" & vbCrLf
            End If
            sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sButtons = sButtons & msGetAGBLink(oItem)
            sButtons = sButtons & "</td>" & vbCrLf
            If (UBound(asAGBOK) > 0) Then
                sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
                sButtons = sButtons & "&nbsp;" & asAGBOK(1)
                sButtons = sButtons & "</td>" & vbCrLf
            End If
            sButtons = sButtons & "</TR>" & vbCrLf
            sButtons = sButtons & "</TABLE>" & vbCrLf
        Else
            sButtons = "<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" >" & vbCrLf
            sButtons = sButtons & "<TR >" & vbCrLf
            sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sButtons = sButtons & "<input type=""checkbox"" name=""chkAGBOK""></INPUT>"
            sButtons = sButtons & "</td>" & vbCrLf
            sButtons = sButtons & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sButtons = sButtons & sAGBOK
            sButtons = sButtons & "</td>" & vbCrLf
            sButtons = sButtons & "</TR>" & vbCrLf
            sButtons = sButtons & "</TABLE>" & vbCrLf
        End If


        ' Same marker handling as for the terms, applied to the withdrawal-right text and its own
        ' link. Failures are swallowed in the same way.
        Try
            sWRROK = asWRROK(0)
            If (InStr(1, sWRROK, "$2$", True) > 0) Then
                sWRROK = Replace(sWRROK, "$2$", msGetWRRLink(oItem))
            Else
                sWRROK = ""
            End If
        Catch exc As Exception
            'keine werte erlauben!!!
        End Try

        ' Builds the chkWRROK checkbox row, with the same split or single-cell choice as the terms
        ' row.
        If (sWRROK = "") Then
            sNote = "<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" >" & vbCrLf
            sNote = sNote & "<TR >" & vbCrLf
            sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sNote = sNote & "<input type=""checkbox"" name=""chkWRROK""></INPUT>"
            sNote = sNote & "</td>" & vbCrLf
            If (asWRROK.Length >= 1) Then
                sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
                sNote = sNote & asWRROK(0) & "&nbsp;"
                sNote = sNote & "</td>" & vbCrLf
            End If
            sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sNote = sNote & msGetWRRLink(oItem)
            sNote = sNote & "</td>" & vbCrLf
            If (UBound(asWRROK) > 0) Then
                sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
                sNote = sNote & "&nbsp;" & asWRROK(1)
                sNote = sNote & "</td>" & vbCrLf
            End If
            sNote = sNote & "</TR>" & vbCrLf
            sNote = sNote & "</TABLE>" & vbCrLf
        Else
            sNote = "<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" >" & vbCrLf
            sNote = sNote & "<TR >" & vbCrLf
            sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sNote = sNote & "<input type=""checkbox"" name=""chkWRROK""></INPUT>"
            sNote = sNote & "</td>" & vbCrLf
            sNote = sNote & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sNote = sNote & sWRROK
            sNote = sNote & "</td>" & vbCrLf
            sNote = sNote & "</TR>" & vbCrLf
            sNote = sNote & "</TABLE>" & vbCrLf
        End If

        ' The tax-change option appears only when customer editing is set to "-1" and no customer
        ' ID is stored in the client values. A missing value defaults to "0" and so also counts as
        ' no customer.
        If (oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopEditCustomer, 0, False) = "-1") And (glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "0")) = 0) Then
            sChangeTax = "<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" >" & vbCrLf
            sChangeTax = sChangeTax & "<TR >" & vbCrLf
            sChangeTax = sChangeTax & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sChangeTax = sChangeTax & "<input type=""checkbox"" name=""chkChangeTax"""
            ' The checkbox is pre-checked when the stored ChangeTax client value is -1, so the
            ' choice survives a postback.
            If (glGetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0) = -1) Then
                sChangeTax = sChangeTax & " CHECKED "
            End If
            sChangeTax = sChangeTax & "></INPUT>"
            sChangeTax = sChangeTax & "</td>" & vbCrLf
            sChangeTax = sChangeTax & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>"
            sChangeTax = sChangeTax & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopChangeTax, 0, True) & "&nbsp;"
            sChangeTax = sChangeTax & "</td>" & vbCrLf
            sChangeTax = sChangeTax & "</TR>" & vbCrLf
            sChangeTax = sChangeTax & "</TABLE>" & vbCrLf
        End If
        ' Not binds tighter than Or, so this reads (Not bHasProducts) Or bIsReadOnlyAccount. An
        ' empty cart or a read-only account greys out the order button.
        If Not oItem.bHasProducts Or oItem.bIsReadOnlyAccount Then
            sDisabled = " DISABLED "
        End If

        ' Rows are emitted in a fixed order: error text, tax option, terms row, withdrawal row,
        ' then the button bar.
        If (oItem.sErrMessage <> "") Then
            oLine.bAppend("<TR>" & vbCrLf)
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartErrorText & """ colspan=" & CStr(6 + byAGBOK + byWRROK) & ">" & vbCrLf)
            oLine.bAppend(oItem.sErrMessage)
            oLine.bAppend("</td>" & vbCrLf)
            oLine.bAppend("</TR>" & vbCrLf)
        End If

        If (sChangeTax <> "") Then
            oLine.bAppend("<TR>" & vbCrLf)
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ colspan=" & CStr(6 + byAGBOK + byWRROK) & ">" & vbCrLf)
            oLine.bAppend(sChangeTax)
            oLine.bAppend("</td>" & vbCrLf)
            oLine.bAppend("</TR>" & vbCrLf)
        End If
        ' The terms row is shown unless this property equals "-1". The withdrawal row below uses
        ' the opposite test and appears only when its property is "-1".
        If (oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopShowButtonAGBWRR, 0, False) <> "-1") Then
            oLine.bAppend("<TR>" & vbCrLf)
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ colspan=" & CStr(6 + byAGBOK + byWRROK) & ">" & vbCrLf)
            oLine.bAppend(sButtons)
            oLine.bAppend("</td>" & vbCrLf)
            oLine.bAppend("</TR>" & vbCrLf)
        End If
        If (oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopShowButtonCARTACTION, 0, False) = "-1") Then
            oLine.bAppend("<TR>" & vbCrLf)
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ colspan=" & CStr(6 + byAGBOK + byWRROK) & ">" & vbCrLf)
            oLine.bAppend(sNote)
            oLine.bAppend("</td>" & vbCrLf)
            oLine.bAppend("</TR>" & vbCrLf)
        End If

        ' wfCacheSSL is written straight into the row stream ahead of the button bar.
        oLine.bAppend(oItem.wfCacheSSL)
        ' Button bar: a nested full-width table with 5% spacers at both ends and three 30% cells
        ' for the delete, refresh and order buttons. Each button's name comes from the item's
        ' wfShoppingCart* field, and its style is looked up by that same name.
        oLine.bAppend("<TR>" & vbCrLf)
        oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ colspan=" & CStr(6 + byAGBOK + byWRROK) & ">" & vbCrLf)
        oLine.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
        oLine.bAppend("<TR >" & vbCrLf)
        oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")
        oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                        "<input type=""submit""  value=""" & _
                        oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopLabelButtonCartAction, 0, True) & _
                        """  name=""" & oItem.wfShoppingCartDelCart & _
                        """  " & ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartDelCart) & _
                        " ></td>")

        oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                        "<input type=""submit""  value=""" & _
                        oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopLabelButtonCartRefresh, 0, True) & _
                        """  name=""" & oItem.wfShoppingCartRefresh & _
                        """  " & ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartRefresh) & _
                        " ></td>")

        ' The order button is enabled only when cOrderSum >= cMinOrderLimit and sDisabled is
        ' empty. With a limit of 25 and a sum of 30, only the product and read-only checks still
        ' apply. With a sum of 20, the button is always disabled.
        If (cMinOrderLimit <= cOrderSum) Then
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                            "<input " & sDisabled & _
                            " type=""submit""  value=""" & _
                                oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopLabelButtonCartOrder, 0, True) & _
                            """  name=""" & oItem.wfShoppingCartOrder & _
                            """  " & ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartOrder) & _
                            " ></td>")
        Else
            oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                            "<input  DISABLED " & _
                            " type=""submit""  value=""" & _
                            oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopLabelButtonCartOrder, 0, True) & _
                            """  name=""" & oItem.wfShoppingCartOrder & _
                            """  " & ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartOrder) & _
                            " ></td>")
        End If
        oLine.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

        oLine.bAppend("</TR>" & vbCrLf)
        oLine.bAppend("</TABLE>" & vbCrLf)
        oLine.bAppend("</td>" & vbCrLf)
        oLine.bAppend("</TR>" & vbCrLf)
        Return oLine.sString

    End Function

#End Region 'Button

#Region "LastRefresh"

    ''' <summary>
    ''' Carries out the posted cart action and returns the step the page should show next. DoneOK
    ''' and DoneError mean the cart itself was handled, and the other values hand off to address,
    ''' shipping, payment or final steps.
    ''' </summary>
    Private Shared Function mlRunAction(ByVal oItem As ASPWebShopItem) As ASPWebShopEnum.wfEnumShoppingCartActionRefresh
        Dim lActionI As ASPWebShopEnum.wfEnumShoppingCartActionRefresh
        Dim lAction As ASPWebShopEnum.wfEnumShoppingCartActionRefresh
        Dim bOK As Boolean

        lActionI = mlGetActionType(oItem)
        ' Starts as DoneOK, so an action type not listed in the Select Case ends up as DoneOK.
        lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        Select Case lActionI
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                ' After a refresh, shipment and payment are re-evaluated whether or not mbRefresh
                ' succeeded. The success flag only decides between DoneOK and DoneError.
                bOK = mbRefresh(oItem)
                If (Not bOK) Then
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError
                Else
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                End If
                mbChangeShipment(oItem)
                mbChangePayment(oItem)
            ' The order action changes nothing here and is passed through for later steps.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDelCart
                ' Deleting the cart does not re-run the shipment or payment updates, unlike
                ' refresh and add.
                bOK = mbDelCart(oItem)
                If (Not bOK) Then
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError
                Else
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                End If
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAddArt
                ' Adding an article follows the same pattern as refresh: the result comes from
                ' mbAdd, then shipment and payment are updated unconditionally.
                bOK = mbAdd(oItem)
                If (Not bOK) Then
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError
                Else
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                End If
                mbChangeShipment(oItem)
                mbChangePayment(oItem)
            ' The three address cases are renamed into load or duplicate-check results. These are
            ' exactly the results that skip the last-action step below.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAddAddress
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddress
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAddressError
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionGetDouble
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAddAddressDelivery
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddressDelivery
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
            ' An error action sends the error mail before reporting ShopError.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionError
                Call ASPWebShopProcessOrder.gbSendErrorMail(oItem)
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShopError
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart

            ' A country change re-evaluates shipment only and always reports DoneOK, ignoring the
            ' return values of both calls.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionApplyCountry
                Call mbChangeCountry(oItem)
                Call mbChangeShipment(oItem)
                lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End Select

        ' VB's And does not short-circuit here, but all three comparisons are plain enum tests.
        ' The check excludes LoadAddress, LoadAddressDelivery and GetDouble from the last-action
        ' step.
        If lAction <> ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddress _
            And lAction <> ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddressDelivery _
            And lAction <> ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionGetDouble Then
            Dim oMyAction As ASPWebShopEnum.wfEnumShoppingCartActionRefresh
            ' A positive result from mlExecuteLastAction replaces the local one, except that a
            ' returned Refresh becomes DoneOK. A zero or negative result keeps lAction as it was.
            oMyAction = mlExecuteLastAction(oItem, lAction)
            If oMyAction > 0 Then
                If oMyAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh Then
                    lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                Else
                    lAction = oMyAction
                End If
            End If
        End If
        Return lAction
    End Function

#End Region 'LastRefresh

End Class
