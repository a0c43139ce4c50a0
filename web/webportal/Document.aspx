<%@ Page Language="C#" %>
<script runat="server">
// A portal document (the links of 080 Toolfunctions.gsGetDocumentPortalPath,
// /webportal/<portal>/documents/<id>/<file>, which Global.asax hands here as DocumentID), read as
// 009 serves documents: a link document leads to its address, a private one's content comes from
// the document store (DocStorage.galGetBinaryData), any other is the file under
// CustomUpload/<database>/<DocumentPath>, sent with its content type. The session is the query's
// ClientID or, for a link on a portal page, that page's (Referer). No session 403, unknown 404.
// Reached as 009's document output page (Global.asax), a private document goes only to a user
// whom 009 allows it (DocPermissions.gbCheckDocPermission: its owner, or by its approvals), else 403.
void Page_Load(object sender, EventArgs e)
{
    string sClientID = Request.QueryString["ClientID"];
    if (string.IsNullOrEmpty(sClientID) && Request.UrlReferrer != null) sClientID = HttpUtility.ParseQueryString(Request.UrlReferrer.Query)["ClientID"];
    var oClientInfo = string.IsNullOrEmpty(sClientID) ? null : dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID, Convert.ToString(Application["AppName"]));
    if (oClientInfo == null) { Response.StatusCode = 403; return; }
    int lDocumentID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["DocumentID"]);
    if (Context.Items["DocumentOutput"] != null && !dorrador.Sys.Document.DocPermissions.gbCheckDocPermission(oClientInfo, lDocumentID)) { Response.StatusCode = 403; return; }
    var rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DocumentPath,DocumentTypeDesc", "tdDocuments", "DocumentID=@DocumentID",
        new dorrador.Sys.Data.QueryParams("DocumentID", lDocumentID));
    byte[] abData = null;
    if (!rs.EOF && rs["DocumentTypeDesc"].sValue == "Link") { Response.Redirect(rs["DocumentPath"].sValue, false); return; }
    if (!rs.EOF && dorrador.Sys.Document.DocDocumentsT.gbCheckDocIsPrivate(oClientInfo, lDocumentID))
        abData = dorrador.Sys.Document.DocStorage.galGetBinaryData(oClientInfo, lDocumentID);
    else if (!rs.EOF)
    {
        string sFile = System.IO.Path.Combine(Convert.ToString(Application["AppPath"]), "CustomUpload",
            oClientInfo.oClientProperties.get_sCurrentDatabase(true), rs["DocumentPath"].sValue.Replace('\\', '/'));
        if (System.IO.File.Exists(sFile)) abData = System.IO.File.ReadAllBytes(sFile);
    }
    if (abData == null) { Response.StatusCode = 404; return; }
    Response.ContentType = rs["DocumentTypeDesc"].sValue == "" ? "application/octet-stream" : rs["DocumentTypeDesc"].sValue;
    Response.BinaryWrite(abData);
}
</script>