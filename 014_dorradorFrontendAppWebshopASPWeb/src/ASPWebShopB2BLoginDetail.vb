''' <summary>
''' Builds the HTML for the B2B login detail area of a webshop from content records stored for each
''' shop. gsGetDetail is the only public entry, and it nests msGetB2BLoginDetail, msGetB2BLogin and
''' msGetLinks, each wrapping the next one's markup in table rows and cells. msGetLinks reads the
''' shop's content records and lays them out as columns and rows. In each record's text it swaps
''' $-tokens for input fields, buttons, the logo, the error text and address fields, which the
''' remaining private functions produce. The address fields read oItem.oAddressInfo, which
''' msGetLinks replaces and loads before its loop, and the error text clears oItem.sErrMessage once
''' shown.
''' </summary>
Public Class ASPWebShopB2BLoginDetail

   ''' <summary>
   ''' Public entry: returns one table row whose single full-width cell uses the B2B login
   ''' background style and holds the whole login layout, so the caller places it inside a table.
   ''' </summary>
   Public Shared Function gsGetDetail(oItem As ASPWebShopItem) As String

      Dim oFast As New Sys.Tools.FastString

      oFast.bAppend("<TR>")
      oFast.bAppend("<TD Class=""" & oItem.wfStyleDetailB2BLoginBackground & """ width=""100%"">")
      oFast.bAppend(msGetB2BLoginDetail(oItem))
      oFast.bAppend("</TD>")
      oFast.bAppend("</TR>")

      gsGetDetail = oFast.sString

   End Function


   ''' <summary>
   ''' Three-column frame: empty 2% margin cells on either side of a 96% cell holding the login
   ''' table, followed by a full-width filler row with height 100% that takes up the rest of the
   ''' outer cell's height.
   ''' </summary>
   Private Shared Function msGetB2BLoginDetail(oItem As ASPWebShopItem) As String

      Dim oFast As New Sys.Tools.FastString

      ' sDebugBorder is written unquoted into BORDER, so it goes in as a bare attribute value.
      oFast.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" BORDER=" & oItem.sDebugBorder & ">" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TD Class=""" & oItem.wfStyleDetailB2BLoginDetail & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TD  Class=""" & oItem.wfStyleDetailB2BLoginDetail & """  width=""96%"">" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TABLE width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & Sys.Tools.StringFunctions.vbCrLf())
      ' msGetB2BLogin returns a <TR> fragment, which is why the <TABLE> opened just above wraps
      ' it.
      oFast.bAppend(msGetB2BLogin(oItem) & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TD  Class=""" & oItem.wfStyleDetailB2BLoginDetail & """  width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TR> " & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TD colspan=""3"" height=""100%"">" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf())

      msGetB2BLoginDetail = oFast.sString

   End Function

   ''' <summary>
   ''' Wraps the row from msGetLinks in one more row, cell and table; sWidth stays empty, so it adds
   ''' nothing to the table tag.
   ''' </summary>
   Private Shared Function msGetB2BLogin(oItem As ASPWebShopItem) As String

      Dim oFast As New Sys.Tools.FastString
      Dim sWidth As String
      sWidth = ""

      oFast.bAppend("<TR>")
      oFast.bAppend("<TD width=""100%"">")
      ' Cell spacing of 1 applies to the row that msGetLinks places directly inside this table.
      oFast.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & " CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"" " & sWidth & " >" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend(msGetLinks(oItem) & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TD>")
      oFast.bAppend("</TR>")


      msGetB2BLogin = oFast.sString

   End Function

   ''' <summary>
   ''' Loads this shop's content records for the B2B login entity type and emits them as a grid. A
   ''' change of ColumnID closes the current inner table and opens a new cell and table. NewRow
   ''' starts a table row and NewColumn opens a cell. Every record then writes its text and closes a
   ''' cell.
   ''' </summary>
   Private Shared Function msGetLinks(oItem As ASPWebShopItem) As String

      Dim oFast As New Sys.Tools.FastString
      Dim oRs As Sys.Data.Recordset
      Dim sStyle As String
      Dim sWhere As String
      Dim sSQL As String
      Dim sWidth As String
      Dim sTextPart As String
      Dim sColumnTags As String
      Dim sRowTags As String
      Dim lID As Integer
      Dim lprevCol As Integer
      sWidth = ""

      ' Sorting by ColumnID first is what lets the loop detect a column change by comparing with
      ' the previous record only; $1$ and $2$ are filled with the shop ID and the entity type
      ' number.
      sSQL = "SELECT * from tdWebshopContent where WebshopID=$1$ and Type=$2$ order by ColumnID,RowID"
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(oItem.lShopID))
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", Sys.Tools.DataTypeFunctions.gsCStr(ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailB2BLogin))

      ' A fresh address object replaces any earlier one on oItem and is loaded before the loop,
      ' because the address tokens 350 to 361 read their values from it.
      oItem.oAddressInfo = New ASPWebShopAddressInfo
      oItem.oAddressInfo.bCreateReadOnly = True
      oItem.oAddressInfo.gReadCustomer(oItem)


      ' The same class attribute text is reused for every cell the loop opens.
      sStyle = " Class=""" & oItem.wfStyleDetailB2BLoginDetail & """ "

      oFast.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("<TD  " & sStyle & " width=""100%"" >" & Sys.Tools.StringFunctions.vbCrLf())
      ' Opening markup of the grid: the loop appends into this first cell and inner table, and the
      ' tags after the loop close them.
      oFast.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & " width=""100%"">" & Sys.Tools.StringFunctions.vbCrLf())

      oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

      ' Example with records at (ColumnID, RowID) (1,1), (1,2), (2,1), all with NewRow set. The
      ' first only opens a <TR>, since lprevCol is still 0. The second closes that row and opens
      ' another. The third is in a new column, so it closes the row, the inner table and the cell,
      ' then opens a new cell with its ColumnTags and a new table before its own <TR>.
      Do While Not oRs.EOF

         ' Text without any $ is translated into the user's language; text holding tokens is kept
         ' as stored, so the tokens stay intact for the replacements below.
         sTextPart = oRs.Fields("Content").sValue
         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$") = 0 Then
            sTextPart = Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sTextPart, oItem.sLanguage)
         End If

         sColumnTags = oRs.Fields("ColumnTags").sValue
         sRowTags = oRs.Fields("RowTags").sValue

         sWhere = "ColumnID=$1$ and RowID=$2$ and Type=6 and WebShopID=$3$"
         sWhere = Sys.Tools.StringFunctions.Replace(sWhere, "$1$", oRs.Fields("ColumnID").sValue)
         sWhere = Sys.Tools.StringFunctions.Replace(sWhere, "$2$", oRs.Fields("RowID").sValue)
         sWhere = Sys.Tools.StringFunctions.Replace(sWhere, "$3$", Sys.Tools.DataTypeFunctions.gsCStr(oItem.lShopID))

         ' lprevCol is 0 only before the first record, so the first record never writes closing
         ' tags here.
         If oRs.Fields("ColumnID").lValue <> lprevCol And lprevCol <> 0 Then
            oFast.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf())
            oFast.bAppend("</TABLE></TD>" & Sys.Tools.StringFunctions.vbCrLf())
            oFast.bAppend("<TD " & sStyle & " " & sWidth & " " & sColumnTags & ">" & Sys.Tools.StringFunctions.vbCrLf())
            oFast.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & " width=""100%"">" & Sys.Tools.StringFunctions.vbCrLf())
         End If

         ' The </TR> is written only when staying in the same column; after a column change the
         ' row was already closed above.
         If oRs.Fields("NewRow").lValue = True Then
            If lprevCol = oRs.Fields("ColumnID").lValue Then
               oFast.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf())
            End If
            oFast.bAppend("<TR " & sRowTags & ">" & Sys.Tools.StringFunctions.vbCrLf())
         End If

         ' Cells are opened only on records with NewColumn set, but every record closes one below,
         ' so well-formed output depends on the stored flags pairing them.
         If oRs.Fields("NewColumn").bValue = True Then
            oFast.bAppend("<TD " & sStyle & " " & sWidth & " " & sColumnTags & ">" & Sys.Tools.StringFunctions.vbCrLf())
         End If

         ' Stored before the token replacement; the next record compares its ColumnID against this
         ' value.
         lprevCol = oRs.Fields("ColumnID").lValue

         ' Tokens $30101$ to $30115$ become text inputs whose size and maxlength equal the last
         ' two digits; for example $30108$ gives size="8" maxlength="8". Each token is checked and
         ' replaced separately, so several can appear in one text.
         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30101 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30101 & "$", msGetInputCode(oItem, 1), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30102 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30102 & "$", msGetInputCode(oItem, 2), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30103 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30103 & "$", msGetInputCode(oItem, 3), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30104 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30104 & "$", msGetInputCode(oItem, 4), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30105 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30105 & "$", msGetInputCode(oItem, 5), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30106 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30106 & "$", msGetInputCode(oItem, 6), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30107 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30107 & "$", msGetInputCode(oItem, 7), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30108 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30108 & "$", msGetInputCode(oItem, 8), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30109 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30109 & "$", msGetInputCode(oItem, 9), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30110 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30110 & "$", msGetInputCode(oItem, 10), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30111 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30111 & "$", msGetInputCode(oItem, 11), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30112 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30112 & "$", msGetInputCode(oItem, 12), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30113 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30113 & "$", msGetInputCode(oItem, 13), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30114 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30114 & "$", msGetInputCode(oItem, 14), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 30115 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 30115 & "$", msGetInputCode(oItem, 15), False)
         End If

         ' Tokens 302 to 307 insert the login button, the error message, the logo, the customer
         ' field, the password field and the password button.
         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 302 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 302 & "$", msGetSubmitButton(oItem), False)
         End If

         ' msGetErrorText clears the message, so a second $303$ in a later record of the same call
         ' renders as empty bold tags.
         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 303 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 303 & "$", msGetErrorText(oItem), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 304 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 304 & "$", msGetLogo(oItem), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 305 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 305 & "$", msGetCustomer(oItem), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 306 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 306 & "$", msGetPWD(oItem), False)
         End If

         If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & 307 & "$", False) > 0 Then
            sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & 307 & "$", msGetPWDButton(oItem), False)
         End If

         ' Each ID from 350 to 361 has its own Case in msGetAddressCode, which returns the
         ' matching address field or button.
         For lID = 350 To 361
            If Sys.Tools.StringFunctions.InStr(1, sTextPart, "$" & lID & "$", False) > 0 Then
               sTextPart = Sys.Tools.StringFunctions.Replace(sTextPart, "$" & lID & "$", msGetAddressCode(oItem, lID), False)
            End If
         Next

         oFast.bAppend(sTextPart & Sys.Tools.StringFunctions.vbCrLf())

         ' Closes a cell for every record, whether or not this record opened one.
         oFast.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf())
         oRs.MoveNext()

      Loop

      ' Runs after the loop whatever the record count, closing the last row, the inner table and
      ' the column cell, then the row opened before the loop.
      oFast.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf())
      oFast.bAppend("</TABLE></TD>" & Sys.Tools.StringFunctions.vbCrLf())

      oFast.bAppend(" </TR>" & Sys.Tools.StringFunctions.vbCrLf())
      msGetLinks = oFast.sString

   End Function

   ''' <summary>
   ''' Every generated input shares the name wfB2BLoginInput, as does the customer field from
   ''' msGetCustomer, so the form posts them under one name in page order.
   ''' </summary>
   Private Shared Function msGetInputCode(oItem As ASPWebShopItem, nSize As Int16) As String

      Dim sInput As String
      sInput = "<INPUT size=""" & nSize & """ maxlength=""" & nSize & """ name=""" & oItem.wfB2BLoginInput & """ ></INPUT>"

      msGetInputCode = sInput

   End Function

   ''' <summary>
   ''' The result of gsGetImageInfo is split on ";", and its first part is the image source. With a
   ''' source, the button is an image input. Otherwise it is a submit button labelled by the shop
   ''' property, or "(Text)" when that property is empty. Both forms carry the name wfB2BLogin.
   ''' </summary>
   Private Shared Function msGetSubmitButton(oItem As ASPWebShopItem) As String

      Dim sSRC As String
      Dim sRetButton As String
      Dim sID As String

      Dim sButton As String = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginButton)

      sSRC = Sys.Tools.StringFunctions.Split(sButton, ";")(0)
      sID = Sys.Tools.StringFunctions.Split(sButton, ";")(1)


      If sSRC <> "" Then
         sRetButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BLogin, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sSRC, False)
      Else

         Dim sValue As String

         sValue = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropB2BLoginText)
         If sValue = "" Then
            sValue = "(Text)"
         End If

         ' The label passes through gsConvertInputValue before going into the value attribute; the
         ' image branch inserts sSRC unchanged.
         sValue = oItem.gsConvertInputValue(sValue)
         sRetButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$""></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BLogin, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sValue, False)

      End If


      msGetSubmitButton = sRetButton

   End Function

   ''' <summary>
   ''' Same image-or-submit choice as msGetSubmitButton, with the get-password image, property and
   ''' name; the submit form also takes its style from ASPWebShopLink.gsGetButtonStyle through the
   ''' $3$ placeholder.
   ''' </summary>
   Private Shared Function msGetPWDButton(oItem As ASPWebShopItem) As String

      Dim sSRC As String
      Dim sRetButton As String
      Dim sID As String

      Dim sButton As String = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetPWD)

      sSRC = Sys.Tools.StringFunctions.Split(sButton, ";")(0)
      sID = Sys.Tools.StringFunctions.Split(sButton, ";")(1)

      If sSRC <> "" Then
         sRetButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BGetPWD, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sSRC, False)
      Else

         Dim sValue As String

         sValue = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropButtonGetLoginPWD)
         If sValue = "" Then
            sValue = "(Text)"
         End If

         sValue = oItem.gsConvertInputValue(sValue)
         sRetButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BGetPWD, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sValue, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfB2BGetPWD), False)

      End If

      msGetPWDButton = sRetButton

   End Function

   ''' <summary>
   ''' For the SMS-shop modulation the message is bold yellow, otherwise just bold. The message on
   ''' oItem is cleared after rendering, so later calls show text only if something sets it again.
   ''' </summary>
   Private Shared Function msGetErrorText(oItem As ASPWebShopItem) As String

      Dim sRetText As String
      Dim oFast As New Sys.Tools.FastString

      If oItem.sModulation = oItem.wfModulationSMSShop Then
         oFast.bAppend("<B>")
         oFast.bAppend("<FONT Color=YELLOW>")
         oFast.bAppend(oItem.sErrMessage)
         oFast.bAppend("</FONT>")
         oFast.bAppend("</B>")
      Else
         oFast.bAppend("<B>" & oItem.sErrMessage & "</B>")
      End If
      sRetText = oFast.sString
      oItem.sErrMessage = ""

      msGetErrorText = sRetText

   End Function

   ''' <summary>
   ''' Logo image for the user's language, produced by oImageRef.
   ''' </summary>
   Private Shared Function msGetLogo(oItem As ASPWebShopItem) As String
      msGetLogo = oItem.oImageRef.gsGetImage(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, oItem.sLanguage)
   End Function
   ''' <summary>
   ''' Customer field limited to 20 characters, sharing its name with the inputs from
   ''' msGetInputCode.
   ''' </summary>
   Private Shared Function msGetCustomer(oItem As ASPWebShopItem) As String
      msGetCustomer = "<INPUT maxlength=""20"" name=""" & oItem.wfB2BLoginInput & """ ></INPUT>"
   End Function

   ''' <summary>
   ''' Maps address token IDs 350 to 361 to form fields prefilled from oItem.oAddressInfo, which
   ''' msGetLinks loads first. Every stored value passes through gsConvertInputValue before it goes
   ''' into the markup. Any other ID yields an empty string.
   ''' </summary>
   Private Shared Function msGetAddressCode(oItem As ASPWebShopItem, lID As Integer) As String

      Dim sText As String
      sText = ""

      Select Case lID

         Case 350

            sText = dorrador.FrontendSystem.AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboAddressTitel", "AddressTitles", , , oItem.gsConvertInputValue(oItem.oAddressInfo.sAddrTitle), True)

         Case 351

            sText = "<INPUT Size=""35"" Name=""txtName1"" ID=""txtName1"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sName1) & """ ></INPUT>"

         Case 352

            sText = "<INPUT Size=""35"" Name=""txtName2"" ID=""txtName2"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sName2) & """ ></INPUT>"

         Case 353

            sText = "<INPUT Size=""35"" Name=""txtStreet"" ID=""txtStreet"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sStreet) & """ ></INPUT>"

         Case 354

            sText = "<INPUT Size=""35"" Name=""txtStreet2"" ID=""txtStreet2"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sStreet2) & """ ></INPUT>"

         Case 355

            ' Without a stored country, the preselected value is the CountryID of the tdCountries
            ' row where Webshopdefault=-1.
            If oItem.oAddressInfo.sCountry <> "" Then
               sText = dorrador.FrontendSystem.AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboCountries", "WebshopCountries", , , oItem.gsConvertInputValue(oItem.oAddressInfo.sCountry), False)
            Else
               sText = dorrador.FrontendSystem.AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboCountries", "WebshopCountries", , , oItem.gsConvertInputValue(Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries", "Webshopdefault=-1")), False)
            End If

         Case 356

            sText = "<INPUT Size=""7"" Name=""txtPostalCode"" ID=""txtPostalCode"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPostalCode) & """ ></INPUT>"

         Case 357

            sText = "<INPUT Size=""23"" Name=""txtCity"" ID=""txtCity"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sCity) & """ ></INPUT>"

         Case 358

            sText = "<INPUT Size=""23"" Name=""txtFax"" ID=""txtFax"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sFaxNr) & """ ></INPUT>"

         Case 359

            sText = "<INPUT Size=""23"" Name=""txtMail"" ID=""txtMail"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sEmail) & """ ></INPUT>"

         Case 360

            ' Token 360 yields the create-read-only button rather than an address field.
            sText = msGetCreateReadOnly(oItem)

         Case 361

            sText = "<INPUT Size=""23"" Name=""txtTel"" ID=""txtTel"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPhoneNr) & """ ></INPUT>"

      End Select

      msGetAddressCode = sText

   End Function

   ''' <summary>
   ''' Password input named wfB2BLoginPWD with no value attribute, so nothing is prefilled.
   ''' </summary>
   Private Shared Function msGetPWD(oItem As ASPWebShopItem) As String
      msGetPWD = "<INPUT type=""Password"" name=""" & oItem.wfB2BLoginPWD & """ ></INPUT>"
   End Function

   ''' <summary>
   ''' Same image-or-submit pattern as msGetPWDButton, using the create-read-only image, text
   ''' property, the name wfB2BCreateReadOnly and its button style.
   ''' </summary>
   Private Shared Function msGetCreateReadOnly(oItem As ASPWebShopItem) As String

      Dim sSRC As String
      Dim sRetButton As String
      Dim sID As String

      Dim sButton As String = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetCreateReadOnly)

      sSRC = Sys.Tools.StringFunctions.Split(sButton, ";")(0)
      sID = Sys.Tools.StringFunctions.Split(sButton, ";")(1)

      If sSRC <> "" Then
         sRetButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BCreateReadOnly, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sSRC, False)
      Else

         Dim sValue As String

         sValue = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropB2BCreateReadOnlyText)
         If sValue = "" Then
            sValue = "(Text)"
         End If

         sValue = oItem.gsConvertInputValue(sValue)
         sRetButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$1$", oItem.wfB2BCreateReadOnly, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$2$", sValue, False)
         sRetButton = Sys.Tools.StringFunctions.Replace(sRetButton, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfB2BCreateReadOnly), False)

      End If

      msGetCreateReadOnly = sRetButton

   End Function

End Class
