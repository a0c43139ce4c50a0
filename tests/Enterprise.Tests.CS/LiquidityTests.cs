/*
 * Checks the liquidity forecast server process from start to finish. Each test writes a schema
 * position and the source rows it reads into the database, then starts AccountingLiquidity with
 * XML dialog values. It drives the process with gbProcessItems until bEnd is set, then closes it.
 * It reads the stored values by the calculation ID that the process leaves in the client value
 * AccountingLiquidity_CalcID. Start, process and close run in that order on one ClientInfo, and
 * results are read only after close. Dates are built from today, so the tested columns move with
 * the calendar.
 */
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
    /// <summary>
    /// The first test's schema; the second uses SchemaID + 1 so the two tests keep separate
    /// positions.
    /// </summary>
    const int SchemaID = 5501;
    const int OpenItemID = 55001;

    [Fact]
    public void ForecastPutsAnOpenItemIntoTheMonthItIsDue()
    {
        ClientInfo oClientInfo = goSession();
        // First day of next month. The open item falls due on its 15th (AddDays(14)), so it
        // belongs in column 2 and not in this month's column 1.
        DateTime dtNextMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
        QueryParams oParams = new QueryParams("SchemaID", SchemaID);
        oParams.AddParam("OpenItemID", OpenItemID);
        oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
        oParams.AddParamDateTime("DueDate", dtNextMonth.AddDays(14));
        // Deleting first lets a rerun insert the same IDs without colliding with rows that an
        // earlier run left behind.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=@SchemaID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=@OpenItemID", oParams);
        // The schema's single position, read back by its PosID 550101 in the assertions.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdLiquiditySchemaPos(PosID,SchemaID,PosIndex,PosTypeID,MethodID,PosDescription,PaymentCondition) "
            + "VALUES (550101,@SchemaID,1,3,1,'Kunden-OP',1)", oParams);
        // One open item of 500 for the session's division, with the initial date equal to the due
        // date.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdOpenItemsDebtMain(OpenItemID,CustomerID,DivisionNr,InitialDate,DueDate,CurrUnit,SumInvoiced,SumInvoicedInternal) "
            + "VALUES (@OpenItemID,55001,@DivisionNr,@DueDate,@DueDate,'EUR',500,500)", oParams);

        // The end date is the first day of the month after next, which bounds the columns:
        // overdue, this month, next month and the month after.
        string sParams = "<Values><txtLiquiditySchema>" + SchemaID + "</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
            + dtNextMonth.AddMonths(1).ToString("yyyy-MM-dd") + "</txtDateTo></Values>";
        // lCount is passed by ref to each call, and bEnd ends the processing loop below.
        int lCount = 0;
        bool bEnd = false;
        // The process's own error text is the assertion message, so a failed start shows why it
        // failed.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AccountingLiquidity", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AccountingLiquidity", ref bEnd, ref lCount), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "AccountingLiquidity", false), oClientInfo.oErrors.sErrText());

        // Columns: 0 overdue, 1 this month, 2 next month, 3 the month after.
        int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
        // Four columns: column 0 for overdue, plus the three months up to txtDateTo.
        Assert.Equal(4, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdLiquidityCalcColumns", "CalcID=" + lCalcID));
        // The whole 500 lands in column 2, the month in which the item falls due.
        Assert.Equal(500m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=550101 AND ColumnIndex=2"));
        // This month's column stays 0. This shows the item is placed by its due date and not by
        // the day the test runs.
        Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=550101 AND ColumnIndex=1"));
    }

    [Fact]
    public void ForecastStepsPeriodicBookingsByTheirInterval()
    {
        ClientInfo oClientInfo = goSession();
        // First day of this month. Both bookings start at its period, so each is due in column 1.
        DateTime dtThisMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        QueryParams oParams = new QueryParams("SchemaID", SchemaID + 1);
        oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
        // The date is converted to the period key that tdPeriodicBookingPos.StartPeriod holds.
        oParams.AddParam("StartPeriod", Period.glDate2Period(oClientInfo, dtThisMonth));
        // The finally block removes the position and bookings even when an assertion fails, so the
        // next run does not read them.
        try
        {
            // PosValue 'LQ55' matches the PeriodicBookingGroup of the two bookings inserted next,
            // which ties them to this position.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdLiquiditySchemaPos(PosID,SchemaID,PosIndex,PosTypeID,MethodID,PosDescription,PosValue) "
                + "VALUES (550201,@SchemaID,1,3,4,'Wiederkehrende Buchungen','LQ55')", oParams);
            // IntervalType 0 is monthly, 2 quarterly, both from this month's period on.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPeriodicBookingPos(PosID,PeriodicBookingGroup,DivisionNr,StartPeriod,IntervalType,BookingAmountInternal,BookingDirection) "
                + "VALUES (5502001,'LQ55',@DivisionNr,@StartPeriod,0,800,1),(5502002,'LQ55',@DivisionNr,@StartPeriod,2,150,1)", oParams);

            string sParams = "<Values><txtLiquiditySchema>" + (SchemaID + 1) + "</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
                + dtThisMonth.AddMonths(2).ToString("yyyy-MM-dd") + "</txtDateTo></Values>";
            int lCount = 0;
            bool bEnd = false;
            // Removing any ServerProcess lock on AccountingLiquidity keeps a lock left by an
            // earlier run from blocking this start.
            DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='AccountingLiquidity'");
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AccountingLiquidity", sParams, ref lCount), oClientInfo.oErrors.sErrText());
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AccountingLiquidity", ref bEnd, ref lCount), oClientInfo.oErrors.sErrText());
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "AccountingLiquidity", false), oClientInfo.oErrors.sErrText());

            // Columns 1 to 3: this month, next month, the month after; the quarterly one falls in this month only.
            int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
            var asValues = new System.Collections.Generic.List<string>();
            // Values are sorted by ColumnIndex, and the overdue column 0 is skipped.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=550201 AND ColumnIndex>0", "", "ColumnIndex");
            for (; !rs.EOF; rs.MoveNext()) asValues.Add(rs[0].cValue.ToString("0"));
            // Worked example: this month gets 800 monthly plus 150 quarterly, which is 950. The
            // next two months get only the monthly 800, because the quarterly booking's next date
            // is three months on.
            Assert.Equal("950;800;800", string.Join(";", asValues));
        }
        finally
        {
            // Cleanup by SchemaID and PosID, using the same parameter set as the inserts.
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=@SchemaID", oParams);
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdPeriodicBookingPos WHERE PosID IN (5502001,5502002)", oParams);
        }
    }
}
