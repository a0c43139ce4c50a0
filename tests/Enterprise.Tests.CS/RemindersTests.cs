/*
 * Three facts run the reminder module against fixed rows numbered 11301, with collection type
 * 'M113'. The first two rebuild a customer, a condition with level 1 and an overdue open item, run
 * gbCreateBatchesAndSources with a dialog XML, and check which reminder sources were written. The
 * third raises the SmartReports data-source after-event on a recordset built by hand and checks
 * that the payment period fills the prolog placeholder.
 */
using System;
using System.Linq;
using dorrador.BusinessTasks.OpenItems.Reminders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;
using static TestSession;

// 113 reminder run on the database that db/setup.sh prepares: an overdue open item of a customer
// under a reminder condition becomes a level-1 reminder source of a new batch.
public class RemindersTests
{
    /// <summary>
    /// Batches are deleted first, because their delete finds the batch IDs through
    /// tdReminderSources rows that the next two statements remove.
    /// </summary>
    static readonly string[] Cleanup = {
        "DELETE FROM tdReminderBatches WHERE BatchID IN (SELECT BatchID FROM tdReminderSources WHERE CustomerID=11301)",
        "DELETE FROM tdReminderSourcesPos WHERE OpenItemID=11301", "DELETE FROM tdReminderSources WHERE CustomerID=11301" };

    [Fact]
    public void ReminderRunTakesTheOverdueOpenItem()
    {
        ClientInfo oClientInfo = goSession();
        // Every seeded row is deleted before it is inserted, so leftovers from an earlier or
        // failed run cannot collide with the inserts.
        foreach (string sSql in Cleanup.Concat(new[] {
            "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=11301", "DELETE FROM tdCustomers WHERE CustomerID=11301",
            "DELETE FROM tdAddresses WHERE AddressID=11301", "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='M113'",
            "DELETE FROM tdReminderConditions WHERE ConditionID=11301", "DELETE FROM tdReminderLevels WHERE LevelID=11301",
            "INSERT INTO tdAddresses (AddressID) VALUES (11301)", "INSERT INTO tdCollectionTypes (CollectionTypeID, SendReminder) VALUES ('M113', -1)",
            "INSERT INTO tdReminderConditions (ConditionID, ConditionDesc, ReminderType, RemindUntilLevel, MaxReminderLevel, CurrUnit) VALUES (11301, 'Standard', 1, 3, 3, 'EUR')",
            "INSERT INTO tdReminderLevels (LevelID, LevelNumber, ReminderCondition, PaymentPeriod, ReminderFee) VALUES (11301, 1, 11301, 14, 5)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, ReminderCondition) VALUES (11301, 11301, 'K-11301', 11301)",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal)" +
            " VALUES (11301, 'RE-11301', 11301, 11301, " + oClientInfo.oClientProperties.lDivisionNr + ", 'EUR', 'M113', '2026-01-15', 119, 119)" }))
            DataMethods2.glDBExecute(oClientInfo, sSql);

