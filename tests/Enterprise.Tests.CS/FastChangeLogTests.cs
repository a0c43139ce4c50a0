/*
 * Drives the fast change of price lists, discount lists and prospects the way its web screens
 * leave it. Each test first writes rows with fixed ids, then stores the dialog parameters as
 * client values under the screen's keys, then runs the change and reads the database back. The
 * price-list test uses the server process sequence: start, process items until the end flag is
 * set, then close. It then finds the run's log through the log id left in a client value. All
 * tests share the database and a goSession session, so each one deletes the rows it is about to
 * insert.
 */
using static TestSession;
using dorrador.FrontendApp.AspFastChange;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 061 FrontendApp.AspFastChange: the price-list change runs through its server process row
// 'PriceListFastChange' and logs each changed price (tdPriceListFastChangeLog/Pos); the prospects'
// selection of a prospect group takes in its subgroups by the group tree (tdProspectGroups).
public class FastChangeLogTests
{
    /// <summary>
    /// The envelope every stored dialog parameter set is given in this class; string.Format puts
    /// the field elements at {0}, so they must be well-formed XML on their own.
    /// </summary>
    const string Call = "<Call><Params><DlgParams>{0}</DlgParams></Params></Call>";

    [Fact]
    public void PriceListChangeRaisesThePricesOfTheSelectionAndLogsEachPrice()
    {
        var oClientInfo = goSession();
        // The price-list rows start from prices 10 and 20 on each run, because the old rows are
        // deleted and inserted again before the change.
        foreach (string sSql in new[] {
            "DELETE FROM tdPriceListFastChangeLogPos WHERE ProductID IN (3008001,3008002)",
            "DELETE FROM tdPriceListProducts WHERE PriceListID=3008001", "DELETE FROM tdPriceLists WHERE PriceListID=3008001",
            "DELETE FROM tdProducts WHERE ProductID IN (3008001,3008002)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (3008001, 'FC30-1', 'FC30-1'), (3008002, 'FC30-2', 'FC30-2')",
            "INSERT INTO tdPriceLists (PriceListID, PriceListDesc, CurrUnit) VALUES (3008001, 'Liste 30', 'EUR')",
            "INSERT INTO tdPriceListProducts (PriceListID, ProductID, VariantID, Quantity, Price, PriceID) VALUES " +
                "(3008001, 3008001, 0, 0, 10, 3008001), (3008001, 3008002, 0, 0, 20, 3008002)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // The product range runs by product number from FC30-1 to FC30-2, which covers both
        // inserted products.
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts",
            string.Format(Call, "<txtProductNumberFromExt>FC30-1</txtProductNumberFromExt><txtProductNumberToExt>FC30-2</txtProductNumberToExt>"));
        // optTypeChange with cboPriceList 3008001 changes the prices inside that one list.
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectType",
            string.Format(Call, "<optType>optTypeChange</optType><cboPriceList>3008001</cboPriceList>"));
        // Change type 2 with value 10 is checked below as a ten percent raise: 10 becomes 11 and
        // 20 becomes 22.
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsChangePrices",
            string.Format(Call, "<cboChangeType>2</cboChangeType><txtValue>10</txtValue><cboPriceType>0</cboPriceType>"));

