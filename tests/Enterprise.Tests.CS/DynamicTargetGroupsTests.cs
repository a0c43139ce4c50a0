/*
 * Seeds two addresses with payment conditions, representatives, marketing groups and sales
 * contacts, then runs one dynamic group at a time for target group 3700001 and reads which of the
 * two addresses land in its filter table. masMembers replaces the group's single dynamic row
 * before each run. mRemove clears every row the test writes, both before the seeding and in the
 * finally block, so a failed run leaves nothing for the next one. After confirming that the CRM4
 * edition check fails, every group, and a name without a row, must select neither address.
 */
using static TestSession;
using dorrador.BusinessTasks.CRM.Marketing;
using dorrador.Sys.Data;
using Xunit;

// 104 dynamic target groups by their tsDynamicTargetGroups rows: each group's query from its
// settings runs (the distance through the stand-in's geography::Point) on two addresses of this
// test (3700001 near Hamburg, 3700002 in Munich) that fit them; the base selection of every target
// group needs licence edition CRM4 (TargetsAssignments), which the seeded database lacks, so each
// selects nobody; a group name without a row is skipped.
public class DynamicTargetGroupsTests
{
    /// <summary>
    /// Shared by the helpers and the seed rows; the addresses and their related records use the IDs
    /// 3700001 and 3700002 instead.
    /// </summary>
    const int TargetGroupID = 3700001;

