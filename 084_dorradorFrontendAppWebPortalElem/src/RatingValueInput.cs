/*
 * Renders a labelled free-text input for a rating value. Its name ends in "_Value", so
 * Ratings.bExecuteCmd picks up the typed text as the rating through glCInt. The field is prefilled
 * from the posted form value RatingInputValue.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Elements.Forms;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class RatingValueInput : WPElement
    {
        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            if (!bReadProps())
                return false;

            string lsFormatClassDesc = "";
            string lsDesc;

            DynamicObject loProps = base.oProps;

            // Each class has a fallback: FormatInputExt before Class for the input, and
            // DesriptionFormatExt before ClassLabel for the label. The input gets no class
            // attribute when both of its properties are empty.
            string lsFormatClass = loProps.get_sProp("FormatInputExt");
            if (lsFormatClass.bIsNullOrEmpty())
                lsFormatClass = loProps.get_sProp("Class");

            lsFormatClassDesc = loProps.get_sProp("DesriptionFormatExt");
            if (lsFormatClassDesc.bIsNullOrEmpty())
                lsFormatClassDesc = loProps.get_sProp("ClassLabel");


            lsDesc = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc");
            // InputDesc als label 
            osHTML.bAppend("<" + moPortalInfo.sLabelTag + " class=\"" + lsFormatClassDesc + "\">" + lsDesc + " </" + moPortalInfo.sLabelTag + ">");

            osHTML.bAppend("<input type=\"text\" ");

            osHTML.bAppend(" id=\"" + sElementName + "_Input\"");
            osHTML.bAppend(" name=\"" + sElementName + "_Value\"");

            if (lsFormatClass.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + lsFormatClass + "\"");

            string lsValue = FormTools.gsGetFormDataValue(moPortalInfo, "RatingInputValue"); 
            // The prefilled value is HTML-attribute-encoded before it is placed in the value
            // attribute.
            osHTML.bAppend(" value=\"" + System.Web.HttpUtility.HtmlAttributeEncode(lsValue) + "\"");
         
            osHTML.bAppend("/>" + Sys.Tools.StringFunctions.vbCrLf());
            return true;
        }
    }

}
