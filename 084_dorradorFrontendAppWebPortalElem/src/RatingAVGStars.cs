/*
 * Renders the average rating of the record the current page displays as a row of five star images
 * inside a table. RatingOrigin works as in the numeric rating element: it chooses the page
 * parameter for the record id and filters tdRatings by EntityID. The average is rounded to a whole
 * number, and that many stars use the set image while the rest use the unset image. Custom star
 * images resolve under the client's upload folder for the portal.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	public class RatingAVGStars : dorrador.FrontendApp.WebPortal.Base.WPElement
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
            int i;
            int lRecordID = 0;
            string tableFormat = "";
            int RatingOrigin;

            // Built before the properties are read. Configured star file names are relative to
            // this per-database, per-portal image folder.
            string imagePath = moPortalInfo.oClientInfo.sWebPageRoot + "/Customupload/" + moPortalInfo.oClientInfo.oClientProperties.get_sCurrentDatabase(true) + "/WebPortal/" + moPortalInfo.sPortalName + "/img/";

            if (!bReadProps()) return false;

            DynamicObject oProps = base.oProps;

            // sClass is still empty here, so it always takes DesriptionFormatExt.
            if (sClass.bIsNullOrEmpty()) sClass = oProps.get_sProp("DesriptionFormatExt", "");

            sImagePathSet = oProps.get_sProp("ImagePathSet", "");
            sImagePathNotSet = oProps.get_sProp("ImagePathNotSet", "");

            AddBR = base.oProps.get_sProp("AddBR", "");
            tableFormat = base.oProps.get_sProp("TableFormatExt", "");
            RatingOrigin = base.oProps.get_lProp("RatingOrigin", 0);

            bool hideWhenZero = base.oProps.get_bProp("HideWhenZero", false);

            string HTMLTag = oProps.get_sProp("HTMLTag", "");

            sClassStarVar = oProps.get_sProp("WPFormatStarExt", "");
            if (string.IsNullOrEmpty(sClassStarVar))
                sClassStarVar = oProps.get_sProp("ClassStar", "");

            // Without an HTMLTag property, the caption uses the portal's label tag.
            if (string.IsNullOrEmpty(HTMLTag)) HTMLTag = moPortalInfo.sLabelTag;

            // An empty property selects the built-in yellow or grey star under the web root.
            // Otherwise the configured file name is appended to imagePath.
            if (sImagePathSet.bIsNullOrEmpty()) sImagePathSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_yellow.png"; else sImagePathSet = imagePath + sImagePathSet;
            if (sImagePathNotSet.bIsNullOrEmpty()) sImagePathNotSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_grey.png"; else sImagePathNotSet = imagePath + sImagePathNotSet;

            // The origin values map to page parameters in the same way as in RatingAVGNumber. An
            // unknown origin leaves the record id at 0.
            switch (RatingOrigin)
            {
                case 2000: //Product
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "ProductID");
                    break;

                case 5700:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "TextID");
                    break;

                case 7600:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CaseID");
                    break;

                case 7670:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "SupportCaseCommentID");
                    break;
            }

            // 0 is passed as the default value for the average query.
            decimal rating = DataMethods.gcGetDBValue(moPortalInfo.oClientInfo, "AVG(CAST(Rating AS MONEY)) AS VALUE", "tdRatings", "tdRatings.RecordID=" + lRecordID.ToString() + " AND tdRatings.EntityID=" + RatingOrigin.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            FESC = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc", false);
            osHTML.bAppend("<DIV id=\"" + base.sElementName + "\">");
            // With hideWhenZero set and a zero average, only an empty div is emitted.
            if (hideWhenZero)
            {
                if (rating == 0)
                {
                    osHTML.bAppend("</DIV>");
                    if (AddBR == "-1")
                        osHTML.bAppend("<BR>");

                    return true;
                }
            }

            osHTML.bAppend("<" + HTMLTag + " class=\"" + sClass + "\">" + FESC + " </" + HTMLTag + ">");
            osHTML.bAppend("<TABLE  class=\"" + tableFormat + "\">");
            osHTML.bAppend("<TR>");
            // The average is rounded to an integer before the comparison. For example, 3.6 becomes
            // 4, so images _1 to _4 show the set star and _5 the unset star. An average of 0 sets
            // none.
            for (i = 1; i <= 5; i++)
            {
                if (i <= DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(rating, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness)))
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

            if (AddBR == "-1")
                osHTML.bAppend("<BR>");

            return true;
        }

        /// <summary>
        /// A new element starts with RatingOrigin 2000, the product origin in the switch.
        /// </summary>
        public override bool bOnInsertNewElement(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            EditTools.gbSetElementPropertyValue(oClientInfo, base.lElementID, "RatingOrigin", "2000");
            return base.bOnInsertNewElement(oClientInfo);
        }
    }
}
