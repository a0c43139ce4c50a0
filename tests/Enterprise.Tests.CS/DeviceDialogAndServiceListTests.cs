/*
 * Exercises the device dialog's save and the device service report over HTTP, through a web
 * application fixture that xUnit shares across the class. Every test runs inside mWithData. It
 * deletes the orders, devices, products, customers and addresses in the 3634001-3634002 ranges,
 * inserts two addresses, two customers, two products and one product-customer row, and runs the
 * test body. Afterwards it clears the session errors and deletes the same rows again, even when
 * the body fails. Saves go through msSave with the dialog values as XML, and the report is fetched
 * as HTML, decoded and searched for rows.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using Xunit;

// 034 CRM.Devices over HTTP (web/ run by web/host): the device dialog's save
// (BaseEditMain.aspx, edit BaseDevices: BaseUpdateDevice, then the generic save by
// web/ie50/crm/devices/table.xml) and the device service list (ReportingPage.aspx, DevicesService)
// over the sales orders that carry a device; customers 3634001-3634002 and their products.
public class DeviceDialogAndServiceListTests : IClassFixture<AspSystemTests.WebApp>
{
    const string Form = "application/x-www-form-urlencoded";
    /// <summary>
    /// The web application fixture that xUnit injects for this class; saves and report requests go
    /// through it.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public DeviceDialogAndServiceListTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Deletes the rows that depend on the sales orders before the orders themselves, and the
    /// orders and devices before the products, customers and addresses. Every statement selects
    /// rows by the customer or product ID range.
    /// </summary>
    static readonly string[] masCleanUp = {
        "DELETE FROM tdOrderHistory WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE CustomerID BETWEEN 3634001 AND 3634002)",
        "DELETE FROM tdOrderStateLog WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE CustomerID BETWEEN 3634001 AND 3634002)",
        "DELETE FROM tdSalesOrderPos WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE CustomerID BETWEEN 3634001 AND 3634002)",
        "DELETE FROM tdSalesOrderTaxes WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE CustomerID BETWEEN 3634001 AND 3634002)",
        "DELETE FROM tdSalesOrders WHERE CustomerID BETWEEN 3634001 AND 3634002", "DELETE FROM tdDevices WHERE ProductID BETWEEN 3634001 AND 3634002",
        "DELETE FROM tdProductCustomers WHERE ProductID BETWEEN 3634001 AND 3634002", "DELETE FROM tdProducts WHERE ProductID BETWEEN 3634001 AND 3634002",
        "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 3634001 AND 3634002", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 3634001 AND 3634002" };

    static void mWithData(ClientInfo oClientInfo, Action oTest)
    {
        foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            foreach (string sSQL in new[] {
                "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, City) VALUES (3634001, 'Bäckerei 36', 'Bäckerei Korn', 'Ulm'), (3634002, 'Metzgerei 36', 'Metzgerei Huber', 'Hof')",
                "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, PaymentConditions) VALUES (3634001, 3634001, 'K-36-1', 9470), (3634002, 3634002, 'K-36-2', 9470)",
                "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, BaseUnit) VALUES (3634001, 'P-36-OFEN', 'Backofen 36', 'Stk'), (3634002, 'P-36-KUEHL', 'Kühlzelle 36', 'Stk')",
                "INSERT INTO tdProductCustomers (CustomerID, ProductID, ReferenceNumber, Name1, Name2) VALUES (3634001, 3634001, 'KD-OFEN-7', 'Ofen Filiale', 'Etagenofen')" })
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            oTest();
        }
        finally
        {
            // Clears errors from a failed step first, so they do not stay in the session's error
            // list during cleanup.
            oClientInfo.oErrors.bClear();
            foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }

    /// <summary>
    /// Saves through the BaseDevices edit as a new record, with ID 0 and empty old dialog values.
    /// It returns the response text, which the tests check for a leading OK; or ERROR;.
    /// </summary>
    string msSave(string sValues)
    {
        return BaseEditPage.gsSave(moApp, "BaseDevices", 0, "", "<DlgParams></DlgParams>", "<DlgParams>" + sValues + "</DlgParams>");
    }

    [Fact]
    public void NewDeviceIsStoredWithTheCustomersProductNamesAndADuplicateOrMissingNumberIsRefused()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // The first device leaves the customer's product number empty. The second save reuses
            // the same device number under the other product, and this save is accepted.
            Assert.StartsWith("OK;", msSave("<txtDeviceNumber>SN-36-001</txtDeviceNumber><txtProductID>3634001</txtProductID><txtCustomerID>3634001</txtCustomerID>" +
                "<txtCustomerProductNumber></txtCustomerProductNumber><txtServiceIntervalDays>90</txtServiceIntervalDays>"));
            Assert.StartsWith("OK;", msSave("<txtDeviceNumber>SN-36-001</txtDeviceNumber><txtProductID>3634002</txtProductID><txtCustomerID>3634002</txtCustomerID>" +
                "<txtCustomerProductName1>Kühlraum hinten</txtCustomerProductName1>"));
            // The customer's product fields come from the product's customer row where the dialog left them empty.
            var rs = DataMethods.grsGetDBRecordset(oClientInfo, "CustomerID, CustomerProductNumber, CustomerProductName1, CustomerProductName2, ServiceIntervalDays",
                "tdDevices", "ProductID=3634001 AND DeviceNumber='SN-36-001'");
            // Expected values: customer 3634001, KD-OFEN-7 and both names filled in from the
            // product-customer row, and the 90-day interval as entered.
            Assert.Equal(new object[] { 3634001, "KD-OFEN-7", "Ofen Filiale", "Etagenofen", 90 }, new object[] { rs[0].lValue, rs[1].sValue, rs[2].sValue, rs[3].sValue, rs[4].lValue });
            Assert.Equal("Kühlraum hinten", DataMethods.gsGetDBValue(oClientInfo, "CustomerProductName1", "tdDevices", "ProductID=3634002"));

            // The same number under the same product is refused, and an empty number is refused
            // with its own message. The count of two shows that neither refused save stored a row.
            Assert.Contains("ERROR;Fehler beim Speichern aufgetreten: Die Gerätenummer wurde für diesen Artikel bereits vergeben",
                msSave("<txtDeviceNumber>SN-36-001</txtDeviceNumber><txtProductID>3634001</txtProductID>"));
            Assert.Contains("ERROR;Bitte geben Sie eine Gerätenummer an.", msSave("<txtDeviceNumber></txtDeviceNumber><txtProductID>3634001</txtProductID>"));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdDevices", "ProductID BETWEEN 3634001 AND 3634002"));
        });
    }

    [Fact]
    public void ServiceListDatesTheNextServiceFromTheLastOrderOfEachDevice()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // Three devices with service intervals of 90 days, 30 days and 0 days; the device with
            // 0 must be absent from the list.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDevices (DeviceID, DeviceNumber, ProductID, CustomerID, ServiceIntervalDays) VALUES " +
                "(3634001, 'SN-36-101', 3634001, 3634001, 90), (3634002, 'SN-36-102', 3634002, 3634002, 30), (3634003, 'SN-36-103', 3634002, 3634002, 0)");
            // Each device's order, as the sales order dialog sets the device and saves.
            foreach (int lDeviceID in new[] { 3634001, 3634002, 3634003 })
            {
                // Each order's customer matches its device's customer: 3634001 for the oven and
                // 3634002 for the other two devices.
                SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", lDeviceID == 3634001 ? 3634001 : 3634002);
                Assert.True(SalesOrderTools.gbSetDevice(oClientInfo, oOrder, lDeviceID));
                Assert.NotEqual(0, SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false));
            }
            // The newest order date of the first device serves as the expected date for all three
            // devices. For example, an order on 01.03 gives a next service on 31.03 at 30 days and
            // on 30.05 at 90 days.
            DateTime dtOrder = DataMethods.gdtGetDBValue(oClientInfo, "MAX(OrderDate)", "tdSalesOrders", "DeviceID=3634001");

            // The dialog parameters are sent URL-escaped in the query string. The reply is
            // HTML-decoded so that umlauts compare as plain text.
            string sPage = "ReportingPage.aspx?ClientID=" + ClientID + "&Report=DevicesService&Params=";
            string sList = System.Net.WebUtility.HtmlDecode(moApp.sRequest(sPage + Uri.EscapeDataString("<DlgParams><txtCustomerFromExt>K-36-1</txtCustomerFromExt>" +
                "<txtCustomerToExt>K-36-2</txtCustomerToExt><cboOrder>NextServiceDate</cboOrder></DlgParams>")));
            Assert.Contains("<h1>Geräte-Service</h1>", sList);
            // A full row for the cold store: next service date, device number, product number and
            // name, customer number, matchcode, last order date and interval.
            string sKuehl = "<tr><td>" + dtOrder.AddDays(30).ToString("dd.MM.yyyy") + "</td><td>SN-36-102</td><td>P-36-KUEHL</td><td>Kühlzelle 36</td><td>K-36-2</td><td>Metzgerei 36</td><td>"
                + dtOrder.ToString("dd.MM.yyyy") + "</td><td>30</td>";
            string sOfen = "<tr><td>" + dtOrder.AddDays(90).ToString("dd.MM.yyyy") + "</td><td>SN-36-101</td>";
            Assert.Contains(sKuehl, sList);
            // Ordering by NextServiceDate puts the 30-day device ahead of the 90-day device.
            Assert.True(sList.IndexOf(sKuehl) < sList.IndexOf(sOfen));
            Assert.DoesNotContain("SN-36-103", sList);

            // Due within 60 days: only the cold store.
            sList = System.Net.WebUtility.HtmlDecode(moApp.sRequest(sPage + Uri.EscapeDataString("<DlgParams><txtCustomerFromExt>K-36-1</txtCustomerFromExt>" +
                "<txtCustomerToExt>K-36-2</txtCustomerToExt><txtServiceDueDate>" + dtOrder.AddDays(60).ToString("dd.MM.yyyy") + "</txtServiceDueDate></DlgParams>")));
            // With orders on 01.03, the due date is 30.04. The 31.03 service falls before it and
            // is listed; the 30.05 service falls after it and is not.
            Assert.Contains("SN-36-102", sList);
            Assert.DoesNotContain("SN-36-101", sList);
        });
    }
}