    /// <summary>
    /// Stores sGroup with its XML settings as the target group's only dynamic row, runs the dynamic
    /// groups and returns the IDs of the two test addresses found in tdMarketingTargetGroupFilter,
    /// in AddressID order. Addresses outside 3700001 to 3700002 are left out, so other data in the
    /// filter table cannot affect the result.
    /// </summary>
    static string[] masMembers(ClientInfo oClientInfo, string sGroup, string sParams)
    {
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdMarketingTargetGroupsDynamic WHERE TargetGroupID=" + TargetGroupID);
        // Name and settings go in as the parameters @Group and @Params, so their text needs no
        // quoting inside the SQL.
        var oParams = new QueryParams("Group", sGroup);
        oParams.AddParamString("Params", sParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMarketingTargetGroupsDynamic (TargetGroupID, DynamicGroupName, Params) VALUES (" + TargetGroupID + ", @Group, @Params)", oParams);
        // The run has to report success even when it selects nobody.
        Assert.True(TargetsAssignments.gbRunDynamicTargetGroups(oClientInfo, TargetGroupID));
        var rs = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID", "tdMarketingTargetGroupFilter", "TargetGroupID=" + TargetGroupID + " AND AddressID BETWEEN 3700001 AND 3700002", "", "AddressID");
        var asIDs = new System.Collections.Generic.List<string>();
        for (; !rs.EOF; rs.MoveNext()) asIDs.Add(rs["AddressID"].sValue);
        return asIDs.ToArray();
    }

    /// <summary>
    /// Rows that point at others go first: filter and dynamic rows before their target group, and
    /// members, contacts and customers before the addresses, payment conditions and representatives
    /// they name.
    /// </summary>
    static void mRemove(ClientInfo oClientInfo)
    {
        foreach (string s in new[] { "DELETE FROM tdMarketingTargetGroupFilter WHERE TargetGroupID=" + TargetGroupID,
            "DELETE FROM tdMarketingTargetGroupsDynamic WHERE TargetGroupID=" + TargetGroupID, "DELETE FROM tdMarketingTargetGroups WHERE TargetGroupID=" + TargetGroupID,
            "DELETE FROM tdMarketingGroupMembers WHERE AddressID BETWEEN 3700001 AND 3700002", "DELETE FROM tdSalesContacts WHERE ContactID BETWEEN 3700001 AND 3700002",
            "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 3700001 AND 3700002", "DELETE FROM tdRepresentatives WHERE RepresentativeID BETWEEN 3700001 AND 3700002",
            "DELETE FROM tdPaymentConditions WHERE ConditionID BETWEEN 3700001 AND 3700002", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 3700001 AND 3700002" })
            DataMethods2.glDBExecute(oClientInfo, s);
    }

    [Fact]
    public void DynamicGroupsRunFromTheirRowsAndStopAtTheMissingCRMEdition()
    {
        var oClientInfo = goSession();
        mRemove(oClientInfo);
        try
        {
            // The data is chosen to match the settings tried below. Address 3700001 lies about 7
            // km from the GeodataDistance point, has a contact of type 37 dated after 01.01.2026
            // and belongs to MG37A. Address 3700002 lies in Munich, has its contact in 2025 and
            // belongs to both MG37A and MG37B. The customers cross their payment conditions and
            // representatives, so customer 3700001 has representative 3700002.
            foreach (string s in new[] {
                "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, MapLat, MapLng) VALUES (3700001, 'Nord 37', 'Nord GmbH', 53.6, 10.05), (3700002, 'Sued 37', 'Sued AG', 48.14, 11.58)",
                "INSERT INTO tdPaymentConditions (ConditionID) VALUES (3700001), (3700002)",
                "INSERT INTO tdRepresentatives (RepresentativeID) VALUES (3700001), (3700002)",
                "INSERT INTO tdCustomers (CustomerID, AddressID, PaymentConditions, Representative) VALUES (3700001, 3700001, 3700001, 3700002), (3700002, 3700002, 3700002, 3700001)",
                "INSERT INTO tdMarketingGroupMembers (AddressID, MarketingGroup) VALUES (3700001, 'MG37A'), (3700002, 'MG37A'), (3700002, 'MG37B')",
                "INSERT INTO tdSalesContacts (ContactID, AddressID, ContactDate, ContactType) VALUES (3700001, 3700001, '2026-03-02', 37), (3700002, 3700002, '2025-03-02', 37)",
                "INSERT INTO tdMarketingTargetGroups (TargetGroupID, TargetGroupDesc) VALUES (" + TargetGroupID + ", 'Zielgruppe 37')" })
                DataMethods2.glDBExecute(oClientInfo, s);

            // Checked first, so the empty results below are known to come from a database without
            // CRM4.
            Assert.False(dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "CRM4"));
            // Each pair holds a dynamic group name and its XML settings; the sales groups name
            // product 9471, which none of the rows seeded here refer to.
            foreach (string[] asGroup in new[] {
                new[] { "PaymentCondition", "<Values><PaymentCondition>3700001;3700002</PaymentCondition></Values>" },
                new[] { "Representative", "<Values><Representative>3700002</Representative></Values>" },
                new[] { "MarketingGroups", "<Values><GroupsAnd>-1</GroupsAnd><MarketingGroups>MG37A;MG37B</MarketingGroups><MarketingGroupsNo>MG37C</MarketingGroupsNo></Values>" },
                new[] { "SalesContacts", "<Values><ContactDateFrom>01.01.2026</ContactDateFrom><ContactType>37</ContactType><ContactTypeNo>38</ContactTypeNo></Values>" },
                new[] { "GeodataDistance", "<Values><MapLat>53.55</MapLat><MapLng>9.99</MapLng><Distance>20</Distance></Values>" },
                new[] { "SalesProducts", "<Values><ProductsData>9471</ProductsData><SalesOrderType>4</SalesOrderType><PeriodFrom>2026001</PeriodFrom><PeriodTo>2026012</PeriodTo></Values>" },
                new[] { "SalesSerialNumbers", "<Values><ProductID>9471</ProductID><SerialNumberFrom>A</SerialNumberFrom><SerialNumberTo>Z</SerialNumberTo></Values>" },
                new[] { "SalesContracts", "<Values><ContractType>1</ContractType><ContractActive>-1</ContractActive></Values>" },
                new[] { "SalesCharges", "<Values><ProductID>9471</ProductID><Charges>1;2</Charges></Values>" } })
                Assert.Empty(masMembers(oClientInfo, asGroup[0], asGroup[1]));

            // A dynamic group without its row is skipped.
            Assert.Empty(masMembers(oClientInfo, "Zielgruppe37X", "<Values/>"));
        }
        finally
        {
            // Runs even when an assertion fails, so the next run starts from the same state as the
            // opening mRemove.
            mRemove(oClientInfo);
        }
    }
}
