/*
 * One fact sets up a customer, address, reminder condition, level and an open item with one sub
 * position, all numbered 2300001 with collection type 'M23'. It first deletes what an earlier run
 * may have left behind. It then creates a batch, saves it, and checks the item, customer, reminder
 * result and sources. Finally it undoes the batch and checks the item level and the result state.
 */
using System.Linq;
using dorrador.BusinessTasks.OpenItems.Reminders;
using dorrador.Sys.Data;
using Xunit;
using static TestSession;

// 113 Reminders: saving a batch raises the level of its open items (capped at the condition's
// maximum; one UPDATE ... FROM the joined item, source position and source), dates the customer's
// last reminder, writes the reminder with its positions and removes the sources; undoing it takes
// the item back to the level before and marks the reminder undone. Records 2300xxx.
public class RemindersSaveUndoTests
{
    [Fact]
    public void SavedReminderRaisesTheItemsLevelAndUndoTakesItBack()
    {
        var oClientInfo = goSession();
        // Child rows go before the rows they point to. The batch delete selects through
        // tdReminderSources, so it must run before the sources are removed.
        foreach (string sSql in new[] {
            "DELETE FROM tdReminderResultsPos WHERE OpenItemID=2300001", "DELETE FROM tdReminderResults WHERE CustomerID=2300001",
            "DELETE FROM tdReminderBatches WHERE BatchID IN (SELECT BatchID FROM tdReminderSources WHERE CustomerID=2300001)",
            "DELETE FROM tdReminderSourcesPos WHERE OpenItemID=2300001", "DELETE FROM tdReminderSources WHERE CustomerID=2300001",
            "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemSubID=2300001", "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2300001",
            "DELETE FROM tdCustomers WHERE CustomerID=2300001", "DELETE FROM tdAddresses WHERE AddressID=2300001",
            "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='M23'", "DELETE FROM tdReminderConditions WHERE ConditionID=2300001",
            "DELETE FROM tdReminderLevels WHERE LevelID=2300001",
            "INSERT INTO tdAddresses (AddressID) VALUES (2300001)", "INSERT INTO tdCollectionTypes (CollectionTypeID, SendReminder) VALUES ('M23', -1)",
            "INSERT INTO tdReminderConditions (ConditionID, ConditionDesc, ReminderType, RemindUntilLevel, MaxReminderLevel, CurrUnit) VALUES (2300001, 'Standard 23', 1, 3, 3, 'EUR')",
            "INSERT INTO tdReminderLevels (LevelID, LevelNumber, ReminderCondition, PaymentPeriod, ReminderFee) VALUES (2300001, 1, 2300001, 14, 5)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, ReminderCondition) VALUES (2300001, 2300001, 'K-2300001', 2300001)",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal)" +
            " VALUES (2300001, 'RE-2300001', 2300001, 2300001, " + oClientInfo.oClientProperties.lDivisionNr + ", 'EUR', 'M23', '2026-01-15', 119, 119)",
            "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, DocumentNr, Invoiced, InvoicedInternal) VALUES (2300001, 2300001, 'RE-2300001', 119, 119)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // Due date 2026-01-15 lies before the 2026-02-01 bound, and the customer range covers only
        // K-2300001, so the run picks just this item.
        Assert.True(Reminders.gbCreateBatchesAndSources(oClientInfo,
            "<Dialog><txtDueDateTo>2026-02-01</txtDueDateTo><txtPaymentDateTo>2026-02-01</txtPaymentDateTo><txtCustomerFromExt>K-2300001</txtCustomerFromExt>" +
            "<txtCustomerToExt>K-2300001</txtCustomerToExt></Dialog>"));
        // The batch ID is read from the source row, because gbCreateBatchesAndSources returns only
        // a bool.
        int lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdReminderSources", "CustomerID=2300001");

        Assert.True(Reminders.gbSaveReminders(oClientInfo, lBatchID));
        // The item was inserted without a reminder level, and saving raises it to 1.
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "ReminderLevel", "tdOpenItemsDebtMain", "OpenItemID=2300001"));
        // Both dates are compared by day only; the default DateTime returned for a missing value
        // would fail these checks.
        Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.Date, DataMethods.gdtGetDBValue(oClientInfo, "LastReminderDate", "tdOpenItemsDebtMain", "OpenItemID=2300001", new System.DateTime()).Date);
        Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.Date, DataMethods.gdtGetDBValue(oClientInfo, "LastReminderDate", "tdCustomers", "CustomerID=2300001", new System.DateTime()).Date);
        int lReminderID = DataMethods.glGetDBValue(oClientInfo, "ReminderID", "tdReminderResults", "CustomerID=2300001 AND BatchID=" + lBatchID);
        // The reminder carries the item's invoiced sum of 119 from the sub position.
        Assert.Equal(119m, DataMethods.gcGetDBValue(oClientInfo, "SumInvoiced", "tdReminderResults", "ReminderID=" + lReminderID, 0));
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdReminderResultsPos", "ReminderID=" + lReminderID));
        // The save leaves no source rows for the batch.
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdReminderSources", "BatchID=" + lBatchID));

        // The error text is passed as the message so that a failed undo shows its reason.
        Assert.True(Reminders.gbUndoReminders(oClientInfo, lBatchID, 0), oClientInfo.oErrors.sErrText());
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "ReminderLevel", "tdOpenItemsDebtMain", "OpenItemID=2300001"));
        // The result row is kept after the undo, and its State reads 2.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "State", "tdReminderResults", "ReminderID=" + lReminderID));
        // Only the batch row is removed here; the other rows stay until the deletes at the start
        // of the next run.
        DataMethods2.glDBDelete(oClientInfo, "tdReminderBatches", "BatchID=" + lBatchID);
    }
}
