/*
 * Builds one product with four serial numbers and runs each serial-number report over that
 * product's number range. Each serial number is booked through a session position, a stock journal
 * main row, a warehouse row and a serial-number journal row, all keyed by one shared ID. The tests
 * check that only the booking whose reference is the order's numeric ID appears, shown with that
 * order's number. moData deletes the test's rows before inserting, so every run starts from the
 * same data, and then calls mBook once per serial number.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 128 PurchaseHistory and 135 SalesHistory, the serial-number cards (tsReportingPage
// 'PurchaseSerialNumbers', 'SalesSerialNumbers'): a serial number's stock booking leads through the
// stock journal to the session position and the order that its reference names; positions whose
// reference is no number (ISNUMERIC) stay out. Records 2300xxx.
public class SerialNumberCardsTests
{
    /// <summary>
    /// Chains one booking through five tables by reusing lID as every key. IdentGroup ties the
    /// serial number to the journal's serial-number row, PosID ties the session position to the
    /// journal main row, and JournalMainID and JournalWarehouseID link the rest. sReference is
    /// stored as text in ReferenceInfo, so the caller decides whether it is numeric (an order ID)
    /// or not (an order number). lID has to stay between 2300000 and 2300099, because moData
    /// removes warehouse and serial journal rows only in that range.
    /// </summary>
    static void mBook(ClientInfo oClientInfo, int lID, string sEntity, string sReference)
    {
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSerialNumbers (ProductID, IdentGroup, DimensionID, SerialNumber) VALUES (2300001, " + lID + ", 0, 'SN-" + lID + "')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, ProductID, ReferenceEntity, ReferenceInfo) VALUES (" + lID + ", 2300001, '" + sEntity + "', '" + sReference + "')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalMain (JournalMainID, PosID, ProductID) VALUES (" + lID + ", " + lID + ", 2300001)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID) VALUES (" + lID + ", " + lID + ")");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalSerialNumbers (JournalWarehouseID, IdentGroup) VALUES (" + lID + ", " + lID + ")");
    }

    /// <summary>
    /// Clears the fixture and inserts it again. The warehouse and serial journal rows are deleted
    /// by ID range, the other tables by the fixed ID. It then adds the product, one address shared
    /// by supplier and customer, one purchase order, one sales order and four bookings, and returns
    /// the session used for them.
    /// </summary>
    static ClientInfo moData()
    {
        var oClientInfo = goSession();
        // Each entry is "table:condition" and is split at the colon into the table name and the
        // WHERE clause for glDBDelete; none of the conditions contains a colon.
        foreach (string s in new[] { "tdSerialNumbers:ProductID=2300001", "tdStockSessionPos:ProductID=2300001", "tdStockJournalMain:ProductID=2300001",
            "tdStockJournalWarehouse:JournalWarehouseID BETWEEN 2300000 AND 2300099", "tdStockJournalSerialNumbers:JournalWarehouseID BETWEEN 2300000 AND 2300099",
            "tdProducts:ProductID=2300001", "tdAddresses:AddressID=2300001", "tdSuppliers:SupplierID=2300001", "tdCustomers:CustomerID=2300001",
            "tdPurchaseOrders:OrderID=2300001", "tdSalesOrders:OrderID=2300001" })
            DataMethods2.glDBDelete(oClientInfo, s.Split(':')[0], s.Split(':')[1]);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (2300001, 'P-2300001', 'Zaehler')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (2300001, 'Partner 23')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (2300001, 'L-2300001', 2300001)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2300001, 'K-2300001', 2300001)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, BookingDate, DivisionNr) VALUES (2300001, 'B-2300001', 1, 2300001, '2025-03-01', 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, BookingDate, DivisionNr) VALUES (2300001, 'LS-2300001', 3, 2300001, '2025-03-02', 1)");
        // Each order gets two bookings: one referencing the order's numeric ID 2300001 and one
        // referencing its order number. Only the first kind is expected on the report.
        mBook(oClientInfo, 2300001, "PurchaseOrders", "2300001");
        mBook(oClientInfo, 2300002, "PurchaseOrders", "B-2300001");
        mBook(oClientInfo, 2300003, "SalesOrders", "2300001");
        mBook(oClientInfo, 2300004, "SalesOrders", "LS-2300001");
        return oClientInfo;
    }

    /// <summary>
    /// Each case names the report, the order number that the numeric reference resolves to, and the
    /// single expected serial number. Serial 2300001 is expected on the purchase card and 2300003
    /// on the sales card, while 2300002 and 2300004 stay out.
    /// </summary>
    [Theory]
    [InlineData("PurchaseSerialNumbers", "B-2300001", "SN-2300001")]
    [InlineData("SalesSerialNumbers", "LS-2300001", "SN-2300003")]
    public void CardListsTheSerialNumbersOfItsOrdersWithANumericReference(string sReport, string sOrderNumber, string sSerialNumber)
    {
        var oClientInfo = moData();
        var oRpt = goReport(oClientInfo, sReport);
        // The product range starts and ends at the test product's number, so only its serial
        // numbers can appear.
        string sParams = "<DlgParams><txtProductFromExt>P-2300001</txtProductFromExt><txtProductToExt>P-2300001</txtProductToExt></DlgParams>";
        string sInfo = "";
        // sInfo is passed by ref and not checked afterwards.
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        Assert.Equal(new[] { sSerialNumber }, gasColumn(rs, "SerialNumber"));
        Assert.Equal(new[] { sOrderNumber }, gasColumn(rs, "OrderNumber"));
    }
}
