/*
 * Tests open-item accounting for one fixed customer against a live database. Each test first calls
 * goSession, which gives back a logged-in session with that customer's open items, the whole
 * transfer queue and the customer row reset. Most tests then add an invoice built by goInvoice
 * through OIDebtAccounting, pay it, book it or convert it, and read the results back with
 * DataMethods queries. Other tests drive AccTransfer and ServerProcess directly. The tests share
 * database rows, so the OpenItems collection keeps this class from running in parallel with any
 * other class in that collection.
 */
using System;
using System.Data;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// 112 open items on the database that db/setup.sh prepares: an invoice's open item, payments
// booked against it and queued for the accounting transfer, the transfer queue's rules and the
// transfer run as the server process "TransferAccounting".
[Collection("OpenItems")]
public class OpenItemsTests
{
    /// <summary>
    /// The session every test runs as. goSession updates its LastAccess over a raw connection
    /// before ClientLogin builds a ClientInfo from it.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// Used as both the customer ID and the open items' account ID. goSession deletes this customer
    /// row and inserts it again with only its ID, so PaymentBehavior and the other columns start at
    /// their column defaults.
    /// </summary>
    const int CustomerID = 11201;

    /// <summary>
    /// Returns a session whose open-item data for CustomerID starts empty, so each test sees only
    /// the rows it creates itself.
    /// </summary>
    static ClientInfo goSession()
    {
        // A provider connection of its own, closed by the using block, because no ClientInfo
        // exists yet to run DataMethods2 with.
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            // The ClientID is bound as a parameter of up to 40 characters rather than concatenated
            // into the UPDATE.
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        // Every later call in the test goes through this ClientInfo.
        ClientInfo oClientInfo = ClientLogin.goGetClientInfo(ClientID, "");
        // Sub rows are deleted first because the subquery finds them through the main rows.
        // Deleting the main rows first would leave the sub rows behind.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemID IN (SELECT OpenItemID FROM tdOpenItemsDebtMain WHERE CustomerID=" + CustomerID + ")");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE CustomerID=" + CustomerID);
        // The whole queue is emptied, not just this customer's rows, so queue counts and existence
        // checks only see rows the test adds.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccounting");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=" + CustomerID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers(CustomerID) VALUES (" + CustomerID + ")");
        return oClientInfo;
    }

    /// <summary>
    /// Builds an unsaved invoice for CustomerID with the same amount as invoice and internal
    /// amount. lOpenItemID keeps its default until gbAddNewOpenItem stores the item. The due date
    /// lies far ahead, so every payment in these tests comes before it.
    /// </summary>
    static OpenItem goInvoice(decimal cAmount)
    {
        return new OpenItem
        {
            sOpenItemNr = "RE-4711", sDocumentNr = "RE-4711", lAccountID = CustomerID, lDivisionNr = 1,
            dtInitialDate = new DateTime(2026, 3, 2), dtDocumentDate = new DateTime(2026, 3, 2), dtBookingDate = new DateTime(2026, 3, 2),
            dtDueDate = new DateTime(2099, 4, 1), sCurrUnit = "EUR", cInvoice = cAmount, cInvoiceInternal = cAmount,
            sCollectionType = "", sCreditCard = "", sCreditCardNumber = "", sCreditCardCheckNumber = "", sCreditCardPermission = "",
            sCreditCardHolder = "", sReferenceText = ""
        };
    }

    [Fact]
    public void InvoiceOpenItemTakesPaymentsAndQueuesThemForTheTransfer()
    {
        ClientInfo oClientInfo = goSession();
        OpenItem oItem = goInvoice(119m);
        string sError = "";
        // sError carries the add's failure text into the assertion message.
        Assert.True(OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError), sError);