        // Due date 2026-01-15 is before the 2026-02-01 bound, and the range is limited to K-11301,
        // so this item is overdue and in range.
        Assert.True(Reminders.gbCreateBatchesAndSources(oClientInfo,
            "<Dialog><txtDueDateTo>2026-02-01</txtDueDateTo><txtPaymentDateTo>2026-02-01</txtPaymentDateTo><txtCustomerFromExt>K-11301</txtCustomerFromExt>" +
            "<txtCustomerToExt>K-11301</txtCustomerToExt></Dialog>"));
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "ReminderID,ReminderLevel,SumInvoiced,ReminderFee,CreateReminder", "tdReminderSources", "CustomerID=11301");
        Assert.False(rs.EOF);
        // Level 1 comes from the only level row of condition 11301. The fee of 5 comes from that
        // level, and the sum of 119 from the open item.
        Assert.Equal(1, rs["ReminderLevel"].lValue);
        Assert.Equal(119m, rs["SumInvoiced"].cValue);
        Assert.Equal(5m, rs["ReminderFee"].cValue);
        // -1 is the same value the seed uses for SendReminder.
        Assert.Equal(-1, rs["CreateReminder"].lValue);
        // The position row for the open item belongs to the same reminder source and carries the
        // flag too.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "CreateReminder", "tdReminderSourcesPos", "OpenItemID=11301 AND ReminderID=" + rs["ReminderID"].lValue));
        // Only the run's batches and sources are removed; the base rows stay until the deletes at
        // the next start.
        foreach (string sSql in Cleanup) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    // A customer range read before the due date stays in force: the run for K-11302 leaves the
    // overdue item of K-11301 alone.
    [Fact]
    public void CustomerRangeBeforeTheDueDateStillFiltersTheRun()
    {
        ClientInfo oClientInfo = goSession();
        // The base deletes are kept in a variable so that the finally block can run them again.
        string[] asBaseRows = { "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=11301", "DELETE FROM tdCustomers WHERE CustomerID=11301",
            "DELETE FROM tdAddresses WHERE AddressID=11301", "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='M113'",
            "DELETE FROM tdReminderConditions WHERE ConditionID=11301", "DELETE FROM tdReminderLevels WHERE LevelID=11301" };
        foreach (string sSql in Cleanup.Concat(asBaseRows).Concat(new[] {
            "INSERT INTO tdAddresses (AddressID) VALUES (11301)", "INSERT INTO tdCollectionTypes (CollectionTypeID, SendReminder) VALUES ('M113', -1)",
            "INSERT INTO tdReminderConditions (ConditionID, ConditionDesc, ReminderType, RemindUntilLevel, MaxReminderLevel, CurrUnit) VALUES (11301, 'Standard', 1, 3, 3, 'EUR')",
            "INSERT INTO tdReminderLevels (LevelID, LevelNumber, ReminderCondition, PaymentPeriod, ReminderFee) VALUES (11301, 1, 11301, 14, 5)",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, ReminderCondition) VALUES (11301, 11301, 'K-11301', 11301)",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal)" +
            " VALUES (11301, 'RE-11301', 11301, 11301, " + oClientInfo.oClientProperties.lDivisionNr + ", 'EUR', 'M113', '2026-01-15', 119, 119)" }))
            DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            // The return value is not checked. The test asserts only that customer 11301 got no
            // source, because its number lies outside K-11302..K-11302.
            Reminders.gbCreateBatchesAndSources(oClientInfo, "<Dialog><txtCustomerFromExt>K-11302</txtCustomerFromExt><txtCustomerToExt>K-11302</txtCustomerToExt>" +
                "<txtDueDateTo>2026-02-01</txtDueDateTo><txtPaymentDateTo>2026-02-01</txtPaymentDateTo></Dialog>");
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ReminderID", "tdReminderSources", "CustomerID=11301"));
        }
        finally
        {
            // Runs even when the assertion fails, so no sources or base rows of this fact are left
            // for the others.
            foreach (string sSql in Cleanup.Concat(asBaseRows)) DataMethods2.glDBExecute(oClientInfo, sSql);
        }
    }

    [Fact]
    public void PrintOfTheReminderDataSourceFillsThePaymentPeriod()
    {
        ClientInfo oClientInfo = goSession();
        // Reminder result 11301 points to level 11302, and that level gives a payment period of
        // 10.
        foreach (string sSql in new[] { "DELETE FROM tdReminderResults WHERE ReminderID=11301", "DELETE FROM tdReminderLevels WHERE LevelID=11302",
            "INSERT INTO tdReminderLevels (LevelID, LevelNumber, ReminderCondition, PaymentPeriod) VALUES (11302, 2, 11301, 10)",
            "INSERT INTO tdReminderResults (ReminderID, BatchID, CustomerID, LevelID) VALUES (11301, 13102, 11301, 11302)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // The recordset has the columns the handler works on: the ID under the alias
        // "Reminder-ID", and a prolog containing $Frist$.
        Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo,
            "SELECT ReminderID AS [Reminder-ID], 'Sehr geehrte Damen und Herren' AS GeneralFormOfAddress, 'Bitte zahlen Sie binnen $Frist$ Tagen.' AS Prolog, '' AS Epilog FROM tdReminderResults WHERE ReminderID=11301");
        var oParam = new DynamicObject();
        // The handler receives the recordset through the rsData property, and rs itself is checked
        // afterwards.
        oParam.set_Prop("rsData", rs);

        // The handler is joined as the after-event of the SmartReports data source (tsSysEvents).
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReports", "LoadDataSource", "3;wfReminder", oParam));
        // Trace: result 11301 leads to LevelID 11302, whose PaymentPeriod 10 takes the place of
        // $Frist$.
        Assert.Equal("Bitte zahlen Sie binnen 10 Tagen.", rs["Prolog"].sValue);
        // Only the result row is removed; level 11302 is deleted at the start of the next run.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdReminderResults WHERE ReminderID=11301");
    }
}
