Option Explicit On
Option Strict On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.CMS.ASPCMS

''' <summary>
''' Renders a CMS content element as an HTML table of items read from an RSS feed, configured by the
''' tdCMSRSSFeeds row for the content ID. gsGetContent reads that row for the feed URL, item limit,
''' format IDs, layout ID and alternative text. It then loads the feed through AspTools.RSSFeed and
''' resolves format and font strings. For each item it either writes fixed title, description and
''' link rows or fills a design template's $...$ placeholders. sGetLinkHref filters every item link
''' before it is written into an href attribute.
''' </summary>
Public Class RSSFeed : Implements wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Absolute URIs are kept only with the http or https scheme, so "mailto:x" or "javascript:..."
    ''' give "". A string that is not an absolute URI but still holds a colon also gives "". A
    ''' relative link such as "/news/1" passes. Kept values are attribute-encoded because callers
    ''' place them inside a double-quoted href.
    ''' </summary>
    Private Shared Function sGetLinkHref(ByVal sLink As String) As String
        Dim oUri As Global.System.Uri = Nothing
        If Global.System.Uri.TryCreate(sLink, Global.System.UriKind.Absolute, oUri) Then
            If Not (oUri.Scheme = Global.System.Uri.UriSchemeHttp OrElse oUri.Scheme = Global.System.Uri.UriSchemeHttps) Then Return ""
        ElseIf sLink.Contains(":") Then
            Return ""
        End If
        Return Global.System.Web.HttpUtility.HtmlAttributeEncode(sLink)
    End Function

    ''' <summary>
    ''' oInfo must be an ASPCMSInfo; a failed cast, like any other exception here, ends in the Catch
    ''' and returns "".
    ''' </summary>
    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements wfICMSContentTypes.ICMSContentTypeClass.gsGetContent


        Try

            Dim oCMSInfo As ASPCMSInfo = CType(oInfo, ASPCMSInfo)
            Dim oTxt As New FastString
            Dim sFormat As String
            Dim sFontFormat As String
            Dim sHeaderTextFormat As String
            Dim sDescFormat As String
            Dim sLinkFormat As String
            Dim rs As Recordset
            Dim RSSItem As AspTools.RSSFeedItem
            Dim sDesign As String = ""
            Dim lLayoutID As Integer
            Dim lFormatID As Integer
            Dim lFormatIDTitle As Integer
            Dim lFormatIDDesc As Integer
            Dim lFormatIDLink As Integer

            Dim sTxt, sTxtLink, sRSSURL, sAlternativeText As String
            Dim lRSSRecords, lRSSCounter As Integer

            sTxtLink = ""
            sTxt = ""
            sRSSURL = ""
            sAlternativeText = String.Empty

            oTxt = New FastString


            ' One row per content ID is expected; only the first row's fields are read.
            rs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSRSSFeeds", "ContentID=" & lContentID, "", "", _
             Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)


            If Not rs.EOF Then
                sRSSURL = rs("RSSURL").sValue
                lRSSRecords = rs("RSSRecords").lValue
                lFormatID = rs("FormatID").lValue
                lFormatIDTitle = rs("FormatIDTitle").lValue
                lFormatIDDesc = rs("FormatIDDesc").lValue
                lFormatIDLink = rs("FormatIDLink").lValue

                lLayoutID = rs("LayoutID").lValue

                sAlternativeText = rs("AlternativeText").sValue

            Else
                ' Without a configuration row the element renders as nothing rather than an empty
                ' table.
                Return ""
            End If

            Dim oRSS As New AspTools.RSSFeed

            ' Unlike the other failure paths, a feed that cannot be loaded returns a translated
            ' error text instead of "".
            If Not (oRSS.bInit(oCMSInfo.oClientInfo, sRSSURL)) Then
                Return Dictionary.gsTranslate(oCMSInfo.oClientInfo, "Fehler beim Lesen der Serverdaten")
            End If


            ' Zero means "inherit". For example, with FormatID 0, current format 5 and
            ' FormatIDTitle 7, the title uses 7 while the description and link use 5.
            If lFormatID = 0 Then lFormatID = oCMSInfo.lCurrentFormatID

            If lFormatIDTitle = 0 Then lFormatIDTitle = lFormatID
            If lFormatIDDesc = 0 Then lFormatIDDesc = lFormatID
            If lFormatIDLink = 0 Then lFormatIDLink = lFormatID

            sFormat = oCMSInfo.oFormat.sGetFormat(oCMSInfo, lFormatID)
            sHeaderTextFormat = oCMSInfo.oFormat.sGetFormat(oCMSInfo, lFormatIDTitle)
            sDescFormat = oCMSInfo.oFormat.sGetFormat(oCMSInfo, lFormatIDDesc)
            sLinkFormat = oCMSInfo.oFormat.sGetFormat(oCMSInfo, lFormatIDLink)
            ' The font comes from the link format only; it wraps the link text in both rendering
            ' branches.
            sFontFormat = oCMSInfo.oFormat.sGetFont(oCMSInfo, lFormatIDLink)


            ' Layout 0 leaves sDesign empty, which selects the fixed row layout in the loop.
            If Not (lLayoutID = 0) Then
                sDesign = oCMSInfo.oDesign.sGetDesign(oCMSInfo, lLayoutID, lFormatID, False)
            End If


            ' The table is opened before the loop and closed after it, so a feed with no items
            ' still yields an empty table.
            oTxt.bAppend("<table width=100% " & sFormat & " >" & StringFunctions.vbCrLf())

            'Items setzen
            For Each RSSItem In oRSS.oItems
                lRSSCounter += 1

                ' In the fixed layout the title row is always written, while the description and
                ' link rows appear only when those fields are non-empty.
                If sDesign = "" Then
                    oTxt.bAppend("<tr>" & StringFunctions.vbCrLf())

                    'Textinhalt
                    oTxt.bAppend("<td " & sHeaderTextFormat & ">" & StringFunctions.vbCrLf())
                    oTxt.bAppend(Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sTitle) & StringFunctions.vbCrLf)
                    oTxt.bAppend("</td>" & StringFunctions.vbCrLf)
                    oTxt.bAppend("</tr>" & StringFunctions.vbCrLf)

                    If Not (RSSItem.sDesc = "") Then
                        oTxt.bAppend("<tr>" & StringFunctions.vbCrLf())
                        oTxt.bAppend("<td " & sDescFormat & ">" & StringFunctions.vbCrLf())
                        oTxt.bAppend(Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sDesc) & StringFunctions.vbCrLf)
                        oTxt.bAppend("</td>" & StringFunctions.vbCrLf)
                        oTxt.bAppend("</tr>" & StringFunctions.vbCrLf)
                    End If

                    If Not (RSSItem.sLink = "") Then
                        oTxt.bAppend("<tr>" & StringFunctions.vbCrLf())
                        oTxt.bAppend("<td " & sLinkFormat & ">" & StringFunctions.vbCrLf())

                        ' If sGetLinkHref rejects the link, the href is empty but the encoded link
                        ' text is still shown.
                        oTxt.bAppend("<a href=" & Chr(34) & sGetLinkHref(RSSItem.sLink) & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & " >")
                        If Not sFontFormat = "" Then
                            oTxt.bAppend("<FONT " & sFontFormat & " >")
                        End If

                        oTxt.bAppend(Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sLink))

                        If Not sFontFormat = "" Then
                            oTxt.bAppend("</FONT>")
                        End If
                        oTxt.bAppend("</a>" & StringFunctions.vbCrLf)
                        oTxt.bAppend("</td>" & StringFunctions.vbCrLf)
                        oTxt.bAppend("</tr>" & StringFunctions.vbCrLf)
                    End If
                Else
                    ' Each item starts from a fresh copy of the template, so placeholders are
                    ' filled per item and the results are appended one after another.
                    sTxt = sDesign
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemTitle$", Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sTitle), True)
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemDesc$", Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sDesc), True)
                    ' The alternative text is the same for every item and is inserted as returned
                    ' by gsTranslatePortal.
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemAlternativeDesc$", ASPCMSFunctions.gsTranslatePortal(oCMSInfo, sAlternativeText, lContentID, ASPCMSInfo.wfEnumTranslationCategory.wfText), True)
                    ' The anchor is built once with the $01 marker. It is then reused for the four
                    ' URL placeholders, each time with different inner text: link, description,
                    ' title or alternative text.
                    sTxtLink = "<a href=" & Chr(34) & sGetLinkHref(RSSItem.sLink) & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & " >"
                    If Not (sFontFormat = "") Then
                        sTxtLink = sTxtLink & "<FONT " & sFontFormat & " >"
                    End If

                    sTxtLink &= "$01"

                    If Not (sFontFormat = "") Then
                        sTxtLink &= "</FONT>"
                    End If
                    sTxtLink = sTxtLink & "</a>" & StringFunctions.vbCrLf()

                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemLink$", StringFunctions.Replace(sTxtLink, "$01", Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sLink), True), True)
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemDescURL$", StringFunctions.Replace(sTxtLink, "$01", Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sDesc), True), True)
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemTitleURL$", StringFunctions.Replace(sTxtLink, "$01", Global.System.Web.HttpUtility.HtmlEncode(RSSItem.sTitle), True), True)
                    sTxt = StringFunctions.Replace(sTxt, "$RSSItemAlternativeDescURL$", StringFunctions.Replace(sTxtLink, "$01", ASPCMSFunctions.gsTranslatePortal(oCMSInfo, sAlternativeText, lContentID, ASPCMSInfo.wfEnumTranslationCategory.wfText), True), True)

                    oTxt.bAppend(sTxt)
                End If

                ' Stops once the counter reaches the limit: with 3 the loop ends after the third
                ' item. Because 0 also exits, a limit of 0 renders only the first item.
                If lRSSRecords = 0 Or lRSSRecords <= lRSSCounter Then Exit For
            Next

            oTxt.bAppend("</table>")

            Return oTxt.sString

        Catch ex As Exception
            ' Any error hides the element instead of breaking the page.
            Return ""
        End Try
    End Function
End Class
