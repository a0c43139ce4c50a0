using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 075 BusinessLinkMethods, the business link's entry, through web/BusinessLink.aspx: a partner's call
// logs in as its access area through the licence check, which refuses here; a call checked and
// journalled in the seeded session reaches 010's handler of the method (BusinessLink2/TransferSalesContact: the sales
// contact and the partner's contact person, by the template web/ie50 ships) and the journal keeps
// the caller and the result.
public class BusinessLinkEntryTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public BusinessLinkEntryTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    // The form 158 BusinessLinks.gbSendSupplierMethod posts, with the session's ClientID or without.
    internal static string gsCall(AspSystemTests.WebApp oApp, string sMethod, string sCaller, int lCallerType, string sParams, bool bSession = true, string sPassword = "geheim31")
    {
        string sForm = "AccessArea=Partner&CallerNumber=" + Uri.EscapeDataString(sCaller) + "&CallerType=" + lCallerType + "&Password=" + sPassword + "&Method=" + sMethod +
            "&Params=" + Uri.EscapeDataString(sParams) + "&RecordID=0";
        return oApp.sRequest("BusinessLink.aspx" + (bSession ? "?ClientID=" + ClientID : ""), sForm, null, "application/x-www-form-urlencoded");
    }

    const string Params = "<DlgParams><RecordSalesContact><RECORD><ContactID>3101</ContactID><AddressID>55</AddressID><AddressERPID>3100001</AddressERPID>" +
        "<ContactDate>2026-04-01</ContactDate><ContactDesc>Besuch 31</ContactDesc><ContactPartner>3102</ContactPartner></RECORD></RecordSalesContact>" +
        "<RecordSalesContactPartner><RecordContactPartner><RECORD><ContactID>3102</ContactID><FirstName>Rita</FirstName><LastName>Rot</LastName>" +
        "<EMail>rita@rot31.example</EMail><ContactGroup/><ContactTitle/><Position/><Department/><Profession/><MainContact>-1</MainContact></RECORD></RecordContactPartner></RecordSalesContactPartner></DlgParams>";

    [Fact]
    public void PartnerCallIsRefusedWithoutLicenceAndAJournalledCallReachesItsHandler()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdContacts", "tdSalesContacts");
        foreach (string s in new[] { "tdSalesContacts WHERE AddressID=3100001", "tdContacts WHERE AddressID=3100001", "tdPartners WHERE PartnerID=3100001",
            "tdAddresses WHERE AddressID=3100001", "tdBusinessLinkPasswords WHERE RecordID=3100001" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (3100001, 'Kunde 31')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (3100001, 3100001, 'P-3101')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept) VALUES (3100001, 140, 'geheim31', -1)");

        // The access area's user is set up; its login meets the licence check, which refuses here.
        RegistryFunctions.gbSetRegistryValueString("Options/BusinessLink/Partner", "User", StringFunctions.gsEncryptString("ADM"), true);
        RegistryFunctions.gbSetRegistryValueString("Options/BusinessLink/Partner", "Pwd", StringFunctions.gsEncryptString("x"), true);
        Assert.Equal("Der angegebene Zugang ist nicht freigegeben.", gsCall(moApp, "TransferSalesContact", "P-3101", 140, Params, false));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ContactID", "tdSalesContacts", "AddressID=3100001"));

        // Behind the licence: the call is checked (the general grant of the method), journalled in the session and processed.
        Assert.Equal("OK", gsCall(moApp, "TransferSalesContact", "P-3101", 140, Params));
        Assert.Equal("Besuch 31", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "AddressID=3100001 AND SalesContactERPID=3101"));
        int lContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=3100001 AND ContactERPID=3102");
        Assert.Equal("rita@rot31.example", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID=" + lContactID));
        Assert.Equal(lContactID, DataMethods.glGetDBValue(oClientInfo, "ContactPartner", "tdSalesContacts", "AddressID=3100001"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "MIN(Result)", "tdBusinessLinkRequestJournal", "RecordNumber='P-3101' AND EntityID=140"));

        // Unreadable parameters are refused by the handler.
        Assert.StartsWith("Error - Fehler bei der Parameterübergabe", gsCall(moApp, "TransferSalesContact", "P-3101", 140, "<DlgParams>"));
    }
}
