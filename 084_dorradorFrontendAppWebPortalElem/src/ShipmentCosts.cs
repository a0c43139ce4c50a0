/*
 * Renders a shop form where the visitor picks a delivery country and then a shipment condition,
 * and stores both choices when the form is posted back. bDraw builds a div holding a POST form
 * with two selects, and each select submits the form when it changes. The country list comes from
 * the WebshopCountries data combo. The condition list comes from tdShipmentConditions, narrowed by
 * usage type, the chosen country and the current shop. bExecuteCmd stores the posted selects as
 * client values, which bDraw reads to preselect options, and as the portal params
 * CurrentShipmentCondition and CurrentShipmentCountry, which ShipmentFree reads.
 */
using System;
using System.Web;
using System.Collections.Generic;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// Eine Combobox, um zwischen verschiedenen Versandarten zu wählen
    /// </summary>
    public class ShipmentCosts : WPElement
    {
        /// <summary>
        /// Zeichnet das Element.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            // Properties must be loaded before oProps is read below, and a failed load stops
            // drawing with false.
            if (!bReadProps()) return false;

            #region Variablen deklarieren
            DynamicObject oProps = this.oProps;
            #endregion

            #region Properties lesen
            bool bWithBR = oProps.get_bProp("WithBR");
            // UseForType 1 or 2 narrows the condition list further down; any other value applies
            // no usage filter.
            int lUseForType = oProps.get_lProp("UseForType");

            //Formatierung
            string sFormatMainDiv = oProps.get_sProp("WPFormatMainDivExt");
            string sFormatCBOCountry = oProps.get_sProp("WPFormatCBOCountryExt");
            string sFormatCBOCond = oProps.get_sProp("WPFormatCBOCondExt");

            #endregion

            // Both earlier choices are kept per client under the element name plus a suffix. These
            // are the same keys that bExecuteCmd writes and the select names use, so a post-back
            // lands directly on them.
            string sShipmentCondition = ClientValues.gsGetClientValue(moPortalInfo.oClientInfo, sElementName + "_ShipmentCondition");
            string sCountryID = ClientValues.gsGetClientValue(moPortalInfo.oClientInfo, sElementName + "_Country");

            #region HTML-Tag erzeugen
            string[] sDataTemp = null;
            string[] sValueTemp = null;

            string sData = ""; //Die Data-Ids der Datacombo
            string sValue = ""; //Die Bezeichnungen der Datecombo selbst

            osHTML.bAppend("<div ");
            if (!String.IsNullOrEmpty(sFormatMainDiv))
                osHTML.bAppend(" class=\"" + sFormatMainDiv + "\" ");
            osHTML.bAppend(">");
            osHTML.bAppend("<form method='POST' id='frm_" + lElementID + "' action='' >");
            osHTML.bAppend("<select onchange=\"document.all.frm_" + lElementID + ".submit();\"");
            osHTML.bAppend(" id=\"" + sElementName + "_Country\"");
            osHTML.bAppend(" name=\"" + sElementName + "_Country\"");
            if (!String.IsNullOrEmpty(sFormatCBOCountry))
                osHTML.bAppend(" class=\"" + sFormatCBOCountry + "\" ");
            osHTML.bAppend(">");

            // sData and sValue come back as semicolon-separated lists in matching order. The
            // option loop indexes both with the same i, so they must hold the same number of
            // entries. An empty sData still splits into one empty string and yields a single blank
            // option.
            FrontendSystem.AspTools.AspCombo.gbGetDataComboValues(moPortalInfo.oClientInfo, "WebshopCountries", true, ref sData, ref sValue, "");
            sDataTemp = sData.Split(new Char[] { ';' });
            sValueTemp = sValue.Split(new Char[] { ';' });
            // Example: sData "A;B" splits into two entries, so iDataCount is 1 and the loop
            // renders options for indexes 0 and 1.
            int iDataCount = sDataTemp.Length - 1;
            for (int i = 0; i <= iDataCount; i++)
            {
                osHTML.bAppend("   <option value=\"" + sDataTemp[i] + "\"");
                // A plain string comparison with the stored country ID marks the earlier choice as
                // selected.
                if (sDataTemp[i] == sCountryID)
                    osHTML.bAppend(" selected  ");

                osHTML.bAppend(" >" +
                    Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, sValueTemp[i], moPortalInfo.sLanguage) +
                    "</option>" + StringFunctions.vbCrLf());
            }

            osHTML.bAppend("</select>" + StringFunctions.vbCrLf());
            if (bWithBR) osHTML.bAppend("<BR />");

            osHTML.bAppend("<select onchange=\"document.all.frm_" + lElementID + ".submit();\"");
            osHTML.bAppend(" id=\"" + sElementName + "_ShipmentCondition\"");
            osHTML.bAppend(" name=\"" + sElementName + "_ShipmentCondition\"");
            if (!String.IsNullOrEmpty(sFormatCBOCond))
                osHTML.bAppend(" class=\"" + sFormatCBOCond + "\" ");
            osHTML.bAppend(">");

            FastRecordset rs = null;
            string tableName = "tdShipmentConditions";
            string filter = "Webshop=-1";
            string order = "ShipmentCondDesc";
            string spalten = "ShipmentCondName,ShipmentCondDesc";

            #region Sichtbarkeit der Versandbedingungen wird über den Anwendungsbereich gefiltert
            // Example: with UseForType 1 the filter becomes Webshop=-1 combined with UseForType <>
            // 2. Conditions marked for type 2 are hidden, while those with type 1 or any other
            // value stay.
            if (lUseForType == 1)
                filter = filter.gsClauseAnd("UseForType <> 2");
            else if (lUseForType == 2)
                filter = filter.gsClauseAnd("UseForType <> 1");
            #endregion

            #region Falls LandesID, wird Sichtbarkeit dank Versandkondition sichergestellt
            // Without a chosen country no country-based hiding is applied, so every condition left
            // by the other filters is listed.
            if (!string.IsNullOrEmpty(sCountryID))
            {
                //Ausmarkieren, falls im Land explizit deaktiviert
                filter = filter.gsClauseAnd("ShipmentCondName NOT IN (Select SC.ShipmentcondName FROM tdShipmentCountries SC WHERE SC.CountryID = " + sCountryID.gs2Sql() + " AND SC.HideInPortal = -1)");

                //Ausmarkieren, falls in Ländergruppe explizit deaktiviert
                filter = filter.gsClauseAnd("ShipmentCondName NOT IN (SELECT SCG.ShipmentCondName FROM tdShipmentCountryGroups SCG WHERE SCG.HideInPortal = -1 AND SCG.CountryGroupName = (SELECT CountryGroup FROM tdCountries WHERE CountryID = " + sCountryID.gs2Sql() + "))");
            }
            #endregion

            #region Sichtbarkeit der Versandbedingungen wird über den Shop gefiltert
            int lCurrentShopID = ShopFunctions.glGetCurrentShopID(moPortalInfo);
            // The shop restriction applies only when the shop has at least one row in
            // tdWPShopShipmentConditions. A shop with no rows keeps every condition that passed
            // the other filters.
            if (lCurrentShopID > 0)
            {
                if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "*", "tdWPShopShipmentConditions", "ShopID=" + lCurrentShopID.ToString(), wfEnumDataSources.wfDataSourceData))
                    filter = filter.gsClauseAnd("tdShipmentConditions.ShipmentCondName IN (SELECT ShipmentCondName from tdWPShopShipmentConditions WHERE ShopID=" + lCurrentShopID.ToString() + " )");
            }
            #endregion

            rs = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, spalten, tableName, filter, "", order, wfEnumDataSources.wfDataSourceData);

            bool match = false;

            // The leading empty option lets the list show no condition when the stored one is
            // absent or nothing has been chosen yet.
            osHTML.bAppend("<option value=\"\"></option>");

            while (!rs.EOF)
            {
                string sCondName = rs[0].sValue;
                string sCondDesc = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, rs[1].sValue, moPortalInfo.sLanguage);

                osHTML.bAppend("   <option value=\"" + sCondName + "\"");
                if (sCondName == sShipmentCondition)
                {
                    osHTML.bAppend(" selected  ");
                    match = true;
                }
                osHTML.bAppend(" >" + sCondDesc + "</option>" + StringFunctions.vbCrLf());

                rs.MoveNext();
            }
            osHTML.bAppend("</select>" + StringFunctions.vbCrLf());

            // The stored condition may not be among the listed ones, for example after switching
            // to a country where it is hidden. In that case the stored choice and
            // CurrentShipmentCondition are both cleared, so later elements do not work with a
            // condition the visitor can no longer see.
            if (!match)
            {
                ClientValues.gbClearClientValue(moPortalInfo.oClientInfo, sElementName + "_ShipmentCondition");
                Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentShipmentCondition", "");
            }

            if (bWithBR) osHTML.bAppend("<BR />" + StringFunctions.vbCrLf());
            bDrawChildElements(osHTML);
            // The element ID is posted along with the selects under txtWebPortalCmd.
            osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + mlElementID.ToString() + "\" >");
            osHTML.bAppend("</form>" + StringFunctions.vbCrLf());
            osHTML.bAppend("</div>" + StringFunctions.vbCrLf());
            #endregion

            return true;
        }

        /// <summary>
        /// Both stored values are cleared before the form is read. A select missing from the post
        /// therefore leaves its value empty rather than keeping an old one.
        /// </summary>
        public override bool bExecuteCmd()
        {
            ClientValues.gbClearClientValue(moPortalInfo.oClientInfo, sElementName + "_ShipmentCondition");
            ClientValues.gbClearClientValue(moPortalInfo.oClientInfo, sElementName + "_Country");

            if (!bReadProps()) return false;
            // Walks every posted key by index and takes only the two keys built from this
            // element's name; all other keys are ignored.
            int lMaxKeys = (moPortalInfo.oRequest.Form.AllKeys.Length - 1);
            string sKey = "";

            for (var lCount = 0; lCount <= lMaxKeys; lCount++)
            {
                sKey = moPortalInfo.oRequest.Form.Keys[lCount];
                if (sKey == sElementName + "_ShipmentCondition")
                {
                    // The condition is written as a client value, used to preselect on the next
                    // draw, and as the portal param CurrentShipmentCondition, the value
                    // ShipmentFree reads.
                    ClientValues.gbSetClientValue(moPortalInfo.oClientInfo, sKey, moPortalInfo.oRequest.Form[lCount]);
                    Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentShipmentCondition", moPortalInfo.oRequest.Form[lCount]);
                }
                else if (sKey == sElementName + "_Country")
                {
                    ClientValues.gbSetClientValue(moPortalInfo.oClientInfo, sKey, moPortalInfo.oRequest.Form[lCount]);
                    Toolfunctions.gbSetWebPortalParam(moPortalInfo, "CurrentShipmentCountry", moPortalInfo.oRequest.Form[lCount]);
                }
            }
            return true;
        }
    }
}
