/*
 * Draws five star images for the Rating value of the current form data row, for example one entry
 * in a list of ratings, with a caption label above them. No database query is made. The stored
 * value alone decides how many stars use the set image. Star images and their fallbacks resolve
 * the same way as in the average-stars element.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Elements.Forms;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class RatingListDataFieldStars : dorrador.FrontendApp.WebPortal.Base.WPElement
    {
        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            string FESC;
            string sClass = "";
            string sClassStarVar;
            string sImagePathSet = "";
            string sImagePathNotSet = "";
            string AddBR = "0";
            string util;
            string sCompare;
            string s;
            int i;
            string tableFormat = "";

            // The field name is fixed, so the surrounding data source must provide a column called
            // Rating.
            string ratingDataSource = "Rating";

            // Configured star file names are relative to this per-database, per-portal image
            // folder.
            string imagePath = moPortalInfo.oClientInfo.sWebPageRoot + "/Customupload/" + moPortalInfo.oClientInfo.oClientProperties.get_sCurrentDatabase(true) + "/WebPortal/" + moPortalInfo.sPortalName + "/img/";

            if (!bReadProps()) return false;

            DynamicObject oProps = base.oProps;

            // sClass is still empty here, so it always takes DesriptionFormatExt.
            if (sClass.bIsNullOrEmpty()) sClass = oProps.get_sProp("DesriptionFormatExt", "");

            sImagePathSet = oProps.get_sProp("ImagePathSet", "");
            sImagePathNotSet = oProps.get_sProp("ImagePathNotSet", "");

            AddBR = base.oProps.get_sProp("AddBR", "");
            tableFormat = base.oProps.get_sProp("TableFormatExt", "");

            sClassStarVar = oProps.get_sProp("WPFormatStarExt", "");
            if (string.IsNullOrEmpty(sClassStarVar))
                sClassStarVar = oProps.get_sProp("ClassStar", "");

            // An empty property selects the built-in yellow or grey star. Otherwise the file name
            // is appended to imagePath.
            if (sImagePathSet.bIsNullOrEmpty()) sImagePathSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_yellow.png"; else sImagePathSet = imagePath + sImagePathSet;
            if (sImagePathNotSet.bIsNullOrEmpty()) sImagePathNotSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_grey.png"; else sImagePathNotSet = imagePath + sImagePathNotSet;

            // The value stays a string and is converted with glCInt on each loop pass.
            s = FormTools.gsGetFormDataValue(moPortalInfo, ratingDataSource);

            FESC = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc", false);
            osHTML.bAppend("<DIV id=\"" + base.sElementName + "\">");
            osHTML.bAppend("<" + moPortalInfo.sLabelTag + " class=\"" + sClass + "\">" + FESC + " </" + moPortalInfo.sLabelTag + ">");
            osHTML.bAppend("<TABLE  class=\"" + tableFormat + "\">");
            osHTML.bAppend("<TR>");
            for (i = 1; i <= 5; i++)
            {
                // "X" marks a set star. A value of "3" sets images _1 to _3 and leaves _4 and _5
                // unset.
                if (i <= DataTypeFunctions.glCInt(s))
                    sCompare = "X";
                else sCompare = "";

                if (sCompare == "X")
                    util = sImagePathSet;
                else util = sImagePathNotSet;

                osHTML.bAppend("<TD>");
                osHTML.bAppend("<img id=\"" + base.sElementName + "_" + i.ToString() + "\" src=\"" + util + "\" ");
                if (!string.IsNullOrEmpty(sClassStarVar))
                    osHTML.bAppend(" class=\"" + sClassStarVar + "\" ");
                osHTML.bAppend(" /> ");
                osHTML.bAppend("</TD>");
            }

            osHTML.bAppend("</TR>");
            osHTML.bAppend("</TABLE>");
            osHTML.bAppend("</DIV>");
            // Only the exact value "-1" adds a line break.
            if (AddBR == "-1")
                osHTML.bAppend("<BR>");

            return true;
        }
    }
}
