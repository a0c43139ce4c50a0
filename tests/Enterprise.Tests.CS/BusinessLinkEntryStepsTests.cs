/*
 * Tests the business-link entry through the web application fixture: each call goes through
 * BusinessLinkEntryTests.gsCall, and the results are read from tdBusinessLinkRequestJournal,
 * tsTasks and tdSalesContacts. xUnit builds a new instance per test. Each constructor reserves own
 * IDs, runs Dispose to drop leftovers, and seeds partner P-5101 with a plain password and an own
 * grant for TransferSalesContact. It also seeds customer K5102 with an encrypted password and no
 * own grants. Dispose deletes dependent rows first and resets DirectProcess, so each test starts
 * from the same seed.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 075's business-link entry behind the licence: web/BusinessLink.aspx with the seeded
// session's ClientID runs the entry's own steps after its login in that session: the caller by type
// and number (its RecordID in the journal), the password (plain or encrypted), the method grant (own
// or general), direct or deferred processing, the follow-up task; refusals are journalled with their
// reason, and the session stays open. Partner P-5101 (51001, own grants), customer K5102 (51002,
// general grants).
public class BusinessLinkEntryStepsTests : IClassFixture<AspSystemTests.WebApp>, System.IDisposable
{
    readonly AspSystemTests.WebApp moApp;
    /// <summary>
    /// Initialised before the constructor body, so the session exists for SaveTestIDs and Dispose
    /// there.
    /// </summary>
    readonly ClientInfo moClientInfo = goSession();

    /// <summary>
    /// Every refusal gets this same answer; the reason is appended to it only in the journal's
    /// Message.
    /// </summary>
    const string Refused = "Der angegebene Zugang ist nicht freigegeben.";

    public BusinessLinkEntryStepsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
        SaveTestIDs.mFromOwnRange(moClientInfo, "tdContacts", "tdSalesContacts", "tsTasks");
        // Clearing first keeps the fixed IDs below from colliding with rows of an aborted run.
        Dispose();
        mExecute("INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (51001, 'Partner 5101'), (51002, 'Kunde 5102')");
        mExecute("INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (51001, 51001, 'P-5101')");
        mExecute("INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber) VALUES (51002, 51002, 'K5102')");
        // EntityID 140 pairs with the partner and 100 with the customer, matching the caller types
        // passed to msCall; only the customer's password is stored through gsEncryptString.
        mExecute("INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OwnPermissions) VALUES (51001, 140, 'geheim51', -1, -1), " +
            "(51002, 100, '" + StringFunctions.gsEncryptString("kunde51") + "', -1, 0)");
        // Only partner 51001 gets an own grant: all permissions, accepted, processed directly,
        // with follow-up tasks for Administrator.
        mExecute("INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process, TaskUser) VALUES " +
            "(51001, 140, 'TransferSalesContact', '*', -1, -1, 'Administrator')");
    }

    public void Dispose()
    {
        // tsTasks comes first because its subquery reads RequestIDs from the journal, which a
        // later entry deletes.
        foreach (string s in new[] { "tsTasks WHERE TaskDesc LIKE '%5101' OR TaskCommand IN (SELECT CONCAT('BusinessLink;', RequestID) FROM tdBusinessLinkRequestJournal WHERE RecordNumber='P-5101')",
            "tdSalesContacts WHERE AddressID IN (51001, 51002)", "tdContacts WHERE AddressID IN (51001, 51002)",
            "tdBusinessLinkRequestJournal WHERE RecordNumber IN ('P-5101', 'P-5199', 'K5102')", "tdBusinessLinkAccess WHERE RecordID IN (51001, 51002)",
            "tdBusinessLinkPasswords WHERE RecordID IN (51001, 51002)", "tdCustomers WHERE CustomerID=51002", "tdPartners WHERE PartnerID=51001",
            "tdAddresses WHERE AddressID IN (51001, 51002)" })
            mExecute("DELETE FROM " + s);
        // Undoes the deferred test's change to the shared method row.
        mExecute("UPDATE tsBusinessLinkMethods SET DirectProcess=0 WHERE MethodName='TransferSalesContact'");
    }

    void mExecute(string sSQL) => DataMethods2.glDBExecute(moClientInfo, sSQL);

    /// <summary>
    /// The ContactID is lContact and the contact partner is lContact + 1; lAddressID goes into
    /// AddressERPID. For example, msContact(51001, 5101) gives contact 5101 with partner 5102.
    /// </summary>
    static string msContact(int lAddressID, int lContact) => "<DlgParams><RecordSalesContact><RECORD><ContactID>" + lContact + "</ContactID><AddressID>55</AddressID><AddressERPID>" +
        lAddressID + "</AddressERPID><ContactDate>2026-04-01</ContactDate><ContactDesc>Besuch 51</ContactDesc><ContactPartner>" + (lContact + 1) + "</ContactPartner></RECORD></RecordSalesContact>" +
        "<RecordSalesContactPartner><RecordContactPartner><RECORD><ContactID>" + (lContact + 1) + "</ContactID><FirstName>Rita</FirstName><LastName>Rot</LastName>" +
        "<EMail>rita@rot51.example</EMail><ContactGroup/><ContactTitle/><Position/><Department/><Profession/><MainContact>-1</MainContact></RECORD></RecordContactPartner></RecordSalesContactPartner></DlgParams>";

    string msCall(string sCaller, int lCallerType, string sPassword, string sMethod, string sParams) =>
        BusinessLinkEntryTests.gsCall(moApp, sMethod, sCaller, lCallerType, sParams, true, sPassword);

    /// <summary>
    /// Reads one field of the journal row whose RecordNumber is the caller.
    /// </summary>
    string msJournal(string sCaller, string sField) => DataMethods.gsGetDBValue(moClientInfo, sField, "tdBusinessLinkRequestJournal", "RecordNumber='" + sCaller + "'");

    [Fact]
    public void GrantedCallsAreProcessedWithTheirCallersRecordIDAndTheFollowUpTask()
    {
        Assert.Equal("OK", msCall("P-5101", 140, "geheim51", "TransferSalesContact", msContact(51001, 5101)));
        // The contact is found by address 51001 from AddressERPID, not by the 55 in AddressID, and
        // by the ID it was sent with.
        int lContactID = DataMethods.glGetDBValue(moClientInfo, "ContactID", "tdSalesContacts", "AddressID=51001 AND SalesContactERPID=5101");
        Assert.NotEqual(0, lContactID);
        // The journal keeps the caller's record ID, 51001, and -1 as the result of a processed
        // call.
        Assert.Equal("51001", msJournal("P-5101", "RecordID"));
        Assert.Equal("-1", msJournal("P-5101", "Result"));
        // The journal keeps the time of the call, not the day alone.
        Assert.True(DataMethods.gdtGetDBValue(moClientInfo, "RequestDate", "tdBusinessLinkRequestJournal", "RecordNumber='P-5101'", System.DateTime.MinValue) > System.DateTime.Now.AddMinutes(-5));
        // The follow-up task goes to the grant's TaskUser, with command SalesContacts;<ContactID>
        // and a description ending in the address matchcode.
        Assert.Equal("Administrator", DataMethods.gsGetDBValue(moClientInfo, "UserName", "tsTasks", "TaskCommand='SalesContacts;" + lContactID + "' AND TaskDesc LIKE '%Partner 5101'"));

        // A customer with an encrypted password and the method's general grant.
        Assert.Equal("OK", msCall("K5102", 100, "kunde51", "TransferSalesContact", msContact(51002, 5111)));
        Assert.Equal("51002", msJournal("K5102", "RecordID"));
        Assert.Equal("-1", msJournal("K5102", "Result"));
    }

    [Fact]
    public void RefusedCallsAreJournalledWithTheirReasonAndTheSessionStaysOpen()
    {
        // An unknown number gets the same answer; only the journal says "(Zugangsnummer
        // unbekannt)".
        Assert.Equal(Refused, msCall("P-5199", 140, "geheim51", "TransferSalesContact", msContact(51001, 5121)));
        Assert.Equal(Refused + "(Zugangsnummer unbekannt)", msJournal("P-5199", "Message"));
        Assert.Equal(Refused, msCall("P-5101", 140, "falsch", "TransferSalesContact", msContact(51001, 5121)));
        Assert.Equal(Refused + "(Kennwort falsch)", msJournal("P-5101", "Message"));
        // Dropping P-5101's journal row lets msJournal read only the next call.
        mExecute("DELETE FROM tdBusinessLinkRequestJournal WHERE RecordNumber='P-5101'");
        Assert.Equal(Refused, msCall("P-5101", 140, "geheim51", "TransferProspects", "<DlgParams/>"));
        Assert.Equal(Refused + "(Methodenberechtigung fehlt)", msJournal("P-5101", "Message"));
        // A missing method grant still journals the caller's record ID, with 0 as the result.
        Assert.Equal("51001", msJournal("P-5101", "RecordID"));
        Assert.Equal("0", msJournal("P-5101", "Result"));
        Assert.False(DataMethods.gbDBExists(moClientInfo, "ContactID", "tdSalesContacts", "AddressID=51001"));
        // The client row of the seeded session remains after the refusals.
        Assert.True(DataMethods.gbDBExists(moClientInfo, "ClientID", "tsClients", "ClientID='" + ClientID + "'"));
    }

    // A handler that throws (ReadInventory takes "InventoryID;WarehouseID") is answered as a failed call, with the exception's message.
    [Fact]
    public void HandlerExceptionIsAnsweredWithItsMessage()
    {
        // This grant lasts only for the test; Dispose removes all access rows of 51001.
        mExecute("INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process) VALUES (51001, 140, 'ReadInventory', '*', -1, -1)");
        Assert.Equal("Index was outside the bounds of the array.", msCall("P-5101", 140, "geheim51", "ReadInventory", "5101"));
    }

    // A method to be processed later (tsBusinessLinkMethods.DirectProcess) whose grant does not process it:
    // accepted, its follow-up task names the journalled call.
    [Fact]
    public void DeferredCallIsAcceptedAndLeftInTheJournal()
    {
        // The method is marked for later processing and the grant does not process it, so the call
        // is accepted but not carried out.
        mExecute("UPDATE tsBusinessLinkMethods SET DirectProcess=-1 WHERE MethodName='TransferSalesContact'");
        mExecute("UPDATE tdBusinessLinkAccess SET Process=0 WHERE RecordID=51001");
        Assert.Equal("Der Aufruf wurde entgegengenommen.", msCall("P-5101", 140, "geheim51", "TransferSalesContact", msContact(51001, 5131)));
        // A deferred call is journalled with result 2, and its task command is
        // BusinessLink;<RequestID>.
        Assert.Equal("2", msJournal("P-5101", "Result"));
        Assert.Equal("Administrator", DataMethods.gsGetDBValue(moClientInfo, "UserName", "tsTasks", "TaskCommand='BusinessLink;" + msJournal("P-5101", "RequestID") + "'"));
        Assert.False(DataMethods.gbDBExists(moClientInfo, "ContactID", "tdSalesContacts", "AddressID=51001"));
    }
}
