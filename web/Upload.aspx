<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.ProcessPage, dorrador.FrontendSystem.AspSystem" %>
<script runat="server">
// A file posted by a form (multipart/form-data) taken by 077's upload (FileUpload.glAddFile): with
// Private=1 into the binary store (with SubDir=ImportMailCertificate as a mail certificate,
// MailCertificates.glAddCert), else into the database's document folder under DocPath; answers
// OK;<ID>;<file name>;<the database's encoded name> (ID -1 for a file in the folder), ERROR;<texts>
// when it stores nothing (no file posted).
public override string sResponseText(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, ref dorrador.FrontendSystem.AspSystem.wfEnumContentTypes lContentType)
{
    string sFileName = "", sContentType = "";
    lContentType = dorrador.FrontendSystem.AspSystem.wfEnumContentTypes.wfContentTypeText;
    int lID = dorrador.FrontendSystem.AspTools.FileUpload.glAddFile(oClientInfo, oClientInfo.sDocPath + "\\$1$\\", Request, ref sFileName, ref sContentType, "", Request["Private"] == "1");
    return lID != 0 ? "OK;" + lID + ";" + sFileName : "ERROR;" + oClientInfo.oErrors.sErrText();
}
</script>
