/*
 * Runs the address fast change as its screens leave it. Three client values hold the postal-code
 * selection, the chosen change areas and the new matchcode. A hand-built field declaration
 * supplies the UPDATE statement for Matchcode. Addresses.goShowChanges then applies the change and
 * returns a status whose second element carries the count of updated addresses.
 */
using static TestSession;
using dorrador.FrontendApp.AspFastChange;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using Xunit;

// 061 FrontendApp.AspFastChange: the web screens store the selection, the chosen change areas and
// the new values as client values; the fast change writes the new value into every selected record.
public class FastChangeTests
{
    const string Call = "<Call><Params><DlgParams>{0}</DlgParams></Params></Call>";

    [Fact]
    public void AddressFastChangeSetsTheMatchcodeOfEverySelectedAddress()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID BETWEEN 9861 AND 9863");
        // Postal codes 98601 and 98602 lie inside the range and 98699 outside it, so two of the
        // three addresses are expected to change.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses(AddressID,Matchcode,PostalCode) VALUES (9861,'A','98601'),(9862,'B','98602'),(9863,'C','98699')");
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_addressesSelectAddresses",
            string.Format(Call, "<txtZipCodeFrom>98601</txtZipCodeFrom><txtZipCodeTo>98602</txtZipCodeTo>"));
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_addressesSelectChangeAreas",
            string.Format(Call, "<chkChangeBase>-1</chkChangeBase><chkChangeCommunication>0</chkChangeCommunication><chkChangeAddressAttributeValues>0</chkChangeAddressAttributeValues>"));
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_addressesChangeBase",
            string.Format(Call, "<HIDDENID>ChangeBase</HIDDENID><chkChangeBase_Matchcode>-1</chkChangeBase_Matchcode><txtMatchcode>FC</txtMatchcode>"));
        var oFields = new XmlDocument();
        // Only Matchcode is declared, matching the single field ticked in ChangeBase.
        Assert.True(oFields.loadXML("<wfFieldDeclaration><Matchcode><wfType>0</wfType><wfName>Matchcode</wfName>" +
            "<wfUpdateStmt><wfMainStatement>UPDATE tdAddresses SET Matchcode=$1 $stmt</wfMainStatement></wfUpdateStmt></Matchcode></wfFieldDeclaration>"));

        var oStatus = Addresses.goShowChanges(oClientInfo, "fastchange_addresses", oFields, true);
        // The status text reports the two addresses inside the postal-code range.
        Assert.Contains("(Aktualisiert: 2)", (string)oStatus[1]);
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdAddresses", "Matchcode='FC' AND AddressID BETWEEN 9861 AND 9862", "AddressID"));
        // The address outside the range keeps its matchcode C.
        Assert.Equal("C", DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=9863"));
    }
}
