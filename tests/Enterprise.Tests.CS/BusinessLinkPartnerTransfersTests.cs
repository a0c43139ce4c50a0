/*
 * Runs the partner transfer methods end to end over HTTP and then checks the database rows they
 * leave. Every test first calls goPartner, which reserves ID ranges, runs mClean against leftovers
 * and seeds the partner's address, partner row, password row and one access grant per method.
 * Posts go through msCall to BusinessLinkEntryTests.gsCall as caller "P-4391" of type 140 with the
 * session ClientID, so the posted password "geheim31" matches the seeded row. Six of the seven
 * tests post the same payload twice to show that the second call finds and updates rather than
 * doubles, and five end with a bare "<DlgParams>", whose error text is matched by prefix. xUnit
 * calls Dispose after each test, which runs mClean again.
 */
using static TestSession;
using System.Linq;
using dorrador.Sys.Data;
using Xunit;

// 010's partner transfers, each posted as a partner's call to web/BusinessLink.aspx in the
// seeded session and run from its BusinessLink2 row with the table definitions web/ie50 ships:
// the partner's IDs kept on our records, a second call with the same IDs finding them again, and
// unreadable parameters refused. Partner P-4391 (4391001); every address of the tests has "4391" in
// its name.
public class BusinessLinkPartnerTransfersTests : IClassFixture<AspSystemTests.WebApp>, System.IDisposable
{
    /// <summary>
    /// The web application fixture. Through IClassFixture, one instance is shared by every test of
    /// the class, and each msCall posts to it.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public BusinessLinkPartnerTransfersTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// This subquery selects addresses by name, not by ID. Handlers create addresses whose IDs the
    /// tests only learn afterwards, and every address the tests or payloads create carries "4391"
    /// in Name1, so both the cleanup and the count assertions can reach them this way.
    /// </summary>
    const string Addresses = "(SELECT AddressID FROM tdAddresses WHERE Name1 LIKE '%4391%')";

