/*
 * Runs report classes against rows this class inserts and then compares the returned recordset
 * columns and footer texts with the values those rows should give. xUnit creates a new instance
 * for each test, so the constructor inserts a fresh set of rows before every test and Dispose
 * removes them afterwards. All rows share the ID range 26100001..26100099, the tag "h1" and the
 * year 2032, so the `masDelete` statements can find them by key. Each test calls a report by its
 * reporting name through `mrsRun` or `goReport`, passing a dialog string of XML elements. Some
 * tests add rows or session-cache values part way through, and `masDelete` also covers those rows.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using Xunit;

// The report rows of 122 (base lists), 040 (portal entries), 044 (shop connector log)
// and 039 (chief info per order source) run as the report viewer runs them, on the "h1" data
// each test makes (IDs 26100001..26100099, year 2032) and removes again.
public class ReportRowsBaseListsTests : IDisposable
{
    /// <summary>
    /// Hands the run on to ReportRowsTests.mrsRun unchanged, so every report here is run the same
    /// way as in that class.
    /// </summary>
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);

    /// <summary>
    /// Shorthand for executing one SQL statement on the session's connection; any result count is
    /// discarded.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    /// <summary>
    /// Deletes rows by their fixed IDs, by the "h1" names, or by the '%-h1' suffix of order
    /// sources. It also covers rows that single tests add later: the reporting setting and its
    /// columns, the bank data, supplier S-h1-3 (ID 26100003, inside the range) and the extra
    /// catalog link under catalog 26100001.
    /// </summary>
    static readonly string[] masDelete =
    {
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 26100001 AND 26100099", "DELETE FROM tdContacts WHERE ContactID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdTaxBusinessPartners WHERE TaxID BETWEEN 26100001 AND 26100099", "DELETE FROM tdRevenueCodesAddr WHERE RevenueCode=26100001",
        "DELETE FROM tdExpenseCodesAddr WHERE ExpenseCode=26100001", "DELETE FROM tdCustomerGroups WHERE CustomerGroupName='KG h1'",
        "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 26100001 AND 26100099", "DELETE FROM tdSuppliers WHERE SupplierID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdProductTypes WHERE ProductTypeID=26100001", "DELETE FROM tdProducts WHERE ProductID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdProductCombinations WHERE MainProductID=26100001", "DELETE FROM tdProductCustomers WHERE CustomerID=26100001",
        "DELETE FROM tdProductCustomerPrices WHERE PriceID BETWEEN 26100001 AND 26100099", "DELETE FROM tdProductSuppliers WHERE SupplierID=26100001",
        "DELETE FROM tdProductSupplierPrices WHERE SupplierID=26100001", "DELETE FROM tdBankDataS WHERE BankDataID=26100001",
        "DELETE FROM tsReportingSettings WHERE SettingID=26100001", "DELETE FROM tsReportingSettingCols WHERE SettingID=26100001", "DELETE FROM tdProductSupplierDiscounts WHERE SupplierID=26100001",
        "DELETE FROM tdProductUsages WHERE ProductUsageID=26100001", "DELETE FROM tdProductProducts WHERE MainProductID=26100002",
        "DELETE FROM tdManufacturers WHERE ManufacturerID BETWEEN 26100001 AND 26100099", "DELETE FROM tdRepresentatives WHERE RepresentativeID=26100001",
        "DELETE FROM tdEUVATCheck WHERE SupplierID BETWEEN 26100001 AND 26100099", "DELETE FROM tdEUVATErrorCode WHERE CodeID=26100001",
        "DELETE FROM tdSCShops WHERE ShopID=26100001", "DELETE FROM tdSCLogging WHERE ShopID=26100001",
        "DELETE FROM tdSalesOrderSources WHERE SourceName LIKE '%-h1'", "DELETE FROM tdSalesOrders WHERE OrderID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdStatSalesDetail WHERE StatID BETWEEN 26100001 AND 26100099", "DELETE FROM tdStatSalesCustomerGroups WHERE CustomerGroup='KG h1'", "DELETE FROM tdProjects WHERE ProjectID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdProjectOrderPos WHERE ProjectID BETWEEN 26100001 AND 26100099", "DELETE FROM tdDocumentCatalogs WHERE CatalogID BETWEEN 26100001 AND 26100099",
        "DELETE FROM tdDocuments WHERE DocumentID BETWEEN 26100001 AND 26100099", "DELETE FROM tdDocumentCatalogDocuments WHERE CatalogID BETWEEN 26100001 AND 26100099",
    };

    // Addresses A (customer, portal, one portal contact with a memo) and B (customer, two
    // contacts, one inactive), C (inactive) and D (supplier's and representative's address).
    static readonly string[] masInsert =
    {
        @"INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, Street, PostalCode, City, PhoneNr, MemoText, CMSEntry, InActive) VALUES
          (26100001, 'A-h1-1', 'Adr h1 A', 'Alpha h1 GmbH', 'Weg 1', '10001', 'Aberg', '0301', 'Memo h1', -1, 0),
          (26100002, 'A-h1-2', 'Adr h1 B', 'Beta h1 KG', NULL, '20002', 'Bstadt', NULL, NULL, 0, 0),
          (26100003, 'A-h1-3', 'Adr h1 C', 'Gamma h1 alt', NULL, NULL, NULL, NULL, NULL, -1, -1),
          (26100004, 'A-h1-4', 'Adr h1 D', 'Delta h1 Lieferant', NULL, NULL, 'Dorf', NULL, NULL, 0, 0),
          (26100005, 'A-h1-5', 'Adr h1 E', 'Epsilon h1 alt', NULL, NULL, NULL, NULL, NULL, 0, -1)",
        @"INSERT INTO tdContacts (ContactID, AddressID, ContactNumber, Matchcode, LastName, FirstName, PhoneNr, BirthDate, CMSEntry, InActive) VALUES
          (26100001, 26100001, 'C-h1-1', 'Kontakt h1', 'Kurz', 'Karl', '0302', '1980-03-10', -1, 0),
          (26100002, 26100002, 'C-h1-2', 'Kontakt h1 B', 'Lang', 'Lena', NULL, '1990-03-05', 0, 0),
          (26100003, 26100002, 'C-h1-3', 'Kontakt h1 C', 'Alt', 'Anton', NULL, '1970-03-07', -1, -1),
          (26100004, 26100004, 'C-h1-4', 'Kontakt h1 D', 'Mai', 'Mia', NULL, '1985-05-01', 0, 0),
          (26100005, 26100005, 'C-h1-5', 'Kontakt h1 E', 'Ende', 'Emil', NULL, NULL, 0, 0)",
        "INSERT INTO tdTaxBusinessPartners (TaxID, TaxDesc, SalesTax) VALUES (26100001, 'Inland h1', -1), (26100002, 'Vorsteuer h1', 0)",
        "INSERT INTO tdRevenueCodesAddr (RevenueCode, RevenueCodeDesc) VALUES (26100001, 'Erlös h1')",
        "INSERT INTO tdExpenseCodesAddr (ExpenseCode, ExpenseCodeDesc) VALUES (26100001, 'Aufwand h1')",
        "INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupDesc) VALUES ('KG h1', 'Kunden h1')",
        "INSERT INTO tdRepresentatives (RepresentativeID, AddressID, RepresentativeNumber) VALUES (26100001, 26100004, 'V-h1-1')",
        @"INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, CustomerGroup, Taxation, RevenueCode, CreditLimit, Representative) VALUES
          (26100001, 'K-h1-1', 26100001, 'KG h1', 26100001, 26100001, 5000, 26100001), (26100002, 'K-h1-2', 26100002, 'KG h1', 26100002, 0, 0, 26100001)",
        @"INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID, SupplierGroup, Taxation, ExpenseCode, EUVATNumber, TaxEUCountry) VALUES
          (26100001, 'S-h1-1', 26100004, 'L26', 26100002, 26100001, 'AT26100001', 'AT'), (26100002, 'S-h1-2', 26100002, 'L26', 26100002, 0, 'DE26100002', NULL)",
        "INSERT INTO tdEUVATErrorCode (CodeID, Description) VALUES (26100001, 'Ungültig h1')",
        @"INSERT INTO tdEUVATCheck (SupplierID, EUVATNumber, TaxEUCountry, EUVATErrorCode, EUVATCheckDate, EUVATResultName, EUVATResultCity) VALUES
          (26100001, 'AT26100001', 'AT', 26100001, '2032-01-05', 'A', 'B'), (26100002, 'DE26100002', 'DE', 26100001, '2032-01-05', 'A', 'A')",
        // Set P-h1-1 of two P-h1-2 and one P-h1-3; P-h1-3 goes with P-h1-2 as an extra product.
        "INSERT INTO tdProductTypes (ProductTypeID, ProductTypeDesc, IsCombination) VALUES (26100001, 'Set h1', -1)",
        "INSERT INTO tdManufacturers (ManufacturerID, ManufacturerName) VALUES (26100001, 'Hersteller h1 A'), (26100002, 'Hersteller h1 B')",
        @"INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, BaseUnit, ProductType, ManufacturerID) VALUES
          (26100001, 'P-h1-1', 'Set h1', 'Set h1', 'Stk', 26100001, 0), (26100002, 'P-h1-2', 'Teil h1 B', 'Teil B', 'Stk', 0, 26100001),
          (26100003, 'P-h1-3', 'Teil h1 C', 'Teil C', 'Stk', 0, 26100001)",
        "INSERT INTO tdProductCombinations (MainProductID, SubProductID, Quantity, Unit) VALUES (26100001, 26100002, 2, 'Stk'), (26100001, 26100003, 1, 'Stk')",
        "INSERT INTO tdProductCustomers (CustomerID, ProductID, CurrUnit, ReferenceNumber) VALUES (26100001, 26100002, 'EUR', 'REF-h1')",
        "INSERT INTO tdProductCustomerPrices (PriceID, CustomerID, ProductID, Quantity, Price) VALUES (26100001, 26100001, 26100002, 1, 12), (26100002, 26100001, 26100002, 10, 11)",
        "INSERT INTO tdProductSuppliers (ProductID, SupplierID, ProductPurchaseNumber, Price, Discount, CurrUnit, PriceUnit) VALUES (26100002, 26100001, 'B-h1', 10, 10, 'EUR', 1)",
        "INSERT INTO tdProductSupplierPrices (PriceID, SupplierID, ProductID, Quantity, Price) VALUES (26100001, 26100001, 26100002, 10, 9), (26100002, 26100001, 26100002, 50, 8)",
        "INSERT INTO tdProductSupplierDiscounts (DiscountID, SupplierID, ProductID, Quantity, Discount) VALUES (26100001, 26100001, 26100002, 10, 15)",
        "INSERT INTO tdProductUsages (ProductUsageID, ProductUsageDesc) VALUES (26100001, 'Zubehör h1')",
        "INSERT INTO tdProductProducts (MainProductID, SubProductID, RelationType, Quantity) VALUES (26100002, 26100003, 26100001, 1)",
        "INSERT INTO tdSCShops (ShopID, ShopDesc) VALUES (26100001, 'Shop h1')",
        @"INSERT INTO tdSCLogging (ShopID, LogTime, LogType, SalesOrderRef, LogMessage) VALUES (26100001, '2032-02-01 10:00', 1, '26100001', 'Fehler h1'),
          (26100001, '2032-02-01 11:00', 4, NULL, 'Info h1'), (26100001, '2032-02-03 09:00', 2, NULL, 'Warnung h1')",
        // Four orders of 2032: two from the web shop, one by phone, one without a source.
        "INSERT INTO tdSalesOrderSources (SourceName, SourceDesc) VALUES ('WEB-h1', 'Webshop h1'), ('TEL-h1', 'Telefon h1')",
        @"INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID, OrderSource, ProjectID, OrderTypeDesc, BookingDate, OrderSumGross, TaxSum, CurrUnit) VALUES
          (26100001, 'AB-h1-1', 26100001, 'WEB-h1', 26100001, 'Auftrag', '2032-01-10', 119, 19, 'EUR'),
          (26100002, 'AB-h1-2', 26100001, 'TEL-h1', 0, NULL, NULL, 0, 0, NULL), (26100003, 'AB-h1-3', 26100002, 'WEB-h1', 0, NULL, NULL, 0, 0, NULL),
          (26100004, 'AB-h1-4', 26100002, NULL, 0, NULL, NULL, 0, 0, NULL)",
        @"INSERT INTO tdStatSalesDetail (StatID, OrderID, OrderPosID, SalesDate, SalesPeriod, CustomerID, ProductID, CustomerGroup, Quantity, Turnover, Revenue) VALUES
          (26100001, 26100001, 26100001, '2032-01-10', 2032001, 26100001, 26100002, 'KG h1', 2, 24, 4), (26100002, 26100002, 26100002, '2032-02-10', 2032002, 26100001, 26100002, 'KG h1', 1, 12, 2),
          (26100003, 26100003, 26100003, '2032-02-11', 2032002, 26100002, 26100003, 'KG h1', 3, 30, 6), (26100004, 26100004, 26100004, '2032-03-01', 2032003, 26100002, 26100003, 'KG h1', 1, 10, 1)",
        // the customer groups' totals as the statistics reorganisation sums them
        "INSERT INTO tdStatSalesCustomerGroups (CustomerGroup, SalesPeriod, Quantity, Turnover, Revenue) VALUES ('KG h1', 2032001, 2, 24, 4), ('KG h1', 2032002, 4, 42, 8), ('KG h1', 2032003, 1, 10, 1)",
        // Project A (open, with the order AB-h1-1 and 10 of costs on its order positions) and B (completed)
        @"INSERT INTO tdProjects (ProjectID, ProjectNumber, Matchcode, CustomerID, DivisionNr, IsCompleted) VALUES
          (26100001, 'PR-h1-1', 'Projekt h1 A', 26100001, 1, 0), (26100002, 'PR-h1-2', 'Projekt h1 B', 26100002, 1, -1)",
        "INSERT INTO tdProjectOrderPos (ProjectID, Quantity, Price) VALUES (26100001, 2, 5)",
        "INSERT INTO tdDocumentCatalogs (CatalogID, CatalogDesc, CatalogTree) VALUES (26100001, 'Katalog h1', '26100001.'), (26100002, 'Unterkatalog h1', '26100001.26100002.')",
        @"INSERT INTO tdDocuments (DocumentID, DocumentDesc, UserName, CreationDate, DocumentDate) VALUES (26100001, 'Dok h1 A', 'ADM', '2032-01-02', '2032-01-01'),
          (26100002, 'Dok h1 B', 'ADM', '2032-01-03', '2032-01-02')",
        "INSERT INTO tdDocumentCatalogDocuments (CatalogID, DocumentID) VALUES (26100001, 26100001), (26100002, 26100002)",
    };

    /// <summary>
    /// Set by the field initializer, which runs before the constructor body, so the constructor's
    /// SQL already has a session to use.
    /// </summary>
    readonly ClientInfo moClientInfo = goSession();

    /// <summary>
    /// Runs once per test because xUnit creates one instance per test method.
    /// </summary>
    public ReportRowsBaseListsTests()
    {
        // Deleting first clears rows left behind when an earlier run stopped before Dispose, so
        // the inserts below do not collide with existing keys.
        foreach (string s in masDelete) Exec(moClientInfo, s);
        // The statements run in array order, so rows that later statements refer to by ID are
        // inserted first (addresses before contacts, customers and suppliers, for example).
        foreach (string s in masInsert) Exec(moClientInfo, s);
    }

    /// <summary>
    /// xUnit calls this after each test, whether it passed or failed, so the rows of one test never
    /// reach the next.
    /// </summary>
    public void Dispose()
    {
        // Reuses the same delete list, so anything that a test inserted within those keys is
        // removed as well.
        foreach (string s in masDelete) Exec(moClientInfo, s);
    }

    /// <summary>
    /// Returns the description texts of a report's footer items in their collection order, so tests
    /// can compare labels and formatted totals as one array.
    /// </summary>
    static string[] masFooter(ClientInfo oClientInfo, string sReport, string sDialog)
    {
        // `goGetRptFooter` takes this by reference; whatever it writes back is not used here.
        string sRepeat = "";
        var a = new System.Collections.Generic.List<string>();
        // The dialog is wrapped in DlgParams here, just as `mrsRun` callers pass only the inner
        // elements, and a fresh report object is created for every call.
        foreach (clsRptFooterItem o in goReport(oClientInfo, sReport).goGetRptFooter(oClientInfo, "<DlgParams>" + sDialog + "</DlgParams>", ref sRepeat).gcolGetItems()) a.Add(o.sDesc);
        return a.ToArray();
    }

    // 122 address lists and birthdays, 040 portal entries: active addresses only (C is inactive),
    // customers' addresses with their numbers, contacts and memos under their address, the
    // portal column of the optional fields, the portal contacts counted in the footer.
    [Fact]
    public void AddressListsShowActiveAddressesWithContactsMemosAndPortalAccess()
    {
        // All tests work on the fixture's session, which is the same one that inserted the rows.
        var oCI = moClientInfo;
        // The matchcode range from "Adr h1" to "Adr h1 Z" takes in all five inserted addresses, so
        // only the active and use filters decide which ones appear.
        const string sMatch = "<txtMatchcodeFrom>Adr h1</txtMatchcodeFrom><txtMatchcodeTo>Adr h1 Z</txtMatchcodeTo>";
        // With cboUse 0, C and E (InActive -1) are dropped, leaving A, B and D in address-number
        // order.
        var rs = mrsRun(oCI, "AddressInfo", "<cboUse>0</cboUse><cboOrder>a.AddressNumber</cboOrder>" + sMatch);
        Assert.Equal(new[] { "A-h1-1", "A-h1-2", "A-h1-4" }, gasColumn(rs, "AddressNumber"));
        // The postal code comes with a leading "&nbsp;"; D has no postal code, so only the prefix
        // remains.
        Assert.Equal(new[] { "&nbsp;10001", "&nbsp;20002", "&nbsp;" }, gasColumn(rs, "PostalCode"));
        Assert.Equal(new[] { "x", "", "" }, gasColumn(rs, "CASE"));   // the optional field "Portal"
        // Use 1 keeps only addresses that have a customer: A and B. C would pass the inactive
        // switch but has no customer row.
        rs = mrsRun(oCI, "AddressInfo", "<cboUse>1</cboUse><cboOrder>a.AddressNumber</cboOrder><chkShowInactive>-1</chkShowInactive>" + sMatch);
        Assert.Equal(new[] { "A-h1-1", "A-h1-2" }, gasColumn(rs, "AddressNumber"));

        // Both inactive switches at 0 keep inactive addresses and contacts out, so contact Anton
        // (inactive, under B) is missing below.
        const string sUse = "<cboShowInactiveAdress>0</cboShowInactiveAdress><cboShowInactiveCusSupPros>0</cboShowInactiveCusSupPros><cboOrder>Matchcode</cboOrder>";
        // Use 7 with contacts and memos gives one row for each address, one for each active
        // contact and one for each memo. Here that is seven rows: A, Karl, A's memo, B, Lena, D,
        // Mia.
        rs = mrsRun(oCI, "AddressesList", "<cboUse>7</cboUse><chkShowContacts>-1</chkShowContacts><chkShowMemos>-1</chkShowMemos>" + sUse + sMatch);
        // Address text appears only on address rows and memo text only on memo rows; contact rows
        // keep this column empty. B has no memo, so it has no memo row.
        Assert.Equal(new[] { "<B>Adr h1 A  (A-h1-1)</B><BR>Alpha h1 GmbH<BR>Weg 1<BR>10001 Aberg<BR>", "", "<I>Memo h1</I>",
            "<B>Adr h1 B  (A-h1-2)</B><BR>Beta h1 KG<BR>20002 Bstadt<BR>", "", "<B>Adr h1 D  (A-h1-4)</B><BR>Delta h1 Lieferant<BR>Dorf<BR>", "" }, gasColumn(rs, "fldColumnAddress"));
        // The contact column is filled only on contact rows, with the birth date in dd.MM.yyyy.
        Assert.Equal(new[] { "", "<B>Kontakt h1  (C-h1-1)</B><BR>Kurz, Karl <BR>Geburtsdatum: 10.03.1980<BR>", "", "", "<B>Kontakt h1 B  (C-h1-2)</B><BR>Lang, Lena <BR>Geburtsdatum: 05.03.1990<BR>", "",
            "<B>Kontakt h1 D  (C-h1-4)</B><BR>Mai, Mia <BR>Geburtsdatum: 01.05.1985<BR>" }, gasColumn(rs, "fldColumnContact"));
        // Row 0 is A's address row, which carries its phone number 0301.
        Assert.Equal("Telefon: 0301<BR>", gasColumn(rs, "fldColumnPhone")[0]);
        // Use 1 with column layout lists the customers' addresses A and B and shows their customer
        // numbers.
        rs = mrsRun(oCI, "AddressesList", "<cboUse>1</cboUse><chkColumnLayout>-1</chkColumnLayout><chkShowMemos>-1</chkShowMemos>" + sUse + sMatch);
        Assert.Equal(new[] { "K-h1-1", "K-h1-2" }, gasColumn(rs, "fldColumnClientNumber"));
        // inactive addresses asked for: C without contacts in one line (not one more for the
        // memos), the contact lines of D and E with their address marked inactive or not
        rs = mrsRun(oCI, "AddressesList", "<cboUse>7</cboUse><cboShowInactiveAdress>2</cboShowInactiveAdress><cboShowInactiveCusSupPros>0</cboShowInactiveCusSupPros>"
            + "<cboOrder>Matchcode</cboOrder><chkColumnLayout>-1</chkColumnLayout><chkShowContacts>-1</chkShowContacts><chkShowMemos>-1</chkShowMemos>"
            + "<txtMatchcodeFrom>Adr h1 C</txtMatchcodeFrom><txtMatchcodeTo>Adr h1 E</txtMatchcodeTo>");
        // C, D and E are each listed once, by matchcode, which shows that inactive addresses are
        // included when asked for.
        Assert.Equal(new[] { "<B>Adr h1 C</B>", "<B>Adr h1 D</B>", "<B>Adr h1 E</B>" }, gasColumn(rs, "fldAddress0"));
        // This column marks the inactive addresses, C and E, with "x".
        Assert.Equal(new[] { "x", "", "x" }, gasColumn(rs, "fldAddress28"));
        // C has no contacts, so its cell stays empty; D and E show their contacts' last names.
        Assert.Equal(new[] { "", "Mai", "Ende" }, gasColumn(rs, "fldContact3"));

        // In the March 2032 window only Lena (05.03.) and Karl (10.03.) are listed. Anton is
        // inactive, Mia's birthday is in May and Emil has no birth date.
        rs = mrsRun(oCI, "BirthdayList", "<cboUse>7</cboUse><txtBirthDateFrom>01.03.2032</txtBirthDateFrom><txtBirthDateTo>31.03.2032</txtBirthDateTo>"
            + "<chkShowAge>-1</chkShowAge><chkShowCompanyName>-1</chkShowCompanyName>" + sMatch);
        Assert.Equal(new[] { "Lang", "Kurz" }, gasColumn(rs, "LastName"));
        // The ages are counted to the 2032 birthday: 2032 − 1990 = 42 for Lang and 2032 − 1980 =
        // 52 for Kurz.
        Assert.Equal(new[] { "42", "52" }, gasColumn(rs, "Age"));
        // The company name is the matchcode of the contact's address.
        Assert.Equal(new[] { "Adr h1 B", "Adr h1 A" }, gasColumn(rs, "CompanyName"));

        // The address-number range "A-h1".."A-h1-9" covers all five addresses; chkWithContacts
        // adds a row for each portal contact under its address.
        const string sPortal = "<cboOrder>a.AddressNumber</cboOrder><chkWithContacts>-1</chkWithContacts><txtAddressNumberFromExt>A-h1</txtAddressNumberFromExt><txtAddressNumberToExt>A-h1-9</txtAddressNumberToExt>";
        rs = mrsRun(oCI, "CMSEntry", sPortal);
        // Only A is both active and a portal entry. Its contact's row leaves the address number
        // empty.
        Assert.Equal(new[] { "A-h1-1", "" }, gasColumn(rs, "AddressNumber"));
        Assert.Equal(new[] { "", "C-h1-1, Kontakt h1" }, gasColumn(rs, "Contact"));
        // The footer gives two empty descriptions, then the label "Gesamt" and the count.
        Assert.Equal(new[] { "", "", "Gesamt", "2" }, masFooter(oCI, "CMSEntry", sPortal));
    }

    // 122 set lists without a sort option: the parts of the set and where they are used.
    [Fact]
    public void CombinationListsShowTheirRowsWithoutASortOption()
    {
        // With an empty cboOrder the report sorts nothing, so the parts come back in any order.
        var oCI = moClientInfo;
        const string sProducts = "<txtProductFromExt>P-h1</txtProductFromExt><txtProductToExt>P-h1-9</txtProductToExt>";
        // The product range covers all three inserted products; only P-h1-1 is a set, so its two
        // parts are listed.
        string[] asParts = gasColumn(mrsRun(oCI, "CombinationsList", "<cboOrder></cboOrder>" + sProducts), "ProductNumber");
        // Sorting before the comparison makes the assertion independent of the unsorted row order.
        Array.Sort(asParts);
        Assert.Equal(new[] { "P-h1-2", "P-h1-3" }, asParts);
        // The usage list groups by the part's product ID, one group for each of the two parts.
        Assert.Equal(new[] { "26100002", "26100003" }, gasColumn(mrsRun(oCI, "CombinationsUsageList", "<cboOrder></cboOrder>" + sProducts), "RptGroupValue"));
    }

    // 122 product lists: a set's parts and where a part is used, a customer's products with
    // their scaled prices, a supplier's conditions with the cost price after discount, extra
    // products both ways, and manufacturers with their products.
    [Fact]
    public void ProductListsShowSetsCustomerPricesSupplierCostPricesAndExtraProducts()
    {
        // Uses the same data as the previous test, but with explicit sort orders, so each position
        // can be checked.
        var oCI = moClientInfo;
        const string sProducts = "<txtProductFromExt>P-h1</txtProductFromExt><txtProductToExt>P-h1-9</txtProductToExt>";
        // Sorted by set number and then part number: P-h1-2 with quantity 2, then P-h1-3 with
        // quantity 1.
        var rs = mrsRun(oCI, "CombinationsList", "<cboOrder>pm.ProductNumber, sp.ProductNumber</cboOrder>" + sProducts);
        Assert.Equal(new[] { "P-h1-2", "P-h1-3" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "Quantity"));
        rs = mrsRun(oCI, "CombinationsUsageList", "<cboOrder>ProductNumber</cboOrder>" + sProducts);
        Assert.Equal(new[] { "26100002", "26100003" }, gasColumn(rs, "RptGroupValue"));
        // Both parts belong to the one set, P-h1-1.
        Assert.Equal(new[] { "P-h1-1", "P-h1-1" }, gasColumn(rs, "ProductNumber"));

        // The customer range K-h1..K-h1-9 selects K-h1-1, the only customer with product rows; the
        // group value is its customer ID.
        rs = mrsRun(oCI, "CustomerProductsList", "<cboOrder>tdProducts.ProductNumber</cboOrder><cboActiveProducts>0</cboActiveProducts><cboActiveCustomers>0</cboActiveCustomers>"
            + "<txtCustomerFromExt>K-h1</txtCustomerFromExt><txtCustomerToExt>K-h1-9</txtCustomerToExt>");
        Assert.Equal(new[] { "26100001", "26100001" }, gasColumn(rs, "RptGroupValue"));
        // Both scale prices of product P-h1-2 are listed: 11 from a quantity of 10 and 12 from a
        // quantity of 1.
        Assert.Equal(new[] { "11", "12" }, gasColumn(rs, "Price"));
        Assert.Equal(new[] { "10", "1" }, gasColumn(rs, "Quantity"));
        // The same two price rows seen from the product side, this time in the order 12, 11.
        rs = mrsRun(oCI, "ProductCustomersList", "<cboOrder>tdCustomers.CustomerNumber</cboOrder>" + sProducts);
        Assert.Equal(new[] { "K-h1-1", "K-h1-1" }, gasColumn(rs, "CustomerNumber"));
        Assert.Equal(new[] { "12", "11" }, gasColumn(rs, "Price"));

        // Price reduction 0 gives only the supplier condition itself: price 10 less the 10 %
        // discount gives a cost price of 10 × 0.9 = 9.
        rs = mrsRun(oCI, "ProductSuppliersList", "<cboOrder>tdSuppliers.SupplierNumber</cboOrder><cboPriceReduction>0</cboPriceReduction>" + sProducts);
        Assert.Equal(new[] { "S-h1-1" }, gasColumn(rs, "SupplierNumber"));
        Assert.Equal(new[] { "9,0000" }, gasColumn(rs, "CostPrice"));
        // the scale prices follow the condition, each less the supplier's discount of 10 %
        rs = mrsRun(oCI, "ProductSuppliersList", "<cboOrder>tdSuppliers.SupplierNumber, sp.Quantity</cboOrder><cboPriceReduction>1</cboPriceReduction>" + sProducts);
        // With price reduction 1, the condition (minimum 0) comes first, followed by the scale
        // prices from 10 and 50 pieces.
        Assert.Equal(new[] { "10,00", "9,00", "8,00" }, gasColumn(rs, "Price"));
        // Each price less 10 %: 10 → 9, 9 → 8.1, 8 → 7.2, shown with four decimals.
        Assert.Equal(new[] { "9,0000", "8,1000", "7,2000" }, gasColumn(rs, "CostPrice"));
        Assert.Equal(new[] { "0", "10", "50" }, gasColumn(rs, "MinQuantity"));
        // Looks at the same condition from the supplier side, for the suppliers S-h1..S-h1-9.
        const string sSupplier = "<cboOrder>tdProducts.ProductNumber</cboOrder><txtSupplierFromExt>S-h1</txtSupplierFromExt><txtSupplierToExt>S-h1-9</txtSupplierToExt>";
        rs = mrsRun(oCI, "SupplierProductsList", "<cboPriceReduction>0</cboPriceReduction>" + sSupplier);
        Assert.Equal(new[] { "P-h1-2" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "10,00" }, gasColumn(rs, "Price"));
        Assert.Equal(new[] { "9,0000" }, gasColumn(rs, "CostPrice"));
        // a scale discount of 15 % from 10 pieces takes the place of the 10 %
        rs = mrsRun(oCI, "SupplierProductsList", "<cboPriceReduction>2</cboPriceReduction>" + sSupplier);
        // With price reduction 2 the scale discounts are listed: the base 10 % and 15 % from 10
        // pieces.
        Assert.Equal(new[] { "10", "15" }, gasColumn(rs, "Discount"));
        // The 15 % row gives 10 × 0.85 = 8.5, compared with 9 for the plain 10 %.
        Assert.Equal(new[] { "9,0000", "8,5000" }, gasColumn(rs, "CostPrice"));

        const string sExtra = "<txtProductNumberFromExt>P-h1</txtProductNumberFromExt><txtProductNumberToExt>P-h1-9</txtProductNumberToExt>";
        // Relation type 1 lists the extra product of P-h1-2, which is P-h1-3, with the usage
        // description taken from the relation row.
        rs = mrsRun(oCI, "ProductsExtraProducts", "<cboRelationType>1</cboRelationType>" + sExtra);
        Assert.Equal(new[] { "P-h1-3" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "Zubehör h1" }, gasColumn(rs, "ProductUsageDesc"));
        // Relation type 2 looks in the other direction and finds P-h1-2 as the main product of
        // P-h1-3.
        rs = mrsRun(oCI, "ProductsExtraProducts", "<cboRelationType>2</cboRelationType>" + sExtra);
        Assert.Equal(new[] { "P-h1-2" }, gasColumn(rs, "ProductNumber"));

        // The manufacturer range is given by ID and covers both inserted manufacturers.
        const string sMan = "<txtManufacturerFrom>26100001</txtManufacturerFrom><txtManufacturerTo>26100002</txtManufacturerTo>";
        Assert.Equal(new[] { "Hersteller h1 A", "Hersteller h1 B" }, gasColumn(mrsRun(oCI, "ManufacturersList", sMan), "ManufacturerName"));
        // With products included, each manufacturer row is repeated for each of its products; B
        // has none and keeps one row with an empty product number.
        rs = mrsRun(oCI, "ManufacturersList", "<chkProducts>-1</chkProducts>" + sMan);
        // the report sorts by manufacturer only: A's two products come in either order, then B without products
        string[] asProducts = gasColumn(rs, "ProductNumber");
        // Only the first two entries (A's products) are sorted; B's empty entry stays last.
        Array.Sort(asProducts, 0, 2, StringComparer.Ordinal);
        Assert.Equal(new[] { "P-h1-2", "P-h1-3", "" }, asProducts);
    }

    // 122 FMS lists: customers with sales tax (K-h1-2's tax kind has none) and suppliers without,
    // with their revenue and expense codes; a representative's customers; the EU VAT checks of
    // suppliers with a foreign number (S-h1-2 is German).
    [Fact]
    public void FmsListsShowTaxKindsCodesRepresentativesAndForeignVatChecks()
    {
        // The FMS lists filter by tax kind through the customer's or supplier's Taxation ID.
        var oCI = moClientInfo;
        // K-h1-2 uses tax kind 26100002, which has SalesTax 0, so only K-h1-1 remains; its revenue
        // code and group descriptions come from the inserted code rows.
        var rs = mrsRun(oCI, "FMSCustomersList", "<cboShowInActive>0</cboShowInActive><txtCustomerNoFromExt>K-h1</txtCustomerNoFromExt><txtCustomerNoToExt>K-h1-9</txtCustomerNoToExt>");
        Assert.Equal(new[] { "K-h1-1" }, gasColumn(rs, "CustomerNumber"));
        Assert.Equal(new[] { "Erlös h1" }, gasColumn(rs, "RevenueCodeDesc"));
        Assert.Equal(new[] { "Kunden h1" }, gasColumn(rs, "CustomerGroupDesc"));
        // S-h1-1 uses tax kind 26100002 without sales tax, so it is listed with its expense code
        // and tax description.
        rs = mrsRun(oCI, "FMSSuppliersList", "<txtSuppliersFromExt>S-h1-1</txtSuppliersFromExt><txtSuppliersToExt>S-h1-1</txtSuppliersToExt>");
        Assert.Equal(new[] { "S-h1-1" }, gasColumn(rs, "SupplierNumber"));
        Assert.Equal(new[] { "Aufwand h1" }, gasColumn(rs, "ExpenseCodeDesc"));
        Assert.Equal(new[] { "Vorsteuer h1" }, gasColumn(rs, "TaxDesc"));

        // This list has no tax filter, so both suppliers appear, each with the matchcode of its
        // own address (D and B).
        rs = mrsRun(oCI, "SuppliersList", "<cboOrder>SupplierNumber</cboOrder><txtSupplierFromExt>S-h1</txtSupplierFromExt><txtSupplierToExt>S-h1-9</txtSupplierToExt>");
        Assert.Equal(new[] { "S-h1-1", "S-h1-2" }, gasColumn(rs, "SupplierNumber"));
        Assert.Equal(new[] { "Adr h1 D", "Adr h1 B" }, gasColumn(rs, "Matchcode"));
        // with the IBAN column shown (the user's report setting) the suppliers' bank data joins in
        Exec(oCI, "INSERT INTO tsReportingSettings (SettingID, ReportingSettingName, UserName) VALUES (26100001, 'SuppliersList', "
            + DataTools.gsStr2Sql(oCI.oClientProperties.sCurrentUser) + ")");
        Exec(oCI, "INSERT INTO tsReportingSettingCols (SettingID, ShowCol, ColDesc) VALUES (26100001, -1, 'IBAN')");
        // Bank data exists only for S-h1-1, so S-h1-2 gets empty IBAN and mandate cells.
        Exec(oCI, "INSERT INTO tdBankDataS (BankDataID, SupplierID, BankIBAN, SEPAMandat) VALUES (26100001, 26100001, 'AT611904300234573201', 'M-h1')");
        oCI.oSessionCache.gbSetValue("Reporting", "Settings", "Name", "SuppliersList");
        rs = mrsRun(oCI, "SuppliersList", "<cboOrder>SupplierNumber</cboOrder><txtSupplierFromExt>S-h1</txtSupplierFromExt><txtSupplierToExt>S-h1-9</txtSupplierToExt>");
        Assert.Equal(new[] { "AT611904300234573201", "" }, gasColumn(rs, "BankIBAN"));
        Assert.Equal(new[] { "M-h1", "" }, gasColumn(rs, "SEPAMandat"));
        // Clearing the setting name stops the IBAN setting from affecting later report runs in
        // this session.
        oCI.oSessionCache.gbSetValue("Reporting", "Settings", "Name", "");
        // This account is not among the rows this class inserts.
        rs = mrsRun(oCI, "FMSImpersonalAccountsList", "<txtImpersonalAccFromExt>26b4711</txtImpersonalAccFromExt><txtImpersonalAccToExt>26b4711</txtImpersonalAccToExt>");
        Assert.Equal(new[] { "Konto 26b" }, gasColumn(rs, "AccountDesc"));
        Assert.Equal(new[] { "Nach Kontoart" }, gasColumn(rs, "CostAccInfo"));

        // Both customers have representative V-h1-1. Their cities come from addresses A and B.
        rs = mrsRun(oCI, "RepCustList", "<cboOrder>c.CustomerNumber</cboOrder><txtRepresentativeFromExt>V-h1</txtRepresentativeFromExt><txtRepresentativeToExt>V-h1-9</txtRepresentativeToExt>");
        Assert.Equal(new[] { "K-h1-1", "K-h1-2" }, gasColumn(rs, "CustomerNumber"));
        Assert.Equal(new[] { "Aberg", "Bstadt" }, gasColumn(rs, "City"));
        Assert.Equal("FormOfAddress|ContactName", rs.get_Fields(12).Name + "|" + rs.get_Fields(13).Name); // under "Briefanrede" and "Z.Hd.-Text"
        rs = mrsRun(oCI, "RepCustList", "<cboOrder>Kundennummer</cboOrder><txtRepresentativeFromExt>V-h1</txtRepresentativeFromExt><txtRepresentativeToExt>V-h1-9</txtRepresentativeToExt>");
        // The unknown sort field is dropped, not passed into the query, so the report still
        // returns both rows.
        Assert.Equal(2, gasColumn(rs, "CustomerNumber").Length); // a sort field that is no column of the report is left out

        // Only S-h1-1 has a foreign (AT) number; S-h1-2's DE number is left out.
        rs = mrsRun(oCI, "EUVATSuppliersCheck", "<txtSupplierFromExt>S-h1</txtSupplierFromExt><txtSupplierToExt>S-h1-9</txtSupplierToExt>");
        Assert.Equal(new[] { "AT26100001" }, gasColumn(rs, "EUVATNumber"));
        // The stored result codes for name and city come back as readable match texts.
        Assert.Equal(new[] { "stimmt überein" }, gasColumn(rs, "EUVATResultName"));
        Assert.Equal(new[] { "stimmt nicht überein" }, gasColumn(rs, "EUVATResultCity"));
        // The error code's description comes from tdEUVATErrorCode.
        Assert.Equal(new[] { "Ungültig h1" }, gasColumn(rs, "Description"));

        // the pages count only the rows listed: K-h1-2 (no sales tax) and S-h1-3 (with it) are left out
        string sInfo = "";
        // A page size of 1 row makes the page count equal to the number of listed rows. The value
        // stays in the session cache after this test.
        oCI.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
        // K-h1-2 is filtered out because it has no sales tax, so one row gives one page.
        Assert.Equal(1, goReport(oCI, "FMSCustomersList").glGetRptPageCount(oCI, "<DlgParams><txtCustomerNoFromExt>K-h1</txtCustomerNoFromExt><txtCustomerNoToExt>K-h1-9</txtCustomerNoToExt></DlgParams>", ref sInfo));
        // S-h1-3 uses tax kind 26100001, which has sales tax; it is removed again through the
        // supplier ID range in masDelete.
        Exec(oCI, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID, SupplierGroup, Taxation) VALUES (26100003, 'S-h1-3', 26100002, 'L26', 26100001)");
        // Zero pages shows that the count applies the same tax filter as the rows.
        Assert.Equal(0, goReport(oCI, "FMSSuppliersList").glGetRptPageCount(oCI, "<DlgParams><txtSuppliersFromExt>S-h1-3</txtSuppliersFromExt><txtSuppliersToExt>S-h1-3</txtSuppliersToExt></DlgParams>", ref sInfo));
    }

    // 122 projects: open and completed ones (by state), the orders of a project (a union the
    // stand-in orders by its output name), the project summary with the costs of its order
    // positions; document catalogs with or without their sub-catalogs; customer groups.
    [Fact]
    public void ProjectListsDocumentCatalogsAndGroups()
    {
        // Both projects fall in the project range PR-h1..PR-h1-9; cboState selects them by their
        // IsCompleted flag.
        var oCI = moClientInfo;
        const string sProjects = "<cboInActive>0</cboInActive><txtProjectFromExt>PR-h1</txtProjectFromExt><txtProjectToExt>PR-h1-9</txtProjectToExt>";
        // State 1 lists open and completed projects, with the status text and the customer number.
        var rs = mrsRun(oCI, "Projectslist", "<cboOrderBy>tdProjects.ProjectNumber</cboOrderBy><cboState>1</cboState>" + sProjects);
        Assert.Equal(new[] { "PR-h1-1", "PR-h1-2" }, gasColumn(rs, "ProjectNumber"));
        Assert.Equal(new[] { "Offen", "Abgeschlossen" }, gasColumn(rs, "Status"));
        Assert.Equal(new[] { "K-h1-1", "K-h1-2" }, gasColumn(rs, "CustomerNumber"));
        // State 3 keeps only the completed project, B.
        Assert.Equal(new[] { "PR-h1-2" }, gasColumn(mrsRun(oCI, "Projectslist", "<cboOrderBy>tdProjects.ProjectNumber</cboOrderBy><cboState>3</cboState>" + sProjects), "ProjectNumber"));
        // With orders included, the project's order rows are listed as well.
        rs = mrsRun(oCI, "Projectslist", "<chkOrders>-1</chkOrders><cboState>2</cboState>" + sProjects);
        Assert.Contains("AB-h1-1", gasColumn(rs, "OrderNumber"));
        // The net sum is the gross amount minus tax: 119 − 19 = 100.
        Assert.Contains("100", gasColumn(rs, "OrderSumNet"));

        // The summary counts order-position costs against each project: 2 × 5 = 10, shown as −10
        // for A. B has no positions and shows 0.
        rs = mrsRun(oCI, "ProjectSummary", "<cboDetails>0</cboDetails><cboState>1</cboState>" + sProjects);
        Assert.Equal(new[] { "Offen", "Abgeschlossen" }, gasColumn(rs, "Status"));
        Assert.Equal(new[] { "-10", "0" }, gasColumn(rs, "FK"));
        Assert.Equal(new[] { "-10", "0" }, gasColumn(rs, "Summe"));

        // Without sub-catalogs only catalog 26100001's own document, A, is listed.
        rs = mrsRun(oCI, "DocumentCatalogs", "<cboOrder>D.DocumentDesc</cboOrder><txtCatalog>26100001</txtCatalog>");
        Assert.Equal(new[] { "Dok h1 A" }, gasColumn(rs, "DocumentDesc"));
        // The sub-catalog's tree path starts with "26100001.", so document B is included.
        rs = mrsRun(oCI, "DocumentCatalogs", "<cboOrder>D.DocumentDesc</cboOrder><txtCatalog>26100001</txtCatalog><chkSubCatalogs>-1</chkSubCatalogs>");
        Assert.Equal(new[] { "Dok h1 A", "Dok h1 B" }, gasColumn(rs, "DocumentDesc"));
        // The stored user name ADM is shown as the user's display name.
        Assert.Equal(new[] { "Administrator", "Administrator" }, gasColumn(rs, "UserName"));
        // a catalog's pages count its documents: two documents at one row a page are two pages
        Exec(oCI, "INSERT INTO tdDocumentCatalogDocuments (CatalogID, DocumentID) VALUES (26100001, 26100002)");
        string sInfo = "";
        oCI.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
        // Two documents at one row per page make two pages, with no sub-catalog switch.
        Assert.Equal(2, goReport(oCI, "DocumentCatalogs").glGetRptPageCount(oCI, "<DlgParams><txtCatalog>26100001</txtCatalog></DlgParams>", ref sInfo));

        // Lists all customer groups; the test searches for KG h1 by name instead of relying on its
        // position.
        rs = mrsRun(oCI, "GroupsList", "<cboMode>2</cboMode><cboOrder>GroupName</cboOrder>");
        Assert.Equal("Kunden h1", gasColumn(rs, "CustomerGroupDesc")[Array.IndexOf(gasColumn(rs, "CustomerGroupName"), "KG h1")]);
    }

    // 044 shop connector log (newest first, by type and by day) and 039 chief info per order
    // source (an order without a source left out), with its totals in the footer.
    [Fact]
    public void ShopConnectorLogAndChiefInfoPerOrderSource()
    {
        // Shows the log rows of shop 26100001 only.
        var oCI = moClientInfo;
        // Log type 0 lists all types, newest first: 03.02. 09:00, then 01.02. 11:00, then 01.02.
        // 10:00.
        var rs = mrsRun(oCI, "ShopConnectorLog", "<cboLogType>0</cboLogType><txtShopID>26100001</txtShopID>");
        Assert.Equal(new[] { "Warnung h1", "Info h1", "Fehler h1" }, gasColumn(rs, "LogMessage"));
        Assert.Equal(new[] { "W", "I", "E" }, gasColumn(rs, "LogType"));
        // Log type 1 keeps only the row stored with type 1.
        Assert.Equal(new[] { "Fehler h1" }, gasColumn(mrsRun(oCI, "ShopConnectorLog", "<cboLogType>1</cboLogType><txtShopID>26100001</txtShopID>"), "LogMessage"));
        // A one-day range (01.02.2032) keeps both of that day's entries and drops the 03.02.
        // warning.
        rs = mrsRun(oCI, "ShopConnectorLog", "<txtDateFrom>01.02.2032</txtDateFrom><txtDateTo>01.02.2032</txtDateTo><txtShopID>26100001</txtShopID>");
        Assert.Equal(new[] { "Info h1", "Fehler h1" }, gasColumn(rs, "LogMessage"));

        // Groups the sales statistics of 2032 by order source and sorts by key.
        const string sChief = "<cboRowView>salesordersources</cboRowView><cboCompareValues>0</cboCompareValues><cboCompareMode>0</cboCompareMode>"
            + "<cboPeriodFrom>2032001</cboPeriodFrom><cboPeriodTo>2032012</cboPeriodTo><chkTurnover>-1</chkTurnover><chkQuantity>-1</chkQuantity>"
            + "<chkDescription>-1</chkDescription><cboOrder>Key</cboOrder>";
        // The statistics rows are linked to their orders' sources. WEB gets orders 1 and 3 (2 + 3
        // pieces, 24 + 30 turnover) and TEL gets order 2 (1 piece, 12).
        rs = mrsRun(oCI, "ChiefInfo", sChief);
        Assert.Equal(new[] { "TEL-h1", "WEB-h1" }, gasColumn(rs, "KeyView"));
        Assert.Equal(new[] { "Telefon h1", "Webshop h1" }, gasColumn(rs, "Description"));
        // Order 4 has no source, so its 1 piece and 10 of turnover appear in no row.
        Assert.Equal(new[] { "1", "5" }, gasColumn(rs, "Quantity"));
        Assert.Equal(new[] { "12", "54" }, gasColumn(rs, "Turnover"));
        // The footer totals add up the listed rows only: 1 + 5 = 6 pieces and 12 + 54 = 66
        // turnover.
        Assert.Equal(new[] { "CheckBox", "Gesamt", "", "6,00", "66,00" }, masFooter(oCI, "ChiefInfo", sChief));
        // per weekday (counted from Sunday, as the server's first day), calendar week (yyyyww, as fnISOweek gives it) and fiscal year
        string sTurnover = "<cboCompareValues>0</cboCompareValues><cboPeriodFrom>2032001</cboPeriodFrom><cboPeriodTo>2032012</cboPeriodTo><chkTurnover>-1</chkTurnover><cboOrder>Key</cboOrder>";
        // Sales dates 01.03. (Mon, 10), 10.02. (Tue, 12), 11.02. (Wed, 30) and 10.01. (Sat, 24),
        // listed in weekday order.
        rs = mrsRun(oCI, "ChiefInfo", "<cboRowView>weekdays</cboRowView>" + sTurnover);
        Assert.Equal(new[] { "Montag", "Dienstag", "Mittwoch", "Samstag" }, gasColumn(rs, "KeyView"));
        Assert.Equal(new[] { "10", "12", "30", "24" }, gasColumn(rs, "Turnover"));
        // Without an order-source grouping the sourceless order is counted: 24 + 12 + 30 + 10 =
        // 76.
        Assert.Equal(new[] { "CheckBox", "Gesamt", "76,00" }, masFooter(oCI, "ChiefInfo", "<cboRowView>weekdays</cboRowView>" + sTurnover));
        // 10.01.2032 falls in ISO week 2, 10.02. and 11.02. in week 7 (12 + 30 = 42) and 01.03. in
        // week 10.
        rs = mrsRun(oCI, "ChiefInfo", "<cboRowView>weeks</cboRowView>" + sTurnover);
        Assert.Equal(new[] { "203202", "203207", "203210" }, gasColumn(rs, "KeyView"));
        Assert.Equal(new[] { "24", "42", "10" }, gasColumn(rs, "Turnover"));
        // All four rows fall in one fiscal year, giving 76.
        Assert.Equal(new[] { "76" }, gasColumn(mrsRun(oCI, "ChiefInfo", "<cboRowView>fiscalyears</cboRowView>" + sTurnover), "Turnover"));
        // the matrix of order sources by sales day (the days quoted as the German server reads them)
        string sMatrix = "<cboRowView>salesordersources</cboRowView><cboColViewMatrix>salesdates</cboColViewMatrix><chkMatrix>-1</chkMatrix>"
            + "<cboDataMatrix>Turnover</cboDataMatrix><cboCurrency>EUR</cboCurrency>" + sTurnover;
        // The row order is TEL, then WEB, so MoveNext after MoveFirst stands on WEB.
        rs = mrsRun(oCI, "ChiefInfo", sMatrix);
        Assert.Equal(new[] { "TEL-h1", "WEB-h1" }, gasColumn(rs, "KeyView"));
        rs.MoveFirst();
        rs.MoveNext();
        // Reads every field of the WEB row, including the leading fields in front of the day
        // columns.
        var asWeb = new string[rs.Fields.Count()];
        for (int i = 0; i < asWeb.Length; i++) asWeb[i] = rs.get_Fields(i).sValue;
        // WEB has 24 on 10.01. and 30 on 11.02. and nothing on 10.02. or 01.03., giving a row
        // total of 54.
        Assert.Equal(new[] { "-1", "WEB-h1", "WEB-h1", "24", "", "30", "", "54" }, asWeb);
        // The column totals per day are 24, 12, 30 and 0 (01.03. only has the sourceless order),
        // with 66 in total.
        Assert.Equal(new[] { "CheckBox", "Gesamt", "24,00", "12,00", "30,00", "0,00", "66,00" }, masFooter(oCI, "ChiefInfo", sMatrix));
    }
}
