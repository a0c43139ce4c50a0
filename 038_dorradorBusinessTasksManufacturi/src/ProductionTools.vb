Namespace Global.dorrador.BusinessTasks.Manufacturing.ProductionTools

''' <summary>
''' Quantities and states of production orders as their state rows hold them: tdProductionOrderStates
''' for the head (lProductionOrderPosID 0), tdProductionOrderPositionStates for a position. A row
''' holds its Quantity less what the rows naming it as parent took on (its balance). Also the planning
''' rows (tdProductPlanning, PlanningType 2) and the stock proof of the orders.
''' </summary>
Public Class ProductionTools

    ' The state rows of the head or of one position with their state flags and balances, in state order.
    Private Shared Function mrsStateBalances(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer) As Recordset
        Dim oParams As New QueryParams
        Dim sTable As String = "tdProductionOrderPositionStates"
        Dim sKey As String = "ProductionOrderPositionStateID"
        Dim sParent As String = "ParentPosStateID"
        Dim sClause As String = "os.ProductionOrderPosID=@ID"
        If lProductionOrderPosID = 0 Then
            sTable = "tdProductionOrderStates" : sKey = "ProductionOrderStateID" : sParent = "ParentStateID"
            sClause = "os.ProductionOrderID=@ID"
            oParams.AddParam("ID", lProductionOrderID)
        Else
            oParams.AddParam("ID", lProductionOrderPosID)
        End If
        Return grsGetDBRecordsetPQ(oClientInfo, "os.StateID, ps.StateIndex, ps.PosTypeID, ps.IsConfirm, ps.IsFinal, ps.NoQuantity, ps.IsInformation, " &
                                   "os.Quantity-COALESCE((SELECT SUM(c.Quantity) FROM " & sTable & " c WHERE c." & sParent & "=os." & sKey & "),0) AS Balance",
                                   sTable & " os INNER JOIN tdProductionStates ps ON ps.StateID=os.StateID", sClause, oParams, "", "ps.StateIndex, os." & sKey)
    End Function

    Private Shared Function mlGetStateIndex(ByVal oClientInfo As ClientInfo, ByVal lStateID As Integer) As Integer
        Dim oParams As New QueryParams
        oParams.AddParam("StateID", lStateID)
        Return glGetDBValuePQ(oClientInfo, "StateIndex", "tdProductionStates", "StateID=@StateID", oParams, 0)
    End Function

    ''' <summary>Balance of the confirmation states that are neither final nor without quantity (one state if lStateID is given).</summary>
    Public Shared Function gcGetProductionOrderOpenStateQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lStateID As Integer) As Decimal
        Dim rs As Recordset = mrsStateBalances(oClientInfo, lProductionOrderID, lProductionOrderPosID)
        Dim cQuantity As Decimal = 0
        Do While Not rs.EOF
            If rs("IsConfirm").bValue And Not rs("IsFinal").bValue And Not rs("NoQuantity").bValue And (lStateID = 0 Or rs("StateID").lValue = lStateID) Then cQuantity += rs("Balance").cValue
            rs.MoveNext()
        Loop
        Return cQuantity
    End Function

    ''' <summary>Balance of the states with quantity that come before lNewStateID (all states if 0), which it may take from.</summary>
    Public Shared Function gcGetProductionOrderMaxStateQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lNewStateID As Integer) As Decimal
        Dim rs As Recordset = mrsStateBalances(oClientInfo, lProductionOrderID, lProductionOrderPosID)
        Dim lIndex As Integer = mlGetStateIndex(oClientInfo, lNewStateID)
        Dim cQuantity As Decimal = 0
        Do While Not rs.EOF
            If Not rs("NoQuantity").bValue And (lNewStateID = 0 Or rs("StateIndex").lValue < lIndex) Then cQuantity += rs("Balance").cValue
            rs.MoveNext()
        Loop
        Return cQuantity
    End Function

    ''' <summary>
    ''' Balance of the states with quantity from lNewStateID on (all states if 0): the quantity that reached it;
    ''' with lComponentPosTypeID only the states of that position type (tdProductionStates.PosTypeID).
    ''' </summary>
    Public Shared Function gcGetProductionOrderOverallStateQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, Optional ByVal lProductionOrderPosID As Integer = 0, Optional ByVal lNewStateID As Integer = 0, Optional ByVal lComponentPosTypeID As Integer = 0) As Decimal
        Dim rs As Recordset = mrsStateBalances(oClientInfo, lProductionOrderID, lProductionOrderPosID)
        Dim lIndex As Integer = mlGetStateIndex(oClientInfo, lNewStateID)
        Dim cQuantity As Decimal = 0
        Do While Not rs.EOF
            If Not rs("NoQuantity").bValue And rs("StateIndex").lValue >= lIndex And (lComponentPosTypeID = 0 Or rs("PosTypeID").lValue = lComponentPosTypeID) Then cQuantity += rs("Balance").cValue
            rs.MoveNext()
        Loop
        Return cQuantity
    End Function

    ''' <summary>Balance of one state row (ProductionOrderStateID, or ProductionOrderPositionStateID if bIsPos).</summary>
    Public Shared Function gcGetOpenSingleStateQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductionStateID As Integer, ByVal bIsPos As Boolean) As Decimal
        Dim oParams As New QueryParams
        oParams.AddParam("ID", lProductionStateID)
        If bIsPos Then
            Return gcGetDBValuePQ(oClientInfo, "Quantity", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=@ID", oParams, 0) -
                   gcGetDBValuePQ(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "ParentPosStateID=@ID", oParams, 0)
        End If
        Return gcGetDBValuePQ(oClientInfo, "Quantity", "tdProductionOrderStates", "ProductionOrderStateID=@ID", oParams, 0) -
               gcGetDBValuePQ(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "ParentStateID=@ID", oParams, 0)
    End Function

    ''' <summary>
    ''' The state that follows the first state still holding quantity (from lLastStateID on, if given), that
    ''' state itself when none follows it: the start state when none was set, -1 when the whole quantity went
    ''' on; from a given state that no quantity has reached yet, the state after it (itself if none follows).
    ''' </summary>
    Public Shared Function glGetProductionOrderNextStateID(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lLastStateID As Integer, ByVal bSkipInfoState As Boolean) As Integer
        Dim oParams As New QueryParams
        Dim sScope As String = "IsOrderState=-1"
        If lProductionOrderPosID <> 0 Then
            oParams.AddParam("PosID", lProductionOrderPosID)
            sScope = "IsPosState=-1 AND PosTypeID=(SELECT ComponentPosTypeID FROM tdProductionOrderPositions WHERE ProductionOrderPosID=@PosID)"
        End If
        Dim rs As Recordset = mrsStateBalances(oClientInfo, lProductionOrderID, lProductionOrderPosID)
        If rs.EOF And lLastStateID = 0 Then Return glGetDBValuePQ(oClientInfo, "StateID", "tdProductionStates", sScope & " AND IsStart=-1", oParams, 0)
        Dim lFromIndex As Integer = IIf(lLastStateID = 0, 0, mlGetStateIndex(oClientInfo, lLastStateID))
        Dim lStateID As Integer = lLastStateID
        Do While Not rs.EOF
            If rs("StateIndex").lValue >= lFromIndex And rs("Balance").cValue > 0 And Not rs("NoQuantity").bValue Then
                lStateID = rs("StateID").lValue
                lFromIndex = rs("StateIndex").lValue
                Exit Do
            End If
            rs.MoveNext()
        Loop
        If lStateID = 0 Then Return -1
        oParams.AddParam("StateIndex", lFromIndex)
        If bSkipInfoState Then sScope &= " AND IsInformation=0"
        Dim rsNext As Recordset = grsGetDBRecordsetPQ(oClientInfo, "StateID", "tdProductionStates", sScope & " AND StateIndex>@StateIndex", oParams, "", "StateIndex")
        If rsNext.EOF Then Return lStateID
        Return rsNext("StateID").lValue
    End Function

    ''' <summary>
    ''' The most advanced state set on the head or position (before lLastStateID if given), or 0; where none
    ''' was set before a given state, the state the order goes on from (glGetProductionOrderNextStateID), so
    ''' that a walk back over the states ends there.
    ''' </summary>
    Public Shared Function glGetProductionOrderLastStateID(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lLastStateID As Integer, ByVal lHeadStateID As Integer) As Integer
        Dim rs As Recordset = mrsStateBalances(oClientInfo, lProductionOrderID, lProductionOrderPosID)
        Dim lIndex As Integer = mlGetStateIndex(oClientInfo, lLastStateID)
        Dim lStateID As Integer = 0
        Do While Not rs.EOF
            If lLastStateID = 0 Or rs("StateIndex").lValue < lIndex Then lStateID = rs("StateID").lValue
            rs.MoveNext()
        Loop
        If lStateID = 0 And lLastStateID <> 0 Then Return glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, 0, False)
        Return lStateID
    End Function

    ''' <summary>Stock of a product for the stock proof of an order position (see Components.Functions.gcGetProductStock).</summary>
    Public Shared Function gcGetProductStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal dtStockProofDate As Date,
                                             ByVal lStockProofType As Integer, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer) As Decimal
        Return Components.Functions.gcGetProductStock(oClientInfo, lProductID, lVariantID, dtStockProofDate, lStockProofType, 0, True)
    End Function

    Public Shared Function gcCalculateFormula(ByVal oClientInfo As ClientInfo, ByVal sFormula As String, ByVal cProcessQuantity As Decimal, ByVal cPosQuantity As Decimal) As Decimal
        Return Components.Functions.gcCalculateFormula(oClientInfo, sFormula, cProcessQuantity, cPosQuantity)
    End Function

    ''' <summary>The planning row (PlanningType 2) that a state of the order or position booked, or 0.</summary>
    Public Shared Function glGetPlanningIDfromProductionStateID(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lProductionStateID As Integer) As Integer
        Dim oParams As New QueryParams
        oParams.AddParam("OrderID", lProductionOrderID)
        oParams.AddParam("PosID", lProductionOrderPosID)
        oParams.AddParam("StateID", lProductionStateID)
        Return glGetDBValuePQ(oClientInfo, "PlanningID", "tdProductPlanning", "PlanningType=2 AND MainPosID=@OrderID AND OrderPosID=@PosID AND StateID=@StateID", oParams, 0)
    End Function

    ''' <summary>
    ''' Dates a planning row: dtTo, else dtFrom, else the start of the order for a position (its material
    ''' is taken then) and the end of the order for the head (its product comes in then).
    ''' </summary>
    Public Shared Function gbSetPlanningDate(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lProductionStateID As Integer,
                                             ByVal dtFrom As Date, ByVal dtTo As Date, ByVal lPlanningID As Integer) As Boolean
        Dim oParams As New QueryParams
        If lPlanningID = 0 Then lPlanningID = glGetPlanningIDfromProductionStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lProductionStateID)
        If lPlanningID = 0 Then Return False
        Dim dtDate As Date = dtTo
        If dtDate = Date.MinValue Then dtDate = dtFrom
        If dtDate = Date.MinValue Then
            oParams.AddParam("OrderID", lProductionOrderID)
            dtDate = gvntGetDBValuePQ(oClientInfo, IIf(lProductionOrderPosID = 0, "EndDate", "StartDate"), "tdProductionOrders", "ProductionOrderID=@OrderID", oParams, Date.MinValue)
            If dtDate = Date.MinValue Then Return True
        End If
        oParams.AddParam("Date", dtDate)
        oParams.AddParam("PlanningID", lPlanningID)
        Return glDBUpdatePQ(oClientInfo, "tdProductPlanning", "DeliveryDate=@Date", "PlanningID=@PlanningID", oParams) > 0
    End Function

End Class

''' <summary>Work plans (tdWorkplans) of production orders and their scheduling from the position times.</summary>
Public Module mdlProductionTools

    Public Function glCreateWorkplan(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal sDescription As String, ByVal cQuantity As Decimal) As Integer
        Dim oParams As New QueryParams
        Dim lWorkPlanID As Integer = glGetNextRecordID(oClientInfo, "tdWorkplans")
        oParams.AddParam("ID", lWorkPlanID)
        oParams.AddParam("OrderID", lProductionOrderID)
        oParams.AddParam("Desc", sDescription)
        oParams.AddParam("Quantity", cQuantity)
        If glDBExecutePQ(oClientInfo, "INSERT INTO tdWorkplans(WorkPlanID,ProductionOrderID,Description,Quantity) VALUES(@ID,@OrderID,@Desc,@Quantity)", oParams) = 0 Then Return 0
        Return lWorkPlanID
    End Function

    ''' <summary>
    ''' The end of the order planned forward from dtStartDate (or its start planned backward from dtEndDate)
    ''' over the summed base times (seconds) of its positions.
    ''' </summary>
    Public Function gdtStartPlanning(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lWorkPlanID As Integer, ByVal cQuantity As Decimal,
                                     ByVal dtStartDate As Date, ByVal dtEndDate As Date, ByVal bForward As Boolean, ByVal bValidate As Boolean,
                                     Optional ByVal bContinuous1 As Boolean = False, Optional ByVal bContinuous2 As Boolean = False, Optional ByVal bContinuous3 As Boolean = False) As Date
        Dim oParams As New QueryParams
        oParams.AddParam("OrderID", lProductionOrderID)
        Dim cSeconds As Decimal = gcGetDBValuePQ(oClientInfo, "SUM(t.BaseTimeValue)", "tdProductionOrderPositionTimes t INNER JOIN tdProductionOrderPositions p ON p.ProductionOrderPosID=t.ProductionOrderPosID",
                                                 "p.ProductionOrderID=@OrderID", oParams, 0)
        If bForward Then Return dtStartDate.AddSeconds(cSeconds)
        Return dtEndDate.AddSeconds(-cSeconds)
    End Function

End Module

End Namespace
