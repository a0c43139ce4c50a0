using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 017 EntityHistoryRecords, reached before every data view (its DataViewData/Common row): a view of
// the customers the user last read lists them in the order of his history, empty entries skipped.
public class EntityHistoryTests
{
    [Fact]
    public void LastReadCustomersViewListsTheUsersHistoryInOrder()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsEntityRecordHistory", "EntityName='Customers' AND UserName='ADM'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsEntityRecordHistory (EntityName, UserName, RecordHistory) VALUES ('Customers', 'ADM', '12212,,12211,')");
        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1706));
        Assert.True(oDataView.bAddDataFields(oClientInfo, "EntityHistoryReadCustomers.TempID;EntityHistoryReadCustomers.TempSubID"));
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        Assert.Equal(2, rs.RecordCount);
        Assert.Equal(12212, rs["EntityHistoryReadCustomers_TempID"].lValue);
        rs.MoveNext();
        Assert.Equal(12211, rs["EntityHistoryReadCustomers_TempID"].lValue);

        // Another view leaves the history alone.
        var oOther = new dorrador.Sys.DataViews.DataView();
        Assert.True(oOther.bInit(oClientInfo, 1701));
        Assert.True(oOther.bAddDataFields(oClientInfo, "CurrentMonth.TempID"));
        Assert.True(oOther.bReadData(oClientInfo));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tsDataViewTemp", "DataViewName='EntityHistoryReadCustomers' AND ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID)));
        // The session's temp rows go again: the day view reads all of them.
        DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "DataViewName='EntityHistoryReadCustomers'");
    }
}