        int lCount = 0, lItem = 0;
        bool bEnd = false;
        // Start returns in lCount the number of items to process, here the two selected prices; on
        // failure, the session's error text becomes the assertion message.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "PriceListFastChange", "", ref lCount), oClientInfo.oErrors.sErrText());
        Assert.Equal(2, lCount);
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "PriceListFastChange", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        // The run is closed before the prices and the log are read back.
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "PriceListFastChange", false));

        // 20 raised by ten percent gives 22.
        Assert.Equal(22m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceID=3008002"));
        // The run leaves its log id as the client value PriceListFastChange_LogID; if none is set,
        // 0 comes back.
        int lLogID = ClientValues.glGetClientValue(oClientInfo, "PriceListFastChange_LogID", 0);
        Assert.Equal(3008001, DataMethods.glGetDBValue(oClientInfo, "PriceListID", "tdPriceListFastChangeLog", "LogID=" + lLogID));
        // Each log position keeps the old and the new price: the product priced 10 is logged with
        // 11.
        Assert.Equal(11m, DataMethods.gcGetDBValue(oClientInfo, "NewPrice", "tdPriceListFastChangeLogPos", "LogID=" + lLogID + " AND ProductID=3008001 AND OldPrice=10"));
        // There is one log position per changed price, so two here.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdPriceListFastChangeLogPos", "LogID=" + lLogID, "LogPosID"));

        // Copying prices into the list they come from is refused before a log is written.
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectType",
            string.Format(Call, "<optType>optTypeCopyPrices</optType><cboPriceList>3008001</cboPriceList><cboPriceList2>3008001</cboPriceList2>"));
        // With the same list as source and target, start returns false; it keeps the selection and
        // change values of the run above.
        Assert.False(ServerProcess.gbStartServerProcess(oClientInfo, "PriceListFastChange", "", ref lCount));
        // The count stays at the one log written by the first run.
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPriceListFastChangeLog", "PriceListID=3008001", "LogID"));
    }

    [Fact]
    public void DiscountListChangeTypeThreeSetsTheDiscountFromTheSurchargeField()
    {
        var oClientInfo = goSession();
        // The same clean-up statements run before the inserts and again in finally, so none of
        // these rows outlive the test.
        string[] asClean = { "DELETE FROM tdDiscountListProducts WHERE DiscountListID=3008001", "DELETE FROM tdDiscountLists WHERE DiscountListID=3008001",
            "DELETE FROM tdProducts WHERE ProductID=3008003" };
        foreach (string sSql in asClean) DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            foreach (string sSql in new[] {
                "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (3008003, 'FC30-3', 'FC30-3')",
                "INSERT INTO tdDiscountLists (DiscountListID, DiscountListDesc) VALUES (3008001, 'Rabatte 30')",
                "INSERT INTO tdDiscountListProducts (DiscountID, DiscountListID, ProductID, Quantity, Discount, VariantID) VALUES (3008001, 3008001, 3008003, 0, 5, 0)" })
                DataMethods2.glDBExecute(oClientInfo, sSql);
            ClientValues.gbSetClientValue(oClientInfo, "fastchange_discountlistsSelectProducts",
                string.Format(Call, "<txtProductNumberFromExt>FC30-3</txtProductNumberFromExt><txtProductNumberToExt>FC30-3</txtProductNumberToExt>"));
            ClientValues.gbSetClientValue(oClientInfo, "fastchange_discountlistsSelectType",
                string.Format(Call, "<optType>optTypeChange</optType><cboDiscountList>3008001</cboDiscountList>"));
            // Change type 3 takes the new discount from txtSurcharge: the discount 5 is replaced
            // by 7, not raised by it.
            ClientValues.gbSetClientValue(oClientInfo, "fastchange_discountlistsChangeDiscounts",
                string.Format(Call, "<cboChangeType>3</cboChangeType><txtSurcharge>7</txtSurcharge>"));

            // The change is called directly, without a server process, on the three client values
            // stored above.
            DiscountLists.goChangeDiscountList(oClientInfo);
            Assert.Equal(7m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountListProducts", "DiscountID=3008001"));
        }
        finally
        {
            foreach (string sSql in asClean) DataMethods2.glDBExecute(oClientInfo, sSql);
            // Clears the three stored discount-list values, so a later discount-list change does
            // not pick up this selection.
            foreach (string sName in new[] { "SelectProducts", "SelectType", "ChangeDiscounts" })
                ClientValues.gbClearClientValue(oClientInfo, "fastchange_discountlists" + sName);
        }
    }

    [Fact]
    public void ProspectGroupSelectionTakesInItsSubgroups()
    {
        var oClientInfo = goSession();
        // Each group carries its path in ProspectGroupTree. PG30A's path starts with |PG30|, which
        // makes it a subgroup of PG30. PG30B is a root of its own, even though its name also
        // starts with PG30.
        foreach (string sSql in new[] {
            "DELETE FROM tdProspects WHERE ProspectID BETWEEN 3008001 AND 3008003", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 3008001 AND 3008003",
            "DELETE FROM tdProspectGroups WHERE ProspectGroupName LIKE 'PG30%'",
            "INSERT INTO tdProspectGroups (ProspectGroupName, ProspectGroupDesc, ProspectGroupTree) VALUES " +
                "('PG30', 'Messe', '|PG30|'), ('PG30A', 'Messe Nord', '|PG30|PG30A|'), ('PG30B', 'Web', '|PG30B|')",
            "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (3008001, 'PG30-1'), (3008002, 'PG30-2'), (3008003, 'PG30-3')",
            "INSERT INTO tdProspects (ProspectID, AddressID, ProspectNumber, ProspectGroup) VALUES " +
                "(3008001, 3008001, 'I30-1', 'PG30'), (3008002, 3008002, 'I30-2', 'PG30A'), (3008003, 3008003, 'I30-3', 'PG30B')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // The number range I30-1 to I30-3 covers all three prospects, so only the group filter
        // decides the count.
        string sRange = "<txtProspectNumberFromExt>I30-1</txtProspectNumberFromExt><txtProspectNumberToExt>I30-3</txtProspectNumberToExt><cboProspectGroup>PG30</cboProspectGroup>";

        ClientValues.gbSetClientValue(oClientInfo, "fastchange_prospectsSelectProspects", string.Format(Call, sRange + "<chkSubGroups>-1</chkSubGroups>"));
        // With chkSubGroups -1, the prospects of PG30 and PG30A are selected: two.
        Assert.Equal(2, Prospects.grsSelectProspects(oClientInfo, 0).RecordCount);
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_prospectsSelectProspects", string.Format(Call, sRange));
        // Without the flag, only PG30's own prospect remains; PG30A's prospect drops out.
        Assert.Equal(1, Prospects.grsSelectProspects(oClientInfo, 0).RecordCount);
    }
}
