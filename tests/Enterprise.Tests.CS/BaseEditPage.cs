using System;
using System.Net;

// The save of a dialog page as the dialog posts it to web/BaseEditMain.aspx (edit name and page in
// the query; record, parent, copy source and the page's values before and after the edit in the
// form): the page's answer, OK;<record ID> or ERROR;<texts>.
static class BaseEditPage
{
    internal static string gsSave(AspSystemTests.WebApp oApp, string sEdit, int lPage, string sRecordID, string sOrig, string sNew, string sCopySourceID = "")
    {
        string sBody = "RecordID=" + Uri.EscapeDataString(sRecordID) + "&CopySourceID=" + Uri.EscapeDataString(sCopySourceID) +
            "&XmlOrigValues=" + Uri.EscapeDataString(sOrig) + "&XmlNewValues=" + Uri.EscapeDataString(sNew);
        string sPage = oApp.sRequest("BaseEditMain.aspx?ClientID=" + TestSession.ClientID + "&EditName=" + sEdit + "&PageIndex=" + lPage, sBody, null,
            "application/x-www-form-urlencoded");
        int lStart = sPage.IndexOf("<p id=\"Answer\">") + 15;
        return WebUtility.HtmlDecode(sPage.Substring(lStart, sPage.IndexOf("</p>", lStart) - lStart)).Trim();
    }

    // The record ID of a save the page accepted.
    internal static string gsID(string sAnswer)
    {
        Xunit.Assert.StartsWith("OK;", sAnswer);
        return sAnswer.Substring(3);
    }
}
