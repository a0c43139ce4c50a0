' Handles three web shop jobs: copying a template's files into an upload folder for the current
' database, storing and reading product list and detail display settings as bit flags, and
' managing a shop's add-ins. For copying, gbCopyTemplateFiles builds the source and target paths
' and creates the target folders, then mCopyImages copies the files. gbSaveConfig and gsGetConfig
' use the same bit layout (1 documents, 2 availability, 4 complete), so a saved dialog reads back
' unchanged. The add-in methods read and write the tdWebShopAddIns and tsWebShopAddIn tables,
' build a link for one add-in, or choose the shop item's action from posted form parameters.
Imports System.Web
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class ASPShopTemplate

    Public Function gbCopyTemplateFiles(ByVal oClientInfo As ClientInfo, ByVal lShopID As Integer, _
                                 ByVal sTemplateName As String, ByVal sRoot As String, _
                                 ByVal oRequest As HttpRequest) As Boolean

        Dim oShop As ASPWebShopItem = Nothing
        Dim sDatabase As String = ""
        Dim sSource As String = ""
        Dim sTarget As String = ""
        Dim asTMP As String()
        Dim sRoot2 As String = ""
        Try
            sRoot2 = oClientInfo.sWebPageRoot
            oShop = New ASPWebShopItem
            oShop.lShopID = lShopID
            oShop.oClientInfo = oClientInfo

            ' The current database name, after StringFunctions.gsEncryptString, names the
            ' per-database folder under CustomUpload, which keeps each database's shop files
            ' apart.
            sDatabase = oShop.oClientInfo.oClientProperties.sCurrentDatabase(False)
            sDatabase = StringFunctions.gsEncryptString(sDatabase)
            ' The template folder is the second-to-last "/" segment of the template name, so
            ' "a/Classic/b" picks "Classic". A name with fewer than two segments fails the index,
            ' and the catch below rethrows it as wfAppException.
            asTMP = StringFunctions.Split(sTemplateName, "/")
            sSource = oRequest.MapPath(sRoot2 & "\Template\WebShop\$1\")
            sSource = StringFunctions.Replace(sSource, "$1", asTMP(BasicFunctions.UBound(asTMP) - 1), True)
            sTarget = sRoot2 & "\CustomUpload"
            sTarget = oRequest.MapPath(sTarget)
            ' Each level (CustomUpload, database folder, WebShop) is created in its own step, so
            ' the whole nested target exists before any file is copied into it.
            FileObjects.FileSystem.gbCreateFolder(sTarget)
            sTarget = sTarget & "\" & sDatabase
            FileObjects.FileSystem.gbCreateFolder(sTarget)
            sTarget = sTarget & "\WebShop"
            FileObjects.FileSystem.gbCreateFolder(sTarget)
            mCopyImages(oShop, sSource, sTarget)
            gbCopyTemplateFiles = True
        Catch ex As Exception
            ' Logs both paths before rethrowing, so the log shows which folders were involved even
            ' though the caller only gets the message text.
            oShop.oClientInfo.LogSysEvent("Sourcepath:" & sSource & " - TargetPath:" & sTarget)
            gbCopyTemplateFiles = False
            Throw New wfAppException("Fehler beim kopieren der Dateien:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Copies every file in the source folder into the target folder, except the template's own
    ''' descriptor XML, which is named after the source folder.
    ''' </summary>
    Private Sub mCopyImages(ByVal oShopItem As ASPWebShopItem, ByVal sSource As String, ByVal sTarget As String)

        Dim oFile As File = Nothing

        Try

            ' The trailing backslash is trimmed first so the last segment is the folder name. For
            ' example, "...\WebShop\Classic\" gives "Classic", and the loop then skips
            ' "Classic.xml" in any letter case.
            Dim asTMP() As String = StringFunctions.Split(sSource.TrimEnd("\"c), "\")
            Dim sTemplate As String = asTMP(BasicFunctions.UBound(asTMP))

            Dim oSource As Folder
            oSource = FileObjects.FileSystem.GetFolder(sSource)
            For Each oFile In oSource.Files
                If StringFunctions.UCase(oFile.Name) <> StringFunctions.UCase(sTemplate & ".xml") Then
                    Try
                        ' An existing target file is deleted first, and errors are ignored so that
                        ' a missing file doesn't stop the copy. The copy below also overwrites.
                        FileObjects.FileSystem.DeleteFile(sTarget & "\" & oFile.Name, True)
                    Catch
                    End Try
                    oFile.Copy(sTarget & "\" & oFile.Name, True)
                End If
            Next

        Catch
            Dim sFileName As String = ""
            ' oFile still holds the file reached when the error came, so the log names that file.
            ' It stays empty if the error came before the loop started.
            If Not oFile Is Nothing Then sFileName = oFile.Name
            oShopItem.oClientInfo.LogSysEvent("Fehler bei Datei kopieren:" & sTarget & "\" & sFileName)
            ' Rethrows the original exception so gbCopyTemplateFiles can wrap it.
            Throw
        End Try

    End Sub

End Class

Public Class ASPTransfer

    ''' <summary>
    ''' Turns the dialog checkboxes into two flag sums, ProductList and ProductDetail, and saves the
    ''' ERP item settings for the current division.
    ''' </summary>
    Public Function gbSaveConfig(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Boolean

        ' A missing node (.text on Nothing) or non-numeric text jumps to the handler and returns
        ' False. Properties saved before that point stay saved.
        On Error GoTo lErrorHandler
        Dim oChildNode As XmlNode
        Dim lValue As Integer
        Dim oDlgParams As XmlNode = oXML.selectSingleNode("//Call/Params/DlgParams")
        Dim lNr As Integer

        lValue = 0
        lNr = 1
        oChildNode = oDlgParams.selectSingleNode("chkProductDocumentsList")
        ' Checkbox text is "-1" for checked or "0", and late binding turns it into a number times
        ' the weight 1, 2 or 4. With documents and complete checked the sum is -1 + 0 + -4 = -5,
        ' and the negation gives 5, which is bits 1 and 4.
        lValue = lValue + oChildNode.text * lNr
        lNr = CInt(lNr + lNr)
        oChildNode = oDlgParams.selectSingleNode("chkProductAvailabilityList")
        lValue = lValue + oChildNode.text * lNr
        lNr = CInt(lNr + lNr)
        oChildNode = oDlgParams.selectSingleNode("chkProductCompleteList")
        lValue = lValue + oChildNode.text * lNr
        lValue = lValue * -1
        ' The product flags are saved with 0 in both trailing arguments, while the ERP settings
        ' below pass the division number.
        Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ProductList", lValue, 0, 0)

        lValue = 0
        lNr = 1
        oChildNode = oDlgParams.selectSingleNode("chkProductDocumentsDetail")
        lValue = lValue + oChildNode.text * lNr
        lNr = CInt(lNr + lNr)
        oChildNode = oDlgParams.selectSingleNode("chkProductAvailabilityDetail")
        lValue = lValue + oChildNode.text * lNr
        lNr = CInt(lNr + lNr)
        oChildNode = oDlgParams.selectSingleNode("chkProductCompleteDetail")
        lValue = lValue + oChildNode.text * lNr
        lValue = lValue * -1
        Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ProductDetail", lValue, 0, 0)

        'Set general property for webtransfer item insertion
        oChildNode = oDlgParams.selectSingleNode("chkERPItemsAutomatic")
        If Not oChildNode Is Nothing Then
            ' Only the value -1 counts as automatic. Any other value, or a missing node, stores 0.
            If oChildNode.text = -1 Then    'ERP Items insert automatical
                Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ERPItemsAutomatic", -1, oClientInfo.oClientProperties.lDivisionNr, 0)
            Else
                Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ERPItemsAutomatic", 0, oClientInfo.oClientProperties.lDivisionNr, 0)
            End If
        Else
            Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ERPItemsAutomatic", 0, oClientInfo.oClientProperties.lDivisionNr, 0)
        End If

        oChildNode = oDlgParams.selectSingleNode("cboERPItemsInterval")
        If Not oChildNode Is Nothing Then
            ' A missing interval node stores 1. Non-numeric text makes CInt fail and jumps to the
            ' error handler.
            Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ERPItemsInterval", CInt(oChildNode.text), oClientInfo.oClientProperties.lDivisionNr, 0)
        Else
            Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "ERPItemsInterval", 1, oClientInfo.oClientProperties.lDivisionNr, 0)
        End If

        'ok
        Return True

lErrorHandler:
        'Fehler raus
        Return False

    End Function

    ''' <summary>
    ''' Builds the dialog XML with $n$ placeholders, then fills each one from the stored flags. List
    ''' and detail values alternate in the placeholder numbers: $1/$3/$5 come from ProductList and
    ''' $2/$4/$6 from ProductDetail.
    ''' </summary>
    Public Function gsGetConfig(ByVal oClientInfo As ClientInfo) As String

        Dim bValue As Boolean
        Dim lValue As Integer

        gsGetConfig = "<DlgParams>"
        gsGetConfig = gsGetConfig & "<ProductDocumentsList>$1$</ProductDocumentsList>"
        gsGetConfig = gsGetConfig & "<ProductDocumentsDetail>$2$</ProductDocumentsDetail>"
        gsGetConfig = gsGetConfig & "<ProductAvailabilityList>$3$</ProductAvailabilityList>"
        gsGetConfig = gsGetConfig & "<ProductAvailabilityDetail>$4$</ProductAvailabilityDetail>"
        gsGetConfig = gsGetConfig & "<ProductCompleteList>$5$</ProductCompleteList>"
        gsGetConfig = gsGetConfig & "<ProductCompleteDetail>$6$</ProductCompleteDetail>"
        gsGetConfig = gsGetConfig & "<ERPItemsAutomatic>$7$</ERPItemsAutomatic>"
        gsGetConfig = gsGetConfig & "<ERPItemsInterval>$8$</ERPItemsInterval>"
        gsGetConfig = gsGetConfig & "</DlgParams>"

        lValue = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ProductList", 0, 0, 0)
        bValue = CBool(lValue And 1)
        ' CShort(True) is -1, so each flag comes out as "-1" or "0". That is the same text
        ' gbSaveConfig expects, so the round trip keeps each checkbox state.
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$1$", DataTypeFunctions.gsCStr(CShort(bValue)), True)
        bValue = CBool(lValue And 2)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$3$", DataTypeFunctions.gsCStr(CShort(bValue)), True)
        bValue = CBool(lValue And 4)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$5$", DataTypeFunctions.gsCStr(CShort(bValue)), True)

        lValue = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ProductDetail", 0, 0, 0)
        bValue = CBool(lValue And 1)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$2$", DataTypeFunctions.gsCStr(CShort(bValue)), True)
        bValue = CBool(lValue And 2)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$4$", DataTypeFunctions.gsCStr(CShort(bValue)), True)
        bValue = CBool(lValue And 4)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$6$", DataTypeFunctions.gsCStr(CShort(bValue)), True)

        lValue = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ERPItemsAutomatic", 0, oClientInfo.oClientProperties.lDivisionNr, 0)
        ' The ERP values are inserted as stored, with no bit decoding.
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$7$", DataTypeFunctions.gsCStr(lValue), True)

        lValue = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "ERPItemsInterval", 0, oClientInfo.oClientProperties.lDivisionNr, 0)
        gsGetConfig = StringFunctions.Replace(gsGetConfig, "$8$", DataTypeFunctions.gsCStr(lValue), True)

    End Function

End Class

Public Class ASPWebShopAddIns

    Public Shared Sub gDeleteAddIns(ByVal oItem As ASPWebShopItem)
        ' Removes every add-in row of this shop, for example before the add-ins are added again
        ' one by one.
        DataMethods2.glDBDelete(oItem.oClientInfo, "tdWebShopAddIns", "WebShopID=" & oItem.lShopID)
    End Sub

    ''' <summary>
    ''' Adds one add-in row to the shop and copies its description from tsWebShopAddIn. Any error
    ''' returns False.
    ''' </summary>
    Public Shared Function gbAdd(ByVal oItem As ASPWebShopItem, ByVal lAddInID As Integer) As Boolean

        On Error GoTo lErrorHandler
        Dim sName As String
        Dim sSQL As String

        'assign AddIn name
        sName = DataMethods.gsGetDBValue(oItem.oClientInfo, "AddInDescription", "tsWebShopAddIn", "AddInID=" & lAddInID & "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        'create SQL statement
        sSQL = "INSERT tdWebShopAddIns(WebShopID, AddInID, AddInDescription) " _
                         & "Values($1,'$2','$3')"
        ' $3 is replaced last, so placeholder-like text inside the description is never rescanned.
        ' Single quotes in the description are doubled to keep the SQL literal intact.
        sSQL = StringFunctions.Replace(sSQL, "$1", CStr(oItem.lShopID), True)
        sSQL = StringFunctions.Replace(sSQL, "$2", CStr(lAddInID), True)
        sSQL = StringFunctions.Replace(sSQL, "$3", Replace(sName, "'", "''"), True)
        'insert data
        DataMethods2.glDBExecute(oItem.oClientInfo, sSQL)

        'OK
        Return True

lErrorHandler:
        Return False

    End Function

    ''' <summary>
    ''' Returns the shop's add-in IDs, not their names, joined by semicolons, for example "3;8;12".
    ''' It returns an empty string when the shop has none.
    ''' </summary>
    Public Shared Function gsGetAddInNames(ByVal oItem As ASPWebShopItem) As String

        Dim rsData As Recordset
        gsGetAddInNames = ""
        rsData = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "AddInID", "tdWebShopAddIns", _
                                                    "WebShopID=" & oItem.lShopID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        While Not rsData.EOF
            If gsGetAddInNames <> "" Then gsGetAddInNames = gsGetAddInNames & ";"
            gsGetAddInNames = gsGetAddInNames & rsData.Fields("AddInID").sValue
            rsData.MoveNext()
        End While
        rsData = Nothing

    End Function

    Public Shared Function gsGetAddInLink(ByVal oItem As ASPWebShopItem, ByVal lAddIn As Integer) As String
        ' Same as the three-argument overload, with no font class.
        Return gsGetAddInLink(oItem, lAddIn, "")
    End Function

    Public Shared Function gsGetAddInLink(ByVal oItem As ASPWebShopItem, ByVal lAddIn As Integer, ByVal sClassInfoFont As String) As String

        Dim sURL As String
        Dim sImageURL As String
        Dim sAltText As String
        Dim sLink As String
        Dim sTMP As String

        ' Image info comes back as "url;alt", and the image type is etiAddin offset by the add-in
        ' ID. The text must contain a semicolon for index 1 to exist.
        sTMP = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.etiAddin + lAddIn, False, oItem.sLanguage)
        sImageURL = StringFunctions.Split(sTMP, ";")(0)
        sAltText = StringFunctions.Split(sTMP, ";")(1)

        ' An image URL gives an image link. Otherwise the add-in description becomes a text link,
        ' with "(Text)" used when the description is empty, translated into the item's language.
        If sImageURL <> "" Then
            sLink = ASPWebShopLink.sGetImageLink(oItem, DataTypeFunctions.gsCStr(lAddIn), oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionAddin, sImageURL, sAltText, "")
        Else
            sURL = DataMethods.gsGetDBValue(oItem.oClientInfo, "AddInDescription", "tsWebShopAddIn", "AddInID=" & lAddIn, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sURL = "" Then sURL = "(Text)"
            sURL = Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sURL, oItem.sLanguage)
            sLink = ASPWebShopLink.gsGetLink(oItem, sURL, DataTypeFunctions.gsCStr(lAddIn), oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionAddin, sClassInfoFont)
        End If

        'OK
        Return sLink

    End Function

    ''' <summary>
    ''' Picks the shop item's action from the first add-in action whose button appears among the
    ''' posted form parameters. It sets the type, clears the cart action and puts the add-in ID in
    ''' sParam.
    ''' </summary>
    Public Shared Function gbSetAddDefaultInAction(ByVal oItem As ASPWebShopItem) As Boolean

        Dim rsData As Recordset
        Dim oFormParam As ASPWebShopFormParam

        'get form/menu item for actionbutton
        rsData = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "aa.AddInID,ActionButton,ActionButtonVariable,ShowB2B,IsPayment", "tsWebShopAddInAction as aa inner join tsWebShopAddIn as a on a.AddinID = aa.AddInID", _
                                               "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' Looking up a missing key in colFormParameter raises an error, and Resume Next continues
        ' past it, so a row with no exact match simply falls through.
        On Error Resume Next
        While Not rsData.EOF
            ' When ActionButtonVariable is 0 the button key must match exactly. Otherwise any
            ' parameter key that starts with it matches, so "cmdPay" also matches "cmdPay_3".
            If rsData.Fields("ActionButtonVariable").lValue = 0 Then
                oFormParam = CType(oItem.colFormParameter.Item(rsData.Fields("ActionButton").sValue), ASPWebShopFormParam)
                If Not oFormParam Is Nothing Then
                    ' The type is chosen in priority order: ShowB2B means add-in, then IsPayment
                    ' means shopping cart, then add-in 8 means form, and anything else means
                    ' add-in.
                    If rsData.Fields("ShowB2B").bValue Then
                        oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin
                    Else
                        If rsData.Fields("IsPayment").bValue Then
                            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                        Else
                            If rsData.Fields("AddInID").lValue = 8 Then
                                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionForm
                            Else
                                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin
                            End If
                        End If
                    End If
                    oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
                    oItem.sParam = rsData.Fields("AddInID").sValue
                    'action assigned
                    gbSetAddDefaultInAction = True
                    ' The first matching row wins. Rows come in recordset order because no sort is
                    ' given.
                    Exit While
                End If
                ' Reset so that a failed lookup in the next row, which leaves the variable
                ' unchanged under Resume Next, can't reuse this row's match.
                oFormParam = Nothing
            Else
                For Each oFormParam In oItem.colFormParameter
                    ' The prefix length comes from the button name, so an empty ActionButton would
                    ' match every key.
                    If StringFunctions.Left(oFormParam.sKey, StringFunctions.Len(rsData.Fields("ActionButton").sValue)) = rsData.Fields("ActionButton").sValue Then
                        If rsData.Fields("ShowB2B").bValue Then
                            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin
                        Else
                            If rsData.Fields("IsPayment").bValue Then
                                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                            Else
                                If rsData.Fields("AddInID").lValue = 8 Then
                                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionForm
                                Else
                                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin
                                End If
                            End If
                        End If
                        oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
                        oItem.sParam = rsData.Fields("AddInID").sValue
                        'action assigned
                        gbSetAddDefaultInAction = True
                        Exit While
                    End If
                Next
                oFormParam = Nothing
            End If
            rsData.MoveNext()
        End While
        gbSetAddDefaultInAction = True

    End Function

End Class
