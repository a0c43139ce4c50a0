' Builds the HTML of the order confirmation page as one string. gsGetThanks loads payment info if
' it is missing and reads the order ID from the client values into oItem.lOrderID. It then wraps
' msGetThanksInfo in a padded layout table. msGetThanksInfo places a title row over an inner table
' that holds msGetThanksHeader and then msGetThanksDetail. Header and detail both branch on
' whether lOrderID is nonzero (a completed order) or zero (an error), and on whether the SMS shop
' modulation is active. msGetThanksDetail also clears the order-related client values, so lOrderID
' has to be read before any rendering starts.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.IWebshopAddIns
Imports dorrador.IWebshopModulation.FrontEndApp.Webshop

''' <summary>
''' Ausgabe der Bestellbestätigung
''' </summary>
Public Class ASPWebShopThanks

    ''' <summary>
    ''' Returns the complete confirmation markup. Payment info is created and read from the customer
    ''' only when oItem has none, so an existing instance is kept as it is.
    ''' </summary>
    Public Shared Function gsGetThanks(ByVal oItem As ASPWebShopItem) As String
        Dim sBasket As New FastString
        If oItem.oPaymentInfo Is Nothing Then
            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
            oItem.oPaymentInfo.gReadCustomer(oItem)
        End If

        ' A missing order ID falls back to 0, and 0 makes the header and detail render the error
        ' text instead of the thanks. This assignment must come before msGetThanksInfo, because
        ' both of its sub-sections read oItem.lOrderID.
        oItem.lOrderID = glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID, 0))

        sBasket.bAppend("<TABLE width=""100%"">" & vbCrLf)

        ' Gap
        sBasket.bAppend("<TR>" & vbCrLf)
        ' The outer row is split 2% / 96% / 2%, with empty cells as side margins around the
        ' content cell.
        sBasket.bAppend("<TD width=""2%"">" & vbCrLf)
        sBasket.bAppend("</TD>" & vbCrLf)

        ' Basket
        sBasket.bAppend("<TD width=""96%"">" & vbCrLf)

        ' Content
        sBasket.bAppend(msGetThanksInfo(oItem) & vbCrLf)

        ' Gap
        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("<TD width=""2%"">" & vbCrLf)
        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("</TR>" & vbCrLf)

        'Close
        sBasket.bAppend("</TABLE>" & vbCrLf)

        ' Runs after rendering, so a later call that reads the order ID gets the default 0 and
        ' shows the error branch.
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID)

        gsGetThanks = sBasket.sString
    End Function

    ''' <summary>
    ''' Inhalt der Bestellbestätigung
    ''' </summary>
    Private Shared Function msGetThanksInfo(ByVal oItem As ASPWebShopItem) As String
        Dim sBasket As New FastString
        ' One-element arrays are used because gbTranslateUserLanguageArray translates arrays in
        ' place.
        Dim sText(0) As String
        Dim sTitle(0) As String

        ' The SMS shop shows a thank-you heading. Every other modulation uses "Abschluss" for the
        ' heading too. sText is only used inside the HTML comment markers.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            sTitle(0) = "Vielen Dank für Ihre Bestellung"
            sText(0) = "Abschluss"
        Else
            sTitle(0) = "Abschluss"
            sText(0) = "Abschluss"
        End If
        ' Both arrays are translated into oItem.sLanguage before use, so the title and the markers
        ' come out in the user's language.
        gbTranslateUserLanguageArray(oItem.oClientInfo, sTitle, oItem.sLanguage)
        gbTranslateUserLanguageArray(oItem.oClientInfo, sText, oItem.sLanguage)
        sBasket.bAppend("<TABLE width=""100%"">" & vbCrLf)

        sBasket.bAppend("<!-- BEGIN " & sText(0) & " -->" & vbCrLf)

        '' Überschrift
        sBasket.bAppend("<TR>" & vbCrLf)
        sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & vbCrLf)
        sBasket.bAppend(sTitle(0) & vbCrLf)
        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("</TR>" & vbCrLf)
        sBasket.bAppend("<!-- END " & sText(0) & " -->" & vbCrLf)

        '' Bestellung
        sBasket.bAppend("<TR >" & vbCrLf)
        sBasket.bAppend("<TD width=""100%"">" & vbCrLf)

        ' The inner table takes its style attributes from ASPWebShopLink for the "Main" table.
        sBasket.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)
        sBasket.bAppend("<!-- BEGIN " & oItem.wfStyleCaptionShoppingCartHeader & " -->" & vbCrLf)
        ' This can add nothing at all: for a successful SMS shop order the header function returns
        ' an empty string.
        sBasket.bAppend(msGetThanksHeader(oItem))
        sBasket.bAppend("<!-- END " & oItem.wfStyleCaptionShoppingCartHeader & " -->" & vbCrLf)

        sBasket.bAppend("<!-- BEGIN " & oItem.wfStyleCaptionShoppingCartThanks & " -->" & vbCrLf)
        sBasket.bAppend(msGetThanksDetail(oItem))
        sBasket.bAppend("<!-- END " & oItem.wfStyleCaptionShoppingCartThanks & " -->" & vbCrLf)

        sBasket.bAppend("</TABLE>" & vbCrLf)

        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("</TR>" & vbCrLf)

        sBasket.bAppend("</TABLE>" & vbCrLf)
        msGetThanksInfo = sBasket.sString
    End Function

    ''' <summary>
    ''' Artikelkopfzeile erzeugen
    ''' </summary>
    ''' <remarks>This function gets the actual header and starts with the basket header</remarks>
    Private Shared Function msGetThanksHeader(ByVal oItem As ASPWebShopItem) As String
        Dim sBasket As New FastString
        ' For a completed SMS shop order the title row built in msGetThanksInfo already thanks the
        ' customer, so no header row is produced.
        If oItem.sModulation = oItem.wfModulationSMSShop And oItem.lOrderID <> 0 Then
            Return ""
        End If
        sBasket.bAppend("<TR>" & vbCrLf)
        sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & vbCrLf)
        ' A valid order shows the configured thanks heading from the shop properties. Order ID 0
        ' shows a translated "Fehler !" instead.
        If oItem.lOrderID <> 0 Then
            sBasket.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopDetailOrderHeadingThanks, 0, True) & vbCrLf)
        Else
            sBasket.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, "Fehler !", oItem.sLanguage) & vbCrLf)
        End If
        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("</TR>" & vbCrLf)

        msGetThanksHeader = sBasket.sString
    End Function

    ''' <summary>
    ''' Details in Artikelzeilen erzeugen
    ''' </summary>
    ''' <returns>Detail</returns>
    Private Shared Function msGetThanksDetail(ByVal oItem As ASPWebShopItem) As String
        Dim sBasket As New FastString
        Dim sCustomerNumber As String
        Dim sOrderNumber As String
        Dim sPaymentReference As String
        Dim sShopLink As String
        Dim sMemoRefText As String

        ' The array size depends on the modulation: the SMS shop uses entries 0 to 7 and other
        ' shops use 0 to 4. Entries 5 to 7 are read only inside the SMS branch further down.
        Dim sText() As String
        Dim sLink As String = ""

        If oItem.sModulation = oItem.wfModulationSMSShop Then
            ReDim sText(7)
            ' In the SMS shop texts, $1$ appears only in entry 6, and it is replaced by sLink when
            ' that row is written.
            sText(0) = "In Kürze erhalten Sie eine Bestätigung Ihrer Bestellung  per E-Mail (falls E-Mail Adresse angegeben). Wir hoffen Sie bald wieder in unserem SMSshop zu begrüßen und wünschen Ihnen viel Erfolg bei Ihrer Messebeteiligung."
            sText(1) = "Leider gab es bei der Verarbeitung Ihrer Bestellung ein technisches Problem. Möchten Sie den Software-Hersteller darüber informieren?"
            sText(2) = "Benachrichtigung an den Software-Hersteller senden"
            sText(3) = "Bei weiteren Fragen nutzen Sie bitte unsere SMS-Servicehotline:"
            sText(4) = "0123/ 45 67 - 890 "
            sText(5) = "Bitte beachten Sie, dass wir Ihnen keine Sammelrechnung ausstellen, sondern Ihnen die bestellten Leistungen seperat berechnen werden."
            sText(6) = "Beachten Sie bitte auch unser Serviceportal unter $1$."
            sText(7) = "Hier finden Sie viele weitere interessante Serviceleistungen und Informationen."
            ' sLink is set only for the SMS shop and stays empty otherwise.
            sLink = "<A HREF=""http://www.fairservice.example/service"" Target=""_blank"">www.fairservice.example/service</A>"
        Else
            ReDim sText(4)
            ' Here $1$ is replaced by the shop link after translation and memo handling.
            sText(0) = "Vielen Dank für Ihre Bestellung. In Kürze erhalten Sie eine Bestätigung Ihrer Bestellung  per E-Mail (falls E-Mail Adresse angegeben). Wir hoffen Sie bald wieder bei <NOBR>'$1$'</NOBR> begrüssen zu dürfen."
            sText(1) = "Leider gab es bei der Verarbeitung Ihrer Bestellung ein technisches Problem. Möchten Sie den Software-Hersteller darüber informieren?"
            sText(2) = "Benachrichtigung an den Software-Hersteller senden"
            sText(3) = "Ihre Kundennummer lautet:"
            sText(4) = "Ihre Belegnummer lautet:"
        End If

        ' translate
        gbTranslateUserLanguageArray(oItem.oClientInfo, sText, oItem.sLanguage)

        ' The shop link is the web page root, then "/Shop/", then the configured shop name; for
        ' example, root "R" and shop name "Demo" give "R/Shop/Demo".
        sShopLink = oItem.oClientInfo.sWebPageRoot
        sShopLink = sShopLink & "/Shop/" & ASPWebShopConfig.gsGetShopName(oItem)

        ' For non-B2B logins the address info is created if absent, and bShipping is set to False
        ' before the customer is read, so the customer is read with the shipping flag off.
        If oItem.bIsB2BLogin = False Then
            If oItem.oAddressInfo Is Nothing Then oItem.oAddressInfo = New ASPWebShopAddressInfo
            oItem.oAddressInfo.bShipping = False
            oItem.oAddressInfo.gReadCustomer(oItem)
        End If

        ' Both numbers are looked up by ID with "" as the default. With order ID 0 the order
        ' number is normally empty, but it is only shown on the success path.
        sCustomerNumber = gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID, "")
        sOrderNumber = gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID, "")
        sPaymentReference = ""
        ' A failure while reading the payment reference leaves it as "" instead of aborting the
        ' page. Error handling is reset right after that one call.
        On Error Resume Next
        sPaymentReference = gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValuePaymentReference, ""))
        On Error GoTo 0

        ' Mailauspot
        sMemoRefText = ASPWebShopMemoRef.sGetMemoText(oItem, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeThanks, oItem.sLanguage)
        If sMemoRefText <> "" Then
            sMemoRefText = Replace(sMemoRefText, "$Kundennummer$", sCustomerNumber)
            sMemoRefText = Replace(sMemoRefText, "$Belegnummer$", sOrderNumber)
            sMemoRefText = Replace(sMemoRefText, "$Zahlungsnummer$", sPaymentReference)
            sText(0) = sMemoRefText
        End If

        ' This runs after the memo substitution, so $1$ in either the default text or the memo
        ' text becomes the shop link.
        sText(0) = Replace(sText(0), "$1$", sShopLink)
        ' This row and cell stay open until the closing tags after the inner table, so the whole
        ' detail block sits in one cell of the caller's table.
        sBasket.bAppend("<TR>" & vbCrLf)
        sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)

        ' Hier wurden pro Lieferant werbliche Pixel eingebunden (Non Public)
        sBasket.bAppend(gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueAffilinet, "")))

        sBasket.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
        ' A nonzero order ID means success and shows the thanks text. Order ID 0 shows the problem
        ' message and the notify button.
        If oItem.lOrderID <> 0 Then

            sBasket.bAppend("<TR>" & vbCrLf)
            sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
            sBasket.bAppend(gsCStr(sText(0)))
            sBasket.bAppend("</TD>" & vbCrLf)
            sBasket.bAppend("</TR>" & vbCrLf)

            ' The SMS shop adds the service hotline lines, then a spacer, the note on separate
            ' billing, another spacer, the service portal link and a closing line. All rows span
            ' both columns.
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend("<NOBR>" & sText(3) & "</NOBR>" & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend("<NOBR>" & sText(4) & "</NOBR>" & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend("&nbsp;" & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend(sText(5) & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend("&nbsp;" & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend(Replace(sText(6), "$1$", sLink) & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
                sBasket.bAppend("<TR>" & vbCrLf)
                sBasket.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                sBasket.bAppend(sText(7) & vbCrLf)
                sBasket.bAppend("</TD>" & vbCrLf)
                sBasket.bAppend("</TR>" & vbCrLf)
            Else

                ' Outside the SMS shop, the two rows with customer number and order number appear
                ' only when no memo text exists; memo text can carry those numbers through its
                ' placeholders instead.
                If sMemoRefText = "" Then
                    sBasket.bAppend("<TR>" & vbCrLf)
                    sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                    sBasket.bAppend("<NOBR>" & sText(3) & "</NOBR>" & vbCrLf)
                    sBasket.bAppend("</TD>" & vbCrLf)
                    sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""95%"">" & vbCrLf)
                    sBasket.bAppend("<B>" & sCustomerNumber & "</B>" & vbCrLf)
                    sBasket.bAppend("</TD>" & vbCrLf)
                    sBasket.bAppend("</TR>" & vbCrLf)
                    sBasket.bAppend("<TR>" & vbCrLf)
                    sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
                    sBasket.bAppend("<NOBR>" & sText(4) & "</NOBR>" & vbCrLf)
                    sBasket.bAppend("</TD>" & vbCrLf)
                    sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""95%"">" & vbCrLf)
                    sBasket.bAppend("<B>" & sOrderNumber & "</B>" & vbCrLf)
                    sBasket.bAppend("</TD>" & vbCrLf)
                    sBasket.bAppend("</TR>" & vbCrLf)
                End If
            End If
        Else
            ' Error path: the problem message, then a submit button captioned with sText(2) and
            ' named oItem.wfShoppingCartShopError, styled by ASPWebShopLink for that name.
            sBasket.bAppend("<TR>" & vbCrLf)
            sBasket.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
            sBasket.bAppend(gsCStr(sText(1)))
            sBasket.bAppend("</TD>" & vbCrLf)
            sBasket.bAppend("</TR>" & vbCrLf)
            sBasket.bAppend("<TR>" & vbCrLf)
            sBasket.bAppend("<TD align=""center""  Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
            sBasket.bAppend("<input type=""submit""  value=""" & sText(2) & """  name=""" & oItem.wfShoppingCartShopError & """  " & ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartShopError) & " >")
            sBasket.bAppend("</TD>" & vbCrLf)
            sBasket.bAppend("</TR>" & vbCrLf)
        End If
        sBasket.bAppend("</TABLE>" & vbCrLf)
        ' These close the row and cell opened at the start of this method.
        sBasket.bAppend("</TD>" & vbCrLf)
        sBasket.bAppend("</TR>" & vbCrLf)
        '' Store Property
        If gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "")) = "" Then
            Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueAddress)
            Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueAddressShipping)
            Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax)
        End If

        ' These order-related values are cleared at the end of each render, so they are not
        ' carried into a later order or a reload of this page.
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID)
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderIDTemp)
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueMailType)
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderManual)
        Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePaymentReference)

        msGetThanksDetail = sBasket.sString
    End Function

End Class ' ASPWebShopThanks
