/*
 * Renders a filter-tree value as a toggle image with an optional label and a client init script.
 * Whether the value is currently active is decided by whether a matching client value row exists
 * in tsClientValues. That row's name is built from FilterTypeInfo, the container type and
 * position, and the element ID. The image carries the active and inactive sources and classes as
 * attributes, and the current state picks which of them is applied as src and class.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using System.Linq;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
  public class FilterTreeValueSymbol : WPElement
  {

    public override bool bDraw(FastString osHTML)
    {
      if (!bReadProps())
        return false;

      string sFilterRefValue;
      string sFilterAllName = "";
      int lFilterPos;
      int lFilterType;
      string aoFilter;
      string sFilterValue = "";
      bool bFilterWithBR;
      bool bCurrentValueSet = false;
      string sSymbolPath;
      string sSymbolActivePath;
      bool bLabelAsTitle;
      string sWPFormatLabelExt;
      string sWPFormatLabelActiveExt;
      string sWPFormatSymbolExt;
      string sWPFormatSymbolActiveExt;

      sFilterRefValue = oProps.get_sProp("FilterRefValue", "");
      aoFilter = oProps.get_sProp("FilterTypeInfo", "");
      bFilterWithBR = oProps.get_bProp("WithBR", false);
      sSymbolPath = oProps.get_sProp("SymbolPath", "");
      sSymbolActivePath = oProps.get_sProp("SymbolActivePath", "");
      bLabelAsTitle = oProps.get_bProp("LabelAsTitle", false);
      sWPFormatLabelExt = oProps.get_sProp("WPFormatLabelExt", "");
      // Label classes fall back in a chain: WPFormatLabelExt, then ClassLabel. For the active
      // label: WPFormatLabelActiveExt, then ClassLabelActive, then the inactive label class.
      if (string.IsNullOrEmpty(sWPFormatLabelExt))
        sWPFormatLabelExt = oProps.get_sProp("ClassLabel", "");
      sWPFormatLabelActiveExt = oProps.get_sProp("WPFormatLabelActiveExt", "");
      if (string.IsNullOrEmpty(sWPFormatLabelActiveExt))
        sWPFormatLabelActiveExt = oProps.get_sProp("ClassLabelActive", "");
      if (string.IsNullOrEmpty(sWPFormatLabelActiveExt))
        sWPFormatLabelActiveExt = sWPFormatLabelExt;
      sWPFormatSymbolActiveExt = oProps.get_sProp("WPFormatSymbolActiveExt", "");
      if (string.IsNullOrEmpty(sWPFormatSymbolActiveExt))
        sWPFormatSymbolActiveExt = oProps.get_sProp("ClassSymbolActive", "");
      sWPFormatSymbolExt = oProps.get_sProp("WPFormatSymbolExt", "");
      if (string.IsNullOrEmpty(sWPFormatSymbolExt))
        sWPFormatSymbolExt = oProps.get_sProp("ClassSymbol", "");


      // Same edit-mode hint and early true return as the other filter-tree elements when no
      // reference value is configured.
      if (string.IsNullOrEmpty(sFilterRefValue))
      {
        if (moPortalInfo.bInEditMode)
          osHTML.bAppend("<div id=\"" + sElementName + "\" >Bitte wählen Sie einen Bezugswert aus (Element: " + sElementName + ")</div>");
        return true;
      }
      else
      {
        lFilterPos = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerGroupInfo");
        // The container info is read as "type;name"; the variable first holds the whole string and
        // is then cut down to the name part.
        sFilterAllName = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentFilterTreeContainerInfo");
        lFilterType = DataTypeFunctions.glCInt(sFilterAllName.Split(';')[0]);
        sFilterAllName = sFilterAllName.Split(';')[1];



        // FilterTypeInfo needs a ";" to be used. Its second part goes into the value name. For
        // example, FilterTypeInfo "x;Size" with type 4, position 2 and element 117 looks for
        // WebPortalParams_FilterTreeValue_Size_4_2_117. Without a ";" the state stays inactive.
        if (!string.IsNullOrEmpty(aoFilter) && aoFilter.Contains(";"))
          bCurrentValueSet = DataMethods.gbDBExists(moPortalInfo.oClientInfo, "*", "tsClientValues",
                        "ClientID=" + moPortalInfo.oClientInfo.sClientID.gs2Sql()
                        + " AND ValueName='WebPortalParams_FilterTreeValue_" + aoFilter.Split(';')[1]
                        + "_" + lFilterType.ToString() + "_" + lFilterPos.ToString() + "_" + lElementID.ToString()
                        + "'", PublicEnums.wfEnumDataSources.wfDataSourceData);

        if (!string.IsNullOrEmpty(sSymbolPath))
          sSymbolPath = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sSymbolPath;

        // An empty active symbol falls back to the inactive symbol, so both states always have a
        // src.
        if (!string.IsNullOrEmpty(sSymbolActivePath))
          sSymbolActivePath = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sSymbolActivePath;
        else
          sSymbolActivePath = sSymbolPath;

        // Despite its name, sFilterValue holds the element's Desc text, which is used as the title
        // or the label text.
        sFilterValue = Toolfunctions.gsGetElementText(moPortalInfo, lElementID, "Desc");

        osHTML.bAppend("<img id=\"" + sElementName + "\" ");

        if (bLabelAsTitle && !string.IsNullOrEmpty(sFilterValue))
          osHTML.bAppend(" title=\"" + sFilterValue + "\" ");

        osHTML.bAppend(" FilterGroupID=\"" + lFilterPos.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerID=\"" + lFilterType.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerName=\"" + sFilterAllName + "\" ");
        osHTML.bAppend(" SrcActive=\"" + sSymbolActivePath + "\" ");
        osHTML.bAppend(" SrcInActive=\"" + sSymbolPath + "\" ");
        osHTML.bAppend(" ClassActive=\"" + sWPFormatSymbolActiveExt + "\" ");
        osHTML.bAppend(" ClassInActive=\"" + sWPFormatSymbolExt + "\" ");
        osHTML.bAppend(" ClassLabel=\"" + sWPFormatLabelExt + "\" ");
        osHTML.bAppend(" ClassLabelActive=\"" + sWPFormatLabelActiveExt + "\" ");

        // The active state writes value -1 and the inactive state writes value 0.
        if (bCurrentValueSet)
        {
          osHTML.bAppend(" value=\"-1\" ");
          osHTML.bAppend(" src=\"" + sSymbolActivePath + "\" ");

          if (!string.IsNullOrEmpty(sWPFormatSymbolActiveExt))
            osHTML.bAppend(" class=\"" + sWPFormatSymbolActiveExt + "\" ");
        }
        else
        {
          osHTML.bAppend(" value=\"0\" ");
          osHTML.bAppend(" src=\"" + sSymbolPath + "\" ");

          if (!string.IsNullOrEmpty(sWPFormatSymbolExt))
            osHTML.bAppend(" class=\"" + sWPFormatSymbolExt + "\" ");
        }

        osHTML.bAppend(" />");


        // The label is drawn only when the text is not already shown as the image title. Its class
        // follows the same active or inactive state as the image.
        if (!string.IsNullOrEmpty(sFilterValue) &&
           !bLabelAsTitle)
        {
          osHTML.bAppend("<" + moPortalInfo.sLabelTag + " id=\"" + sElementName + "_Label\" ");

          if (bCurrentValueSet)
          {
            if (!string.IsNullOrEmpty(sWPFormatLabelActiveExt))
              osHTML.bAppend(" class=\"" + sWPFormatLabelActiveExt + "\" ");
          }
          else if (!string.IsNullOrEmpty(sWPFormatLabelExt))
            osHTML.bAppend(" class=\"" + sWPFormatLabelExt + "\" ");

          osHTML.bAppend(">");

          osHTML.bAppend(sFilterValue);

          osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
        }

        if (bFilterWithBR)
          osHTML.bAppend("<BR>");

        osHTML.bAppend("<script>");
        // Mode 1 is passed to the client init function for the symbol variant.
        osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "', 1); ");
        osHTML.bAppend("</script>");

        return true;


      }
    }

  }

}
