using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 069 FrontendSystem.AspReportCustomFields: a SmartReport asks for the cf_addressblock field of
// its sales order data source (business object, type 4) through SmartReportField/GetDataValue;
// the handler registered in tsSysEvents (section 069) answers with the address of order 6601
// (section 066).
public class AspReportCustomFieldsTests
{
    [Fact]
    public void SalesOrderAddressBlockFieldIsAnsweredFromTheOrder()
    {
        var oClientInfo = goSession();
        var oOrder = new SalesOrder();
        Assert.True(oOrder.gbLoad(oClientInfo, 6601, false));
        var oReport = new SmartReport();
        oReport.oUserParams.set_Prop("CurrentSalesOrder", oOrder);

        var oDyn = new DynamicObject();
        oDyn.set_Prop("SmartReport", oReport);
        oDyn.set_Prop("DataSource", "SalesOrder");
        oDyn.set_Prop("DataSourceType", (short)wfReportDataSourceTypes.BusinessObject);
        oDyn.set_Prop("DataField", "cf_addressblock");
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReportField", "GetDataValue", "", oDyn);

        Assert.True(oDyn.get_bProp("UseValue", false));
        Assert.Contains("Druckerei Beispiel", oDyn.get_sProp("Value", ""));
    }
}
