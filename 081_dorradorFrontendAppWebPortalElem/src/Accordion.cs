/*
 * Renders a container div for child elements, then an inline script that turns that div into a
 * jQuery UI accordion, using the element's name as the div's id.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class Accordion : WPElement
    {
        public override bool bDraw(FastString osHTML)
        {
			string sClasses;

			if  (bReadProps() == false) return false;

			// get and prepare properties
			sClasses = oProps.get_sProp("WPFormatExt", "");
			// The CSS classes come from WPFormatExt and fall back to Class only when that is
			// empty; with neither set, no class attribute is written.
			if (sClasses.bIsNullOrEmpty()) sClasses = oProps.get_sProp("Class", "");

			osHTML.bAppend("<div");
			osHTML.bAppend(" id=\"" + sElementName + "\"");
			if (sClasses.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClasses + "\"");
			osHTML.bAppend(">" + StringFunctions.vbCrLf());

			// generate html
			bDrawChildElements(osHTML);

			osHTML.bAppend("</div>" + StringFunctions.vbCrLf());

			osHTML.bAppend("<script type=\"text/javascript\">" + StringFunctions.vbCrLf());
			// The script comes after the closing div, so the id it selects already exists in the
			// page when the script runs.
			osHTML.bAppend("$(\"#" + this.sElementName + "\").accordion();" + StringFunctions.vbCrLf());
			osHTML.bAppend("</script>" + StringFunctions.vbCrLf());

			return true;
        }
    }
}
