/*
 * Renders a labelled drop-down for choosing a rating from one to five. The option texts come from
 * the element texts ValueDescription_1 to ValueDescription_5, which bOnInsertNewElement seeds with
 * five German default labels when the element is created. The select is named after the element
 * with a "_Value" suffix. Ratings.bExecuteCmd scans the posted form for that suffix to read the
 * chosen rating.
 */
using System;
using dorrador.Sys.Tools;

using dorrador.Sys.Data;
using dorrador.Sys.Main;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Elements.Forms;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// Auswahlliste zur Abgabe einer Bewertung
    /// </summary>
    public class RatingValueCombo : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {
            string lsDesc;
            string lsFormatClass = "";

            if (!bReadProps())
                return false;

            // lsFormatClass starts empty, so the label class always comes from the
            // DesriptionFormatExt property here.
            if (lsFormatClass.bIsNullOrEmpty())
                lsFormatClass = oProps.get_sProp("DesriptionFormatExt");

            bool lbHideEmptyEntries = oProps.get_bProp("HideEmptyEntries", false);
            bool lbSet = false;
            // lbSet is passed by reference. When it comes back true the value is cleared, so no
            // option is preselected and the placeholder entry below is emitted.
            string lsValue = FormTools.gsGetFormDataValue(moPortalInfo, "Rating", ref lbSet);
            if (lbSet)
                lsValue = "";

            lsDesc = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc");
            osHTML.bAppend("<" + moPortalInfo.sLabelTag + " class=\"" + lsFormatClass + "\">" + lsDesc + " </" + moPortalInfo.sLabelTag + ">");

            osHTML.bAppend("<select");
            osHTML.bAppend(" id=\"" + sElementName + "\"");
            osHTML.bAppend(" name=\"" + sElementName + "_Value\"");
            osHTML.bAppend(">");

            // The placeholder carries value 0, which Ratings.bExecuteCmd treats as no rating and
            // reports as an error. Its text is escaped only for < and >.
            if (lsValue.bIsNullOrEmpty())
            {
                string lsOption = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "EmptyEntry");
                osHTML.bAppend("    <option value=\"0\" >" );
                lsOption = Sys.Tools.StringFunctions.Replace(lsOption, "<", "&lt;");
                lsOption = Sys.Tools.StringFunctions.Replace(lsOption, ">", "&gt;");
                osHTML.bAppend(lsOption + "</option>" + Sys.Tools.StringFunctions.vbCrLf());
            }

            // With HideEmptyEntries on, a level without description text is left out, so the list
            // can have fewer than five options. The numeric values stay tied to the level: hiding
            // level 2 gives options 1, 3, 4 and 5.
            for (int i = 1; i <= 5; i++)
            {
                string lsContent = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ValueDescription_" + i.ToString());
                if (lsContent.bIsNotNullOrEmpty() || !lbHideEmptyEntries)
                {
                    osHTML.bAppend("   <option value=\"" + i.ToString() + "\"");
                    // The posted value is converted with glCInt and compared against each level,
                    // so a posted "4" marks only the fourth option as selected.
                    if (i == Sys.Tools.DataTypeFunctions.glCInt(lsValue))
                        osHTML.bAppend(" selected  ");

                    lsContent = Sys.Tools.StringFunctions.Replace(lsContent, "<", "&lt;");
                    lsContent = Sys.Tools.StringFunctions.Replace(lsContent, ">", "&gt;");
                    osHTML.bAppend(" >" + lsContent + "</option>" + Sys.Tools.StringFunctions.vbCrLf());
                }
            }

            osHTML.bAppend("</select>" + Sys.Tools.StringFunctions.vbCrLf());
            return true;
        }

        public override bool bOnInsertNewElement(Sys.Data.ClientInfo oClientInfo)
        {
            // Default labels are written for all five levels before the base insert handling runs.
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ValueDescription_1", "Schlecht", false);
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ValueDescription_2", "Mangelhaft", false);
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ValueDescription_3", "Zufriendenstellend", false);
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ValueDescription_4", "Gut", false);
            EditTools.gbSetElementTextTrans(oClientInfo, lElementID, "ValueDescription_5", "Sehr gut", false);

            return base.bOnInsertNewElement(oClientInfo);
        }
    }
}
