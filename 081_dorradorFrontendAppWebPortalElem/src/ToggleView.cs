/*
 * Renders a switcher with up to three views inside a container div; each view is a clickable label
 * with an optional image and text. bDraw reads the container settings, registers two shared script
 * files and calls mDrawViewNew for views 1 to 3. A view is skipped when it has no target element,
 * or when it has neither image nor text. The starting view comes from a saved portal parameter,
 * then the DefaultView property, then 1, and is passed to gToggleView when the document is ready.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
	public class ToggleView : dorrador.FrontendApp.WebPortal.Base.WPElement
	{
		public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
		{
			string sDefView;
			string sClass;
			int lSpeed;
			string sDefaultImgPath;
			string sURL;
			if (!this.bReadProps())
			{
				return false;
			}
			dorrador.Sys.Tools.DynamicObject oProps = this.oProps;
			lSpeed = oProps.get_lProp("Speed", 0);
			sClass = oProps.get_sProp("WPFormatContainerExt", "");
			if (string.IsNullOrEmpty(sClass))
			{
				sClass = oProps.get_sProp("ClassContainer", "");
			}
			this.moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");
			this.moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalTools.js");
			sDefaultImgPath = Toolfunctions.gsGetImagePath(this.moPortalInfo, true, false);
			// The URL ends with an empty View= value and is written as the SaveURL attribute, so a
			// view number can be appended to it along with this element's ID.
			sURL = this.moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + this.moPortalInfo.sPortalName + "/&Cmd=SaveToggledView&ElementID=" + this.lElementID.ToString() + "&View=";
			osHTML.bAppend("<div id=\"" + this.sElementName + "\" ");
			osHTML.bAppend(" SaveURL=\"" + sURL + "\" ");
			if (!string.IsNullOrEmpty(sClass))
			{
				osHTML.bAppend(" class=\"" + sClass + "\" ");
			}
			osHTML.bAppend(">");
			for (int i = 1; i <= 3; i++)
			{
				this.mDrawViewNew(ref osHTML, i, sDefaultImgPath);
			}
			// Lookup order: a value saved under ToggledView_<ElementID>, e.g. ToggledView_42, then
			// the DefaultView property, then "1". The result is written into the script unquoted,
			// as a number.
			sDefView = Toolfunctions.gsGetWebPortalParam(this.moPortalInfo, "ToggledView_" + this.lElementID.ToString());
			if (string.IsNullOrEmpty(sDefView))
			{
				sDefView = this.oProps.get_sProp("DefaultView", "");
			}
			if (string.IsNullOrEmpty(sDefView))
			{
				sDefView = "1";
			}
			osHTML.bAppend("<script type=\"text/javascript\">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			osHTML.bAppend("$(document).ready(function() { ");
			osHTML.bAppend("gToggleView('" + this.sElementName + "', " + sDefView + "," + lSpeed.ToString() + ");");
			osHTML.bAppend("}); ");
			osHTML.bAppend("</script>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			osHTML.bAppend("<script type=\"text/javascript\">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			// Also publishes the same name, view and speed as the global gToggleViewParams object.
			osHTML.bAppend("var gToggleViewParams={Name:'" + this.sElementName + "', Number: " + sDefView + ", Speed:" + lSpeed.ToString() + "};");
			osHTML.bAppend("</script>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			osHTML.bAppend("</div>");
			return true;
		}

		private void mDrawViewNew(ref dorrador.Sys.Tools.FastString osHTML, int lView, string sDefaultImgPath)
		{
			string sImg;
			string sImgActive;
			string sTitle;
			string sTxt;
			string sClass;
			string sClassActive;
			string sClassText;
			string sClassTextActive;
			string sIDShowElement;
			int lSpeed;
			// Img<n>Element, e.g. Img2Element for view 2, holds the ID of the element this view
			// shows. A value of 0, or no value, means the view is not drawn.
			int lElementID = this.oProps.get_lProp("Img" + lView.ToString() + "Element", 0);
			if (lElementID == 0)
			{
				return;
			}
			// Looks up that element's name with a parameterised query. The name is written into
			// the label's show_element attribute.
			sIDShowElement = dorrador.Sys.Data.DataMethods.gsGetDBValuePQ(this.moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=@ElementID", new QueryParams("ElementID", lElementID), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sClass = this.oProps.get_sProp("WPFormatImgExt", "");
			if (string.IsNullOrEmpty(sClass))
			{
				sClass = this.oProps.get_sProp("ClassImg", "");
			}
			sClassActive = this.oProps.get_sProp("WPFormatImgActiveExt", "");
			if (string.IsNullOrEmpty(sClassActive))
			{
				sClassActive = this.oProps.get_sProp("ClassImgActive", "");
			}
			sClassText = this.oProps.get_sProp("WPFormatTextExt", "");
			if (string.IsNullOrEmpty(sClassText))
			{
				sClassText = this.oProps.get_sProp("ClassText", "");
			}
			sClassTextActive = this.oProps.get_sProp("WPFormatTextActiveExt", "");
			if (string.IsNullOrEmpty(sClassTextActive))
			{
				sClassTextActive = this.oProps.get_sProp("ClassTextActive", "");
			}
			lSpeed = this.oProps.get_lProp("Speed", 0);
			sImg = this.oProps.get_sProp("Img" + lView.ToString(), "");
			if (!string.IsNullOrEmpty(sImg))
			{
				sImg = sDefaultImgPath + "/" + sImg;
			}
			// The active image falls back to the normal image, so img_active_src is never empty
			// when an image is drawn.
			sImgActive = this.oProps.get_sProp("Img" + lView.ToString() + "Active", "");
			if (!string.IsNullOrEmpty(sImgActive))
			{
				sImgActive = sDefaultImgPath + "/" + sImgActive;
			}
			else
			{
				sImgActive = sImg;
			}
			sTitle = this.gsGetShortText("TitleImg" + lView.ToString());
			sTxt = this.gsGetShortText("Text" + lView.ToString());
			// A view that has a target element but neither image nor text produces no markup.
			if (string.IsNullOrEmpty(sImg) && string.IsNullOrEmpty(sTxt))
			{
				return;
			}
			osHTML.bAppend("<label id=\"" + this.sElementName + "_" + lView.ToString() + "\" ");
			osHTML.bAppend(" onclick=\"gToggleView('" + this.sElementName + "'," + lView.ToString() + "," + lSpeed.ToString() + ");\"");
			osHTML.bAppend(" show_element=\"" + sIDShowElement + "\" ");
			osHTML.bAppend(">");
			if (!string.IsNullOrEmpty(sImg))
			{
				osHTML.bAppend("<img id=\"" + this.sElementName + "_" + lView.ToString() + "_Img\"");
				osHTML.bAppend(" src=\"" + sImg + "\" ");
				if (!string.IsNullOrEmpty(sClass))
					osHTML.bAppend(" class=\"" + sClass + "\" ");
				if (!string.IsNullOrEmpty(sTitle))
				{
					osHTML.bAppend(" title=\"" + sTitle + "\" ");
				}
				// Both image states and both class names go onto the tag as attributes, and each
				// is written even when its class is empty.
				osHTML.bAppend(" img_src=\"" + sImg + "\" ");
				osHTML.bAppend(" img_active_src=\"" + sImgActive + "\" ");
				osHTML.bAppend(" default_class=\"" + sClass + "\" ");
				osHTML.bAppend(" active_class=\"" + sClassActive + "\" ");
				osHTML.bAppend(" />");
			}
			if (!string.IsNullOrEmpty(sTxt))
			{
				// The tag that wraps the text comes from the portal's sLabelTag setting.
				osHTML.bAppend("<" + this.moPortalInfo.sLabelTag);
				osHTML.bAppend(" id=\"" + sElementName + "_" + lView.ToString() + "_Text\" ");
				if (!string.IsNullOrEmpty(sClassText))
				{
					osHTML.bAppend(" class=\"" + sClassText + "\" ");
				}
				osHTML.bAppend(" default_class=\"" + sClassText + "\" ");
				osHTML.bAppend(" active_class=\"" + sClassTextActive + "\" ");
				osHTML.bAppend(">");
				osHTML.bAppend(sTxt);
				osHTML.bAppend("</" + this.moPortalInfo.sLabelTag + ">");
			}
			osHTML.bAppend("</label>");
		}

		public override bool bOnInsertNewElement(ClientInfo oClientInfo)
		{
			// New elements start with a Speed of 300, which the onclick calls and the initial
			// gToggleView call pass as their third argument.
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Speed", "300");
			return true;
		}
	}
}
