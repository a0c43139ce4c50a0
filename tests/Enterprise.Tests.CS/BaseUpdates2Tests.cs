using static TestSession;
using System.Data;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// 020, 022 BusinessTasks.Base.Updates.*: the save of a base-data dialog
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
    public void ImportTemplateCopyTakesTheFieldsAndMappingsOfItsSource()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'BU2-%'");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplateFields", "FieldName LIKE 'BU2-%'");
        DataMethods2.glDBDelete(oClientInfo, "tdImportComponentFieldTransformation", "Field LIKE 'BU2-%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportTemplates(TemplateID,TemplateName) VALUES (9901,'BU2-Quelle')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportTemplateFields(TemplatePosID,TemplateID,FieldName,OrderIndex) VALUES (9901,9901,'BU2-Nr',1),(9902,9901,'BU2-Name',2)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportComponentFieldTransformation(TemplateID,Field,Source,Destination) VALUES (9901,'BU2-Einheit','St','Stk')");
        string sAppPath = gsAppPath("manufacturing/basedata/FastComponent/BaseImport/Templates/tableFileDesign.xml",
            "<Table><TemplateName><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></TemplateName></Table>");

        var oNew = new BaseUpdateInfo { sEditName = "ComponentImportTemplates", sAppPath = sAppPath, sCopySourceID = "9901",
            sXmlNewValues = "<Values><TemplateName>BU2-Kopie</TemplateName></Values>" };
        Assert.True(gbSave(oClientInfo, oNew));
        string sNewID = oNew.sNewRecordID;
        Assert.Equal("BU2-Kopie", DataMethods.gsGetDBValue(oClientInfo, "TemplateName", "tdImportTemplates", "TemplateID=" + sNewID));
        Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdImportTemplates", "TemplateID=" + sNewID));
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdImportTemplateFields", "TemplateID=" + sNewID, "TemplatePosID"));
        Assert.Equal("Stk", DataMethods.gsGetDBValue(oClientInfo, "Destination", "tdImportComponentFieldTransformation", "TemplateID=" + sNewID));

        // Without the required name the definition file refuses the insert.
        Assert.False(gbSave(oClientInfo, new BaseUpdateInfo { sEditName = "ComponentImportTemplates", sAppPath = sAppPath, sXmlNewValues = "<Values><TemplateName></TemplateName></Values>" }));
        Assert.Contains("TemplateName", oClientInfo.oErrors.sErrText());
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
}
