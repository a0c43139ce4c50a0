/*
 * Renders the child pages of the current page as a tab strip. bDraw opens a div whose id is the
 * element name and reads the tdWPPages rows whose ParentPage is the current page, ordered by
 * PageIndex and then PageID. Each row must pass the menu, condition and rights checks before
 * mbAddEntry writes it as one list item with a link. A closing script calls jQuery UI tabs() on
 * that same id, so the div id and the selector must stay in step.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.FrontendApp.WebPortal.Base;
using System.Web.UI;
using ASPControls = System.Web.UI.WebControls;
using HTMLControls = System.Web.UI.HtmlControls;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class PageMenuTab : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {



            // Without properties nothing is written and false goes back to the caller; every later
            // step reads oProps.
            if (!bReadProps())
                return false;

            bool bOK;

            DynamicObject oProps = this.oProps;
            string sWPFormatCSSClass;
            sWPFormatCSSClass = oProps.get_sProp("WPFormatExt", "");

            // WPFormatExt wins over Class; with both empty the div gets no class attribute.
            if (sWPFormatCSSClass.bIsNullOrEmpty()) sWPFormatCSSClass = oProps.get_sProp("Class", "");


            FastRecordset frsMenuEntries;
            osHTML.bAppend("<div");
            osHTML.bAppend(" id=\"" + this.sElementName + "\"");
            if (sWPFormatCSSClass.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sWPFormatCSSClass + "\"");
            osHTML.bAppend(">" + StringFunctions.vbCrLf());

            osHTML.bAppend("<ul>" + StringFunctions.vbCrLf());


            // The column order fixes the indexes used below: 0 PageID, 1 PageDesc, 2 ShowInMenu, 4
            // CheckRights, 5 ShowCondition, 6 MenuAction.
            frsMenuEntries = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "PageID,PageDesc,ShowInMenu,IsIntranetPage,CheckRights,ShowCondition,MenuAction",
                                                   "tdWPPages", "ParentPage=" + moPage.lCurrentPageID, "", "PageIndex,PageID", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!frsMenuEntries.EOF)
            {
                // Each check runs only when the previous one passed, so a page not shown in the
                // menu never reaches the condition or rights lookups; a ShowCondition of 0 skips
                // the condition check.
                bOK = frsMenuEntries[2].bValue;

                if (bOK && frsMenuEntries[5].lValue != 0)
                    bOK = Toolfunctions.gbCheckShowCondition(moPortalInfo, frsMenuEntries[5].lValue, 0, frsMenuEntries[0].lValue);

                if (bOK && frsMenuEntries[4].bValue) // CheckRights
                    bOK = Toolfunctions.gbCheckRights(moPortalInfo, frsMenuEntries[0].lValue, wfEnumRecordEntityIDs.wfPage);


                if (bOK)
                {
                    // Prefers the stored page text for PageDesc and falls back to the row's own
                    // PageDesc column when that text is empty.
                    string tmpPageText = Toolfunctions.gsGetPageText(moPortalInfo, frsMenuEntries[0].lValue, "PageDesc", false);
                    if (tmpPageText.bIsNullOrEmpty())
                        tmpPageText = frsMenuEntries[1].sValue;


                    mbAddEntry(moPortalInfo.oClientInfo, osHTML, frsMenuEntries[0].lValue, tmpPageText, frsMenuEntries[6].sValue);
                }



                frsMenuEntries.MoveNext();
            }

            osHTML.bAppend("</ul>" + StringFunctions.vbCrLf());

            osHTML.bAppend("</div>" + StringFunctions.vbCrLf());

            osHTML.bAppend("<script type=\"text/javascript\">" + StringFunctions.vbCrLf());

            osHTML.bAppend("$(\"#" + this.sElementName + "\").tabs();" + StringFunctions.vbCrLf());

            osHTML.bAppend("</script>" + StringFunctions.vbCrLf());

            return true;
        }
        bool mbAddEntry(ClientInfo oClientInfo, FastString osHTML, int lPageID, string sPageDesc, string sMenuAction)
        {
            // The placeholder $$$ makes the entry re-read its text by page ID, first from page
            // text, then straight from tdWPPages.
            if (sPageDesc == "$$$")
            {
                sPageDesc = Toolfunctions.gsGetPageText(moPortalInfo, lPageID, "PageDesc", false);
                if (sPageDesc.bIsNullOrEmpty())
                    sPageDesc = DataMethods.gsGetDBValue(oClientInfo, "PageDesc", "tdWPPages", "PageID=" + lPageID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }


            string sPageLink;

            string sAddURLParams = "";

            // A menu action travels as the SysPageAction URL parameter; with none, the link gets
            // no extra parameters.
            if (sMenuAction.bIsNotNullOrEmpty())
                sAddURLParams = "SysPageAction=" + sMenuAction;

            sPageLink = Links.gsGetPageLink(moPortalInfo, lPageID, 0, false, sAddURLParams);
            osHTML.bAppend("<li");
            osHTML.bAppend(">" + StringFunctions.vbCrLf());
            osHTML.bAppend("<a ");
            // The anchor id joins the element name, _A and the page ID, e.g. Menu1_A42, so it
            // differs per entry as long as page IDs differ.
            osHTML.bAppend(" id=\"" + this.sElementName + "_A" + lPageID.ToString() + "\"");
            if (sPageLink.bIsNotNullOrEmpty()) osHTML.bAppend(" href=\"" + sPageLink + "\"");
            osHTML.bAppend(">");
            osHTML.bAppend(sPageDesc);
            osHTML.bAppend("</a>" + StringFunctions.vbCrLf());

            osHTML.bAppend("</li>" + StringFunctions.vbCrLf());

            return true;
        }
    }
}
