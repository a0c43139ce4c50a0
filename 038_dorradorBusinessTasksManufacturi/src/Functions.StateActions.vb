' Books production order status changes, and the side effects each status carries, for single
' positions and for the order header, and works out how much of a status is still unbooked. Both
' booking routines first walk backward from a target status until they reach one whose booked
' quantity already meets the required amount. They then step forward one status at a time up to
' the target, booking the missing quantity at each step. A per-status action XML decides what each
' step does: stock movements out of, into or between warehouses, time confirmation, external
' purchase orders or plan costs. Results come back as strings, either "OK" or a code and a message
' joined by "$!$", and warehouse IDs and the latest booked position status are shared through the
' session cache.
#Region "Imports"


Imports wfResources.wfResourcesFunctions
Imports dorrador.BusinessTasks.Manufacturing.Components

Imports dorrador.Sys
Imports dorrador.Sys.Collections.Concurrent
Imports dorrador.Sys.Common
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.Cache
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

#End Region

#Region "ProductionOrders Module"
Partial Public Class Functions

#Region "Functions"

#Region "Produktionsauftrag Positionsstatus"

    ''' <summary>
    ''' Setzt den Positionsstatus eines Produktionsauftrages
    ''' </summary>
    ''' <param name="lParentStateID">Kopfstatus für den eine Statusart gesetzt wird</param>
    ''' <param name="lHeadCurrentStateID">Aktueller Kopfstatus der die ParentStateID mitsetzt</param>
    ''' <param name="cFinalQuantity">Menge die dieser Status erreichen soll</param>
    ''' <param name="lParentPosStateID">Letzter gebuchte Parentpositionsstatus</param>
    ''' <param name="lHeadParentStateID">Letzter gebuchte Parentkopfstatus</param>
    Private Shared Function sSetPosStateAction(ByVal oClientInfo As ClientInfo, _
                                               ByVal lProductionOrderPosID As Int32, _
                                               ByVal lParentStateID As Integer, _
                                               ByVal cFinalQuantity As Decimal, _
                                               Optional ByVal bValidate As Boolean = False, _
                                               Optional ByVal cParentFinalQuantity As Decimal = 0, _
                                               Optional ByVal lHeadCurrentStateID As Integer = 0, _
                                               Optional ByVal lParentPosStateID As Integer = 0, _
                                               Optional ByVal lHeadParentStateID As Integer = 0) As String
        ' Returns "OK" when nothing needs booking or every step succeeds. Otherwise it returns
        ' "Warning$!$…", "VALIDATE$!$…" or "Error$!$…" followed by a message, or a plain "Error in
        ' …" text when an exception is caught.
        Try

            Dim lStateID As Integer
            Dim lParentHeadStateID As Integer
            Dim lPosStateID As Integer
            Dim bRes As Boolean
            Dim rs As Recordset
            Dim rsTimes As Recordset
            Dim rsStates As Recordset
            Dim lProductionOrderID As Int32
            Dim lNextStateID As Int32
            Dim cMaxStateQuantity As Decimal
            Dim lStateIndex As Integer
            Dim lMaxStateIndex As Integer
            ' Holds a StateID rather than an index: the position status that belongs to the head
            ' status for this position type. Its StateIndex is read into lMaxStateIndex further
            ' down.
            Dim lParentMaxStateIndex As Integer
            Dim cOverallStateQuantity As Decimal
            Dim iStateIndexPlus As Integer
            Dim cStateQuantity As Decimal
            Dim cQuantity As Decimal
            Dim lOrderDivisionNr As Integer
            Dim sActionXML As String
            Dim xActionDoc As XmlDocument
            Dim xActionNode As XmlNode
            Dim sAction As String
            Dim bStart As Boolean
            Dim bResource As Boolean
            Dim bRelease As Boolean
            Dim bConfirm As Boolean
            Dim bEnd As Boolean
            Dim bIsCostState As Boolean
            Dim bIsPlanCostState As Boolean
            ' Starts False and is only set by a stock movement call, so a row that makes no
            ' movement keeps the value left by the previous one.
            Dim bRet As Boolean
            Dim cStateCalcPrice As Decimal
            Dim lExtProduction As Integer
            Dim lOutWarehouseID As Integer
            Dim lInWarehouseID As Integer

            ' When gbIsProductionOrderStateFinal reports a final state, the call ends with "OK"
            ' and nothing is booked.
            Dim bProductionOrderStateIsFinal As Boolean = gbIsProductionOrderStateFinal(oClientInfo, lProductionOrderID, lProductionOrderPosID)
            If bProductionOrderStateIsFinal = True Then
                Return "OK"
            End If

            'Kopfstatus suchen!
            lParentHeadStateID = glGetHeaderStateIDFromPosStateID(oClientInfo, lParentStateID)
            ' The position status must map to a head status. Without one the call logs a warning
            ' and returns a warning result rather than an error, and nothing is booked.
            If lParentHeadStateID = 0 Then
                oClientInfo.LogSysEvent("Warning in wfProductionOrders.Functions.sSetPosStateAction - No HeadStateID define for PosState:" & lParentStateID)
                Return "Warning$!$Der Status hat keine Kopfstatus ID:" & lParentStateID
            End If

            'Alle Positiondaten wichtiger Variablen holen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
            "ProductionOrderPosID=" & lProductionOrderPosID)
            ' A missing position row is an error. Text positions are skipped with "OK" because
            ' they have no quantities to book.
            If rs.EOF Then
                oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.sSetPosStateAction - ProductionOrderPosition not exists ID:" & lProductionOrderPosID)
                Return "Error$!$Die Produktionsauftragsposition wurde nicht gefunden"
            Else
                'Texte und grüne Pfeile auslassen
                If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosText Then
                    Return "OK"
                End If
            End If

            'Nächste Status ID 
            lNextStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, 0, False)

            'PosStatus aus dem Kopfstatus holen!
            lParentMaxStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
             "IsPosState=-1  AND ParentStateID=" & lParentHeadStateID & " AND PosTypeID=" & rs.Fields("ComponentPosTypeID").lValue)

            '
            ' Prüfen ob alle Unterpositionen den Status "ParentMaxStateID" erreicht haben,
            ' wenn nicht den aktuellen Status feststellen und setzen
            '
            lProductionOrderID = rs.Fields("ProductionOrderID").lValue
            ' If the quantity already booked at the target status covers cParentFinalQuantity,
            ' there is nothing to catch up and the Else branch returns "OK".
            cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lParentMaxStateIndex)
            If cOverallStateQuantity < cParentFinalQuantity Then
                lStateID = lParentMaxStateIndex
                ' Walks backward one status per pass until it finds a status holding enough
                ' quantity. Example: with a target of 10, where 3 is booked at the target status,
                ' 6 one status before it and 10 two before, the walk stops two statuses back.
                Do Until cOverallStateQuantity >= cParentFinalQuantity Or lStateID = lNextStateID
                    lStateID = glGetProductionOrderLastStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)
                    ' lNextStateID counts as complete. Forcing the quantity to the target ends the
                    ' walk and makes the check after the loop start from the status after it.
                    If lStateID = lNextStateID Then
                        cOverallStateQuantity = cParentFinalQuantity
                    Else
                        cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)
                    End If
                Loop

                'Validierung, es werden keine Statusartionen gebucht wenn der Kopfstaus der unterpositionen nicht erreicht ist
                If bValidate = True Then
                    'Nicht ale Unterposition haben den erforderlichen Status -> Validieren
                    Return "VALIDATE$!$Nicht aller Unterposition haben den erforderlichen Status"
                End If

            Else
                Return "OK"
            End If

            ' After the walk, the status found already holds the target quantity, so booking
            ' starts at the next status. If the walk never ran because the target status was
            ' itself lNextStateID, the quantity stays short and that status is kept as the start.
            If cOverallStateQuantity >= cParentFinalQuantity Then
                'Bis zu diesem Status alle Statusmengen setzen (Sammelstatus)
                lStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, False)
            End If

            'Validieren beenden, es sind alle Unterpositionen auf dem erforderlichen Status
            If bValidate = True Then
                Return "OK"
            End If

            ' lStateIndex and lMaxStateIndex bound the forward loop in StateIndex order, from the
            ' first status still needing booking up to the target status inclusive.
            lStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lStateID)
            '
            ' lStateIndex -> aktueller Postion-Status Satus
            ' lMaxStateIndex -> Letzter Satus, bis zu dem alle damit verbundenen Aktionen ausgeführt werden müssen                                       
            '
            lMaxStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lParentMaxStateIndex)

            'Schrittweise bis zum aktuell auszuführenden Status hochzählen und alle Aktionen ausführen (Lagerbewegung...)
            lPosStateID = lParentPosStateID

            ' The first pass books up to cParentFinalQuantity; from the second pass on, that value
            ' is replaced by cFinalQuantity. If the caller passes a parent quantity above
            ' cFinalQuantity, the loop never runs and "OK" is returned.
            Do While (lStateIndex <= lMaxStateIndex) And (cParentFinalQuantity <= cFinalQuantity)

                ' The missing quantity is the target minus what is already booked at this status;
                ' for example, a target of 10 with 4 booked gives 6. Zero or less skips all
                ' bookings for this status, but the loop still advances.
                cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)
                'Notwendige Menge für den entsprechenden Status berechnen
                cStateQuantity = cParentFinalQuantity - cOverallStateQuantity

                If cStateQuantity > 0 Then
                    ' Read once per status. It decides below whether stock and time bookings are
                    ' made here or left out for external production.
                    lExtProduction = DataMethods.glGetDBValue(oClientInfo, "ExternalProduction", "tdProductionOrderPositions", _
                                                        "ProductionOrderPosID=" & lProductionOrderPosID)

                    'PosStatus vorhanden 
                    sActionXML = gsGetProductionStateAction(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, 0, False, False)

                    ' An empty action XML is returned as an error, because a status with quantity
                    ' to book needs an action definition.
                    If sActionXML <> "" Then

                        xActionDoc = New XmlDocument
                        ' A parse failure returns an error carrying the parser's reason followed
                        ' by the raw XML.
                        bRes = xActionDoc.loadXML(sActionXML)
                        If bRes = True Then
                            'Alle Rechte Holen
                            xActionNode = xActionDoc.selectSingleNode("//Start")
                            ' Each flag comes from the text of the first matching element anywhere
                            ' in the XML. Start, Resource, Release, Confirm and End rely on
                            ' implicit text-to-Boolean conversion; the two cost flags go through
                            ' gbCBool.
                            bStart = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Resource")
                            bResource = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Release")
                            bRelease = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Stock")
                            ' Holds the movement kind, matched below against "OUT", "IN" and
                            ' "MOVE". "NO" or an empty value means no stock movement.
                            sAction = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Confirm")
                            bConfirm = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//End")
                            bEnd = xActionNode.text

                            'CostCalc
                            xActionNode = xActionDoc.selectSingleNode("//IsCostState")
                            bIsCostState = gbCBool(xActionNode.text)

                            'CostCalc Plancakulation
                            xActionNode = xActionDoc.selectSingleNode("//IsPlanCostState")
                            bIsPlanCostState = gbCBool(xActionNode.text)

                            ' One row per booking unit of this status, each with its own Quantity
                            ' and ProductionOrderPositionStateID. Rows are booked in order, and
                            ' each may create its own stock movement and time entries.
                            rsStates = grsGetProductionOrderPositionStates(oClientInfo, lProductionOrderID, lProductionOrderPosID, lParentPosStateID, lStateID, cStateQuantity, lHeadParentStateID)
                            '
                            ' Für jeden Status eine Warenbewegung erstellen
                            '
                            Do Until rsStates.EOF
                                ' Reset for every row so that a price computed for the previous
                                ' row is never reused.
                                cStateCalcPrice = 0
                                'Icon wechselt beim letzten Status AllStatesForward
                                lParentPosStateID = glSetProductionOrderPosState(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, rsStates.Fields("Quantity").cValue, cStateCalcPrice, rsStates.Fields("ProductionOrderPositionStateID").lValue, , lHeadCurrentStateID)
                                ' Stored under ProductionOrders/PosStateAction/PosStateID so the
                                ' most recently booked position status can be read back from the
                                ' session cache.
                                oClientInfo.oSessionCache.gbSetValue("ProductionOrders", "PosStateAction", "PosStateID", lParentPosStateID)

                                'Extern in Produktion wurde in einer anderne Fkt. automatisch gebucht
                                If gbIsExternalProductionInformation(oClientInfo, lExtProduction) = False And gbIsExternalProduction(oClientInfo, lExtProduction) = False Then
                                    ' Stock and time bookings are both skipped for external
                                    ' production and external production information positions;
                                    ' for those, only the status itself is booked here.
                                    If sAction <> "NO" And sAction <> "" Then

                                        ' Stock movements are made only for stock products; other
                                        ' positions just get their status and, if confirmed, their
                                        ' times.
                                        If gbIsStockProduct(oClientInfo, rs.Fields("ReferenceKeyID").lValue) = True Then

                                            ' The price is only calculated while it is still
                                            ' zero, and only for component positions. It is the
                                            ' unit stock movement price times the row's
                                            ' quantity, for example 2.50 × 6 = 15.00. Other
                                            ' position types pass 0.
                                            If cStateCalcPrice = 0 Then
                                                ' The order's division number selects which stock
                                                ' movement price applies.
                                                lOrderDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdProductionOrders", _
                                                "ProductionOrderID=" & lProductionOrderID)

                                                'Komponente immer aktuellum Stueckzahlberechnen
                                                If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Then
                                                    cStateCalcPrice = gcGetProductStockMovementPrice(oClientInfo, rs.Fields("ReferenceKeyID").lValue, rs.Fields("ReferenceKeyVariantID").lValue, lOrderDivisionNr) * rsStates.Fields("Quantity").cValue
                                                End If
                                            End If

                                            ' Each warehouse falls back in order: first the
                                            ' position's own field, then a value left in the
                                            ' session cache under "ProductionOrderPosition", then
                                            ' the product variant's main warehouse for that
                                            ' direction. At every step, 0 means not set.
                                            lOutWarehouseID = DataMethods.glGetDBValue(oClientInfo, "OutWarehouseID", "tdProductionOrderPositions", _
                                                             "ProductionOrderPosID=" & lProductionOrderPosID)

                                            lInWarehouseID = DataMethods.glGetDBValue(oClientInfo, "InWarehouseID", "tdProductionOrderPositions", _
                                                              "ProductionOrderPosID=" & lProductionOrderPosID)

                                            If lInWarehouseID = 0 Then
                                                'Informationen aus der ProductionOrderPosition holen (Wird von wh_ADD... System benötigt und gesetzt)
                                                lInWarehouseID = oClientInfo.oSessionCache.glGetValue("ProductionOrderPosition", "Functions", "InWarehouseID", 0)
                                                If lInWarehouseID = 0 Then
                                                    lInWarehouseID = glGetMainWarehouseID(oClientInfo, rs.Fields("ReferenceKeyID").lValue, rs.Fields("ReferenceKeyVariantID").lValue, wfEnumStockMovements.wfIN)
                                                End If
                                            End If

                                            If lOutWarehouseID = 0 Then
                                                'Informationen aus der ProductionOrderPosition holen (Wird von wh_ADD... System benötigt und gesetzt)
                                                lOutWarehouseID = oClientInfo.oSessionCache.glGetValue("ProductionOrderPosition", "Functions", "OutWarehouseID", 0)
                                                If lOutWarehouseID = 0 Then
                                                    lOutWarehouseID = glGetMainWarehouseID(oClientInfo, rs.Fields("ReferenceKeyID").lValue, rs.Fields("ReferenceKeyVariantID").lValue, wfEnumStockMovements.wfOUT)
                                                End If
                                            End If

                                            ' OUT and IN each book against a single warehouse used
                                            ' as both source and target, while MOVE goes from the
                                            ' out warehouse to the in warehouse. All three use the
                                            ' row quantity, the computed price and the new
                                            ' position status ID.
                                            Select Case sAction
                                                Case "OUT"
                                                    bRet = gbStockMovement(oClientInfo, lProductionOrderID, lProductionOrderPosID, wfEnumStockMovements.wfProduced, rsStates.Fields("Quantity").cValue, lOutWarehouseID, lOutWarehouseID, , cStateCalcPrice, lParentPosStateID)
                                                Case "IN"
                                                    bRet = gbStockMovement(oClientInfo, lProductionOrderID, lProductionOrderPosID, wfEnumStockMovements.wfPoduced2, rsStates.Fields("Quantity").cValue, lInWarehouseID, lInWarehouseID, , cStateCalcPrice, lParentPosStateID)
                                                Case "MOVE"
                                                    'z.B. nach extern in Produktion bewegen
                                                    bRet = gbStockMovement(oClientInfo, lProductionOrderID, lProductionOrderPosID, wfEnumStockMovements.wfPoduced3, rsStates.Fields("Quantity").cValue, lOutWarehouseID, lInWarehouseID, , cStateCalcPrice, lParentPosStateID)
                                            End Select

                                            ' Any other Stock value makes no call, so bRet keeps
                                            ' its earlier value, which is False until a movement
                                            ' has succeeded, and the error branch is taken. Rows
                                            ' and statuses booked earlier in this call are not
                                            ' undone here.
                                            If bRet = False Then
                                                Return "Error$!$" & oClientInfo.oErrors.sErrText()
                                            End If
                                        End If
                                    End If

                                    If gbIsExternalProduction(oClientInfo, lExtProduction) = False Then
                                        ' Confirm books the time rows of the position against the
                                        ' new position status, one entry per time row.
                                        If bConfirm = True Then
                                            'Confirmiert -> Statusmengen verbuchen
                                            rsTimes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionTimes", _
                                            "ProductionOrderPosID=" & lProductionOrderPosID)

                                            Do While Not rsTimes.EOF
                                                Dim cQuantityTotal As Decimal
                                                Dim cConfirmedQuantity As Decimal
                                                Dim cFinalizeQuantity As Decimal
                                                Dim cFinalizeTime As Decimal

                                                'Zeit für den Finalisierungsobjekt (Rest der seit dem letzten Satus bis zu diesem Status) wird vom Restaufwand abgezogen!
                                                cFinalizeQuantity = rsStates.Fields("Quantity").cValue
                                                ' Quantity and time for the row's quantity are
                                                ' derived from the time entry. The confirmed
                                                ' quantity shows whether work was already reported
                                                ' on it.
                                                cQuantityTotal = gcGetTimeTypeQuantity(oClientInfo, rsTimes.Fields("OrderPosTimeID").lValue, cFinalizeQuantity)

                                                cFinalizeTime = gcGetTimeTypeTimeValue(oClientInfo, rsTimes.Fields("OrderPosTimeID").lValue, cFinalizeQuantity)
                                                'Durchgeführte Menge
                                                cConfirmedQuantity = gcGetConfirmedStateQuantity(oClientInfo, rsTimes.Fields("OrderPosTimeID").lValue)

                                                cQuantity = cQuantityTotal

                                                'Feste Aufwände bleiben immer erledigt und werden nicht finalisert.
                                                If DataMethods.glGetDBValue(oClientInfo, "IsFixedAll", "tdComponentTimeTypes", "ComponentTimeTypeID=" & rsTimes.Fields("TimeTypeID").lValue) = -1 Then
                                                    If cConfirmedQuantity > 0 Then
                                                        cQuantity = 0
                                                    End If
                                                End If

                                                ' Only positive quantities are booked. A failure
                                                ' stops the whole call with an error naming the
                                                ' position.
                                                If cQuantity > 0 Then
                                                    If gbSetProductionOrderPosStateTime(oClientInfo, rsTimes.Fields("OrderPosTimeID").lValue, lParentPosStateID, Nothing, Nothing, cFinalizeTime, cQuantity) = False Then
                                                        'issues 1030 Fehler mitgeben
                                                        'Fehlerollstatus ist null, aber weil nicht public
                                                        Return "Error$!$Fehler beim setzen der Zeit für die Position:" & lProductionOrderPosID
                                                    End If
                                                End If
                                                rsTimes.MoveNext()
                                            Loop

                                        End If
                                    End If
                                End If

                                ' A row is only passed after all of its bookings succeeded,
                                ' because every failure leaves through a Return inside the loop.
                                rsStates.MoveNext()
                            Loop
                        Else
                            Return "Error$!$ActionXML konnten nicht geladen werden:" & xActionDoc.parseError.reason & vbCrLf & sActionXML
                        End If

                    Else
                        Return "Error$!$ActionXML ist leer PosID:" & lProductionOrderPosID
                    End If
                End If

                ' From here on every status aims at cFinalQuantity. Example: with a parent
                ' quantity of 5 and a final quantity of 8, the first status is filled up to 5 and
                ' later ones up to 8.
                cParentFinalQuantity = cFinalQuantity

                'Nächsten Status ermitteln!
                'Wird hier gemacht, sonst wird immer die Last lStateID übergeben
                lStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, False)
                iStateIndexPlus = lStateIndex
                lStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lStateID)

                ' If the next status has the same StateIndex as the current one, for example both
                ' 40, the index is raised to 41. This keeps the index rising, so the loop cannot
                ' run forever on an unchanged index.
                If iStateIndexPlus = lStateIndex Then
                    lStateIndex = lStateIndex + 1
                End If
                cStateQuantity = gcGetProductionOrderMaxStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)

            Loop

            ' Reached once every status up to the target has been handled.
            Return "OK"

        Catch oEx As Exception
            ' Exceptions, including those raised in the helpers, are logged and returned as "Error
            ' in …" text without the "$!$" separator.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.sSetPosStateAction:" & oEx.Message)
            Return "Error in wfProductionOrders.Functions.sSetPosStateAction:" & oEx.Message
        End Try
    End Function

    ''' <summary>
    ''' Ermittelt die Menge die bis zu diesem Status gesetzte Werde. 
    ''' </summary>
    ''' <param name="lStateID">Status</param>
    ''' <param name="cFinalQuantity">Menge die der Status erreichen soll</param>
    ''' <remarks>
    ''' Wird benötigt um den PosState nach dem Header satus zu richten, sonst kann es sein
    ''' das das System durchdreht wenn die Pos status mit einem SAMMELSTATUS gebucht werden.
    ''' Sammelstatus brauchen für gewisse Positionen mehr zeit wie einzelne.
    ''' </remarks>
    Private Shared Function cGetCurrentQuantity(ByVal oClientInfo As ClientInfo, _
                                                ByVal lProductionOrderID As Int32, _
                                                ByVal lProductionOrderPosID As Int32, _
                                                ByVal lStateID As Integer, _
                                                ByVal cFinalQuantity As Decimal, _
                                                Optional ByVal lParentPosID As Int32 = 0, _
                                                Optional ByVal lPosTypeID As Int32 = 0) As Decimal
        ' The result is the quantity booked at lStateID minus what the parent has already
        ' consumed, namely the parent's quantity at its final status times the parent row's
        ' ComponentBaseQuantity. Example: with 12 booked, a parent at 2 and a base quantity of 4,
        ' the result is 12 - 2 × 4 = 4.
        Dim cCurrentQuantity As Decimal
        Dim cChildBaseQuantity As Decimal
        Dim cChildCurrentQuantity As Decimal
        Dim cChildFinalQuantity As Decimal
        Dim lStateStartID As Int32
        Dim lStateFinalID As Int32
        Dim rs As Recordset

        '
        'Relevanten Endstauts des zugeordneten PosTypes holen!
        '
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", _
                               "IsStart=-1 AND IsPosState=-1 AND PosTypeID=" & lPosTypeID, "", "StateIndex")
        If Not rs.EOF Then
            lStateStartID = rs.Fields("StateID").lValue
        End If
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", _
                                           "IsFinal=-1 AND IsPosState=-1 AND PosTypeID=" & lPosTypeID, "", "StateIndex DESC")
        If Not rs.EOF Then
            lStateFinalID = rs.Fields("StateID").lValue
        End If

        cCurrentQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)

        ' With nothing booked at this status there is nothing left to book, so 0 is returned
        ' without reading any parent data.
        If cCurrentQuantity = 0 Then
            cGetCurrentQuantity = 0
        Else
            ' With a parent position, that parent's ComponentBaseQuantity and its quantity at the
            ' final position status of its own position type are used. If the parent row is
            ' missing, both stay 0 and the full current quantity is returned.
            If lParentPosID <> 0 Then
                '
                ' Parentposition anhand der Childpos->ParentPosID holen
                '
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                        "ProductionOrderPosID=" & lParentPosID)
                If Not rs.EOF Then
                    cChildBaseQuantity = rs.Fields("ComponentBaseQuantity").cValue
                    'Höster Status dieser ParentPosition finden, der Endstatus des entsprechenden PosTypes
                    'Es wird angenommen das die ProdOrder Kopfmenge gilt! -Testen!!

                    lStateFinalID = DataMethods.glGetDBValue(oClientInfo, "StateID", _
                                                           "tdProductionStates", _
                                                           "IsPosState=-1 AND IsFinal=-1 AND PosTypeID=" & rs.Fields("ComponentPosTypeID").lValue, _
                                                           0)

                    '
                    'Aktuelle Statusmenge der ChildPos finden
                    cChildCurrentQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lParentPosID, lStateFinalID)

                End If


            Else
                ' Without a parent position, the order's final header status is read, but
                ' cChildBaseQuantity stays 0 here, so the subtraction leaves cCurrentQuantity
                ' unchanged.
                lStateFinalID = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsOrderState=-1 AND IsFinal=-1")
                cChildCurrentQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateFinalID)
            End If


            'Nur menge zurückgeben die noch nicht gebucht war
            cGetCurrentQuantity = cCurrentQuantity - (cChildCurrentQuantity * cChildBaseQuantity)
        End If
    End Function


    ''' <summary>
    ''' Header-level counterpart of sSetPosStateAction: books the order's status up to lFinalStateID
    ''' for the missing quantity and runs each status's stock movement, external purchase order and
    ''' plan cost actions. It returns "OK" or a code and message joined by "$!$". Stock movements
    ''' here use the whole status quantity, together with the caller's cCalcPrice and
    ''' lProductionOrderStateID, instead of per-row values.
    ''' </summary>
    Private Shared Function sSetHeaderStateAction(ByVal oClientInfo As ClientInfo, _
                                                  ByVal lProductionOrderID As Int32, _
                                                  ByVal lFinalStateID As Integer, _
                                                  ByVal cFinalQuantity As Decimal, _
                                                  Optional ByVal bValidate As Boolean = False, _
                                                  Optional ByVal cParentFinalQuantity As Decimal = 0, _
                                                  Optional ByVal lParentStateID As Int32 = 0, _
                                                  Optional ByVal lParentPOPosStateID As Int32 = 0, _
                                                  Optional ByVal cCalcPrice As Decimal = 0, _
                                                  Optional ByVal lProductionOrderStateID As Int32 = 0) As String
        Try
            Dim lStateID As Integer
            Dim lPosStateID As Integer
            Dim bRes As Boolean
            Dim rs As Recordset
            Dim rsStates As Recordset
            Dim lNextStateID As Int32
            Dim cStateQuantity As Decimal
            Dim lStateIndex As Integer
            Dim lMaxStateIndex As Integer
            Dim cOverallStateQuantity As Decimal
            Dim iStateIndexPlus As Integer
            Dim cQuantity As Decimal
            Dim sActionXML As String
            Dim xActionDoc As XmlDocument
            Dim xActionNode As XmlNode
            Dim sAction As String
            Dim bStart As Boolean
            Dim bResource As Boolean
            Dim bRelease As Boolean
            Dim bConfirm As Boolean
            Dim bEnd As Boolean
            Dim bIsCostState As Boolean
            Dim bIsPlanCostState As Boolean
            Dim bRet As Boolean
            Dim lOutWarehouseID As Integer
            Dim lInWarehouseID As Integer

            ' Position ID 0 refers to the order header. An order already in a final state is left
            ' untouched and reported as "OK".
            Dim bProductionOrderStateIsFinal As Boolean = gbIsProductionOrderStateFinal(oClientInfo, lProductionOrderID, 0)
            If bProductionOrderStateIsFinal = True Then
                Return "OK"
            End If

            'Alle Positiondaten wichtiger Variablen holen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", _
                "tdProductionOrders PO INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID", _
                "ProductionOrderID=" & lProductionOrderID)

            ' The join to the component supplies ProductID and VariantID, which the main warehouse
            ' fallback uses later. A missing order is an error.
            If rs.EOF Then
                oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.sSetHeaderStateAction - ProductionOrders not exists ID:" & lProductionOrderID)
                Return "Error$!$Der Produktionsauftrag wurde nicht gefunden"
            End If

            'Nächste Status ID 
            lNextStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, 0, 0, False)

            '
            ' Prüfen ob alle Unterpositionen die Final Status Art erreicht haben,
            ' wenn nicht den aktuellen Status feststellen und setzen 
            '
            cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lFinalStateID)
            ' Same backward walk as for positions, with position ID 0: it goes back from
            ' lFinalStateID until the booked quantity meets cParentFinalQuantity, treating
            ' lNextStateID as complete.
            If cOverallStateQuantity < cParentFinalQuantity Then

                lStateID = lFinalStateID
                Do Until cOverallStateQuantity >= cParentFinalQuantity Or lStateID = lNextStateID
                    lStateID = glGetProductionOrderLastStateID(oClientInfo, lProductionOrderID, 0, lStateID)
                    If lStateID = lNextStateID Then
                        cOverallStateQuantity = cParentFinalQuantity
                    Else
                        cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID)
                    End If
                Loop


                ' After the walk, the quantity is still below the target only when the walk never
                ' ran because lFinalStateID equals lNextStateID. Only in that case does validation
                ' return "VALIDATE".
                If cOverallStateQuantity < cParentFinalQuantity Then
                    'Validierung, es werden keine Statusartionen gebucht wenn der Kopfstaus der unterpositionen nicht erreicht ist
                    If bValidate = True Then
                        'Nicht ale Unterposition haben den erforderlichen Status -> Validieren
                        Return "VALIDATE$!$Nicht aller Unterposition haben den erforderlichen Status"
                    End If
                End If

            Else
                Return "OK"
            End If

            'Validieren beenden, es sind alle Unterpositionen auf dem erforderlichen Status
            If bValidate = True Then
                ' With validation on and enough quantity, the call ends here with "OK" before
                ' anything is booked.
                Return "OK"
            End If

            ' The status found by the walk already holds the target quantity, so booking starts at
            ' the status after it.
            If cOverallStateQuantity >= cParentFinalQuantity Then
                'Bis zu diesem Status alle Statusmengen setzen (Sammelstatus)
                lStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, 0, lStateID, False)
            End If
            '
            ' lStateIndex -> aktueller Pos Satus
            ' lMaxStateIndex -> Letzter Satus, bis zu dem alle damit verbundenen Aktionen ausgeführt werden müssen                                       
            '
            lStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lStateID)
            ' The forward loop runs in StateIndex order from the first status still short up to
            ' lFinalStateID inclusive.
            lMaxStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lFinalStateID)

            'Schrittweise bis zum aktuell auszuführenden Status hochzählen und alle Aktionen ausführen (Lagerbewegung...)
            Do While (lStateIndex <= lMaxStateIndex) And (cParentFinalQuantity <= cFinalQuantity)
                ' Datensatz für die Verbuchung vorbereiten
                ' zu ändernede Warenmenge berechnen
                cOverallStateQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID)
                'Notwendige Menge für den entsprechenden Status berechnen
                cStateQuantity = cParentFinalQuantity - cOverallStateQuantity

                If cStateQuantity > 0 Then

                    'PosStatus vorhanden 
                    sActionXML = gsGetProductionStateAction(oClientInfo, lProductionOrderID, 0, lStateID, 0, False, False)

                    If sActionXML <> "" Then

                        xActionDoc = New XmlDocument
                        bRes = xActionDoc.loadXML(sActionXML)
                        If bRes = True Then
                            'Alle Rechte Holen
                            xActionNode = xActionDoc.selectSingleNode("//Start")
                            ' Here Release and IsPlanCostState trigger work in addition to Stock;
                            ' the flags are read the same way as for positions.
                            bStart = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Resource")
                            bResource = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Release")
                            bRelease = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Stock")
                            sAction = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//Confirm")
                            bConfirm = xActionNode.text

                            xActionNode = xActionDoc.selectSingleNode("//End")
                            bEnd = xActionNode.text

                            'CostCalc
                            xActionNode = xActionDoc.selectSingleNode("//IsCostState")
                            bIsCostState = gbCBool(xActionNode.text)

                            'CostCalc Plancakulation
                            xActionNode = xActionDoc.selectSingleNode("//IsPlanCostState")
                            bIsPlanCostState = gbCBool(xActionNode.text)

                            ' Rows for the order at this status. The query receives
                            ' cParentFinalQuantity, not the missing quantity.
                            rsStates = grsGetProductionOrderStates(oClientInfo, lProductionOrderID, lParentStateID, lStateID, cParentFinalQuantity, lParentPOPosStateID)
                            '
                            ' Für jeden Status eine Warenbewegung erstellen
                            '
                            Do Until rsStates.EOF

                                ' For each row, purchase orders for external production are
                                ' created with the whole cStateQuantity, and the result of that
                                ' call is not checked.
                                If bRelease = True Then
                                    'Eingangsrechnung und Bestellung erstellen
                                    gbCreateExternalProductionPurchaseOrders(oClientInfo, lProductionOrderID, 0, cStateQuantity)
                                End If

                                If sAction <> "NO" And sAction <> "" Then

                                    ' Same warehouse fallback as for positions, but starting from
                                    ' the order header, then the session cache keys under
                                    ' "ProductionOrder", then the main warehouse of the order's
                                    ' product variant.
                                    lOutWarehouseID = DataMethods.glGetDBValue(oClientInfo, "OutWarehouseID", "tdProductionOrders", _
                                                        "ProductionOrderID=" & lProductionOrderID)

                                    lInWarehouseID = DataMethods.glGetDBValue(oClientInfo, "InWarehouseID", "tdProductionOrders", _
                                                        "ProductionOrderID=" & lProductionOrderID)

                                    If lInWarehouseID = 0 Then
                                        'Informationen aus der ProductionOrderPosID holen (Wird von wh_ADD... System benötigt und gesetzt)
                                        lInWarehouseID = oClientInfo.oSessionCache.glGetValue("ProductionOrder", "Functions", "InWarehouseID", 0)
                                        If lInWarehouseID = 0 Then
                                            lInWarehouseID = glGetMainWarehouseID(oClientInfo, rs.Fields("ProductID").lValue, rs.Fields("VariantID").lValue, wfEnumStockMovements.wfIN)
                                        End If
                                    End If

                                    If lOutWarehouseID = 0 Then
                                        'Informationen aus der ProductionOrderPosID holen (Wird von wh_ADD... System benötigt und gesetzt)
                                        lOutWarehouseID = oClientInfo.oSessionCache.glGetValue("ProductionOrder", "Functions", "OutWarehouseID", 0)
                                        If lOutWarehouseID = 0 Then
                                            lOutWarehouseID = glGetMainWarehouseID(oClientInfo, rs.Fields("ProductID").lValue, rs.Fields("VariantID").lValue, wfEnumStockMovements.wfOUT)
                                        End If
                                    End If


                                    ' Each movement uses the whole missing quantity of the status
                                    ' rather than the row quantity, with the price and status ID
                                    ' supplied by the caller.
                                    Select Case sAction
                                        Case "OUT"
                                            'Kopf&Section, kein Produkt
                                            bRet = gbStockMovement(oClientInfo, lProductionOrderID, 0, wfEnumStockMovements.wfProduced, cStateQuantity, lOutWarehouseID, lOutWarehouseID, , cCalcPrice, lProductionOrderStateID)
                                        Case "IN"
                                            'Kopf&Section, kein Produkt
                                            If gbIsExternalProductionOrder(oClientInfo, lProductionOrderID) = False Then
                                                bRet = gbStockMovement(oClientInfo, lProductionOrderID, 0, wfEnumStockMovements.wfPoduced2, cStateQuantity, lInWarehouseID, lInWarehouseID, , cCalcPrice, lProductionOrderStateID)
                                            Else
                                                'Bei nach Extern Aufträgen keine Warenbewegung durchführen!
                                                bRet = True
                                            End If
                                        Case "MOVE"
                                            'Kopf&Section, kein Produkt
                                            'z.B. nach extern in Produktion bewegen
                                            bRet = gbStockMovement(oClientInfo, lProductionOrderID, 0, wfEnumStockMovements.wfPoduced3, cStateQuantity, lOutWarehouseID, lInWarehouseID, , cCalcPrice, lProductionOrderStateID)
                                    End Select

                                    ' Any other Stock value makes no call, so bRet keeps its
                                    ' earlier value and may lead to this error return.
                                    If bRet = False Then
                                        Return "Error$!$" & oClientInfo.oErrors.sErrText()
                                    End If

                                End If

                                ' A plan cost status writes plan costs for the missing quantity; a
                                ' failure ends the call with the error text.
                                If bIsPlanCostState = True Then
                                    If FunctionsCosts.gbSetPlanCostOrder(oClientInfo, lProductionOrderID, cStateQuantity) = False Then
                                        Return "Error$!$" & oClientInfo.oErrors.sErrText()
                                    End If
                                End If

                                rsStates.MoveNext()
                            Loop
                        Else
                            Return "Error$!$ActionXML konnten nicht geladen werden:" & xActionDoc.parseError.reason & vbCrLf & sActionXML
                        End If

                    Else
                        Return "Error$!$ActionXML ist leer PosID:" & lProductionOrderID
                    End If
                End If

                ' From the second status on, the target becomes cFinalQuantity, exactly as in the
                ' position routine.
                cParentFinalQuantity = cFinalQuantity

                'Nächsten Status ermitteln!
                'Wird hier gemacht, sonst wird immer die Last lStateID übergeben
                lStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, 0, lStateID, False)
                iStateIndexPlus = lStateIndex
                lStateIndex = DataMethods.glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lStateID)

                ' An unchanged StateIndex is raised by one so the loop condition can still end the
                ' loop.
                If iStateIndexPlus = lStateIndex Then
                    lStateIndex = lStateIndex + 1
                End If

                cStateQuantity = gcGetProductionOrderMaxStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID)

            Loop

            Return "OK"

        Catch oEx As Exception
            ' Unlike the position routine, the exception message is returned without being logged.
            Return "Error in wfProductionOrders.Functions.sSetHeaderStateAction:" & oEx.Message
        End Try
    End Function

#End Region


#End Region

End Class
#End Region
