' Exports one shop's configuration as a reusable template folder. gbSaveTemplate creates an XML
' document with a Param root and passes that document, the root and one prepared ASPWebShopItem to
' a fixed sequence of section builders. Each builder appends one named element, usually holding a
' DlgParams child whose elements carry stored shop properties, fonts, backgrounds and button
' settings. The finished document is saved as Template.xml in a folder under C:\, and the shop's
' referenced image files are copied beside it. glCheckConfiguration separately checks the root
' path and shop name carried in an incoming configuration call.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Basics.Attributes
Imports dorrador.Basics.Administration
Imports dorrador.IWebshop.Modulation
Imports dorrador.Basics.IAddIns
Imports dorrador.Sys.FileObjects
Imports dorrador.Products.Basics
Imports dorrador.Sys.Internet
Imports dorrador.Components.Searching

Partial Public Class ASPShopConfigMain


#Region "Template"

       ''' <summary>
       ''' sTemplate is split on semicolons: element 1 is the template folder name and element 2 is
       ''' handed to mCopyImages as its root argument. If the split yields fewer than three
       ''' elements, the index access throws, and the Catch below rewraps that as a wfAppException.
       ''' Returns True on success and never returns False; every failure surfaces as an exception.
       ''' </summary>
       Public Function gbSaveTemplate(ByVal oClientInfo As ClientInfo, ByVal lShopID As Int32, ByVal sTemplate As String, oRequest As System.Web.HttpRequest) As Boolean
           Try
               Dim oParam() As String = StringFunctions.Split(sTemplate, ";")
               Dim oXMLDOM As New XmlDocument
               Dim oNode As XmlNode
               Dim oShopitem As New ASPWebShopItem

               ' The shop item carries the context every builder reads from: shop ID, client info
               ' and the request, which mCopyImages later needs for MapPath.
               oShopitem.lShopID = lShopID
               oShopitem.oClientInfo = oClientInfo
               oShopitem.oRequest = oRequest

               ' The language is fixed once here, before any builder reads properties or memo
               ' texts through this shop item.
               oShopitem.sLanguage = oShopitem.sLanguageInternal()


               ' Every builder appends its section under this single Param root, so the file has
               ' one child per builder call.
               oXMLDOM.loadXML("<Param></Param>")
               oNode = oXMLDOM.selectSingleNode("//Param")

               ' Memo texts are exported once per configured language; the name given here becomes
               ' the element name in the template.
               mbGetMemo(oXMLDOM, oNode, oShopitem, "AGB", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeAGB)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "WRR", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeWRR)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "News", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeNews)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Contact", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeContact)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Mail", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMailFooter)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Help", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeHelp)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Info", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeInfo)

               ' The order of these calls is the order of the sections in the saved XML.
               mbGetShoppingCart(oXMLDOM, oNode, oShopitem)
               mbGetLink(oXMLDOM, oNode, oShopitem)
               mbGetGeneral(oXMLDOM, oNode, oShopitem)
               mbGetNavigationAction(oXMLDOM, oNode, oShopitem, ASPShopConfigMain.wfEnumNavigationActions.wfNavigationActionsGeneral)
               mbGetNavigationAction(oXMLDOM, oNode, oShopitem, ASPShopConfigMain.wfEnumNavigationActions.wfNavigationActionsBlockTexts)
               mbGetNavigationDesign(oXMLDOM, oNode, oShopitem)
               mbGetNavigationGeneral(oXMLDOM, oNode, oShopitem)
               mbGetProductGroups(oXMLDOM, oNode, oShopitem)
               mbGetProductHierarchy(oXMLDOM, oNode, oShopitem)
               mbGetProducts(oXMLDOM, oNode, oShopitem)
               mbGetProductDetails(oXMLDOM, oNode, oShopitem)
               mbGetMainLayout(oXMLDOM, oNode, oShopitem)
               mbGetDetailElse(oXMLDOM, oNode, oShopitem)
               mbGetB2BLogin(oXMLDOM, oNode, oShopitem)
               mbGetB2BLoginPage(oXMLDOM, oNode, oShopitem)
               mbGetQuantityAvailable(oXMLDOM, oNode, oShopitem)
               mbGetAddIns(oXMLDOM, oNode, oShopitem)
               ' Further memo sections sit between the other builders, so the file order is not
               ' grouped by kind.
               mbGetMemo(oXMLDOM, oNode, oShopitem, "PWDMessage", ASPWebShopEnum.wfEnumMemoType.wfMemoTypePWDMessage)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Feedback", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeFeedback)
               mbGetListPages(oXMLDOM, oNode, oShopitem)

               mbGetMemo(oXMLDOM, oNode, oShopitem, "Jobs", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeJobs)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Mess", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMess)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Press", ASPWebShopEnum.wfEnumMemoType.wfMemoTypePress)
               mbGetMemo(oXMLDOM, oNode, oShopitem, "Thanks", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeThanks)

               mbGetSearchPage(oXMLDOM, oNode, oShopitem)
               mbGetAdditionalPart(oXMLDOM, oNode, oShopitem, 1)
               mbGetAdditionalPart(oXMLDOM, oNode, oShopitem, 2)

               ' This builder runs last because it serializes the whole document, splices in
               ' database content and reloads it from that text.
               mbGetSecialLayout(oXMLDOM, oNode, oShopitem)

               Dim sTemplateName As String

               ' With an empty name, one is generated from the current day with dots removed and
               ' the time of day with colons removed. For example, a time of 14:05:09.1234567
               ' contributes "140509.1234567".
               sTemplateName = oParam(1)
               If sTemplateName = "" Then
                   sTemplateName = "Template_" & StringFunctions.Replace(CStr(Today), ".", "", True) + "_" + StringFunctions.Replace(DateTime.Now.TimeOfDay.ToString(), ":", "", True)
               ElseIf sTemplateName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse sTemplateName.Trim(" "c, "."c) = "" Then
                   ' Names containing characters invalid in file names are rejected. So are names
                   ' made only of spaces and dots, such as "..", which would not name a folder of
                   ' their own under C:\.
                   Throw New wfAppException("Ungültiger Templatename: " + sTemplateName)
               ElseIf System.IO.Directory.Exists("C:\" + sTemplateName) AndAlso Not System.IO.File.Exists("C:\" + sTemplateName + "\Template.xml") Then
                   ' An existing folder may only be replaced if it already holds a template.
                   Throw New wfAppException("Ungültiger Templatename: " + sTemplateName)
               End If

               ' mbCreateForder deletes the folder before recreating it, which is why the check
               ' above refuses an existing folder that holds no Template.xml. Only earlier
               ' templates can be overwritten.
               mbCreateForder("C:\" + sTemplateName)
               oXMLDOM.save("c:\" + sTemplateName + "\Template.xml", True)
               ' Images are copied only after the XML has been saved into the freshly recreated
               ' folder.
               mCopyImages(oShopitem, oParam(2), "C:\" + sTemplateName)

               Return True
           Catch ex As Exception
               ' Every failure is rewrapped with this prefix, including the validation exceptions
               ' thrown above. The name error message therefore appears after the prefix.
               Throw New wfAppException("Fehler beim Speichern des Templates:" + ex.Message)
           End Try

       End Function

       ''' <summary>
       ''' Returns -10 when the folder check fails. It returns -1 otherwise, including when the call
       ''' holds no Configuration or DlgParams node. If DlgParams exists but lacks txtRootPath or
       ''' txtShopName, reading .text fails, and the Catch rewraps that error.
       ''' </summary>
       Public Function glCheckConfiguration(ByVal oClientInfo As ClientInfo, ByVal lShopID As Int32, oXMLDOM As XmlDocument) As Int32
           Try
               Dim oNode, oNodeX, oConfigNode As XmlNode
               Dim oShopitem As New ASPWebShopItem
               Dim sShopName As String
               Dim sRootPath As String
               oShopitem.lShopID = lShopID
               oShopitem.oClientInfo = oClientInfo
               'Check Configuration
               oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Configuration")
               If Not oNode Is Nothing Then
                   ' Only the DlgParams child of the Configuration node is inspected; any other
                   ' configuration content is ignored here.
                   oConfigNode = oNode.selectSingleNode("DlgParams")
                   If Not oConfigNode Is Nothing Then
                       oNodeX = oConfigNode.selectSingleNode("txtRootPath")
                       sRootPath = oNodeX.text
                       sShopName = ASPWebShopConfig.gsGetShopName(oShopitem)
                       oNodeX = oConfigNode.selectSingleNode("txtShopName")
                       ' The folder check receives the root path and the shop name from the
                       ' incoming dialog values.
                       If Not ASPWebShopConfig.gbCheckFolder(oShopitem, sRootPath, oNodeX.text) Then
                           Return -10
                       End If
                   End If
               End If

               Return -1
           Catch ex As Exception
               Throw New wfAppException("Fehler bei Prüfung der Configuration:" + ex.Message)
           End Try
       End Function

       ''' <summary>
       ''' Deletes the folder recursively and then creates it empty, so nothing left from an earlier
       ''' template survives. The results of both calls are ignored and the function always returns
       ''' True.
       ''' </summary>
       Private Function mbCreateForder(ByVal sPath As String) As Boolean

           FileSystem.gbDeleteFolder(sPath, True)
           FileSystem.gbCreateFolder(sPath)

           Return True
       End Function

       ''' <summary>
       ''' The image reference supplies a semicolon-separated list of web paths. Each path is mapped
       ''' to a physical file through the request and copied into sTarget under its bare file name,
       ''' overwriting an existing file. Two images with the same file name in different web folders
       ''' end up as one file, the later one in the list winning.
       ''' </summary>
       Private Sub mCopyImages(oShopItem As ASPWebShopItem, sRoot As String, sTarget As String)

           Dim oOriginal() As String
           Dim oTarget() As String
           Dim sFile As String
           Dim sScrFile As String
           Dim sDestFile As String
           Dim i As Integer

           sFile = oShopItem.oImageRef.gsGetFileList(oShopItem, "")
           oOriginal = StringFunctions.Split(sFile, ";")
           For i = 0 To BasicFunctions.UBound(oOriginal)

               sScrFile = oOriginal(i)
               sScrFile = StringFunctions.Replace(sScrFile, "/", "\", True)
               ' The split uses the unconverted entry, so its last "/" segment is the file name.
               ' For example, "/shop/img/logo.gif" is copied to sTarget + "\logo.gif".
               oTarget = StringFunctions.Split(oOriginal(i), "/")
               sDestFile = sTarget + "\" + oTarget(BasicFunctions.UBound(oTarget))

               ' The web page root is swapped for the final root before mapping, so the source is
               ' looked up under the final web location.
               sScrFile = StringFunctions.Replace(sScrFile, oShopItem.sWebPageRoot, oShopItem.sWebPageRootFinal, True)
               ' Converts again any forward slashes introduced by the replacement root.
               sScrFile = StringFunctions.Replace(sScrFile, "/", "\", True)
               sScrFile = oShopItem.oRequest.MapPath(sScrFile)

               ' Files that do not exist on disk are skipped without error, so a missing image
               ' never stops the template export.
               If FileSystem.FileExists(sScrFile) Then
                   FileSystem.CopyFile(sScrFile, sDestFile, True)
               End If
           Next
       End Sub

       ''' <summary>
       ''' Builds one element named sMemoName with a child per entry in colLanguages, each named
       ''' after the language value. The memo text goes in a CDATA section, so HTML markup is stored
       ''' verbatim instead of being escaped. With no languages, an empty memo element is still
       ''' appended. Always returns True.
       ''' </summary>
       Private Function mbGetMemo(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal sMemoName As String, ByVal lMemoType As ASPWebShopEnum.wfEnumMemoType) As Boolean
           Dim oMemoNode As XmlNode = oXML.createElement(sMemoName)
           Dim oLangNode As XmlNode
           Dim oTextNode As XmlNode
           Dim sLanguage As Object

           For Each sLanguage In oShopItem.colLanguages
               oLangNode = oXML.createElement(CStr(sLanguage))
               ' The language value becomes an element name above, so it must be a valid XML name;
               ' here it is also passed as a string to fetch that language's text.
               oTextNode = oXML.createCDataSection(ASPWebShopMemoRef.sGetMemoText(oShopItem, lMemoType, DataTypeFunctions.gsCStr(sLanguage)))
               oLangNode.appendChild(oTextNode)
               oMemoNode.appendChild(oLangNode)
           Next

           oRoot.appendChild(oMemoNode)
           Return True
       End Function

       ''' <summary>
       ''' Exports the shopping cart section: fonts, backgrounds and option buttons through the
       ''' shared helpers, plus cart-related shop properties. Each property is read with index 0 and
       ''' False and written as the stored string, unconverted.
       ''' </summary>
       Private Function mbGetShoppingCart(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oCartNode As XmlNode = oXML.createElement("ShoppingCart")

           ' The cart element is attached to the root first and DlgParams right after. Children
           ' added later still land in the document because they are appended to nodes already in
           ' the tree.
           oRoot.appendChild(oCartNode)
           Dim oNode As XmlNode
           Dim oParamNode As XmlNode

           oParamNode = oXML.createElement("DlgParams")
           oCartNode.appendChild(oParamNode)

           ' mSetFontInfo writes font settings under the given prefix, letting the cart title,
           ' header and product rows keep separate styles.
           mSetFontInfo(oShopItem, oXML, oParamNode, "CartTitel", oShopItem.wfTagStyleDetailShoppingCartTitel)
           mSetFontInfo(oShopItem, oXML, oParamNode, "CartHeader", oShopItem.wfTagStyleDetailShoppingCartHeader)
           mSetFontInfo(oShopItem, oXML, oParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartProduct)

           ' Backgrounds pair an image type with a tag style, so both the image and the style
           ' detail are captured for the cart and the ALL button.
           mSetBackground(oShopItem, oXML, oParamNode, "Cart", ASPWebShopEnum.wfEnumImageType.wfImageTypeShoppingCartBackGround, oShopItem.wfTagStyleDetailShoppingCart)
           mSetBackground(oShopItem, oXML, oParamNode, "ButtonALL", ASPWebShopEnum.wfEnumImageType.wfImageTypeShoppingButtonALLBackGround, oShopItem.wfTagStyleDetailShoppingButtonALL)

           oNode = oXML.createElement("chkCartUseNoBorder")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesUseTemplateForCartNoBorder, 0, False)
           oParamNode.appendChild(oNode)

           ' mSetOptionButton stores a button's image choice together with its text property. The
           ' same pattern is used for the AGB and WRR buttons here and for the buttons in later
           ' sections.
           mSetOptionButton(oShopItem, oXML, oParamNode, "CartAGB", ASPWebShopEnum.wfEnumImageType.wfImageTypeCartAGB, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextCartAGB)

           oNode = oXML.createElement("chkHideAGB")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesHideAGB, 0, False)
           oParamNode.appendChild(oNode)

           mSetOptionButton(oShopItem, oXML, oParamNode, "CartWRR", ASPWebShopEnum.wfEnumImageType.wfImageTypeCartWRR, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextCartWRR)

           oNode = oXML.createElement("chkShowWRR")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesHideWRRCheck, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkSSLDefault")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesUseSSLDefault, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkSSLDisallowed")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSSLDisabled, 0, False)
           oParamNode.appendChild(oNode)

           mSetFontInfo(oShopItem, oXML, oParamNode, "CartErrorText", oShopItem.wfTagStyleDetailShoppingCartErrorText)

           oNode = oXML.createElement("chkCheckCheckSum")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCheckCheckSum, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkShowDeliveryDate")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowDeliveryDate, 0, False)
           oParamNode.appendChild(oNode)

           ' The delivery date default is exported as stored; no numeric conversion happens here.
           oNode = oXML.createElement("txtDeliveryDateAddDays")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDeliveryDateDefault, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkShowOrderField")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowOrderField, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("txtOrderFieldDesc")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNameOrderField, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("txtOrderFieldInternalName")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesInternalNameOrderField, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("txtOrderFieldCondition")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesConditionCheckOrderField, 0, False)
           oParamNode.appendChild(oNode)


           ' The cbo prefix marks a combo box value in the dialog, the txt and chk prefixes text
           ' fields and check boxes. All are stored as plain strings.
           oNode = oXML.createElement("cboOrderFieldCheckInput")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCheckInputOrderField, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("txtOrderFieldConditionCustomer")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesConditionCheckOrderFieldCustomer, 0, False)
           oParamNode.appendChild(oNode)

           Return True
       End Function

       ''' <summary>
       ''' Exports the link section: the shop root URL, nine numbered links and the start URL.
       ''' Unlike the cart section, DlgParams is attached to the Link element only after it is
       ''' filled.
       ''' </summary>
       Private Function mbGetLink(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oLinkNode As XmlNode = oXML.createElement("Link")
           Dim oParamNode As XmlNode
           Dim i As Int16
           Dim oNode As XmlNode

           oRoot.appendChild(oLinkNode)

           oParamNode = oXML.createElement("DlgParams")

           oNode = oXML.createElement("txtAddress")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShopRootURL, 0, False)

           oParamNode.appendChild(oNode)
           For i = 1 To 9
               oNode = oXML.createElement("txtAddress_" & CStr(i))
               ' Link properties are assumed consecutive in the enum. For example, i = 3 reads
               ' wfShopPropertiesShopHTMLLink1 + 2 into txtAddress_3.
               oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShopHTMLLink1 + i - 1, 0, False)

               oParamNode.appendChild(oNode)
           Next

           oNode = oXML.createElement("txtHome")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShopStartURL, 0, False)

           oParamNode.appendChild(oNode)

           oLinkNode.appendChild(oParamNode)

           Return True
       End Function

       ''' <summary>
       ''' Exports general shop settings: the start option combo, search and status buttons, the
       ''' page background, main layout alignment and width, the after-order state and several
       ''' flags.
       ''' </summary>
       Private Function mbGetGeneral(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oGeneralNode As XmlNode = oXML.createElement("General")
           Dim oParamNode As XmlNode

           oRoot.appendChild(oGeneralNode)

           oParamNode = oXML.createElement("DlgParams")
           ' mSetOptionCombo records the start image option under the "Start" prefix.
           mSetOptionCombo(oShopItem, oXML, oParamNode, "Start", ASPWebShopEnum.wfEnumImageType.wfImageTypeStart)

           Dim oNode As XmlNode

           oNode = oXML.createElement("chkSearch")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowSearchButton, 0, False)
           oParamNode.appendChild(oNode)

           mSetOptionButton(oShopItem, oXML, oParamNode, "Search", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchButton)

           oNode = oXML.createElement("chkStatus")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowStatusButton, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("cboCartName")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNameSuffix, 0, False)
           ' An unset cart name suffix is exported as "1", so the combo always has a selection
           ' when the template is applied.
           If oNode.text = "" Then
               oNode.text = DataTypeFunctions.gsCStr(1)
           End If
           oParamNode.appendChild(oNode)


           ' The body background uses the page style type, not a tag style detail as the cart and
           ' search page sections do.
           mSetBackground(oShopItem, oXML, oParamNode, "General", ASPWebShopEnum.wfEnumImageType.wfImageTypeBodyBackGround, oShopItem.wfStyleTypePage)

           oNode = oXML.createElement("cboMainAlign")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMainLayoutAlign, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("txtMainLayoutWidth")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMainLayoutWidth, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("cboAfterOrder")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAfterOrderState, 0, False)
           ' The after-order state also defaults to "1" when the stored property is empty.
           If oNode.text = "" Then
               oNode.text = DataTypeFunctions.gsCStr(1)
           End If
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkSpecialMainLayout")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSpecialLayout, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkHideB2C")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesHideB2C, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkPaymentWithPrice")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPaymentMustAddedToCartPrice, 0, False)
           oParamNode.appendChild(oNode)

           oGeneralNode.appendChild(oParamNode)

           Return True
       End Function

       ''' <summary>
       ''' Exports B2B login settings: the login mode, the login, logoff, password and read-only
       ''' buttons, and three display flags.
       ''' </summary>
       Private Function mbGetB2BLogin(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oB2BLoginNode As XmlNode = oXML.createElement("B2BLogin")
           Dim oParamNode As XmlNode

           oRoot.appendChild(oB2BLoginNode)

           oParamNode = oXML.createElement("DlgParams")

           Dim oNode As XmlNode = oXML.createElement("cboB2BLogin")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesLoginMode, 0, False)
           oParamNode.appendChild(oNode)

           ' Each call stores both the button image choice and its caption property under its own
           ' prefix.
           mSetOptionButton(oShopItem, oXML, oParamNode, "B2BLogin", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BLoginButton)
           mSetOptionButton(oShopItem, oXML, oParamNode, "B2BLogoff", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLogoffButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BLogoffButton)
           mSetOptionButton(oShopItem, oXML, oParamNode, "GetPWD", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetPWD, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BGetPWD)
           mSetOptionButton(oShopItem, oXML, oParamNode, "CreateReadOnly", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetCreateReadOnly, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BGetCreateReadOnly)

           oNode = oXML.createElement("chkShowLinkList")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowLinkList, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkPWDMailHTML")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPWDMailHTML, 0, False)
           oParamNode.appendChild(oNode)

           oNode = oXML.createElement("chkShowDeliveryAddresses")
           oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowDeliveryAddress, 0, False)
           oParamNode.appendChild(oNode)

           oB2BLoginNode.appendChild(oParamNode)

           Return True
       End Function

       ''' <summary>
       ''' Exports the search page's font, background and button, all under the SearchPage prefix
       ''' apart from the button.
       ''' </summary>
       Private Function mbGetSearchPage(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oSearchPageNode As XmlNode = oXML.createElement("SearchPage")
           Dim oParamNode As XmlNode

           oRoot.appendChild(oSearchPageNode)

           oParamNode = oXML.createElement("DlgParams")
           mSetFontInfo(oShopItem, oXML, oParamNode, "SearchPage", oShopItem.wfTagStyleDetailSearchPage)
           mSetBackground(oShopItem, oXML, oParamNode, "SearchPage", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPageBackGround, oShopItem.wfTagStyleDetailSearchPageBackground)
           mSetOptionButton(oShopItem, oXML, oParamNode, "SearchPageButton", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPageButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchPageButton)

           oSearchPageNode.appendChild(oParamNode)

           Return True
       End Function

       ''' <summary>
       ''' Exports one numbered additional part. The element name and the helper prefixes carry
       ''' lPart as a suffix, so parts 1 and 2 stay distinct in the file.
       ''' </summary>
       Private Function mbGetAdditionalPart(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lPart As Int32) As Boolean
           Dim oSearchPageNode As XmlNode = oXML.createElement("AdditionalPart" & CStr(lPart))
           Dim oParamNode As XmlNode

           oRoot.appendChild(oSearchPageNode)

           oParamNode = oXML.createElement("DlgParams")
           mSetFontInfo(oShopItem, oXML, oParamNode, "AdditionalPart" & CStr(lPart), oShopItem.wfTagStyleAdditionalPart(lPart))
           ' The image type is computed from the part number: lPart = 2 gives 502, cast to the
           ' image type enum. The same tag style serves for both font and background.
           mSetBackground(oShopItem, oXML, oParamNode, "AdditionalPart" & CStr(lPart), CType(500 + lPart, ASPWebShopEnum.wfEnumImageType), oShopItem.wfTagStyleAdditionalPart(lPart))

           oSearchPageNode.appendChild(oParamNode)

           Return True
       End Function

       ''' <summary>
       ''' A placeholder is appended and the document serialized. The shop's tdWebshopContent rows
       ''' are turned into CDATA XML and spliced into the text in place of the placeholder, then the
       ''' document is reloaded. Inserting through the string keeps the recordset XML as markup,
       ''' where setting .text would escape it.
       ''' </summary>
       Private Function mbGetSecialLayout(ByRef oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
           Dim oSpecialLayoutNode As XmlNode = oXML.createElement("SpecialLayout")
           oSpecialLayoutNode.text = "$$SpecialLayout$$"

           oRoot.appendChild(oSpecialLayoutNode)

           Dim oRs As Recordset
           Dim sXML As String = oXML.xml

           ' All columns of every row belonging to this shop ID are read from the data source.
           oRs = DataMethods.grsGetDBRecordset(oShopItem.oClientInfo, "*", "tdWebshopContent", "WebShopID=" & CStr(oShopItem.lShopID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
           ' Every occurrence of the placeholder in the serialized text is replaced, including any
           ' that might appear inside memo texts exported earlier.
           sXML = StringFunctions.Replace(sXML, "$$SpecialLayout$$", DataTools.gsRecordset2XmlCData(oRs), True)

           ' The same document object is reloaded, so the caller's oXMLDOM holds the merged
           ' content when gbSaveTemplate saves it.
           oXML.loadXML(sXML)

           Return True
       End Function

#End Region

   End Class
