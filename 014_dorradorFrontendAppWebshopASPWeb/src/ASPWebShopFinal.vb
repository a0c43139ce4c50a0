' Builds the HTML (or mail body) for the webshop's final order-summary step: the addresses, the
' remark, the basket, the payment terms and, on the web page only, the confirmation-format choice
' and the Back / Send order buttons. gsGetFinal is the only public entry; it calls msGetFinalInfo,
' which puts together the header, the detail and the buttons, and msGetFinalDetail calls
' msGetAddress, msGetPaymentDetail and msGetMailOption in turn. All state travels through the
' ASPWebShopItem: oAddressInfo and oPaymentInfo are replaced with freshly read objects along the
' way, and msGetAddress and msGetPaymentDetail render whatever those fields hold when they run.
' That makes the call order matter. bMail drops line breaks and interactive parts, bTextOnly drops
' spacer rows, and the SMS-shop modulation swaps labels and layout.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.IWebshopAddins
Imports dorrador.IWebshopModulation

Imports dorrador.BasicFrontend.WebControls
Imports dorrador.ERPFrontend.WebControls

Imports dorrador.FrontendSystem.AspTools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.ProcessFrontend
Imports dorrador.SalesFrontend.SalesOrder
Imports dorrador.Sys.Email

''' <summary>
''' Holds only shared functions and no fields of its own, so the request data lives in the
''' ASPWebShopItem passed to each call.
''' </summary>
Public Class ASPWebShopFinal

    ''' <summary>
    ''' Returns the whole summary wrapped in a one-row, three-column table. The content goes in the
    ''' 96% middle cell, with 2% empty cells on either side for margins.
    ''' </summary>
    Public Shared Function gsGetFinal(oItem As ASPWebShopItem) As String
        Dim s As New FastString

        ' In mail mode sNL stays empty, so tags are joined without line breaks. Appends that use
        ' vbCrLf directly still add breaks in both modes.
        Dim sNL As String = ""
        If oItem.bMail = False Then sNL = vbCrLf

        '******* Ausgabe der Seitedaten *******
        If oItem.oPaymentInfo Is Nothing Then
            ' Payment info is created and read only when none is attached yet, so an object left
            ' by an earlier step is kept here. msGetFinalDetail and msGetFinalActionButton later
            ' replace it anyway.
            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
            oItem.oPaymentInfo.gReadCustomer(oItem)
        End If

        ' The inner content is built first and then placed into the middle cell.
        Dim s1 As String = msGetFinalInfo(oItem)

        'alles in eine Tabelle für die ausrichtung
        s.bAppend("<TABLE width=""100%"">" & sNL)
        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD width=""2%"">" & sNL)
        s.bAppend("</TD>" & sNL)
        s.bAppend("<TD width=""96%"">" & sNL)
        s.bAppend(s1 & sNL)
        s.bAppend("</TD>" & sNL)
        s.bAppend("<TD width=""2%"">" & sNL)
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)
        s.bAppend("</TABLE>" & sNL)

        gsGetFinal = s.sString

    End Function

#Region "Zusammenfassung"
    ''' <summary>
    ''' Assembles the title row, then an inner table holding the header, the detail block and,
    ''' outside mail mode, the action buttons, all nested in an outer full-width table.
    ''' </summary>
    Private Shared Function msGetFinalInfo(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sNL As String = ""
        Dim sMo() As String

        If oItem.bMail = False Then sNL = vbCrLf

        ' The SMS shop uses a different title text than the standard shop.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            Dim s1() As String = {"Bestellübersicht"}
            sMo = s1
        Else
            Dim s1() As String = {"Zusammenfassung"}
            sMo = s1
        End If

        ' Translates the label array in place, so sMo(0) is read only after this call.
        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)
        s.bAppend("<TABLE width=""100%"">" & sNL)

        ' Mail output leaves out the title row, because only the web page shows it.
        If oItem.bMail = False Then
            s.bAppend("<!-- BEGIN Überschrift -->" & sNL)
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & sNL)
            s.bAppend(sMo(0) & sNL)
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
            s.bAppend("<!-- END Überschrift -->" & sNL)
        End If

        s.bAppend("<TR >" & sNL)
        s.bAppend("<TD width=""100%"">" & sNL)
        ' The main table's border and colour attributes come from ASPWebShopLink for the "Main"
        ' style key.
        s.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & sNL)

        s.bAppend("<!-- BEGIN Kopfzeile -->" & vbCrLf)
        ' The SMS shop gets no header row, only the detail block.
        If oItem.sModulation <> oItem.wfModulationSMSShop Then s.bAppend(msGetFinalHeader(oItem))
        s.bAppend("<!-- END Kopfzeile -->" & sNL)

        s.bAppend("<!-- BEGIN Final -->" & vbCrLf)
        s.bAppend(msGetFinalDetail(oItem))
        s.bAppend("<!-- END Final -->" & sNL)

        'handel abschliessen
        If oItem.bMail = False Then
            s.bAppend("<!-- BEGIN Summenzeilen -->" & sNL)
            ' The buttons are added only for the web page; a mail has no form to submit.
            s.bAppend(msGetFinalActionButton(oItem))
            s.bAppend("<!-- END Summenzeilen -->" & sNL)
        End If

        s.bAppend("</TABLE>" & sNL)
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        'Tabelle außen rum
        s.bAppend("</TABLE>" & sNL)

        msGetFinalInfo = s.sString
    End Function

