/*
 * Checks the sales, commission, history and contract report rows against hand-computed figures.
 * Each fact first builds its own sales data of 2036 and then runs named reports with dialog XML
 * through mrsRun. The column values it gets back are compared as strings, or as numbers rounded to
 * two places. mMakeSalesStat builds the statistics base, and mMakeSalesOrders adds documents on
 * top of it, so the facts that use documents call both in that order. Each fact's finally block
 * deletes what that fact inserted, then the documents, then the statistics, so a failed assertion
 * does not leave rows behind for the next run. Master rows inserted with ON CONFLICT DO NOTHING
 * (periods, groups, addresses, customers, products) are not deleted and are simply reused.
 */
using System.Linq;
using static TestSession;
using dorrador.BusinessTasks.Base.DataReorg;
using dorrador.Sys.Data;
using Xunit;

// Parts 132-136: the sales report rows of tsReportingPage run as the report viewer runs
// them (ReportRowsTests.mrsRun) with their dialogs' values, on data of the year 2036 made here
// (records 26050001 ff.), which is taken away again at the end.
public class ReportRowsSales132To136Tests
{
    /// <summary>
    /// Dialog values for a whole year given as periods: the codes run from 2036001 to 2036012, the
    /// same year*1000+month codes that mMakeSalesStat writes into tdPeriods as 2036000 + m.
    /// </summary>
    const string Period2036 = "<cboPeriodFrom>2036001</cboPeriodFrom><cboPeriodTo>2036012</cboPeriodTo><cboCurrency>EUR</cboCurrency>";
    /// <summary>
    /// Dialog values for the per-period reports of 2036, with the compare option at 0. Callers
    /// append the entity filter to this fragment.
    /// </summary>
    const string Year2036 = "<cboCompareValues>0</cboCompareValues><cboYear>2036</cboYear><cboCurrency>EUR</cboCurrency>";

