Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Stock.StockVariants

' 156 dorrador.BusinessTasks.Stock.StockVariants on the database that db/setup.sh prepares (rows
' of its section in db/schema.sql): a product's variants by their dimension values.
Public Class StockVariantsTests

    ''' <summary>
    ''' Every test opens its session from this client ID, so all of them work on the same rows that
    ''' db/schema.sql provides for that login.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub VariantIsCreatedOnceForItsDimensionValues()
        Dim oClientInfo = goSession(sClientID)
        ' The same product and key are passed to glSetVariantID twice; the second call must return
        ' the first call's ID instead of creating another row, and glGetVariantID must find that
        ' ID by the same key.
        Dim lVariantID = StockVariant.glSetVariantID(oClientInfo, 9561, "1-11_2-22")
        Assert.True(lVariantID > 0)
        Assert.Equal(lVariantID, StockVariant.glSetVariantID(oClientInfo, 9561, "1-11_2-22"))
        Assert.Equal(lVariantID, StockVariant.glGetVariantID(oClientInfo, 9561, "1-11_2-22"))
        ' The description stored in tdProductVariants and the one gsGetVariantDesc returns must
        ' both read "rot / M" for this key.
        Assert.Equal("rot / M", DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & lVariantID))
        Assert.Equal("rot / M", StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, 9561))
    End Sub

    <Fact>
    Public Sub BasePriceSavedAfterATierKeepsQuantityZero()
        Dim oClientInfo = goSession(sClientID)
        ' Clears the price list before the save, so the counts below see only what this save
        ' writes, even after an earlier run stopped halfway.
        DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "PriceListID=95610")
        Dim oXML As New dorrador.Sys.Xml.XmlDocument()
        ' The tier (quantity 5, price 8) is an escaped DlgParams document nested in the element
        ' named txtPriceList plus the key; the base price 10 sits in txt plus key plus Price.
        Assert.True(oXML.loadXML("<DlgParams><txtPriceList1-11_2-22>&lt;DlgParams&gt;&lt;txtQuantity1&gt;5&lt;/txtQuantity1&gt;" &
                                 "&lt;txtPrice1&gt;8&lt;/txtPrice1&gt;&lt;/DlgParams&gt;</txtPriceList1-11_2-22>" &
                                 "<txt1-11_2-22Price>10</txt1-11_2-22Price></DlgParams>"))
        Try
            Assert.True(StockVariant.gbSaveVariantPriceLists(oClientInfo, 9561, 95610, oXML, 1))
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPriceListProducts", "PriceListID=95610 AND Quantity=5 AND Price=8"))
            ' The base price is saved after the tier, yet its row must keep quantity 0 and not
            ' take over the tier's quantity 5.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPriceListProducts", "PriceListID=95610 AND Quantity=0 AND Price=10"))
        Finally
            ' Removes the price list's rows again whether or not the asserts passed.
            DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "PriceListID=95610")
        End Try
    End Sub

    <Fact>
    Public Sub UnknownCombinationHasNoVariant()
        Dim oClientInfo = goSession(sClientID)
        ' The key's dimension values are crossed against the created "1-11_2-22", so no variant
        ' matches and the lookup gives -1.
        Assert.Equal(-1, StockVariant.glGetVariantID(oClientInfo, 9561, "1-12_2-21"))
    End Sub

End Class
