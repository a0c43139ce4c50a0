' Renders a bestseller list for a CMS content item as an HTML table. gsGetContent loads the item's
' settings row from tdCMSBestseller into a DynamicObject, fills defaults and resolves format
' strings. It then emits an optional header row, asks mfrsGetBestsellerProducts for the
' top-selling products and appends one row per product through msAddProduct. A filler row closes
' the table.
Imports wfAppException = dorrador.Sys.Tools.wfAppException
Imports wfClientInfo = dorrador.Sys.Data.ClientInfo
Imports FastString = dorrador.Sys.Tools.FastString
Imports FastRecordset = dorrador.Sys.Data.FastRecordset


Imports ASPCMSInfo = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports wfEnumTranslationCategory = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo.wfEnumTranslationCategory

Imports DynamicObject = dorrador.Sys.Tools.DynamicObject
Imports wfTripleState = dorrador.Sys.Data.PublicEnums.wfTripleState

Imports ASPCMSFunctions = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports ASPCMSFormat = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFormat

Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources

Imports wfFAdm = dorrador.Sys.Data.FieldDefinitions

Public Class BestSellerPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Column ordinals into the bestseller recordset; they follow the field order in
    ''' mfrsGetBestsellerProducts, with ProductID first and Name1 second.
    ''' </summary>
    Private Const fldProductID As Integer = 0
    Private Const fldName1 As Integer = 1

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim fsString As New FastString
        Dim Info As ASPCMSInfo = oInfo
        Dim oBestseller As New DynamicObject
        Dim oFormat As ASPCMSFormat
        Dim rsBestseller As FastRecordset

        With oBestseller
            Dim rsRow As Sys.Data.Recordset = grsGetDBRecordset(Info.oClientInfo, "*", "tdCMSBestseller", "ContentID=" & gsCStr(lContentID))
            ' A missing settings row or a failed initialization raises a plain Exception; there is
            ' no Try here, so it goes straight to the caller.
            If rsRow.EOF OrElse Not Sys.Data.DynamicObjectTools.gbInit(oBestseller, rsRow) Then Throw New Exception()

            ' Catalog IDs are stored separated by semicolons; turning "3;7" into "3,7" lets the
            ' list go directly into the SQL IN clause.
            .Prop("ProductCatalogs") = Replace(.sProp("ProductCatalogs", ""), ";", ",")

            ' A value of zero means not configured: the name length falls back to 50, and the
            ' target group and target site fall back to -1.
            If .lProp("MaxNameLength", 0) = 0 Then .Prop("MaxNameLength") = 50
            If .lProp("TargetGroupID", 0) = 0 Then .Prop("TargetGroupID") = -1
            If .lProp("TargetSiteID", 0) = 0 Then .Prop("TargetSiteID") = -1

            oFormat = New ASPCMSFormat
            .Prop("StandardFormatClass") = oFormat.sGetFormat(Info, .lProp("StandardFormatID", 0))
            .Prop("StandardFormatClassFont") = oFormat.sGetFont(Info, .lProp("StandardFormatID", 0))

            .Prop("HeaderFormatClass") = oFormat.sGetFormat(Info, .lProp("HeaderFormatID", 0))
            oFormat = Nothing


            ' The table fills its container; the 100% filler row appended at the end takes the
            ' leftover height, so product rows stay at the top.
            fsString.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 height=100% width=100%>")
            ' 1. Überschrift senden
            .Prop("HeaderDescription") = gsTranslatePortal(Info, .sProp("HeaderDescription", ""), lContentID, wfEnumTranslationCategory.ContentData)
            fsString.bAppend(msAddBestsellerHeader(.sProp("HeaderDescription", ""), .sProp("HeaderFormatClass", "")))

            rsBestseller = mfrsGetBestsellerProducts(Info, .lProp("MaxBestsellerCount", 0), .sProp("ProductCatalogs", ""), .lProp("MaxNameLength", 0))

            Do While Not rsBestseller.EOF
                ' The row's AbsolutePosition plus one is passed as the rank that is shown when
                ' ShowProductCount is set.
                fsString.bAppend(msAddProduct(Info, rsBestseller.Fields(fldProductID).lValue, rsBestseller.Fields(fldName1).sValue, .lProp("TargetSiteID", 0), .lProp("TargetGroupID", 0), .sProp("StandardFormatClass", ""), .sProp("StandardFormatClassFont", ""), rsBestseller.AbsolutePosition + 1, .bProp("ShowProductCount", False)))
                rsBestseller.MoveNext()
            Loop

            rsBestseller.Close()
            fsString.bAppend("<TR height=100%><TD></TD></TR>")
            fsString.bAppend("</TABLE>")

            .gbClear()
            Return fsString.sString
        End With

    End Function
    Private Function mfrsGetBestsellerProducts(ByVal oCMSInfo As ASPCMSInfo, ByVal lProductCount As Integer, ByVal sProductCatalogs As String, ByVal lMaxNameLength As Integer) As FastRecordset
        Dim sFields As String
        Dim sTables As String
        Dim sWhere As String
        Dim sGroupBy As String
        Dim sOrderBy As String

        ' $01 becomes the TOP row limit and $02 the maximum name length. With 50, a 60-character
        ' name becomes its first 47 characters plus "...", which is 50 in total. ProductCount is
        ' the number of order positions per product.
        sFields = "TOP $01 p.ProductID,(SELECT CASE WHEN LEN(Name1) > $02 THEN SUBSTRING(Name1,1,$02-3) + '...' ELSE Name1 END FROM tdProducts WHERE ProductID=p.ProductID) AS Name1,Count(*) AS ProductCount"
        sFields = Replace(sFields, "$01", lProductCount)
        sFields = Replace(sFields, "$02", lMaxNameLength)
        sTables = "tdSalesOrderPos p INNER JOIN tdProductCatalogProducts pcp ON pcp.ProductID=p.ProductID INNER JOIN tdProductCatalogs pc ON pc.CatalogID=pcp.CatalogID"
        ' Only positions with PosType=1 are counted. Grouping by product and sorting by count
        ' descending makes TOP keep the most frequently ordered products.
        sWhere = "PosType=1"
        If sProductCatalogs.Length > 0 Then
            sWhere = gsClauseAnd(sWhere, "pc.CatalogID IN (" & sProductCatalogs & ")")
        End If
        sGroupBy = "p.ProductID"
        sOrderBy = "ProductCount DESC"
        mfrsGetBestsellerProducts = gfrsGetFastRecordsetCache(oCMSInfo.oClientInfo, sFields, sTables, sWhere, sGroupBy, sOrderBy, wfEnumDataSources.wfDataSourceData)
    End Function
    Private Function msAddBestsellerHeader(ByVal sHeaderDescription As String, ByVal sFormatClass As String) As String
        Dim fsString As New FastString

        ' An empty header description yields an empty string, so no header row is emitted.
        If sHeaderDescription.Length > 0 Then
            fsString.bAppend("<TR align=""middle"" " & sFormatClass & "><TD>")
            fsString.bAppend(sHeaderDescription)
            fsString.bAppend("</TD></TR>")
        End If

        msAddBestsellerHeader = fsString.sString
    End Function
    Private Function msAddProduct(ByVal oCMSInfo As ASPCMSInfo, ByVal lProductID As Integer, ByVal sProductDesc As String, ByVal lTargetSiteID As Integer, ByVal lTargetGroupID As Integer, ByVal sFormatClass As String, ByVal sFormatFont As String, ByVal lCount As Integer, ByVal bShowProductCount As Boolean) As String
        Dim fsString As New FastString

        ' The status link is set to the product ID with -8 only while this row's link is built by
        ' gsActionCMS, then cleared at the end of the method.
        gStatusLinkSet(oCMSInfo, -8, gsCStr(lProductID))
        fsString.bAppend("<TR " & sFormatClass & "><TD>")
        fsString.bAppend("<DIV style=""margin-left:5px;"">")
        If bShowProductCount Then
            ' Rank prefix, for example "3.&nbsp;" for the third product.
            fsString.bAppend(gsCStr(lCount) & ".&nbsp;")
        End If
        fsString.bAppend("<A HREF=""")
        fsString.bAppend(gsActionCMS(oCMSInfo, lTargetSiteID, lTargetGroupID))
        fsString.bAppend(""">")
        fsString.bAppend("<FONT " & sFormatFont & ">")
        fsString.bAppend(sProductDesc)
        fsString.bAppend("</A></DIV>")
        fsString.bAppend("</TD></TR>")
        gStatusLinkClear(oCMSInfo)
        Return fsString.sString
    End Function
End Class
