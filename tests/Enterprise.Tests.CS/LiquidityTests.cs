using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 055 liquidity planning: the server process "AccountingLiquidity" computes a schema's method
// position (customer open items by due date) per month and stores one value per column.
[Collection("OpenItems")]
public class LiquidityTests
{
    const int SchemaID = 5501;
    const int OpenItemID = 55001;

    [Fact]
    public void ForecastPutsAnOpenItemIntoTheMonthItIsDue()
    {
        ClientInfo oClientInfo = goSession();
        DateTime dtNextMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
        QueryParams oParams = new QueryParams("SchemaID", SchemaID);
        oParams.AddParam("OpenItemID", OpenItemID);
        oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
        oParams.AddParamDateTime("DueDate", dtNextMonth.AddDays(14));
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=@SchemaID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=@OpenItemID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdLiquiditySchemaPos(PosID,SchemaID,PosIndex,PosTypeID,MethodID,PosDescription,PaymentCondition) "
            + "VALUES (550101,@SchemaID,1,3,1,'Kunden-OP',1)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdOpenItemsDebtMain(OpenItemID,CustomerID,DivisionNr,InitialDate,DueDate,CurrUnit,SumInvoiced,SumInvoicedInternal) "
            + "VALUES (@OpenItemID,55001,@DivisionNr,@DueDate,@DueDate,'EUR',500,500)", oParams);

        string sParams = "<Values><txtLiquiditySchema>" + SchemaID + "</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
            + dtNextMonth.AddMonths(1).ToString("yyyy-MM-dd") + "</txtDateTo></Values>";
        int lCount = 0;
        bool bEnd = false;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AccountingLiquidity", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AccountingLiquidity", ref bEnd, ref lCount), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "AccountingLiquidity", false), oClientInfo.oErrors.sErrText());

        // Columns: 0 overdue, 1 this month, 2 next month, 3 the month after.
        int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
        Assert.Equal(4, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdLiquidityCalcColumns", "CalcID=" + lCalcID));
        Assert.Equal(500m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=550101 AND ColumnIndex=2"));
        Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=550101 AND ColumnIndex=1"));
    }
}