#Region "msGetFinalHeader"
    ''' <summary>
    ''' Emits one row holding the translated heading. The heading text is followed by vbCrLf even in
    ''' mail mode.
    ''' </summary>
    Private Shared Function msGetFinalHeader(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sNL As String = ""

        Dim s1() As String = {"Übersicht über Ihre Bestellung"}
        Dim sMo() As String = s1
        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)
        If oItem.bMail = False Then sNL = vbCrLf

        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & sNL)
        s.bAppend(sMo(0) & vbCrLf)
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)
        msGetFinalHeader = s.sString
    End Function
#End Region

#Region "msGetFinalDetail"
    ''' <summary>
    ''' Writes the detail block in a fixed order: billing address, optional alternate delivery
    ''' address, remark, basket, payment, mail option. It overwrites oItem.oAddressInfo twice and
    ''' oItem.oPaymentInfo once, so after it returns oAddressInfo holds the delivery-address read,
    ''' not the billing one.
    ''' </summary>
    Private Shared Function msGetFinalDetail(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sNL As String = ""
        Dim sComment As String = ""

        If oItem.bMail = False Then sNL = vbCrLf

        Dim s1() As String = {"Lieferadresse", "Bemerkung"}
        Dim sMo() As String = s1
        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)

        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
        s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & sNL)

        'Auslesen der Adresse
        oItem.oAddressInfo = New ASPWebShopAddressInfo
        ' bShipping is set before gReadCustomer runs so that the read sees it. msGetAddress also
        ' checks this flag to choose between PO box and street and to pick the SMS-shop labels.
        oItem.oAddressInfo.bShipping = False
        ' The remark is taken from this billing read, so it has to be saved before oAddressInfo is
        ' replaced below.
        oItem.oAddressInfo.gReadCustomer(oItem)

        'Adresse ausgeben
        s.bAppend(msGetAddress(oItem))

        'Comment speichern
        sComment = oItem.oAddressInfo.sComment

        'auslesen der Abweichenden Lieferadresse
        oItem.oAddressInfo = New ASPWebShopAddressInfo
        ' A new instance is used for the delivery read, so no billing field can carry over into
        ' the alternate-address output.
        oItem.oAddressInfo.bShipping = True
        oItem.oAddressInfo.gReadCustomer(oItem)

        'Adresse ausgeben
        If oItem.oAddressInfo.sName1 <> "" Then
            ' The alternate delivery address is shown only when its sName1 is filled. Spacer rows
            ' are left out in text-only mode.
            If Not oItem.bTextOnly Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend("&nbsp;")
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            ' The SMS shop underlines section labels instead of using spacer rows.
            If oItem.sModulation = oItem.wfModulationSMSShop Then s.bAppend("<U>")
            s.bAppend(sMo(0) & vbCrLf)
            If oItem.sModulation = oItem.wfModulationSMSShop Then s.bAppend("</U>")
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)

            ' Outside the SMS shop, an extra spacer row separates the label from the address
            ' lines.
            If oItem.sModulation <> oItem.wfModulationSMSShop Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend("&nbsp;")
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            ' msGetAddress now renders the delivery address, because oAddressInfo was just
            ' replaced.
            s.bAppend(msGetAddress(oItem))
        End If

        ' The remark label and its cell are always written, even when the saved remark is empty.
        If Not oItem.bTextOnly Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            s.bAppend("&nbsp;")
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If
        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
        If oItem.sModulation = oItem.wfModulationSMSShop Then s.bAppend("<U>")
        s.bAppend(sMo(1))
        If oItem.sModulation = oItem.wfModulationSMSShop Then s.bAppend("</U>")
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
        ' Uses the remark captured from the billing read, because oAddressInfo now holds the
        ' delivery address.
        s.bAppend(oItem.gsConvertInputValue2(sComment))
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        'Tabellenbeginn  "DETAIL' Tabelle aus dem Basket
        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
        ' The basket product table comes from ASPWebShopShoppingCart, called with False, and is
        ' placed inside this cell.
        s.bAppend(ASPWebShopShoppingCart.gsGetBasketProducts(oItem, False))
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        'Zahlungsinfos
        oItem.oPaymentInfo = New ASPWebShopPaymentInfo
        ' Payment info is read fresh here, which replaces any object attached earlier, including
        ' the one gsGetFinal may have created.
        oItem.oPaymentInfo.gReadCustomer(oItem)

        s.bAppend("<TR>" & vbCrLf)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
        s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & sNL)
        s.bAppend(msGetPaymentDetail(oItem))
        s.bAppend("</TABLE>" & sNL)
        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        'Mailoption
        If oItem.bMail = False Then
            ' The confirmation-format selector is part of the web form only, so mail output skips
            ' it.
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & sNL)
            s.bAppend(msGetMailOption(oItem))
            s.bAppend("</TABLE>" & sNL)
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If

        'Tablle zumachen 
        s.bAppend("</TABLE>" & sNL)

        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)
        msGetFinalDetail = s.sString
    End Function
