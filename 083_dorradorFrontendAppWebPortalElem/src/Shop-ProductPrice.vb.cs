/*
 * Renders a product's current price and, depending on configuration, an old comparison price shown
 * before it. bDraw works out the product and variant and the number of decimals. It computes the
 * current price as the base price minus the product discount percentage, and it gets the old price
 * either from the shop's old-price list or from a second price calculation that runs while action
 * price lists are switched off. It then decides whether the old price is shown. The output is a
 * wrapper tag, and mAddText writes each optional pre-text, price and post-text inside it as its
 * own tagged element.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.FrontendApp.WebPortal.Base;
using WPToolFunc = dorrador.FrontendApp.WebPortal.Base.Toolfunctions;
using dorrador.FrontendApp.WebPortal.Shop;

namespace dorrador.FrontendApp.WebPortal.Elements.Shop
{
    /// <summary>
    /// Zeigt den Marktpreis zum Product an
    /// </summary>
    public class ProductPrice : WPElement
    {
        /// <summary>
        /// Returns false only when the properties cannot be read; otherwise it always writes the
        /// wrapper tag and the current price.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if (!this.bReadProps())
                return false;

            string sHTMLTag, sLabelTag;
            bool bAddBR;
            int lShowOldPrice;
            string sClassOldPrice, sClassOldPricePre, sClassOldPricePost;
            string sClassPrice, sClassPricePre, sClassPricePost;
            bool bHidePreFieldOnVariant;
            bool bWithVariants;
            int lProductID;
            int lVariantID = 0;
            int lPriceListID;
            string sPriceText = string.Empty;
            bool bNoDiscount;
            int lOldPriceOrigin;
            bool bNoID;
            int lCurrentShopID;

            DynamicObject oProps = this.oProps;

            sHTMLTag = oProps.get_sProp("HTMLTag", "");
            sLabelTag = oProps.get_sProp("LabelTag", "");
            bAddBR = oProps.get_bProp("AddBR", false);
            lShowOldPrice = oProps.get_lProp("ShowOldPrice", 0);
            bHidePreFieldOnVariant = oProps.get_bProp("HidePreFieldOnVariant", false);
            bWithVariants = oProps.get_bProp("WithVariants", false);
            bNoDiscount = oProps.get_bProp("NoDiscount", false);
            lOldPriceOrigin = oProps.get_lProp("OldPriceOrigin", 0);
            bNoID = oProps.get_bProp("NoID", false);

	        // For each CSS class, the WPFormat*Ext property wins, and the Class* property is read
	        // only when it is empty.
	        sClassOldPrice = oProps.get_sProp("WPFormatOldPriceExt", "");
	        if (string.IsNullOrEmpty(sClassOldPrice))
		        sClassOldPrice = oProps.get_sProp("ClassOldPrice", "");
	        sClassOldPricePre = oProps.get_sProp("WPFormatOldPricePreExt", "");
	        if (string.IsNullOrEmpty(sClassOldPricePre))
		        sClassOldPricePre = oProps.get_sProp("ClassOldPricePre", "");
	        sClassOldPricePost = oProps.get_sProp("WPFormatOldPricePostExt", "");
	        if (string.IsNullOrEmpty(sClassOldPricePost))
		        sClassOldPricePost = oProps.get_sProp("ClassOldPricePost", "");
	        sClassPrice = oProps.get_sProp("WPFormatPriceExt", "");
	        if (string.IsNullOrEmpty(sClassPrice))
		        sClassPrice = oProps.get_sProp("ClassPrice", "");
	        sClassPricePre = oProps.get_sProp("WPFormatPricePreExt", "");
	        if (string.IsNullOrEmpty(sClassPricePre))
		        sClassPricePre = oProps.get_sProp("ClassPricePre", "");
	        sClassPricePost = oProps.get_sProp("WPFormatPricePostExt", "");
	        if (string.IsNullOrEmpty(sClassPricePost))
		        sClassPricePost = oProps.get_sProp("ClassPricePost", "");
					
            // Without a LabelTag property, the portal's default label tag is used for every inner
            // element.
            if (string.IsNullOrEmpty(sLabelTag)) 
                sLabelTag = this.moPortalInfo.sLabelTag;

            // The current shop selects the OldPriceListID from tdWPShops. With 0 passed as the
            // fallback value, a shop without an old-price list gives 0.
            lCurrentShopID = ShopFunctions.glGetCurrentShopID(this.moPortalInfo);

            // hole PriceListID für die OldPrice
            lPriceListID = DataMethods.glGetDBValue(this.moPortalInfo.oClientInfo, "OldPriceListID", "tdWPShops", "ShopID=" + lCurrentShopID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            lProductID = WPToolFunc.glGetWebPortalParam(this.moPortalInfo, "ProductID");
            if (bWithVariants)
                lVariantID = WPToolFunc.glGetWebPortalParam(this.moPortalInfo, "VariantID");
            // A variant that does not belong to the product falls back to 0, as does any variant
            // when WithVariants is off.
            if (lVariantID > 0 && !DataMethods.gbDBExists(this.moPortalInfo.oClientInfo, "ProductID", "tdProductVariants", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()))
                lVariantID = 0;


            // The default is 2 decimals. With UseCurrencyDecimals and a known currency unit,
            // CurrDecimals of that currency is used instead, with 0 as the lookup fallback.
            int lDecimals = 2;
            if (this.oProps.get_bProp("UseCurrencyDecimals", false))
            {
                string sCurrUnit = ShoppingCartFunctions.gsGetCurrUnit(this.moPortalInfo);
                if (!string.IsNullOrEmpty(sCurrUnit))
                    lDecimals = DataMethods.glGetDBValue(this.moPortalInfo.oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }


            decimal cRawPrice = default(decimal);
            decimal cOldPrice = default(decimal);


            decimal cDiscountPercentProduct = default(decimal);

            // 1. Price ermitteln
            cRawPrice = ProductFunctions.gcGetProductPrice(this.moPortalInfo, lProductID, lVariantID);
            // The price is rounded before and after the discount. For example, 19.99 with a 10 %
            // discount becomes 19.99 * 90 / 100 = 17.991, which is 17.99 at 2 decimals.
            cRawPrice = DataTypeFunctions.gcRound(cRawPrice, lDecimals);

            // in 4. Vorgang soll ja der Artikelrabatt noch berücksichtigt werden - muss auch hier schon für den Totalpreis gemacht werden
            cDiscountPercentProduct = ProductFunctions.gcGetProductDiscount(this.moPortalInfo, lProductID, lVariantID);

            cRawPrice = cRawPrice * (100 - cDiscountPercentProduct) / 100;
            cRawPrice = DataTypeFunctions.gcRound(cRawPrice, lDecimals);


            // 2. OldPrice ermitteln
            switch (lOldPriceOrigin)
            {
                // Origin 0 takes the old price from the shop's old-price list, and only when the
                // shop has one; otherwise the old price stays 0. Origins other than 0 and 1 also
                // leave it at 0.
                case 0:
                    // Preisliste des Shops verwenden
                    if (lPriceListID > 0)
                        cOldPrice = DataTypeFunctions.gcRound(ProductFunctions.gcGetProductPriceListPrice(this.moPortalInfo, lProductID, lVariantID, lPriceListID), lDecimals);
                    break;
                // Origin 1 sets the IgnoreActionPriceList session value before the second price
                // call and clears it right after. The clearing keeps later price calls in the same
                // session from still skipping action price lists.
                case 1:
                    // hier AcionList ausschalten, falls eine im Kontext schon angewendet weden sollte
                    this.moPortalInfo.oClientInfo.oSessionCache.gbSetValue("B2B", "ShopProductPrice", "IgnoreActionPriceList", -1);
                    cOldPrice = DataTypeFunctions.gcRound(ProductFunctions.gcGetProductPrice(this.moPortalInfo, lProductID, lVariantID, 1m, string.Empty, true), lDecimals);
                    this.moPortalInfo.oClientInfo.oSessionCache.gbClearValue("B2B", "ShopProductPrice", "IgnoreActionPriceList");
                    break;
            }

            // 3. Rabatt berücksichtigen
            if (cOldPrice > 0)
            {
                // The product discount is applied to the old price as well, unless NoDiscount is
                // set. For example, an old price of 25.00 with 10 % becomes 22.50, so both prices
                // are compared after the discount.
                if (!bNoDiscount)
                    cOldPrice = cOldPrice * (100 - cDiscountPercentProduct) / 100;

                cOldPrice = DataTypeFunctions.gcRound(cOldPrice, lDecimals);
            }


            bool bShow = false;
            // 4. Wenn OldPrice gesetzt ist, RAwPrice aber kleiner als OldPrice, dann den OldPrice anzeigen
            switch (lShowOldPrice)
            {
                // ShowOldPrice 0 never shows the old price, and 1 shows it whenever it is above 0.
                // Mode 2 shows it only when a shop price list or origin 1 applies and the current
                // price is lower, so 17.99 against 22.50 shows it, while equal prices do not. Any
                // other value shows nothing.
                case 0:
                    bShow = false;
                    break;
                case 1:
                    bShow = cOldPrice > 0;
                    break;
                case 2:
                    if ((lPriceListID > 0) || (lOldPriceOrigin == 1))
                        bShow = cRawPrice < cOldPrice;
                    break;
            }



            // Ausgabe
            if (string.IsNullOrEmpty(sHTMLTag))
                sHTMLTag = "span";

            // The wrapper tag defaults to span, and NoID leaves out its id as well as every inner
            // id.
            osHTML.bAppend("<" + sHTMLTag);
            if(!bNoID)
                osHTML.bAppend(" id=\"" + this.sElementName + "\" ");
            osHTML.bAppend(">");

            // OldPrice anzeigen
            if(bShow)
            {
                // With HidePreFieldOnVariant, the pre-texts for the old and the current price are
                // left out whenever a valid variant is selected. The post-texts are still written.
                if ((lVariantID <= 0) || !bHidePreFieldOnVariant)
                {
                    sPriceText = WPToolFunc.gsGetElementText(this.moPortalInfo, this.lElementID, "OldPricePre", false);
                    if (!string.IsNullOrEmpty(sPriceText))
                    {
                        // Pre- and post-texts use their own class when one is set, and otherwise
                        // the class of the price they belong to.
                        mAddText(ref osHTML, sLabelTag, this.sElementName + "_OldPricePre", sPriceText, string.IsNullOrEmpty(sClassOldPricePre) ? sClassOldPrice : sClassOldPricePre, bNoID);
                    }
                }

                // Both prices are formatted with the same lDecimals that were used for rounding.
                sPriceText = DataTypeFunctions.gsFormatNumber(cOldPrice, lDecimals);
                if (!string.IsNullOrEmpty(sPriceText))
                {
                    mAddText(ref osHTML, sLabelTag, this.sElementName + "_OldPrice", sPriceText, sClassOldPrice, bNoID);
                }

                sPriceText = WPToolFunc.gsGetElementText(this.moPortalInfo, this.lElementID, "OldPricePost", false);
                if (!string.IsNullOrEmpty(sPriceText))
                {
                    mAddText(ref osHTML, sLabelTag, this.sElementName + "_OldPricePost", sPriceText, string.IsNullOrEmpty(sClassOldPricePost) ?  sClassOldPrice : sClassOldPricePost, bNoID);
                }

            }

            // Price anzeigen
            if((lVariantID <= 0) || !bHidePreFieldOnVariant)
            {
                sPriceText = WPToolFunc.gsGetElementText(this.moPortalInfo, this.lElementID, "PricePre", false);
                if (!string.IsNullOrEmpty(sPriceText))
                {
                    mAddText(ref osHTML, sLabelTag, this.sElementName + "_PricePre", sPriceText, string.IsNullOrEmpty(sClassPricePre) ? sClassPrice : sClassPricePre, bNoID);
                }
            }

            sPriceText = DataTypeFunctions.gsFormatNumber(cRawPrice, lDecimals);
            if (!string.IsNullOrEmpty(sPriceText))
            {
                mAddText(ref osHTML, sLabelTag, this.sElementName + "_Price", sPriceText, sClassPrice, bNoID);
            }

            sPriceText = WPToolFunc.gsGetElementText(this.moPortalInfo, this.lElementID, "PricePost", false);
            if (!string.IsNullOrEmpty(sPriceText))
            {
                mAddText(ref osHTML, sLabelTag, this.sElementName + "_PricePost", sPriceText, string.IsNullOrEmpty(sClassPricePost) ? sClassPrice : sClassPricePost, bNoID);
            }

            osHTML.bAppend("</" + sHTMLTag + ">");
            if (bAddBR)
                osHTML.bAppend("<BR>");

            return true;
        }

        /// <summary>
        /// Writes one element with the given tag name, an id unless bNoID is set, and a class only
        /// when one is given. The text is appended exactly as passed in.
        /// </summary>
        private void mAddText(ref FastString osHTML, string sLabelTag, string sLabelID, string sText, string sClass, bool bNoID)
        {
            osHTML.bAppend("<" + sLabelTag);
            if (!bNoID)
                osHTML.bAppend(" id=\"" + sLabelID + "\" ");
            if(!string.IsNullOrEmpty(sClass))
                osHTML.bAppend(" class=\"" + sClass + "\" ");

            osHTML.bAppend(">");

            osHTML.bAppend(sText);
            osHTML.bAppend("</" + sLabelTag + ">");
        }
    }
}
