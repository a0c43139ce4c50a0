Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

' 014 server process CreateAttibutePrice from its tsServerProcesses row: every shop product gets the
' price of the price list named in the parameters in its attribute (Webpreis30, decimal); a second
' run updates the value it wrote.
Public Class ASPWebshopAttributePriceTests

    ''' <summary>
    ''' Runs CreateAttibutePrice through its whole cycle, asserting each call: start with the
    ''' parameters, process items until the process reports its end, then close.
    ''' </summary>
    Private Shared Sub mRun(ByVal oClientInfo As ClientInfo)
        Dim sProcess = "CreateAttibutePrice"
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" & sProcess & "'")
        Dim lCount As Integer, lItem As Integer, bEnd As Boolean
        ' The parameters name price list 1401 as the price source and Webpreis30 as the attribute
        ' to fill.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, "<Params><txtPriceListID>1401</txtPriceListID><txtAttributesName>Webpreis30</txtAttributesName></Params>", lCount))
        ' gbProcessItems sets bEnd once no item is left, so the loop ends after the last batch.
        While Not bEnd
            Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, bEnd, lItem))
        End While
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, False))
    End Sub

    <Fact>
    Public Sub PriceListPricesGoIntoTheProductAttribute()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        ' Removing both products' attribute rows makes the first run create them rather than find
        ' values from earlier runs.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAttributeValues WHERE EntityID=2000 AND RecordID IN (3000001,3000002)")
        mRun(oClientInfo)
        Assert.Equal(4.5D, DataMethods.gcGetDBValue(oClientInfo, "Attr_Webpreis30", "tdAttributeValues", "EntityID=2000 AND RecordID=3000001"))
        Assert.Equal(7D, DataMethods.gcGetDBValue(oClientInfo, "Attr_Webpreis30", "tdAttributeValues", "EntityID=2000 AND RecordID=3000002"))
        ' Changing one price to 5 means the second run passes only if it updates the row it wrote.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPriceListProducts SET Price=5 WHERE PriceListID=1401 AND ProductID=3000001")
        Try
            mRun(oClientInfo)
            Assert.Equal(5D, DataMethods.gcGetDBValue(oClientInfo, "Attr_Webpreis30", "tdAttributeValues", "EntityID=2000 AND RecordID=3000001"))
        Finally
            ' Restores the price of 4.5 that the first run's assertion expects.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPriceListProducts SET Price=4.5 WHERE PriceListID=1401 AND ProductID=3000001")
        End Try
    End Sub
End Class
