' Creates and looks up product stock variants. Each variant is stored as a tdProductVariants row
' plus one tdDimensionCombinations row per dimension/value pair. gsXMLGetVariant parses a quantity
' and dimension string and splits the pairs by the tdDimensions Mandetory flag. When both kinds
' are present, it calls glSetVariantID to get or create the variant for the mandatory subset. It
' then finds or creates the variant for the full set and returns it as a Variant XML fragment.
' glSetVariantID finds a variant by its underscore-joined key or inserts it in a transaction,
' raising before and after events that handlers can use to cancel or adjust it; gsGetDimensions
' emits the same "$;$" and "$,$" pair format that gsXMLGetVariant reads.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Partial Public Class StockVariant

    ''' <summary>
    ''' Returns a &lt;Variant&gt; XML fragment with Quantity, VariantID, VariantDesc, VariantText
    ''' and IdentGroups, or an empty string after logging and rolling back if anything throws.
    ''' sCombinations has the form quantity$:$pairs, optionally followed by two more $:$ parts,
    ''' where pairs is dim$,$value joined by $;$. The part at index 2 is not read, and the part at
    ''' index 3 replaces the sIdentGroups argument.
    ''' </summary>
    Public Shared Function gsXMLGetVariant(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer,
                              ByVal sCombinations As String, ByVal sIdentGroups As String) As String
        Dim oCombinations As String()
        Dim oDim As String()
        Dim oAux As String()
        Dim sInsert, sSql, sAux, sResult, sQuantity As String
        Dim lCount, lVariantID, lCountParts, lCountIdents, lCountNoIdents, lResult, MainVariantID As Integer
        Dim rs As Recordset
        Dim rsB As Recordset
        Dim sVariantDesc As String = ""
        Dim sVariantText As String = ""
        Dim ls As String = ""
        Dim HierarhiMDim As String = ""
        Dim sVariantCombinations As String
        Try
            sInsert = "Insert into tdDimensionCombinations(VariantID,DimensionID,DimensionValueID) VALUES($1$,$2$,$3$)"
            ' Example: "5$:$3$,$12$;$4$,$7" gives quantity "5" and the pairs (3,12) and (4,7). At
            ' least two parts are needed, since index 1 is read unconditionally; with fewer, the
            ' exception reaches the catch and an empty string is returned.
            oCombinations = Split(sCombinations, "$:$")
            sQuantity = oCombinations(0)
            sAux = oCombinations(1)
            oDim = Split(sAux, "$;$")
            If UBound(oCombinations) > 2 Then
                sIdentGroups = oCombinations(3)
            End If

            sVariantCombinations = ""
            HierarhiMDim = ""

            For lCount = 0 To UBound(oDim)
                If lCountParts > 0 Then
                    ls = ls + " or "
                End If
                lCountParts = lCountParts + 1

                oAux = Split(oDim(lCount), "$,$")
                ' Each ID is normalised through glCInt and back to text, so the keys built below
                ' and the SQL literals carry the converted integers rather than the raw input.
                oAux(0) = CStr(glCInt(oAux(0)))
                oAux(1) = CStr(glCInt(oAux(1)))
                ' A value ID that glCInt turns into 0 stops processing at once. A placeholder
                ' Variant with Quantity 0 and VariantID 0 is returned before anything is written
                ' to the database, even if earlier pairs were valid.
                If glCInt(oAux(1)) = 0 Then

                    sResult = "<Variant>"
                    sResult = sResult + "<Quantity>"
                    sResult = sResult + "0"
                    sResult = sResult + "</Quantity>"
                    sResult = sResult + "<VariantID>"
                    sResult = sResult + "0"
                    sResult = sResult + "</VariantID>"
                    sResult = sResult + "<VariantDesc>"
                    sResult = sResult + ""
                    sResult = sResult + "</VariantDesc>"
                    sResult = sResult + "<VariantText>"
                    sResult = sResult + ""
                    sResult = sResult + "</VariantText>"
                    sResult = sResult + "<IdentGroups>"
                    sResult = sResult + ""
                    sResult = sResult + "</IdentGroups>"
                    sResult = sResult + "</Variant>"

                    Return sResult
                End If


                ls = ls + " dc.DimensionID=" + CStr(glCInt(oAux(0))) + " and dc.DimensionValueID=" + CStr(glCInt(oAux(1)))


                ' Pairs whose dimension has Mandetory set go into sVariantCombinations, the key of
                ' the variant made only of those dimensions; all other pairs are just counted.
                If glGetDBValue(oClientInfo, "Mandetory", "tdDimensions", "DimensionID=" + oAux(0), 0, wfEnumDataSources.wfDataSourceData) = True Then
                    lCountIdents = lCountIdents + 1
                    If sVariantCombinations <> "" Then
                        sVariantCombinations = sVariantCombinations + "_" + oAux(0) + "-" + oAux(1)
                    Else
                        sVariantCombinations = oAux(0) + "-" + oAux(1)
                    End If
                Else
                    lCountNoIdents = lCountNoIdents + 1
                End If


                ' HierarhiMDim is the key for the full set in input order. For example, with
                ' (3,12) mandatory and (4,7) not, HierarhiMDim is "3-12_4-7" and
                ' sVariantCombinations is "3-12".
                If HierarhiMDim <> "" Then
                    HierarhiMDim = HierarhiMDim + "_" + oAux(0) + "-" + oAux(1)
                Else
                    HierarhiMDim = oAux(0) + "-" + oAux(1)
                End If

            Next

            ' lResult classifies the set: 1 mixes mandatory and other dimensions, 2 has only
            ' mandatory ones, and 3 has none.
            If lCountIdents > 0 Then
                If lCountNoIdents > 0 Then
                    lResult = 1
                Else
                    lResult = 2
                End If
            Else
                lResult = 3
            End If

            ' Only in the mixed case is the mandatory-only variant found or created first; its ID
            ' becomes the MainVariantID of the full variant. This runs before the transaction
            ' below, and when it creates a row it commits that work itself.
            If lResult = 1 Then
                lVariantID = glSetVariantID(oClientInfo, lProductID, sVariantCombinations)
            End If

            ' The full key decides whether a variant already exists. If it does, its stored values
            ' are returned and nothing is written.
            rs = mrsGetVariantRS(oClientInfo, " VariantID , VariantDesc, VariantText", lProductID, HierarhiMDim)
            If rs.EOF Then
                ' The new ID is reserved before the transaction starts. For an all-mandatory set
                ' the variant is its own main variant; with no mandatory dimension, MainVariantID
                ' is stored as 0.
                MainVariantID = glGetNextRecordID(oClientInfo, "tdProductVariants")

                If lResult = 2 Then
                    lVariantID = MainVariantID
                End If

                If lResult = 3 Then
                    lVariantID = 0
                End If

                ' The combination rows for every pair, the tdProductVariants row and the commit
                ' form one transaction. A failure in between reaches the catch, which rolls it
                ' back.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                For lCount = 0 To UBound(oDim)
                    oAux = Split(oDim(lCount), "$,$")
                    oAux(0) = CStr(glCInt(oAux(0)))
                    oAux(1) = CStr(glCInt(oAux(1)))
                    sSql = Replace(sInsert, "$1$", CStr(MainVariantID), True)
                    sSql = Replace(sSql, "$2$", oAux(0), True)
                    sSql = Replace(sSql, "$3$", oAux(1), True)
                    glDBExecute(oClientInfo, sSql)
                    If sVariantDesc <> "" Then
                        sVariantDesc = sVariantDesc + " / "
                    End If
                    If sVariantText <> "" Then
                        sVariantText = sVariantText + vbCrLf()
                    End If
                    ' IsCharge = -1 marks a dimension whose values are charges, so the text comes
                    ' from tdCharges.ChargeNumber keyed by the value ID; otherwise it comes from
                    ' tdDimensionValues.ValueDesc. Description parts are joined with " / ", and
                    ' text lines are joined with CRLF as DimensionName:value.
                    rsB = grsGetDBRecordset(oClientInfo, "IsCharge", "tdDimensions as d inner join tdDimensionTypes as dt on d.DimensionType = dt.DimensionTypeID",
                                                "DimensionID = " + oAux(0), "", "", wfEnumDataSources.wfDataSourceData)
                    If rsB.Fields("IsCharge").lValue = -1 Then
                        sVariantDesc = sVariantDesc + gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" + oAux(1), "", wfEnumDataSources.wfDataSourceData)
                        sVariantText = sVariantText + gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + oAux(0), "", wfEnumDataSources.wfDataSourceData) + ":" + gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" + oAux(1), "", wfEnumDataSources.wfDataSourceData)
                    Else
                        sVariantDesc = sVariantDesc + gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + oAux(1), "", wfEnumDataSources.wfDataSourceData)
                        sVariantText = sVariantText + gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + oAux(0), "", wfEnumDataSources.wfDataSourceData) + ":" + gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + oAux(1), "", wfEnumDataSources.wfDataSourceData)
                    End If
                Next
                ' Only the description is cut to 255 characters; the text is stored whole.
                sVariantDesc = Left(sVariantDesc, 255)
                sSql = "Insert Into tdProductVariants(VariantID,ProductID,VariantDesc,IsExpired,MainVariantID,VariantText) VALUES($1$,$2$,$3$,0,$4$,$5$)"
                sSql = Replace(sSql, "$1$", CStr(MainVariantID), True)
                sSql = Replace(sSql, "$2$", CStr(lProductID), True)
                sSql = Replace(sSql, "$3$", sVariantDesc.gs2Sql, True)
                sSql = Replace(sSql, "$4$", CStr(lVariantID), True)
                sSql = Replace(sSql, "$5$", sVariantText.gs2Sql, True)
                glDBExecute(oClientInfo, sSql)
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

                ' The after event is raised only after the commit, so handlers see the saved rows.
                Dim oEventObject = New DynamicObject
                oEventObject.Prop("VariantID") = MainVariantID
                oEventObject.Prop("ProductID") = lProductID
                gbRaiseAfterEventObject(oClientInfo, "Stock", "SetVariantID", gsCStr(MainVariantID), oEventObject)

                ' Quantity and IdentGroups are inserted as given, while the description and text
                ' are XML-encoded.
                sResult = "<Variant>"
                sResult = sResult + "<Quantity>"
                sResult = sResult + sQuantity
                sResult = sResult + "</Quantity>"
                sResult = sResult + "<VariantID>"
                sResult = sResult + CStr(MainVariantID)
                sResult = sResult + "</VariantID>"
                sResult = sResult + "<VariantDesc>"
                sResult = sResult + gsXMLEncode(sVariantDesc)
                sResult = sResult + "</VariantDesc>"
                sResult = sResult + "<VariantText>"
                sResult = sResult + gsXMLEncode(sVariantText)
                sResult = sResult + "</VariantText>"
                sResult = sResult + "<IdentGroups>"
                sResult = sResult + sIdentGroups
                sResult = sResult + "</IdentGroups>"
                sResult = sResult + "</Variant>"
            Else
                ' An existing variant keeps its stored description and text; only Quantity and
                ' IdentGroups come from this call.
                sResult = "<Variant>"
                sResult = sResult + "<Quantity>"
                sResult = sResult + sQuantity
                sResult = sResult + "</Quantity>"
                sResult = sResult + "<VariantID>"
                sResult = sResult + rs.Fields("VariantID").sValue
                sResult = sResult + "</VariantID>"
                sResult = sResult + "<VariantDesc>"
                sResult = sResult + gsXMLEncode(rs.Fields("VariantDesc").sValue)
                sResult = sResult + "</VariantDesc>"
                sResult = sResult + "<VariantText>"
                sResult = sResult + gsXMLEncode(rs.Fields("VariantText").sValue)
                sResult = sResult + "</VariantText>"
                sResult = sResult + "<IdentGroups>"
                sResult = sResult + sIdentGroups
                sResult = sResult + "</IdentGroups>"
                sResult = sResult + "</Variant>"
            End If

            Return sResult

        Catch ex As Exception
            ' Every exception, including one caused by malformed input, ends here with an empty
            ' string, which callers must treat as failure.
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsXMLGetVariant " + ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Shorthand that neither rewrites the description of an existing variant nor forces a new one.
    ''' </summary>
    Public Shared Function glSetVariantID(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sCombinations As String) As Integer
        Return glSetVariantID(oClientInfo, lProductID, sCombinations, False)
    End Function

    ''' <summary>
    ''' Shorthand that never forces a new variant.
    ''' </summary>
    Public Shared Function glSetVariantID(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sCombinations As String, bUpdateDesc As Boolean) As Integer
        Return glSetVariantID(oClientInfo, lProductID, sCombinations, bUpdateDesc, False)
    End Function

    ''' <summary>
    ''' Returns the ID of the variant for sCombinations, a key of dim-value pairs joined by "_" such
    ''' as "3-12_4-7", creating the variant when none exists or when bForceNew is set. bUpdateDesc
    ''' only matters when an existing variant is found, so it has no effect together with bForceNew.
    ''' Returns 0 on any exception, and a handler-chosen ID (default 0) when the before event
    ''' cancels creation.
    ''' </summary>
    Public Shared Function glSetVariantID(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sCombinations As String, bUpdateDesc As Boolean, bForceNew As Boolean) As Integer
        Dim oDim As String()
        Dim oAux As String()
        Dim sInsert, sSql As String
        Dim lCount, lNewVariantID, DimensionID, DimensionValueID As Integer
        Dim rsB As Recordset
        Dim sVariantDesc As String = ""
        Dim sVariantText As String = ""
        Dim sValue As String
        Dim OptionalDim As Boolean
        Dim rsTypes As Recordset = Nothing

        Try
            sInsert = "Insert into tdDimensionCombinations(VariantID,DimensionID,DimensionValueID) VALUES($1$,$2$,$3$)"
            oDim = Split(sCombinations, "_")
            ' With bForceNew the lookup is skipped and rsTypes stays Nothing; OrElse below then
            ' never reads it.
            If Not bForceNew Then
                rsTypes = mrsGetVariantRS(oClientInfo, "VariantID", lProductID, sCombinations)
            End If

            If bForceNew OrElse rsTypes.EOF Then
                Dim DimensionObj = New DynamicObject
                DimensionObj.Prop("ProductID") = lProductID
                DimensionObj.Prop("Combinations") = sCombinations
                ' Handlers receive ProductID and Combinations. Setting Cancel returns their
                ' VariantID instead, and nothing is written.
                gbRaiseBeforeEventObject(oClientInfo, "StockVariant", "SetVariantID", "", DimensionObj)
                If DimensionObj.bProp("Cancel", False) Then
                    Return DimensionObj.lProp("VariantID", 0)
                End If

                lNewVariantID = glGetNextRecordID(oClientInfo, "tdProductVariants")

                oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                ' Each pair is split on "-", and both IDs are converted with glCInt before they go
                ' into the combination row and the lookups.
                For lCount = 0 To UBound(oDim)
                    oAux = Split(oDim(lCount), "-")
                    sSql = Replace(sInsert, "$1$", glCInt(lNewVariantID), True)
                    sSql = Replace(sSql, "$2$", glCInt(oAux(0)), True)
                    sSql = Replace(sSql, "$3$", glCInt(oAux(1)), True)
                    glDBExecute(oClientInfo, sSql)
                    If sVariantDesc <> "" Then
                        sVariantDesc = sVariantDesc + " / "
                    End If
                    If sVariantText <> "" Then
                        sVariantText = sVariantText + vbCrLf()
                    End If
                    DimensionID = glCInt(oAux(0))
                    DimensionValueID = glCInt(oAux(1))

                    ' The cached lookup supplies the flags that mark this dimension as optional: a
                    ' charge dimension, a serial-number dimension, or one without Mandetory set.
                    rsB = grsGetDBRecordsetCache(oClientInfo, "dt.IsCharge, dt.IsSerialNumber, d.Mandetory",
                                                                "tdDimensions as d inner join tdDimensionTypes as dt on d.DimensionType = dt.DimensionTypeID",
                                                                "DimensionID = " + CStr(DimensionID), "", "", wfEnumDataSources.wfDataSourceData)
                    If rsB.Fields("IsCharge").lValue = -1 Then
                        sValue = gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                    Else
                        sValue = gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                    End If
                    sVariantDesc += sValue
                    sVariantText = sVariantText + gsGetDBValueCache(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + CStr(DimensionID), "", wfEnumDataSources.wfDataSourceData) + ":" + sValue
                    ' OptionalDim is never reset inside the loop. Once any dimension sets it, it
                    ' stays set for the remaining pairs unless the event handler clears it.
                    If rsB.Item("IsCharge").bValue Then
                        OptionalDim = True
                    End If

                    If rsB.Item("IsSerialNumber").bValue Then
                        OptionalDim = True
                    End If
                    If Not rsB.Item("Mandetory").bValue Then
                        OptionalDim = True
                    End If

                    Dim obj = New DynamicObject
                    obj.Prop("OptionalDim") = OptionalDim
                    obj.Prop("rsTypes") = rsB
                    obj.Prop("DimensionID") = DimensionID
                    obj.Prop("ValueID") = DimensionValueID
                    obj.Prop("ProductID") = lProductID
                    ' The CheckCombinations handler sees the running flag along with the
                    ' dimension's recordset and IDs, and may change the flag. Its value carries
                    ' into the next pair and finally decides the main-variant step.
                    gbRaiseBeforeEventObject(oClientInfo, "StockVariantSetVariantID", "CheckCombinations", "", obj)
                    OptionalDim = obj.bProp("OptionalDim", False)
                Next

                ' An empty description, for example when every value lookup returns nothing, is
                ' stored as "*".
                sVariantDesc = Left(sVariantDesc, 255)
                If sVariantDesc = "" Then sVariantDesc = "*"

                ' The row starts as its own main variant, because $5$ is filled with the new ID.
                ' DimensionCombinations keeps the key only while it is shorter than 100
                ' characters; otherwise it is stored as NULL.
                sSql = "Insert Into tdProductVariants(VariantID,ProductID,VariantDesc,IsExpired,MainVariantID,VariantText,DimensionCombinations) VALUES($1$,$2$,$3$,0,$5$,$4$,$6$)"
                sSql = Replace(sSql, "$1$", CStr(lNewVariantID), True)
                sSql = Replace(sSql, "$2$", CStr(lProductID), True)
                sSql = Replace(sSql, "$3$", sVariantDesc.gs2Sql, True)
                sSql = Replace(sSql, "$4$", sVariantText.gs2Sql, True)
                sSql = Replace(sSql, "$5$", lNewVariantID, True)

                If Len(sCombinations) < 100 Then
                    sSql = Replace(sSql, "$6$", gsStr2Sql(sCombinations), True)
                Else
                    sSql = Replace(sSql, "$6$", "NULL", True)
                End If

                glDBExecute(oClientInfo, sSql)

                ' When any dimension ended up optional, glGetMainVariantID supplies the main
                ' variant, and the row is updated inside the same transaction.
                If OptionalDim Then
                    Dim MainVariantID As Integer = glGetMainVariantID(oClientInfo, lProductID, lNewVariantID)
                    glDBUpdate(oClientInfo, "tdProductVariants", "MainVariantID=" + CStr(MainVariantID), "VariantID=" + CStr(lNewVariantID) + " and ProductID=" + CStr(lProductID))
                End If

                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

                glSetVariantID = lNewVariantID

                ' As in gsXMLGetVariant, the after event fires only once the rows are committed.
                Dim oEventObject = New DynamicObject
                oEventObject.Prop("VariantID") = lNewVariantID
                oEventObject.Prop("ProductID") = lProductID
                gbRaiseAfterEventObject(oClientInfo, "Stock", "SetVariantID", gsCStr(lNewVariantID), oEventObject)
            Else
                ' For an existing variant, bUpdateDesc rebuilds the description and text from
                ' current dimension data and overwrites them outside any transaction. Unlike
                ' creation, an empty description is not replaced by "*".
                If bUpdateDesc Then
                    For lCount = 0 To UBound(oDim)
                        oAux = Split(oDim(lCount), "-")

                        If sVariantDesc <> "" Then
                            sVariantDesc = sVariantDesc + " / "
                        End If
                        If sVariantText <> "" Then
                            sVariantText = sVariantText + vbCrLf()
                        End If
                        DimensionID = glCInt(oAux(0))
                        DimensionValueID = glCInt(oAux(1))
                        rsB = grsGetDBRecordset(oClientInfo, "IsCharge", "tdDimensions as d inner join tdDimensionTypes as dt on d.DimensionType = dt.DimensionTypeID",
                                                    "DimensionID = " + CStr(DimensionID), "", "", wfEnumDataSources.wfDataSourceData)
                        If rsB.Fields("IsCharge").lValue = -1 Then
                            sVariantDesc += gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                            sVariantText = sVariantText + gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + CStr(DimensionID), "", wfEnumDataSources.wfDataSourceData) + ":" + gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                        Else
                            sVariantDesc += gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                            sVariantText = sVariantText + gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + CStr(DimensionID), "", wfEnumDataSources.wfDataSourceData) + ":" + gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + CStr(DimensionValueID), "", wfEnumDataSources.wfDataSourceData)
                        End If
                    Next

                    sVariantDesc = Left(sVariantDesc, 255)
                    glDBUpdate(oClientInfo, "tdProductVariants", "VariantDesc=" + gsStr2Sql(sVariantDesc) + ",VariantText=" + gsStr2Sql(sVariantText), "VariantID=" + CStr(rsTypes.Fields("VariantID").lValue))
                    glSetVariantID = rsTypes.Fields("VariantID").lValue
                Else
                    glSetVariantID = rsTypes.Fields("VariantID").lValue
                End If
            End If
        Catch ex As Exception
            ' Logs and rolls back, then returns 0, the same value a cancelled creation returns by
            ' default.
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.glSetVariantID" + ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a variant's dimension list as dim$,$value pairs joined by $;$, for example
    ''' "3$,$12$;$4$,$7", the form gsXMLGetVariant reads after its quantity part. The inner join
    ''' keeps only dimensions assigned to the variant's product and orders them by that product's
    ''' OrderIndex. Returns an empty string on error or when no rows match.
    ''' </summary>
    Public Shared Function gsGetDimensions(ByVal oClientInfo As ClientInfo, ByVal lVariantID As Integer) As String
        Dim rs As Recordset
        Dim sResult As String = ""
        Dim lProductID As Integer
        Try
            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdProductVariants", "VariantID=" + CStr(lVariantID), 0, wfEnumDataSources.wfDataSourceData)
            rs = grsGetDBRecordset(oClientInfo, "d.DimensionID, d.DimensionValueID", "tdDimensionCombinations d INNER JOIN tdProductDimensions pd ON pd.DimensionID=d.DimensionID AND pd.ProductID=" + CStr(lProductID), "d.VariantID=" + CStr(lVariantID), "", "pd.OrderIndex", wfEnumDataSources.wfDataSourceData)

            While Not rs.EOF
                If sResult <> "" Then
                    sResult = sResult + "$;$"
                End If
                sResult = sResult + CStr(rs.Fields("DimensionID").lValue) + "$,$" + CStr(rs.Fields("DimensionValueID").lValue)
                rs.MoveNext()
            End While
            Return sResult
        Catch ex As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetDimensions " + ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the product's dimension IDs ordered by ID and joined by ";", or returns an empty
    ''' string when it has none. Unlike the other methods, this one does not catch exceptions, so
    ''' they propagate to the caller.
    ''' </summary>
    Public Shared Function gsGetProductDimensions(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer) As String
        Dim rs As Recordset
        Dim sResult As String = ""

        rs = grsGetDBRecordset(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" + CStr(lProductID), "", "DimensionID", wfEnumDataSources.wfDataSourceData)

        While Not rs.EOF
            If sResult <> "" Then
                sResult = sResult + ";"
            End If
            sResult = sResult + rs.Item(0).sValue
            rs.MoveNext()
        End While

        Return sResult
    End Function

    ''' <summary>
    ''' Forwards the language and force flag to the overload with one more parameter, passing False
    ''' for it.
    ''' </summary>
    Public Shared Function gsGetVariantDesc(ByVal oClientInfo As ClientInfo, ByVal lVariantID As Integer, ByVal lProductID As Integer,
                            Optional ByVal sLanguage As String = "", Optional ByVal bForceNew As Boolean = False) As String
        Return gsGetVariantDesc(oClientInfo, lVariantID, lProductID, sLanguage, bForceNew, False)
    End Function

End Class
