/*
 * Renders a bxSlider carousel. Each allowed child element becomes one list item inside a ul with
 * its own class. The slider's script and stylesheet go into the page header, and a document-ready
 * script starts the slider on that ul. The slider options come either verbatim from the Params
 * property or from individual properties through msBuildParameterString. bOnInsertNewElement
 * stores the default property values, under the names that builder later reads back.
 */
using System;

using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
	public class ContentSlider : WPElement
	{
		public override bool bDraw(FastString osHTML)
		{
			string sClasses, sClassesFunc, sParams;
			bool bEasing, bFitVideo;
			FastRecordset RsElements;

			if (bReadProps() == false) return false;
			
			// The outer div's classes come from WPFormatsMainClassExt, or from MainClass only when
			// that is empty.
			sClasses = oProps.get_sProp("WPFormatsMainClassExt", "");
			if (string.IsNullOrEmpty(sClasses)) sClasses = oProps.get_sProp("MainClass", "");
			
			sParams = oProps.get_sProp("Params", "");
			bEasing = oProps.get_bProp("JSEasing", false);
			bFitVideo = oProps.get_bProp("JSFitVideos", false);
			// A non-empty Params property is used unchanged as the option list, and the individual
			// option properties are then ignored.
			if (string.IsNullOrEmpty(sParams)) sParams = msBuildParameterString(oProps);

			// The ul gets a class derived from the element name, e.g. "wfSlider1Class" for element
			// Slider1, so each slider on a page has its own selector for the script below.
			sClassesFunc = "wf" + sElementName + "Class";

			moPortalInfo.gbAddHeaderScriptInclude("/web/bxSlider.4.1.2/jquery.bxslider.min.js");
			moPortalInfo.gbAddHeaderScriptInclude("/web/bxSlider.4.1.2/jquery.bxslider.css");

			// The easing and FitVids plugins are added to the header only when their flags are
			// set; the core bxSlider files are always added.
			if (bEasing)
				moPortalInfo.gbAddHeaderScriptInclude("/web/bxSlider.4.1.2/plugins/jquery.easing.1.3.js");
			if (bFitVideo)
				moPortalInfo.gbAddHeaderScriptInclude("/web/bxSlider.4.1.2/plugins/jquery.fitvids.js");	
			

			osHTML.bAppend("<div id=\"" + sElementName + "\" ");
			if (!string.IsNullOrEmpty(sClasses)) osHTML.bAppend(" class=\"" + sClasses + "\" ");
			osHTML.bAppend(">");
			
			osHTML.bAppend("<ul style='padding: 0px; margin: 0px;' class=\"" + sClassesFunc + "\">");

			// The children are the tdWPElements rows whose ParentElement is this element, in
			// ElementIndex order; only column 0, the ElementID, is read from each row.
			RsElements = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "ElementID", "tdWPElements", "ParentElement=" + lElementID, "", "ElementIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!RsElements.EOF)
			{
				// A child the current visitor may not see is skipped without an li, so it leaves
				// no empty slide. MoveNext has to come before continue, or the loop would never
				// advance.
				if (!WPElement.gbElementIsAllowed(moPortalInfo, RsElements[0].lValue))
				{
					RsElements.MoveNext();
					continue;
				}
				osHTML.bAppend("<li>");
				bDrawElement(osHTML, RsElements[0].lValue);
				osHTML.bAppend("</li>");
				
				RsElements.MoveNext();
			}

			osHTML.bAppend("</ul>");
			osHTML.bAppend("</div>");

			osHTML.bAppend("<script>");
			osHTML.bAppend("$(document).ready(function(){");

			osHTML.bAppend("$('." + sClassesFunc + "').bxSlider(");
			// With no options, bxSlider() is called without an argument; otherwise the list is
			// wrapped in braces to form an object literal.
			if (!string.IsNullOrEmpty(sParams)) osHTML.bAppend(" { " + sParams + " } ");
			osHTML.bAppend(");");

			osHTML.bAppend("});");
			osHTML.bAppend("</script>");

			return true;
		}

		/// <summary>
		/// Turns the slider properties into the body of a JavaScript object literal. Options that
		/// are off unless set (auto, captions, ticker and so on) are written only when true.
		/// infiniteLoop, useCSS, pager and controls are written only when false. Numbers are
		/// written only when above 0 and strings only when non-empty; an option not written is left
		/// out of the call entirely.
		/// </summary>
		private static string msBuildParameterString(DynamicObject oProbs)
		{
			FastString oJSParams = new FastString();
			int lSpeed, lPause, lSlideMargin;
			string sEasing, sMode;
			bool bAuto, bRandomStart, bInfiniteLoop, bCaptions, bTricker, bTickerHover;
			bool bAdaptiveHeight, bVideo, bUseCSS, bPager, bControls, bAutoControls, bAutoHover;
			string sPagerType;
			int   lMinSlides, lMaxSlides, lMoveSlides, lSlideWidth;

			lSpeed = oProbs.get_lProp("speed", 0);
			lPause = oProbs.get_lProp("pause", 0);
			lSlideMargin = oProbs.get_lProp("slideMargin", 0);
			sEasing = oProbs.get_sProp("easing", "");
			sMode = oProbs.get_sProp("mode", "");
			bAuto = oProbs.get_bProp("auto", false);
			bRandomStart = oProbs.get_bProp("randomStart", false);
			bInfiniteLoop = oProbs.get_bProp("infiniteLoop", false);
			bCaptions = oProbs.get_bProp("captions", false);
			bTricker = oProbs.get_bProp("ticker", false);
			bTickerHover = oProbs.get_bProp("tickerHover", false);
			bAdaptiveHeight = oProbs.get_bProp("adaptiveHeight", false);
			bVideo = oProbs.get_bProp("video", false);
			bUseCSS = oProbs.get_bProp("useCSS", false);
			bPager = oProbs.get_bProp("pager", false);
			bControls = oProbs.get_bProp("controls", false);
			sPagerType = oProbs.get_sProp("pagerType", "");
			bAutoControls = oProbs.get_bProp("autoControls", false);
			bAutoHover = oProbs.get_bProp("autoHover", false);
			lMinSlides = oProbs.get_lProp("minSlides", 0);
			lMaxSlides = oProbs.get_lProp("maxSlides", 0);
			lMoveSlides = oProbs.get_lProp("moveSlides", 0);
			lSlideWidth = oProbs.get_lProp("slideWidth", 0);

			if (bAuto) oJSParams.bAppend(", auto: true");
			if (bRandomStart) oJSParams.bAppend(", randomStart : true");
			if (bCaptions) oJSParams.bAppend(", captions: true");
			if (bTricker) oJSParams.bAppend(", ticker: true");
			if (bTickerHover) oJSParams.bAppend(", tickerHover: true");
			if (bAdaptiveHeight) oJSParams.bAppend(", adaptiveHeight: true");
			if (bVideo) oJSParams.bAppend(", video: true");
			if (bAutoControls) oJSParams.bAppend(", autoControls: true");
			if (bAutoHover) oJSParams.bAppend(", autoHover: true");

			if (!bInfiniteLoop) oJSParams.bAppend(", infiniteLoop: false");
			if (!bUseCSS) oJSParams.bAppend(", useCSS: false");
			if (!bPager) oJSParams.bAppend(", pager: false");
			if (!bControls) oJSParams.bAppend(", controls: false");
			
			// The numeric options go in unquoted, while mode, easing and pagerType below are
			// wrapped in single quotes as JavaScript strings.
			if (lPause > 0) oJSParams.bAppend(", pause: " + lPause.ToString());
			if (lSpeed > 0) oJSParams.bAppend(", speed: " + lSpeed.ToString());
			if (lSlideMargin > 0) oJSParams.bAppend(", slideMargin: " + lSlideMargin.ToString());
			if (lMinSlides > 0) oJSParams.bAppend(", minSlides: " + lMinSlides.ToString());
			if (lMaxSlides > 0) oJSParams.bAppend(", maxSlides: " + lMaxSlides.ToString());
			if (lMoveSlides > 0) oJSParams.bAppend(", moveSlides: " + lMoveSlides.ToString());
			if (lSlideWidth > 0) oJSParams.bAppend(", slideWidth: " + lSlideWidth.ToString());

			if (!string.IsNullOrEmpty(sMode)) oJSParams.bAppend(", mode: '" + sMode + "'");
			if (!string.IsNullOrEmpty(sEasing)) oJSParams.bAppend(", easing: '" + sEasing + "'");
			if (!string.IsNullOrEmpty(sPagerType)) oJSParams.bAppend(", pagerType: '" + sPagerType + "'");

			// Every entry starts with ", ", so trimming the leading comma gives a list such as "
			// auto: true, pause: 4000" for auto on and pause 4000. The result is empty only when
			// infiniteLoop, useCSS, pager and controls are all set and nothing else is.
			return oJSParams.sString.TrimStart(',');
		}

		/// <summary>
		/// Members eines neuen Sliders initialisieren und Standardwerte setzen
		/// </summary>
		/// <param name="oClientInfo">Backend-Sitzungsdaten</param>
		/// <returns>true wenn erfolgreich, sonnst false</returns>
		public override bool bOnInsertNewElement(ClientInfo oClientInfo)
		{
			// parameterliste aufbauen
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "infiniteLoop", "-1" );
			// These stored values are read back by msBuildParameterString at draw time under the
			// same property names; for example, speed 500 becomes ", speed: 500" and pagerType
			// "full" becomes ", pagerType: 'full'".
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "pager", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "useCSS", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "controls", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "speed", "500");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "pause", "4000");
			EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "pagerType", "full");

			return true;
		}
	}
}
