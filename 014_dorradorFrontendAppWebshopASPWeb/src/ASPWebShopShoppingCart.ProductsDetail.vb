Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main.Currencies
Imports dorrador.Sys.Tools.DataTypeFunctions


Partial Public Class ASPWebShopShoppingCart

    ''' <summary>
    ''' Builds the cart's product rows as HTML from the cart XML, one table row per product node,
    ''' plus a memo row when the product has a memo. It adds each line total into cSum, returns the
    ''' earliest delivery date through dtFirstDeliveryDate, and adds one tax entry per line. With
    ''' bEdit set, quantities, delivery dates and order fields become inputs; each input's name is a
    ''' prefix from oItem followed by the product ID, so a posted form can be matched back to its
    ''' product.
    ''' </summary>
    Private Shared Function msGetBasketProductsDetail(ByVal oItem As ASPWebShopItem, ByRef cSum As Decimal, ByVal bEdit As Boolean, ByRef dtFirstDeliveryDate As Date) As String
        Dim cPrice As Decimal
        Dim cSumTotal As Decimal
        Dim adVariants() As String
        Dim adVariantValues() As String
        Dim adProducts() As String
        Dim dtDeliveryDate As Date
        Dim bLink As Boolean
        Dim bShowPrice As Boolean
        Dim fsBasket As New Sys.Tools.FastString
        Dim xChild As Sys.Xml.XmlNode
        Dim xRoot As Sys.Xml.XmlNode
        Dim xDoc As Sys.Xml.XmlDocument
        Dim sCRLF As String
        Dim sClass As String
        Dim sClassFont As String
        Dim bDelivery As Boolean
        Dim bOrderField As Boolean
        Dim rsProd As Sys.Data.Recordset

        Dim sOrderField As String
        Dim sProductID As String
        Dim sVariant As String
        Dim dblQuantity As Decimal
        Dim sProductName As String
        Dim sProductMemo As String
        Dim dblPrice As Decimal
        Dim lPriceDecimals As Integer
        Dim intDecimals As Short
        Dim decPriceUnit As Decimal
        Dim sSalesUnit As String
        Dim lTaxGroup As Integer
        Dim lTaxKey As Integer
        Dim sPriceUnit As String
        Dim sMainVariant As String
        Dim sImageName As String
        Dim cTaxValue As Decimal
        Dim bTaxActive As Boolean
        Dim sCustomerCheckProductProperty As String
        Dim sCustomerCheckCustomerProperty As String
        Dim bExists As Boolean
        Dim sSQL As String

        Dim ex As Exception

        ' Mail output gets no line breaks between tags. Browser output gets CRLF after tags and
        ' always links product names to their detail pages.
        sCRLF = ""
        Dim ux As Integer

        ' Nothing for a Date is its minimum value. The loop treats that value as "no date yet", so
        ' an empty cart returns it unchanged.
        dtFirstDeliveryDate = Nothing

        If Not oItem.bMail Then
            sCRLF = Sys.Tools.StringFunctions.vbCrLf()
            bLink = True
        Else
            bLink = CBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropInMailWithLinkToShopDetailsView, 0, False))
        End If

        ' These three flags are read once per call and apply to every row. Any text in the article
        ' image property switches on a default delivery date in edit mode, and that text is read
        ' as a number of days from today.
        bDelivery = Sys.Tools.DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropShowClientDeliveryDateInMail, 0, False))
        bOrderField = Sys.Tools.DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropShowOrderFieldInMail, 0, False))
        sImageName = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropShowArticleImageInMail, 0, False)

        ' The customer restriction property holds a SQL condition that is ANDed with this
        ' customer's ID. If any tdCustomers row matches, the order field column is dropped for the
        ' whole table, so the row cells stay in step with each other.
        If bOrderField Then
            sCustomerCheckCustomerProperty = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropOrderFieldCustomerRestrictionFilter, 0, False)
            If Not sCustomerCheckCustomerProperty = "" Then
                bExists = gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sCustomerCheckCustomerProperty, wfEnumDataSources.wfDataSourceData)
                If bExists Then
                    bOrderField = False
                End If
            End If
        End If

        ' The root node is searched with "//", so it may sit at any depth in the loaded document.
        ' Each product node below it is then one cart line.
        xDoc = moLoadXML(oItem)

        xRoot = xDoc.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        ' The tax collection is replaced with a new empty one on every call, so entries from an
        ' earlier rendering do not stay in oItem.
        oItem.colTaxSums = New Sys.Tools.Collection


        For Each xChild In xRoot.selectNodes(oItem.wfClientValueProductsProduct)
            ' The stored product ID has the form "ProductID;Variant". Index 1 is read without a
            ' check, so the text must contain a semicolon, even when the variant part is empty.
            adProducts = Sys.Tools.StringFunctions.Split(msGetText(xChild, oItem.wfClientValueProductsProductID), ";")
            sProductID = adProducts(0)
            sVariant = adProducts(1)
            ' Option Strict is off, so the XML text converts implicitly to Decimal and Short here
            ' and at the price and decimals lines below. Text that cannot be converted makes these
            ' assignments fail.
            dblQuantity = msGetText(xChild, oItem.wfClientValueProductsProductQuantity)
            sProductName = msGetText(xChild, oItem.wfClientValueProductsProductName)
            sProductMemo = msGetText(xChild, oItem.wfClientValueProductsProductMemo)
            dblPrice = msGetText(xChild, oItem.wfClientValueProductsProductPrice)
            lPriceDecimals = Sys.Tools.DataTypeFunctions.glCInt(msGetText(xChild, oItem.wfClientValueProductsProductPriceDecimals))
            intDecimals = msGetText(xChild, oItem.wfClientValueProductsProductDecimals)
            dtDeliveryDate = Sys.Tools.DataTypeFunctions.gdtCDate(msGetText(xChild, oItem.wfClientValueProductsProductDeliveryDate))

            ' An undated product sets the first date to the current time and replaces any earlier
            ' date found so far. A dated product then wins only if it is earlier. Example: dates
            ' 10th, none and 5th give the 5th. A product with no date after that leaves the
            ' current time in place.
            If dtDeliveryDate = Nothing Then
                dtFirstDeliveryDate = Date.Now()
            Else
                ' The second test catches the first dated product. The start value is the minimum
                ' date, so the "greater than" comparison alone would never replace it.
                If dtFirstDeliveryDate > dtDeliveryDate Or dtFirstDeliveryDate = Nothing Then
                    dtFirstDeliveryDate = dtDeliveryDate
                End If
            End If

            sOrderField = msGetText(xChild, oItem.wfClientValueProductsProductOrderField)

            sMainVariant = msGetText(xChild, oItem.wfClientValueProductsProductMainVariant)
            ' The main variant text is a list of entries joined by "$;$". Each entry is later
            ' split on "$,$" into variant ID, quantity and display name. For example,
            ' "A1$,$2$,$Red$;$A2$,$1$,$Blue" gives two entries, and the first gives ID A1,
            ' quantity 2 and name Red.
            adVariants = Sys.Tools.StringFunctions.Split(sMainVariant, "$;$")
            ' The flag is true only when the product's VariantPrices value equals 0. It does not
            ' control tax. It chooses the per-variant layout in the description cell and the
            ' text-only variant lines at the end of the row.
            bTaxActive = glGetDBValue(oItem.oClientInfo, "VariantPrices", "tdProducts", "ProductID=" & Sys.Tools.DataTypeFunctions.glCInt(sProductID), -1, wfEnumDataSources.wfDataSourceData) = 0

            sSQL = "Select p.ProductNumber, p.Name1, p.Name2, p.Matchcode, p.PriceUnit, p.BaseUnit, isnull(Salesunit,baseunit) as SalesUnit From tdProducts as p WHERE p.ProductID = $1$"
            ' The product ID goes through an integer conversion before it replaces the
            ' placeholder, so only a number is placed into the SQL text.
            sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", CStr(Sys.Tools.DataTypeFunctions.glCInt(sProductID)), True)
            rsProd = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

            decPriceUnit = rsProd.Fields("PriceUnit").cValue
            ' A price unit of 0 is treated as 1, so the line total below never divides by zero.
            If decPriceUnit = 0 Then decPriceUnit = 1

            sSalesUnit = rsProd.Fields("SalesUnit").sValue

            ' A price unit other than 1 shows as a note under the product, made of the configured
            ' label, the unit count and the sales unit. Example: label, then "100", then "pcs".
            If decPriceUnit <> 1 Then
                sPriceUnit = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropPriceUnitText, 0, True) & " " & Sys.Tools.DataTypeFunctions.gsCStr(decPriceUnit) & " " & sSalesUnit
            Else
                sPriceUnit = ""
            End If

            ' The unit price is per price unit. Example: quantity 3 at 12.50 per 10 pieces gives 3
            ' × 12.50 / 10 = 3.75.
            cPrice = dblQuantity * dblPrice / decPriceUnit
            cSumTotal = cSumTotal + cPrice

            lTaxGroup = Sys.Main.Tax.glGetTaxGroup(oItem.oClientInfo, True, sProductID, oItem.lCustomerTax, oItem.sCustomerTaxEUCountry, -1)
            ' The tax key is looked up for the line's delivery date, or for today when the line
            ' has no date. A rate that changes between those dates therefore gives a different
            ' key.
            If dtDeliveryDate = Nothing Then
                lTaxKey = Sys.Main.Tax.glGetTaxKey(oItem.oClientInfo, lTaxGroup, oItem.sCustomerTaxEUCountry, Date.Today)
            Else
                lTaxKey = Sys.Main.Tax.glGetTaxKey(oItem.oClientInfo, lTaxGroup, oItem.sCustomerTaxEUCountry, dtDeliveryDate)
            End If

            ' On a B2B login the customer ID is read again from the client values for every
            ' product. The customer restriction check on the order field further down uses this
            ' value.
            If oItem.bIsB2BLogin Then oItem.lCustomerID = Sys.Tools.DataTypeFunctions.glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "0"))

            ' The empty Then branch leaves oItem.bNet unchanged when no customer is logged in (ID
            ' 0) or the shop runs the SMS modulation. Otherwise net pricing is the inverse of the
            ' customer's price type.
            If Sys.Tools.DataTypeFunctions.glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "0")) = 0 Or oItem.sModulation = oItem.wfModulationSMSShop Then
            Else
                oItem.bNet = Not oItem.bCustomerPriceType
            End If
            ' The tax amount comes from the line total, not the unit price, with the net flag
            ' telling the tax routine whether that total already includes tax.
            cTaxValue = Sys.Main.Tax.gcGetTaxValue2(oItem.oClientInfo, lTaxKey, cPrice, oItem.bNet)

            Call mAddTaxEntry(oItem, lTaxKey, cTaxValue, cPrice)

            fsBasket.bAppend("<TR>" & sCRLF)


            ' A product name ending in "***" switches the whole row to the error text styles.
            If Sys.Tools.StringFunctions.Right(sProductName, 3) = "***" Then
                sClass = oItem.wfStyleDetailShoppingCartErrorText
                sClassFont = oItem.wfStyleDetailShoppingCartErrorTextFont
            Else
                sClass = oItem.wfStyleDetailShoppingCartProduct
                sClassFont = oItem.wfStyleDetailShoppingCartProductFont
            End If


            fsBasket.bAppend("<TD Class=""" & sClass & """ >" & sCRLF)

            fsBasket.bAppend("<TABLE width=""100%"" BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0"" >" & sCRLF)
            fsBasket.bAppend("<TR>" & sCRLF)

            ' The simple layout, with the quantity in a two-column cell, is used when the product
            ' has no variant list, or when editing a product that is not in variant mode. A
            ' variant-mode product in edit mode instead shows its total quantity read-only, and
            ' gets its per-variant quantity inputs in the description cell.
            If (Not bTaxActive And bEdit) Or sMainVariant = "" Then

                fsBasket.bAppend("<TD Class=""" & sClass & """ colspan=2>" & sCRLF)
                If bEdit Then

                    ' The quantity is formatted with the product's own decimal count. The input is
                    ' named by the product ID prefix followed by the product ID.
                    fsBasket.bAppend("<INPUT size=""5"" name=""" & oItem.wfProductID & sProductID & """ Value=""" & Sys.Tools.DataTypeFunctions.gsFormatNumber(dblQuantity, intDecimals) & """ >")
                    fsBasket.bAppend("</INPUT>" & sCRLF)
                Else
                    fsBasket.bAppend(dblQuantity & sCRLF)
                End If

                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ width=""30%"">" & sCRLF)
                fsBasket.bAppend("<NOBR>")
                fsBasket.bAppend("&nbsp;" & rsProd.Fields("SalesUnit").sValue & sCRLF)
                fsBasket.bAppend("</NOBR>")
                fsBasket.bAppend("</TD>" & sCRLF)

            Else
                fsBasket.bAppend("<TD Class=""" & sClass & """ width=""50%"">" & sCRLF)
                fsBasket.bAppend("&nbsp;")
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ width=""20%"">" & sCRLF)
                fsBasket.bAppend(dblQuantity & sCRLF)
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ width=""30%"">" & sCRLF)
                fsBasket.bAppend("<NOBR>")
                fsBasket.bAppend("&nbsp;" & rsProd.Fields("SalesUnit").sValue & sCRLF)
                fsBasket.bAppend("</NOBR>")
                fsBasket.bAppend("</TD>" & sCRLF)
            End If
            fsBasket.bAppend("</TR>" & sCRLF)
            fsBasket.bAppend("</TABLE>" & sCRLF)

            fsBasket.bAppend("</TD>" & sCRLF)


            ' Text-only output leaves out the product number cell and writes a single space
            ' instead. The number is then shown in brackets after the description.
            If Not oItem.bTextOnly Then
                fsBasket.bAppend("<TD Class=""" & sClass & """>" & sCRLF)
                If bLink Then

                    fsBasket.bAppend(ASPWebShopLink.gsGetLink(oItem, rsProd.Fields("ProductNumber").sValue, sProductID, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClassFont) & _
                        "<BR>" & sPriceUnit & sCRLF)

                Else
                    fsBasket.bAppend(rsProd.Fields("ProductNumber").sValue & "<BR>" & sPriceUnit & sCRLF)
                End If
                fsBasket.bAppend("</TD>" & sCRLF)
            Else
                fsBasket.bAppend(" ")
            End If

            fsBasket.bAppend("<TD Class=""" & sClass & """ colspan=2 >" & sCRLF)
            If Not bTaxActive Then
                If bLink Then

                    ' A product with a variant is labelled with the name field of the first
                    ' variant entry only. That entry must have at least three "$,$" fields.
                    If Not sVariant = "" Then

                        adVariantValues = Sys.Tools.StringFunctions.Split(adVariants(0), "$,$")
                        fsBasket.bAppend( _
                        ASPWebShopLink.gsGetLink(oItem, sProductName & " - " & adVariantValues(2), sProductID & "&Variant=" & sVariant, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClassFont) & _
                            "<BR>" & sPriceUnit & sCRLF)

                    Else
                        fsBasket.bAppend( _
                        ASPWebShopLink.gsGetLink(oItem, sProductName, sProductID, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClassFont) & _
                            "<BR>" & sPriceUnit & sCRLF)

                    End If

                Else
                    If Not sVariant = "" Then
                        adVariantValues = Sys.Tools.StringFunctions.Split(adVariants(0), "$,$")
                        fsBasket.bAppend(sProductName & " - " & adVariantValues(2) & "<BR>" & sPriceUnit & sCRLF)

                    Else
                        fsBasket.bAppend(sProductName & "<BR>" & sPriceUnit & sCRLF)
                    End If

                End If

                If bEdit Then
                    ' The hidden fields send the product name, variant list and memo back with the
                    ' form. Each value is passed through gsConvertInputValue before it is placed
                    ' in the attribute.
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDEN" & sProductID & """ Value=""" & oItem.gsConvertInputValue(sProductName) & """ >")
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""" & oItem.wfMainVariantID & sProductID & """ Value=""" & oItem.gsConvertInputValue(sMainVariant) & """ >")
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""" & oItem.wfProductMemo & sProductID & """ Value=""" & oItem.gsConvertInputValue(sProductMemo) & """ >")


                End If

                If oItem.bTextOnly Then
                    fsBasket.bAppend(" (" & rsProd.Fields("ProductNumber").sValue & ") ")
                End If

            Else
                ' In variant mode the description cell holds a nested table: the product name row
                ' first, then one row per variant entry with its own quantity, unit and name.
                fsBasket.bAppend("<TABLE BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0"" >" & sCRLF)
                fsBasket.bAppend("<TR>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ colspan=3>" & sCRLF)
                fsBasket.bAppend(sProductName)
                If bEdit Then
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDEN" & sProductID & """ Value=""" & oItem.gsConvertInputValue(sProductName) & """ >")
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""" & oItem.wfProductMemo & sProductID & """ Value=""" & oItem.gsConvertInputValue(sProductMemo) & """ >")
                End If
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("</TR>" & sCRLF)

                If oItem.bTextOnly Then
                    fsBasket.bAppend(" (" & rsProd.Fields("ProductNumber").sValue & ") ")
                Else

                    For ux = 0 To Sys.Tools.BasicFunctions.UBound(adVariants)
                        adVariantValues = Sys.Tools.StringFunctions.Split(adVariants(ux), "$,$")

                        fsBasket.bAppend("<TR>" & sCRLF)

                        fsBasket.bAppend("<TD Class=""" & sClass & """>" & sCRLF)

                        If bEdit Then

                            ' Every variant's quantity input has the same name, the variant prefix
                            ' plus the product ID, so a post carries one value per variant under
                            ' that name.
                            fsBasket.bAppend("<INPUT size=""5"" name=""" & oItem.wfProductIDVariant & sProductID & """ Value=""" & Sys.Tools.DataTypeFunctions.gsFormatNumber(Sys.Tools.DataTypeFunctions.gcCCur(adVariantValues(1)), intDecimals) & """ >")
                            fsBasket.bAppend("</INPUT>" & sCRLF)
                        Else
                            fsBasket.bAppend(adVariantValues(1) & sCRLF)
                        End If

                        fsBasket.bAppend("</TD>" & sCRLF)
                        fsBasket.bAppend("<TD Class=""" & sClass & """ width=""30%"">" & sCRLF)
                        fsBasket.bAppend("<NOBR>")
                        fsBasket.bAppend("&nbsp;" & rsProd.Fields("SalesUnit").sValue & "&nbsp;")
                        fsBasket.bAppend("</NOBR>")
                        fsBasket.bAppend("</TD>" & sCRLF)

                        fsBasket.bAppend("<TD Class=""" & sClass & """>" & sCRLF)

                        If bLink Then

                            fsBasket.bAppend( _
                            ASPWebShopLink.gsGetLink(oItem, adVariantValues(2), sProductID & "&Variant=" & adVariantValues(0), oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClassFont) & _
                                "<BR>" & sPriceUnit & sCRLF)

                        Else
                            fsBasket.bAppend(adVariantValues(2) & "<BR>" & sPriceUnit & sCRLF)

                        End If

                        ' This hidden variant ID is written for each variant row even when not
                        ' editing, unlike the hidden fields of the non-variant layout, which need
                        ' bEdit.
                        fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""" & oItem.wfMainVariantID & sProductID & """ Value=""" & oItem.gsConvertInputValue(adVariantValues(0)) & """ >")


                        fsBasket.bAppend("</TD>" & sCRLF)

                        fsBasket.bAppend("</TR>" & sCRLF)
                    Next
                End If
                fsBasket.bAppend("</TABLE>" & sCRLF)
            End If

            fsBasket.bAppend("</TD>" & sCRLF)

            If bDelivery Then
                fsBasket.bAppend("<TD Class=""" & sClass & """ align=""left"">" & sCRLF)
                If bEdit Then
                    ' An undated line in edit mode gets a suggested date of today plus the
                    ' configured day count. Example: "3" on the 10th gives the 13th. With no such
                    ' setting the input is left empty.
                    If dtDeliveryDate = Nothing Then

                        If Not sImageName = "" Then
                            fsBasket.bAppend("<INPUT size=""10"" name=""" & oItem.wfDeliveryDate & sProductID & """ Value=""" & Sys.Tools.DataTypeFunctions.DateAdd("d", Sys.Tools.DataTypeFunctions.glCInt(sImageName), Date.Today) & """ >")
                        Else
                            fsBasket.bAppend("<INPUT size=""10"" name=""" & oItem.wfDeliveryDate & sProductID & """ Value="""" >")
                        End If


                    Else
                        fsBasket.bAppend("<INPUT size=""10"" name=""" & oItem.wfDeliveryDate & sProductID & """ Value=""" & dtDeliveryDate & """ >")
                    End If
                    fsBasket.bAppend("</INPUT>" & sCRLF)
                Else
                    ' Read-only output prints the date as it is, and an undated line prints the
                    ' minimum date value.
                    fsBasket.bAppend(Sys.Tools.DataTypeFunctions.gdtCDate(dtDeliveryDate) & sCRLF)
                End If

                fsBasket.bAppend("</TD>" & sCRLF)
            End If

            ' The order field cell is always written when the column is on, so the row stays
            ' aligned. Restrictions only decide whether the cell holds a value or an empty space.
            If bOrderField Then
                bShowPrice = True
                fsBasket.bAppend("<TD Class=""" & sClass & """ align=""left"">" & sCRLF)

                ' The product filter must match for the field to show. A failing query is caught
                ' and ignored, so the field keeps its current visibility.
                sCustomerCheckProductProperty = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropOrderFieldProductRestrictionFilter, 0, False)
                Try
                    If Not sCustomerCheckProductProperty = "" Then
                        bExists = gbDBExists(oItem.oClientInfo, "ProductID", "tdProducts", "ProductID=" & Sys.Tools.DataTypeFunctions.glCInt(sProductID) & " AND " & sCustomerCheckProductProperty, wfEnumDataSources.wfDataSourceData)
                        If Not bExists Then
                            bShowPrice = False
                        End If
                    End If
                Catch ex
                End Try
                ' A customer matching the customer filter hides the field on this row. The
                ' customer ID may have changed for a B2B login since the same check ran before the
                ' loop.
                sCustomerCheckCustomerProperty = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropOrderFieldCustomerRestrictionFilter, 0, False)
                Try
                    If Not sCustomerCheckCustomerProperty = "" Then
                        bExists = gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sCustomerCheckCustomerProperty, wfEnumDataSources.wfDataSourceData)
                        If bExists Then
                            bShowPrice = False
                        End If
                    End If
                Catch ex
                End Try

                If bShowPrice Then
                    If bEdit Then
                        ' The literal "<EMPTY>" marks a field with no stored text, so the input is
                        ' written without a value attribute.
                        If Not sOrderField = "<EMPTY>" Then
                            fsBasket.bAppend("<INPUT style=""width:100%"" name=""" & oItem.wfOrderField & sProductID & """ Value=""" & oItem.gsConvertInputValue(sOrderField) & """ >")
                        Else
                            fsBasket.bAppend("<INPUT style=""width:100%"" name=""" & oItem.wfOrderField & sProductID & """  >")
                        End If
                        fsBasket.bAppend("</INPUT>" & sCRLF)
                    Else
                        ' Read-only order field text is HTML-encoded, unlike the product names,
                        ' which are written as they are.
                        fsBasket.bAppend(Global.System.Net.WebUtility.HtmlEncode(sOrderField) & sCRLF)
                    End If
                Else
                    fsBasket.bAppend("&nbsp;" & sCRLF)
                End If
                fsBasket.bAppend("</TD>" & sCRLF)
            End If


            If Not oItem.bTextOnly Then
                fsBasket.bAppend("<TD Class=""" & sClass & """ align=""right"">" & sCRLF)
                fsBasket.bAppend("<NOBR>")
                ' The unit price uses the product's own price decimals when that value is 0 or
                ' more. Otherwise, with -1 meaning unset, it uses the currency default. Example: 4
                ' gives 12.5000, and -1 with 2 currency decimals gives 12.50.
                fsBasket.bAppend(Sys.Main.Currencies.gsCurrFormat(oItem.oClientInfo, dblPrice, oItem.sCurr, Sys.Tools.BasicFunctions.IIf(lPriceDecimals > -1, lPriceDecimals, oItem.lCurrDecimals)) & " " & oItem.sCurr & Sys.Tools.StringFunctions.vbCrLf())

                fsBasket.bAppend("</NOBR>")
                If bEdit Then
                    ' The unit price is posted back unformatted, so the value survives the round
                    ' trip without currency formatting.
                    fsBasket.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDENPrice" & sProductID & """ Value=""" & dblPrice & """ >")
                End If
                fsBasket.bAppend("</TD>" & sCRLF)
            End If

            fsBasket.bAppend("<TD Class=""" & sClass & """ align=""right"">" & sCRLF)

            fsBasket.bAppend("<NOBR>")
            ' The line total always uses the currency's decimals, whatever precision the unit
            ' price shows.
            fsBasket.bAppend(" " & Sys.Main.Currencies.gsCurrFormat(oItem.oClientInfo, cPrice, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & Sys.Tools.StringFunctions.vbCrLf())

            fsBasket.bAppend("</NOBR>")

            fsBasket.bAppend("</TD>" & sCRLF)

            ' Text-only output has no nested variant table, so variant quantities and names follow
            ' the total cell as plain lines.
            If bTaxActive And oItem.bTextOnly Then
                For ux = 0 To Sys.Tools.BasicFunctions.UBound(adVariants)
                    adVariantValues = Sys.Tools.StringFunctions.Split(adVariants(ux), "$,$")

                    fsBasket.bAppend("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    fsBasket.bAppend(adVariantValues(1) & sCRLF)
                    fsBasket.bAppend("&nbsp;" & rsProd.Fields("SalesUnit").sValue & "&nbsp;")

                    If bLink Then

                        fsBasket.bAppend(ASPWebShopLink.gsGetLink(oItem, adVariantValues(2), sProductID & "&Variant=" & adVariantValues(0), oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClassFont) & _
                                    "<BR>" & sPriceUnit & sCRLF)

                    Else
                        fsBasket.bAppend(adVariantValues(2) & "<BR>" & sPriceUnit & Sys.Tools.StringFunctions.vbCrLf())
                    End If
                Next
            End If


            fsBasket.bAppend("</TR>" & sCRLF)
            ' The memo row keeps the body's column pattern: a blank first cell, the memo across
            ' four columns, and a blank price cell. The memo text is HTML-encoded.
            If Not sProductMemo = "" Then
                fsBasket.bAppend("<TR>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """>" & sCRLF)
                fsBasket.bAppend("&nbsp;" & sCRLF)
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ colspan=""4"">" & sCRLF)
                fsBasket.bAppend(Global.System.Net.WebUtility.HtmlEncode(sProductMemo) & Sys.Tools.StringFunctions.vbCrLf())
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("<TD Class=""" & sClass & """ align=""right"">" & sCRLF)
                fsBasket.bAppend("&nbsp;" & sCRLF)
                fsBasket.bAppend("</TD>" & sCRLF)
                fsBasket.bAppend("</TR>" & sCRLF)
            End If

            rsProd.MoveNext()
        Next

        rsProd = Nothing

        ' cSum receives the sum of the line totals before tax. Example: lines of 3.75 and 10.00
        ' give 13.75. Tax amounts are handled only through the tax entries.
        cSum = cSumTotal
        msGetBasketProductsDetail = fsBasket.sString

    End Function

End Class
