using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Base.DataReorg;
using dorrador.BusinessTasks.Base.InfoBudget;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 016 data reorg, 090 budgets, 087 address import, 039 chief info: each through the part's own
// code on the schema's rows (section "016 ... 039" of db/schema.sql).
public class MoreReportsBaseTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // 016: the customer groups of the details from the start period are refreshed from the
    // customers, earlier ones keep theirs, and the procedure rebuilds the group totals.
    [Fact]
    public void SalesStatReorgRefreshesGroupsFromStartPeriodAndRebuildsTotals()
    {
        var oClientInfo = goSession();
        Assert.True(ReorgStat.gbReorgSalesStat(oClientInfo, 2024001, true, false, false));
        Assert.Equal("Alt", DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdStatSalesDetail", "StatID=1601"));
        Assert.Equal("Fachhandel", DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdStatSalesDetail", "StatID=1603"));
        Assert.Equal(300m, DataTypeFunctions.gcCCur(DataMethods.gsGetDBValue(oClientInfo, "Turnover", "tdStatSalesCustomerGroups", "CustomerGroup='Fachhandel' AND SalesPeriod=2024002")));
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdStatSalesCustomerGroups", "SalesPeriod=2023012"));
    }

    // 090: budgets entered per month are written (text as 0, not inserted) and read back beside
    // the turnover of the year before; an unknown entity writes nothing.
    [Fact]
    public void TurnoverBudgetIsWrittenPerPeriodAndReadBesideLastYear()
    {
        var oClientInfo = goSession();
        Assert.True(BudgetInfoT.gbUpdateTurnoverBudget(oClientInfo, "Customers", "12212", 2024, 1, "EUR",
            "<Values><M2024003>1000</M2024003><M2024004>abc</M2024004></Values>"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdBudgetSalesCustomers", "CustomerID=12212"));
        var oXml = new dorrador.Sys.Xml.XmlDocument();
        Assert.True(oXml.loadXML(BudgetInfo.gsXmlGetBudgetInfo(oClientInfo, "Customers", "12212", 2024, 1, "EUR")));
        string sXml = oXml.xml;
        Assert.Contains("2024003", sXml);
        Assert.Contains("1000", sXml);
        Assert.Contains("750", sXml);
        Assert.False(BudgetInfoT.gbUpdateTurnoverBudget(oClientInfo, "Planets", "1", 2024, 1, "EUR", "<Values/>"));
    }

    // 090: a quantity budget entered beside a foreign currency is stored as entered.
    [Fact]
    public void QuantityBudgetIsNotConvertedByTheCurrencyRate()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCurrencyRates WHERE CurrUnit='XBQ'");
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCurrencyRates (CurrUnit, FinancialPeriod, CurrRate) VALUES ('XBQ', @Period, 0.5)",
            new QueryParams("Period", oClientInfo.oClientProperties.lCurrentPeriod));
        try
        {
            Assert.True(BudgetInfoT.gbUpdateTurnoverBudget(oClientInfo, "Customers", "12212", 2024, 2, "XBQ", "<Values><M2024005>40</M2024005></Values>"));
            Assert.Equal(40m, DataMethods.gcGetDBValue(oClientInfo, "QuantityBudget", "tdBudgetSalesCustomers", "CustomerID=12212 AND SalesPeriod=2024005", 0m));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdBudgetSalesCustomers", "CustomerID=12212 AND SalesPeriod=2024005");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCurrencyRates WHERE CurrUnit='XBQ'");
        }
    }

    // 087: the direct import (server process by its row) creates a new address with its contact
    // and reports a staged address that matches an existing one as a duplicate.
    [Fact]
    public void AddressImportCreatesNewAddressesAndReportsDuplicates()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='AddressImportDirect'");
        // An earlier run's import is taken back, so that the address counts as new again.
        DataMethods2.glDBDelete(oClientInfo, "tdContacts", "AddressID IN (SELECT AddressID FROM tdAddresses WHERE FromImport='IMP1')");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "FromImport='IMP1'");
        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AddressImportDirect", "IMP1", ref lCount));
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AddressImportDirect", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "AddressImportDirect", false));
        int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "Name1='Import Neu GmbH' AND FromImport='IMP1'");
        Assert.NotEqual(0, lAddressID);
        Assert.Equal("Neu, Eva", DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdContacts", "AddressID=" + lAddressID));
        Assert.Equal(1, ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_AddrCountOK", 0));
        Assert.Equal(1, ClientValues.glGetClientValue(oClientInfo, "AddressImportDirect_Duplicates", 0));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdAddresses", "Name1='Müller GmbH'"));
    }

    // 039: the chief-info report is reached by name from its reporting page row.
    [Fact]
    public void ChiefInfoReportIsCreatedFromItsReportingPageRow()
    {
        var oClientInfo = goSession();
        string sClause = "ReportingName='ChiefInfo'";
        var oRpt = BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
        Assert.IsAssignableFrom<IRptInterface>(oRpt);
    }
}
