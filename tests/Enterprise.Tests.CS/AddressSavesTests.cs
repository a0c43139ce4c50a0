/*
 * Tests the address dialogs by posting saves to the shared web app. msSave wraps the original and
 * the new field values in DlgParams XML and passes them to BaseEditPage.gsSave, whose reply is
 * "OK;<id>" or an "ERROR;..." text, and gsID takes the ID out of a reply. Several tests first move
 * the record ID counters of their tables up to 2750000 through SaveTestIDs, and most delete the
 * rows matching their number pattern before saving. Each test then saves through the dialog, reads
 * the rows back with DataMethods and deletes its rows again. Customer, supplier, prospect,
 * partner, competitor, employee and representative dialogs are covered, as are the contacts and
 * web shop pages.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 095 BusinessTasks.Base.Updates.Addresses: the address dialogs, saved through BaseEditMain.aspx
// with the table definitions of web/ie50: ForeignAddress saves the address and hands its ID to the
// save of the role's own row (customer, supplier ...), which checks the VAT id and the unique number.
public class AddressSavesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// xUnit creates the IClassFixture instance once for this class and hands it to the
    /// constructor, so every test posts to the same app.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public AddressSavesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// An empty sOrig becomes "&lt;DlgParams/&gt;", which is what the tests send with an empty
    /// record ID for a new record. sValues "&lt;txtName1&gt;X&lt;/txtName1&gt;" becomes
    /// "&lt;DlgParams&gt;&lt;txtName1&gt;X&lt;/txtName1&gt;&lt;/DlgParams&gt;". lPage picks the
    /// dialog page: 0 is the main page, 1 the web shop page and 2 the contacts page in the calls
    /// below.
    /// </summary>
    string msSave(string sEdit, string sRecordID, string sOrig, string sValues, int lPage = 0)
    {
        return BaseEditPage.gsSave(moApp, sEdit, lPage, sRecordID, sOrig == "" ? "<DlgParams/>" : "<DlgParams>" + sOrig + "</DlgParams>", "<DlgParams>" + sValues + "</DlgParams>");
    }

    // The role rows whose number field is like sLike, with their addresses.
    static void mDeleteRoles(ClientInfo oClientInfo, string sTable, string sNumberField, string sLike)
    {
        // The addresses go first because their subselect reads the role table. Deleting the role
        // rows first would leave their addresses behind.
        string sWhere = sNumberField + " LIKE '" + sLike + "'";
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID IN (SELECT AddressID FROM " + sTable + " WHERE " + sWhere + ")");
        DataMethods2.glDBDelete(oClientInfo, sTable, sWhere);
    }

    // A new customer and a change of it are logged (098 ChangeLog, the page's last plug-in) with the
    // fields of the page's template, when the entity's log type asks for values.
    [Fact]
    public void CustomerDialogSavesAddressAndCustomerChecksTheVATIdAndLogsTheChange()
    {
        var oClientInfo = goSession();
        // tsChangeLog is in the range too, because the save writes a log row for the new customer.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdCustomers", "tsChangeLog");
        // Set to 0 before saves that each type their own customer number, which the asserts then
        // expect unchanged.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "BaseCustomers_AutoCustomerNumber", 0);
        mDeleteRoles(oClientInfo, "tdCustomers", "CustomerNumber", "K27-%");
        DataMethods2.glDBDelete(oClientInfo, "tdTaxEUCountries", "CountryID IN ('DE','AT')");
        // DE with CheckFormatVAT -1 has its ids checked for layout and AT with 0 does not, so
        // "ATX" is accepted below while "DE12" is refused.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxEUCountries (CountryID, CheckFormatVAT) VALUES ('DE', -1), ('AT', 0)");
        DataMethods2.glDBDelete(oClientInfo, "tsChangeLogTables", "EntityID=1100");
        // Entity 1100 with log type 2 gives the change log rows the field values that
        // tsChangeLogValues is read for below.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsChangeLogTables (EntityID, LogType) VALUES (1100, 2)");
        try
        {
            string sFirst = BaseEditPage.gsID(msSave("BaseCustomers", "", "", "<txtName1>Kunde 27 A</txtName1><txtCity>Köln</txtCity><txtCustomerNumber>K27-1</txtCustomerNumber>" +
                "<cboCustomerGroup>Handel</cboCustomerGroup><txtEUVATNumber>DE 123 456 789</txtEUVATNumber><cboTaxEUCountry>DE</cboTaxEUCountry>"));
            // The address is reached through the customer row's AddressID. It defaults to 0 when
            // no row exists.
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + sFirst, 0);
            Assert.Equal("Kunde 27 A", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses", "AddressID=" + lAddressID));
            Assert.Equal("K27-1", DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + sFirst));
            string sLog = "EntityID=1100 AND RecordID=" + sFirst;
            // ChangeType 0 is the log row of the insert; the edit below is found with ChangeType
            // 1.
            int lLogID = DataMethods.glGetDBValue(oClientInfo, "LogID", "tsChangeLog", sLog + " AND ChangeType=0");
            Assert.Equal("K27-1", DataMethods.gsGetDBValue(oClientInfo, "ValueNew", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerNumber'"));

            // Austria's ids are not checked for their layout.
            string sSecond = BaseEditPage.gsID(msSave("BaseCustomers", "", "", "<txtName1>Kunde 27 B</txtName1><txtCustomerNumber>K27-2</txtCustomerNumber>" +
                "<txtEUVATNumber>ATX</txtEUVATNumber><cboTaxEUCountry>AT</cboTaxEUCountry>"));
            // A second new customer must get its own ID.
            Assert.NotEqual(sFirst, sSecond);

            // The edit of the first: its address changes, its customer row its group.
            Assert.Equal("OK;" + sFirst, msSave("BaseCustomers", sFirst, "<txtName1>Kunde 27 A</txtName1><txtCity>Köln</txtCity><cboCustomerGroup>Handel</cboCustomerGroup>",
                "<txtName1>Kunde 27 A</txtName1><txtCity>Bonn</txtCity><txtCustomerNumber>K27-1</txtCustomerNumber><cboCustomerGroup>Industrie</cboCustomerGroup>"));
            // The edit sent Bonn for Köln, so reading the city from the address row shows that the
            // edit reached the address and not only the customer row.
            Assert.Equal("Bonn", DataMethods.gsGetDBValue(oClientInfo, "City", "tdAddresses", "AddressID=" + lAddressID));
            // The edit's log row holds the old group Handel and the new group Industrie for the
            // field CustomerGroup.
            lLogID = DataMethods.glGetDBValue(oClientInfo, "LogID", "tsChangeLog", sLog + " AND ChangeType=1");
            Assert.Equal("Handel", DataMethods.gsGetDBValue(oClientInfo, "ValueOld", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerGroup'"));
            Assert.Equal("Industrie", DataMethods.gsGetDBValue(oClientInfo, "ValueNew", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerGroup'"));

            // "DE12" fails the DE layout check. The reply names the EU VAT id and no customer row
            // is written.
            Assert.Contains("EU USt.ID", msSave("BaseCustomers", "", "", "<txtName1>Kunde 27 C</txtName1><txtCustomerNumber>K27-3</txtCustomerNumber>" +
                "<txtEUVATNumber>DE12</txtEUVATNumber><cboTaxEUCountry>DE</cboTaxEUCountry>"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber='K27-3'"));
            // Without Name1 the address save refuses first, with this exact reply, and the
            // customer row is never written.
            Assert.Equal("ERROR;Fehler beim Speichern (tdAddresses): Missing;Name1", msSave("BaseCustomers", "", "", "<txtCity>Trier</txtCity><txtCustomerNumber>K27-4</txtCustomerNumber>"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber='K27-4'"));
        }
        finally
        {
            // Log values go before the log rows, and both are found through the customers, so they
            // must run before mDeleteRoles. The delete by Name1 then takes addresses whose role
            // row was never saved.
            DataMethods2.glDBDelete(oClientInfo, "tsChangeLogValues", "LogID IN (SELECT LogID FROM tsChangeLog WHERE EntityID=1100 AND RecordID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerNumber LIKE 'K27-%'))");
            DataMethods2.glDBDelete(oClientInfo, "tsChangeLog", "EntityID=1100 AND RecordID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerNumber LIKE 'K27-%')");
            mDeleteRoles(oClientInfo, "tdCustomers", "CustomerNumber", "K27-%");
            DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "Name1 LIKE 'Kunde 27%'");
            DataMethods2.glDBDelete(oClientInfo, "tdTaxEUCountries", "CountryID IN ('DE','AT')");
            DataMethods2.glDBDelete(oClientInfo, "tsChangeLogTables", "EntityID=1100");
        }
    }

    [Fact]
    public void SupplierDialogSavesAddressAndSupplierAndRefusesABadEMail()
    {
        // Supplier saves go through the address's e-mail check.
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdSuppliers");
        // With this property at 0 the test expects the bad e-mail below to be refused.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "BaseAddresses_DontCheckEMail", 0);
        mDeleteRoles(oClientInfo, "tdSuppliers", "SupplierNumber", "L27-%");

        // Each pass saves a new supplier and reads its number and group from tdSuppliers and its
        // e-mail from the linked address row.
        foreach (string sNo in new[] { "1", "2" })
        {
            string sID = BaseEditPage.gsID(msSave("BaseSuppliers", "", "", "<txtName1>Lieferant 27 " + sNo + "</txtName1><txtEMail>l" + sNo + "@example.org</txtEMail>" +
                "<txtSupplierNumber>L27-" + sNo + "</txtSupplierNumber><cboSupplierGroup>Teile</cboSupplierGroup>"));
            Assert.Equal("L27-" + sNo, DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" + sID));
            Assert.Equal("Teile", DataMethods.gsGetDBValue(oClientInfo, "SupplierGroup", "tdSuppliers", "SupplierID=" + sID));
            Assert.Equal("l" + sNo + "@example.org", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses",
                "AddressID=" + DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" + sID)));
        }

        // "kein-at" has no at sign. The reply mentions the e-mail and no address row with that
        // name is written.
        Assert.Contains("E-Mail", msSave("BaseSuppliers", "", "", "<txtName1>Lieferant 27 3</txtName1><txtEMail>kein-at</txtEMail><txtSupplierNumber>L27-3</txtSupplierNumber>"));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "AddressID", "tdAddresses", "Name1='Lieferant 27 3'"));
        mDeleteRoles(oClientInfo, "tdSuppliers", "SupplierNumber", "L27-%");
    }

    // The other roles' dialogs (095 Prospects, Partners, CompetitorsMain, Employees): the address
    // and the role's row with its number; a role without a name is refused by the address save, a
    // prospect without a number by its own check.
    [Fact]
    public void RoleDialogsSaveAddressAndRoleRow()
    {
        // Four role dialogs checked one after the other.
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdProspects", "tdPartners", "tdCompetitors", "tdEmployees", "tdResources");
        // Each entry holds the dialog, the table, the ID field and the number field. The number
        // field also names the text box, e.g. "txt" + "ProspectNumber".
        var oRoles = new[] {
            new[] { "BaseProspects", "tdProspects", "ProspectID", "ProspectNumber" },
            new[] { "BasePartners", "tdPartners", "PartnerID", "PartnerNumber" },
            new[] { "BaseCompetitors", "tdCompetitors", "CompetitorID", "CompetitorNumber" },
            new[] { "BaseEmployees", "tdEmployees", "EmployeeID", "EmployeeNumber" } };
        foreach (string[] oRole in oRoles)
        {
            mDeleteRoles(oClientInfo, oRole[1], oRole[3], "R27-%");
            foreach (string sNo in new[] { "1", "2" })
            {
                // The name is built from the dialog and the number, e.g. "BaseProspects 27 1", so
                // each row can be found back in tdAddresses.
                string sID = BaseEditPage.gsID(msSave(oRole[0], "", "", "<txtName1>" + oRole[0] + " 27 " + sNo + "</txtName1><txt" + oRole[3] + ">R27-" + sNo + "</txt" + oRole[3] + ">"));
                Assert.Equal("R27-" + sNo, DataMethods.gsGetDBValue(oClientInfo, oRole[3], oRole[1], oRole[2] + "=" + sID));
                Assert.Equal(oRole[0] + " 27 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses",
                    "AddressID=" + DataMethods.glGetDBValue(oClientInfo, "AddressID", oRole[1], oRole[2] + "=" + sID)));
            }
            // Every role without a name gets the same reply from the address save.
            Assert.Equal("ERROR;Fehler beim Speichern (tdAddresses): Missing;Name1", msSave(oRole[0], "", "", "<txt" + oRole[3] + ">R27-3</txt" + oRole[3] + ">"));
            mDeleteRoles(oClientInfo, oRole[1], oRole[3], "R27-%");
        }
        // A prospect with a name but no number is refused by the prospect check, whose message
        // contains "Interessentennummer". The next line deletes any address row with that name.
        Assert.Contains("Interessentennummer", msSave("BaseProspects", "", "", "<txtName1>Ohne Nummer 27</txtName1>"));
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "Name1='Ohne Nummer 27'");
    }

    // 046's recalculation after the representative's save (AspSalesTools CommissionBase, the page's
    // last plug-in): a representative given a commission group takes the group's factor for his
    // turnover (none yet: the tier from 0).
    [Fact]
    public void RepresentativeDialogGivesTheRepresentativeTheFactorOfHisCommissionGroup()
    {
        // A representative gets the commission group's factor when it is saved.
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdRepresentatives");
        mDeleteRoles(oClientInfo, "tdRepresentatives", "RepresentativeNumber", "V35-%");
        DataMethods2.glDBDelete(oClientInfo, "tdCommissionFactors", "CommissionGroup='G35'");
        DataMethods2.glDBDelete(oClientInfo, "tdCommissionGroups", "CommissionGroupName='G35'");
        // G35 uses calc type 1 and has tiers at turnover 0 (factor 1.5) and 1000 (factor 2). A new
        // representative has no turnover, so the tier from 0 gives 1.5.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissionGroups (CommissionGroupName, CommissionGroupDesc, CommissionFactorCalcType) VALUES ('G35', 'Gruppe 35', 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissionFactors (CommissionGroup, Turnover, CommissionFactor) VALUES ('G35', 0, 1.5), ('G35', 1000, 2)");
        try
        {
            foreach (string sNo in new[] { "1", "2" })
            {
                string sID = BaseEditPage.gsID(msSave("BaseRepresentatives", "", "", "<txtName1>Vertreter 35 " + sNo + "</txtName1><txtRepresentativeNumber>V35-" + sNo +
                    "</txtRepresentativeNumber><cboCommissionGroup>G35</cboCommissionGroup>"));
                Assert.Equal("G35", DataMethods.gsGetDBValue(oClientInfo, "CommissionGroup", "tdRepresentatives", "RepresentativeID=" + sID));
                Assert.Equal(1.5m, DataMethods.gcGetDBValue(oClientInfo, "CommissionFactor", "tdRepresentatives", "RepresentativeID=" + sID));
            }
            // Without Name1 no representative row is written either.
            Assert.Equal("ERROR;Fehler beim Speichern (tdAddresses): Missing;Name1", msSave("BaseRepresentatives", "", "",
                "<txtRepresentativeNumber>V35-3</txtRepresentativeNumber><cboCommissionGroup>G35</cboCommissionGroup>"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "RepresentativeID", "tdRepresentatives", "RepresentativeNumber='V35-3'"));
        }
        finally
        {
            mDeleteRoles(oClientInfo, "tdRepresentatives", "RepresentativeNumber", "V35-%");
            DataMethods2.glDBDelete(oClientInfo, "tdCommissionFactors", "CommissionGroup='G35'");
            DataMethods2.glDBDelete(oClientInfo, "tdCommissionGroups", "CommissionGroupName='G35'");
        }
    }

    // 095 Contacts, the contacts page of a customer: new rows become contacts of the customer's
    // address; a kept row without its matchcode is refused.
    [Fact]
    public void ContactsPageSavesTheContactsOfTheCustomersAddress()
    {
        // Page 2 of customer 12212 saves grid rows named with _R0, _R1 and so on. A row without a
        // ContactID becomes a new contact, and the test expects them under AddressID 12212.
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdContacts");
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID=12212");
        Assert.Equal("OK;12212", msSave("BaseCustomers", "12212", "", "<ContactMatchcode_R0>Schmidt, Anna</ContactMatchcode_R0><ContactDepartment_R0>Einkauf</ContactDepartment_R0>" +
            "<ContactMatchcode_R1>Schmidt, Ben</ContactMatchcode_R1><EMail_R1>ben@example.org</EMail_R1>", 2));
        Assert.Equal("Einkauf", DataMethods.gsGetDBValue(oClientInfo, "Department", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Anna'"));
        Assert.Equal("ben@example.org", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Ben'"));

        // Sending the contact's ID keeps the row. An empty matchcode for it is refused with a
        // reply naming Matchcode.
        string sContactID = DataMethods.gsGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Anna'");
        Assert.Contains("Matchcode", msSave("BaseCustomers", "12212", "", "<ContactID_R0>" + sContactID + "</ContactID_R0><ContactMatchcode_R0></ContactMatchcode_R0>", 2));
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID=12212");
    }

    // 097 WebShopCustomers, the customer dialog's web shop page: a ticked customer becomes a
    // customer of the shop with his e-mail (which its template requires), an unticked one is
    // taken out again.
    [Fact]
    public void WebShopPageMakesCustomersShopCustomersAndTakesThemOut()
    {
        // On page 1, -1 is ticked and 0 is unticked. An original of 0 with a new value of -1 makes
        // the customer a shop customer.
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID IN (12211, 12212, 12213)");
        foreach (string sCustomer in new[] { "12211", "12212" })
            Assert.Equal("OK;" + sCustomer, msSave("BaseCustomers", sCustomer, "<chkWebShopCustomerID>0</chkWebShopCustomerID>",
                "<chkWebShopCustomerID>-1</chkWebShopCustomerID><txtWebShopEMail>k" + sCustomer + "@example.org</txtWebShopEMail>", 1));
        // The shop row is written for WebShopID 1 with the typed e-mail.
        Assert.Equal("k12212@example.org", DataMethods.gsGetDBValue(oClientInfo, "WebShopEMail", "tdWebShopCustomers", "CustomerID=12212 AND WebShopID=1"));
        // Unticking a customer that was ticked removes its shop row.
        Assert.Equal("OK;12211", msSave("BaseCustomers", "12211", "<chkWebShopCustomerID>-1</chkWebShopCustomerID>", "<chkWebShopCustomerID>0</chkWebShopCustomerID>", 1));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdWebShopCustomers", "CustomerID=12211"));
        // Ticking without an e-mail is refused with "Missing;WebShopEMail".
        Assert.Contains("Missing;WebShopEMail", msSave("BaseCustomers", "12213", "<chkWebShopCustomerID>0</chkWebShopCustomerID>", "<chkWebShopCustomerID>-1</chkWebShopCustomerID>", 1));
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID IN (12211, 12212, 12213)");
    }

    // 097 WebShopCustomers: a customer left unticked is saved and stays out of the shop, even with
    // an e-mail typed on the page.
    [Fact]
    public void WebShopPageLeavesAnUntickedCustomerOut()
    {
        // Unticked in both the original and the new values, so the typed e-mail writes no shop
        // row.
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID=12213");
        Assert.Equal("OK;12213", msSave("BaseCustomers", "12213", "<chkWebShopCustomerID>0</chkWebShopCustomerID>",
            "<chkWebShopCustomerID>0</chkWebShopCustomerID><txtWebShopEMail>k12213@example.org</txtWebShopEMail>", 1));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdWebShopCustomers", "CustomerID=12213"));
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID=12213");
    }
}

// The IDs that the saves of these tests draw (RecordID) come from 2750000 on, apart from the
// fixed IDs of the other tests.
static class SaveTestIDs
{
    /// <summary>
    /// Inserts or raises the counter row of each table. GREATEST never lowers it: 12000 becomes
    /// 2750000, while 2750123 stays.
    /// </summary>
    internal static void mFromOwnRange(ClientInfo oClientInfo, params string[] sTables)
    {
        foreach (string sTable in sTables)
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsRecordIDs (TableName, MaxRecordID) VALUES ('" + sTable + "', 2750000) " +
                "ON CONFLICT (TableName) DO UPDATE SET MaxRecordID = GREATEST(tsRecordIDs.MaxRecordID, 2750000)");
    }
}
