using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Main;
using dorrador.FrontendApp.WebPortal.BaseUpdates;


namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class Fancybox : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {
            string sClasses , sImageClasses, sWidth, sHeight;
            string sLink, sOverlayColor, sPadding;
            bool   bOpacity, bCyclic;
            string sOverlayOpacity, sTransitionIn, sTransitionOut;
            string sSpeedIn, sSpeedOut, sChangeSpeed, sChangeFade;
			bool   bShowCloseButton, bShowNavArrows, bEnableEscapeButton;
            string sTitleType;
            string sImgListLink, sCaption,sFancyboxVersion;
            string sURLParamList, sFancyboxJSParamList, sCyclicSpeed, sTransitionChange;
            string sDescriptionTemplate;

			if (bReadProps() == false) return false;

			// get and prepare properties
			sClasses = oProps.get_sProp("WPFormatExt", "");
			if (sClasses.bIsNullOrEmpty()) sClasses = oProps.get_sProp("Class", "");
			sImageClasses = oProps.get_sProp("WPFormatImgExt", "");
			// The image classes apply only to the thumbnail img, not to the anchors, which use the
			// classes read just above.
			if (sImageClasses.bIsNullOrEmpty()) sImageClasses = oProps.get_sProp("ClassImg", "");
			sFancyboxVersion = oProps.get_sProp("FancyBoxVersion", "");
            sURLParamList = oProps.get_sProp("CustomParameter", "");
            sCyclicSpeed = oProps.get_sProp("CyclicSpeed", "");
            sTransitionChange = oProps.get_sProp("TransitionChange", "");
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
            sTitleType = oProps.get_sProp("TitleType", "");
            
            // LinkText serves as the img alt text, and as the visible link content when no
            // thumbnail image is set.
            sLink = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "LinkText", false);

    
            // "0", which bOnInsertNewElement stores, and an empty value both mean the version is
            // chosen automatically.
            if (sFancyboxVersion == "0" || string.IsNullOrEmpty(sFancyboxVersion) )
            {
                // Reads the IncludeDesc of the jQuery include assigned to this portal, by joining
                // the portal table with its jQuery include table on the include id.
                string sJQueryVersion = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo,
                    "WPJ.IncludeDesc", "tdwpportals WP INNER JOIN tdWPPortalJQueryIncludes WPJ ON WPJ.IncludeID = WP.JQueryInclude", "PortalID=" + moPortalInfo.lPortalID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if ("1.10.2;2.0.3".Contains(sJQueryVersion))
                    sFancyboxVersion = "2.1.5.0";
                else
                    sFancyboxVersion = "0.1.3.4";
            }
            
            // Ohne Klassenname weisen alle Fancybox-Links dieselbe Klasse auf
            if (string.IsNullOrEmpty(sClasses)) sClasses = "group" + lElementID;
        
            
            int lImgCount = 0;
            // DescTemplate may contain $1 and $2, which each anchor's caption replaces with the
            // running image number and the total count.
            sDescriptionTemplate = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "DescTemplate", false);
      
		
            Recordset rsImgList = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "*", "tdWPPictureLists", "ElementID=" + lElementID, "", "OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The rows come in OrderIndex order, and iCnt holds the total row count for the "of n"
            // part of the captions.
            int iCnt = rsImgList.RecordCount;

            while (!rsImgList.EOF)
			{
                lImgCount += 1;
                sImgListLink = rsImgList["PicturePath"].sValue;
                // A stored picture path is prefixed with the portal image path and a "/"; an empty
                // path gives an empty href.
                if (sImgListLink.bIsNotNullOrEmpty())
                    sImgListLink = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sImgListLink;
                else
                    sImgListLink = "";
                
                osHTML.bAppend("<a");
                // Each anchor id appends the row's AbsolutePosition to the element name, e.g.
                // Gallery_img2, so the ids stay distinct within the element.
                osHTML.bAppend(" id=\"" + this.sElementName + "_img" + rsImgList.AbsolutePosition + "\"");
                if (!string.IsNullOrEmpty(sClasses)) osHTML.bAppend(" class=\"" + sClasses + "\" ");
                // The rel value is the same element name on every anchor, which is what ties the
                // anchors into one gallery.
                osHTML.bAppend(" rel=\"" + this.sElementName + "\"");
                osHTML.bAppend(" href=\"" + sImgListLink + "\"");
                // Titles are written only when TitleType is set, the same switch that turns on
                // titles in the option list.
                if (sTitleType.bIsNotNullOrEmpty())
	            {
                    // Without a template, the third of five pictures gets the caption "3 / 5";
                    // with the template "Bild $1 von $2" it gets "Bild 3 von 5".
                    if (sDescriptionTemplate.bIsNullOrEmpty())
                        sCaption = lImgCount + " / " + iCnt; 
                    else
                    {
                        sCaption = sDescriptionTemplate;
                        sCaption = StringFunctions.Replace(sCaption, "$1", lImgCount, true);
                        sCaption = StringFunctions.Replace(sCaption, "$2", iCnt, true);
                    }
                    // Double quotes are removed from the caption so it cannot end the title
                    // attribute early.
                    osHTML.bAppend(" title=\"" + StringFunctions.Replace(sCaption, "\"","",true) + "\" ");
	            }
                osHTML.bAppend(">");
			
                // Only the anchor at AbsolutePosition 0 gets visible content; the other anchors
                // stay empty and only join the group.
                if (rsImgList.AbsolutePosition == 0)
                {
                    // ImagePath is read from moProps. When set, it becomes a thumbnail img;
                    // otherwise LinkText is shown. With neither, edit mode shows a translated hint
                    // asking for an image or link text, and outside edit mode the anchor stays
                    // empty.
                    sImgListLink = moProps.get_sProp("ImagePath", "");

                    if (!string.IsNullOrEmpty(sImgListLink))
                    {
                        sImgListLink = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sImgListLink;
                        osHTML.bAppend("<img src=\"" + sImgListLink + "\" alt=\"" + sLink + "\" ");
                        if (!string.IsNullOrEmpty(sImageClasses)) osHTML.bAppend(" class=\"" + sImageClasses + "\" ");
                        osHTML.bAppend("/>");
                    }
					else if (!string.IsNullOrEmpty(sLink))
						osHTML.bAppend(sLink);
					else if (moPortalInfo.bInEditMode)
						osHTML.bAppend("{ " + Dictionary.gsTranslate(moPortalInfo.oClientInfo, "Bitte geben Sie ein Bild oder einen Link-Text an") + " }");
                }
            
                osHTML.bAppend("</a>" + StringFunctions.vbCrLf());
                rsImgList.MoveNext();
            }


            // Abschnitt der sich je Fancybox-Version unterscheidet vorbereiten
           sFancyboxJSParamList = sURLParamList;

           // When CustomParameter is set, it is used verbatim as the option list, and none of the
           // individual properties below are read.
           if (string.IsNullOrEmpty(sFancyboxJSParamList))
           {
           
               if (sFancyboxVersion == "0.1.3.4")
               {
                   // Width and height are passed only as a pair; if either one is missing, both
                   // are left out.
                   if (!string.IsNullOrEmpty(sWidth) && !string.IsNullOrEmpty(sHeight))
                   {
                       sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "width", sWidth);
                       sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "height", sHeight);
                   }
                   if (!string.IsNullOrEmpty(sOverlayColor)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "overlayColor", sOverlayColor);
                   if (!string.IsNullOrEmpty(sPadding)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "padding", sPadding);
                   if (bOpacity) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "opacity", "true");
                   if (bCyclic) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "cyclic", "true");
                   // A value entered with a decimal comma, such as "0,3", is passed as "0.3".
                   if (!string.IsNullOrEmpty(sOverlayOpacity)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "overlayOpacity", StringFunctions.Replace(sOverlayOpacity, ",", ".", true));
                   if (!string.IsNullOrEmpty(sTransitionIn)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "transitionIn", sTransitionIn);
                   if (!string.IsNullOrEmpty(sTransitionOut)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "transitionOut", sTransitionOut);
                   if (!string.IsNullOrEmpty(sSpeedIn)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "speedIn", sSpeedIn);
                   if (!string.IsNullOrEmpty(sSpeedOut)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "speedOut", sSpeedOut);
                   if (!string.IsNullOrEmpty(sChangeSpeed)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "changeSpeed", sChangeSpeed);
                   if (!string.IsNullOrEmpty(sChangeFade)) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "changeFade", sChangeFade);
                   // The close button, the navigation arrows and the Escape key are on unless
                   // turned off, so only a false setting is written.
                   if (!bShowCloseButton) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "showCloseButton", "false");
                   if (!bShowNavArrows) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "showNavArrows", "false");
                   if (!bEnableEscapeButton) sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "enableEscapeButton", "false");
                   // TitleType both switches titles on and gives their position.
                   if (sTitleType.bIsNotNullOrEmpty())
                   {
                       sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "titleShow", "true");
                       sFancyboxJSParamList = msAddParam(sFancyboxJSParamList, "titlePosition", sTitleType);
                   }
                    
               }
               else
                  sFancyboxJSParamList = msBuildParamString( sPadding ,bCyclic ,
                        sTransitionIn, sTransitionOut, sTransitionChange,sSpeedIn,sSpeedOut,sCyclicSpeed, sChangeSpeed,
                        bShowCloseButton, bShowNavArrows, bEnableEscapeButton,sOverlayColor, sOverlayOpacity, sTitleType);
               
           }

			// generate html
            if (rsImgList.RecordCount > 0)
            {
                if (sFancyboxVersion == "2.1.5.0")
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
                
                osHTML.bAppend("<script type=\"text/javascript\">");
                osHTML.bAppend("$(document).ready(function() { ");
                // The class list becomes a compound selector, so "fancy big" gives a.fancy.big and
                // binds only anchors that carry every class. The default group<ID> class gives a
                // selector unique to this element.
                osHTML.bAppend("$(\"a." + string.Join(".", sClasses.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) + "\").fancybox(");
                // With an empty option list, fancybox() is called without an argument.
                if (!string.IsNullOrEmpty(sFancyboxJSParamList)) osHTML.bAppend("{" + sFancyboxJSParamList + "}");
                osHTML.bAppend("); });");
                osHTML.bAppend("</script>" + StringFunctions.vbCrLf());
                
            }
    
            return true;
        }

        
        /// <summary>
        /// generiert die Parameterliste für den Aufruf von Fancybox 2
        /// </summary>
        private string msBuildParamString(string sPadding, bool bAutoPlay, string sOpenEfect, string sCloseEffect, string sChangeEffect
            , string sOpenSeepd, string sCloseSpeed, string sCyclicSpeed,string sChangeSpeed 
            , bool bCloseBtn, bool bArrows, bool bEscapeBtn, 
             string sOverlayColor , string sOverlayOpacity, string sTitlePosition)
        {
            // Builds the Fancybox 2 option body. Padding, the effects and the speeds are always
            // present. Numeric values pass through glCInt and are written unquoted. One change
            // effect and one change speed serve both next and prev.
            string sParamList = "";
            sParamList += " padding : " + DataTypeFunctions.glCInt(sPadding) + ",";
            // Cyclic becomes autoPlay, with CyclicSpeed written as playSpeed; without it, no
            // autoplay entries appear.
            if (DataTypeFunctions.gbCBool(bAutoPlay))
                sParamList += " autoPlay : true, playSpeed : " + DataTypeFunctions.glCInt(sCyclicSpeed) + ", ";
            sParamList += " openEffect : '" + sOpenEfect + "',";
            sParamList += " nextEffect : '" + sChangeEffect + "',";
            sParamList += " prevEffect : '" + sChangeEffect + "',";
            sParamList += " closeEffect : '" + sCloseEffect + "',";
            sParamList += " openSpeed : " + DataTypeFunctions.glCInt(sOpenSeepd) + ",";
            sParamList += " closeSpeed : " + DataTypeFunctions.glCInt(sCloseSpeed) + ",";
            sParamList += " nextSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";
            sParamList += " prevSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";

            // A hidden close button or hidden arrows are written as false, and a disabled Escape
            // key writes close : null instead of a flag.
            if (!DataTypeFunctions.gbCBool(bCloseBtn)) sParamList += " closeBtn : false,";
            if (!DataTypeFunctions.gbCBool(bArrows)) sParamList += " arrows : false,";
            if (!DataTypeFunctions.gbCBool(bEscapeBtn)) sParamList += " close : null,";

            // Help settings
            sParamList += " helpers : { ";

            //overlay
            sParamList += " overlay : { ";
            // The overlay color goes into the overlay helper's css background, and TitleType
            // becomes the title helper's type. The helpers object is the last entry, so no
            // trailing comma follows it.
            sParamList += " css : { 'background': '" + sOverlayColor + "' } ";
            sParamList += " }, ";
            sParamList += " title : { ";
            
            sParamList += " type : '" + sTitlePosition + "'";
            sParamList += " } ";

            sParamList += " } ";

            return sParamList;
        }

        /// <summary>
        /// ergänzt die Parameterliste für den fancybox-Aufruf um einen Eintrag
        /// </summary>
        private string msAddParam( string sParamList , string sParamName , string sParamValue)
        {
            // A separator comma is added only when the list already has entries, so the first
            // parameter never starts with a comma.
            if (!string.IsNullOrEmpty(sParamList))
                sParamList += ",";

            // Speed parameters pass through glCInt unquoted, "true" and "false" go in unquoted as
            // booleans, and everything else is quoted. For example, an empty list plus
            // ("width","560") gives 'width':'560', and adding ("speedIn","300") then appends
            // ,'speedIn':300.
            if (sParamName == "speedIn" || sParamName == "speedOut" || sParamName == "changeSpeed")
                sParamList += "'" + sParamName + "':" + DataTypeFunctions.glCInt(sParamValue);
            else if (sParamValue == "false" || sParamValue == "true")
                sParamList += "'" + sParamName + "':" + sParamValue;
            else
                sParamList += "'" + sParamName + "':'" + sParamValue + "'";
            return sParamList;
        }

        /// <summary>
        /// Members eines neuen Fancyboxelements initialisieren und Standardwerte setzen
        /// </summary>
        /// <param name="oClientInfo">Backend-Sitzungsdaten</param>
        /// <returns>true wenn erfolgreich, sonnst false</returns>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            // parameterliste aufbauen
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Opacity","0");
            // Defaults for a new gallery are stored under the names bDraw reads, for example
            // SpeedIn 300 and Padding 10. FancyBoxVersion "0" makes bDraw choose the version from
            // the portal's jQuery include.
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Cyclic", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowCloseButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowNavArrows", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "EnableEscapeButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionIn", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionOut", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeFade", "fast");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Width", "560");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Height", "240");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayColor", "#666");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayOpacity", "0.3");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionChange", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "CyclicSpeed", "3000");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedIn", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedOut", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeSpeed", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Padding", "10");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "FancyBoxVersion", "0" );
            return true;
        }
    }
}
