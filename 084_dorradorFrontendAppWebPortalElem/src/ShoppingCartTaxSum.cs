/*
 * Shows one line per tax rate found in a cart's positions. bDraw picks the cart from a portal
 * param according to CartType and groups its positions by TaxRate. For each group it fills
 * quantity sum, price sum, rate, tax sum and currency into a template chosen by whether the shop
 * shows net or gross prices. bOnInsertNewElement stores defaults for cart type, line breaks and
 * both templates.
 */
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class ShoppingCartTaxSum : WPElement
    {
        /// <summary>
        /// Zeichnet das Element.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            int lCart = 0;
            if (!bReadProps()) return false;

            #region Variablen deklarieren
            DynamicObject oProps = this.oProps;
            #endregion

            #region Properties lesen
            bool withBR= oProps.get_bProp("WithBR");
            int lCartType = oProps.get_lProp("CartType");
            int lShowMode = oProps.get_lProp("CurrShowMode");

            //Formatierung
            string sFormat = oProps.get_sProp("WPFormatExt");

            //Fallback zu alter Eigenschaft
            if (sFormat.bIsNullOrEmpty()) sFormat = oProps.get_sProp("Class");
            #endregion

            #region Texte aus Datenbank lesen
            string sText = string.Empty;
            // Net display uses ValueTextNet and gross display uses ValueTextGross;
            // bOnInsertNewElement sets both.
            if (ShoppingCartFunctions.gbNetPrices(moPortalInfo))
                sText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ValueTextNet");
            else
                sText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ValueTextGross");
            #endregion

            // CartType 1 reads the current cart and 2 the wish list. Any other value leaves lCart
            // at 0, and the element draws nothing.
            switch (lCartType)
            {
                case 1: //Aktueller Einkaufswagen
                    lCart = Toolfunctions.glGetWebPortalParam(moPortalInfo, "Shop_CurrentShoppingCart_1");
                    break;
                case 2: //Wunschzettel
                    lCart = Toolfunctions.glGetWebPortalParam(moPortalInfo, "Shop_CurrentShoppingCart_2");
                    break;
            }

            if (lCart == 0)
                return true;

            string sCurr = ShoppingCartFunctions.gsGetCurrUnit(moPortalInfo);
            // CurrDecimals of the current currency sets the decimals for both sums; an unknown
            // currency gives 0 decimals.
            int lCurrDecimals = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "CurrDecimals", "tdcurrencies", "CurrUnit=" + ShoppingCartFunctions.gsGetCurrUnit(moPortalInfo).gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);

            string sFields = @" TaxRate, SUM(TaxAmount) AS TaxSum, SUM(Quantity) AS QuantitySum , SUM(PriceS) AS PriceSum ";
            string sFilter = "ShoppingCartID=" + lCart.ToString();

            // Without ShowZero, positions with no positive tax are left out of the sums, so a rate
            // that has only zero-tax positions gets no line.
            if (!base.oProps.get_bProp("ShowZero"))
                sFilter += " AND TaxAmount > 0 ";

            // For $5, CurrShowMode 1 shows the currency sign, 2 shows its description, and any
            // other value keeps the unit itself.
            switch (lShowMode)
            {
                case 1:
                    sCurr = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sCurr.gsStr2Sql(), "", wfEnumDataSources.wfDataSourceData);
                    break;
                case 2:
                    sCurr = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "CurrDesc", "tdCurrencies", "CurrUnit=" + sCurr.gsStr2Sql(), "", wfEnumDataSources.wfDataSourceData);
                    break;
            }

            // Grouping by TaxRate and ordering descending yields one row per rate, highest first.
            // The columns are rate, tax sum, quantity sum and price sum in that order, and the
            // indexes below rely on it.
            FastRecordset rsSummary = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, sFields, "tdWPShoppingCartPos", sFilter, "TaxRate", "TaxRate desc", wfEnumDataSources.wfDataSourceData);
            if (rsSummary.EOF)
                return true;

            while (!rsSummary.EOF)
            {
                string sTemp = sText;
                // Example: two positions at rate 19 with quantities 2 and 1 and prices 20 and 10
                // form one row. $1 becomes 3, $2 becomes the price sum 30 formatted with
                // lCurrDecimals, and $3 becomes 19.
                sTemp = sTemp.Replace("$1", rsSummary[2].sValue);
                sTemp = sTemp.Replace("$2", rsSummary[3].cValue.gsFormatNumber(lCurrDecimals));
                sTemp = sTemp.Replace("$3", rsSummary[0].sValue);
                sTemp = sTemp.Replace("$4", rsSummary[1].cValue.gsFormatNumber(lCurrDecimals));
                sTemp = sTemp.Replace("$5", sCurr);

                #region HTML-Tag erzeugen
                osHTML.bAppend("<" + moPortalInfo.sLabelTag);
                if (!string.IsNullOrEmpty(sFormat))
                    osHTML.bAppend(" Class=\"" + sFormat + "\" ");
                osHTML.bAppend(" id=\"" + sElementName + "\" ");
                osHTML.bAppend(">");
                osHTML.bAppend(sTemp);
                osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");

                // When WithBR is set, each rate's label is followed by a line break; new elements
                // have WithBR on by default.
                if (withBR)
                    osHTML.bAppend("<br>");
                #endregion

                rsSummary.MoveNext();
            }
            rsSummary.Close();
            return true;
        }

        /// <summary>
        /// New elements start on the current cart with line breaks on (-1) and with German
        /// templates that use placeholders $1 to $5.
        /// </summary>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            EditTools.gbSetElementPropertyValue(oClientInfo, this.lElementID, "CartType", "1");
            EditTools.gbSetElementPropertyValue(oClientInfo, this.lElementID, "WithBR", "-1");

            EditTools.gbSetElementTextTrans(oClientInfo, this.lElementID, "ValueTextGross", "Enthält $1 Artikel für $2 $5 inkl $3% MwsT zu $4 $5");
            EditTools.gbSetElementTextTrans(oClientInfo, this.lElementID, "ValueTextNet", "Enthält $1 Artikel für $2 $5 zzgl $3% MwsT zu $4 $5");
            return true;
        }
    }
}
