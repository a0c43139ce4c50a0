' Keeps the OrderIndex sequence for values within a dimension (tdDimensionValues) and for
' dimensions attached to a product (tdProductDimensions), with one parallel set of routines per
' table. The init routines number rows whose OrderIndex is still 0 by appending them after the
' current maximum. The move routines swap a row's index with its nearest neighbour above or below.
' Because a neighbour lookup that yields 0 is read as "no neighbour", the move routines expect
' init to have numbered the rows first. Reads go through DataMethods and writes through
' DataMethods2, each as a separate statement.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Public Class DimensionTools


    ''' <summary>
    ''' Appends every value of the dimension that still has OrderIndex 0 after the highest existing
    ''' index. Example: if the maximum is 3 and two values sit at 0, they become 4 and 5. Already
    ''' numbered values keep their indexes, and the function returns True in all cases.
    ''' </summary>
    Public Shared Function gbInitDimensionValuesOrder( _
    ByVal oClientInfo As ClientInfo, _
    ByVal lDimensionID As Integer) As Boolean
        Dim lIndex As Integer
        Dim oValues As Recordset

        ' The running counter starts here, so when the lookup gives 0 the first unordered value
        ' receives 1.
        lIndex = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderIndex)", "tdDimensionValues", "DimensionID=" & lDimensionID, 0, wfEnumDataSources.wfDataSourceData)
        ' Only rows at 0 are fetched. ValueDesc is passed here, whereas the product version passes
        ' an empty string at this position.
        oValues = DataMethods.grsGetDBRecordset(oClientInfo, "ValueID", "tdDimensionValues", "DimensionID=" & lDimensionID & " AND OrderIndex=0", "", "ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData)
        While Not oValues.EOF
            lIndex += 1
            ' Each row is updated by its ValueID, so rows are renumbered one at a time as the
            ' recordset advances.
            DataMethods2.glDBUpdate(oClientInfo, "tdDimensionValues", "OrderIndex=" & lIndex, "ValueID=" & oValues(0).lValue)
            oValues.MoveNext()
        End While

        Return True
    End Function

    ''' <summary>
    ''' Swaps the value with the one holding the next smaller OrderIndex in the same dimension.
    ''' Example: with A=1, B=2 and C=3, moving C finds B at 2, so B becomes 3 and C becomes 2.
    ''' </summary>
    Public Shared Function gbMoveValueUp( _
        ByVal oClientInfo As ClientInfo, _
        ByVal lValueID As Integer) As Boolean
        Dim lDimensionID As Integer
        Dim lCurOrder As Integer
        Dim lUpOrder As Integer
        Dim lUpValueID As Integer

        lDimensionID = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdDimensionValues", "ValueID=" & lValueID, 0, wfEnumDataSources.wfDataSourceData)
        lCurOrder = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdDimensionValues", "ValueID=" & lValueID, 0, wfEnumDataSources.wfDataSourceData)
        lUpOrder = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderIndex)", "tdDimensionValues", "DimensionID=" & lDimensionID & " AND OrderIndex<" & lCurOrder, 0, wfEnumDataSources.wfDataSourceData)
        ' A result of 0 means the value is already first, or that only unnumbered rows lie below
        ' it, so nothing is changed.
        If lUpOrder = 0 Then Return False
        lUpValueID = DataMethods.glGetDBValue(oClientInfo, "ValueID", "tdDimensionValues", "DimensionID=" & lDimensionID & " AND OrderIndex=" & lUpOrder, 0, wfEnumDataSources.wfDataSourceData)

        ' Both updates are keyed by ValueID rather than by index, so the moment when both rows
        ' briefly share an index does not affect the second update.
        DataMethods2.glDBUpdate(oClientInfo, "tdDimensionValues", "OrderIndex=" & lCurOrder, "ValueID=" & lUpValueID)
        DataMethods2.glDBUpdate(oClientInfo, "tdDimensionValues", "OrderIndex=" & lUpOrder, "ValueID=" & lValueID)
        Return True
    End Function

    ''' <summary>
    ''' Mirror of gbMoveValueUp that uses the smallest larger index. It returns False when the value
    ''' is already last. A value still at 0 would swap with the lowest numbered row and hand that
    ''' row the 0.
    ''' </summary>
    Public Shared Function gbMoveValueDown( _
        ByVal oClientInfo As ClientInfo, _
        ByVal lValueID As Integer) As Boolean
        Dim lDimensionID As Integer
        Dim lCurOrder As Integer
        Dim lDownOrder As Integer
        Dim lDownValueID As Integer

        lDimensionID = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdDimensionValues", "ValueID=" & lValueID, 0, wfEnumDataSources.wfDataSourceData)
        lCurOrder = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdDimensionValues", "ValueID=" & lValueID, 0, wfEnumDataSources.wfDataSourceData)
        lDownOrder = DataMethods.glGetDBValue(oClientInfo, "MIN(OrderIndex)", "tdDimensionValues", "DimensionID=" & lDimensionID & " AND OrderIndex>" & lCurOrder, 0, wfEnumDataSources.wfDataSourceData)
        If lDownOrder = 0 Then Return False
        lDownValueID = DataMethods.glGetDBValue(oClientInfo, "ValueID", "tdDimensionValues", "DimensionID=" & lDimensionID & " AND OrderIndex=" & lDownOrder, 0, wfEnumDataSources.wfDataSourceData)

        DataMethods2.glDBUpdate(oClientInfo, "tdDimensionValues", "OrderIndex=" & lCurOrder, "ValueID=" & lDownValueID)
        DataMethods2.glDBUpdate(oClientInfo, "tdDimensionValues", "OrderIndex=" & lDownOrder, "ValueID=" & lValueID)
        Return True
    End Function


    ''' <summary>
    ''' Same numbering as gbInitDimensionValuesOrder, but scoped to one product. Unordered rows are
    ''' numbered in whatever order the recordset returns them.
    ''' </summary>
    Public Shared Function gbInitProductDimensionsOrder( _
    ByVal oClientInfo As ClientInfo, _
    ByVal lProductID As Integer) As Boolean
        Dim lIndex As Integer
        Dim oDimensions As Recordset

        lIndex = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderIndex)", "tdProductDimensions", "ProductID=" & lProductID, 0, wfEnumDataSources.wfDataSourceData)
        oDimensions = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" & lProductID & " AND OrderIndex=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        While Not oDimensions.EOF
            lIndex += 1
            ' A row in this table is identified by the pair ProductID and DimensionID, so both
            ' appear in the update condition.
            DataMethods2.glDBUpdate(oClientInfo, "tdProductDimensions", "OrderIndex=" & lIndex, "ProductID=" & lProductID & " AND DimensionID=" & oDimensions(0).lValue)
            oDimensions.MoveNext()
        End While

        Return True
    End Function

    ''' <summary>
    ''' Swaps the dimension with its predecessor within the product. Every lookup is filtered by
    ''' ProductID, so the same dimension's position on other products is untouched.
    ''' </summary>
    Public Shared Function gbMoveProductDimensionUp( _
        ByVal oClientInfo As ClientInfo, _
        ByVal lProductID As Integer, _
        ByVal lDimensionID As Integer) As Boolean
        Dim lCurOrder As Integer
        Dim lUpOrder As Integer
        Dim lUpDimensionID As Integer

        lCurOrder = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdProductDimensions", "ProductID=" & lProductID & " AND DimensionID=" & lDimensionID, 0, wfEnumDataSources.wfDataSourceData)
        lUpOrder = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderIndex)", "tdProductDimensions", "ProductID=" & lProductID & " AND OrderIndex<" & lCurOrder, 0, wfEnumDataSources.wfDataSourceData)
        ' A result of 0 means the dimension is already first for this product, so nothing is
        ' changed.
        If lUpOrder = 0 Then Return False
        lUpDimensionID = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" & lProductID & " AND OrderIndex=" & lUpOrder, 0, wfEnumDataSources.wfDataSourceData)

        DataMethods2.glDBUpdate(oClientInfo, "tdProductDimensions", "OrderIndex=" & lCurOrder, "ProductID=" & lProductID & " AND DimensionID=" & lUpDimensionID)
        DataMethods2.glDBUpdate(oClientInfo, "tdProductDimensions", "OrderIndex=" & lUpOrder, "ProductID=" & lProductID & " AND DimensionID=" & lDimensionID)
        Return True
    End Function

    ''' <summary>
    ''' Swaps the dimension with its successor within the product and returns False when none has a
    ''' larger index.
    ''' </summary>
    Public Shared Function gbMoveProductDimensionDown( _
        ByVal oClientInfo As ClientInfo, _
        ByVal lProductID As Integer, _
        ByVal lDimensionID As Integer) As Boolean
        Dim lCurOrder As Integer
        Dim lDownOrder As Integer
        Dim lDownDimensionID As Integer

        lCurOrder = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdProductDimensions", "ProductID=" & lProductID & " AND DimensionID=" & lDimensionID, 0, wfEnumDataSources.wfDataSourceData)
        lDownOrder = DataMethods.glGetDBValue(oClientInfo, "MIN(OrderIndex)", "tdProductDimensions", "ProductID=" & lProductID & " AND OrderIndex>" & lCurOrder, 0, wfEnumDataSources.wfDataSourceData)
        If lDownOrder = 0 Then Return False
        lDownDimensionID = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" & lProductID & " AND OrderIndex=" & lDownOrder, 0, wfEnumDataSources.wfDataSourceData)

        ' Both updates are keyed by the ProductID and DimensionID pair, so they do not depend on
        ' the index values being swapped.
        DataMethods2.glDBUpdate(oClientInfo, "tdProductDimensions", "OrderIndex=" & lCurOrder, "ProductID=" & lProductID & " AND DimensionID=" & lDownDimensionID)
        DataMethods2.glDBUpdate(oClientInfo, "tdProductDimensions", "OrderIndex=" & lDownOrder, "ProductID=" & lProductID & " AND DimensionID=" & lDimensionID)
        Return True
    End Function

End Class
