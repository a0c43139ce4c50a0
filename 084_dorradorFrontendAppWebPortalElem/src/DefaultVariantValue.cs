/*
 * Shows one value of a product's default variant, chosen by the ValueType property: its formatted
 * price or its variant description. The product comes from the ProductID portal parameter.
 * mlGetDefaultVariantID turns the product's default dimension values into a key and asks
 * StockVariant.glGetVariantID for the matching variant, and the two msGet helpers read the price
 * or description for it. bDraw then applies the empty-text and length rules and wraps label, value
 * and after-text in tags named by sLabelTag.
 */
using System;
using System.Web;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
 

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	/// <summary>
	/// zeichnet den Wert des Standardvarianteneintrags eines Produktes (preis oder bezeichnung)
	/// </summary>
	public class DefaultVariantValue: WPElement
	{

		#region bDraw
		/// <summary>
		/// Elementklasse zeichnen
		/// </summary>
		/// <param name="osHTML">HTML-Ausgabe</param>
		/// <returns></returns>
		public override bool bDraw( FastString osHTML )
		{

			string sAfter;
			bool bAddBR;
			string sLabel;
			string sAfterLabel;
            string sValText = "";
            

            if (!bReadProps())
                return false;

            // property
            string sFormat = oProps.get_sProp("WPFormatExt", "");
            if (sFormat.bIsNullOrEmpty())
                sFormat = oProps.get_sProp("Class", "");
            string sLabelFormat = oProps.get_sProp("WPFormatLabelExt", "");
            if (sLabelFormat.bIsNullOrEmpty())
                sLabelFormat = oProps.get_sProp("ClassLabel", "");
            string sAfterFormat = oProps.get_sProp("WPFormatAfterExt", "");
            if (sAfterFormat.bIsNullOrEmpty())
                sAfterFormat = oProps.get_sProp("ClassAfter", "");

            // Only the Price and Desc members of eDefaultVariantValueElementValueType are handled;
            // any other value leaves sValText empty, so the empty-value rules below apply.
            int lValType = oProps.get_lProp("ValueType", 0);
            bAddBR = oProps.get_bProp("AddBR", false);
            bool bDontShowIfEmpty = oProps.get_bProp("DontShowIfEmpty", false);
            int lMaxTextLen = oProps.get_lProp("MaxTextLength", 0);
            bool bMaxTextLenAddDots = oProps.get_bProp("MaxTextLengthAddDots", false);
            
			// angezeigter text
			sLabel = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "LabelText", false );
			sAfterLabel = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "AfterText", false );

            switch (lValType)
            {

                case (int)eDefaultVariantValueElementValueType.Price:
                    {
                        sValText = msGetDefaultVariantPrice(moPortalInfo);
                        break;
                    }

                case (int)eDefaultVariantValueElementValueType.Desc:
                    {
                        sValText = msGetDefaultVariantDesc(moPortalInfo);
                        break;
                    }
            }

            // With DontShowIfEmpty, nothing at all is written, label included; otherwise EmptyText
            // replaces the value, but only if that text is set.
            if (string.IsNullOrEmpty(sValText))
            {
                if (bDontShowIfEmpty)
                    return true;

                string sEmpty = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "EmptyText", false);
                if (!string.IsNullOrEmpty(sEmpty))
                    sValText = sEmpty;
            }


            // text ggf. abschneiden
            if (lMaxTextLen > 0)
            {
                // Truncation counts the dots within the limit. Example: a limit of 10 with dots on
                // a 15-character text keeps 7 characters plus "...", 10 in all; a limit of 2 drops
                // to 0 and yields just "...", which is 3 characters.
                if (StringFunctions.Len(sValText) > lMaxTextLen)
                {
                    if (bMaxTextLenAddDots)
                    {
                        lMaxTextLen -= 3;
                        if (lMaxTextLen < 0)
                            lMaxTextLen = 0;

                        sValText = StringFunctions.Left(sValText, lMaxTextLen) + "...";
                    }
                    else
                    {
                        sValText = StringFunctions.Left(sValText, lMaxTextLen);
                    }

                }
            }



			// Beschreibungstext VOR dem Block
			if ( sLabelFormat.bIsNotNullOrEmpty() && sLabel.bIsNotNullOrEmpty() )
			{
                // The label gets its own tag, with id "lbl" plus the element name, only when both
                // a label format and a label text exist; with a label format but no text, no label
                // is drawn.
                osHTML.bAppend("<" + moPortalInfo.sLabelTag);
                osHTML.bAppend(" id=\"lbl" + sElementName + "\"");

				if ( sLabelFormat.bIsNotNullOrEmpty() )
					osHTML.bAppend( " class=\"" + sLabelFormat + "\"" );

				osHTML.bAppend( ">" );
				osHTML.bAppend( sLabel );
                osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
			}

            osHTML.bAppend("<" + moPortalInfo.sLabelTag);
            osHTML.bAppend(" id=\"" + sElementName + "\"");
            if (sFormat.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sFormat + "\"");
            osHTML.bAppend(">");

            // Without a label format, the label text is written inline in the value tag instead,
            // directly before the value.
            if (sLabelFormat.bIsNullOrEmpty())
                osHTML.bAppend(sLabel);

            osHTML.bAppend(sValText);

            // The after-text follows the same rule: with no after-format, it follows the value
            // inside the same tag.
            if (sAfterFormat.bIsNullOrEmpty())
                osHTML.bAppend(sAfterLabel);

            osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">" + StringFunctions.vbCrLf());


			// After-Text
			if ( sAfterLabel.bIsNotNullOrEmpty() && sAfterFormat.bIsNotNullOrEmpty() )
			{
                // A separate after-text tag, with id "lbl2" plus the element name, needs both the
                // after-text and its format.
                osHTML.bAppend("<" + moPortalInfo.sLabelTag);
				osHTML.bAppend( " id=\"lbl2" + sElementName + "\"" );
				
                if (sAfterFormat.bIsNotNullOrEmpty())
					osHTML.bAppend( " class=\"" + sAfterFormat + "\"" );

				osHTML.bAppend( ">" );
				osHTML.bAppend( sAfterLabel );
                osHTML.bAppend("</" + moPortalInfo.sLabelTag + ">");
			}

			if ( bAddBR )
				osHTML.bAppend("<br />" + StringFunctions.vbCrLf() );

			return true;
		} // bDraw
		#endregion

        #region get DefaultVariantID
        /// <summary>
        /// Returns -1 when no product is given; otherwise it returns whatever glGetVariantID gives
        /// for the built key, and callers treat 0 or below as no variant.
        /// </summary>
        private static int mlGetDefaultVariantID(PortalInfo oPortalInfo)
        {

            int lProductID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ProductID");

            if (lProductID == 0) return -1;

            // Variante
            FastRecordset rsVar = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo, "DimensionID, DefaultValueID",
                                                                    "tdProductDimensions",
                                                                    "DefaultValueID IS NOT NULL AND ProductID=" + lProductID,
                                                                    "", "");

            string sVarProps = String.Empty;
            // Builds DimensionID-DefaultValueID pairs joined by underscores, in the order the rows
            // come back. Example: rows (3, 17) and (5, 42) give "3-17_5-42"; a product without
            // default values gives an empty string.
            while (!rsVar.EOF)
            {
                if (!string.IsNullOrEmpty(sVarProps))
                    sVarProps += "_";

                sVarProps += rsVar[0].sValue + "-" + rsVar[1].sValue;
                rsVar.MoveNext();
            }


            return StockVariant.glGetVariantID(oPortalInfo.oClientInfo, lProductID, sVarProps);
        }
        #endregion

        #region Default Variant Desc
        private static string msGetDefaultVariantDesc(PortalInfo oPortalInfo)
        {
            int lProductID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ProductID");

            if (lProductID == 0) return string.Empty;

            int lVariantID = mlGetDefaultVariantID(oPortalInfo);

            // Both helpers return an empty string for a missing product or variant, which bDraw
            // then handles through its empty-value rules.
            if (lVariantID <= 0) return string.Empty;

            string sDesc = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "VariantDesc",
                                                "tdProductVariants",
                                                "ProductID=" + lProductID + " AND VariantID=" + lVariantID);

            return sDesc;
        }

        #endregion

        #region Default Variant Price
        private static string msGetDefaultVariantPrice(PortalInfo oPortalInfo)
        {

            int lProductID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ProductID");

            if (lProductID == 0) return string.Empty;

            int lVariantID = mlGetDefaultVariantID(oPortalInfo);

            if (lVariantID <= 0) return string.Empty;

            // The price for the product and its default variant comes from
            // ProductFunctions.gcGetProductPrice and is passed to gsFormatNumber with the argument
            // 2.
            return DataTypeFunctions.gsFormatNumber(ProductFunctions.gcGetProductPrice(oPortalInfo, lProductID, lVariantID), 2);
        }
        #endregion



    } // DefaultVariantValue
}
