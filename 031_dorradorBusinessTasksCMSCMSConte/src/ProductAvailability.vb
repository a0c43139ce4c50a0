' Renders a one-cell HTML table that shows a product's stock level as either a text or an image
' for a CMS content element. gsGetContent loads the element's settings from
' tdCMSProductAvailability and reads the product ID and an optional variant ID from CMS status
' values. mcGetProductQuantity supplies the stock, which is compared against two configured
' thresholds to pick one of three levels. For the chosen level a configured alternative text wins;
' only when that text is empty does mbGetContentImage look up a language-specific image. Nothing
' is rendered when the product status is 0, the stock lookup fails, or neither a text nor an image
' is found.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes
Imports dorrador.BusinessTasks.Stock.StockMain

Public Class ProductAvailability
    Implements ICMSContentTypeClass

    ''' <summary>
    ''' The three display levels chosen from the stock quantity; mbGetContentImage maps each one to
    ''' an image UseType.
    ''' </summary>
    Enum wfProductAvailability
        wfSufficientlyAvailable
        wfStillAvailable
        wfUnavailable
    End Enum

    Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent
        Dim oCMSInfo As ASPCMSInfo
        Dim oFastString As New FastString()
        Dim oRs As Recordset
        Dim oConfig As DynamicObject
        Dim lProductStatus As Integer
        Dim lVariantStatus As Integer
        Dim cQuantity As Decimal
        Dim sText As String
        Dim sImage As String

        oCMSInfo = oInfo
        oConfig = New DynamicObject()

        oRs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                            "*", _
                                            "tdCMSProductAvailability", _
                                            "ContentID=" & gsCStr(lContentID), _
                                            "", _
                                            "", _
                                            wfEnumDataSources.wfDataSourceData)
        ' Without a settings row for this content element nothing is rendered; the recordset is
        ' closed on every path.
        If oRs.EOF Then
            oRs.Close()
            Return String.Empty
        End If
        If Not DynamicObjectTools.gbInit(oConfig, oRs) Then
            oRs.Close()
            Throw New Exception
        End If
        oRs.Close()

        ' The status value read here is used directly as the product ID for the stock lookup.
        lProductStatus = ASPCMSFunctions.glStatusGetValue(oCMSInfo, oConfig.lProp("ProductStatusID", 0), True)
        If lProductStatus = 0 Then
            ' unavailable status
            Return String.Empty
        End If

        lVariantStatus = 0
        ' A variant status is read only when VariantStatusID is non-zero; otherwise variant 0 is
        ' passed on.
        If oConfig.lProp("VariantStatusID", 0) Then
            lVariantStatus = ASPCMSFunctions.glStatusGetValue(oCMSInfo, oConfig.lProp("VariantStatusID", 0), True)
        End If

        cQuantity = mcGetProductQuantity(oCMSInfo, lProductStatus, lVariantStatus, _
                                         oConfig.lProp("WarehouseID", 0))
        ' -1 is the value mcGetProductQuantity returns when the product row cannot be found.
        If cQuantity = -1 Then
            LogSysEvent("Fehler beim Ermitteln der Menge: " & lProductStatus & ";" & lVariantStatus, "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
            Return String.Empty
        End If

        sText = String.Empty
        sImage = String.Empty

        ' Thresholds are tested from the top down. With SufficientQuantity 10 and NeutralQuantity
        ' 1, a stock of 12 is sufficient, 3 is still available and 0 is unavailable. With both
        ' left at the default 0, any non-negative stock counts as sufficient.
        If cQuantity >= oConfig.cProp("SufficientQuantity", 0) Then
            '"Genügend Bestand vorhanden"
            sText = oConfig.sProp("SufficientAlternativeText", "")
            If String.IsNullOrEmpty(sText) Then
                mbGetContentImage(oCMSInfo, lContentID, wfProductAvailability.wfSufficientlyAvailable, sImage)
            End If
        ElseIf cQuantity >= oConfig.cProp("NeutralQuantity", 0) Then
            '"Noch vorhanden"
            sText = oConfig.sProp("NeutralAlternativeText", "")
            If String.IsNullOrEmpty(sText) Then
                mbGetContentImage(oCMSInfo, lContentID, wfProductAvailability.wfStillAvailable, sImage)
            End If
        Else
            '"Derzeit nicht verfügbar"
            sText = oConfig.sProp("AlternativeText", "")
            If String.IsNullOrEmpty(sText) Then
                mbGetContentImage(oCMSInfo, lContentID, wfProductAvailability.wfUnavailable, sImage)
            End If
        End If

        ' Returns empty only when both the text and the image are empty.
        If String.IsNullOrEmpty(sImage) Then
            If String.IsNullOrEmpty(sText) Then
                Return String.Empty
            End If
        End If

        oFastString.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 ")
        oFastString.bAppend(oCMSInfo.oFormat.sGetFormat(oCMSInfo, oConfig.lProp("TextFormatID", 0)))
        oFastString.bAppend(">")
        oFastString.bAppend(StringFunctions.vbCrLf)
        ' ===== Text =====
        oFastString.bAppend("<TR><TD>")
        oFastString.bAppend(StringFunctions.vbCrLf)

        ' sImage is filled only when sText is empty, so exactly one of the two is written. The
        ' text is translated for this content element before output.
        If Not String.IsNullOrEmpty(sImage) Then
            oFastString.bAppend("<IMG SRC=""")
            oFastString.bAppend(ASPCMSFunctions.gsGetPathPrefix(oCMSInfo))
            oFastString.bAppend(sImage)
            oFastString.bAppend(""" BORDER=""0"">")
            oFastString.bAppend("</IMG>")
        Else
            oFastString.bAppend(ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                                                                  sText, _
                                                                  lContentID, _
                                                                  ASPCMSInfo.wfEnumTranslationCategory.TranslateWithoutCache))
        End If

        oFastString.bAppend("</TD></TR>")
        oFastString.bAppend(StringFunctions.vbCrLf)

        oFastString.bAppend("</TABLE>")

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Maps the level to an image UseType (5, 0 or 6, with 6 also for any other value) and reads
    ''' that image through the cached query in the visitor's language. When the internal language
    ''' differs and nothing was found, it retries in the internal language. The result is returned
    ''' through sImage, and the Boolean return value is always True.
    ''' </summary>
    Private Function mbGetContentImage(ByVal oCMSInfo As ASPCMSInfo, _
                                       ByVal lContentID As Integer, _
                                       ByVal oType As wfProductAvailability, _
                                       ByRef sImage As String) As Boolean
        Dim lImageCode As Integer
        Dim sSQLWhere As String

        sSQLWhere = " AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage)

        lImageCode = 0
        Select Case oType
            Case wfProductAvailability.wfSufficientlyAvailable
                lImageCode = 5
            Case wfProductAvailability.wfStillAvailable
                lImageCode = 0
            Case wfProductAvailability.wfUnavailable
                lImageCode = 6
            Case Else
                lImageCode = 6
        End Select

        sImage = DataMethods.gsGetDBValueCache(oCMSInfo.oClientInfo, "Image", _
                                               "tdCMSImages", "UseType=" & lImageCode & sSQLWhere, _
                                               "", wfEnumDataSources.wfDataSourceData)

        If oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage Then
            sSQLWhere = " AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal)

            If sImage.Length = 0 Then
                sImage = DataMethods.gsGetDBValueCache(oCMSInfo.oClientInfo, "Image", _
                                                       "tdCMSImages", "UseType=" & lImageCode & sSQLWhere, _
                                                       "", wfEnumDataSources.wfDataSourceData)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the product's SalesUnit, or its BaseUnit when SalesUnit is empty. Warehouse 0 asks for
    ''' the overall stock in that unit; any other ID asks for that warehouse's stock, which is
    ''' called without a unit. Returns -1 only when the product row is missing, after logging a
    ''' warning.
    ''' </summary>
    Private Function mcGetProductQuantity(ByVal oCMSInfo As ASPCMSInfo, _
                                          ByVal lProductID As Integer, _
                                          ByVal lVariantID As Integer, _
                                          ByVal lWarehouseID As Integer) As Decimal
        Dim cResult As Decimal
        Dim oProduct As FastRecordset
        Dim sUnit As String

        cResult = -1

        ' Produkt kann nicht geladen werden?
        oProduct = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, _
                                                    "BaseUnit,SalesUnit", _
                                                    "tdProducts", _
                                                    "ProductID=" & lProductID, _
                                                    "", "", wfEnumDataSources.wfDataSourceData)
        If oProduct.EOF() Then
            LogSysEvent("Artikel nicht verfügbar: " & lProductID, "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
            oProduct.Close()
            Return cResult
        End If

        sUnit = String.Empty
        If String.IsNullOrEmpty(oProduct(1).sValue) Then
            sUnit = oProduct(0).sValue
        Else
            sUnit = oProduct(1).sValue
        End If

        oProduct.Close()

        ' A WarehouseID of 0 in the settings means no single warehouse is selected.
        If lWarehouseID = 0 Then
            cResult = StockProductInfo.gcGetProductStock(oCMSInfo.oClientInfo, lProductID, _
                                                         lVariantID, sUnit)
        Else
            cResult = StockProductInfo.gcGetWarehouseStock(oCMSInfo.oClientInfo, lProductID, _
                                                           lVariantID, lWarehouseID)
        End If

        Return cResult
    End Function

End Class
