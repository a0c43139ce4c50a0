' Renders a webshop's search form as nested HTML tables. gsGetDetail is the only public member: it
' wraps msGetSearchPageDetail, which adds side margins around msGetSearchPage, which in turn wraps
' msGetLinks. msGetLinks reads the shop's search-page rows from tdWebshopContent in ColumnID,
' RowID order and lays them out in rows and columns. It swaps "$...$" placeholders in each row's
' content for form controls built by the small msGet* helpers. The controls take their names from
' properties of the ASPWebShopItem, and all markup is collected in FastString buffers and returned
' as strings.
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

'
' Webshop-Modul - Search
'

Public Class ASPWebShopSearch

    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String

    Dim sBuiltFast As New FastString

        sBuiltFast.bAppend ("<TR>")
        ' The outer cell takes the search-page background class; everything the search page
        ' renders sits inside this one cell.
        sBuiltFast.bAppend ("<TD Class=""" & oItem.wfStyleDetailSearchPageBackground & """ width=""100%"">")

        sBuiltFast.bAppend (msGetSearchPageDetail(oItem))

        sBuiltFast.bAppend ("</TD>")
        sBuiltFast.bAppend ("</TR>")

        gsGetDetail = sBuiltFast.sString

    End Function

    Private Shared Function msGetSearchPageDetail(ByVal oItem As ASPWebShopItem) As String
    Dim sBuildFast As New FastString

        sBuildFast.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & vbCrLf())

        sBuildFast.bAppend("<TR>" & vbCrLf())
        ' The three cells of 2%, 96% and 2% form side margins, and only the middle one holds the
        ' search content.
        sBuildFast.bAppend("<TD Class=""" & oItem.wfStyleDetailSearchPageDetail & """ width=""2%"">" & vbCrLf())
        sBuildFast.bAppend("</TD>" & vbCrLf())
        sBuildFast.bAppend("<TD  Class=""" & oItem.wfStyleDetailSearchPageDetail & """  width=""96%"">" & vbCrLf())
        sBuildFast.bAppend("<TABLE width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf())


        ' msGetSearchPage returns a complete <TR> row, which is why it goes directly into this
        ' inner table.
        sBuildFast.bAppend(msGetSearchPage(oItem) & vbCrLf())

        sBuildFast.bAppend("</TABLE>" & vbCrLf())
        sBuildFast.bAppend("</TD>" & vbCrLf())
        sBuildFast.bAppend("<TD  Class=""" & oItem.wfStyleDetailSearchPageDetail & """  width=""2%"">" & vbCrLf())
        sBuildFast.bAppend("</TD>" & vbCrLf())
        sBuildFast.bAppend("</TR>" & vbCrLf())
        ' The last row spans all three columns at height 100% to take up the remaining height of
        ' the table.
        sBuildFast.bAppend("<TR> " & vbCrLf())
        sBuildFast.bAppend("<TD colspan=""3"" height=""100%"">" & vbCrLf())
        sBuildFast.bAppend("</TD>" & vbCrLf())
        sBuildFast.bAppend("</TR>" & vbCrLf())

        sBuildFast.bAppend("</TABLE>" & vbCrLf())

        msGetSearchPageDetail = sBuildFast.sString

    End Function

    '******************************************************************************
    'Get Searchpage Design from Datenbase
    '******************************************************************************
    Private Shared Function msGetSearchPage(ByVal oItem As ASPWebShopItem) As String

    Dim sBuildFast As New FastString
    Dim sModul As String = ""

        sBuildFast.bAppend("<TR>")
        sBuildFast.bAppend("<TD width=""100%"">")
        sBuildFast.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"" " & sModul & " >" & vbCrLf())

        ' msGetLinks also returns a complete row, so it is placed straight inside this table.
        sBuildFast.bAppend(msGetLinks(oItem) & vbCrLf())

        sBuildFast.bAppend("</TABLE>" & vbCrLf())
        sBuildFast.bAppend("</TD>")
        sBuildFast.bAppend("</TR>")

        msGetSearchPage = sBuildFast.sString

    End Function

    '******************************************************************************
    'Get Searchpage Links from Datenbase
    '******************************************************************************
    Private Shared Function msGetLinks(ByVal oItem As ASPWebShopItem) As String

    Dim sBuildFast As New FastString
    Dim sSql As String
    Dim rs As Recordset
    Dim sStyleTD As String
    Dim sStyleTable As String
    Dim sStyleTR As String
    Dim sContent As String
    Dim nLastColumn As Integer
    Dim rsAttributes As Recordset

        ' Rows arrive ordered by ColumnID, then RowID; the layout loop below depends on this to
        ' close each column once, when the ColumnID changes.
        sSql = "SELECT * from tdWebshopContent where WebshopID=$1$ and Type=$2$ " & _
               "order by ColumnID,RowID"
        sSql = Replace(sSql, "$1$", gsCStr(oItem.lShopID), True)
        sSql = Replace(sSql, "$2$", gsCStr(wfEnumEntityType.wfEntityTypeSearchPage), True)

        ' Every generated cell uses the search-page detail class; column cells also get the row's
        ' ColumnTags.
        sStyleTD = " Class=""" & oItem.wfStyleDetailSearchPageDetail & """ "

        '-Build SearchPageHeader
        sBuildFast.bAppend("<TR>" & vbCrLf())
            sBuildFast.bAppend("<TD  " & sStyleTD & " width=""100%"" >" & vbCrLf())

            ' This table stays open until a column change or the end of the loop closes it.
            sBuildFast.bAppend("<TABLE Border=""0"" width=""100%"">" & vbCrLf())

        '-Build SearchPage
        With oItem
            rs = grsGetDBRecordsetDirect(.oClientInfo, sSql)
            Do While Not rs.EOF
            Dim sStyleFormat As String

                sContent = rs.Fields("Content").sValue
                ' Content containing any '$' is left untranslated, so placeholders reach the
                ' replacements below unchanged; plain text beside a placeholder in the same row is
                ' not translated either.
                If InStr(1, sContent, "$", True) = 0 Then
                    sContent = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sContent, oItem.sLanguage)
                End If

                ' ColumnTags and RowTags are raw attribute text inserted as they are into the <TD>
                ' and <TR> tags.
                sStyleTable = rs.Fields("ColumnTags").sValue
                sStyleTR = rs.Fields("RowTags").sValue

                sStyleFormat = "ColumnID=$1$ and RowID=$2$ and Type=" & wfEnumEntityType.wfEntityTypeButton & " and WebShopID=$3$"
                sStyleFormat = Replace(sStyleFormat, "$1$", rs.Fields("ColumnID").sValue, True)
                sStyleFormat = Replace(sStyleFormat, "$2$", rs.Fields("RowID").sValue, True)
                sStyleFormat = Replace(sStyleFormat, "$3$", gsCStr(oItem.lShopID), True)

                '- algemeiner Rest, neue Spalten und Zeile
                If (nLastColumn <> rs.Fields("ColumnID").lValue) And (nLastColumn <> 0) Then
                    sBuildFast.bAppend("</TR>" & vbCrLf())
                    sBuildFast.bAppend("</TABLE></TD>" & vbCrLf())
                    sBuildFast.bAppend("<TD " & sStyleTD & "  " & sStyleTable & ">" & vbCrLf())
                    sBuildFast.bAppend("<TABLE Border=""0"" width=""100%"">" & vbCrLf())
                End If

                '- Spezielle Zeile
                If rs.Fields("NewRow").lValue = -1 Then
                    If nLastColumn = rs.Fields("ColumnID").lValue Then
                        sBuildFast.bAppend("</TR>" & vbCrLf())
                    End If
                    sBuildFast.bAppend("<TR " & sStyleTR & ">" & vbCrLf())
                End If

                '-Wenn eine neue Coluem aufgemacht wird Formatierung Anpassen
                If rs.Fields("NewColumn").lValue = -1 Then
                    sBuildFast.bAppend("<TD " & sStyleTD & "  " & sStyleTable & ">" & vbCrLf())
                End If

                ' Stored after the checks above, so the next row compares against this row's
                ' column.
                nLastColumn = rs.Fields("ColumnID").lValue

                'Webshop specific function available?
                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchButton & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchButton & "$", _
                                       msGetSubmitButton(oItem), True)

                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchInput & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchInput & "$", _
                                       msGetInputCode(oItem, 20), True)
                End If

                ' The Default tag renders the subgroup checkbox already checked; the plain tag
                ' renders it unchecked with the same field name.
                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchSubGroupsDefault & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchSubGroupsDefault & "$", _
                                       msGetSubGroups(oItem, True), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchSubGroups & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchSubGroups & "$", _
                                       msGetSubGroups(oItem, False), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchOrderNumber & "$", True) > 0 Then
                    ' Direct fields are text inputs named with the direct-field prefix plus the
                    ' column name, here ProductNumber.
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchOrderNumber & "$", _
                                     msGetDirectField(oItem, 20, "ProductNumber"), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchCatalog & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchCatalog & "$", _
                                     msGetDirectField(oItem, 20, "ProductCatalogs"), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchCatalogList & "$", True) > 0 Then
                    ' The List tags render a data combo for the same source instead of a text
                    ' input.
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchCatalogList & "$", _
                                       msGetDirectFieldList(oItem, "ProductCatalogs"), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchManufacturer & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchManufacturer & "$", _
                                       msGetDirectField(oItem, 20, "Manufacturers"), True)
                End If

                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchManufacturerList & "$", True) > 0 Then
                    sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchManufacturerList & "$", _
                                       msGetDirectFieldList(oItem, "Manufacturers"), True)
                End If

                'Search after attributes
                If InStr(1, sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchAttribute & ":", True) > 0 Then
                    rsAttributes = grsGetDBRecordsetDirect(oItem.oClientInfo, "SELECT tdAttributes.AttributeName,AttributeType FROM tdAttributeTargets " & _
                                                                     "inner join tdAttributes on " & _
                                                                     "tdAttributes.AttributeName=tdAttributeTargets.AttributeName " & _
                                                                     "WHERE AttributeEntity = 2000")
                    Do While Not rsAttributes.EOF
                        ' The attribute type picks the control: a checkbox for bool, a combo of
                        ' the attribute's list values for list, and a 20-character text input for
                        ' any other type. All three field names have "Attribute_" before the
                        ' attribute name.
                        Select Case rsAttributes.Item("AttributeType").lValue
                            Case ASPWebShopAttrib.wfEnumAttributeTypes.wfTypeBool
                                sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchAttribute & ":" & rsAttributes.Fields("AttributeName").sValue & ":$", _
                                                    msGetDirectFieldCheckbox(oItem, "Attribute_" & rsAttributes.Item("AttributeName").sValue), True)
                            Case ASPWebShopAttrib.wfEnumAttributeTypes.wfTypeList
                                sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchAttribute & ":" & rsAttributes.Fields("AttributeName").sValue & ":$", _
                                                    msGetDirectFieldListCombo(oItem, rsAttributes.Item("AttributeName").sValue), True)
                            Case Else
                                sContent = Replace(sContent, "$" & wfWebShopIdentificationCode.wfStandardTagSearchAttribute & ":" & rsAttributes.Fields("AttributeName").sValue & ":$", _
                                                    msGetDirectField(oItem, 20, "Attribute_" & rsAttributes.Item("AttributeName").sValue), True)
                        End Select
                        rsAttributes.MoveNext()
                    Loop
                End If

                ' The content follows any <TR> or <TD> opened above, and each row ends by closing
                ' a cell.
                sBuildFast.bAppend(sContent & vbCrLf())

                sBuildFast.bAppend("</TD>" & vbCrLf())
                rs.MoveNext()
            Loop

        End With

            ' In this order, closes the last open row, the inner table with its cell, and the
            ' header row opened before the loop.
            sBuildFast.bAppend("</TR>" & vbCrLf())
        sBuildFast.bAppend("</TABLE></TD>" & vbCrLf())
        sBuildFast.bAppend(" </TR>" & vbCrLf())

        msGetLinks = sBuildFast.sString

    End Function

    Private Shared Function msGetInputCode(ByVal oItem As ASPWebShopItem, ByVal nSize As Short) As String

    Dim sInput As String

        ' Size and maxlength are both nSize, and the field name comes from the item.
        sInput = "<INPUT size=""" & nSize & """ maxlength=""" & nSize & """ name=""" & oItem.wftxtSearchPage & """ ></INPUT>"
        msGetInputCode = sInput

    End Function

    Private Shared Function msGetDirectField(ByVal oItem As ASPWebShopItem, ByVal nSize As Short, _
                                             ByVal sDirectField As String) As String

    Dim sInput As String

        ' The name is the direct-field prefix followed directly by sDirectField, with no
        ' separator, so each submitted name carries the searched field.
        sInput = "<INPUT size=""" & nSize & """ maxlength=""" & nSize & """ name=""" & oItem.wftxtSearchDirect & sDirectField & """ ></INPUT>"
        msGetDirectField = sInput

    End Function

    Private Shared Function msGetDirectFieldCheckbox(ByVal oItem As ASPWebShopItem, ByVal sDirectField As String) As String

    Dim sInput As String

        ' id and name are identical: the checkbox prefix plus the field name.
        sInput = "<INPUT type=""checkbox"" id=""" & oItem.wfchkSearchDirect & sDirectField & """ name=""" & oItem.wfchkSearchDirect & sDirectField & """ ></INPUT>"
        msGetDirectFieldCheckbox = sInput

    End Function

    Private Shared Function msGetDirectFieldList(ByVal oItem As ASPWebShopItem, ByVal sCombo As String) As String

    Dim sList As String

        ' The combo is named with the combo prefix plus sCombo and filled from the data source
        ' sCombo; its last argument is the translated text "<Alle>".
        sList = AspCombo.gsWriteDataCombo(oItem.oClientInfo, _
                    oItem.wfcboSearchDirect & sCombo, _
                    sCombo, _
                    "", _
                    "", _
                    "", _
                    True, _
                    Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "<Alle>", oItem.sLanguage))

        msGetDirectFieldList = sList

    End Function


    Private Shared Function msGetDirectFieldListCombo(ByVal oItem As ASPWebShopItem, ByVal sAttribute As String) As String

        Dim oRs As Recordset
        Dim sListName As String = ""
        Dim sListText As String = ""
        Dim sList As String

        oRs = grsGetDBRecordset(oItem.oClientInfo, "ListValue", "tdAttributesLists", _
                                  "AttributeName=" & gsStr2Sql(sAttribute), nDataSource:=wfEnumDataSources.wfDataSourceData)

        Do While Not oRs.EOF
            ' Both strings start with ';'. With values A and B, the names become ";A;B" and the
            ' texts ";" plus the two translations, so each list begins with an empty item. With no
            ' values, both stay empty.
            sListName &= ";" & oRs.Fields("ListValue").sValue
            sListText &= ";" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, oRs.Fields("ListValue").sValue, oItem.sLanguage)

            oRs.MoveNext()
            Loop

            ' Stored values serve as item names and their translations as shown texts, both split
            ' on ';'.
            sList = AspCombo.gsWriteListCombo(oItem.oClientInfo, oItem.wfcboSearchDirect & "Attribute_" & sAttribute, sListName, sListText, sDelimiter:=";")
            msGetDirectFieldListCombo = sList

    End Function


    Private Shared Function msGetSubGroups(ByVal oItem As ASPWebShopItem, ByVal bDefault As Boolean) As String
    Dim sDefault As String = ""

        If bDefault Then sDefault = " Checked "

        msGetSubGroups = "<INPUT type=""Checkbox""  " & sDefault & " name=""" & oItem.wfchkSearchPageSubgroups & """></INPUT>"

    End Function

    Private Shared Function msGetSubmitButton(ByVal oItem As ASPWebShopItem) As String

    Dim sSubmit As String
    Dim sPicture As String
    Dim sMessage As String
    Dim sImage As String

        ' gsGetImageInfo is read as "picture;message". Indexing element 1 needs at least one ';'
        ' in the result, or the Split index throws.
        sImage = oItem.oImageRef.gsGetImageInfo(oItem, wfEnumImageType.wfImageTypeSearchPageButton, False, "")

        sPicture = Split(sImage, ";")(0)
        sMessage = Split(sImage, ";")(1)

        ' With a picture the button is an image input; otherwise it is a submit button labelled
        ' from the shop's search-page property.
        If sPicture <> "" Then
            sSubmit = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sSubmit = Replace(sSubmit, "$1$", oItem.wfSearchPage, True)
            sSubmit = Replace(sSubmit, "$2$", sPicture, True)
        Else

            sMessage = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfPropSearchPage)
            ' If the property is unset, the label falls back to the literal "(Text)" before it is
            ' converted for the value attribute.
            If sMessage = "" Then sMessage = "(Text)"
            sMessage = oItem.gsConvertInputValue(sMessage)

            sSubmit = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sSubmit = Replace(sSubmit, "$1$", oItem.wfSearchPage, True)
            sSubmit = Replace(sSubmit, "$2$", sMessage, True)
            ' The button style is looked up for the same wfSearchPage name that the image variant
            ' uses.
            sSubmit = Replace(sSubmit, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfSearchPage), True)
        End If


        msGetSubmitButton = sSubmit

    End Function


    Private Function msGetErrorText(ByVal oItem As ASPWebShopItem) As String

    Dim sMsg As String

        sMsg = "<B>" & oItem.sErrMessage & "</B>"
        ' The message is cleared once it is read, so each error is rendered only once.
        oItem.sErrMessage = ""

        msGetErrorText = sMsg

    End Function


End Class
