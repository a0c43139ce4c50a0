using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 095 BusinessTasks.Base.Updates.Addresses: the address dialogs, run through their
// tsBaseEditUpdates rows: ForeignAddress saves the address and hands its ID to the save of the
// role's own row (customer, supplier ...), which checks the VAT id and the unique number.
public class AddressSavesTests
{
    static string gsAppPath()
    {
        string sPath = Path.Combine(Path.GetTempPath(), "AddressSavesTests");
        string sDir = Path.Combine(sPath, "ie50", "base", "addresses");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "tableaddresses.xml"), "<Table><Name1><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></Name1>" +
            "<City><DBTYPE>0</DBTYPE></City><Country><DBTYPE>0</DBTYPE></Country><EMail><DBTYPE>0</DBTYPE></EMail></Table>");
        File.WriteAllText(Path.Combine(sDir, "tablecustomers.xml"), "<Table><CustomerNumber><DBTYPE>0</DBTYPE></CustomerNumber>" +
            "<CustomerGroup><DBTYPE>0</DBTYPE></CustomerGroup><EUVATNumber><DBTYPE>0</DBTYPE></EUVATNumber><TaxEUCountry><DBTYPE>0</DBTYPE></TaxEUCountry></Table>");
        File.WriteAllText(Path.Combine(sDir, "tablesuppliers.xml"), "<Table><SupplierNumber><DBTYPE>0</DBTYPE></SupplierNumber>" +
            "<SupplierGroup><DBTYPE>0</DBTYPE></SupplierGroup></Table>");
        return sPath;
    }

    static BaseUpdateInfo goSave(string sEdit, string sRecordID, string sOrig, string sValues)
    {
        return new BaseUpdateInfo { sEditName = sEdit, sAppPath = gsAppPath(), sRecordID = sRecordID, sXmlOrigValues = sOrig,
            sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
    }

    [Fact]
    public void CustomerDialogSavesAddressAndCustomerAndChecksTheVATId()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdCustomers", "tsChangeLog");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "BaseCustomers_AutoCustomerNumber", 0);
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerNumber LIKE 'K27-%'");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "Name1 LIKE 'Kunde 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdTaxEUCountries", "CountryID IN ('DE','AT')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxEUCountries (CountryID, CheckFormatVAT) VALUES ('DE', -1), ('AT', 0)");

        var oFirst = goSave("BaseCustomers", "", "", "<txtName1>Kunde 27 A</txtName1><txtCity>Köln</txtCity><txtCustomerNumber>K27-1</txtCustomerNumber>" +
            "<txtEUVATNumber>DE 123 456 789</txtEUVATNumber><cboTaxEUCountry>DE</cboTaxEUCountry>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oFirst), oClientInfo.oErrors.sErrText());
        int lAddressID = DataTypeFunctions.glCInt(oFirst.sNewParentID);
        Assert.Equal(lAddressID, DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + oFirst.sNewRecordID, 0));
        Assert.Equal("Kunde 27 A", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses", "AddressID=" + lAddressID));
        Assert.Equal("K27-1", DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + oFirst.sNewRecordID));

        // Austria's ids are not checked for their layout.
        var oSecond = goSave("BaseCustomers", "", "", "<txtName1>Kunde 27 B</txtName1><txtCustomerNumber>K27-2</txtCustomerNumber>" +
            "<txtEUVATNumber>ATX</txtEUVATNumber><cboTaxEUCountry>AT</cboTaxEUCountry>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSecond), oClientInfo.oErrors.sErrText());
        Assert.NotEqual(oFirst.sNewRecordID, oSecond.sNewRecordID);

        // The edit of the first: its address changes, its customer row keeps its number.
        var oEdit = goSave("BaseCustomers", oFirst.sNewRecordID, "<DlgParams><txtName1>Kunde 27 A</txtName1><txtCity>Köln</txtCity></DlgParams>",
            "<txtName1>Kunde 27 A</txtName1><txtCity>Bonn</txtCity><txtCustomerNumber>K27-1</txtCustomerNumber>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oEdit), oClientInfo.oErrors.sErrText());
        Assert.Equal("Bonn", DataMethods.gsGetDBValue(oClientInfo, "City", "tdAddresses", "AddressID=" + lAddressID));

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("BaseCustomers", "", "", "<txtName1>Kunde 27 C</txtName1>" +
            "<txtCustomerNumber>K27-3</txtCustomerNumber><txtEUVATNumber>DE12</txtEUVATNumber><cboTaxEUCountry>DE</cboTaxEUCountry>")));
        Assert.Contains("EU USt.ID", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber='K27-3'"));

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("BaseCustomers", "", "", "<txtCity>Trier</txtCity><txtCustomerNumber>K27-4</txtCustomerNumber>")));
        Assert.Contains("Missing;Name1", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber='K27-4'"));
    }

    [Fact]
    public void SupplierDialogSavesAddressAndSupplierAndRefusesABadEMail()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdSuppliers");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "BaseAddresses_DontCheckEMail", 0);
        DataMethods2.glDBDelete(oClientInfo, "tdSuppliers", "SupplierNumber LIKE 'L27-%'");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "Name1 LIKE 'Lieferant 27%'");

        foreach (string sNo in new[] { "1", "2" })
        {
            var oSave = goSave("BaseSuppliers", "", "", "<txtName1>Lieferant 27 " + sNo + "</txtName1><txtEMail>l" + sNo + "@example.org</txtEMail>" +
                "<txtSupplierNumber>L27-" + sNo + "</txtSupplierNumber><txtSupplierGroup>Teile</txtSupplierGroup>");
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oClientInfo.oErrors.sErrText());
            Assert.Equal(oSave.sNewParentID, DataMethods.gsGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierNumber='L27-" + sNo + "'"));
        }

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("BaseSuppliers", "", "", "<txtName1>Lieferant 27 3</txtName1><txtEMail>kein-at</txtEMail>" +
            "<txtSupplierNumber>L27-3</txtSupplierNumber>")));
        Assert.Contains("E-Mail", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "AddressID", "tdAddresses", "Name1='Lieferant 27 3'"));
    }

    // 098 ChangeLog, the customer page's last plug-in: a new customer and a change of it are
    // logged with the fields of the page's template, when the entity's log type asks for values.
    [Fact]
    public void CustomerSaveWritesTheChangeLogOfItsFields()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdCustomers", "tsChangeLog");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "BaseCustomers_AutoCustomerNumber", 0);
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerNumber LIKE 'K27-L%'");
        DataMethods2.glDBDelete(oClientInfo, "tsChangeLogTables", "EntityID=1100");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsChangeLogTables (EntityID, LogType) VALUES (1100, 2)");

        var oNew = goSave("BaseCustomers", "", "", "<txtName1>Kunde 27 L</txtName1><txtCustomerNumber>K27-L1</txtCustomerNumber><txtCustomerGroup>Handel</txtCustomerGroup>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oNew), oClientInfo.oErrors.sErrText());
        string sLog = "EntityID=1100 AND RecordID=" + oNew.sNewRecordID;
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "ChangeType", "tsChangeLog", sLog, 9));
        int lLogID = DataMethods.glGetDBValue(oClientInfo, "LogID", "tsChangeLog", sLog);
        Assert.Equal("K27-L1", DataMethods.gsGetDBValue(oClientInfo, "ValueNew", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerNumber'"));

        var oEdit = goSave("BaseCustomers", oNew.sNewRecordID, "<DlgParams><txtName1>Kunde 27 L</txtName1><txtCustomerNumber>K27-L1</txtCustomerNumber><txtCustomerGroup>Handel</txtCustomerGroup></DlgParams>",
            "<txtName1>Kunde 27 L</txtName1><txtCustomerNumber>K27-L1</txtCustomerNumber><txtCustomerGroup>Industrie</txtCustomerGroup>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oEdit), oClientInfo.oErrors.sErrText());
        lLogID = DataMethods.glGetDBValue(oClientInfo, "LogID", "tsChangeLog", sLog + " AND ChangeType=1");
        Assert.Equal("Handel", DataMethods.gsGetDBValue(oClientInfo, "ValueOld", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerGroup'"));
        Assert.Equal("Industrie", DataMethods.gsGetDBValue(oClientInfo, "ValueNew", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='CustomerGroup'"));
        DataMethods2.glDBDelete(oClientInfo, "tsChangeLogTables", "EntityID=1100");
    }

    // The other roles' dialogs (095 Prospects, Representatives, Partners, CompetitorsMain,
    // Employees): the address and the role's row with its number; a role without a name is
    // refused by the address save, a prospect without a number by its own check.
    [Fact]
    public void RoleDialogsSaveAddressAndRoleRow()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdProspects", "tdRepresentatives", "tdPartners", "tdCompetitors", "tdEmployees", "tdResources");
        var oRoles = new[] {
            new[] { "BaseProspects", "base/addresses/tableprospects.xml", "tdProspects", "ProspectID", "ProspectNumber" },
            new[] { "BaseRepresentatives", "base/addresses/tablerepresentatives.xml", "tdRepresentatives", "RepresentativeID", "RepresentativeNumber" },
            new[] { "BasePartners", "crm/partner/partner/tablePartners.xml", "tdPartners", "PartnerID", "PartnerNumber" },
            new[] { "BaseCompetitors", "base/addresses/tableCompetitors.xml", "tdCompetitors", "CompetitorID", "CompetitorNumber" },
            new[] { "BaseEmployees", "base/addresses/tableEmployees.xml", "tdEmployees", "EmployeeID", "EmployeeNumber" } };
        string sApp = gsAppPath();
        foreach (string[] oRole in oRoles)
        {
            string sFile = Path.Combine(sApp, "ie50", oRole[1]);
            Directory.CreateDirectory(Path.GetDirectoryName(sFile));
            File.WriteAllText(sFile, "<Table><" + oRole[4] + "><DBTYPE>0</DBTYPE></" + oRole[4] + "></Table>");
            DataMethods2.glDBDelete(oClientInfo, oRole[2], oRole[4] + " LIKE 'R27-%'");
            foreach (string sNo in new[] { "1", "2" })
            {
                var oSave = goSave(oRole[0], "", "", "<txtName1>" + oRole[0] + " 27 " + sNo + "</txtName1><txt" + oRole[4] + ">R27-" + sNo + "</txt" + oRole[4] + ">");
                Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oRole[0] + ": " + oClientInfo.oErrors.sErrText());
                Assert.Equal(oSave.sNewParentID, DataMethods.gsGetDBValue(oClientInfo, "AddressID", oRole[2], oRole[4] + "='R27-" + sNo + "'"));
                Assert.Equal(oRole[0] + " 27 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses", "AddressID=" + oSave.sNewParentID));
            }
            oClientInfo.oErrors.bClear();
            Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave(oRole[0], "", "", "<txt" + oRole[4] + ">R27-3</txt" + oRole[4] + ">")), oRole[0]);
            Assert.Contains("Missing;Name1", oClientInfo.oErrors.sErrText());
            oClientInfo.oErrors.bClear();
        }
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("BaseProspects", "", "", "<txtName1>Ohne Nummer 27</txtName1>")));
        Assert.Contains("Interessentennummer", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
    }

    // 095 Contacts, the contacts page of a customer: new rows become contacts of the customer's
    // address; a kept row without its matchcode is refused.
    [Fact]
    public void ContactsPageSavesTheContactsOfTheCustomersAddress()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdContacts");
        File.WriteAllText(Path.Combine(gsAppPath(), "ie50", "base", "addresses", "tablecontactsAddr.xml"),
            "<Table><ContactMatchcode><DBTYPE>0</DBTYPE></ContactMatchcode><ContactDepartment><DBTYPE>0</DBTYPE></ContactDepartment><EMail><DBTYPE>0</DBTYPE></EMail></Table>");
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID=12212");
        var oSave = new BaseUpdateInfo { sEditName = "BaseCustomers", lPageIndex = 2, sAppPath = gsAppPath(), sRecordID = "12212", sXmlOrigValues = "<DlgParams/>",
            sXmlNewValues = "<DlgParams><ContactMatchcode_R0>Schmidt, Anna</ContactMatchcode_R0><ContactDepartment_R0>Einkauf</ContactDepartment_R0>" +
                "<ContactMatchcode_R1>Schmidt, Ben</ContactMatchcode_R1><EMail_R1>ben@example.org</EMail_R1></DlgParams>" };
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oClientInfo.oErrors.sErrText());
        Assert.Equal("Einkauf", DataMethods.gsGetDBValue(oClientInfo, "Department", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Anna'"));
        Assert.Equal("ben@example.org", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Ben'"));

        string sContactID = DataMethods.gsGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=12212 AND Matchcode='Schmidt, Anna'");
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sEditName = "BaseCustomers", lPageIndex = 2, sAppPath = gsAppPath(), sRecordID = "12212",
            sXmlOrigValues = "<DlgParams/>", sXmlNewValues = "<DlgParams><ContactID_R0>" + sContactID + "</ContactID_R0><ContactMatchcode_R0></ContactMatchcode_R0></DlgParams>" }));
        Assert.Contains("Matchcode", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID=12212");
    }

    // 097 WebShopCustomers, the customer dialog's web shop page: a ticked customer becomes a
    // customer of the shop with his e-mail (which its template requires), an unticked one is
    // taken out again.
    [Fact]
    public void WebShopPageMakesCustomersShopCustomersAndTakesThemOut()
    {
        var oClientInfo = goSession();
        string sFile = Path.Combine(gsAppPath(), "ie50", "base", "Webshop", "WebShopCustomers", "tableWebShopCustomers.xml");
        Directory.CreateDirectory(Path.GetDirectoryName(sFile));
        File.WriteAllText(sFile, "<Table><WebShopEMail><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></WebShopEMail></Table>");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID IN (12211, 12212, 12213)");
        BaseUpdateInfo Page(string sCustomer, string sOrig, string sValues) => new BaseUpdateInfo { sEditName = "BaseCustomers", lPageIndex = 1, sAppPath = gsAppPath(),
            sRecordID = sCustomer, sXmlOrigValues = "<DlgParams>" + sOrig + "</DlgParams>", sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
        foreach (string sCustomer in new[] { "12211", "12212" })
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, Page(sCustomer, "<chkWebShopCustomerID>0</chkWebShopCustomerID>",
                "<chkWebShopCustomerID>-1</chkWebShopCustomerID><txtWebShopEMail>k" + sCustomer + "@example.org</txtWebShopEMail>")), oClientInfo.oErrors.sErrText());
        Assert.Equal("k12212@example.org", DataMethods.gsGetDBValue(oClientInfo, "WebShopEMail", "tdWebShopCustomers", "CustomerID=12212 AND WebShopID=1"));
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("12211", "<chkWebShopCustomerID>-1</chkWebShopCustomerID>", "<chkWebShopCustomerID>0</chkWebShopCustomerID>")));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdWebShopCustomers", "CustomerID=12211"));
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("12213", "<chkWebShopCustomerID>0</chkWebShopCustomerID>", "<chkWebShopCustomerID>-1</chkWebShopCustomerID>")));
        Assert.Contains("Missing;WebShopEMail", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopCustomers", "CustomerID IN (12211, 12212, 12213)");
    }
}

// The IDs that the saves of issue 27's tests draw (RecordID) come from 2750000 on, apart from the
// fixed IDs of the other tests.
static class Issue27IDs
{
    internal static void mFromOwnRange(ClientInfo oClientInfo, params string[] sTables)
    {
        foreach (string sTable in sTables)
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsRecordIDs (TableName, MaxRecordID) VALUES ('" + sTable + "', 2750000) " +
                "ON CONFLICT (TableName) DO UPDATE SET MaxRecordID = GREATEST(tsRecordIDs.MaxRecordID, 2750000)");
    }
}
