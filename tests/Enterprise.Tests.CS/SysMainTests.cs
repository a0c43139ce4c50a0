/*
 * Writes rows into tsSysEvents and tsServerProcesses that name classes of this assembly, raises
 * the events or runs the process through dorrador.Sys.Main, and checks the traces those classes
 * leave. The handler writes into the DynamicObject it is given, and the process records its items
 * in a static list; these traces are how the tests see that the named classes ran. Each test first
 * deletes its own rows, so a row left by an earlier run cannot add a second handler or process.
 */
using static TestSession;
using System.Collections.Generic;
using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 158 dorrador.Sys.Main: system events and server processes reach the program's classes by the
// names their rows hold (here classes of this test assembly); placeholders in texts.
public class SysMainTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void BeforeEventReachesHandlerByNameAndItCancels()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsSysEvents", "EventPublisher='SysMainTests'");
        // ActionCommand names the assembly and BusinessTaskFullName names the handler class that
        // the raise below is expected to reach.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSysEvents(EventPublisher,EventName,EventType,EventIndex,ActionType,ActionCommand,BusinessTaskFullName) " +
            "VALUES ('SysMainTests','Save',1,1,4,'Enterprise.Tests.CS.dll','SysMainTestHandler')");

        var oDyn = new DynamicObject();
        string sErr = "";
        // The handler copies the parameter string into Seen, so reading back "go" shows that it
        // ran and received both the string and the object.
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SysMainTests", "Save", "go", oDyn, ref sErr));
        Assert.Equal("go", oDyn.get_sProp("Seen", ""));
        // With "stop" the handler sets bCancel, so the raise returns false and hands back the
        // handler's message through sErr.
        Assert.False(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SysMainTests", "Save", "stop", oDyn, ref sErr));
        Assert.Equal("stopped", sErr);
        // No row for the after event: nothing runs and nothing stops.
        Assert.True(SysEvents.gbRaiseAfterEvent(oClientInfo, "SysMainTests", "Save", "stop"));
    }

    [Fact]
    public void SqlScriptEventGetsItsParameters()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsSysEvents", "EventPublisher='SysMainTestsSql'");
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting='SysMainTestsSql'");
        // The doubled quotes are SQL escapes, so the stored command is an INSERT with '$2' and
        // '$1' as quoted literals.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSysEvents(EventPublisher,EventName,EventType,EventIndex,ActionType,ActionCommand) " +
            "VALUES ('SysMainTestsSql','Info',0,1,1,'INSERT INTO tsSettings(Setting,SettingValue) VALUES (''$2'',''$1'')')");

        // The test expects "42;SysMainTestsSql" to fill $1 with 42 and $2 with SysMainTestsSql, so
        // the script stores setting SysMainTestsSql with value 42. An empty return is expected
        // when this succeeds.
        Assert.Equal("", SysEvents.gsRaiseInfoEvent(oClientInfo, "SysMainTestsSql", "Info", "42;SysMainTestsSql"));
        Assert.Equal("42", Settings.gsGetSetting(oClientInfo, "SysMainTestsSql"));
    }

    [Fact]
    public void ServerProcessRunsItsItemsBatchByBatchUnderALock()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsServerProcesses", "ProcessName='SysMainTestProcess'");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='SysMainTestProcess'");
        // BatchSize 2 with three items means two batches: first A and B, then C.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsServerProcesses(ProcessName,BusinessComponent,BusinessTask,BatchSize) " +
            "VALUES ('SysMainTestProcess','Enterprise.Tests.CS','SysMainTestProcess',2)");
        // asDone is static and outlives a single test, so it is cleared before the process runs.
        SysMainTestProcess.asDone.Clear();

        int lCount = 0;
        // Starting returns the item count in lCount (three) and takes the ServerProcess lock for
        // this process name, which the next assertion finds in tsClientSysLocks.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "SysMainTestProcess", "p", ref lCount));
        Assert.Equal(3, lCount);
        Assert.True(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='SysMainTestProcess'"));

        bool bEnd = false;
        int lItem = 0;
        // Each call handles one batch and advances lItem. After the first call lItem is 2 and bEnd
        // stays false; the second call handles C and sets bEnd.
        Assert.True(ServerProcess.gbProcessItems(oClientInfo, "SysMainTestProcess", ref bEnd, ref lItem));
        Assert.False(bEnd);
        Assert.Equal(2, lItem);
        Assert.True(ServerProcess.gbProcessItems(oClientInfo, "SysMainTestProcess", ref bEnd, ref lItem));
        Assert.True(bEnd);
        Assert.Equal(new[] { "A", "B", "C" }, SysMainTestProcess.asDone);

        // Closing is expected to remove the lock row taken at start.
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "SysMainTestProcess", false));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='SysMainTestProcess'"));
    }

    [Fact]
    public void FirstPlaceholderSkipsSpansThatAreText()
    {
        // The test expects "5 $ and $" to be passed over and Year to be returned. Texts where no $
        // pair qualifies give an empty string.
        Assert.Equal("Year", PlaceHolders.gsGetFirstPlaceholder("5 $ and $Year$"));
        Assert.Equal("", PlaceHolders.gsGetFirstPlaceholder("costs 5 $ only"));
        Assert.Equal("", PlaceHolders.gsGetFirstPlaceholder("<b>$</b> <i>$</i>"));
    }
}

// The handler a tsSysEvents row names (ActionType 4: ISysEvents2).
public class SysMainTestHandler : ISysEvents2
{
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) { }

    /// <summary>
    /// oParam is cast to DynamicObject, so raising this event with any other object throws
    /// InvalidCastException.
    /// </summary>
    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {
        ((DynamicObject)oParam).set_Prop("Seen", sParams);
        if (sParams == "stop")
        {
            bCancel = true;
            sMsg = "stopped";
        }
    }

    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg) { }
}

// The process a tsServerProcesses row names: items A, B, C.
public class SysMainTestProcess : IServerProcess
{
    /// <summary>
    /// Static, so the test can read what was done by the instance the process code works with. It
    /// keeps its items until it is cleared.
    /// </summary>
    public static readonly List<string> asDone = new List<string>();

    public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams) => true;

    public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
    {
        sItemList = "A;B;C";
        return true;
    }

    public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams) => true;

    /// <summary>
    /// Records each item in the order it is handled; the test compares that order with A, B, C.
    /// </summary>
    public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
    {
        asDone.Add(sItemID);
        return true;
    }

    public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams) => true;

    public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel) => true;
}
