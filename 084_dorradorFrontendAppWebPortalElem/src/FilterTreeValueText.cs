/*
 * Renders a filter-tree value as a free-text input, preceded by an optional description label and
 * followed by a client init script. The container type, name and group position come from portal
 * params. The previously entered value is read back from the FilterElementValue_{type}_{elementID}
 * param and written HTML-encoded into the input's value.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Tools;
using System;
using System.Net;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
  public class FilterTreeValueText : WPElement
  {
    
    public override bool bDraw(FastString osHTML)
    {
      if (!bReadProps())
        return false;

      string sFilterRefValue;
      string sPlaceHolder = string.Empty;
      string sValuesFilterControlID = "";
      int lFilterPos;
      string sFilterAllName;
      int lFilterType;
      bool bFilterWithBR;
      string sFilterValue;
      string sWPFormatLabelExt = string.Empty;
      string sWPFormatInputExt = string.Empty;


      sFilterRefValue = oProps.get_sProp("FilterRefValue", "");
      bFilterWithBR = oProps.get_bProp("WithBR", false);

      // Class names are resolved through gsGetClassName rather than the explicit property
      // fallbacks used by the sibling elements.
      sWPFormatLabelExt = Toolfunctions.gsGetClassName(oProps, "Label");
      sWPFormatInputExt = Toolfunctions.gsGetClassName(oProps, "Input");

      // With no reference value, only the edit-mode hint is shown, and it returns true so the page
      // continues.
      if (string.IsNullOrEmpty(sFilterRefValue))
      {
        if (moPortalInfo.bInEditMode)
          osHTML.bAppend("<div id=\"" + sElementName + "\" >Bitte wählen Sie einen Bezugswert aus (Element: " + sElementName + ")</div>");
        return true;
      }
      else
      {
        lFilterPos = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo");
        sValuesFilterControlID = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo");
        // The container info is split as "type;name".
        lFilterType = DataTypeFunctions.glCInt(sValuesFilterControlID.Split(';')[0]);
        sFilterAllName = sValuesFilterControlID.Split(';')[1];

        sFilterValue = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "FilterElementValue_" + lFilterType.ToString() + "_" + lElementID.ToString());

        
        sPlaceHolder = gsGetShortText("Placeholder");

        // Unlike the select element, the description is always placed before the input.
        bDrawDesc(ref osHTML, sWPFormatLabelExt);

        osHTML.bAppend("<input type=\"text\" id=\"" + sElementName + "\" ");

        if (!string.IsNullOrEmpty(sWPFormatInputExt))
          osHTML.bAppend(" class=\"" + sWPFormatInputExt + "\" ");

        if (!string.IsNullOrEmpty(sPlaceHolder))
          osHTML.bAppend(" placeholder=\"" + sPlaceHolder + "\" ");

        if (!string.IsNullOrEmpty(sFilterValue))
          osHTML.bAppend(" value=\"" + WebUtility.HtmlEncode(sFilterValue) + "\" ");

        osHTML.bAppend(" FilterGroupID=\"" + lFilterPos.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerID=\"" + lFilterType.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerName=\"" + sFilterAllName + "\" ");

        osHTML.bAppend(">");

        if (bFilterWithBR)
          osHTML.bAppend("<BR>");

        osHTML.bAppend("<script>");
        // Mode 5 is passed to the client init function for the text variant.
        osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "', 5); ");
        osHTML.bAppend("</script>");

        return true;


      }
    }

    /// <summary>
    /// Draws the Desc short text as a label. When DescAsLabelTag is set, it uses a real label tag
    /// with for pointing at the input ID; otherwise it uses the portal's label tag. An empty Desc
    /// draws nothing.
    /// </summary>
    private void bDrawDesc(
        ref FastString osHTML
      , string sClassLabel)
    {
      string sShortTextKey = "Desc";
      string sDesc = gsGetShortText(sShortTextKey);
      string sLabelTag;
      if (!string.IsNullOrEmpty(sDesc))
      {
        sLabelTag = moPortalInfo.sLabelTag;
        if (oProps.get_bProp("DescAsLabelTag", false))
          sLabelTag = "label";
        osHTML.bAppend("<" + sLabelTag + " id=\"" + sElementName + "_Label\" ");

        if (!string.IsNullOrEmpty(sClassLabel))
          osHTML.bAppend(" class=\"" + sClassLabel + "\" ");

        if (oProps.get_bProp("DescAsLabelTag", false))
          osHTML.bAppend(" for=\"" + sElementName + "\"");

        osHTML.bAppend(">");

        osHTML.bAppend(sDesc);

        osHTML.bAppend("</" + sLabelTag + ">");
      }
    }
  }

}
