' Sets production states on production order positions and builds printable HTML tables of
' component structures. gsSetProductionPosStates walks the position tree of a production order. It
' recurses into child positions with quantities scaled by each child's ComponentBaseQuantity, and
' sets each position's own state in its own database transaction after its children are done. For
' component positions it can also push states into the referenced sub production orders through
' gsSetProductionOrderState. gsGetComponentPrintHTML renders either a product's active component
' or an existing production order as an HTML table, and gcGetTimeTypeQuantity turns a quantity
' into the quantity a time type is charged for.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums

Partial Public Class Functions

#Region " Public Functions "

    ''' <summary>
    ''' Returns "OK" on success; otherwise the error text followed by "$!$", the production order
    ''' ID, "$!$" and the position ID, so callers can tell where a recursive call failed.
    ''' lOrderPosID 0 stands for the order header: its children are resolved but no state action
    ''' runs for the header itself. bResolve controls whether child positions are looked up.
    ''' bSetOnlySubPos skips the state action on the position and is used to only adjust the
    ''' referenced sub production order.
    ''' </summary>
    Public Shared Function gsSetProductionPosStates(ByVal oClientInfo As ClientInfo, ByVal lOrderPosID As Integer, _
                                   ByVal cQuantity As Decimal, ByVal lStateID As Integer, _
                                   ByVal cCalcPrice As Decimal, ByVal lProductionOrderID As Integer, _
                                   Optional ByVal bResolve As Boolean = True, _
                                   Optional ByVal bValidate As Boolean = False, Optional ByVal bResolveSubPO As Boolean = False, _
                                   Optional ByVal bSetOnlySubPos As Boolean = False, _
                                   Optional ByVal cParentFinalQuantity As Decimal = 0, _
                                   Optional ByVal lParentStateID As Integer = 0, Optional ByVal lParentPosStateID As Integer = 0, _
                                   Optional ByVal lParentHeadStateID As Integer = 0, Optional ByVal lInWarehouseID As Integer = 0, _
                                   Optional ByVal lOutWarehouseID As Integer = 0) As String
        Dim lPosID As Integer
        Dim sResult As String = "OK"
        Dim sError As String = ""
        Try
            ' A finalized production order is left untouched and reported as "OK", so callers do
            ' not treat it as a failure.
            Dim bIsFinalized As Boolean = gbGetDBValue(oClientInfo, "IsFinalized", "tdProductionOrders", _
                                                 "ProductionOrderID=" & lProductionOrderID, False, wfEnumDataSources.wfDataSourceData)
            If bIsFinalized Then
                Return sResult
            End If
            ' A parent final quantity of 0 means none was handed down, so it is taken as the
            ' quantity already booked for this state plus the new quantity. For example, 5 already
            ' booked plus 3 gives 8. Recursive calls pass a scaled value instead.
            If cParentFinalQuantity = 0 Then
                Dim cNow As Decimal = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lOrderPosID, lStateID)
                cParentFinalQuantity = cNow + cQuantity
            End If
            ' Children are the positions whose ParentID is this position, within the same
            ' production order; with lOrderPosID 0 these are the top-level positions.
            If bResolve Then
                Dim sSQL1 As String = "SELECT * " & _
                                      " FROM tdProductionOrderPositions " & _
                                      " WHERE ParentID=" & lOrderPosID & _
                                      " AND ProductionOrderID=" & lProductionOrderID
                Dim rsPosList As Recordset = grsGetDBRecordsetDirect(oClientInfo, sSQL1)
                ' No children means this is a leaf, and the function ends in this branch through
                ' Exit Function.
                If rsPosList.EOF Then
                    If bSetOnlySubPos = False Then
                        ' Warehouse IDs are stored in the session cache, under the keys the state
                        ' action uses, rather than passed as arguments, so they must be set before
                        ' sSetPosStateAction runs.
                        oClientInfo.oSessionCache.gbSetValue("ProductionOrderPosition", "Functions", "InWarehouseID", lInWarehouseID)
                        oClientInfo.oSessionCache.gbSetValue("ProductionOrderPosition", "Functions", "OutWarehouseID", lOutWarehouseID)

                        ' Each position's state action gets its own transaction: a failure rolls
                        ' back only this position, and positions committed earlier in the
                        ' recursion stay committed.
                        oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                        ' In this leaf branch the parent position state is passed as 0, unlike the
                        ' call at the end of the function, which passes lParentPosStateID.
                        sResult = sSetPosStateAction(oClientInfo, lOrderPosID, lStateID, cQuantity, _
                                                     bValidate, cParentFinalQuantity, lParentStateID, 0, lParentHeadStateID)
                        If sResult <> "OK" Then
                            gsSetProductionPosStates = sResult & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Else
                            gsSetProductionPosStates = sResult
                            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

                            ' The after-event runs only after the commit, so a handler error
                            ' cannot undo the state change; it is only reported in the returned
                            ' text.
                            Dim oParameters As DynamicObject
                            oParameters = New DynamicObject()
                            oParameters.Prop("OrderPosID") = lOrderPosID
                            ' PosStateID is read back from the session cache entry
                            ' ProductionOrders/PosStateAction/PosStateID, defaulting to 0 when
                            ' none is stored.
                            oParameters.Prop("PosStateID") = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "PosStateAction", "PosStateID", 0)
                            oParameters.Prop("Quantity") = cQuantity
                            oParameters.Prop("ParentFinalQuantity") = cParentFinalQuantity
                            oParameters.Prop("ParentStateID") = lParentStateID
                            oParameters.Prop("ParentPosStateID") = lParentPosStateID
                            oParameters.Prop("ParentHeadStateID") = lParentHeadStateID
                            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductionOrders", "gsSetProductionPosStates", "", oParameters, sError)
                            ' A handler error keeps the leading "OK" but appends ":" and the
                            ' error, so the result no longer equals "OK" and callers treat it as a
                            ' failure.
                            If sError <> "" Then
                                gsSetProductionPosStates = sResult & ":" & sError & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                            End If

                        End If
                    Else
                        ' With bSetOnlySubPos set, only the referenced sub production order is
                        ' updated; if bResolveSubPO is False nothing happens and "OK" is returned.
                        If bResolveSubPO Then
                            'es sind nur die Mengen für die übergeordneten Status zu setzen
                            Dim rsPos As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
                            Dim lSubProductionOrderID, lSubHeadStateID As Integer
                            Dim lSubPosID, lSubParentStateID As Integer
                            lSubProductionOrderID = rsPos.Fields("ReferenceProductionOrderID").lValue
                            If lSubProductionOrderID <> 0 Then
                                ' The position state is mapped to its header state. If that header
                                ' state is flagged NoQuantity, the next state of the sub order is
                                ' used instead, so the quantity lands on a state that counts
                                ' quantities.
                                lSubHeadStateID = glGetHeaderStateIDFromPosStateID(oClientInfo, lStateID)
                                If gbGetDBValue(oClientInfo, "NoQuantity", "tdProductionStates", "StateID=" & lSubHeadStateID, False, wfEnumDataSources.wfDataSourceData) Then
                                    lSubHeadStateID = glGetProductionOrderNextStateID(oClientInfo, lSubProductionOrderID, 0, lSubHeadStateID, True)
                                End If
                                Dim lSubPosStateID As Integer = 0
                                Dim cSubPosQuantity As Decimal
                                ' For the header call (position 0), the sub position is found as
                                ' the position that references the sub order, and its state is the
                                ' child of the sub header state for this position type. Otherwise
                                ' the current position's own quantity in lStateID is used.
                                If lOrderPosID = 0 Then
                                    lSubPosID = glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ReferenceProductionOrderID=" & lSubProductionOrderID, 0, wfEnumDataSources.wfDataSourceData)
                                    lSubParentStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "ParentStateID=" & lSubHeadStateID & " AND PosTYpeID=" & rsPos.Fields("ComponentPosTypeID").lValue, 0, wfEnumDataSources.wfDataSourceData)
                                    cSubPosQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "StateID=" & lSubParentStateID & " AND ProductionOrderPosID=" & lSubPosID, 0D, wfEnumDataSources.wfDataSourceData)
                                Else
                                    cSubPosQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "StateID=" & lStateID & " AND ProductionOrderPosID=" & lOrderPosID, 0D, wfEnumDataSources.wfDataSourceData)
                                End If

                                Dim cHQuantity As Decimal
                                cHQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "StateID=" & lSubHeadStateID & " AND ProductionOrderID=" & lSubProductionOrderID, 0D, wfEnumDataSources.wfDataSourceData)
                                ' Only the amount not yet booked on the sub order is pushed. For
                                ' example, 10 new plus 4 on the position minus 6 already on the
                                ' sub order header leaves 8. If the header already holds 14, the
                                ' result is 0 and nothing is set.
                                cQuantity = cQuantity + cSubPosQuantity - cHQuantity
                                If cQuantity > 0 Then
                                    sResult = gsSetProductionOrderState(oClientInfo, lSubProductionOrderID, lSubHeadStateID, cQuantity, cCalcPrice, True, bValidate, True, cParentFinalQuantity, 0, 0, lSubPosStateID, 0, Date.MinValue, True, lInWarehouseID, lOutWarehouseID)
                                Else
                                    sResult = "OK"
                                End If
                            End If
                        End If
                        ' Reached for both outcomes of bResolveSubPO; the following Exit Function
                        ' keeps the leaf from running the state action at the end of the function.
                        gsSetProductionPosStates = sResult
                    End If
                    Exit Function
                End If
                ' Children are processed in recordset order; the first failing child stops the
                ' loop and returns its error together with this parent's IDs.
                Do While Not rsPosList.EOF
                    lPosID = rsPosList.Fields("ProductionOrderPosID").lValue
                    Dim lSubHeadStateID As Integer
                    ' At the header level, the child state is the state whose parent is lStateID
                    ' for the child's position type. Below the header, it is the position state
                    ' with the same StateIndex for the child's position type, which keeps siblings
                    ' of different types on the same level.
                    If lOrderPosID = 0 Then
                        lSubHeadStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
                                                               "ParentStateID=" & lStateID & " AND PosTypeID=" & _
                                                               rsPosList.Fields("ComponentPosTypeID").lValue, 0, wfEnumDataSources.wfDataSourceData)
                    Else
                        Dim lLevelIndex As Integer = glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "IsPosState=-1 AND StateID=" & lStateID, 0, wfEnumDataSources.wfDataSourceData)
                        lSubHeadStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
                                                               "IsPosState=-1  AND StateIndex=" & lLevelIndex & " AND PosTypeID=" & _
                                                               rsPosList.Fields("ComponentPosTypeID").lValue, 0, wfEnumDataSources.wfDataSourceData)
                    End If
                    ' Text positions without their own state fall back to the parent's state ID.
                    If lSubHeadStateID = 0 And _
                        rsPosList.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosText Then lSubHeadStateID = lStateID
                    ' Component positions reference a sub production order; with bResolveSubPO the
                    ' sub order's header state is first brought up to date before the position
                    ' itself is set.
                    If rsPosList.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Then
                        If bResolveSubPO Then
                            Dim lSubHeadStateID2 As Integer
                            lSubHeadStateID2 = glGetHeaderStateIDFromPosStateID(oClientInfo, lSubHeadStateID)
                            Dim lSubProductionOrderID As Integer = rsPosList.Fields("ReferenceProductionOrderID").lValue
                            Dim lSubPosID As Integer
                            Dim cSubPosQuantity As Decimal
                            Dim lSubParentStateID As Integer
                            If lOrderPosID = 0 Then
                                lSubPosID = glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ReferenceProductionOrderID=" & lSubProductionOrderID, 0, wfEnumDataSources.wfDataSourceData)
                                lSubParentStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "ParentStateID=" & lSubHeadStateID2 & " AND PosTYpeID=" & rsPosList.Fields("ComponentPosTypeID").lValue, 0, wfEnumDataSources.wfDataSourceData)
                                cSubPosQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "StateID=" & lSubParentStateID & " AND ProductionOrderPosID=" & lSubPosID, 0D, wfEnumDataSources.wfDataSourceData)
                            Else
                                cSubPosQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "StateID=" & lSubHeadStateID & " AND ProductionOrderPosID=" & lPosID, 0D, wfEnumDataSources.wfDataSourceData)
                            End If

                            Dim cHQuantity As Decimal
                            cHQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "StateID=" & lSubHeadStateID2 & " AND ProductionOrderID=" & lSubProductionOrderID, 0D, wfEnumDataSources.wfDataSourceData)
                            ' Same netting as in the leaf branch: new quantity plus the quantity
                            ' already on this child position, minus what the sub order header
                            ' already holds for the mapped state.
                            cQuantity = cQuantity + cSubPosQuantity - cHQuantity
                            If lSubProductionOrderID <> 0 Then
                                Dim lSubParentPosStateID As Integer = 0
                                If cQuantity > 0 Then
                                    ' Quantities are multiplied by the child's
                                    ' ComponentBaseQuantity. For example, 3 units with a base
                                    ' quantity of 2 give 6 on the sub order, and a parent final
                                    ' quantity of 8 becomes 16.
                                    sResult = gsSetProductionOrderState(oClientInfo, lSubProductionOrderID, lSubHeadStateID2, cQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, _
                                                                                cCalcPrice, True, bValidate, True, cParentFinalQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, 0, 0, lSubParentPosStateID, 0, Date.MinValue, True, 0, 0)
                                Else
                                    sResult = "OK"
                                End If
                            End If
                        End If
                        If sResult = "OK" Then
                            ' Recurses with bResolve False, so the component position's own
                            ' children are not walked here; the call goes straight to the state
                            ' action at the end for that position.
                            sResult = gsSetProductionPosStates(oClientInfo, lPosID, cQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, lSubHeadStateID, cCalcPrice, lProductionOrderID, False, bValidate, False, , cParentFinalQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, lParentStateID, , lParentHeadStateID)
                            If sResult <> "OK" Then
                                gsSetProductionPosStates = sResult & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                                Exit Function
                            Else
                                gsSetProductionPosStates = sResult
                            End If
                        Else
                            gsSetProductionPosStates = sResult & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                            Exit Function
                        End If
                    ElseIf rsPosList.Fields("ComponentPosTypeID").lValue <> wfEnumComponentPosTypes.wfComponentPosText Then
                        sResult = gsSetProductionPosStates(oClientInfo, lPosID, cQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, _
                                                lSubHeadStateID, cCalcPrice, lProductionOrderID, bResolve, bValidate, bResolveSubPO, , cParentFinalQuantity * rsPosList.Fields("ComponentBaseQuantity").cValue, lParentStateID, , lParentHeadStateID)
                        If sResult <> "OK" Then
                            gsSetProductionPosStates = sResult & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                            Exit Function
                        Else
                            gsSetProductionPosStates = sResult
                        End If
                    End If
                    rsPosList.MoveNext()
                Loop
                rsPosList.Close()
            End If
            ' After all children succeeded, the position itself is set, so states are applied
            ' bottom-up. The header (position 0) and bSetOnlySubPos calls skip this step.
            If lOrderPosID <> 0 And sResult = "OK" And Not bSetOnlySubPos Then
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                sResult = sSetPosStateAction(oClientInfo, lOrderPosID, lStateID, cQuantity, _
                                             bValidate, cParentFinalQuantity, lParentStateID, lParentPosStateID, lParentHeadStateID)
                If sResult <> "OK" Then
                    gsSetProductionPosStates = sResult & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Else
                    gsSetProductionPosStates = sResult
                    oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

                    Dim oParameters As DynamicObject
                    oParameters = New DynamicObject()
                    oParameters.Prop("OrderPosID") = lOrderPosID
                    oParameters.Prop("PosStateID") = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "PosStateAction", "PosStateID", 0)
                    oParameters.Prop("Quantity") = cQuantity
                    oParameters.Prop("ParentFinalQuantity") = cParentFinalQuantity
                    oParameters.Prop("ParentStateID") = lParentStateID
                    oParameters.Prop("ParentPosStateID") = lParentPosStateID
                    oParameters.Prop("ParentHeadStateID") = lParentHeadStateID
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductionOrders", "gsSetProductionPosStates", "", oParameters, sError)
                    If sError <> "" Then
                        gsSetProductionPosStates = sResult & ":" & sError & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
                    End If

                End If
            Else
                gsSetProductionPosStates = sResult
            End If
            Exit Function
        Catch ex As Exception
            gsSetProductionPosStates = ex.Message & "$!$" & lProductionOrderID & "$!$" & lOrderPosID
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gsSetProductionPosStates:" & ex.Message)
            If oClientInfo.oDataConn.gbInTrans(oClientInfo) Then oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
        End Try

    End Function

    ''' <summary>
    ''' This overload without a variant ID always returns an empty string.
    ''' </summary>
    Public Shared Function gsGetComponentPrintHTML(ByVal oClientInfo As ClientInfo, _
                            ByVal lSalesOrderPosID As Integer, _
                            ByVal lProductID As Integer, _
                            ByVal cQuantity As Decimal, _
                            ByVal lProductionOrderID As Integer, _
                            ByVal bCheckPrintable As Boolean) As String
        Return ""
    End Function

    Public Shared Function gsGetComponentPrintHTML(ByVal oClientInfo As ClientInfo, _
                            ByVal lSalesOrderPosID As Integer, _
                            ByVal lProductID As Integer, _
                            ByVal lVariantID As Integer, _
                            ByVal cQuantity As Decimal, _
                            ByVal lProductionOrderID As Integer, _
                            ByVal bCheckPrintable As Boolean) As String
        ' Delegates with an empty language.
        Return gsGetComponentPrintHTML(oClientInfo, lSalesOrderPosID, lProductID, lVariantID, cQuantity, lProductionOrderID, bCheckPrintable, "")

    End Function
    ''' <summary>
    ''' Returns an HTML table with one row per flattened structure member: level, reference number,
    ''' description, quantity and unit. Component rows are bold. Without a production order, the
    ''' active component of the product is rendered; with one, that order's own positions are
    ''' rendered. It returns an empty string on error.
    ''' </summary>
    Public Shared Function gsGetComponentPrintHTML(ByVal oClientInfo As ClientInfo, _
                            ByVal lSalesOrderPosID As Integer, _
                            ByVal lProductID As Integer, _
                            ByVal lVariantID As Integer, _
                            ByVal cQuantity As Decimal, _
                            ByVal lProductionOrderID As Integer, _
                            ByVal bCheckPrintable As Boolean, _
                            ByVal sLanguage As String) As String
        Dim sEndTag, sStartTag As String
        Dim lProductIDText As Integer
        Dim sText As String
        Dim sHTML As New FastString
        ' The internal language decides whether descriptions need translating: only a requested
        ' language that differs from it triggers the lookup below.
        Dim sReportLanguage As String = _
                       GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", Nothing, 0, 0)

        Try
            ' The variant is replaced by its main variant, so variant-specific components are
            ' looked up under the main variant.
            lVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, lVariantID)
            Dim lComponentID As Integer
            If lProductionOrderID = 0 Then
                If lVariantID <> 0 Then
                    ' Only components with Status=1 are used; if none matches, no table is
                    ' appended.
                    lComponentID = glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & _
                                                lProductID & " AND VariantID=" & lVariantID & " AND Status=1", 0, wfEnumDataSources.wfDataSourceData)
                Else
                    lComponentID = glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & _
                                                lProductID & " AND Status=1", 0, wfEnumDataSources.wfDataSourceData)
                End If
                If lComponentID <> 0 Then
                    Dim componentPositions As dorrador.Sys.Tools.Collection
                    ' The component members come back as a flat list for the requested quantity,
                    ' with bCheckPrintable handed on to the member query.
                    componentPositions = Components.Functions.gcolGetPlainComponentMembers(oClientInfo, lComponentID, cQuantity, 0, True, False, bCheckPrintable)
                    sHTML.bAppend("<TABLE width=100% height=100% cellpadding=0 cellspacing=0 border=0>")
                    For Each itm As DynamicObject In componentPositions
                        sText = itm.sProp("DescriptionText", "")
                        ' For another language, the product name from tdProductDesc in that
                        ' language replaces the description, but only when the member has a Name1
                        ' and a translation exists; otherwise DescriptionText stays.
                        If sLanguage <> sReportLanguage Then
                            If itm.sProp("Name1", "") <> "" Then
                                lProductIDText = itm.lProp("ReferenceKeyID", 0)
                                Dim name1 As String = gsGetDBValue(oClientInfo, "Name1", "tdProductDesc", "ProductID=" & lProductIDText & " AND Language=" & DataTools.gsStr2Sql(sLanguage), "", wfEnumDataSources.wfDataSourceData)
                                If name1 <> "" Then
                                    sText = name1
                                End If
                            End If
                        End If
                        If itm.lProp("ComponentPosTypeID", 0) = wfEnumComponentPosTypes.wfComponentPosComponent Then
                            sStartTag = "<B>"
                            sEndTag = "</B>"
                        Else
                            sStartTag = ""
                            sEndTag = ""
                        End If
                        sHTML.bAppend("<TR>")

                        sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sStartTag)
                        sHTML.bAppend(itm.sProp("Level", ""))
                        sHTML.bAppend(sEndTag & "</NOBR></TD>")

                        sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sStartTag)
                        ' Empty reference numbers are written as &nbsp;.
                        If itm.sProp("ReferenceNumber", "") = "" Then
                            sHTML.bAppend("&nbsp;")
                        Else
                            sHTML.bAppend(itm.sProp("ReferenceNumber", ""))
                        End If
                        sHTML.bAppend(sEndTag & "</NOBR></TD>")

                        sHTML.bAppend("<TD width=""*"" class=""clsComb"" >" & sStartTag)
                        sHTML.bAppend(sText)
                        sHTML.bAppend(sEndTag & "</TD>")

                        sHTML.bAppend("<TD align=""right"" class=""clsComb"" ><NOBR>" & sStartTag)
                        ' The component view prints CalcQuantity, while the production order view
                        ' below prints CalcBaseQuantity.
                        sHTML.bAppend(itm.sProp("CalcQuantity", ""))
                        sHTML.bAppend(sEndTag & "</NOBR></TD>")

                        sHTML.bAppend("<TD  class=""clsComb"" ><NOBR>&nbsp;" & sStartTag)
                        sHTML.bAppend(gsGetComponentUnit(oClientInfo, itm.sProp("ComponentPosUnit", ""), sLanguage))
                        sHTML.bAppend(sEndTag & "</NOBR></TD>")

                        sHTML.bAppend("</TR>")
                    Next
                    sHTML.bAppend("</TABLE>")
                End If
            Else
                Dim componentPositions As dorrador.Sys.Tools.Collection
                ' Production order members are not translated; their DescriptionText is printed as
                ' stored.
                componentPositions = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, cQuantity, _
                          0, True, False, bCheckPrintable)

                sHTML.bAppend("<TABLE width=100% height=100% cellpadding=0 cellspacing=0 border=0>")
                For Each itm As DynamicObject In componentPositions
                    If itm.lProp("ComponentPosTypeID", 0) = wfEnumComponentPosTypes.wfComponentPosComponent Then
                        sStartTag = "<B>"
                        sEndTag = "</B>"
                    Else
                        sStartTag = ""
                        sEndTag = ""
                    End If
                    sHTML.bAppend("<TR>")

                    sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sStartTag)
                    sHTML.bAppend(itm.sProp("Level", ""))
                    sHTML.bAppend(sEndTag & "</NOBR></TD>")

                    sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sStartTag)
                    If itm.sProp("ReferenceNumber", "") = "" Then
                        sHTML.bAppend("&nbsp;")
                    Else
                        sHTML.bAppend(itm.sProp("ReferenceNumber", ""))
                    End If
                    sHTML.bAppend(sEndTag & "</NOBR></TD>")

                    sHTML.bAppend("<TD width=""*"" class=""clsComb"" >" & sStartTag)
                    sHTML.bAppend(itm.sProp("DescriptionText", ""))
                    sHTML.bAppend(sEndTag & "</TD>")

                    sHTML.bAppend("<TD align=""right"" class=""clsComb"" ><NOBR>" & sStartTag)
                    sHTML.bAppend(itm.sProp("CalcBaseQuantity", ""))
                    sHTML.bAppend(sEndTag & "</NOBR></TD>")

                    sHTML.bAppend("<TD  class=""clsComb"" ><NOBR>&nbsp;" & sStartTag)
                    sHTML.bAppend(gsGetComponentUnit(oClientInfo, itm.sProp("ComponentPosUnit", ""), sLanguage))
                    sHTML.bAppend(sEndTag & "</NOBR></TD>")

                    sHTML.bAppend("</TR>")
                Next
                sHTML.bAppend("</TABLE>")
            End If
            gsGetComponentPrintHTML = sHTML.sString
        Catch ex As Exception
            ' Errors are logged and swallowed, so callers get an empty string rather than an
            ' exception.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gsGetComponentPrintHTML:" & ex.Message)
            gsGetComponentPrintHTML = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the quantity a position time is charged for, based on the flags of its time type.
    ''' </summary>
    Public Shared Function gcGetTimeTypeQuantity(ByVal oClientInfo As ClientInfo, _
                                      ByVal lOrderPosTimeID As Integer, ByVal cQuantity As Decimal) As Decimal

        ' The time row is joined to its time type for the flags, and to its position for
        ' ComponentBaseQuantity.
        Dim rsTime As Recordset = grsGetDBRecordset(oClientInfo, "ct.*,popt.TimeCalculation,pop.ComponentBaseQuantity", _
                  "tdProductionOrderPositionTimes popt" & _
                    " INNER JOIN tdComponentTimeTypes ct ON popt.TimeTypeID = ct.ComponentTimeTypeID" & _
                    " INNER JOIN tdProductionOrderPositions pop ON popt.ProductionOrderPosID = pop.ProductionOrderPosID", _
                           "OrderPosTimeID=" & lOrderPosTimeID, "", "", wfEnumDataSources.wfDataSourceData)
        ' The flags are checked in order, and each one that is set overwrites the earlier result,
        ' so IsCalculated wins over IsTimePerUnit, which wins over IsFixedPerProcess and
        ' IsFixedAll. If no flag is set, the Decimal default 0 is returned.
        If Not rsTime.EOF Then
            If rsTime.Fields("IsFixedAll").bValue Then
                gcGetTimeTypeQuantity = 1
            End If
            If rsTime.Fields("IsFixedPerProcess").bValue Then
                ' Per-process times count once per base quantity. For example, 12 units with a
                ' base quantity of 4 give 3. A base quantity of 0 throws a Decimal division by
                ' zero, which this method does not catch.
                gcGetTimeTypeQuantity = cQuantity / rsTime.Fields("ComponentBaseQuantity").cValue
            End If
            If rsTime.Fields("IsTimePerUnit").bValue Then
                gcGetTimeTypeQuantity = cQuantity
            End If
            If rsTime.Fields("IsCalculated").bValue Then
                gcGetTimeTypeQuantity = cQuantity
            End If
        Else
            ' A missing time row yields 0 and is logged instead of raising an error.
            gcGetTimeTypeQuantity = 0
            oClientInfo.LogSysEvent("Error wfProductionOrders.Functions.gcGetTimeTypeQuantity : ProductionOrderPositionTime not found ID:" & lOrderPosTimeID)
        End If

        rsTime.Close()

    End Function
#End Region

End Class
