' Saves one product's per-variant prices, posted as dialog XML, into one of five price tables
' chosen by a type code. Each row is keyed by product, the ID passed in lAddID (price list,
' supplier, customer, project or supplier project, depending on the table) and variant. Children
' of DlgParams come in two kinds: nodes whose name contains txtPriceList carry an encoded nested
' XML of quantity/price pairs for tiered prices, and all other nodes carry a single base price
' stored with Quantity 0. For each node, the variant code embedded in the node name is resolved to
' a variant ID through gsXMLGetVariant and glGetVariantID, and rows are then inserted, updated or
' deleted through the glDB helpers, with new keys from RecordID.glGetNextRecordID. Failed single
' writes are logged and skipped, while an exception stops the walk, is logged, and makes the
' function return False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Partial Public Class StockVariant
	' StockVariant business tasks

	Public Shared Function gbSaveVariantPriceLists(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                   ByVal lProductID As Integer,
                                                   ByVal lAddID As Integer,
                                                   ByVal oXML As Sys.Xml.XmlDocument,
                                                   ByVal lType As Integer) As Boolean
        ' lType selects the table and the key column that lAddID is compared with: 1
        ' tdPriceListProducts/PriceListID, 2 tdProductSupplierPrices/SupplierID, 3
        ' tdProductCustomerPrices/CustomerID, 4 tdProductProjectPrices/ProjectID, 5
        ' tdSupplierProjectProductPrices/SupplierProjectID; every Select Case below repeats this
        ' mapping, so a new type must be added to each of them.
        Dim oQtyNode As XmlNode
		Dim dQty As Decimal
		Dim dPrice As Decimal
		Dim oPriceNode As XmlNode
		Dim oXMLVariant As Sys.Xml.XmlDocument
        Dim lPriceID As Integer
		Dim oVariantNode As XmlNode
		Dim sVariant As String
		Dim sVariantCodeJS As String
		Dim sPriceList As String
		Dim oDlgParamsNode As Sys.Xml.XmlNode
		Dim sVarText As String
		Dim sdbInsert As String = ""
		Dim sPriceListID As String
		Dim lVariantID As Integer
		Dim lCount As Integer
		Dim lPriceCount As Integer
		' Counts nodes inside the nested price document so that each second node closes one
		' quantity/price pair; it is reset to 0 at the start of every nested document and after
		' every pair.
		Dim lQtyCount As Integer
		Dim sVal As String
        Dim oEx As Exception

		' The whole walk sits in one Try, so an exception on any node stops the remaining nodes
		' from being processed and sends control to the Catch below.
		Try

			' The leading // searches the whole document, so DlgParams may sit at any depth in
			' oXML; only the first match is used.
			oDlgParamsNode = oXML.selectSingleNode("//DlgParams")
			sPriceListID = ""
			lPriceCount = 0
			' Nodes are handled one at a time in document order, and each node resolves its own
			' variant before anything is written for it.
			For Each oVariantNode In oDlgParamsNode.childNodes
                lPriceCount += 1
                ' InStr with compare mode 1 is a case-insensitive text search for the marker
                ' anywhere in the name, so txtPriceList12-3 and TXTPRICELIST12-3 both take the
                ' tiered-price branch.
                If InStr(1, oVariantNode.nodeName, "txtPriceList", 1) > 0 Then
                    ' What remains after removing the marker is the variant code, not a price list
                    ' ID; it is passed unchanged to glGetVariantID below.
                    sPriceListID = Replace(oVariantNode.nodeName, "txtPriceList", "")
                    ' For example, the code 12-3_4 becomes 12$,$3_4 after the first Replace, then
                    ' 12$,$3$;$4, and with the prefix it is 0$:$12$,$3$;$4.
                    sVariantCodeJS = "0$:$" & Replace(Replace(sPriceListID, "-", "$,$"), "_", "$;$")
                    ' The node text holds a nested XML document in encoded form. A node that is
                    ' empty, decodes to an empty string, or fails to load is skipped before the
                    ' delete below, so its existing tiered rows stay untouched.
                    If oVariantNode.text <> "" Then
                        sVal = msXMLDecode(oVariantNode.text)
                        If sVal <> "" Then
                            oXMLVariant = New Sys.Xml.XmlDocument
                            If oXMLVariant.loadXML(sVal) Then
                                lQtyCount = 0
                                ' The result is discarded; the call runs before glGetVariantID for
                                ' the same variant on every node, and that order is kept in both
                                ' branches.
                                Call gsXMLGetVariant(oClientInfo, lProductID, sVariantCodeJS, "")
                                lVariantID = glGetVariantID(oClientInfo, lProductID, sPriceListID)

                                ' There is no // here, so the nested document's root element must
                                ' itself be DlgParams for its pairs to be read.
                                oPriceNode = oXMLVariant.selectSingleNode("DlgParams")
                                ' Removes every tiered row (Quantity greater than 0) for this
                                ' product, key and variant before the submitted tiers are written
                                ' back, so tiers left out of the dialog disappear. The Quantity 0
                                ' base price row is not affected, and this delete runs even when
                                ' lVariantID is 0.
                                Select Case lType
                                    Case 1
                                        glDBDelete(oClientInfo, "tdPriceListProducts",
                                                   "ProductID=" & lProductID &
                                                       " AND PriceListID=" & lAddID & " AND Quantity>0 AND VariantID=" & lVariantID)
                                    Case 2
                                        glDBDelete(oClientInfo, "tdProductSupplierPrices",
                                                   "ProductID=" & lProductID &
                                                         " AND SupplierID=" & lAddID & " AND Quantity>0 AND VariantID=" & lVariantID)
                                    Case 3
                                        glDBDelete(oClientInfo, "tdProductCustomerPrices",
                                                   "ProductID=" & lProductID &
                                                       " AND CustomerID=" & lAddID & " AND Quantity>0 AND VariantID=" & lVariantID)
                                    Case 4
                                        glDBDelete(oClientInfo, "tdProductProjectPrices",
                                                  "ProductID=" & lProductID &
                                                      " AND ProjectID=" & lAddID & " AND Quantity>0 AND VariantID=" & lVariantID)
                                    Case 5
                                        glDBDelete(oClientInfo, "tdSupplierProjectProductPrices",
                                               "ProductID=" & lProductID &
                                                      " AND SupplierProjectID=" & lAddID & " AND Quantity>0 AND VariantID=" & lVariantID)
                                End Select

                                ' Nodes are read as consecutive pairs, and only the count decides
                                ' where a pair ends. For example, txtQuantity1=10 followed by
                                ' txtPrice1=4.50 gives dQty 10 and dPrice 4.5 when lQtyCount
                                ' reaches 2, so a quantity node and its price node must sit next
                                ' to each other.
                                For Each oQtyNode In oPriceNode.childNodes
                                    lQtyCount += 1
                                    If InStr(1, oQtyNode.nodeName, "txtQuantity", 1) > 0 Then
                                        ' Non-numeric text becomes 0, which makes the pair fail
                                        ' the non-zero test below, so that tier is not written
                                        ' back.
                                        If IsNumeric(oQtyNode.text) Then
                                            dQty = gcCCur(oQtyNode.text)
                                        Else
                                            dQty = 0
                                        End If
                                    End If
                                    ' This is a substring match like the one above, so any node
                                    ' name containing txtPrice sets the price.
                                    If InStr(1, oQtyNode.nodeName, "txtPrice", 1) > 0 Then
                                        If IsNumeric(oQtyNode.text) Then
                                            dPrice = gcCCur(oQtyNode.text)
                                        Else
                                            dPrice = 0
                                        End If
                                    End If
                                    ' The pair is written once its second node is read, whatever
                                    ' the node names are; a trailing odd node never completes a
                                    ' pair.
                                    If lQtyCount = 2 Then
                                        lQtyCount = 0
                                        ' Both values must be non-zero. Because the tiered rows
                                        ' were deleted above, a pair with a zero quantity or price
                                        ' simply leaves that tier removed.
                                        If dPrice <> 0 And dQty <> 0 Then
                                            ' Pairs are written only for a variant that resolved
                                            ' to a positive ID.
                                            If lVariantID > 0 Then
                                                Select Case lType
                                                    Case 1
                                                        ' Str formats the Decimal with a period as decimal
                                                        ' separator whatever the locale, and adds a leading
                                                        ' space for positive values, so 2.5 becomes " 2.5"
                                                        ' inside the SQL text. After the delete above, a
                                                        ' matching row exists here only when an earlier pair
                                                        ' in the same nested document used the same
                                                        ' quantity.
                                                        lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdPriceListProducts",
                                                            "ProductID=" & lProductID &
                                                            " AND PriceListID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) &
                                                                " AND VariantID=" & lVariantID)
                                                    Case 2
                                                        lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductSupplierPrices",
                                                             "ProductID=" & lProductID &
                                                             " AND SupplierID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) &
                                                                " AND VariantID=" & lVariantID)
                                                    Case 3
                                                        lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductCustomerPrices",
                                                             "ProductID=" & lProductID &
                                                             " AND CustomerID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) &
                                                                " AND VariantID=" & lVariantID)
                                                    Case 4
                                                        lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductProjectPrices",
                                                           "ProductID=" & lProductID &
                                                           " AND ProjectID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) &
                                                                " AND VariantID=" & lVariantID)
                                                    Case 5
                                                        lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdSupplierProjectProductPrices",
                                                          "ProductID=" & lProductID &
                                                          " AND SupplierProjectID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) &
                                                                " AND VariantID=" & lVariantID)

                                                End Select
                                                ' A zero result is treated as no existing row: a new
                                                ' PriceID is taken from the table's own sequence and
                                                ' an INSERT is built with the same quantity and
                                                ' price formatting used in the lookup.
                                                If lPriceID = 0 Then
                                                    Select Case lType
                                                        Case 1
                                                            lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts")
                                                            sdbInsert = "INSERT INTO tdPriceListProducts (PriceID,ProductID,PriceListID,Quantity,Price,VariantID) VALUES (" &
                                                                lPriceID & "," & lProductID & "," & lAddID & "," & Str(CDec(dQty)) & "," &
                                                                    Str(CDec(dPrice)) & "," & lVariantID & ")"
                                                        Case 2
                                                            lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices")
                                                            sdbInsert = "INSERT INTO tdProductSupplierPrices (PriceID,ProductID,SupplierID,Quantity,Price,VariantID) VALUES (" &
                                                                lPriceID & "," & lProductID & "," & lAddID & "," & Str(CDec(dQty)) & "," &
                                                                    Str(CDec(dPrice)) & "," & lVariantID & ")"
                                                        Case 3
                                                            lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductCustomerPrices")
                                                            sdbInsert = "INSERT INTO tdProductCustomerPrices (PriceID,ProductID,CustomerID,Quantity,Price,VariantID) VALUES (" &
                                                                lPriceID & "," & lProductID & "," & lAddID & "," & Str(CDec(dQty)) & "," &
                                                                    Str(CDec(dPrice)) & "," & lVariantID & ")"
                                                        Case 4
                                                            lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductProjectPrices")
                                                            sdbInsert = "INSERT INTO tdProductProjectPrices (PriceID,ProductID,ProjectID,Quantity,Price,VariantID) VALUES (" &
                                                                lPriceID & "," & lProductID & "," & lAddID & "," & Str(CDec(dQty)) & "," &
                                                                    Str(CDec(dPrice)) & "," & lVariantID & ")"
                                                        Case 5
                                                            lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductPrices")
                                                            sdbInsert = "INSERT INTO tdSupplierProjectProductPrices (PriceID,ProductID,SupplierProjectID,Quantity,Price,VariantID) VALUES (" &
                                                                lPriceID & "," & lProductID & "," & lAddID & "," & Str(CDec(dQty)) & "," &
                                                                    Str(CDec(dPrice)) & "," & lVariantID & ")"

                                                    End Select
                                                    ' The execute result is compared with 1 as the
                                                    ' affected row count; any other value is only
                                                    ' logged, and the loop goes on with the next pair.
                                                    If glDBExecute(oClientInfo, sdbInsert) <> 1 Then
                                                        oClientInfo.LogSysEvent("Error writing pricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                    End If
                                                Else
                                                    ' The update matches the row by product, key,
                                                    ' quantity and variant rather than by lPriceID, so
                                                    ' the price of the pair read last wins when the same
                                                    ' quantity appears twice; a result other than 1 is
                                                    ' logged and processing continues.
                                                    Select Case lType
                                                        Case 1
                                                            If glDBUpdate(oClientInfo, "tdPriceListProducts", "Price=" & Str(CDec(dPrice)),
                                                                 "ProductID=" & lProductID &
                                                                       " AND PriceListID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) & " AND VariantID=" & lVariantID) <> 1 Then
                                                                oClientInfo.LogSysEvent("Error updating pricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                            End If
                                                        Case 2
                                                            If glDBUpdate(oClientInfo, "tdProductSupplierPrices", "Price=" & Str(CDec(dPrice)),
                                                                 "ProductID=" & lProductID &
                                                                       " AND SupplierID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) & " AND VariantID=" & lVariantID) <> 1 Then
                                                                oClientInfo.LogSysEvent("Error updating supplierpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                            End If
                                                        Case 3
                                                            If glDBUpdate(oClientInfo, "tdProductCustomerPrices", "Price=" & Str(CDec(dPrice)),
                                                                "ProductID=" & lProductID &
                                                                      " AND CustomerID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) & " AND VariantID=" & lVariantID) <> 1 Then
                                                                oClientInfo.LogSysEvent("Error updating customerpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                            End If
                                                        Case 4
                                                            If glDBUpdate(oClientInfo, "tdProductProjectPrices", "Price=" & Str(CDec(dPrice)),
                                                                    "ProductID=" & lProductID &
                                                                       " AND ProjectID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) & " AND VariantID=" & lVariantID) <> 1 Then
                                                                oClientInfo.LogSysEvent("Error updating projectpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                            End If
                                                        Case 5
                                                            If glDBUpdate(oClientInfo, "tdSupplierProjectProductPrices", "Price=" & Str(CDec(dPrice)),
                                                                   "ProductID=" & lProductID &
                                                                      " AND SupplierProjectID=" & lAddID & " AND Quantity=" & Str(CDec(dQty)) & " AND VariantID=" & lVariantID) <> 1 Then
                                                                oClientInfo.LogSysEvent("Error updating supplierprojectpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                                            End If
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
				Else
                    ' Every child of DlgParams without the txtPriceList marker comes here. All
                    ' occurrences of txt and Price are removed from its name, so txt12-3Price
                    ' gives the variant code 12-3.
                    sVariant = Replace(Replace(oVariantNode.nodeName, "txt", ""), "Price", "")
                    ' The same encoding as in the tiered branch, so 12-3 becomes 0$:$12$,$3.
                    sVariantCodeJS = "0$:$" & Replace(Replace(sVariant, "-", "$,$"), "_", "$;$")
                    sVarText = oVariantNode.text
                    ' Empty or non-numeric text gives a price of 0; the raw text in sVarText still
                    ' decides below whether a row is kept.
                    If IsNumeric(sVarText) Then
                        dPrice = gcCCur(sVarText)
                    Else
                        dPrice = 0
                    End If

                    Call gsXMLGetVariant(oClientInfo, lProductID, sVariantCodeJS, "")
                    ' Nodes whose code does not resolve to a positive variant ID are skipped
                    ' without any database change.
                    lVariantID = glGetVariantID(oClientInfo, lProductID, sVariant)
                    If lVariantID > 0 Then
                        ' Looks up the base price row, which is the row with Quantity 0 for this
                        ' product, key and variant.
                        Select Case lType
                            Case 1
                                lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdPriceListProducts",
                                   "ProductID=" & lProductID &
                                          " AND PriceListID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID)
                            Case 2
                                lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductSupplierPrices",
                                     "ProductID=" & lProductID &
                                           " AND SupplierID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID)
                            Case 3
                                lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductCustomerPrices",
                                     "ProductID=" & lProductID &
                                           " AND CustomerID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID)
                            Case 4
                                lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdProductProjectPrices",
                                      "ProductID=" & lProductID &
                                            " AND ProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID)
                            Case 5
                                lPriceID = glGetDBValue(oClientInfo, "PriceID", "tdSupplierProjectProductPrices",
                                      "ProductID=" & lProductID &
                                            " AND SupplierProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID)

                        End Select
                        ' A missing row plus non-empty text creates the row with Quantity 0.
                        ' Non-empty text that is not numeric is stored as price 0.
                        If lPriceID = 0 And sVarText <> "" Then
                            Select Case lType
                                Case 1
                                    lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts")
                                    sdbInsert = "INSERT INTO tdPriceListProducts (PriceID,ProductID,PriceListID,Quantity,Price,VariantID) VALUES (" &
                                                   lPriceID & "," & lProductID & "," &
                                                   lAddID & ",0," & Str(CDec(dPrice)) & "," &
                                                          lVariantID & ")"
                                Case 2
                                    lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices")
                                    sdbInsert = "INSERT INTO tdProductSupplierPrices (PriceID,ProductID,SupplierID,Quantity,Price,VariantID) VALUES (" &
                                                   lPriceID & "," & lProductID & "," &
                                                   lAddID & ",0," & Str(CDec(dPrice)) & "," &
                                                          lVariantID & ")"
                                Case 3
                                    lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductCustomerPrices")
                                    sdbInsert = "INSERT INTO tdProductCustomerPrices (PriceID,ProductID,CustomerID,Quantity,Price,VariantID) VALUES (" &
                                                   lPriceID & "," & lProductID & "," &
                                                   lAddID & ",0," & Str(CDec(dPrice)) & "," &
                                                          lVariantID & ")"
                                Case 4
                                    lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdProductProjectPrices")
                                    sdbInsert = "INSERT INTO tdProductProjectPrices (PriceID,ProductID,ProjectID,Quantity,Price,VariantID) VALUES (" &
                                                  lPriceID & "," & lProductID & "," &
                                                  lAddID & ",0," & Str(CDec(dPrice)) & "," &
                                                         lVariantID & ")"
                                Case 5
                                    lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductPrices")
                                    sdbInsert = "INSERT INTO tdSupplierProjectProductPrices (PriceID,ProductID,SupplierProjectID,Quantity,Price,VariantID) VALUES (" &
                                               lPriceID & "," & lProductID & "," &
                                               lAddID & ",0," & Str(CDec(dPrice)) & "," &
                                                      lVariantID & ")"

                            End Select
                            ' A result other than 1 is only logged, with the type included in the
                            ' message, and the walk moves on to the next node.
                            If glDBExecute(oClientInfo, sdbInsert) <> 1 Then
                                oClientInfo.LogSysEvent("Error writing price:" & "Type" & lType & ":" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                            End If
                        Else
                            ' Clearing the field in the dialog removes the existing base price
                            ' row, and the delete uses its PriceID as the key.
                            If lPriceID <> 0 And sVarText = "" Then
                                Select Case lType
                                    Case 1
                                        glDBDelete(oClientInfo, "tdPriceListProducts",
                                              "PriceID=" & lPriceID)
                                    Case 2
                                        glDBDelete(oClientInfo, "tdProductSupplierPrices",
                                             "PriceID=" & lPriceID)
                                    Case 3
                                        glDBDelete(oClientInfo, "tdProductCustomerPrices",
                                             "PriceID=" & lPriceID)
                                    Case 4
                                        glDBDelete(oClientInfo, "tdProductProjectPrices",
                                           "PriceID=" & lPriceID)
                                    Case 5
                                        glDBDelete(oClientInfo, "tdSupplierProjectProductPrices",
                                           "PriceID=" & lPriceID)
                                End Select
                            Else
                                ' Reached with an existing row and non-empty text, and the price
                                ' is overwritten; with no row and empty text, nothing is written
                                ' at all.
                                If lPriceID <> 0 Then
                                    Select Case lType
                                        Case 1
                                            If glDBUpdate(oClientInfo, "tdPriceListProducts", "Price=" & Str(CDec(dPrice)),
                                                     "ProductID=" & lProductID &
                                                           " AND PriceListID=" & lAddID & " AND Quantity=0" & " AND VariantID=" & lVariantID) <> 1 Then
                                                oClientInfo.LogSysEvent("Error updating pricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                            End If
                                        Case 2
                                            If glDBUpdate(oClientInfo, "tdProductSupplierPrices", "Price=" & Str(CDec(dPrice)),
                                                      "ProductID=" & lProductID &
                                                           " AND SupplierID=" & lAddID & " AND Quantity=0 AND VariantID=" & lVariantID) <> 1 Then
                                                oClientInfo.LogSysEvent("Error updating supplierpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                            End If
                                        Case 3
                                            If glDBUpdate(oClientInfo, "tdProductCustomerPrices", "Price=" & Str(CDec(dPrice)),
                                                     "ProductID=" & lProductID &
                                                           " AND CustomerID=" & lAddID & " AND Quantity=0" & " AND VariantID=" & lVariantID) <> 1 Then
                                                oClientInfo.LogSysEvent("Error updating customerpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                            End If
                                        Case 4
                                            If glDBUpdate(oClientInfo, "tdProductProjectPrices", "Price=" & Str(CDec(dPrice)),
                                                    "ProductID=" & lProductID &
                                                           " AND ProjectID=" & lAddID & " AND Quantity=0" & " AND VariantID=" & lVariantID) <> 1 Then
                                                oClientInfo.LogSysEvent("Error updating projectpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                            End If
                                        Case 5
                                            If glDBUpdate(oClientInfo, "tdSupplierProjectProductPrices", "Price=" & Str(CDec(dPrice)),
                                                     "ProductID=" & lProductID & " AND SupplierProjectID=" & lAddID & " AND Quantity=0" & " AND VariantID=" & lVariantID) <> 1 Then
                                                oClientInfo.LogSysEvent("Error updating Supplierprojectpricelists:" & lPriceID & "-ProductID:" & lProductID & "-VariantID:" & lVariantID)
                                            End If
                                    End Select
                                End If

                            End If
                        End If
                    End If
                End If
            Next

            ' True is set only after every node has been processed; logged write failures inside
            ' the loop do not change it.
            gbSaveVariantPriceLists = True

		Catch oEx
            ' The return value is never assigned on this path, so the Boolean function returns
            ' False after the message is logged.
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbSaveVariantPriceLists : " & oEx.Message)
		End Try

    End Function


End Class
