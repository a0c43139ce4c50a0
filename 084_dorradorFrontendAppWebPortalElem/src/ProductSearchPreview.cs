/*
 * Renders a hidden container plus an inline script that attaches a client-side product search
 * preview to another portal element. bDraw reads the element's properties and applies fallbacks
 * and defaults. It then looks up the target element's name in the database and builds the AJAX
 * endpoint URL. All of this goes to gInitProductSearchPreview together with the image path, image
 * class, current page id and delay. An optional second script blocks the Enter key on the search
 * input.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class ProductSearchPreview : dorrador.FrontendApp.WebPortal.Base.WPElement
    {
        #region Methods

        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            // If the properties cannot be read, nothing is rendered and the failure is reported to
            // the caller.
            if (!bReadProps()) return false;
            else
            {
                DynamicObject oProps = base.oProps;
                int lSearchElement = oProps.get_lProp("SearchElementID", 0);
                int lAlign = oProps.get_lProp("Align", 0);
                string sImagePath = oProps.get_sProp("ImagePath", "");
                bool PreventFormEnter = oProps.get_bProp("PreventFormEnter", false);

                // The extended format property wins. The legacy class property is only used when
                // it is empty, and the same order applies to the main format below.
                string sWPFormatImage = oProps.get_sProp("WPFormatImgExt", "");
                if (string.IsNullOrEmpty(sWPFormatImage))
                    sWPFormatImage = (oProps.get_sProp("ClassImg", ""));
                string sWPFormatMain = oProps.get_sProp("WPFormatMainExt", "");

                if (string.IsNullOrEmpty(sWPFormatMain))
                    sWPFormatMain = (oProps.get_sProp("ClassMain", ""));

                int lDelay = oProps.get_lProp("Delay", 0);

                // An unset or zero delay becomes 200, so the script always gets a positive value.
                if (lDelay == 0)
                    lDelay = 200;
                // Without a search element there is nothing to attach to. The element renders
                // nothing but still returns true, and it returns before any script include is
                // registered.
                if (lSearchElement == 0) return true;

                // A configured file name is prefixed with the portal image directory. An empty
                // path stays empty and is passed to the script as ''.
                if (!string.IsNullOrEmpty(sImagePath))
                    sImagePath = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sImagePath;

                // The element name is needed because the script addresses the search input by name
                // plus the suffix "Text".
                string sSearchElementName = dorrador.Sys.Data.DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + lSearchElement.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                string ajaxPage = moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + moPortalInfo.sPortalName + "/";
                ajaxPage += "&ClientID=" + moPortalInfo.oClientInfo.sClientID;

                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalTools.js");
                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");

                // The container starts hidden and is filled by the client-side script.
                osHTML.bAppend("<div");
                osHTML.bAppend(" style=\"display: none;\" ");
                osHTML.bAppend(" id=\"" + base.sElementName + "\" ");

                if (!string.IsNullOrEmpty(sWPFormatMain))
                    osHTML.bAppend(" class=\"" + sWPFormatMain + "\" ");

                osHTML.bAppend(">");
                osHTML.bAppend("</div>");

                osHTML.bAppend("<script>");
                // The argument order must match gInitProductSearchPreview.
                osHTML.bAppend("gInitProductSearchPreview('" + ajaxPage + "'," + base.lElementID.ToString() + ",'" + base.sElementName + "'," + lSearchElement.ToString() + ",'" + sSearchElementName + "Text',");
                osHTML.bAppend("'" + sImagePath + "','" + sWPFormatImage + "'," + moPage.lCurrentPageID.ToString() + "," + lDelay.ToString() + ");");
                osHTML.bAppend("</script>");

                if (PreventFormEnter)
                {
                    osHTML.bAppend("<script>");
                    osHTML.bAppend("gPreventEnterByProductSearch('" + sSearchElementName + "');");
                    osHTML.bAppend("</script>");
                }

                return true;
            }
        }

        #endregion Methods
    }
}
