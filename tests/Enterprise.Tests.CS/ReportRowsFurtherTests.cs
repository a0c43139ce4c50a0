using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using System.Linq;
using Xunit;

// Further report rows of tsReportingPage run as the report viewer runs
// them (caption, header, page count, first page, footers) on the "26b" data of db/schema.sql.
public class ReportRowsFurtherTests
{
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);

    static string[] masColumnWhere(Recordset rs, string sField, string sKeyField, string sKey)
    {
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) if (rs[sKeyField].sValue == sKey) a.Add(rs[sField].sValue);
        return a.ToArray();
    }

    // 123 cost journals: the lines of the cost centers asked for (of the current division), one
    // a booking or summed per account; the cost-object journal leaves lines without an object out.
    [Fact]
    public void CostJournalsListTheLinesOfACostCenterAndObject()
    {
        var oClientInfo = goSession();
        const string sRange = "<txtCostCenterFromExt>KS-26b1</txtCostCenterFromExt><txtCostCenterToExt>KS-26b2</txtCostCenterToExt>";
        var rs = mrsRun(oClientInfo, "CostCenterJournalMult", sRange + "<cboSorting>jc.BookingDate</cboSorting>");
        Assert.Equal(new[] { "26500001", "26500001", "26500002" }, gasColumn(rs, "rptGroupValue"));
        Assert.Equal(new[] { "100", "0", "7,5" }, gasColumn(rs, "DebitAmountInternal"));
        Assert.Equal(new[] { "0", "40", "0" }, gasColumn(rs, "CreditAmountInternal"));
        rs = mrsRun(oClientInfo, "CostObjectiveJournalMult", "<cboView>Compact</cboView>");
        Assert.Equal(new[] { "100" }, masColumnWhere(rs, "SumDebitAmountInternal", "rptGroupValue", "26500001"));
        Assert.Equal(new[] { "40" }, masColumnWhere(rs, "SumCreditAmountInternal", "rptGroupValue", "26500001"));
    }

    // 122 EU VAT checks: a customer with a foreign VAT number shows its checks with the results
    // in words and the error code's text; a German number is not listed.
    [Fact]
    public void EUVATCheckListShowsForeignCustomersChecks()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "EUVATCustomersCheck", "");
        Assert.Equal(new[] { "stimmt überein" }, masColumnWhere(rs, "EUVATResultName", "RptGroupValue", "26500001"));
        Assert.Equal(new[] { "stimmt nicht überein" }, masColumnWhere(rs, "EUVATResultCity", "RptGroupValue", "26500001"));
        Assert.Equal(new[] { "Fehler 26b" }, masColumnWhere(rs, "Description", "RptGroupValue", "26500001"));
        Assert.Empty(masColumnWhere(rs, "EUVATNumber", "RptGroupValue", "26500002"));
    }

    // 127 basic production: the open orders (not completed, less produced than ordered; the others
    // only when asked for) and the parts a result of an order took.
    [Fact]
    public void BasicProductionReportsListOpenOrdersAndTheirResultParts()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "BasicProductionOrders", "<txtOrderNumberFrom>BP-26b1</txtOrderNumberFrom>" +
            "<txtOrderNumberTo>BP-26b3</txtOrderNumberTo><cboOrder>BPO.BPOrderNumber</cboOrder>");
        Assert.Equal(new[] { "BP-26b1" }, gasColumn(rs, "BPOrderNumber"));
        Assert.Equal(new[] { "4" }, gasColumn(rs, "ResultBaseQuantity"));
        rs = mrsRun(oClientInfo, "BasicProductionOrderDetails", "<txtProductionOrder>26500001</txtProductionOrder><cboORDER>P.ProductNumber</cboORDER>");
        Assert.Equal(new[] { "P-26b2", "P-26b3" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "4", "16" }, gasColumn(rs, "Quantity"));
        rs = mrsRun(oClientInfo, "BasicProductionOrders", "<txtOrderNumberFrom>BP-26b1</txtOrderNumberFrom>" +
            "<txtOrderNumberTo>BP-26b3</txtOrderNumberTo><cboOrder>BPO.BPOrderNumber</cboOrder><chkAlsoClosed>-1</chkAlsoClosed>");
        Assert.Equal(new[] { "BP-26b1", "BP-26b2", "BP-26b3" }, gasColumn(rs, "BPOrderNumber"));
    }

    // 040 CMS: a visitor's clicks with the site and group they were on; the forum entries of a
    // group (with its subgroups only when asked for), published or not.
    [Fact]
    public void CmsLogAndForumReportsListClicksAndEntries()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "CMSLog", "<txtParamClientID>C26b</txtParamClientID><cboOrder>ClickTime</cboOrder>");
        Assert.Equal(new[] { "Willkommen", "Neuheiten" }, gasColumn(rs, "SiteDesc"));
        Assert.Equal(new[] { "Gruppe 26b", "Gruppe 26b" }, gasColumn(rs, "SiteGroupDesc"));
        rs = mrsRun(oClientInfo, "ForumEntries", "<txtForumGroupID>26500001</txtForumGroupID><cboOrder>fe.EntryName</cboOrder>");
        Assert.Equal(new[] { "Beitrag 26b1" }, gasColumn(rs, "EntryName"));
        rs = mrsRun(oClientInfo, "ForumEntries", "<txtForumGroupID>26500001</txtForumGroupID><chkWithSubGroups>-1</chkWithSubGroups><cboOrder>fe.EntryName</cboOrder>");
        Assert.Equal(new[] { "Thema 26b", "Frage 26b" }, gasColumn(rs, "ForumTopicDesc"));
        Assert.Equal(new[] { "Ja", "Nein" }, gasColumn(rs, "EntryPublish"));
    }

    // 138 inventory: the counting list and protocol of an inventory (with counter and count date),
    // its valuation at the opening and closing price, the differences of the closed inventories
    // (a position counted right is left out) and the products' last inventory date.
    [Fact]
    public void InventoryReportsCountValueAndCompareTheInventory()
    {
        var oClientInfo = goSession();
        const string sInventory = "<txtInventory>26500001</txtInventory><cboOrder>tdProducts.ProductNumber</cboOrder>";
        var rs = mrsRun(oClientInfo, "CountingList", sInventory + "<chkShowBalanceSystem>-1</chkShowBalanceSystem>");
        Assert.Equal(new[] { "P-26b2", "P-26b3" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "10", "4" }, gasColumn(rs, "BalanceSystem"));
        rs = mrsRun(oClientInfo, "CountingProtocol", sInventory + "<cboUnitType>InventoryUnit</cboUnitType>");
        Assert.Equal(new[] { "8", "4" }, gasColumn(rs, "BalanceCount"));
        Assert.Equal(new[] { "Administrator", "Administrator" }, gasColumn(rs, "UserName"));
        // Without a sort choice, and sorted by the variant while no variants are shown.
        Assert.Equal(new[] { "P-26b2", "P-26b3" }, gasColumn(mrsRun(oClientInfo, "CountingList", "<txtInventory>26500001</txtInventory>"), "ProductNumber"));
        Assert.Equal(new[] { "4", "8" }, gasColumn(mrsRun(oClientInfo, "CountingProtocol", "<txtInventory>26500001</txtInventory><cboOrder>tdProductVariants.VariantDesc</cboOrder>" +
            "<cboUnitType>InventoryUnit</cboUnitType>"), "BalanceCount").OrderBy(s => s));
        rs = mrsRun(oClientInfo, "ValuationList", sInventory);
        Assert.Equal(new[] { "25,0000", "4,0000" }, gasColumn(rs, "PriceOpenSum"));
        Assert.Equal(new[] { "20,0000", "4,0000" }, gasColumn(rs, "PriceCloseSum"));
        rs = mrsRun(oClientInfo, "DifferencyList", "<cboOrder>tdProducts.ProductNumber</cboOrder><cboUnitType>SystemUnit</cboUnitType>" +
            "<chkShowOnlyDifferences>-1</chkShowOnlyDifferences><txtCloseDateFrom>01.12.2019</txtCloseDateFrom><txtCloseDateTo>31.12.2019</txtCloseDateTo>");
        Assert.Equal(new[] { "P-26b2" }, masColumnWhere(rs, "ProductNumber", "RptGroupValue", "26500001"));
        Assert.Equal(new[] { "-5" }, masColumnWhere(rs, "DifferenceValue", "RptGroupValue", "26500001"));
        rs = mrsRun(oClientInfo, "StocklistLastInventoryDate", "<cboOrder>p.ProductNumber</cboOrder><txtDateFrom>31.12.2019</txtDateFrom><txtDateTo>31.12.2019</txtDateTo>");
        Assert.Equal(new[] { "31.12.2019", "31.12.2019" }, masColumnWhere(rs, "CloseDate", "Matchcode", "Platte 26b").Concat(masColumnWhere(rs, "CloseDate", "Matchcode", "Bein 26b")));
    }

    // 042: the work processes that use a resource, each with the bill it is a position of (a work
    // process in no bill is listed without one); another resource's processes are left out.
    [Fact]
    public void WorkProcessResourcesListTheProcessesOfAResource()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "WorkProcessResources", "<txtResourceID>26500001</txtResourceID>");
        Assert.Equal(new[] { "AG-26b2", "AG-26b1" }, gasColumn(rs, "WorkProcessNumber"));   // no bill (NULL) sorts first, as in SQL Server
        Assert.Equal(new[] { "", "Stückliste 26b" }, gasColumn(rs, "DescriptionText"));
        Assert.Equal(new[] { "AG-26b2" }, gasColumn(mrsRun(oClientInfo, "WorkProcessResources", "<txtResourceID>26500002</txtResourceID>"), "WorkProcessNumber"));
    }

    // 122: the addresses of an industry group's sectors with their marketing attribute (an address
    // without one keeps its row); a sector asked for narrows the list.
    [Fact]
    public void IndustrySectorAddressesListTheAddressesOfAGroupsSectors()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "IndustrySectorAddresses", "<txtIndustryGrpExt>G26b</txtIndustryGrpExt>");
        Assert.Equal(new[] { "A-26b2", "A-26b1" }, gasColumn(rs, "AddressNumber"));
        Assert.Equal(new[] { "", "Stammkunde 26b" }, gasColumn(rs, "AttributeDesc"));
        rs = mrsRun(oClientInfo, "IndustrySectorAddresses", "<txtIndustryGrpExt>G26b</txtIndustryGrpExt><txtIndustryExt>Tischler 26b</txtIndustryExt>");
        Assert.Equal(new[] { "Holz 26b" }, gasColumn(rs, "Matchcode"));
    }

    // 122: the bills of a resource-list product with version, status in words and drawing number;
    // a status asked for narrows them, -1 lists all.
    [Fact]
    public void ProductComponentListShowsTheBillsOfAProductByStatus()
    {
        var oClientInfo = goSession();
        const string sProduct = "<txtProductFromExt>P-26b4</txtProductFromExt><txtProductToExt>P-26b4</txtProductToExt><cboOrder>pc.DescriptionText</cboOrder>";
        var rs = mrsRun(oClientInfo, "ProductComponentList", sProduct + "<cboStatus>0</cboStatus>");
        Assert.Equal(new[] { "Z-26b1" }, gasColumn(rs, "DrawingNumber"));
        Assert.Equal(new[] { "Entwicklung" }, gasColumn(rs, "Status"));
        rs = mrsRun(oClientInfo, "ProductComponentList", sProduct + "<cboStatus>-1</cboStatus>");
        Assert.Equal(new[] { "Entwurf 26b", "Serie 26b" }, gasColumn(rs, "DescriptionText"));
        Assert.Equal(new[] { "Entwicklung", "Freigegeben" }, gasColumn(rs, "Status"));
    }

    // 132 price matrix by customer price group: the product group's tiers with the customer group's
    // currency and price type in words; the group shows on its first tier only.
    [Fact]
    public void PriceMatrixListsTheTiersOfACustomerPriceGroup()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "PriceMatrix", "<cboViewBy>1</cboViewBy>");
        Assert.Equal(new[] { "12", "11,5" }, masColumnWhere(rs, "Price", "RptGroupPriceGroup", "0-26b"));
        Assert.Equal(new[] { "0-26b", "" }, masColumnWhere(rs, "PriceGroup", "RptGroupPriceGroup", "0-26b"));
        Assert.Equal(new[] { "EUR", "EUR" }, masColumnWhere(rs, "CurrUnit", "RptGroupPriceGroup", "0-26b"));
        Assert.Equal(new[] { "Brutto", "Brutto" }, masColumnWhere(rs, "CASE", "RptGroupPriceGroup", "0-26b"));
    }
}