    /// <summary>
    /// Builds the state each test starts from and returns the session ClientInfo that the
    /// assertions read through.
    /// </summary>
    static ClientInfo goPartner()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAddresses", "tdContacts", "tdLeads", "tdCustomers", "tdProspects", "tdSalesOpportunities", "tdCompetitors",
            "tdLeadCompetitors", "tdLeadTransfers", "tdSalesOrderContracts", "tdSalesOrders", "tdBankData", "tdHosting", "tdSalesContacts", "tdLeadStates", "tdLeadSources",
            "tdSalesOpportunityRatings", "tdSalesContactTypes", "tdSalesContactTopics", "tdSalesContactResults", "tdPriceLists", "tdPaymentConditions",
            "tdSalesOrderContractCancel", "tdSalesOrderContractOrders");
        // The cleanup runs before seeding as well, so that rows left by an interrupted earlier run
        // neither collide with the fixed ID 4391001 nor inflate the counts.
        mClean(oClientInfo);
        // The partner's own address is also named with "4391", so it falls under Addresses and is
        // counted: it is one of the three addresses expected after the lead transfer.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, PostalCode) VALUES (4391001, 'A4391', 'Partner 4391', '43900')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPartners (PartnerID, AddressID, PartnerNumber) VALUES (4391001, 4391001, 'P-4391')");
        // Its access, with grants of its own for the methods.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OwnPermissions) VALUES (4391001, 140, 'geheim31', -1, -1)");
        // Each of the five methods the tests post gets its own row, with PermissionName '*' and
        // both Accept and Process set to -1.
        foreach (string sMethod in new[] { "TransferLeads", "TransferProspects", "TransferContracts", "UpdateHosting", "TransferUserData" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process) VALUES (4391001, 140, '" + sMethod + "', '*', -1, -1)");
        // The same ClientInfo is then used for the reads, because msCall itself returns only the
        // response text.
        return oClientInfo;
    }

    // The records of the tests' partner and addresses, removed before and after each test.
    public void Dispose() => mClean(goSession());

    /// <summary>
    /// The deletes run in a fixed order: rows found through Addresses or through tdCustomers and
    /// tdLeads (competitor links, bank data, contracts) come before the rows they are found
    /// through. tdAddresses goes near the end, because every earlier delete that uses the Addresses
    /// subquery needs those addresses to still exist.
    /// </summary>
    static void mClean(ClientInfo oClientInfo)
    {
        foreach (string s in new[] { "tdLeadCompetitors WHERE LeadID IN (SELECT LeadID FROM tdLeads WHERE AddressID IN " + Addresses + ")",
            "tdCompetitors WHERE AddressID IN " + Addresses, "tdSalesOpportunities WHERE OpportunityDesc LIKE '%4391%'", "tdLeads WHERE AddressID IN " + Addresses,
            "tdContacts WHERE AddressID IN " + Addresses, "tdProspects WHERE AddressID IN " + Addresses,
            "tdBankData WHERE CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE AddressID IN " + Addresses + ")",
            "tdSalesOrderContracts WHERE CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE AddressID IN " + Addresses + ")",
            "tdCustomers WHERE AddressID IN " + Addresses, "tdLeadBusinessLinks WHERE InternalPartnerID=4391001", "tdDeliveryAddresses WHERE AddressID=4391001",
            "tdHostingUserEditions WHERE UserInitials IN (SELECT UserInitials FROM tdHostingUsers WHERE UserName LIKE 'u4391%')",
            "tdHostingUsers WHERE UserName LIKE 'u4391%'", "tdHosting WHERE Name1 LIKE '%4391%'", "tdAddresses WHERE Name1 LIKE '%4391%'", "tdPartners WHERE PartnerID=4391001",
            "tdBusinessLinkAccess WHERE RecordID=4391001", "tdBusinessLinkPasswords WHERE RecordID=4391001" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
    }

    /// <summary>
    /// Every call in this class uses the same caller number, caller type and session, so only the
    /// method and the parameter XML vary.
    /// </summary>
    string msCall(string sMethod, string sParams) => BusinessLinkEntryTests.gsCall(moApp, sMethod, "P-4391", 140, sParams);

    /// <summary>
    /// Returns the COUNT(*) of rows in sTable that match sWhere. The duplicate checks compare it
    /// against 1 after repeated calls.
    /// </summary>
    static int mlCount(ClientInfo oClientInfo, string sTable, string sWhere) => DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", sTable, sWhere);

    // The partner's link record: its address and lead, its ID of itself in its system.
    static string msLink(int lAddress, int lLead) => "<RecordLeadBusinessLinks><RECORD><InternalAddressID>" + lAddress + "</InternalAddressID><InternalLeadID>" + lLead +
        "</InternalLeadID><InternalOpportunityID>" + (lLead + 100) + "</InternalOpportunityID><InternalPartnerID>77</InternalPartnerID><ExternalAddressID>0</ExternalAddressID>" +
        "<ExternalLeadID>0</ExternalLeadID><ExternalOpportunityID>0</ExternalOpportunityID><ExternalPartnerID>0</ExternalPartnerID></RECORD></RecordLeadBusinessLinks>";

    static string msContacts(int lContact, string sFirst, string sLast) => "<RecordContacts><C" + lContact + "><RECORD><ContactID>" + lContact + "</ContactID><Matchcode>" + sLast +
        "</Matchcode><FirstName>" + sFirst + "</FirstName><LastName>" + sLast + "</LastName><EMail>" + sFirst + "@4391.example</EMail><ContactGroup/><ContactTitle/><Position/>" +
        "<Department/><Profession/><AddrTitle/><MainContact>-1</MainContact></RECORD></C" + lContact + "></RecordContacts>";

    // A lead with its address, contact, opportunity (rated, in a phase) and a competitor.
    [Fact]
    public void TransferLeadsStoresTheLeadWithItsAddressContactOpportunityAndCompetitor()
    {
        var oClientInfo = goPartner();
        // Only LeadDesc varies between the two calls, so the second call carries the same partner
        // IDs (address 439501, lead 439601, contact 439801, competitor 77). msLink(439501, 439601)
        // sets InternalOpportunityID to 439701, which equals the OpportunityID in the lead record.
        string sLead(string sDesc) => "<DlgParams><RecordAddress><RECORD><AddressID>439501</AddressID><Name1>Alpha 4391 GmbH</Name1><PostalCode>43911</PostalCode>" +
            "<City>Berlin</City><MarketingAttribute/><AddressGroup/><AdressSource/></RECORD></RecordAddress>" + msLink(439501, 439601) +
            "<RecordLead><RECORD><LeadID>439601</LeadID><LeadDesc>" + sDesc + "</LeadDesc><FirstContactDate>01.04.2026</FirstContactDate><OpportunityID>439701</OpportunityID></RECORD></RecordLead>" +
            "<RecordLeadSource><RECORD><SourceDesc>Messe</SourceDesc></RECORD></RecordLeadSource><RecordLeadState><RECORD><StateDesc>Offen</StateDesc></RECORD></RecordLeadState>" +
            msContacts(439801, "Anna", "Alt") + "<RecordSalesOpportunity><RECORD><OpportunityDesc>Lizenzen 4391</OpportunityDesc><OrderSum>12000</OrderSum>" +
            "<RatingDesc>Heiss</RatingDesc><RatingValue>80</RatingValue></RECORD></RecordSalesOpportunity><RecordSalesOpportunityAddress><RECORD><AddressID>439501</AddressID>" +
            "<Name1>Alpha 4391 GmbH</Name1><PostalCode>43911</PostalCode></RECORD></RecordSalesOpportunityAddress><RecordSalesOpportunitySalesPhase><RECORD><PhaseDesc/></RECORD>" +
            "</RecordSalesOpportunitySalesPhase><RecordLeadCompetitors><RECORD77><RECORD><CompetitorID>77</CompetitorID><AddressID>439502</AddressID><MatchcodeAdd>Wettbewerb</MatchcodeAdd>" +
            "<MemoText>billiger</MemoText></RECORD><RecordLeadCompetitorsAddress><RECORD><AddressID>439502</AddressID><Name1>Konkurrenz 4391 AG</Name1><PostalCode>43912</PostalCode>" +
            "</RECORD></RecordLeadCompetitorsAddress></RECORD77></RecordLeadCompetitors></DlgParams>";

        Assert.Equal("OK", msCall("TransferLeads", sLead("ERP 4391")));
        // The partner's InternalAddressID 439501 and InternalLeadID 439601 are stored here as
        // ExternalAddressID and ExternalLeadID. The row's InternalAddressID is the address created
        // on this side, and all following reads use it.
        int lAddressID = DataMethods.glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=439501 AND ExternalLeadID=439601 AND InternalPartnerID=4391001");
        // The lead keeps the partner's lead ID as LeadERPID and the partner's ID 4391001 as its
        // sender.
        int lLeadID = DataMethods.glGetDBValue(oClientInfo, "LeadID", "tdLeads", "AddressID=" + lAddressID + " AND LeadERPID=439601 AND SenderPartnerID=4391001");
        Assert.Equal("Alpha 4391 GmbH", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdAddresses", "AddressID=" + lAddressID + " AND AddressERPID=439501"));
        Assert.Equal("Anna@4391.example", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "AddressID=" + lAddressID + " AND ContactERPID=439801"));
        // The opportunity is reached through the stored lead's OpportunityID, not through the
        // partner's 439701.
        int lOpportunityID = DataMethods.glGetDBValue(oClientInfo, "OpportunityID", "tdLeads", "LeadID=" + lLeadID);
        Assert.Equal(12000m, DataMethods.gcGetDBValue(oClientInfo, "OrderSum", "tdSalesOpportunities", "OpportunityID=" + lOpportunityID + " AND AddressID=" + lAddressID));
        // The competitor from the RECORD77 block is matched by CompetitorERPID 77, and its memo is
        // read from the lead-to-competitor row.
        Assert.Equal("billiger", DataMethods.gsGetDBValue(oClientInfo, "lc.MemoText", "tdLeadCompetitors lc JOIN tdCompetitors c ON c.CompetitorID=lc.CompetitorID",
            "lc.LeadID=" + lLeadID + " AND c.CompetitorERPID=77"));
        // The partner's own address 4391001 gets exactly one delivery-address row pointing at the
        // new address.
        Assert.Equal(1, mlCount(oClientInfo, "tdDeliveryAddresses", "AddressID=4391001 AND DeliveryAddressID=" + lAddressID + " AND LinkType=2"));

        // The same lead again: updated, nothing doubled.
        Assert.Equal("OK", msCall("TransferLeads", sLead("ERP 4391 Phase 2")));
        Assert.Equal("ERP 4391 Phase 2", DataMethods.gsGetDBValue(oClientInfo, "LeadDesc", "tdLeads", "LeadID=" + lLeadID));
        // The count is 3: "Partner 4391", "Alpha 4391 GmbH" and the competitor's "Konkurrenz 4391
        // AG". The second call therefore added no address.
        Assert.Equal(3, mlCount(oClientInfo, "tdAddresses", "Name1 LIKE '%4391%'"));
        Assert.Equal(1, mlCount(oClientInfo, "tdLeads", "AddressID IN " + Addresses));
        Assert.Equal(1, mlCount(oClientInfo, "tdContacts", "AddressID IN " + Addresses));
        Assert.Equal(1, mlCount(oClientInfo, "tdLeadCompetitors", "LeadID=" + lLeadID));
        Assert.Equal(1, mlCount(oClientInfo, "tdDeliveryAddresses", "AddressID=4391001"));

        // The expected text is the handler's own message with the parameter error appended
        // directly, with no separator.
        Assert.StartsWith("Fehler beim Weiterleiten des Leads.Error - Fehler bei der Parameterübergabe", msCall("TransferLeads", "<DlgParams>"));
    }

    // A prospect at an address we have (found by the duplicate check): prospect, lead, link, contact.
    [Fact]
    public void TransferProspectsStoresTheProspectAtTheAddressFoundAndLinksIt()
    {
        var oClientInfo = goPartner();
        // This address has the same Name1 and PostalCode as the payload's RecordAddress, so the
        // expected rows all sit at 4391002 rather than at a new address.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, PostalCode) VALUES (4391002, 'A43912', 'Gamma 4391 KG', '43921')");
        string sProspect = "<DlgParams><RecordAddress><RECORD><AddressID>439521</AddressID><Name1>Gamma 4391 KG</Name1><PostalCode>43921</PostalCode></RECORD></RecordAddress>" +
            "<RecordProspect><RECORD><ProspectID>439921</ProspectID><AddressID>439521</AddressID><ProspectGroup>Software</ProspectGroup><ProspectSource>Internet</ProspectSource></RECORD></RecordProspect>" +
            "<RecordLead><RECORD><LeadID>439621</LeadID><LeadDesc>Cloud 4391</LeadDesc></RECORD></RecordLead>" + msLink(439521, 439621) + msContacts(439821, "Gerd", "Gross") + "</DlgParams>";

        // The same assertions run after each of the two calls. A count of 1 on the second pass
        // shows that the repeated payload found the rows from the first pass.
        for (int i = 0; i < 2; i++)
        {
            Assert.Equal("OK", msCall("TransferProspects", sProspect));
            Assert.Equal(1, mlCount(oClientInfo, "tdProspects", "AddressID=4391002 AND ProspectERPID=439921 AND ProspectSource='Internet'"));
            Assert.Equal(1, mlCount(oClientInfo, "tdLeads", "AddressID=4391002 AND LeadERPID=439621 AND LeadDesc='Cloud 4391'"));
            Assert.Equal(1, mlCount(oClientInfo, "tdLeadBusinessLinks", "InternalAddressID=4391002 AND ExternalAddressID=439521 AND ExternalLeadID=439621"));
            Assert.Equal(1, mlCount(oClientInfo, "tdContacts", "AddressID=4391002 AND ContactERPID=439821"));
        }
        Assert.StartsWith("Error - Fehler beim Import von Interessent", msCall("TransferProspects", "<DlgParams>"));
    }

    // A new contact at an address with several leads: each lead keeps its own transfer protocol.
    [Fact]
    public void TransferProspectsKeepsEachLeadsOwnProtocol()
    {
        var oClientInfo = goPartner();
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, PostalCode) VALUES (4391005, 'A43915', 'Zeta 4391 AG', '43951')");
        // The address already has two leads whose protocols start with different texts, 'erster'
        // and 'zweiter'.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLeads (LeadID, LeadNumber, AddressID, LeadTransferProtocoll) VALUES (4391901, 'L43911', 4391005, 'erster'), (4391902, 'L43912', 4391005, 'zweiter')");
        string sProspect = "<DlgParams><RecordAddress><RECORD><AddressID>439551</AddressID><Name1>Zeta 4391 AG</Name1><PostalCode>43951</PostalCode></RECORD></RecordAddress>" +
            "<RecordProspect><RECORD><ProspectID>439951</ProspectID><AddressID>439551</AddressID><ProspectGroup>Software</ProspectGroup><ProspectSource>Internet</ProspectSource></RECORD></RecordProspect>" +
            "<RecordLead><RECORD><LeadID>439651</LeadID><LeadDesc>Zeta 4391</LeadDesc></RECORD></RecordLead>" + msLink(439551, 439651) + msContacts(439851, "Zora", "Zeh") + "</DlgParams>";

        Assert.Equal("OK", msCall("TransferProspects", sProspect));
        // For "erster" the pattern is 'erster%Zeh ->'. The protocol must still start with its own
        // text and end with an entry for the new contact Zeh. If both leads got one lead's
        // protocol, one of the two counts would be 0.
        foreach (string s in new[] { "erster", "zweiter" })
            Assert.Equal(1, mlCount(oClientInfo, "tdLeads", "AddressID=4391005 AND LeadTransferProtocoll LIKE '" + s + "%Zeh ->'"));
    }

    // A contract for an address we have: customer, contract with the partner's IDs, its cancel rule
    // (under the column 142's cancel dates read), a sales order of the package's hosting products,
    // one lead (the second call finds it).
    [Fact]
    public void TransferContractsStoresCustomerContractAndItsSalesOrder()
    {
        var oClientInfo = goPartner();
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, PostalCode) VALUES (4391003, 'A43913', 'Delta 4391 OHG', '43931')");
        // This removes a cancel rule with the payload's description, so the rule read at the end
        // is the one this test's calls stored.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContractCancel WHERE CancelDesc='Quartal 4391'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHostingProducts WHERE PackageID=4391");
        // This maps package 4391 with UserCount 3 to product 1401. The payload's UserCount3 of 2
        // is expected to become a quantity of 2 for that product on the contract's order.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdHostingProducts (PackageID, UserCount, ProductID) VALUES (4391, 3, 1401)");
        string sContract = "<DlgParams><RecordLead><RECORD><LeadID>439631</LeadID></RECORD></RecordLead>" + msLink(439531, 439631) +
            "<RecordAddress><RECORD><AddressID>439531</AddressID><Name1>Delta 4391 OHG</Name1><PostalCode>43931</PostalCode></RECORD></RecordAddress>" + msContacts(439831, "Doris", "Dorn") +
            "<RecordSalesContracts><RECORD><ContractID>439031</ContractID><AddressID>439531</AddressID><CustomerID>439331</CustomerID><ContractDesc>SaaS 4391</ContractDesc>" +
            "<ContractTypeName>SAAS4391</ContractTypeName><StartDate>01.06.2026</StartDate></RECORD></RecordSalesContracts><RecordSalesContractsCancel><RECORD>" +
            "<CancelDesc>Quartal 4391</CancelDesc><CancelType>1</CancelType><CancelIntervalls>3</CancelIntervalls><CancelRangeType>2</CancelRangeType></RECORD></RecordSalesContractsCancel>" +
            "<RecordCustomers><RECORD><CustomerID>439331</CustomerID><AddressID>439531</AddressID><CustomerGroup>SaaS</CustomerGroup><PriceListDesc>Preisliste 4391</PriceListDesc><ConditionDesc>netto 4391</ConditionDesc>" +
            "<CurrencyUnit>EUR</CurrencyUnit></RECORD></RecordCustomers><Package><RECORD><PackageID>4391</PackageID><UserCount1>0</UserCount1><UserCount3>2</UserCount3>" +
            "<UserCount5>0</UserCount5><UserCount10>0</UserCount10></RECORD></Package></DlgParams>";

        // Two identical calls must leave one customer, one contract, one contact and one lead at
        // 4391003.
        for (int i = 0; i < 2; i++)
        {
            Assert.Equal("OK", msCall("TransferContracts", sContract));
            // The customer is found by the partner's CustomerID 439331, which is stored as
            // CustomerERPID.
            int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=4391003 AND CustomerERPID=439331");
            Assert.Equal(1, mlCount(oClientInfo, "tdCustomers", "AddressID=4391003"));
            Assert.Equal(1, mlCount(oClientInfo, "tdSalesOrderContracts", "CustomerID=" + lCustomerID + " AND ContractERPID=439031 AND ContractTypeName='SAAS4391' AND ContractDesc='SaaS 4391'"));
            // The sales order is reached through the contract's OrderID, and its line for product
            // 1401 carries the quantity.
            int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderContracts", "CustomerID=" + lCustomerID);
            Assert.Equal(2m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" + lOrderID + " AND ProductID=1401"));
            Assert.Equal(1, mlCount(oClientInfo, "tdContacts", "AddressID=4391003 AND ContactERPID=439831"));
            Assert.Equal(1, mlCount(oClientInfo, "tdLeads", "AddressID=4391003 AND LeadERPID=439631 AND SenderPartnerID=4391001"));
        }
        // The payload's CancelRangeType of 2 is read back after both calls, from the rule matched
        // by its description.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "CancelRangeTyp", "tdSalesOrderContractCancel", "CancelDesc='Quartal 4391'"));
        Assert.StartsWith("Error - Fehler beim Import von Vertrag", msCall("TransferContracts", "<DlgParams>"));
    }

    // A hosted customer's changed address, bank and contact data, found through the partner's IDs.
    [Fact]
    public void UpdateHostingUpdatesAddressBankAndContactOfTheLinkedCustomer()
    {
        var oClientInfo = goPartner();
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, PostalCode) VALUES (4391004, 'A43914', 'Epsilon 4391', '43941')");
        // This link row ties our address 4391004 to the partner's address 439541 and lead 439641.
        // The payload's tdLeadBusinessLinks record names the same IDs as its internal ones, so the
        // update can locate the records from those IDs.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLeadBusinessLinks (InternalAddressID, ExternalAddressID, InternalLeadID, ExternalLeadID, InternalPartnerID, ExternalPartnerID) " +
            "VALUES (4391004, 439541, 0, 439641, 4391001, 4391001)");
        // The customer and contact carry the partner's IDs 439341 and 439841 as their ERP IDs,
        // matching the CustomerID and ContactID that the payload sends.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CustomerERPID) VALUES (4391004, 4391004, 'K43914', 439341)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdContacts (ContactID, AddressID, ContactERPID, FirstName) VALUES (4391004, 4391004, 439841, 'Emil')");
        // Each property is written as "Name;Value" and split on ';' into PropertyName and
        // PropertyValue, so no value may contain a semicolon. Only the street changes between the
        // calls. DatabaseDesc "Epsilon 4391 Cloud" is expected to become the address's Name1; it
        // keeps "4391", so mClean still finds the address.
        string sUpdate(string sStreet) => "<DlgParams><Method><MethodName>UpdateHostingInfo</MethodName></Method><tdAddresses><RECORD><AddressID>439541</AddressID></RECORD></tdAddresses>" +
            "<tdContacts><RECORD><ContactID>439841</ContactID></RECORD></tdContacts><tdLeads><RECORD><LeadID>439641</LeadID></RECORD></tdLeads>" +
            "<tdLeadBusinessLinks><RECORD><InternalAddressID>439541</InternalAddressID><InternalLeadID>439641</InternalLeadID><InternalPartnerID>4391001</InternalPartnerID></RECORD></tdLeadBusinessLinks>" +
            "<tdCustomers><RECORD><CustomerID>439341</CustomerID></RECORD></tdCustomers><PackageData><PackageID>2</PackageID><UserCount1>1</UserCount1><UserCount3>0</UserCount3><UserCount5>0</UserCount5><UserCount10>0</UserCount10></PackageData><tdGeneralProperties><RECORDSET>" +
            string.Concat(new[] { "DatabaseDesc;Epsilon 4391 Cloud", "Street;" + sStreet, "PostalCode;43942", "City;Erfurt", "Country;DE", "EMail;cloud@4391.example", "Bank;Bank 4391",
                "BankNumber;43910000", "BankAccountNumber;4391", "BankAccountOwner;Epsilon", "ContactAddrTitle;Herr", "ContactFirstName;Emil", "ContactLastName;Engel",
                "ContactPhoneNr;0361 4391", "ContactMobilePhone;0170 4391", "ContactEMail;emil@4391.example" }
                .Select(s => "<RECORD><PropertyName>" + s.Split(';')[0] + "</PropertyName><PropertyValue>" + s.Split(';')[1] + "</PropertyValue></RECORD>")) +
            "</RECORDSET></tdGeneralProperties></DlgParams>";

        Assert.Equal("OK", msCall("UpdateHosting", sUpdate("Anger 1")));
        // Name, street and city all come from the property list, not from the tdAddresses record,
        // which carries only the partner's AddressID.
        Assert.Equal(1, mlCount(oClientInfo, "tdAddresses", "AddressID=4391004 AND Name1='Epsilon 4391 Cloud' AND Street='Anger 1' AND City='Erfurt'"));
        Assert.Equal(1, mlCount(oClientInfo, "tdContacts", "ContactID=4391004 AND LastName='Engel' AND EMail='emil@4391.example'"));
        Assert.Equal(1, mlCount(oClientInfo, "tdBankData", "CustomerID=4391004 AND Bank='Bank 4391' AND BankAccountNumber='4391'"));

        Assert.Equal("OK", msCall("UpdateHosting", sUpdate("Anger 2")));
        Assert.Equal("Anger 2", DataMethods.gsGetDBValue(oClientInfo, "Street", "tdAddresses", "AddressID=4391004"));
        // After the second call the customer still has one bank row, so the bank data was updated
        // in place rather than added again.
        Assert.Equal(1, mlCount(oClientInfo, "tdBankData", "CustomerID=4391004"));
        Assert.StartsWith("Fehler beim Aktualisieren Hosting.Error - Fehler bei der Parameterübergabe", msCall("UpdateHosting", "<DlgParams>"));
    }

    // A hosted database's user: the user with initials of its own, the edition, the hosting; the same
    // user again takes the next free name and initials.
    [Fact]
    public void TransferUserDataStoresUserEditionAndHosting()
    {
        var oClientInfo = goPartner();
        // UserInitials is empty both in the user record and in the edition record, so the handler
        // must assign the initials and use them for the edition row as well.
        string sUser = "<DlgParams><tsUsers><RECORD><UserName>u4391x1</UserName><UserName1>Xaver</UserName1><UserName2>Yilmaz</UserName2><UserInitials/>" +
            "<UserEMail>x@4391.example</UserEMail></RECORD></tsUsers><tsUserEditions><RECORD><UserInitials/><UserType>1</UserType><Edition>P</Edition></RECORD></tsUserEditions>" +
            "<tdHosting><RECORD><Name1>Hosting 4391</Name1><UserName>u4391x1</UserName><PackageID>2</PackageID></RECORD></tdHosting></DlgParams>";
        // Deleting every user and edition whose initials start with XY makes the first call's
        // initials XY001, whatever earlier runs left behind.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHostingUserEditions WHERE UserInitials LIKE 'XY%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHostingUsers WHERE UserInitials LIKE 'XY%'");

        Assert.Equal("OK", msCall("TransferUserData", sUser));
        // The first call keeps the posted name u4391x1 and assigns the initials XY001.
        Assert.Equal("XY001", DataMethods.gsGetDBValue(oClientInfo, "UserInitials", "tdHostingUsers", "UserName='u4391x1' AND UserName2='Yilmaz'"));
        Assert.Equal("P", DataMethods.gsGetDBValue(oClientInfo, "Edition", "tdHostingUserEditions", "UserInitials='XY001'"));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "PackageID", "tdHosting", "Name1='Hosting 4391' AND UserName='u4391x1'"));

        Assert.Equal("OK", msCall("TransferUserData", sUser));
        // The identical second call cannot reuse u4391x1. Its trailing 1 becomes 2, giving
        // u4391x2, and the initials advance to XY002.
        Assert.Equal("XY002", DataMethods.gsGetDBValue(oClientInfo, "UserInitials", "tdHostingUsers", "UserName='u4391x2'"));
        Assert.StartsWith("Fehler beim Weiterleiten der Benutzerdaten.Error - Fehler bei der Parameterübergabe", msCall("TransferUserData", "<DlgParams>"));
    }

    // A taken user name that does not end in a digit gets "1" appended, so the same user again is a second user.
    [Fact]
    public void TransferUserDataNumbersATakenNameWithoutDigit()
    {
        // The name u4391y ends in a letter, unlike u4391x1, so a second user cannot be named by
        // raising a trailing number.
        var oClientInfo = goPartner();
        string sUser = "<DlgParams><tsUsers><RECORD><UserName>u4391y</UserName><UserName1>Xaver</UserName1><UserName2>Yilmaz</UserName2><UserInitials/>" +
            "<UserEMail>y@4391.example</UserEMail></RECORD></tsUsers><tsUserEditions><RECORD><UserInitials/><UserType>1</UserType><Edition>P</Edition></RECORD></tsUserEditions>" +
            "<tdHosting><RECORD><Name1>Hosting 4391</Name1><UserName>u4391y</UserName><PackageID>2</PackageID></RECORD></tdHosting></DlgParams>";
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHostingUserEditions WHERE UserInitials LIKE 'XY%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHostingUsers WHERE UserInitials LIKE 'XY%'");

        // Both calls succeed. The counts below show that the first call stored u4391y and the
        // second stored u4391y1, rather than reusing or overwriting the first user.
        Assert.Equal("OK", msCall("TransferUserData", sUser));
        Assert.Equal("OK", msCall("TransferUserData", sUser));
        Assert.Equal(1, mlCount(oClientInfo, "tdHostingUsers", "UserName='u4391y'"));
        Assert.Equal(1, mlCount(oClientInfo, "tdHostingUsers", "UserName='u4391y1'"));
    }
}
