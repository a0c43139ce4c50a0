/*
 * Renders a row of five clickable star images and keeps the chosen rating in a hidden input inside
 * the Ratings form. The hidden input's name combines the element name, the RatingOrigin entity
 * number and the current record ID, so Ratings.bExecuteCmd can prefer the value meant for that
 * record. In the default mode one shared set/not-set image pair is used and every star up to the
 * posted value is lit. With SeperateValueInputs, each star has its own image pair and only the
 * star matching the posted value is lit. The client-side handlers are taken from the included
 * wfWebPortalRatingFunctions.js.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Elements.Forms;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class RatingValueStars : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {
            string lsFormatClassDesc= "";

            string lsImgSrc = "";
            string lsImageSet = "";
            string lsImageNotSet = "";

            // Base folder for configured images: the web page root, the Customupload folder, the
            // current database name, then the portal's img folder.
            string lsImagePath = moPortalInfo.oClientInfo.sWebPageRoot + "/Customupload/" + moPortalInfo.oClientInfo.oClientProperties.get_sCurrentDatabase() + "/WebPortal/" + moPortalInfo.sPortalName + "/img/";

            if (!bReadProps())
                return false;

            DynamicObject loProps = oProps;

            lsFormatClassDesc = loProps.get_sProp("DesriptionFormatExt");
            if (string.IsNullOrEmpty(lsFormatClassDesc))
                lsFormatClassDesc = loProps.get_sProp("DescriptionClass");

            string lsDetailsClass = loProps.get_sProp("TableFormatExt");
            if (string.IsNullOrEmpty(lsDetailsClass))
                lsDetailsClass = loProps.get_sProp("TableClass");

            string lsFormatClassControl = loProps.get_sProp("WPFormatStarExt");
            if (string.IsNullOrEmpty(lsFormatClassControl))
                lsFormatClassControl = loProps.get_sProp("ClassStar");

            //Laden der Attribute
            lsImageSet = loProps.get_sProp("ImagePathSet");
            lsImageNotSet = loProps.get_sProp("ImagePathNotSet");
            // RatingOrigin has to match the Ratings element's own RatingOrigin. Otherwise the
            // hidden field name will not fit the record-specific pattern that bExecuteCmd looks
            // for.
            int llRatingOrigin = loProps.get_lProp("RatingOrigin"); //Bestimmung der Handlingeinheit
            bool lbSeperateInputs = loProps.get_bProp("SeperateValueInputs"); //Bestimmung der Eingabemethode

            string lsHardcodedTrClass = Toolfunctions.gsGetClassName(oProps, "TR");
            string lsHardcodedTdClass = Toolfunctions.gsGetClassName(oProps, "TD");

            // An empty ImagePathSet or ImagePathNotSet falls back to the yellow and grey star
            // images under the web root. A configured name is taken relative to the portal image
            // folder.
            if (lsImageSet.bIsNullOrEmpty())
                lsImageSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_yellow.png";
            else
                lsImageSet = lsImagePath + lsImageSet;

            if (lsImageNotSet.bIsNullOrEmpty())
                lsImageNotSet = moPortalInfo.oClientInfo.sWebPageRoot + "/web/Img/star_grey.png";
            else
                lsImageNotSet = lsImagePath + lsImageNotSet;

            string lsPostbackedValue = FormTools.gsGetFormDataValue(moPortalInfo, "Rating");

            string lsPortbackInput = this.sElementName;//Das Hidden Input für den Wert
            // Only entity numbers 2000, 5700, 7600 and 7670 add a suffix, mirroring
            // Ratings.mlGetRecordID. For example, element "Stars" with origin 2000 and ProductID
            // 17 gives the hidden input name "Stars_2000_17_Value". Any other origin leaves the
            // plain element name, giving "Stars_Value".
            switch (llRatingOrigin)
            {
                case 2000: //Product
                    lsPortbackInput += "_2000_" + Toolfunctions.glGetWebPortalParam(moPortalInfo, "ProductID");
                    break;
                case 5700: //Text
                    lsPortbackInput += "_5700_" + Toolfunctions.glGetWebPortalParam(moPortalInfo, "TextID");
                    break;
                case 7600: //Case
                    lsPortbackInput += "_7600_" + Toolfunctions.glGetWebPortalParam(moPortalInfo, "CaseID");
                    break;
                case 7670: //SupportCaseComment
                    lsPortbackInput += "_7670_" + Toolfunctions.glGetWebPortalParam(moPortalInfo, "SupportCaseCommentID");
                    break;
            }
                               
            moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalRatingFunctions.js");

            // The posted Rating value is written back attribute-encoded, so a redisplayed page
            // keeps the chosen rating.
            osHTML.bAppend(@"<INPUT TYPE=""HIDDEN"" ID=""" + lsPortbackInput + @"_Value"" value=""" + System.Web.HttpUtility.HtmlAttributeEncode(lsPostbackedValue) + @"""  name=""" + lsPortbackInput + @"_Value"" > ");
            osHTML.bAppend(@"<DIV id=""" + this.sElementName + @""">");

            string lsDesc = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc");
            // InputDesc als label 
            osHTML.bAppend("<" + moPortalInfo.sLabelTag + " class=\"" + lsFormatClassDesc + "\">" + lsDesc + " </" + moPortalInfo.sLabelTag + ">");

            osHTML.bAppend(@"<TABLE class=""" + lsDetailsClass + @""" ");

            //Einbinden der Maus Events für die Hover Felder
            if (!lbSeperateInputs)
                osHTML.bAppend(@" onmouseout=""mMouseOutStarTable('" + lsPortbackInput + @"', '" + lsImageSet + @"', '" + lsImageNotSet + @"')"" ");

            osHTML.bAppend(" >");
            //<TR>
            osHTML.bAppend(@"<TR ");
            if (!string.IsNullOrWhiteSpace(lsHardcodedTrClass))
                osHTML.bAppend(@" class=""" + lsHardcodedTrClass + @""" ");
            osHTML.bAppend(" >");


            for (int i = 1; i <= 5; i++)
            {

                // In separate mode the shared image pair is replaced, star by star, with
                // Value{i}ImageSet and Value{i}ImageNotSet. A star is drawn only when both are
                // non-blank, so a star without images is omitted entirely.
                if (lbSeperateInputs)
                {
                    lsImageSet = base.oProps.get_sProp("Value" + i + "ImageSet");
                    lsImageNotSet = base.oProps.get_sProp("Value" + i + "ImageNotSet");

                    if (!string.IsNullOrWhiteSpace(lsImageSet) && !string.IsNullOrWhiteSpace(lsImageNotSet))
                    {
                        lsImageSet = lsImagePath + lsImageSet;
                        lsImageNotSet = lsImagePath + lsImageNotSet;

                        // This is an exact match: with a posted value of 3, only the third star
                        // shows its set image.
                        if (i == Sys.Tools.DataTypeFunctions.glCInt(lsPostbackedValue))
                            lsImgSrc = lsImageSet;
                        else
                            lsImgSrc = lsImageNotSet;

                        osHTML.bAppend(@"<TD onmouseover=""mOnSeperatedStarOver('" + lsPortbackInput + @"','" + i.ToString() + @"');"" onmouseout=""mOnSeperatedStarOut('" + lsPortbackInput + @"','" + i.ToString() + @"');""   onclick=""mOnSeperatedStarClick('" + lsPortbackInput + @"','" + i.ToString() + @"');"" ");
                        if (!string.IsNullOrWhiteSpace(lsHardcodedTdClass))
                            osHTML.bAppend(@" class=""" + lsHardcodedTdClass + @""" ");
                        osHTML.bAppend(" >");

                        osHTML.bAppend(@"<img id=""" + lsPortbackInput + "_" + i.ToString() + @""" src=""" + lsImgSrc + @""" ");
                        // The set and not-set paths are stored on each img element, so the
                        // per-star handlers work only from the input prefix and star number.
                        osHTML.bAppend(@" imgSet=""" + lsImageSet + @""" ");
                        osHTML.bAppend(@" imgNotSet=""" + lsImageNotSet + @""" ");

                        if (!string.IsNullOrEmpty(lsFormatClassControl))
                            osHTML.bAppend(@" class=""" + lsFormatClassControl + @""" ");

                        osHTML.bAppend(@" /> ");

                        osHTML.bAppend("</TD>");
                    }

                }
                else
                {
                    // This comparison is cumulative: with a posted value of 3, stars 1 to 3 show
                    // the set image and stars 4 and 5 the not-set image. Here the image paths are
                    // passed directly to the handlers.
                    if (i <= Sys.Tools.DataTypeFunctions.glCInt(lsPostbackedValue))
                        lsImgSrc = lsImageSet;
                    else
                        lsImgSrc = lsImageNotSet;


                    osHTML.bAppend(@"<TD onmouseover=""mOnStarOverNew('" + lsPortbackInput + "', " + i.ToString() + ", '" + lsImageSet + @"')"" onclick=""mOnStarClick('" + lsPortbackInput + @"', " + i.ToString() + @", '" + lsImageSet + @"', '" + lsImageNotSet + @"')"" ");
                    if (!string.IsNullOrWhiteSpace(lsHardcodedTdClass))
                        osHTML.bAppend(@" class=""" + lsHardcodedTdClass + @""" ");
                    osHTML.bAppend(" >");

                    // Each star image id is the hidden input name plus the star number, for
                    // example "Stars_2000_17_3". The handlers receive the same prefix.
                    osHTML.bAppend(@"<img id=""" + lsPortbackInput + "_" + i.ToString() + @""" src=""" + lsImgSrc + @""" ");

                    if (!string.IsNullOrEmpty(lsFormatClassControl))
                        osHTML.bAppend(@" class=""" + lsFormatClassControl + @""" ");

                    osHTML.bAppend(@" /> ");
                    osHTML.bAppend("</TD>");
                }

            }

            osHTML.bAppend("</TR>");
            osHTML.bAppend("</TABLE>");
            //Ele div
            osHTML.bAppend("</DIV>" );

            return true;
        }


    }

}
