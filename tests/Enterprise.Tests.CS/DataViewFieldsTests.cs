using static TestSession;
using System;
using dorrador.Sys.Data;
using Xunit;

// 017 data-view handlers: the view's DataViewData events (tsSysEvents) reach the handler by name
// when 049 reads the view's data.
public class DataViewFieldsTests
{
    // CurrentMonth: the before-event fills one temp row per day of the current month, which the view
    // then reads in day order.
    [Fact]
    public void CurrentMonthViewReadsOneRowPerDayOfTheMonth()
    {
        var oClientInfo = goSession();
        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1701));
        Assert.True(oDataView.bAddDataFields(oClientInfo, "CurrentMonth.TempID;CurrentMonth.ViewOrder"));
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        int lDays = DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month);
        Assert.Equal(lDays, rs.RecordCount);
        Assert.Equal(1, rs["CurrentMonth_ViewOrder"].lValue);
        Assert.Equal(1 - DateTime.Today.Day, rs["CurrentMonth_TempID"].lValue);
    }
}
