/*
 * Shows a text telling the visitor from which order value or weight delivery is free, for the
 * chosen country and shipment condition. It reads CurrentShipmentCondition and
 * CurrentShipmentCountry, which ShipmentCosts sets. It looks up the exempt amount for the country
 * first and then for its country group, and converts the amount between net and gross to match how
 * the shop shows prices. It then fills the amount, the condition description and the country or
 * group description into a template text inside the portal's label tag. bOnInsertNewElement stores
 * the two default templates for a new element.
 */
using System;
using System.Web;
using System.Collections.Generic;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.FrontendApp.WebPortal.BaseUpdates;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// Zeigt das aktuell gewählte Land und die unter Versandbedingungen hinterlegbare
    /// Beträge und Gewichte als Texthinweis an. Ist kein solcher Grenzbetrag(Wert/KG)
    /// hinterlegt, kann der Hinweis ausgeblendet werden.
    /// </summary>
    public class ShipmentFree : WPElement
    {
        /// <summary>
        /// Zeichnet das Element.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps()) return false;

            #region Variablen deklarieren
            DynamicObject oProps = this.oProps;
            #endregion

            #region Properties lesen
            bool bHideWhenEmpty = oProps.get_bProp("HideWhenEmpty");
            string sText = string.Empty;

            //Formatierung
            string sCSSClass = oProps.get_sProp("WPFormatTextExt");

            //Fallback zu alter Eigenschaft
            if (string.IsNullOrEmpty(sCSSClass))
                sCSSClass = oProps.get_sProp("ClassText");
            #endregion

            #region Texte aus Datenbank lesen
            // Both values come from portal params, so nothing is shown until a country and a
            // condition have been chosen and posted through ShipmentCosts.
            string sShipmentCondition = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentShipmentCondition");
            string sCountry = Toolfunctions.gsGetWebPortalParam(moPortalInfo, "CurrentShipmentCountry");

            if (string.IsNullOrEmpty(sShipmentCondition) || string.IsNullOrEmpty(sCountry))
                return true;

            decimal cExemptAmount = 0;
            bool bAmountIsNetTemp = false;
            bool bDefaultTextUsed = false;

            // A shop flagged NoShipmentCosts skips the lookup and leaves the amount at zero, so
            // HideWhenEmpty decides whether the text appears.
            if (!DataMethods.gbGetDBValue(moPortalInfo.oClientInfo, "NoShipmentCosts", "tdWPShops", "ShopID=" + ShopFunctions.glGetCurrentShopID(moPortalInfo).ToString(), false, wfEnumDataSources.wfDataSourceData))
            {
                FastRecordset rs = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "ExemptAmount, ExemptPriceType", "tdShipmentCountries", "CountryID=" + sCountry.gs2Sql() + " AND ShipmentCondName=" + sShipmentCondition.gs2Sql(), "", "", wfEnumDataSources.wfDataSourceData);
                if (!rs.EOF)
                {
                    cExemptAmount = rs[0].cValue;
                    bAmountIsNetTemp = rs[1].bValue;
                }

                // A zero amount at country level falls back to the country group row. A nonzero
                // amount is kept, and bDefaultTextUsed records that the country row supplied it,
                // which later selects the country description for $3 instead of the group
                // description.
                if (cExemptAmount == 0)
                {
                    rs = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, "ExemptAmount, ExemptPriceType", "tdShipmentCountryGroups", "CountryGroupName = (SELECT CountryGroup FROM tdCountries WHERE CountryID = " + sCountry.gs2Sql() + ") AND ShipmentCondName=" + sShipmentCondition.gs2Sql(), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!rs.EOF)
                    {
                        cExemptAmount = rs[0].cValue;
                        bAmountIsNetTemp = rs[1].bValue;
                    }
                }
                else
                    bDefaultTextUsed = true;
            }
            #endregion

            // Zero here means no row in either table or a stored zero. The text is then hidden
            // only when HideWhenEmpty is set; otherwise it is shown with 0.
            if (cExemptAmount == 0)
            {
                if (bHideWhenEmpty) return true;
            }
            else
            {
                // Two cases change the amount. With net display and ExemptPriceType set, the tax
                // from gcGetTaxValue2, rounded to 2 places, is subtracted. With gross display and
                // ExemptPriceType not set, the tax from gcGetTaxValue2 with its extra true
                // argument, rounded, is added. Example: if the first call returns 19.00 for
                // 119.00, the text shows 100.00.
                if (ShoppingCartFunctions.gbNetPrices(moPortalInfo))
                {
                    if (bAmountIsNetTemp)
                    {
                        int lTaxKey = ProductFunctions.glGetTaxKey(moPortalInfo);
                        decimal cTaxAmount = Tax.gcGetTaxValue2(moPortalInfo.oClientInfo, lTaxKey, cExemptAmount);
                        cTaxAmount = DataTypeFunctions.gcRound(cTaxAmount, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                        cExemptAmount = cExemptAmount - cTaxAmount;
                    }
                }
                else
                {
                    if (!bAmountIsNetTemp)
                    {
                        int lTaxKey = ProductFunctions.glGetTaxKey(moPortalInfo);
                        decimal cTaxAmount = Tax.gcGetTaxValue2(moPortalInfo.oClientInfo, lTaxKey, cExemptAmount, true);
                        cTaxAmount = DataTypeFunctions.gcRound(cTaxAmount, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                        cExemptAmount = cExemptAmount + cTaxAmount;
                    }
                }
            }

            // CalculationBase 0 selects the value-based text and any other value the weight-based
            // one; a condition with no row also yields 0. An element text, when set, replaces the
            // translated German default.
            int lCalculationbase = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" + sShipmentCondition.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
            if (lCalculationbase == 0)
            {
                sText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "Text");
                if (string.IsNullOrEmpty(sText))
                    sText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Freie Lieferung ab einem Bestellwert von $1 EUR. ($3 / $2)", moPortalInfo.sLanguage);
            }
            else
            {
                sText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "TextKG");
                if (string.IsNullOrEmpty(sText))
                    sText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Freie Lieferung ab einem Bestellgewicht von $1 KG. ($3 / $2)", moPortalInfo.sLanguage);
            }

            // $1 becomes the amount with two decimals. $2 and $3 are looked up only when the
            // template contains them, so a template without them needs no further database reads.
            sText = sText.Replace("$1", cExemptAmount.gsFormatNumber(2));

            if (sText.Contains("$2"))
            {
                string sShipmcondDescTemp = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ShipmentCondDesc", "tdShipmentconditions", "ShipmentCondName=" + sShipmentCondition.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                sShipmcondDescTemp = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, sShipmcondDescTemp, moPortalInfo.sLanguage);
                sText = sText.Replace("$2", sShipmcondDescTemp);
            }

            if (sText.Contains("$3"))
            {
                string sCountryDescTemp = string.Empty;
                if (bDefaultTextUsed)
                    sCountryDescTemp = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CountryDesc", "tdCountries", "CountryID=" + sCountry.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                else
                    sCountryDescTemp = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CountryGroupDesc", "tdCountryGroups", "CountryGroupName = (SELECT CountryGroup FROM tdCountries WHERE CountryID = " + sCountry.gs2Sql() + ")", "", wfEnumDataSources.wfDataSourceData);

                // An empty description is not passed to translation, and $3 then becomes empty.
                if (!string.IsNullOrEmpty(sCountryDescTemp))
                    sCountryDescTemp = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, sCountryDescTemp, moPortalInfo.sLanguage);
                sText = sText.Replace("$3", sCountryDescTemp);
            }

            #region HTML-Tag erzeugen
            // The wrapping tag comes from sLabelTag in the portal info, the same tag
            // ShoppingCartTaxSum uses.
            osHTML.bAppend("<" + moPortalInfo.sLabelTag);
            osHTML.bAppend(" id=\"" + sElementName + "\" ");
            if (!string.IsNullOrEmpty(sCSSClass))
                osHTML.bAppend(" class=\"" + sCSSClass + "\" ");
            osHTML.bAppend(">");
            osHTML.bAppend(sText);
            osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
            #endregion

            return true;
        }

        /// <summary>
        /// Stores the value-based and weight-based templates as element texts when the element is
        /// created, so bDraw finds them instead of falling back to its built-in defaults.
        /// </summary>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            EditTools.gbSetElementTextTrans(oClientInfo, mlElementID, "Text", @"Freie Lieferung ab einem Bestellwert von $1 EUR. ($3 / $2)");
            EditTools.gbSetElementTextTrans(oClientInfo, mlElementID, "TextKG", @"Freie Lieferung ab einem Bestellgewicht von $1 KG. ($3 / $2)");

            return true;
        }
    }
}
