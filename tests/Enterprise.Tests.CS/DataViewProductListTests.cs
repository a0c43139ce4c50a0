/*
 * Inserts two product lists with their positions, points the product list view at the first one
 * through a user member, and checks that only its products come back, in position order.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 017 ProductListTemp: the product list view (its DataViewData row) lists the products of the
// product list that the view's user member names; another list's products are not shown.
public class DataViewProductListTests
{
    [Fact]
    public void ProductListViewListsTheProductsOfItsList()
    {
        var oClientInfo = goSession();
        // Positions are deleted before their lists, both by the id range used below, so reruns
        // start from the same rows.
        DataMethods2.glDBDelete(oClientInfo, "tdProductListPositions", "ProductListID BETWEEN 3100001 AND 3100002");
        DataMethods2.glDBDelete(oClientInfo, "tdProductLists", "ProductListID BETWEEN 3100001 AND 3100002");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductLists (ProductListID, ProductListDesc) VALUES (3100001, 'Merkliste 31'), (3100002, 'Andere 31')");
        // The positions go in out of order, PosIndex 2 before 1, so the expected 9211 before 9212
        // shows that rows follow PosIndex. List 3100002's product would make a third row if the
        // list were ignored.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductListPositions (PosID, ProductListID, PosIndex, ProductID) VALUES " +
            "(3100001, 3100001, 2, 9212), (3100002, 3100001, 1, 9211), (3100003, 3100002, 1, 9521)");

        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1703));
        Assert.True(oDataView.bAddDataFields(oClientInfo, "ProductListTemp.TempID"));
        oDataView.oUserMembers.set_Prop("ProductList", 3100001);
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        Assert.Equal(2, rs.RecordCount);
        Assert.Equal(9211, rs["ProductListTemp_TempID"].lValue);
        rs.MoveNext();
        Assert.Equal(9212, rs["ProductListTemp_TempID"].lValue);
    }
}
