' Manufacturing helpers in this part of Functions cover five jobs: saving web time-booking edits,
' checking whether an order or type counts as external production, and finding linked external
' orders. They also post stock movements for a production order or one of its positions, log a
' history entry, and merge two production orders. gbUpdateWorkProcessConfirms writes each
' submitted time record and then recosts one affected position through FunctionsCosts.
' gbStockMovement reuses or creates the one stock session stored on the order, then saves a single
' session position once the ChangeMovement event has accepted it. gbCombineProductionOrders first
' compares the two orders and only then merges them inside a database transaction.
Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums
Imports dorrador.BusinessTasks.Manufacturing.WorkPlans
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.BusinessTasks.Stock.StockMain.PublicEnums
Imports dorrador.BusinessTasks.Base.PurchasePrices
Imports dorrador.BusinessTasks.Base.PurchasePrices.PublicEnums
Imports dorrador.BusinessTasks.Sales.SalesOrders

Partial Public Class Functions

    ''' <summary>
    ''' Save modified costs and quantities to db from web TimeBooking
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="oXML"></param>
    ''' <returns>success flag</returns>
    ''' <remarks></remarks>
    Public Shared Function gbUpdateWorkProcessConfirms(ByVal oClientInfo As ClientInfo, ByVal oXML As Sys.XML.XmlDocument) As Boolean
        ''Названия полей используются
        ''там же, где и "грузилось"

        Dim lStateTimeID As Integer
        ' Filled from the stored state-time row, so the quantity written back is the one already
        ' in the database, not a value from the XML.
        Dim lPosTimeID As Integer
        ' Holds the first item ID met in the XML; it is set only while still 0, so later items
        ' never change it and only that first state is recosted at the end.
        Dim lOldStateTimeID As Integer = 0
        Dim cQuantity As Decimal = 0

        Dim dEndDate As Date
        Dim dStartDate As Date
        Dim cTimeValue As Decimal
        Dim sTimeUnit As String

        Dim oNode As Sys.XML.xmlNode
        Dim oSubNode As Sys.XML.xmlNode

        ' Visits every Item element anywhere in the document; items without an ID child are
        ' skipped entirely.
        For Each oNode In oXML.selectNodes("//Item")
            oSubNode = oNode.selectSingleNode("ID")
            If Not oSubNode Is Nothing Then
                ' CInt throws on a non-numeric ID, and nothing here catches it, so the exception
                ' reaches the caller and items already written stay written.
                lStateTimeID = CInt(oSubNode.text)
                If lOldStateTimeID = 0 Then
                    lOldStateTimeID = lStateTimeID
                End If

                Dim oRecordset As Sys.Data.Recordset
                oRecordset = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                  "*", _
                  "tdProductionOrderPositionStateTimes", _
                  "StatePosTimeID=" & CStr(lStateTimeID), _
                  "", _
                  "", _
                  PublicEnums.wfEnumDataSources.wfDataSourceData)

                ' When no state-time row matches, PosTimeID and Quantity fall back to 0 and the
                ' update below still runs with those zeros.
                If Not oRecordset.EOF() Then
                    lPosTimeID = oRecordset.fields("PosTimeID").lValue
                    cQuantity = oRecordset.fields("Quantity").cValue
                Else
                    lPosTimeID = 0
                    cQuantity = 0
                End If

                ' The recordset is closed on every pass because a new one is opened for each item.
                oRecordset.Close()

                'StartDate
                oSubNode = oNode.selectSingleNode("StartDate")
                If Not oSubNode Is Nothing Then
                    If oSubNode.text <> "" Then
                        ' CType parses the text with the current culture and throws if it is not a
                        ' valid date; an empty or missing element leaves Nothing, which is
                        ' Date.MinValue.
                        dStartDate = CType(oSubNode.text, Date)
                    Else
                        dStartDate = Nothing
                    End If
                Else
                    dStartDate = Nothing
                End If

                'EndDate
                oSubNode = oNode.selectSingleNode("EndDate")
                If Not oSubNode Is Nothing Then
                    If oSubNode.text <> "" Then
                        dEndDate = CType(oSubNode.text, Date)
                    Else
                        dEndDate = Nothing
                    End If
                Else
                    dEndDate = Nothing
                End If

                'Time
                oSubNode = oNode.selectSingleNode("TimeValue")
                If Not oSubNode Is Nothing Then
                    ' A TimeValue is kept only when TimeUnits is also present; the unit is then
                    ' used by gcBaseTimeValue to convert the value, and without a unit the time
                    ' becomes 0.
                    cTimeValue = CType(oSubNode.text, Decimal)

                    oSubNode = oNode.selectSingleNode("TimeUnits")
                    If Not oSubNode Is Nothing Then
                        sTimeUnit = oSubNode.text
                        ' Example: a TimeValue of 90 with its unit is passed to gcBaseTimeValue,
                        ' and the converted result replaces cTimeValue before it is stored.
                        cTimeValue = gcBaseTimeValue(oClientInfo, cTimeValue, sTimeUnit)
                    Else
                        cTimeValue = 0
                    End If
                Else
                    cTimeValue = 0
                End If

                ' Writes the converted time and the existing quantity against the state-time ID,
                ' passing 0 and DateTime.MinValue for the remaining arguments.
                gbSetProductionOrderPosStateTime(oClientInfo, lPosTimeID, 0, System.DateTime.MinValue, System.DateTime.MinValue, cTimeValue, cQuantity, lStateTimeID)
            End If
        Next oNode

        '' Update Costs after modification for each affected state
        Dim oRs As Sys.Data.Recordset
        ' Joins the state time to its position state to get the order and position IDs, using the
        ' first item's ID collected in the loop.
        oRs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
            "ProductionOrderID,ProductionOrderPosID",
            "tdProductionOrderPositionStateTimes inner join tdProductionOrderPositionStates on tdProductionOrderPositionStateTimes.ProductionOrderPosStateID = tdProductionOrderPositionStates.ProductionOrderPositionStateID",
            "StatePosTimeID = " & lOldStateTimeID,
            "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' If the first ID matched no row, for example an XML with no usable items, no recosting
        ' happens and the function still returns True.
        If Not oRs.EOF Then
            '' Buchen wieder Ausgangsbuchen
            If FunctionsCosts.gbSetStateCostOrderPos(oClientInfo, oRs("ProductionOrderID").lValue, oRs("ProductionOrderPosID").lValue, False) = False Then
                oRs.Close()
                Return False
            End If
        End If
        oRs.Close()

        gbUpdateWorkProcessConfirms = True
    End Function

    ''' <summary>
    ''' Tests whether a given ProductionOrder is an external production order
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lProductionOrderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbIsExternalProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
        Dim sFields As String
        Dim sTables As String
        Dim sWhere As String
        ' The joins look up order positions whose ReferenceProductionOrderID points to this order,
        ' then read the external production type set on such a position.
        sFields = "isExternalProduction"
        sTables = "tdProductionOrders inner join tdProductionOrderPositions on " & _
            " tdProductionOrders.ProductionOrderID = tdProductionOrderPositions.ReferenceProductionOrderID " & _
            "inner join tdComponentPosExternalProductionTypes on tdComponentPosExternalProductionTypes.externalproductiontypeID= tdProductionOrderPositions.ExternalProduction"
        sWhere = "tdProductionOrders.ProductionOrderID=" & lProductionOrderID
        ' The value comes through the cached lookup and is converted to Boolean by gbCBool.
        gbIsExternalProductionOrder = Sys.Tools.DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, sFields, sTables, sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData))
    End Function

    ''' <summary>
    ''' Test whether external production type is an external production
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lExternalTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbIsExternalProduction(ByVal oClientInfo As ClientInfo, ByVal lExternalTypeID As Integer) As Boolean
        Dim sFields As String
        Dim sTables As String
        Dim sWhere As String
        sFields = "IsExternalProduction"
        sTables = "tdComponentPosExternalProductionTypes"
        ' Only types whose IsInformation is 0 are considered here, so an information-only type
        ' never counts as external production.
        sWhere = "ExternalProductionTypeID=" & lExternalTypeID & " AND IsInformation=0"
        gbIsExternalProduction = Sys.Tools.DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, sFields, sTables, sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData))
    End Function

    ''' <summary>
    ''' Test whether external production type is only an information
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lExternalTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbIsExternalProductionInformation(ByVal oClientInfo As ClientInfo, ByVal lExternalTypeID As Integer) As Boolean
        Dim sFields As String
        Dim sTables As String
        Dim sWhere As String

        sFields = "IsExternalProduction"

        sTables = "tdComponentPosExternalProductionTypes"
        ' IsInformation is matched against -1, the value Visual Basic uses for True, which is the
        ' opposite filter to gbIsExternalProduction.
        sWhere = "ExternalProductionTypeID=" & lExternalTypeID & " AND IsInformation=-1"
        gbIsExternalProductionInformation = Sys.Tools.DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, sFields, sTables, sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData))
    End Function

    ''' <summary>
    ''' Check whether the POM (ProductionOrderMember List) contains an External Production Process
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lProductionOrderID"></param>
    ''' <returns>return a collection of External Production IDs if found otherwise nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function gcolGetExternalProductionReference(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Sys.Tools.Collection
        Try

            Dim oPOMembers As Sys.Tools.Collection
            Dim oPOMember As Sys.Tools.DynamicObject
            ' Loads the order's members restricted to work-process positions; Nothing means there
            ' is nothing to inspect and Nothing is returned.
            oPOMembers = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, 1, wfEnumComponentPosTypes.wfComponentPosWorkProcess, True, False)
            If Not oPOMembers Is Nothing Then

                Dim lOrderID As Integer
                Dim colOrderIDs As Sys.Tools.Collection = Nothing

                For Each oPOMember In oPOMembers
                    ' A default of 0 is passed to the lookup, so positions without a matching
                    ' external production row yield 0 and are skipped.
                    lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdExternalProductionOrderPos", "ProductionOrderPosID=" & CStr(oPOMember.lProp("ProductionOrderPosID")), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
                    If lOrderID <> 0 Then
                        ' The collection is created lazily, so the result stays Nothing rather
                        ' than empty when no member has an external order.
                        If colOrderIDs Is Nothing Then
                            colOrderIDs = New Sys.Tools.Collection
                        End If
                        ' Order IDs are stored as strings in member order, and the same ID is
                        ' added again if several positions share it.
                        colOrderIDs.Add(lOrderID.ToString)
                    End If
                Next

                gcolGetExternalProductionReference = colOrderIDs
            Else
                gcolGetExternalProductionReference = Nothing
            End If
        Catch ex As Exception
            ' Any error is logged with the order ID and reported as Nothing, the same result as
            ' when no external order is found.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcolGetExternalProductionReference POID:" & lProductionOrderID & ex.Message)
            gcolGetExternalProductionReference = Nothing
        End Try
    End Function

    ''' <summary>
    ''' book stock varinces
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lProductionOrderID">ProductionOrderID</param>
    ''' <param name="lProductionOrderPosID">ProductionOrderPosID - all or 0</param>
    ''' <param name="lStockMovementType">Stock Movement Type</param>
    ''' <param name="cQuantity">Quantity</param>
    ''' <param name="lFromWarehouseID">WarehouseID (optional)</param>
    ''' <param name="lToWarehouseID">WarehouseID (optional)</param>
    ''' <param name="sXMLVariantInfo">XML ProductInfo (optional)</param>
    ''' <param name="cCalcPrice">calculated amount (optional)</param>
    ''' <returns>success flag</returns>
    Public Shared Function gbStockMovement(ByVal oClientInfo As ClientInfo, _
                                           ByVal lProductionOrderID As Integer, _
                                           ByVal lProductionOrderPosID As Integer, _
                                           ByVal lStockMovementType As Integer, _
                                           ByVal cQuantity As Decimal, _
                                           ByVal lFromWarehouseID As Integer, _
                                           ByVal lToWarehouseID As Integer, _
                                           Optional ByVal sXMLVariantInfo As String = "", _
                                           Optional ByVal cCalcPrice As Decimal = 0, _
                                           Optional ByVal lProductionStateID As Integer = 0 _
                                           ) As Boolean
        Dim lReferenceKeyID As Integer
        Dim lDivisionNr As Integer
        Dim sReferenceKeyUnit As String
        Dim lReferenceKeyVariantID As Integer
        Dim sEntity As String
        Dim lInfo As Integer
        Dim sSessionDesc As String
        Dim lSessionID As Integer
        Dim oStockSession As StockSession
        Dim oStockSessionPos As StockSessionPos
        Dim oRecordset As Sys.Data.Recordset
        Dim sSql As String
        ' Stays False unless the session position is saved, so every early exit through
        ' EndOfFunction or the Catch block returns False.
        Dim bRet As Boolean
        Dim cQuant As Decimal

        Try
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, _
               "*", _
               "tdProductionOrders", _
               "ProductionOrderID=" & lProductionOrderID, _
               "", _
               "", _
               PublicEnums.wfEnumDataSources.wfDataSourceData)
            If Not oRecordset.EOF Then
                ' The order carries at most one stock session ID, so every movement booked for the
                ' same order is added to that session.
                lSessionID = oRecordset.fields("StockSessionID").lValue
                ' The session description is the translated dictionary label followed by the order
                ' number.
                sSessionDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Produktionsauftrag") & " " & oRecordset.fields("OrderNumber").sValue
                lDivisionNr = oRecordset.fields("DivisionNr").lValue
            Else
                ' The recordset stays open on this jump and is closed by the Finally block.
                GoTo EndOfFunction
            End If
            oRecordset.Close()
            oRecordset = Nothing

            oStockSession = New StockSession
            ' An existing session is reused as is; a new direct-mode session is created only when
            ' the order has none yet.
            If lSessionID <> 0 Then
            Else
                With oStockSession.oProperties
                    ' lSessionID is 0 in this branch, and the real ID is read back from the
                    ' session properties after bCreateSessionDirect.
                    .Prop("SessionID") = lSessionID
                    .Prop("SessionDesc") = sSessionDesc
                    .Prop("EditDate") = Date.Now
                    .Prop("MovementDate") = Date.Now
                    .Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
                    .Prop("DivisionNr") = lDivisionNr
                    .Prop("MovementType") = lStockMovementType
                    .Prop("ProcessMode") = Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.modDirect
                End With
                If Not oStockSession.bCreateSessionDirect(oClientInfo) Then
                    GoTo EndOfFunction
                End If
                ' Stores the new session ID on the order so later calls take the reuse branch
                ' above.
                sSql = "UPDATE tdProductionOrders " & _
                  "SET StockSessionID=" & oStockSession.oProperties.lProp("SessionID") & " " & _
                  "WHERE ProductionOrderID=" & lProductionOrderID
                DataMethods2.glDBExecute(oClientInfo, sSql)
                lSessionID = oStockSession.oProperties.lProp("SessionID")
            End If

            ' With a position ID the position's own product, unit and variant are moved; with 0
            ' the finished product of the order's component is moved instead.
            If lProductionOrderPosID <> 0 Then
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, _
                   "*", _
                   "tdProductionOrderPositions", _
                   "ProductionOrderPosID=" & lProductionOrderPosID, _
                   "", _
                   "", _
                   PublicEnums.wfEnumDataSources.wfDataSourceData)
                If oRecordset.EOF Then
                    GoTo EndOfFunction
                Else
                    ' Converts the incoming quantity using the position's unit and product; the
                    ' result lands in cQuant and replaces cQuantity below.
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, cQuantity, oRecordset.fields("ComponentPosUnit").sValue, oRecordset.fields("ReferenceKeyID").lValue, cQuant)
                    sReferenceKeyUnit = oRecordset.fields("ComponentPosUnit").sValue
                    lReferenceKeyID = oRecordset.fields("ReferenceKeyID").lValue
                    lReferenceKeyVariantID = oRecordset.fields("ReferenceKeyVariantID").lValue
                    sEntity = "ProductionOrderPositions"
                    lInfo = lProductionOrderPosID
                End If
            Else
                ' Only the component columns are selected, joined through the order's ComponentID.
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, _
                   "C.*", _
                   "tdProductionOrders PO INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID", _
                   "ProductionOrderID=" & lProductionOrderID, _
                   "", _
                   "", _
                   PublicEnums.wfEnumDataSources.wfDataSourceData)
                If oRecordset.EOF Then
                    GoTo EndOfFunction
                Else
                    sReferenceKeyUnit = oRecordset.fields("ComponentUnit").sValue
                    lReferenceKeyID = oRecordset.fields("ProductID").lValue
                    lReferenceKeyVariantID = oRecordset.fields("VariantID").lValue
                    sEntity = "ProductionOrders"
                    lInfo = lProductionOrderID
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, cQuantity, sReferenceKeyUnit, lReferenceKeyID, cQuant)
                End If
            End If
            ' From here on cQuantity is the converted quantity, both for the stock position and
            ' for the price calculation.
            cQuantity = cQuant
            oRecordset.Close()
            oRecordset = Nothing

            oStockSessionPos = New StockSessionPos
            With oStockSessionPos.oProperties
                .Prop("SessionID") = lSessionID
                .Prop("ProductID") = lReferenceKeyID
                .Prop("SourceWarehouseID") = lFromWarehouseID
                .Prop("TargetWarehouseID") = lToWarehouseID

                ' Links the stock position to the production state passed in; the default 0 leaves
                ' it unlinked.
                .Prop("ReferenceStateID") = lProductionStateID
                Dim lSourceWarehouseID As Integer
                ' For wfProduced the target warehouse is cleared, so the movement only takes stock
                ' out of the source warehouse.
                If lStockMovementType = wfEnumStockMovements.wfProduced Then
                    .Prop("TargetWarehouseID") = 0
                    lSourceWarehouseID = .lProp("SourceWarehouseID")
                End If
                ' For wfPoduced2 the source warehouse is cleared so stock only goes into the
                ' target warehouse, and any calculated amount becomes a unit price; for example 50
                ' over a quantity of 10 gives a price of 5.
                If lStockMovementType = wfEnumStockMovements.wfPoduced2 Then
                    If cCalcPrice <> 0 Then
                        .Prop("Price") = cCalcPrice / cQuantity
                    End If
                    .Prop("SourceWarehouseID") = 0
                    ' The warehouse kept for the movement is remembered and handed to the
                    ' position's variant XML builder below.
                    lSourceWarehouseID = .lProp("TargetWarehouseID")
                End If
                .Prop("MovementType") = lStockMovementType
                .Prop("Quantity") = cQuantity
                .Prop("Unit") = sReferenceKeyUnit
                .Prop("EditDate") = Date.Now
                .Prop("MovementDate") = Date.Now
                ' ReferenceInfo and ReferenceEntity point back to either the position or the
                ' order, matching the branch chosen above.
                .Prop("ReferenceInfo") = lInfo
                .Prop("ReferenceEntity") = sEntity
                .Prop("PosState") = 0
                ' Variant XML given by the caller is used as is; otherwise it is built from the
                ' loaded order or position for the converted quantity and movement type.
                If sXMLVariantInfo <> "" Then
                    .Prop("ProductInfo") = sXMLVariantInfo
                Else
                    If lProductionOrderPosID = 0 Then
                        Dim oProductionOrder As New ProductionOrder
                        oProductionOrder.gbLoad(oClientInfo, lProductionOrderID)
                        .Prop("ProductInfo") = oProductionOrder.msGetVariantXml(oClientInfo, cQuantity, False, lStockMovementType)
                    Else
                        Dim oProductionOrderPos As New ProductionOrderPos
                        oProductionOrderPos.gbLoad(oClientInfo, lProductionOrderID, lProductionOrderPosID, False)
                        .Prop("ProductInfo") = oProductionOrderPos.msGetVariantXml(oClientInfo, cQuantity, False, lStockMovementType, lSourceWarehouseID)
                    End If
                End If
            End With

            Dim sErrors As String = ""

            ' Packs the unsaved session position and both IDs so ChangeMovement event handlers can
            ' inspect or alter it before saving.
            Dim oDO As New Sys.Tools.DynamicObject
            oDO.Prop("SessionPos") = oStockSessionPos
            oDO.Prop("ProductionOrderID") = lProductionOrderID
            oDO.Prop("ProductionOrderPosID") = lProductionOrderPosID

            ' If any handler fails, its errors are logged and the movement is dropped before
            ' anything is saved.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, _
                "ProductionOrders", _
                "ChangeMovement", _
                "", _
                oDO, _
                sErrors) Then
                oClientInfo.LogSysEvent(sErrors)
                Return False
            End If

            ' The position is saved directly into the session found or created above.
            If oStockSessionPos.bSavePositionDirect(oClientInfo, lSessionID, Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.modDirect) Then
                bRet = True

                ' After a successful save, charges and serial numbers of this order and position
                ' are flagged as booked; with a position ID of 0 only rows stored with OrderPosID
                ' 0 match.
                DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPosCharges", "Booked=-1", "OrderID=" & lProductionOrderID & " AND OrderPosID=" & lProductionOrderPosID)
                DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPosSerialNumbers", "Booked=-1", "OrderID=" & lProductionOrderID & " AND OrderPosID=" & lProductionOrderPosID)
            Else
                ' On a failed save the partly created position is removed, and any error from that
                ' removal is ignored so False is still returned.
                Try
                    oStockSessionPos.bRemovePositionDirect(oClientInfo)
                Catch ex As Exception

                End Try
            End If
EndOfFunction:
        Catch ex As Exception
            ' Errors are logged with the order, position, quantity and movement type, and the
            ' function returns the current bRet.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbStockMovement POID:" & lProductionOrderID & " - POPosID:" & lProductionOrderPosID & " Quantity:" & cQuantity & " MovementType:" & lStockMovementType & " - " & ex.Message)
        Finally
            ' Closes a recordset that is still open after an early jump or an exception.
            If Not oRecordset Is Nothing Then
                oRecordset.Close()
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Creates one history header for the current user and returns its ID, or 0 when the insert
    ''' fails or throws.
    ''' </summary>
    Public Shared Function glCreateProductionOrderHistory(ByVal oClientInfo As ClientInfo) As Integer
        Dim lHistoryID As Integer
        Try
            ' The next free ID comes from RecordID, not from the database insert.
            lHistoryID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderHistory")
            ' Single quotes in the user name are doubled so the value fits inside the SQL string
            ' literal; the return value is the affected row count, so a count above 0 means the
            ' row was written.
            If DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderHistory(HistoryID,Username,HistoryDate) VALUES(" & lHistoryID & ",'" & Replace(oClientInfo.oClientProperties.sCurrentUser, "'", "''") & "'," & DataTools.gsDateTime2Sql(Date.Now) & ")") > 0 Then
                ' The new ID is also kept in the session cache under ProductionOrders, Functions
                ' and HistoryID for later steps in the same session.
                oClientInfo.oSessionCache.gbSetValue("ProductionOrders", "Functions", "HistoryID", lHistoryID)
            Else
                lHistoryID = 0
            End If
        Catch ex As Exception
            lHistoryID = 0
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.glCreateProductionOrderHistory :" & ex.Message)
        End Try
        Return lHistoryID
    End Function

    Public Shared Function gbCombineProductionOrders(ByVal oClientInfo As ClientInfo, ByVal lSourceProductionOrderID As Integer, ByVal lTargetProductionOrderID As Integer) As Boolean
        ' Convenience overload that runs the combine with the cost type, time type and resource
        ' checks all switched on.
        Return gbCombineProductionOrders(oClientInfo, lSourceProductionOrderID, lTargetProductionOrderID, True, True, True)
    End Function

    ''' <summary>
    ''' combine production orders
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lSourceProductionOrderID">Source ProductionOrderID</param>
    ''' <param name="lTargetProductionOrderID">Target ProductionOrderID</param>
    ''' <returns></returns>
    Public Shared Function gbCombineProductionOrders(ByVal oClientInfo As ClientInfo, _
                                                     ByVal lSourceProductionOrderID As Integer, _
                                                     ByVal lTargetProductionOrderID As Integer, _
                                                     ByVal bCheckCostTypes As Boolean, _
                                                     ByVal bCheckTimeTypes As Boolean, _
                                                     ByVal bCheckResources As Boolean) As Boolean
        Dim returnValue As Boolean
        ' The array holds two slots; only the first is set, so the comparison runs against the
        ' target order alone.
        Dim ids(1) As Integer
        Dim result As String
        Dim result_elements As String()

        Try
            ids(0) = lTargetProductionOrderID
            ' The comparison runs before any data changes, using the three check flags, and its
            ' result is split on ';'.
            result = gsGetComparedProductionOrderIDs(oClientInfo, lSourceProductionOrderID, ids, bCheckCostTypes, bCheckTimeTypes, bCheckResources)
            result_elements = Sys.Tools.StringFunctions.Split(result, ";")

            ' A result with fewer than two parts counts as the orders not matching, so an error is
            ' recorded and nothing is combined.
            If result_elements.Length < 2 Then
                oClientInfo.oErrors.bAdd(0, "wfProductionOrder.Functions.gbCombineProductionOrders ProductionOrders not equal SourceID:" & lSourceProductionOrderID & " <-> TargetID:" & lTargetProductionOrderID, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                Return False
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCombineProductionOrders Before Combine SourceID:" & lSourceProductionOrderID & " TargetID:" & lTargetProductionOrderID & " - " & ex.Message)
            Return False
        End Try

        Try
            ' Everything from here runs in one transaction, so a failed merge leaves both orders
            ' unchanged.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            ' Positions that point to the target order as their referenced sub-order are detached
            ' before the merge; a rollback restores them.
            DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositions", "ReferenceProductionOrderID=0", "ReferenceProductionOrderID=" & lTargetProductionOrderID)

            ' The merge works on the whole orders, passing 0 as both position IDs.
            returnValue = bCombineProductionOrders(oClientInfo, lSourceProductionOrderID, 0, lTargetProductionOrderID, 0)

            If returnValue Then
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
            Else
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            End If
        Catch ex As Exception
            returnValue = False
            ' An exception after the transaction has started rolls it back and is logged, and the
            ' function returns False.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCombineProductionOrders During Combine SourceID:" & lSourceProductionOrderID & " TargetID:" & lTargetProductionOrderID & " - " & ex.Message)
        End Try

        Return returnValue
    End Function
End Class
