using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using Xunit;

// 020 BusinessTasks.Base.Updates.Components: the bill-of-materials dialog's save reaches the
// plug-in that tsBaseEditUpdates names (db/schema.sql, section 020), which stores the bill head
// through 103 Component.
public class Components020Tests
{
    [Fact]
    public void DialogSaveInsertsANewBillAndReportsItsProduct()
    {
        var oClientInfo = goSession();
        oClientInfo.sAppPath = Path.Combine(Path.GetTempPath(), "Components020Tests");
        string sDir = Path.Combine(oClientInfo.sAppPath, "ie50", "manufacturing", "basedata", "components");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "tablecomponentMain.xml"),
            "<Table><ProductID><DBTYPE>1</DBTYPE></ProductID><VariantID><DBTYPE>1</DBTYPE></VariantID><DescriptionText><DBTYPE>0</DBTYPE></DescriptionText></Table>");
        DataMethods2.glDBDelete(oClientInfo, "tdComponents", "ProductID=9211 AND DescriptionText='C020-Neu'");

        var oUpdate = new BaseUpdateInfo { sEditName = "Components",
            sXmlNewValues = "<Values><DlgParams><txtProductID>9211</txtProductID><txtDescriptionText>C020-Neu</txtDescriptionText></DlgParams></Values>" };
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());
        Assert.Equal("9211", oUpdate.sNewRecordID);
        Assert.True(oUpdate.bReload);
        Assert.Equal("Stk", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdComponents", "ProductID=9211 AND DescriptionText='C020-Neu'"));
    }
}
