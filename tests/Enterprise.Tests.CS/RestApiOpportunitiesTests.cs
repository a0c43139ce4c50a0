using static TestSession;
using System.Linq;
using dorrador.BusinessTasks.Base.RestApi;
using dorrador.Sys.Data;
using Xunit;
using QueryParams = dorrador.Sys.Data.QueryParams;

// 093: the sales opportunities entity set (VerkaufAuftragschancen) for an API login whose
// SalesOpportunities setting is active: a rated opportunity with its weighted order value (phase
// 50% x rating 40% x 10000) and its rating text (ISNULL(RatingValue, '') on a number); one
// without a rating row is left out (the rating join is inner).
public class RestApiOpportunitiesTests
{
    [Fact]
    public void OpportunitiesEntitySetWeighsTheRatedOpportunities()
    {
        var oClientInfo = goSession();
        foreach (string sSql in new[] {
            "DELETE FROM tdAPIConnections WHERE APIConnectionID=3000301", "DELETE FROM tdAPIConnectionSettings WHERE APIConnectionID=3000301",
            "DELETE FROM tdSalesOpportunities WHERE OpportunityID IN (3000301,3000302)", "DELETE FROM tdSalesOpportunityRatings WHERE RatingID=3000301",
            "DELETE FROM tdSalesOpportunitySalesPhases WHERE PhaseID=3000301",
            "INSERT INTO tdSalesOpportunityRatings (RatingID, RatingDesc, RatingValue) VALUES (3000301, 'Warm 30', 40)",
            "INSERT INTO tdSalesOpportunitySalesPhases (PhaseID, PhaseDesc, PhaseRatingValue) VALUES (3000301, 'Angebot 30', 50)",
            "INSERT INTO tdSalesOpportunities (OpportunityID, OpportunityDesc, OpportunityRating, SalesPhaseID, OrderSumInternal) VALUES " +
                "(3000301, 'Chance 30 A', 3000301, 3000301, 10000), (3000302, 'Chance 30 B', 0, 3000301, 5000)",
            "INSERT INTO tdAPIConnectionSettings (APIConnectionID,DataTypeDesc,Active) VALUES (3000301,'SalesOpportunities',-1)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        var oParams = new QueryParams("Hash", UserPwd.gsGetPWDHash(oClientInfo, "api30c", "geheim30c"));
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdAPIConnections (APIConnectionID,LoginName,PasswordHash,Owner) VALUES (3000301,'api30c',@Hash,'ADM')", oParams);
        var aoRows = RestApiSupportActionsTests.maoGet(oClientInfo, "VerkaufAuftragschancen", "api30c", "geheim30c", "wf00000000-0000-0000-0000-000003000301")
            .Where(o => ((string)o["Chancenbeschreibung"]).StartsWith("Chance 30")).ToArray();
        Assert.Single(aoRows);
        Assert.Equal("Chance 30 A", (string)aoRows[0]["Chancenbeschreibung"]);
        Assert.Equal(2000m, (decimal)aoRows[0]["BewerteterAuftragswert"]);
        Assert.StartsWith("Warm 30 (40", (string)aoRows[0]["Chancenbewertung"]);
    }
}