    /// <summary>
    /// Only forwards to ReportRowsTests.mrsRun, so the facts here run each report the same way as
    /// the other report-row tests.
    /// </summary>
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);

    /// <summary>
    /// Walks the whole recordset from its first row and collects sField of every row whose
    /// sKeyField text equals sKey. If no row matches, the result is empty. Afterwards the cursor
    /// stands at EOF, so callers that read the recordset again must move back to the first row.
    /// </summary>
    static string[] masColumnWhere(Recordset rs, string sField, string sKeyField, string sKey)
    {
        var a = new System.Collections.Generic.List<string>();
        // The key is compared as a string, so period keys are passed as text such as "2036001".
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) if (rs[sKeyField].sValue == sKey) a.Add(rs[sField].sValue);
        return a.ToArray();
    }

    /// <summary>
    /// Reads the Value column of every row, for reports whose fractional results are checked as
    /// numbers rather than as formatted text.
    /// </summary>
    static decimal[] masValues(Recordset rs)
    {
        var a = new System.Collections.Generic.List<decimal>();
        // Rounding to two places lets a daily share such as 100 × 12 / 365 = 3.2877 compare equal
        // to 3.29.
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(System.Math.Round(rs["Value"].cValue, 2));
        return a.ToArray();
    }

    /// <summary>
    /// Runs the SQL statements one by one. The first statement that returns a negative result fails
    /// the assertion, so the later statements are not run.
    /// </summary>
    static void mExecute(ClientInfo oClientInfo, params string[] asSql)
    {
        // The failure message joins the SQL with the client's error text, which shows which
        // statement failed and why.
        foreach (string sSql in asSql) Assert.True(DataMethods2.glDBExecute(oClientInfo, sSql) >= 0, sSql + oClientInfo.oErrors.sErrText());
    }

    // Sales statistics of 2036: customers A (group KG2605A) and B (KG2605B), products 1 and 2 of
    // group PG2605 (1 in catalog KAT2605, sold in the variants green 2 and yellow 3), a set part
    // (CombinationsMark 2) that only the split-sets option counts for the products; the totals are
    // built by 016's reorganisation.
    static void mMakeSalesStat(ClientInfo oClientInfo)
    {
        // Clears any leftovers of an earlier failed run first, because several inserts below have
        // no ON CONFLICT clause and would collide with old rows in the same ID ranges.
        mRemoveSalesStat(oClientInfo);
        // The detail rows are chosen so the totals can be traced by hand. Customer A bought 5 of
        // product 1 for 50 in January and 1 of product 2 for 40 in March. Customer B bought 2 of
        // product 2 for 80 in January. B also has a row of 10 pieces of product 1 in March with
        // CombinationsMark 2 and no turnover. Order position 26050101, A's January purchase, is
        // split into variants in the ratio 2 : 3.
        mExecute(oClientInfo,
            "INSERT INTO tdPeriods (Period, PeriodDesc, StartDate, EndDate) SELECT 2036000 + m, 'Periode ' || m, make_date(2036, m, 1)," +
            " make_date(2036, m, 1) + interval '1 month' - interval '1 day' FROM generate_series(1, 12) m ON CONFLICT DO NOTHING",
            "INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupTree, CustomerGroupDesc) VALUES ('KG2605A', '2605A', 'Kunden 2605 A'), ('KG2605B', '2605B', 'Kunden 2605 B') ON CONFLICT DO NOTHING",
            "INSERT INTO tdProductGroups (ProductGroupName, ProductGroupTree, ProductGroupDesc) VALUES ('PG2605', '2605', 'Gruppe 2605') ON CONFLICT DO NOTHING",
            "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, City) VALUES (26050001, 'Kunde 2605 A', 'Kunde A GmbH', 'Lübeck'), (26050002, 'Kunde 2605 B', 'Kunde B KG', 'Rostock') ON CONFLICT DO NOTHING",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, CustomerGroup) VALUES (26050001, 'K-2605-1', 26050001, 'KG2605A'), (26050002, 'K-2605-2', 26050002, 'KG2605B') ON CONFLICT DO NOTHING",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, ProductGroup, BaseUnit) VALUES (26050011, 'P-2605-1', 'Lampe', 'Lampe', 'PG2605', 'Stk'), (26050012, 'P-2605-2', 'Schirm', 'Schirm', 'PG2605', 'Stk') ON CONFLICT DO NOTHING",
            "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc) VALUES (26050021, 26050011, 'grün'), (26050022, 26050011, 'gelb') ON CONFLICT DO NOTHING",
            "INSERT INTO tdSalesOrderPosVariants (OrderPosID, VariantID, Quantity) VALUES (26050101, 26050021, 2), (26050101, 26050022, 3)",
            "INSERT INTO tdProductCatalogs (CatalogID, CatalogName, CatalogDesc, CatalogTree) VALUES (26050031, 'KAT2605', 'Katalog 2605', '2605.') ON CONFLICT DO NOTHING",
            "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID) VALUES (26050031, 26050011)",
            "INSERT INTO tdBudgetSalesProductGroups (ProductGroup, SalesPeriod, TurnoverBudget, QuantityBudget, RevenueBudget) VALUES ('PG2605', 2036001, 100, 10, 25)",
            "INSERT INTO tdStatSalesDetail (StatID, OrderPosID, SalesDate, SalesPeriod, CustomerID, ProductID, CombinationsMark, Quantity, Turnover, Revenue) VALUES " +
            "(26050001, 26050101, '2036-01-10', 2036001, 26050001, 26050011, 0, 5, 50, 20), (26050002, 26050102, '2036-01-20', 2036001, 26050002, 26050012, 0, 2, 80, 10), " +
            "(26050003, 26050103, '2036-03-05', 2036003, 26050001, 26050012, 0, 1, 40, 5), (26050004, 26050104, '2036-03-06', 2036003, 26050002, 26050011, 2, 10, 0, 0)");
        // Builds the statistics totals from period 2036001 onward out of the detail rows just
        // inserted. The period reports read these totals, so they would show nothing without this
        // step.
        Assert.True(ReorgStat.gbReorgSalesStat(oClientInfo, 2036001, true, true, true), oClientInfo.oErrors.sErrText());
    }

    /// <summary>
    /// Deletes the detail, variant, catalog-link and budget rows of this data set, then reruns the
    /// reorganisation so the totals drop the figures again. Addresses, customers, products and
    /// groups stay in place.
    /// </summary>
    static void mRemoveSalesStat(ClientInfo oClientInfo)
    {
        mExecute(oClientInfo, "DELETE FROM tdStatSalesDetail WHERE StatID BETWEEN 26050001 AND 26050099",
            "DELETE FROM tdSalesOrderPosVariants WHERE OrderPosID BETWEEN 26050101 AND 26050199",
            "DELETE FROM tdProductCatalogProducts WHERE CatalogID = 26050031", "DELETE FROM tdBudgetSalesProductGroups WHERE ProductGroup = 'PG2605'");
        // Same reorganisation as in mMakeSalesStat but with its first flag false. It runs after
        // the deletes so the totals are rebuilt from the remaining detail rows.
        Assert.True(ReorgStat.gbReorgSalesStat(oClientInfo, 2036001, false, true, false), oClientInfo.oErrors.sErrText());
    }

    // 136: the period reports of a customer group, a customer, a product group, a product and the
    // division; the product group compared with its budget; the product totals with the set parts.
    [Fact]
    public void SalesStatisticsPerPeriodAndAgainstTheBudget()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        try
        {
            // Customer group KG2605A holds only customer A, so period 2036001 shows A's 50 and
            // period 2036003 shows A's 40.
            var rs = mrsRun(oClientInfo, "TurnoverCustGrPer", Year2036 + "<cboCustomerGroup>KG2605A</cboCustomerGroup>");
            Assert.Equal(new[] { "50" }, masColumnWhere(rs, "SumTurnover", "Period", "2036001"));
            Assert.Equal(new[] { "40" }, masColumnWhere(rs, "SumTurnover", "Period", "2036003"));
            // Customer B on its own: January has 80 of product 2.
            rs = mrsRun(oClientInfo, "TurnoverCustPer", Year2036 + "<txtCustomer>26050002</txtCustomer>");
            Assert.Equal(new[] { "80" }, masColumnWhere(rs, "SumTurnover", "Period", "2036001"));
            // In March B has only the set-part row, which carries no turnover. Its 10 pieces still
            // count as quantity in the per-customer report.
            Assert.Equal(new[] { "10" }, masColumnWhere(rs, "SumQuantity", "Period", "2036003"));
            // Product group PG2605 in January has 50 + 80 = 130.
            rs = mrsRun(oClientInfo, "TurnoverProdGrPer", Year2036 + "<cboProductGroup>PG2605</cboProductGroup>");
            Assert.Equal(new[] { "130" }, masColumnWhere(rs, "SumTurnover", "Period", "2036001"));
            // In March only A's single piece of product 2 counts. The 10 set pieces are left out
            // of the product-group quantity, unlike in the customer report above.
            Assert.Equal(new[] { "1" }, masColumnWhere(rs, "SumQuantity", "Period", "2036003"));
            // Without a product group every group counts.
            Assert.Equal(new[] { "130" }, masColumnWhere(mrsRun(oClientInfo, "TurnoverProdGrPer", Year2036), "SumTurnover", "Period", "2036001"));
            // Product 1 in January is A's 5 pieces.
            rs = mrsRun(oClientInfo, "TurnoverProdPer", Year2036 + "<txtProduct>26050011</txtProduct>");
            Assert.Equal(new[] { "5" }, masColumnWhere(rs, "SumQuantity", "Period", "2036001"));
            // In March product 1 has only the set-part row. The report gives that period's
            // quantity as an empty text rather than 10.
            Assert.Equal(new[] { "" }, masColumnWhere(rs, "SumQuantity", "Period", "2036003"));
            // Division 1 in March has A's 40, so the detail rows are counted under division 1.
            rs = mrsRun(oClientInfo, "TurnoverDivPer", Year2036 + "<txtDivision>1</txtDivision>");
            Assert.Equal(new[] { "40" }, masColumnWhere(rs, "SumTurnover", "Period", "2036003"));
            // Year totals of the product groups compared with the budget (compare value 2) over
            // the same period range.
            rs = mrsRun(oClientInfo, "TurnoverProdGr", Period2036 + "<cboCompareValues>2</cboCompareValues><cboCompareMode>1</cboCompareMode>" +
                "<cboComparePeriodFrom>2036001</cboComparePeriodFrom><cboComparePeriodTo>2036012</cboComparePeriodTo><cboOrder>p.ProductGroupName</cboOrder>");
            // 50 + 80 + 40 = 170 for the whole year. The set row adds no turnover.
            Assert.Equal(new[] { "170" }, masColumnWhere(rs, "SumTurnover", "ProductGroupName", "PG2605"));
            // The only budget row is the 100 inserted for PG2605 in January.
            Assert.Equal(new[] { "100" }, masColumnWhere(rs, "SumTurnoverBudget", "ProductGroupName", "PG2605"));
            // The compare range is the same year, so the compare turnover repeats the 170.
            Assert.Equal(new[] { "170" }, masColumnWhere(rs, "CompTurnover", "ProductGroupName", "PG2605"));
            const string sProducts = "<cboCompareValues>0</cboCompareValues>" + Period2036 + "<cboProductGroup>PG2605</cboProductGroup><cboOrder>p.ProductNumber</cboOrder>";
            // Ordered by product number: product 1 has 5 pieces and product 2 has 2 + 1 = 3. The
            // set part is not counted.
            Assert.Equal(new[] { "5", "3" }, gasColumn(mrsRun(oClientInfo, "TurnoverProducts", sProducts), "SumQuantity"));
            // With the split-sets option, product 1 also counts the 10 set pieces: 5 + 10 = 15.
            Assert.Equal(new[] { "15", "3" }, gasColumn(mrsRun(oClientInfo, "TurnoverProducts", sProducts + "<chkSplitSets>1</chkSplitSets>"), "SumQuantity"));
            // One row per sales day in date order: 10 January, 20 January and 5 March. The set row
            // of 6 March has no turnover and gives no row.
            rs = mrsRun(oClientInfo, "TurnoverDays", "<cboCompareValues>0</cboCompareValues><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo><cboCurrency>EUR</cboCurrency><cboOrder>0</cboOrder>");
            Assert.Equal(new[] { "50", "80", "40" }, gasColumn(rs, "DayValue"));
            // SumYear is a running total: 50, 50 + 80 = 130, 130 + 40 = 170.
            Assert.Equal(new[] { "50", "130", "170" }, gasColumn(rs, "SumYear"));
        }
        finally { mRemoveSalesStat(oClientInfo); }
    }

    // 136: customers with their products and product groups, products and product groups with
    // their customers and customer groups, a catalog's customers, and the variants sold.
    [Fact]
    public void SalesStatisticsOfCustomersProductsCatalogsAndVariants()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        try
        {
            // Customers of group KG2605A over the year: only K-2605-1.
            var rs = mrsRun(oClientInfo, "TurnoverCustomers", "<cboCompareValues>0</cboCompareValues>" + Period2036 + "<cboCustomerGroup>KG2605A</cboCustomerGroup><cboOrder>CustomerNumber</cboOrder>");
            Assert.Equal(new[] { "K-2605-1" }, gasColumn(rs, "CustomerNumber"));
            // Customer A's year turnover is 50 + 40 = 90.
            Assert.Equal(new[] { "90" }, gasColumn(rs, "SumTurnover"));
            rs = mrsRun(oClientInfo, "TurnoverDetailCustProd", "<txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo><cboCurrency>EUR</cboCurrency>" +
                "<cboCustomerGroup>KG2605A</cboCustomerGroup><cboOrder>CustomerNumber</cboOrder>");
            // Customer A's products in product-number order, with 50 for the lamp and 40 for the
            // shade.
            Assert.Equal(new[] { "P-2605-1", "P-2605-2" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "50", "40" }, gasColumn(rs, "SumTurnover"));
            const string sCustomerA = Period2036 + "<txtCustomer>26050001</txtCustomer>";
            // EntityProducts gives the product IDs themselves, ordered by the lowest product
            // number.
            Assert.Equal(new[] { "26050011", "26050012" }, gasColumn(mrsRun(oClientInfo, "TurnoverCustProd", sCustomerA + "<cboOrder>MIN(ProductNumber)</cboOrder>"), "EntityProducts"));
            // The per-period sum view with the turnover column lists the same two products for
            // customer A.
            rs = mrsRun(oClientInfo, "TurnoverCustProdSum", sCustomerA + "<cboPeriodSum>1</cboPeriodSum><chkShowTurnoverCol>1</chkShowTurnoverCol>");
            Assert.Equal(new[] { "P-2605-1", "P-2605-2" }, gasColumn(rs, "ProductNumber"));
            // Both of A's products are in PG2605, so the group row carries all 90.
            Assert.Equal(new[] { "90" }, gasColumn(mrsRun(oClientInfo, "TurnoverCustProdGr", sCustomerA), "SumTurnover"));
            // The variants of A's lamp position come from tdSalesOrderPosVariants in the ratio
            // green 2 : yellow 3.
            rs = mrsRun(oClientInfo, "TurnoverCustProdVariants", sCustomerA + "<cboOrder>p.ProductNumber, v1.VariantDesc</cboOrder>");
            // Ordered by product number and then variant text: yellow comes before green, and
            // product 2 follows with no variant (empty text).
            Assert.Equal(new[] { "gelb", "grün", "" }, gasColumn(rs, "VariantDesc"));
            // The 50 of the lamp is split 2 : 3 into 20 for green and 30 for yellow. The shade
            // keeps its 40.
            Assert.Equal(new[] { "30", "20", "40" }, gasColumn(rs, "SumTurnover"));
            const string sGroupA = Period2036 + "<cboCustomerGroup>KG2605A</cboCustomerGroup>";
            // Products bought by group KG2605A: 50 for the lamp and 40 for the shade.
            Assert.Equal(new[] { "50", "40" }, gasColumn(mrsRun(oClientInfo, "TurnoverCustGrProd", sGroupA), "SumTurnover"));
            Assert.Equal(new[] { "90" }, gasColumn(mrsRun(oClientInfo, "TurnoverCustGrProdGr", sGroupA), "SumTurnover"));
            const string sProduct2 = Period2036 + "<txtProduct>26050012</txtProduct>";
            // Product 2 was bought by both customers, listed by customer ID.
            Assert.Equal(new[] { "26050001", "26050002" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdCust", sProduct2), "EntityCustomers"));
            // Product 2 per customer group: 40 for KG2605A (customer A) and 80 for KG2605B
            // (customer B).
            Assert.Equal(new[] { "40", "80" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdCustGr", sProduct2), "SumTurnover"));
            const string sGroup = Period2036 + "<cboProductGroup>PG2605</cboProductGroup>";
            // Product group PG2605 per customer: A has 50 + 40 = 90 and B has 80. B's set row adds
            // nothing to turnover.
            Assert.Equal(new[] { "90", "80" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdGrCust", sGroup), "SumTurnover"));
            Assert.Equal(new[] { "KG2605A", "KG2605B" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdGrCustGr", sGroup), "CustomerGroup"));
            const string sCatalog = Period2036 + "<txtProductCatalog>26050031</txtProductCatalog>";
            // Catalog KAT2605 links only product 1. Only A bought it with turnover, so B's set row
            // does not make B a catalog customer.
            Assert.Equal(new[] { "26050001" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdCatCust", sCatalog), "EntityCustomers"));
            // The catalog's one customer group has A's 50 for the lamp.
            Assert.Equal(new[] { "50" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdCatCustGr", sCatalog), "SumTurnover"));
            const string sProduct1 = Period2036 + "<txtProduct>26050011</txtProduct>";
            // Only customer A has variant rows for product 1, so only K-2605-1 appears.
            Assert.Equal(new[] { "K-2605-1" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdVariantCust", sProduct1), "CustomerNumber"));
            Assert.Equal(new[] { "KG2605A" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdVariantCustGr", sProduct1), "CustomerGroup"));
            // The variant period report books the lamp's 50 to period 2036001.
            Assert.Equal(new[] { "50" }, masColumnWhere(mrsRun(oClientInfo, "TurnoverProdVariantPer", Year2036 + "<txtProduct>26050011</txtProduct>"), "Turnover", "Period", "2036001"));
            // Variant totals of the lamp over the year.
            rs = mrsRun(oClientInfo, "TurnoverPeriodProdVariants", Year2036 + "<txtProduct>26050011</txtProduct>");
            Assert.Equal(new[] { "gelb", "grün" }, gasColumn(rs, "VariantDesc"));
            // Revenue is split 2 : 3 the same way as turnover: A's 20 becomes 8 for green and 12
            // for yellow.
            Assert.Equal(new[] { "12", "8" }, gasColumn(rs, "Revenue"));
        }
        finally { mRemoveSalesStat(oClientInfo); }
    }

    // 136: the variants without a chosen sort, all product groups when none is chosen,
    // a variant's compare value from the year before, and the day report's plan values in a currency.
    [Fact]
    public void SalesStatisticsDefaultsAndComparisons()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        // These rows are inserted only in the middle of the fact. Their deletes are kept here and
        // run without asserts in finally, so cleanup also works when the fact stops before the
        // inserts.
        string[] asCleanUp = { "DELETE FROM tdCurrencyRates WHERE CurrUnit='T104'", "DELETE FROM tdCurrencies WHERE CurrUnit='T104'",
            "DELETE FROM tdBudgetSalesDivisions WHERE SalesPeriod=2036001" };
        try
        {
            // With no sort option the variant report still returns rows. The lamp appears once per
            // variant, followed by the shade.
            Assert.Equal(new[] { "P-2605-1", "P-2605-1", "P-2605-2" }, gasColumn(mrsRun(oClientInfo, "TurnoverCustProdVariants", Period2036 + "<txtCustomer>26050001</txtCustomer>"), "ProductNumber"));
            // With no product group chosen, every customer group that bought something in any
            // group is listed.
            Assert.Equal(new[] { "KG2605A", "KG2605B" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdGrCustGr", Period2036), "CustomerGroup"));
            // Same without a product group: 90 for customer A and 80 for customer B.
            Assert.Equal(new[] { "90", "80" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdGrCust", Period2036), "SumTurnover"));
            // Adds a lamp sale of 2035 with turnover 25 and the same 2 : 3 variant split, as a
            // year-before value for the compare below.
            mExecute(oClientInfo, "INSERT INTO tdStatSalesDetail (StatID, OrderPosID, SalesDate, SalesPeriod, CustomerID, ProductID, CombinationsMark, Quantity, Turnover, Revenue) VALUES " +
                "(26050005, 26050105, '2035-01-10', 2035001, 26050001, 26050011, 0, 5, 25, 10)",
                "INSERT INTO tdSalesOrderPosVariants (OrderPosID, VariantID, Quantity) VALUES (26050105, 26050021, 2), (26050105, 26050022, 3)");
            // Compare value 1 puts the year before next to 2036 for each variant.
            var rs = mrsRun(oClientInfo, "TurnoverPeriodProdVariants", "<cboCompareValues>1</cboCompareValues><cboYear>2036</cboYear><cboCurrency>EUR</cboCurrency><txtProduct>26050011</txtProduct>");
            Assert.Equal(new[] { "gelb", "grün" }, gasColumn(rs, "VariantDesc"));
            // 25 split 2 : 3 gives 10 for green and 15 for yellow, shown in the row order yellow,
            // green.
            Assert.Equal(new[] { "15", "10" }, gasColumn(rs, "SumTurnoverCompare"));
            // A currency with rate 0.5 in the client's current period, and a division budget of
            // 100 for January. Both are keyed by the session's own period and division number so
            // the day report finds them.
            mExecute(oClientInfo, "INSERT INTO tdCurrencies (CurrUnit, CurrDecimals) VALUES ('T104', 2)",
                "INSERT INTO tdCurrencyRates (CurrUnit, FinancialPeriod, CurrRate) VALUES ('T104', " + oClientInfo.oClientProperties.lCurrentPeriod + ", 0.5)",
                "INSERT INTO tdBudgetSalesDivisions (DivisionNr, SalesPeriod, TurnoverBudget) VALUES (" + oClientInfo.oClientProperties.lDivisionNr + ", 2036001, 100)");
            // The same day report as in the first fact, now with plan values (compare value 2,
            // mode 0) and converted into T104.
            rs = mrsRun(oClientInfo, "TurnoverDays", "<cboCompareValues>2</cboCompareValues><cboCompareMode>0</cboCompareMode><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo><cboCurrency>T104</cboCurrency><cboOrder>0</cboOrder>");
            // Each day's amount is divided by the rate 0.5: 50 → 100, 80 → 160 and 40 → 80.
            Assert.Equal(new[] { "100", "160", "80" }, gasColumn(rs, "DayValue"));
            // The January budget of 100 becomes 200 in T104 and is shown on both January days.
            // March has no budget, so its value is empty.
            Assert.Equal(new[] { "200", "200", "" }, gasColumn(rs, "PeriodCompare"));
        }
        finally { foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s); mRemoveSalesStat(oClientInfo); }
    }

    // 132 sales basics: the ABC classes of customers, products and suppliers with their turnover,
    // the group discounts of customers, a discount matrix by product and by customer price group,
    // a price list's prices and the lists themselves (action list, inactive, decimals as the
    // currency), and the commission rates of a commission group.
    [Fact]
    public void SalesBasicsListABCClassesDiscountsPricesAndCommissions()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        try
        {
            // ABC classes A and B for the two customers and A for both products. Also inserted:
            // supplier purchase totals in February, a price list with an inactive action list,
            // group discounts, commission rates for group KG2605A and for '*', and a discount
            // matrix with a '*', a PGK2605 and a quantity-10 row.
            mExecute(oClientInfo,
                "UPDATE tdCustomers SET ABCCategory = CASE CustomerID WHEN 26050001 THEN 'A' ELSE 'B' END WHERE CustomerID IN (26050001, 26050002)",
                "UPDATE tdProducts SET ABCCategory = 'A' WHERE ProductID IN (26050011, 26050012)",
                "INSERT INTO tdStatPurchaseSuppliers (SupplierID, PurchasePeriod, Quantity, Turnover) VALUES (2600001, 2036002, 1, 15), (2600002, 2036002, 1, 25)",
                "INSERT INTO tdPriceLists (PriceListID, PriceListDesc, PriceListType, CurrUnit, PriceDecimals, PriceType, ActionPriceList, Inactive) VALUES " +
                "(26050051, 'Preise 2605', 0, 'EUR', 2, 0, 26050052, 0), (26050052, 'Aktion 2605', 1, 'EUR', -1, -1, 0, -1)",
                "INSERT INTO tdPriceListProducts (PriceID, PriceListID, ProductID, VariantID, Quantity, Price) VALUES " +
                "(26050051, 26050051, 26050011, 0, 0, 12.5), (26050052, 26050051, 26050012, 0, 0, 40), (26050053, 26050051, 26050012, 0, 10, 36)",
                "INSERT INTO tdProductGroupCustomers (CustomerID, ProductGroup, Discount, PriceListID) VALUES (26050001, 'PG2605', 5, 26050051), (26050002, 'PG2605', 7.5, 0)",
                "INSERT INTO tdCommissions (CommissionGroup, CustomerGroup, ProductGroup, CommissionRate) VALUES ('PROV2605', 'KG2605A', 'PG2605', 3), ('PROV2605', '*', 'PG2605', 2)",
                "INSERT INTO tdDiscountMatrixMain (MainMatrixID, MainMatrixDesc) VALUES (26050041, 'Rabattmatrix 2605')",
                "INSERT INTO tdDiscountMatrix (MatrixID, MainMatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Discount) VALUES " +
                "(26050041, 26050041, 'PGP2605', '*', 0, 2), (26050042, 26050041, 'PGP2605', 'PGK2605', 0, 4), (26050043, 26050041, 'PGP2605', 'PGK2605', 10, 6)",
                "INSERT INTO tdPriceGroupsCustomers (PriceGroupName, PriceGroupDesc) VALUES ('PGK2605', 'Kundenpreisgruppe 2605') ON CONFLICT DO NOTHING");
            // Customers in the number range K-2605-1 to K-2605-2. RptGroupValue carries each
            // customer's ABC class.
            var rs = mrsRun(oClientInfo, "ABCCustomers", Period2036 + "<txtCustomerFromExt>K-2605-1</txtCustomerFromExt><txtCustomerToExt>K-2605-2</txtCustomerToExt><cboOrder>c.CustomerNumber</cboOrder>");
            Assert.Equal(new[] { "A", "B" }, gasColumn(rs, "RptGroupValue"));
            // The year turnovers match the statistics: 50 + 40 = 90 for A and 80 for B.
            Assert.Equal(new[] { "90", "80" }, gasColumn(rs, "SumTurnover"));
            rs = mrsRun(oClientInfo, "ABCProducts", Period2036 + "<txtProductFromExt>P-2605-1</txtProductFromExt><txtProductToExt>P-2605-2</txtProductToExt><cboOrder>p.ProductNumber</cboOrder>");
            // Turnover per product: 50 for the lamp and 80 + 40 = 120 for the shade.
            Assert.Equal(new[] { "50", "120" }, gasColumn(rs, "SumTurnover"));
            // Suppliers in the number range 26001 to 26002, ordered by supplier number. Their
            // turnovers are the purchase totals inserted above.
            rs = mrsRun(oClientInfo, "ABCSuppliers", Period2036 + "<txtSupplierFromExt>26001</txtSupplierFromExt><txtSupplierToExt>26002</txtSupplierToExt><cboOrder>su.SupplierNumber</cboOrder>");
            Assert.Equal(new[] { "15", "25" }, gasColumn(rs, "SumTurnover"));
            rs = mrsRun(oClientInfo, "CustomerProductDiscGrp", "<cboInActive>0</cboInActive><txtCustomerFromExt>K-2605-1</txtCustomerFromExt><txtCustomerToExt>K-2605-2</txtCustomerToExt>");
            // Discounts are returned as formatted text with a decimal comma, so 7.5 reads "7,5".
            Assert.Equal(new[] { "5", "7,5" }, gasColumn(rs, "Discount"));
            // Customer A's group discount points to price list 26050051. B's price list ID is 0,
            // which gives an empty description.
            Assert.Equal(new[] { "Preise 2605", "" }, gasColumn(rs, "PriceListDesc"));
            rs = mrsRun(oClientInfo, "DiscountMatrix", "<cboViewBy>0</cboViewBy><cboMainMatrixID>26050041</cboMainMatrixID>");
            // The '*' customer price group is shown as "Standard". The quantity-10 row of PGK2605
            // repeats the group, and that row shows the group as empty text.
            Assert.Equal(new[] { "Standard", "PGK2605", "" }, gasColumn(rs, "PriceGroup"));
            Assert.Equal(new[] { "2", "4", "6" }, gasColumn(rs, "Discount"));
            // View 1 lists the scales of a single customer price group: PGK2605 has quantity 0 and
            // quantity 10.
            rs = mrsRun(oClientInfo, "DiscountMatrix", "<cboViewBy>1</cboViewBy><cboMainMatrixID>26050041</cboMainMatrixID><cboPriceGroupCustomers>PGK2605</cboPriceGroupCustomers>");
            Assert.Equal(new[] { "0", "10" }, gasColumn(rs, "Quantity"));
            // One row per price entry: the lamp once and the shade twice (scales 0 and 10).
            rs = mrsRun(oClientInfo, "PriceLists", "<cboOrder>p.ProductNumber</cboOrder><txtPriceList>26050051</txtPriceList>");
            Assert.Equal(new[] { "P-2605-1", "P-2605-2", "P-2605-2" }, gasColumn(rs, "ProductNumber"));
            // The report orders by product only: the two scale prices of P-2605-2 come in either order.
            Assert.Equal(new[] { "12,50", "36,00", "40,00" }, gasColumn(rs, "Price").OrderBy(s => s));
            // Price list overview. The rows are picked by their list ID in EntityPriceLists.
            rs = mrsRun(oClientInfo, "PriceListsList", "<cboOrder>$1.PriceListDesc</cboOrder><cboCurrency>EUR</cboCurrency>");
            // List 26050051 names its action list 26050052 by that list's description.
            Assert.Equal(new[] { "Aktion 2605" }, masColumnWhere(rs, "ActionPriceList", "EntityPriceLists", "26050051"));
            // The inactive flag of list 26050052 is shown in the type column as "Inaktiv".
            Assert.Equal(new[] { "Inaktiv" }, masColumnWhere(rs, "PriceListType", "EntityPriceLists", "26050052"));
            // PriceDecimals -1 is shown as "Wie Währung" instead of a number.
            Assert.Equal(new[] { "Wie Währung" }, masColumnWhere(rs, "PriceDecimals", "EntityPriceLists", "26050052"));
            // Commission rates of group PROV2605: the '*' customer group is shown as "Standard"
            // and comes before group KG2605A.
            rs = mrsRun(oClientInfo, "SalesBasicsCommissions", "<cboViewBy>0</cboViewBy><cboOrderBy>0</cboOrderBy><cboCommissionGroup>PROV2605</cboCommissionGroup>");
            Assert.Equal(new[] { "Standard", "Kunden 2605 A" }, gasColumn(rs, "CustomerGroupDesc"));
            Assert.Equal(new[] { "2", "3" }, gasColumn(rs, "CommissionRate"));
        }
        finally
        {
            // Deletes only what this fact added. The customers' ABC categories are left as they
            // are.
            mExecute(oClientInfo, "DELETE FROM tdStatPurchaseSuppliers WHERE PurchasePeriod = 2036002", "DELETE FROM tdProductGroupCustomers WHERE CustomerID IN (26050001, 26050002)",
                "DELETE FROM tdPriceListProducts WHERE PriceListID IN (26050051, 26050052)", "DELETE FROM tdPriceLists WHERE PriceListID IN (26050051, 26050052)",
                "DELETE FROM tdCommissions WHERE CommissionGroup = 'PROV2605'", "DELETE FROM tdDiscountMatrix WHERE MainMatrixID = 26050041",
                "DELETE FROM tdDiscountMatrixMain WHERE MainMatrixID = 26050041");
            mRemoveSalesStat(oClientInfo);
        }
    }

    // The commission rates with no sort option chosen (the ORDER BY ended in a comma).
    [Fact]
    public void SalesBasicsCommissionsWithoutASortOption()
    {
        var oClientInfo = goSession();
        // The delete first removes a PROV104 row left by an earlier failed run, so the result
        // below has exactly one row.
        mExecute(oClientInfo, "DELETE FROM tdCommissions WHERE CommissionGroup = 'PROV104'",
            "INSERT INTO tdCommissions (CommissionGroup, CustomerGroup, ProductGroup, CommissionRate) VALUES ('PROV104', '*', 'PG2605', 2)");
        try
        {
            // No cboOrderBy is given, and the report must still return the single rate.
            Assert.Equal(new[] { "2" }, gasColumn(mrsRun(oClientInfo, "SalesBasicsCommissions", "<cboViewBy>0</cboViewBy><cboCommissionGroup>PROV104</cboCommissionGroup>"), "CommissionRate"));
        }
        finally { mExecute(oClientInfo, "DELETE FROM tdCommissions WHERE CommissionGroup = 'PROV104'"); }
    }

    // Sales documents of 2036 for the commission, clerk and history reports: an invoice to customer
    // A (two positions, from order source WEB2605) and a credit note to B, both with commissions of
    // representative V-2605 (the first partly paid in batch 26050501, the second due only on full
    // payment, the credit's deducted), a delivery note of the invoice's first position, and an
    // offer to prospect IN-2605. The history is written as a final save writes it.
    static void mMakeSalesOrders(ClientInfo oClientInfo)
    {
        // Clears leftover documents first, because most of the inserts below have no ON CONFLICT
        // clause.
        mRemoveSalesOrders(oClientInfo);
        // The amounts that the commission reports are checked against are as follows. The invoice
        // has net 150 (positions 100 + 50) and commissions 10 and 5; 4 of the 10 is paid in batch
        // 26050501, and the 5 has due type 1 with the customer at payment rate 50. The credit note
        // has net 20 and a commission of 2. The delivery note's position points to main position
        // 26050601, whose initial order is the invoice. The credit note's position points to
        // 26050602, whose initial order is the credit note itself.
        mExecute(oClientInfo,
            "INSERT INTO tdSalesOrderTypes (OrderType, TypeDesc, TypeInitials, RevenueStat, CommissionType, WarehouseStock, IsOffer, StateOutput) VALUES " +
            "(26051, 'Rechnung 2605', 'RE', 1, 1, 0, 0, 4), (26052, 'Gutschrift 2605', 'GS', -1, -1, 1, 0, 4), (26053, 'Lieferschein 2605', 'LS', 0, 0, -1, 0, 2), " +
            "(26054, 'Angebot 2605', 'AN', 0, 0, 0, -1, 0)",
            "INSERT INTO tdAddresses (AddressID, Matchcode, Name1) VALUES (26050003, 'Vertreter 2605', 'Vera Vertreter'), (26050004, 'Interessent 2605', 'Ina Interessent') ON CONFLICT DO NOTHING",
            "INSERT INTO tdRepresentatives (RepresentativeID, RepresentativeNumber, AddressID, CommissionFactor) VALUES (26050301, 'V-2605', 26050003, 1) ON CONFLICT DO NOTHING",
            "INSERT INTO tdProspects (ProspectID, ProspectNumber, AddressID) VALUES (26050701, 'IN-2605', 26050004) ON CONFLICT DO NOTHING",
            "INSERT INTO tdSalesOrderSources (SourceName, SourceDesc) VALUES ('WEB2605', 'Webshop 2605') ON CONFLICT DO NOTHING",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, Matchcode, Name1, City, OrderDate, BookingDate, DeliveryDate, BookingPeriod, " +
            "DivisionNr, UserName, OrderSource, CurrUnit, OrderSum, TaxSum, OrderSumGross, ProspectID, RepresentativeID, ValidTo) VALUES " +
            "(26050201, 'RE-2605-1', 26051, 26050001, 'K-2605-1', 'Kunde 2605 A', 'Kunde A GmbH', 'Lübeck', '2036-02-10', '2036-02-10', NULL, 2036002, 1, 'ADM', 'WEB2605', 'EUR', 150, 28.5, 178.5, 0, 26050301, NULL), " +
            "(26050202, 'GS-2605-2', 26052, 26050002, 'K-2605-2', 'Kunde 2605 B', 'Kunde B KG', 'Rostock', '2036-02-20', '2036-02-20', NULL, 2036002, 1, 'ADM', NULL, 'EUR', 20, 3.8, 23.8, 0, 26050301, NULL), " +
            "(26050203, 'LS-2605-3', 26053, 26050001, 'K-2605-1', 'Kunde 2605 A', 'Kunde A GmbH', 'Lübeck', '2036-02-12', '2036-02-12', '2036-02-14', 2036002, 1, 'ADM', NULL, 'EUR', 0, 0, 0, 0, 0, NULL), " +
            "(26050204, 'AN-2605-4', 26054, 0, NULL, 'Interessent 2605', NULL, NULL, '2036-01-05', '2036-01-05', NULL, 2036001, 1, 'ADM', NULL, 'EUR', 120, 22.8, 142.8, 26050701, 26050301, '2036-02-05')",
            "INSERT INTO tdSalesOrderMainPos (MainPositionID, InitialOrderID, State1) VALUES (26050601, 26050201, 2), (26050602, 26050202, 0)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, PosNumber, PosType, ProductID, ProductNumber, Name1, Quantity, BaseQuantity, Unit, BaseUnit, Price, PriceS, " +
            "InternalTurnover, InternalRevenue, ValuationPrice, ProductGroup, MainPosID, DeliveryDate) VALUES " +
            "(26050211, 26050201, 1, '1', 1, 26050011, 'P-2605-1', 'Lampe', 2, 2, 'Stk', 'Stk', 50, 100, 100, 40, 30, 'PG2605', 0, NULL), " +
            "(26050212, 26050201, 2, '2', 1, 26050012, 'P-2605-2', 'Schirm', 1, 1, 'Stk', 'Stk', 50, 50, 50, 10, 40, 'PG2605', 0, NULL), " +
            "(26050213, 26050202, 1, '1', 1, 26050011, 'P-2605-1', 'Lampe', 1, 1, 'Stk', 'Stk', 20, 20, 20, 8, 12, 'PG2605', 26050602, '2036-02-20'), " +
            "(26050214, 26050203, 1, '1', 1, 26050011, 'P-2605-1', 'Lampe', 2, 2, 'Stk', 'Stk', 50, 100, 100, 0, 0, 'PG2605', 26050601, '2036-02-14'), " +
            "(26050215, 26050204, 1, '1', 1, 26050012, 'P-2605-2', 'Schirm', 3, 3, 'Stk', 'Stk', 40, 120, 120, 0, 0, 'PG2605', 0, NULL)",
            "INSERT INTO tdSalesOrderPosCommissions (CommissionID, OrderID, OrderPosID, Representative, Commission, CommissionDueType, PaymentCompleted, CustomerPaymentRate, " +
            "PaymentSum, GroupRate, IndividualRate) VALUES (26050401, 26050201, 26050211, 26050301, 10, 0, 0, 0, 4, 10, 0), " +
            "(26050402, 26050201, 26050212, 26050301, 5, 1, 0, 50, 0, 10, 0), (26050403, 26050202, 26050213, 26050301, 2, 0, 0, 0, 0, 0, 10)",
            "INSERT INTO tdCommissionPaymentBatches (BatchID, BatchDesc, BatchDate) VALUES (26050501, 'Abrechnung 2605', '2036-03-01')",
            "INSERT INTO tdCommissionPayments (BatchID, CommissionID, CommissionFactor, CommissionValue, PaymentDate, PaymentValue) VALUES (26050501, 26050401, 1, 4, '2036-03-01', 4)");
        // History rows are written for the invoice and the credit note only. The delivery note and
        // the offer have no history, so the history reports below list just these two documents.
        Assert.True(dorrador.BusinessTasks.Sales.Stat.SalesStat.gbAddSalesHistory(oClientInfo, 26050201));
        Assert.True(dorrador.BusinessTasks.Sales.Stat.SalesStat.gbAddSalesHistory(oClientInfo, 26050202));
    }

    static void mRemoveSalesOrders(ClientInfo oClientInfo)
    {
        // Deletes child rows before their parents: commissions and payments, then history, main
        // positions, positions, orders and finally the order types.
        mExecute(oClientInfo, "DELETE FROM tdSalesOrderPosCommissions WHERE CommissionID BETWEEN 26050401 AND 26050499",
            "DELETE FROM tdCommissionPayments WHERE BatchID = 26050501", "DELETE FROM tdCommissionPaymentBatches WHERE BatchID = 26050501",
            "DELETE FROM tdStatSalesOrderPosHistory WHERE OrderID BETWEEN 26050201 AND 26050299", "DELETE FROM tdStatSalesOrderHistory WHERE OrderID BETWEEN 26050201 AND 26050299",
            "DELETE FROM tdSalesOrderMainPos WHERE MainPositionID BETWEEN 26050601 AND 26050699",
            "DELETE FROM tdSalesOrderPos WHERE OrderID BETWEEN 26050201 AND 26050299", "DELETE FROM tdSalesOrders WHERE OrderID BETWEEN 26050201 AND 26050299",
            "DELETE FROM tdSalesOrderTypes WHERE OrderType BETWEEN 26051 AND 26054");
    }

    // 133 commissions: a representative's turnover and commission (the credit note deducts), the
    // commissions still due (paid part taken off, a commission due on payment left out until the
    // customer paid in full), and the payments of a batch; 136 the turnover per clerk.
    [Fact]
    public void CommissionReportsShowWhatIsEarnedDueAndPaid()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        mMakeSalesOrders(oClientInfo);
        try
        {
            const string sDates = "<txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo>";
            // Mode 0 gives one row per representative.
            var rs = mrsRun(oClientInfo, "Commissions", "<cboOrder>0</cboOrder><cboReportMode>0</cboReportMode>" + sDates);
            Assert.Equal(new[] { "26050301" }, gasColumn(rs, "EntityRepresentatives"));
            // The credit note deducts: 150 − 20 = 130.
            Assert.Equal(new[] { "130" }, gasColumn(rs, "SUM"));
            rs.MoveFirst();
            // The fifth column holds the commission: 10 + 5 − 2 = 13. The cursor is moved back
            // first, because gasColumn was called on this recordset before.
            Assert.Equal(13m, rs[4].cValue);
            rs = mrsRun(oClientInfo, "Commissions", "<cboOrder>0</cboOrder><cboReportMode>1</cboReportMode>" + sDates);
            // Mode 1 gives one row per document, with the credit note first.
            Assert.Equal(new[] { "26050202", "26050201" }, gasColumn(rs, "EntitySalesOrders"));
            // The credit note's amount is negative.
            Assert.Equal(new[] { "-20", "150" }, gasColumn(rs, "SUM"));
            // Commissions still due, grouped by representative.
            rs = mrsRun(oClientInfo, "MaturityList", "<cboGrouping>Representative</cboGrouping>" + sDates);
            Assert.Equal(new[] { "RE-2605-1", "GS-2605-2" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "Webshop 2605", "" }, gasColumn(rs, "SourceDesc"));
            // The invoice has 10 − 4 paid = 6 still due. The 5 due on full payment is left out
            // while the customer has paid only 50. The credit note deducts 2.
            Assert.Equal(new[] { "6", "-2" }, gasColumn(rs, "Payment"));
            // The due type text differs between the invoice's commission and the credit note's
            // deduction.
            Assert.Equal(new[] { "sofort", "Abzug" }, gasColumn(rs, "DueType"));
            rs = mrsRun(oClientInfo, "PaymentList", "<cboGrouping>PaymentBatch</cboGrouping>");
            // Batch 26050501 holds the single payment of 4.
            Assert.Equal(new[] { "4" }, masColumnWhere(rs, "PaymentValue", "RptGroupValue", "26050501"));
            // Mode 1 with user ADM groups by product group. The internal turnovers 100 + 50 − 20
            // give 130.
            rs = mrsRun(oClientInfo, "TurnoverUsers", sDates + "<cboMode>1</cboMode><cboUser>ADM</cboUser>");
            Assert.Equal(new[] { "PG2605" }, gasColumn(rs, "EntityProductGroups"));
            Assert.Equal(new[] { "130" }, gasColumn(rs, "SUM"));
            // A document shared by a second representative is a row of each: with one row a
            // page, the document view has three pages.
            mExecute(oClientInfo, "INSERT INTO tdRepresentatives (RepresentativeID, RepresentativeNumber, AddressID, CommissionFactor) VALUES (26050302, 'V-2605-2', 26050003, 1)",
                "INSERT INTO tdSalesOrderPosCommissions (CommissionID, OrderID, OrderPosID, Representative, Commission, CommissionDueType, PaymentCompleted, CustomerPaymentRate, " +
                "PaymentSum, GroupRate, IndividualRate) VALUES (26050404, 26050201, 26050211, 26050302, 3, 0, 0, 0, 0, 10, 0)");
            // One row per page, so the page count equals the row count.
            oClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
            string sInfo = "";
            // glGetRptPageCount takes the dialog values wrapped in DlgParams. The three rows are
            // the credit note and the invoice for V-2605, plus the invoice again for V-2605-2.
            Assert.Equal(3, goReport(oClientInfo, "Commissions").glGetRptPageCount(oClientInfo, "<DlgParams><cboOrder>0</cboOrder><cboReportMode>1</cboReportMode>" + sDates + "</DlgParams>", ref sInfo));
        }
        finally { mExecute(oClientInfo, "DELETE FROM tdRepresentatives WHERE RepresentativeID = 26050302"); mRemoveSalesOrders(oClientInfo); mRemoveSalesStat(oClientInfo); }
    }

    // 135 sales history: a product's and a customer's history lines, the positions of an order
    // source, a customer group and a project group (with its sub-groups), the delivered and
    // returned quantities (a credit note counts back), the offers to prospects with their
    // positions, and the charges delivered and returned.
    [Fact]
    public void SalesHistoryListsProductsCustomersDeliveriesAndProspectOffers()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        mMakeSalesOrders(oClientInfo);
        try
        {
            // Product 1 appears on the invoice (2 pieces) and the credit note (1 piece). The
            // delivery note has no history row.
            var rs = mrsRun(oClientInfo, "SalesProducts", "<txtProduct>26050011</txtProduct><txtProductExt>P-2605-1</txtProductExt><cboOrder>SalesDate</cboOrder>");
            Assert.Equal(new[] { "RE-2605-1", "GS-2605-2" }, gasColumn(rs, "OrderNumber"));
            // The credit note's quantity is listed as 1, not negative.
            Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "Quantity"));
            rs = mrsRun(oClientInfo, "CustomerProducts", "<txtCustomer>26050001</txtCustomer><txtCustomerExt>K-2605-1</txtCustomerExt><cboOrder>SalesDate</cboOrder>");
            // Both products are positions of one invoice (one sales date): their order is not fixed.
            Assert.Equal(new[] { "P-2605-1", "P-2605-2" }, gasColumn(rs, "ProductNumber").OrderBy(s => s));
            Assert.Equal(new[] { "P-2605-1", "P-2605-2" }, gasColumn(mrsRun(oClientInfo, "PosHistory", "<cboOrder>SalesDate</cboOrder><txtOrderSource>WEB2605</txtOrderSource>"), "ProductNumber").OrderBy(s => s));
            // Customer group KG2605B covers only customer B's credit note.
            Assert.Equal(new[] { "GS-2605-2" }, gasColumn(mrsRun(oClientInfo, "PosHistory", "<cboOrder>SalesDate</cboOrder><cboCustomerGroup>KG2605B</cboCustomerGroup>"), "OrderNumber"));
            // The invoice's project lies in a sub-group of project group PRJ2605: only the
            // sub-group option reaches it from the main group.
            mExecute(oClientInfo, "INSERT INTO tdProjectGroups (ProjectGroupName, ProjectGroupDesc, ProjectGroupTree) VALUES ('PRJ2605', 'Projekte 2605', '2605.'), " +
                "('PRJ2605S', 'Unterprojekte 2605', '2605.1.') ON CONFLICT DO NOTHING",
                "INSERT INTO tdProjects (ProjectID, ProjectNumber, Matchcode, ProjectGroup) VALUES (26050991, 'PR-2605', 'Projekt 2605', 'PRJ2605S') ON CONFLICT DO NOTHING",
                "UPDATE tdStatSalesOrderHistory SET ProjectID = 26050991 WHERE OrderID = 26050201");
            // The project group filter names only the main group PRJ2605, while the invoice's
            // project lies in PRJ2605S.
            const string sProjects = "<cboOrder>SalesDate</cboOrder><cboProjectGroup>PRJ2605</cboProjectGroup>";
            string sInfo = "";
            // Without the sub-group option no history line matches, so the report has zero pages.
            Assert.Equal(0, goReport(oClientInfo, "PosHistory").glGetRptPageCount(oClientInfo, "<DlgParams>" + sProjects + "</DlgParams>", ref sInfo));
            // With the sub-group option both positions of the invoice are found, one row each.
            Assert.Equal(new[] { "26050991", "26050991" }, gasColumn(mrsRun(oClientInfo, "PosHistory", sProjects + "<chkProjectSubGroups>1</chkProjectSubGroups>"), "EntityProjects"));
            // Delivered and returned quantities of documents ordered in 2036.
            rs = mrsRun(oClientInfo, "Deliveries", "<txtOrderDateFrom>01.01.2036</txtOrderDateFrom><txtOrderDateTo>31.12.2036</txtOrderDateTo>");
            // The rows are the delivery note's and the credit note's.
            Assert.Equal(new[] { "26050203", "26050202" }, gasColumn(rs, "EntitySalesOrders"));
            // Each row also carries the initial order of its main position: the invoice for the
            // delivery note and the credit note for itself.
            Assert.Equal(new[] { "26050201", "26050202" }, gasColumn(rs, "Entity_hiddenSalesOrders"));
            // The unnamed quantity column counts the credit note back: 2 delivered and −1
            // returned.
            Assert.Equal(new[] { "2", "-1" }, gasColumn(rs, "?column?"));
            const string sOffers = "<cboOrder>so.OrderNumber</cboOrder><txtBookingDateFrom>01.01.2036</txtBookingDateFrom><txtBookingDateTo>31.12.2036</txtBookingDateTo>";
            // Only the offer to prospect IN-2605 is found in the booking-date range.
            rs = mrsRun(oClientInfo, "ProspectOffers", sOffers);
            Assert.Equal(new[] { "IN-2605" }, gasColumn(rs, "ProspectNumber"));
            // Gross amount 142.8, formatted with a decimal comma.
            Assert.Equal(new[] { "142,8" }, gasColumn(rs, "OrderSumGross"));
            // With positions shown, the offer's single position gives 3 × 40 = 120.
            Assert.Equal(new[] { "120" }, gasColumn(mrsRun(oClientInfo, "ProspectOffers", sOffers + "<chkPositions>-1</chkPositions>"), "PriceComplete"));

            // Charges A (delivered) and B (taken back by the credit note) of product 1, each a
            // variant under a main variant, booked through the stock journal of the positions.
            mExecute(oClientInfo,
                "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, MainVariantID) VALUES (26050023, 26050011, 'Charge A', 26050021), (26050024, 26050011, 'Charge B', 26050022)",
                "INSERT INTO tdCharges (ChargeID, ChargeNumber, ProductID, DimensionID, ExpirationDate) VALUES (26050951, 'CH-2605-A', 26050011, 26059, '2037-01-31'), " +
                "(26050952, 'CH-2605-B', 26050011, 26059, '2037-06-30')",
                "INSERT INTO tdDimensionCombinations (DimensionID, DimensionValueID, VariantID) VALUES (26059, 26050951, 26050023), (26059, 26050952, 26050024)",
                "INSERT INTO tdStockJournalMain (JournalMainID, PosID, ProductID) VALUES (26050961, 26050971, 26050011), (26050962, 26050972, 26050011)",
                "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, VariantID, QuantityRemoved, QuantityAdded) VALUES " +
                "(26050961, 26050961, 26050023, 2, 0), (26050962, 26050962, 26050024, 0, 1)",
                "UPDATE tdSalesOrderPos SET StockPosID = 26050971 WHERE OrderPosID = 26050214", "UPDATE tdSalesOrderPos SET StockPosID = 26050972 WHERE OrderPosID = 26050213");
            // The charge filter CH-2605 covers both charges. Each is found through the stock
            // journal entry that its position's StockPosID points to.
            rs = mrsRun(oClientInfo, "SalesCharges", "<txtCharge>CH-2605</txtCharge><cboOrder>s.ChargeNumber</cboOrder>");
            // Charge A was removed by the delivery note and charge B was added back by the credit
            // note.
            Assert.Equal(new[] { "LS-2605-3", "GS-2605-2" }, gasColumn(rs, "OrderNumber"));
            // Delivery is positive and return is negative: 2 and −1.
            Assert.Equal(new[] { "2", "-1" }, gasColumn(rs, "?column?"));
            // The variant text is that of each charge's main variant: green for A and yellow for
            // B.
            Assert.Equal(new[] { "grün", "gelb" }, gasColumn(rs, "VariantDesc"));
            // Order type filter 3 keeps only charge A, the delivery note's row.
            Assert.Equal(new[] { "CH-2605-A" }, gasColumn(mrsRun(oClientInfo, "SalesCharges", "<txtCharge>CH-2605</txtCharge><cboOrderType>3</cboOrderType>"), "ChargeNumber"));
        }
        finally
        {
            // Deletes the charge and stock rows before the documents they refer to, and deletes
            // the project row.
            mExecute(oClientInfo, "DELETE FROM tdStockJournalWarehouse WHERE JournalWarehouseID IN (26050961, 26050962)",
                "DELETE FROM tdStockJournalMain WHERE JournalMainID IN (26050961, 26050962)", "DELETE FROM tdDimensionCombinations WHERE DimensionID = 26059",
                "DELETE FROM tdCharges WHERE ChargeID IN (26050951, 26050952)", "DELETE FROM tdProductVariants WHERE VariantID IN (26050023, 26050024)",
                "DELETE FROM tdProjects WHERE ProjectID = 26050991");
            mRemoveSalesOrders(oClientInfo);
            mRemoveSalesStat(oClientInfo);
        }
    }

    // 134 sales contracts: two active contracts of type ABO2605 on contract orders (type 13) of
    // customers A and B, monthly (the first with its documents sent, the second's received), an
    // inactive one; a contract run of February made the first one's invoice and failed for the
    // second; a reorganisation report names the invoice's position.
    [Fact]
    public void ContractReportsListDocumentsOrdersRunsAndMonthlyValues()
    {
        var oClientInfo = goSession();
        mMakeSalesStat(oClientInfo);
        mMakeSalesOrders(oClientInfo);
        try
        {
            // Two contract orders of type 13: 100 net with internal revenue 30 for A, and 40 net
            // with revenue 10 for B. Both contracts run monthly from 2036. The first ends on 31
            // December, and the second has no end date. A third contract is inactive. A February
            // batch links the first contract to the invoice and records an error text for the
            // second.
            mExecute(oClientInfo,
                "INSERT INTO tdSalesOrderContractTypes VALUES ('ABO2605', 'Abo 2605') ON CONFLICT DO NOTHING",
                "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, Matchcode, OrderDate, BookingDate, BookingPeriod, DivisionNr, UserName, " +
                "CurrUnit, OrderSum, TaxSum, OrderSumGross, CurrRate) VALUES (26050205, 'VT-2605-5', 13, 26050001, 'K-2605-1', 'Kunde 2605 A', '2035-12-20', '2035-12-20', 2035012, 1, 'ADM', 'EUR', 100, 19, 119, 1), " +
                "(26050206, 'VT-2605-6', 13, 26050002, 'K-2605-2', 'Kunde 2605 B', '2035-12-21', '2035-12-21', 2035012, 1, 'ADM', 'EUR', 40, 7.6, 47.6, 1)",
                "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, PosNumber, PosType, ProductID, ProductNumber, Name1, Quantity, BaseQuantity, Unit, BaseUnit, Price, PriceS, " +
                "InternalTurnover, InternalRevenue) VALUES (26050216, 26050205, 1, '1', 1, 26050011, 'P-2605-1', 'Lampe', 2, 2, 'Stk', 'Stk', 50, 100, 100, 30), " +
                "(26050217, 26050206, 1, '1', 1, 26050012, 'P-2605-2', 'Schirm', 1, 1, 'Stk', 'Stk', 40, 40, 40, 10)",
                "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, ContractDesc, ContractTypeName, CustomerID, OrderID, Active, PositionType, StartDate, EndDate, " +
                "DocumentsSent, DocumentsReceived) VALUES (26050801, 'V-2605-1', 'Lampenabo', 'ABO2605', 26050001, 26050205, -1, 2, '2036-01-01', '2036-12-31', '2036-01-02', NULL), " +
                "(26050802, 'V-2605-2', 'Schirmabo', 'ABO2605', 26050002, 26050206, -1, 2, '2036-01-01', NULL, '2036-01-02', '2036-01-10'), " +
                "(26050803, 'V-2605-3', 'Altabo', 'ABO2605', 26050001, 26050205, 0, 2, '2035-01-01', '2035-12-31', NULL, NULL)",
                "INSERT INTO tdSalesOrderContractTerms (TermID, TermDesc, IntervallValue, IntervallType) VALUES (26050821, 'Monat 2605', 1, 2) ON CONFLICT DO NOTHING",
                "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, OrderType, ContractTermID) VALUES (26050811, 26050801, 26051, 26050821), (26050812, 26050802, 26051, 26050821)",
                "INSERT INTO tdSalesOrderContractBatches (ContractBatchID, UserName, CreationDate, DueDate, DivisionNr, BatchDesc) VALUES (26050831, 'ADM', '2036-02-01', '2036-02-01', 1, 'Lauf 2605')",
                "INSERT INTO tdSalesOrderContractResults (ContractResultsID, ContractBatchID, ContractID, OrderID, StartDate, EndDate, ErrorText) VALUES " +
                "(26050841, 26050831, 26050801, 26050201, '2036-02-01', '2036-02-29', NULL), (26050842, 26050831, 26050802, 0, '2036-02-01', '2036-02-29', 'Fehler 2605')",
                "INSERT INTO tdSalesOrderContractsAdminReport (ReportID, ReportDesc) VALUES (26050851, 'Reorg 2605')",
                "INSERT INTO tdSalesOrderContractsAdminReportPos (ReportPosID, ReportID, OrderID, OrderPosID) VALUES (26050861, 26050851, 26050201, 26050211)",
                "INSERT INTO tdContacts (ContactID, AddressID, ContactNumber, LastName) VALUES (26050901, 26050001, 'AP-2605-1', 'Albers') ON CONFLICT DO NOTHING");
            // Active contracts of type ABO2605.
            const string sActive = "<cboSort>0</cboSort><chkShowActive>1</chkShowActive><cboContractTypeName>ABO2605</cboContractTypeName>";
            // Documents of the active contracts, in contract-number order.
            var rs = mrsRun(oClientInfo, "ContractDocuments", sActive);
            Assert.Equal(new[] { "V-2605-1", "V-2605-2" }, gasColumn(rs, "ContractNumber"));
            // V-2605-1 has only a sent date. V-2605-2 has both a sent and a received date.
            Assert.Equal(new[] { "versendet", "vollständig" }, gasColumn(rs, "DocumentsState"));
            // Documents state 2 keeps the contract whose documents were sent but not received.
            Assert.Equal(new[] { "V-2605-1" }, gasColumn(mrsRun(oClientInfo, "ContractDocuments", sActive + "<cboDocumentsState>2</cboDocumentsState>"), "ContractNumber"));
            // Without the active option the report lists only the inactive contract V-2605-3.
            Assert.Equal(new[] { "V-2605-3" }, gasColumn(mrsRun(oClientInfo, "ContractDocuments", "<cboSort>0</cboSort><cboContractTypeName>ABO2605</cboContractTypeName>"), "ContractNumber"));
            // The contract view lists one contact of the contract customers: AP-2605-1, on
            // customer A's address.
            Assert.Equal(new[] { "AP-2605-1" }, gasColumn(mrsRun(oClientInfo, "ContractDocumentsAbo", sActive), "ContactNumber"));
            // Contract orders in contract-number order.
            rs = mrsRun(oClientInfo, "ListOrders", "<cboOrder>soc.ContractNumber</cboOrder><chkShowActive>1</chkShowActive><cboContractTypeName>ABO2605</cboContractTypeName>");
            Assert.Equal(new[] { "VT-2605-5", "VT-2605-6" }, gasColumn(rs, "OrderNumber"));
            // Revenue as a share of the order sum: 30 / 100 = 30 % and 10 / 40 = 25 %.
            Assert.Equal(new[] { "30", "25" }, gasColumn(rs, "RevenuePercent"));
            const string sCustomers = "<cboSort>0</cboSort><txtCustomerFromExt>K-2605-1</txtCustomerFromExt><txtCustomerToExt>K-2605-2</txtCustomerToExt><cboCurrency>EUR</cboCurrency>";
            // Gross sums of the two contract orders, formatted with a decimal comma.
            Assert.Equal(new[] { "119", "47,6" }, gasColumn(mrsRun(oClientInfo, "Orders", sCustomers), "OrderSumGrossWish"));
            // With positions shown, each contract order gives its one product.
            Assert.Equal(new[] { "P-2605-1", "P-2605-2" }, gasColumn(mrsRun(oClientInfo, "Orders", sCustomers + "<chkShowOrderPos>1</chkShowOrderPos>"), "ProductNumber"));
            const string sRun = "<cboSort>0</cboSort><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo><cboCurrency>EUR</cboCurrency>";
            // The February batch has two results.
            Assert.Equal(new[] { "2" }, gasColumn(mrsRun(oClientInfo, "Processes", sRun), "Anzahl"));
            // The error filter keeps the one result with an error text.
            Assert.Equal(new[] { "1" }, gasColumn(mrsRun(oClientInfo, "Processes", sRun + "<chkShowError>1</chkShowError><cboError>1</cboError>"), "Anzahl"));
            // Admin report 26050851 names position 26050211, the lamp.
            Assert.Equal(new[] { "P-2605-1" }, gasColumn(mrsRun(oClientInfo, "Reorg", "<txtReportID>26050851</txtReportID>"), "ProductNumber"));
            // Time range 2 over January to March gives three rows.
            const string sQuarter = "<cboTimerange>2</cboTimerange><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.03.2036</txtDateTo><cboContractTypeName>ABO2605</cboContractTypeName><cboCurrency>EUR</cboCurrency>";
            rs = mrsRun(oClientInfo, "Stocks", sQuarter);
            // Both contracts run in each month: 100 + 40 = 140.
            Assert.Equal(new[] { "140", "140", "140" }, gasColumn(rs, "Value"));
            // Monthly revenue: 30 + 10 = 40.
            Assert.Equal(new[] { "40", "40", "40" }, gasColumn(rs, "Revenue"));
            // The batch dated 1 February created the 150 invoice, so only February has turnover.
            Assert.Equal(new[] { "0", "150", "0" }, gasColumn(mrsRun(oClientInfo, "Turnovers", sQuarter), "Value"));

            // The year 2036 holds a whole year of the second contract (the first one ends on 31
            // December: 366 days); a range from Sunday 6 January starts with one day; a daily range
            // across 31 December puts a start on 2 January 2037 on its day.
            const string sContracts = "<cboContractTypeName>ABO2605</cboContractTypeName><cboCurrency>EUR</cboCurrency>";
            // One row for the whole year.
            rs = mrsRun(oClientInfo, "Stocks", "<cboTimerange>4</cboTimerange><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.12.2036</txtDateTo>" + sContracts);
            // The result fits this split: the contract without an end date counts a full year, 40
            // × 12 = 480. The other counts its 366 days at 100 × 12 / 365 per day, about 1203.29.
            // Together that is 1683.29.
            Assert.Equal(new[] { 1683.29m }, masValues(rs));
            rs = mrsRun(oClientInfo, "Stocks", "<cboTimerange>1</cboTimerange><txtDateFrom>06.01.2036</txtDateFrom><txtDateTo>19.01.2036</txtDateTo>" + sContracts);
            // The figures fit weekly rows. Sunday 6 January alone is one day at 140 × 12 / 365 ≈
            // 4.60. The full week from 7 January is 140 × 12 / 52 ≈ 32.31. The six days from 14 to
            // 19 January are 6 × 4.60 ≈ 27.62.
            Assert.Equal(new[] { 4.6m, 32.31m, 27.62m }, masValues(rs));
            // Moving the second contract's start into 2037 separates the two contracts at the year
            // end.
            mExecute(oClientInfo, "UPDATE tdSalesOrderContracts SET StartDate = '2037-01-02' WHERE ContractID = 26050802");
            rs = mrsRun(oClientInfo, "Stocks", "<cboTimerange>0</cboTimerange><txtDateFrom>30.12.2036</txtDateFrom><txtDateTo>03.01.2037</txtDateTo>" + sContracts);
            // Daily rows from 30 December to 3 January: 100 × 12 / 365 ≈ 3.29 on each December
            // day. 1 January has nothing, because the first contract has ended and the second has
            // not started. From 2 January the second gives 40 × 12 / 365 ≈ 1.32.
            Assert.Equal(new[] { 3.29m, 3.29m, 0m, 1.32m, 1.32m }, masValues(rs));
            // A batch of 30 December 2036 (week 1 of 2037) lies in the last week of 2036.
            mExecute(oClientInfo, "UPDATE tdSalesOrderContractBatches SET CreationDate = '2036-12-30' WHERE ContractBatchID = 26050831");
            // grsGetRptBody takes the dialog values wrapped in DlgParams. Only the first and the
            // last weekly row are checked.
            string[] asWeeks = gasColumn(goReport(oClientInfo, "Turnovers").grsGetRptBody(oClientInfo, "<DlgParams><cboTimerange>1</cboTimerange><txtDateFrom>01.01.2036</txtDateFrom>" +
                "<txtDateTo>31.12.2036</txtDateTo>" + sContracts + "</DlgParams>", -1), "Value");
            // The first week of 2036 has no turnover. The invoice's 150 from the batch lands in
            // the last row of the 2036 range.
            Assert.Equal(new[] { "0", "150" }, new[] { asWeeks[0], asWeeks[asWeeks.Length - 1] });
            // No filter at all, and details without a sort choice.
            Assert.Equal(new[] { "2" }, masColumnWhere(mrsRun(oClientInfo, "Processes", "<cboCurrency>EUR</cboCurrency>"), "Anzahl", "BatchDesc", "Lauf 2605"));
            // Details with the sort option removed. The row order is then not fixed, so the
            // contract numbers are sorted before they are compared.
            Assert.Equal(new[] { "V-2605-1", "V-2605-2" }, gasColumn(mrsRun(oClientInfo, "Processes", sRun.Replace("<cboSort>0</cboSort>", "") + "<chkDetails>1</chkDetails>"), "ContractNumber").OrderBy(s => s));
        }
        finally
        {
            // Deletes the contract rows before the documents they refer to, because the contract
            // orders 26050205 and 26050206 fall in the ID range that mRemoveSalesOrders removes.
            mExecute(oClientInfo, "DELETE FROM tdSalesOrderContractsAdminReportPos WHERE ReportID = 26050851", "DELETE FROM tdSalesOrderContractsAdminReport WHERE ReportID = 26050851",
                "DELETE FROM tdSalesOrderContractResults WHERE ContractBatchID = 26050831", "DELETE FROM tdSalesOrderContractBatches WHERE ContractBatchID = 26050831",
                "DELETE FROM tdSalesOrderContractOrders WHERE ContractID BETWEEN 26050801 AND 26050803", "DELETE FROM tdSalesOrderContracts WHERE ContractID BETWEEN 26050801 AND 26050803",
                "DELETE FROM tdContacts WHERE ContactID = 26050901");
            // Documents first and then statistics, the reverse of the order in which they were
            // built.
            mRemoveSalesOrders(oClientInfo);
            mRemoveSalesStat(oClientInfo);
        }
    }
}
