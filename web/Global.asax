<%@ Application Language="C#" %>
<script runat="server">
// The values the pages read from Application (DialogPage, ProcessPage, Login.aspx): AppName (the
// registry key Options/<AppName> of the settings, empty for Options itself) and DocPath from
// Web.config's appSettings; the web root and the folder of the application from the running host.
void Application_Start(object sender, EventArgs e)
{
    Application["AppName"] = System.Configuration.ConfigurationManager.AppSettings["AppName"] ?? "";
    Application["DocPath"] = System.Configuration.ConfigurationManager.AppSettings["DocPath"] ?? "";
    Application["WebPageRoot"] = HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/');
    Application["AppPath"] = HttpRuntime.AppDomainAppPath.TrimEnd('/', '\\');
}

// The portal's document links (/webportal/<portal>/documents/<id>/<file>, 080
// Toolfunctions.gsGetDocumentPortalPath) lead to the portal's document page; so do 009's links to
// the document output page (DocDocumentsT.gsGetDocumentLink), whose private documents it serves
// only to whom 009 allows them.
void Application_BeginRequest(object sender, EventArgs e)
{
    var m = System.Text.RegularExpressions.Regex.Match(Request.AppRelativeCurrentExecutionFilePath, "^~/webportal/[^/]+/documents/([0-9]+)/[^/]*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
    if (m.Success) Context.RewritePath("~/webportal/Document.aspx", "", "DocumentID=" + m.Groups[1].Value + "&" + Request.QueryString, false);
    else if (string.Equals(Request.AppRelativeCurrentExecutionFilePath, "~/ie50/base/documents/document_output.aspx", StringComparison.OrdinalIgnoreCase))
    {
        Context.Items["DocumentOutput"] = true;
        Context.RewritePath("~/webportal/Document.aspx", "", Request.QueryString.ToString(), false);
    }
}
</script>
