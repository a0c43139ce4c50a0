' Imports products from a supplier when an event fires. OnBefore reads a semicolon-separated list
' of product numbers and the calling supplier's number from the event object, then resolves the
' supplier and its currency. For each number it asks the supplier link for the product XML and
' hands that XML to mbImportProduct. mbImportProduct inserts or updates the tdProducts row matched
' by ProductERPID, then in fixed order ensures units and the product group exist, upserts
' descriptions per language, sets the main supplier, replaces that supplier's price and discount
' rows and raises an after event. The first failing step stops the chain, and rows already written
' stay in place.
Imports wfSysMain = dorrador.Sys.Main
Imports wfSysData = dorrador.Sys.Data
Imports wfSysTools = dorrador.Sys.Tools
Imports wfSysXml = dorrador.Sys.Xml

''' <summary>
''' Event handler registered through ISysEvents2, in which only OnBefore does any work; it never
''' sets bCancel, so the result is reported only through sMsg and the system log.
''' </summary>
Public Class TransferProducts
    Implements wfSysMain.ISysEvents2

    Public Sub OnAfter(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements wfSysMain.ISysEvents2.OnAfter

    End Sub
    ''' <summary>
    ''' oParam must be a DynamicObject carrying Params (product numbers separated by ';') and
    ''' CallerNumber (the supplier number); any other type makes CType throw. sMsg becomes "OK" only
    ''' after every product is imported. On the first failure sMsg holds the error text and the loop
    ''' stops, so products earlier in the list remain imported. When the supplier ID resolves to 0,
    ''' nothing is imported and sMsg keeps the value passed in.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements wfSysMain.ISysEvents2.OnBefore

        Dim sXML As String = ""
        Dim sCall As String
        Dim sCustomerNumber As String
        Dim oDynParams As wfSysTools.DynamicObject = CType(oParam, wfSysTools.DynamicObject)
        Dim sSupplierNumber As String
        Dim lSupplierID As Integer
        Dim sCurrencyUnit As String = ""
        Dim rsD As wfSysData.Recordset

        sCall = oDynParams.sProp("Params")
        sCustomerNumber = oDynParams.sProp("CustomerNumber")
        sSupplierNumber = oDynParams.sProp("CallerNumber")

        lSupplierID = wfSysData.DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdSuppliers", "SupplierNumber=" & wfSysData.DataTools.gsStr2Sql(sSupplierNumber))
        ' The recordset repeats the supplier lookup so CurrencyUnit can be read as well; when a
        ' row is found, its SupplierID replaces the value from glGetDBValue.
        rsD = wfSysData.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSuppliers", "SupplierNumber=" & wfSysData.DataTools.gsStr2Sql(sSupplierNumber))
        If rsD.EOF = False Then
            lSupplierID = rsD("SupplierID").lValue
            sCurrencyUnit = rsD("CurrencyUnit").sValue
        End If
        ' A supplier without its own currency, or with no row at all, falls back to the
        ' InternalCurrUnit general property, which is later stored on new tdProductSuppliers rows.
        If sCurrencyUnit = "" Then
            sCurrencyUnit = wfSysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalCurrUnit")
        End If

        If lSupplierID = 0 Then
        Else
            ' Example: Params "1001;1002" yields two entries. Each entry is converted to an
            ' integer and sent both as the method argument string and as the numeric product ID.
            Dim arrProductIDs() As String = wfSysTools.StringFunctions.Split(sCall, ";")
            Dim lProductNumber As Integer
            Dim i As Integer

            'Produkte abholen und importieren
            For i = 0 To arrProductIDs.Length - 1
                lProductNumber = wfSysTools.DataTypeFunctions.glCInt(arrProductIDs(i))
                ' sXML receives the supplier's reply and is reused for every product; on failure
                ' its content is appended to the error message as is.
                If wfSysMain.BusinessLinks.gbSendSupplierMethod(oClientInfo, lSupplierID, "GetTransferProducts", CStr(lProductNumber), lProductNumber, 2000, sXML) = False Then
                    sMsg = "Error - Fehler beim Übertragen von ArtikelID " & lProductNumber & " Message:" & sXML
                    oClientInfo.LogSysEvent(sMsg)
                    Return
                End If
                ' Each reply is logged in full before the import, so the raw XML is in the log
                ' even when the import then fails.
                oClientInfo.LogSysEvent(sXML)
                If Not mbImportProduct(oClientInfo, lProductNumber, sXML, lSupplierID, sCurrencyUnit) Then
                    sMsg = "Error - Fehler beim Import von ArtikelID " & lProductNumber
                    oClientInfo.LogSysEvent(sMsg)
                    Return
                End If
            Next
            sMsg = "OK"
        End If
    End Sub
    Public Sub OnInfo(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements wfSysMain.ISysEvents2.OnInfo


    End Sub
    ''' <summary>
    ''' lProductID is the supplier-side number and is matched against tdProducts.ProductERPID; every
    ''' later step uses the local ProductID that is found or created. Returns False when the XML has
    ''' no tdProducts record, when building the INSERT or UPDATE fails, when the update does not hit
    ''' exactly one row, when any sub-import or the after event fails, or on any exception, which is
    ''' only logged.
    ''' </summary>
    Public Function mbImportProduct(ByVal oClientInfo As wfSysData.ClientInfo, ByVal lProductID As Integer, ByVal sXML As String, ByVal lSupplierID As Integer, ByVal sCurrencyUnit As String) As Boolean
        Dim oXml As New wfSysXml.XmlDocument()
        Dim bOK As Boolean
        Dim oNodeProduct, oNodeUnit, oNodeProductDesc, oNodeSupplierPrices, oNodeSupplierDiscounts As wfSysXml.XmlNode
        Dim lProductIDLocal As Integer
        Dim sBaseUnit, sSalesUnit, sProductGroup As String
        Dim sSql As String = ""
        Dim sSqlFields As String = ""
        Dim sSqlValues As String = ""
        Dim sError As String = ""
        Dim oDynParams As New wfSysTools.DynamicObject
        Dim rs As wfSysData.Recordset
        Dim sXMLIn As String

        Try
            oXml.loadXML(sXML)
            ' The pattern accepts the tdProducts block under any element, and selectSingleNode
            ' takes only its first RECORD.
            oNodeProduct = oXml.selectSingleNode("//*/tdProducts/RECORDSET/RECORD")
            If oNodeProduct Is Nothing Then
                Return False
            End If
            ' These blocks may be missing and then are Nothing. A missing SalesUnit record only
            ' skips the per-product unit row. A missing description, price or discount recordset
            ' makes the matching sub-import throw on childNodes and return False.
            oNodeUnit = oXml.selectSingleNode("//*/SalesUnit/RECORDSET/RECORD")
            oNodeProductDesc = oXml.selectSingleNode("//*/tdProductDesc/RECORDSET")
            oNodeSupplierPrices = oXml.selectSingleNode("//*/tdPriceListProducts/RECORDSET")
            oNodeSupplierDiscounts = oXml.selectSingleNode("//*/tdDiscountListProducts/RECORDSET")

            ' The ERP number is compared as a quoted string, and a result of 0 is taken to mean
            ' that no local product exists yet.
            lProductIDLocal = wfSysData.DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductERPID=" & wfSysData.DataTools.gsStr2Sql(CStr(lProductID)))
            ' For a new product, gbBuildInsertExpression maps the product record through the
            ' tableproducts.xml definition under the application path into a column list and a
            ' value list.
            If lProductIDLocal = 0 Then
                'Neuen Datensatz anlegen
                If Not wfSysMain.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeProduct.xml, oClientInfo.sAppPath & "/ie50/Transfer/products/tableproducts.xml",
                                                                       sSqlFields, sSqlValues, sError) Then
                    ' Besides returning False, the translated message is added to
                    ' oClientInfo.oErrors so the caller can show it.
                    sError = wfSysMain.Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                    oClientInfo.oErrors.bAdd(0, sError, "", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Return False
                Else
                    ' CreationDate and CreationUser are appended only when the definition did not
                    ' already produce them; the check is a substring search on the comma-separated
                    ' field list.
                    If sSqlFields <> "" Then
                        If wfSysTools.StringFunctions.InStr(1, sSqlFields, "CreationDate", True) = 0 Then
                            'CreationDate hinzufügen
                            sSqlFields = sSqlFields & ",CreationDate"
                            sSqlValues = sSqlValues & "," & wfSysData.DataTools.gsDateTime2Sql(Date.Now)
                        End If
                        If wfSysTools.StringFunctions.InStr(1, sSqlFields, "CreationUser", True) = 0 Then
                            'CreationUser hinzufügen
                            sSqlFields = sSqlFields & ",CreationUser"
                            sSqlValues = sSqlValues & "," & wfSysData.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                        End If
                    End If

                    ' The new ProductID comes from glGetNextRecordID and is placed first in the
                    ' column list. Example: fields "ProductNumber" with value "'A1'" and next ID
                    ' 57 give INSERT INTO
                    ' tdProducts(ProductID,ProductNumber,CreationDate,CreationUser)VALUES
                    ' (57,'A1',...). An empty field list inserts nothing.
                    If sSqlFields <> "" Then
                        lProductIDLocal = wfSysData.RecordID.glGetNextRecordID(oClientInfo, "tdProducts")
                        sSql = "INSERT INTO tdProducts(ProductID," & sSqlFields & ")VALUES (" & lProductIDLocal & "," & sSqlValues & ")"
                        wfSysData.DataMethods2.glDBExecute(oClientInfo, sSql)
                    End If
                End If
            Else
                ' The stored row is turned into XML so gbBuildUpdateExpression can work from the
                ' stored and the incoming record under the same table definition; sSql receives
                ' the SET list.
                rs = wfSysData.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" & lProductIDLocal)
                sXMLIn = wfSysData.DataTools.gsRecord2Xml(rs, True)
                If Not (wfSysMain.TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sXMLIn, oNodeProduct.xml, oClientInfo.sAppPath & "/ie50/Transfer/products/tableproducts.xml",
                                                                        sSql, sError)) Then
                    sError = wfSysMain.Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung UPDATE:") & sError
                    oClientInfo.oErrors.bAdd(0, sError, "", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Return False
                Else
                    ' Change stamps are added only when there is something to update, so an
                    ' unchanged product keeps its ChangeDate and ChangeUser.
                    If sSql <> "" Then
                        sSql = sSql & ", ChangeDate=" & wfSysData.DataTools.gsDateTime2Sql(Date.Now)
                        sSql = sSql & ", ChangeUser=" & wfSysData.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                    End If
                    If sSql <> "" Then
                        ' Exactly one row must be affected; any other count returns False without
                        ' adding an error entry.
                        If wfSysData.DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSql, "ProductID=" & lProductIDLocal) <> 1 Then
                            Return False
                        End If
                    End If
                End If
            End If

            ' Unit and group names are read from the incoming XML record, not from the database
            ' row. A missing BaseUnit, SalesUnit or ProductGroup element throws and ends in the
            ' Catch.
            sBaseUnit = oNodeProduct.selectSingleNode("BaseUnit").text
            If mbCheckUnit(oClientInfo, sBaseUnit) = False Then
                Return False
            End If
            sSalesUnit = oNodeProduct.selectSingleNode("SalesUnit").text
            ' The per-product unit row is written only for a sales unit that differs from the base
            ' unit. For example, BaseUnit "PCE" with SalesUnit "BOX" creates both units if needed
            ' and writes one tdProductUnits row for "BOX".
            If sSalesUnit <> "" And sSalesUnit <> sBaseUnit Then
                If mbCheckUnit(oClientInfo, sSalesUnit, oNodeUnit, lProductIDLocal) = False Then
                    Return False
                End If
            End If
            sProductGroup = oNodeProduct.selectSingleNode("ProductGroup").text
            If mbCheckProductGroup(oClientInfo, sProductGroup) = False Then
                Return False
            End If

            ' Descriptions, the supplier link and prices all need lProductIDLocal, so they run
            ' only after the product row is inserted or updated.
            If mbImportProductDescs(oClientInfo, lProductIDLocal, oNodeProductDesc) = False Then
                Return False
            End If

            ' MainSupplier is overwritten on every transfer, so the supplier of the latest import
            ' becomes the main supplier; the affected row count is not checked.
            wfSysData.DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "MainSupplier = " & lSupplierID, "ProductID=" & lProductIDLocal)
            ' Prices run before discounts. Both write the same tdProductSuppliers row, and each
            ' sets only its own Price or Discount column, so neither overwrites the other's value.
            If mbImportProductSupplierPrices(oClientInfo, lProductIDLocal, oNodeSupplierPrices, lSupplierID, sCurrencyUnit) = False Then
                Return False
            End If
            If mbImportProductSupplierDiscounts(oClientInfo, lProductIDLocal, oNodeSupplierDiscounts, lSupplierID, sCurrencyUnit) = False Then
                Return False
            End If

            ' Handlers of the after event receive the local ID, the supplier ID and the raw XML,
            ' while the supplier-side number is passed as the parameter string.
            oDynParams.Prop("ProductID") = lProductIDLocal
            oDynParams.Prop("SupplierID") = lSupplierID
            oDynParams.Prop("XML") = sXML
            ' The event runs after all data is written, and a failing handler makes the import
            ' return False without undoing those writes.
            If wfSysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferProduct", "ImportProduct", CStr(lProductID), oDynParams, sError) = False Then
                oClientInfo.oErrors.bAdd(0, sError, "", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                oClientInfo.LogSysEvent("After Event TransferProduct-ImportProduct:" & sError)
                Return False
            End If
            bOK = True

        Catch ex As Exception
            ' Any exception, including one from the unguarded mbCheckProductGroup, is logged and
            ' turned into False, and nothing written so far is undone here.
            bOK = False
            oClientInfo.LogSysEvent("Fehler bei mbImportProduct: Err:" & ex.Message)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Creates a missing group with its name used as both name and description, and accepts an
    ''' empty name as is. It has no Try, so a database error propagates to mbImportProduct's Catch;
    ''' in every other case it returns True.
    ''' </summary>
    Private Function mbCheckProductGroup(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sGroup As String) As Boolean
        Dim sSql As String
        If sGroup = "" Then Return True
        If wfSysData.DataMethods.gbDBExists(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupName=" & wfSysData.DataTools.gsStr2Sql(sGroup)) = False Then
            sSql = "INSERT tdProductGroups(ProductGroupName,ProductGroupDesc) VALUES($1$,$1$)"
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", wfSysData.DataTools.gsStr2Sql(sGroup))
            wfSysData.DataMethods2.glDBExecute(oClientInfo, sSql)
        End If
        Return True
    End Function
    ''' <summary>
    ''' The two-argument form only ensures that the unit exists; passing Nothing skips the
    ''' per-product conversion row.
    ''' </summary>
    Private Function mbCheckUnit(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sUnit As String) As Boolean
        Return mbCheckUnit(oClientInfo, sUnit, Nothing, 0)
    End Function
    ''' <summary>
    ''' Ensures the unit exists in tdUnits and, when oNodeUnit is given, replaces the product's
    ''' conversion row. Errors are logged with the product ID and give False.
    ''' </summary>
    Private Function mbCheckUnit(ByVal oClientInfo As wfSysData.ClientInfo, ByVal sUnit As String, ByVal oNodeUnit As wfSysXml.XmlNode, ByVal lProductID As Integer) As Boolean
        Dim sSql, sUnitRef As String
        Dim iDecimals As Integer
        Dim cConversion As Decimal

        Try
            If sUnit = "" Then Return True
            '-> existiert Einheit bereits?
            If wfSysData.DataMethods.gbDBExists(oClientInfo, "UnitName", "tdUnits", "UnitName=" & wfSysData.DataTools.gsStr2Sql(sUnit)) = False Then
                sSql = "INSERT tdUnits(UnitName,UnitDesc) VALUES($1$,$1$)"
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", wfSysData.DataTools.gsStr2Sql(sUnit))
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSql)
            End If
            ' Decimals and conversion come from the SalesUnit record. For example, sUnit "BOX"
            ' with UnitDecimals 0 and UnitConversion 12 inserts (ProductID, 'BOX', 0, 12).
            If Not oNodeUnit Is Nothing Then
                sUnitRef = oNodeUnit.selectSingleNode("Unit").text
                iDecimals = wfSysTools.DataTypeFunctions.glCInt(oNodeUnit.selectSingleNode("UnitDecimals").text)
                cConversion = wfSysTools.DataTypeFunctions.gcCCur(oNodeUnit.selectSingleNode("UnitConversion").text)
                ' Deleting the row that matches the node's Unit before inserting lets a repeated
                ' import replace that row instead of adding a second one, as long as that Unit
                ' equals sUnit.
                wfSysData.DataMethods2.glDBDelete(oClientInfo, "tdProductUnits", "ProductID=" & lProductID & " AND Unit=" & wfSysData.DataTools.gsStr2Sql(sUnitRef))

                sSql = "INSERT tdProductUnits(ProductID, Unit, UnitDecimals, UnitConversion) VALUES($1$,$2$,$3$,$4$)"
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", lProductID)
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$2$", wfSysData.DataTools.gsStr2Sql(sUnit))
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$3$", iDecimals)
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$4$", wfSysTools.DataTypeFunctions.Str(cConversion))
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSql)
            End If
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler bei mbCheckUnit: ID:" & lProductID & "Err:" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each child of the description RECORDSET is one language record. Each one is upserted into
    ''' tdProductDesc by ProductID and Language, and languages missing from the XML are left
    ''' untouched. A Nothing node throws on childNodes and gives False.
    ''' </summary>
    Private Function mbImportProductDescs(ByVal oclientinfo As wfSysData.ClientInfo, ByVal lProductID As Integer, ByVal oNodeProductdesc As wfSysXml.XmlNode) As Boolean
        Dim sSql, sWhere, sLanguage, sName1, sName2, sDesc As String
        Dim oNode As wfSysXml.XmlNode
        Dim oNodeProdDefinition As wfSysXml.XmlNode
        Dim sErr As String

        sLanguage = ""
        sName1 = ""
        sName2 = ""
        sDesc = ""
        Try
            For Each oNode In oNodeProductdesc.childNodes
                oNodeProdDefinition = oNode.selectSingleNode("Language")
                If oNodeProdDefinition Is Nothing = False Then
                    sLanguage = oNodeProdDefinition.text
                End If
                oNodeProdDefinition = oNode.selectSingleNode("Name1")
                If oNodeProdDefinition Is Nothing = False Then
                    sName1 = oNodeProdDefinition.text
                End If
                oNodeProdDefinition = oNode.selectSingleNode("Name2")

                If oNodeProdDefinition Is Nothing = False Then
                    sName2 = oNodeProdDefinition.text
                End If
                oNodeProdDefinition = oNode.selectSingleNode("DescriptionText")
                If oNodeProdDefinition Is Nothing = False Then
                    sDesc = oNodeProdDefinition.text
                End If
                ' Only Name1 and Name2 go into the plain update; the description text is written
                ' separately as a memo.
                sSql = "Name1=$1$,Name2=$2$"

                sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", wfSysData.DataTools.gsStr2Sql(sName1))
                sSql = wfSysTools.StringFunctions.Replace(sSql, "$2$", wfSysData.DataTools.gsStr2Sql(sName2))
                sWhere = "Productid=$1$ and Language=$2$"
                sWhere = wfSysTools.StringFunctions.Replace(sWhere, "$1$", lProductID)
                sWhere = wfSysTools.StringFunctions.Replace(sWhere, "$2$", wfSysData.DataTools.gsStr2Sql(sLanguage))
                ' Inserting a bare key row first when none exists lets the following update and
                ' memo write always find their row.
                If wfSysData.DataMethods.gbDBExists(oclientinfo, "*", "tdProductDesc", sWhere) = False Then
                    sErr = "INSERT tdProductDesc(Productid,Language) VALUES($1$,$2$)"
                    sErr = wfSysTools.StringFunctions.Replace(sErr, "$1$", lProductID)
                    sErr = wfSysTools.StringFunctions.Replace(sErr, "$2$", wfSysData.DataTools.gsStr2Sql(sLanguage))
                    wfSysData.DataMethods2.glDBExecute(oclientinfo, sErr)
                End If
                wfSysData.DataMethods2.glDBUpdate(oclientinfo, "tdProductDesc", sSql, sWhere)
                ' The memo update uses the same Productid and Language filter as the name update,
                ' so both land on the row ensured above.
                wfSysData.DataMethods2.gbUpdateMemo(oclientinfo, "tdProductDesc", "DescriptionText", sDesc, sWhere)
            Next
            Return True
        Catch ex As Exception
            oclientinfo.LogSysEvent("Fehler bei mbImportProductDescs: ID:" & lProductID & "Err:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces this supplier's price rows for the product with the rows from the XML, then stores
    ''' one chosen price and purchase data copied from tdProducts on the tdProductSuppliers link
    ''' row.
    ''' </summary>
    Private Function mbImportProductSupplierPrices(ByVal oClientInfo As wfSysData.ClientInfo, ByVal lProductID As Integer, ByVal oNodePrices As wfSysXml.XmlNode, ByVal lSupplierID As Integer, ByVal sCurrencyUnit As String) As Boolean

        Dim sSql, sWhere, sSqlStatement, sPurchaseUnit, sSalesUnit, sBaseUnit, sPurchaseNumber, sPurchaseName1, sPurchaseName2 As String
        Dim cQuantity, cPrice, cPriceBest, cQuantityBest As Decimal
        Dim bBestSet As Boolean
        Dim lID, lVariantID As Integer
        Dim oNode As wfSysXml.XmlNode
        Dim oNodePriceDef As wfSysXml.XmlNode
        Dim rs As wfSysData.Recordset

        sSalesUnit = ""
        sBaseUnit = ""
        sPurchaseNumber = ""
        sPurchaseName1 = ""
        sPurchaseName2 = ""
        Try
            ' This filter is shared by the delete, the existence check and the final update, so
            ' only this supplier's data for this product is touched.
            sWhere = "ProductID=" & lProductID & " AND SupplierID=" & lSupplierID
            'Preisdaten löschen
            wfSysData.DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", sWhere)

            ' Each child is one price row. When there are no children, no price rows are written,
            ' cPriceBest stays 0 and the link row gets Price 0.
            For Each oNode In oNodePrices.childNodes
                'Attribute lesen
                oNodePriceDef = oNode.selectSingleNode("Quantity")
                If oNodePriceDef Is Nothing = False Then
                    cQuantity = wfSysTools.DataTypeFunctions.gcCCur(oNodePriceDef.text)
                End If
                oNodePriceDef = oNode.selectSingleNode("Price")
                If oNodePriceDef Is Nothing = False Then
                    cPrice = wfSysTools.DataTypeFunctions.gcCCur(oNodePriceDef.text)
                End If
                oNodePriceDef = oNode.selectSingleNode("VariantID")
                If oNodePriceDef Is Nothing = False Then
                    lVariantID = wfSysTools.DataTypeFunctions.glCInt(oNodePriceDef.text)
                End If
                'einfügen Preis
                sSqlStatement = "INSERT tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price,VariantID) VALUES($1$,$2$,$3$,$4$,$5$,$6$)"
                ' Each price row gets a fresh PriceID, because all earlier rows for this pair were
                ' deleted above.
                lID = wfSysData.RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices")
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$1$", lID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$2$", lSupplierID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$3$", lProductID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$4$", wfSysTools.DataTypeFunctions.Str(cQuantity))
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$5$", wfSysTools.DataTypeFunctions.Str(cPrice))
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$6$", lVariantID)
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSqlStatement)
                ' A row replaces the current pick when there is none yet, when its quantity is 0
                ' or when the pick's quantity is larger. Example: rows (0, 10.00) and (10, 9.00)
                ' give Price 10.00, and rows (5, 8.00) and (10, 7.00) give Price 8.00.
                If Not bBestSet Or cQuantity = 0 Or cQuantityBest > cQuantity Then
                    cQuantityBest = cQuantity
                    cPriceBest = cPrice
                    bBestSet = True
                End If
            Next

            ' The link row is created with the currency only the first time. An existing row keeps
            ' its CurrUnit, because the later update does not set it.
            If wfSysData.DataMethods.gbDBExists(oClientInfo, "*", "tdProductSuppliers", sWhere) = False Then
                sSqlStatement = "INSERT tdProductSuppliers(SupplierID,ProductID,CurrUnit) VALUES($1$,$2$,$3$)"
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$1$", lSupplierID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$2$", lProductID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$3$", wfSysData.DataTools.gsStr2Sql(sCurrencyUnit))
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSqlStatement)
            End If
            ' Purchase number and names are copied from the product row as it stands after the
            ' import.
            rs = wfSysData.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" & lProductID)
            If rs.EOF = False Then
                sSalesUnit = rs("SalesUnit").sValue
                sBaseUnit = rs("BaseUnit").sValue
                sPurchaseNumber = rs("ProductNumber").sValue
                sPurchaseName1 = rs("Name1").sValue
                sPurchaseName2 = rs("Name2").sValue
            End If
            sSql = "ProductPurchaseNumber = $1$ ,ProductPurchaseName1= $2$ ,ProductPurchaseName2 = $3$ ,PriceDate= $4$ ,Price= $5$ ,PurchaseUnit = $6$ "
            ' The purchase unit is the sales unit, or the base unit when no sales unit is set; for
            ' example, SalesUnit "" and BaseUnit "PCE" give PurchaseUnit 'PCE'.
            sPurchaseUnit = wfSysTools.BasicFunctions.IIf(sSalesUnit = "", sBaseUnit, sSalesUnit)
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", wfSysData.DataTools.gsStr2Sql(sPurchaseNumber))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$2$", wfSysData.DataTools.gsStr2Sql(sPurchaseName1))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$3$", wfSysData.DataTools.gsStr2Sql(sPurchaseName2))
            ' PriceDate gets only today's date through gsDate2Sql, while the product stamps use
            ' gsDateTime2Sql.
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$4$", wfSysData.DataTools.gsDate2Sql(Date.Now))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$5$", wfSysTools.DataTypeFunctions.Str(cPriceBest))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$6$", wfSysData.DataTools.gsStr2Sql(sPurchaseUnit))
            wfSysData.DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sSql, sWhere)
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler bei mbImportProductSupplierPrices: ID:" & lProductID & "Err:" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like mbImportProductSupplierPrices, but for tdProductSupplierDiscounts, and writes the
    ''' chosen Discount into the shared tdProductSuppliers row.
    ''' </summary>
    Private Function mbImportProductSupplierDiscounts(ByVal oClientInfo As wfSysData.ClientInfo, ByVal lProductID As Integer, ByVal oNodeDiscounts As wfSysXml.XmlNode, ByVal lSupplierID As Integer, ByVal sCurrencyUnit As String) As Boolean

        Dim sSql, sWhere, sSqlStatement, sPurchaseUnit, sSalesUnit, sBaseUnit, sPurchaseNumber, sPurchaseName1, sPurchaseName2 As String
        Dim cQuantity, cDiscount, cDiscountBest, cQuantityBest As Decimal
        Dim bBestSet As Boolean
        Dim lID, lVariantID As Integer
        Dim oNode As wfSysXml.XmlNode
        Dim oNodePriceDef As wfSysXml.XmlNode
        Dim rs As wfSysData.Recordset

        sSalesUnit = ""
        sBaseUnit = ""
        sPurchaseNumber = ""
        sPurchaseName1 = ""
        sPurchaseName2 = ""
        Try
            sWhere = "ProductID=" & lProductID & " AND SupplierID=" & lSupplierID
            'Rabattdaten löschen
            wfSysData.DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", sWhere)

            ' Each child is one discount row. When there are none, cDiscountBest stays 0 and
            ' Discount 0 is stored.
            For Each oNode In oNodeDiscounts.childNodes
                'Attribute lesen
                oNodePriceDef = oNode.selectSingleNode("Quantity")
                If oNodePriceDef Is Nothing = False Then
                    cQuantity = wfSysTools.DataTypeFunctions.gcCCur(oNodePriceDef.text)
                End If
                oNodePriceDef = oNode.selectSingleNode("Discount")
                If oNodePriceDef Is Nothing = False Then
                    cDiscount = wfSysTools.DataTypeFunctions.gcCCur(oNodePriceDef.text)
                End If
                oNodePriceDef = oNode.selectSingleNode("VariantID")
                If oNodePriceDef Is Nothing = False Then
                    lVariantID = wfSysTools.DataTypeFunctions.glCInt(oNodePriceDef.text)
                End If
                'einfügen Rabatte
                sSqlStatement = "INSERT tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount,VariantID) VALUES($1$,$2$,$3$,$4$,$5$,$6$)"
                ' Each discount row gets a fresh DiscountID after this pair's old rows are deleted
                ' above.
                lID = wfSysData.RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts")
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$1$", lID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$2$", lSupplierID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$3$", lProductID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$4$", wfSysTools.DataTypeFunctions.Str(cQuantity))
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$5$", wfSysTools.DataTypeFunctions.Str(cDiscount))
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$6$", lVariantID)
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSqlStatement)
                ' Same pick rule as for prices: rows (10, 3) and then (5, 4) keep (10, 3) first
                ' and replace it with (5, 4) because 10 > 5, so Discount becomes 4.
                If Not bBestSet Or cQuantity = 0 Or cQuantityBest > cQuantity Then
                    cQuantityBest = cQuantity
                    cDiscountBest = cDiscount
                    bBestSet = True
                End If
            Next

            ' The price step normally created the link row already, so this insert runs only when
            ' the discount step finds none.
            If wfSysData.DataMethods.gbDBExists(oClientInfo, "*", "tdProductSuppliers", sWhere) = False Then
                sSqlStatement = "INSERT tdProductSuppliers(SupplierID,ProductID,CurrUnit) VALUES($1$,$2$,$3$)"
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$1$", lSupplierID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$2$", lProductID)
                sSqlStatement = wfSysTools.StringFunctions.Replace(sSqlStatement, "$3$", wfSysData.DataTools.gsStr2Sql(sCurrencyUnit))
                wfSysData.DataMethods2.glDBExecute(oClientInfo, sSqlStatement)
            End If
            rs = wfSysData.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", "ProductID=" & lProductID)
            If rs.EOF = False Then
                sSalesUnit = rs("SalesUnit").sValue
                sBaseUnit = rs("BaseUnit").sValue
                sPurchaseNumber = rs("ProductNumber").sValue
                sPurchaseName1 = rs("Name1").sValue
                sPurchaseName2 = rs("Name2").sValue
            End If
            ' Only Discount is set here, so the Price written by the price step stays on the row.
            sSql = "ProductPurchaseNumber = $1$ ,ProductPurchaseName1= $2$ ,ProductPurchaseName2 = $3$ ,PriceDate= $4$ ,Discount= $5$ ,PurchaseUnit = $6$ "
            sPurchaseUnit = wfSysTools.BasicFunctions.IIf(sSalesUnit = "", sBaseUnit, sSalesUnit)
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$1$", wfSysData.DataTools.gsStr2Sql(sPurchaseNumber))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$2$", wfSysData.DataTools.gsStr2Sql(sPurchaseName1))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$3$", wfSysData.DataTools.gsStr2Sql(sPurchaseName2))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$4$", wfSysData.DataTools.gsDate2Sql(Date.Now))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$5$", wfSysTools.DataTypeFunctions.Str(cDiscountBest))
            sSql = wfSysTools.StringFunctions.Replace(sSql, "$6$", wfSysData.DataTools.gsStr2Sql(sPurchaseUnit))
            wfSysData.DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sSql, sWhere)
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Fehler bei mbImportProductSupplierPrices: ID:" & lProductID & "Err:" & ex.Message)
            Return False
        End Try

    End Function
End Class
