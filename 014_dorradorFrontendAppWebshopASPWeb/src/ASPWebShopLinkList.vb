' Builds the HTML for a web shop's link list (part 0) and its additional parts (1 and 2) as rows
' of nested tables, with every value read from the passed ASPWebShopItem. gsGetDetail and
' gsGetDetailAddition wrap the rows from msGetLinkList in an outer table. When the links contain
' the complete-link-list marker, msGetLinkList swaps it for a table of the login, separators and
' further cache markers for reports, search and product groups. gsGetDetailCache takes the cached
' HTML for a part and runs gsGetReplaceDynamic over it, which renders the search form, reports
' link, product groups or add-in list into those markers. The marker-producing step has to run
' before the replacing step, because the replacement only finds markers already in the HTML.
Option Strict Off
Option Explicit On 
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.BaseApp.Attributes
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DBData
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.SystemTools
Imports dorrador.BaseApp.General
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports dorrador.Components.Modulation


''' <summary>
''' Holds only Shared functions and no fields, so each call depends solely on its arguments and on
''' what the item and the helper classes return.
''' </summary>
Public Class ASPWebShopLinkList


    ''' <summary>
    ''' Renders the main link list (part 0) with no background image, unlike gsGetDetailAddition.
    ''' </summary>
    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String

        Dim oHTML As New FastString()

        '####################################################################################################################################################
        '##################### BEGINN Detail #################################################################################
        '################################################################################################################################################

        oHTML.bAppend("<TABLE height=""100%"" BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0""  width=""100%"" valign=""TOP"" >" & vbCrLf)

        ' msGetLinkList returns bare TR rows, so they only form valid markup inside this
        ' surrounding TABLE.
        oHTML.bAppend(msGetLinkList(oItem, 0) & vbCrLf)

        oHTML.bAppend("</TABLE>" & vbCrLf)

        gsGetDetail = oHTML.sString
    End Function

    ''' <summary>
    ''' Renders additional part lPart inside a table whose background comes from an image type
    ''' picked by number, for example lPart 2 gives image type value 502.
    ''' </summary>
    Public Shared Function gsGetDetailAddition(ByVal oItem As ASPWebShopItem, ByVal lPart As Integer) As String


        Dim oHTML As New FastString()
        Dim sBackGroundImage As String = ""
        sBackGroundImage = oItem.oImageRef.gsGetImagePath(oItem, CType(500 + lPart, ASPWebShopEnum.wfEnumImageType), False, "")

        ' An empty path adds no Background attribute, so the table keeps its default look.
        If sBackGroundImage <> "" Then
            sBackGroundImage = " Background=""" & sBackGroundImage & """"
        End If

        oHTML.bAppend("<TABLE height=""100%"" BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0""  width=""100%"" valign=""TOP"" " & sBackGroundImage & ">" & vbCrLf)

        oHTML.bAppend(msGetLinkList(oItem, lPart) & vbCrLf)

        oHTML.bAppend("</TABLE>" & vbCrLf)

        gsGetDetailAddition = oHTML.sString

    End Function

    ''' <summary>
    ''' Picks the cached HTML, the cell class attribute and the font class for the part, then fills
    ''' its dynamic markers. Any lPart other than 0, 1 or 2 leaves all three empty, so the result is
    ''' an empty string.
    ''' </summary>
    Public Shared Function gsGetDetailCache(ByVal oItem As ASPWebShopItem, ByVal lPart As Integer) As String
        Dim sClass As String
        Dim sClassFont As String
        Dim sHTML As String = ""
        sClass = ""
        sClassFont = ""
        Select Case lPart
            Case 0 'Detail
                sClass = "Class=""" & oItem.wfStyleLinkList & """ "
                sHTML = oItem.sHTMLLinkListCache
                sClassFont = oItem.wfStyleLinkListFont
            Case 1
                ' These class strings carry no valign, unlike those built in msGetLinkList, so
                ' cells rendered from the cache take no top alignment from here.
                sClass = "Class=""" & oItem.wfStyleAdditionalPart(lPart) & """ "
                sHTML = oItem.sHTMLDetailAdditionalPart1Cache
                sClassFont = oItem.wfStyleAdditionalPartFont(lPart)
            Case 2
                sClass = "Class=""" & oItem.wfStyleAdditionalPart(lPart) & """ "
                sHTML = oItem.sHTMLDetailAdditionalPart2Cache
                sClassFont = oItem.wfStyleAdditionalPartFont(lPart)
        End Select

        sHTML = gsGetReplaceDynamic(oItem, sHTML, sClass, sClassFont)
        gsGetDetailCache = sHTML
    End Function

    ''' <summary>
    ''' Replaces each known cache marker in sHTML with freshly rendered markup. The presence test
    ''' with InStr ignores case, but Replace uses its default binary comparison, so only occurrences
    ''' matching the marker's exact case are substituted. The reports and search results are kept in
    ''' locals because the conditional separators at the end depend on whether they came out empty.
    ''' </summary>
    Public Shared Function gsGetReplaceDynamic(ByVal oItem As ASPWebShopItem, ByVal sHTML As String, ByVal sClassInfo As String, ByVal sClassInfoFont As String) As String
        Dim sParameter As String
        Dim sSearch As String = ""
        Dim sProductGroups As String = ""
        Dim sReports As String = ""
        Dim sAddIns As String = ""


        If InStr(1, sHTML, oItem.wfCacheB2BLogin, True) > 0 Then
            sHTML = Replace(sHTML, oItem.wfCacheB2BLogin, ASPWebShopB2BLogin.gsGetB2BLoginCache(oItem))
        End If

        If InStr(1, sHTML, oItem.wfCacheReport, True) > 0 Then
            sReports = msGetReports(oItem, sClassInfo)
            sHTML = Replace(sHTML, oItem.wfCacheReport, sReports)
        End If

        ' In the add-in action view the search marker is removed rather than filled, which also
        ' leaves sSearch empty so the search separator disappears below.
        If InStr(1, sHTML, oItem.wfCacheSearch, True) > 0 Then
            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin Then
                sSearch = msGetSearch(oItem, sClassInfo)
                sHTML = Replace(sHTML, oItem.wfCacheSearch, sSearch)
            Else
                sHTML = Replace(sHTML, oItem.wfCacheSearch, "")
            End If
        End If

        ' Unlike the plain search marker, this one is filled whatever the action type. If both
        ' markers are present, sSearch keeps the second rendering.
        If InStr(1, sHTML, oItem.wfCacheSearchAlways, True) > 0 Then
            sSearch = msGetSearch(oItem, sClassInfo)
            sHTML = Replace(sHTML, oItem.wfCacheSearchAlways, sSearch)
        End If

        ' Outside the add-in view this marker becomes product groups. In the add-in view it
        ' becomes the add-in list instead, so the same slot switches content by action type.
        If InStr(1, sHTML, oItem.wfCacheProductGroup, True) > 0 Then
            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin Then
                ' An empty hierarchy-method property selects the flat group list; otherwise its
                ' text is converted with CInt and passed as the hierarchy argument, so it must be
                ' numeric.
                sParameter = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductHierarchieMethod, 0)
                If sParameter = "" Then
                    sProductGroups = ASPWebShopLinks.gsGetProductGroups(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, sClassInfo)
                Else
                    sProductGroups = ASPWebShopLinks.gsGetProductHierarchie(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, sClassInfo, CInt(sParameter))
                End If
                sHTML = Replace(sHTML, oItem.wfCacheProductGroup, sProductGroups)
            Else
                sHTML = Replace(sHTML, oItem.wfCacheProductGroup, msGetAddIns(oItem, sClassInfo, sClassInfoFont))
            End If

        End If


        ' This is the same product-group rendering as above without the add-in check, so this
        ' marker always shows groups.
        If InStr(1, sHTML, oItem.wfCacheProductGroupAlways, True) > 0 Then
            sParameter = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductHierarchieMethod, 0)
            If sParameter = "" Then
                sProductGroups = ASPWebShopLinks.gsGetProductGroups(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, sClassInfo)
            Else
                sProductGroups = ASPWebShopLinks.gsGetProductHierarchie(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, sClassInfo, CInt(sParameter))
            End If
            sHTML = Replace(sHTML, oItem.wfCacheProductGroupAlways, sProductGroups)
        End If


        If InStr(1, sHTML, oItem.wfCacheChangeB2B, True) > 0 Then
            sAddIns = msGetAddIns(oItem, sClassInfo, sClassInfoFont)
            sHTML = Replace(sHTML, oItem.wfCacheChangeB2B, sAddIns)
        End If


        ' The plain separator marker is always swapped for the black separator bar, with no
        ' condition.
        If InStr(1, sHTML, oItem.wfCacheSeperator, True) > 0 Then
            sHTML = Replace(sHTML, oItem.wfCacheSeperator, gsGetSeperator(oItem))
        End If

        ' The change-B2B separator appears only if reports markup was rendered in this call, which
        ' msGetReports produces only with add-ins and a nonzero customer ID. Replace runs even
        ' when the marker is absent, where it changes nothing.
        If Not sReports = "" Then
            sHTML = Replace(sHTML, oItem.wfCacheSeperatorWhenChangeB2B, gsGetSeperator(oItem))
        Else
            sHTML = Replace(sHTML, oItem.wfCacheSeperatorWhenChangeB2B, "")
        End If
        ' The search separator is shown only when a search form was rendered in this call, so it
        ' vanishes together with the form in the add-in view or when search is turned off.
        If Not sSearch = "" Then
            sHTML = Replace(sHTML, oItem.wfCacheSeperatorWhenSearch, gsGetSeperator(oItem))
        Else
            sHTML = Replace(sHTML, oItem.wfCacheSeperatorWhenSearch, "")
        End If

        gsGetReplaceDynamic = sHTML

    End Function

    ''' <summary>
    ''' Returns table rows for the given part. Part 0 asks ASPWebShopLinks for link-list entities
    ''' with the link-list style, and any other part asks for additional-part entities with that
    ''' part's style.
    ''' </summary>
    Private Shared Function msGetLinkList(ByVal oItem As ASPWebShopItem, ByVal lPart As Integer) As String

        Dim oHTML As New FastString()
        Dim sClassInfo As String
        Dim sLinks As String
        Dim sLogin As String
        If lPart = 0 Then
            sClassInfo = "Class=""" & oItem.wfStyleLinkList & """ valign=""TOP"" "
            sLinks = ASPWebShopLinks.gsGetLinks(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, lPart)
        Else
            sClassInfo = "Class=""" & oItem.wfStyleAdditionalPart(lPart) & """ valign=""TOP"" "
            sLinks = ASPWebShopLinks.gsGetLinks(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeAdditionalPart, lPart)
        End If


        ' The nested block is built only when the fetched links contain the complete-link-list
        ' marker. Otherwise the links pass through unchanged apart from the filler row.
        If InStr(1, sLinks, oItem.wfCacheLinkListComplete, True) > 0 Then

            sLogin = ASPWebShopB2BLogin.gsGetB2BLogin(oItem)

            oHTML.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """ width=""100%"">" & vbCrLf)
            ' A login block is framed by a separator above and below; with an empty login none of
            ' these three rows is emitted.
            If Not sLogin = "" Then
                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " valign=""TOP""  >" & vbCrLf)
                oHTML.bAppend(gsGetSeperator(oItem))
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")

                oHTML.bAppend("<TR>" & vbCrLf)
                oHTML.bAppend("<TD " & sClassInfo & " >" & vbCrLf)
                oHTML.bAppend(sLogin)
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")
                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " valign=""TOP""  >" & vbCrLf)
                oHTML.bAppend(gsGetSeperator(oItem))
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")
            End If

            ' Writes markers rather than markup, so gsGetReplaceDynamic decides later whether the
            ' reports link and its separator really show.
            If Not ASPWebShopAddIns.gsGetAddInNames(oItem) = "" Then
                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
                oHTML.bAppend(oItem.wfCacheReport)
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")

                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
                oHTML.bAppend(oItem.wfCacheSeperatorWhenChangeB2B)
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")
            End If

            ' Uses the same "-1" test as msGetSearch, so the search marker and its separator
            ' marker are only written when the search form would render.
            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowSearch, 0) = "-1" Then
                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
                oHTML.bAppend(oItem.wfCacheSearch)
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")

                oHTML.bAppend("<TR>")
                oHTML.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
                oHTML.bAppend(oItem.wfCacheSeperatorWhenSearch)
                oHTML.bAppend("</TD>")
                oHTML.bAppend(" </TR>")
            End If

            ' The product-group marker row is always added, so gsGetReplaceDynamic always has a
            ' slot for groups or add-ins.
            oHTML.bAppend("<TR>")
            oHTML.bAppend("<TD  " & sClassInfo & " >" & vbCrLf)
            oHTML.bAppend(oItem.wfCacheProductGroup)
            oHTML.bAppend("</TD>")
            oHTML.bAppend(" </TR>")


            oHTML.bAppend("</TABLE>")

            ' Puts the nested table where the marker stood, keeping whatever links surround it.
            sLinks = Replace(sLinks, oItem.wfCacheLinkListComplete, oHTML.sString)


        End If

        ' A fresh buffer is needed because the previous one already holds the nested table, which
        ' is now inside sLinks.
        oHTML = New FastString()

        oHTML.bAppend(sLinks)
        ' The trailing row with height 100% and a non-breaking space takes up the remaining
        ' height, which keeps the link rows at the top of the outer table.
        oHTML.bAppend("<TR height=""100%"">" & vbCrLf)
        oHTML.bAppend("<TD " & sClassInfo & " >" & vbCrLf)
        oHTML.bAppend("&nbsp;" & vbCrLf)
        oHTML.bAppend("</TD>" & vbCrLf)
        oHTML.bAppend(" </TR>" & vbCrLf)

        msGetLinkList = oHTML.sString

    End Function

    ''' <summary>
    ''' Draws a full-width black bar 2px high as a one-cell table, used between blocks of the link
    ''' list.
    ''' </summary>
    Public Shared Function gsGetSeperator(ByVal oItem As ASPWebShopItem) As String
        Dim oHTML As New FastString()

        oHTML.bAppend("<TABLE BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0"" WIDTH=""100%"" STYLE=""background-color:black""  height=""2px"" >")
        oHTML.bAppend("<TR >")
        oHTML.bAppend("<TD>")
        oHTML.bAppend("</TD>")
        oHTML.bAppend("</TR>")
        oHTML.bAppend("</TABLE>")


        gsGetSeperator = oHTML.sString

    End Function

    ''' <summary>
    ''' Returns an empty string unless the ShowSearch property reads "-1"; otherwise returns a POST
    ''' form to the item's action with a text box, a button and option checkboxes.
    ''' </summary>
    Private Shared Function msGetSearch(ByVal oItem As ASPWebShopItem, ByVal sClassInfo As String) As String
        Dim oHTML As New FastString()

        Dim sChecked As String = ""
        Dim sChecked2 As String = ""

        If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowSearch, 0) = "-1" Then

            oHTML.bAppend("<TABLE Border=""0"" CELLSPACING=""1"" CELLPADDING=""0"">" & vbCrLf)
            oHTML.bAppend("<FORM Method=""POST"" Action=""" & oItem.sAction & """ >" & vbCrLf)
            oHTML.bAppend("<TR>" & vbCrLf)
            oHTML.bAppend("<TD " & sClassInfo & " width=""100%"" >" & vbCrLf)
            oHTML.bAppend("<TABLE Border=""0"" width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf)
            oHTML.bAppend("<TR>" & vbCrLf)
            oHTML.bAppend("<TD " & sClassInfo & " >")
            ' A search started from the link list shows its product search term, and any other
            ' shows the general search text. Both pass through gsConvertInputValue before going
            ' into the value attribute.
            If oItem.bIsSearchLinkList Then
                oHTML.bAppend("<INPUT size=""12"" name=""txtSearch"" value=""" & oItem.gsConvertInputValue(oItem.sSearchProducts) & """ ></INPUT>&nbsp;")
            Else
                oHTML.bAppend("<INPUT size=""12"" name=""txtSearch"" value=""" & oItem.gsConvertInputValue(oItem.sSearchText) & """ ></INPUT>&nbsp;")
            End If
            oHTML.bAppend("</TD>" & vbCrLf)
            oHTML.bAppend("<TD " & sClassInfo & " >")
            oHTML.bAppend(msGetSearchButton(oItem))
            oHTML.bAppend("</TD>" & vbCrLf)
            oHTML.bAppend("</TR>" & vbCrLf)
            oHTML.bAppend("</TABLE>" & vbCrLf)
            oHTML.bAppend("</TD>" & vbCrLf)
            oHTML.bAppend("</TR>" & vbCrLf)


            ' The checkboxes come back checked only when the last search came from the link list
            ' and the matching flag is set; otherwise they render unchecked.
            If oItem.bSearchAdvanced And oItem.bIsSearchLinkList Then
                sChecked = " Checked "
            End If
            If oItem.bSearchSubGroups And oItem.bIsSearchLinkList Then
                sChecked2 = " Checked "
            End If
            oHTML.bAppend("<TR>" & vbCrLf)
            oHTML.bAppend("<TD " & sClassInfo & " width=""100%"" >" & vbCrLf)
            oHTML.bAppend("<INPUT type=""Checkbox""  " & sChecked & " name=""chkSearchAdvanced""><NOBR>" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchResult, 0, True) & "</NOBR></INPUT>")
            oHTML.bAppend("</TD>" & vbCrLf)
            oHTML.bAppend("</TR>" & vbCrLf)
            ' The sub-groups checkbox appears only when a product hierarchy method is configured,
            ' the same condition that makes gsGetReplaceDynamic render a hierarchy instead of flat
            ' groups.
            If Not oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductHierarchieMethod, 0) = "" Then
                oHTML.bAppend("<TR>" & vbCrLf)
                oHTML.bAppend("<TD " & sClassInfo & " width=""100%"" >" & vbCrLf)
                oHTML.bAppend("<INPUT type=""Checkbox""  " & sChecked2 & " name=""chkSearchSubGroups""><NOBR>" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchSubGroups, 0, True) & "</NOBR></INPUT>")
                oHTML.bAppend("</TD>" & vbCrLf)
                oHTML.bAppend("</TR>" & vbCrLf)
            End If
            oHTML.bAppend("</FORM>" & vbCrLf)
            oHTML.bAppend("</TABLE>" & vbCrLf)

        End If

        msGetSearch = oHTML.sString

    End Function

    ''' <summary>
    ''' Renders a single toggle link, and only when add-in names exist and the customer ID is
    ''' nonzero; otherwise it returns an empty string.
    ''' </summary>
    Private Shared Function msGetReports(ByVal oItem As ASPWebShopItem, ByVal sClassInfo As String) As String

        Dim oHTML As New FastString()

        If Not ASPWebShopAddIns.gsGetAddInNames(oItem) = "" And Not oItem.lCustomerID = 0 Then
            oHTML.bAppend("<TABLE Border=""0"" CELLSPACING=""1"" CELLPADDING=""0"">" & vbCrLf)
            oHTML.bAppend("<TR>" & vbCrLf)
            oHTML.bAppend("<TD " & sClassInfo & " width=""100%"" >" & vbCrLf)
            ' Outside the add-in view the link leads to the add-in action with parameter "-1" and
            ' the reports image and text. Inside it, the link leads back to the start action with
            ' the groups image and text.
            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin Then
                oHTML.bAppend(msGetLink(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListReports, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistReports, ASPWebShopEnum.wfEnumActionType.wfActionAddin, "-1"))
            Else
                oHTML.bAppend(msGetLink(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListGroups, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistGroups, ASPWebShopEnum.wfEnumActionType.wfActionStart, ""))
            End If
            oHTML.bAppend("</TD>" & vbCrLf)
            oHTML.bAppend("</TR>" & vbCrLf)
            oHTML.bAppend("</TABLE>" & vbCrLf)
        End If

        msGetReports = oHTML.sString

    End Function
    ''' <summary>
    ''' Needs both a B2B login and a non-empty add-in name list. The list is split on semicolons and
    ''' each segment is converted with CInt, so every segment must be numeric. For example, "3;7"
    ''' gives two rows, for add-ins 3 and 7.
    ''' </summary>
    Private Shared Function msGetAddIns(ByVal oItem As ASPWebShopItem, ByVal sClassInfo As String, ByVal sClassInfoFont As String) As String
        Dim aAddIn() As String
        Dim lAddIn As Integer
        Dim oHTML As New FastString()


        If Not ASPWebShopAddIns.gsGetAddInNames(oItem) = "" And oItem.bIsB2BLogin Then
            Dim sAddIn As String = ASPWebShopAddIns.gsGetAddInNames(oItem)
            aAddIn = Split(sAddIn, ";")
            oHTML.bAppend("<FORM Method=""POST"" Action=""" & oItem.sAction & """ >" & vbCrLf)
            oHTML.bAppend("<TABLE Border=""0"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf)
            For lAddIn = 0 To UBound(aAddIn)
                oHTML.bAppend("<TR>" & vbCrLf)
                oHTML.bAppend("<TD " & sClassInfo & " width=""100%"">" & vbCrLf)
                oHTML.bAppend(ASPWebShopAddIns.gsGetAddInLink(oItem, CInt(aAddIn(lAddIn)), sClassInfoFont))
                oHTML.bAppend("</TD>" & vbCrLf)
                oHTML.bAppend("</TR>" & vbCrLf)
            Next
            oHTML.bAppend("</TABLE>" & vbCrLf)
            oHTML.bAppend("</FORM>" & vbCrLf)
        End If

        msGetAddIns = oHTML.sString

    End Function
    ''' <summary>
    ''' gsGetImageInfo's result is split on ";" and element 1 is read, so the string must contain at
    ''' least one semicolon. A non-empty source gives an image button and an empty one gives a
    ''' submit button. Both use the wfProductSearch name, so the posted form carries the same field
    ''' either way.
    ''' </summary>
    Private Shared Function msGetSearchButton(ByVal oItem As ASPWebShopItem) As String

        Dim sTemp As String
        Dim sImage As String = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchButton, False, "")
        Dim sSource As String = Split(sImage, ";")(0)
        Dim sHoverSource As String = Split(sImage, ";")(1)
        Dim sButtonText As String

        If Not sSource = "" Then
            sTemp = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sTemp = Replace(sTemp, "$1$", oItem.wfProductSearch)
            sTemp = Replace(sTemp, "$2$", sSource)
        Else
            sButtonText = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesButtonTextSearch, 0, False)
            ' When no button text is configured, the literal "(Text)" is shown so the button is
            ' never blank.
            If sButtonText = "" Then sButtonText = "(Text)"
            sButtonText = oItem.gsConvertInputValue(sButtonText)
            sTemp = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sTemp = Replace(sTemp, "$1$", oItem.wfProductSearch)
            sTemp = Replace(sTemp, "$2$", sButtonText)
            sTemp = Replace(sTemp, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfProductSearch))
        End If

        msGetSearchButton = sTemp

    End Function
    ''' <summary>
    ''' Builds a navigation link to action lAction with sParam and the item's group and language. A
    ''' configured image gives an image link with its hover source, and otherwise a text link whose
    ''' caption comes from property lProp, or "(Text)" when that is empty. Like msGetSearchButton,
    ''' it expects the image info to contain a semicolon.
    ''' </summary>
    Private Shared Function msGetLink(ByVal oItem As ASPWebShopItem, ByVal lImage As ASPWebShopEnum.wfEnumImageType, ByVal lProp As ASPWebShopEnum.wfEnumShopProperties, ByVal lAction As ASPWebShopEnum.wfEnumActionType, ByVal sParam As String) As String
        Dim sResult As String
        Dim sImage As String = oItem.oImageRef.gsGetImageInfo(oItem, lImage, False, "")
        Dim sSource As String = Split(sImage, ";")(0)
        Dim sHoverSource As String = Split(sImage, ";")(1)
        Dim sButtonText As String

        If Not sSource = "" Then
            sResult = ASPWebShopLink.sGetImageLink(oItem, sParam, oItem.sGroup, oItem.sLanguage, lAction, sSource, sHoverSource, "")
        Else
            sButtonText = oItem.oProp.gsGetProperty(oItem, lProp, 0, False)
            If sButtonText = "" Then sButtonText = "(Text)"
            sResult = ASPWebShopLink.gsGetLink(oItem, sButtonText, sParam, oItem.sGroup, oItem.sLanguage, lAction, sButtonText)
        End If

        msGetLink = sResult
    End Function

End Class
