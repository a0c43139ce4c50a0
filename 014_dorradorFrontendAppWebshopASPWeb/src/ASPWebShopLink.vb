' Builds HTML fragments for the web shop: text links, navigation links, image links, a spacer
' image, an inline button style and a table border attribute. Each link builder starts from a
' template string holding numbered placeholders such as $1$ and $2$. It then fills them one by one
' with Sys.Tools.StringFunctions.Replace, taking client, shop, type, group and parameter values
' either from the arguments or from values cached on the ASPWebShopItem. Caller-supplied
' parameter, group, language, page, image path and image description values pass through
' HttpUtility.HtmlAttributeEncode before insertion. Option Strict Off is what lets gsGetTableStyle
' compare an Integer with True.
Option Strict Off
Option Explicit On


''' <summary>
''' Holds only Shared functions and no fields, so every result depends solely on the arguments and
''' on what the passed oItem returns.
''' </summary>
Public Class ASPWebShopLink

    '***************************************************************************************
    'Description: Get HTML-Source for a link
    'Parameters he
    '       -oItem          Class with generic information
    '       -sValue         Link description
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sClass         Css-Style
    'Returns:   HTML-Source for a link
    'Attributes: -
    '***************************************************************************************
    Public Shared Function gsGetLink(ByVal oItem As ASPWebShopItem, ByVal sValue As String,
                                     ByVal sParam As String, ByVal sGroup As String,
                                     ByVal sLanguage As String,
                                     ByVal lType As ASPWebShopEnum.wfEnumActionType,
                                     Optional ByVal sClass As String = "") As String
        ' Passes an empty external description, so the full overload skips the character stripping
        ' and hands an empty string to wfWebshopFile.
        Return gsGetLink(oItem, sValue, sParam, sGroup, sLanguage, lType, sClass, "")
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a link (with external description)
    'Parameters he
    '       -oItem          Class with generic information
    '       -sValue         Link description
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sClass         Css-Style
    '       -sExternalDesc  Description
    'Returns:   HTML-Source for a link
    'Attributes: -
    '***************************************************************************************
    Public Shared Function gsGetLink(ByVal oItem As ASPWebShopItem, ByVal sValue As String,
                                     ByVal sParam As String, ByVal sGroup As String,
                                     ByVal sLanguage As String,
                                     ByVal lType As ASPWebShopEnum.wfEnumActionType,
                                     ByVal sClass As String, ByVal sExternalDesc As String) As String
        Dim sOutput As String
        Dim sClass2 As String

        ' The copy leaves sClass intact for the font wrapper further down, while only the anchor's
        ' class attribute gets the rewritten selector prefix; for example "FONT.Price" becomes
        ' "A.Price".
        sClass2 = sClass

        sClass2 = Sys.Tools.StringFunctions.Replace(sClass2, "FONT.", "A.")

        ' An empty class produces no attribute at all; otherwise "A.Price" becomes
        ' Class="A.Price"  with surrounding spaces, so it can sit directly after "<A ".
        If sClass2 <> "" Then sClass2 = " Class=""" & sClass2 & """ "

        ' Removing double quotes, ampersands and question marks matters because wfWebshopFile's
        ' result is written unencoded into the HREF ahead of the query string; for example a"b&c?d
        ' becomes abcd.
        If sExternalDesc <> "" Then
            'Avoid XSS
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, """", "")
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, "&", "")
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, "?", "")
        End If

        ' There are three shapes. Link and service types use sParam itself as the target URL in a
        ' new window, show-detail points at the shop page in a new window, and every other type
        ' points at the shop page in the same window.
        If (lType <> ASPWebShopEnum.wfEnumActionType.wfActionLink And _
         lType <> ASPWebShopEnum.wfEnumActionType.wfActionService) Then
            If lType <> ASPWebShopEnum.wfEnumActionType.wfActionShowDetail Then
                ' The query keys are fixed and $1$ to $7$ are filled below, while the cached
                ' external link list and detail strings are appended after Language exactly as
                ' oItem returns them.
                sOutput = "<A " & sClass2 & " HREF=""" & oItem.wfWebshopFile(True, sExternalDesc) & "?ClientID=$1$&Shop=$3$&Type=$4$&Param=$5$&Group=$6$&Language=$7$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """>$2$</A>"
            Else
                sOutput = "<A " & sClass2 & " HREF=""" & oItem.wfWebshopFile(True, sExternalDesc) & "?ClientID=$1$&Shop=$3$&Type=$4$&Param=$5$&Group=$6$&Language=$7$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """ Target=""_blank"">$2$</A>"
            End If
        Else
            ' Only $2$ and $5$ occur in this template, so the shop-specific replacements below
            ' find nothing to change and the attribute-encoded sParam becomes the whole HREF.
            sOutput = "<A " & sClass2 & " HREF=""$5$"" Target=""_blank"">$2$</A>"
        End If

        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$1$", oItem.wfCacheClientID)
        ' The original, unrewritten class is used here, so the text is wrapped in a font element
        ' carrying e.g. class="FONT.Price" while the anchor carries "A.Price". sValue itself is
        ' not encoded, so it may contain markup.
        If sClass <> "" Then
            sValue = "<font class=""" & sClass & """ >" & sValue & "</font>"
        End If
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$2$", sValue)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", oItem.wfCacheShopID)

        ' Cache and show-detail types take the type value cached on oItem, whereas any other type
        ' is written as the enum value converted to a string by gsCStr.
        If (lType = ASPWebShopEnum.wfEnumActionType.wfActionTypeCache Or lType = ASPWebShopEnum.wfEnumActionType.wfActionShowDetail) Then sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", oItem.wfCacheType) Else sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", Sys.Tools.DataTypeFunctions.gsCStr(lType))

        ' For show-detail, the cached group and parameter replace the caller's sGroup and sParam,
        ' and &DetailOnly=-1 is appended to the parameter, giving Param=<cached
        ' param>&DetailOnly=-1 as an extra query key. These cached values are inserted without
        ' encoding.
        If lType <> ASPWebShopEnum.wfEnumActionType.wfActionShowDetail Then
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", System.Web.HttpUtility.HtmlAttributeEncode(sParam))
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", System.Web.HttpUtility.HtmlAttributeEncode(sGroup))
        Else
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", oItem.wfCacheGroup)
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", oItem.wfCacheParam & "&DetailOnly=-1")

        End If
        ' Language appears only in the shop-page templates, so for link and service types this
        ' replace changes nothing.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", System.Web.HttpUtility.HtmlAttributeEncode(sLanguage))

        gsGetLink = sOutput

    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a navigation-link
    'Parameters he
    '       -oItem          Class with generic information
    '       -sValue         Link description
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sPage          Which page
    'Returns:   HTML-Source for a navigation-link
    'Attributes: -
    '***************************************************************************************
    Public Shared Function gsGetNavLink(ByVal oItem As ASPWebShopItem, ByVal sValue As String, _
                                        ByVal sParam As String, ByVal sGroup As String, _
                                        ByVal sLanguage As String, _
                                        ByVal lType As ASPWebShopEnum.wfEnumActionType, _
                                        ByVal sPage As String) As String
        Dim sOutput As String

        ' Unlike gsGetLink, the target here is always the shop page from wfWebshopFile() without
        ' an external description. There is also no class or target attribute, and a Page key is
        ' added as $8$.
        sOutput = "<A HREF=""" & oItem.wfWebshopFile() & "?ClientID=$1$&Shop=$3$&Type=$4$&Param=$5$&Group=$6$&Language=$7$&Page=$8$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """>$2$</A>"

        ' Client and shop come from oClientInfo.sClientID and sShop rather than the cached client
        ' and shop IDs that gsGetLink uses. sValue goes in unencoded, as it does in gsGetLink.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$1$", oItem.oClientInfo.sClientID, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$2$", sValue, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", oItem.sShop, True)

        ' For a cache type the navigation action cached on oItem is written instead of
        ' wfCacheType. Because there is no show-detail case here, show-detail is written through
        ' gsCStr like any other type.
        If lType = ASPWebShopEnum.wfEnumActionType.wfActionTypeCache Then
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", oItem.wfCacheNavAction, True)
        Else
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", Sys.Tools.DataTypeFunctions.gsCStr(lType), True)
        End If

        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", System.Web.HttpUtility.HtmlAttributeEncode(sParam), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", System.Web.HttpUtility.HtmlAttributeEncode(sGroup), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", System.Web.HttpUtility.HtmlAttributeEncode(sLanguage), True)
        ' The page value is encoded like the other caller-supplied query values, so a page of 2
        ' simply yields Page=2.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$8$", System.Web.HttpUtility.HtmlAttributeEncode(sPage), True)

        gsGetNavLink = sOutput
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a link with an image
    'Parameters he
    '       -oItem          Class with generic information
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sImagePath     Link to image
    '       -sImageDesc     Image-Description
    '       -sTag           Tag-Property for img-tag
    'Returns:   HTML-Source for a link with an image
    'Attributes: -
    '***************************************************************************************
    Public Shared Function sGetImageLink(ByVal oItem As ASPWebShopItem, ByVal sParam As String, _
                                         ByVal sGroup As String, ByVal sLanguage As String, _
                                         ByVal lType As ASPWebShopEnum.wfEnumActionType, _
                                         ByVal sImagePath As String, ByVal sImageDesc As String, _
                                         Optional ByVal sTag As String = "") As String
        ' Passes an empty external description, so the full overload skips the stripping and gives
        ' wfWebshopFile an empty string.
        Return sGetImageLink(oItem, sParam, sGroup, sLanguage, lType, sImagePath, sImageDesc, sTag, "")
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a link with an image
    'Parameters he
    '       -oItem          Class with generic information
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sImagePath     Link to image
    '       -sImageDesc     Image-Description
    '       -sTag           Tag-Property for img-tag
    '       -sExternalDesc  Description
    'Returns:   HTML-Source for a link with an image
    'Attributes: -
    '***************************************************************************************
    Public Shared Function sGetImageLink(ByVal oItem As ASPWebShopItem, ByVal sParam As String, _
                                         ByVal sGroup As String, ByVal sLanguage As String, _
                                         ByVal lType As ASPWebShopEnum.wfEnumActionType, _
                                         ByVal sImagePath As String, ByVal sImageDesc As String, _
                                         ByVal sTag As String, ByVal sExternalDesc As String) As String
        Dim sOutput As String
        ' This strips the same characters as gsGetLink does, because this description also reaches
        ' the HREF through wfWebshopFile.
        If sExternalDesc <> "" Then
            'Avoid XSS
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, """", "")
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, "&", "")
            sExternalDesc = Sys.Tools.StringFunctions.Replace(sExternalDesc, "?", "")
        End If
        ' The branching matches gsGetLink, but the placeholder numbering differs: $1$ client, $2$
        ' shop, $3$ type, $4$ parameter, $5$ image source, $6$ alt text, $7$ group and $8$
        ' language. In the link/service template, $4$ is the whole HREF.
        If (lType <> ASPWebShopEnum.wfEnumActionType.wfActionLink And _
            lType <> ASPWebShopEnum.wfEnumActionType.wfActionService) Then
            If lType <> ASPWebShopEnum.wfEnumActionType.wfActionShowDetail Then
                ' sTag is concatenated raw into the IMG element before the replacements run, so
                ' any attributes it carries, such as width or height, reach the output unencoded.
                sOutput = "<A HREF=""" & oItem.wfWebshopFile(True, sExternalDesc) & "?ClientID=$1$&Shop=$2$&Type=$3$&Param=$4$&Group=$7$&Language=$8$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """><IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0"" " & sTag & "></A>"
            Else
                sOutput = "<A HREF=""" & oItem.wfWebshopFile(True, sExternalDesc) & "?ClientID=$1$&Shop=$2$&Type=$3$&Param=$4$&Group=$7$&Language=$8$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """ Target=""_blank""><IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0"" " & sTag & "></A>"
            End If
        Else
            sOutput = "<A HREF=""$4$"" Target=""_blank""><IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0"" " & sTag & "></A>"

        End If

        ' Client and shop come from oClientInfo.sClientID and sShop here, not from the cached IDs
        ' that gsGetLink uses.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$1$", oItem.oClientInfo.sClientID, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$2$", oItem.sShop, True)
        If (lType = ASPWebShopEnum.wfEnumActionType.wfActionTypeCache Or lType = _
        ASPWebShopEnum.wfEnumActionType.wfActionShowDetail) Then _
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", oItem.wfCacheType, True) _
        Else sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(lType), True)
        ' Show-detail takes group and parameter from the cache and appends &DetailOnly=-1, just as
        ' gsGetLink does, while other types use the encoded caller values.
        If lType <> ASPWebShopEnum.wfEnumActionType.wfActionShowDetail Then
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", System.Web.HttpUtility.HtmlAttributeEncode(sParam), True)
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", System.Web.HttpUtility.HtmlAttributeEncode(sGroup), True)
        Else
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", oItem.wfCacheGroup, True)
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", oItem.wfCacheParam & "&DetailOnly=-1", True)
        End If
        ' Image path and description are attribute-encoded, so a description such as Tom & Jerry
        ' lands in ALT as Tom &amp; Jerry.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", System.Web.HttpUtility.HtmlAttributeEncode(sImagePath), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", System.Web.HttpUtility.HtmlAttributeEncode(sImageDesc), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$8$", System.Web.HttpUtility.HtmlAttributeEncode(sLanguage), True)

        sGetImageLink = sOutput
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a navigationlink with an image
    'Parameters he
    '       -oItem          Class with generic information
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -sImagePath     Link to image
    '       -sImageDesc     Image-Description
    '       -sPage          Which page
    'Returns:   HTML-Source for a navigationlink with an image
    'Attributes: -
    '***************************************************************************************
    Public Shared Function sGetImageNavLink(ByVal oItem As ASPWebShopItem, ByVal sParam As String, _
                                            ByVal sGroup As String, ByVal sLanguage As String, _
                                            ByVal lType As ASPWebShopEnum.wfEnumActionType, _
                                            ByVal sImagePath As String, ByVal sImageDesc As String, _
                                            ByVal sPage As String) As String
        Dim sOutput As String

        ' Combines gsGetNavLink's navigation target with an image. The target is always the shop
        ' page, Page uses placeholder $9$, and there is neither an sTag nor an external
        ' description.
        sOutput = "<A HREF=""" & oItem.wfWebshopFile() & "?ClientID=$1$&Shop=$2$&Type=$3$&Param=$4$&Group=$7$&Language=$8$&Page=$9$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """><IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0""></A>"

        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$1$", oItem.oClientInfo.sClientID, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$2$", oItem.sShop, True)
        ' As in gsGetNavLink, a cache type writes the cached navigation action, and every other
        ' type, show-detail included, is written through gsCStr.
        If lType = ASPWebShopEnum.wfEnumActionType.wfActionTypeCache Then
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", oItem.wfCacheNavAction, True)
        Else
            sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(lType), True)
        End If
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", System.Web.HttpUtility.HtmlAttributeEncode(sParam), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", System.Web.HttpUtility.HtmlAttributeEncode(sImagePath), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", System.Web.HttpUtility.HtmlAttributeEncode(sImageDesc), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", System.Web.HttpUtility.HtmlAttributeEncode(sGroup), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$8$", System.Web.HttpUtility.HtmlAttributeEncode(sLanguage), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$9$", System.Web.HttpUtility.HtmlAttributeEncode(sPage), True)

        sGetImageNavLink = sOutput
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a link with an image
    'Parameters he
    '       -oItem          Class with generic information
    '       -sParam         Which item
    '       -sGroup         Which group
    '       -sLanguage      Which language
    '       -lType          Action type
    '       -lImageType     Wich Type of image
    '       -sImageDesc     Description of the image (for ALT-Tag)
    'Returns:   HTML-Source for a link with an oImg
    'Attributes: -
    '***************************************************************************************
    Public Shared Function sGetImageLink2(ByVal oItem As ASPWebShopItem, ByVal sParam As String, _
                                          ByVal sGroup As String, ByVal sLanguage As String, _
                                          ByVal lType As ASPWebShopEnum.wfEnumActionType, _
                                          ByVal lImageType As ASPWebShopEnum.wfEnumImageType, _
                                          ByVal sImageDesc As String) As String

        Dim sOutput As String
        Dim sImagePath As String
        ' The image is looked up with the requested image type.
        sImagePath = oItem.oImageRef.gsGetImagePath(oItem, lImageType, False)

        ' Always targets the shop page in the same window, whatever lType is: there is no link,
        ' service or show-detail branch, and lType is always written through gsCStr, even for
        ' cache types.
        sOutput = "<A HREF=""" & oItem.wfWebshopFile() & "?ClientID=$1$&Shop=$2$&Type=$3$&Param=$4$&Group=$7$&Language=$8$" & oItem.wfCacheExternalLinkList & oItem.wfCacheExternalDetail & """><IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0""></A>"

        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$1$", oItem.oClientInfo.sClientID, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$2$", oItem.sShop, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(lType), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$4$", System.Web.HttpUtility.HtmlAttributeEncode(sParam), True)
        ' The looked-up image path is inserted without encoding, unlike sGetImageLink and
        ' sGetImageNavLink, which encode the path the caller passes.
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$5$", sImagePath, True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$6$", System.Web.HttpUtility.HtmlAttributeEncode(sImageDesc), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$7$", System.Web.HttpUtility.HtmlAttributeEncode(sGroup), True)
        sOutput = Sys.Tools.StringFunctions.Replace(sOutput, "$8$", System.Web.HttpUtility.HtmlAttributeEncode(sLanguage), True)

        sGetImageLink2 = sOutput
    End Function

    '***************************************************************************************
    'Description: Get HTML-Source for a spacer image
    '***************************************************************************************
    Public Shared Function gsGetSpace() As String
        ' Returns fixed markup without consulting oItem: a 5 by 10 pixel spacer.gif resolved
        ' relative to the current page, with a fixed alt text.
        gsGetSpace = "<img src=""spacer.gif"" width=""5"" height=""10"" alt=""Leerzeichen"">"
    End Function

    ''' <summary>
    ''' Builds an inline STYLE attribute from the style entries and background image registered for
    ''' all shopping buttons; the result ends with a space after the closing quote.
    ''' </summary>
    Public Shared Function gsGetButtonStyle(oItem As ASPWebShopItem, sButtonName As String) As String
        Dim sStyle As String = ""
        Dim sStyleWidth, sStyleBorder, sStyleBackgroundColor, sStyleColor As String

        Select Case sButtonName
            Case oItem.wfShoppingCartDelCart

            Case oItem.wfShoppingCartRefresh
            Case oItem.wfShoppingCartOrder
            Case oItem.wfShoppingCartShopError
            Case oItem.wfShoppingCartGetDouble
            Case oItem.wfShoppingCartLoadAddress
            Case oItem.wfShoppingCartLoadAddressDelivery
            Case oItem.wfShoppingCartOrder
            Case oItem.wfShoppingCartPayment
            Case oItem.wfShoppingCartFinal
            Case oItem.wfShoppingCartShopShow
            Case oItem.wfShoppingCartThanks
            Case oItem.wfShoppingCartShipping
            Case oItem.wfB2BGetPWD
            Case oItem.wfB2BCreateReadOnly
            Case oItem.wfSendFeedback
            Case oItem.wfProductSearch
            Case oItem.wfShoppingCartAdd
            Case oItem.wfProductDetail
            Case oItem.wfSearchPage
            Case oItem.wfChangeCountry
            Case Else

        End Select

        ' Width and border are read here but appended last, so the finished string always runs
        ' background, then colour, then border, then width.
        sStyleWidth = ASPWebShopStyles.gsGetStyleInfo(oItem, oItem.wfTagStyleDetailShoppingButtonALL, "width")
        sStyleBorder = ASPWebShopStyles.gsGetStyleInfo(oItem, oItem.wfTagStyleDetailShoppingButtonALL, "border")

        Dim sImagePath As String
        sImagePath = oItem.oImageRef.gsGetImagePath(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeShoppingButtonALLBackGround, False, "")

        ' An image takes precedence, and the background colour is read only when there is none.
        ' The colour is written even when it is empty, which yields background-color:; in that
        ' case.
        If sImagePath = "" Then
            sStyleBackgroundColor = ASPWebShopStyles.gsGetStyleInfo(oItem, oItem.wfTagStyleDetailShoppingButtonALL, "BACKGROUND-COLOR")
            sStyle = "background-color:" & sStyleBackgroundColor & ";"
        Else
            sStyle = "background:image;background-image:url(" & sImagePath & ");"
        End If


        ' The text colour, border and width each appear only when their style entry is not empty.
        sStyleColor = ASPWebShopStyles.gsGetStyleInfo(oItem, oItem.wfTagStyleDetailShoppingButtonALL, "COLOR")
        If sStyleColor <> "" Then
            sStyle = sStyle & "color:" & sStyleColor & ";"
        End If

        If sStyleBorder <> "" Then sStyle = sStyle & "border:" & sStyleBorder & ";"
        ' Width is expected as a bare number and gets px appended. With no image, background #ccc,
        ' no text colour, border 1px solid and width 120, the result is
        ' STYLE="background-color:#ccc;border:1px solid;width:120px;" followed by a space.
        If sStyleWidth <> "" Then sStyle = sStyle & "width:" & sStyleWidth & "px;"

        gsGetButtonStyle = "STYLE=""" & sStyle & """ "
    End Function

    ''' <summary>
    ''' Returns a BORDER attribute with surrounding spaces, driven by the table-border shop
    ''' property.
    ''' </summary>
    Public Shared Function gsGetTableStyle(oItem As ASPWebShopItem, sType As String) As String
        Dim lBorder As Integer
        Dim sTableStyle As String = ""

        Select Case sType
            Case "Main"
            Case "Payment"
            Case Else
        End Select

        lBorder = Sys.Tools.DataTypeFunctions.glCInt(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopTableBorder, 0, False))
        ' With Option Strict Off, True is converted to the Integer -1 for this comparison. So only
        ' a property that glCInt turns into -1 yields BORDER="1", and 0, 1 or any other value
        ' yields BORDER="0".
        If lBorder = True Then
            sTableStyle = " BORDER=""1"" "
        Else
            sTableStyle = " BORDER=""0"" "
        End If

        gsGetTableStyle = sTableStyle
    End Function

End Class