        // Pays 19 of the 119 invoiced, with zero cash discount, leaving 100 open.
        Assert.True(OIDebtAccounting.gbAddPayment(oClientInfo, oItem.lOpenItemID, new DateTime(2026, 3, 20), "EUR", 19m, 0m, false));
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "SumInvoiced,SumPayed,Completed", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID);
        // The open balance is derived rather than read: 119 invoiced minus 19 paid gives 100.
        Assert.Equal(100m, rs["SumInvoiced"].cValue - rs["SumPayed"].cValue);
        // Completed stays 0 while the item is open; the last assertion of this test expects -1
        // once it is settled.
        Assert.Equal(0, rs["Completed"].lValue);
        // The payment's sub row waits in the transfer queue as a received payment (8); paid
        // before the due date, the customer's payment behaviour records a "B".
        int lSubID = DataMethods.glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsDebtSub", "OpenItemID=" + oItem.lOpenItemID + " AND Payed=19");
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "ItemType=8 AND ItemID=" + lSubID, -1));
        Assert.Equal("B", DataMethods.gsGetDBValue(oClientInfo, "PaymentBehavior", "tdCustomers", "CustomerID=" + CustomerID));

        // The rest paid settles the item although the caller did not say so.
        Assert.True(OIDebtAccounting.gbAddPayment(oClientInfo, oItem.lOpenItemID, new DateTime(2026, 3, 25), "EUR", 100m, 0m, false));
        // The payments of 19 and 100 add up to the invoice's 119, so the main row is flagged -1.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Completed", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID));
    }

    [Fact]
    public void ZeroInvoiceCreatesNothingAndEmptyPaymentIsRefused()
    {
        ClientInfo oClientInfo = goSession();
        string sError = "";
        // A zero invoice is accepted, yet it stores nothing: the add returns true, the item's ID
        // stays 0 and no main row exists for the customer.
        OpenItem oItem = goInvoice(0m);
        Assert.True(OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError));
        Assert.Equal(0, oItem.lOpenItemID);
        Assert.False(DataMethods.gbDBExists(oClientInfo, "OpenItemID", "tdOpenItemsDebtMain", "CustomerID=" + CustomerID));

        // A real invoice of 50, so the refused payment has an item to target.
        oItem = goInvoice(50m);
        Assert.True(OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError));
        // A payment of 0 is refused and must leave SumPayed at 0.
        Assert.False(OIDebtAccounting.gbAddPayment(oClientInfo, oItem.lOpenItemID, new DateTime(2026, 3, 20), "EUR", 0m, 0m, false));
        Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID));
    }

    [Fact]
    public void TransferredItemCannotBeChangedOrTakenBack()
    {
        ClientInfo oClientInfo = goSession();
        Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 1, 4711, new DateTime(2026, 3, 2), 1));
        // The second add uses the same item type and ID with a later date. The count check shows
        // that it leaves a single queue row rather than a duplicate.
        Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 1, 4711, new DateTime(2026, 3, 5), 1));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdTransferAccounting", "ItemType=1 AND ItemID=4711"));
        // A queued item at status 0 can still be changed.
        Assert.True(AccTransfer.gbTransferItemChangeable(oClientInfo, 1, 4711));

        // Marks the row as transferred straight in SQL instead of running a transfer.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdTransferAccounting SET TransferStatus=1 WHERE ItemType=1 AND ItemID=4711");
        Assert.False(AccTransfer.gbTransferItemChangeable(oClientInfo, 1, 4711));
        // Deleting a transferred item fails and leaves a German error text containing "übergeben"
        // in the session's errors.
        Assert.False(AccTransfer.gbDeleteTransferItem(oClientInfo, 1, 4711));
        Assert.Contains("übergeben", oClientInfo.oErrors.sErrText());

        // A different item type, still at status 0, can be deleted, and its row is gone
        // afterwards.
        Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 2, 4712, new DateTime(2026, 3, 2), 1));
        Assert.True(AccTransfer.gbDeleteTransferItem(oClientInfo, 2, 4712));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "TransferID", "tdTransferAccounting", "ItemType=2"));
    }

    [Fact]
    public void FinancialsPaymentThatCompletesBooksTheRestToTheCompletedAccount()
    {
        ClientInfo oClientInfo = goSession();
        // Clears earlier journal lines against this customer, so the amount lookups below find
        // only this run's lines.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE ContraAccountType=2 AND ContraAccountID=" + CustomerID);
        OpenItem oItem = goInvoice(119m);
        string sError = "";
        Assert.True(OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError));
        // Books 117 of the 119 through the FMS path with account 1800 as the bank and 8200 as the
        // completed account. The 2 left over (119 − 117) goes to 8200.
        Assert.True(dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS.OpenItemBooking.gbBookPaymentDebt(oClientInfo, oItem.lOpenItemID,
            new DateTime(2026, 3, 20), "EUR", 117m, 0m, true, 1800, "RE-4711", 1, 8200, false, "Zahlung RE-4711", new DateTime(2026, 3, 20)));
        // The item is completed even though only 117 of 119 came in, because this booking settles
        // the rest.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Completed", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID));
        // Bank 117 and the remaining 2 on the completed account, both against the customer; an FMS
        // booking is not queued for the transfer.
        Assert.Equal(117m, DataMethods.gcGetDBValue(oClientInfo, "DebitAmountInternal", "tdBookingJournalPos", "AccountID=1800 AND ContraAccountID=" + CustomerID));
        Assert.Equal(2m, DataMethods.gcGetDBValue(oClientInfo, "DebitAmountInternal", "tdBookingJournalPos", "AccountID=8200 AND ContraAccountID=" + CustomerID));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "TransferID", "tdTransferAccounting", "ItemType=8"));
    }

    [Fact]
    public void WorkplaceStartConvertsCashDiscountsOnce()
    {
        ClientInfo oClientInfo = goSession();
        // Resets the one-time conversion marker to 0, so the next workplace start performs the
        // conversion; afterwards the marker reads 2.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateOpenItemsCashDiscount", 0);
        // Makes sure the period that holds the sub rows' booking date exists, without failing when
        // it already does.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPeriods(Period,StartDate,EndDate) VALUES (2026003,'2026-03-01','2026-03-31') ON CONFLICT DO NOTHING");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCurrencyRates WHERE CurrUnit='USD' AND FinancialPeriod=2026003");
        // A USD rate of 0.9 for that period, so the conversion has a rate to use.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCurrencyRates(CurrUnit,FinancialPeriod,CurrRate,CurrRateDirection) VALUES ('USD',2026003,0.9,0)");
        OpenItem oItem = goInvoice(200m);
        oItem.sCurrUnit = "USD";
        string sError = "";
        Assert.True(OIDebtAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError));
        // Gives the item's sub rows a cash discount of 10 in USD, with a booking date inside the
        // seeded period.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdOpenItemsDebtSub SET CashDiscount=10, BookingDate='2026-03-20' WHERE OpenItemID=" + oItem.lOpenItemID);

        // The WorkplaceStart before-event runs the conversion: 10 USD × 0.9 = 9 internal.
        SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart");
        Assert.Equal(9m, DataMethods.gcGetDBValue(oClientInfo, "SumCashDiscountInternal", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID));
        Assert.Equal(2, GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateOpenItemsCashDiscount", null));

        // Done once: a later start leaves a changed discount as it is.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdOpenItemsDebtSub SET CashDiscount=20 WHERE OpenItemID=" + oItem.lOpenItemID);
        // If the discount were converted again, 20 × 0.9 would give 18. The unchanged 9 shows the
        // step was skipped.
        SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart");
        Assert.Equal(9m, DataMethods.gcGetDBValue(oClientInfo, "SumCashDiscountInternal", "tdOpenItemsDebtMain", "OpenItemID=" + oItem.lOpenItemID));
    }

    [Fact]
    public void TransferRunWithoutLoadablePlugInDoesNotStart()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting='Application' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
        // Points this division's transfer setting "Application" at app 1120.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (" + oClientInfo.oClientProperties.lDivisionNr + ",'Application','1120')");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccountingApps WHERE AppID=1120");
        // App 1120 names the component "Missing", which the process start cannot load.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTransferAccountingApps(AppID,AppComponent) VALUES (1120,'Missing')");
        int lCount = 0;
        // The TransferAccounting process must refuse to start, and the component name must appear
        // in the session's error text.
        Assert.False(ServerProcess.gbStartServerProcess(oClientInfo, "TransferAccounting", "8;;", ref lCount));
        Assert.Contains("Missing", oClientInfo.oErrors.sErrText());
    }
}
