/*
 * Posts dialog values through BaseEditPage.gsSave for three edit pages and checks what the
 * database holds afterwards: API connections, commission groups, and the competitor rows of a new
 * opportunity. msSave wraps the new values, and the original values when there are any, in
 * DlgParams blocks, so each test passes only bare field elements. Each test clears its own rows by
 * name pattern or ID before it starts and again in finally, so rows left by an aborted run cannot
 * change the counts it asserts.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// The dialog pages that stored nothing, posted to web/BaseEditMain.aspx with the table
// definitions web/ie50 ships: the API connections (General, then 093 APIUpdate's checks and hash),
// the commission groups (General, then 072 CommissionBase), and 105's competitor page of a new
// opportunity.
public class ApiCommissionCompetitorDialogTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The fixture's web application, which xUnit creates once for the class and hands to the
    /// constructor; every save goes through it.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public ApiCommissionCompetitorDialogTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Wraps sValues, and sOrig only when it is non-empty, in DlgParams, so msSave("X", "",
    /// "&lt;a&gt;1&lt;/a&gt;") posts "&lt;DlgParams&gt;&lt;a&gt;1&lt;/a&gt;&lt;/DlgParams&gt;" with
    /// an empty original; the tests pass an empty sRecordID when they expect a new ID back.
    /// </summary>
    string msSave(string sEdit, string sRecordID, string sValues, string sOrig = "")
    {
        return BaseEditPage.gsSave(moApp, sEdit, 0, sRecordID, sOrig == "" ? "" : "<DlgParams>" + sOrig + "</DlgParams>", "<DlgParams>" + sValues + "</DlgParams>");
    }

    /// <summary>
    /// The owner is always ADM, which the first test reads back from the Owner column.
    /// </summary>
    static string Connection(string sLogin, string sPassword) =>
        "<txtLoginname>" + sLogin + "</txtLoginname><txtPassword>" + sPassword + "</txtPassword><txtOwner>ADM</txtOwner>";

    // A new connection is stored with its password hashed as the API's login compares it; a login
    // another connection has is refused and stores nothing.
    [Fact]
    public void ApiConnectionIsStoredWithItsPasswordHashed()
    {
        var oClientInfo = goSession();
        // Clearing beforehand matters because a leftover api44-a row would make the first save
        // fail as a duplicate and upset the count of 2.
        DataMethods2.glDBDelete(oClientInfo, "tdAPIConnections", "LoginName LIKE 'api44-%'");
        try
        {
            // gsID takes the new record's ID from the save reply, so two successful saves must
            // give two different IDs.
            string sFirst = BaseEditPage.gsID(msSave("APIConnections", "", Connection("api44-a", "Xy9!kLm#42qa")));
            string sSecond = BaseEditPage.gsID(msSave("APIConnections", "", Connection("api44-b", "Qw7$rTz%88pl")));
            Assert.NotEqual(sFirst, sSecond);
            // The stored hash must match one computed from both the login and the password, so the
            // login is part of the hash input.
            Assert.Equal(UserPwd.gsGetPWDHash(oClientInfo, "api44-b", "Qw7$rTz%88pl"), DataMethods.gsGetDBValue(oClientInfo, "PasswordHash", "tdAPIConnections", "APIConnectionID=" + sSecond));
            // The plain Password column stays empty; only the hash is kept.
            Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "Password", "tdAPIConnections", "APIConnectionID=" + sFirst));
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdAPIConnections", "APIConnectionID=" + sFirst));

            // Reusing login api44-a with another password is refused; the count below staying at 2
            // shows that the refused save stored nothing.
            Assert.Contains("Loginname existiert bereits", msSave("APIConnections", "", Connection("api44-a", "Ab3$dEf%11gh")));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdAPIConnections", "LoginName LIKE 'api44-%'"));
        }
        finally { DataMethods2.glDBDelete(oClientInfo, "tdAPIConnections", "LoginName LIKE 'api44-%'"); }
    }

    // Two groups are stored under their names, one without a name is refused; a group whose factor
    // calculation changes recalculates its representatives' factors from the stored group.
    [Fact]
    public void CommissionGroupIsStoredAndItsFactorsRecalculated()
    {
        var oClientInfo = goSession();
        // Representatives and factors are deleted before their groups; the same script runs before
        // the test and in finally.
        string sClean = "DELETE FROM tdRepresentatives WHERE RepresentativeID=4444; DELETE FROM tdCommissionFactors WHERE CommissionGroup LIKE 'G44%'; DELETE FROM tdCommissionGroups WHERE CommissionGroupName LIKE 'G44%'";
        DataMethods2.glDBExecute(oClientInfo, sClean);
        try
        {
            // The rate is posted with a decimal comma, so "4,5" must come back as 4.5 from
            // CommissionRate.
            string sNord = "<txtCommissionGroupName>G44N</txtCommissionGroupName><txtCommissionGroupDesc>Nord</txtCommissionGroupDesc><txtCommissionRate>4,5</txtCommissionRate>";
            // A successful save replies "OK;" followed by the group name, which acts as the record
            // key.
            Assert.Equal("OK;G44N", msSave("BaseCommissionGroups", "", sNord + "<cboCommissionFactorCalcType>0</cboCommissionFactorCalcType>"));
            // The second group posts only its name and a commission base, and is stored as well.
            Assert.Equal("OK;G44S", msSave("BaseCommissionGroups", "", "<txtCommissionGroupName>G44S</txtCommissionGroupName><cboCommissionBase>3</cboCommissionBase>"));
            Assert.Equal(4.5m, DataMethods.gcGetDBValue(oClientInfo, "CommissionRate", "tdCommissionGroups", "CommissionGroupName='G44N'"));
            Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "CommissionBase", "tdCommissionGroups", "CommissionGroupName='G44S'"));
            // Without a name the reply reports the missing field instead of "OK".
            Assert.Contains("Missing;CommissionGroupName", msSave("BaseCommissionGroups", "", "<txtCommissionGroupDesc>ohne Namen</txtCommissionGroupDesc>"));

            // Seeds a representative in G44N and a factor row for G44N; the factor row's insert is
            // positional, so it depends on the column order of tdCommissionFactors.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdRepresentatives (RepresentativeID, CommissionGroup) VALUES (4444, 'G44N'); INSERT INTO tdCommissionFactors VALUES ('G44N', 0, 1.5)");
            // Saves G44N as an existing record: the original block has factor calculation type 0
            // and the new block has 1, so the calculation type is the only field that differs.
            Assert.Equal("OK;G44N", msSave("BaseCommissionGroups", "G44N", sNord + "<cboCommissionFactorCalcType>1</cboCommissionFactorCalcType>",
                sNord + "<cboCommissionFactorCalcType>0</cboCommissionFactorCalcType>"));
            // 1.5 is the factor seeded for G44N, now copied onto representative 4444.
            Assert.Equal(1.5m, DataMethods.gcGetDBValue(oClientInfo, "CommissionFactor", "tdRepresentatives", "RepresentativeID=4444"));
        }
        finally { DataMethods2.glDBExecute(oClientInfo, sClean); }
    }

    // The competitor page of a new opportunity adds the competitors of the competitor list with
    // their prices, order chances and notes; a row naming no competitor adds nothing.
    [Fact]
    public void NewOpportunityStoresTheCompetitorsOfItsPage()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSalesOpportunities");
        // Opportunity competitors are deleted before the opportunity and the competitors they
        // refer to.
        string sClean = "DELETE FROM tdOpportunityCompetitors WHERE CompetitorID BETWEEN 4441 AND 4443; DELETE FROM tdSalesOpportunities WHERE OpportunityDesc LIKE 'Chance 44%'; " +
            "DELETE FROM tdCompetitors WHERE CompetitorID BETWEEN 4441 AND 4443";
        DataMethods2.glDBExecute(oClientInfo, sClean);
        // Only competitors 4441 and 4442 exist; 4443 is left out on purpose, so its row on the
        // page names no competitor.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCompetitors (CompetitorID, CompetitorNumber) VALUES (4441, 'W44-1'), (4442, 'W44-2')");
        try
        {
            // The competitor page travels as its own DlgParams block inside txtXmlMasterPage3, and
            // each field name ends in the competitor ID; "1200,50" uses the decimal comma and must
            // come back as 1200.5.
            string sID = BaseEditPage.gsID(msSave("SalesOpportunities", "", "<txtOpportunityDesc>Chance 44</txtOpportunityDesc><txtXmlMasterPage3><DlgParams>" +
                "<txtPrice_4441>1200,50</txtPrice_4441><GetOrder_4441>0</GetOrder_4441><txtMemoText_4441>teurer</txtMemoText_4441>" +
                "<txtPrice_4442>990</txtPrice_4442><GetOrder_4442>-1</GetOrder_4442><txtMemoText_4442>schneller</txtMemoText_4442>" +
                "<txtPrice_4443>5</txtPrice_4443><GetOrder_4443>0</GetOrder_4443><txtMemoText_4443>kein Wettbewerber</txtMemoText_4443></DlgParams></txtXmlMasterPage3>"));
            // The string ends in "CompetitorID=", so appending an ID completes the filter.
            string sWhere = "OpportunityID=" + sID + " AND CompetitorID=";
            Assert.Equal(1200.5m, DataMethods.gcGetDBValue(oClientInfo, "CompetitorPrice", "tdOpportunityCompetitors", sWhere + "4441"));
            Assert.Equal("schneller", DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdOpportunityCompetitors", sWhere + "4442"));
            // A GetOrder of -1 is stored as posted.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "GetOrder", "tdOpportunityCompetitors", sWhere + "4442"));
            // Two rows for three posted competitors: the row for 4443, which is not in
            // tdCompetitors, adds nothing.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdOpportunityCompetitors", "OpportunityID=" + sID));
        }
        finally { DataMethods2.glDBExecute(oClientInfo, sClean); }
    }
}
