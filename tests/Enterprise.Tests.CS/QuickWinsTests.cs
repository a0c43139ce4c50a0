/*
 * Four xUnit facts each take the session from goSession and drive one business handler straight
 * against the database, then read the stored values back. The purchase-order fact calls the device
 * handler's after-save event once per device. The planning, employee and mail-template facts call
 * gbBaseUpdate with a BaseUpdateInfo that carries the field values as XML. The facts work on rows
 * that already exist (devices 93401 and 93402, resource and employee 9341, mail template 9341) and
 * reset only the fields they then check.
 */
using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 034 CRM.Devices, 021 Plannings, 095 Employees, 099 MailTemplates: handlers joined once the parts
// they need (067 PurchaseOrder, 121 Resources, 158 EMailContent) compiled.
public class QuickWinsTests
{
    [Fact]
    public void NewPurchaseOrderSetsTheSupplierOfItsDeviceOnlyWhereNoneIsSet()
    {
        var oClientInfo = goSession();
        // Clearing the supplier of 93401 makes it the device with none set, while 93402 keeps its
        // seeded supplier 9661.
        DataMethods2.glDBUpdate(oClientInfo, "tdDevices", "SupplierID=0", "DeviceID=93401");
        bool bError = false;
        string sMsg = "";
        // Both devices get the same order with supplier 9662, so only the device without a
        // supplier should take it.
        foreach (int lDeviceID in new[] { 93401, 93402 })
        {
            var oOrder = new PurchaseOrder();
            oOrder.oMember.set_Prop("DeviceID", lDeviceID);
            oOrder.oMember.set_Prop("SupplierID", 9662);
            ((ISysEvents2)new dorrador.BusinessTasks.CRM.Devices.PurchaseOrderSave()).OnAfter(oClientInfo, "PurchaseOrder", "Save", "-1", oOrder, ref bError, ref sMsg);
        }
        // bError and sMsg are passed by ref to both calls, so a failure in either one surfaces
        // here, with sMsg as the assertion message.
        Assert.False(bError, sMsg);
        Assert.Equal(9662, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdDevices", "DeviceID=93401", 0));
        // 93402 still holds 9661, which shows that a supplier already set is not overwritten.
        Assert.Equal(9661, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdDevices", "DeviceID=93402", 0));
    }

    [Fact]
    public void NewPlanningWithoutDescriptionIsRefused()
    {
        var oClientInfo = goSession();
        // Errors are cleared first so that the text checked below comes only from this update.
        oClientInfo.oErrors.bClear();
        // An empty sRecordID marks a new record, and the description element is present but empty.
        var oUpdate = new BaseUpdateInfo { sRecordID = "", sXmlNewValues = "<Values><txtPlanningDesc></txtPlanningDesc></Values>" };
        Assert.False(new dorrador.BusinessTasks.Base.Updates.Resources.Plannings().gbBaseUpdate(oClientInfo, oUpdate));
        Assert.Contains("Bezeichnung", oClientInfo.oErrors.sErrText());
    }

    [Fact]
    public void EmployeeSaveWritesTheRecordAndTheResourceTimeModel()
    {
        var oClientInfo = goSession();
        // Goes four directories up from the test binaries to the web folder, which the employee
        // update receives as sAppPath.
        string sAppPath = Path.GetFullPath(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        // TimeModelID is reset to 1, so reading 7 afterwards shows that the save wrote it.
        DataMethods2.glDBUpdate(oClientInfo, "tdResources", "TimeModelID=1", "ResourceID=9341");
        // The original values carry employee number 041 and the new ones 042, plus time model 7,
        // which lands on tdResources under the same ID 9341.
        var oUpdate = new BaseUpdateInfo { sRecordID = "9341", sAppPath = sAppPath,
            sXmlOrigValues = "<Values><txtEmployeeNumber>041</txtEmployeeNumber></Values>",
            sXmlNewValues = "<Values><txtEmployeeNumber>042</txtEmployeeNumber><txtName1>Miller</txtName1><txtEmployeeTimeModelID>7</txtEmployeeTimeModelID></Values>" };
        Assert.True(new dorrador.BusinessTasks.Base.Updates.Addresses.Employees().gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());
        Assert.Equal("042", DataMethods.gsGetDBValue(oClientInfo, "EmployeeNumber", "tdEmployees", "EmployeeID=9341"));
        Assert.Equal(7, DataMethods.glGetDBValue(oClientInfo, "TimeModelID", "tdResources", "ResourceID=9341", 0));
    }

    [Fact]
    public void MailTemplateSaveKeepsOneTextPerLanguage()
    {
        var oClientInfo = goSession();
        // The DE text and DE subject sit under txtXmlMasterPage3/Param, one element per language.
        const string sValues = "<DlgParams><txtXmlMasterPage3><Param><DE>Hallo</DE><MailTemplateSubjectDE>Betreff</MailTemplateSubjectDE></Param></txtXmlMasterPage3></DlgParams>";
        var oTemplates = new dorrador.BusinessTasks.Base.Updates.Marketing.MailTemplates();
        Assert.True(oTemplates.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sRecordID = "9341", sXmlNewValues = sValues }));
        // The same values are saved a second time; a count of 1 afterwards shows that a repeat
        // save does not add a second DE row.
        Assert.True(oTemplates.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sRecordID = "9341", sXmlNewValues = sValues }));
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdMailTemplateTexts", "MailTemplateID=9341 AND TemplateLanguage='DE'"));
        Assert.Equal("Betreff", DataMethods.gsGetDBValue(oClientInfo, "MailTemplateSubject", "tdMailTemplateTexts", "MailTemplateID=9341"));
        Assert.Equal("Hallo", DataMethods.gsGetDBValue(oClientInfo, "TemplateText", "tdMailTemplateTexts", "MailTemplateID=9341"));
    }
}
