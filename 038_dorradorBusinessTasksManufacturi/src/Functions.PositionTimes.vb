' Builds the time records of a production order position from the workprocess time templates, and
' holds helpers for time units, stock valuation prices and production order state changes.
' gbCreateProductionOrderPositionTimes makes two passes, first over plain process times and then
' over resource times, and stores each result through ProductionOrderPositionTime.gbSave. Its time
' values are derived by quantity scaling or by a formula that gcCalculateFormula evaluates.
' gcBaseTimeValue converts a formula result into the base time value. gcTimeValue applies the
' opposite conversion, so the two methods work as a pair. The sales times method copies the same
' template rows into tdProductionOrderPositionSalesTimes with raw SQL inserts. The two
' gsSetProductionOrderState overloads only reorder or default their arguments and forward them.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID

Partial Public Class Functions

  ''' <summary>
  ''' Methode basierend auf tdComponentPos.ReferenceKeyID anlegen von ProductionOrderPositionTimes
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="lComponentPosID">Stuecklistenposition</param>
  ''' <param name="lProductionOrderPosID">Fertigungsauftragsposition</param>
  Public Shared Function gbCreateProductionOrderPositionTimes(ByVal oClientInfo As ClientInfo, ByVal lComponentPosID As Integer, ByVal lProductionOrderPosID As Integer, ByVal cQuantity As Decimal) As Boolean
    ' A new record object is made for each template row and is saved with lProductionOrderPosID as
    ' its parent.
    Dim oProductionOrderPositionTime As ProductionOrderPositionTime
    Dim oRs As Recordset

    ' A non-zero component position takes its templates through the bill of materials position.
    ' Otherwise the production order position's own ReferenceKeyID selects the workprocess.
    If lComponentPosID <> 0 Then
      oRs = grsGetDBRecordset(oClientInfo, "*", _
                                  "tdComponentPos cp " & _
                                      " INNER JOIN tdWorkprocessTimes wp ON cp.ReferenceKeyID=wp.WorkprocessID " & _
                                      " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "cp.ComponentPosID=" & CStr(lComponentPosID))
    Else
      ' ComponentBaseQuantity is aliased to Quantity so that the per-unit and formula branches
      ' below can read Fields("Quantity") in both cases.
      oRs = grsGetDBRecordset(oClientInfo, "pop.ComponentBaseQuantity as Quantity,ct.*,wp.*", _
                                  "tdProductionOrderPositions pop " & _
                                      " INNER JOIN tdWorkprocessTimes wp ON pop.ReferenceKeyID=wp.WorkprocessID " & _
                                      " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "pop.ProductionOrderPosID=" & CStr(lProductionOrderPosID))

    End If
    ' Pass one covers process times that are not bound to a resource. An empty recordset creates
    ' nothing and goes straight on to the resource pass.
    While Not oRs.EOF
      oProductionOrderPositionTime = New ProductionOrderPositionTime
      Call oProductionOrderPositionTime.gbNew(oClientInfo)
      ' Both values start at 0, so a row with no mode flag set is saved with zero time.
      oProductionOrderPositionTime.oMember.Prop("TimeValue") = 0
      oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = 0
      ' The flags are checked in a fixed order and each one overwrites the values set before it.
      ' If several flags are set, the last one wins, in the order fixed, per process, per unit,
      ' calculated.
      If oRs.Fields("IsFixedAll").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = oRs.Fields("BaseTimeValue").cValue
      End If
      ' The template time is scaled by cQuantity. For example, TimeValue 3 with cQuantity 5 gives
      ' 15.
      If oRs.Fields("IsFixedPerProcess").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = cQuantity * oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = cQuantity * oRs.Fields("BaseTimeValue").cValue
      End If
      ' The time is scaled by both cQuantity and the row's Quantity. For example, cQuantity 5,
      ' Quantity 2 and TimeValue 3 give 30.
      If oRs.Fields("IsTimePerUnit").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = cQuantity * oRs.Fields("Quantity").cValue * oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = cQuantity * oRs.Fields("Quantity").cValue * oRs.Fields("BaseTimeValue").cValue
      End If
      ' The formula gets cQuantity as the process quantity and cQuantity times Quantity as the
      ' position quantity.
      If oRs.Fields("IsCalculated").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = gcCalculateFormula(oClientInfo, oRs.Fields("TimeCalculation").sValue, cQuantity, cQuantity * oRs.Fields("Quantity").cValue)
        ' The formula is evaluated a second time here and converted with the row's BaseTimeUnit.
        ' This is the only branch that converts units rather than copying BaseTimeValue.
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = gcBaseTimeValue(oClientInfo, gcCalculateFormula(oClientInfo, oRs.Fields("TimeCalculation").sValue, cQuantity, cQuantity * oRs.Fields("Quantity").cValue), oRs.Fields("BaseTimeUnit").sValue)
        oProductionOrderPositionTime.oMember.Prop("TimeCalculation") = oRs.Fields("TimeCalculation").sValue
      End If
      ' The lines below do not depend on the mode flags and are set the same way for every row.
      oProductionOrderPositionTime.oMember.Prop("TimeTypeID") = oRs.Fields("TimeTypeID").lValue
      oProductionOrderPositionTime.oMember.Prop("TimeUnit") = oRs.Fields("TimeUnit").sValue
      ' BaseTimeUnit is always stored as "s", whatever unit the template row carries.
      oProductionOrderPositionTime.oMember.Prop("BaseTimeUnit") = "s"
      ' Plain process times are marked with IsResourceTime 0 and carry no resource or resource
      ' group.
      oProductionOrderPositionTime.oMember.Prop("IsResourceTime") = 0
      oProductionOrderPositionTime.oMember.Prop("ResourceID") = 0
      oProductionOrderPositionTime.oMember.Prop("ResourceGroupID") = 0
      oProductionOrderPositionTime.oMember.Prop("WorkProcessTimeID") = oRs.Fields("WorkProcessTimeID").lValue
      oProductionOrderPositionTime.oMember.Prop("WagePerTime") = oRs.Fields("WagePerTime").cValue
      oProductionOrderPositionTime.oMember.Prop("WageTimeUnit") = oRs.Fields("WageTimeUnit").sValue
      oProductionOrderPositionTime.oMember.Prop("CostTypeID") = oRs.Fields("CostTypeID").lValue
      ' If a save fails, the method logs it, closes the recordset and returns False at once.
      ' Records saved before that point stay in place, and the resource pass does not run.
      If Not oProductionOrderPositionTime.gbSave(oClientInfo, lProductionOrderPosID) Then
        gbCreateProductionOrderPositionTimes = False
        oClientInfo.LogSysEvent("Error wfProductionOrders.Functions.gbCreateProductionOrderPositionTimes:PosID=" & CStr(lProductionOrderPosID))
        oRs.Close()
        Exit Function
      End If
      oRs.MoveNext()
    End While
    oRs.Close()

    ' Pass two reads resource times with the same choice between component position and order
    ' position. Only the component query also joins tdResources.
    If lComponentPosID <> 0 Then
      oRs = grsGetDBRecordset(oClientInfo, "*", _
                                  " tdComponentPos cp " & _
                                      " INNER JOIN tdWorkprocessResourceTimes wp ON cp.ReferenceKeyID=wp.WorkprocessID " & _
                                      " LEFT JOIN tdResources r ON r.ResourceID=wp.ResourceID " & _
                                      " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "cp.ComponentPosID=" & CStr(lComponentPosID))
    Else
      ' The order position variant repeats the Quantity alias for the same reason as in pass one.
      oRs = grsGetDBRecordset(oClientInfo, "pop.ComponentBaseQuantity as Quantity,ct.*,wp.*", _
                                  "tdProductionOrderPositions pop " & _
                                      " INNER JOIN tdWorkprocessResourceTimes wp ON pop.ReferenceKeyID=wp.WorkprocessID " & _
                                      " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "pop.ProductionOrderPosID=" & CStr(lProductionOrderPosID))

    End If
    ' This loop computes values exactly as the first loop does. Only the resource fields and the
    ' ID source differ.
    While Not oRs.EOF
      oProductionOrderPositionTime = New ProductionOrderPositionTime
      Call oProductionOrderPositionTime.gbNew(oClientInfo)
      oProductionOrderPositionTime.oMember.Prop("TimeValue") = 0
      oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = 0
      If oRs.Fields("IsFixedAll").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = oRs.Fields("BaseTimeValue").cValue
      End If
      If oRs.Fields("IsFixedPerProcess").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = cQuantity * oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = cQuantity * oRs.Fields("BaseTimeValue").cValue
      End If
      If oRs.Fields("IsTimePerUnit").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = cQuantity * oRs.Fields("Quantity").cValue * oRs.Fields("TimeValue").cValue
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = cQuantity * oRs.Fields("Quantity").cValue * oRs.Fields("BaseTimeValue").cValue
      End If
      If oRs.Fields("IsCalculated").bValue Then
        oProductionOrderPositionTime.oMember.Prop("TimeCalculation") = oRs.Fields("TimeCalculation").sValue
        oProductionOrderPositionTime.oMember.Prop("TimeValue") = gcCalculateFormula(oClientInfo, oRs.Fields("TimeCalculation").sValue, cQuantity, cQuantity * oRs.Fields("Quantity").cValue)
        oProductionOrderPositionTime.oMember.Prop("BaseTimeValue") = gcBaseTimeValue(oClientInfo, gcCalculateFormula(oClientInfo, oRs.Fields("TimeCalculation").sValue, cQuantity, cQuantity * oRs.Fields("Quantity").cValue), oRs.Fields("BaseTimeUnit").sValue)
      End If
      oProductionOrderPositionTime.oMember.Prop("TimeTypeID") = oRs.Fields("TimeTypeID").lValue
      oProductionOrderPositionTime.oMember.Prop("TimeUnit") = oRs.Fields("TimeUnit").sValue
      oProductionOrderPositionTime.oMember.Prop("BaseTimeUnit") = "s"
      ' Resource times are marked with IsResourceTime -1, which is the value True takes in the
      ' language, and ResourceID and ResourceGroupID are filled from the row.
      oProductionOrderPositionTime.oMember.Prop("IsResourceTime") = -1
      oProductionOrderPositionTime.oMember.Prop("ResourceID") = oRs.Fields("ResourceID").lValue
      oProductionOrderPositionTime.oMember.Prop("ResourceGroupID") = oRs.Fields("ResourceGroupID").lValue
      ' The resource template's own key, WorkProcessResourceTimeID, is stored in the same
      ' WorkProcessTimeID field as process times use.
      oProductionOrderPositionTime.oMember.Prop("WorkProcessTimeID") = oRs.Fields("WorkProcessResourceTimeID").lValue
      oProductionOrderPositionTime.oMember.Prop("WagePerTime") = oRs.Fields("WagePerTime").cValue
      oProductionOrderPositionTime.oMember.Prop("WageTimeUnit") = oRs.Fields("WageTimeUnit").sValue
      oProductionOrderPositionTime.oMember.Prop("CostTypeID") = oRs.Fields("CostTypeID").lValue
      ' A failure here leaves in place every process time and earlier resource time already saved.
      If Not oProductionOrderPositionTime.gbSave(oClientInfo, lProductionOrderPosID) Then
        gbCreateProductionOrderPositionTimes = False
        oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionOrderPositionTimes ProductionOrderPosTime:PosID=" & CStr(lProductionOrderPosID))
        oRs.Close()
        Exit Function
      End If
      oRs.MoveNext()
    End While
    oRs.Close()
    ' True is returned only after both passes have saved every row.
    gbCreateProductionOrderPositionTimes = True

  End Function
  ''' <summary>
  ''' Copies process and resource times into tdProductionOrderPositionSalesTimes as plain inserts,
  ''' with no time calculation. Rows are written only when lComponentPosID is not 0. Any exception
  ''' is logged and ends the method, and rows inserted before it remain.
  ''' </summary>
  Public Shared Function gbCreateProductionOrderPositionSalesTimes(ByVal oClientInfo As ClientInfo, ByVal lComponentPosID As Integer, ByVal lProductionOrderPosID As Integer) As Boolean
    Dim sSQL As String
    ' oRs starts as Nothing and is assigned only inside the lComponentPosID check.
    Dim oRs As Recordset = Nothing
    Dim lRecID As Integer

    Try

      ' Unlike the method above, this one has no branch that reads templates from the order
      ' position.
      If lComponentPosID <> 0 Then
        oRs = grsGetDBRecordset(oClientInfo, "*", _
                                  "tdComponentPos cp" & " INNER JOIN tdWorkprocessTimes wp ON cp.ReferenceKeyID=wp.WorkprocessID" & " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "cp.ComponentPosID=" & CStr(lComponentPosID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)


      End If
      ' Each template row becomes one INSERT. Values are copied as they stand, with no quantity
      ' scaling and no formula evaluation.
      While Not oRs.EOF
        sSQL = "INSERT INTO tdProductionOrderPositionSalesTimes(OrderPosTimeID, ProductionOrderPosID, WorkProcessTimeID, IsResourceTime, ResourceID,ResourceGroupID, TimeTypeID, BaseTimeValue, BaseTimeUnit, TimeCalculation, TimeValue, TimeUnit, WagePerTime, WageTimeUnit, CostTypeID) VALUES("
        ' A new key is fetched for every row, and it fills OrderPosTimeID, the first column of the
        ' insert.
        lRecID = glGetNextRecordID(oClientInfo, "tdProductionOrderPositionSalesTimes")
        sSQL = sSQL & CStr(lRecID) & "," & CStr(lProductionOrderPosID) & ","
        ' For process times, IsResourceTime, ResourceID and ResourceGroupID are written as literal
        ' 0.
        sSQL = sSQL & CStr(oRs.Fields("WorkProcessTimeID").lValue) & ",0,0,0,"
        sSQL = sSQL & CStr(oRs.Fields("TimeTypeID").lValue) & ","
        ' Decimal values are formatted through DataTypeFunctions.Str and not CStr, while integer
        ' IDs go through CStr.
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("BaseTimeValue").cValue) & ","
        ' String values are wrapped in single quotes, and any embedded quote is doubled so that it
        ' stays part of the literal.
        sSQL = sSQL & "'" & Replace(oRs.Fields("BaseTimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(oRs.Fields("TimeCalculation").sValue, "'", "''") & "',"
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("TimeValue").cValue) & ","
        sSQL = sSQL & "'" & Replace(oRs.Fields("TimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("WagePerTime").cValue) & ","
        sSQL = sSQL & "'" & Replace(oRs.Fields("WageTimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & CStr(oRs.Fields("CostTypeID").lValue) & ")"
        Call glDBExecute(oClientInfo, sSQL)
        oRs.MoveNext()
      End While
      ' The recordset is closed before it is reused for the resource query.
      oRs.Close()

      If lComponentPosID <> 0 Then
        oRs = grsGetDBRecordset(oClientInfo, "*", _
                                  "tdComponentPos cp" & " INNER JOIN tdWorkprocessResourceTimes wp ON cp.ReferenceKeyID=wp.WorkprocessID" & " INNER JOIN tdComponentTimeTypes ct ON wp.TimeTypeID=ct.ComponentTimeTypeID", _
                                  "cp.ComponentPosID=" & CStr(lComponentPosID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

      End If
      While Not oRs.EOF
        sSQL = "INSERT INTO tdProductionOrderPositionSalesTimes(OrderPosTimeID, ProductionOrderPosID, WorkProcessTimeID, IsResourceTime, ResourceID,ResourceGroupID, TimeTypeID, BaseTimeValue, BaseTimeUnit, TimeCalculation, TimeValue, TimeUnit, WagePerTime, WageTimeUnit, CostTypeID) VALUES("
        lRecID = glGetNextRecordID(oClientInfo, "tdProductionOrderPositionSalesTimes")
        sSQL = sSQL & CStr(lRecID) & "," & CStr(lProductionOrderPosID) & ","
        ' For resource times the resource template key fills WorkProcessTimeID, and IsResourceTime
        ' is written as -1.
        sSQL = sSQL & CStr(oRs.Fields("WorkProcessResourceTimeID").lValue) & ",-1,"
        sSQL = sSQL & CStr(oRs.Fields("ResourceID").lValue) & ","
        sSQL = sSQL & CStr(oRs.Fields("ResourceGroupID").lValue) & ","
        sSQL = sSQL & CStr(oRs.Fields("TimeTypeID").lValue) & ","
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("BaseTimeValue").cValue) & ","
        sSQL = sSQL & "'" & Replace(oRs.Fields("BaseTimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(oRs.Fields("TimeCalculation").sValue, "'", "''") & "',"
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("TimeValue").cValue) & ","
        sSQL = sSQL & "'" & Replace(oRs.Fields("TimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & Sys.Tools.DataTypeFunctions.Str(oRs.Fields("WagePerTime").cValue) & ","
        sSQL = sSQL & "'" & Replace(oRs.Fields("WageTimeUnit").sValue, "'", "''") & "',"
        sSQL = sSQL & CStr(oRs.Fields("CostTypeID").lValue) & ")"
        Call glDBExecute(oClientInfo, sSQL)
        oRs.MoveNext()
      End While
      oRs.Close()
      ' True is set only when both insert loops have finished. Any exception skips this line and
      ' goes to the Catch block.
      gbCreateProductionOrderPositionSalesTimes = True

    Catch ex As Exception
      ' The exception message is added to the log entry. The recordset is not closed on this path.
      gbCreateProductionOrderPositionSalesTimes = False
      oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionOrderPositionSalesTimes:PosID=" & CStr(lProductionOrderPosID) & " " & ex.Message)

    End Try
  End Function
  ''' <summary>
  ''' Funktion wertet einen Rechnungsausdruck aus
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="sFormula">Rechnungsausdruck</param>
  ''' <param name="cProcessQuantity"></param>
  ''' <param name="cPosQuantity"></param>
  ''' <returns>Berechnete Größe</returns>
  ''' <remarks>Im Rechnungsausdruck "FinalQuantity" die finale Arbeitsgangsmenge, "Quantity" die Menge der Auftragsposition
  ''' Beispiel:"FinalQuantity/Quantity"</remarks>
  Public Shared Function gcCalculateFormula(ByVal oClientInfo As ClientInfo, ByVal sFormula As String, ByVal cProcessQuantity As Decimal, ByVal cPosQuantity As Decimal) As Decimal
    ' The method only forwards its arguments to ProductionTools, in the same order, so the
    ' quantity meanings given in its remarks apply there.
    gcCalculateFormula = ProductionTools.ProductionTools.gcCalculateFormula(oClientInfo, sFormula, cProcessQuantity, cPosQuantity)
  End Function

  ''' <summary>
  ''' Returns the valuation price for a product and variant. It is read per division when the
  ''' product is division dependent, and from division 0 otherwise. If no stock info row matches,
  ''' the Decimal default of 0 is returned.
  ''' </summary>
  Public Shared Function gcGetProductStockMovementPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lDivisionNr As Integer) As Decimal
    'Geschaeftsbereichsabhaengigkeit pruefen
    Dim oRs As Recordset

    ' DivisionDependency is read from the product, and it decides whether lDivisionNr or the fixed
    ' division 0 is used in the filter.
    If gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" & CStr(lProductID)) Then
      oRs = grsGetDBRecordset(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" & CStr(lProductID) & " AND VariantID=" & CStr(lVariantID) & " AND DivisionNr=" & lDivisionNr)
    Else
      oRs = grsGetDBRecordset(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" & CStr(lProductID) & " AND VariantID=" & CStr(lVariantID) & " AND DivisionNr=0")
    End If

    ' Only the first matching row is read.
    If Not oRs.EOF Then
      gcGetProductStockMovementPrice = oRs.Fields("ValuationPrice").cValue
    End If
    oRs.Close()
  End Function


  ''' <summary>
  ''' Converts a value given in sTimeUnit into the base time value, using the factor from
  ''' tdTimeUnits. An unknown unit is logged and returns 0. For example, a unit with UnitFactor 60
  ''' and IsDivide false turns 2 into 120, and the same factor with IsDivide true turns 120 into 2.
  ''' </summary>
  Public Shared Function gcBaseTimeValue(ByVal oClientInfo As ClientInfo, ByVal cTimeValue As Decimal, ByVal sTimeUnit As String) As Decimal
    Dim oRs As Recordset
    ' The unit name has its quotes doubled before it goes into the filter string.
    oRs = grsGetDBRecordset(oClientInfo, "*", "tdTimeUnits", "UnitName='" & Replace(sTimeUnit, "'", "''") & "'")
    If Not oRs.EOF Then
      ' A factor of 1 returns the value unchanged and closes the recordset early.
      If oRs.Fields("UnitFactor").lValue = 1 Then
        gcBaseTimeValue = cTimeValue
        oRs.Close()
        Exit Function
      End If
      ' IsDivide selects whether the factor divides or multiplies the value.
      If oRs.Fields("IsDivide").bValue Then
        gcBaseTimeValue = cTimeValue / oRs.Fields("UnitFactor").lValue
      Else
        gcBaseTimeValue = cTimeValue * oRs.Fields("UnitFactor").lValue
      End If

    Else
      ' A missing unit is only logged, so callers get the Decimal default of 0 and no exception is
      ' raised.
      oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcBaseTimeValue -> TimeUnit not found:UnitName=" & sTimeUnit)
    End If
    oRs.Close()
  End Function

  ''' <summary>
  ''' Reverses gcBaseTimeValue for the same unit. IsDivide now multiplies and otherwise the value is
  ''' divided, so converting 2 to base with factor 60 and IsDivide false gives 120, and this turns
  ''' 120 back into 2.
  ''' </summary>
  Public Shared Function gcTimeValue(ByVal oClientInfo As ClientInfo, ByVal cBaseTimeValue As Decimal, ByVal sTimeUnit As String) As Decimal
    Dim oRs As Recordset
    oRs = grsGetDBRecordset(oClientInfo, "*", "tdTimeUnits", "UnitName='" & Replace(sTimeUnit, "'", "''") & "'")
    If Not oRs.EOF Then
      If oRs.Fields("UnitFactor").lValue = 1 Then
        gcTimeValue = cBaseTimeValue
        oRs.Close()
        Exit Function
      End If
      ' The operators are the reverse of those in gcBaseTimeValue, which keeps the two conversions
      ' inverse for each unit row.
      If oRs.Fields("IsDivide").bValue Then
        gcTimeValue = cBaseTimeValue * oRs.Fields("UnitFactor").lValue
      Else
        gcTimeValue = cBaseTimeValue / oRs.Fields("UnitFactor").lValue
      End If
    Else
      oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcTimeValue -> TimeUnit not found:UnitName=" & sTimeUnit)
    End If
    oRs.Close()
  End Function


  ''' <summary>
  ''' This overload takes the scrap arguments right after cCalcPrice. It passes them on last, after
  ''' the warehouse IDs, in the order the full overload expects.
  ''' </summary>
  Public Shared Function gsSetProductionOrderState(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lStateID As Integer, ByVal cQuantity As Decimal, ByRef cCalcPrice As Decimal, ByVal cScrapQuantity As Decimal, ByVal lScrapProductID As Integer, ByVal lScrapWarehouseID As Integer, ByVal sScrapVariantXML As String, Optional ByVal bSetPos As Boolean = False, _
                          Optional ByVal bValidate As Boolean = False, Optional ByVal bResolveSubPO As Boolean = True, Optional ByVal cParentFinalQuantity As Decimal = 0, _
                          Optional ByVal lHistoryID As Integer = 0, Optional ByVal lParentStateID As Integer = 0, Optional ByVal lParentPOPosStateID As Integer = 0, _
                          Optional ByVal lWorkPlanID As Integer = 0, Optional ByVal dtPlanningDate As DateTime = Nothing, Optional ByVal bForward As Boolean = True, Optional ByVal lInWarehouseID As Integer = 0, Optional ByVal lOutWarehouseID As Integer = 0) As String
    ' cCalcPrice is ByRef here and is passed on as is, so a price that the called overload sets
    ' reaches this caller.
    gsSetProductionOrderState = gsSetProductionOrderState(oClientInfo, lProductionOrderID, lStateID, cQuantity, cCalcPrice, bSetPos, bValidate, bResolveSubPO, cParentFinalQuantity,
      lHistoryID, lParentStateID, lParentPOPosStateID, lWorkPlanID, dtPlanningDate, bForward, lInWarehouseID, lOutWarehouseID, cScrapQuantity, lScrapProductID, lScrapWarehouseID, sScrapVariantXML)

  End Function

  ''' <summary>
  ''' This overload is for callers with no scrap data. It forwards every argument unchanged.
  ''' </summary>
  Public Shared Function gsSetProductionOrderState(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lStateID As Integer, ByVal cQuantity As Decimal, ByRef cCalcPrice As Decimal, Optional ByVal bSetPos As Boolean = False, _
                          Optional ByVal bValidate As Boolean = False, Optional ByVal bResolveSubPO As Boolean = True, Optional ByVal cParentFinalQuantity As Decimal = 0, _
                          Optional ByVal lHistoryID As Integer = 0, Optional ByVal lParentStateID As Integer = 0, Optional ByVal lParentPOPosStateID As Integer = 0, _
                          Optional ByVal lWorkPlanID As Integer = 0, Optional ByVal dtPlanningDate As DateTime = Nothing, Optional ByVal bForward As Boolean = True, Optional ByVal lInWarehouseID As Integer = 0, Optional ByVal lOutWarehouseID As Integer = 0) As String

    ' No scrap is passed on, as quantity 0, product 0, warehouse 0 and an empty variant XML.
    gsSetProductionOrderState = gsSetProductionOrderState(oClientInfo, lProductionOrderID, lStateID, cQuantity, cCalcPrice, bSetPos, bValidate, bResolveSubPO, cParentFinalQuantity,
      lHistoryID, lParentStateID, lParentPOPosStateID, lWorkPlanID, dtPlanningDate, bForward, lInWarehouseID, lOutWarehouseID, 0D, 0, 0, "")

  End Function


End Class
