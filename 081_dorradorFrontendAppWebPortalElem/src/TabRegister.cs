/*
 * Renders a jQuery UI tab strip from the element's children. The children are read once from
 * tdWPElements. A first pass over the recordset flags the allowed ones, and a second pass, after
 * MoveFirst, turns only the flagged rows into list items. The children's own output follows the
 * list inside the same div, and a script then calls tabs() on that div's id.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class TabRegister : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {
            string sClass;
            string sClassA;
            FastRecordset frsTabs;
            bool bVisible = false;
            int lIndex = 0;
            if (!bReadProps())
                return false;

            DynamicObject oProps = this.oProps;
            sClass = oProps.get_sProp("WPFormatExt", "");
            if (sClass.bIsNullOrEmpty())
                sClass = oProps.get_sProp("Class", "");

            sClassA = oProps.get_sProp("WPFormatAExt", "");
            if (sClassA.bIsNullOrEmpty())
                sClassA = oProps.get_sProp("ClassA", "");

            // Loads the direct children (ParentElement equal to this element's ID) in ElementIndex
            // order, so tab order follows that index. The third column starts at 0 and serves as a
            // per-row flag for the two passes.
            frsTabs = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "e.ElementID,e.ElementName, 0 as IsAllowed", "tdWPElements e", "ParentElement=" + this.mlElementID, "", "ElementIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frsTabs.EOF)
            {
                if (gbElementIsAllowed(moPortalInfo, frsTabs[0].lValue))
                {
                    // Marks the row with -1. The second loop renders only rows with this value, so
                    // gbElementIsAllowed is not called again.
                    frsTabs[2].Value = -1;
                    bVisible = true;
                }
                frsTabs.MoveNext();
            }

            // When no child is allowed, nothing is written and the element still reports success.
            if (!bVisible)
                return true;
            osHTML.bAppend("<div");
            osHTML.bAppend(" id=\"" + this.sElementName + "\"");
            if (sClass.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClass + "\"");
            osHTML.bAppend(">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("<ul>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());

            frsTabs.MoveFirst();
            while (!frsTabs.EOF)
            {
                if (frsTabs[2].lValue == -1)
                {
                    // lIndex counts only rendered tabs, so anchor ids run _A1, _A2, ... without
                    // gaps even when some children are skipped.
                    lIndex++;
                    osHTML.bAppend("<li>");
                    osHTML.bAppend("<a href=\"#" + frsTabs[1].sValue + "\" id=\"" + this.sElementName + "_A" + lIndex.ToString() + "\" ");
                    if (sClassA.bIsNotNullOrEmpty())
                        osHTML.bAppend(" class=\"" + sClassA + "\" ");
                    osHTML.bAppend(">");
                    osHTML.bAppend(Toolfunctions.gsGetElementText(this.moPortalInfo, frsTabs[0].lValue, "Text", false));
                    osHTML.bAppend("</a></li>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
                }
                frsTabs.MoveNext();
            }
            osHTML.bAppend("</ul>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
            this.bDrawChildElements(osHTML);
            osHTML.bAppend("</div>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("<script type=\"text/javascript\">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("$(\"#" + this.sElementName + "\").tabs();" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("</script>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());

            return true;
        }
    }
}
