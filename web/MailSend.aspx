<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.ProcessPage, dorrador.FrontendSystem.AspSystem" %>
<script runat="server">
// The mail editor's send (its screen is not in the repository): the posted From, To, CC, BCC,
// Subject, Content (HTML), DocIDs ("DocID$PrivateDocID", "," between) and the dialog's values
// (DlgParams, <DlgParams>...</DlgParams>: cboMailCertificates, txtPWD, chkEncryptMessage) saved and
// sent by 091's MailTools.gbSaveMail; answers OK;<MailID> or ERROR;<texts>.
public override string sResponseText(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, ref dorrador.FrontendSystem.AspSystem.wfEnumContentTypes lContentType)
{
    lContentType = dorrador.FrontendSystem.AspSystem.wfEnumContentTypes.wfContentTypeText;
    var oDlg = new dorrador.Sys.Xml.XmlDocument();
    oDlg.loadXML("<Call><Params>" + (Request["DlgParams"] ?? "<DlgParams></DlgParams>") + "</Params></Call>");
    var oDynParams = new dorrador.Sys.Tools.DynamicObject();
    oDynParams.set_Prop("DlgParamsXML", oDlg);
    var oParams = new dorrador.BusinessTasks.Base.MailTools.SaveMailParams { bSend = true, sFrom = Request["From"] ?? "", sTo = Request["To"] ?? "",
        sCC = Request["CC"] ?? "", sBCC = Request["BCC"] ?? "", sSubject = Request["Subject"] ?? "", sContent = Request["Content"] ?? "",
        sDocIDs = Request["DocIDs"] ?? "", oDynParams = oDynParams };
    return dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, oParams) ? "OK;" + oParams.lMailID : "ERROR;" + oClientInfo.oErrors.sErrText();
}
</script>
