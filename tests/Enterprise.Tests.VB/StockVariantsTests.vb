Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Stock.StockVariants

' 156 dorrador.BusinessTasks.Stock.StockVariants on the database that db/setup.sh prepares (rows
' of its section in db/schema.sql): a product's variants by their dimension values.
Public Class StockVariantsTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub VariantIsCreatedOnceForItsDimensionValues()
        Dim oClientInfo = goSession(sClientID)
        Dim lVariantID = StockVariant.glSetVariantID(oClientInfo, 9561, "1-11_2-22")
        Assert.True(lVariantID > 0)
        Assert.Equal(lVariantID, StockVariant.glSetVariantID(oClientInfo, 9561, "1-11_2-22"))
        Assert.Equal(lVariantID, StockVariant.glGetVariantID(oClientInfo, 9561, "1-11_2-22"))
        Assert.Equal("rot / M", DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & lVariantID))
        Assert.Equal("rot / M", StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, 9561))
    End Sub

    <Fact>
    Public Sub UnknownCombinationHasNoVariant()
        Dim oClientInfo = goSession(sClientID)
        Assert.Equal(-1, StockVariant.glGetVariantID(oClientInfo, 9561, "1-12_2-21"))
    End Sub

End Class
