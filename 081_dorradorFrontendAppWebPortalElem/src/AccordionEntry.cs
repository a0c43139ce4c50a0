/*
 * Writes one accordion section. It emits a heading whose link shows the element's "Text" value,
 * then a div that holds the child elements: the heading-then-panel pair that jQuery UI's accordion
 * reads.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
	public class AccordionEntry : WPElement
	{
		public override bool bDraw(FastString osHTML)
		{
			int i;
			string sHtag,sClasses, sClassesContent;

			if (bReadProps() == false) return false;

			// get and prepare properties
			i = oProps.get_lProp("HeaderLevel", 0);
			// A HeaderLevel below 1, including the default 0, becomes 1, so the tag is at least
			// h1; a level of 3 gives h3.
			if (i < 1) i = 1;
			sHtag = "h" + i.ToString();

			sClasses = oProps.get_sProp("WPFormatExt", "");
			if (sClasses.bIsNullOrEmpty()) sClasses = oProps.get_sProp("Class", "");

			// The content div's classes fall back from WPFormatContentExt to ClassContent,
			// separately from the heading's classes.
			sClassesContent = oProps.get_sProp("WPFormatContentExt", "");
			if (sClassesContent.bIsNullOrEmpty()) sClassesContent = oProps.get_sProp("ClassContent", "");

			osHTML.bAppend("<" + sHtag);
			osHTML.bAppend(" id=\"" + sElementName + "\"");
			if (sClasses.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClasses + "\"");
			osHTML.bAppend(">");
			osHTML.bAppend("<a href=\"#\">");
			// The visible heading text is the element's stored "Text" value, placed inside the
			// link.
			osHTML.bAppend(Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "Text", false));
			osHTML.bAppend("</a>");
			osHTML.bAppend("</" + sHtag + ">" + StringFunctions.vbCrLf());

			// generate html
			osHTML.bAppend("<div");
			if (sClassesContent.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClassesContent + "\"");
			osHTML.bAppend(">" + StringFunctions.vbCrLf());

			bDrawChildElements(osHTML);

			osHTML.bAppend("</div>" + StringFunctions.vbCrLf());
			
			return true;
		}
	}
}
