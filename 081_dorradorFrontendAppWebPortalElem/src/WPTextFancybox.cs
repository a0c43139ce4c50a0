using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
	public class WPTextFancybox : dorrador.FrontendApp.WebPortal.Base.WPElement
	{
		public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
		{
			string sClass;
			string sClassImg;
			bool bOpacity;
			string sOverlayColor;
			string sOverlayOpacity;
			string sPadding;
			bool bAutoPlay;
			bool bShowCloseBtn;
			bool bShowArrows;
			bool bEscapeBtn;
			string sSpeedEffectOpenT;
			string sSpeedEffectCloseT;
			string sSpeedEffectChangeT;
			string sSpeedEffectOpenSp;
			string sSpeedEffectCloseSp;
			string sSpeedEffectChangeSp;
			string sSpeedEffectCyclicSp;
			string sTitlePosition;
			string sDocGroup;
			string sDocGroupPreview;
			string sFancyBoxVersion;
			string sCustomParamList;
			bool bForceText;
			bool bDrawImageOnly;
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
			sClassImg = oProps.get_sProp("WPFormatImgExt", "");
			if (sClassImg.bIsNullOrEmpty())
			{
				sClassImg = oProps.get_sProp("ClassImg", "");
			}
			sDocGroup = oProps.get_sProp("DocumentGroup", "");
			sDocGroupPreview = oProps.get_sProp("DocumentGroupPreview", "");
			sFancyBoxVersion = oProps.get_sProp("FancyBoxVersion", "");
			sCustomParamList = oProps.get_sProp("CustomParameter", "");
			sSpeedEffectCyclicSp = oProps.get_sProp("CyclicSpeed", "");
			sSpeedEffectChangeT = oProps.get_sProp("TransitionChange", "");
			string sImageHeight = oProps.get_sProp("ImageHeight", "");
			string sImageWidth = oProps.get_sProp("ImageWidth", "");
			string sWidth = oProps.get_sProp("Width", "");
			string sHeight = oProps.get_sProp("Height", "");
			sOverlayColor = oProps.get_sProp("OverlayColor", "");
			sPadding = oProps.get_sProp("Padding", "");
			bOpacity = oProps.get_bProp("Opacity", false);
			bAutoPlay = oProps.get_bProp("Cyclic", false);
			sOverlayOpacity = oProps.get_sProp("OverlayOpacity", "");
			sSpeedEffectOpenT = oProps.get_sProp("TransitionIn", "");
			sSpeedEffectCloseT = oProps.get_sProp("TransitionOut", "");
			sSpeedEffectOpenSp = oProps.get_sProp("SpeedIn", "");
			sSpeedEffectCloseSp = oProps.get_sProp("SpeedOut", "");
			sSpeedEffectChangeSp = oProps.get_sProp("ChangeSpeed", "");
			string sChangeFade = oProps.get_sProp("ChangeFade", "");
			bShowCloseBtn = oProps.get_bProp("ShowCloseButton", false);
			bShowArrows = oProps.get_bProp("ShowNavArrows", false);
			bEscapeBtn = oProps.get_bProp("EnableEscapeButton", false);
			sTitlePosition = oProps.get_sProp("TitleType", "");
			bDrawImageOnly = oProps.get_bProp("DrawImageOnly", false);
			bForceText = oProps.get_bProp("ForceAltText", false);
			// With no class set, the anchors get "group<ElementID>", e.g. group42, because the
			// script below selects them by class.
			if (string.IsNullOrEmpty(sClass)) sClass = "group" + this.lElementID.ToString();
			// Without a TextID in the portal parameters the element writes nothing and still
			// reports success.
			int lTextID = Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "TextID");
			if (lTextID == 0)
				return true;
			if (sFancyBoxVersion == "0" || string.IsNullOrEmpty(sFancyBoxVersion))
			{
				string sSetVersion = DataMethods.gsGetDBValue(this.moPortalInfo.oClientInfo,
					"WPJ.IncludeDesc",
					"tdwpportals WP INNER JOIN tdWPPortalJQueryIncludes WPJ ON WPJ.IncludeID = WP.JQueryInclude",
					"PortalID=" + this.moPortalInfo.lPortalID.ToString(),"",PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (("1.10.2;2.0.3").Contains(sSetVersion))
					sFancyBoxVersion = "2.1.5.0";
				else
					sFancyBoxVersion = "0.1.3.4";
			}
			// A non-empty CustomParameter is used verbatim as the option list, and none of the
			// individual properties below are applied.
			string sFancyBoxParamList = sCustomParamList;
			if (string.IsNullOrEmpty(sFancyBoxParamList))
			{
				if (sFancyBoxVersion == "0.1.3.4")
				{
					// Width and height are passed only as a pair; one without the other is
					// dropped.
					if (!string.IsNullOrEmpty(sWidth) && !string.IsNullOrEmpty(sHeight))
					{
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "width", sWidth);
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "height", sHeight);
					}
					if (!string.IsNullOrEmpty(sOverlayColor))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "overlayColor", sOverlayColor);
					if (!string.IsNullOrEmpty(sPadding))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "padding", sPadding);
					if (bOpacity)
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "opacity", "true");
					if (bAutoPlay)
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "cyclic", "true");
					if (!string.IsNullOrEmpty(sOverlayOpacity))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "overlayOpacity", sOverlayOpacity.Replace(",", "."));
					if (!string.IsNullOrEmpty(sSpeedEffectOpenT))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "transitionIn", sSpeedEffectOpenT);
					if (!string.IsNullOrEmpty(sSpeedEffectCloseT))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "transitionOut", sSpeedEffectCloseT);
					if (!string.IsNullOrEmpty(sSpeedEffectOpenSp))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "speedIn", sSpeedEffectOpenSp);
					if (!string.IsNullOrEmpty(sSpeedEffectCloseSp))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "speedOut", sSpeedEffectCloseSp);
					if (!string.IsNullOrEmpty(sSpeedEffectChangeSp))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "changeSpeed", sSpeedEffectChangeSp);
					if (!string.IsNullOrEmpty(sChangeFade))
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "changeFade", sChangeFade);
					// These three switches are written only when turned off, as explicit false
					// values.
					if (!bShowCloseBtn)
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "showCloseButton", "false");
					if (!bShowArrows)
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "showNavArrows", "false");
					if (!bEscapeBtn)
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "enableEscapeButton", "false");
					// Any TitleType turns titles on and is also used as the title position.
					if (!string.IsNullOrEmpty(sTitlePosition))
					{
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "titleShow", "true");
						sFancyBoxParamList = msAddParam(sFancyBoxParamList, "titlePosition", sTitlePosition);
					}
				}
				else
				{
					sFancyBoxParamList = this.msBuildParamString(sPadding, bAutoPlay, sSpeedEffectOpenT, sSpeedEffectCloseT, sSpeedEffectChangeT, sSpeedEffectOpenSp, 
							   sSpeedEffectCloseSp, sSpeedEffectCyclicSp, sSpeedEffectChangeSp, bShowCloseBtn, bShowArrows, bEscapeBtn, 
							   sOverlayColor, sOverlayOpacity, sTitlePosition);
				}
			}
			bool bSSL;
			bool bForceSecure;
			string sImgPath;
			string sDocPath;
			string sLinkedDoc;
			int lImgIndex;
			string sTitle;
			string sWhere;
			string sPath;
			dorrador.Sys.Data.Recordset rsImages;
			sImgPath = "";
			bSSL = false;
			bForceSecure = true;
			// With absolute links, the scheme follows the portal's SSL flag and secure links are
			// not forced. Otherwise bSSL stays false and bForceSecure true. Both values go to
			// every gsGetDocumentPortalPath call below.
			if (this.moPortalInfo.bUseAbsoluteLinks)
			{
				bSSL = this.moPortalInfo.bSSL;
				bForceSecure = false;
			}
			lImgIndex = 0;
			// DescTemplate is the title template. When it has text, $1, $2 and $3 in it are
			// replaced for each image below.
			sTitle = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetElementText(this.moPortalInfo, this.mlElementID, "DescTemplate", false);
			string sSqlFrom = "tdDocuments d "
							   + " INNER JOIN tdWPTextDocuments td ON d.DocumentID=td.DocumentID"
							   + " INNER JOIN tsDocumentTypes dt ON d.DocumentType=dt.DocumentTypeID";
			// Lists only image documents linked to this text with ShowImage=-1 and without a
			// positive PrivateDocID, in td.PosIndex order. Both queries below start from this
			// clause.
			string sBaseWhere = "dt.DocumentType='image' AND td.ShowImage=-1"
							 + " AND td.TextID=" + lTextID.ToString()
							 + " AND ISNULL(d.PrivateDocID,0)<=0";
			sWhere = sBaseWhere;
			if (!string.IsNullOrEmpty(sDocGroup))
			{
				// The group name passes through gs2Sql before it is added to the clause.
				sWhere = sWhere.gsClauseAnd("d.DocumentGroup=" + sDocGroup.gs2Sql());
			}
			if (!string.IsNullOrEmpty(sDocGroupPreview))
			{
				string sLinkedDocVersion = "";
				string sPreview;
				dorrador.Sys.Data.Recordset rsPreview;
				// The preview group is filtered from the base clause rather than sWhere, so
				// DocumentGroup does not restrict it. Only the first row's path is kept, in
				// sImgPath.
				sPreview = sBaseWhere.gsClauseAnd("d.DocumentGroup=" + sDocGroupPreview.gs2Sql());
				rsPreview = DataMethods.grsGetDBRecordset(this.moPortalInfo.oClientInfo, "d.documentid, d.documentdesc", sSqlFrom, sPreview, "", "td.PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!rsPreview.EOF)
				{
					sImgPath = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bSSL, rsPreview["DocumentID"].lValue, false, "", ref sLinkedDocVersion, "", bForceSecure);
				}
			}

			rsImages = DataMethods.grsGetDBRecordset(this.moPortalInfo.oClientInfo, "d.DocumentID, d.DocumentDesc", sSqlFrom, sWhere, "", "td.PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sImgAltText = string.Empty;
			// lImageTot is the value that replaces $2 in the title template.
			int lImageTot = rsImages.RecordCount;
			while (!rsImages.EOF)
			{
				sImgAltText = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetDocumentAltText(this.moPortalInfo, rsImages["DocumentID"].lValue, this.moPortalInfo.sLanguage, bForceText);
				sLinkedDoc = "";
				sDocPath = dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bSSL, rsImages["DocumentID"].lValue, false, "", ref sLinkedDoc, "", bForceSecure);
				osHTML.bAppend("<a");
				osHTML.bAppend(" id=\"" + this.sElementName + "_img" + rsImages.AbsolutePosition.ToString() + "\"");
				if (!string.IsNullOrEmpty(sClass))
					osHTML.bAppend(" class=\"" + sClass + "\" ");
				// All anchors share one rel value built from the element name and TextID, which
				// groups them into a single gallery.
				osHTML.bAppend(" rel=\"" + this.sElementName + "_" + lTextID.ToString() + "\"");
				osHTML.bAppend(" href=\"" + sDocPath + "\"");
				if (!string.IsNullOrEmpty(sTitlePosition))
				{
					if (sTitle.bIsNullOrEmpty())
					{
						sPath = rsImages["DocumentDesc"].sValue;
					}
					else
					{
						sPath = sTitle;
						// Example: the template "Image $1 of $2: $3" with 5 images and the
						// description Beach gives "Image <lImgIndex> of 5: Beach".
						sPath = sPath.Replace("$1", lImgIndex.ToString());
						sPath = sPath.Replace("$2", lImageTot.ToString());
						sPath = sPath.Replace("$3", rsImages["DocumentDesc"].sValue);
					}
					// Double quotes are removed rather than escaped, so the attribute value stays
					// closed.
					osHTML.bAppend(" title=\"" + sPath.Replace("\"", "") + "\" ");
				}
				if (!string.IsNullOrEmpty(sImgAltText))
				{
					osHTML.bAppend(" alt=\"" + sImgAltText + "\" ");
				}
				osHTML.bAppend(">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
				// Only the anchor at position 0 gets a visible img; the others stay empty and are
				// reached through the gallery. If a preview image was found, it replaces that
				// thumbnail's source while the href still points to the full image.
				if (rsImages.AbsolutePosition == 0)
				{
					if (!string.IsNullOrEmpty(sImgPath))
						sDocPath = sImgPath;
					osHTML.bAppend("<img src=\"" + sDocPath + "\" alt=\"" + sImgAltText + "\" width=\"" + sImageWidth + "\" height=\"" + sImageHeight + "\" " + dorrador.Sys.Tools.StringFunctions.vbCrLf());
					if (!string.IsNullOrEmpty(sClassImg))
						osHTML.bAppend(" class=\"" + sClassImg + "\" ");
					osHTML.bAppend(" />" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
				}
				osHTML.bAppend("</a>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
				rsImages.MoveNext();
			}
			// The script files and the fancybox() binding are emitted only when at least one image
			// was listed. The css file is registered through the same script-include call.
			if (rsImages.RecordCount > 0)
			{
				if (sFancyBoxVersion == "2.1.5.0")
				{
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.js");
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.pack.js");
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.css");
				}
				else
				{
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.js");
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.easing-1.3.pack.js");
					this.moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.css");
				}
				osHTML.bAppend("<script type=\"text/javascript\">" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
				osHTML.bAppend("$(document).ready(function() { ");
				// Class names are joined with dots into one selector, e.g. class "gallery big"
				// gives a.gallery.big, so only anchors carrying all those classes are bound.
				osHTML.bAppend("$(\"a." + string.Join(".", sClass.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) + "\").fancybox(");
				// With an empty option list, fancybox() is called with no argument.
				if (!string.IsNullOrEmpty(sFancyBoxParamList)) osHTML.bAppend("{" + sFancyBoxParamList + "}");
				osHTML.bAppend("); });");
				osHTML.bAppend("</script>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			}
			else if (rsImages.RecordCount == 0 & bDrawImageOnly && !string.IsNullOrEmpty(sImgPath))
			{
				// With no images, DrawImageOnly set and a preview image found, only that image is
				// drawn, with an empty alt and no link or script.
				osHTML.bAppend("<img src=\"" + sImgPath + "\" alt=\"\" width=\"" + sImageWidth + "\" height=\"" + sImageHeight + "\" " + dorrador.Sys.Tools.StringFunctions.vbCrLf());
				if (!string.IsNullOrEmpty(sClassImg))
					osHTML.bAppend(" class=\"" + sClassImg + "\" ");
				osHTML.bAppend(" />" + dorrador.Sys.Tools.StringFunctions.vbCrLf());
			}
			return true;
		}

		/// <summary>
		/// Builds the option list with Fancybox 2 option names. A single change effect and change
		/// speed feed both next and prev. Numbers pass through glCInt. Overlay colour and title
		/// type always go into the helpers object, even when empty. autoPlay and playSpeed are
		/// added only when cycling is on, and close is set to null when the escape button is off.
		/// With padding 10 and fade, the string starts " padding : 10, openEffect : 'fade',".
		/// </summary>
		private string msBuildParamString(string sPadding,
			bool bAutoPlay,string sOpenEfect, string sCloseEffect,string sChangeEffect,
			string sOpenSeepd, string sCloseSpeed, string sCyclicSpeed, string sChangeSpeed,
			bool bCloseBtn,bool bArrows, bool bEscapeBtn,string sOverlayColor, string  sOverlayOpacity,string sTitlePosition)
		{
			string sParamList = "";
			sParamList += " padding : " + DataTypeFunctions.glCInt(sPadding).ToString()+ ",";
			if (DataTypeFunctions.gbCBool(bAutoPlay))
				sParamList += " autoPlay : true, playSpeed : " + DataTypeFunctions.glCInt(sCyclicSpeed).ToString() + ", ";
			sParamList += " openEffect : '" + sOpenEfect + "',";
			sParamList += " nextEffect : '" + sChangeEffect + "',";
			sParamList += " prevEffect : '" + sChangeEffect + "',";
			sParamList += " closeEffect : '" + sCloseEffect + "',";
			sParamList += " openSpeed : " + DataTypeFunctions.glCInt(sOpenSeepd).ToString() + ",";
			sParamList += " closeSpeed : " + DataTypeFunctions.glCInt(sCloseSpeed).ToString() + ",";
			sParamList += " nextSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed).ToString() + ",";
			sParamList += " prevSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed).ToString() + ",";
			if (!DataTypeFunctions.gbCBool(bCloseBtn))
				sParamList += " closeBtn : false,";
			if (!DataTypeFunctions.gbCBool(bArrows))
				sParamList += " arrows : false,";
			if (!DataTypeFunctions.gbCBool(bEscapeBtn))
				sParamList += " close : null,";
			sParamList += " helpers : { ";
			sParamList += " overlay : { ";
			sParamList += " css : { 'background': '" + sOverlayColor + "' } ";
			sParamList += " }, ";
			sParamList += " title : { ";
			sParamList += " type : '" + sTitlePosition + "'";
			sParamList += " } ";
			sParamList += " } ";
			return sParamList;
		}
		
		/// <summary>
		/// Appends one 'name':value pair, separated from earlier pairs by a comma. speedIn,
		/// speedOut and changeSpeed pass through glCInt and stay unquoted; the literals true and
		/// false stay unquoted; all other values are quoted. Example: padding 10 then speedIn 300
		/// gives 'padding':'10','speedIn':300.
		/// </summary>
		private string msAddParam(string sParamList, string sParamName, string sParamValue)
		{
			if (!string.IsNullOrEmpty(sParamList)) sParamList += ",";
			if (sParamName == "speedIn" || sParamName == "speedOut" || sParamName == "changeSpeed")
				sParamList += "'" + sParamName + "':" + DataTypeFunctions.glCInt(sParamValue).ToString();
			else if (sParamValue == "false" || sParamValue == "true")
				sParamList += "'" + sParamName + "':" + sParamValue;
			else
				sParamList += "'" + sParamName + "':'" + sParamValue + "'";
			return sParamList;
		}

		/// <summary>
		/// Seeds new elements. Boolean properties use 0 and -1, and FancyBoxVersion 0 leaves the
		/// version to auto-detection in bDraw.
		/// </summary>
		public override bool bOnInsertNewElement(ClientInfo oClientInfo)
		{
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Opacity", "0");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Cyclic", "0");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "ShowCloseButton", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "ShowNavArrows", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "EnableEscapeButton", "-1");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "TransitionIn", "fade");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "TransitionOut", "fade");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "CyclicSpeed", "3000");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "ChangeFade", "fast");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Width", "560");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Height", "240");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "OverlayColor", "#666");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "FancyBoxVersion", "0");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "TransitionChange", "fade");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "OverlayOpacity", "0.3");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "SpeedIn", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "SpeedOut", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo,this.mlElementID, "ChangeSpeed", "300");
			EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "Padding", "10");
			return true;
		}
	}
}
