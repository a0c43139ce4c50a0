<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<script runat="server">
// The save of a base-data dialog (query EditName, PageIndex): the posted record, parent, copy
// source and the dialog's values before and after the edit (a new record's before: the empty set
// <Values></Values>) go to the plug-ins that tsBaseEditUpdates names (098 BaseUpdateData.gbBaseUpdate);
// answers OK;<record ID> or ERROR;<texts>.
string msAnswer = "";

protected override void OnInit(EventArgs e)
{
    base.OnInit(e);
    PageLoad += mSave;
}

void mSave()
{
    if (Request.HttpMethod != "POST") return;
    var oUpdate = new dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo {
        sEditName = Request.QueryString["EditName"] ?? "", lPageIndex = dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["PageIndex"]),
        sAppPath = oClientInfo.sAppPath, sRecordID = Request.Form["RecordID"] ?? "", sParentID = Request.Form["ParentID"] ?? "",
        sCopySourceID = Request.Form["CopySourceID"] ?? "", sXmlOrigValues = string.IsNullOrEmpty(Request.Form["XmlOrigValues"]) ? "<Values></Values>" : Request.Form["XmlOrigValues"], sXmlNewValues = Request.Form["XmlNewValues"] ?? "" };
    if (dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate))
        msAnswer = "OK;" + (string.IsNullOrEmpty(oUpdate.sNewRecordID) ? oUpdate.sRecordID : oUpdate.sNewRecordID);
    else msAnswer = "ERROR;" + oClientInfo.oErrors.sErrText();
}
</script>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<p id="Answer"><%= Server.HtmlEncode(msAnswer) %></p>
</body>
</html>
