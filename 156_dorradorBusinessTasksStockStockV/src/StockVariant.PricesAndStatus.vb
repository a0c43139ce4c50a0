' Reads variant data for a product from the data source: whether a variant is valid on a date, its
' base price or discount for a list, supplier, customer, project or supplier project, its stock
' notification thresholds overall or per division, a ValidFrom/ValidTo key, and every combination
' of its mandatory dimension values. All methods are shared and keep no state; each takes a
' ClientInfo that it passes to the data helpers and uses to log caught exceptions. Price and
' discount lookups choose the table from a type code and read only the row with Quantity 0. The
' division-aware notification methods fall back to the variant-level ones for division 0, and the
' combination builder calls itself once for each value of each dimension.
Imports System.Runtime.InteropServices

Imports dorrador.Sys.Constants
Imports dorrador.BusinessTasks.Stock.Stock
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main.GeneralProperties

Partial Public Class StockVariant

    ''' <summary>
    ''' Validity is a row check followed by a flag check. The dDate window (ValidFrom and ValidTo
    ''' are both inclusive and NULL means open) decides first. IsExpired can then only turn a True
    ''' result into False. A missing row stays True unless a general property says otherwise. If an
    ''' exception is caught, the value assigned so far is returned.
    ''' </summary>
    Public Shared Function gbGetVariantStatus(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, Optional ByVal dDate As DateTime = Nothing) As Boolean
        Try

            Dim rs As dorrador.Sys.Data.Recordset
            ' Any dDate that gbDate rejects, including the Nothing default, is replaced by today.
            ' From this point bDate is always True, so every found row gets the window check.
            Dim bDate As Boolean = dorrador.Sys.Tools.DataTypeFunctions.gbDate(dDate)

            If Not bDate Then
                dDate = Date.Today
                bDate = True
            End If

            ' The result starts as True so that a variant with no row counts as valid unless the
            ' NonExistingVariantsAreExpired branch below clears it.
            gbGetVariantStatus = True

            rs = grsGetDBRecordset(oClientInfo, "*", "tdProductVariants", "ProductID=" & lProductID & " AND VariantID=" & lVariantID,
                                   , , wfEnumDataSources.wfDataSourceData)

            ' Worked cases for dDate = today: ValidFrom NULL and ValidTo yesterday gives False;
            ' ValidFrom today and ValidTo NULL gives True; ValidFrom tomorrow gives False whatever
            ' ValidTo holds. A ValidTo equal to dDate still counts as valid.
            If Not rs.EOF Then
                If bDate Then
                    If IsDBNull(rs.Fields("ValidFrom").Value) Then
                        If IsDBNull(rs.Fields("ValidTo").Value) Then
                            'ValidFrom und ValidTo sind NULL, daher immer gültig
                            gbGetVariantStatus = True
                        Else
                            If rs.Fields("ValidTo").dtValue >= dDate Then
                                'ValidFrom ist NULL und ValidTo liegt in der Zukunft - Variante existiert
                                gbGetVariantStatus = True
                            Else
                                'ValidFrom ist NULL und ValidTo liegt in der Vergangenheit 
                                gbGetVariantStatus = False
                            End If
                        End If
                    Else
                        If rs.Fields("ValidFrom").dtValue <= dDate Then
                            If Not IsDBNull(rs.Fields("ValidTo").Value) Then
                                If rs.Fields("ValidTo").dtValue >= dDate Then
                                    'ValidFrom ist kleiner Date und ValidTo liegt in der Zukunft - Variante existiert
                                    gbGetVariantStatus = True
                                Else
                                    'ValidFrom ist kleiner Date und ValidTo liegt in der Vergangenheit - Variante existierte, existiert aber nicht mehr 
                                    gbGetVariantStatus = False
                                End If
                            Else
                                'ValidFrom ist kleiner Date und ValidTo ist NULL - Variante existiert
                                gbGetVariantStatus = True
                            End If
                        Else
                            'ValidFrom ist größer Date  - Variante existiert noch nicht
                            gbGetVariantStatus = False
                        End If
                    End If
                End If
                ' IsExpired is read only when the window passed, so a flagged variant is invalid
                ' even inside its date range.
                If gbGetVariantStatus Then
                    gbGetVariantStatus = Not rs.Fields("IsExpired").bValue
                End If
            Else
                ' With the property set, a missing variant is treated as expired only if the
                ' product has at least one other variant row. A product with no variant rows at
                ' all keeps the True result.
                If gbGetGeneralProperty(oClientInfo, "NonExistingVariantsAreExpired") Then
                    If gbDBExists(oClientInfo, "VariantID", "tdProductVariants", "ProductID=" & lProductID, wfEnumDataSources.wfDataSourceData) Then
                        gbGetVariantStatus = False
                    End If
                End If
            End If
            rs.Close()

        Catch e As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbGetVariantStatus : " & e.Message)
        End Try
    End Function
    ''' <summary>
    ''' This overload passes a literal to the ByRef flag, so the caller never sees whether a price
    ''' row was found.
    ''' </summary>
    Shared Function gcGetVariantPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lAddID As Integer, ByVal lType As Integer) As Decimal
        Return gcGetVariantPrice(oClientInfo, lProductID, lVariantID, lAddID, lType, False)
    End Function

    ''' <summary>
    ''' lAddID holds the ID of the list, supplier, customer, project or supplier project that lType
    ''' selects. Only the Quantity=0 row is read, so quantity-scaled prices are ignored. The result
    ''' is 0 both for a real zero price and for a missing row. Only bPriceFound tells these apart,
    ''' and it is set only when a query ran without throwing.
    ''' </summary>
    Shared Function gcGetVariantPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lAddID As Integer, ByVal lType As Integer, ByRef bPriceFound As Boolean) As Decimal
        Try
            Dim rs As dorrador.Sys.Data.Recordset

            Select Case lType
                Case wfEnumBasesystemTypes.wfPriceListPrice
                    rs = grsGetDBRecordset(oClientInfo, "Price", "tdPriceListProducts", "ProductID=" & lProductID & " AND VariantID=" &
                                           lVariantID & " AND PriceListID=" & lAddID & " AND Quantity=0", , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfSupplierPrice
                    rs = grsGetDBRecordset(oClientInfo, "Price", "tdProductSupplierPrices", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND SupplierID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfCustomerSpecialPrice
                    rs = grsGetDBRecordset(oClientInfo, "Price", "tdProductCustomerPrices", "ProductID=" & lProductID & " AND " &
                                     "VariantID=" & lVariantID & " AND Quantity=0 AND CustomerID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfProjectPrice
                    rs = grsGetDBRecordset(oClientInfo, "Price", "tdProductProjectPrices", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND ProjectID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfSupplierProjectPrice
                    rs = grsGetDBRecordset(oClientInfo, "Price", "tdSupplierProjectProductPrices", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND SupplierProjectID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                ' For an unknown type the method logs, returns 0 and leaves bPriceFound with
                ' whatever value the caller passed in.
                Case Else
                    oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gcGetVariantPrice - unbekannter Typ:" & lType)
                    gcGetVariantPrice = 0.0#
                    Exit Function
            End Select
            ' If the filter matches several rows, only the first row's Price is used.
            If Not rs.EOF Then
                gcGetVariantPrice = rs.Fields("Price").cValue
                bPriceFound = True
            Else
                gcGetVariantPrice = 0.0#
                bPriceFound = False
            End If
            rs.Close()

        Catch e As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gcGetVariantPrice : " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' As with the price overload, the found flag is passed as a literal and its result is
    ''' discarded.
    ''' </summary>
    Shared Function gcGetVariantDiscount(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lAddID As Integer, ByVal lType As Integer) As Decimal
        Return gcGetVariantDiscount(oClientInfo, lProductID, lVariantID, lAddID, lType, False)
    End Function

    ''' <summary>
    ''' The lookup follows the same pattern as gcGetVariantPrice but reads Discount from the
    ''' discount tables. Apart from wfDiscountListDiscount, the branches reuse the price type codes
    ''' to select the supplier, customer, project and supplier-project discount tables.
    ''' </summary>
    Shared Function gcGetVariantDiscount(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lAddID As Integer, ByVal lType As Integer, ByRef bFoundDiscount As Boolean) As Decimal
        Try

            Dim rs As dorrador.Sys.Data.Recordset

            Select Case lType
                Case wfEnumBasesystemTypes.wfDiscountListDiscount
                    rs = grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountListProducts", "ProductID=" & lProductID & " AND VariantID=" &
                                           lVariantID & "AND DiscountListID=" & lAddID & " AND Quantity=0", , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfSupplierPrice
                    rs = grsGetDBRecordset(oClientInfo, "Discount", "tdProductSupplierDiscounts", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND SupplierID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfCustomerSpecialPrice
                    rs = grsGetDBRecordset(oClientInfo, "Discount", "tdProductCustomerDiscounts", "ProductID=" & lProductID & " AND " &
                                     "VariantID=" & lVariantID & " AND Quantity=0 AND CustomerID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfProjectPrice
                    rs = grsGetDBRecordset(oClientInfo, "Discount", "tdProductProjectDiscounts", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND ProjectID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                Case wfEnumBasesystemTypes.wfSupplierProjectPrice
                    rs = grsGetDBRecordset(oClientInfo, "Discount", "tdSupplierProjectProductDiscounts", "ProductID=" & lProductID & " AND " &
                                           "VariantID=" & lVariantID & " AND Quantity=0 AND SupplierProjectID=" & lAddID, , , wfEnumDataSources.wfDataSourceData)
                ' For an unknown type the method returns 0, logs the type code and leaves
                ' bFoundDiscount unchanged.
                Case Else
                    oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gcGetVariantPrice - unbekannter Typ:" & lType)
                    gcGetVariantDiscount = 0.0#
                    Exit Function
            End Select
            If Not rs.EOF Then
                gcGetVariantDiscount = rs.Fields("Discount").cValue
                bFoundDiscount = True
            Else
                gcGetVariantDiscount = 0.0#
                bFoundDiscount = False
            End If
            rs.Close()

        Catch e As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gcGetVariantDiscount : " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' This reads the variant-level minimum notification value from tdProductVariants and passes
    ''' 0.0# to gcGetDBValue as the fallback.
    ''' </summary>
    Shared Function gcGetVariantStockNotification(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Decimal
        Return gcGetDBValue(oClientInfo, "StockNotification", "tdProductVariants", "ProductID=" & lProductID & " AND VariantID=" & lVariantID,
                       0.0#, wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' This is the same lookup as above, but it reads the StockNotificationMax column.
    ''' </summary>
    Shared Function gcGetVariantStockNotificationMax(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Decimal
        Return gcGetDBValue(oClientInfo, "StockNotificationMax", "tdProductVariants", "ProductID=" & lProductID & " AND VariantID=" & lVariantID,
                       0.0#, wfEnumDataSources.wfDataSourceData)
    End Function


    ''' <summary>
    ''' Division 0 means the variant-level value. Any other number reads the per-division row, so
    ''' lDivisionNr = 3 queries tdProductStockNotifications with DivisionNr=3. When that division
    ''' has no row it does not fall back to the variant-level value and uses the 0.0# fallback
    ''' instead.
    ''' </summary>
    Shared Function gcGetVariantStockNotificationDiv(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lDivisionNr As Integer) As Decimal
        If lDivisionNr = 0 Then
            gcGetVariantStockNotificationDiv = gcGetVariantStockNotification(oClientInfo, lProductID, lVariantID)
        Else
            gcGetVariantStockNotificationDiv = gcGetDBValue(oClientInfo, "StockNotification", "tdProductStockNotifications",
                                                            "ProductID=" & lProductID & " AND VariantID=" & lVariantID & " AND DivisionNr=" & lDivisionNr, 0.0#, wfEnumDataSources.wfDataSourceData)
        End If
    End Function

    ''' <summary>
    ''' This mirrors gcGetVariantStockNotificationDiv for StockNotificationMax, with the same
    ''' division-0 rule and the same absence of a fallback for a missing division row.
    ''' </summary>
    Shared Function gcGetVariantStockNotificationMaxDiv(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lDivisionNr As Integer) As Decimal
        If lDivisionNr = 0 Then
            gcGetVariantStockNotificationMaxDiv = gcGetVariantStockNotificationMax(oClientInfo, lProductID, lVariantID)
        Else
            gcGetVariantStockNotificationMaxDiv = gcGetDBValue(oClientInfo, "StockNotificationMax", "tdProductStockNotifications",
                                                            "ProductID=" & lProductID & " AND VariantID=" & lVariantID & " AND DivisionNr=" & lDivisionNr, 0.0#, wfEnumDataSources.wfDataSourceData)
        End If
    End Function
    ''' <summary>
    ''' The result is the variant's ValidFrom and ValidTo text joined by "_". The bare "_" is
    ''' returned when there is no variant ID, no matching row, or a caught exception, so callers can
    ''' use the result as a grouping key.
    ''' </summary>
    Shared Function gsGetVariantValid(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As String
        ' This condition is true exactly when lVariantID is -1 or 0.
        If Not (lVariantID <> -1 AndAlso lVariantID <> 0) Then
            '19-10-2011 Standard -1 oder 0 für gar keine ID
            Return "_"
        End If
        Try
            Dim rs As FastRecordset
            Dim cp As New QueryParams
            cp.AddParam("ProductID", lProductID)
            cp.AddParam("VariantID", lVariantID)

            ' Unlike the other lookups here, the IDs are passed as query parameters rather than
            ' concatenated into the filter text.
            rs = gfrsGetFastRecordsetPQ(oClientInfo, "ValidFrom,ValidTo", "tdProductVariants", "ProductID=@ProductID" &
                                            " AND VariantID=@VariantID", cp, "", "", wfEnumDataSources.wfDataSourceData)
            If rs.EOF Then
                'Wenn die Variante nicht mehr existiert, dann wird der Platzhalter zurückgegeben 
                Return "_"
            End If
            '23-11-2011 Nur noch Nur noch Filtern auf ValidFrom-ValidTo
            Return rs(0).sValue & "_" & rs(1).sValue
        Catch ex As Exception
            oClientInfo.LogSysEvent("wfStockVariants.StockVariant.gsGetVariantValid: " & ex.Message)
        End Try
        Return "_"
    End Function
    ''' <summary>
    ''' This builds a ";"-terminated list of every combination of values of the product's mandatory
    ''' dimensions, leaving out serial-number, charge and version dimensions. Each call handles the
    ''' first remaining dimension. For each value it extends sInit and recurses with that dimension
    ''' excluded through sClause. sCombination accumulates results across calls. With bIDs, an entry
    ''' looks like "4-10_7-20" (dimension-value pairs joined by "_"); without it, entries are value
    ''' descriptions joined by " / ".
    ''' </summary>
    Shared Function gsGetVariantCombination(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sCombination As String,
                                            ByVal sClause As String, ByVal sInit As String, ByVal bIDs As Boolean) As String
        Dim lDimensionID As Int32
        Dim lValueID As Int32

        Dim rs As Recordset
        Dim sNewClause As String
        Dim sNewInit As String
        Dim sSQL As String

        sNewClause = ""
        sNewInit = ""

        Try
            sSQL = "SELECT tdProductDimensions.DimensionID, tdDimensionValues.ValueID," &
                                    "ValueDesc " &
                            "FROM tdProductDimensions INNER JOIN tdDimensionValues " &
                            "ON tdProductDimensions.DimensionID=tdDimensionValues.DimensionID" &
                             " INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID" &
                             " inner join tdDimensionTypes on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType" &
                           " WHERE tdProductDimensions.ProductID=" & lProductID &
                           " AND Mandetory=-1 AND IsSerialNumber=0 and isCharge=0 and isVersion=0"

            ' sClause is appended straight after the fixed conditions, so it must begin with its
            ' own connector such as " AND".
            If sClause <> "" Then sSQL = sSQL & sClause
            ' The loop below detects a new value or a new dimension by comparing each row with the
            ' previous one. This only works if each dimension's rows are contiguous, which this
            ' ordering guarantees.
            sSQL = sSQL & " ORDER BY tdProductDimensions.OrderIndex, tdDimensionValues.ValueID"

            rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            ' Trace for dimension A (values a1, a2) then B (values b1, b2). At a2 the code
            ' recurses with prefix "a1" and A excluded, which yields "a1 / b1;a1 / b2;". At the
            ' first B row it recurses with "a2" and then returns, giving "a1 / b1;a1 / b2;a2 /
            ' b1;a2 / b2;".
            If Not rs.EOF Then
                lValueID = rs.Fields("ValueID").lValue
                lDimensionID = rs.Fields("DimensionID").lValue
                While Not rs.EOF
                    ' A value change means the previous value's prefix is complete for this
                    ' dimension, so the remaining dimensions are expanded for that prefix before
                    ' moving on.
                    If lValueID <> rs.Fields("ValueID").lValue Then
                        sCombination = gsGetVariantCombination(oClientInfo, lProductID, sCombination, sNewClause, sNewInit, bIDs)
                        ' Reaching a row of the next dimension means every value of the current
                        ' dimension has been expanded. The deeper calls have already covered the
                        ' later dimensions, so this call stops here.
                        If lDimensionID <> rs.Fields("DimensionID").lValue Then
                            gsGetVariantCombination = sCombination
                            Exit Function
                        End If
                    End If
                    ' An empty sInit marks the first dimension, so no separator is put before the
                    ' first element.
                    If sInit <> "" Then
                        If bIDs Then
                            sNewInit = sInit & "_" & rs.Fields("DimensionID").sValue & "-" & rs.Fields("ValueID").sValue
                        Else
                            sNewInit = sInit & " / " & rs.Fields("ValueDesc").sValue
                        End If
                    Else
                        If bIDs Then
                            sNewInit = rs.Fields("DimensionID").sValue & "-" & rs.Fields("ValueID").sValue
                        Else
                            sNewInit = rs.Fields("ValueDesc").sValue
                        End If

                    End If

                    ' The next level excludes every dimension fixed so far by chaining one more
                    ' DimensionID<> condition onto the caller's clause.
                    sNewClause = sClause & " AND tdProductDimensions.DimensionID<>" & rs.Fields("DimensionID").sValue

                    lValueID = rs.Fields("ValueID").lValue
                    lDimensionID = rs.Fields("DimensionID").lValue

                    rs.MoveNext()
                End While
            Else
                ' This is the base case: no dimensions remain, so the accumulated prefix becomes
                ' one finished entry. For a product without mandatory dimensions at the top level,
                ' the result is sCombination followed by ";".
                gsGetVariantCombination = sCombination & sInit & ";"
                rs.Close()
                Exit Function
            End If
            rs.Close()
            ' The loop ended without a dimension change, so the current dimension is the last one.
            ' Its final value still needs its own entry, and no further recursion is needed for
            ' it.
            gsGetVariantCombination = sCombination & sNewInit & ";"
            Exit Function

        Catch e As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetVariantCombination : " & e.Message)
        End Try
        ' This line is reached only after a caught exception, and the method then returns an empty
        ' string instead of the accumulated sCombination.
        Return ""
    End Function
End Class
