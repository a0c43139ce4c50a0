' Links production order position states to stock reservations and moves variant quantities
' between variant info XML strings. gbInsertReservation keeps one reservation head per production
' order and adds a position for each state. glGetReservationID climbs a state's parent chain to
' the state that carries the reservation position. gcGetAssignedVariants uses that position to
' split a variant info string into the part already assigned in stock and the remainder.
' mcAddVariant moves up to a maximum quantity from one variant string into another. Variant data
' travels as ByRef XML strings, so the caller gets back both the reduced source and the separated
' part.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.BusinessTasks.Manufacturing.WorkPlans
Imports dorrador.BusinessTasks.Manufacturing.ProductionProposals
Imports dorrador.BusinessTasks.Stock
Imports dorrador.BusinessTasks.Stock.StockVariants
Imports dorrador.BusinessTasks.Stock.StockReservation
Imports dorrador.Sys.Main.GeneralProperties

Public Class FunctionsReservations


    ''' <summary>
    ''' Adds a reservation position for one production order position state under the order's
    ''' reservation head, creating the head first if needed. Returns True without writing anything
    ''' when reservations are off for this state, and False when either insert fails.
    ''' </summary>
    Public Shared Function gbInsertReservation(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPositionStateID As Integer, _
                                                    ByVal lProductID As Integer, ByVal lMainVariantID As Integer, ByVal cQuantity As Decimal, ByVal sUnit As String) As Boolean

        Dim dtReservationUntil As Date
        Dim lHeadStateID As Integer
        Dim lShowReferenceEntityID As Integer
        Dim lRelReferenceEntityID As Integer
        Dim lReservationID As Integer
        Dim lReservationPosID As Integer
        Dim oReservation As StockReservation.Reservation
        Dim oReservationPos As StockReservation.ReservationPosition
        Dim oVariantInfo As VariantInfo
        Dim oVariantInfoPos As VariantInfoPos

        ' Disabled reservations count as success, so callers continue as if the position had been
        ' written.
        If Not mbCheckUseReservation(oclientinfo, lProductionOrderPositionStateID) Then Return True

        oReservation = New StockReservation.Reservation
        oReservationPos = New StockReservation.ReservationPosition

        ' 10000 tags the head's reference as a production order and 10200 tags the position's
        ' reference as a position state. glGetReservationID searches positions with the same
        ' 10200, so the two values must stay in step.
        lShowReferenceEntityID = 10000
        lRelReferenceEntityID = 10200

        ' Reuses the head whose AddressID is 0 and whose show reference is this order under entity
        ' 10000. A zero result is treated as no head and leads to inserting one.
        lReservationID = glGetDBValue(oclientinfo, "ReservationID", "tdStockReservations", "AddressID=0 AND ShowReferenceID =" & lProductionOrderID & " AND ShowReferenceEntityID = " & lShowReferenceEntityID)

        If lReservationID = 0 Then
            oReservation.oMember.Prop("ShowReferenceID") = lProductionOrderID
            oReservation.oMember.Prop("ShowReferenceEntityID") = lShowReferenceEntityID
            If Not oReservation.bInsert(oclientinfo, 1) Then Return False
            ' The new head's ID is read back from its member properties so the position below can
            ' point to it.
            lReservationID = oReservation.oMember.lProp("ReservationID", 0)
        End If

        ' The session cache key is "StartDate" plus the head state ID; for head state 7 the key is
        ' StartDate7. The cached text is converted by gdtCDate.
        lHeadStateID = glGetDBValue(oclientinfo, "HeadStateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID =" & lProductionOrderPositionStateID)
        dtReservationUntil = gdtCDate(oclientinfo.oSessionCache.gsGetValue("ProductionOrder", "Functions", "StartDate" & lHeadStateID, ""))

        oReservationPos.oMember.Prop("ReservationID") = lReservationID
        oReservationPos.oMember.Prop("ProductID") = lProductID
        oReservationPos.oMember.Prop("RelReferenceID") = lProductionOrderPositionStateID
        oReservationPos.oMember.Prop("RelReferenceEntityID") = lRelReferenceEntityID
        oReservationPos.oMember.Prop("BaseQuantity") = cQuantity
        oReservationPos.oMember.Prop("Unit") = sUnit
        ' One date serves as both the reservation limit and the delivery date.
        oReservationPos.oMember.Prop("ReservationUntil") = dtReservationUntil
        oReservationPos.oMember.Prop("DeliveryDate") = dtReservationUntil

        ' Only with a main variant is variant info attached. It holds a single position for the
        ' full quantity; main variant 12 with quantity 5 gives one position of variant 12 for 5,
        ' with QuantitySelected 5.
        If lMainVariantID <> 0 Then
            oVariantInfo = New VariantInfo
            oVariantInfoPos = New VariantInfoPos
            oVariantInfo.oMember.Prop("MainVariantID") = lMainVariantID
            oVariantInfo.oMember.Prop("QuantitySelected") = cQuantity

            oVariantInfoPos.lVariantID = lMainVariantID
            oVariantInfoPos.cQuantity = cQuantity
            oVariantInfo.VariantPositions.Add(oVariantInfoPos)
            oReservationPos.oMember.Prop("VariantInfo") = oVariantInfo.sXML(True)
        End If

        ' A failure here returns False, but a head inserted above is left in place.
        If Not oReservationPos.bInsert(oclientinfo) Then Return False

        lReservationPosID = oReservationPos.oMember.lProp("ReservationPosID", 0)

        Return True

    End Function

    ''' <summary>
    ''' Walks from the given state up through ParentPosStateID until a state whose production state
    ''' has InsertOutPlanning set. It then returns the reservation position ID stored for that state
    ''' under entity 10200. Example: state 30 has parent 20, and 20 is flagged; the loop reads 30,
    ''' moves to 20, stops, and looks up the position with RelReferenceID 20.
    ''' </summary>
    Public Shared Function glGetReservationID(ByVal oclientinfo As ClientInfo, ByVal lPosStateID As Integer) As Integer

        Dim lOutPlanningExists As Boolean
        Dim lReservationPosID As Integer
        Dim sSql As String = ""
        Dim lEntityID As Integer
        Dim oRs As Recordset
        Dim lPosStateIDReference As Integer

        lEntityID = 10200
        lPosStateIDReference = lPosStateID

        ' The loop ends on a flagged state, a parent of 0, or a state ID with no row.
        While Not lOutPlanningExists
            oRs = grsGetDBRecordset(oclientinfo, "InsertOutPlanning, ProductionOrderPositionStateID, ParentPosStateID ", _
                                                   "tdProductionOrderPositionStates " & _
                                                   " inner join tdProductionStates on tdProductionStates.StateID = tdProductionOrderPositionStates.StateID", _
                                                   "ProductionOrderPositionStateID=" & lPosStateIDReference)

            ' A missing row stops the loop but keeps the current ID, so the lookup below still
            ' runs with that ID.
            If oRs.EOF Then lOutPlanningExists = True

            'Checken ob Ursprungsstate vom Kopf schon des StufenID hat:
            If Not oRs.EOF Then
                ' -1 is the value VB uses for True, so this tests whether the flag is set.
                If oRs.Item("InsertOutPlanning").lValue = -1 Then
                    lPosStateIDReference = oRs.Item("ProductionOrderPositionStateID").lValue
                    lOutPlanningExists = True
                Else
                    ' A chain that reaches parent 0 without a flagged state yields 0, and the
                    ' method returns 0.
                    lPosStateIDReference = oRs.Item("ParentPosStateID").lValue
                    If lPosStateIDReference = 0 Then lOutPlanningExists = True
                End If
            End If

        End While

        ' The lookup is skipped for 0, so lReservationPosID keeps its default of 0.
        If lPosStateIDReference <> 0 Then
            lReservationPosID = glGetDBValue(oclientinfo, "ReservationPosID", "tdStockReservationPositions", _
                                                                  "RelReferenceEntityID=" & lEntityID & " AND RelReferenceID=" & lPosStateIDReference)
        End If

        Return lReservationPosID

    End Function

    ''' <summary>
    ''' Splits sVariantInfo into the quantity already assigned in stock for this state's reservation
    ''' position and the rest. The assigned part goes to sVariantInfoPart, the reduced rest back to
    ''' sVariantInfo, and the return value is the assigned total. With reservations off it returns 0
    ''' and leaves both strings untouched.
    ''' </summary>
    Public Shared Function gcGetAssignedVariants(ByVal oclientinfo As ClientInfo, ByRef sVariantInfo As String, _
                                                 ByVal lProductionOrderPositionStateID As Integer, _
                                                 ByRef sVariantInfoPart As String) As Decimal


        Dim cQuantityANR As Decimal
        Dim lMainVariantID As Integer
        Dim lReservationID As Integer
        Dim lCounter As Integer
        Dim sIdentGroups As String
        Dim sNewIdentGroups As String
        Dim lIdentGroupsTempCount As Integer
        Dim bCheckUseReservation As Boolean
        Dim oIdentGroups As Recordset
        Dim astrIdentGroups() As String
        Dim oVariantInfo As VariantInfo
        Dim oVariantInfoPos As VariantInfoPos
        Dim oReservationPos As New StockReservation.ReservationPosition
        Dim oReservationPosVariant As New StockReservation.ReservationPosVariant
        Dim oNewVariantInfo As New VariantInfo
        Dim oNewVariantInfoPos As New VariantInfoPos

        oVariantInfo = New VariantInfo
        oVariantInfoPos = New VariantInfoPos

        bCheckUseReservation = mbCheckUseReservation(oclientinfo, lProductionOrderPositionStateID)
        ' The XML is parsed before the check, but the result is written back only in the
        ' reservation branch.
        oVariantInfo.bSetXml(sVariantInfo, True)

        If bCheckUseReservation Then
            ' The value returned is a reservation position ID. It loads the position and filters
            ' assignments by ReservationPosID below.
            lReservationID = glGetReservationID(oclientinfo, lProductionOrderPositionStateID)
            If lReservationID = 0 Then
                sVariantInfoPart = ""
                ' With no position found, the part is cleared and sVariantInfo is returned
                ' unchanged.
                Return 0
            Else
                oReservationPos.bLoad(oclientinfo, lReservationID)
            End If

            For Each oVariantInfoPos In oVariantInfo.VariantPositions

                ' The position's variants are keyed "ID" plus the main variant ID, so each
                ' selected variant is matched through its main variant. Unmatched variants stay
                ' wholly in the remainder.
                lMainVariantID = glGetDBValue(oclientinfo, "MainVariantID", "tdProductVariants", "VariantID=" & oVariantInfoPos.lVariantID)
                oReservationPosVariant = oReservationPos.oVariants.oItem("ID" & lMainVariantID)

                If Not oReservationPosVariant Is Nothing Then

                    ' Positions with ident groups are counted one group per unit. Positions
                    ' without them use the quantity assigned and not removed.
                    If oVariantInfoPos.sIdentGroupsComplete <> "" Then
                        astrIdentGroups = Split(oVariantInfoPos.sIdentGroupsComplete, ";")
                        For lCounter = 0 To astrIdentGroups.Length - 1
                            ' Each entry goes through glCInt before the SQL IN list is built;
                            ' "5;7" becomes "5,7".
                            astrIdentGroups(lCounter) = CStr(glCInt(astrIdentGroups(lCounter)))
                        Next
                        sIdentGroups = String.Join(",", astrIdentGroups)

                        oIdentGroups = grsGetDBRecordset(oclientinfo, "tdStockReservationPosAssignIdents.IdentGroupID", _
                                             "tdStockReservationPosAssignments " & _
                                             "INNER JOIN tdStockReservationPosAssignIdents ON tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationPosAssignIdents.ReservationPosAssignID", _
                                             "ReservationPosID=" & lReservationID & " AND identgroupID in (" & sIdentGroups & ")")

                        ' Wrapping in semicolons lets each matched ID be removed by replacing
                        ' ";id;" with ";". For example, ";5;7;9;" without 7 becomes ";5;9;".
                        sNewIdentGroups = ";" & oVariantInfoPos.sIdentGroupsComplete & ";"

                        lIdentGroupsTempCount = 0

                        Dim IdentGroupsFilter As New FastString

                        While Not oIdentGroups.EOF
                            lIdentGroupsTempCount = lIdentGroupsTempCount + 1
                            If IdentGroupsFilter.sString <> "" Then IdentGroupsFilter.bAppend(";")
                            IdentGroupsFilter.bAppend(oIdentGroups.Item("IdentGroupID").lValue)
                            sNewIdentGroups = Replace(sNewIdentGroups, ";" & oIdentGroups.Item("IdentGroupID").lValue & ";", ";")
                            oIdentGroups.MoveNext()
                        End While

                        If lIdentGroupsTempCount > 0 Then

                            oNewVariantInfoPos = New VariantInfoPos
                            oNewVariantInfoPos.lVariantID = oVariantInfoPos.lVariantID
                            oNewVariantInfoPos.sIdentGroupsComplete = IdentGroupsFilter.sString
                            ' The part quantity is the number of assigned groups, and the
                            ' remainder drops by the same count. Quantity 3 with groups 5;7;9,
                            ' where 7 and 9 are assigned, gives a part of 2 ("7;9") and a
                            ' remainder of 1 ("5").
                            oNewVariantInfoPos.cQuantity = lIdentGroupsTempCount
                            oNewVariantInfo.VariantPositions.Add(oNewVariantInfoPos)

                            oNewVariantInfo.oMember.Prop("QuantitySelected") = oNewVariantInfo.oMember.cProp("QuantitySelected", 0) + oNewVariantInfoPos.cQuantity

                            oVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity - lIdentGroupsTempCount

                            ' Strips the outer separators. When every group matched, ";" becomes
                            ' an empty string.
                            If Left(sNewIdentGroups, 1) = ";" Then sNewIdentGroups = Mid(sNewIdentGroups, 2)
                            If Right(sNewIdentGroups, 1) = ";" Then sNewIdentGroups = Mid(sNewIdentGroups, 1, sNewIdentGroups.Length - 1)

                            oVariantInfoPos.sIdentGroupsComplete = sNewIdentGroups

                        End If

                    Else
                        cQuantityANR = oReservationPosVariant.cQuantityAssignedAndNotRemoved(oclientinfo, oVariantInfoPos.lVariantID)

                        If cQuantityANR > 0 Then

                            oNewVariantInfoPos = New VariantInfoPos
                            oNewVariantInfoPos.lVariantID = oVariantInfoPos.lVariantID

                            ' Takes the smaller of requested and assigned. Requested 10 with 4
                            ' assigned gives a part of 4 and a remainder of 6; requested 3 with 4
                            ' assigned gives 3 and 0.
                            If oVariantInfoPos.cQuantity > cQuantityANR Then
                                oNewVariantInfoPos.cQuantity = cQuantityANR
                                oVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity - cQuantityANR
                            Else
                                oNewVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity
                                oVariantInfoPos.cQuantity = 0
                            End If

                            oNewVariantInfo.VariantPositions.Add(oNewVariantInfoPos)

                            ' QuantitySelected accumulates across all variants, so the return
                            ' value is the total of the part.
                            oNewVariantInfo.oMember.Prop("QuantitySelected") = oNewVariantInfo.oMember.cProp("QuantitySelected", 0) + oNewVariantInfoPos.cQuantity

                        End If

                    End If


                End If
            Next

            sVariantInfo = oVariantInfo.sXML(True)
            sVariantInfoPart = oNewVariantInfo.sXML(True)

            'oNewVariantInfo abspeichern und zurückgeben
            Return oNewVariantInfo.oMember.cProp("QuantitySelected", 0)

        Else
            Return 0
        End If

    End Function


    ''' <summary>
    ''' Moves up to cMaxQuantity from sVariantInfo into sVariantInfoPart. It merges into part
    ''' positions with the same variant ID or appends new ones, and rewrites both strings.
    ''' cMaxQuantity is used up across the source positions in order, and the return value is the
    ''' part's total after the move.
    ''' </summary>
    Public Shared Function mcAddVariant(ByVal oclientinfo As ClientInfo, ByRef sVariantInfo As String, _
                                        ByVal cMaxQuantity As Decimal, ByRef sVariantInfoPart As String) As Decimal

        Dim sIdentGroups() As String
        Dim oVariantInfo As New VariantInfo
        Dim oVariantInfoPos As New VariantInfoPos
        Dim oNewVariantInfo As New VariantInfo
        Dim oNewVariantInfoPos As New VariantInfoPos
        Dim i As Integer
        Dim b As Boolean
        Dim cQuantitySelected As Decimal
        Dim IdentGroupFilter As FastString

        oVariantInfo.bSetXml(sVariantInfo, True)
        oNewVariantInfo.bSetXml(sVariantInfoPart, True)

        For Each oVariantInfoPos In oVariantInfo.VariantPositions
            b = False
            For Each oNewVariantInfoPos In oNewVariantInfo.VariantPositions
                If oVariantInfoPos.lVariantID = oNewVariantInfoPos.lVariantID Then
                    ' Strictly greater moves the whole position. An equal quantity takes the
                    ' partial path, which still moves every unit and group.
                    If cMaxQuantity > oVariantInfoPos.cQuantity Then
                        oNewVariantInfoPos.cQuantity = oNewVariantInfoPos.cQuantity + oVariantInfoPos.cQuantity
                        ' The separator is added only when both sides already hold groups, so no
                        ' leading or doubled ";" appears.
                        If oVariantInfoPos.sIdentGroupsComplete <> "" And oNewVariantInfoPos.sIdentGroupsComplete <> "" Then
                            oNewVariantInfoPos.sIdentGroupsComplete = oNewVariantInfoPos.sIdentGroupsComplete & ";"
                        End If
                        oNewVariantInfoPos.sIdentGroupsComplete = oNewVariantInfoPos.sIdentGroupsComplete & oVariantInfoPos.sIdentGroupsComplete

                        cMaxQuantity = cMaxQuantity - oVariantInfoPos.cQuantity

                        oVariantInfoPos.sIdentGroupsComplete = ""
                        oVariantInfoPos.cQuantity = 0

                    Else
                        ' Partial move: cMaxQuantity units and the first glCInt(cMaxQuantity)
                        ' ident groups move, and the rest stay. Source quantity 5 with "1;2;3;4;5"
                        ' and max 2 gives the part +2 with "1;2", the source 3 with "3;4;5", and
                        ' max 0. Later matches then move nothing.
                        oNewVariantInfoPos.cQuantity = oNewVariantInfoPos.cQuantity + cMaxQuantity

                        IdentGroupFilter = New FastString
                        IdentGroupFilter.bAppend(oNewVariantInfoPos.sIdentGroupsComplete)

                        sIdentGroups = Split(oVariantInfoPos.sIdentGroupsComplete, ";")

                        ' Math.Min keeps the index in range when there are fewer groups than
                        ' units. An empty group string splits into one empty entry.
                        For i = 0 To Math.Min(glCInt(cMaxQuantity), sIdentGroups.Length) - 1
                            If IdentGroupFilter.sString <> "" And sIdentGroups(i) <> "" Then IdentGroupFilter.bAppend(";")
                            IdentGroupFilter.bAppend(sIdentGroups(i))
                        Next

                        oNewVariantInfoPos.sIdentGroupsComplete = IdentGroupFilter.sString

                        oVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity - cMaxQuantity

                        IdentGroupFilter = New FastString

                        ' The loop does not run when glCInt(cMaxQuantity) is past the end, leaving
                        ' the source with no groups.
                        For i = glCInt(cMaxQuantity) To sIdentGroups.Length - 1
                            If IdentGroupFilter.sString <> "" Then IdentGroupFilter.bAppend(";")
                            IdentGroupFilter.bAppend(sIdentGroups(i))
                        Next

                        oVariantInfoPos.sIdentGroupsComplete = IdentGroupFilter.sString

                        cMaxQuantity = 0

                    End If

                    b = True
                End If

            Next

            ' No part position had this variant ID, so a new one is built with the same
            ' whole-or-partial rule.
            If Not b Then
                oNewVariantInfoPos = New VariantInfoPos
                oNewVariantInfoPos.lVariantID = oVariantInfoPos.lVariantID
                If cMaxQuantity > oVariantInfoPos.cQuantity Then
                    oNewVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity
                    oNewVariantInfoPos.sIdentGroupsComplete = oVariantInfoPos.sIdentGroupsComplete
                    oNewVariantInfo.VariantPositions.Add(oNewVariantInfoPos)
                    cMaxQuantity = cMaxQuantity - oVariantInfoPos.cQuantity
                    oVariantInfoPos.cQuantity = 0
                    oVariantInfoPos.sIdentGroupsComplete = ""
                Else

                    oNewVariantInfoPos.cQuantity = cMaxQuantity
                    oVariantInfoPos.cQuantity = oVariantInfoPos.cQuantity - cMaxQuantity

                    IdentGroupFilter = New FastString
                    ' The new position has no groups yet, so the filter starts from its empty
                    ' group string.
                    IdentGroupFilter.bAppend(oNewVariantInfoPos.sIdentGroupsComplete)

                    sIdentGroups = Split(oVariantInfoPos.sIdentGroupsComplete, ";")

                    For i = 0 To Math.Min(glCInt(cMaxQuantity), sIdentGroups.Length) - 1
                        If IdentGroupFilter.sString <> "" And sIdentGroups(i) <> "" Then IdentGroupFilter.bAppend(";")
                        IdentGroupFilter.bAppend(sIdentGroups(i))
                    Next

                    oNewVariantInfoPos.sIdentGroupsComplete = IdentGroupFilter.sString
                    oNewVariantInfo.VariantPositions.Add(oNewVariantInfoPos)

                    IdentGroupFilter = New FastString

                    For i = glCInt(cMaxQuantity) To sIdentGroups.Length - 1
                        If IdentGroupFilter.sString <> "" Then IdentGroupFilter.bAppend(";")
                        IdentGroupFilter.bAppend(sIdentGroups(i))
                    Next

                    oVariantInfoPos.sIdentGroupsComplete = IdentGroupFilter.sString

                    cMaxQuantity = 0

                End If
            End If
        Next

        ' The total is recomputed over all part positions, including those present before the
        ' call.
        For Each oNewVariantInfoPos In oNewVariantInfo.VariantPositions
            cQuantitySelected = cQuantitySelected + oNewVariantInfoPos.cQuantity
        Next

        oNewVariantInfo.oMember.Prop("QuantitySelected") = cQuantitySelected

        sVariantInfo = oVariantInfo.sXML(True)
        sVariantInfoPart = oNewVariantInfo.sXML(True)

        Return cQuantitySelected

    End Function

    ''' <summary>
    ''' Reservations apply only when the general property UseReservation is on and the production
    ''' order position behind this state has a non-zero ProductUseReservation.
    ''' </summary>
    Private Shared Function mbCheckUseReservation(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderPositionStateID As Integer) As Boolean
        Dim lProductUseReservation As Integer
        'Firmenparameter holen

        If Not gbGetGeneralProperty(oclientinfo, "UseReservation", False) Then
            Return False
        Else
            ' Joins the state to its position to read the flag stored on the position.
            lProductUseReservation = glGetDBValue(oclientinfo, "ProductUseReservation", "tdProductionOrderPositionStates inner join tdProductionOrderPositions on tdProductionOrderPositions.ProductionOrderPosID = tdProductionOrderPositionStates.ProductionOrderPosID", _
                                                                        "ProductionOrderPositionStateID=" & lProductionOrderPositionStateID)
            If lProductUseReservation = 0 Then Return False
        End If

        Return True
    End Function

End Class
