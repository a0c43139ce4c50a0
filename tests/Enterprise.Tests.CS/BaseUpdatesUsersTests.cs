/*
 * Tests that saving the Users dialog through BaseUpdateData.gbBaseUpdate refuses to make the
 * rights administrator inactive. The test replaces the AdminUser entry in tsSecBaseData with ADM
 * and saves ADM with chkInActive changed from 0 to -1. It expects the save to fail with
 * "Berechtigungsadministrator" in the error text. The finally block restores the previous entry,
 * or leaves none if it was empty.
 */
using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// 022 BusinessTasks.Base.Updates.Users: the save of a base-data dialog
// page reaches the plug-in that tsBaseEditUpdates names for it (BaseUpdateData.gbBaseUpdate of 098).
public class BaseUpdatesUsersTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    static bool gbSave(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
    {
        // Clearing first means the error text read afterwards holds only this save's messages.
        oClientInfo.oErrors.bClear();
        return BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate);
    }

    [Fact]
    public void UserSaveKeepsTheRightsAdministratorActive()
    {
        var oClientInfo = goSession();
        string sAdmin = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'");
        DataMethods2.glDBDelete(oClientInfo, "tsSecBaseData", "PropertyName='AdminUser'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecBaseData(PropertyName,PropertyValue) VALUES ('AdminUser','ADM')");
        try
        {
            Assert.False(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Users", sRecordID = "ADM",
                sXmlOrigValues = "<Values><txtUserName>ADM</txtUserName><chkInActive>0</chkInActive></Values>",
                sXmlNewValues = "<Values><txtUserName>ADM</txtUserName><chkInActive>-1</chkInActive></Values>" }));
            Assert.Contains("Berechtigungsadministrator", oClientInfo.oErrors.sErrText());
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tsSecBaseData", "PropertyName='AdminUser'");
            // An empty earlier value is not written back, so in that case no AdminUser row is
            // left.
            if (sAdmin != "") DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecBaseData(PropertyName,PropertyValue) VALUES ('AdminUser','" + sAdmin + "')");
        }
    }
}
