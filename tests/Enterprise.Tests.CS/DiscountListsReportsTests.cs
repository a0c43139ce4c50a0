/*
 * Seeds two discount lists, two products and two discount rows under fixed IDs, then checks two
 * reports that goReport builds. The list report is counted with glGetRptPageCount and each page is
 * read with grsGetRptBody, keeping only rows whose description starts with R23 so that other lists
 * in the table cannot change the result. The product report is asked for one list by its
 * parameters and checked for its page count, its rows in product-number order and its group title.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 132 SalesBasics, the discount lists (tsReportingPage 'DiscountListsList') and a list's products
// with their discounts (tsReportingPage 'DiscountLists'). Their counts and look-ups read the data
// source External2, whose connection string the session keeps as client value ExternalDatabase2
// (the stand-in's "pgsql:" server like the session's own). Records 2300xxx.
public class DiscountListsReportsTests
{
    [Fact]
    public void ListsShowTheirActionListAndTheProductsWithDiscounts()
    {
        var oClientInfo = goSession();
        // Points ExternalDatabase2 at the session's own data connection, so the counts and
        // look-ups of both reports find the rows inserted below.
        ClientValues.gbSetClientValue(oClientInfo, "ExternalDatabase2", oClientInfo.oClientProperties[PublicEnums.wfEnumDataSources.wfDataSourceData]);
        // Clearing the fixed ID ranges before inserting lets the test run again after an earlier
        // run left its rows behind.
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "DiscountID BETWEEN 2300001 AND 2300009");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountLists", "DiscountListID BETWEEN 2300001 AND 2300002");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID BETWEEN 2300021 AND 2300022");
        // List 2300002 names 2300001 as its action list, while 2300001 has none, which the report
        // shows as nothing after the colon.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountLists (DiscountListID, DiscountListDesc, DiscountListType, ExternalDiscount, ActionDiscountList) VALUES " +
            "(2300001, 'R23 Aktion', 1, 0, NULL), (2300002, 'R23 Standard', 0, -1, 2300001)");
        // Product 2300022 has no Name1, yet the report is expected to give 'Mutter', its
        // Matchcode, as its ProductName.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1) VALUES (2300021, 'P23-1', 'Schraube', 'Schraube M4'), (2300022, 'P23-2', 'Mutter', NULL)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountListProducts (DiscountID, DiscountListID, ProductID, Quantity, Discount) VALUES " +
            "(2300001, 2300002, 2300021, 0, 5), (2300002, 2300002, 2300022, 10, 7.5)");
        string sInfo = "";

        var oLists = goReport(oClientInfo, "DiscountListsList");
        string sParams = "<DlgParams><cboOrder>$1.DiscountListDesc</cboOrder></DlgParams>";
        int lPages = oLists.glGetRptPageCount(oClientInfo, sParams, ref sInfo);
        Assert.True(lPages >= 1);
        string sRows = "";
        Recordset rs;
        // Every page is read because the R23 rows can fall on any page once other lists sort
        // around them.
        for (int lPage = 1; lPage <= lPages; lPage++)
            for (rs = oLists.grsGetRptBody(oClientInfo, sParams, lPage); !rs.EOF; rs.MoveNext())
                if (rs["DiscountListDesc"].sValue.StartsWith("R23"))
                    sRows += rs["DiscountListDesc"].sValue + ":" + rs["ActionDiscountList"].sValue + ";";
        // Sorted by description, 'R23 Aktion' comes before 'R23 Standard', and the second row
        // shows its action list by description rather than by the ID 2300001.
        Assert.Equal("R23 Aktion:;R23 Standard:R23 Aktion;", sRows);

        var oProducts = goReport(oClientInfo, "DiscountLists");
        // txtDiscountList and RptGroupValue both name list 2300002, whose two products fit on a
        // single page.
        sParams = "<DlgParams><txtDiscountList>2300002</txtDiscountList><cboOrder>ProductNumber</cboOrder><RptGroupValue>2300002</RptGroupValue></DlgParams>";
        Assert.Equal(1, oProducts.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        rs = oProducts.grsGetRptBody(oClientInfo, sParams, 1);
        Assert.Equal(new[] { "P23-1", "P23-2" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "Schraube M4", "Mutter" }, gasColumn(rs, "ProductName"));
        // The group title carries the description of the chosen list.
        Assert.Contains("R23 Standard", oProducts.gsGetRptInfoString(oClientInfo, sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle));
    }
}
