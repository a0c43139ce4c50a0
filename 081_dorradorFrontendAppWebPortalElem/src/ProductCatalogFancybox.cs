/*
 * Renders the image documents of the current product catalog as a fancybox gallery. bDraw reads
 * the element's display properties and stops without output when no catalog is set. It then picks
 * the fancybox build and builds the option object: msAddParam serves the older build,
 * msBuildParamString the newer one, and a custom parameter string replaces both. Next it queries
 * the catalog's images and writes one anchor per image, with only one of them holding a visible
 * thumbnail. It ends with the script includes and a ready handler that binds fancybox to anchors
 * of the element's class. bOnInsertNewElement seeds the property defaults that bDraw reads.
 */
using System;
using System.Linq;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class ProductCatalogFancybox : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {

            if (!bReadProps())
                return false;

            DynamicObject oProps = this.oProps;
            string sWPFormatCSSClass;
            string sWPFormatCSSClassImg;
            string sImageHeight;
            string sImageWidth;
            string sDocumentGroup;
            string sDocumentGroupPreview;
            string sFancyBoxVersion;
            string sWidth;
            string sHeight;
            string sOverlayColor;
            string sPadding;
            bool bOpacity;
            bool bCyclic;
            string sOverlayOpacity;
            string sTransitionIn;
            string sTransitionOut;
            string sSpeedIn;
            string sSpeedOut;
            string sChangeSpeed;
            string sChangeFade;
            bool bShowCloseButton;
            bool bShowNavArrows;
            bool bEnableEscapeButton;
            string sReplacementImagePath;
            string sTitleType;
            bool bForceAltText;

            sWPFormatCSSClass = oProps.get_sProp("WPFormatExt", "");
            if (sWPFormatCSSClass.bIsNullOrEmpty())
                sWPFormatCSSClass = oProps.get_sProp("Class", "");

            // The image class follows the same fallback, WPFormatImgExt then ClassImg, and is
            // written only on img tags.
            sWPFormatCSSClassImg = oProps.get_sProp("WPFormatImgExt", "");
            if (sWPFormatCSSClassImg.bIsNullOrEmpty())
                sWPFormatCSSClassImg = oProps.get_sProp("ClassImg", "");

            sImageHeight = oProps.get_sProp("ImageHeight", "");
            sImageWidth = oProps.get_sProp("ImageWidth", "");
            sDocumentGroup = oProps.get_sProp("DocumentGroup", "");
            sDocumentGroupPreview = oProps.get_sProp("DocumentGroupPreview", "");
            sFancyBoxVersion = oProps.get_sProp("FancyBoxVersion", "");
            string sCustomParameter = oProps.get_sProp("CustomParameter", "");
            string sCyclicSpeed = oProps.get_sProp("CyclicSpeed", "");
            string sTransitionChange = oProps.get_sProp("TransitionChange", "");
            sWidth = oProps.get_sProp("Width", "");
            sHeight = oProps.get_sProp("Height", "");
            sOverlayColor = oProps.get_sProp("OverlayColor", "");
            sPadding = oProps.get_sProp("Padding", "");
            bOpacity = oProps.get_bProp("Opacity", false);
            bCyclic = oProps.get_bProp("Cyclic", false);
            sOverlayOpacity = oProps.get_sProp("OverlayOpacity", "");
            sTransitionIn = oProps.get_sProp("TransitionIn", "");
            sTransitionOut = oProps.get_sProp("TransitionOut", "");
            sSpeedIn = oProps.get_sProp("SpeedIn", "");
            sSpeedOut = oProps.get_sProp("SpeedOut", "");
            sChangeSpeed = oProps.get_sProp("ChangeSpeed", "");
            sChangeFade = oProps.get_sProp("ChangeFade", "");
            bShowCloseButton = oProps.get_bProp("ShowCloseButton", false);
            bShowNavArrows = oProps.get_bProp("ShowNavArrows", false);
            bEnableEscapeButton = oProps.get_bProp("EnableEscapeButton", false);
            sReplacementImagePath = oProps.get_sProp("ReplacementImagePath", "");
            sTitleType = oProps.get_sProp("TitleType", "");
            bForceAltText = oProps.get_bProp("ForceAltText", false);

            // The class doubles as the jQuery selector at the end, so an element without one gets
            // group plus its element ID, e.g. group57, keeping galleries of different elements
            // apart.
            if (String.IsNullOrEmpty(sWPFormatCSSClass))
            {
                sWPFormatCSSClass = "group" + lElementID.ToString();
            }

            // With no current catalog ID the element draws nothing and still reports success.
            int lCatalogID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentCatalogID");

            if (lCatalogID == 0)
            {
                return true;
            }

            if (sFancyBoxVersion == "0" || String.IsNullOrEmpty(sFancyBoxVersion))
            {
                string includeDesc = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "WPJ.IncludeDesc", "tdwpportals WP INNER JOIN tdWPPortalJQueryIncludes WPJ ON WPJ.IncludeID = WP.JQueryInclude", "PortalID=" + moPortalInfo.lPortalID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                String supportedVersions = "1.10.2;2.0.3";
                if (supportedVersions.Contains(includeDesc))
                    sFancyBoxVersion = "2.1.5.0";
                else
                    sFancyBoxVersion = "0.1.3.4";
            }



            // A non-empty CustomParameter is used verbatim and suppresses every generated option.
            string sJavaScriptParamter = sCustomParameter;



            if (String.IsNullOrEmpty(sJavaScriptParamter))
            {
                if (sFancyBoxVersion == "0.1.3.4")
                {

                    if (!String.IsNullOrEmpty(sWidth) && !String.IsNullOrEmpty(sHeight))
                    {
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "width", sWidth);
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "height", sHeight);
                    }

                    if (!String.IsNullOrEmpty(sOverlayColor))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "overlayColor", sOverlayColor);

                    if (!String.IsNullOrEmpty(sPadding))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "padding", sPadding);

                    if (bOpacity) sJavaScriptParamter = msAddParam(sJavaScriptParamter, "opacity", "true");
                    if (bCyclic) sJavaScriptParamter = msAddParam(sJavaScriptParamter, "cyclic", "true");

                    // A comma in OverlayOpacity is turned into a dot, so 0,3 reaches the script as
                    // '0.3'.
                    if (!String.IsNullOrEmpty(sOverlayOpacity))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "overlayOpacity", sOverlayOpacity.Replace(",", "."));
                    if (!String.IsNullOrEmpty(sTransitionIn))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "transitionIn", sTransitionIn);
                    if (!String.IsNullOrEmpty(sTransitionOut))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "transitionOut", sTransitionOut);
                    if (!String.IsNullOrEmpty(sSpeedIn))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "speedIn", sSpeedIn);

                    if (!String.IsNullOrEmpty(sSpeedOut))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "speedOut", sSpeedOut);

                    if (!String.IsNullOrEmpty(sChangeSpeed))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "changeSpeed", sChangeSpeed);

                    if (!String.IsNullOrEmpty(sChangeFade))
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "changeFade", sChangeFade);
                    if (!bShowCloseButton) sJavaScriptParamter = msAddParam(sJavaScriptParamter, "showCloseButton", "false");
                    if (!bShowNavArrows) sJavaScriptParamter = msAddParam(sJavaScriptParamter, "showNavArrows", "false");
                    if (!bEnableEscapeButton) sJavaScriptParamter = msAddParam(sJavaScriptParamter, "enableEscapeButton", "false");
                    // A title type switches titles on and uses that type as their position.
                    if (sTitleType.bIsNotNullOrEmpty())
                    {
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "titleShow", "true");
                        sJavaScriptParamter = msAddParam(sJavaScriptParamter, "titlePosition", sTitleType);
                    }

                }
                else
                    sJavaScriptParamter = msBuildParamString(sPadding, bCyclic, sTransitionIn, sTransitionOut, sTransitionChange, sSpeedIn, sSpeedOut, sCyclicSpeed, sChangeSpeed, bShowCloseButton, bShowNavArrows, bEnableEscapeButton, sOverlayColor, sOverlayOpacity, sTitleType);
            }



            string sMainImageURL = "";

            bool bSSL = false;
            bool bAbsolute = true;

            // Without the portal's absolute-link flag the path helper gets SSL false and true as
            // its last argument; with it, the portal's own SSL flag and false.
            if (moPortalInfo.bUseAbsoluteLinks)
            {
                bSSL = moPortalInfo.bSSL;
                bAbsolute = false;
            }



            // Both queries share this join and base filter: image documents referenced to this
            // catalog with reference type 3 and a PrivateDocID that is null or not positive.
            string sFrom = "tdDocuments d INNER JOIN tdDocumentReferences dr ON d.DocumentID=dr.DocumentID INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID INNER JOIN tsDocumentTypes dt ON d.DocumentType=dt.DocumentTypeID";
            string sWhere = "dt.DocumentType='image' AND drt.TypeID=3 AND dr.ReferenceID=" + lCatalogID.ToString() + " AND ISNULL(d.PrivateDocID,0)<=0";

            // The preview query adds only the preview group to the base filter. The gallery group
            // is added to sWhere afterwards, so it never limits the preview. The first preview
            // record by DocumentDate becomes the thumbnail.
            if (sDocumentGroupPreview.bIsNotNullOrEmpty())
            {
                string strDocumentType = "";
                Recordset oPreviewRS = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo,
                                                                        "d.DocumentID",
                                                                        sFrom,
                                                                        sWhere.gsClauseAnd("d.DocumentGroup=" + sDocumentGroupPreview.gs2Sql()),
                                                                        "", "d.DocumentDate", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!oPreviewRS.EOF)
                    sMainImageURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bSSL, oPreviewRS["DocumentID"].lValue, false, "", ref strDocumentType, "", bAbsolute);
            }

            // The gallery group is quoted through gsStr2Sql before it joins the filter.
            if (sDocumentGroup.bIsNotNullOrEmpty())
                sWhere += " AND d.DocumentGroup=" + DataTools.gsStr2Sql(sDocumentGroup);

            Int32 iCurrentIndex = 0;
            // DescTemplate, if set, shapes each title: $1 becomes iCurrentIndex, $2 the image
            // count and $3 the document description.
            String strDescTemplate = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "DescTemplate", false);

            Recordset oImageRS = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo,
                                                                "d.DocumentID, d.DocumentDesc",
                                                                sFrom, sWhere, "", "d.DocumentDate", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The count feeds $2 in titles and decides after the loop between the replacement
            // image and the script output.
            Int32 iNumberOfImages = oImageRS.RecordCount;

            String strAltText = string.Empty;
            while (!oImageRS.EOF)
            {
                // Alt text is looked up per document in the portal language, with ForceAltText
                // passed through to that lookup.
                strAltText = Toolfunctions.gsGetDocumentAltText(moPortalInfo, oImageRS["DocumentID"].lValue, moPortalInfo.sLanguage, bForceAltText);
                string sDocumentType = "";
                string sImageURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bSSL, oImageRS["DocumentID"].lValue, false, "", ref sDocumentType, "", bAbsolute);


                osHTML.bAppend("<a");
                // Each anchor carries the element's class, which the closing selector matches. It
                // also gets the same rel of element name plus catalog ID, e.g. Gallery1_8, shared
                // by every image this element writes.
                osHTML.bAppend(" id=\"" + this.sElementName + "_img" + oImageRS.AbsolutePosition.ToString() + "\"");
                if (!String.IsNullOrEmpty(sWPFormatCSSClass)) osHTML.bAppend(" class=\"" + sWPFormatCSSClass + "\" ");
                osHTML.bAppend(" rel=\"" + this.sElementName + "_" + lCatalogID.ToString() + "\"");
                osHTML.bAppend(" href=\"" + sImageURL + "\"");
                if (sTitleType.bIsNotNullOrEmpty())
                {
                    String strTitleText = "";
                    if (strDescTemplate.bIsNullOrEmpty())
                        strTitleText = oImageRS["DocumentDesc"].sValue;
                    else
                    {
                        strTitleText = strDescTemplate;
                        strTitleText = StringFunctions.Replace(strTitleText, "$1", iCurrentIndex, true);
                        strTitleText = StringFunctions.Replace(strTitleText, "$2", iNumberOfImages, true);
                        strTitleText = StringFunctions.Replace(strTitleText, "$3", oImageRS["DocumentDesc"].sValue, true);
                    }
                    // Double quotes are removed from the title so it cannot end the attribute
                    // early.
                    osHTML.bAppend(" title=\"" + StringFunctions.Replace(strTitleText, "\"", "", true) + "\" ");
                }
                if (!String.IsNullOrEmpty(strAltText)) osHTML.bAppend(" alt=\"" + strAltText + "\" ");
                osHTML.bAppend(">" + StringFunctions.vbCrLf());
                // Only the anchor at AbsolutePosition 0 holds an img; the others stay empty and
                // are reached through the gallery. A preview URL, when found, replaces that
                // anchor's thumbnail but not its href.
                if (oImageRS.AbsolutePosition == 0)
                {
                    if (sMainImageURL.bIsNullOrEmpty())
                        sMainImageURL = sImageURL;

                    // The img tag stays open until the optional class is added on the next line.
                    osHTML.bAppend("<img src=\"" + sMainImageURL + "\" alt=\"" + strAltText + "\" width=\"" + sImageWidth + "\" height=\"" + sImageHeight + "\" " + StringFunctions.vbCrLf());
                    if (!String.IsNullOrEmpty(sWPFormatCSSClassImg)) osHTML.bAppend(" class=\"" + sWPFormatCSSClassImg + "\" ");
                    osHTML.bAppend(" />" + StringFunctions.vbCrLf());
                }

                osHTML.bAppend("</a>" + StringFunctions.vbCrLf());


                oImageRS.MoveNext();
            }

            // With no images and a replacement path, a plain img under the portal image path is
            // written, e.g. nophoto.png becomes that path plus /nophoto.png, and no script
            // follows.
            if (oImageRS.RecordCount < 1 && sReplacementImagePath.bIsNotNullOrEmpty())
            {
                sReplacementImagePath = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sReplacementImagePath;
                osHTML.bAppend("<img src=\"" + sReplacementImagePath + "\" alt=\"\" width=\"" + sImageWidth + "\" height=\"" + sImageHeight + "\" " + StringFunctions.vbCrLf());
                if (!String.IsNullOrEmpty(sWPFormatCSSClassImg)) osHTML.bAppend(" class=\"" + sWPFormatCSSClassImg + "\" ");
                osHTML.bAppend(" />" + StringFunctions.vbCrLf());
            }
            if (oImageRS.RecordCount > 0)
            {
                // The script and stylesheet includes follow the resolved build, so the library
                // that loads matches the option format chosen earlier.
                if (sFancyBoxVersion == "2.1.5.0")
                {
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.pack.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.css");
                }
                else
                {
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.easing-1.3.pack.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.css");
                }
                osHTML.bAppend("<script type=\"text/javascript\">" + StringFunctions.vbCrLf());
                osHTML.bAppend("$(document).ready(function() { ");
                // Class words are joined by dots into a selector requiring all of them, e.g.
                // 'group12 wide' gives a.group12.wide; repeated spaces are dropped.
                osHTML.bAppend("$(\"a." + string.Join(".", sWPFormatCSSClass.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) + "\").fancybox(");
                // Options are wrapped in braces only when present; otherwise fancybox is called
                // with no argument.
                if (!String.IsNullOrEmpty(sJavaScriptParamter))
                    osHTML.bAppend("{" + sJavaScriptParamter + "}");
                osHTML.bAppend("); });");
                osHTML.bAppend("</script>" + StringFunctions.vbCrLf());
            }


            return true;
        }

        string msBuildParamString(string sPadding,
                                         bool bAutoPlay,
                                         string sOpenEfect,
                                         string sCloseEffect,
                                         string sChangeEffect,
                                         string sOpenSeepd,
                                         string sCloseSpeed,
                                         string sCyclicSpeed,
                                         string sChangeSpeed,
                                         bool bCloseBtn,
                                         bool bArrows,
                                         bool bEscapeBtn,
                                         string sOverlayColor,
                                         string sOverlayOpacity,
                                         string sTitlePosition
            )
        {
            string sParamString = "";

            sParamString += " padding : " + DataTypeFunctions.glCInt(sPadding) + ",";

            if (DataTypeFunctions.gbCBool(bAutoPlay)) sParamString += " autoPlay : true, playSpeed : " + DataTypeFunctions.glCInt(sCyclicSpeed) + ", ";

            sParamString += " openEffect : '" + sOpenEfect + "',";
            sParamString += " nextEffect : '" + sChangeEffect + "',";
            sParamString += " prevEffect : '" + sChangeEffect + "',";
            sParamString += " closeEffect : '" + sCloseEffect + "',";

            sParamString += " openSpeed : " + DataTypeFunctions.glCInt(sOpenSeepd) + ",";
            sParamString += " closeSpeed : " + DataTypeFunctions.glCInt(sCloseSpeed) + ",";
            sParamString += " nextSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";
            sParamString += " prevSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";

            // Disabled buttons emit explicit false or null values; enabled ones add nothing.
            if (!DataTypeFunctions.gbCBool(bCloseBtn)) sParamString += " closeBtn : false,";
            if (!DataTypeFunctions.gbCBool(bArrows)) sParamString += " arrows : false,";
            if (!DataTypeFunctions.gbCBool(bEscapeBtn)) sParamString += " close : null,";


            sParamString += " helpers : { ";

            sParamString += " overlay : { ";
            sParamString += " css : { 'background': '" + sOverlayColor + "' } ";
            sParamString += " }, ";

            sParamString += " title : { ";
            sParamString += " type : '" + sTitlePosition + "'";
            sParamString += " } ";

            sParamString += " } ";

            return sParamString;
        }

        /// <summary>
        /// Appends one name:value pair to a comma-separated list, with no leading comma when the
        /// list is empty. Speed names are converted with glCInt and left unquoted, literal true or
        /// false stay unquoted, and anything else is single-quoted. Adding width 560 and then
        /// opacity true to an empty list gives 'width':'560','opacity':true.
        /// </summary>
        string msAddParam(string sParamList, string sParamName, string sParamValue)
        {
            if (!String.IsNullOrEmpty(sParamList)) sParamList += ",";

            if (sParamName == "speedIn" || sParamName == "speedOut" || sParamName == "changeSpeed")
                sParamList += "'" + sParamName + "':" + DataTypeFunctions.glCInt(sParamValue);
            else
                if (sParamValue == "false" || sParamValue == "true")
                sParamList += "'" + sParamName + "':" + sParamValue;
            else
                sParamList += "'" + sParamName + "':'" + sParamValue + "'";

            return sParamList;
        }

        /// <summary>
        /// Stores default property values for a newly inserted element, with booleans written as
        /// the strings 0 or -1. FancyBoxVersion 0 makes bDraw pick the build from the portal's
        /// jQuery include. Returns true whatever the individual writes return.
        /// </summary>
        public override bool bOnInsertNewElement(Sys.Data.ClientInfo oClientInfo)
        {

            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Opacity", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Cyclic", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowCloseButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowNavArrows", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "EnableEscapeButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionIn", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionOut", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeFade", "fast");

            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Width", "560");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Height", "240");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionChange", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "CyclicSpeed", "3000");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayColor", "#666");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayOpacity", "0.3");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "FancyBoxVersion", "0");

            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedIn", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedOut", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeSpeed", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Padding", "10");

            return true;
        }
    }

}
