using static TestSession;
using dorrador.BusinessTasks.Sales.POS;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 146 Sales.POS external address search, as the POS client calls it: a search of fewer than 3 characters
// lists the user's hits of his last search (tdPOSTempExternalAddressSearch) by their position; a longer
// one without the search service's key clears them and answers with the missing key.
public class ExternalAddressSearchTests
{
    [Fact]
    public void ShortSearchListsTheLastHitsAndASearchWithoutKeyClearsThem()
    {
        var oClientInfo = goSession();
        string sUser = DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdPOSTempExternalAddressSearch WHERE UserInitials=" + sUser + " OR ResultID IN (3027201, 3027202)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName='POS_TelSearchAPIKey'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPOSTempExternalAddressSearch (ResultID, UserInitials, ResultPos, Name1, City, Country) VALUES " +
            "(3027201, " + sUser + ", 2, 'Zweiter Treffer', 'Bern', 'CH'), (3027202, " + sUser + ", 1, 'Erster Treffer', 'Basel', 'CH')");

        var oParams = new DynamicObject();
        oParams.set_Prop("Search", "ab");
        string sJSON = ExternalAddressSearchTools.gsGetAddressesFromExternalAddressSearch(oClientInfo, oParams);
        Assert.Matches("Erster Treffer.*Basel.*Zweiter Treffer", sJSON);

        oParams.set_Prop("Search", "Muster");
        Assert.Contains("Kein API-Schl", ExternalAddressSearchTools.gsGetAddressesFromExternalAddressSearch(oClientInfo, oParams));
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdPOSTempExternalAddressSearch", "UserInitials=" + sUser));
    }
}
