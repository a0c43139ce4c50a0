Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Base.ProductUnits

' 092 dorrador.BusinessTasks.Base.ProductUnits on the database that db/setup.sh prepares (rows of
' its section in db/schema.sql): the unit grid save of the product form, unit and weight
' conversions, from the session that a successful login leaves.
Public Class ProductUnitsTests

    ''' <summary>
    ''' Exercises the unit grid save and the unit and weight conversions for the seeded products
    ''' 9211 and 9212 from the admin session. goGrid wraps two sets of grid rows as the OLD and NEW
    ''' DlgParams. gsRows renders them as the ten rows R0 to R9 of unit, conversion factor and
    ''' decimals. UpdateUnits.gbUpdate compares OLD with NEW to insert, update or delete
    ''' tdProductUnits rows. The conversion assertions depend on the factors seeded for product
    ''' 9211.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ' The product form posts OLD and NEW DlgParams with the rows R0 to R9 of the unit grid.
    Private Shared Function goGrid(sOld As String, sNew As String) As dorrador.Sys.Xml.XmlDocument
        Dim oXML As New dorrador.Sys.Xml.XmlDocument()
        oXML.loadXML("<DLG><OLD><DlgParams>" & sOld & "</DlgParams></OLD><NEW><DlgParams>" & sNew & "</DlgParams></NEW></DLG>")
        Return oXML
    End Function

    ''' <summary>
    ''' Each argument is 'unit;factor;decimals', and rows past the arguments get three empty cells.
    ''' For example, gsRows("Pack;4;1") gives Pack, 4 and 1 in R0, and R1 to R9 empty.
    ''' </summary>
    Private Shared Function gsRows(ParamArray vRows() As String) As String
        Dim s As String = ""
        For n = 0 To 9
            Dim v() As String = If(n < vRows.Length, vRows(n).Split(";"c), New String() {"", "", ""})
            s &= "<cboUnit_R" & n & ">" & v(0) & "</cboUnit_R" & n & "><txtUnitConversion_R" & n & ">" & v(1) & "</txtUnitConversion_R" & n & "><cboUnitDecimals_R" & n & ">" & v(2) & "</cboUnitDecimals_R" & n & ">"
        Next
        Return s
    End Function

    <Fact>
    Public Sub UnitGridSaveUpdatesInsertsAndDeletesUnits()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams("ProductID", 9211)
        ' Removes Sack and Kiste rows that a previous run may have left, so the saves below start
        ' from a known state.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdProductUnits WHERE ProductID=@ProductID AND Unit IN ('Sack','Kiste')", oParams)

        ' Kiste in OLD becomes Sack with factor 25 and 2 decimals in NEW.
        Assert.True(UpdateUnits.gbUpdate(oClientInfo, 9211, goGrid(gsRows("Karton;12;0", "Pack;4;1", "Kiste;6;0"), gsRows("Karton;12;0", "Pack;4;1", "Sack;25;2"))))
        ' Sack is missing from NEW, which is a delete.
        Assert.True(UpdateUnits.gbUpdate(oClientInfo, 9211, goGrid(gsRows("Karton;12;0", "Pack;4;1", "Sack;25;2"), gsRows("Karton;12;0", "Pack;4;1"))))
        Assert.False(DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", "ProductID=9211 AND Unit='Sack'", PublicEnums.wfEnumDataSources.wfDataSourceData))

        ' Adding Sack again stores factor 25 and 2 decimals.
        Assert.True(UpdateUnits.gbUpdate(oClientInfo, 9211, goGrid(gsRows("Karton;12;0", "Pack;4;1"), gsRows("Karton;12;0", "Pack;4;1", "Sack;25;2"))))
        Assert.Equal(25D, DataMethods.gcGetDBValuePQ(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=@ProductID AND Unit='Sack'", oParams))
        Assert.Equal(2, DataMethods.glGetDBValuePQ(oClientInfo, "UnitDecimals", "tdProductUnits", "ProductID=@ProductID AND Unit='Sack'", oParams))
    End Sub

    <Fact>
    Public Sub UnitOfABillOfMaterialIsNotDeleted()
        Dim oClientInfo = goSession(sClientID)
        ' Palette is dropped from NEW while a bill of materials still uses it, so the save fails,
        ' the row stays, and the error text names the unit.
        Assert.False(UpdateUnits.gbUpdate(oClientInfo, 9212, goGrid(gsRows("Karton;10;0", "Palette;500;0"), gsRows("Karton;10;0"))))
        Assert.True(DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", "ProductID=9212 AND Unit='Palette'", PublicEnums.wfEnumDataSources.wfDataSourceData))
        Assert.Contains("Palette", oClientInfo.oErrors.sErrText())
    End Sub

    <Fact>
    Public Sub NewUnitWithoutConversionFactorIsRefused()
        Dim oClientInfo = goSession(sClientID)
        ' A new unit with factor 0 makes the whole save fail and is not inserted.
        Assert.False(UpdateUnits.gbUpdate(oClientInfo, 9212, goGrid(gsRows("Karton;10;0", "Palette;500;0"), gsRows("Karton;10;0", "Palette;500;0", "Dose;0;0"))))
        Assert.False(DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", "ProductID=9212 AND Unit='Dose'", PublicEnums.wfEnumDataSources.wfDataSourceData))
    End Sub

    <Fact>
    Public Sub QuantitiesConvertBetweenUnitsOverTheBaseUnit()
        Dim oClientInfo = goSession(sClientID)
        Dim cResult As Decimal
        Dim cFactor As Decimal
        Dim bMultiply As Boolean
        ' Worked example: 2 Karton gives 24 base units, so one Karton is 12; converting on to Pack
        ' at 4 per Pack gives 24 / 4 = 6.
        Assert.True(ProductUnit.gbConvertToBaseUnit(oClientInfo, 2D, "Karton", 9211, cResult))
        Assert.Equal(24D, cResult)
        Assert.True(ProductUnit.gbConvertUnitToUnit(oClientInfo, 2D, "Karton", 9211, cResult, "", "Pack"))
        Assert.Equal(6D, cResult)
        ' Stk to Pack gives factor 4 with bMultiply False, so quantities are divided by 4.
        Assert.True(ProductUnit.gbGetUnitConversion(oClientInfo, 9211, cFactor, bMultiply, "Stk", "Pack"))
        Assert.Equal(4D, cFactor)
        Assert.False(bMultiply)
        ' Replacing the point makes the check independent of the culture's decimal separator.
        Assert.Equal("1,5", ProductUnit.gsFormatUnit(oClientInfo, 9211, "Pack", 1.5D).Replace(".", ","))
        ' An unknown unit fails the conversion and leaves the result at 0.
        Assert.False(ProductUnit.gbConvertToTargetUnit(oClientInfo, 10D, "Fass", 9211, cResult))
        Assert.Equal(0D, cResult)
    End Sub

    <Fact>
    Public Sub WeightsConvertToKgByTheirUnitRow()
        Dim oClientInfo = goSession(sClientID)
        ' 500 G is 0.5 kg and 4 zt is 200 kg, which is 50 kg per zt; converting back gives 4, and
        ' an unknown unit gives 0.
        Assert.Equal(0.5D, WeightUnits.gcConvertToKg(oClientInfo, 500D, "G"))
        Assert.Equal(200D, WeightUnits.gcConvertToKg(oClientInfo, 4D, "zt"))
        Assert.Equal(4D, WeightUnits.gcConvertKgToUnit(oClientInfo, 200D, "zt"))
        Assert.Equal(0D, WeightUnits.gcConvertToKg(oClientInfo, 4D, "unknown"))
    End Sub

End Class
