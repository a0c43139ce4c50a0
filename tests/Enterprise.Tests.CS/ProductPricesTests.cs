/*
 * Saves product 9720 through BaseUpdateData.gbBaseUpdate with the values a product dialog save
 * would send, two master pages in one XML: page 4 with a price row on list 9720 and a price scale,
 * page 5 with one discount row per active discount list. Each test clears the product's price and
 * discount rows first and then reads back the rows the save wrote; the second test also clears
 * them afterwards. The scale strings hold quantity;price pairs joined by #, so 10;18#50;17 means
 * quantity 10 at 18 and quantity 50 at 17, and the tests count the rows that result.
 */
using static TestSession;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using Xunit;

// 100 BusinessTasks.Base.Updates.Products: the product dialog's save runs the plug-ins that
// tsBaseEditUpdates names; ProductPrices and ProductDiscounts write the price and discount pages
// (072 PriceListPricesT, DiscountListDiscT) of product 9720 on list 9720 (db/schema.sql, 100/072).
public class ProductPricesTests
{
    [Fact]
    public void ProductSaveWritesItsPricesScalesAndDiscounts()
    {
        var oClientInfo = goSession();
        // Clearing earlier rows makes the row counts asserted below exact.
        DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "ProductID=9720");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "ProductID=9720");
        // The discount page has one row per active discount list; 9720 first, the others empty.
        string sDiscountRows = "<txtDiscountListID_R0>9720</txtDiscountListID_R0><txtDiscount_R0>5</txtDiscount_R0>";
        // Only the active lists other than 9720 are read, ordered by ID; each gets a row from _R1
        // on with a list ID but no discount.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DiscountListID", "tdDiscountLists", "InActive=0 AND DiscountListID<>9720", "", "DiscountListID",
            PublicEnums.wfEnumDataSources.wfDataSourceData);
        // lRow starts at 1 because row 0 is already taken by list 9720.
        for (int lRow = 1; !rs.EOF; lRow++, rs.MoveNext())
            sDiscountRows += "<txtDiscountListID_R" + lRow + ">" + rs["DiscountListID"].sValue + "</txtDiscountListID_R" + lRow + ">";

        // sRecordID and both txtXmlMasterPageRecordID fields name the same product; page 4 gives
        // the base price 20 at quantity 0 plus the scale pairs at quantities 10 and 50.
        var oUpdate = new BaseUpdateInfo { sEditName = "Products", sRecordID = "9720", sXmlNewValues = "<Values>" +
            "<txtXmlMasterPageRecordID4>9720</txtXmlMasterPageRecordID4><txtXmlMasterPage4><DlgParams><txtPriceListID_R0>9720</txtPriceListID_R0>" +
            "<txtPrice_R0>20</txtPrice_R0><txtPriceScale_R0>10;18#50;17</txtPriceScale_R0></DlgParams></txtXmlMasterPage4>" +
            "<txtXmlMasterPageRecordID5>9720</txtXmlMasterPageRecordID5><txtXmlMasterPage5><DlgParams>" + sDiscountRows +
            "</DlgParams></txtXmlMasterPage5></Values>" };
        // The client's error text is the assert message, so a refused save shows its reason.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());
        Assert.True(oUpdate.bReload);

        // Three price rows result: quantity 0 from txtPrice and quantities 10 and 50 from the
        // scale.
        Assert.Equal(20m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceListID=9720 AND ProductID=9720 AND Quantity=0", 0));
        Assert.Equal(17m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceListID=9720 AND ProductID=9720 AND Quantity=50", 0));
        Assert.Equal(3, DataMethods.glGetDBCount(oClientInfo, "tdPriceListProducts", "ProductID=9720"));
        // Only list 9720 was given a discount, so there is one discount row, 5 at quantity 0; the
        // rows of the other lists write nothing.
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountListProducts", "DiscountListID=9720 AND ProductID=9720 AND Quantity=0", 0));
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdDiscountListProducts", "ProductID=9720"));
    }

    // A price scale and a discount scale that end in their separator save the pairs before it.
    [Fact]
    public void ScalesEndingInTheirSeparatorSaveTheirPairs()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "ProductID=9720");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "ProductID=9720");
        try
        {
            // The discount scale 10;7# ends in its separator; the pair before it must still be
            // saved, giving 7 at quantity 10 next to the base discount 5 at quantity 0.
            string sDiscountRows = "<txtDiscountListID_R0>9720</txtDiscountListID_R0><txtDiscount_R0>5</txtDiscount_R0><txtDiscountScale_R0>10;7#</txtDiscountScale_R0>";
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DiscountListID", "tdDiscountLists", "InActive=0 AND DiscountListID<>9720", "", "DiscountListID",
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            for (int lRow = 1; !rs.EOF; lRow++, rs.MoveNext())
                sDiscountRows += "<txtDiscountListID_R" + lRow + ">" + rs["DiscountListID"].sValue + "</txtDiscountListID_R" + lRow + ">";

            // The price scale here also ends in #, after the same two pairs as in the first test.
            var oUpdate = new BaseUpdateInfo { sEditName = "Products", sRecordID = "9720", sXmlNewValues = "<Values>" +
                "<txtXmlMasterPageRecordID4>9720</txtXmlMasterPageRecordID4><txtXmlMasterPage4><DlgParams><txtPriceListID_R0>9720</txtPriceListID_R0>" +
                "<txtPrice_R0>20</txtPrice_R0><txtPriceScale_R0>10;18#50;17#</txtPriceScale_R0></DlgParams></txtXmlMasterPage4>" +
                "<txtXmlMasterPageRecordID5>9720</txtXmlMasterPageRecordID5><txtXmlMasterPage5><DlgParams>" + sDiscountRows +
                "</DlgParams></txtXmlMasterPage5></Values>" };
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());

            Assert.Equal(17m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceListID=9720 AND ProductID=9720 AND Quantity=50", 0));
            // Still three rows: the trailing separator adds no empty pair.
            Assert.Equal(3, DataMethods.glGetDBCount(oClientInfo, "tdPriceListProducts", "ProductID=9720"));
            Assert.Equal(7m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountListProducts", "DiscountListID=9720 AND ProductID=9720 AND Quantity=10", 0));
            // Two discount rows: 5 at quantity 0 and 7 at quantity 10.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdDiscountListProducts", "ProductID=9720"));
        }
        finally
        {
            // The rows of this run are removed even when an assert above fails.
            DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "ProductID=9720");
            DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "ProductID=9720");
        }
    }
}
