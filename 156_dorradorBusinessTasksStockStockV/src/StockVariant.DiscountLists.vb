' Saves a product's per-variant discount tiers from a dialog XML into one of five discount tables.
' lType picks the table, and lAddID is that table's owning key: discount list, supplier, customer,
' project or supplier project. Each child of the DlgParams node is handled in one of two ways. A
' child whose name holds txtDiscountList carries a nested XML document of quantity/discount pairs,
' which replaces all tiers with Quantity>0 for that variant. Any other child carries one base
' discount, stored as the row with Quantity=0. In both cases the variant is created or resolved
' first, and the rows are then written.
Imports dorrador.Sys.Util.SqlHelper
Imports dorrador.Sys.FileAccess
Imports dorrador.Sys.Tools.CConv
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.JSON
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods1
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.Misc
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Util
Imports dorrador.Sys.Util.ConversionHelper
Imports dorrador.Sys.Xml

Partial Public Class StockVariant


    '******************************************************************************
    'procedure		:	gbSaveVariantDiscountLists
    'description	:	speichert die Rabattstaffeln der Varianten eines Artikels aus XML
    '******************************************************************************
    Public Shared Function gbSaveVariantDiscountLists(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lAddID As Integer, ByVal oXML As XmlDocument, ByVal lType As Integer) As Boolean
        ' Holds the key of the row found by lookup or newly issued by glGetNextRecordID; a value
        ' of 0 means no matching row, and that decides between insert and update.
        Dim lDiscountID As Integer
        Dim cDiscount As Decimal
        Dim cQuantity As Decimal
        Dim oXMLChild As XmlNode
        Dim oXMLDetail As XmlNode
        ' Variant parameters reformatted for gsXMLGetVariant: a "0$:$" prefix, with "-" turned
        ' into "$,$" and "_" turned into "$;$".
        Dim sVariantParams As String
        ' The variant part of the current child's node name, taken raw from the name and passed
        ' unchanged to glGetVariantID.
        Dim sNowVariantParams As String
        Dim oNewXML As XmlDocument
        Dim oSourceNode As XmlNode
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sSql As String = ""
        Dim sValue As String
        Dim sXML As String

        ' Any exception ends processing of all remaining children; it is logged in the Catch
        ' block, and the function then returns its default value of False.
        Try

            ' The outer loop enumerates the children of this node; the variable is reused further
            ' down for the nested document, as explained there.
            oSourceNode = oXML.selectSingleNode("//DlgParams")

            ' Variantenname
            sNowVariantParams = ""
            i = 0
            ' Each child is either a nested tier list or a single base discount; the two cases are
            ' told apart only by whether the node name contains txtDiscountList.
            For Each oXMLChild In oSourceNode.childNodes
                i += 1
                If (InStr(1, oXMLChild.nodeName, "txtDiscountList", True) > 0) Then
                    ' The variant part is whatever remains of the node name after the
                    ' txtDiscountList marker is removed, e.g. "txtDiscountList12-3_7" gives
                    ' "12-3_7".
                    sNowVariantParams = Replace(oXMLChild.nodeName, "txtDiscountList", "", True)
                    ' Continuing the example, "12-3_7" becomes "0$:$12$,$3$;$7"; the raw form
                    ' "12-3_7" stays in sNowVariantParams for the ID lookup.
                    sVariantParams = "0$:$" & Replace(Replace(sNowVariantParams, "-", "$,$", True), "_", "$;$", True)
                    If oXMLChild.text <> "" Then
                        ' The child's text is an encoded XML document; after decoding, an empty
                        ' result or one that does not load is skipped silently, and nothing is
                        ' deleted for that variant.
                        sXML = msXMLDecode(oXMLChild.text)
                        If sXML <> "" Then
                            oNewXML = New XmlDocument
                            If oNewXML.loadXML(sXML) Then
                                ' Counter for pairing quantity and discount nodes; it restarts for
                                ' every nested document.
                                j = 0
                                'Zunächst neue VariantenID holen
                                gsXMLGetVariant(oClientInfo, lProductID, sVariantParams, "")
                                ' A result of 0 means no variant could be resolved; in that case
                                ' nothing is deleted or written for this child, although the
                                ' nested nodes are still walked.
                                k = glGetVariantID(oClientInfo, lProductID, sNowVariantParams)

                                ' Reassigning this variable does not disturb the outer For Each,
                                ' because its enumerator was taken from the original node list
                                ' when the loop began.
                                oSourceNode = oNewXML.selectSingleNode("DlgParams")

                                'alte Datensätze löschen
                                If k <> 0 Then
                                ' Every existing tier with Quantity>0 for this product, owner and
                                ' variant is removed before the new pairs are written; the base
                                ' row with Quantity=0 is left in place. Tiers missing from the new
                                ' XML therefore disappear.
                                Select Case lType
                                    Case 1
                                        'Öffentliche Pricelists
                                        glDBDelete(oClientInfo, "tdDiscountListProducts", "ProductID=" & lProductID & " AND DiscountListID=" & lAddID & " AND Quantity>0 AND VariantID=" & k)
                                    Case 2
                                        'Lieferantenpricelists
                                        glDBDelete(oClientInfo, "tdProductSupplierDiscounts", "ProductID=" & lProductID & " AND SupplierID=" & lAddID & " AND Quantity>0 AND VariantID=" & k)
                                    Case 3
                                        'Kundenpricelists
                                        glDBDelete(oClientInfo, "tdProductCustomerDiscounts", "ProductID=" & lProductID & " AND CustomerID=" & lAddID & " AND Quantity>0 AND VariantID=" & k)
                                    Case 4
                                        'Projectpricelist
                                        glDBDelete(oClientInfo, "tdProductProjectDiscounts", "ProductID=" & lProductID & " AND ProjectID=" & lAddID & " AND Quantity>0 AND VariantID=" & k)
                                    Case 5
                                        'Project Supplierpricelist
                                        glDBDelete(oClientInfo, "tdSupplierProjectProductDiscounts", "ProductID=" & lProductID & " AND SupplierProjectID=" & lAddID & " AND Quantity>0 AND VariantID=" & k)

                                End Select
                                End If

                                ' Nested children are expected in order as quantity node then
                                ' discount node; j counts every child, whatever its name, so the
                                ' pairing depends purely on position.
                                For Each oXMLDetail In oSourceNode.childNodes
                                    j = j + 1
                                    ' A non-numeric or empty quantity becomes 0, which later stops
                                    ' the pair from being saved.
                                    If (InStr(1, oXMLDetail.nodeName, "txtQuantity", True) > 0) Then
                                        If IsNumeric(oXMLDetail.text) Then
                                            cQuantity = gcCCur(oXMLDetail.text)
                                        Else
                                            cQuantity = 0
                                        End If

                                    End If
                                    ' The discount is parsed in the same way; a node name that
                                    ' matched neither test leaves the previous value of cQuantity
                                    ' or cDiscount unchanged.
                                    If (InStr(1, oXMLDetail.nodeName, "txtDiscount", True) > 0) Then
                                        If IsNumeric(oXMLDetail.text) Then
                                            cDiscount = gcCCur(oXMLDetail.text)
                                        Else
                                            cDiscount = 0
                                        End If
                                    End If
                                    ' The pair is acted on only at every second child. For
                                    ' example, txtQuantity1="10" and txtDiscount1="5" give j=1
                                    ' then j=2, which saves quantity 10 with discount 5 and resets
                                    ' j to 0.
                                    If j = 2 Then
                                        j = 0
                                        ' Pairs where the quantity or the discount is 0 are
                                        ' skipped; because the old tiers were already deleted,
                                        ' such a tier is in effect removed.
                                        If cQuantity <> 0 And cDiscount <> 0 Then
                                            ' Since the tiers were just cleared, the lookup below
                                            ' finds a row only if the same quantity appears
                                            ' earlier in this nested document. In that case the
                                            ' later discount overwrites the earlier one instead of
                                            ' creating a duplicate row.
                                            If k <> 0 Then
                                                Select Case lType
                                                    ' Str formats the decimal with a period as the
                                                    ' separator, whatever the current culture, so the
                                                    ' value can be embedded straight into the SQL text.
                                                    Case 1
                                                        'Öffentliche Pricelists
                                                        lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdDiscountListProducts", "ProductID=" & lProductID & " AND DiscountListID=" & lAddID & " AND Quantity=" & Str(cQuantity) & " AND VariantID=" & k, 0)
                                                    Case 2
                                                        'Lieferantenpricelists
                                                        lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductSupplierDiscounts", "ProductID=" & lProductID & " AND SupplierID=" & lAddID & " AND Quantity=" & Str(cQuantity) & " AND VariantID=" & k, 0)
                                                    Case 3
                                                        'Kundenpricelists
                                                        lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductCustomerDiscounts", "ProductID=" & lProductID & " AND CustomerID=" & lAddID & " AND Quantity=" & Str(cQuantity) & " AND VariantID=" & k, 0)
                                                    Case 4
                                                        'Projectpricelist
                                                        lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductProjectDiscounts", "ProductID=" & lProductID & " AND ProjectID=" & lAddID & " AND Quantity=" & Str(cQuantity) & " AND VariantID=" & k, 0)
                                                    Case 5
                                                        'Project Supplierpricelist
                                                        lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdSupplierProjectProductDiscounts", "ProductID=" & lProductID & " AND SupplierProjectID=" & lAddID & " AND Quantity=" & Str(cQuantity) & " AND VariantID=" & k, 0)

                                                End Select
                                                ' No row exists for this quantity, so a new key is
                                                ' issued for the chosen table and an INSERT
                                                ' statement is built with all six columns.
                                                If lDiscountID = 0 Then
                                                    Select Case lType
                                                        Case 1
                                                            'Öffentliche Pricelists
                                                            lDiscountID = glGetNextRecordID(oClientInfo, "tdDiscountListProducts")
                                                            sSql = "INSERT INTO tdDiscountListProducts (DiscountID,ProductID,DiscountListID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & "," & Str(cQuantity) & "," & Str(cDiscount) & "," & k & ")"
                                                        Case 2
                                                            'Lieferantenpricelists
                                                            lDiscountID = glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts")
                                                            sSql = "INSERT INTO tdProductSupplierDiscounts (DiscountID,ProductID,SupplierID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & "," & Str(cQuantity) & "," & Str(cDiscount) & "," & k & ")"
                                                        Case 3
                                                            'Kundenpricelists
                                                            lDiscountID = glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts")
                                                            sSql = "INSERT INTO tdProductCustomerDiscounts (DiscountID,ProductID,CustomerID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & "," & Str(cQuantity) & "," & Str(cDiscount) & "," & k & ")"
                                                        Case 4
                                                            'Projectpricelist
                                                            lDiscountID = glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts")
                                                            sSql = "INSERT INTO tdProductProjectDiscounts (DiscountID,ProductID,ProjectID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & "," & Str(cQuantity) & "," & Str(cDiscount) & "," & k & ")"
                                                        Case 5
                                                            'Project Supplierpricelist
                                                            lDiscountID = glGetNextRecordID(oClientInfo, "tdSupplierProjectProductDiscounts")
                                                            sSql = "INSERT INTO tdSupplierProjectProductDiscounts (DiscountID,ProductID,SupplierProjectID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & "," & Str(cQuantity) & "," & Str(cDiscount) & "," & k & ")"

                                                    End Select
                                                    ' A statement that does not report exactly one
                                                    ' affected row is logged and processing continues
                                                    ' with the next pair; the function still returns
                                                    ' True.
                                                    If glDBExecute(oClientInfo, sSql) <> 1 Then
                                                        Call oClientInfo.LogSysEvent("Error writing Discountlists:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                                    End If
                                                Else
                                                    ' The row already exists for this quantity, so only
                                                    ' its Discount is changed, with the row addressed by
                                                    ' the key found above.
                                                    Select Case lType
                                                        Case 1
                                                            'Öffentliche Pricelists
                                                            If glDBUpdate(oClientInfo, "tdDiscountListProducts", "Discount=" & Str(cDiscount), "DiscountID=" & lDiscountID) <> 1 Then
                                                                Call oClientInfo.LogSysEvent("Error updating discountlists:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                                            End If
                                                        Case 2
                                                            'Lieferantenpricelists
                                                            If glDBUpdate(oClientInfo, "tdProductSupplierDiscounts", "Discount=" & Str(cDiscount), "DiscountID=" & lDiscountID) <> 1 Then
                                                                Call oClientInfo.LogSysEvent("Error updating tdProductSupplierDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                                            End If
                                                        Case 3
                                                            'Kundenpricelists
                                                            If glDBUpdate(oClientInfo, "tdProductCustomerDiscounts", "Discount=" & Str(cDiscount), "DiscountID=" & lDiscountID) <> 1 Then
                                                                Call oClientInfo.LogSysEvent("Error updating tdProductCustomerDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                                            End If
                                                        Case 4
                                                            'Projectpricelist
                                                            If glDBUpdate(oClientInfo, "tdProductProjectDiscounts", "Discount=" & Str(cDiscount), "DiscountID=" & lDiscountID) <> 1 Then
                                                                Call oClientInfo.LogSysEvent("Error updating tdProductProjectDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                                            End If
                                                        Case 5
                                                            'Project Supplierpricelist
                                                            If glDBUpdate(oClientInfo, "tdSupplierProjectProductDiscounts", "Discount=" & Str(cDiscount), "DiscountID=" & lDiscountID) <> 1 Then
                                                                Call oClientInfo.LogSysEvent("Error updating tdSupplierProjectProductDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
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
                    ' Non-list children carry a single base discount for one variant; an empty
                    ' text means the base row should be removed.
                    sValue = oXMLChild.text
                    ' The variant part is what remains after "txt" and "Discount" are stripped,
                    ' e.g. "txtDiscount12-3" gives "12-3" and then "0$:$12$,$3" for
                    ' gsXMLGetVariant.
                    sNowVariantParams = Replace(Replace(oXMLChild.nodeName, "txt", "", True), "Discount", "", True)
                    sVariantParams = "0$:$" & Replace(Replace(sNowVariantParams, "-", "$,$", True), "_", "$;$", True)


                    ' A non-empty but non-numeric value is saved as a discount of 0, while an
                    ' empty value leads to deletion further down.
                    If IsNumeric(sValue) Then
                        cDiscount = gcCCur(sValue)
                    Else
                        cDiscount = 0
                    End If

                    'Zunächst neue VariantenID holen
                    gsXMLGetVariant(oClientInfo, lProductID, sVariantParams, "")
                    k = glGetVariantID(oClientInfo, lProductID, sNowVariantParams)

                    ' Without a variant ID this child is ignored completely.
                    If k <> 0 Then
                        ' The base discount is the row with Quantity=0 for this product, owner and
                        ' variant; lDiscountID becomes 0 when no such row exists.
                        Select Case lType
                            Case 1
                                'Öffentliche Pricelists
                                lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdDiscountListProducts", "ProductID=" & lProductID & " AND DiscountListID=" & lAddID & " AND Quantity=0 AND VariantID=" & k, 0)
                            Case 2
                                'Lieferantenpricelists
                                lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductSupplierDiscounts", "ProductID=" & lProductID & " AND SupplierID=" & lAddID & " AND Quantity=0 AND VariantID=" & k, 0)
                            Case 3
                                'Kundenpricelists
                                lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductCustomerDiscounts", "ProductID=" & lProductID & " AND CustomerID=" & lAddID & " AND Quantity=0 AND VariantID=" & k, 0)
                            Case 4
                                'Projectpricelist
                                lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdProductProjectDiscounts", "ProductID=" & lProductID & " AND ProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & k, 0)
                            Case 5
                                'Project Supplierpricelist
                                lDiscountID = glGetDBValue(oClientInfo, "DiscountID", "tdSupplierProjectProductDiscounts", "ProductID=" & lProductID & " AND SupplierProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & k, 0)

                        End Select
                        ' There are four outcomes. No row with a value inserts; a row with empty
                        ' text deletes; a row with a value updates; no row with empty text does
                        ' nothing.
                        If lDiscountID = 0 And sValue <> "" Then
                            Select Case lType
                                Case 1
                                    'Öffentliche Pricelists
                                    lDiscountID = glGetNextRecordID(oClientInfo, "tdDiscountListProducts")
                                    sSql = "INSERT INTO tdDiscountListProducts (DiscountID,ProductID,DiscountListID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & ",0," & Str(cDiscount) & "," & k & ")"
                                Case 2
                                    'Lieferantenpricelists
                                    lDiscountID = glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts")
                                    sSql = "INSERT INTO tdProductSupplierDiscounts (DiscountID,ProductID,SupplierID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & ",0," & Str(cDiscount) & "," & k & ")"
                                Case 3
                                    'Kundenpricelists
                                    lDiscountID = glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts")
                                    sSql = "INSERT INTO tdProductCustomerDiscounts (DiscountID,ProductID,CustomerID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & ",0," & Str(cDiscount) & "," & k & ")"
                                Case 4
                                    'Projectpricelist
                                    lDiscountID = glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts")
                                    sSql = "INSERT INTO tdProductProjectDiscounts (DiscountID,ProductID,ProjectID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & ",0," & Str(cDiscount) & "," & k & ")"
                                Case 5
                                    'Project Supplierpricelist
                                    lDiscountID = glGetNextRecordID(oClientInfo, "tdSupplierProjectProductDiscounts")
                                    sSql = "INSERT INTO tdSupplierProjectProductDiscounts (DiscountID,ProductID,SupplierProjectID,Quantity,Discount,VariantID) VALUES (" & lDiscountID & "," & lProductID & "," & lAddID & ",0," & Str(cDiscount) & "," & k & ")"

                            End Select
                            ' A failed or non-single-row insert is only logged.
                            If glDBExecute(oClientInfo, sSql) <> 1 Then
                                Call oClientInfo.LogSysEvent("Error writing Discount:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                            End If
                        Else
                            ' Deletion uses the key found above, so only the single base row is
                            ' removed.
                            If lDiscountID <> 0 And sValue = "" Then
                                'Zeile löschen
                                Select Case lType
                                    Case 1
                                        'Öffentliche Pricelists
                                        glDBDelete(oClientInfo, "tdDiscountListProducts", "DiscountID=" & lDiscountID)
                                    Case 2
                                        'Lieferantenpricelists
                                        glDBDelete(oClientInfo, "tdProductSupplierDiscounts", "DiscountID=" & lDiscountID)
                                    Case 3
                                        'Kundenpricelists
                                        glDBDelete(oClientInfo, "tdProductCustomerDiscounts", "DiscountID=" & lDiscountID)
                                    Case 4
                                        'Projectpricelist
                                        glDBDelete(oClientInfo, "tdProductProjectDiscounts", "DiscountID=" & lDiscountID)
                                    Case 5
                                        'Project Supplierpricelist
                                        glDBDelete(oClientInfo, "tdSupplierProjectProductDiscounts", "DiscountID=" & lDiscountID)

                                End Select
                            Else
                                ' The update addresses the rows by product, owner, Quantity=0 and
                                ' variant instead of by key. If more than one base row matches,
                                ' the affected count is not 1 and the update is logged as an
                                ' error.
                                If lDiscountID <> 0 Then
                                    Select Case lType
                                        Case 1
                                            'Öffentliche Pricelists
                                            If glDBUpdate(oClientInfo, "tdDiscountListProducts", "Discount=" & Str(cDiscount), "ProductID=" & lProductID & " AND DiscountListID=" & lAddID & " AND Quantity=0 AND VariantID=" & k) <> 1 Then
                                                Call oClientInfo.LogSysEvent("Error updating tdDiscountListProducts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                            End If
                                        Case 2
                                            'Lieferantenpricelists
                                            If glDBUpdate(oClientInfo, "tdProductSupplierDiscounts", "Discount=" & Str(cDiscount), "ProductID=" & lProductID & " AND SupplierID=" & lAddID & " AND Quantity=0 AND VariantID=" & k) <> 1 Then
                                                Call oClientInfo.LogSysEvent("Error updating tdProductSupplierDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                            End If
                                        Case 3
                                            'Kundenpricelists
                                            If glDBUpdate(oClientInfo, "tdProductCustomerDiscounts", "Discount=" & Str(cDiscount), "ProductID=" & lProductID & " AND CustomerID=" & lAddID & " AND Quantity=0 AND VariantID=" & k) <> 1 Then
                                                Call oClientInfo.LogSysEvent("Error updating tdProductCustomerDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                            End If
                                        Case 4
                                            'Projectpricelist
                                            If glDBUpdate(oClientInfo, "tdProductProjectDiscounts", "Discount=" & Str(cDiscount), "ProductID=" & lProductID & " AND ProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & k) <> 1 Then
                                                Call oClientInfo.LogSysEvent("Error updating tdProductProjectDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                            End If
                                        Case 5
                                            'Project Supplierpricelist
                                            If glDBUpdate(oClientInfo, "tdSupplierProjectProductDiscounts", "Discount=" & Str(cDiscount), "ProductID=" & lProductID & " AND SupplierProjectID=" & lAddID & " AND Quantity=0 AND VariantID=" & k) <> 1 Then
                                                Call oClientInfo.LogSysEvent("Error updating tdSupplierProjectProductDiscounts:" & lDiscountID & "-ProductID:" & lProductID & "-VariantID:" & k)
                                            End If

                                    End Select
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            ' True is returned once every child has been processed, even when individual writes
            ' were logged as failures.
            gbSaveVariantDiscountLists = True

        Catch e As Exception
            ' The exception message is logged under a fixed tag; the return value stays False.
            Call oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbSaveVariantDiscountLists : " & e.Message)

        End Try

    End Function

End Class
