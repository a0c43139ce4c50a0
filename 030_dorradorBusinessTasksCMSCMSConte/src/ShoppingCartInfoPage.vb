Imports dorrador.FrontendApp.CMS
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.CMS.CMSShoppingCart
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

''' <summary>
''' Content type that renders a small cart summary box: a link header, the number of positions, and
''' the cart total with a currency sign.
''' </summary>
Public Class ShoppingCartInfoPage
        Implements ICMSContentTypeClass

    ''' <summary>
    ''' Loads tdCMSShoppingCartInfo into a dynamic object and resolves its formats and translated
    ''' labels. It then queries the cart selected by the status in ShoppingCartStatusID and builds a
    ''' single-column table of header, product row and amount row. Any failure is rethrown as
    ''' wfAppException with the content ID.
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Int32) As String Implements ICMSContentTypeClass.gsGetContent

        Dim sHTML As New FastString
        Dim oCMSInfo As ASPCMS.ASPCMSInfo = oInfo
        Dim oShoppingCart As New DynamicObject
        Dim cCartSum As Decimal
        Dim lStatus As Integer
        Dim lts As Int32
        Dim lCustomer As Int32
        Dim lShoppingCartPositions As Integer
        Dim oFormat As ASPCMS.ASPCMSFormat
        Dim oRSshoppingContent As Recordset
        Dim sCartSum As String
        Dim sCurrSign As String
        Try

            '' Config-Datensatz laden und validieren
            oRSshoppingContent = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                            "*", _
                                            "tdCMSShoppingCartInfo", _
                                            "ContentID=" & DataTypeFunctions.gsCStr(lContentID), _
                                            "", _
                                            "", _
                                            PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The Finally closes the recordset even when initialising the configuration object
            ' throws.
            Try
                ' With no configuration row, gbInit is skipped and no error is raised here, so
                ' rendering continues with whatever the object returns for unset properties.
                If Not oRSshoppingContent.EOF Then
                    If Not DynamicObjectTools.gbInit(oShoppingCart, oRSshoppingContent) Then
                        Throw New System.Exception
                    End If
                End If
            Finally
                oRSshoppingContent.Close()
            End Try
            'Default: Alle Contentgruppen
            If oShoppingCart.lProp("TargetGroupID") = 0 Then
                oShoppingCart.Prop("TargetGroupID") = -1
            End If
            'Default: Alle Sites
            If oShoppingCart.lProp("TargetSiteID") = 0 Then
                oShoppingCart.Prop("TargetSiteID") = -1
            End If

            '' Formate laden
            oFormat = New ASPCMS.ASPCMSFormat
            ' Format and font values are attribute strings that the helper methods insert directly
            ' into TD and FONT tags.
            oShoppingCart.Prop("StandardFormatClass") = oFormat.sGetFormat(oCMSInfo, oShoppingCart.lProp("TextFormatID"))
            oShoppingCart.Prop("HeaderFormatClass") = oFormat.sGetFormat(oCMSInfo, oShoppingCart.lProp("HeaderFormatID"))
            oShoppingCart.Prop("HeaderFormatClassFont") = oFormat.sGetFont(oCMSInfo, oShoppingCart.lProp("HeaderFormatID"))
            oFormat = Nothing

            ' The status value read here decides which cart the position count, the sum and the
            ' customer lookups below refer to.
            lStatus = ASPCMSFunctions.glStatusGetValue(oCMSInfo, oShoppingCart.lProp("ShoppingCartStatusID"))
            ' Each label is translated per content ID before rendering, so the helpers receive
            ' final text.
            oShoppingCart.Prop("NoProductsDesc") = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                    oShoppingCart.sProp("NoProductsDesc"), lContentID)
            oShoppingCart.Prop("ShowCartDesc") = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                    oShoppingCart.sProp("ShowCartDesc"), lContentID)
            oShoppingCart.Prop("AmountDesc") = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                    oShoppingCart.sProp("AmountDesc"), lContentID)
            oShoppingCart.Prop("ProductDesc") = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                    oShoppingCart.sProp("ProductDesc"), lContentID)

            ' The position count controls both the text of the product row and whether the amount
            ' row appears at all.
            lShoppingCartPositions = ShoppingCartFunctions.glGetPositions(oCMSInfo.oClientInfo, lStatus, 1)
            cCartSum = ShoppingCartFunctions.gcGetShoppingCartSum(oCMSInfo.oClientInfo, lStatus, False)
            ' The sum is formatted to two decimal places before it is inserted into the HTML as
            ' text.
            sCartSum = DataTypeFunctions.gsFormatNumber(cCartSum, 2)
            lCustomer = ShoppingCartFunctions.glGetCustomerID(oCMSInfo.oClientInfo)
            ' The currency sign is taken from the currency unit of the current customer by joining
            ' tdCurrencies to tdCustomers.
            oShoppingCart.Prop("CurrSign") = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                "CurrSign", "tdCurrencies cr INNER JOIN tdCustomers c ON c.CurrencyUnit=cr.CurrUnit", _
                "c.CustomerID=" & lCustomer, "", PublicEnums.wfEnumDataSources.wfDataSourceData)


            ''HTML Ausgabe vornehmen
            sHTML.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 height=100% width=100%>")

            sHTML.bAppend(msGetShoppingCartHeader(oCMSInfo, _
                        oShoppingCart.sProp("ShowCartDesc"), _
                        oShoppingCart.sProp("HeaderFormatClass"), _
                        oShoppingCart.sProp("HeaderFormatClassFont"), _
                        oShoppingCart.lProp("TargetSiteID"), _
                        oShoppingCart.lProp("TargetGroupID")))

            If oShoppingCart.bProp("ShowProducts") Then
                sHTML.bAppend(msGetShoppingCartProducts(oCMSInfo, _
                        lShoppingCartPositions, _
                        oShoppingCart.sProp("ProductDesc"), _
                        oShoppingCart.sProp("NoProductsDesc"), _
                        oShoppingCart.sProp("StandardFormatClass")))
            End If

            ' The amount row needs both ShowAmount and at least one position, so an empty cart
            ' shows no zero total.
            If oShoppingCart.bProp("ShowAmount") Then
                If lShoppingCartPositions > 0 Then
                    sHTML.bAppend(msGetShoppingCartAmount(oCMSInfo, _
                            sCartSum, _
                            oShoppingCart.sProp("AmountDesc"), _
                            oShoppingCart.sProp("CurrSign"), _
                            oShoppingCart.sProp("StandardFormatClass")))
                End If
            End If
            sHTML.bAppend("</TABLE>")
            ' Clears the configuration object once the HTML is built.
            oShoppingCart.gbClear()

        Catch oEx As Exception
            Throw New wfAppException("Fehler bei Content ProductCatalog (" & lContentID & "):" & oEx.Message)
        End Try

        Return sHTML.sString
    End Function

    ''' <summary>
    ''' Emits the header row with a link to the target site and group, followed by a 10px spacer
    ''' row. The class and font strings are spliced in raw, so they must already be complete
    ''' attribute text.
    ''' </summary>
    Private Shared Function msGetShoppingCartHeader(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                ByVal sShowShoppingCartDesc As String, _
                                ByVal sFormatClass As String, _
                                ByVal sFormatFont As String, _
                                ByVal lTargetSiteID As Int32, _
                                ByVal lTargetGroupID As Int32) As String
        Dim sHTML As New FastString

        sHTML.bAppend("<TR height=""1px"" ><TD " & sFormatClass & ">")
        sHTML.bAppend("<A HREF=""")
        sHTML.bAppend(ASPCMSFunctions.gsActionCMS(oCMSInfo, lTargetSiteID, lTargetGroupID))
        sHTML.bAppend(""">")
        sHTML.bAppend("<FONT " & sFormatFont & ">")
        sHTML.bAppend(sShowShoppingCartDesc)
        sHTML.bAppend("</A></FONT>")
        sHTML.bAppend("</TD></TR>")

        sHTML.bAppend("<TR height=""10px""><TD></TD></TR>")

        Return sHTML.sString
    End Function

    ''' <summary>
    ''' With a positive count, writes the label followed by a non-breaking space and the count, e.g.
    ''' "Products&amp;nbsp;3". Otherwise it writes NoProductsDesc in a row without the 1px height
    ''' attribute.
    ''' </summary>
    Private Shared Function msGetShoppingCartProducts(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                        ByVal lProductCount As Int32, _
                                        ByVal sProductDesc As String, _
                                         ByVal sNoProductsDesc As String, _
                                         ByVal sFormatClass As String) As String
        Dim sHTML As New FastString

        If lProductCount > 0 Then
            sHTML.bAppend("<TR height=""1px"" valign=""top""><TD " & sFormatClass & ">")
            sHTML.bAppend(sProductDesc)
            sHTML.bAppend("&nbsp;")
            sHTML.bAppend(lProductCount)
        Else
            sHTML.bAppend("<TR valign=""top""><TD " & sFormatClass & ">")
            sHTML.bAppend(sNoProductsDesc)
        End If
        sHTML.bAppend("</TD></TR>")

        Return sHTML.sString
    End Function

    ''' <summary>
    ''' Writes label, amount and currency sign separated by non-breaking spaces, e.g.
    ''' "Total&amp;nbsp;12.50&amp;nbsp;EUR".
    ''' </summary>
    Private Shared Function msGetShoppingCartAmount(ByVal oCMSInfo As ASPCMS.ASPCMSInfo, _
                                    ByVal sCartAmount As String, _
                                    ByVal sAmountDesc As String, _
                                    ByVal sCurrSign As String, _
                                    ByVal sFormatClass As String) As String
        Dim sHTML As New FastString

        sHTML.bAppend("<TR valign=""top""><TD " & sFormatClass & ">")
        sHTML.bAppend(sAmountDesc)
        sHTML.bAppend("&nbsp;")
        sHTML.bAppend(sCartAmount)
        sHTML.bAppend("&nbsp;")
        sHTML.bAppend(sCurrSign)
        sHTML.bAppend("</TD></TR>")

        Return sHTML.sString
    End Function

End Class
