using static TestSession;
using System.Data;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// 019, 020, 021, 022, 094, 097, 101 BusinessTasks.Base.Updates.*: the save of a base-data dialog
// page reaches the plug-in that tsBaseEditUpdates names for it (BaseUpdateData.gbBaseUpdate of 098).
public class BaseUpdates2Tests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // An application folder holding one table definition file under ie50/.
    static string gsAppPath(string sFile, string sTableDef)
    {
        string sPath = Path.Combine(Path.GetTempPath(), "BaseUpdates2Tests");
        string sFull = Path.Combine(sPath, "ie50", sFile);
        Directory.CreateDirectory(Path.GetDirectoryName(sFull));
        File.WriteAllText(sFull, sTableDef);
        return sPath;
    }

    static bool gbSave(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
    {
        oClientInfo.oErrors.bClear();
        return BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate);
    }

    [Fact]
    public void AttributeSaveRefusesAListEntryLongerThanTheField()
    {
        var oClientInfo = goSession();
        string sValues = "<Values><cboAttributeType>5</cboAttributeType><txtFieldLength>3</txtFieldLength><DlgListValue>ab;{0}</DlgListValue></Values>";
        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Attributes", sXmlNewValues = string.Format(sValues, "abc") }));
        Assert.False(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Attributes", sXmlNewValues = string.Format(sValues, "abcd") }));
        Assert.Contains("abcd", oClientInfo.oErrors.sErrText());
        Assert.False(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Attributes", sXmlNewValues = "<Values><cboAttributeType>5</cboAttributeType><txtFieldLength>300</txtFieldLength></Values>" }));
    }

    [Fact]
    public void EntryReasonPassesAChangedAvailabilityToItsTimeModelEntries()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", "TimeModelEntryID BETWEEN 9901 AND 9903");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries(TimeModelEntryID,ReasonID,Available) VALUES (9901,99,0),(9902,99,0),(9903,98,0)");

        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "TimeModelEntryReasons", sRecordID = "99",
            sXmlOrigValues = "<Values><chkAvailable>0</chkAvailable></Values>", sXmlNewValues = "<Values><chkAvailable>-1</chkAvailable></Values>" }));
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdTimeModelEntries", "Available=-1 AND TimeModelEntryID BETWEEN 9901 AND 9903", "TimeModelEntryID"));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Available", "tdTimeModelEntries", "TimeModelEntryID=9903", 1));
    }

    const string UserDef = "<Table><UserName><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></UserName><UserDesc><DBTYPE>0</DBTYPE></UserDesc></Table>";

    [Fact]
    public void NewUserGetsInitialsAHashedPasswordAndTheStandardGroup()
    {
        var oClientInfo = goSession();
        mDeleteUsers(oClientInfo);
        string sAppPath = gsAppPath("system/usermanagement/users/tableUserBasics.xml", UserDef);

        var oNew = new BaseUpdateInfo { sEditName = "Users", sAppPath = sAppPath,
            sXmlNewValues = "<Values><txtUserName>Bäcker Walter</txtUserName><txtUserDesc>Walter B.</txtUserDesc></Values>" };
        Assert.True(gbSave(oClientInfo, oNew));
        Assert.Equal("BA001", oNew.sNewRecordID);
        string sHash = DataMethods.gsGetDBValue(oClientInfo, "UserPwd", "tsUsers", "UserInitials='BA001'");
        Assert.Equal(44, sHash.Length);
        Assert.True(DataMethods.gbDBExists(oClientInfo, "UserID", "tsUserDatabases", "UserID='BA001' AND DatabaseName='enterprise'"));
        Assert.Equal("Walter B.", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials='BA001'"));
        Assert.True(DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", "MemberName='BA001' AND UserGroup='AL001'"));

        // Page 1 of the dialog stores the ticked edition bits (Edt + edition + bit).
        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Users", lPageIndex = 1, sRecordID = "BA001",
            sXmlNewValues = "<DlgParams><txtXmlMasterPage3><DlgParams><Edt010/><Edt0101>-1</Edt0101><Edt0104>-1</Edt0104><Edt0202>0</Edt0202></DlgParams></txtXmlMasterPage3></DlgParams>" }));
        Assert.Equal("0105,0200", DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsUserEditions", "UserName='BA001'"));

        // A second user of the same name is refused.
        Assert.False(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Users", sAppPath = sAppPath,
            sXmlNewValues = "<Values><txtUserName>Bäcker Walter</txtUserName></Values>" }));
        Assert.Contains("existiert bereits", oClientInfo.oErrors.sErrText());
        mDeleteUsers(oClientInfo);
    }

    static void mDeleteUsers(ClientInfo oClientInfo)
    {
        foreach (string sTable in new[] { "tsUsers", "tsDatabaseUsers" }) DataMethods2.glDBDelete(oClientInfo, sTable, "UserInitials LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserDatabases", "UserID LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", "MemberName LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserEditions", "UserName LIKE 'BA0%'");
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
            if (sAdmin != "") DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecBaseData(PropertyName,PropertyValue) VALUES ('AdminUser','" + sAdmin + "')");
        }
    }

    [Fact]
    public void CopiedCostCenterAllocationTakesTheLinesOfItsSource()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdCostCenterAllocationPos", "AllocationID IN (9901,9902)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCostCenterAllocationPos(PosID,AllocationID,CostID,PosValue) VALUES (-9901,9901,10,60),(-9902,9901,20,40)");

        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "CostCenterAllocations", sCopySourceID = "9901", sNewRecordID = "9902", sXmlNewValues = "<Values/>" }));
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdCostCenterAllocationPos", "AllocationID=9902", "PosID"));
        Assert.Equal(40m, DataMethods.gcGetDBValue(oClientInfo, "PosValue", "tdCostCenterAllocationPos", "AllocationID=9902 AND CostID=20", 0m));
    }

    [Fact]
    public void NewDefaultCountryAndDefaultPosTypeResetTheOthers()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdCountries", "CountryID IN ('Q1','Q2')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCountries(CountryID,Webshopdefault) VALUES ('Q1',-1),('Q2',-1)");
        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "Countries", sRecordID = "Q2", sXmlNewValues = "<Values><chkWebshopdefault>-1</chkWebshopdefault></Values>" }));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Webshopdefault", "tdCountries", "CountryID='Q1'", 1));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Webshopdefault", "tdCountries", "CountryID='Q2'", 0));

        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosAlternativeTypes", "TypeID IN (9901,9902)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderPosAlternativeTypes(TypeID,DefaultType) VALUES (9901,-1),(9902,-1)");
        Assert.True(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "SalesAlternativePosTypes", sNewRecordID = "9902", sXmlNewValues = "<Values><chkDefaultType>-1</chkDefaultType></Values>" }));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DefaultType", "tdSalesOrderPosAlternativeTypes", "TypeID=9901", 1));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "DefaultType", "tdSalesOrderPosAlternativeTypes", "TypeID=9902", 0));
    }
}
