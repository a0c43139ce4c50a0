Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.FrontendApp.Webshop.ASPWebshop
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

Namespace Global.dorrador.FrontendApp.Webshop.Modulation.wfWebshop

    ''' <summary>
    ''' The B2B login of the standard modulation: a shop customer (tdWebshopCustomers) logs in with
    ''' his customer number and the password the shop sent him (tdWebshopCustomerPassword, kept
    ''' encrypted). On success the item holds his customer ID, the client value LoginInfo his
    ''' number, which later requests of the session find (ASPWebShopB2B.gbLoginOK), and the session's
    ''' address his address.
    ''' </summary>
    Public Class B2BLogin
        Implements Modulation.wfIWebshopModulation.IB2BLogin

        Public Function gbCheckLoginExpected(ByVal oItem As ASPWebShopItem) As Boolean Implements Modulation.wfIWebshopModulation.IB2BLogin.gbCheckLoginExpected
            Return mbCheckLogin(oItem)
        End Function

        Public Function gbCheckLoginOptional(ByVal oItem As ASPWebShopItem) As Boolean Implements Modulation.wfIWebshopModulation.IB2BLogin.gbCheckLoginOptional
            Return mbCheckLogin(oItem)
        End Function

        ''' <summary>The link list's login: customer number, password, the login and the send-password buttons.</summary>
        Public Function gsGetB2BOptionalLogin(ByVal oItem As ASPWebShopItem) As String Implements Modulation.wfIWebshopModulation.IB2BLogin.gsGetB2BOptionalLogin
            Dim sStyle As String = "Class=""" & oItem.wfStyleLinkList & """ "
            Return "<TR><TD " & sStyle & ">" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Kundennummer:", oItem.sLanguage) & "</TD></TR>" &
                   "<TR><TD " & sStyle & "><INPUT maxlength=""20"" name=""" & oItem.wfB2BLoginInput & """ ></INPUT></TD></TR>" &
                   "<TR><TD " & sStyle & ">" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Kennwort:", oItem.sLanguage) & "</TD></TR>" &
                   "<TR><TD " & sStyle & "><INPUT type=""Password"" name=""" & oItem.wfB2BLoginPWD & """ ></INPUT></TD></TR>" &
                   "<TR><TD " & sStyle & " align=""center"">" & oItem.gsGetSubmitButton(oItem, oItem.wfB2BLogin, wfEnumImageType.wfImageTypeB2BLoginButton, wfEnumShopProperties.wfShopPropB2BLoginText) &
                   " <INPUT type=""Submit"" Name=""" & oItem.wfB2BGetPWD & """ value=""" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Kennwort versenden", oItem.sLanguage) & """></INPUT></TD></TR>"
        End Function

        ' The posted customer number and password: with none posted nobody logs in; a number that no
        ' shop customer has, or a wrong password, is refused with a message for the login page.
        Private Shared Function mbCheckLogin(ByVal oItem As ASPWebShopItem) As Boolean
            Dim sNumber As String = msFormValue(oItem, oItem.wfB2BLoginInput)
            If sNumber = "" Then Return False
            Dim lCustomerID As Integer = DataMethods.glGetDBValuePQ(oItem.oClientInfo, "c.CustomerID",
                "tdCustomers as c inner join tdWebshopCustomers as wc on wc.CustomerID = c.CustomerID", "c.CustomerNumber=@Number", New QueryParams("Number", sNumber))
            Dim sPassword As String = ""
            If lCustomerID <> 0 Then sPassword = DataMethods.gsGetDBValuePQ(oItem.oClientInfo, "CustomerPWD", "tdWebshopCustomerPassword", "CustomerID=@ID", New QueryParams("ID", lCustomerID))
            If sPassword = "" OrElse oItem.gsDecrypt(sPassword) <> msFormValue(oItem, oItem.wfB2BLoginPWD) Then
                oItem.sErrMessage = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Die Kundennummer oder das Kennwort ist falsch.", oItem.sLanguage)
                Return False
            End If
            oItem.lCustomerID = lCustomerID
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueLoginInfo, sNumber)
            ' His address becomes the session's, with his ID and number, which the order books on.
            Dim oAddress As New ASPWebShopAddressInfo With {.sCustomerNumber = sNumber}
            oAddress.gGetCustomer(oItem, False)
            oAddress.gSaveCustomer(oItem)
            Return True
        End Function

        Private Shared Function msFormValue(ByVal oItem As ASPWebShopItem, ByVal sKey As String) As String
            Dim oParam As ASPWebShopFormParam = Nothing
            If oItem.colFormParameter IsNot Nothing Then oParam = CType(oItem.colFormParameter.Item(sKey, False), ASPWebShopFormParam)
            If oParam Is Nothing Then Return ""
            Return oParam.sValue.Trim()
        End Function
    End Class

End Namespace
