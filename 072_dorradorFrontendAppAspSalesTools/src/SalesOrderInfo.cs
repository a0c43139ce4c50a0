/*
 * Builds the texts and HTML fragments that sales order screens and printouts show for an order and
 * its positions: stock and availability warnings, payment and cash-discount blocks, component and
 * variant listings with serial numbers, quantity formula texts, minimum-quantity checks and margin
 * warnings. Settings come from GeneralProperties and single values from DataMethods lookups. Many
 * of the larger methods first raise a before event with a DynamicObject, so a handler can change
 * inputs or supply the whole result before the built-in logic runs. Stock figures are computed in
 * gsGetPosStateText, which msGetAvailNotification and gbGetCombinationsInfo reuse; the latter
 * calls it once per flattened component and keeps the smallest result.
 */
using dorrador.Sys.Main;
using System;
using System.Collections.Generic;
using dorrador.Sys.Permissions;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Base.General;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
namespace dorrador.FrontendApp.AspSalesTools
{
    /// <summary>
    /// Static helper class without fields. Each method takes the ClientInfo of the current session
    /// for settings, database access, translation and events. Apart from ref parameters, the only
    /// state written here is the PartHasStock flag that gbGetCombinationsInfo puts into the session
    /// cache.
    /// </summary>
    public class SalesOrderInfo
    {
        /// <summary>
        /// Returns a warning text for a sales position, or an empty string when no warning applies.
        /// Two checks are possible: availability (entered quantity against disposable stock, via
        /// msGetAvailNotification) and notification level (stock after this order against the
        /// product's reorder level). When both apply, the availability text wins. cQuantity is the
        /// entered quantity in the position unit; it is converted to the base unit only for the
        /// notification-level check.
        /// </summary>
        public static string gsGetStockNotification(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, decimal cQuantity)
        {
            Recordset rsProduct;
            decimal cOrderQuantity =0, cMeasure;
            string sText;
            decimal cCurrAvail = 0;
            int lStateOutput;
            bool bStock;
            bool bAvailable;
            bool bReduced = false;
            // Sales_StockWarning enables the notification-level check and
            // Sales_StockWarningAvailable the availability check; the product state and event
            // handlers below can still change both.
            bStock = GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_StockWarning");
            bAvailable = GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_StockWarningAvailable");

            int lProductState = 0;
            int lProductID;
            int lProductStateWarningAvailable = 0;

            lProductID = oSalesPos.oMember.get_lProp("ProductID");
            if (lProductID != 0)
                lProductState = ProductTools.glGetProductState(oClientInfo, lProductID);

            // A product state can override the availability setting through WarningAvailableStock:
            // 1 forces the availability check on, 2 forces it off, and any other value, including
            // 0 when the product has no state, keeps the general property.
            if (lProductState != 0)
                lProductStateWarningAvailable = DataMethods.glGetDBValue(oClientInfo, "WarningAvailableStock", "tdProductStates",
                                       "StateID=" + lProductState, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lProductStateWarningAvailable == 1)
                bAvailable = true;
            else if (lProductStateWarningAvailable == 2)
                bAvailable = false;

            // The before event receives the order, the position and both flags. A handler can
            // cancel, in which case the text it put into sException becomes the returned warning,
            // or it can rewrite Stock and Avail, which are read back right after.
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("SalesOrder", oSalesOrder);
            oDyn.set_Prop("SalesPos", oSalesPos);
            oDyn.set_Prop("Stock", bStock);
            oDyn.set_Prop("Avail", bAvailable);
            string sException = "";
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderInfo", "GetStockNotification", "", oDyn, ref sException))
                return sException;
            
            bStock = oDyn.get_bProp("Stock");
            bAvailable = oDyn.get_bProp("Avail");

            // With both checks off, the edition check and all lookups are skipped.
            if (!bStock && !bAvailable)
                return "";

            // Notification nur anzeigen, wenn EDition 2 of das rechnungswesen mitsynchronisiert wird
            if (!Editions.gbCheckDBEditions(oClientInfo, "KFM2, WWS, FIL"))
                return "";

            // StateOutput of the order type is read once here; the availability gate below needs
            // it to be non-negative with its lowest bit set. Example: 3 or 1 keeps the check, 2 or
            // -1 switches it off.
            lStateOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes",
                                    "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (bStock)
            {
                // The notification-level check is kept only for order types whose WarehouseStock
                // value is -1; any other value, including the default 0 when the type is not
                // found, drops it.
                if (DataMethods.glGetDBValue(oClientInfo, "WarehouseStock", "tdSalesOrderTypes",
                                        "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != -1)
                    bStock = false;
            }

            if (bAvailable)
            {
                if (lStateOutput < 0 || ((lStateOutput & 1) == 0))
                    bAvailable = false;
            }

            if (bAvailable)
            {
                // A non-empty availability warning is returned at once, so the notification-level
                // message only appears when the quantity fits into the disposable stock or the
                // availability check is off.
                sText = msGetAvailNotification(oClientInfo, oSalesOrder, oSalesPos, cQuantity);
                if (sText.bIsNotNullOrEmpty())
                    return sText;
            }


            if (!bStock)
                return "";

            // From here on cQuantity is in the base unit; a factor of 0 means none is set and the
            // quantity stays as entered. Example: 3 with UnitConversion 12 becomes 36.
            if (oSalesPos.oMember.get_cProp("UnitConversion") != 0)
                cQuantity = cQuantity * oSalesPos.oMember.get_cProp("UnitConversion");

            // One product row supplies the base unit and decimals for the message, the stored
            // stock, the notification level and the product type. A missing product gives no
            // warning, and the recordset is closed before returning.
            rsProduct = DataMethods.grsGetDBRecordset(oClientInfo, "BaseUnit, BaseDecimals, Stock, StockNotification, ProductType", "tdProducts",
                                        "ProductID=" + oSalesPos.oMember.get_lProp("ProductID"), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsProduct.EOF)
            {
                rsProduct.Close();
                return "";
            }

            // Only product types flagged IsStock are checked; for other types the method falls
            // through to the empty result.
            if (DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + (rsProduct.get_Fields("ProductType").lValue), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
            {

                //Bestand holen
                cCurrAvail = -cQuantity;
                // The projected stock starts at minus the requested base quantity and adds the
                // stored stock when it is not NULL, so a NULL stock counts as zero. The position's
                // own MainPosQuantity is then added back.
                if (!DataTypeFunctions.IsDBNull(rsProduct.get_Fields("Stock").Value))
                    cCurrAvail += rsProduct.get_Fields("Stock").cValue;

                // Menge der Auftragsposition evtl hinzurechnen
                cCurrAvail += oSalesPos.oMember.get_cProp("MainPosQuantity");

                // Bestände aller Auftragspositionen die den selben Artikel bestellen anteilig abrechnen
                foreach (SalesOrderPos oSalesOrderSalesOrderPos in oSalesOrder.Positions)
                {
                    // Every other position of the order with PosType 1 and the same product
                    // reduces the projected stock by Quantity times UnitConversion minus its
                    // MainPosQuantity; the current position is excluded by OrderPosID. Worked
                    // example: stock 50, this position 10 with MainPosQuantity 10, one other
                    // position of 15 with factor 1 and MainPosQuantity 0 gives 50 - 10 + 10 - 15 =
                    // 35.
                    if (oSalesOrderSalesOrderPos.oMember.get_lProp("OrderPosID") != oSalesPos.oMember.get_lProp("OrderPosID") & oSalesOrderSalesOrderPos.oMember.get_lProp("PosType") == 1 & oSalesOrderSalesOrderPos.oMember.get_lProp("ProductID") == oSalesPos.oMember.get_lProp("ProductID"))
                        cOrderQuantity = cOrderQuantity + (oSalesOrderSalesOrderPos.oMember.get_cProp("Quantity") * oSalesOrderSalesOrderPos.oMember.get_cProp("UnitConversion")) - oSalesOrderSalesOrderPos.oMember.get_cProp("MainPosQuantity");
                }

                // The summed quantity of the other positions is taken off once, after the loop has
                // visited all positions.
                cCurrAvail -= cOrderQuantity;

                // gelieferten Bestand hinzuaddieren
                cCurrAvail += 0;

                // The level comes first from the product's row with VariantID 0 for the user's
                // current division; a value of 0 there, including no row, falls back to the
                // product's own StockNotification field.
                decimal cStockNotification = DataMethods.gcGetDBValue(oClientInfo, "StockNotification", "tdProductStockNotifications",
                        "ProductID=" + oSalesPos.oMember.get_lProp("ProductID") + " And VariantID=0 And DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (cStockNotification == 0)
                    cStockNotification = (rsProduct.get_Fields("StockNotification").cValue);

                // The warning fires only for a positive level that the projected stock falls
                // below. With the example above and a level of 40, 35 < 40 triggers it; a level of
                // 0 never does.
                if (cStockNotification > decimal.Zero && cCurrAvail < cStockNotification)
                {
                    if (bReduced)
                        sText = Dictionary.gsTranslate(oClientInfo, "Der Meldebestand von $1 würde durch diesen und andere Aufträge unterschritten !\\n\\nNeuer Bestand wäre:  $2");
                    else
                        sText = Dictionary.gsTranslate(oClientInfo, "Der Meldebestand von $1 ist unterschritten !\\n\\nNeuer Bestand: $2");
                    // The translated text holds a literal backslash-n sequence, turned into CR/LF
                    // here before $1 (the level) and $2 (the projected stock) are filled in, both
                    // formatted with BaseDecimals and followed by the base unit.
                    sText = StringFunctions.Replace(sText, "\\n", StringFunctions.vbCrLf(), true);
                    sText = StringFunctions.Replace(sText, "$1", DataTypeFunctions.gsFormatNumber(cStockNotification, rsProduct.get_Fields("BaseDecimals").lValue) + " " + rsProduct.get_Fields("BaseUnit").sValue, true);
                    sText = StringFunctions.Replace(sText, "$2", DataTypeFunctions.gsFormatNumber(cCurrAvail, rsProduct.get_Fields("BaseDecimals").lValue) + " " + rsProduct.get_Fields("BaseUnit").sValue, true);
                    return sText;
                }
            }

            return "";
        }

        /// <summary>
        /// Loads the order by ID and delegates to gsGetStockNotification for the position whose
        /// OrderPosID equals lPosID. An order that fails to load, or a position that is not found,
        /// gives an empty string.
        /// </summary>
        public static string gsGetStockNotificationID(ClientInfo oClientInfo, int lPosID, decimal cQuantity, int lOrderID)
        {
            SalesOrder oSalesOrder = new SalesOrder();

            if (!oSalesOrder.gbLoad(oClientInfo, lOrderID))
                return "";

            foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
            {
                if (oSalesOrderPos.oMember.get_lProp("OrderPosID") == lPosID)
                    return gsGetStockNotification(oClientInfo, oSalesOrder, oSalesOrderPos, cQuantity);
            }

            return "";
        }

        /// <summary>
        /// Shorthand for the table layout, that is bNoTable false.
        /// </summary>
        public static string gsGetPaymentText(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            return gsGetPaymentText(oClientInfo, oSalesOrder, false);
        }

        /// <summary>
        /// Builds the HTML block that says how each payment of the order is to be paid: an intro
        /// line, an optional valuta date, either a custom cash-discount text or standard lines for
        /// discount 1, discount 2 and the net target, then the payment condition's print text. With
        /// bNoTable the parts are div elements, otherwise nested tables; with several payments each
        /// payment sits in a row of an outer table. An order without payments gives an empty
        /// string; exceptions are logged and thrown on.
        /// </summary>
        public static string gsGetPaymentText(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bNoTable)
        {
            FastString oText;
            string sLanguage;
            bool bCashDiscountPrint = false;
            bool bStopPrintText = false;
            string sCollectionType;
            string sCollectionTypeName = "";
            int lCashDiscountDuration;
            string sUnitFNP;
            string sUnitFewDaysFNP;
            string sSkontoFNP;
            string sWithoutDeductionFNP;
            string sUntilFNP;
            string sNoBreakOpen;
            string sSpace;
            string sNoBreak;
            decimal cOrderSumGross;
            decimal cOrderSumCashDiscountable;
            decimal cPaymentSum;
            decimal cCashDiscountPercent;
            string sWkz;
            string sSign;
            bool bShowUntilDate;
            bool bNotFirstPayment = false;
            DateTime dtDate;
            string sData;
            string sPaymentText;
            string sCustomText;
            string sSepaMandat;
            bool bPrintMode;
            bool bCashDiscountPayment;
            bool bHideTotalPayment;
            bool bTest;
            bool bNoMarginFNP;
            bool bNoBR;
            DynamicObject oDyn = new DynamicObject();
            string sException = "";

            try
            {
                // Layout switches: PrintOrderPaymentTableFix pads amounts with a long run of
                // non-breaking spaces, PrintOrderPaymentHideFinalLine can drop the net target
                // line, PrintOrderPaymentNoMargin shrinks the left indent to one space, and
                // PrintOrderPaymentNoBR keeps the term column on one line with fixed cell widths.
                bPrintMode = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentTableFix");
                bHideTotalPayment = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentHideFinalLine");
                bNoMarginFNP = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentNoMargin");
                bNoBR = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PrintOrderPaymentNoBR");

                oDyn.set_Prop("Order", oSalesOrder);
                // The event's return value is not checked here; only a non-empty sException from a
                // handler replaces the whole payment text.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "GetPaymentText", "", oDyn, ref sException);
                if (sException.bIsNotNullOrEmpty())
                    return sException;

                if (oSalesOrder.Payments.lCount() < 1)
                    return "";
                oText = new FastString();

                // The outer table is opened only for more than one payment, and its closing tag at
                // the end tests the same count, so both conditions must change together.
                if (!bNoTable)
                    if (oSalesOrder.Payments.lCount() > 1)
                        oText.bAppend("<table style=\"width:100%;\" cellspacing=\"0\" cellpadding=\"0\">");

                // The order language drives every translation in the block, so the text follows
                // the customer's language rather than the user's.
                sLanguage = oSalesOrder.oMember.get_sProp("Language");

                bool bNoValutaDate;

                // The valuta date line is suppressed globally by OrderPrint_NoValutaDate or per
                // order type by NoValutaDatePrint.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPrint_NoValutaDate"))
                    bNoValutaDate = true;
                else
                    bNoValutaDate = DataMethods.gbGetDBValue(oClientInfo, "NoValutaDatePrint", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), false, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Sales_PaymentFirstNullText, when set, is translated once here and later replaces
                // the duration wording of a discount line whose duration is 0.
                sSepaMandat = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentFirstNullText");
                if (sSepaMandat.bIsNotNullOrEmpty())
                    sSepaMandat = Dictionary.gsTranslateUserLanguage(oClientInfo, sSepaMandat, sLanguage);

                foreach (SalesOrderPayment oOrderPayment in oSalesOrder.Payments)
                {
                    // The collection type decides whether discount lines are printed, supplies the
                    // name used in the intro, and can end the loop after this payment. These three
                    // variables are declared outside the loop, so a payment without a collection
                    // type keeps the values of the previous payment.
                    sCollectionType = oOrderPayment.oMember.get_sProp("CollectionType");
                    if (sCollectionType.bIsNotNullOrEmpty())
                    {
                        bCashDiscountPrint = DataMethods.glGetDBValue(oClientInfo, "PrintCashDiscount", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                        sCollectionTypeName = DataMethods.gsGetDBValue(oClientInfo, "CollectionTypeDesc", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        bStopPrintText = DataMethods.gbGetDBValue(oClientInfo, "StopPrintText", "tdCollectionTypes", "CollectionTypeID=" + sCollectionType.gs2Sql(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }

                    // With several payments each payment opens a row of the outer table; from the
                    // second payment on, a row holding a single non-breaking space first separates
                    // it from the payment before.
                    if (oSalesOrder.Payments.lCount() > 1)
                    {
                        if (bNoTable)
                            oText.bAppend("<div>");
                        else
                            oText.bAppend("<tr><td>");
                        if (bNotFirstPayment)
                        {
                            if (bNoTable)
                                oText.bAppend("&nbsp;</div><div>");
                            else
                                oText.bAppend("&nbsp;</td></tr><tr><td>");
                        }
                    }

                    // Each payment gets its own two-column table; the empty first row fixes the
                    // column count for the colspan rows that follow.
                    if (bNoTable)
                    {
                        oText.bAppend("<div>");
                    }
                    else
                    {
                        oText.bAppend("<table cellspacing=\"0\" cellpadding=\"0\">");
                        oText.bAppend("<tr><td></td><td></td></tr>");
                        oText.bAppend("<tr><td colspan=\"2\">");
                    }

                    oDyn = new DynamicObject();
                    oDyn.set_Prop("Payment", oOrderPayment);
                    oDyn.set_Prop("Order", oSalesOrder);
                    // A handler of PaymentextIntro may set IntroText, which replaces both the
                    // configured intro sentence and the collection type name.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderInfo", "PaymentextIntro", "", oDyn);
                    if (oDyn.get_sProp("IntroText", "").bIsNotNullOrEmpty())
                        oText.bAppend(oDyn.get_sProp("IntroText", ""));
                    else
                    {
                        // Default intro: the Sales_PaymentText property or the built-in German
                        // sentence, followed by the translated collection type name.
                        sData = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentText", "Bitte überweisen Sie den Gesamtbetrag von");
                        oText.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, sData, sLanguage));
                        oText.bAppend(" " + Dictionary.gsTranslateUserLanguage(oClientInfo, sCollectionTypeName, sLanguage));
                    }

                    // When no discount lines follow and there are several payments, this payment's
                    // own sum is appended to the intro line with the currency sign, indented by
                    // five or, with PrintOrderPaymentNoMargin, one non-breaking space.
                    if (!bCashDiscountPrint && oSalesOrder.Payments.lCount() > 1)
                    {
                        sNoBreakOpen = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;";
                        if (bNoMarginFNP)
                            sNoBreakOpen = "&nbsp;";

                        sWkz = oSalesOrder.oMember.get_sProp("CurrUnit");
                        sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + (sWkz.gs2Sql()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        cPaymentSum = oOrderPayment.oMember.get_cProp("PaymentSum");
                        oText.bAppend(sNoBreakOpen + Currencies.gsCurrFormat(oClientInfo, cPaymentSum, sWkz) + "&nbsp;" + sSign);
                    }

                    if (bNoTable)
                        oText.bAppend("</div>");
                    else
                        oText.bAppend("</td></tr>");

                    // The valuta date is printed only when it differs from the order date. The
                    // same dtDate is also the base for the until dates of the discount and target
                    // lines further down.
                    dtDate = oOrderPayment.oMember.get_dtProp("ValutaDate");
                    if (!bNoValutaDate && dtDate != oSalesOrder.oMember.get_dtProp("OrderDate"))
                    {
                        if (bNoTable)
                            oText.bAppend("<div>");
                        else
                            oText.bAppend("<tr><td colspan=\"2\">");
                        oText.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "Valutadatum", sLanguage));
                        oText.bAppend("&nbsp;&nbsp;" + dtDate.ToShortDateString());
                        if (bNoTable)
                            oText.bAppend("</div>");
                        else
                            oText.bAppend("</td></tr>");
                    }

                    sCustomText = "";
                    // A custom discount text from msGetCustomPaymentDiscountText takes precedence:
                    // its line breaks become <br>, it is printed as one row, and clearing
                    // bCashDiscountPrint skips the standard discount and target lines below.
                    if (bCashDiscountPrint)
                    {
                        sCustomText = msGetCustomPaymentDiscountText(oClientInfo, oSalesOrder, oOrderPayment);
                        if (sCustomText.bIsNotNullOrEmpty())
                        {
                            sCustomText = StringFunctions.Replace(sCustomText, StringFunctions.vbCrLf(), "<br>", true);
                            sCustomText = StringFunctions.Replace(sCustomText, StringFunctions.Chr(10).ToString(), "<br>", true);
                            if (bNoTable)
                                oText.bAppend("<div>");
                            else
                                oText.bAppend("<tr><td>");
                            oText.bAppend(sCustomText);
                            if (bNoTable)
                                oText.bAppend("</div>");
                            else
                                oText.bAppend("</td><td></td></tr>");
                            bCashDiscountPrint = false;
                        }
                    }

                    if (bCashDiscountPrint)
                    {
                        // sSpace stays five non-breaking spaces and separates the term from the
                        // rate, sNoBreak is four of them (twenty) and pads amounts in print mode;
                        // only the leading indent sNoBreakOpen shrinks when
                        // PrintOrderPaymentNoMargin is set.
                        sNoBreakOpen = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;";
                        sSpace = sNoBreakOpen;
                        sNoBreak = sSpace + sSpace + sSpace + sSpace;
                        if (bNoMarginFNP)
                            sNoBreakOpen = "&nbsp;";

                        sUnitFNP = Dictionary.gsTranslateUserLanguage(oClientInfo, "Tage", sLanguage);
                        sUnitFewDaysFNP = Dictionary.gsTranslateUserLanguage(oClientInfo, "Tag", sLanguage);
                        sSkontoFNP = Dictionary.gsTranslateUserLanguage(oClientInfo, "Skonto", sLanguage);
                        sWithoutDeductionFNP = Dictionary.gsTranslateUserLanguage(oClientInfo, "ohne Abzug", sLanguage);
                        sUntilFNP = Dictionary.gsTranslateUserLanguage(oClientInfo, "bis", sLanguage);

                        // The discount applies only to the discountable share of the gross sum, so
                        // both order sums are read once here for the two discount lines.
                        cOrderSumGross = oSalesOrder.oMember.get_cProp("OrderSumGross");
                        cOrderSumCashDiscountable = oSalesOrder.oMember.get_cProp("OrderSumCashDiscountable");
                        sWkz = oSalesOrder.oMember.get_sProp("CurrUnit");
                        sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + (sWkz.gs2Sql()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // Until dates are shown only for order types whose Fincancials value is
                        // negative.
                        bShowUntilDate = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) < 0;

                        lCashDiscountDuration = 0;
                        bCashDiscountPayment = false;

                        // Discount 1 is printed when its rate is positive and either part of the
                        // order is discountable or the gross sum is zero; in the zero case the
                        // amount printed is 0, because the ratio below cannot be formed.
                        cCashDiscountPercent = oOrderPayment.oMember.get_cProp("CashDiscountPercent1");
                        // Skonto 1 aufführen
                        if (cCashDiscountPercent > 0 & ((cOrderSumCashDiscountable != 0) | cOrderSumGross == 0))
                        {
                            lCashDiscountDuration = oOrderPayment.oMember.get_lProp("CashDiscountDuration1");

                            if (bNoTable)
                                oText.bAppend("<div>");
                            else
                                oText.bAppend("<tr>");

                            if (!bNoTable)
                            {
                                if (bNoBR)
                                    oText.bAppend("<td style=\"width:100px\" ><nobr>");
                                else
                                    oText.bAppend("<td>");
                            }
                            // Duration text: the SEPA wording for duration 0 when configured, the
                            // singular unit for exactly 1, otherwise the number with the plural
                            // unit, for example 14 followed by the translated plural.
                            if (lCashDiscountDuration == 0 && sSepaMandat.bIsNotNullOrEmpty())
                                oText.bAppend((sNoBreakOpen + sSepaMandat));
                            else if (lCashDiscountDuration == 1)
                                oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFewDaysFNP));
                            else
                                oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFNP));

                            // The until date is dtDate plus the duration in days; a valuta date on
                            // the 1st plus 14 days shows the 15th.
                            if (bShowUntilDate)
                                oText.bAppend(" ( " + sUntilFNP + " " + DataTypeFunctions.DateAdd("d", lCashDiscountDuration, dtDate).ToShortDateString() + " )");

                            oText.bAppend(sSpace + DataTypeFunctions.gsCStr(cCashDiscountPercent) + " % " + sSkontoFNP + sSpace);

                            if (!bNoTable)
                            {
                                if (bNoBR)
                                {
                                    oText.bAppend("</nobr>");
                                    oText.bAppend("</td><td style=\"width:80%\" >");
                                }
                                else
                                    oText.bAppend("</td><td>");
                            }

                            if (cOrderSumGross == 0)
                                cPaymentSum = 0;
                            else
                            {
                                // Discounted amount = PaymentSum × (1 − Discountable/Gross ×
                                // rate/100), then cash-rounded for the currency. Example:
                                // PaymentSum 1000, gross 1190, discountable 595, rate 2 gives 1000
                                // × (1 − 0.5 × 0.02) = 990.
                                cPaymentSum = oOrderPayment.oMember.get_cProp("PaymentSum") * (decimal.One - ((cOrderSumCashDiscountable / cOrderSumGross) * cCashDiscountPercent / 100));
                                cPaymentSum = Currencies.gcCurrRoundCash(oClientInfo, cPaymentSum, sWkz);
                            }

                            if (bPrintMode)
                                oText.bAppend(sNoBreak);

                            oText.bAppend(Currencies.gsCurrFormat(oClientInfo, cPaymentSum, sWkz) + "&nbsp;" + sSign);

                            if (bNoTable)
                                oText.bAppend("</div>");
                            else
                                oText.bAppend("</td></tr>");
                            // Marks that a discount line was printed; together with the last
                            // printed duration this lets the target line be hidden below.
                            bCashDiscountPayment = true;
                        }

                        // Discount 2 follows the same rules and layout with CashDiscountPercent2
                        // and CashDiscountDuration2; when printed, its duration replaces discount
                        // 1's in lCashDiscountDuration.
                        cCashDiscountPercent = oOrderPayment.oMember.get_cProp("CashDiscountPercent2");
                        // Skonto 2 aufführen
                        if ((cCashDiscountPercent > 0) & ((cOrderSumCashDiscountable != 0) | (cOrderSumGross == 0)))
                        {
                            lCashDiscountDuration = oOrderPayment.oMember.get_lProp("CashDiscountDuration2");

                            if (bNoTable)
                                oText.bAppend("<div>");
                            else
                                oText.bAppend("<tr>");

                            if (!bNoTable)
                            {
                                if (bNoBR)
                                    oText.bAppend("<td style=\"width:100px\" ><nobr>");
                                else
                                    oText.bAppend("<td>");
                            }

                            if (lCashDiscountDuration == 0 && sSepaMandat.bIsNotNullOrEmpty())
                                oText.bAppend((sNoBreakOpen + sSepaMandat));
                            else if (lCashDiscountDuration == 1)
                                oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFewDaysFNP));
                            else
                                oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFNP));

                            if (bShowUntilDate)
                                oText.bAppend(" ( " + sUntilFNP + " " + DataTypeFunctions.DateAdd("d", lCashDiscountDuration, dtDate).ToShortDateString() + " )");

                            oText.bAppend(sSpace + DataTypeFunctions.gsCStr(cCashDiscountPercent) + " % " + sSkontoFNP + sSpace);

                            if (!bNoTable)
                            {
                                if (bNoBR)
                                {
                                    oText.bAppend("</nobr>");
                                    oText.bAppend("</td><td style=\"width:80%\" >");
                                }
                                else
                                    oText.bAppend("</td><td>");
                            }

                            if (cOrderSumGross == 0)
                                cPaymentSum = 0;
                            else
                            {
                                cPaymentSum = oOrderPayment.oMember.get_cProp("PaymentSum") * (decimal.One - ((cOrderSumCashDiscountable / cOrderSumGross) * cCashDiscountPercent / 100));
                                cPaymentSum = Currencies.gcCurrRoundCash(oClientInfo, cPaymentSum, sWkz);
                            }

                            if (bPrintMode)
                                oText.bAppend(sNoBreak);

                            oText.bAppend(Currencies.gsCurrFormat(oClientInfo, cPaymentSum, sWkz) + "&nbsp;" + sSign);

                            if (bNoTable)
                                oText.bAppend("</div>");
                            else
                                oText.bAppend("</td></tr>");
                            bCashDiscountPayment = true;
                        }

                        //Zahlungsziel anzeigen
                        bTest = false;
                        // With PrintOrderPaymentHideFinalLine the net target line is left out when
                        // a discount line was printed and the last printed discount duration
                        // equals PaymentTarget, since both lines would name the same day. Example:
                        // discount 2 with 30 days and target 30 hides the target line; target 60
                        // keeps it.
                        if (bHideTotalPayment && bCashDiscountPayment && lCashDiscountDuration == oOrderPayment.oMember.get_lProp("PaymentTarget"))
                            bTest = true;
                        lCashDiscountDuration = oOrderPayment.oMember.get_lProp("PaymentTarget");

                        if (!bTest)
                        {
                            sData = "";
                            // A target of 0 days can be replaced by the Sales_PaymentNullText
                            // sentence, printed in one spanning cell without amount; otherwise the
                            // line shows days, optional until date, the without-deduction wording
                            // and the full PaymentSum.
                            if (lCashDiscountDuration == 0)
                                sData = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PaymentNullText");

                            if (sData.bIsNullOrEmpty())
                            {
                                if (bNoTable)
                                    oText.bAppend("<div>");
                                else
                                {
                                    oText.bAppend("<tr>");
                                    if (bNoBR)
                                        oText.bAppend("<td style=\"width:100px\" ><nobr>");
                                    else
                                        oText.bAppend("<td>");
                                }

                                if (lCashDiscountDuration == 1)
                                    oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFewDaysFNP));
                                else
                                    oText.bAppend((sNoBreakOpen + lCashDiscountDuration + " " + sUnitFNP));

                                if (bShowUntilDate)
                                    oText.bAppend(" ( " + sUntilFNP + " " + DataTypeFunctions.DateAdd("d", lCashDiscountDuration, dtDate).ToShortDateString() + " )");

                                oText.bAppend(sSpace + sWithoutDeductionFNP + sSpace);

                                if (!bNoTable)
                                {
                                    if (bNoBR)
                                    {
                                        oText.bAppend("</nobr>");
                                        oText.bAppend("</td><td style=\"width:80%\" >");
                                    }
                                    else
                                        oText.bAppend("</td><td>");
                                }

                                if (bPrintMode)
                                    oText.bAppend(sNoBreak);

                                cPaymentSum = oOrderPayment.oMember.get_cProp("PaymentSum");
                                oText.bAppend(Currencies.gsCurrFormat(oClientInfo, cPaymentSum, sWkz) + "&nbsp;" + sSign);

                                if (bNoTable)
                                    oText.bAppend("</div>");
                                else
                                    oText.bAppend("</td></tr>");
                            }
                            else
                            {
                                if (bNoTable)
                                    oText.bAppend("<div>");
                                else
                                    oText.bAppend("<tr><td colspan=\"2\">");
                                oText.bAppend((sNoBreakOpen + Dictionary.gsTranslateUserLanguage(oClientInfo, sData, sLanguage)));

                                if (bNoTable)
                                    oText.bAppend("</div>");
                                else
                                    oText.bAppend("</td></tr>");
                            }

                        }
                    }

                    // The payment condition's print text, which is empty unless the order type
                    // qualifies, is appended in its own spanning row or div after the term lines.
                    sPaymentText = gsGetPaymentPrintText(oClientInfo, oSalesOrder, oOrderPayment);

                    if (bNoTable)
                    {
                        if (sPaymentText.bIsNotNullOrEmpty())
                            oText.bAppend("<div>" + sPaymentText + "</div>");
                    }
                    else
                    {
                        if (sPaymentText.bIsNotNullOrEmpty())
                            oText.bAppend("<tr><td colspan=\"2\">" + sPaymentText + "</td></tr>");
                    }

                    if (!bNoTable)
                        oText.bAppend("</table>");

                    // Closes the outer row that was opened for this payment when there are several
                    // payments.
                    if (oSalesOrder.Payments.lCount() > 1)
                    {
                        if (bNoTable)
                            oText.bAppend("</div>");
                        else
                            oText.bAppend("</td></tr>");
                    }
                    bNotFirstPayment = true;

                    // A collection type with StopPrintText ends the output after this payment, so
                    // later payments are not listed; the outer table is still closed below.
                    if (bStopPrintText)
                        break;
                }

                if (!bNoTable)
                    if (oSalesOrder.Payments.lCount() > 1)
                        oText.bAppend("</table>");
                return oText.sString;
            }
            catch (Exception ex)
            {
                // The message is logged under the method name before the exception is thrown on to
                // the caller.
                oClientInfo.LogSysEvent("Error in SalesOrderInfo.gsGetPaymentText: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Loads the order by ID and renders the payment text in table layout; an order that does
        /// not load gives an empty string.
        /// </summary>
        public static string gsGetPaymentTextID(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oSalesOrder = new SalesOrder();

            if (!oSalesOrder.gbLoad(oClientInfo, lOrderID))
                return "";

            return gsGetPaymentText(oClientInfo, oSalesOrder);
        }

        /// <summary>
        /// Shorthand that shows quantities; the default lShowMode -1 means the position's own
        /// ShowCombinations value is used.
        /// </summary>
        public static string gsGetCombinationsText(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, int lShowMode = -1)
        {
            return gsGetCombinationsText(oClientInfo, oSalesOrder, oSalesPos, lShowMode, false);            
        }



        /// <summary>
        /// Returns the HTML listing of a position's components. Resource-list positions take their
        /// list from PPS orders or production orders, depending on gbGetUsePPSOrders. Other
        /// positions list their stored components with product number, name and quantity, plus
        /// optional extra columns, variant rows and, in show mode 2, nested sub-lists. An empty
        /// string means nothing to show.
        /// </summary>
        public static string gsGetCombinationsText(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, int lShowMode, bool bHideQuantities)
        {
            FastString sbHTML;
            string sChildProductNo;
            string sLanguage;
            int lCounterCombPos = 0;
            int lVariantID = 0;
            Collection oAddCols;
            string sHTML = "";
            string sException = "";
            oAddCols = new Collection();
            oAddCols.Add(oSalesOrder, "SalesOrder");
            oAddCols.Add(oSalesPos, "SalesOrderPos");
            // The first before event gets order and position in a Collection and the show mode as
            // text; if a handler cancels, its sException text is returned as the listing.
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "GetCombinationsText", DataTypeFunctions.gsCStr(lShowMode), oAddCols, ref sException))
                return sException;

            // Show mode 0 suppresses the listing and 2 also expands components marked as
            // combinations; other non-zero values list one level only.
            if (lShowMode == -1)
                lShowMode = oSalesPos.oMember.get_lProp("ShowCombinations");

            if (lShowMode == 0)
                return "";

            if (oSalesPos.oMember.get_bProp("IsResourceList"))
            {
                // Sales_DontShowCombinationParts hides resource-list components entirely. The
                // position's first variant, if any, selects which variant's component list is
                // printed.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_DontShowCombinationParts"))
                    return "";
                if (oSalesPos.Variants.Count() > 0)
                    lVariantID = ((SalesOrderPosVar)oSalesPos.Variants[0]).oMember.get_lProp("VariantID");

                decimal cBaseQty;
                // Sales_ShowCombinationsBaseOne passes 1 to the component printer instead of the
                // position's BaseQuantity.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ShowCombinationsBaseOne"))
                    cBaseQty = decimal.One;
                else
                    cBaseQty = oSalesPos.oMember.get_cProp("BaseQuantity");

                if (PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
                    sHTML = PPSOrderFunctions.gsGetComponentPrintHTML(oClientInfo, oSalesPos.oMember.get_lProp("OrderPosID"), oSalesPos.oMember.get_lProp("ProductID"), lVariantID, cBaseQty, oSalesPos.oMember.get_lProp("PPSOrderCreated"), true, oSalesOrder.oMember.get_sProp("Language"));
                else
                    sHTML = Functions.gsGetComponentPrintHTML(oClientInfo, oSalesPos.oMember.get_lProp("OrderPosID"), oSalesPos.oMember.get_lProp("ProductID"), lVariantID, cBaseQty, oSalesPos.oMember.get_lProp("ProductionOrderID"), true, oSalesOrder.oMember.get_sProp("Language"));
            }
            else
            {
                DynamicObject oDyn = new DynamicObject();
                bool bHideHeader = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrintHideCombHeader");
                oDyn.set_Prop("SalesOrder", oSalesOrder);
                oDyn.set_Prop("SalesOrderPos", oSalesPos);
                oDyn.set_Prop("ShowMode", lShowMode);
                oDyn.set_Prop("HideHeader", bHideHeader);

                // GetCombinationsText2 lets a handler return finished HTML in CombinationsText,
                // switch the header via HideHeader, and add columns via AdditionalCols, a
                // Collection of DynamicObjects with FieldName, align and nobr.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "GetCombinationsText2", "", oDyn);
                if (oDyn.get_sProp("CombinationsText", "").bIsNotNullOrEmpty())
                    return oDyn.get_sProp("CombinationsText", "");

                bHideHeader = oDyn.get_bProp("HideHeader");

                int lAddColumns = 0;
                Collection oAddColumns = new Collection();
                if (oDyn.bPropExists("AdditionalCols") && oDyn.get_oProp("AdditionalCols", null) != null)
                {
                    oAddColumns = (Collection)oDyn.get_oProp("AdditionalCols", null);
                    lAddColumns = oAddColumns.Count();
                }

                sLanguage = oSalesOrder.oMember.get_sProp("Language");
                sbHTML = new FastString();
                sbHTML.bAppend("<TABLE width=\"100%\" CELLSPACING=\"1\" CELLPADDING=\"1\">");

                string sHeader;
                if (bHideQuantities)
                {
                    sHeader = Dictionary.gsTranslateUserLanguage(oClientInfo, "bestehend aus", sLanguage);
                }
                else
                {
                    sHeader = Dictionary.gsTranslateUserLanguage(oClientInfo, "bestehend aus je", sLanguage);
                }

                bool bHasPartsToShow = false;
                // The header row is written only when at least one component is visible
                // (HideCombinationPart 0) and neither the property nor a handler hides it; its
                // colspan covers the two standard columns plus the extra ones.
                foreach (SalesOrderPosComb oSalesOrderPosComb in oSalesPos.Combinations)
                {
                    if (oSalesOrderPosComb.oMember.get_lProp("HideCombinationPart") == 0)
                    {
                        bHasPartsToShow = true;
                        break;
                    }
                }
                //Auf Kopfzeile verzichten
                if (!bHasPartsToShow)
                    sHeader = "";
                
                if (sHeader.Trim().bIsNotNullOrEmpty() && !bHideHeader)
                {
                    sbHTML.bAppend("<TR><TD class=\"clsComb\" COLSPAN=\"" + (2 + lAddColumns) + "\"><NOBR><U>");
                    sbHTML.bAppend(sHeader);
                    sbHTML.bAppend("</U></NOBR>&nbsp;</TD></TR>");
                }

                // Hidden components are skipped together with their variants and sub-components.
                foreach (SalesOrderPosComb oSalesOrderPosComb in oSalesPos.Combinations)
                {
                    if (oSalesOrderPosComb.oMember.get_lProp("HideCombinationPart") == 0)
                    {
                        sChildProductNo = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" +
                                    (oSalesOrderPosComb.oMember.get_lProp("ProductID")), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        sbHTML.bAppend("<TR>");

                        // ReplaceColumn1 and ReplaceColumn2 hold complete cell markup that
                        // replaces the standard name or quantity cell when set.
                        if (oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn1").bIsNotNullOrEmpty())
                            sbHTML.bAppend(oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn1"));
                        else
                            sbHTML.bAppend("<TD class=\"clsComb\">" + sChildProductNo + " " + oSalesOrderPosComb.oMember.get_sProp("Name1") + "</TD>");

                        if (oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn2").bIsNotNullOrEmpty())
                        {
                            sbHTML.bAppend(oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn2"));
                        }
                        else
                        {
                            string sQuantity = "";
                            if (!bHideQuantities)
                            {
                                sQuantity = DataTypeFunctions.gsCStr(oSalesOrderPosComb.oMember.get_cProp("Quantity")) + " " + Dictionary.gsTranslateUserLanguage(oClientInfo, oSalesOrderPosComb.oMember.get_sProp("Unit"), sLanguage);
                            }
                            sbHTML.bAppend("<TD class=\"clsComb\" align=\"right\"><nobr>" + sQuantity + "</nobr></TD>");
                        }


                        // Each extra column shows the component member named by FieldName as text,
                        // with optional alignment and no-wrap.
                        foreach (DynamicObject oDyn3 in oAddColumns)
                        {
                            string sFieldName = oDyn3.get_sProp("FieldName");
                            string sAlign = oDyn3.get_sProp("align");
                            bool bOnelinesOnly = oDyn3.get_bProp("nobr");
                            string sValue = oSalesOrderPosComb.oMember.get_sProp(sFieldName);

                            sbHTML.bAppend("<TD class=\"clsComb\" "
                                + BasicFunctions.IIf(sAlign.bIsNotNullOrEmpty(), "align=\"" + sAlign + "\"", "") + ">"
                                + BasicFunctions.IIf(bOnelinesOnly, "<nobr>", "")
                                + DataTypeFunctions.gsCStr(sValue) + " "
                                + BasicFunctions.IIf(bOnelinesOnly, "</nobr>", "")
                                + "</TD>");
                        }
                        // Variant rows of a component are indented by five pixels per visible
                        // component already listed, so the third visible component gets 10px.
                        sbHTML.bAppend("</TR>");

                        // Variantenliste anzeigen
                        if (oSalesOrderPosComb.Variants.Count() > 0)
                            sbHTML.bAppend(msGetVariantsTextComb(oClientInfo, oSalesOrder, oSalesPos, oSalesOrderPosComb, true, sIndent : ("style=\"padding-left:" + (lCounterCombPos * 5).ToString() + "px;\""), bHideQuantities : bHideQuantities));

                        // Sub-components are expanded only for components with CombinationsMark 1
                        // and only in show mode 2; below that level msGetCombinationsText recurses
                        // on its own.
                        if (oSalesOrderPosComb.oMember.get_lProp("CombinationsMark") == 1)
                            if (lShowMode == 2)
                            {
                                // Stückliste Anzeigen
                                sbHTML.bAppend(msGetCombinationsText(oClientInfo, oSalesOrderPosComb.Combinations, sLanguage, 0, oSalesOrder, oSalesPos, oAddColumns, bHideQuantities));
                            }

                        // Counts visible components; it drives the variant indent and decides
                        // below whether any HTML is returned.
                        lCounterCombPos += 1;
                    }
                }
                // The table is returned only when at least one component row was written;
                // otherwise sHTML stays empty.
                sbHTML.bAppend("</TABLE>");

                // Nur zurück geben, wenn überhaupt Positionen vorhanden waren
                if (lCounterCombPos > 0)
                    sHTML = sbHTML.sString;
            }
            return sHTML;
        }


        /// <summary>
        /// Erstellt eine HTML-basierte Aufstellung der Varianten zu einem Auftrag
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lOrderID"></param>
        /// <param name="lOrderPosID"></param>
        /// <param name="bSerialNumbers"></param>
        /// <returns></returns>
        public static string gsGetVariantsText(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, bool bSerialNumbers = true)
        {
            // Loads the order and the position with the given OrderPosID and renders its variant
            // list; a failed load gives an empty string.
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID))
            {
                return "";
            }
            SalesOrderPos pos = SalesOrderPosMethods.goGetPosition(oClientInfo, oOrder, lOrderPosID);
            return gsGetVariantsText(oClientInfo, oOrder, pos, bSerialNumbers);
        }

        
        
        /// <summary>
        /// Erstellt eine HTML-basierte Aufstellung der Varianten zu einem Auftrag
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oSalesPos">Auftragsposition</param>
        /// <param name="bSerialNumbers"></param>
        /// <returns>HTML-String</returns>
        public static string gsGetVariantsText(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, bool bSerialNumbers = true)
        {
            // Renders a position's variants as table rows: the description (customer-specific
            // where defined, with charge prefix and expiry suffix), the quantity per variant when
            // there is more than one, the customer's own article number, and the serial numbers.
            // Positions without variants and serial numbers, or with an empty variant collection,
            // give an empty string. PrintSortVariantDesc sets the row order, and a handler can
            // replace the whole output.
            FastString sb;
            string sCustVariant;
            string sLanguage = oSalesOrder.oMember.get_sProp("Language");
            bool bNoCommaNeeded;
            string sSerialNumber = "";
            Recordset rs;
            int lDimensionID = 0;

            if (oSalesPos.oMember.get_lProp("HasVariants") == 0 && oSalesPos.oMember.get_lProp("HasSerialNumbers") == 0)
                return "";
            if (oSalesPos.Variants.Count() == 0)
                return "";
            Collection oVariants = new Collection();

            // PrintSortVariantDesc -1 sorts by the shown description, 2 by each dimension value's
            // order index in the product's dimension order, and any other value keeps the
            // position's order. Sorted variants go into a new Collection, so the position's own
            // collection keeps its order.
            int lSortVariantDesc = GeneralProperties.glGetGeneralProperty(oClientInfo, "PrintSortVariantDesc");
            if (lSortVariantDesc == -1)
            {
                SortedList<string, SalesOrderPosVar> oSortedList = new SortedList<string, SalesOrderPosVar>();
                foreach (SalesOrderPosVar oVariant in oSalesPos.Variants)
                {
                    sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "CustomerVariantDesc", "tdProductCustomerVariants",
                                    "ProductID=" + oSalesPos.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID") +
                                    " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sCustVariant.bIsNullOrEmpty())
                    {
                        sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                    "ProductID=" + oSalesPos.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        sCustVariant = Dictionary.gsTranslateUserLanguage(oClientInfo, sCustVariant, oSalesOrder.oMember.get_sProp("Language"), "Variants");
                    }
                    // SortedList.Add rejects duplicate keys, so a repeated description gets a
                    // numbered suffix that keeps it after the earlier entries.
                    string sSortKey = sCustVariant;
                    int lDup = 0;
                    while (oSortedList.ContainsKey(sSortKey))
                    {
                        lDup++;
                        sSortKey = sCustVariant + " " + lDup.ToString("00000");
                    }
                    oSortedList.Add(sSortKey, oVariant);
                }
                foreach (var oVariant in oSortedList.Values)
                    oVariants.Add(oVariant);
            }
            else if (lSortVariantDesc == 2)
            {
                SortedList<string, SalesOrderPosVar> oSortedList = new SortedList<string, SalesOrderPosVar>();
                string sSortKey;
                int lValueID, lValueIndex;
                int lIndex = 0;
                FastRecordset oRsDimProduct;
                foreach (SalesOrderPosVar oVariant in oSalesPos.Variants)
                {
                    // Mode 2 key: "VO", then the five-digit OrderIndex of the variant's value for
                    // each product dimension in dimension order, then a running number that keeps
                    // keys unique. Example: indexes 3 and 1 on the first variant give
                    // "VO_00003_00001_1".
                    sSortKey = "VO";
                    // ORDER BY DimensionID weiß da nicht wie gewünscht...
                    oRsDimProduct = DataMethods.gfrsGetFastRecordset(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" + oSalesPos.oMember.get_lProp("ProductID"), "", "OrderIndex");

                    while (!oRsDimProduct.EOF)
                    {
                        // Each dimension costs two single-value lookups per variant: the variant's
                        // value in that dimension, then that value's OrderIndex.
                        lValueID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", "tdDimensionCombinations", 
                            "VariantID=" + oVariant.oMember.get_lProp("VariantID") + " AND DimensionID=" + oRsDimProduct[0].lValue.ToString());
                        
                        lValueIndex = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdDimensionValues", 
                            "DimensionID="+oRsDimProduct[0].lValue.ToString()+" AND ValueID=" + lValueID.ToString());

                        sSortKey += "_" + lValueIndex.ToString("00000");
                        oRsDimProduct.MoveNext();
                    }
                    lIndex++;
                    sSortKey += "_" + lIndex.ToString();
                    oSortedList.Add(sSortKey, oVariant);
                }
                foreach (var oVariant in oSortedList.Values)
                    oVariants.Add(oVariant);
            }
            else
                oVariants = oSalesPos.Variants;


            

            // Handlers of GetVariantsText receive the already sorted VariantsCol and may return
            // finished HTML in VariantsText.
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("SalesOrder", oSalesOrder);
            oDyn.set_Prop("SalesPos", oSalesPos);
            oDyn.set_Prop("SerialNumbers", bSerialNumbers);
            oDyn.set_Prop("VariantsCol", oVariants);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "GetVariantsText", "", oDyn);
            if (oDyn.get_sProp("VariantsText", "").bIsNotNullOrEmpty())
                return oDyn.get_sProp("VariantsText", "");

            sb = new FastString();
            sb.bAppend("<TABLE wfVar=\"1\" width=\"100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">");

            string strStyle = "";
            // With more than one variant, the serial-number cells are indented by 15px.
            if (oSalesPos.Variants.Count() > 1) // not for main variants
                strStyle = "style={padding-left:15px}";

            // VariantDescSingleTranslate builds the description from single dimension values
            // through StockVariant.gsGetVariantDesc; AddChargePrefixOnCombinedDimensions also uses
            // it but passes the charge text in and skips the separate charge prefix below.
            bool bSingleD = GeneralProperties.gbGetGeneralProperty(oClientInfo, "VariantDescSingleTranslate");
            bool bAddChargeOnCombDim = GeneralProperties.gbGetGeneralProperty(oClientInfo, "AddChargePrefixOnCombinedDimensions");
            int lProductID = oSalesPos.oMember.get_lProp("ProductID");

            // bNoBreakKey and bNoBreakOD record that a quantity or customer article number column
            // was written for any variant; once set they stay set for later variants and widen
            // serial-number cells via lDimCols.
            bool bNoBreakKey = false;
            bool bNoBreakOD = false;
            foreach (SalesOrderPosVar oVariant in oVariants)
            {
                if (oSalesPos.oMember.get_lProp("HasVariants") != 0)
                {
                    int lVariantID = oVariant.oMember.get_lProp("VariantID");
                    // Description lookup order: the customer text for the variant; if missing, the
                    // customer text of its main variant followed by " / " and each charge name of
                    // the variant; if still missing, the generated or stored variant description.
                    int lMainVariantID = StockVariant.glGetMainVariantID(oClientInfo, lProductID, lVariantID);

                    sCustVariant = "";
                    sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "CustomerVariantDesc", "tdProductCustomerVariants",
                                    "ProductID=" + lProductID + " AND VariantID=" + lVariantID + " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sCustVariant.bIsNullOrEmpty() && (lMainVariantID != lVariantID))
                    {
                        sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "CustomerVariantDesc", "tdProductCustomerVariants",
                                        "ProductID=" + lProductID + " AND VariantID=" + lMainVariantID + " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (sCustVariant.bIsNotNullOrEmpty())
                        {
                            // Charge names come from the variant's dimension values whose
                            // dimension has DimensionType 3, joined to tdCharges; the first
                            // non-NULL of description, name and number is used.
                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID, ISNULL(ISNULL(c.ChargeDescription,c.ChargeName),c.ChargeNumber) AS Charge",
                                    " tdDimensionCombinations dc " +
                                    " INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID " +
                                    " INNER JOIN tdCharges c ON dc.DimensionValueID=c.ChargeID",
                                    "dc.VariantID=" + lVariantID + " AND d.DimensionType=3 ");

                            while (!rs.EOF)
                            {
                                sCustVariant = sCustVariant + " / " + rs.get_Item("Charge").sValue;
                                rs.MoveNext();
                            }
                        }
                    }
                    bool bFromS = false;
                    if (sCustVariant.bIsNullOrEmpty())
                    {
                        if (bAddChargeOnCombDim)
                        {
                            // Merker ob von S bzw von S2 kommt
                            string sInitalS = msGetChargeText(oClientInfo, lVariantID, sLanguage, false);
                            sCustVariant = StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, lProductID, sLanguage, true, true, sInitalS);
                            bFromS = true;
                        }
                        else if (bSingleD)
                        {
                            sCustVariant = StockVariant.gsGetVariantDesc(oClientInfo, lVariantID, lProductID, sLanguage, false, true);
                        }

                        else
                        {
                            sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                            "ProductID=" + lProductID + " AND VariantID=" + lVariantID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            sCustVariant = Dictionary.gsTranslateUserLanguage(oClientInfo, sCustVariant, sLanguage, "Variants");
                        }
                    }
                    // Unless the charge text was already given to gsGetVariantDesc, it is put in
                    // front here, and msGetChargeDateText appends the expiry date text.
                    if (bFromS == false)
                        sCustVariant = msGetChargeText(oClientInfo, lVariantID, sLanguage, true) + sCustVariant;
                    sCustVariant = sCustVariant + msGetChargeDateText(oClientInfo, lVariantID, sLanguage);

                    sb.bAppend("<TR>");
                    sb.bAppend("<TD class=\"clsComb\">" + sCustVariant + "</TD>");
                    // The quantity column shows the variant's Quantity with the position's
                    // QuantityDecimals and translated unit, only when there is more than one
                    // variant.
                    if (oSalesPos.Variants.Count() > 1)
                    {
                        // Menge der Variante, aber nur wenn mehr als nur die Hauptvariante vorhanden ist
                        sb.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" + DataTypeFunctions.gsFormatNumber(System.Convert.ToDecimal(oVariant.oMember.get_sProp("Quantity")), oSalesPos.oMember.get_lProp("QuantityDecimals")) + " " + (Dictionary.gsTranslateUserLanguage(oClientInfo, oSalesPos.oMember.get_sProp("Unit"), sLanguage)) + "</nobr></TD>");
                        bNoBreakKey = true;
                    }
                    string sCustomerPurchaseNumber;
                    // The customer's own article number is looked up for the variant, then for its
                    // main variant.
                    sCustomerPurchaseNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerPurchaseNumber", "tdProductCustomerVariants",
                                    "ProductID=" + lProductID + " AND VariantID=" + lVariantID + " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sCustomerPurchaseNumber.bIsNullOrEmpty())
                        sCustomerPurchaseNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerPurchaseNumber", "tdProductCustomerVariants",
                                        "ProductID=" + lProductID + " AND VariantID=" + lMainVariantID + " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sCustomerPurchaseNumber.bIsNotNullOrEmpty())
                    {
                        string sLabel = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesPrint_CustomerPurchaseNumberText");
                        if (sLabel.bIsNullOrEmpty())
                            sLabel = "Ihre Artikelnummer";
                        // The label defaults to the German text for "your article number" unless
                        // SalesPrint_CustomerPurchaseNumberText is set, and is translated into the
                        // order language.
                        sb.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" + Dictionary.gsTranslateUserLanguage(oClientInfo, sLabel, sLanguage) + ": " + sCustomerPurchaseNumber + "</nobr></TD>");
                        bNoBreakOD = true;
                    }
                    sb.bAppend("</TR>");
                }

                // seriennummern des Artikels?
                if (bSerialNumbers && oVariant.SerialNumbers.Count() > 0)
                {
                    // Serial numbers are separated by SerialNumberTextDelimiter, default ";". For
                    // ";" and "," a space is added, and in print mode (tmpPrintMode on the order)
                    // a <wbr/> gives the browser a break opportunity between numbers.
                    string strDel = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SerialNumberTextDelimiter");
                    if (strDel.bIsNullOrEmpty())
                        strDel = ";";

                    if (strDel == ";" || strDel == ",")
                    {
                        strDel += " ";
                        if (oSalesOrder.oMember.get_bProp("tmpPrintMode") == true)
                            strDel += "<wbr/>";
                    }

                    // Seriennummern oder Seriennummer/-Charge
                    sSerialNumber = "";
                    // The variant's SerialNumbers entries are joined with commas into the IN list
                    // for IdentGroup; entries 5 and 8 give "IdentGroup IN (5,8)".
                    foreach (object vntDimNo in oVariant.SerialNumbers)
                    {
                        if (sSerialNumber.bIsNotNullOrEmpty())
                            sSerialNumber += ",";
                        sSerialNumber += vntDimNo != null ? vntDimNo.ToString() : null;
                    }

                    // The first matching serial-number dimension in the product's dimension order
                    // is used; when none is found, lDimensionID keeps its value from an earlier
                    // variant or 0.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "s.DimensionID",
                            "tdSerialNumbers s " +
                            " INNER JOIN tdProductDimensions pd ON s.DimensionID=pd.DimensionID " +
                            " AND pd.ProductID=" + oSalesPos.oMember.get_lProp("ProductID"),
                            "IdentGroup IN (" + sSerialNumber + ")" +
                            " AND s.ProductID=" + oSalesPos.oMember.get_lProp("ProductID") +
                            " AND s.VariantID=" + oVariant.oMember.get_lProp("VariantID"), "", "pd.OrderIndex");

                    if (!rs.EOF)
                        lDimensionID = rs.get_Fields("DimensionID").lValue;

                    rs.Close();
                    
                    string sTables = "tdSerialNumbers";
                    string sOrder = "SerialNumber";
                    DynamicObject dyn = new DynamicObject();
                    dyn.set_Prop("Tables", sTables);
                    dyn.set_Prop("Order", sOrder);
                    dyn.set_Prop("ProductID", oSalesPos.oMember.get_lProp("ProductID"));
                    dyn.set_Prop("VariantID", oVariant.oMember.get_lProp("VariantID"));
                    dyn.set_Prop("SalesOrder", oSalesOrder);
                    dyn.set_Prop("SalesOrderPos", oSalesPos);
                    // GetSerialNumberHTML lets a handler change the source tables and the sort
                    // order of the serial-number query; it also receives product, variant, order
                    // and position.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderInfo", "GetSerialNumberHTML", "", dyn);
                    sOrder = dyn.get_sProp("Order", "");
                    sTables = dyn.get_sProp("Tables", "");

                    // Column span for the serial-number cell: 1 for the description plus one each
                    // for the quantity and article number columns, so with both it spans 3.
                    int lDimCols = 1;
                    if (bNoBreakKey)
                        lDimCols++;
                    if (bNoBreakOD)
                        lDimCols++;

                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "SerialNumber", sTables, "IdentGroup IN (" + sSerialNumber + ")" +
                       " AND ProductID=" + oSalesPos.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID") + " AND DimensionID=" + lDimensionID,
                        "", sOrder);

                    // One serial number prints as the translated singular label with the number;
                    // several print the plural label, a line break and the numbers joined by the
                    // delimiter, without a delimiter before the first.
                    if (rs.RecordCount == 1)
                    {
                        sb.bAppend("<TR>");
                        sb.bAppend("<TD class=\"clsComb\" ");
                        if (lDimCols > 1)
                            sb.bAppend(" COLSPAN =\"" + lDimCols + "\" ");
                        sb.bAppend(strStyle + ">");
                        sb.bAppend((Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummer", sLanguage)) + ": "
                                    + rs.get_Fields("SerialNumber").sValue);
                        sb.bAppend("</TD></TR>");
                    }
                    else if (rs.RecordCount > 1)
                    {
                        sb.bAppend("<TR id=\"trSerialNumbers\">");
                        sb.bAppend("<TD class=\"clsComb\" ");
                        if (lDimCols > 1)
                            sb.bAppend(" COLSPAN =\"" + lDimCols + "\" ");
                        sb.bAppend(strStyle + ">");
                        sb.bAppend((Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummern", sLanguage)));
                        sb.bAppend("<BR>");
                        bNoCommaNeeded = true;
                        while (!rs.EOF)
                        {
                            if (!bNoCommaNeeded)
                                sb.bAppend(strDel);

                            sb.bAppend(rs.get_Fields("SerialNumber").sValue);
                            bNoCommaNeeded = false;
                            rs.MoveNext();
                        }
                        sb.bAppend("</TD></TR>");
                    }

                    rs.Close();
                }
            }
            sb.bAppend("</TABLE>");

            return sb.sString;
        }

        /// <summary>
        /// 
        /// Erstellt eine HTML-basierte Main-Variantenaufstellung einer Auftragsposition anhand der Hauptvariante
        /// In dieser Ausgabe wird i.G. zur gsGetVariantsText-Methode eine Hauptvariante nicht noch einmal aufgeführt, sondern deren Menge unter jeder zugehörigen Unterartikelvariante akkumuliert
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lOrderID">Auftragsnummer in tdSalesOrderPos</param>
        /// <param name="lOrderPosID">Position in tdSalesOrderPos</param>
        /// <returns>HTML-String</returns>
        public static string gsGetMainVariantsText(ClientInfo oClientInfo, int lOrderID, int lOrderPosID)
        {
            // Lists a position's variants grouped by main variant: quantities of all variants
            // sharing a MainVariantID are summed and shown under the main variant's description,
            // sorted by that description. Unlike gsGetVariantsText, the main variant itself is not
            // listed as a separate row.
            FastString sb;
            string sSelect;
            string sFrom;
            sSelect = "SUM(sopv.Quantity) as QuantitySum, pv.MainVariantID, pv2.VariantDesc, sop.Unit";
            sSelect += ", sop.QuantityDecimals";
            sFrom = "tdSalesOrderPosVariants sopv " + 
                " INNER JOIN tdSalesOrderPos sop ON sopv.OrderPosID = sop.OrderPosID " + 
                " INNER JOIN tdProductVariants pv ON sopv.VariantID = pv.VariantID " + 
                " INNER JOIN tdProductVariants pv2 ON pv.MainVariantID = pv2.VariantID ";

            // The query groups by main variant, description, unit and decimals; unit and decimals
            // come from the position, so they are the same in every group.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, sFrom,
                "sopv.OrderPosID=" + lOrderPosID, "pv.MainVariantID, pv2.VariantDesc, sop.Unit, sop.QuantityDecimals",
                "pv2.VariantDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rs.EOF)
            {
                return "";
            }
            sb = new FastString();
            sb.bAppend("<TABLE wfVar=\"1\" width=\"100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">");
            while (!rs.EOF)
            {
                sb.bAppend("<TR>");
                sb.bAppend("<TD class=\"clsComb\">" + rs.get_Item("VariantDesc").sValue + "</TD>");
                // The quantity column is added only when there is more than one group; a single
                // group shows just its description.
                if (rs.RecordCount >1)
                {
                sb.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" + 
                DataTypeFunctions.gsFormatNumber(rs.get_Item("QuantitySum").cValue, rs.get_Item("QuantityDecimals").lValue) + 
                " " + rs.get_Item("Unit").sValue
                + "</nobr></TD>");
                }
                sb.bAppend("</TR>");

				rs.MoveNext();
			}
            sb.bAppend("</TABLE>");
            return sb.sString;

        }

        /// <summary>
        /// Expands the position's quantity formula into readable text: each [Name] becomes the
        /// entered value followed by the translated name in parentheses, $UnitConversion$ becomes a
        /// conversion factor, and line breaks are removed. Example: "[Length]*[Width]" with values
        /// "2;3" gives "2(Length)*3(Width)". Positions without a formula give an empty string.
        /// </summary>
        public static string gsGetQuantityFormulaText(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            string sText;
            string sLanguage;
            int lFormulaID;
            int lMaxPara;
            int lPara;
            string[] asParNames;
            string[] asParValues;
            string sParValue;
            string sUnit;
            int lProdID;
            decimal cUnitConversion;

            lFormulaID = oPos.oMember.get_lProp("QuantityFormula");

            if (lFormulaID == 0)
                return "";
            sText = DataMethods.gsGetDBValue(oClientInfo, "FormulaText", "tdQuantityFormulas",
                            "FormulaID=" + lFormulaID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sLanguage = oOrder.oMember.get_sProp("Language");

            // Parameternamen holen
            asParNames = QuantityFormulas.gasGetParameterNames(oClientInfo, lFormulaID);

            // Parameterwerte aus Position holen
            asParValues = oPos.oMember.get_sProp("QuantityFormulaValues").Split(';');
            
            // Values are matched to names by position in the semicolon list; a name without a
            // value gets "0", so three names with values "2;3" give 0 for the third.
            lMaxPara = BasicFunctions.UBound(asParNames);
            for (lPara = 0; lPara <= lMaxPara; lPara++)
            {
                if (lPara <= BasicFunctions.UBound(asParValues))
                    sParValue = asParValues[lPara];
                else
                    sParValue = "0";
                sParValue = sParValue + "(" + Dictionary.gsTranslateUserLanguage(oClientInfo, asParNames[lPara], sLanguage) + ")";
                sText = StringFunctions.Replace(sText, "[" + asParNames[lPara] + "]", sParValue, true);
            }
            // The factor comes from the product's unit row for the formula's ProductUnit when one
            // is set (0 when that row is missing); otherwise the position's own UnitConversion is
            // used.
            if (StringFunctions.InStr(-1, sText, "$UnitConversion$", false) > -1)
            {
                cUnitConversion = 0;
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "ProductUnit", "tdQuantityFormulas",
                        "FormulaID=" + lFormulaID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (sUnit.bIsNullOrEmpty())
                {
                    cUnitConversion = oPos.oMember.get_cProp("UnitConversion");
                }
                else
                {
                    lProdID = oPos.oMember.get_lProp("ProductID");
                    cUnitConversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion",
                                    "tdProductUnits", "ProductID=" + lProdID + " AND Unit=" + sUnit.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                sText = sText.Replace("$UnitConversion$", DataTypeFunctions.gsCStr(cUnitConversion));
            }
            // All CR and LF characters are removed so the text fits on one line.
            sText = sText.Replace("\r\n", "");
            sText = sText.Replace("\r", "");
            sText = sText.Replace("\n", "");

            return sText;
        }

        /// <summary>
        /// Overload chain: each shorter gsGetPosStateText supplies one default and calls the next,
        /// ending in the full version with the own position counted, variants used, no delivery
        /// date, variant 0, no extra planning clause and sales mode.
        /// </summary>
        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID)
        {
            decimal cStock = 0, cDispo = 0;
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID, ref cStock, ref cDispo);
        }

        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo)
        {
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
							ref cStock, ref cDispo, false);
        }

        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition)
        {
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
                            ref cStock, ref cDispo, bHideOwnPosition, true);
        }

        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition, bool bUseVariants)
        {
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
                            ref cStock, ref cDispo, bHideOwnPosition, bUseVariants, DataTypeFunctions.dtNull);
        }

        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition, bool bUseVariants, DateTime dtDeliveryDate)
        {
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
                        ref cStock, ref cDispo, bHideOwnPosition, bUseVariants, dtDeliveryDate, 0);
        }


        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition, bool bUseVariants, DateTime dtDeliveryDate, int lVariantID)
        {
            decimal dummy = 0;
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
                        ref cStock, ref cDispo, bHideOwnPosition, bUseVariants, dtDeliveryDate, lVariantID, "", ref dummy);
        }

        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition, bool bUseVariants, DateTime dtDeliveryDate, int lVariantID, string sAdditionalPlanningClause, ref decimal cDispo2)
        {
            return gsGetPosStateText(oClientInfo, lProductID, sUnit, lOrderID, lOrderPosID,
                        ref cStock, ref cDispo, bHideOwnPosition, bUseVariants, dtDeliveryDate, lVariantID, sAdditionalPlanningClause, ref cDispo2, false);
        }

        /// <summary>
        /// Works out stock and disposable quantity of a product, optionally for a variant and an
        /// order position, and returns "OK$;$&lt;stock&gt; &lt;unit&gt;$;$&lt;dispo&gt;
        /// &lt;unit&gt;". Combinations take their figures from their components; stock products use
        /// stock minus planned quantities and reservations plus external stock. Other product types
        /// return the placeholder with &amp;nbsp; instead of figures. cStock and cDispo receive the
        /// figures; for stock products cDispo2 receives the dispo with sAdditionalPlanningClause
        /// added to the planning filter.
        /// </summary>
        public static string gsGetPosStateText(ClientInfo oClientInfo, int lProductID, string sUnit, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition, bool bUseVariants, DateTime dtDeliveryDate, int lVariantID, string sAdditionalPlanningClause, ref decimal cDispo2, bool bFromPurchase)
        {
            string sCond;
            string sResult;
            int lProductType;
            bool bIsStock;
            bool bIsCombination;
            decimal cReserved;
            decimal cExternalDispo;
            
            int lFilterDivision = 0;
            int lFilterDivision2 = 0;
            int lDeliveryDateMethod;

            // When no variant is given for an order position and WWS4 or WWS2 is licensed, the
            // variant comes from the position: if all its variants share one main variant, that
            // one is used, otherwise 0 remains.
            if (bUseVariants && lOrderID != 0 && lOrderPosID != 0 && lVariantID == 0 && (Editions.gbCheckDBEditions(oClientInfo, "WWS4") || Editions.gbCheckDBEditions(oClientInfo, "WWS2")))
            {
                if (bFromPurchase)
                {
                    lVariantID = mlGetVariantIDPurchase(oClientInfo, lOrderID, lOrderPosID, lProductID);
                }
                else
                {
                    lVariantID = mlGetVariantID(oClientInfo, lOrderID, lOrderPosID, lProductID);
                }
            }

			// SalesShowStockDivisionOnly limits the stock figure to the user's division and
			// SalesShowAvailableDivisionOnly limits the planning sum; without them both filters
			// stay 0, and a 0 planning filter adds no division condition.
			bool bFilterDivision = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesShowStockDivisionOnly");
			if (bFilterDivision)
				lFilterDivision = oClientInfo.oClientProperties.lDivisionNr;

			bFilterDivision = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesShowAvailableDivisionOnly");
			if (bFilterDivision)
				lFilterDivision2 = oClientInfo.oClientProperties.lDivisionNr;
			// The before event is raised under AspPurchaseTools or AspSalesTools depending on
			// bFromPurchase. A handler that sets Break supplies Stock, Dispo and Unit itself and
			// the result is built from them at once; otherwise it can still change both division
			// filters.
			DynamicObject oDyn;
			oDyn = new DynamicObject();
			oDyn.set_Prop("ProductID", lProductID);
			oDyn.set_Prop("VariantID", lVariantID);
			oDyn.set_Prop("Unit", sUnit);
			oDyn.set_Prop("OrderID", lOrderID);
			oDyn.set_Prop("OrderPosID", lOrderPosID);
			oDyn.set_Prop("HideOwnPosition", bHideOwnPosition);
			oDyn.set_Prop("UseVariants", bUseVariants);
			oDyn.set_Prop("DeliveryDate", dtDeliveryDate);
			oDyn.set_Prop("DivisionNr", lFilterDivision);
			oDyn.set_Prop("DivisionNr2", lFilterDivision2);
			oDyn.set_Prop("FromPurchase", bFromPurchase);
			if (bFromPurchase)
			{
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPurchaseTools", "GetPosStateText", "", oDyn);
			}
			else
			{
				SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspSalesTools", "GetPosStateText", "", oDyn);
			}
			if (oDyn.get_bProp("Break") != false)
            {
                cStock = oDyn.get_cProp("Stock"); 
                cDispo = oDyn.get_cProp("Dispo");
                sUnit = oDyn.get_sProp("Unit"); 
                sResult = "OK$;$" + DataTypeFunctions.gsCStr(cStock) + " " + sUnit + "$;$" + DataTypeFunctions.gsCStr(cDispo) + " " + sUnit;
                return sResult;
            }

			lFilterDivision = oDyn.get_lProp("DivisionNr");
			lFilterDivision2 = oDyn.get_lProp("DivisionNr2");

			// Figures are reset here so that a product type that is neither combination nor stock
			// leaves zeros in the ref parameters.
			cStock = 0; cReserved = 0; cDispo = 0;

            // Placeholder result for products without stock; gbGetCombinationsInfo compares
            // against this exact string to skip such parts.
            sResult = "OK$;$&nbsp;$;$&nbsp;";

            lProductType = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts",
                                    "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            bIsStock = (DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes",
                                    "ProductTypeID=" + lProductType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0);

            bIsCombination = (DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes",
                                    "ProductTypeID=" + lProductType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0);

            // Bestand/Kombination
            if (bIsCombination)
            {
                // Without a position the combination's figures come from ProductFunctions (mode 0
                // for stock, 1 for dispo); with a position they are derived from the position's
                // components by gbGetCombinationsInfo.
                if (lOrderPosID == 0)
                {
                    ProductFunctions.gbGetCombinationsStock(oClientInfo, lProductID,
							lVariantID, 0, ref cStock, lFilterDivision);
                    ProductFunctions.gbGetCombinationsStock(oClientInfo, lProductID,
							lVariantID, 1, ref cDispo, lFilterDivision);
                }
                else
                    gbGetCombinationsInfo(oClientInfo, lOrderID, lOrderPosID, ref cStock, ref cDispo, bHideOwnPosition);
            }
            // Bestand/einfacher Artikel
            else if (bIsStock)
            {
                // StockAvailableDeliveryDateMethod picks which planning entries count: 1 up to the
                // delivery date, 2 all positive quantities plus others up to that date, 3 up to
                // the next date with a negative planned quantity, other values no date limit.
                lDeliveryDateMethod = GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableDeliveryDateMethod");

                // GetPosStateTextStockValue lets a handler supply the stock figure through
                // UseEventStockValue and StockValue.
                if (bFromPurchase)
                {
					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspPurchaseTools", "GetPosStateTextStockValue", "", oDyn);
				}
                else
                {
					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspSalesTools", "GetPosStateTextStockValue", "", oDyn);
				}

				// Otherwise WWS or KFM2 read stock per division and variant from
				// tdProductStockInfo, with division 0 when no filter is set, and other editions
				// read the product's stored stock.
				if (oDyn.get_bProp("UseEventStockValue"))
					cStock = oDyn.get_cProp("StockValue");
				else if (Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM2"))
                    cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo WITH (NOLOCK)",
                                            "DivisionNr=" + lFilterDivision +
                                            " AND ProductID=" + lProductID + " AND VariantID=" + lVariantID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                    cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProducts",
                                            "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // WWS ist im gegensatz zu KFM2 noch nicht von der Bestandsberechnung durch das Rechnungswesen umgestellt,
                // deswegen hier kein Vorraussetzung auf die Version 2.
                if (Editions.gbCheckDBEditions(oClientInfo, "FIL") && !Editions.gbCheckDBEditions(oClientInfo, "WWS"))
                    cDispo = DataMethods.gcGetDBValue(oClientInfo, "ERPAvailability", "tdProducts",
                                                "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                {
                    // With FIL but not WWS the dispo is the product's ERPAvailability and no
                    // planning sum is built. Otherwise the planning filter starts with the
                    // product; with bHideOwnPosition this position's own entry is left out,
                    // matched by OrderPosID and PlanningType 0 for sales or 1 for purchase.
                    sCond = "ProductID=" + lProductID;
                    cExternalDispo = 0;
                    if (bFromPurchase)
                    {
                        if (bHideOwnPosition)
                            sCond += " AND (NOT (PlanningType=1 AND OrderPosID=" + lOrderPosID + "))";
                    }
                    else
                    {
                        if (bHideOwnPosition)
                            sCond += " AND (NOT (PlanningType=0 AND OrderPosID=" + lOrderPosID + "))";
                    }

                    // A variant narrows the sum to that variant; variant 0 sums all variants of
                    // the product.
                    if (lVariantID != 0)
                        sCond += " AND VariantID=" + lVariantID;

                    if (lFilterDivision2 != 0)
                        sCond += " AND DivisionNr=" + lFilterDivision2;

                    // For an order position a missing delivery date is taken from the position
                    // itself. The limit "DeliveryDate < day after" includes the whole delivery
                    // day, so delivery on the 10th admits entries up to the end of the 10th.
                    if (lOrderID != 0 && lOrderPosID != 0)
                    {
                        if (lDeliveryDateMethod == 1)
                        {
                            if (!DataTypeFunctions.gbDate(dtDeliveryDate))
                                dtDeliveryDate =mdtGetDeliveryDate(oClientInfo, lOrderID, lOrderPosID, bFromPurchase);
                            if (DataTypeFunctions.gbDate(dtDeliveryDate))
                                sCond = sCond.gsClauseAnd("DeliveryDate<" + dtDeliveryDate.AddDays(1).gs2Sql());
                        }
                        else if (lDeliveryDateMethod == 2)
                        {
                            if (!DataTypeFunctions.gbDate(dtDeliveryDate))
                                dtDeliveryDate = mdtGetDeliveryDate(oClientInfo, lOrderID, lOrderPosID, bFromPurchase);
                            if (DataTypeFunctions.gbDate(dtDeliveryDate))
                                sCond = sCond.gsClauseAnd("(Quantity>0 OR DeliveryDate<" + dtDeliveryDate.AddDays(1).gs2Sql() + ")");
                        }

                    }
                    else
                    {
                        // Without an order position, a delivery date passed in applies the same
                        // two limits.
                        if (DataTypeFunctions.gbDate(dtDeliveryDate))
                        {
                            if (lDeliveryDateMethod == 1)
                                sCond = sCond.gsClauseAnd("DeliveryDate<" + dtDeliveryDate.AddDays(1).gs2Sql());
                            else if (lDeliveryDateMethod == 2)
                                sCond = sCond.gsClauseAnd("(Quantity>0 OR DeliveryDate<" + dtDeliveryDate.AddDays(1).gs2Sql() + ")");
                        }
                    }

                    // Method 3 ignores any passed date and counts only entries strictly before the
                    // earliest planning date with a negative quantity; without such a date no
                    // limit is added.
                    if (lDeliveryDateMethod == 3)
                    {
                        dtDeliveryDate = mdtGetNextEntrance(oClientInfo, lProductID);
                        if (DataTypeFunctions.gbDate(dtDeliveryDate))
                            sCond = sCond.gsClauseAnd("DeliveryDate<" + dtDeliveryDate.gs2Sql());
                    }

                    // StockAvailableWithPurchase 0 leaves out PlanningType 1 and 8 entries, 2
                    // counts only positive quantities, and other values count all entries.
                    int lStockAvailablePurchase = GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableWithPurchase");

                    if (lStockAvailablePurchase == 0)
                        sCond = sCond.gsClauseAnd("PlanningType NOT IN (1,8)");
                    else if (lStockAvailablePurchase == 2)
                        sCond = sCond.gsClauseAnd("Quantity>0");

                    // The planned quantity is the SUM over the filtered planning rows, with 0
                    // passed as default value.
                    cDispo = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning WITH (NOLOCK)",
                                            sCond, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // cDispo2 repeats the sum with the extra clause ANDed on; without a clause it
                    // equals cDispo.
                    if (sAdditionalPlanningClause.bIsNullOrEmpty())
                    {
                        cDispo2 = cDispo;
                    }
                    else
                    {
                        cDispo2 = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning WITH (NOLOCK)",
                                            sCond.gsClauseAnd(sAdditionalPlanningClause), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    
                }

                // Dispo = stock − planned sum − reserved + external. Example: stock 100, planned
                // 30, reserved 10, external 5 gives 100 − 30 − 10 + 5 = 65.
                cDispo = cStock - cDispo;
                cDispo2 = cStock - cDispo2;

                cReserved = StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lFilterDivision);

                cDispo = cDispo - cReserved;
                cDispo2 = cDispo2 - cReserved;

                // SalesShowStockWithoutLocked also takes the reserved quantity off the stock
                // figure; in the example above the stock would show 90.
                if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked") != 0)
                    cStock = cStock - cReserved;

                // Auf Lager verfügbar, ausser reserviert
                cExternalDispo = StockProductInfo.gcGetWarehouseStockExternalDispo(oClientInfo, lProductID, lVariantID, lFilterDivision);
                cDispo = cDispo + cExternalDispo;
                cDispo2 = cDispo2 + cExternalDispo;
                // With method 1 and a date, type 5 planning after that date is taken back out,
                // capped at the external quantity: external 20 with 8 planned later lowers cDispo
                // by 8, while cDispo2 loses the full 20.
                if (lDeliveryDateMethod == 1 && DataTypeFunctions.gbDate(dtDeliveryDate))
                {
                    // Wenn Fremdlager und später... dann nochmal raus rechnen!
                    decimal cCons;

                    cCons = DataMethods.glGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning",
                                "PlanningType=5 AND ProductID=" + lProductID + " AND VariantID=" + lVariantID + " AND DeliveryDate>" + dtDeliveryDate.gs2Sql());
                    if (cCons > cExternalDispo)
                        cCons = cExternalDispo;
                    cDispo = cDispo - cCons;
                    cDispo2 = cDispo2 - cExternalDispo;
                }
            }
            else
                return sResult;

            string sWarehouseUnit = "";
            decimal cUnitConversion = 0;
            // Each figure is converted towards sUnit with freshly reset output variables, because
            // the conversion writes warehouse unit, factor and decimals back through its ref
            // parameters.
            int lNoDecimalPlaces = 4;

            // Umrechnungen
            ProductUnit.gbConvertToTargetUnit(oClientInfo, cStock, sUnit, lProductID, ref cStock, ref sWarehouseUnit, ref cUnitConversion, ref lNoDecimalPlaces);
            
            sWarehouseUnit = "";
            cUnitConversion = 0;
            lNoDecimalPlaces = 4;
            ProductUnit.gbConvertToTargetUnit(oClientInfo, cDispo, sUnit, lProductID, ref cDispo, ref sWarehouseUnit, ref cUnitConversion, ref lNoDecimalPlaces);

            // Without an extra clause cDispo2 mirrors the converted cDispo instead of being
            // converted on its own.
            if (sAdditionalPlanningClause.bIsNullOrEmpty())
            {
                cDispo2 = cDispo;
            }
            else
            {
                sWarehouseUnit = "";
                cUnitConversion = 0;
                lNoDecimalPlaces = 4;
                ProductUnit.gbConvertToTargetUnit(oClientInfo, cDispo2, sUnit, lProductID, ref cDispo2, ref sWarehouseUnit, ref cUnitConversion, ref lNoDecimalPlaces);
            }

			// The after event sees all converted figures and may change Stock, Dispo, Dispo2 and
			// Unit; the result string is built from the values read back, so a handler's changes
			// reach the caller.
			oDyn = new DynamicObject();
			oDyn.set_Prop("ProductID", lProductID);
			oDyn.set_Prop("VariantID", lVariantID);
			oDyn.set_Prop("Unit", sUnit);
			oDyn.set_Prop("OrderID", lOrderID);
			oDyn.set_Prop("OrderPosID", lOrderPosID);
			oDyn.set_Prop("HideOwnPosition", bHideOwnPosition);
			oDyn.set_Prop("UseVariants", bUseVariants);
			oDyn.set_Prop("DeliveryDate", dtDeliveryDate);
			oDyn.set_Prop("Stock", cStock);
			oDyn.set_Prop("Dispo", cDispo);
			oDyn.set_Prop("Dispo2", cDispo2);
			oDyn.set_Prop("FromPurchase", bFromPurchase);
			if (bFromPurchase)
			{
				SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspPurchaseTools", "GetPosStateText", "", oDyn);
			}
			else
			{
				SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspSalesTools", "GetPosStateText", "", oDyn);
			}

			cStock = oDyn.get_cProp("Stock");
			cDispo = oDyn.get_cProp("Dispo");
			cDispo2 = oDyn.get_cProp("Dispo2");
			sUnit = oDyn.get_sProp("Unit");
			sResult = "OK$;$" + DataTypeFunctions.gsCStr(cStock) + " " + sUnit + "$;$" + DataTypeFunctions.gsCStr(cDispo) + " " + sUnit;
			return sResult;
		}

        /// <summary>
        /// Loads the order, finds the position by OrderPosID and computes its combination figures;
        /// when the order or position is not found, both figures stay 0 and false is returned.
        /// </summary>
        public static bool gbGetCombinationsInfo(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, ref decimal cStock, ref decimal cDispo, bool bHideOwnPosition)
        {
            cStock = 0;cDispo = 0;
            
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID))
                return false;
            
            foreach (SalesOrderPos oPos in oOrder.Positions )
            {
				if (oPos.oMember.get_lProp("OrderPosID") == lOrderPosID)
					return gbGetCombinationsInfo(oClientInfo, oOrder, oPos, 
						ref cStock, ref cDispo, bHideOwnPosition);
			}
            return false;
        }

        /// <summary>
        /// Ermittelt Lagerbestand und Dispo einer Kombination
        /// cStock= Artikelmenge, die aus der Kombination gefertigt werden kann
        /// cDispo= verfügbarer Bestand der Kombination
        /// </summary>
        /// <param name="oOrder"></param>
        /// <param name="oPos"></param>
        /// <param name="cStock"></param>
        /// <param name="cDispo"></param>
        /// <returns></returns>
        public static bool gbGetCombinationsInfo(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, ref decimal cStock,
								ref decimal cDispo, bool bHideOwnPosition)
        {
			// Derives how many units of a combination position can be built: components are
			// flattened into total requirements per product, each stock part's stock and dispo are
			// divided by its requirement, and the smallest result wins. Parts that are themselves
			// combinations are skipped. Results are rounded up to the position's QuantityDecimals,
			// and the session cache records whether any part delivered stock figures.
			DynamicObject oDyn = new DynamicObject();
			DynamicObjectProperty oProp;
			int lCount, lIndex, lProductID;
			decimal cReqQty, cPartStock, cPartDispo, cPartQty;
			bool bBase = true;
			string sProblem;

            bool bHasStock = false;

			// Flattening fills oDyn with one property per product ID, holding the quantity needed
			// per unit of the position.
			mbGetCombinationsPlain(oClientInfo, oPos.Combinations, oDyn, oPos.oMember.get_cProp("BaseQuantity"));
            // CombinationsDispoMaxProductCount, 50 when set to 0, caps the number of distinct
            // parts; above it both figures are 0 and false is returned.
            int lMaxCombinations = GeneralProperties.glGetGeneralProperty(oClientInfo, "CombinationsDispoMaxProductCount");
            if (lMaxCombinations == 0)
                lMaxCombinations = 50;
            lCount = oDyn.lPropertyCount;
            if (lCount > lMaxCombinations)
            {
                cStock = 0;
                cDispo = 0;
                return false;
            }
			
			// Kleinste Bestandsmenge ermittenln
			for (lIndex = 0; lIndex <= lCount-1; lIndex++)
			{
				// Property names are product IDs as text, and values the summed requirements.
				oProp = oDyn.get_oProperty(lIndex);
				lProductID = DataTypeFunctions.glCInt(oProp.sName);
				cReqQty = DataTypeFunctions.gcCCur(oProp.vntValue);
				
				// Kombination noch auf Teileebene zerlegen?
				if (cReqQty > 0)
				{
					int lProdType =DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts",
											"ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					bool bCombination =(DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes",
											"ProductTypeID="+lProdType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0);
					
                    
					// A part whose product type is a combination gets requirement 0 here, so the
					// stock lookup below is skipped for it.
					if (bCombination)
						cReqQty = 0;
				}

				// Bestand des Teiles holen
				if (cReqQty > 0)
				{
                    // gbGetCombinationsInfo kann hier nicht eingesetzt werden, da sonst unendliche Rekursion möglich ist
                    // gsGetPosStateText als Hilfsfunktion für gbGetCombinationsInfo und gsGetPosStateText rekursiv mit gsGetPosStateText ist auch scheiße,
                    // da Artefakte zurück geliefert werden ...daher manuelle Stückliste auflösen...

                    cPartStock = 0;
                    cPartDispo = 0;
                    // Each part's figures come from gsGetPosStateText for this order position with
                    // the chosen bHideOwnPosition; the returned text only tells stock parts from
                    // parts without stock.
                    sProblem = gsGetPosStateText(oClientInfo, lProductID, "", 
						oOrder.lOrderID, oPos.oMember.get_lProp("OrderPosID"), ref cPartStock, ref cPartDispo, bHideOwnPosition);
					
					if (sProblem != "OK$;$&nbsp;$;$&nbsp;")
                    {
						// Part figures become units of the combination, and negatives are set to
						// 0. Example: part A stock 10 needing 2 gives 5, part B stock 9 needing 3
						// gives 3, so cStock ends at 3.
						cPartQty =(cPartStock / cReqQty);
						
						cPartDispo =(cPartDispo / cReqQty);

						if (cPartQty<0)
							cPartQty = 0;
						if (cPartDispo<0)
							cPartDispo = 0;

						// The first stock part sets both figures; each later part can only lower
						// them.
						if (bBase)
						{
							cStock = cPartQty;
							cDispo = cPartDispo;
							bBase = false;
                            bHasStock = true;
						}
						else
						{
							if (cPartQty<cStock)
								cStock = cPartQty;
							if (cPartDispo<cDispo)
								cDispo = cPartDispo;
						}
					}
				}
			}

			// Rounding is upward, so with QuantityDecimals 0 a value of 2.5 becomes 3. The
			// PartHasStock flag written next is false when no part was a stock part.
			cStock = DataTypeFunctions.gcRound(cStock, oPos.oMember.get_lProp("QuantityDecimals"), DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
			cDispo = DataTypeFunctions.gcRound(cDispo, oPos.oMember.get_lProp("QuantityDecimals"), DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
			
			// Flag setzen, ob Teil der Kombination Lagerbestand hat
			oClientInfo.oSessionCache.gbSetValue("SalesOrder", "CombInfo", "PartHasStock", bHasStock);
				
			return true;
		}

		/// <summary>
		/// These overloads load order and position as needed and delegate to
		/// SalesOrderTools.gbGetCombinationsStock; bHideReservationStock defaults to false, and a
		/// missing order or position gives false with cStock 0.
		/// </summary>
		public static bool gbGetCombinationsStock(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, ref decimal cStock)
		{
            return gbGetCombinationsStock(oClientInfo, lOrderID, lOrderPosID, ref cStock, false);            
		}

		public static bool gbGetCombinationsStock(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, ref decimal cStock, bool bHideReservationStock)
		{
			cStock = 0;

			SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID))
                return false;

			foreach (SalesOrderPos oPos in oOrder.Positions)
			{
				if (oPos.oMember.get_lProp("OrderPosID") == lOrderPosID)
					return gbGetCombinationsStock(oClientInfo, oOrder, oPos, ref cStock, bHideReservationStock);
			}

			return false;
		}

		public static bool gbGetCombinationsStock(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, ref decimal cStock)
		{
            return gbGetCombinationsStock(oClientInfo, oOrder, oPos, ref cStock, false);            
		}

		public static bool gbGetCombinationsStock(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, ref decimal cStock, bool bHideReservationStock)
		{
            return SalesOrderTools.gbGetCombinationsStock(oClientInfo, oOrder, oPos, ref cStock, bHideReservationStock);
		}


		/// <summary>
		/// 
		/// Erstellt eine HTML-basierte Ausgaben der AuftragspositionsÜbersicht
		/// </summary>
		/// <param name="colComb"></param>
		/// <param name="sLanguage"></param>
		/// <returns></returns>
		private static string msGetCombinationsText(ClientInfo oClientInfo, Collection colComb, 
			string sLanguage, int lIndent, SalesOrder oSalesOrder, 
            SalesOrderPos oSalesPos, Collection colAddCols, bool bHideQuantities)
        {
			// Renders one nested level of components as rows for the table opened by
			// gsGetCombinationsText, indented 10px per level, and recurses into every visible
			// component with CombinationsMark 1 without checking a show mode. A null or empty
			// collection gives an empty string.
			FastString sb;
			string sHTML;
            string sChildProductNo;
            string sPadding;
			int lColumns = 0;
            if (colAddCols != null)
                lColumns = colAddCols.Count();
			if (colComb == null)
				return "";

			if (colComb.Count() < 1)
				return "";

			sb = new FastString();
			
			// The level is raised on entry, so a first call with 0 pads by 10px and its children
			// by 20px.
			lIndent++;

			sPadding = " style=\"padding-left:" + (lIndent * 10).ToString() + "px\" ";

            // The header is hidden by the general property, by HideHeader on the first component,
            // or when no component is visible.
            bool bHideHeader = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrintHideCombHeader");
            if (!bHideHeader)
                bHideHeader = ((SalesOrderPosComb)colComb[0]).oMember.get_bProp("HideHeader");
            
            bool bHasPartsToShow = false;
            foreach (SalesOrderPosComb oSalesOrderPosComb in colComb)
            {
                if (oSalesOrderPosComb.oMember.get_lProp("HideCombinationPart") == 0)
                {
                    bHasPartsToShow = true;
                    break;
                }
            }
            if (!bHasPartsToShow)
                bHideHeader = true;

            if (!bHideHeader)
            {
                sb.bAppend("<TR><TD class=\"clsComb\" COLSPAN=\"" + (2 + lColumns) + "\" " + sPadding + "><NOBR><U>");
                if (bHideQuantities)
                {
                    sb.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "bestehend aus", sLanguage));
                }
                else
                {
                    sb.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "bestehend aus je", sLanguage));
                }
                sb.bAppend("</U></NOBR>&nbsp;</TD></TR>");
            }

			foreach (SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
                if (oSalesOrderPosComb.oMember.get_lProp("HideCombinationPart") == 0)
                {
                    sChildProductNo = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" +
                                (oSalesOrderPosComb.oMember.get_lProp("ProductID")), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sb.bAppend("<TR>");

                    if (oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn1").bIsNotNullOrEmpty())
                        sb.bAppend(oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn1"));
                    else
                        sb.bAppend("<TD class=\"clsComb\" " + sPadding + ">" + sChildProductNo + " " + oSalesOrderPosComb.oMember.get_sProp("Name1") + "</TD>");

                    if (oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn2").bIsNotNullOrEmpty())
                    {
                        sb.bAppend(oSalesOrderPosComb.oMember.get_sProp("ReplaceColumn2"));
                    }
                    else
                    {
                        string sQuantity = "";
                        if (!bHideQuantities)
                        {
                            sQuantity = DataTypeFunctions.gsCStr(oSalesOrderPosComb.oMember.get_cProp("Quantity")) + " " + Dictionary.gsTranslateUserLanguage(oClientInfo, oSalesOrderPosComb.oMember.get_sProp("Unit"), sLanguage);
                        }
                        sb.bAppend("<TD class=\"clsComb\" align=\"right\"><nobr>" + sQuantity + "</nobr></TD>");
                    }


                    // Extra columns come from the AdditionalCols collection passed down from
                    // gsGetCombinationsText, so all levels have the same number of columns.
                    if (colAddCols != null)
                    {
                        foreach (DynamicObject oDyn3 in colAddCols)
                        {
                            string sFieldName = oDyn3.get_sProp("FieldName");
                            string sAlign = oDyn3.get_sProp("align");
                            bool bNoBreakAndRest = oDyn3.get_bProp("nobr");
                            string sValue = oSalesOrderPosComb.oMember.get_sProp(sFieldName);

                            sb.bAppend("<TD class=\"clsComb\" "
                                + BasicFunctions.IIf(sAlign.bIsNotNullOrEmpty(), "align=\"" + sAlign + "\"", "") + ">"
                                + BasicFunctions.IIf(bNoBreakAndRest, "<nobr>", "")
                                + DataTypeFunctions.gsCStr(sValue) + " "
                                + BasicFunctions.IIf(bNoBreakAndRest, "</nobr>", "")
                                + "</TD>"); 
                        }
                    }
                    sb.bAppend("</TR>");

					// Variantenliste anzeigen
					if (oSalesOrderPosComb.Variants.Count() > 0)
						sb.bAppend(msGetVariantsTextComb(oClientInfo, oSalesOrder, oSalesPos,
							oSalesOrderPosComb, true, sPadding, bHideQuantities : bHideQuantities));

					// Recursion stops where no component carries CombinationsMark 1 or where a
					// sub-collection is empty.
					if (oSalesOrderPosComb.oMember.get_lProp("CombinationsMark") == 1)
						sb.bAppend(msGetCombinationsText(oClientInfo, oSalesOrderPosComb.Combinations, 
							sLanguage, lIndent, oSalesOrder, oSalesPos, colAddCols, bHideQuantities));
				}
			}

			sHTML = sb.sString;
			return sHTML;
		}

		/// <summary>
		/// Erstellt die Auflistung der Varinaten einer Kombinationsposition
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSalesOrder"></param>
		/// <param name="oSalesPos"></param>
		/// <param name="oComb"></param>
		/// <param name="bSerialNumbers"></param>
		/// <param name="sIndent"></param>
		/// <returns></returns>
		private static string msGetVariantsTextComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, 
			SalesOrderPos oSalesPos, SalesOrderPosComb oComb, bool bSerialNumbers, string sIndent, bool bHideQuantities)
		{
            // Renders a component's variants and serial numbers as rows inside the caller's table,
            // so no TABLE tags are written. It follows gsGetVariantsText, except that
            // SalesDontShowCombVariants -1 suppresses it, there is no customer article number,
            // descriptions are not translated in the row loop, and several variants and all serial
            // numbers are shown in parentheses.
            FastString sb;
            string sCustVariant, sLanguage;
            bool bNoCommaNeeded;
            string sSerialNumber = "";
            string strStyle = "";
            Recordset rs;
            int lDimensionID = 0;
            if (oComb.oMember.get_lProp("HasVariants") == 0 && oComb.oMember.get_lProp("HasSerialNumbers") == 0)
                return "";

            if (oComb.Variants.Count() == 0)
                return "";
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesDontShowCombVariants") == -1)
                return "";

            sLanguage = oSalesOrder.oMember.get_sProp("Language");

            Collection oVariants;
            int lSortVariantDesc = GeneralProperties.glGetGeneralProperty(oClientInfo, "PrintSortVariantDesc");
            if (lSortVariantDesc == -1)
            {
                SortedList<string, SalesOrderPosCombVar> oSortedList = new SortedList<string, SalesOrderPosCombVar>();
                foreach (SalesOrderPosCombVar oVariant in oComb.Variants)
                {
                    sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "CustomerVariantDesc", "tdProductCustomerVariants",
                                    "ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID") +
                                    " AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sCustVariant.bIsNullOrEmpty())
                    {
                        sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                    "ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        sCustVariant = Dictionary.gsTranslateUserLanguage(oClientInfo, sCustVariant, oSalesOrder.oMember.get_sProp("Language"), "Variants");
                    }
                    // SortedList.Add rejects duplicate keys, so a repeated description gets a
                    // numbered suffix that keeps it after the earlier entries.
                    string sSortKey = sCustVariant;
                    int lDup = 0;
                    while (oSortedList.ContainsKey(sSortKey))
                    {
                        lDup++;
                        sSortKey = sCustVariant + " " + lDup.ToString("00000");
                    }
                    oSortedList.Add(sSortKey, oVariant);
                }
                oVariants = new Collection();
                foreach (var oVariant in oSortedList.Values)
                    oVariants.Add(oVariant);
            }
            else if (lSortVariantDesc == 2)
            {
                SortedList<string, SalesOrderPosCombVar> oSortedList = new SortedList<string, SalesOrderPosCombVar>();
                string sSortKey;
                int lValueID, lValueIndex;
                int lIndex = 0;
                FastRecordset oRsDimProduct;
                foreach (SalesOrderPosCombVar oVariant in oComb.Variants)
                {
                    sSortKey = "VO";
                    oRsDimProduct = DataMethods.gfrsGetFastRecordset(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" + oComb.oMember.get_lProp("ProductID"), "", "OrderIndex");
                    
                    while (!oRsDimProduct.EOF)
                    {
                        lValueID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", "tdDimensionCombinations",
                            "VariantID=" + oVariant.oMember.get_lProp("VariantID") + " AND DimensionID=" + oRsDimProduct[0].lValue.ToString());

                        lValueIndex = DataMethods.glGetDBValue(oClientInfo, "OrderIndex", "tdDimensionValues",
                            "DimensionID=" + oRsDimProduct[0].lValue.ToString() + " AND ValueID=" + lValueID.ToString());

                        sSortKey += "_" + lValueIndex.ToString("00000");
                        oRsDimProduct.MoveNext();
                    }
                    lIndex++;
                    sSortKey += "_" + lIndex.ToString();
                    oSortedList.Add(sSortKey, oVariant);
                }
                oVariants = new Collection();
                foreach (var oVariant in oSortedList.Values)
                    oVariants.Add(oVariant);
            }
            else
                oVariants = oComb.Variants;

            // GetCombVariantsText receives the component as well and may return finished HTML in
            // VariantsText.
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("SalesOrder", oSalesOrder);
            oDyn.set_Prop("SalesPos", oSalesPos);
            oDyn.set_Prop("SalesPosComb", oComb);
            oDyn.set_Prop("SerialNumbers", bSerialNumbers);
            oDyn.set_Prop("VariantsCol", oVariants);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "GetCombVariantsText", "", oDyn);
            if (oDyn.get_sProp("VariantsText", "").bIsNotNullOrEmpty())
                return oDyn.get_sProp("VariantsText", "");


            sb = new FastString();

            foreach (SalesOrderPosCombVar oVariant in oVariants)
            {
                if (oComb.oMember.get_lProp("HasVariants") != 0)
				{
                    sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "CustomerVariantDesc", "tdProductCustomerVariants",
										"ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID") +
										" AND CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (sCustVariant.bIsNullOrEmpty())
                        sCustVariant = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                        "ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    string sD = msGetChargeText(oClientInfo, oVariant.oMember.get_lProp("VariantID"), oSalesOrder.oMember.get_sProp("Language"), true);
                    sCustVariant = sD + sCustVariant;
                    sCustVariant = sCustVariant + msGetChargeDateText(oClientInfo, oVariant.oMember.get_lProp("VariantID"), oSalesOrder.oMember.get_sProp("Language"));
                    
                    sb.bAppend("<TR>");
                    // With several variants the opening parenthesis precedes the description and
                    // the closing one follows the quantity, split across the two cells; a single
                    // variant is shown without parentheses.
                    if (oComb.Variants.Count() > 1)
                    {
                        sb.bAppend("<TD class=\"clsComb\" " + sIndent + " >(" + sCustVariant + "</TD>");
                        string sQuantity = "";
                        if (!bHideQuantities)
                        {
                            decimal cVarQty = oVariant.oMember.get_cProp("Quantity");
                            sQuantity = DataTypeFunctions.gsCStr(cVarQty) + " " + Dictionary.gsTranslateUserLanguage(oClientInfo, oComb.oMember.get_sProp("Unit"), sLanguage);
                        }
                        sb.bAppend("<TD class=\"clsComb\" valign=\"bottom\" align=\"right\"><nobr>" + sQuantity + ")</nobr></TD>");
                    }
                    else
                        sb.bAppend("<TD class=\"clsComb\" " + sIndent + " >" + sCustVariant + "</TD>");
                    sb.bAppend("</TR>");
                }

                if (bSerialNumbers && oVariant.SerialNumbers.Count() > 0)
                {
                    // seriennummern des Artikels?
                    string strDel = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SerialNumberTextDelimiter");
                    if (strDel.bIsNullOrEmpty())
                        strDel = ";";

                    if (strDel == ";" || strDel == ",")
                    {
                        strDel += " ";
                        if (oSalesOrder.oMember.get_bProp("tmpPrintMode") == true)
                            strDel += "<wbr/>";
                    }
                    
                    sSerialNumber = "";
                    foreach (object vntDimNo in oVariant.SerialNumbers)
                    {
                        if (sSerialNumber.bIsNotNullOrEmpty())
                            sSerialNumber += ",";
                        sSerialNumber += vntDimNo != null ? vntDimNo.ToString() : null;
                    }

                    // The serial-number query is grouped by DimensionID, and the DimensionID of
                    // the first row returned is used for the listing below.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdSerialNumbers",
                        "IdentGroup IN (" + sSerialNumber + ")" +
                        " AND ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID"),
                        "DimensionID", "");

                    if (!rs.EOF)
                        lDimensionID = rs.get_Fields("DimensionID").lValue;

                    rs.Close();

                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "SerialNumber", "tdSerialNumbers",
                       "IdentGroup IN (" + sSerialNumber + ")" +
                       " AND ProductID=" + oComb.oMember.get_lProp("ProductID") + " AND VariantID=" + oVariant.oMember.get_lProp("VariantID") + " AND DimensionID=" + lDimensionID,
                        "", "SerialNumber");

                    if (rs.RecordCount == 1)
                    {
                        sb.bAppend("<TR>");
                        // Serial numbers here always span two columns and carry the
                        // wfSerialNumberTDWithColspan marker attribute.
                        sb.bAppend("<TD wfSerialNumberTDWithColspan class=\"clsComb\" COLSPAN=\"2\" " + strStyle + sIndent + ">(");
                        sb.bAppend((Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummer", sLanguage)) + ": " + rs.get_Fields("SerialNumber").sValue);
                        sb.bAppend(")</TD></TR>");
                    }
                    else if (rs.RecordCount > 1)
                    {
                        sb.bAppend("<TR id=\"trSerialNumbers\">");
                        sb.bAppend("<TD wfSerialNumberTDWithColspan class=\"clsComb\" COLSPAN=\"2\"  " + strStyle + sIndent + ">(");
                        sb.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo, "Seriennummern", sLanguage));
                        sb.bAppend("<BR>");
                        bNoCommaNeeded = true;
                        while (!rs.EOF)
                        {
                            if (!bNoCommaNeeded)
                                sb.bAppend(strDel);

                            sb.bAppend(rs.get_Fields("SerialNumber").sValue);
                            bNoCommaNeeded = false;
                            rs.MoveNext();
                        }
                        sb.bAppend(")</TD></TR>");
                    }
                    
                    rs.Close();
                }
            }

            return sb.sString;
        }

        /// <summary>
        /// Ermittelt den Chargentext einer Variante
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lVariantID"></param>
        /// <returns></returns>
        private static string msGetChargeText(ClientInfo oClientInfo, int lVariantID, string sLanguage, bool bOnlyIfSingleChargeDimension)
        {
            // Returns the translated OrderChargesText plus a space when the variant has a
            // dimension of DimensionType 3, with $Name$ replaced by that dimension's description.
            // With bOnlyIfSingleChargeDimension the text is returned only when the variant has no
            // dimensions besides types 3 and 2. Otherwise, or when the property is empty, the
            // result is empty.
            Recordset rs;
            string sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderChargesText");
            if (sText.bIsNullOrEmpty())
                return "";

            //Dimensiontyp Charge je Variant holen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID",
                    " tdDimensionCombinations dc " +
                    " INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID ",
                    "dc.VariantID=" + lVariantID + " AND d.DimensionType=3 ");

            if (!rs.EOF)
            {
                if (StringFunctions.InStr(-1, sText, "$Name$", false) != 0)
                {
                    string sTxt = DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions",
                    "DimensionID=" + rs.get_Item(0).lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sText = sText.Replace("$Name$", sTxt);
                }

                sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, sLanguage);

                if (!bOnlyIfSingleChargeDimension)
                    return sText + " ";

                //prüfen ob nur ihm gibt
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID",
                        " tdDimensionCombinations dc " +
                        " INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID ",
                        "dc.VariantID=" + lVariantID + " AND d.DimensionType<>3 AND d.DimensionType<>2 ");

                if (rs.EOF)
                    return sText + " ";
            }
            return "";
		}

		private static string msGetChargeDateText(ClientInfo oClientInfo, int lVariantID, string sLanguage)
		{
			// Returns a space, the translated OrderChargesDateText, a space and the date for the
			// first DimensionType 3 charge of the variant with a valid expiration date; it is
			// empty when the property is unset or no such date exists.
			Recordset rs;
			string sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderChargesDateText");
			if (sText.bIsNullOrEmpty())
				return "";

			sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, sLanguage);

			//Dimensiontyp Charge je Variant holen
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "c.ExpirationDate",
					" tdDimensionCombinations dc " +
					" INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID " + 
					" INNER JOIN tdCharges c ON dc.DimensionValueID=c.ChargeID",
				"dc.VariantID=" + lVariantID + " AND d.DimensionType=3 ");

			while (!rs.EOF)
			{
				if (DataTypeFunctions.gbDate(rs.get_Item(0).dtValue))
					return " " + sText + " " + rs.get_Item(0).dtValue.ToShortDateString();
				rs.MoveNext();
			}
			return "";
		}

		/// <summary>
		/// Returns the main variant shared by all variants of the sales position, or 0 when the
		/// order or position is missing, the position holds another product than lProductIDPos, or
		/// the variants belong to different main variants. Example: main variants 7 and 7 give 7; 7
		/// and 9 give 0.
		/// </summary>
		private static int mlGetVariantID(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, int lProductIDPos)
		{
			SalesOrder oOrder = new SalesOrder();

            if (!oOrder.gbLoad(oClientInfo, lOrderID))
                return 0;

			SalesOrderPos oPos = null;
			bool bFound =false;

			foreach (SalesOrderPos oPosCheck in oOrder.Positions)
			{
				if (oPosCheck.oMember.get_lProp("OrderPosID") == lOrderPosID)
				{
					bFound = true;
					oPos =   oPosCheck;
					break;
				}
			}
			if (!bFound)
				return 0;
			int lProductID = oPos.oMember.get_lProp("ProductID");
			if (lProductID != lProductIDPos)
				return 0;

			int lMainVariantID;
			int lMainVariantIDCheck =0;
			foreach (SalesOrderPosVar oVariant in oPos.Variants)
			{
				lMainVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, oVariant.oMember.get_lProp("VariantID"));
				if (lMainVariantIDCheck == 0)
					lMainVariantIDCheck = lMainVariantID;
				if (lMainVariantIDCheck != lMainVariantID)
					return 0;
			}
			return lMainVariantIDCheck;
		}

		/// <summary>
		/// Same rule for a purchase order position, using the same main-variant lookup on the
		/// purchase position's variants.
		/// </summary>
		private static int mlGetVariantIDPurchase(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, int lProductIDPos)
		{
			PurchaseOrder oOrder = new PurchaseOrder();

            if (!oOrder.gbLoad(oClientInfo, lOrderID))
                return 0;

			PurchaseOrderPos oPos = null;
			bool bFound =false;

			foreach (PurchaseOrderPos oPosCheck in oOrder.Positions)
			{
				if (oPosCheck.oMember.get_lProp("OrderPosID") == lOrderPosID)
				{
					bFound = true;
					oPos =   oPosCheck;
					break;
				}
			}
			if (!bFound)
				return 0;
			int lProductID = oPos.oMember.get_lProp("ProductID");
			if (lProductID != lProductIDPos)
				return 0;

			int lMainVariantID;
			int lMainVariantIDCheck =0;
			foreach (PurchaseOrderPosVar oVariant in oPos.Variants)
			{
				lMainVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, oVariant.oMember.get_lProp("VariantID"));
				if (lMainVariantIDCheck == 0)
					lMainVariantIDCheck = lMainVariantID;
				if (lMainVariantIDCheck != lMainVariantID)
					return 0;
			}
			return lMainVariantIDCheck;
		}


		/// <summary>
		/// Public entry to the flattening below; the caller's oDyn receives the summed
		/// requirements.
		/// </summary>
		public static bool gbGetCombinationsPlain(ClientInfo oClientInfo, Collection colCombinations, DynamicObject oDyn,
							decimal cPosQuantity)
		{
			return mbGetCombinationsPlain(oClientInfo, colCombinations, oDyn, cPosQuantity);
		}

		/// <summary>
		/// Ermittelt den im FAuftrag gebrauchten Bedarf der Unterartikel
		/// Ergebnis: reizes DynamicObject mit ProduktID und Bedarf-
		/// </summary>
		/// <param name="colCombinations"></param>
		/// <param name="oDyn"></param>
		/// <param name="cPosQuantity"></param>
		/// <returns></returns>
		private static bool mbGetCombinationsPlain(ClientInfo oClientInfo, Collection colCombinations, DynamicObject oDyn,
							decimal cPosQuantity)
		{
			// Flattens a component tree into oDyn: components with CombinationsMark 1 are
			// descended into, all others add BaseQuantityS divided by the position quantity to the
			// entry for their ProductID, so repeated products are summed. A position quantity of 0
			// counts as 1. Example: position quantity 4, a part needing 8 and the same part again
			// needing 4 one level down gives 3.
			if (cPosQuantity == 0)
				cPosQuantity = decimal.One;
			foreach (SalesOrderPosComb oPosComb in colCombinations)
			{
				if (oPosComb.oMember.get_lProp("CombinationsMark") != 1)
					oDyn.set_Prop(oPosComb.oMember.get_sProp("ProductID"),
						oDyn.get_cProp(oPosComb.oMember.get_sProp("ProductID")) + 
						(oPosComb.oMember.get_cProp("BaseQuantityS") / cPosQuantity));
				else
					mbGetCombinationsPlain(oClientInfo, oPosComb.Combinations, oDyn, cPosQuantity);
			}
			return true;
		}

		/// <summary>
		/// Compares the entered quantity with the disposable stock of a stock product, leaving out
		/// the position's own planning entry, and returns a translated warning when the quantity is
		/// larger. Non-stock products give an empty string.
		/// </summary>
		private static string msGetAvailNotification(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, decimal cQuantity)
		{
			decimal cStock = 0;
			string sText = "";
			int lProdID =  oSalesPos.oMember.get_lProp("ProductID");

			// Prüfen ob es sich um einen Bestanddsartikel handelt
			int lProductType = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts",
											"ProductID=" + lProdID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			bool bIsStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes",
				"ProductTypeID=" + lProductType,false, PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if (!bIsStock)
				return "";

				decimal cDispo;
			cDispo = decimal.Zero; 
			// Bestand holen
			gsGetPosStateText(oClientInfo, lProdID, oSalesPos.oMember.get_sProp("Unit"),
				oSalesOrder.lOrderID,  oSalesPos.oMember.get_lProp("OrderPosID"), ref cStock, ref cDispo, true);

			// $1 is the entered quantity, $2 the dispo and $3 the position unit, both numbers
			// formatted with the position's QuantityDecimals; the dispo is requested in the
			// position unit. Example: quantity 12 against dispo 8 warns, 8 against 8 does not.
			if (cQuantity>cDispo)
			{
				sText = Dictionary.gsTranslate(oClientInfo, "Die Auftragsmenge $1 $3 überschreitet den verfügbaren Bestand von $2 $3");
				sText = StringFunctions.Replace(sText, "$3", oSalesPos.oMember.get_sProp("Unit"), true);
				sText = StringFunctions.Replace(sText, "$1", DataTypeFunctions.gsFormatNumber(cQuantity,oSalesPos.oMember.get_lProp("QuantityDecimals")), true);
				sText = StringFunctions.Replace(sText, "$2", DataTypeFunctions.gsFormatNumber(cDispo,oSalesPos.oMember.get_lProp("QuantityDecimals")), true);
			}
			return sText;
		}

		
		/// <summary>
		/// Sums the internal turnover of positions with PosType 1 or 2 for one booking period and
		/// division, counting only order types with an odd StateOutput from −7 to 7. The SQL sign()
		/// makes negative StateOutput types subtract: 500 under StateOutput 1 and 200 under −1 give
		/// 300.
		/// </summary>
		public static decimal gcGetOrderedSum(ClientInfo oClientInfo, int lPeriod, int lDivisionNr)
		{
			string sSelect;
			string sFrom;
			string sWhere;
			decimal cSum;
			sSelect = "SUM(sop.InternalTurnover * sign(sot.StateOutput))";
			sFrom = "tdSalesOrders so " +
				" INNER JOIN tdSalesOrderPos sop ON so.OrderID=sop.OrderID " +
				" INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType ";
			sWhere = "sop.PosType IN (1,2)";
			sWhere = sWhere.gsClauseAnd("so.BookingPeriod=" + lPeriod);
			sWhere = sWhere.gsClauseAnd("so.DivisionNr=" + lDivisionNr);
			sWhere = sWhere.gsClauseAnd("sot.StateOutput IN (1,3,5,7,-1,-3,-5,-7)");
			cSum = DataMethods.gcGetDBValue(oClientInfo, sSelect, sFrom, sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			return cSum;
		}

		/// <summary>
		/// True when the product allows text placeholders and the position text has a "[" followed
		/// later by a "]"; product ID 0 or the flag off gives false.
		/// </summary>
		public static bool gbHasPosTextPlaceholders(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
		{
			string sPosText;
			int lStart; 
			int lEnd;
			int lProdID = oPos.oMember.get_lProp("ProductID");

			if (lProdID == 0)
				return false;

			bool bActive = DataMethods.gbGetDBValue(oClientInfo, "ReplaceTextPlaceholders", "tdProducts",
											"ProductID=" + lProdID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (!bActive)
				return false;

			sPosText = oPos.oMember.get_sProp("PosText");
			lStart = StringFunctions.InStr(-1, sPosText, "[", false);

			if (lStart < 1)
				return false;

			lEnd = StringFunctions.InStr(lStart, sPosText, "]", false);

			if (lEnd < 1)
				return false;
			return true;
		}

		/// <summary>
		/// Collects the distinct names written in [brackets], in first-seen order; "Dear [Name],
		/// [Date] [Name]" gives Name and Date. Empty brackets are skipped, a "[" inside an open
		/// placeholder becomes part of its name, and an unclosed placeholder at the end is dropped.
		/// Empty input gives an empty array; text without placeholders gives one empty string from
		/// splitting an empty list.
		/// </summary>
		public static string[] gasGetTextPlaceholders(ClientInfo oClientInfo, string sText)
		{
			string[] asPlaceholders;
			string sPlaceholders = "", sParam = "", sChar = "";
			int lIndex, lLen;
			bool bRead = false;

			asPlaceholders = new string[0];
			
			if (sText.bIsNullOrEmpty())
				return asPlaceholders;
			
			lLen = StringFunctions.Len(sText);

			// Characters are read one at a time with 1-based Mid; bRead is true between an opening
			// and a closing bracket.
			for (lIndex=1;lIndex<=lLen;lIndex++)
			{
				sChar = StringFunctions.Mid(sText, lIndex, 1);

				if (bRead)
				{
					if (sChar == "]")
					{
						// The duplicate check searches ";list;" for ";name;", so a name that is
						// only part of a longer one is not taken for a duplicate.
						if (sParam.bIsNotNullOrEmpty() && (StringFunctions.InStr(-1, ";" + sPlaceholders + ";", ";" + sParam + ";", true) == 0))
						{
							if (sPlaceholders.bIsNotNullOrEmpty())
								sPlaceholders += ";";
							sPlaceholders += sParam;
						}
						bRead = false;
					}
					else
						sParam += sChar;
				}
				else if (sChar == "[")
				{
					bRead = true;
					sParam = "";
				}
			}

			asPlaceholders = sPlaceholders.Split(';');

			return asPlaceholders;
		}

		/// <summary>
		/// Returns the payment condition's PrintText with amount, currency, due date, bank data and
		/// customer number filled in and made HTML-safe, or an empty string. Text is produced only
		/// when the order type's Fincancials value is −1, −3 or −4, its DirectPayment is not −1,
		/// and for DirectPayment 1 the default payment condition's collection type is not a
		/// direct-payment one.
		/// </summary>
		public static string gsGetPaymentPrintText(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPayment oPayment)
		{
			string sText;
			string sLanguage = oSalesOrder.oMember.get_sProp("Language");
			int lOrderType;
			string sSign;
			string sAmount;
			decimal cPaymentSum;
			decimal cOrderSumGross;
			decimal cOrderSumCashDiscountable;
			decimal cCashDiscountPercent;
			string sWkz;
			DateTime dtDate;

			lOrderType = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes",
				"OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if ((lOrderType != -1) && (lOrderType != -3) && (lOrderType != -4))
				return "";

			// Überweisung
			lOrderType = DataMethods.glGetDBValue(oClientInfo, "DirectPayment", "tdSalesOrderTypes",
				"OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lOrderType == -1)
				return "";

			// Nur bei bei Überweisung
			if (lOrderType == 1)
			{
				lOrderType = DataMethods.glGetDBValue(oClientInfo, "ct.DirectPayment", "tdPaymentConditions pc " +
					" INNER JOIN tdCollectionTypes ct ON ct.CollectionTypeID=pc.CollectionType",
					"pc.ConditionID=" + oSalesOrder.Payments.lDefaultPaymentCondition + " AND ct.DirectPayment=-1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (lOrderType == -1)
					return "";
			}

			sText = DataMethods.gsGetDBValue(oClientInfo, "PrintText", "tdPaymentConditions",
							"ConditionID=" + oPayment.oMember.get_lProp("PaymentCondition"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (sText.bIsNullOrEmpty())
				return "";

			sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, sLanguage);

			// The valuta date falls back to the order date when it is not a valid date.
			dtDate = oPayment.oMember.get_dtProp("ValutaDate");
			if (!DataTypeFunctions.gbDate(dtDate))
				dtDate = oSalesOrder.oMember.get_dtProp("OrderDate");

			sWkz = oSalesOrder.oMember.get_sProp("CurrUnit");
			sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies",
							"CurrUnit=" + (sWkz.gs2Sql()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			cOrderSumGross = oSalesOrder.oMember.get_cProp("OrderSumGross");
			cOrderSumCashDiscountable = oSalesOrder.oMember.get_cProp("OrderSumCashDiscountable");

			cCashDiscountPercent = oPayment.oMember.get_cProp("CashDiscountPercent1");
			// With a gross sum above 0 and a discount 1 rate, the discounted amount is due at
			// valuta plus CashDiscountDuration1; otherwise the full sum is due at valuta plus
			// PaymentTarget. Example: 1000 with 2% and everything discountable is due as 980.
			if (cOrderSumGross > decimal.Zero && cCashDiscountPercent != decimal.Zero)
			{
				cPaymentSum = oPayment.oMember.get_cProp("PaymentSum") * (decimal.One - ((cOrderSumCashDiscountable / cOrderSumGross) * cCashDiscountPercent / 100));
				
				dtDate = dtDate.AddDays(oPayment.oMember.get_lProp("CashDiscountDuration1"));
			}
			else
			{
				cPaymentSum = oPayment.oMember.get_cProp("PaymentSum");
				dtDate = dtDate.AddDays(oPayment.oMember.get_lProp("PaymentTarget"));
			}

			cPaymentSum = Currencies.gcCurrRoundCash(oClientInfo, cPaymentSum, sWkz);
			// The amount is cash-rounded for the currency and then formatted with two decimals.
			sAmount = DataTypeFunctions.gsFormatNumber(cPaymentSum, 2);
			
			// Each value replaces a German and an English placeholder, such as $Betrag$ and
			// $Amount$.
			sText = msReplace(oClientInfo, sText, sAmount, "$Betrag$", "$Amount$");
			sText = msReplace(oClientInfo, sText, sSign, "$Wkz$", "$Curr$");
			sText = msReplace(oClientInfo, sText, dtDate.ToShortDateString(), "$Datum$", "$Date$");

			string sBIC="", sIBAN="", sBank="", sSepaMandat="";
			Recordset rs;
			// Bank data comes from the payment's BankDataID; when no row is found, the bank
			// placeholders are replaced with empty strings.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "Bank,BankBIC,BankIBAN,SEPAMandat", "tdBankData", 
				"BankDataID=" + oPayment.oMember.get_lProp("BankDataID"), "", "");
			if (!rs.EOF)
			{
				sBIC = rs.get_Item("BankBIC").sValue;
				sIBAN = rs.get_Item("BankIBAN").sValue;
				sBank = rs.get_Item("Bank").sValue;
				sSepaMandat = rs.get_Item("SEPAMandat").sValue;
			}
			  
			sText = msReplace(oClientInfo, sText, sBank, "$Bank$");
			sText = msReplace(oClientInfo, sText, sBIC, "$BIC$");
			sText = msReplace(oClientInfo, sText, sIBAN, "$IBAN$");
			sText = msReplace(oClientInfo, sText, sSepaMandat, "$Mandat$");
			sText = msReplace(oClientInfo, sText, oSalesOrder.oMember.get_sProp("CustomerNumber"), "$Kundennummer$", "$CustomerNumber$");

			// zur HTML geeignet machen
			// die Felder müssen im HTML-Code stehen, deswegen den Inhalt umwandeln
			sText = sText.Replace("\"", "&quot;");
			// Quotes and apostrophes become HTML entities and line breaks <br>, because the text
			// is placed inside HTML markup.
			sText = sText.Replace("'", "&apos;");
			sText = sText.Replace("\r\n", "<br>");
			sText = sText.Replace(StringFunctions.Chr(10).ToString(), "<br>");

			return sText;
		}

		/// <summary>
		/// Replaces sPlaceholder1 and, when given, sPlaceHolder2 with the same value.
		/// </summary>
		private static string msReplace(ClientInfo oClientInfo, string sString, string sValue, string sPlaceholder1, string sPlaceHolder2="")
		{
			sString = StringFunctions.Replace(sString, sPlaceholder1, sValue, false);
			if (sPlaceHolder2.bIsNotNullOrEmpty())
				sString = StringFunctions.Replace(sString, sPlaceHolder2, sValue, false);
			return sString;
		}

		/// <summary>
		/// Mindestbestellmenge/Mindestverpackungseinheit vorhanden?
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lPosID"></param>
		/// <param name="cQuantity"></param>
		/// <param name="lOrderID"></param>
		/// <returns></returns>
		public static string gsGetMinQuantityText(ClientInfo oClientInfo, int lPosID, decimal cQuantity, int lOrderID)
		{
			// Checks the entered quantity against the minimum order quantity and the bundle size
			// and returns "OK;", "MQ;<minimum>" or "BQ;<next valid multiple>". A missing order or
			// position, or a position other than PosType 1, returns "OK;".
			SalesOrder oOrder;
			SalesOrderPos oPos = null;
			decimal cQtyMin;
			string sSalesUnit, sPosUnit;

			int lProdID;
			string sResult;
			sResult = "OK;";
			
			oOrder = new SalesOrder();

            if (!oOrder.gbLoad(oClientInfo, lOrderID))
				return sResult;

			foreach (SalesOrderPos oPosCheck in oOrder.Positions)
			{
				if (oPosCheck.oMember.get_lProp("OrderPosID") == lPosID)
				{
					oPos = oPosCheck;
					break;
				}
			}
			if (oPos == null)
				return sResult;
			
			// Nur bei echten Artikeln prüfen
			if (oPos.oMember.get_lProp("PosType") != 1)
				return sResult;

			lProdID = oPos.oMember.get_lProp("ProductID");

			// Mindestbestellmenge prüfen
			cQtyMin = DataMethods.gcGetDBValue(oClientInfo, "CustSalesMinQuantity", "tdProductCustomers",
										"ProductID=" + lProdID + " AND CustomerID=" + oOrder.oMember.get_lProp("CustomerID"), decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The customer-specific minimum comes first; 0 falls back to the product's
			// SalesMinQuantity, and 0 there means no minimum.
			if (cQtyMin == decimal.Zero)
				cQtyMin = DataMethods.gcGetDBValue(oClientInfo, "SalesMinQuantity", "tdProducts",
								"ProductID=" + lProdID, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (cQtyMin > decimal.Zero)
			{
				// Mengeneinheiten der Position und Verkaufsmengeneinheit des Artikels vergleichen
				sSalesUnit = DataMethods.gsGetDBValue(oClientInfo, "SalesUnit", "tdProducts",
					"ProductID=" + lProdID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

				// Minimum and bundle quantities are in the product's SalesUnit, so they are
				// converted into the position unit when the two differ.
				sPosUnit = oPos.oMember.get_sProp("Unit");

				// Wenn Mengeneinheiten nicht übereinstimmen, dann die Mindestbestellmenge in
				// die Mengeneinheit der Position umrechnen
				if (sSalesUnit != sPosUnit)
					ProductUnit.gbConvertUnitToUnit(oClientInfo, cQtyMin, sSalesUnit, lProdID, ref cQtyMin, "", sPosUnit);

				if (cQtyMin > cQuantity)
					return ("MQ;" + DataTypeFunctions.gsCStr(cQtyMin));
			}

			// Mindestverpackungseinheit prüfen
			cQtyMin = DataMethods.gcGetDBValue(oClientInfo, "SalesBundleQuantity", "tdProducts",
										"ProductID=" + lProdID, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if (cQtyMin > decimal.Zero)
			{
				decimal cCount, cMin=0;

				// Mengeneinheiten der Position und Verkaufsmengeneinheit des Artikels vergleichen
				sSalesUnit = DataMethods.gsGetDBValue(oClientInfo, "SalesUnit", "tdProducts",
					"ProductID=" + lProdID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

				sPosUnit = oPos.oMember.get_sProp("Unit");

				// Wenn Mengeneinheiten nicht übereinstimmen, dann die Mindestbestellmenge in
				// die Mengeneinheit der Position umrechnen
				if (sSalesUnit != sPosUnit)
					ProductUnit.gbConvertUnitToUnit(oClientInfo, cQtyMin, sSalesUnit, lProdID, ref cQtyMin, "", sPosUnit);

				// Mindestmenge wieviele mal in Bestllmenge?
				if (cQtyMin > decimal.Zero)
				{
					// The quantity is rounded up to the next bundle multiple: bundle 3 with
					// quantity 7 gives two bundles = 6, below 7, so 9 and "BQ;9"; quantity 6 gives
					// 6 and passes.
					cCount = DataTypeFunctions.glCInt(DataTypeFunctions.Fix(cQuantity / cQtyMin));
					cMin = cQtyMin * cCount;
					if (cMin < cQuantity)
						cMin += cQtyMin;
				}

				if (cMin > cQuantity)
					return ("BQ;" + DataTypeFunctions.gsCStr(cMin));
			}

			return sResult;

		}

		/// <summary>
		/// Reads the delivery date of the sales or purchase position; a missing order or position
		/// gives dtNull, which the caller then tests with gbDate.
		/// </summary>
		private static DateTime mdtGetDeliveryDate(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, bool bFromPurchase)
		{
			if (bFromPurchase)
			{
				PurchaseOrder oPurchaseOrder = new PurchaseOrder();
				PurchaseOrderPos oPos = oPurchaseOrder.gbLoad(oClientInfo, lOrderID) ? PurchaseOrderPosMethods.goGetPosition(oClientInfo, oPurchaseOrder, lOrderPosID) : null;
				if (oPos == null)
					return DataTypeFunctions.dtNull;
				return oPos.oMember.get_dtProp("DeliveryDate");
			}
			else
			{
				SalesOrderPos oPos = SalesOrderPosMethods.goGetPosition(oClientInfo, lOrderID, lOrderPosID);
				if (oPos == null)
					return DataTypeFunctions.dtNull;
				return oPos.oMember.get_dtProp("DeliveryDate");
			}
		}

		/// <summary>
		/// Earliest delivery date of a planning entry with negative quantity for the product;
		/// product 0 gives dtNull, and new DateTime() is passed as default when no entry exists.
		/// </summary>
		private static DateTime mdtGetNextEntrance(ClientInfo oClientInfo, int lProductID)
		{
			if (lProductID == 0)
			{
				return DataTypeFunctions.dtNull;
			}
			return DataMethods.gdtGetDBValue(oClientInfo, "MIN(DeliveryDate)", "tdProductPlanning", "ProductID=" + lProductID + " AND Quantity<0", new DateTime());
		}

        /// <summary>
        /// Returns the translated tax hint for net or gross prices from OrderTaxInfoTextNet or
        /// OrderTaxInfoTextGross, falling back to built-in German defaults.
        /// </summary>
        public static string gsGetTaxInfoText(ClientInfo oClientInfo, bool bNet, string sLanguage)
		{
			string sText;
			if (bNet)
			{
				sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderTaxInfoTextNet");
				if (sText.bIsNullOrEmpty())
					sText = "zzgl. MwSt";
			}
			else
			{
				sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderTaxInfoTextGross");
				if (sText.bIsNullOrEmpty())
					sText = "incl. MwSt";
			}
			sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, sLanguage);
			return sText;
		}

		/// <summary>
		/// Rates a position's margin: −1 when the margin percentage is below
		/// SalesRevenueWarningPercent1, 1 when above SalesRevenueWarningPercent2, else 0. Two
		/// before events let a handler set Return and Result to decide instead, the first before
		/// any check and the second after them.
		/// </summary>
		public static int glPosRevenueWarning(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos)
		{
			decimal cTurnover, cCost;
			string sValue;

			cTurnover = decimal.Zero;
			cCost = decimal.Zero;

			DynamicObject oDyn = new DynamicObject();
			oDyn.set_Prop("Order", oSalesOrder);
			oDyn.set_Prop("Pos", oSalesPos);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspSalesTools_SalesOrderInfo", "PosRevenueWarning",
				"", oDyn);
			if (oDyn.get_bProp("Return"))
				return oDyn.get_lProp("Result");

			// No rating for disabled warnings, positions without product or with base quantity 0
			// or less, order types without CheckCreditLimit, or order types with negative
			// RevenueStat.
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRevenueWarning"))
				return 0;

			if (oSalesPos.oMember.get_lProp("ProductID") == 0)
				return 0;

			if (oSalesPos.oMember.get_cProp("BaseQuantity") <= 0)
				return 0;

			int lOrderType;
			lOrderType = oSalesOrder.oMember.get_lProp("OrderType");
			if (!DataMethods.gbGetDBValue(oClientInfo, "CheckCreditLimit", "tdSalesOrderTypes", 
				"OrderType=" + lOrderType, false, PublicEnums.wfEnumDataSources.wfDataSourceData))
				return 0;
			
			if (DataMethods.glGetDBValue(oClientInfo, "RevenueStat", "tdSalesOrderTypes",
				"OrderType=" + lOrderType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) < 0)
				return 0;

			oDyn = new DynamicObject();
			oDyn.set_Prop("Order", oSalesOrder);
			oDyn.set_Prop("Pos", oSalesPos);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspSalesTools_SalesOrderInfo", "PosRevenueWarning2",
				"", oDyn);
			if (oDyn.get_bProp("Return"))
				return oDyn.get_lProp("Result");

			// Margin = InternalRevenue / |InternalTurnover| × 100, so revenue 30 on turnover 120
			// gives 25. Zero turnover with zero revenue returns 0; with non-zero revenue the
			// margin becomes −999, which any Percent1 threshold above −999 reports as too low.
			cTurnover = DataTypeFunctions.Abs(oSalesPos.oMember.get_cProp("InternalTurnover"));
			// Bei Materialfertigung den Umsatz und damit den Roherlös abfangen
			if (cTurnover == decimal.Zero)
			{
				if (oSalesPos.oMember.get_cProp("InternalRevenue") == decimal.Zero)
					return 0;
				else
					cCost = -999;
			}
			else
				cCost = (( oSalesPos.oMember.get_cProp("InternalRevenue") / (cTurnover)) * 100);

            // An empty threshold property skips that bound; the lower bound is checked first.
            sValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesRevenueWarningPercent1");
			if (sValue.bIsNotNullOrEmpty())
			{
				if (cCost < DataTypeFunctions.gcCCur((sValue)))
					return -1;
			}

			sValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesRevenueWarningPercent2");
			if (sValue.bIsNotNullOrEmpty())
			{
				if (cCost > DataTypeFunctions.gcCCur((sValue)))
					return 1;
			}
			return 0;
		}

		/// <summary>
		/// Returns an img tag with the high-priority icon and a translated title for a margin that
		/// is too high or too low, or an empty string when glPosRevenueWarning gives 0.
		/// </summary>
		public static string gsGetPosRevenueWarningImage(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos)
		{
			int lWarning;
			string sImg;
			string sTitle;
			lWarning = glPosRevenueWarning(oClientInfo, oSalesOrder, oSalesPos);

			if (lWarning == 0)
				return "";

			if (lWarning == 1)
				sTitle = "Roherlös zu hoch";
			else
				sTitle = "Roherlös zu gering";

			sImg = "<img src='" + oClientInfo.sWebPageRoot + "/images/listview/image_Prio_high.gif' ";
			sImg = sImg + " title='" + Dictionary.gsTranslate(oClientInfo, sTitle) + "' ";
			sImg +=  ">";
			return sImg;
		}

        /// <summary>
        /// Ermittelt den Skonto-Drucktext einer Zahlung aus den Zahlungsbedingungen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        /// <param name="oPayment"></param>
        /// <returns></returns>
        private static string msGetCustomPaymentDiscountText(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPayment oPayment)
		{
			// Looks up CashDiscountPrintText for the payment's condition, the order language and
			// the order type, retries with SalesOrderType 0 when none is found, and fills its
			// placeholders; with neither text it returns an empty string.
			string sText;
			QueryParams oPara = new QueryParams();
			oPara.AddParam("ConditionID", oPayment.oMember.get_lProp("PaymentCondition"));
			oPara.AddParam("LanguageID", oSalesOrder.oMember.get_sProp("Language"));
			oPara.AddParam("SalesOrderType", oSalesOrder.oMember.get_lProp("OrderType"));

			string sWhere;
			sWhere = "ConditionID=@ConditionID AND LanguageID=@LanguageID AND SalesOrderType=@SalesOrderType";
			sText = DataMethods.gsGetDBValuePQ(oClientInfo, "CashDiscountPrintText", "tdPaymentConditionPrintTexts",
					sWhere, oPara, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (sText.bIsNullOrEmpty())
			{
				oPara.AddParam("SalesOrderType", 0);
				sText = DataMethods.gsGetDBValuePQ(oClientInfo, "CashDiscountPrintText", "tdPaymentConditionPrintTexts",
						sWhere,oPara, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			if (sText.bIsNullOrEmpty())
				return "";
			DateTime dtDate = oPayment.oMember.get_dtProp("ValutaDate");

			string sCurr = oSalesOrder.oMember.get_sProp("CurrUnit");
			string sSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies",
								"CurrUnit=" + (sCurr.gs2Sql()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			decimal cOrderSum, cOrderSumCash;
			cOrderSum = oSalesOrder.oMember.get_cProp("OrderSumGross");
			cOrderSumCash = oSalesOrder.oMember.get_cProp("OrderSumCashDiscountable");
			// Placeholders cover the order sums and currency, the payment sum, and for each
			// discount its rate, duration, due date and discounted amount, plus the payment target
			// in days and as a date; dates count from the valuta date.
			sText = StringFunctions.Replace(sText, "$OrderSumGross$", Currencies.gsCurrFormat(oClientInfo, cOrderSum, sCurr), true);
			sText = StringFunctions.Replace(sText, "$OrderSumCashDiscountable$", Currencies.gsCurrFormat(oClientInfo, cOrderSumCash, sCurr), true);
			sText = StringFunctions.Replace(sText, "$CurrUnit$", sCurr, true);
			sText = StringFunctions.Replace(sText, "$CurrSign$", sSign, true);
			sText = StringFunctions.Replace(sText, "$Betrag$", Currencies.gsCurrFormat(oClientInfo, oPayment.oMember.get_cProp("PaymentSum"), sCurr), true);
			sText = StringFunctions.Replace(sText, "$Wkz$", sSign, true);

			decimal cAmount, cDiscountPerc;
			cDiscountPerc = oPayment.oMember.get_cProp("CashDiscountPercent1");

			if (cOrderSum == decimal.Zero)
				cAmount = decimal.Zero;
			else
			{
				// Discounted amounts use the same formula as gsGetPaymentText, so 1000 with half
				// the order discountable at 2% gives 990; a zero gross sum gives 0.
				cAmount = oPayment.oMember.get_cProp("PaymentSum") * (decimal.One - ((cOrderSumCash / cOrderSum) * cDiscountPerc / 100));
				cAmount = Currencies.gcCurrRoundCash(oClientInfo, cAmount, sCurr);
			}

			sText = StringFunctions.Replace(sText, "$CashDiscountPercent1$", DataTypeFunctions.gsCStr(cDiscountPerc), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountDuration1$", oPayment.oMember.get_lProp("CashDiscountDuration1"), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountDate1$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("CashDiscountDuration1"), dtDate).ToShortDateString(), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountSum1$", Currencies.gsCurrFormat(oClientInfo, cAmount, sCurr), true);

			cDiscountPerc = oPayment.oMember.get_cProp("CashDiscountPercent2");

			if (cOrderSum == decimal.Zero)
				cAmount = decimal.Zero;
			else
			{
				cAmount = oPayment.oMember.get_cProp("PaymentSum") * (decimal.One - ((cOrderSumCash / cOrderSum) * cDiscountPerc / 100));
				cAmount = Currencies.gcCurrRoundCash(oClientInfo, cAmount, sCurr);
			}

			sText = StringFunctions.Replace(sText, "$CashDiscountPercent2$", DataTypeFunctions.gsCStr(cDiscountPerc), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountDuration2$", oPayment.oMember.get_lProp("CashDiscountDuration2"), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountDate2$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("CashDiscountDuration2"), dtDate).ToShortDateString(), true);
			sText = StringFunctions.Replace(sText, "$CashDiscountSum2$", Currencies.gsCurrFormat(oClientInfo, cAmount, sCurr), true);

			sText = StringFunctions.Replace(sText, "$PaymentTarget$", oPayment.oMember.get_lProp("PaymentTarget"), true);
			sText = StringFunctions.Replace(sText, "$PaymentTargetDate$", DataTypeFunctions.DateAdd("d", oPayment.oMember.get_lProp("PaymentTarget"), dtDate).ToShortDateString(), true);

			return sText;
		}
	}
}
