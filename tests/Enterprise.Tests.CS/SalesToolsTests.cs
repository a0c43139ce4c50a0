/*
 * Seeds two cancellation rules and two contracts under IDs 9421 and 9422, lets the NextCancelDates
 * process list the contracts and then handle each by its ID, and reads back the NextCancelDate it
 * wrote to each.
 */
using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Sales.Contracts;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// Sales tools: 142 contracts.
public class SalesToolsTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void NextCancelDatesSetsFixedDateAndEndDateRules()
    {
        var oClientInfo = goSession();
        // The seed rows are deleted first so that a rerun does not insert duplicate IDs; the
        // contracts go before the cancel rules they point to.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContracts WHERE ContractID IN (9421,9422)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderContractCancel WHERE CancelID IN (9421,9422)");
        // fixed date: 2 weeks from today; end date: 3 months before the contract's end
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderContractCancel (CancelID, CancelType, CancelIntervalls, CancelRangeTyp) VALUES (9421, 0, 2, 1), (9422, 1, 3, 2)");
        // Contract 9421 has no end date, which its fixed-date rule does not need; 9422 ends on
        // 2030-12-31, which gives its end-date rule a date to count back from.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderContracts (ContractID, CancelID, EndDate) VALUES (9421, 9421, NULL), (9422, 9422, '2030-12-31')");

        var oProcess = new NextCancelDates();
        string sItems = "";
        // The list comes back through the ref string as IDs separated by semicolons, so it is
        // split before the ID is looked up.
        Assert.True(oProcess.bGetItemList(oClientInfo, "", ref sItems));
        Assert.Contains("9421", sItems.Split(';'));
        Assert.True(oProcess.bProcessItem(oClientInfo, "", new DynamicObject(), "9421"));
        Assert.True(oProcess.bProcessItem(oClientInfo, "", new DynamicObject(), "9422"));

        Assert.Equal(System.DateTime.Today.AddDays(14), DataMethods.gdtGetDBValue(oClientInfo, "NextCancelDate", "tdSalesOrderContracts", "ContractID=9421"));
        // Three months back from 2030-12-31 is 2030-09-30.
        Assert.Equal(new System.DateTime(2030, 9, 30), DataMethods.gdtGetDBValue(oClientInfo, "NextCancelDate", "tdSalesOrderContracts", "ContractID=9422"));
    }
}
