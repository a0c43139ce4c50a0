/*
 * Covers the contract run and the contract sales-value calculation. glRun drives the
 * 'SalesContracts' server process in three steps: start, item processing until the process reports
 * its end, and close. It returns the item count reported at start. The first test builds a
 * customer group, a term, a contract order and a contract around a template order saved by
 * SalesDocumentChainTests, then runs up to month end twice. The second test inserts contract rows
 * with fixed IDs, reads their monthly values and deletes the rows in finally. The Collection
 * attribute puts this class in the same xUnit collection as SalesDocumentChainTests, so their
 * tests do not run in parallel with each other.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 142 contract run (tsServerProcesses 'SalesContracts'): contract 2800001 of the customer
// 2800001 (customer group K28, contract type K28) bills its template order monthly from the
// first of this month; the run up to this month's end makes one invoice (order type 4) of the
// template's positions and logs it; a second run finds the month billed.
[Collection("SalesData")]
public class SalesContractRunTests
{
    static int glRun(ClientInfo oClientInfo, string sToDate)
    {
        // Any lock row named SalesContractsCreate is deleted first, so the process starts without
        // one.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='SalesContractsCreate'");
        // The contract-type list K28 matches the ContractTypeName the test gives its contract; the
        // end date limits the billing period.
        string sParams = "<Params><txtToDate>" + sToDate + "</txtToDate><cboDeliveryDateType>1</cboDeliveryDateType><TypesValues>K28</TypesValues></Params>";
        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "SalesContracts", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        // When the start reports 0 items, the loop is skipped. Otherwise gbProcessItems is called
        // until it sets bEnd, with lItem passed by ref between calls.
        bool bEnd = lCount == 0;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "SalesContracts", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "SalesContracts", false));
        return lCount;
    }

    [Fact]
    public void ContractRunBillsTheMonthOnceFromTheTemplateOrder()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        // The template is an order (type 2) for customer 2800001 with 2 of product 2800011 and 5
        // of 2800012. With SalesDocumentChainTests' prices that is net 300 plus tax 45, i.e. the
        // 345 gross the invoice must show.
        int lTemplateID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 2, 5);
        var dtStart = new System.DateTime(System.DateTime.Today.Year, System.DateTime.Today.Month, 1);
        // Rows with the contract's fixed IDs are deleted before being inserted again. Results and
        // contract orders go before terms and contracts, and group K28 is re-created and assigned
        // to the customer.
        foreach (string sSql in new[] {
            "DELETE FROM tdSalesOrderContractResults WHERE ContractID=2800001", "DELETE FROM tdSalesOrderContractOrders WHERE ContractID=2800001",
            "DELETE FROM tdSalesOrderContractTerms WHERE TermID=2800001", "DELETE FROM tdSalesOrderContracts WHERE ContractID=2800001",
            "DELETE FROM tdCustomerGroups WHERE CustomerGroupName='K28'",
            "INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupTree) VALUES ('K28', '0028.')",
            "UPDATE tdCustomers SET CustomerGroup='K28' WHERE CustomerID=2800001",
            // Monthly (interval type 2, one month, calendar months).
            "INSERT INTO tdSalesOrderContractTerms (TermID, TermDesc, IntervallValue, IntervallType, StandardIntervall, SplitOrders) VALUES (2800001, 'monatlich', 1, 2, -1, 0)",
            "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType) VALUES (2800001, 2800001, 2800001, 4)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        var oParams = new QueryParams("OrderID", lTemplateID);
        oParams.AddParam("StartDate", dtStart);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, ContractTypeName, CustomerID, OrderID, PositionType, StartDate, OrderReferenceText) " +
            "VALUES (2800001, 'V-2800001', 'K28', 2800001, @OrderID, 2, @StartDate, 'Vertrag $4 vom $2 bis $3')", oParams);
        // The end date is the last day of the start month, i.e. the first of the next month minus
        // one day, in yyyy-MM-dd.
        string sToDate = dtStart.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd");

        Assert.Equal(1, glRun(oClientInfo, sToDate));
        // OrderID<>0 picks the result row that holds an invoice. If there is none, the row's
        // ErrorText becomes the failure message.
        int lInvoiceID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderContractResults", "ContractID=2800001 AND OrderID<>0");
        Assert.True(lInvoiceID > 0, DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdSalesOrderContractResults", "ContractID=2800001"));
        Assert.Equal(4, DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lInvoiceID));
        Assert.Equal(2800001, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lInvoiceID));
        Assert.Equal(345m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" + lInvoiceID));
        Assert.StartsWith("Vertrag V-2800001", DataMethods.gsGetDBValue(oClientInfo, "ReferenceText", "tdSalesOrders", "OrderID=" + lInvoiceID));

        // The month is billed: the next run up to the same day makes no order.
        glRun(oClientInfo, sToDate);
        // The second run is not asserted on directly. A result count still at 1 shows it billed
        // nothing new.
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractResults", "ContractID=2800001"));
    }

    // A contract's sales values of 2030 (template line of 120 a month, billed at the period's end
    // by invoices): a yearly contract from 15 April 2029 bills its 12 months in March, when its year closes;
    // a half-yearly one from October 2030 to February 2031 bills nothing in 2030.
    [Fact]
    public void ContractsBilledAtTheEndBookTheirValueInTheClosingMonth()
    {
        var oClientInfo = goSession();
        // One template line worth 120 serves both contracts. The yearly and half-yearly terms use
        // interval types 5 and 4, and the half-yearly contract has an end date while the yearly
        // one has none.
        foreach (string sSql in new[] {
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosType, InternalTurnover) VALUES (10400001, 10400001, 1, 120)",
            "INSERT INTO tdSalesOrderContractTerms (TermID, TermDesc, IntervallType) VALUES (10400001, 'jaehrlich', 5), (10400002, 'halbjaehrlich', 4)",
            "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType) VALUES (10400001, 10400001, 10400001, 4), (10400002, 10400002, 10400002, 4)",
            "INSERT INTO tdSalesOrderContracts (ContractID, OrderID, PositionType, StartDate, EndDate) VALUES (10400001, 10400001, 2, '2029-04-15', NULL), (10400002, 10400001, 2, '2030-10-01', '2031-02-28')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            decimal[] cYearly = dorrador.BusinessTasks.Sales.Contracts.SalesValues.GetSalesContractValues(oClientInfo, 10400001, 2030);
            // 12 months at 120 give 1440, all booked at index 3, with nothing at index 4.
            Assert.Equal(1440m, cYearly[3]);
            Assert.Equal(0m, cYearly[4]);
            // Every entry of the half-yearly contract's array must be 0 for that year.
            Assert.All(dorrador.BusinessTasks.Sales.Contracts.SalesValues.GetSalesContractValues(oClientInfo, 10400002, 2030), c => Assert.Equal(0m, c));
        }
        finally
        {
            // The cleanup deletes exactly the fixed IDs inserted above, whether or not the
            // assertions passed.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContracts WHERE ContractID IN (10400001, 10400002)");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContractOrders WHERE ContractID IN (10400001, 10400002)");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContractTerms WHERE TermID IN (10400001, 10400002)");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderPos WHERE OrderPosID=10400001");
        }
    }
}
