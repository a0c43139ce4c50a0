Namespace Global.dorrador.BusinessTasks.Base.General

    ''' <summary>
    ''' Stock and availability of a combination product in whole sets: each stock part
    ''' (tdProductCombinations) allows its stock, less its planned quantities, divided by its
    ''' quantity per set; the smallest count is the combination's.
    ''' </summary>
    Public Class ProductCombination

        Public Shared Function glProductCombinationStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Integer
            Return mlGetSets(oClientInfo, lProductID, lVariantID, "")
        End Function

        ''' <summary>
        ''' As the product detail counts a plain product: sDaysPlanningType1 and
        ''' sDaysPlanningType0 limit the planned quantities of type 1 and 0 to that many days from
        ''' today; "*" takes all dates, an empty value leaves the type out.
        ''' </summary>
        Public Shared Function glProductCombinationAvailable(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sDaysPlanningType1 As String,
                                                             ByVal sDaysPlanningType0 As String, Optional ByVal lVariantID As Integer = 0) As Integer
            Dim sClause As String = ""
            For Each oType As Object() In New Object()() {New Object() {1, sDaysPlanningType1}, New Object() {0, sDaysPlanningType0}}
                Dim sDays As String = CStr(oType(1))
                If sDays = "" Then Continue For
                If sClause <> "" Then sClause = sClause & " OR "
                sClause = sClause & "(PlanningType=" & oType(0)
                If sDays <> "*" Then sClause = sClause & " AND DeliveryDate < " & gsDate2Sql(DateAdd("d", glCInt(sDays), Date.Today))
                sClause = sClause & ")"
            Next
            Return mlGetSets(oClientInfo, lProductID, lVariantID, sClause)
        End Function

        Private Shared Function mlGetSets(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal sPlanningClause As String) As Integer
            Dim rs As Recordset
            Dim cPart As Decimal
            Dim lSets As Integer = 0
            Dim bFirst As Boolean = True
            rs = grsGetDBRecordsetPQ(oClientInfo, "c.SubProductID,c.Quantity", "tdProductCombinations c INNER JOIN tdProducts p ON c.SubProductID=p.ProductID INNER JOIN tdProductTypes t ON p.ProductType=t.ProductTypeID",
                                     "c.MainProductID=@ProductID AND t.IsStock<>0", New QueryParams("ProductID", lProductID))
            Do Until rs.EOF
                If rs("Quantity").cValue > 0 Then
                    Dim oParams As New QueryParams("ProductID", rs("SubProductID").lValue)
                    oParams.AddParam("VariantID", lVariantID)
                    oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr)
                    cPart = gcGetDBValuePQ(oClientInfo, "Stock", "tdProductStockInfo", "ProductID=@ProductID AND VariantID=@VariantID AND DivisionNr=@DivisionNr", oParams, 0)
                    If sPlanningClause <> "" Then
                        cPart = cPart - gcGetDBValuePQ(oClientInfo, "SUM(Quantity)", "tdProductPlanning", "(" & sPlanningClause & ") AND ProductID=@ProductID AND VariantID=@VariantID", oParams, 0)
                    End If
                    Dim lPartSets As Integer = CInt(Math.Max(0, Math.Floor(cPart / rs("Quantity").cValue)))
                    If bFirst OrElse lPartSets < lSets Then lSets = lPartSets
                    bFirst = False
                End If
                rs.MoveNext()
            Loop
            Return lSets
        End Function

    End Class

End Namespace
