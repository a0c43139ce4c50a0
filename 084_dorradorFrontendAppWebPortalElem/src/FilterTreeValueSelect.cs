/*
 * Renders a filter-tree value as an HTML select box with an optional description label and a
 * client init script. Options come from one of three sources, chosen in this order: a data combo,
 * a lookup driven by the reference value, or the literal SelectIDs/SelectDescs properties.
 * Container type, name and group position are read from portal params, which the enclosing
 * filter-tree container is expected to have set. The previously chosen value is read back from a
 * portal param keyed by container type and element ID, and that option is marked as selected.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Net;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
  public class FilterTreeValueSelect : WPElement
  {

    public override bool bDraw(FastString osHTML)
    {
      // Every property read below depends on bReadProps succeeding, so a failed read aborts
      // drawing.
      if (!bReadProps())
        return false;

      string sFilterRefValue;
      string sValuesFilterControlID = "";
      int lFilterPos;
      string sFilterAllName;
      bool bFilterDescFirst;
      int lFilterType;
      string aoFilter;
      string sFilterValue;
      bool bFilterWithBR;
      string sComboID = "";
      string sIDs = "";
      string sDescs = "";
      bool bOptionsFromRef;
      string sWPFormatLabelExt = "";
      string sWPFormatSelectExt = "";
      string[] aIDs;
      string[] aDescs;


      sFilterRefValue = oProps.get_sProp("FilterRefValue", "");
      aoFilter = oProps.get_sProp("FilterTypeInfo", "");
      bFilterWithBR = oProps.get_bProp("WithBR", false);
      bOptionsFromRef = oProps.get_bProp("OptionsByRefValue", false);
      bFilterDescFirst = oProps.get_bProp("DescFirst", false);

      sComboID = oProps.get_sProp("DataCombo", "");
      sIDs = oProps.get_sProp("SelectIDs", "");
      sDescs = oProps.get_sProp("SelectDescs", "");
      sWPFormatLabelExt = oProps.get_sProp("WPFormatLabelExt", "");
      // Each class property falls back to its older name, for example ClassLabel when
      // WPFormatLabelExt is empty.
      if (string.IsNullOrEmpty(sWPFormatLabelExt))
        sWPFormatLabelExt = oProps.get_sProp("ClassLabel", "");
      sWPFormatSelectExt = oProps.get_sProp("WPFormatSelectExt", "");
      if (string.IsNullOrEmpty(sWPFormatSelectExt))
        sWPFormatSelectExt = oProps.get_sProp("ClassSelect", "");

      // Without a reference value the control has no data source. Edit mode shows a hint div so
      // the author sees the unconfigured element; otherwise nothing is drawn. It still returns
      // true so the rest of the page renders.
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
        // The container info is read as "type;name", for example "4;Colour" gives lFilterType 4
        // and sFilterAllName "Colour".
        lFilterType = DataTypeFunctions.glCInt(sValuesFilterControlID.Split(';')[0]);
        sFilterAllName = sValuesFilterControlID.Split(';')[1];

        aIDs = null;
        aDescs = null;

        // Arrays stay null unless a branch fills them, and the length check below then skips
        // drawing.
        if (!string.IsNullOrEmpty(sComboID))
        {
          // The portal info is placed in the session cache before the combo values are fetched.
          moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "FilterTreeValue", "PortalInfo", moPortalInfo);

          AspCombo.gbGetDataComboValues(moPortalInfo.oClientInfo, sComboID, true, ref sIDs, ref sDescs);

          aIDs = sIDs.Split(';');
          aDescs = sDescs.Split(';');
        }
        else if(bOptionsFromRef)
        {
          
          // Here FilterRefValue is read as "type;value". Type 1 looks up attribute list values,
          // type 2 looks up dimension values and type 3 uses fixed values; any other type leaves
          // the arrays null.
          string[] aoRef = sFilterRefValue.Split(';');
          int lType = DataTypeFunctions.glCInt(aoRef[0]);
          string lValue = aoRef[1];
          switch (lType)
          {
            case 1:
            case 2:
              FastRecordset rsLists = null;
              if (lType == 1)
              {
                // ListValue is selected twice, so for attribute lists the option value and the
                // text are the same string.
                rsLists = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "ListValue,ListValue", "tdAttributesLists",
                                                     "AttributeName=" + lValue.gs2Sql(), "",
                                                     "", PublicEnums.wfEnumDataSources.wfDataSourceData);
              }
              else
              {
                rsLists = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "ValueID,ValueDesc", "tdDimensionValues",
                                                     "IsExpired = 0 AND DimensionID=" + lValue.gs2Sql(), "",
                                                     "", PublicEnums.wfEnumDataSources.wfDataSourceData);
              }



              // With no rows the arrays stay null and nothing is drawn. Each row is prefixed with
              // ";", so when SelectIDs is empty, rows A and B give ";A;B", which splits to "",
              // "A", "B". The leading empty entry becomes the first option.
              if (!rsLists.EOF)
              {
                while (!rsLists.EOF)
                {
                  sIDs += ";" + rsLists[0].sValue;
                  // Only the description is translated into the portal language; the ID is kept as
                  // stored.
                  sDescs += ";" + dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, rsLists[1].sValue, moPortalInfo.sLanguage);
                  rsLists.MoveNext();
                }
                aIDs = sIDs.Split(';');
                aDescs = sDescs.Split(';');
              }

              break;

            case 3:
              // Fixed values 1 to 5, with the same leading empty entry as the lookup branches.
              sIDs = ";1;2;3;4;5";
              sDescs = ";1;2;3;4;5";
              aDescs = sDescs.Split(';');
              aIDs = sIDs.Split(';');
              break;
          }
        }
        else
        {
          aIDs = sIDs.Split(';');
          aDescs = sDescs.Split(';');
        }

        // IDs and descriptions are paired by index, so a count mismatch draws nothing rather than
        // pairing wrong entries.
        if (aIDs == null || aDescs == null || aIDs.Length != aDescs.Length)
          return true;

        // The key is "FilterElementValue_{type}_{elementID}", for example
        // FilterElementValue_4_117.
        sFilterValue = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "FilterElementValue_" + lFilterType.ToString() + "_" + lElementID.ToString());

        if (bFilterDescFirst)
        {
          bDrawDesc(ref osHTML, sWPFormatLabelExt);
        }

        osHTML.bAppend("<select id=\"" + sElementName + "\" ");

        if (!string.IsNullOrEmpty(sWPFormatSelectExt))
          osHTML.bAppend(" class=\"" + sWPFormatSelectExt + "\" ");

        if (!string.IsNullOrEmpty(sFilterValue))
          osHTML.bAppend(" value=\"" + WebUtility.HtmlEncode(sFilterValue) + "\" ");

        osHTML.bAppend(" FilterGroupID=\"" + lFilterPos.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerID=\"" + lFilterType.ToString() + "\" ");
        osHTML.bAppend(" FilterContainerName=\"" + sFilterAllName + "\" ");
        osHTML.bAppend(">");


        var llIDsCount = aIDs.Length - 1;
        var sAllDesc = gsGetShortText("NullOptionDesc");
        // Only entry 0 is relabelled with NullOptionDesc. With the lists built above, that entry
        // is the empty "all" option.
        if (aDescs != null && aDescs.Length > 0 && sAllDesc.bIsNotNullOrEmpty())
          aDescs[0] = sAllDesc;
        for (int i = 0; i <= llIDsCount; i++)
        {
          osHTML.bAppend("<option value=\"" + aIDs[i] + "\" ");

          // A match is accepted on either the raw ID or its gs2Sql form.
          if (!string.IsNullOrEmpty(sFilterValue)
            && (aIDs[i].gs2Sql() == sFilterValue || aIDs[i] == sFilterValue))
            osHTML.bAppend(" selected=\"selected\" ");

          osHTML.bAppend(">");

          osHTML.bAppend(aDescs[i] + "</option>");
        }

        osHTML.bAppend("</select>");

        if (!bFilterDescFirst)
        {
          bDrawDesc(ref osHTML, sWPFormatLabelExt);
        }


        if (bFilterWithBR)
          osHTML.bAppend("<BR>");

        osHTML.bAppend("<script>");
        // The trailing 3 is the mode passed to the client init function. The Symbol element passes
        // 1 and the Text element passes 5.
        osHTML.bAppend(" gInitFilterTreeValueCtl(" + lElementID.ToString() + ",'" + sElementName + "', 3); ");
        osHTML.bAppend("</script>");
        return true;


      }
    }

    /// <summary>
    /// Draws the element's Desc short text inside the portal's label tag, with ID
    /// "{element}_Label". Nothing is drawn when the text is empty.
    /// </summary>
    private void bDrawDesc(
          ref FastString osHTML
      , string sClassLabel)
    {
      string sDesc = gsGetShortText("Desc");
      string sLabelTag;
      if (!string.IsNullOrEmpty(sDesc))
      {
        sLabelTag = moPortalInfo.sLabelTag;
        osHTML.bAppend("<" + sLabelTag + " id=\"" + sElementName + "_Label\" ");

        if (!string.IsNullOrEmpty(sClassLabel))
          osHTML.bAppend(" class=\"" + sClassLabel + "\" ");

        osHTML.bAppend(">");

        osHTML.bAppend(sDesc);

        osHTML.bAppend("</" + sLabelTag + ">");
      }
    }

  }

}
