/*
 * Integration tests that seed rows with fixed IDs straight into the database through SQL, drive
 * business methods, a server process or HTTP requests through a shared web app, and then check the
 * rows or output left behind. Each test runs its own clean-up once before seeding and again in a
 * finally block, so rows left by an aborted run can't cause duplicate keys or wrong counts.
 * Sessions come from goSession of the statically imported TestSession. xUnit builds one web app
 * fixture for the whole class, and tests in the "Mail" collection don't run in parallel with each
 * other. Tests that produce documents point the session's document path at a fresh temporary
 * folder, with a subfolder named by the encrypted database name, and delete the whole tree
 * afterwards.
 */
using static TestSession;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// The URL filter's white list (077), a customer group's payment condition and division
// price list (144, 147), the order mailing of purchase orders (114/118 -> 091), the ID counters
// past the seeds, 010's hosting settings, the print variant of the portal's order type 2 (066)
// and the version file web/dorrador.xml (109). Records 50000-50999.
[Collection("Mail")]
public class SeedsAndSettingsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Fixture instance handed in by xUnit; the HTTP-driven tests send their requests through it,
    /// either directly with sRequest or through BusinessLinkEntryTests.gsCall.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public SeedsAndSettingsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs the statements one after another in the order given, which lets the clean-up lists
    /// delete dependent rows before the rows they refer to.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>
    /// Counts matching rows by passing COUNT(*) as the field expression to glGetDBValue; sWhere is
    /// pasted in unchanged, so callers write complete SQL conditions, quotes included.
    /// </summary>
    static int mlCount(ClientInfo oClientInfo, string sTable, string sWhere) => DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", sTable, sWhere);

    // A query value the filter flags is logged and let through; a parameter on the page's white list is not logged.
    [Fact]
    public void FlaggedQueryValueIsLoggedAndLetThroughUnlessWhiteListed()
    {
        var oClientInfo = goSession();
        // Clearing old log rows first matters because the asserts below count exact matches; an
        // entry from an aborted run would push the count above 1.
        Exec(oClientInfo, "DELETE FROM tsErrorLog WHERE MessageText LIKE '%Note50%'", "DELETE FROM tsURLFilterWhiteList WHERE ParamName='Note50'");
        // The Note50 value is a script-scheme string, escaped for the query string, which the
        // filter is meant to flag; the other parameters select the lead list report so the page
        // has a known heading.
        string sPath = "ReportingPage.aspx?ClientID=" + ClientID + "&Report=Leadlists&Note50=" + Uri.EscapeDataString("javascript:alert(50);");
        try
        {
            // The heading in the response shows the request went through to the page despite the
            // flagged value.
            Assert.Contains("<h1>Leadliste</h1>", moApp.sRequest(sPath));
            // Exactly one log row whose CallStack holds the page path shows the value was logged
            // once and attributed to this page.
            Assert.Equal(1, mlCount(oClientInfo, "tsErrorLog", "MessageText LIKE '%Note50%' AND CallStack='/ReportingPage.aspx'"));

            // White-lists the parameter name for this one page path only; other pages would still
            // log it.
            Exec(oClientInfo, "INSERT INTO tsURLFilterWhiteList (ParamName, PageName) VALUES ('Note50', '/ReportingPage.aspx')");
            Assert.Contains("<h1>Leadliste</h1>", moApp.sRequest(sPath));
            // The count stays at 1 across both requests, so the second, white-listed request added
            // no log row; this condition drops the CallStack check so a row logged for any page
            // would also show up.
            Assert.Equal(1, mlCount(oClientInfo, "tsErrorLog", "MessageText LIKE '%Note50%'"));
        }
        finally
        {
            Exec(oClientInfo, "DELETE FROM tsErrorLog WHERE MessageText LIKE '%Note50%'", "DELETE FROM tsURLFilterWhiteList WHERE ParamName='Note50'");
        }
    }

    // A customer without a payment condition or price list of its own takes its group's: the
    // payment condition of the group, the price list of the group's division data.
    [Fact]
    public void CustomerOfAGroupTakesTheGroupsPaymentConditionAndDivisionPriceList()
    {
        var oClientInfo = goSession();
        // The group's division data row below is keyed by the session's division, so the group
        // price list is found only for this division.
        int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
        // Deletes the customer and its address before the group rows; it runs before seeding and
        // in finally.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=50001", "DELETE FROM tdAddresses WHERE AddressID=50001",
            "DELETE FROM tdCustomerGroupDivisionData WHERE CustomerGroup='G50'", "DELETE FROM tdCustomerGroups WHERE CustomerGroupName='G50'");
        mClean();
        // The customer names group G50 but has no payment condition or price list of its own, so
        // anything the order gets must come from group condition 9470 and the division data's
        // price list 947.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, Country) VALUES (50001, 'K50', 'Kunde 50', 'DE')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CustomerGroup, CurrencyUnit, Taxation) VALUES (50001, 50001, 'K-50001', 'G50', 'EUR', 1)",
            "INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupTree, PaymentConditions) VALUES ('G50', '0050', 9470)",
            "INSERT INTO tdCustomerGroupDivisionData (CustomerGroup, DivisionNr, Pricelist) VALUES ('G50', " + lDivisionNr + ", 947)");
        try
        {
            // Creates an order of type 2 for customer 50001 without saving it; the result is null
            // when creation fails, hence the NotNull check.
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 50001);
            Assert.NotNull(oOrder);
            // The condition is read from the first payment's member properties with 0 as the
            // default, so an order without a condition fails the assert with 0 instead of
            // throwing.
            Assert.Equal(9470, oOrder.Payments[0].oMember.get_lProp("PaymentCondition", 0));
            // No price rows are inserted here, so the 12.5 for product 9471 at quantity 1 must
            // come from price list 947 rows that exist beforehand, reached through the group's
            // division data.
            Assert.Equal(12.5m, SalesPrices.gcGetProductPrice(oClientInfo, 50001, 9471, 1m));
        }
        finally
        {
            mClean();
        }
    }

    // The seeded customer 12211 orders: here without a condition of its own it takes its group's
    // (Fachhandel's seeded 9470) and its seeded currency, and its order is saved.
    [Fact]
    public void SeededCustomerOrdersWithItsGroupsPaymentConditionAndItsCurrency()
    {
        var oClientInfo = goSession();
        // Reads the customer's current condition before any change so mClean can write it back
        // afterwards.
        int lCondition = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID=12211");
        // Removes the test product and its customer price rows and restores the saved condition;
        // on the first call, before the update below, the restore writes the same value back.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdProductCustomerPrices WHERE ProductID=6000041", "DELETE FROM tdProductCustomers WHERE ProductID=6000041",
            "DELETE FROM tdProducts WHERE ProductID=6000041", "UPDATE tdCustomers SET PaymentConditions=" + lCondition + " WHERE CustomerID=12211");
        mClean();
        // With no condition of its own, the customer has to fall back to its group's condition.
        Exec(oClientInfo, "UPDATE tdCustomers SET PaymentConditions=NULL WHERE CustomerID=12211");
        // Product 6000041 gets a customer-specific EUR price of 20 from quantity 1 with two price
        // decimals, the only price the order position can pick up.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductGroup, ProductType) VALUES (6000041, 'P-6000041', 'Ware 60', 'Stk', 'Stk', 1, 'Waren', 1)",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (12211, 6000041, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (12211, 6000041, 1, 20)");
        try
        {
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 12211);
            // The delivery date is set before any positions are added.
            oOrder.oMember.set_Prop("DeliveryDate", DateTime.Today);
            var oPos = new SalesOrderPos();
            // The position is created as a product position before a product is assigned to it.
            Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
            // On failure, the session's error text is shown as the assert message.
            Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 6000041, true), oClientInfo.oErrors.sErrText());
            // Quantity 2 at the customer price of 20 is what gives the order sum of 40 checked
            // after saving.
            oPos.oMember.set_Prop("Quantity", 2m);
            oOrder.Positions.bAdd(oPos, -1);
            // Recalculation fills the order totals from the positions; without it the saved
            // OrderSum would not reflect the position just added.
            Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
            // Returns the new order ID, or a value of 0 or below on failure, with the reason left
            // in the order's Message property.
            int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            Assert.True(lOrderID > 0, oOrder.oMember.get_sProp("Message", ""));
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "PaymentCondition", "tdSalesOrderPayments", "OrderID=" + lOrderID));
            Assert.Equal("EUR", DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdSalesOrders", "OrderID=" + lOrderID));
            // Worked sum: 2 units × 20 = 40.
            Assert.Equal(40m, DataMethods.gcGetDBValue(oClientInfo, "OrderSum", "tdSalesOrders", "OrderID=" + lOrderID));
            // The saved order is deleted here, since mClean only covers the product rows and the
            // customer's condition.
            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOrderID), oClientInfo.oErrors.sErrText());
        }
        finally
        {
            mClean();
        }
    }

    // A purchase order goes out to its receiver address with the mail template of its order type
    // and division and the form of its supplier's print group.
    [Fact]
    public void PurchaseOrderIsMailedWithTheTemplateOfItsTypeAndTheFormOfItsPrintGroup()
    {
        var oClientInfo = goSession();
        // Deletes mail contents before their mail infos, and folder properties before the folder.
        // It also removes the OrderMailing server process lock so that a lock held from an aborted
        // run can't keep the process from starting.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=50101)",
            "DELETE FROM tdMailInfos WHERE FolderID=50101", "DELETE FROM tdMailFolderProperties WHERE MailFolderID=50101", "DELETE FROM tdMailFolders WHERE MailFolderID=50101",
            "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=50101", "DELETE FROM tdMailTemplates WHERE MailTemplateID=50101",
            "DELETE FROM tdPurchaseOrderTypeDivisions WHERE OrderType=50101", "DELETE FROM tdPrintVariantsConfig WHERE JobID=50101",
            "DELETE FROM tdPurchaseOrders WHERE OrderID=50101", "DELETE FROM tdSuppliers WHERE SupplierID=50101", "DELETE FROM tdAddresses WHERE AddressID=50101",
            "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='OrderMailing'");
        mClean();
        // Seeds one purchase order of type 50101 in division 1 for a supplier in print group 50
        // whose address mail points at the loopback host. Templates exist for both language codes
        // D and DE. The type and division row links to template 50101, and a Direct print variant
        // for print group 50 names form 6601. The outgoing folder is the one the mailing sends
        // through.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, EMail) VALUES (50101, 'Lieferant 50', 'lieferant50@127.0.0.1')",
            "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID, PrintGroupID) VALUES (50101, 'L-50101', 50101, 50)",
            "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, SupplierNumber, AddressID, DivisionNr, Language, CurrUnit) " +
                "VALUES (50101, 'B-50101', 50101, 50101, 'L-50101', 50101, 1, 'D', 'EUR')",
            "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (50101, 'einkauf50@example.org')",
            "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES (50101, 'D', 'Bestellung 50', 'Anbei.'), (50101, 'DE', 'Bestellung 50', 'Anbei.')",
            "INSERT INTO tdPurchaseOrderTypeDivisions (OrderType, DivisionNr, MailTemplateID) VALUES (50101, 1, 50101)",
            "INSERT INTO tdPrintVariantsConfig (JobID, EntityName, OrderTypeID, PrintType, FormID, PrintGroupID) VALUES (50101, 'PurchaseOrders', 50101, 'Direct', 6601, 50)",
            "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner) VALUES (50101, 'F50101', 'mfOutgoing', 'ADM')");
        // Port 0 lets the operating system pick a free loopback port; the chosen port is written
        // into the folder's SMTPPort below, so mail goes to this listener.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // Sets the sender address and SMTP host of the outgoing folder the mailing sends from.
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 50101, "EMail", "einkauf50@example.org");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 50101, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 50101, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        // Receiving runs on a pool thread started before the mailing, so the listener can accept
        // the connection while the server process sends; its result is the text the asserts
        // search.
        Task<string> tData = Task.Run(() => msReceiveOne(oListener));
        // A unique temporary document path keeps parallel or repeated runs apart; the per-database
        // subfolder is created so that path exists, and the whole tree is deleted in finally.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "om" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
        // Entity 4000 with selected item 50101 mails the seeded order; receiver address, contact,
        // template, report and form are all passed as 0, so the receiver, template and form the
        // asserts expect have to be found from the order itself.
        string sParams = "<Params><cboEntityID>4000</cboEntityID><txtSelectedItems>50101</txtSelectedItems><txtMailToAddressID>0</txtMailToAddressID>" +
            "<txtMailToContactID>0</txtMailToContactID><chkEmailWithOrderDocuments>0</chkEmailWithOrderDocuments><txtMailTemplateID>0</txtMailTemplateID>" +
            "<txtSmartReportIDToPrint>0</txtSmartReportIDToPrint><txtFormIDToPrint>0</txtFormIDToPrint></Params>";
        try
        {
            int lCount = 0;
            // Start, then process items until bEnd is set, then close: the three calls share state
            // under the process name OrderMailing and are made in that order; lCount receives a
            // count through ref.
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", sParams, ref lCount), oClientInfo.oErrors.sErrText());
            bool bEnd = false;
            int lItem = 0;
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "OrderMailing", ref bEnd, ref lItem));
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "OrderMailing", false));
            // The batch ID of the mailing log is read from a client value after the process has
            // run.
            int lBatchID = ClientValues.glGetClientValue(oClientInfo, "OrderMailingLogBatchID");
            // An empty ErrorText on the batch's log position means the order was mailed without
            // error.
            Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdOrderMailingLogPos", "BatchID=" + lBatchID));
            // Waits up to 20 seconds for the receiving task; a timeout fails here instead of
            // blocking on Result.
            Assert.True(tData.Wait(20000));
            // The recipient comes from the supplier address, the subject from the template text,
            // and the attachment file name carries the order number.
            Assert.Contains("RCPT TO:<lieferant50@127.0.0.1>", tData.Result);
            Assert.Contains("Subject: Bestellung 50", tData.Result);
            Assert.Contains("Einkaufsbeleg_B-50101.pdf", tData.Result);
            // The mailing log rows are removed here because mClean does not cover them.
            Exec(oClientInfo, "DELETE FROM tdOrderMailingLogPos WHERE BatchID=" + lBatchID, "DELETE FROM tdOrderMailingLog WHERE BatchID=" + lBatchID);
        }
        finally
        {
            // The listener is stopped before the temporary folder and seeded rows are removed,
            // whether or not the asserts passed.
            oListener.Stop();
            Directory.Delete(oClientInfo.sDocPath, true);
            mClean();
        }
    }

    // The next ID the counter hands out for each seeded table is past the table's seeds (the
    // highest seeded ID below 1000 given).
    [Theory]
    [InlineData("tdLeads", 2)]
    [InlineData("tdLeadSources", 1)]
    [InlineData("tdLeadStates", 2)]
    [InlineData("tdAddressLinkTypes", 2)]
    [InlineData("tdCMSLayouts", 292)]
    [InlineData("tdDimensionValues", 22)]
    [InlineData("tdProductCustomerPrices", 2)]
    [InlineData("tdSalesOpportunityRatings", 1)]
    [InlineData("tdPriceLists", 947)]
    [InlineData("tdProductCatalogs", 948)]
    [InlineData("tdSCShops", 949)]
    [InlineData("tdSCProductProfiles", 949)]
    public void NextIDOfASeededTableIsPastItsSeeds(string sTable, int lSeeded)
    {
        // Each case opens its own session. For example, tdPriceLists is seeded up to ID 947, so
        // the next ID handed out must be 948 or higher.
        Assert.True(RecordID.glGetNextRecordID(goSession(), sTable) > lSeeded);
    }

    // A package change ends the customer's hosting contract (of the contract type the settings
    // name) and makes the new one with the settings' position type and head text.
    [Fact]
    public void RaiseUserCountEndsTheHostingContractAndMakesTheNewOne()
    {
        var oClientInfo = goSession();
        // Customer condition shared by all clean-up queries, so orders and contracts that the call
        // creates for this customer are also found and removed.
        const string Customer = "CustomerID=50201";
        // Contract orders go before contracts, and payments and positions before their orders,
        // then the partner, link, customer and address rows, each before the rows they refer to.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdSalesOrderContractOrders WHERE ContractID IN (SELECT ContractID FROM tdSalesOrderContracts WHERE " + Customer + ")",
            "DELETE FROM tdSalesOrderContracts WHERE " + Customer, "DELETE FROM tdSalesOrderPayments WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " + Customer + ")",
            "DELETE FROM tdSalesOrderPos WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " + Customer + ")", "DELETE FROM tdSalesOrders WHERE " + Customer,
            "DELETE FROM tdSalesContacts WHERE AddressID=50201", "DELETE FROM tdCustomers WHERE " + Customer, "DELETE FROM tdLeadBusinessLinks WHERE InternalPartnerID=50201",
            "DELETE FROM tdBusinessLinkPasswords WHERE RecordID=50201", "DELETE FROM tdBusinessLinkAccess WHERE RecordID=50201", "DELETE FROM tdPartners WHERE PartnerID=50201", "DELETE FROM tdAddresses WHERE AddressID IN (50201, 50202)",
            "DELETE FROM tdHostingProducts WHERE PackageID=50201");
        mClean();
        // Partner P-50201 gets a password row and access to UpdateHosting for entity 140, which
        // lets the call below through. The lead link's external IDs 50211 and 50212 and the
        // customer's ERP ID 50213 are the values the request's parameters carry. The customer has
        // one active SaaS contract and hosting package 50201 with 3 users.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1) VALUES (50201, 'A50201', 'Hosting 50'), (50202, 'A50202', 'Partner 50')",
            "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (50201, 50202, 'P-50201')",
            "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OwnPermissions) VALUES (50201, 140, 'geheim31', -1, -1)",
            "INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process) VALUES (50201, 140, 'UpdateHosting', '*', -1, -1)",
            "INSERT INTO tdLeadBusinessLinks (InternalAddressID, ExternalAddressID, InternalLeadID, ExternalLeadID, InternalPartnerID, ExternalPartnerID) VALUES (50201, 50211, 0, 50212, 50201, 50201)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CustomerERPID, PaymentConditions, CurrencyUnit, Taxation) VALUES (50201, 50201, 'K-50201', 50213, 9470, 'EUR', 1)",
            "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, ContractDesc, ContractTypeName, CustomerID, Active, StartDate) VALUES (50201, '50201', 'SaaS Team.ON! - Hosting 50', 'SaaS', 50201, -1, '2026-01-01')",
            "INSERT INTO tdHostingProducts (PackageID, UserCount, ProductID) VALUES (50201, 3, 9471)");
        // The package data asks for 4 units of the 3-user size and none of the others; the package
        // name given here is what the new contract's description carries instead of the old one.
        string sParams = "<DlgParams><Method><MethodName>RaiseUserCount</MethodName></Method><tdAddresses><RECORD><AddressID>50211</AddressID></RECORD></tdAddresses>" +
            "<tdContacts><RECORD><ContactID>0</ContactID></RECORD></tdContacts><tdLeads><RECORD><LeadID>50212</LeadID></RECORD></tdLeads><tdLeadBusinessLinks><RECORD>" +
            "<InternalAddressID>50211</InternalAddressID><InternalLeadID>50212</InternalLeadID><InternalPartnerID>50201</InternalPartnerID></RECORD></tdLeadBusinessLinks>" +
            "<tdCustomers><RECORD><CustomerID>50213</CustomerID></RECORD></tdCustomers><tdHosting><RECORD><Name1>Hosting 50</Name1></RECORD></tdHosting><PackageData>" +
            "<PackageID>50201</PackageID><PackageName>Business.ON!</PackageName><UserCount1>0</UserCount1><UserCount3>4</UserCount3><UserCount5>0</UserCount5>" +
            "<UserCount10>0</UserCount10></PackageData><tdGeneralProperties><RECORDSET></RECORDSET></tdGeneralProperties></DlgParams>";
        try
        {
            // The business-link call returns "OK" on success.
            Assert.Equal("OK", BusinessLinkEntryTests.gsCall(moApp, "UpdateHosting", "P-50201", 140, sParams));
            // First day of the current month, plus one month, minus one day gives the last day of
            // this month: in a 30-day month that is day 30.
            var dtMonthEnd = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1).AddDays(-1);
            // Seeded as active (-1), the old contract must now be inactive (0).
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Active", "tdSalesOrderContracts", "ContractID=50201"));
            Assert.Equal(dtMonthEnd, DataMethods.gdtGetDBValue(oClientInfo, "EndDate", "tdSalesOrderContracts", "ContractID=50201"));
            // Exactly one other active SaaS contract for the customer, with position type 2, head
            // text SaaS-Hosting and the new package name in its description.
            Assert.Equal(1, mlCount(oClientInfo, "tdSalesOrderContracts", Customer + " AND ContractID<>50201 AND Active=-1 AND ContractTypeName='SaaS' AND PositionType=2 " +
                "AND AddHeadText='SaaS-Hosting' AND ContractDesc='SaaS Business.ON! - Hosting 50'"));
        }
        finally
        {
            mClean();
        }
    }

    // A second change of a package of UserCount5 users only: the contract ended before does not keep
    // the active one from ending, and the new contract is invoiced monthly.
    [Fact]
    public void SecondRaiseUserCountEndsTheActiveContractAndInvoicesTheNewOne()
    {
        var oClientInfo = goSession();
        const string Customer = "CustomerID=50221";
        // Same clean-up order as the test above, for customer 50221 and its addresses 50221 and
        // 50222.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdSalesOrderContractOrders WHERE ContractID IN (SELECT ContractID FROM tdSalesOrderContracts WHERE " + Customer + ")",
            "DELETE FROM tdSalesOrderContracts WHERE " + Customer, "DELETE FROM tdSalesOrderPayments WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " + Customer + ")",
            "DELETE FROM tdSalesOrderPos WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " + Customer + ")", "DELETE FROM tdSalesOrders WHERE " + Customer,
            "DELETE FROM tdSalesContacts WHERE AddressID=50221", "DELETE FROM tdCustomers WHERE " + Customer, "DELETE FROM tdLeadBusinessLinks WHERE InternalPartnerID=50221",
            "DELETE FROM tdBusinessLinkPasswords WHERE RecordID=50221", "DELETE FROM tdBusinessLinkAccess WHERE RecordID=50221", "DELETE FROM tdPartners WHERE PartnerID=50221", "DELETE FROM tdAddresses WHERE AddressID IN (50221, 50222)",
            "DELETE FROM tdHostingProducts WHERE PackageID=50221");
        mClean();
        // The customer has two SaaS contracts: 50221, inactive with the older start, and 50222,
        // active. The package has 5 users.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1) VALUES (50221, 'A50221', 'Hosting 52'), (50222, 'A50222', 'Partner 52')",
            "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (50221, 50222, 'P-50221')",
            "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OwnPermissions) VALUES (50221, 140, 'geheim31', -1, -1)",
            "INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process) VALUES (50221, 140, 'UpdateHosting', '*', -1, -1)",
            "INSERT INTO tdLeadBusinessLinks (InternalAddressID, ExternalAddressID, InternalLeadID, ExternalLeadID, InternalPartnerID, ExternalPartnerID) VALUES (50221, 50231, 0, 50232, 50221, 50221)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CustomerERPID, PaymentConditions, CurrencyUnit, Taxation) VALUES (50221, 50221, 'K-50221', 50233, 9470, 'EUR', 1)",
            "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, ContractDesc, ContractTypeName, CustomerID, Active, StartDate) VALUES " +
                "(50221, '50221', 'SaaS Global.ON! - Hosting 52', 'SaaS', 50221, 0, '2025-01-01'), (50222, '50222', 'SaaS Global.ON! - Hosting 52', 'SaaS', 50221, -1, '2026-01-01')",
            "INSERT INTO tdHostingProducts (PackageID, UserCount, ProductID) VALUES (50221, 5, 9471)");
        // Asks for 2 units of the 5-user size and none of the others.
        string sParams = "<DlgParams><Method><MethodName>RaiseUserCount</MethodName></Method><tdAddresses><RECORD><AddressID>50231</AddressID></RECORD></tdAddresses>" +
            "<tdContacts><RECORD><ContactID>0</ContactID></RECORD></tdContacts><tdLeads><RECORD><LeadID>50232</LeadID></RECORD></tdLeads><tdLeadBusinessLinks><RECORD>" +
            "<InternalAddressID>50231</InternalAddressID><InternalLeadID>50232</InternalLeadID><InternalPartnerID>50221</InternalPartnerID></RECORD></tdLeadBusinessLinks>" +
            "<tdCustomers><RECORD><CustomerID>50233</CustomerID></RECORD></tdCustomers><tdHosting><RECORD><Name1>Hosting 52</Name1></RECORD></tdHosting><PackageData>" +
            "<PackageID>50221</PackageID><PackageName>Global.ON!</PackageName><UserCount1>0</UserCount1><UserCount3>0</UserCount3><UserCount5>2</UserCount5>" +
            "<UserCount10>0</UserCount10></PackageData><tdGeneralProperties><RECORDSET></RECORDSET></tdGeneralProperties></DlgParams>";
        try
        {
            Assert.Equal("OK", BusinessLinkEntryTests.gsCall(moApp, "UpdateHosting", "P-50221", 140, sParams));
            // The active contract 50222 must end even though the inactive contract 50221 is also
            // there.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Active", "tdSalesOrderContracts", "ContractID=50222"));
            // Any contract of this customer other than the two seeded ones is the new one; 0 means
            // none was made.
            int lNewContractID = DataMethods.glGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContracts", Customer + " AND ContractID NOT IN (50221, 50222)");
            Assert.NotEqual(0, lNewContractID);
            // Exactly one contract order row shows the new contract has been invoiced once.
            Assert.Equal(1, mlCount(oClientInfo, "tdSalesOrderContractOrders", "ContractID=" + lNewContractID));
        }
        finally
        {
            mClean();
        }
    }

    // An order of the portal's order type 2 without a form of its own is archived with the form of
    // its type's print variant.
    [Fact]
    public void OrderOfType2IsArchivedWithTheFormOfItsPrintVariant()
    {
        var oClientInfo = goSession();
        // Documents are found by the order number in their description, and their binaries are
        // deleted before the document rows.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdDocumentBinary WHERE DocumentID IN (SELECT DocumentID FROM tdDocuments WHERE DocumentDesc LIKE '%AB-50301%')",
            "DELETE FROM tdDocuments WHERE DocumentDesc LIKE '%AB-50301%'", "DELETE FROM tdSalesOrderPos WHERE OrderID=50301", "DELETE FROM tdSalesOrders WHERE OrderID=50301");
        mClean();
        // The order is of type 2 and its row sets no form, so the form has to come from the type's
        // print variant; one position of product 9471 with quantity 2.
        Exec(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, CurrUnit, Language) VALUES (50301, 'AB-50301', 2, 9470, '9470', 'EUR', 'D')",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, ProductID, Quantity, PosIndex, PosType, ProductNumber, Name1, Unit, Price, PriceS) " +
                "VALUES (50301, 50301, 9471, 2, 1, 1, 'P-9471', 'Druckwalze', 'Stk', 10, 20)");
        // A unique temporary document path with the per-database subfolder; both are deleted in
        // finally.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "ad" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
        try
        {
            // Returns the ID of the stored document; the assert treats 0 as no document created.
            int lDocumentID = dorrador.FrontendApp.Print.ToolFunctions.glCreateOrderDocument(oClientInfo, 50301, 0, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales,
                true, "", "", "", true);
            Assert.NotEqual(0, lDocumentID);
            // The document's description carries the order number, which ties it to order 50301.
            Assert.Contains("AB-50301", DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" + lDocumentID));
        }
        finally
        {
            Directory.Delete(oClientInfo.sDocPath, true);
            mClean();
        }
    }

    // The client version of a Konfipay login is the version web/dorrador.xml names.
    [Fact]
    public void KonfipayCredentialsCarryTheVersionOfTheVersionFile()
    {
        var oClientInfo = goSession();
        // Goes four folders up from the test binaries and into web, where the version file is read
        // from.
        oClientInfo.sAppPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web");
        var oCredentials = new dorrador.BusinessTasks.Accounting.Konfipay.Credentials(oClientInfo, "key50");
        // The expected "3.0" has to match the version that web/dorrador.xml names, so a change to
        // that file needs this value changed too.
        Assert.Equal("3.0", oCredentials.ClientVersion);
    }
}
