' Builds the HTML for the main content area of a shop page: one outer table whose content depends
' on the action type of the request item. gsGetDetail picks a background image for the action and
' opens the table. It then hands off to a private builder here or to another shop class, and
' closes the table. The private builders each return TR rows that sit directly inside that outer
' table. The two cache methods instead fill placeholder tokens in a prebuilt HTML template held on
' the item. All state lives on the ASPWebShopItem passed in; msGetStart changes its lType, and the
' send pages clear its sErrMessage, so callers see those changes after the call.
Option Explicit On
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebshopEnum
Imports dorrador.Sys.Tools

''' <summary>
''' Has only shared functions and no fields; every method takes the request's ASPWebShopItem and
''' returns an HTML string.
''' </summary>
Public Class ASPWebShopDetail

#Region "Public Methods (4) "

    ''' <summary>
    ''' Returns the outer table for the item's current action. It returns an empty string only when
    ''' the shopping cart builder yields nothing. Any exception from a builder, including one raised
    ''' by add-in lookup or parsing, is caught and rethrown as wfAppException. That exception
    ''' carries the method name plus the original message text, so the caller never receives partial
    ''' HTML.
    ''' </summary>
    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String

        Dim oFSTemp As New FastString
        Dim lType As wfEnumActionType
        Dim sShoppingCart As String
        Dim oEx As Exception
        Dim sBackGround As String
        Dim bPartnerShop As Boolean


        Try

            ' Hintergrundfarbe der Tabelle je nach Aktion
            Select Case oItem.lType

                ' The background has to be known before the table is opened because it becomes an
                ' attribute of the opening TABLE tag; each case asks oImageRef for that action's
                ' background image path.
                Case wfEnumActionType.wfActionAGB
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeAGBBackGround, False, "") & """"

                Case wfEnumActionType.wfActionWRR
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeWRRBackGround, False, "") & """"

                Case wfEnumActionType.wfActionNewsDetail
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeNewsBackGround, False, "") & """"

                Case wfEnumActionType.wfActionContact
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeContactBackGround, False, "") & """"

                Case wfEnumActionType.wfActionProductList
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeProductListBackGround, False, "") & """"

                Case wfEnumActionType.wfActionProductDetail
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeProductDetailBackGround, False, "") & """"

                Case wfEnumActionType.wfActionShoppingCart
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeShoppingCartBackGround, False, "") & """"

                Case wfEnumActionType.wfActionB2BLogin
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeB2BLoginBackGround, False, "") & """"

                Case wfEnumActionType.wfActionFeedback
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeFeedbackBackGround, False, "") & """"

                Case wfEnumActionType.wfActionHelp
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeHelpBackGround, False, "") & """"

                Case wfEnumActionType.wfActionInfo
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeInfoBackGround, False, "") & """"

                Case wfEnumActionType.wfActionJobs
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeJobsBackGround, False, "") & """"

                Case wfEnumActionType.wfActionMess
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeMessBackGround, False, "") & """"

                Case wfEnumActionType.wfActionPress
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypePressBackGround, False, "") & """"

                Case wfEnumActionType.wfActionSearchPage
                    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeSearchPageBackGround, False, "") & """"

                ' Actions with no background case, such as Start, HotTopic, AddIn or Form, get no
                ' Background attribute at all.
                Case Else
                    sBackGround = ""

            End Select

            ' A partner shop is one whose modulation equals the item's SMS shop constant.
            bPartnerShop = (oItem.sModulation = oItem.wfModulationSMSShop)

            ' The style is appended even when sBackGround is empty, so an action with no
            ' background still gets the no-repeat style; for ProductList the result is `
            ' Background="<path>" Style="background-repeat:no-repeat;" `.
            If bPartnerShop Then
                sBackGround = sBackGround & " Style=""background-repeat:no-repeat;"" "
            End If

            ' The border width comes from sDebugBorder, so that one setting can show or hide the
            ' outlines of this table and of the memo tables built below.
            oFSTemp.bAppend("<TABLE Width=""100%"" height=""100%"" cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """" & sBackGround & ">" & vbCrLf)
            Select Case oItem.lType

                ' No action means an empty table: only the opening and closing tags are written;
                ' any action type without a Case here behaves the same way.
                Case wfEnumActionType.wfActionNone

                ' The start page content depends on a second setting, lStartAction, and is
                ' resolved in msGetStart.
                Case wfEnumActionType.wfActionStart
                    oFSTemp.bAppend(msGetStart(oItem))

                Case wfEnumActionType.wfActionProductList
                    oFSTemp.bAppend(ASPWebShopProductList.gsGetDetail(oItem, False) & vbCrLf)

                Case wfEnumActionType.wfActionAGB
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeAGB) & vbCrLf)

                Case wfEnumActionType.wfActionWRR
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeWRR) & vbCrLf)

                Case wfEnumActionType.wfActionShoppingCart

                    ' The cart HTML is first kept in a variable because an empty result must be
                    ' detected before anything is appended.
                    sShoppingCart = ASPWebShopShoppingCart.gsGetDetail(oItem)

                    If sShoppingCart <> "" Then
                        oFSTemp.bAppend(sShoppingCart & vbCrLf)
                    Else

                        ' An empty cart aborts the whole detail: the already opened table is
                        ' discarded and the caller gets "" rather than an empty table.
                        Return ""
                    End If

                Case wfEnumActionType.wfActionNewsDetail
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeNews) & vbCrLf)

                Case wfEnumActionType.wfActionContact
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeContact) & vbCrLf)


                ' HotTopic uses the same product list builder as ProductList, with the hot-topic
                ' flag set to True.
                Case wfEnumActionType.wfActionHotTopic
                    oFSTemp.bAppend(ASPWebShopProductList.gsGetDetail(oItem, True) & vbCrLf)

                Case wfEnumActionType.wfActionProductDetail
                    oFSTemp.bAppend(ASPWebShopProductDetail.gsGetDetail(oItem) & vbCrLf)


                Case wfEnumActionType.wfActionB2BLogin

                    oFSTemp.bAppend(msGetB2BLoginPage(oItem) & vbCrLf)

                Case wfEnumActionType.wfActionAddIn

                    oFSTemp.bAppend(msGetAddinPage(oItem) & vbCrLf)

                Case wfEnumActionType.wfActionForm

                    oFSTemp.bAppend(msGetFormPage(oItem) & vbCrLf)

                Case wfEnumActionType.wfActionSendPWD

                    oFSTemp.bAppend(msGetSendPWDPage(oItem) & vbCrLf)

                Case wfEnumActionType.wfActionFeedback
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeFeedback) & vbCrLf)

                Case wfEnumActionType.wfActionSendFeedback
                    ' SendFeedback is the action reached after the feedback form built by
                    ' msGetMemo is submitted; it sends the mail and shows the result.
                    oFSTemp.bAppend(msGetSendFeedbackPage(oItem) & vbCrLf)

                Case wfEnumActionType.wfActionHelp
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeHelp) & vbCrLf)

                Case wfEnumActionType.wfActionInfo
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeInfo) & vbCrLf)

                Case wfEnumActionType.wfActionJobs
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeJobs) & vbCrLf)

                Case wfEnumActionType.wfActionMess
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeMess) & vbCrLf)

                Case wfEnumActionType.wfActionPress
                    oFSTemp.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypePress) & vbCrLf)

                Case wfEnumActionType.wfActionSearchPage
                    oFSTemp.bAppend(ASPWebShopSearch.gsGetDetail(oItem) & vbCrLf)

            End Select

            oFSTemp.bAppend("</TABLE>" & vbCrLf)


            Return oFSTemp.sString

        Catch oEx

            ' The Throw on the next line leaves the function anyway, so this assignment never
            ' reaches a caller.
            gsGetDetail = ""

            Throw New wfAppException("Fehler ASPWebshopDetail.gsGetDetail:" & oEx.Message)

        End Try

    End Function

    ''' <summary>
    ''' Fills the cached product list template in sHTMLDetailProductListCache by replacing three
    ''' placeholder tokens. Replace substitutes every occurrence of a token, and a token that is
    ''' absent from the template leaves its content out. The template itself stays unchanged on the
    ''' item, so it can be reused for the next request.
    ''' </summary>
    Public Shared Function gsGetDetailCacheProductList(oItem As ASPWebShopItem, bHotTopic As Boolean) As String

        Dim sHTML As String

        sHTML = oItem.sHTMLDetailProductListCache

        ' Subgroups Liste 
        If Not bHotTopic Then
            ' Only a normal list gets the subgroup list; for hot topics the token is replaced with
            ' nothing, so no placeholder text reaches the page.
            sHTML = Replace(sHTML, oItem.wfCacheSubGroups, ASPWebShopSubGroups.gsGetDetail(oItem))
        Else
            sHTML = Replace(sHTML, oItem.wfCacheSubGroups, "")
        End If


        ' Productliste
        sHTML = Replace(sHTML, oItem.wfCacheProductList, ASPWebShopProductList.gsGetProducts(oItem, bHotTopic, 0, -1))


        ' Footer
        sHTML = Replace(sHTML, oItem.wfCacheFooter, ASPWebShopFooter.gsGetFooter(oItem))

        Return sHTML


    End Function

    ''' <summary>
    ''' Produces the product detail HTML from ASPWebShopProductDetail.gsReplaceDetailCache with
    ''' False. As a side effect, it also stores the result of the same call with True in
    ''' sHTMLMetatag on the item. Only the footer token is then replaced here, so any other tokens
    ''' must already be handled by gsReplaceDetailCache.
    ''' </summary>
    Public Shared Function gsGetDetailCacheProductDetail(oItem As ASPWebShopItem) As String

        Dim sHTML As String

        sHTML = oItem.sHTMLDetailProductListCache


        ' Produktdetails
        sHTML = ASPWebShopProductDetail.gsReplaceDetailCache(oItem, False)

        ' Metatags ersetzen
        oItem.sHTMLMetatag = ASPWebShopProductDetail.gsReplaceDetailCache(oItem, True)


        ' Footer
        sHTML = Replace(sHTML, oItem.wfCacheFooter, ASPWebShopFooter.gsGetFooter(oItem))

        ' The metatag HTML is not part of the returned string; it reaches the page only through
        ' oItem.sHTMLMetatag.
        Return sHTML


    End Function

#End Region

#Region "Private Methods (14) "

    ''' <summary>
    ''' The trailing vbCrLf here plus the one added in gsGetDetail makes this output end with two
    ''' line breaks.
    ''' </summary>
    Private Shared Function msGetB2BLoginPage(ByVal oItem As ASPWebShopItem) As String

        Return ASPWebShopB2BLoginDetail.gsGetDetail(oItem) & vbCrLf

    End Function

    ''' <summary>
    ''' Builds the same memo layout and feedback form as msGetMemo, but it knows only seven memo
    ''' types. Jobs, Mess, Press or any other type leaves the class attribute empty (Class="").
    ''' </summary>
    Private Shared Function msGetExternal(ByVal oItem As ASPWebShopItem, ByVal lMemoType As wfEnumMemoType) As String

        Dim oFS As New FastString

        Dim sBack As String = ""
        Dim sStyleMemo As String = ""
        Select Case lMemoType
            Case wfEnumMemoType.wfMemoTypeAGB

                sStyleMemo = oItem.wfStyleMemoTypeAGB

            Case wfEnumMemoType.wfMemoTypeWRR

                sStyleMemo = oItem.wfStyleMemoTypeWRR

            Case wfEnumMemoType.wfMemoTypeContact

                sStyleMemo = oItem.wfStyleMemoTypeContact

            Case wfEnumMemoType.wfMemoTypeNews

                sStyleMemo = oItem.wfStyleMemoTypeNews

            Case wfEnumMemoType.wfMemoTypeFeedback

                sStyleMemo = oItem.wfStyleMemoTypeFeedback

            Case wfEnumMemoType.wfMemoTypeHelp

                sStyleMemo = oItem.wfStyleMemoTypeHelp

            Case wfEnumMemoType.wfMemoTypeInfo

                sStyleMemo = oItem.wfStyleMemoTypeInfo

        End Select

        ' The layout is one row holding a three-column table (2% margin, 96% content, 2% margin);
        ' the memo text goes inside a further table in the middle cell.
        oFS.bAppend("<TR>")
        oFS.bAppend("<TD Class=""" & sStyleMemo & """ width=""100%"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""" & oItem.sDebugBorder & """>" & vbCrLf)
        oFS.bAppend("<TR valign=""Top"">")
        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("<TD CLASS=""" & sStyleMemo & """ width=""96%"">")
        oFS.bAppend("<TABLE width=""100%"" Border=""" & oItem.sDebugBorder & """>" & vbCrLf)
        oFS.bAppend(oItem.oMemoRef.gsGetMemo(oItem, lMemoType, oItem.sLanguage))

        If lMemoType = wfEnumMemoType.wfMemoTypeFeedback Then
            oFS.bAppend("<TR>")
            oFS.bAppend("<TD>")
            oFS.bAppend("<TextArea cols=""40"" Rows=""7"" STYLE=""width:100%;"" Name=""txtFeedback"" ID=""txtFeedback""></TextArea>")
            oFS.bAppend("</TD>")
            oFS.bAppend("</TR>")
            oFS.bAppend("<TR >")
            oFS.bAppend("<TD align=center >")
            sBack = sBack & "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ >"
            sBack = sBack & "</INPUT>"
            sBack = Replace(sBack, "$1$", oItem.wfSendFeedback)
            sBack = Replace(sBack, "$2$", dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Senden", oItem.sLanguage))
            sBack = Replace(sBack, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfSendFeedback))
            oFS.bAppend(sBack)
            oFS.bAppend("</TD>")
            oFS.bAppend("</TR>")

        End If


        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>")
        oFS.bAppend("</TABLE>" & vbCrLf)

        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Embeds an external add-in. The add-in ID comes from the first semicolon-separated field of
    ''' sParam; for example, "5;abc" gives 5. The class name for that ID is read from
    ''' tsWebShopAddIn. The add-in's content is placed into the middle of a 2%/96%/2% row. If the
    ''' add-in cannot be created, the frame is still written, with an empty content cell.
    ''' </summary>
    Private Shared Function msGetAddinPage(ByVal oItem As ASPWebShopItem) As String

        ' Externe Addins

        Dim oFS As New FastString
        Dim oAddIn As dorrador.FrontendApp.Webshop.Addins.wfIWebshopAddins.IWebshopAddIn
        Dim sAddInClass As String
        Dim lAddIn As Integer
        Dim sParam As String
        Dim sAddin() As String


        sParam = oItem.sParam
        ' CInt throws on a non-numeric or empty first field; nothing here catches it, so it
        ' surfaces through the Catch in gsGetDetail as a wfAppException.
        lAddIn = CInt(Split(sParam, ";")(0))

        sAddInClass = dorrador.Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "AddInClass", "tsWebShopAddIn", "AddInID=" & lAddIn)

        ' The split runs before the "WF" prefix is removed, so the first argument keeps the prefix
        ' while the class name loses it. Example: "WFShop.Foo" gives "WFShop" and
        ' "dorrador.FrontendApp.Webshop.Addins.Shop.Foo". The prefix test is case-insensitive. An
        ' empty class name splits into one empty element, so sAddin(0) always exists.
        sAddin = Split(sAddInClass, ".")

        ' Example of the prefix check: "wfShop.Foo" also matches, because both sides are
        ' uppercased before comparing.
        If UCase(Left(sAddInClass, 2)) = "WF" Then
            sAddInClass = Mid(sAddInClass, 3)
        End If


        ' Any failure while creating the add-in is swallowed and leaves oAddIn as Nothing, which
        ' the Nothing check further down relies on; On Error GoTo 0 restores normal error handling
        ' right after, so later lines are not silenced.
        On Error Resume Next
        oAddIn = CreateObject(sAddin(0), "dorrador.FrontendApp.Webshop.Addins." & sAddInClass)
        On Error GoTo 0

        ' HTML Zeilen einleitend aufbauen

        oFS.bAppend("<TR>")
        oFS.bAppend("<TD width=""100%"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & vbCrLf)

        oFS.bAppend("<TR>" & vbCrLf)
        oFS.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)


        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""96%"">" & vbCrLf)

        ' Content des Addins holen

        If Not oAddIn Is Nothing Then
            ' The add-in's HTML is inserted as returned, without any change, and the add-in
            ' receives the whole item.
            oFS.bAppend(oAddIn.gsGetContent(oItem) & vbCrLf)
        End If


        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        ' This empty row has 100% height so that it takes up the remaining vertical space and
        ' keeps the add-in content at the top.
        oFS.bAppend("<TR height=""100%"" > " & vbCrLf)
        oFS.bAppend("<TD colspan=""3"" height=""100%"" Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""100%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>" & vbCrLf)


        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Works like msGetAddinPage, but the add-in row is always the one whose AddInID is 8, whatever
    ''' sParam holds. The outer rows are marked with height 100%, and the closing filler row carries
    ''' no style class.
    ''' </summary>
    Private Shared Function msGetFormPage(ByVal oItem As ASPWebShopItem) As String

        ' Externe Addins

        Dim oFS As New FastString
        Dim oAddIn As dorrador.FrontendApp.Webshop.Addins.wfIWebshopAddins.IWebshopAddIn
        Dim sAddInClass As String
        Dim lAddIn As Integer
        Dim sParam As String
        Dim sAddin() As String


        sParam = oItem.sParam
        lAddIn = 8

        sAddInClass = dorrador.Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "AddInClass", "tsWebShopAddIn", "AddInID=" & lAddIn)

        ' The class name is split and stripped of its "WF" prefix exactly as in msGetAddinPage, so
        ' the same class naming rules apply.
        sAddin = Split(sAddInClass, ".")

        If UCase(Left(sAddInClass, 2)) = "WF" Then
            sAddInClass = Mid(sAddInClass, 3)
        End If


        On Error Resume Next
        oAddIn = CreateObject(sAddin(0), "dorrador.FrontendApp.Webshop.Addins." & sAddInClass)
        On Error GoTo 0

        ' HTML Zeilen einleitend aufbauen

        oFS.bAppend("<TR height=""100%"">")
        oFS.bAppend("<TD width=""100%"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & vbCrLf)

        oFS.bAppend("<TR height=""100%"">" & vbCrLf)
        oFS.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)


        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""96%"">" & vbCrLf)

        ' Content des Addins holen

        If Not oAddIn Is Nothing Then
            oFS.bAppend(oAddIn.gsGetContent(oItem) & vbCrLf)
        End If


        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        oFS.bAppend("<TR> " & vbCrLf)
        oFS.bAppend("<TD colspan=""3"" height=""100%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>" & vbCrLf)


        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Returns one row that centers the image returned by oImageRef for the given type between 2%
    ''' margins; msGetStart uses it for the start image.
    ''' </summary>
    Private Shared Function msGetImage(ByVal oItem As ASPWebShopItem, ByVal lImageType As wfEnumImageType) As String

        Dim oFS As New FastString

        oFS.bAppend("<TR>" & vbCrLf)

        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD width=""96%"">" & vbCrLf)
        oFS.bAppend("<TABLE width=""100%"">" & vbCrLf)
        oFS.bAppend("<TR>" & vbCrLf)
        oFS.bAppend("<TD valign=""center"" align=""center"" width=""100%"">" & vbCrLf)
        oFS.bAppend(oItem.oImageRef.gsGetImage(oItem, lImageType))
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>" & vbCrLf)
        oFS.bAppend("</TABLE>" & vbCrLf)

        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Builds the row for a text memo: the memo HTML from oMemoRef comes in the item's language,
    ''' and the style class matches the memo type. It covers all ten memo types that gsGetDetail and
    ''' msGetStart pass in. Any other type leaves the class empty. The memo is appended directly
    ''' inside a TABLE element, so it has to supply its own TR and TD rows for the markup to stay
    ''' valid.
    ''' </summary>
    Private Shared Function msGetMemo(ByVal oItem As ASPWebShopItem, ByVal lMemoType As wfEnumMemoType) As String

        Dim oFS As New FastString


        Dim sBack As String = ""
        Dim sStyleMemo As String = ""
        Select Case lMemoType
            Case wfEnumMemoType.wfMemoTypeAGB

                sStyleMemo = oItem.wfStyleMemoTypeAGB

            Case wfEnumMemoType.wfMemoTypeWRR

                sStyleMemo = oItem.wfStyleMemoTypeWRR

            Case wfEnumMemoType.wfMemoTypeContact

                sStyleMemo = oItem.wfStyleMemoTypeContact

            Case wfEnumMemoType.wfMemoTypeNews

                sStyleMemo = oItem.wfStyleMemoTypeNews

            Case wfEnumMemoType.wfMemoTypeFeedback

                sStyleMemo = oItem.wfStyleMemoTypeFeedback

            Case wfEnumMemoType.wfMemoTypeHelp

                sStyleMemo = oItem.wfStyleMemoTypeHelp

            Case wfEnumMemoType.wfMemoTypeInfo

                sStyleMemo = oItem.wfStyleMemoTypeInfo

            Case wfEnumMemoType.wfMemoTypeJobs

                sStyleMemo = oItem.wfStyleMemoTypeJobs

            Case wfEnumMemoType.wfMemoTypeMess

                sStyleMemo = oItem.wfStyleMemoTypeMess

            Case wfEnumMemoType.wfMemoTypePress

                sStyleMemo = oItem.wfStyleMemoTypePress

        End Select

        oFS.bAppend("<TR>")
        oFS.bAppend("<TD Class=""" & sStyleMemo & """ width=""100%"" valign=""TOP"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""" & oItem.sDebugBorder & """>" & vbCrLf)
        oFS.bAppend("<TR valign=""Top"">")
        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("<TD CLASS=""" & sStyleMemo & """ width=""96%"">")
        oFS.bAppend("<TABLE width=""100%"" Border=""" & oItem.sDebugBorder & """>" & vbCrLf)
        oFS.bAppend(oItem.oMemoRef.gsGetMemo(oItem, lMemoType, oItem.sLanguage))

        ' Feedback memos also get a text area and a submit button. The text area name txtFeedback
        ' must match the key mbSendFeedback reads from the posted form parameters. The button name
        ' is wfSendFeedback, so the posted form carries that name; the caption is the translated
        ' "Senden", and the style comes from ASPWebShopLink.
        If lMemoType = wfEnumMemoType.wfMemoTypeFeedback Then
            oFS.bAppend("<TR>")
            oFS.bAppend("<TD>")
            oFS.bAppend("<TextArea cols=""40"" Rows=""7"" STYLE=""width:100%;"" Name=""txtFeedback"" ID=""txtFeedback""></TextArea>")
            oFS.bAppend("</TD>")
            oFS.bAppend("</TR>")
            oFS.bAppend("<TR >")
            oFS.bAppend("<TD align=center >")
            ' The button is built as a template with $1$, $2$ and $3$ placeholders that the next
            ' Replace calls fill in turn.
            sBack = sBack & "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ >"
            sBack = sBack & "</INPUT>"
            sBack = Replace(sBack, "$1$", oItem.wfSendFeedback)
            sBack = Replace(sBack, "$2$", dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Senden", oItem.sLanguage))
            sBack = Replace(sBack, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfSendFeedback))
            oFS.bAppend(sBack)
            oFS.bAppend("</TD>")
            oFS.bAppend("</TR>")

        End If


        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("<TD width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>")
        oFS.bAppend("</TABLE>" & vbCrLf)

        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Chooses the start page content from lStartAction: the news memo, the start image, hot
    ''' topics, or the contact memo. Any other start action returns an empty string, which leaves
    ''' the outer table in gsGetDetail empty.
    ''' </summary>
    Private Shared Function msGetStart(ByVal oItem As ASPWebShopItem) As String

        Dim oFS As New FastString
        Dim lStart As wfEnumStartActionType


        Select Case oItem.lStartAction

            Case wfEnumStartActionType.wfActionNews

                oFS.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeNews) & vbCrLf)

            Case wfEnumStartActionType.wfActionImage

                oFS.bAppend(msGetImage(oItem, wfEnumImageType.wfImageTypeStart) & vbCrLf)

            Case wfEnumStartActionType.wfActionHotTopic

                ' The action is switched to HotTopic on the item before the product list is built,
                ' so that builder and any later code working with the same item see the hot-topic
                ' action; the change persists after gsGetDetail returns, but the background chosen
                ' there for Start is already fixed.
                oItem.lType = wfEnumActionType.wfActionHotTopic
                oFS.bAppend(msGetHotTopics(oItem) & vbCrLf)

            Case wfEnumStartActionType.wfActionContact

                oFS.bAppend(msGetMemo(oItem, wfEnumMemoType.wfMemoTypeContact) & vbCrLf)

        End Select

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Returns the same product list output as the HotTopic case in gsGetDetail, followed by one
    ''' extra line break.
    ''' </summary>
    Private Shared Function msGetHotTopics(ByVal oItem As ASPWebShopItem) As String

        ' Read Hot Topics
        Dim sBack As String

        ' HotTopics existieren nicht mehr als eigene Tabelle. Heute werden Produkte als HotTopics gekennzeichnet
        sBack = ASPWebShopProductList.gsGetDetail(oItem, True) & vbCrLf


        Return sBack

    End Function
    ''' <summary>
    ''' Sends the stored password through ASPWebShopB2B.gbSendPWD and shows a success or error
    ''' message box inside the usual 2%/96%/2% frame. The title keys and message lines are passed
    ''' through the dictionary first, and the same arrays are then handed to the message builder.
    ''' </summary>
    Private Shared Function msGetSendPWDPage(ByVal oItem As ASPWebShopItem) As String

        Dim oFS As New FastString
        Dim sMsgBox() As String
        Dim sMsGLanguageKey() As String
        Dim sMsgBoxError() As String


        sMsGLanguageKey = {"Anmeldung", "Kennwort versenden"}

        sMsgBox = {"Das Kennwort wurde an die hinterlegte Adresse versendet."}

        ' The third error line is only the $1$ placeholder; it is replaced after translation, so
        ' the placeholder has to come back unchanged from the dictionary. For example, an
        ' sErrMessage of "timeout" makes that line read "timeout".
        sMsgBoxError = {"Das Kennwort konnte auf Grund eines Fehlers nicht versendet werden.", "Fehler:", "$1$"}

        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsGLanguageKey, oItem.sLanguage)
        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsgBox, oItem.sLanguage)
        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsgBoxError, oItem.sLanguage)
        ' HTML Zeilen aufbauen

        oFS.bAppend("<TR>")
        oFS.bAppend("<TD width=""100%"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & vbCrLf)

        oFS.bAppend("<TR>" & vbCrLf)
        oFS.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""96%"">" & vbCrLf)

        ' Nachricht versenden

        If ASPWebShopB2B.gbSendPWD(oItem, "") Then

            sMsgBox(0) = Replace(sMsgBox(0), "$1$", oItem.sErrMessage)
            oFS.bAppend(ASPWebShopMessage.gsGetMessage(oItem, gsCStr(sMsGLanguageKey(0)), gsCStr(sMsGLanguageKey(1)), sMsgBox))


        Else

            sMsgBoxError(2) = Replace(sMsgBoxError(2), "$1$", oItem.sErrMessage)
            oFS.bAppend(ASPWebShopMessage.gsGetMessage(oItem, gsCStr(sMsGLanguageKey(0)), gsCStr(sMsGLanguageKey(1)), sMsgBoxError))
        End If

        ' The error text has been shown at this point; clearing it stops any later builder on the
        ' same item from showing it again.
        oItem.sErrMessage = ""

        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        oFS.bAppend("<TR> " & vbCrLf)
        oFS.bAppend("<TD colspan=""3"" height=""100%"">" & vbCrLf)

        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        ' This second top-level row, outside the frame row, has 100% height and holds a
        ' non-breaking space, so this method returns two rows and the filler takes up the rest of
        ' the page height.
        oFS.bAppend("<TR height=""100%"">" & vbCrLf)
        oFS.bAppend("<TD height=""100%"" Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""100%"">" & vbCrLf)
        oFS.bAppend("&nbsp;")
        oFS.bAppend("</TD>" & vbCrLf)
        oFS.bAppend("</TR>" & vbCrLf)

        Return oFS.sString

    End Function
    ''' <summary>
    ''' Sends the feedback mail through mbSendFeedback and shows a translated thank-you or failure
    ''' message in the usual frame. The failure message contains no error detail. sErrMessage is
    ''' still cleared afterwards.
    ''' </summary>
    Private Shared Function msGetSendFeedbackPage(ByVal oItem As ASPWebShopItem) As String

        Dim oFS As New FastString
        Dim sMsgBox() As String
        Dim sMsGLanguageKey() As String
        Dim sMsgBoxError() As String


        sMsGLanguageKey = {"Vielen Dank", "Nachricht versenden"}

        sMsgBox = {"Ihre Nachricht wurde erfolgreich versendet."}

        sMsgBoxError = {"Die Nachricht konnte auf Grund eines technischen Problems nicht versendet werden."}

        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsGLanguageKey, oItem.sLanguage)
        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsgBox, oItem.sLanguage)
        dorrador.Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sMsgBoxError, oItem.sLanguage)
        ' HTML Zeilen aufbauen

        oFS.bAppend("<TR>")
        oFS.bAppend("<TD width=""100%"">")
        oFS.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & vbCrLf)

        oFS.bAppend("<TR>" & vbCrLf)
        oFS.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""96%"">" & vbCrLf)

        ' Nachricht versenden

        If mbSendFeedback(oItem) Then
            oFS.bAppend(ASPWebShopMessage.gsGetMessage(oItem, gsCStr(sMsGLanguageKey(0)), gsCStr(sMsGLanguageKey(1)), sMsgBox))
        Else
            oFS.bAppend(ASPWebShopMessage.gsGetMessage(oItem, gsCStr(sMsGLanguageKey(0)), gsCStr(sMsGLanguageKey(1)), sMsgBoxError))
        End If

        oItem.sErrMessage = ""

        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""2%"">" & vbCrLf)
        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)

        oFS.bAppend("<TR> " & vbCrLf)
        oFS.bAppend("<TD colspan=""3"" height=""100%"">" & vbCrLf)

        oFS.bAppend("</TD>" & vbCrLf)

        oFS.bAppend("</TR>" & vbCrLf)


        oFS.bAppend("</TABLE>" & vbCrLf)
        oFS.bAppend("</TD>")
        oFS.bAppend("</TR>")

        Return oFS.sString


    End Function

    ''' <summary>
    ''' Mails the posted txtFeedback text, wrapped in a one-cell table and converted by
    ''' gsConvert2Plain, to the shop's configured feedback address. That address is passed for both
    ''' address parameters, and the subject is the translated "Feedback". It returns False only when
    ''' bSendDirect reports failure; an exception thrown by the send is not caught here.
    ''' </summary>
    Private Shared Function mbSendFeedback(ByVal oItem As ASPWebShopItem) As Boolean

        Dim sBody As String
        Dim sFeedback As String
        Dim sEMailAddress As String

        Dim oParam As ASPWebShopFormParam
        
        ' If the form has no txtFeedback entry, the lookup or the sValue access fails and the
        ' error is skipped, leaving sFeedback as Nothing; it then concatenates as an empty string,
        ' and a mail with an empty table is still sent.
        On Error Resume Next
        oParam = oItem.colFormParameter.Item("txtFeedback")

        sFeedback = oParam.sValue

        On Error GoTo 0

        ' The feedback text goes into the body exactly as posted, with no escaping, before the
        ' body is converted.
        sBody = "<TABLE>"
        sBody = sBody & "<TR>"
        sBody = sBody & "<TD>"
        sBody = sBody & sFeedback
        sBody = sBody & "</TD>"
        sBody = sBody & "</TR>"
        sBody = sBody & "</TABLE>"


        sEMailAddress = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfPropertyShopFeedBackMailAdress)

        If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sEMailAddress, sEMailAddress, dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Feedback", oItem.sLanguage), oItem.gsConvert2Plain(sBody)) Then
            Return False

        End If

        Return True
    End Function

#End Region

End Class
