/*
 * Emits a document-ready script that loads more items of another list element through the portal's
 * AJAX tools page. Loading is triggered either by scrolling a page element or by clicking a
 * load-more button rendered here. The list is chosen by the ListID property, and the functions the
 * script calls are taken from the loading script added to the header.
 */
using System.Collections.Generic;

using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class ListReloader : WPElement
    {
		
        public override bool bDraw(FastString osHTML)
        {
			int iListID;
			string sElemRef;
			int lOffset;
			string sImgSource, sImgStyle, sBtnStyle;
			string sAltEvent, sButtonText, sAjaxDispatcher,sListElementName;
      
			if (bReadProps() == false) return false;

			// get and prepare properties
			iListID = oProps.get_lProp("ListID", 0);
			sElemRef = oProps.get_sProp("ScrollElement", "");
			lOffset = oProps.get_lProp("Offset", 0);
			sImgSource = oProps.get_sProp("ImagePath", "");
			sAltEvent = oProps.get_sProp("AlternativeEvent","");
			sButtonText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ButtonText", false);
			
			sImgStyle = oProps.get_sProp("WPFormatImgExt", "");
			if (sImgStyle.bIsNullOrEmpty()) sImgStyle = oProps.get_sProp("ClassImg", "");
			sBtnStyle = oProps.get_sProp("WPFormatButtonExt", "");
			if (sBtnStyle.bIsNullOrEmpty()) sBtnStyle = oProps.get_sProp("ClassButton", "");
			
			// A stored image path is prefixed with the portal image path and a "/"; it is passed
			// to the loading functions together with its style.
			if ( sImgSource.bIsNotNullOrEmpty() )
				sImgSource = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sImgSource;

			// The list element's name is looked up before the ListID check; a ListID of 0 then
			// ends drawing with success and nothing written.
			sListElementName = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + iListID,"", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (iListID == 0) return true;

			// defaultwert falls nicht angegeben
            if (sElemRef.bIsNullOrEmpty()) sElemRef = sListElementName;

            // The dispatcher URL ends with the portal name and a slash, e.g. Key=Shop/ for portal
            // Shop. This URL and the current page id are both passed to the loading functions.
            sAjaxDispatcher = moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + moPortalInfo.sPortalName + "/";

            moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");

			osHTML.bAppend("<script>");
			osHTML.bAppend("$(document).ready(function() { ");

			// An AlternativeEvent of "ButtonClick" binds a click on the fixed id
			// listreloader-button. Any other value binds a scroll handler on the element whose id
			// is ScrollElement, which defaults to the list element's name, and passes Offset to
			// the position check.
			if (sAltEvent == "ButtonClick")
				osHTML.bAppend("$('#listreloader-button').on('click', function(event) {  gAppendFormListItems(event, " + iListID.ToString() + ",'" + sListElementName + "','" + sAjaxDispatcher + "', " + this.moPage.lCurrentPageID.ToString() + ",'" + sImgSource + "','" + sImgStyle + "'); });");
			else		
				osHTML.bAppend(" $('#" + sElemRef + "').bind('scroll', function(event) {  gCheckScrollPosition(event, " + iListID.ToString() + ",'" + sListElementName + "', " + lOffset.ToString() + ",'" + sAjaxDispatcher + "', " + this.moPage.lCurrentPageID.ToString() + ",'" + sImgSource + "','" + sImgStyle + "');  });");
			
			osHTML.bAppend("});");
			osHTML.bAppend("</script>");
		
		if (sAltEvent == "ButtonClick")
			{
				// Without a ButtonText, a translated default in the portal's language is used.
				if (sButtonText.bIsNullOrEmpty()) sButtonText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Weitere Einträge laden", moPortalInfo.sLanguage);

				// The page count is read from the portal parameter ListPageCount_ plus the list
				// id, e.g. ListPageCount_7. The button appears only when the count exceeds 1, so a
				// single-page list gets the script but no button.
				int lPageCnt = Toolfunctions.glGetWebPortalParam(moPortalInfo,"ListPageCount_" + iListID.ToString());
				
				// button zeigen, wenn notwendig
				if (lPageCnt > 1)
				{
					// The button uses the same fixed id that the click handler above selects.
					osHTML.bAppend("<button id=\"listreloader-button\" ");
					if (sBtnStyle.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sBtnStyle + "\" ");
					osHTML.bAppend(">");
					osHTML.bAppend(sButtonText);
					osHTML.bAppend("</button>");
				}
			}
		
            return true;
        }
    }
}
