/*
 * Inserts two search-history rows and reads the view's SearchDesc for each, which names the entity
 * and then the values searched for.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 017 EntityHistoryFields: the search history view (its DataViewData row) describes each search a
// user ran by its entity and the values searched for.
public class DataViewSearchHistoryTests
{
    [Fact]
    public void SearchHistoryViewDescribesEachSearch()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsEntitySearchHistory", "SearchID BETWEEN 3100001 AND 3100002");
        // The first row's parameters hold a filled, an empty and a filled value, and the second
        // row has none.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsEntitySearchHistory (SearchID, EntityName, UserName, SearchParams) VALUES " +
            "(3100001, 'Customers', 'ADM', '<Values><Name1>Berg</Name1><City></City><PostalCode>89073</PostalCode></Values>'), (3100002, 'Products', 'ADM', '')");

        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1705));
        Assert.True(oDataView.bAddDataFields(oClientInfo, "EntitySearchHistory.EntityName;EntitySearchHistory.SearchDesc"));
        // This call passes a whole condition rather than a field and a value.
        oDataView.bAddAdditionalClauseField(oClientInfo, "SearchID BETWEEN 3100001 AND 3100002");
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        Assert.Equal(2, rs.RecordCount);
        // The description is the entity, a colon and a space, then the non-empty values joined by
        // comma and space. The empty City is skipped, and with no parameters only the prefix and
        // its trailing space remain.
        Assert.Equal("Customers: Berg, 89073", rs["EntitySearchHistory_SearchDesc"].sValue);
        rs.MoveNext();
        Assert.Equal("Products: ", rs["EntitySearchHistory_SearchDesc"].sValue);
    }
}
