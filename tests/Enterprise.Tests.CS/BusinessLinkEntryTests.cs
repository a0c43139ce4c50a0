using static TestSession;
using System.IO;
using dorrador.FrontendSystem.AspSystem;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 075 BusinessLinkMethods, the business link's entry: a partner's call logs in as its access area
// through the licence check, which refuses here; a journalled call, processed in the seeded
// session, reaches 010's handler of the method (BusinessLink2/TransferSalesContact) and the journal
// keeps the caller and the result.
public class BusinessLinkEntryTests
{
    const string Params = "<DlgParams><RecordSalesContact><RECORD><ContactID>3101</ContactID><AddressID>55</AddressID><AddressERPID>3100001</AddressERPID>" +
        "<ContactDate>2026-04-01</ContactDate><ContactDesc>Besuch 31</ContactDesc></RECORD></RecordSalesContact></DlgParams>";

    [Fact]
    public void PartnerCallIsRefusedWithoutLicenceAndAJournalledCallReachesItsHandler()
    {
        var oClientInfo = goSession();
        foreach (string s in new[] { "tdSalesContacts WHERE AddressID=3100001", "tdPartners WHERE PartnerID=3100001", "tdAddresses WHERE AddressID=3100001",
            "tdBusinessLinkPasswords WHERE RecordID=3100001" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (3100001, 'Kunde 31')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (3100001, 3100001, 'P-3101')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept) VALUES (3100001, 140, 'geheim31', -1)");

        // The access area's user is set up; its login meets the licence check, which refuses here.
        RegistryFunctions.gbSetRegistryValueString("Options/BusinessLink/Partner", "User", StringFunctions.gsEncryptString("ADM"), true);
        RegistryFunctions.gbSetRegistryValueString("Options/BusinessLink/Partner", "Pwd", StringFunctions.gsEncryptString("x"), true);
        string sResult = "";
        Assert.False(BusinessLinkMethods.gbCallBusinessLinkMethod("Partner", "", "P-3101", (int)wfEnumEntityTypes.Partners, "geheim31", "TransferSalesContact", Params, ref sResult));
        Assert.Equal("Der angegebene Zugang ist nicht freigegeben.", sResult);

        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        int lRequestID = BusinessLinks.glWriteRequestJournal(oClientInfo, "TransferSalesContact", "P-3101", (int)wfEnumEntityTypes.Partners, Params);
        Assert.True(BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "RecordID", "3100001"));
        Assert.True(BusinessLinkMethods.gbProcessBusinessLinkMethod(oClientInfo, lRequestID, true, ref sResult), sResult);
        Assert.Equal("OK", sResult);
        Assert.Equal("Besuch 31", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "AddressID=3100001 AND SalesContactERPID=3101"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Result", "tdBusinessLinkRequestJournal", "RequestID=" + lRequestID));

        // A call that was never journalled is not processed.
        Assert.False(BusinessLinkMethods.gbProcessBusinessLinkMethod(oClientInfo, 3199999, true, ref sResult));
        Assert.Equal("Interner Fehler beim Verarbeiten.", sResult);
    }
}