#End Region

#Region "msGetDeliveryInfos"
    ''' <summary>
    ''' Renders the address currently in oItem.oAddressInfo as a sequence of one-cell rows. sAddr
    ''' refers to that same object. The SMS label array has four entries and the standard one two.
    ''' Indexes 2 and 3 are read only under SMS-shop conditions, so the shorter array is enough
    ''' otherwise.
    ''' </summary>
    Private Shared Function msGetAddress(oItem As ASPWebShopItem) As String
        Dim attrib As ASPWebShopAttrib
        Dim s As New FastString
        Dim bUsePObox As Boolean
        Dim sNL As String = ""
        Dim sMo() As String

        'Aufbau der Adrese zum sehen
        Dim sAddr = oItem.oAddressInfo

        If oItem.bMail = False Then sNL = vbCrLf

        If oItem.sModulation = oItem.wfModulationSMSShop Then
            Dim s1() As String = {"Tel.:", "Fax:", "Rechnungsadresse", "E-Mailadressen für die Bestellbestätigung"}
            sMo = s1
        Else
            Dim s1() As String = {"Tel.:", "Fax:"}
            sMo = s1
        End If

        ' A billing address with a PO box shows the PO box and its postal code instead of the
        ' street. For example, sPOBox "X" and sStreet "Y" on a billing address give the "X" row. A
        ' delivery address never uses the PO box.
        bUsePObox = (oItem.oAddressInfo.sPOBox <> "") And (Not oItem.oAddressInfo.bShipping)

        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)

        ' In the SMS shop, the billing address gets an underlined invoice-address heading in place
        ' of the generic section label.
        If oItem.sModulation = oItem.wfModulationSMSShop And Not oItem.oAddressInfo.bShipping Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            s.bAppend("<U>")
            s.bAppend(sMo(2) & vbCrLf)
            s.bAppend("</U>")
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If

        ' The address title row is written for every case except an SMS-shop delivery address.
        If Not (oItem.sModulation = oItem.wfModulationSMSShop And oItem.oAddressInfo.bShipping) Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            s.bAppend(oItem.gsConvertInputValue2(sAddr.sAddrTitle) & vbCrLf)
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If


        If oItem.oAddressInfo.sName1 <> "" Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            ' For an SMS-shop delivery address, the name, second-name and street rows are
            ' relabelled with the translated "Messe:", "Halle:" and "Stand:" prefixes.
            If oItem.sModulation = oItem.wfModulationSMSShop And oItem.oAddressInfo.bShipping Then
                s.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, "Messe:", oItem.sLanguage) & "&nbsp;" & vbCrLf)
            End If
            s.bAppend(oItem.gsConvertInputValue2(sAddr.sName1) & vbCrLf)
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If

        If oItem.oAddressInfo.sName2 <> "" Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            If oItem.sModulation = oItem.wfModulationSMSShop And oItem.oAddressInfo.bShipping Then
                s.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, "Halle:", oItem.sLanguage) & "&nbsp;" & vbCrLf)
            End If
            s.bAppend(oItem.gsConvertInputValue2(sAddr.sName2) & vbCrLf)
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If

        ' One row for street or PO box, depending on bUsePObox. It is written only when the chosen
        ' field is non-empty; a filled street with an empty PO box in PO-box mode gives no row.
        If (Not bUsePObox And sAddr.sStreet <> "") Or (bUsePObox And sAddr.sPOBox <> "") Then
            s.bAppend("<TR>" & sNL)
            s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
            If oItem.sModulation = oItem.wfModulationSMSShop And oItem.oAddressInfo.bShipping Then
                s.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, "Stand:", oItem.sLanguage) & "&nbsp;" & vbCrLf)
            End If
            If bUsePObox Then
                s.bAppend(oItem.gsConvertInputValue2(sAddr.sPOBox) & vbCrLf)
            Else
                s.bAppend(oItem.gsConvertInputValue2(sAddr.sStreet) & vbCrLf)
            End If
            s.bAppend("</TD>" & sNL)
            s.bAppend("</TR>" & sNL)
        End If

        ' For an SMS-shop delivery address, everything below is skipped, so only the three
        ' prefixed rows above appear.
        If Not (oItem.sModulation = oItem.wfModulationSMSShop And oItem.oAddressInfo.bShipping) Then
            ' The second street line is shown only for a billing address on which both sStreet2
            ' and sPOBox are filled.
            If sAddr.sStreet2 <> "" And sAddr.sPOBox <> "" And Not oItem.oAddressInfo.bShipping Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend(oItem.gsConvertInputValue2(sAddr.sStreet2) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            ' The postal-code row pairs sPOPostalcode or sPostalCode with the city, by the same
            ' PO-box rule as the street row. It is left out when the chosen code is empty, even if
            ' a city is present.
            If (Not bUsePObox And sAddr.sPostalCode <> "") Or (bUsePObox And sAddr.sPOPostalcode <> "") Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                If bUsePObox And Not (oItem.oAddressInfo.bShipping) Then
                    s.bAppend(oItem.gsConvertInputValue2(sAddr.sPOPostalcode) & " " & oItem.gsConvertInputValue2(sAddr.sCity) & vbCrLf)
                Else
                    s.bAppend(oItem.gsConvertInputValue2(sAddr.sPostalCode) & " " & oItem.gsConvertInputValue2(sAddr.sCity) & vbCrLf)
                End If
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            If sAddr.sCountry <> "" Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                ' The country is written through sCountryLong, not as the stored sCountry value,
                ' and without gsConvertInputValue2.
                s.bAppend(sAddr.sCountryLong(oItem) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            ' Outside the SMS shop, a spacer row separates the postal lines from the phone and fax
            ' lines, except in text-only mode.
            If oItem.sModulation <> oItem.wfModulationSMSShop Then
                If Not oItem.bTextOnly Then
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                    s.bAppend("&nbsp;")
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)
                End If
            End If

            If sAddr.sPhoneNr <> "" Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                ' The translated labels already contain their colon, so the number is appended
                ' directly after them.
                s.bAppend(sMo(0) & oItem.gsConvertInputValue2(oItem.oAddressInfo.sPhoneNr) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            If sAddr.sFaxNr <> "" Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend(sMo(1) & oItem.gsConvertInputValue2(sAddr.sFaxNr) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            ' The SMS-shop billing address gets its own underlined heading before the e-mail
            ' addresses that receive the order confirmation.
            If oItem.sModulation = oItem.wfModulationSMSShop And Not oItem.oAddressInfo.bShipping Then
                If Not oItem.bTextOnly Then
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                    s.bAppend("&nbsp;")
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)
                End If

                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend("<U>")
                s.bAppend(sMo(3) & vbCrLf)
                s.bAppend("</U>")
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            If sAddr.sEmail <> "" Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend(oItem.gsConvertInputValue2(sAddr.sEmail) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If

            ' The second e-mail address is shown only in the SMS shop.
            If sAddr.sEmail2 <> "" And oItem.sModulation = oItem.wfModulationSMSShop Then
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)
                s.bAppend(oItem.gsConvertInputValue2(sAddr.sEmail2) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            End If


            ' Iterates the attribute collection that the address object yields for oItem, one row
            ' per attribute. Each row holds the translated description followed by a colon.
            For Each attrib In sAddr(oItem)
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD nobreak Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)

                s.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, attrib.sDesc, oItem.sLanguage) & ":")

                ' The text-like types and the user type print the converted value. The bool type
                ' prints a disabled checkbox, which is checked when sValue is "-1", the VB value
                ' of True. Any other type leaves only the label.
                Select Case attrib.lType
                    Case ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypeCollection,
                         ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypeDateGT,
                         ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypeNumberGT,
                         ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypetext,
                         ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypeObjectCollection
                        s.bAppend(oItem.gsConvertInputValue2(attrib.sValue))

                    Case ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypebool
                        If attrib.sValue = "-1" Then
                            ' The checkbox name and ID are "Attrib_" plus the attribute key,
                            ' matching the pattern of the editable form fields. Because it is
                            ' disabled, it cannot be changed here.
                            s.bAppend("<INPUT disabled checked type=""checkbox"" Value="""" Name=""Attrib_" & attrib.sKey & """ ID=""Attrib_" & attrib.sKey & """></INPUT>" & sNL)
                        Else
                            s.bAppend("<INPUT disabled type=""checkbox"" Value="""" Name=""Attrib_" & attrib.sKey & """ ID=""Attrib_" & attrib.sKey & """></INPUT>" & sNL)
                        End If


                    Case ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypeUser
                        s.bAppend(oItem.gsConvertInputValue2(attrib.sValue))

                End Select


                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)
            Next
        End If

        msGetAddress = s.sString
    End Function
#End Region

#Region "msGetPaymentinfo"
    ''' <summary>
    ''' Looks up the payment condition for oPaymentInfo.sPaymentType, joined to its collection type.
    ''' It writes the payment-method row and, on the web page only, a card-details or bank-details
    ''' table, chosen by the condition's flags.
    ''' </summary>
    Private Shared Function msGetPaymentDetail(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sNL As String = ""
        Dim rsTmp As Recordset
        Dim sSQL As String
        Dim sMo() As String
        Dim sSpace As String = ""

        If oItem.bMail = False Then sNL = vbCrLf
        ' Text-only output has no table columns to separate label and value, so ": " is appended
        ' after each label.
        If oItem.bTextOnly = True Then sSpace = ": "

        Dim s1() As String = {"Kartentyp", "Kartennummer", "Gültig Bis", "Karteninhaber", "Bank",
        "Bankleitzahl", "Kontonummer", "Kontoinhaber", "Zahlungsart:"}
        sMo = s1
        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)

        s.bAppend("<TR>" & sNL)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & sNL)

        ' Payment info is read again only when no payment type is set yet.
        If oItem.oPaymentInfo.sPaymentType = "" Then oItem.oPaymentInfo.gReadCustomer(oItem)

        ' Apostrophes are doubled so the value stays inside the SQL literal. For example, a'b
        ' becomes 'a''b'.
        sSQL = "Select pc.ConditionDesc, ct.IsCreditCard, ct.HasBankAccount,PaymentSystem FROM " _
        & "tdPaymentConditions as pc, tdCollectionTypes as ct WHERE pc.ConditionID = '" _
        & Replace(oItem.oPaymentInfo.sPaymentType, "'", "''") _
        & "' AND pc.CollectionType = ct.CollectionTypeID"

        rsTmp = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

        ' When no condition matches, the payment line reads "as stored". The SMS shop always shows
        ' the payable-on-invoice text, and other shops show the translated condition description.
        If rsTmp.EOF Then
            s.bAppend(sMo(8) & "&nbsp;" & gsTranslateUserLanguage(oItem.oClientInfo, "wie hinterlegt", oItem.sLanguage) & vbCrLf)
        Else
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                s.bAppend(sMo(8) & "&nbsp;" & gsTranslateUserLanguage(oItem.oClientInfo, "Zahlbar bei Rechnungserhalt", oItem.sLanguage) & vbCrLf)
            Else
                s.bAppend(sMo(8) & "&nbsp;" & gsTranslateUserLanguage(oItem.oClientInfo, rsTmp.Fields("ConditionDesc").sValue, oItem.sLanguage) & vbCrLf)
            End If
        End If

        s.bAppend("</TD>" & sNL)
        s.bAppend("</TR>" & sNL)

        ' Card or bank details are shown only on the web page, not in mail.
        If Not oItem.bMail Then
            s.bAppend("<TR>" & sNL)
            ' The card table is shown only when the collection type is a credit card and no
            ' external PaymentSystem is set. With a payment system, the card data is handled
            ' elsewhere, so nothing is listed.
            If rsTmp.Fields("IsCreditCard").bValue And (rsTmp.Fields("PaymentSystem").sValue = "") Then
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & sNL)
                s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & sNL)

                'Kartentyp 
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                s.bAppend(sMo(0) & sSpace & sNL)
                s.bAppend("</TD>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                ' The card type is shown as its description from tdCreditCards, looked up by the
                ' stored card ID, with "" when there is no match.
                s.bAppend(gsGetDBValue(oItem.oClientInfo, "CreditCardDesc", "tdCreditCards",
                "CreditCardID='" & Replace(oItem.oPaymentInfo.sCreditCardTyp, "'", "''") & "'", "") _
                & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)

                'Kartennummer 
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                s.bAppend(sMo(1) & sSpace & sNL)
                s.bAppend("</TD>" & sNL)
                s.bAppend("<TD nobreak Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                ' Card number and check number share one cell, separated by " - ".
                s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sCreditCardNumber) & sNL _
                & vbCrLf)
                s.bAppend("&nbsp;-&nbsp;")
                s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sCreditCardCheckNumber) & sNL _
                & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)

                'Gültig bis
                s.bAppend("<TR>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                s.bAppend(sMo(2) & sSpace & sNL)
                s.bAppend("</TD>" & sNL)
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sCreditCardValidToMonth))
                s.bAppend("&nbsp;/&nbsp;")
                s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sCreditCardValidToYear) & vbCrLf)
                s.bAppend("</TD>" & sNL)
                s.bAppend("</TR>" & sNL)

                ' Karteninhaber
                If oItem.oPaymentInfo.sCreditCardOwner <> "" Then
                    ' The card-owner row is left out when no owner was entered.
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                    s.bAppend(sMo(3) & sSpace & sNL)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                    s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sCreditCardOwner) & vbCrLf)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)
                End If

                s.bAppend("</TABLE>" & sNL)
                s.bAppend("</TD>" & sNL)
            ElseIf rsTmp.Fields("HasBankAccount").bValue And (rsTmp.Fields("PaymentSystem").sValue = "") Then
                If oItem.oPaymentInfo.sBank <> "" Then

                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & sNL)
                    s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & sNL)

                    'Bank
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                    s.bAppend(sMo(4) & sSpace & sNL)

                    s.bAppend("</TD>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                    s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sBank) & sNL _
                    & vbCrLf)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)

                    'Bankleitzahl
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                    s.bAppend(sMo(5) & sSpace & sNL)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                    s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sBankNumber) & vbCrLf)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)

                    'Konto
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                    s.bAppend(sMo(6) & sSpace & sNL)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                    s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sBankAccountNumber) & vbCrLf)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)

                    'Kontoinhaber
                    s.bAppend("<TR>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & sNL)
                    s.bAppend(sMo(7) & sSpace & sNL)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""90%"">" & sNL)
                    s.bAppend(oItem.gsConvertInputValue2(oItem.oPaymentInfo.sBankAccountOwner) & vbCrLf)
                    s.bAppend("</TD>" & sNL)
                    s.bAppend("</TR>" & sNL)

                    s.bAppend("</TABLE>" & sNL)
                    s.bAppend("</TD>" & sNL)
                End If
            Else
                ' Any other payment kind gets a single empty cell, so the row still has content.
                s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & sNL)
                s.bAppend("" & sNL)
                s.bAppend("</TD>" & sNL)
            End If
            s.bAppend("</TR>" & sNL)

        End If
        ' The recordset reference is dropped once all of its fields have been read.
        rsTmp = Nothing
        msGetPaymentDetail = s.sString
    End Function
#End Region

#Region "msGetMailOption"
    ''' <summary>
    ''' Emits a row with the translated prompt and a combo named "cboMail". The combo's values "0;1"
    ''' and its two labels are split on the ";" separator in parallel, so value 0 maps to the HTML
    ''' confirmation and value 1 to the text one. It uses vbCrLf throughout, because it is reached
    ''' only outside mail mode.
    ''' </summary>
    Private Shared Function msGetMailOption(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sMo() As String

        Dim s1() As String = {"Format der Bestellbestätigung", "komplette Bestätigung im HTML-Format",
        "minimale Bestätigung im Text-Format", "keine E-Mailbestätigung"}
        sMo = s1
        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)

        s.bAppend("<TR>" & vbCrLf)
        s.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
        s.bAppend(sMo(0) & "&nbsp;" & vbCrLf)
        s.bAppend(AspCombo.gsWriteListCombo(oItem.oClientInfo, "cboMail", "0;1", sMo(1) & ";" & sMo(2), "", "", ";"))
        s.bAppend("</TD>" & vbCrLf)
        s.bAppend("</TR>" & vbCrLf)
        msGetMailOption = s.sString
    End Function
#End Region

#Region "msGetFinalActionButton"
    ''' <summary>
    ''' Works out where the Back button leads, then writes the Back and Send order submit buttons
    ''' side by side between 5% spacer cells.
    ''' </summary>
    Private Shared Function msGetFinalActionButton(oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim sMo() As String

        Dim s1() As String = {"Zurück", "Bestellung absenden"}
        sMo = s1


        gbTranslateUserLanguageArray(oItem.oClientInfo, sMo, oItem.sLanguage)
        Dim sID As String
        Dim sIDNEXT As String
        Dim bValid As Boolean
        ' A customer-ID client value of 0, which is also the default, takes the first branch. In
        ' both branches, an empty or "0" payment type, or a credit-card type, gives bValid True.
        If glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, 0)) = 0 Then

            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
            oItem.oPaymentInfo.gReadCustomer(oItem)


            ' For the first branch, any other payment type gives bValid False only when
            ' gbValidateInput returns True, and True otherwise.
            If oItem.oPaymentInfo.sPaymentType = "" Or oItem.oPaymentInfo.sPaymentType = "0" Then
                bValid = True
            ElseIf oItem.oPaymentInfo.bCreditCard(oItem) Then
                bValid = True
            ElseIf oItem.oPaymentInfo.gbValidateInput(oItem) Then
                bValid = False
            Else
                bValid = True
            End If
        Else
            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
            oItem.oPaymentInfo.gReadCustomer(oItem)

            ' With a stored customer ID, any other payment type gives bValid False, with no input
            ' check.
            If oItem.oPaymentInfo.sPaymentType = "" Or oItem.oPaymentInfo.sPaymentType = "0" Then
                bValid = True
            ElseIf oItem.oPaymentInfo.bCreditCard(oItem) Then
                bValid = True
            Else
                bValid = False
            End If

        End If

        s.bAppend("<TR>" & vbCrLf)
        s.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>" & vbCrLf)
        s.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
        s.bAppend("<TR >" & vbCrLf)

        s.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

        ' The SMS shop goes back to the order step. With a payment condition, Back leads to the
        ' payment step when bValid is True and to the shipping step when it is False. Without a
        ' condition, it always leads to shipping. For example, a known customer with a bank type
        ' and a condition goes back to shipping.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            sID = oItem.wfShoppingCartOrder
        ElseIf ASPWebShopPayCondition.gsGetCondition(oItem) <> "" Then
            If bValid Then
                sID = oItem.wfShoppingCartPayment
            Else
                sID = oItem.wfShoppingCartShipping
            End If
        Else
            sID = oItem.wfShoppingCartShipping
        End If

        ' The send button always targets the thanks step.
        sIDNEXT = oItem.wfShoppingCartThanks

        ' Each button's name is its target step ID, so the posted form shows which button was
        ' pressed by the field name it sends. The style is looked up per step ID as well.
        s.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%""><input type=""submit"" " _
        & " value=""" & sMo(0) & """ " _
        & " name=""" & sID & """ " _
        & " " & ASPWebShopLink.gsGetButtonStyle(oItem, sID) & " ></td>")

        s.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%""><input type=""submit"" " _
        & " value=""" & sMo(1) & """ " _
        & " name=""" & sIDNEXT & """ " _
        & " " & ASPWebShopLink.gsGetButtonStyle(oItem, sIDNEXT) & " ></td>")

        s.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

        s.bAppend("</TR>" & vbCrLf)
        s.bAppend("</TABLE>" & vbCrLf)
        s.bAppend("</td>" & vbCrLf)

        s.bAppend("</TR>" & vbCrLf)
        msGetFinalActionButton = s.sString
    End Function
#End Region

#End Region

End Class
