' Builds the HTML for the payment-selection step of the web shop's shopping cart and returns it as
' a string. gsGetPayment makes sure the item carries an ASPWebShopPaymentInfo, filled from the
' customer when it is first created, and wraps the markup from msGetPaymentInfo in a padded outer
' table. msGetPaymentInfo adds a title row and stacks the header, detail and button rows, each
' returned as complete rows, inside an inner table. msGetPaymentDetail turns the shop's payment
' conditions into radio-button rows, adding credit-card fields, bank-account fields or an empty
' cell depending on the collection type read from the database. Every label starts as German text
' and is sent through the user-language translation for oItem.sLanguage before it is written out.
Imports dorrador.IBase.ProcessData
Imports dorrador.IBase.GeneralData
Imports dorrador.IBase.AuftragData
Imports dorrador.IBase.DeliveryData
Imports dorrador.FrontendSystem.Products
Imports dorrador.IBase.WebData
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BaseComponents.General
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main.Enumerations
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.BaseComponents.AttributeMethods
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendSystem.AspTools.AspCombo
Imports dorrador.Sys.Tools
Imports dorrador.IBase


''' <summary>
''' All members are Shared and take the shop item as a parameter; the only state they share is
''' oItem.oPaymentInfo, which the entry point creates and the detail renderer reads.
''' </summary>
Public Class ASPWebShopPayment

  ''' <summary>
  ''' Public entry point for the payment page. Payment info has to exist before msGetPaymentInfo
  ''' runs, because msGetPaymentDetail reads sMsg, sPaymentType and the card and bank fields from
  ''' oItem.oPaymentInfo without checking for Nothing.
  ''' </summary>
  Public Shared Function gsGetPayment(ByVal oItem As ASPWebShopItem) As String

    Dim fs As New FastString

    ' An existing payment-info object is reused as it is, so the values it already holds are shown
    ' again instead of being read from the customer once more.
    If oItem.oPaymentInfo Is Nothing Then
      oItem.oPaymentInfo = New ASPWebShopPaymentInfo
      oItem.oPaymentInfo.gReadCustomer(oItem)
    End If


    ' Three-cell row: 2% empty gutters on each side of a 96% content cell that holds the whole
    ' payment block.
    fs.bAppend("<TABLE width=""100%"">" & vbCrLf)
    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<TD width=""2%"">" & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("<TD width=""96%"">" & vbCrLf)
    fs.bAppend(msGetPaymentInfo(oItem) & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("<TD width=""2%"">" & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)
    fs.bAppend("</TABLE>" & vbCrLf)


    Return fs.sString

  End Function

  ''' <summary>
  ''' Puts the translated title row above a nested table whose rows come from the header, detail and
  ''' button helpers, in that order.
  ''' </summary>
  Private Shared Function msGetPaymentInfo(ByVal oItem As ASPWebShopItem) As String
    Dim fs As New FastString
    Dim i As Integer
    Dim sPayment() As String


    '### BEGIN Texte laden
    ReDim sPayment(0)
    ' The array is handed to gbTranslateUserLanguageArray before any entry is used, so each index
    ' must keep the meaning given here; the same pattern is repeated in every method below.
    sPayment(0) = "Zahlungsart"
    Call gbTranslateUserLanguageArray(oItem.oClientInfo, sPayment, oItem.sLanguage)
    '### END Texte laden


    fs.bAppend("<TABLE width=""100%"">" & vbCrLf)
    fs.bAppend("<!-- BEGIN Überschrift -->" & vbCrLf)
    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & vbCrLf)
    fs.bAppend(sPayment(0) & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)
    fs.bAppend("<!-- END Überschrift -->" & vbCrLf)
    fs.bAppend("<TR >" & vbCrLf)
    fs.bAppend("<TD width=""100%"">" & vbCrLf)
    ' Each helper returns finished <TR> rows, so their strings can be appended directly into this
    ' table without further wrapping.
    fs.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)
    fs.bAppend("<!-- BEGIN Kopfzeile -->" & vbCrLf)
    fs.bAppend(msGetPaymentHeader(oItem))
    fs.bAppend("<!-- END Kopfzeile -->" & vbCrLf)
    fs.bAppend("<!-- BEGIN Payment -->" & vbCrLf)
    fs.bAppend(msGetPaymentDetail(oItem))
    fs.bAppend("<!-- END Payment -->" & vbCrLf)
    fs.bAppend("<!-- BEGIN Summenzeilen -->" & vbCrLf)
    fs.bAppend(msGetPaymentActionButton(oItem))
    fs.bAppend("<!-- END Summenzeilen -->" & vbCrLf)
    fs.bAppend("</TABLE>" & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)
    fs.bAppend("</TABLE>" & vbCrLf)

    Return fs.sString


  End Function

  ''' <summary>
  ''' Returns one row with a single cell holding the translated prompt for choosing a payment type.
  ''' </summary>
  Private Shared Function msGetPaymentHeader(ByVal oItem As ASPWebShopItem) As String

    Dim fs As New FastString
    Dim sPayment() As String

    '### BEGIN Texte laden
    ReDim sPayment(0)
    sPayment(0) = "Eingabe Ihrer Zahlungsart"
    Call gbTranslateUserLanguageArray(oItem.oClientInfo, sPayment, oItem.sLanguage)
    '### END Texte laden

    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & vbCrLf)
    fs.bAppend(sPayment(0) & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)

    Return fs.sString

  End Function

  ''' <summary>
  ''' Renders one row per payment condition: a radio button, the translated condition description,
  ''' and a cell whose contents depend on the condition's collection type. Example: a condition
  ''' string of "3;7" gives two rows, with form fields named like txtCardNumber3 and txtCardNumber7.
  ''' </summary>
  Private Shared Function msGetPaymentDetail(ByVal oItem As ASPWebShopItem) As String

    Dim fs As New FastString
    Dim sPayment() As String
    Dim i As Integer

    'Credit Card, BankAccount, ..
    Dim oRs As Recordset
    Dim sSQL As String

    'Read Payment-Conditions
    Dim sCondition As String = ASPWebShopPayCondition.gsGetCondition(oItem)
    ' The condition string is a semicolon-separated list of condition IDs, and each element
    ' becomes one candidate row in the loop below.
    Dim asCondition() As String = Split(sCondition, ";")

    Dim j As Integer
    Dim sCondKey As String

    '### BEGIN Texte laden
    ReDim sPayment(8)
    sPayment(0) = "Kartentyp *"
    sPayment(1) = "Kartennummer * Prüfz."
    sPayment(2) = "Gültig Bis (MM/JJ) *"
    sPayment(3) = "Karteninhaber (falls abweichend)"
    sPayment(4) = "Bank *"
    sPayment(5) = "Bankleitzahl *"
    sPayment(6) = "Kontonummer *"
    sPayment(7) = "Kontoinhaber (falls abweichend)"
    sPayment(8) = "Die mit * markierten Felder <B>müssen</B> angegeben werden."
    ' Runs before translation, so when the verifying property is "-1" the translation key itself
    ' changes: "Kartennummer * Prüfz." becomes "Kartennummer * Prüfz. *", marking the check number
    ' as required.
    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPROPERTY_VERIFYING_REQUIRED, i, False) = "-1" Then sPayment(1) = sPayment(1) + " *"
    Call gbTranslateUserLanguageArray(oItem.oClientInfo, sPayment, oItem.sLanguage)
    '### END Texte laden


    'Read Properties + Set Readonly
    i = 0
    ' When this read-only property is "-1", the loop shows only the condition that matches the
    ' stored payment type instead of all of them.
    Dim sRO As String = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPROPERTY_MASK_READONLY, i, False)

    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
    fs.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)

      'Entweder durch Kundendienst eingegeben
      If oItem.oPaymentInfo.sMsg <> "" Then
        ' A non-empty message from the stored payment info becomes a bold row spanning all three
        ' columns, placed above the condition rows.
        fs.bAppend("<TR>" & vbCrLf)
        fs.bAppend("<TD align=""Center"" colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
        fs.bAppend("<B>" & vbCrLf)
        ' Yellow text is used for the SMS shop modulation and red for every other modulation.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
          fs.bAppend("<FONT Color=YELLOW>" & vbCrLf)
        Else
          fs.bAppend("<FONT Color=RED>" & vbCrLf)
        End If
        fs.bAppend(oItem.oPaymentInfo.sMsg & vbCrLf)
        fs.bAppend("</FONT>" & vbCrLf)
        fs.bAppend("</B>" & vbCrLf)
        fs.bAppend("</TD>" & vbCrLf)
        fs.bAppend("</TR>" & vbCrLf)
      Else
        'oder durch Webshop eingegeben
      End If

      ' Loops over every element of the split list, including empty ones.
      For j = 0 To UBound(asCondition)
        ' And binds tighter than Or, so this reads (read-only and matching) or not read-only.
        ' Example: sRO "-1", conditions "3;7", stored type "7" gives only the row for 7; any other
        ' sRO value gives both rows.
        If sRO = "-1" And asCondition(j) = oItem.oPaymentInfo.sPaymentType Or sRO <> "-1" Then
          ' Val reads the leading digits of the element and CLng makes them an integer, so "12"
          ' gives 12 and a non-numeric element gives 0. The join supplies the condition's
          ' description together with its collection type's credit-card, bank-account and
          ' payment-system columns.
          sSQL = "Select pc.ConditionDesc, ct.IsCreditCard, ct.HasBankAccount,ct.PaymentSystem  FROM tdPaymentConditions as pc, tdCollectionTypes as ct WHERE pc.ConditionID = " & CLng(Val(asCondition(j))) & " AND pc.CollectionType = ct.CollectionTypeID"
          oRs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD align=""Center"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & vbCrLf)
          ' Precedence again: (stored type equals this condition) Or (no stored type And first
          ' element). The stored choice is preselected, and the first condition is preselected
          ' when nothing is stored yet.
          If oItem.oPaymentInfo.sPaymentType = asCondition(j) Or oItem.oPaymentInfo.sPaymentType = "" And j = 0 Then
            ' The radio value is the raw condition string, and every field below gets the same
            ' suffix, so each condition's inputs post under their own names.
            fs.bAppend("<INPUT Type=""Radio"" checked Name=""optPayment"" value=""" & asCondition(j) & """></INPUT>" & vbCrLf)
          Else
            fs.bAppend("<INPUT Type=""Radio"" Name=""optPayment"" value=""" & asCondition(j) & """></INPUT>" & vbCrLf)
          End If
          fs.bAppend("</TD>" & vbCrLf)

          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
          ' The database description is translated in the same way as the fixed labels.
          fs.bAppend(gsTranslateUserLanguage(oItem.oClientInfo, oRs.Fields("ConditionDesc").sValue, oItem.sLanguage) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)

        ' Credit-card fields appear only when IsCreditCard is -1 and no PaymentSystem is set. This
        ' branch is tested first, so a type flagged as both credit card and bank account gets the
        ' card fields.
        If oRs.Fields("IsCreditCard").lValue = -1 And oRs.Fields("PaymentSystem").sValue = "" Then

          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""60%"">" & vbCrLf)
          fs.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Payment") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)
          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(0) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          ' The combo is filled from the "CreditCards" source and preselects the stored card type.
          fs.bAppend(gsWriteDataCombo(oItem.oClientInfo, "cboCreditCard" & asCondition(j), "CreditCards", "", "", oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardTyp), False))
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(1) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""40%"">" & vbCrLf)
          ' Stored values pass through gsConvertInputValue before they are placed in the Value
          ' attributes, here and for every input below.
          fs.bAppend("<INPUT maxlength=""20"" Name=""txtCardNumber" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardNumber) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""10%"">" & vbCrLf)
          fs.bAppend("<INPUT Size=""4"" maxlength=""4"" Name=""txtCardCheckNumber" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardCheckNumber) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(2) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          ' Two 2-character boxes for month and year, matching the MM/JJ format in label 2.
          fs.bAppend("<INPUT Size=""2"" maxlength=""2"" Name=""txtValidToMonth" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardValidToMonth) & """ ></INPUT>")
          fs.bAppend("&nbsp;/&nbsp;")
          fs.bAppend("<INPUT Size=""2"" maxlength=""2"" Name=""txtValidToYear" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardValidToYear) & """ ></INPUT>")
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(3) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD COLSPAN=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend("<INPUT maxlength=""50"" Name=""txtCardOwner" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sCreditCardOwner) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("</TABLE>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)

        ElseIf oRs.Fields("HasBankAccount").lValue = -1 And oRs.Fields("PaymentSystem").sValue = "" Then

          ' Bank-account fields for collection types with HasBankAccount -1 and no PaymentSystem,
          ' using labels 4 to 7.
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""60%"">" & vbCrLf)
          fs.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Payment") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(4) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend("<INPUT maxlength=""50"" Name=""txtBank" & asCondition(j) & """, Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sBank) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(5) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend("<INPUT maxlength=""20"" Name=""txtBankNumber" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sBankNumber) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(6) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend("<INPUT maxlength=""20"" Name=""txtAccountNumber" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sBankAccountNumber) & """ ></INPUT>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("<TR>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend(sPayment(7) & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""50%"">" & vbCrLf)
          fs.bAppend("<INPUT maxlength=""50"" Name=""txtAccountOwner" & asCondition(j) & """ Value=""" & oItem.gsConvertInputValue(oItem.oPaymentInfo.sBankAccountOwner) & """ ></INPUT>")
          fs.bAppend("</TD>" & vbCrLf)
          fs.bAppend("</TR>" & vbCrLf)

          fs.bAppend("</TABLE>" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)
        Else
          ' Other types, including any with a PaymentSystem set, get an empty third cell, so every
          ' row keeps the three columns that the message and footer rows span.
          fs.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""60%"">" & vbCrLf)
          fs.bAppend("" & vbCrLf)
          fs.bAppend("</TD>" & vbCrLf)

        End If

        fs.bAppend("</TR>" & vbCrLf)
        ' The recordset reference is dropped after each condition, and the next matching element
        ' assigns a new one.
        oRs = Nothing
      End If
    Next j

    ' Footer row spanning three columns with the note about fields marked with *.
    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<TD colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
    fs.bAppend(sPayment(8) & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)

    ' Closes the nested table, its cell and the row opened before the message row, in reverse
    ' order.
    fs.bAppend("</TABLE>" & vbCrLf)
    fs.bAppend("</TD>" & vbCrLf)

    fs.bAppend("</TR>" & vbCrLf)


    Return fs.sString

  End Function
  ''' <summary>
  ''' Back and forward are both submit buttons whose name is the target step's identifier, so the
  ''' posted form shows by button name which way the user went.
  ''' </summary>
  Private Shared Function msGetPaymentActionButton(ByVal oItem As ASPWebShopItem) As String

    Dim fs As New FastString
    Dim sPayment() As String

    '### BEGIN Texte laden
    ReDim sPayment(1)
    sPayment(0) = "Zurück"
    sPayment(1) = "Weiter"
    Call gbTranslateUserLanguageArray(oItem.oClientInfo, sPayment, oItem.sLanguage)
    '### END Texte laden


    Dim sNext As String
    Dim sContinue As String

    fs.bAppend("<TR>" & vbCrLf)
    fs.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>" & vbCrLf)
    fs.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
    fs.bAppend("<TR >" & vbCrLf)


    fs.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

    ' The back target depends on the modulation: the order step in the SMS shop and the shipping
    ' step otherwise. Forward always goes to the final step.
    If oItem.sModulation = oItem.wfModulationSMSShop Then
      sNext = oItem.wfShoppingCartOrder
    Else
      sNext = oItem.wfShoppingCartShipping
    End If
    sContinue = oItem.wfShoppingCartFinal

    ' gsGetButtonStyle receives the same step name as the button, so the style is looked up for
    ' each target.
    fs.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%""><input type=""submit""  value=""" & sPayment(0) & """  name=""" & sNext & """  " & ASPWebShopLink.gsGetButtonStyle(oItem, sNext) & " ></td>")
    fs.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%""><input type=""submit""  value=""" & sPayment(1) & """  name=""" & sContinue & """  " & ASPWebShopLink.gsGetButtonStyle(oItem, sContinue) & " ></td>")
    fs.bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

    fs.bAppend("</TR>" & vbCrLf)
    fs.bAppend("</TABLE>" & vbCrLf)
    fs.bAppend("</td>" & vbCrLf)
    fs.bAppend("</TR>" & vbCrLf)

    Return fs.sString

  End Function


End Class
