using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 087 BaseAddressImport, the direct import (tsServerProcesses 'AddressImportDirect'): before the
// staged addresses are imported, an empty contact name and form of address are filled from the
// template of the address title, its placeholders replaced by the staged names and the contact
// title (one UPDATE ... FROM the staging table under an alias, joined to the titles); a name the
// row brings stays. Run in the employee's session, whose staged rows these are.
public class AddressImportContactNameTests
{
    [Fact]
    public void EmptyContactNamesAreFilledFromTheTitlesTemplate()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000009");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='AddressImportDirect'");
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID IN (SELECT AddressID FROM tdAddresses WHERE FromImport='IMP23')");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "FromImport='IMP23'");
        DataMethods2.glDBDelete(oClientInfo, "tsTempAddressImport", "ImportUserInitials='EMP'");
        DataMethods2.glDBDelete(oClientInfo, "tdAddressTitles", "TitleID='Herr23'");
        DataMethods2.glDBDelete(oClientInfo, "tdContactTitles", "ContactTitleName='Herr23'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddressTitles (TitleID, StdContactName, StdFormOfAddress) VALUES " +
            "('Herr23', 'Herr $ContactTitle$ $ContactFirstName$ $ContactLastName$', 'Sehr geehrter Herr $ContactTitle$ $ContactLastName$')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdContactTitles (ContactTitleName, ContactTitleDesc) VALUES ('Herr23', 'Dr.')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTempAddressImport (ImportPosID, ImportUserInitials, Name1, PostalCode, City, AddrTitle, FirstName, LastName, ContactName) VALUES " +
            "(2300001, 'EMP', 'Werk 23 Nord', '23001', 'Kiel', 'Herr23', 'Max', 'Nord', NULL), (2300002, 'EMP', 'Werk 23 Sued', '23002', 'Kiel', 'Herr23', 'Jan', 'Sued', 'Jan Sued, Einkauf')");

        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AddressImportDirect", "IMP23", ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AddressImportDirect", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "AddressImportDirect", false));

        Assert.Equal("Herr Dr. Max Nord|Sehr geehrter Herr Dr. Nord", DataMethods.gsGetDBValue(oClientInfo, "ContactName || '|' || FormOfAddress", "tdAddresses", "Name1='Werk 23 Nord' AND FromImport='IMP23'"));
        Assert.Equal("Jan Sued, Einkauf|Sehr geehrter Herr Dr. Sued", DataMethods.gsGetDBValue(oClientInfo, "ContactName || '|' || FormOfAddress", "tdAddresses", "Name1='Werk 23 Sued' AND FromImport='IMP23'"));
        DataMethods2.glDBDelete(oClientInfo, "tsTempAddressImport", "ImportUserInitials='EMP'");
    }
}
