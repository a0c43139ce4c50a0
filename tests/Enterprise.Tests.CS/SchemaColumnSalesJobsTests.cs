/*
 * Runs sales jobs against the database and checks what they write: each test clears its fixed
 * record IDs, inserts master data with raw SQL, drives the order or contract code, reads single
 * values back and deletes its rows again in a finally block. goOrder builds an unsaved order with
 * one product position through the order and position APIs, and the caller saves it with
 * glSaveSalesOrder. mRemoveOrders and the asRemove lists delete rows that refer to others before
 * the rows they refer to, because gExecute runs the statements one at a time in the order given.
 */
using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Jobs of 142/144 that work since the columns they read and write are in the schema.
// Records 55001-55999; each test removes what it made.
public class SchemaColumnSalesJobsTests
{
    /// <summary>
    /// Each statement goes through its own glDBExecute call, in argument order, and the return
    /// values are ignored. A DELETE that finds nothing is harmless, so the same list serves before
    /// and after a test.
    /// </summary>
    static void gExecute(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>
    /// sCustomers is a comma-separated ID list spliced into IN clauses, e.g. "55001,55002". The
    /// order rows are deleted last because the earlier statements find their rows through the
    /// order-ID subquery on tdSalesOrders.
    /// </summary>
    static void mRemoveOrders(ClientInfo oClientInfo, string sCustomers)
    {
        // The subquery text is reused by the first three deletes. Open items are matched on
        // BookingID, which holds the order ID.
        string sOrders = "SELECT OrderID FROM tdSalesOrders WHERE CustomerID IN (" + sCustomers + ")";
        gExecute(oClientInfo,
            "DELETE FROM tdSalesOrderPosVariants WHERE OrderPosID IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID IN (" + sOrders + "))",
            "DELETE FROM tdOpenItemsDebtMain WHERE BookingID IN (" + sOrders + ")",
            "DELETE FROM tdSalesOrderPos WHERE OrderID IN (" + sOrders + ")",
            "DELETE FROM tdSalesOrders WHERE CustomerID IN (" + sCustomers + ")");
    }

    /// <summary>
    /// Overload for callers that don't need the position; it discards the out value.
    /// </summary>
    static SalesOrder goOrder(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity) => goOrder(oClientInfo, lCustomerID, lProductID, cQuantity, out _);

    /// <summary>
    /// The order is built in memory and not saved. The tax matrix row, order type 2, delivery date
    /// today and one product position are set in that sequence. The product is set before the
    /// quantity, and the position is appended last.
    /// </summary>
    static SalesOrder goOrder(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, out SalesOrderPos oPos)
    {
        // INSERT ... SELECT ... WHERE NOT EXISTS adds the tax matrix row only when it is missing.
        // Repeated calls therefore add no duplicates, and no cleanup list removes the row.
        gExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)");
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", lCustomerID);
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        oPos = new SalesOrderPos();
        // The setup calls are wrapped in Assert.True, so a failing step stops the test at that
        // step instead of at a later, less clear assertion.
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, true));
        oPos.oMember.set_Prop("Quantity", cQuantity);
        oOrder.Positions.bAdd(oPos, -1);
        return oOrder;
    }

    // 142's contract run of a template order in a project: the invoice takes the project's cost
    // center and objective (Projects_CostCenterSalesOrders / ...CostObjective... 3: order and
    // positions), the order type's header text block, and its open item goes to the customer of
    // the central transactor that takes them over.
    [Fact]
    public void ContractRunOfAProjectsTemplateBillsWithTheProjectsCostsTextBlockAndTransactor()
    {
        var oClientInfo = goSession();
        // The same list runs before the test, to clear leftovers of an aborted run that would
        // clash with the fixed IDs, and again in finally.
        string[] asRemove = {
            "DELETE FROM tdSalesOrderContractResults WHERE ContractID=55001", "DELETE FROM tdSalesOrderContractOrders WHERE ContractID=55001",
            "DELETE FROM tdSalesOrderContractTerms WHERE TermID=55001", "DELETE FROM tdSalesOrderContracts WHERE ContractID=55001",
            "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('Projects_CostCenterSalesOrders','Projects_CostObjectiveSalesOrders','Sales_ForceOpenItems')",
            "DELETE FROM tdOrderTextDefaults WHERE OrderType=4 AND HeaderText='55001'", "DELETE FROM tdOrderTexts WHERE TextID=55001",
            "DELETE FROM tdProjects WHERE ProjectID=55001", "DELETE FROM tdProductCustomerPrices WHERE CustomerID=55001",
            "DELETE FROM tdProductCustomers WHERE CustomerID=55001", "DELETE FROM tdProducts WHERE ProductID=55011",
            "DELETE FROM tdCentralTransactors WHERE TransactorID=55002", "DELETE FROM tdCustomers WHERE CustomerID IN (55001,55002)",
            "DELETE FROM tdCustomerGroups WHERE CustomerGroupName='K55'", "DELETE FROM tdAddresses WHERE AddressID IN (55001,55002)" };
        // Orders of both customers go first, since their rows refer to the customers that asRemove
        // deletes.
        mRemoveOrders(oClientInfo, "55001,55002");
        gExecute(oClientInfo, asRemove);
        try
        {
            // Customer 55001 names central transactor 55002, whose customer 55002 has
            // TakeOpenItems -1. Project 55001 carries cost center 5501 and objective 5502. Order
            // type 4 gets the header text 55001 by default. The properties with '3' select order
            // and positions for costs.
            gExecute(oClientInfo,
                "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (55001, 'Kunde 55', 'DE', 'K55'), (55002, 'Zentrale 55', 'DE', 'Z55')",
                "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, PriceType, Taxation, PaymentConditions, CentralTransactor) VALUES " +
                    "(55001, 55001, 'K-55001', 'EUR', 0, 1, 9470, 55002), (55002, 55002, 'K-55002', 'EUR', 0, 1, 9470, 0)",
                "INSERT INTO tdCentralTransactors (TransactorID, TransactorCustomerID, TransactorName, TakeOpenItems) VALUES (55002, 55002, 'Zentrale 55', -1)",
                "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductGroup, ProductType) VALUES (55011, 'P-55011', 'Ware 55', 'Stk', 'Stk', 1, 'Waren', 1)",
                "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (55001, 55011, 2, 'EUR')",
                "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (55001, 55011, 1, 10)",
                "INSERT INTO tdProjects (ProjectID, ProjectNumber, Matchcode, CustomerID, CostCenter, CostObjective) VALUES (55001, 'PR-55001', 'Projekt 55', 55001, 5501, 5502)",
                "INSERT INTO tdOrderTexts (TextID, TextDesc, TextContent) VALUES (55001, 'Kopf 55', 'Kopftext 55')",
                "INSERT INTO tdOrderTextDefaults (OrderType, IsSales, DivisionNr, HeaderText) VALUES (4, -1, 0, '55001')",
                "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES " +
                    "('Projects_CostCenterSalesOrders', 0, 0, '3'), ('Projects_CostObjectiveSalesOrders', 0, 0, '3'), ('Sales_ForceOpenItems', 0, 0, '-1')");
            // The saved template order becomes the contract's source order. The message text is
            // appended to the assertion to show why a save failed.
            SalesOrder oTemplate = goOrder(oClientInfo, 55001, 55011, 3);
            int lTemplateID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oTemplate, true);
            Assert.True(lTemplateID > 0, oClientInfo.oErrors.sErrText() + oTemplate.oMember.get_sProp("Message", ""));
            var oParams = new QueryParams("OrderID", lTemplateID);
            // The contract starts on the first day of the current month, so the run up to the
            // month's last day is due.
            oParams.AddParam("StartDate", new System.DateTime(System.DateTime.Today.Year, System.DateTime.Today.Month, 1));
            // The project is set by a direct update after the save. The customer joins group K55,
            // which the process selects through TypesValues. The term is monthly, and the contract
            // order ties contract 55001 to term 55001 with order type 4.
            gExecute(oClientInfo, "UPDATE tdSalesOrders SET ProjectID=55001 WHERE OrderID=" + lTemplateID,
                "INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupTree) VALUES ('K55', '0055.')",
                "UPDATE tdCustomers SET CustomerGroup='K55' WHERE CustomerID=55001",
                "INSERT INTO tdSalesOrderContractTerms (TermID, TermDesc, IntervallValue, IntervallType, StandardIntervall, SplitOrders) VALUES (55001, 'monatlich', 1, 2, -1, 0)",
                "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType) VALUES (55001, 55001, 55001, 4)");
            // glDBExecutePQ binds @OrderID and @StartDate from oParams, so the date needs no SQL
            // literal format.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, ContractTypeName, CustomerID, OrderID, PositionType, StartDate) " +
                "VALUES (55001, 'V-55001', 'K55', 55001, @OrderID, 2, @StartDate)", oParams);
            // A leftover SalesContractsCreate lock from an interrupted run is removed so the
            // process can start.
            gExecute(oClientInfo, "DELETE FROM tsClientSysLocks WHERE LockName='SalesContractsCreate'");

            // For a day in March: the first of March plus one month is the first of April, minus
            // one day gives the 31st of March, formatted as yyyy-MM-dd.
            string sToDate = new System.DateTime(System.DateTime.Today.Year, System.DateTime.Today.Month, 1).AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd");
            int lCount = 0;
            // lCount receives the number of items to process; exactly one contract is expected.
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "SalesContracts", "<Params><txtToDate>" + sToDate +
                "</txtToDate><cboDeliveryDateType>1</cboDeliveryDateType><TypesValues>K55</TypesValues></Params>", ref lCount), oClientInfo.oErrors.sErrText());
            Assert.Equal(1, lCount);
            bool bEnd = false;
            int lItem = 0;
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "SalesContracts", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "SalesContracts", false));

            // The result row with a nonzero OrderID is the created invoice. When there is none,
            // the row's ErrorText becomes the failure message.
            int lInvoiceID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderContractResults", "ContractID=55001 AND OrderID<>0");
            Assert.True(lInvoiceID > 0, DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdSalesOrderContractResults", "ContractID=55001"));
            Assert.Equal(5501, DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdSalesOrders", "OrderID=" + lInvoiceID));
            Assert.Equal(5502, DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdSalesOrderPos", "OrderID=" + lInvoiceID + " AND ProductID=55011"));
            Assert.Equal("Kopftext 55", DataMethods.gsGetDBValue(oClientInfo, "HeaderText", "tdSalesOrders", "OrderID=" + lInvoiceID));
            Assert.Equal(55002, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "BookingID=" + lInvoiceID));
        }
        finally
        {
            // Cleanup runs even when an assertion failed, orders first and then the master data.
            mRemoveOrders(oClientInfo, "55001,55002");
            gExecute(oClientInfo, asRemove);
        }
    }

    // 144's order save: a position's variant keeps its quantity and base quantity
    // (tdSalesOrderPosVariants), as the CMS cart's order (029) hands the variant to it.
    [Fact]
    public void OrderSaveKeepsTheQuantityAndBaseQuantityOfAPositionsVariant()
    {
        var oClientInfo = goSession();
        // Only the product data is listed here; the order rows are deleted in finally by the saved
        // order ID.
        string[] asRemove = { "DELETE FROM tdProductVariants WHERE ProductID=55021", "DELETE FROM tdProductDimensions WHERE ProductID=55021",
            "DELETE FROM tdProducts WHERE ProductID=55021" };
        gExecute(oClientInfo, asRemove);
        int lOrderID = 0;
        try
        {
            gExecute(oClientInfo,
                "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductGroup, ProductType) VALUES (55021, 'P-55021', 'Shirt 55', 'Stk', 'Stk', 1, 'Waren', 1)",
                "INSERT INTO tdProductDimensions (ProductID, DimensionID, OrderIndex, ValueType) VALUES (55021, 1, 1, 0)",
                "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, MainVariantID, VariantWeight) VALUES (55022, 55021, 'rot 55', 0, 1.5)");
            // Customer 9470 is not created by this test and must exist in the database.
            SalesOrder oOrder = goOrder(oClientInfo, 9470, 55021, 2, out SalesOrderPos oPos);
            // The variant gets only a Quantity of 2; the test expects the save to also store a
            // BaseQuantity of 2.
            var oVar = new SalesOrderPosVar();
            oVar.oMember.set_Prop("VariantID", 55022);
            oVar.oMember.set_Prop("Quantity", 2m);
            oPos.Variants.Add(oVar, "", -1, -1);
            // The order is recalculated before the save, which is the same sequence the save is
            // expected to handle for a variant.
            Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
            lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
            string sWhere = "VariantID=55022 AND OrderPosID IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID=" + lOrderID + ")";
            Assert.Equal(2m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPosVariants", sWhere));
            Assert.Equal(2m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdSalesOrderPosVariants", sWhere));
        }
        finally
        {
            // The delete is guarded by lOrderID so nothing is removed by order ID when the save
            // failed. Variants go first because they are found through the positions.
            if (lOrderID > 0) gExecute(oClientInfo, "DELETE FROM tdSalesOrderPosVariants WHERE OrderPosID IN (SELECT OrderPosID FROM tdSalesOrderPos WHERE OrderID=" + lOrderID + ")",
                "DELETE FROM tdSalesOrderPos WHERE OrderID=" + lOrderID, "DELETE FROM tdSalesOrders WHERE OrderID=" + lOrderID);
            gExecute(oClientInfo, asRemove);
        }
    }

    // 144's order save checks the product's state: a state that locks orders refuses the order
    // with the state's lock text; a state without the lock lets it be saved.
    [Fact]
    public void OrderOfAProductWhoseStateLocksOrdersIsRefusedWithTheLockText()
    {
        var oClientInfo = goSession();
        string[] asRemove = { "DELETE FROM tdProducts WHERE ProductID IN (55031,55032)", "DELETE FROM tdProductStates WHERE StateID IN (55,56)" };
        gExecute(oClientInfo, asRemove);
        int lOrderID = 0;
        try
        {
            // State 55 locks sales orders and carries the lock text. State 56 has the lock off and
            // no text.
            gExecute(oClientInfo,
                "INSERT INTO tdProductStates (StateID, StateDesc, SalesOrderLock, SalesOrderLockDesc) VALUES (55, 'Auslauf 55', -1, 'Auslaufartikel 55'), (56, 'Neu 56', 0, NULL)",
                "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductGroup, ProductType, ProductState) VALUES " +
                    "(55031, 'P-55031', 'Auslaufware 55', 'Stk', 'Stk', 1, 'Waren', 1, 55), (55032, 'P-55032', 'Neuware 56', 'Stk', 'Stk', 1, 'Waren', 1, 56)");
            SalesOrder oLocked = goOrder(oClientInfo, 9470, 55031, 1);
            // A refused save returns 0 and leaves the reason in the order's Message property,
            // which must contain the state's lock text.
            Assert.Equal(0, SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oLocked, true));
            Assert.Contains("Auslaufartikel 55", oLocked.oMember.get_sProp("Message", ""));

            // The second order uses the same customer and setup as the first. Its success shows
            // the refusal depends on the product's state.
            SalesOrder oOrder = goOrder(oClientInfo, 9470, 55032, 1);
            lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        }
        finally
        {
            // Only a saved order has rows to delete; the refused order wrote none that this
            // cleanup expects.
            if (lOrderID > 0) gExecute(oClientInfo, "DELETE FROM tdSalesOrderPos WHERE OrderID=" + lOrderID, "DELETE FROM tdSalesOrders WHERE OrderID=" + lOrderID);
            gExecute(oClientInfo, asRemove);
        }
    }
}
