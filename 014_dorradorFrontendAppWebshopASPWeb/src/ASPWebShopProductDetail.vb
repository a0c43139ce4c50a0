' Renders the web shop product detail page in two passes. The layout pass, gsGetDetail down
' through msGetLinks, arranges the shop's detail content rows into nested HTML tables and turns
' each stored $nnn$ placeholder into an @nnn@ marker. The fill pass, gsReplaceDetailCache,
' resolves the current variant into oItem.sVariant and replaces each marker in the cached HTML
' with output of the private helpers for texts, prices, scaled prices, stock, cross-selling,
' variants and component lists. It then expands $SQLProduct:$ blocks and lets system events
' rewrite the result. All members are Shared, and state lives on the ASPWebShopItem: sParam is the
' product ID, and sVariant is set before the price and stock helpers read it.
Imports dorrador.BusinessTasks.Stock
Imports dorrador.BusinessTasks.Sales
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Manufacturing
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document
Imports dorrador.Sys.Permissions
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.BusinessTasks.ERPFrontend
Imports System.Web
Imports dorrador.Sys.Data.ClientInfo


''' <summary>
''' Holds no fields; every member is Shared and gets its request context, shop settings and database
''' access through the ASPWebShopItem argument.
''' </summary>
Public Class ASPWebShopProductDetail

    Public Shared Function gsGetDetail(oItem As ASPWebShopItem) As String


        Dim sOutput As New FastString

        sOutput.bAppend("<TR>")
        sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductDetailBackground & """ width=""100%"" valign=""TOP"">")
        sOutput.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDENCurrentAction"" Value=""" & ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionBasket & """ >")
        sOutput.bAppend(msGetProductDetail(oItem))


        sOutput.bAppend("</TD>")
        sOutput.bAppend("</TR>")

        gsGetDetail = sOutput.sString


    End Function
    Public Shared Function gsReplaceDetailCache(oItem As ASPWebShopItem, bMeta As Boolean) As String
        Dim sRowTag As String
        Dim sColumnTag As String
        Dim sContent As String
        Dim rsTag As Recordset
        Dim sSQL As String
        Dim sColumnName As String
        Dim oFormParam As ASPWebShopFormParam

        ' The tag pair is shared by all marker blocks below and is only overwritten when a content
        ' row is found. A marker whose row lookup finds nothing therefore reuses the tags of the
        ' previous marker, or empty strings if it is the first.
        sRowTag = ""
        sColumnTag = ""


        If bMeta Then
            sContent = msGetMetatag(oItem)
        Else

            ' The Boolean result is not examined; mbTransfer logs its own failures, and the page
            ' is rendered from whatever the cache holds.
            mbTransfer(oItem)

            sContent = oItem.sHTMLDetailProductDetailCache
        End If

        ' Cleared first so that a variant resolved by an earlier call on the same item does not
        ' carry over into this one.
        oItem.sVariant = ""

        'Variante
        On Error Resume Next
        ' Variant precedence is the Variant query string, then the posted field named
        ' wfMainVariantID plus product ID, then the product's valid main variant from the
        ' database, and finally -1. Under On Error Resume Next, any error in this chain (request,
        ' cast or query) is skipped and the next line runs, so the chain still ends with a value.
        oItem.sVariant = oItem.oRequest.QueryString("Variant")
        If oItem.sVariant = "" Then
            ' The key matches the combo name written by msGetProductVariant, so a variant picked
            ' in that combo and posted back is found here.
            oFormParam = CType(oItem.colFormParameter(oItem.wfMainVariantID & oItem.sParam), ASPWebShopFormParam)
            If Not oFormParam Is Nothing Then
                oItem.sVariant = oFormParam.sValue
            End If
            oFormParam = Nothing
        End If
        ' Rejects non-numeric input. For example, Variant=abc becomes empty and falls through to
        ' the main variant lookup.
        If Not IsNumeric(oItem.sVariant) Then
            oItem.sVariant = ""
        End If
        ' The lookup picks the row with VariantID=MainVariantID that is not expired and whose
        ' validfrom/validto range contains today, with NULL meaning open-ended. The ORDER BY rides
        ' on the condition text and sorts candidates by VariantDesc.
        If oItem.sVariant = "" Then
            'Hauptvariante einsetzen
            oItem.sVariant = DataMethods.gsGetDBValue(oItem.oClientInfo, "VariantID", "tdProductVariants", "ProductID=" & glCInt(oItem.sParam) & " AND VariantID=MainVariantID " & " AND IsExpired=0 " & " AND (DATEDIFF(d, validfrom,getdate()) >= 0 or validfrom is null) and (DATEDIFF(d, validto,getdate()) <= 0 or validto is null)" & " ORDER BY VariantDesc")
        End If
        ' -1 marks a product without a usable variant; the @104@ and @119@ blocks, the stock
        ' planning filter and msGetComponentSetList all test for it.
        If oItem.sVariant = "" Then
            oItem.sVariant = "-1"
        End If
        On Error GoTo 0

        ' Without a product ID the content is returned with every @nnn@ marker still in place;
        ' only the variant resolution above has taken effect.
        If oItem.sParam = "" Then

            gsReplaceDetailCache = sContent
            Exit Function
        End If

        ' Event handlers exchange HTML through oItem.sHTMLTransfer. The content is put there, the
        ' before-event may rewrite it, and it is read back and cleared. The event is raised only
        ' when the template contains a $SysEvent: tag.
        If InStr(1, sContent, "$SysEvent:") > 0 Then
            oItem.sHTMLTransfer = sContent
            SysEvents.gbRaiseBeforeEventObject(oItem.oClientInfo, "Webshop", "Detail", "", oItem)
            sContent = oItem.sHTMLTransfer
            oItem.sHTMLTransfer = ""
        End If

        If InStr(1, sContent, "@100@") > 0 Then
            ' The default mode builds the display name from WebDescription or the names; @121@ and
            ' @122@ ask for Name1 and Name2 alone.
            sContent = Replace(sContent, "@100@", msGetProductDescription(oItem))
        End If
        If InStr(1, sContent, "@121@") > 0 Then
            sContent = Replace(sContent, "@121@", msGetProductDescription(oItem, 1))
        End If
        If InStr(1, sContent, "@122@") > 0 Then
            sContent = Replace(sContent, "@122@", msGetProductDescription(oItem, 2))
        End If
        If InStr(1, sContent, "@101@") > 0 Then
            ' Long texts come from tdProductDesc in the user's language, falling back to the
            ' internal language: DescriptionText here, DimensionText for @126@ and AdditionalText
            ' for @120@.
            sContent = Replace(sContent, "@101@", msGetTextLong(oItem, "DescriptionText"))
        End If
        If InStr(1, sContent, "@126@") > 0 Then
            sContent = Replace(sContent, "@126@", msGetTextLong(oItem, "DimensionText"))
        End If
        If InStr(1, sContent, "@109@") > 0 Then
            ' Shows the same DescriptionText as @101@, but inside an editable TEXTAREA.
            sContent = Replace(sContent, "@109@", msGetProductDescriptionLongEdit(oItem))
        End If
        If InStr(1, sContent, "@120@") > 0 Then
            sContent = Replace(sContent, "@120@", msGetTextLong(oItem, "AdditionalText"))
        End If
        If InStr(1, sContent, "@105@") > 0 Then
            sContent = Replace(sContent, "@105@", msGetProductNumber(oItem))
        End If
        If InStr(1, sContent, "@127@") > 0 Then
            sContent = Replace(sContent, "@127@", msGetProductManufacturerNumber(oItem))
        End If
        If InStr(1, sContent, "@128@") > 0 Then
            ' Yields an input box, an empty string when the product or customer conditions exclude
            ' it, or an exception message when a condition query fails.
            sContent = Replace(sContent, "@128@", msGetOrderField(oItem, oItem.sParam))

        End If

        ' The basket block appears for a product without a variant (-1), or for a variant product
        ' only when the template also holds the @118@ variant selector. For example, sVariant 5
        ' with no @118@ in the template removes @104@.
        If InStr(1, sContent, "@104@") > 0 Then
            If (oItem.sVariant <> "-1" And InStr(1, sContent, "@118@") > 0) _
                Or oItem.sVariant = "-1" Then
                sContent = Replace(sContent, "@104@", msGetBasket(oItem))
            Else
                sContent = Replace(sContent, "@104@", "")
            End If
        End If
        If InStr(1, sContent, "@103@") > 0 Then
            sContent = Replace(sContent, "@103@", msGetImages(oItem))
        End If

        If InStr(1, sContent, "@107@") > 0 Then
            ' Finds the stored content row that contains $107$, the stored form of this marker,
            ' for this shop and type, and reuses its RowTags and ColumnTags for the price table.
            ' The type is sProductDetailContentTableClause, or 4 when that is empty.
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$107$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If
            ' With bAllScales False the row whose scale quantity is 0 is hidden; @108@ passes True
            ' and lists every scale. @124@ (all scales) and @123@ (non-zero only) repeat the pair
            ' in the price base unit.
            sContent = Replace(sContent, "@107@", sGetScaledPrices(oItem, False, sRowTag, sColumnTag, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", glCInt(oItem.sParam)))
        End If

        If InStr(1, sContent, "@108@") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$108$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If
            sContent = Replace(sContent, "@108@", sGetScaledPrices(oItem, True, sRowTag, sColumnTag, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", glCInt(oItem.sParam)))
        End If
        If InStr(1, sContent, "@124@") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$124$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If
            sContent = Replace(sContent, "@124@", sGetScaledPrices(oItem, True, sRowTag, sColumnTag, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", glCInt(oItem.sParam), True))
        End If
        If InStr(1, sContent, "@123@") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$123$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If
            sContent = Replace(sContent, "@123@", sGetScaledPrices(oItem, False, sRowTag, sColumnTag, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", glCInt(oItem.sParam), True))
        End If

        If InStr(1, sContent, "@102@") > 0 Then
            ' sGetPrices flags: @102@ is the plain price with per-unit suffix, @125@ the same
            ' without suffix (bSimple), @112@ the price in the alternate currency, and @106@ the
            ' price per price base unit.
            sContent = Replace(sContent, "@102@", sGetPrices(oItem, False, False, glCInt(oItem.sParam), oItem.sVariant, False))
        End If
        If InStr(1, sContent, "@125@") > 0 Then
            sContent = Replace(sContent, "@125@", sGetPrices(oItem, False, False, glCInt(oItem.sParam), oItem.sVariant, True))
        End If
        If InStr(1, sContent, "@112@") > 0 Then
            sContent = Replace(sContent, "@112@", sGetPrices(oItem, False, True, glCInt(oItem.sParam), oItem.sVariant, False))
        End If

        If InStr(1, sContent, "@106@") > 0 Then
            sContent = Replace(sContent, "@106@", sGetPrices(oItem, True, False, glCInt(oItem.sParam), oItem.sVariant, False))
        End If
        If InStr(1, sContent, "@110@") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$110$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If

            ' sSQL here holds the rendered cross-selling HTML of list mode 0, not SQL. @111@ gets
            ' the additional-info block only when that list is non-empty; an empty list blanks
            ' both markers. @129@ and @130@ below do the same with list mode 1.
            sSQL = msGetCrossSelling(oItem, sRowTag, sColumnTag, 0)
            If sSQL <> "" Then
                If InStr(1, sContent, "@111@") > 0 Then
                    sContent = Replace(sContent, "@111@", msGetAdditionalText(oItem))
                End If
            Else
                If InStr(1, sContent, "@111@") > 0 Then
                    sContent = Replace(sContent, "@111@", "")
                End If
            End If

            sContent = Replace(sContent, "@110@", sSQL)

        End If
        If InStr(1, sContent, "@129@") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", oItem.sProductDetailContentTable, "Content like '%$129$%' AND WebShopID=" & oItem.lShopID & " AND Type=" & IIf(oItem.sProductDetailContentTableClause = "", "4", oItem.sProductDetailContentTableClause))
            If Not rsTag.EOF Then
                sRowTag = rsTag.Fields("RowTags").sValue
                sColumnTag = rsTag.Fields("ColumnTags").sValue
            End If

            sSQL = msGetCrossSelling(oItem, sRowTag, sColumnTag, 1)
            If sSQL <> "" Then
                If InStr(1, sContent, "@130@") > 0 Then
                    sContent = Replace(sContent, "@130@", msGetAdditionalText2(oItem))
                End If
            Else
                If InStr(1, sContent, "@130@") > 0 Then
                    sContent = Replace(sContent, "@130@", "")
                End If
            End If

            sContent = Replace(sContent, "@129@", sSQL)
        End If
        ' Removes a heading marker left behind when its list marker (@110@ or @129@) is absent
        ' from the template, so such a heading never shows.
        sContent = Replace(sContent, "@111@", "")
        sContent = Replace(sContent, "@130@", "")

        If InStr(1, sContent, "@116@") > 0 Then
            ' The taxation text comes from a shop property selected by the product's Taxation
            ' value.
            sContent = Replace(sContent, "@116@", msGetProductTaxation(oItem))
        End If

        If InStr(1, sContent, "@117@") > 0 Then
            sContent = Replace(sContent, "@117@", msGetProductManufacturer(oItem))
        End If
        ' Attribute markers take the form @150:name:@. The product's row in tdAttributeValues
        ' (EntityID 2000, RecordID the product ID) supplies one value per attr_ column, translated
        ' into the user's language.
        If InStr(1, sContent, "@150:") > 0 Then
            rsTag = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "*", "tdAttributeValues", "EntityID=2000 and RecordID=" & glCInt(oItem.sParam))


            For Each oField As Field In rsTag.Fields
                ' A marker name is the column name lowercased with the attr_ prefix cut off; for
                ' example, column Attr_Size serves @150:size:@. With no attribute row the fields
                ' still exist, and each marker is blanked.
                sColumnName = LCase(oField.Name)
                If Left(sColumnName, 5) = "attr_" Then
                    sColumnName = Mid(sColumnName, 6)
                    If Not rsTag.EOF Then
                        sContent = Replace(sContent, "@150:" & sColumnName & ":@", Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, oField.sValue, oItem.sLanguage), False)
                    Else
                        sContent = Replace(sContent, "@150:" & sColumnName & ":@", "", False)
                    End If
                End If
            Next
        End If
        If InStr(1, sContent, "@115@") > 0 Then
            ' The three stock markers share sGetQuantityAvailable: @115@ shows the delivery text,
            ' @113@ the quantity with unit, and @114@ an availability image or text.
            sContent = Replace(sContent, "@115@", sGetQuantityAvailable(oItem, wfEnumQuantityAvailableMode.wfQuantityAvailableDuration))
        End If
        If InStr(1, sContent, "@113@") > 0 Then
            sContent = Replace(sContent, "@113@", sGetQuantityAvailable(oItem, wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity))
        End If
        If InStr(1, sContent, "@114@") > 0 Then
            sContent = Replace(sContent, "@114@", sGetQuantityAvailable(oItem, wfEnumQuantityAvailableMode.wfQuantityAvailableYesNo))
        End If
        If InStr(1, sContent, "@118@") > 0 Then
            sContent = Replace(sContent, "@118@", msGetProductVariant(oItem))
        End If
        If InStr(1, sContent, "@131@") > 0 Then
            sContent = Replace(sContent, "@131@", msGetComponentSetList(oItem))
        End If
        If InStr(1, sContent, "@119@") > 0 Then
            ' The refresh button is rendered only when a variant was resolved; with -1 the marker
            ' is blanked.
            If oItem.sVariant <> "-1" Then
                sContent = Replace(sContent, "@119@", msGetDetailRefresh(oItem, oItem.sParam))
            Else
                sContent = Replace(sContent, "@119@", "")

            End If
        End If

        ' $SQLProduct:$ blocks are expanded after all markers, so marker output can itself contain
        ' such blocks. The after-event then sees the finished HTML through the same sHTMLTransfer
        ' exchange as the before-event.
        sContent = gsReplaceSQL(oItem, sContent, glCInt(oItem.sParam))
        If InStr(1, sContent, "$SysEvent:") > 0 Then
            oItem.sHTMLTransfer = sContent
            SysEvents.gbRaiseAfterEventObject(oItem.oClientInfo, "Webshop", "Detail", "", oItem)
            sContent = oItem.sHTMLTransfer
            oItem.sHTMLTransfer = ""
        End If

        gsReplaceDetailCache = sContent

    End Function
    ''' <summary>
    ''' Expands each $SQLProduct:$field;table;condition$:SQLProduct$ block into a single database
    ''' value. The 13 used in the offsets is the length of the opening tag. Within the condition,
    ''' $1$ becomes lProductID. For example,
    ''' $SQLProduct:$ProductNumber;tdProducts;ProductID=$1$$:SQLProduct$ with product 42 reads
    ''' ProductNumber where ProductID=42.
    ''' </summary>
    Public Shared Function gsReplaceSQL(oItem As ASPWebShopItem, sHTML As String, lProductID As Integer) As String
        Dim lPos As Integer
        Dim sSQL As String
        Dim lPosEnd As Integer
        Dim aContentEx() As String
        Dim Value As String

        ' The search restarts at the beginning after each change, and the loop stops once no
        ' opening tag remains; each pass consumes the block it found.
        lPos = InStr(1, sHTML, "$SQLProduct:$")
        While lPos > 0
            Value = ""
            lPosEnd = InStr(1, sHTML, "$:SQLProduct$")
            If lPosEnd > 0 Then
                ' Takes the text between the tags; the end tag is searched from position 1, not
                ' from lPos.
                sSQL = Mid(sHTML, lPos + 13, lPosEnd - lPos - 13)

                ' A block with fewer than three parts makes aContentEx(1) or aContentEx(2) fail
                ' inside the Try, which turns the block into an empty string like any failing
                ' query.
                aContentEx = Split(sSQL, ";")
                Try
                    Value = DataMethods.gsGetDBValue(oItem.oClientInfo, aContentEx(0), aContentEx(1), Replace(aContentEx(2), "$1$", lProductID))
                Catch ex As Exception
                    Value = ""
                End Try

                ' Replaces every identical block at once, so repeated blocks cost one query.
                sHTML = Replace(sHTML, "$SQLProduct:$" & sSQL & "$:SQLProduct$", Value)
            Else
                ' An opening tag with no end tag anywhere is dropped on its own (13 characters),
                ' so the loop can continue.
                sHTML = Left(sHTML, lPos - 1) & Mid(sHTML, lPos + 13)
            End If
            lPos = InStr(1, sHTML, "$SQLProduct:$")
        End While

        gsReplaceSQL = sHTML

    End Function
    ''' <summary>
    ''' Builds the outer frame: a three-column row (2%, 96%, 2%) with the product layout in the
    ''' middle, a filler row of height 100%, and a footer row spanning all three columns.
    ''' </summary>
    Private Shared Function msGetProductDetail(oItem As ASPWebShopItem) As String


        Dim sOutput As New FastString


        sOutput.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" Border=""" & oItem.sDebugBorder & """ >" & vbCrLf)
        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD valign=top Class=""" & oItem.wfStyleDetailProductDetail & """ width=""2%"">" & vbCrLf)
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("<TD  Class=""" & oItem.wfStyleDetailProductDetail & """  width=""96%"">" & vbCrLf)

        sOutput.bAppend("<TABLE width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" Border=""" & oItem.sDebugBorder & """>" & vbCrLf)
        sOutput.bAppend(msGetProduct(oItem) & vbCrLf)

        sOutput.bAppend("</TABLE>" & vbCrLf)
        sOutput.bAppend("</TD>" & vbCrLf)

        sOutput.bAppend("<TD  Class=""" & oItem.wfStyleDetailProductDetail & """  width=""2%"">" & vbCrLf)


        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("<TR> " & vbCrLf)
        sOutput.bAppend("<TD colspan=""3"" height=""100%"">" & vbCrLf)
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD  Class=""" & oItem.wfStyleDetailProductDetail & """ colspan=""3"">" & vbCrLf)
        ' When building for the cache, the stored wfCacheFooter value is written instead of
        ' rendering the live footer through ASPWebShopFooter.
        If oItem.bSaveforCache Then
            sOutput.bAppend(oItem.wfCacheFooter)
        Else
            sOutput.bAppend(ASPWebShopFooter.gsGetFooter(oItem))
        End If
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("</TABLE>" & vbCrLf)
        msGetProductDetail = sOutput.sString

    End Function

    ''' <summary>
    ''' Wraps msGetLinks in one more row and table; sTD is always empty, so the table tag gets no
    ''' extra attributes.
    ''' </summary>
    Private Shared Function msGetProduct(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim sTD As String = ""


        sOutput.bAppend("<TR width=""100%"">")
        sOutput.bAppend("<TD>")
        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"" " & sTD & " >" & vbCrLf)
        sOutput.bAppend(msGetLinks(oItem) & vbCrLf)
        sOutput.bAppend("</TABLE>" & vbCrLf)
        sOutput.bAppend("</TD>")
        sOutput.bAppend("</TR>")
        msGetProduct = sOutput.sString

    End Function
    ''' <summary>
    ''' Lays out the shop's detail content rows and converts their placeholders. Rows come sorted by
    ''' ColumnID, then RowID. Each change of ColumnID closes the current inner table and opens a new
    ''' cell with a fresh table beside it. Within a column, NewRow opens table rows and NewColumn
    ''' opens cells. Every record appends its content and a closing TD.
    ''' </summary>
    Private Shared Function msGetLinks(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim rs As Recordset
        Dim rsAttributes As Recordset
        Dim sSQL As String = ""
        Dim sContent As String = ""
        Dim sAllign As String = ""
        Dim sAllignRow As String = ""
        Dim sAllignColumn As String = ""
        Dim sClassInfo As String
        Dim lNewColumn As Integer


        ' $1$ and $2$ are filled below with the shop ID and the content type. The type is
        ' sProductDetailContentTableClause when set, and otherwise wfEntityTypeDetailProduct.
        sSQL = "SELECT * from " & oItem.sProductDetailContentTable & " where WebshopID=$1$ and Type=$2$ order by ColumnID,RowID"
        sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
        If oItem.sProductDetailContentTableClause <> "" Then
            sSQL = Replace(sSQL, "$2$", oItem.sProductDetailContentTableClause)
        Else
            sSQL = Replace(sSQL, "$2$", gsCStr(ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProduct))
        End If


        sClassInfo = " Class=""" & oItem.wfStyleDetailProductDetail & """ "

        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)

        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
        While Not rs.EOF
            sContent = rs.Fields("Content").sValue
            ' Only plain text without any $ is translated through the dictionary, so content
            ' carrying placeholders reaches the marker conversion unchanged.
            If InStr(1, sContent, "$") = 0 Then
                sContent = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sContent, oItem.sLanguage)
            End If
            sAllignColumn = rs.Fields("ColumnTags").sValue
            sAllignRow = rs.Fields("RowTags").sValue


            If rs.Fields("ColumnID").lValue <> 1 And rs.Fields("ColumnID").lValue <> 3 Then
                sSQL = "ColumnID=$1$ and RowID=$2$ and Type=4 and WebShopID=$3$"
                sSQL = Replace(sSQL, "$1$", rs.Fields("ColumnID").sValue)
                sSQL = Replace(sSQL, "$2$", rs.Fields("RowID").sValue)
                sSQL = Replace(sSQL, "$3$", gsCStr(oItem.lShopID))
            End If

            ' lNewColumn starts at 0, so the first record never closes a column. Example: for
            ' records (ColumnID,RowID) (1,1), (1,2), (2,1), at (2,1) the open row and table are
            ' closed, and a new cell with that record's ColumnTags starts a new table.
            If lNewColumn <> rs.Fields("ColumnID").lValue And lNewColumn <> 0 Then
                sOutput.bAppend("</TR>" & vbCrLf)

                sOutput.bAppend("</TABLE></TD>" & vbCrLf)
                sOutput.bAppend("<TD " & sClassInfo & " " & sAllign & " " & sAllignColumn & ">" & vbCrLf)
                sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            End If

            ' NewRow -1 (True) starts a table row. The previous row is closed here only when it
            ' belongs to the same column, because a column switch has already closed it above.
            If rs.Fields("NewRow").lValue = -1 Then
                If lNewColumn = rs.Fields("ColumnID").lValue Then
                    sOutput.bAppend("</TR>" & vbCrLf)
                End If
                sOutput.bAppend("<TR " & sAllignRow & ">" & vbCrLf)
            End If
            If rs.Fields("NewColumn").lValue = -1 Then
                sOutput.bAppend("<TD " & sClassInfo & " " & sAllign & " " & sAllignColumn & ">" & vbCrLf)
            End If
            ' Remembered for the column-switch and row-closing tests of the next record.
            lNewColumn = rs.Fields("ColumnID").lValue


            ' Stored templates use $nnn$, while gsReplaceDetailCache looks for @nnn@; every marker
            ' converted here has a matching replacement there. The $nnn$ form stays in the content
            ' table, where gsReplaceDetailCache searches Content for it to find row and column
            ' tags.
            If InStr(1, sContent, "$100$") > 0 Then
                sContent = Replace(sContent, "$100$", "@100@")
            End If
            If InStr(1, sContent, "$121$") > 0 Then
                sContent = Replace(sContent, "$121$", "@121@")
            End If
            If InStr(1, sContent, "$122$") > 0 Then
                sContent = Replace(sContent, "$122$", "@122@")
            End If
            If InStr(1, sContent, "$127$") > 0 Then
                sContent = Replace(sContent, "$127$", "@127@")
            End If
            If InStr(1, sContent, "$128$") > 0 Then
                sContent = Replace(sContent, "$128$", "@128@")
            End If

            If InStr(1, sContent, "$101$") > 0 Then
                sContent = Replace(sContent, "$101$", "@101@")
            End If
            If InStr(1, sContent, "$126$") > 0 Then
                sContent = Replace(sContent, "$126$", "@126@")
            End If
            If InStr(1, sContent, "$109$") > 0 Then
                sContent = Replace(sContent, "$109$", "@109@")
            End If
            If InStr(1, sContent, "$120$") > 0 Then
                sContent = Replace(sContent, "$120$", "@120@")
            End If
            If InStr(1, sContent, "$105$") > 0 Then
                sContent = Replace(sContent, "$105$", "@105@")
            End If
            If InStr(1, sContent, "$104$") > 0 Then
                sContent = Replace(sContent, "$104$", "@104@")
            End If
            If InStr(1, sContent, "$103$") > 0 Then
                sContent = Replace(sContent, "$103$", "@103@")
            End If
            If InStr(1, sContent, "$107$") > 0 Then
                sContent = Replace(sContent, "$107$", "@107@")
            End If
            If InStr(1, sContent, "$108$") > 0 Then
                sContent = Replace(sContent, "$108$", "@108@")
            End If
            If InStr(1, sContent, "$123$") > 0 Then
                sContent = Replace(sContent, "$123$", "@123@")
            End If
            If InStr(1, sContent, "$124$") > 0 Then
                sContent = Replace(sContent, "$124$", "@124@")
            End If

            If InStr(1, sContent, "$102$") > 0 Then
                sContent = Replace(sContent, "$102$", "@102@")
            End If

            If InStr(1, sContent, "$125$") > 0 Then
                sContent = Replace(sContent, "$125$", "@125@")
            End If

            If InStr(1, sContent, "$112$") > 0 Then
                sContent = Replace(sContent, "$112$", "@112@")
            End If

            If InStr(1, sContent, "$106$") > 0 Then
                sContent = Replace(sContent, "$106$", "@106@")
            End If

            If InStr(1, sContent, "$110$") > 0 Then
                sContent = Replace(sContent, "$110$", "@110@")
            End If

            If InStr(1, sContent, "$129$") > 0 Then
                sContent = Replace(sContent, "$129$", "@129@")
            End If
            If InStr(1, sContent, "$111$") > 0 Then
                sContent = Replace(sContent, "$111$", "@111@")
            End If
            If InStr(1, sContent, "$130$") > 0 Then
                sContent = Replace(sContent, "$130$", "@130@")
            End If

            If InStr(1, sContent, "$116$") > 0 Then
                sContent = Replace(sContent, "$116$", "@116@")
            End If
            If InStr(1, sContent, "$117$") > 0 Then
                sContent = Replace(sContent, "$117$", "@117@")
            End If
            If InStr(1, sContent, "$150:") > 0 Then
                ' Only $150:name:$ placeholders whose name is an attribute targeted at entity 2000
                ' are converted; others stay in the $ form and are not filled later. The attribute
                ' query runs again for every content row that contains such a placeholder.
                rsAttributes = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "a.AttributeName", "tdAttributes as a inner join tdAttributeTargets as at on a.AttributeName=at.AttributeName", "AttributeEntity=2000")

                While Not rsAttributes.EOF
                    sContent = Replace(sContent, "$150:" & rsAttributes.Fields("AttributeName").sValue & ":$", "@150:" & rsAttributes.Fields("AttributeName").sValue & ":@")
                    rsAttributes.MoveNext()
                End While

            End If
            If InStr(1, sContent, "$115$") > 0 Then
                sContent = Replace(sContent, "$115$", "@115@")
            End If
            If InStr(1, sContent, "$113$") > 0 Then
                sContent = Replace(sContent, "$113$", "@113@")
            End If
            If InStr(1, sContent, "$114$") > 0 Then
                sContent = Replace(sContent, "$114$", "@114@")
            End If
            If InStr(1, sContent, "$118$") > 0 Then
                sContent = Replace(sContent, "$118$", "@118@")
            End If
            If InStr(1, sContent, "$131$") > 0 Then
                sContent = Replace(sContent, "$131$", "@131@")
            End If
            If InStr(1, sContent, "$119$") > 0 Then
                sContent = Replace(sContent, "$119$", "@119@")
            End If

            ' The content is appended after any opening tags, and a closing TD follows each record
            ' even when that record opened no cell.
            sOutput.bAppend(sContent & vbCrLf)


            sOutput.bAppend("</TD>" & vbCrLf)
            rs.MoveNext()
        End While
        ' Closes the last open row and inner table, plus the cell and row opened before the loop.
        sOutput.bAppend("</TR>" & vbCrLf)

        sOutput.bAppend("</TABLE></TD>" & vbCrLf)
        sOutput.bAppend(" </TR>" & vbCrLf)
        msGetLinks = sOutput.sString

    End Function

    ''' <summary>
    ''' Returns the product's display name or one of its name fields. For the internal language the
    ''' base columns are read. Otherwise tdProductDesc and tdWebShopProductDesc for the user's
    ''' language are left-joined, falling back to the base values. Nothing is returned when the
    ''' product is inactive, missing, or absent from tdWebShopProducts.
    ''' </summary>
    Private Shared Function msGetProductDescription(oItem As ASPWebShopItem, Optional lName As Integer = 0) As String
        Dim rs As Recordset
        Dim sSQL As String
        Dim sSQLName As String


        If oItem.sLanguage = oItem.sLanguageInternal Then
            sSQL = "SELECT p.Name1,p.Name2,p.Matchcode,wsp.WebDescription"
        Else
            ' Name2 follows Name1: when the translation has no Name1, both names fall back to the
            ' base product.
            sSQL = "SELECT ISNULL(pd.name1,p.name1) as name1 ,name2 = case WHEN pd.Name1 IS NULL then p.name2 else pd.name2 end,p.Matchcode,ISNULL( wspd.WebDescription, wsp.WebDescription) as WebDescription"
        End If

        sSQL &= " FROM tdProducts as p $10$, tdWebShopProducts as wsp $11$"
        sSQL &= " WHERE p.ProductID=" & glCInt(oItem.sParam)
        sSQL &= " AND p.ProductID = wsp.ProductID AND p.InActive = 0"
        If oItem.sLanguage = oItem.sLanguageInternal Then
            sSQL = Replace(sSQL, "$10$", "")
            sSQL = Replace(sSQL, "$11$", "")
        Else
            sSQL = Replace(sSQL, "$10$", "left join tdProductDesc as pd ON p.ProductID = pd.ProductID" & " AND pd.Language='" & msSqlText(oItem.sLanguage) & "'")
            sSQL = Replace(sSQL, "$11$", "left join tdWebShopProductDesc as wspd ON wsp.ProductID=wspd.ProductID" & " AND wspd.Language='" & msSqlText(oItem.sLanguage) & "'")
        End If

        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)


        If rs.EOF Then
            sSQLName = ""

            msGetProductDescription = ""
            Exit Function
        Else

            ' lName 1 and 2 return the raw field. Otherwise the cascade is WebDescription, then
            ' Name1 and Name2 joined by a comma, then whichever of the two exists, then Matchcode.
            ' For example, no WebDescription with Name1 Chair and Name2 Oak gives "Chair, Oak".
            Select Case lName
                Case 1
                    sSQLName = rs.Fields("Name1").sValue
                Case 2
                    sSQLName = rs.Fields("Name2").sValue
                Case Else
                    If rs.Fields("WebDescription").sValue = "" Then
                        If rs.Fields("Name1").sValue = "" Then
                            If rs.Fields("Name2").sValue = "" Then
                                sSQLName = rs.Fields("Matchcode").sValue
                            Else
                                sSQLName = rs.Fields("Name2").sValue
                            End If
                        Else
                            If rs.Fields("Name2").sValue <> "" Then
                                sSQLName = rs.Fields("Name1").sValue & ", " & rs.Fields("Name2").sValue
                            Else
                                sSQLName = rs.Fields("Name1").sValue
                            End If
                        End If
                    Else
                        sSQLName = rs.Fields("WebDescription").sValue
                    End If

            End Select

        End If
        msGetProductDescription = sSQLName


    End Function
    ''' <summary>
    ''' Reads one text column of tdProductDesc for the product in the user's language. Only when
    ''' that is empty and the user language differs from the internal one is the read repeated in
    ''' the internal language. sTextField goes into the query as a column name.
    ''' </summary>
    Private Shared Function msGetTextLong(oItem As ASPWebShopItem, sTextField As String) As String

        Dim sProduct As String = gsCStr(glCInt(oItem.sParam))
        Dim sValue As String

        sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, sTextField, "tdProductDesc", "Language='" & msSqlText(oItem.sLanguage) & "' AND ProductID=" & sProduct)

        If sValue = "" And oItem.sLanguage <> oItem.sLanguageInternal Then
            sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, sTextField, "tdProductDesc", "Language='" & msSqlText(oItem.sLanguageInternal) & "' AND ProductID=" & sProduct)

        End If

        msGetTextLong = sValue

    End Function
    ''' <summary>
    ''' The text is the shop property numbered 20000 plus the product's Taxation value; for example,
    ''' Taxation 2 reads property 20002.
    ''' </summary>
    Private Shared Function msGetProductTaxation(oItem As ASPWebShopItem) As String
        Dim lTaxation As Integer
        lTaxation = DataMethods.glGetDBValue(oItem.oClientInfo, "Taxation", "tdProducts", "ProductID=" & glCInt(oItem.sParam))
        msGetProductTaxation = oItem.oProp.gsGetProperty(oItem, 20000 + lTaxation)
    End Function
    Private Shared Function msGetProductManufacturer(oItem As ASPWebShopItem) As String
        msGetProductManufacturer = DataMethods.gsGetDBValue(oItem.oClientInfo, "ManufacturerName", "tdProducts inner join tdManufacturers on  tdProducts.ManufacturerID = tdManufacturers.ManufacturerID", "ProductID=" & glCInt(oItem.sParam))

    End Function
    ''' <summary>
    ''' Uses the same language fallback as msGetTextLong for DescriptionText. The text passes
    ''' through gsConvert2Plain and is shown in a 50x8 TEXTAREA named wfProductMemo plus the product
    ''' ID.
    ''' </summary>
    Private Shared Function msGetProductDescriptionLongEdit(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim sValue As String

        sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, "DescriptionText", "tdProductDesc", "Language='" & msSqlText(oItem.sLanguage) & "' AND ProductID=" & glCInt(oItem.sParam))

        If sValue = "" And oItem.sLanguage <> oItem.sLanguageInternal Then
            sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, "DescriptionText", "tdProductDesc", "Language='" & msSqlText(oItem.sLanguageInternal) & "' AND ProductID=" & glCInt(oItem.sParam))

        End If


        sOutput.bAppend("<TEXTAREA COLS=50 ROWS=8 Name=""" & oItem.wfProductMemo & oItem.sParam & """>")
        sOutput.bAppend(oItem.gsConvert2Plain(sValue))
        sOutput.bAppend("</TEXTAREA>")
        msGetProductDescriptionLongEdit = sOutput.sString


    End Function
    Private Shared Function msGetProductNumber(oItem As ASPWebShopItem) As String
        Dim sValue As String
        sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" & glCInt(oItem.sParam))

        msGetProductNumber = sValue
    End Function
    Private Shared Function msGetProductManufacturerNumber(oItem As ASPWebShopItem) As String
        Dim sValue As String
        sValue = DataMethods.gsGetDBValue(oItem.oClientInfo, "ManufacturerNumber", "tdProducts", "ProductID=" & glCInt(oItem.sParam))

        msGetProductManufacturerNumber = sValue
    End Function
    ''' <summary>
    ''' Doubles single quotes for use inside a quoted SQL literal; for example, it's becomes it''s.
    ''' The language codes in this class are quoted through it.
    ''' </summary>
    Private Shared Function msSqlText(sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function


    ''' <summary>
    ''' Renders the per-product order field input, gated by two SQL conditions from shop properties.
    ''' The product must match the product condition, otherwise nothing is shown. The customer
    ''' condition works the other way and hides the field when the current customer matches. When
    ''' either check throws, the exception message becomes the output.
    ''' </summary>
    Private Shared Function msGetOrderField(oItem As ASPWebShopItem, sParam As String) As String
        Dim sSQLcondition As String
        Dim sSQLcustomercondition As String
        Dim sContent As String

        sSQLcondition = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesOrderFieldCondition)
        sSQLcustomercondition = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesOrderFieldConditionCustomer)
        Try
            If sSQLcondition <> "" Then
                If Not DataMethods.gbDBExists(oItem.oClientInfo, "ProductID", "tdProducts", "ProductID=" & glCInt(sParam) & " AND " & sSQLcondition) Then
                    msGetOrderField = ""
                    Exit Function
                End If
            End If
        Catch ex As Exception
            msGetOrderField = ex.Message
            Exit Function
        End Try
        Try
            If sSQLcustomercondition <> "" Then
                If DataMethods.gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sSQLcustomercondition) Then
                    msGetOrderField = ""
                    Exit Function
                End If
            End If
        Catch ex As Exception
            msGetOrderField = ex.Message
            Exit Function
        End Try
        ' Prefills the input with the value already held for this product in the cart, passed
        ' through gsConvertInputValue; the input is named wfOrderField plus the product ID.
        sContent = ASPWebShopShoppingCart.gsCartInfo(oItem, sParam, oItem.wfClientValueProductsProductOrderField)

        sContent = "<INPUT style=""width:100%"" name=""" & oItem.wfOrderField & sParam & """ Value=""" & oItem.gsConvertInputValue(sContent) & """></INPUT>"


        msGetOrderField = sContent
    End Function
    ''' <summary>
    ''' Renders the add-to-basket block: a hidden field HIDDEN plus the product ID holding the
    ''' description, a quantity box named wfProductID plus the product ID starting at 0, and the add
    ''' control. gsGetImageInfo must return image and button separated by ';', because aInfo(1) is
    ''' read.
    ''' </summary>
    Private Shared Function msGetBasket(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim sHTML As String
        Dim sImage As String
        Dim sButton As String
        Dim aInfo() As String
        aInfo = Split(oItem.oImageRef.gsGetImageInfo(oItem, wfEnumImageType.wfImageTypeBasketProductDetail), ";")
        sImage = aInfo(0)
        sButton = aInfo(1)

        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf)
        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductDetail & """>" & vbCrLf)
        sOutput.bAppend("<INPUT type=""HIDDEN"" name=""HIDDEN" & oItem.sParam & """ Value=""" & oItem.gsConvertInputValue(msGetProductDescription(oItem)) & """ >")
        sOutput.bAppend("<INPUT size=""5"" name=""" & oItem.wfProductID & oItem.sParam & """ Value=""0"" ></INPUT> &nbsp;")
        sOutput.bAppend("</TD>" & vbCrLf)

        sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductDetail & """ >" & vbCrLf)
        ' With an image configured, an image input named wfShoppingCartAdd is used. Otherwise a
        ' submit button of the same name is used, labelled by the order button property, or (Text)
        ' when that is empty.
        If sImage <> "" Then
            sHTML = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfShoppingCartAdd)
            sHTML = Replace(sHTML, "$2$", sImage)
            sOutput.bAppend(sHTML)

        Else
            Dim sMsgbuttonADD As String
            sMsgbuttonADD = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextOrderDetailButton)
            If sMsgbuttonADD = "" Then
                sMsgbuttonADD = "(Text)"
            End If
            sMsgbuttonADD = oItem.gsConvertInputValue(sMsgbuttonADD)
            sHTML = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfShoppingCartAdd)
            sHTML = Replace(sHTML, "$2$", sMsgbuttonADD)
            sHTML = Replace(sHTML, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartAdd))

            sOutput.bAppend(sHTML)
        End If
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("</TABLE>" & vbCrLf)

        msGetBasket = sOutput.sString
    End Function

    ''' <summary>
    ''' Lists the product's detail documents (Detail=-1) for this shop, ordered by PosID, one per
    ''' table row. The width and height shop properties, when set, become size attributes. Each link
    ''' is given the SSL state of the current request.
    ''' </summary>
    Private Shared Function msGetImages(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim rs As Recordset
        Dim rs1 As Recordset
        Dim sExtra As String = ""
        Dim sSQL As String
        Dim sWidth As String = ""
        Dim sHeight As String = ""

        sSQL = "d.DocumentID = wspd.DocumentID AND wspd.WebShopID = $1$ AND wspd.ProductID = $2$ AND Detail=-1"
        sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
        sSQL = Replace(sSQL, "$2$", gsCStr(glCInt(oItem.sParam)))

        rs = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "wspd.DocumentID, ShowAsHTML,ShopImage", "tdWebShopProductDocuments as wspd,tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", sSQL, , "PosID")

        sWidth = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesDetailImageWidth)
        If sWidth <> "" Then
            sExtra = " width=" & sWidth
        End If
        sHeight = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesDetailImageHeight)
        If sHeight <> "" Then
            sExtra = sExtra & " height=" & sHeight
        End If


        sOutput.bAppend("<TABLE border=" & oItem.sDebugBorder & ">")
        While Not rs.EOF

            sOutput.bAppend("<TR>")
            sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >")
            ' ShowAsHTML documents are linked directly with the size attributes. Otherwise a set
            ' ShopImage points to another document. If that document is not ShowAsHTML it is
            ' linked alone without size; if it is, the main document is linked with the sized
            ' ShopImage link as its fifth argument. A ShopImage with no document row adds nothing,
            ' and ShopImage 0 links the main document with size.
            If rs.Fields("ShowAsHTML").bValue Then
                sOutput.bAppend(DocDocumentsT.gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), rs.Fields("DocumentID").lValue, True, "", "_blank", sExtra, True))
            Else
                If rs.Fields("ShopImage").lValue <> 0 Then
                    rs1 = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "DocumentID, ShowAsHTML", "tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", "d.DocumentID=" & rs.Fields("ShopImage").lValue)
                    If Not rs1.EOF Then
                        If Not (rs1.Fields("ShowAsHTML").bValue) Then
                            sOutput.bAppend(DocDocumentsT.gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), rs1.Fields("DocumentID").lValue, True, "", "_blank", "", True))
                        Else
                            sOutput.bAppend(DocDocumentsT.gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), rs.Fields("DocumentID").lValue, True, DocDocumentsT.gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), rs1.Fields("DocumentID").lValue, True, "", "_blank", sExtra, True), "_blank", "", True))
                        End If
                    End If

                Else

                    sOutput.bAppend(DocDocumentsT.gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), rs.Fields("DocumentID").lValue, True, "", "_blank", sExtra, True))

                End If

            End If

            sOutput.bAppend("</TD>")
            sOutput.bAppend("</TR>")
            rs.MoveNext()
        End While

        sOutput.bAppend("</TABLE>")
        rs = Nothing

        msGetImages = sOutput.sString


    End Function

    ''' <summary>
    ''' Overload for callers that do not need the plain price; the ByRef value is discarded.
    ''' </summary>
    Public Shared Function sGetPrices(oItem As ASPWebShopItem, bPriceBaseUnit As Boolean, bAlternate As Boolean, lProductID As Integer, sVariant As String, bSimple As Boolean) As String
        Dim sPriceSimple As String = ""
        Return sGetPrices(oItem, bPriceBaseUnit, bAlternate, lProductID, sVariant, bSimple, sPriceSimple)
    End Function
    ''' <summary>
    ''' Builds the display price of one product for quantity 1 in its sales unit and the given
    ''' variant. bPriceBaseUnit converts the price to the price base unit, bAlternate uses the
    ''' alternate currency when one is set, and bSimple leaves out the per-unit suffix. Translated
    ''' entry 1 joins price and unit, and entry 2 is the default no-price text.
    ''' </summary>
    Public Shared Function sGetPrices(oItem As ASPWebShopItem, bPriceBaseUnit As Boolean, bAlternate As Boolean, lProductID As Integer, sVariant As String, bSimple As Boolean, ByRef sPriceSimple As String) As String
        Dim sPrice As String
        Dim curPrice As Decimal
        Dim sPriceUnit As String
        Dim lDecimals As Integer
        Dim rs As Recordset
        Dim sSQL As String
        Dim aTranslate() As String
        Dim sPriceFullBU As String
        Dim sUnitNamePriceBU As String
        Dim bConversion As Boolean
        Dim dConversion As Decimal
        Dim validfrom As Date

        ReDim aTranslate(2)
        aTranslate(0) = "Ab"
        aTranslate(1) = "je"
        aTranslate(2) = "Preis auf Anfrage"
        Call Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, aTranslate, oItem.sLanguage)

        sPrice = ""

        sSQL = "select PriceUnit,BaseUnit,PriceBaseUnitConversion,PriceBaseUnit,SalesUnit,NoPriceText from tdProducts inner join tdWebshopProducts on tdProducts.ProductID=tdWebshopProducts.ProductID WHERE tdProducts.ProductID= " & lProductID & " AND tdProducts.InActive = 0"
        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
        ' In base unit mode with PriceUnit 0 or 1, nothing is shown when there is no conversion
        ' factor, when the price base unit equals the sales unit, or when it equals the base unit
        ' and no sales unit is set.
        If bPriceBaseUnit And (rs.Fields("PriceUnit").cValue = 1 Or rs.Fields("PriceUnit").cValue = 0) Then
            If rs.Fields("PriceBaseUnitConversion").sValue = "" Then
                Return ""
            End If
            If rs.Fields("PriceBaseUnit").sValue = rs.Fields("SalesUnit").sValue Then
                Return ""
            End If
            If rs.Fields("PriceBaseUnit").sValue = rs.Fields("BaseUnit").sValue And rs.Fields("SalesUnit").sValue = "" Then
                Return ""
            End If
        End If

        ' lDecimals is read after this call; below, a value above -1 overrides the currency's
        ' decimals.
        sPrice = gsCStr(oItem.gcGetProductPrice(lProductID, 1, rs.Fields("SalesUnit").sValue, sVariant, lDecimals, validfrom))

        ' The alternate conversion runs on the raw price string at today's rate, before the zero
        ' test, so a converted zero still counts as no price.
        If oItem.sCurrAlternate <> "" And bAlternate Then
            sPrice = gsCStr(Currencies.gcCurrConvert(oItem.oClientInfo, gcCCur(sPrice), Date.Today, oItem.sCurr, 0, oItem.sCurrAlternate, 0))
        End If
        ' A price of exactly "0" shows the product's NoPriceText translated, or the default entry
        ' 2 when that column is NULL. It also clears the unit parts, so no per-unit suffix is
        ' added.
        If sPrice = "0" Then
            If IsDBNull(rs.Fields("NoPriceText").Value) Then
                sPrice = aTranslate(2)
            Else
                sPrice = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rs.Fields("NoPriceText").sValue, oItem.sLanguage)
            End If
            sPriceUnit = ""
            sUnitNamePriceBU = ""
        Else

            sPriceUnit = rs.Fields("PriceUnit").sValue
            ' The unit name is the sales unit, or the base unit when no sales unit is set.
            sUnitNamePriceBU = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, IIf(rs.Fields("SalesUnit").sValue = "", rs.Fields("BaseUnit").sValue, rs.Fields("SalesUnit").sValue), oItem.sLanguage)

            curPrice = gcCCur(sPrice)
            If bPriceBaseUnit Then


                ' An empty or 0 PriceUnit counts as 1. Without a conversion factor the price is
                ' divided by PriceUnit; with one it is multiplied by the factor. In both cases it
                ' is then multiplied (bConversion True) or divided by dConversion from
                ' gbGetUnitConversion. Example: 12.00 with PriceUnit 100, no factor and
                ' dConversion 1 gives 0.12.
                If sPriceUnit = "" Or sPriceUnit = "0" Then sPriceUnit = "1"
                If rs.Fields("PriceBaseUnitConversion").sValue = "" Then

                    curPrice = curPrice / CDec(sPriceUnit)
                Else
                    curPrice = curPrice * rs.Fields("PriceBaseUnitConversion").cValue
                End If


                Call ProductUnits.ProductUnit.gbGetUnitConversion(oItem.oClientInfo, lProductID, dConversion, bConversion, rs.Item("PriceBaseUnit").sValue, rs.Item("SalesUnit").sValue, rs.Item("BaseUnit").sValue)

                If bConversion Then
                    curPrice = curPrice * dConversion
                Else
                    curPrice = curPrice / dConversion
                End If

                If oItem.sCurrAlternate <> "" And bAlternate Then
                    sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurrAlternate, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimalsAlternate))
                Else
                    sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurr, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimals))
                End If

                ' The unit label switches to the price base unit when one is set.
                If rs.Fields("PriceBaseUnit").sValue <> "" Then
                    sUnitNamePriceBU = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rs.Fields("PriceBaseUnit").sValue, oItem.sLanguage)
                End If

            Else

                If oItem.sCurrAlternate <> "" And bAlternate Then
                    sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurrAlternate, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimalsAlternate))
                Else
                    sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurr, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimals))
                End If

            End If

            ' The currency code is appended after formatting; for example, a formatted 12.00 in
            ' EUR becomes 12.00 EUR.
            If oItem.sCurrAlternate <> "" And bAlternate Then
                sPrice = sPrice & " " & oItem.sCurrAlternate
            Else
                sPrice = sPrice & " " & oItem.sCurr
            End If
        End If

        ' Without bSimple, sPriceSimple receives the price with currency. When PriceUnit is set,
        ' the result adds entry 1, PriceUnit and the unit name, wrapped in parentheses in base
        ' unit mode. A zero price has an empty PriceUnit, so it shows the no-price text alone.
        ' With bSimple, sPriceSimple is left untouched.
        If Not bSimple Then
            sPriceSimple = sPrice
            If sPriceUnit <> "" Then
                If bPriceBaseUnit Then
                    sPriceFullBU = "(" & sPrice & " " & aTranslate(1) & " " & sPriceUnit & " " & sUnitNamePriceBU & ")"
                Else
                    sPriceFullBU = sPrice & " " & aTranslate(1) & " " & sPriceUnit & " " & sUnitNamePriceBU
                End If
            Else
                sPriceFullBU = sPrice
            End If
        Else
            sPriceFullBU = sPrice
        End If
        rs = Nothing
        sGetPrices = sPriceFullBU
    End Function
    ''' <summary>
    ''' Renders the scaled price table: one row per quantity scale with a label, the scale quantity,
    ''' the price at that quantity, and spacer cells. The scales come as a ';' list from the
    ''' customer's prices for a B2B login, otherwise from the item's price list, for today and the
    ''' current variant.
    ''' </summary>
    Public Shared Function sGetScaledPrices(oItem As ASPWebShopItem, bAllScales As Boolean, sRowTag As String, sColumnTag As String, sClassInfo As String, lProductID As Integer, Optional bPriceBaseUnit As Boolean = False) As String
        Dim sOutput As New FastString
        Dim sPrice As String = ""
        Dim curPrice As Decimal
        Dim curScale As Decimal
        Dim sScales() As String
        Dim lScales As Integer
        Dim rs As Recordset
        Dim sSQL As String = ""
        Dim sPriceUnit As String = ""
        Dim sUnitNamePriceBU As String = ""
        Dim sUnitName As String = ""
        Dim aTranslate() As String
        Dim lDecimals As Integer
        Dim lPercent1 As String
        Dim lPercent2 As String
        Dim validfrom As Date

        Dim sPriceFullBU As String
        Dim sPriceBU As String = ""
        Dim dConversion As Decimal
        Dim bConversion As Boolean

        ReDim aTranslate(2)
        aTranslate(0) = "Ab"
        aTranslate(1) = "je"
        aTranslate(2) = "Preis auf Anfrage"
        Call Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, aTranslate, oItem.sLanguage)


        sPriceFullBU = ""
        ' Spacer widths follow the row tag: 48% on each side by default, 0 and 96 for LEFT, and 96
        ' and 0 for RIGHT. A width of 0 drops that spacer cell.
        lPercent1 = "48"
        lPercent2 = "48"
        If InStr(1, UCase(sRowTag), "LEFT") <> 0 Then
            lPercent1 = "0"
            lPercent2 = "96"
        End If
        If InStr(1, UCase(sRowTag), "RIGHT") <> 0 Then
            lPercent1 = "96"
            lPercent2 = "0"
        End If
        If oItem.bIsB2BLogin Then
            sPriceBU = Prices.SalesPrices.gsGetProductScaledPrice(oItem.oClientInfo, oItem.lCustomerID, lProductID, Date.Today, glCInt(oItem.sVariant))
        Else
            sPriceBU = Prices.SalesPrices.gsGetProductScaledPrice2(oItem.oClientInfo, oItem.lPriceList, lProductID, Date.Today, glCInt(oItem.sVariant))
        End If
        sScales = Split(sPriceBU, ";")


        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)

        '**** Basis BasisUnit

        sSQL = "select PriceUnit,BaseUnit,SalesUnit,NoPriceText,PriceBaseUnitConversion,PriceBaseUnit,SalesPriceUnit " & _
         " from tdProducts" & " inner join tdWebshopProducts on tdProducts.ProductID = tdWebshopProducts.ProductID" & " WHERE tdProducts.ProductID= " & lProductID

        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

        ' Same suppression rules as in sGetPrices; in addition, an empty PriceBaseUnit switches
        ' base unit mode off instead of returning.
        If bPriceBaseUnit And (rs.Fields("PriceUnit").cValue = 1 Or rs.Fields("PriceUnit").cValue = 0) Then
            If rs.Fields("PriceBaseUnitConversion").sValue = "" Then
                Return ""
            End If
            If rs.Fields("PriceBaseUnit").sValue = rs.Fields("SalesUnit").sValue Then
                Return ""
            End If
            If rs.Fields("PriceBaseUnit").sValue = rs.Fields("BaseUnit").sValue And rs.Fields("SalesUnit").sValue = "" Then
                Return ""
            End If
            If rs.Fields("PriceBaseUnit").sValue = "" Then bPriceBaseUnit = False
        End If


        For lScales = 0 To UBound(sScales)
            ' Each scale is first turned into a sales-unit quantity for the price lookup. In base
            ' unit mode it is divided by the conversion factor and converted from the price base
            ' unit. Otherwise it is converted from SalesPriceUnit when that differs from the sales
            ' unit. The converted value replaces the entry in sScales, which the rows below
            ' display.
            If bPriceBaseUnit Then
                curScale = gcCCur(sScales(lScales)) / rs.Fields("PriceBaseUnitConversion").cValue
                Call ProductUnits.ProductUnit.gbConvertUnitToUnit(oItem.oClientInfo, curScale, rs.Item("PriceBaseUnit").sValue, lProductID, curScale, , rs.Item("SalesUnit").sValue)
                sScales(lScales) = curScale
            Else
                If rs.Item("SalesPriceUnit").sValue <> "" And rs.Item("SalesPriceUnit").sValue <> rs.Item("SalesUnit").sValue Then
                    Call ProductUnits.ProductUnit.gbConvertUnitToUnit(oItem.oClientInfo, gcCCur(sScales(lScales)), rs.Item("SalesPriceUnit").sValue, lProductID, curScale, , rs.Item("SalesUnit").sValue)
                    sScales(lScales) = curScale
                End If
            End If


            ' Price at the scale quantity; zero handling matches sGetPrices.
            sPrice = gsCStr(oItem.gcGetProductPrice(lProductID, gcCCur(sScales(lScales)), rs.Fields("SalesUnit").sValue, oItem.sVariant, lDecimals, validfrom))
            If sPrice = "0" Then
                If IsDBNull(rs.Fields("NoPriceText").Value) Then
                    sPrice = aTranslate(2)
                Else
                    sPrice = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rs.Fields("NoPriceText").sValue, oItem.sLanguage)
                End If
                sPriceUnit = ""
                sUnitNamePriceBU = ""
                sUnitName = ""
            Else
                sPriceUnit = rs.Fields("PriceUnit").sValue
                sUnitNamePriceBU = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, IIf(rs.Fields("SalesUnit").sValue = "", rs.Fields("BaseUnit").sValue, rs.Fields("SalesUnit").sValue), oItem.sLanguage)
                sUnitName = sUnitNamePriceBU
                ' The amount is formatted here and read back with gcCCur, so the base unit
                ' arithmetic below works on the rounded value. Scaled rows always use oItem.sCurr.
                sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, gcCCur(sPrice), oItem.sCurr, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimals))

                curPrice = gcCCur(sPrice)
                If bPriceBaseUnit Then


                    ' Base unit conversion works as in sGetPrices, except that gbGetUnitConversion
                    ' is applied only when a conversion factor exists.
                    If sPriceUnit = "" Or sPriceUnit = "0" Then sPriceUnit = "1"
                    If rs.Fields("PriceBaseUnitConversion").sValue = "" Then

                        curPrice = curPrice / gcCCur(sPriceUnit)
                    Else

                        curPrice = curPrice * rs.Fields("PriceBaseUnitConversion").cValue


                        Call ProductUnits.ProductUnit.gbGetUnitConversion(oItem.oClientInfo, lProductID, dConversion, bConversion, rs.Item("PriceBaseUnit").sValue, rs.Item("SalesUnit").sValue, rs.Item("BaseUnit").sValue)

                        If bConversion Then
                            curPrice = curPrice * dConversion
                        Else
                            curPrice = curPrice / dConversion
                        End If
                    End If

                    If oItem.sCurrAlternate <> "" Then
                        sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurr, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimals))
                    Else
                        sPrice = Currencies.gsCurrFormat(oItem.oClientInfo, curPrice, oItem.sCurr, IIf(lDecimals > -1, lDecimals, oItem.lCurrDecimals))
                    End If
                    sPrice = sPrice & " " & oItem.sCurr

                    If rs.Fields("PriceBaseUnit").sValue <> "" Then
                        sUnitNamePriceBU = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rs.Fields("PriceBaseUnit").sValue, oItem.sLanguage)
                    End If
                Else
                    sPrice = sPrice & " " & oItem.sCurr

                End If

            End If


            ' Without a PriceUnit, as with the no-price text, only the unit name follows the
            ' price, and that name is empty in the no-price case.
            If sPriceUnit <> "" Then
                sPriceFullBU = sPrice & " " & aTranslate(1) & " " & sPriceUnit & " " & sUnitNamePriceBU
            Else
                sPriceFullBU = sPrice & " " & sUnitNamePriceBU
            End If


            ' A scale of 0 is shown only when bAllScales is set. Positive scales get prefix entry
            ' 0 and their quantity, while other scales leave both cells blank.
            If gcCCur(sScales(lScales)) <> 0 Or bAllScales Then

                sOutput.bAppend("<TR>" & vbCrLf)

                If lPercent1 <> "0" Then
                    sOutput.bAppend("<TD WIDTH=""" & lPercent1 & "%"" " & sClassInfo & " >" & vbCrLf)
                    sOutput.bAppend("&nbsp;")
                    sOutput.bAppend("</TD>" & vbCrLf)
                End If

                sOutput.bAppend("<TD WIDTH=""1%"" " & sClassInfo & " >" & vbCrLf)
                If gcCCur(sScales(lScales)) > 0 Then
                    sOutput.bAppend("<NOBR>" & aTranslate(0) & "</NOBR>")
                Else
                    sOutput.bAppend("&nbsp;")
                End If
                sOutput.bAppend("</TD>" & vbCrLf)

                sOutput.bAppend("<TD align=""right"" WIDTH=""1%"" " & sClassInfo & " >" & vbCrLf)
                If gcCCur(sScales(lScales)) > 0 Then
                    ' In base unit mode the displayed quantity is converted back: multiplied by
                    ' the factor, then converted from the sales unit to the price base unit. A 0
                    ' factor shows the stored scale as it is.
                    If bPriceBaseUnit Then
                        If rs.Fields("PriceBaseUnitConversion").cValue <> 0 Then
                            curScale = gcCCur(sScales(lScales)) * rs.Fields("PriceBaseUnitConversion").cValue
                            Call ProductUnits.ProductUnit.gbConvertUnitToUnit(oItem.oClientInfo, curScale, rs.Item("SalesUnit").sValue, lProductID, curScale, , rs.Item("PriceBaseUnit").sValue)

                            sOutput.bAppend("<NOBR>" & curScale & " " & sUnitNamePriceBU & "</NOBR>")
                        Else
                            sOutput.bAppend("<NOBR>" & gcCCur(sScales(lScales)) & " " & sUnitNamePriceBU & "</NOBR>")
                        End If
                    Else
                        sOutput.bAppend("<NOBR>" & sScales(lScales) & " " & sUnitName & "</NOBR>")
                    End If
                Else
                    sOutput.bAppend("&nbsp;")
                End If
                sOutput.bAppend("</TD>" & vbCrLf)

                sOutput.bAppend("<TD align=""right"" WIDTH=""2%"" " & sClassInfo & " >" & vbCrLf)

                sOutput.bAppend("<NOBR>" & sPriceFullBU & "</NOBR>")

                sOutput.bAppend("</TD>" & vbCrLf)

                If lPercent2 <> "0" Then
                    sOutput.bAppend("<TD WIDTH=""" & lPercent2 & "%"" " & sClassInfo & " >" & vbCrLf)
                    sOutput.bAppend("&nbsp;")
                    sOutput.bAppend("</TD>" & vbCrLf)
                End If

                sOutput.bAppend("</TR>" & vbCrLf)
            End If

        Next


        rs = Nothing
        sOutput.bAppend("</TABLE>" & vbCrLf)


        sGetScaledPrices = sOutput.sString


    End Function
    ''' <summary>
    ''' Renders the related product list for the detail product through
    ''' ASPWebShopProductList.gsGetProducts in the given list mode. The list is wrapped in a table
    ''' aligned by the column tag: center, unless the tag contains LEFT or RIGHT. An empty list
    ''' returns an empty string, which gsReplaceDetailCache uses to blank the matching heading
    ''' marker.
    ''' </summary>
    Private Shared Function msGetCrossSelling(oItem As ASPWebShopItem, sRowTag As String, sColumnTag As String, lListMode As Integer) As String
        Dim sAllign As String
        Dim sClassInfo As String
        Dim sOutput As New FastString
        Dim sOutputProducts As String

        sClassInfo = " Class=""" & oItem.wfStyleDetailProductDetail & """ "

        sAllign = "Align=center"
        If InStr(1, UCase(sColumnTag), "LEFT") <> 0 Then sAllign = "Align=left"
        If InStr(1, UCase(sColumnTag), "RIGHT") <> 0 Then sAllign = "Align=right"

        sOutputProducts = ASPWebShopProductList.gsGetProducts(oItem, False, CInt(oItem.sParam), lListMode)

        If sOutputProducts <> "" Then
            sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            sOutput.bAppend("<TR>" & vbCrLf)
            sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
            sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            sOutput.bAppend(sOutputProducts)
            sOutput.bAppend("</TABLE>" & vbCrLf)
            sOutput.bAppend("</TD>" & vbCrLf)
            sOutput.bAppend("</TR>" & vbCrLf)
            sOutput.bAppend("</TABLE>" & vbCrLf)
        End If
        msGetCrossSelling = sOutput.sString

    End Function
    ''' <summary>
    ''' Heading block shown with the first cross-selling list, in the AdditionalInfo1 style. It is
    ''' an unnamed image input when an image is configured, otherwise the text property. As in
    ''' msGetBasket, the image info must contain a ';'.
    ''' </summary>
    Private Shared Function msGetAdditionalText(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim sHTML As String
        Dim sImage As String
        Dim sButton As String
        Dim aInfo() As String
        aInfo = Split(oItem.oImageRef.gsGetImageInfo(oItem, wfEnumImageType.wfImageTypeProductDetailAdditional1), ";")
        sImage = aInfo(0)
        sButton = aInfo(1)

        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf)
        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductDetailAdditionalInfo1 & """ >" & vbCrLf)
        If sImage <> "" Then
            sHTML = "<INPUT type=""Image"" Src=""$2$""></INPUT>"
            sHTML = Replace(sHTML, "$2$", sImage)

        Else
            sHTML = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextDetailAdditional1)
        End If
        sOutput.bAppend(sHTML)
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("</TABLE>" & vbCrLf)

        msGetAdditionalText = sOutput.sString
    End Function

    ''' <summary>
    ''' Same as msGetAdditionalText, but for the second list, using the Additional2 image, style and
    ''' text property.
    ''' </summary>
    Private Shared Function msGetAdditionalText2(oItem As ASPWebShopItem) As String
        Dim sOutput As New FastString
        Dim sHTML As String
        Dim sImage As String
        Dim sButton As String
        Dim aInfo() As String
        aInfo = Split(oItem.oImageRef.gsGetImageInfo(oItem, wfEnumImageType.wfImageTypeProductDetailAdditional2), ";")
        sImage = aInfo(0)
        sButton = aInfo(1)

        sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf)
        sOutput.bAppend("<TR>" & vbCrLf)
        sOutput.bAppend("<TD Class=""" & oItem.wfStyleDetailProductDetailAdditionalInfo2 & """ >" & vbCrLf)
        If sImage <> "" Then
            sHTML = "<INPUT type=""Image"" Src=""$2$""></INPUT>"
            sHTML = Replace(sHTML, "$2$", sImage)

        Else
            sHTML = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextDetailAdditional2)
        End If
        sOutput.bAppend(sHTML)
        sOutput.bAppend("</TD>" & vbCrLf)
        sOutput.bAppend("</TR>" & vbCrLf)
        sOutput.bAppend("</TABLE>" & vbCrLf)

        msGetAdditionalText2 = sOutput.sString
    End Function

    ''' <summary>
    ''' Computes the available quantity of the detail product and renders it in the requested mode.
    ''' Stock and product data come from one query joined to stock info for division 0 and the
    ''' current variant, or variant 0 when there is none. When no row exists, all values stay 0.
    ''' </summary>
    Public Shared Function sGetQuantityAvailable(oItem As ASPWebShopItem, lMode As wfEnumQuantityAvailableMode) As String
        Dim sOutput As New FastString
        Dim rs As Recordset
        Dim sSQL As String = ""
        Dim bFIL As Boolean
        Dim bIsCombination As Boolean
        Dim totalStock As Decimal
        Dim stock As Decimal
        Dim stockNotification As Decimal
        Dim quantityAvailable As Decimal
        Dim dConvertedQuantity As Decimal
        Dim lProcurementTime As Integer
        Dim lProductID As Integer
        Dim sQuantityAvailable As String = ""
        Dim sPlanning As String = ""
        Dim sQuantityPlanTotal As String = ""
        Dim sQuantityOnStock As String = ""
        Dim sUnitName As String = ""
        Dim planningTable As String = ""
        Dim sPlanTarget As String

        ' CInt needs a numeric sParam here, unlike the glCInt conversions used elsewhere in this
        ' class.
        lProductID = CInt(oItem.sParam)

        ' Under the FIL edition the product's own Stock column is used; otherwise the stock is
        ' requested in the sales or base unit.
        bFIL = Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL")
        sSQL = " p.ProductID=" & lProductID
        If oItem.sVariant <> "" And oItem.sVariant <> "-1" Then
            planningTable = "tdProducts as p left join tdProductStockInfo as ps on p.ProductID=ps.ProductID AND DivisionNr=0 AND VariantID=" & oItem.sVariant & " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType"
        Else
            planningTable = "tdProducts as p left join tdProductStockInfo as ps on p.ProductID=ps.ProductID AND DivisionNr=0 AND VariantID=0" & " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType"
        End If


        rs = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "p.ERPAvailability, p.Stock as StockFIL,ps.Stock, p.StockNotification, p.SalesUnit, p.ProcurementTime,p.BaseUnit,IsCombination", planningTable, sSQL)
        If Not rs.EOF Then
            totalStock = rs.Fields("ERPAvailability").cValue
            sUnitName = rs.Fields("SalesUnit").sValue
            If sUnitName = "" Then sUnitName = rs.Fields("BaseUnit").sValue
            If bFIL Then
                stock = rs.Fields("StockFIL").cValue
            Else
                stock = StockMain.StockProductInfo.gcGetProductStock(oItem.oClientInfo, lProductID, 0, sUnitName)
            End If

            stockNotification = rs.Fields("StockNotification").cValue
            lProcurementTime = rs.Fields("ProcurementTime").lValue

            bIsCombination = rs.Fields("IsCombination").bValue
        End If


        ' Any QuantityAvail property other than -1 shows plain stock, or the combination stock for
        ' combination products. With -1, the FIL edition shows ERPAvailability, combinations use
        ' their own availability, and other products subtract planned quantities from stock.
        If oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesQuantityAvail) <> "-1" Then
            If bIsCombination Then
                quantityAvailable = General.ProductCombination.glProductCombinationStock(oItem.oClientInfo, lProductID, 0)

            Else
                quantityAvailable = stock
            End If
        Else
            If Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                quantityAvailable = totalStock
            Else
                If bIsCombination Then
                    quantityAvailable = General.ProductCombination.glProductCombinationAvailable(oItem.oClientInfo, lProductID, oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesQuantityAvailIn), oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesQuantityAvailOut), 0)
                Else
                    ' The In and Out properties each select planning rows of their own type: empty
                    ' adds nothing, * takes all rows, and a number n takes rows with DeliveryDate
                    ' before today plus n days. Example: In 7, Out *, product 42 and variant 5
                    ' give ((planningtype=1 and DeliveryDate < today+7) OR (planningtype=0)) AND
                    ' (ProductID=42 AND VariantID=5).
                    sPlanning = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesQuantityAvailIn)
                    Select Case sPlanning
                        Case ""
                            'do nothing
                        Case "*"
                            sQuantityPlanTotal = "(planningtype=1)"
                        Case Else
                            sQuantityPlanTotal = "(planningtype=1"
                            sQuantityPlanTotal = sQuantityPlanTotal & " and DeliveryDate < " & DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", sPlanning, Date.Today)) & ")"
                    End Select

                    sPlanTarget = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesQuantityAvailOut)
                    Select Case sPlanTarget
                        Case ""
                            'do nothing
                        Case "*"
                            If sQuantityPlanTotal <> "" Then sQuantityPlanTotal = sQuantityPlanTotal & " OR "
                            sQuantityPlanTotal = sQuantityPlanTotal & "(planningtype=0)"
                        Case Else
                            If sQuantityPlanTotal <> "" Then sQuantityPlanTotal = sQuantityPlanTotal & " OR "
                            sQuantityPlanTotal = sQuantityPlanTotal & "(planningtype=0"
                            sQuantityPlanTotal = sQuantityPlanTotal & " and DeliveryDate < " & DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", sPlanTarget, Date.Today)) & ")"
                    End Select

                    If sQuantityPlanTotal <> "" Then
                        sQuantityPlanTotal = "(" & sQuantityPlanTotal & ") AND (ProductID=" & lProductID
                        If oItem.sVariant <> "-1" Then
                            sQuantityPlanTotal = sQuantityPlanTotal & " AND VariantID=" & oItem.sVariant & ")"
                        Else
                            sQuantityPlanTotal = sQuantityPlanTotal & ")"
                        End If
                        ' The summed Quantity of the selected rows, with 0 passed as the default,
                        ' is subtracted from stock; with both properties empty, stock is used
                        ' unchanged.
                        quantityAvailable = DataMethods.gcGetDBValue(oItem.oClientInfo, "sum(Quantity)", "tdProductPlanning", sQuantityPlanTotal, "0")

                        quantityAvailable = stock - quantityAvailable
                    Else
                        quantityAvailable = stock
                    End If

                End If

            End If

        End If


        sOutput.bAppend("<NOBR>")
        ' All returns the formatted quantity without the NOBR wrapper, and Quantity adds the
        ' translated unit name; both return an empty string when unit conversion fails. A mode not
        ' listed here yields an empty NOBR pair.
        Select Case lMode
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableAll
                If Not ProductUnits.ProductUnit.gbConvertToTargetUnit(oItem.oClientInfo, quantityAvailable, sUnitName, lProductID, dConvertedQuantity) Then
                    Return ""
                Else
                    Return ProductUnits.ProductUnit.gsFormatUnit(oItem.oClientInfo, lProductID, sUnitName, dConvertedQuantity)
                End If

            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity
                If Not ProductUnits.ProductUnit.gbConvertToTargetUnit(oItem.oClientInfo, quantityAvailable, sUnitName, lProductID, dConvertedQuantity) Then
                    Return ""
                Else

                    sQuantityOnStock = ProductUnits.ProductUnit.gsFormatUnit(oItem.oClientInfo, lProductID, sUnitName, dConvertedQuantity)
                    sOutput.bAppend(sQuantityOnStock & "&nbsp;" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sUnitName, oItem.sLanguage))
                End If

            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableYesNo
                ' At 0 or below, a product without a notification level first tries the
                ' no-notification image or text, then the general not-available one. Up to the
                ' notification level the notification image is shown, and above it the available
                ' image. Example: quantity 3 with level 5 shows the notification image.
                If quantityAvailable <= 0 Then

                    sQuantityAvailable = ""
                    If stockNotification = 0 Then
                        sQuantityAvailable = msGetImage(oItem, wfEnumImageType.wfImageTypeAvailableQuantityNoNotification, wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNoNotification)
                    End If
                    If sQuantityAvailable = "" Then
                        sQuantityAvailable = msGetImage(oItem, wfEnumImageType.wfImageTypeAvailableQuantityNo, wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNo)
                    End If

                    sOutput.bAppend(sQuantityAvailable)
                ElseIf quantityAvailable <= stockNotification Then
                    sOutput.bAppend(msGetImage(oItem, wfEnumImageType.wfImageTypeAvailableQuantityNotification, wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNotification))
                ElseIf quantityAvailable > stockNotification Then
                    sOutput.bAppend(msGetImage(oItem, wfEnumImageType.wfImageTypeAvailableQuantity, wfEnumShopProperties.wfShopPropertiesTextAvailableQuantity))
                End If

            ' Shows the now or delay text from shop properties, with $1$ replaced by the
            ' procurement time.
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableDuration
                If quantityAvailable > 0 Then
                    sQuantityAvailable = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextQuantityAvailableNow)
                Else
                    sQuantityAvailable = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextQuantityAvailableDelay)
                End If
                sQuantityAvailable = Replace(sQuantityAvailable, "$1$", gsCStr(lProcurementTime))
                sOutput.bAppend(sQuantityAvailable)
        End Select

        sOutput.bAppend("</NOBR>")
        sGetQuantityAvailable = sOutput.sString
    End Function
    ''' <summary>
    ''' Returns the configured image for lImage, or the text property lProp when there is no image.
    ''' </summary>
    Private Shared Function msGetImage(oItem As ASPWebShopItem, lImage As wfEnumImageType, lProp As wfEnumShopProperties) As String
        Dim sValue As String

        sValue = oItem.oImageRef.gsGetImage(oItem, lImage)
        If sValue = "" Then
            sValue = oItem.oProp.gsGetProperty(oItem, lProp)
        End If

        msGetImage = sValue
    End Function
    ''' <summary>
    ''' Shows the variant combo only for products that have a main variant row. The combo is named
    ''' wfMainVariantID plus the product ID, which gsReplaceDetailCache reads back, and it
    ''' preselects oItem.sVariant.
    ''' </summary>
    Private Shared Function msGetProductVariant(oItem As ASPWebShopItem) As String
        Dim sOutput As String = ""

        If DataMethods.gbDBExists(oItem.oClientInfo, "VariantID", "tdProductVariants", "tdProductVariants.ProductID=" & glCInt(oItem.sParam) & " AND VariantID=MainVariantID") Then
            sOutput = AspCombo.gsWriteDataCombo(oItem.oClientInfo, oItem.wfMainVariantID & oItem.sParam, "VariantsMain", "", oItem.sParam, oItem.sVariant, False)
        End If
        msGetProductVariant = sOutput

    End Function
    ''' <summary>
    ''' Button that posts back under the name wfProductDetail plus the product ID. It is an image
    ''' input when an image is configured; otherwise a submit button labelled by the refresh button
    ''' property, or Detail.
    ''' </summary>
    Private Shared Function msGetDetailRefresh(oItem As ASPWebShopItem, sProductID As String) As String
        Dim sHTML As String
        Dim sImage As String
        Dim sButton As String
        Dim aInfo() As String
        Dim sValue As String

        aInfo = Split(oItem.oImageRef.gsGetImageInfo(oItem, wfEnumImageType.wfImageTypeDetailRefresh), ";")
        sImage = aInfo(0)
        sButton = aInfo(1)

        If sImage <> "" Then
            sHTML = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfProductDetail & sProductID)
            sHTML = Replace(sHTML, "$2$", sImage)

        Else
            sValue = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTextDetailRefreshButton)
            If sValue = "" Then sValue = "Detail"

            sHTML = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfProductDetail & sProductID)
            sHTML = Replace(sHTML, "$2$", sValue)
            sHTML = Replace(sHTML, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfProductDetail))


        End If

        msGetDetailRefresh = sHTML
    End Function
    ''' <summary>
    ''' Pulls fresh product data before rendering, only under the FIL edition. The general property
    ''' ProductDetail is a bit set: 1 fetches documents, 4 refreshes the whole product and returns,
    ''' and 2 fetches stock. Example: 7 runs documents and the full refresh but skips stock; 3 runs
    ''' documents and stock. A failed step is logged and the method still returns True; a raised
    ''' error jumps to the handler, which logs and returns False.
    ''' </summary>
    Private Shared Function mbTransfer(oItem As ASPWebShopItem) As Boolean
        Dim lProductDetail As Integer

        On Error GoTo Err_MSToolbar


        If Not Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
            mbTransfer = True
            Exit Function
        End If


        lProductDetail = GeneralProperties.glGetGeneralProperty(oItem.oClientInfo, "ProductDetail")
        If (lProductDetail And 1) <> 0 Then
            If Not MainMethods.gbGetProductDocumentsOption(oItem.oClientInfo, glCInt(oItem.sParam), , , , , , True) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Detail - wfERPTransferDocuments Product:" & oItem.sParam)
            End If
        End If
        If (lProductDetail And 4) <> 0 Then
            If Not MainMethods.gbRefreshProduct(oItem.oClientInfo, glCInt(oItem.sParam)) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Detail - wfERPTransferComplete Product:" & oItem.sParam)
            End If
            mbTransfer = True
            Exit Function
        End If
        If (lProductDetail And 2) <> 0 Then
            If Not MainMethods.gbGetProductStock(oItem.oClientInfo, glCInt(oItem.sParam)) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Detail - wfERPTransferAvailability Product:" & oItem.sParam)
            End If
        End If
        mbTransfer = True
        Exit Function

Err_MSToolbar:
        mbTransfer = False
        oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Detail")

    End Function
    ''' <summary>
    ''' When the search engine property is set, emits a meta tag for each tdWebshopMetatags row of
    ''' Metatagtype 9 with a non-NULL TagValue; otherwise returns an empty string.
    ''' </summary>
    Private Shared Function msGetMetatag(oItem As ASPWebShopItem) As String
        Dim bIMetatags As Boolean
        Dim rs As Recordset
        Dim sOutput As String = ""

        bIMetatags = gbCBool(oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesShowSearchEngine))
        If bIMetatags Then

            rs = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "*", "tdWebshopMetatags", "Metatagtype=9")

            While Not rs.EOF
                If Not IsDBNull(rs.Fields("TagValue").Value) Then
                    sOutput = sOutput & "<meta Name=""" & rs.Fields("tagName").sValue & """ CONTENT=""" & rs.Fields("TagValue").sValue & """ > " & vbCrLf
                End If

                rs.MoveNext()
            End While

        End If

        msGetMetatag = sOutput

    End Function

    ''' <summary>
    ''' Lists what the product consists of; a variant of -1 is looked up as 0. When a released
    ''' component exists, its plain member list for quantity 1 at the current time fills a
    ''' five-column table, and a Nothing result gives an empty string. Otherwise the combination
    ''' tree from msGetProductCombination is shown, or nothing when the product has no visible
    ''' parts.
    ''' </summary>
    Private Shared Function msGetComponentSetList(oItem As ASPWebShopItem) As String

        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim lReleasedComponentID As Integer
        Dim sOutput As New FastString
        Dim colComponents As Collection
        Dim oComponentPos As DynamicObject
        Dim sClassInfo As String
        Dim sAllign As String
        Dim sCombination As String


        lProductID = glCInt(oItem.sParam)
        lVariantID = glCInt(oItem.sVariant)

        If lVariantID = -1 Then lVariantID = 0

        lReleasedComponentID = Components.Functions.glGetReleaseComponent(oItem.oClientInfo, lProductID, lVariantID)

        If lReleasedComponentID <> 0 Then
            colComponents = Components.Functions.gcolGetPlainComponentMembers(oItem.oClientInfo, lReleasedComponentID, Decimal.One, 0, True, False, True, 0, Date.Now)
            If colComponents Is Nothing Then
                Return ""
            End If
            sClassInfo = " Class=""" & oItem.wfStyleDetailProductDetail & """ "
            sAllign = "Align=left"
            sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            ' Each member row shows Level, ReferenceNumber, DescriptionText, CalcQuantity and
            ' ComponentPosUnit in that order.
            For Each oComponentPos In colComponents
                sOutput.bAppend("<TR>" & vbCrLf)
                sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
                sOutput.bAppend(oComponentPos.sProp("Level"))
                sOutput.bAppend("</TD>" & vbCrLf)
                sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
                sOutput.bAppend(oComponentPos.sProp("ReferenceNumber"))
                sOutput.bAppend("</TD>" & vbCrLf)
                sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
                sOutput.bAppend(oComponentPos.sProp("DescriptionText"))
                sOutput.bAppend("</TD>" & vbCrLf)
                sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
                sOutput.bAppend(oComponentPos.sProp("CalcQuantity"))
                sOutput.bAppend("</TD>" & vbCrLf)
                sOutput.bAppend("<TD " & sAllign & " " & sClassInfo & " >" & vbCrLf)
                sOutput.bAppend(oComponentPos.sProp("ComponentPosUnit"))
                sOutput.bAppend("</TD>" & vbCrLf)
                sOutput.bAppend("</TR>" & vbCrLf)
            Next
            sOutput.bAppend("</TABLE>" & vbCrLf)

        Else
            sCombination = msGetProductCombination(oItem, lProductID, 0, 0)

            If sCombination = "" Then
                Return ""
            End If

            sClassInfo = " Class=""" & oItem.wfStyleDetailProductDetail & """ "
            sAllign = "Align=left"
            sOutput.bAppend("<TABLE Border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            sOutput.bAppend(sCombination)
            sOutput.bAppend("</TABLE>" & vbCrLf)

        End If

        Return sOutput.sString

    End Function

    ''' <summary>
    ''' Renders one level of the combination tree and recurses into each part. The
    ''' tdProductCombinations rows for lProductID, without hidden parts and ordered by PosIndex,
    ''' become a heading row and one row per part. An empty set returns an empty string, which ends
    ''' the recursion.
    ''' </summary>
    Private Shared Function msGetProductCombination(oItem As ASPWebShopItem, lProductID As Integer, lVariantID As Integer, lIndent As Integer) As String

        Dim sClassInfo As String
        Dim rs As Recordset
        Dim sOutput As FastString
        Dim sComponentIndent As String

        sClassInfo = " Class=""" & oItem.wfStyleDetailProductDetail & """ "


        rs = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "SubProductID,Quantity,Unit,VariantID,Name1,ProductNumber", "tdProductCombinations INNER JOIN tdProducts on tdProductCombinations.SubProductID = tdProducts.ProductID", "MainProductID=" & lProductID & " and tdProductCombinations.HideCombinationPart=0", , "PosIndex")
        If rs.EOF Then
            Return ""
        End If

        sOutput = New FastString

        ' lIndent is passed by value, so siblings share one depth: the top call pads by 10px, its
        ' parts' parts by 20px, and so on.
        lIndent = lIndent + 1
        sComponentIndent = " style=""padding-left:" & lIndent * 10 & "px"" "

        sOutput.bAppend("<TR><TD COLSPAN=""3"" " & sClassInfo & " " & sComponentIndent & "><NOBR><U>")
        sOutput.bAppend(Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "bestehend aus je", oItem.sLanguage))
        sOutput.bAppend("</U></NOBR>&nbsp;</TD></TR>")

        While Not rs.EOF

            sOutput.bAppend("<TR>")
            sOutput.bAppend("<TD " & sClassInfo & " " & sComponentIndent & ">" & rs.Item("ProductNumber").sValue & " " & rs.Item("Name1").sValue & "</TD>")
            sOutput.bAppend("<TD align=""right"" " & sClassInfo & "><nobr>" & gsCStr(rs.Item("Quantity").cValue) & " " & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rs.Item("Unit").sValue, oItem.sLanguage) & "</nobr></TD>")

            sOutput.bAppend("</TR>")

            sOutput.bAppend(msGetProductCombination(oItem, rs.Item("SubProductID").lValue, rs.Item("VariantID").lValue, lIndent))

            rs.MoveNext()
        End While


        Return sOutput.sString

    End Function

End Class
