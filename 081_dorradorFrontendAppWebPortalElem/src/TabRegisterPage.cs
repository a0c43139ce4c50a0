/*
 * Wraps the element's child elements in a div whose id is the element name. The class comes from
 * WPFormatExt, or from Class when that is empty, and the attribute is left out when both are
 * empty.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
	public class TabRegisterPage : dorrador.FrontendApp.WebPortal.Base.WPElement
	{
		public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
		{
			string sClass;
			if (!this.bReadProps())
			{
				return false;
			}
			dorrador.Sys.Tools.DynamicObject oProps = this.oProps;
			sClass = oProps.get_sProp("WPFormatExt", "");
			if (sClass.bIsNullOrEmpty())
			{
				sClass = oProps.get_sProp("Class", "");
			}
			osHTML.bAppend("<div");
			osHTML.bAppend(" id=\"" + this.sElementName + "\"");
			if (sClass.bIsNotNullOrEmpty())
			{
				osHTML.bAppend(" class=\"" + sClass + "\"");
			}
			osHTML.bAppend(">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			this.bDrawChildElements(osHTML);
			osHTML.bAppend("</div>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			return true;
		}
	}
}
