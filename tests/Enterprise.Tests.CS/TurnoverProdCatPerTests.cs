using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 136 SalesStat, turnover of a product catalog per period (tsReportingPage 'TurnoverProdCatPer'):
// each period of the year sums the sales statistics of the catalog's products in a correlated
// subquery over tdStatSalesDetail AS tdSub; the year before stands beside it. Records 2300xxx.
public class TurnoverProdCatPerTests
{
    [Fact]
    public void PeriodsSumTheTurnoverOfTheCatalogsProductsBesideTheYearBefore()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdStatSalesDetail", "StatID BETWEEN 2300001 AND 2300009");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogProducts", "CatalogID=2300001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID) VALUES (2300001, 2300011)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStatSalesDetail (StatID, SalesPeriod, ProductID, DivisionNr, Quantity, Turnover, Revenue) VALUES " +
            "(2300001, 2024003, 2300011, 1, 2, 100, 40), (2300002, 2024003, 2300012, 1, 1, 50, 20), (2300003, 2024005, 2300011, 1, 1, 30, 10), (2300004, 2023003, 2300011, 1, 1, 80, 30)");
        var oRpt = goReport(oClientInfo, "TurnoverProdCatPer");
        string sParams = "<DlgParams><txtProductCatalog>2300001</txtProductCatalog><cboYear>2024</cboYear><cboCompareValues>1</cboCompareValues>" +
            "<cboCurrency>" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + "</cboCurrency></DlgParams>";
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        string sRows = "";
        for (; !rs.EOF; rs.MoveNext())
            if (rs["SumTurnover"].cValue != 0 || rs["SumTurnoverBudget"].cValue != 0)
                sRows += rs["Period"].sValue + ":" + rs["SumTurnover"].cValue.ToString("0") + "/" + rs["SumTurnoverBudget"].cValue.ToString("0") + ";";
        Assert.Equal("2024003:100/80;2024005:30/0;", sRows);
        string sRepeat = "";
        Assert.NotNull(oRpt.goGetRptFooter(oClientInfo, sParams, ref sRepeat));

        // Without a catalog there is nothing to list, and the report says so.
        Assert.Equal(0, oRpt.glGetRptPageCount(oClientInfo, "<DlgParams><cboYear>2024</cboYear></DlgParams>", ref sInfo));
        Assert.NotEqual("", oRpt.gsGetRptInfoString(oClientInfo, "<DlgParams><cboYear>2024</cboYear></DlgParams>", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData));
    }
}
