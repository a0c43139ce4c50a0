/*
 * Builds the JSON model that a point-of-sale front end shows for a sales order, and provides the
 * helpers around it: creating or loading the order, saving it, starting a server print,
 * classifying payment conditions and deciding whether the order may still be edited. gsLoadOrder
 * reads the header, positions, combinations, variants and payments of a SalesOrder. It adds flags
 * derived from database lookups and point-of-sale settings, then serializes the result together
 * with an optional alert. The read-only check combines the order state, completed terminal
 * payments and a per-client in-process value, which glGetSalesOrder clears when it creates a new
 * order. Before- and after-events are raised at fixed points so extensions can read or change the
 * dictionaries, the order and some chosen values before they are used.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.AspSalesTools;
using dorrador.FrontendApp.Print;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using SalesOrderInfo = dorrador.FrontendApp.AspSalesTools.SalesOrderInfo;

namespace dorrador.BusinessTasks.Sales.POS
{
    /// <summary>
    /// Collection of static helpers with no fields. Every method takes the ClientInfo that carries
    /// the session context, and the current point of sale is looked up through POSTools wherever it
    /// is needed rather than stored.
    /// </summary>
    public class OrderTools
    {
        #region Sales Order

        /// <summary>
        /// Returns a JSON string of the form {Order: {...}, Alert: ...}, where Alert is present
        /// only when oAlert is not null. Positions, payments and quantity totals are built in
        /// separate passes over the order. Flags such as DisableOrderCompletion accumulate across
        /// the customer-limit and payment checks and are written near the end.
        /// </summary>
        public static string gsLoadOrder(ClientInfo oClientInfo, SalesOrder oOrder, Alert oAlert = null)
        {
            // JSON Objekt "Order"
            Dictionary<string, object> lstOrder = new Dictionary<string, object>();
            // Header fields are copied as read from the order. Amounts are formatted as
            // two-decimal strings, while IDs and type codes stay numeric.
            lstOrder.Add("OrderID", oOrder.lOrderID);
            lstOrder.Add("OrderNumber", oOrder.oMember.get_sProp("OrderNumber"));
            lstOrder.Add("OrderDate", oOrder.oMember.get_dtProp("OrderDate"));
            lstOrder.Add("CustomerID", oOrder.oMember.get_lProp("CustomerID"));
            lstOrder.Add("CustomerNumber", oOrder.oMember.get_sProp("CustomerNumber"));
            lstOrder.Add("Name1", oOrder.oMember.get_sProp("Name1"));
            lstOrder.Add("Name2", oOrder.oMember.get_sProp("Name2"));
            lstOrder.Add("CurrUnit", oOrder.oMember.get_sProp("CurrUnit"));
            lstOrder.Add("OrderSum", DataTypeFunctions.gsFormatNumber(oOrder.oMember.get_cProp("OrderSum"), 2));
            lstOrder.Add("OrderSumGross", DataTypeFunctions.gsFormatNumber(oOrder.oMember.get_cProp("OrderSumGross"), 2));
            lstOrder.Add("OrderType", oOrder.oMember.get_lProp("OrderType"));
            lstOrder.Add("ReferenceOrderID", oOrder.oMember.get_lProp("ReferenceOrderID"));

            // Before-Event
            DynamicObject oBESalesPosOrderTools_gsLoadOrderParams = new DynamicObject();
            oBESalesPosOrderTools_gsLoadOrderParams.set_Prop("lstOrder", lstOrder);
            oBESalesPosOrderTools_gsLoadOrderParams.set_Prop("Order", oOrder);
            // Handlers see only the header fields added so far plus the order object, and can
            // change lstOrder in place before the derived flags below are computed.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPosOrderTools", "gsLoadOrder", "", oBESalesPosOrderTools_gsLoadOrderParams);

            // The cancel status is needed again in the payment loop, where it limits terminal
            // transmission for payment router versions below 2.
            bool bIsCancelOrder = gbIsCancelOrder(oClientInfo, oOrder);
            lstOrder.Add("IsCancelOrder", bIsCancelOrder);

            bool bIsFinalSaved = false;
            // Any non-zero OrderState counts as final saved; gbIsSalesOrderReadOnly opens with the
            // same test.
            if (oOrder.oMember.get_lProp("OrderState", 0) != 0) bIsFinalSaved = true;
            lstOrder.Add("IsFinalSaved", bIsFinalSaved);

            SalesOrderReadOnlyErrorType oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.None;
            // The ref overload fills in the reason, so the front end receives both the boolean and
            // the enum value. The reason stays None when the order is editable, unless an
            // after-event handler changes it.
            lstOrder.Add("IsReadOnly", gbIsSalesOrderReadOnly(oClientInfo, oOrder, ref oSalesOrderReadOnlyErrorType));
            lstOrder.Add("ReadOnlyErrorType", oSalesOrderReadOnlyErrorType);

            #region Check Customer-Limit
            // Starts false and can be set by the walk-in customer limit, by a missing tendered
            // cash amount, or by a payment condition without an impersonal account. Nothing in
            // this method sets it back to false.
            bool bDisableOrderCompletion = false;
            string sDisableOrderCompletionMsg = string.Empty;
            // Standardkunde betroffen?
            if (oOrder.oMember.get_lProp("CustomerID", 0) == POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.DefaultCustomerID))
            {
                // The limit is stored per point of sale. When the lookup yields 0, the whole limit
                // check is skipped.
                decimal cDefMaxAmount = DataMethods.gcGetDBValue(oClientInfo, "DefaultCustomerMaxAmount",
                    "tdPOSPointOfSales", "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo), 0M);
                // Höchstbetrag mit Standardkunden?
                if (cDefMaxAmount > 0M)
                {
                    // Example: limit 100 and an order gross of 120 in the internal currency, so
                    // 120 > 100 disables completion. In a foreign currency, the gross sum is first
                    // converted using the order's booking date and stored rate before the
                    // comparison.
                    decimal cAmount = oOrder.oMember.get_cProp("OrderSumGross");
                    string sInternalCurrUnit = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalCurrUnit");
                    // Betrag zu Basiswährung umrechnen falls Beleg eine andere Währung hat
                    if (sInternalCurrUnit != oOrder.oMember.get_sProp("CurrUnit"))
                        cAmount = Currencies.gcCurrConvert(oClientInfo, cAmount, oOrder.oMember.get_dtProp("BookingDate"),
                            oOrder.oMember.get_sProp("CurrUnit"),
                            oOrder.oMember.get_dProp("CurrRate"), sInternalCurrUnit);
                    // Höchstbetrag überschritten?
                    if (cAmount > cDefMaxAmount)
                    {
                        bDisableOrderCompletion = true;
                        // This is the only place that sets the message. The other reasons for
                        // disabling completion leave it unchanged, and it is translated just
                        // before output.
                        sDisableOrderCompletionMsg = "Der Höchstbetrag für Laufkunden wurde überschritten. Der Verkauf muss über einen erfassten Kunden abgeschlossen werden.";
                    }
                }
            }
            #endregion

            #region Tax/Charges

            string sLang = oOrder.oMember.get_sProp("Language");
            string sTaxText = String.Empty;
            // Net-price orders get the net variant of the tax info text, and all other price types
            // get the gross variant, in the order's language.
            if (oOrder.oMember.get_lProp("PriceType", 0) == (int)SalesPriceType.priceNetto)
                sTaxText = SalesOrderInfo.gsGetTaxInfoText(oClientInfo, true, sLang);
            else
                sTaxText = SalesOrderInfo.gsGetTaxInfoText(oClientInfo, false, sLang);
            lstOrder.Add("TaxText", sTaxText);
            lstOrder.Add("TaxSum", DataTypeFunctions.gsFormatNumber(oOrder.oMember.get_cProp("TaxSum"), 2));

            #endregion

            #region Customer Display

            lstOrder.Add("POS_CustomerDisplay_Line1", oOrder.oMember.get_sProp("POS_CustomerDisplay_Line1"));
            lstOrder.Add("POS_CustomerDisplay_Line2", oOrder.oMember.get_sProp("POS_CustomerDisplay_Line2"));

            #endregion

            #region Positions

            // When this general property is set, normally placed positions are inserted at the
            // front, so the list shows them in reverse of the order's collection.
            bool bReversePositionOrder = GeneralProperties.gbGetGeneralProperty(oClientInfo, "POS_ReversePositionOrder", false);
            // JSON Objekt "Positions"
            List<Dictionary<string, object>> lstPositions = new List<Dictionary<string, object>>();
            // Sums quantities per unit string over all non-deleted positions, independent of the
            // display order chosen below.
            Dictionary<string, decimal> oQuantityTotals = new Dictionary<string, decimal>();
            foreach (SalesOrderPos oPos in oOrder.Positions)
            {
                // Deleted positions stay in the order's collection but are left out of both the
                // JSON and the totals.
                if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                {
                    Dictionary<string, object> lstOrderPos = new Dictionary<string, object>();
                    lstOrderPos.Add("OrderPosID", oPos.oMember.get_lProp("OrderPosID"));
                    lstOrderPos.Add("PosType", oPos.oMember.get_lProp("PosType"));
                    lstOrderPos.Add("PosNumber", oPos.oMember.get_lProp("PosNumber"));
                    lstOrderPos.Add("ProductID", oPos.oMember.get_sProp("ProductID"));
                    lstOrderPos.Add("ProductNumber", oPos.oMember.get_sProp("ProductNumber"));
                    lstOrderPos.Add("Name1", oPos.oMember.get_sProp("Name1"));
                    lstOrderPos.Add("Name2", oPos.oMember.get_sProp("Name2"));
                    // One database lookup per position reads the product's matchcode by ProductID.
                    lstOrderPos.Add("Matchcode", DataMethods.gsGetDBValue(oClientInfo, "Matchcode",
                        "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID")));
                    // Quantity is passed as the decimal's default string form, unlike prices,
                    // which are formatted to two decimals.
                    lstOrderPos.Add("Quantity", oPos.oMember.get_cProp("Quantity").ToString());
                    lstOrderPos.Add("Unit", oPos.oMember.get_sProp("Unit").ToString());
                    lstOrderPos.Add("Discount", DataTypeFunctions.gsFormatNumber(oPos.oMember.get_cProp("Discount"), 2));
                    lstOrderPos.Add("Price", DataTypeFunctions.gsFormatNumber(oPos.oMember.get_cProp("Price"), 2));
                    // PriceS is sent as the sum of the PriceS and DiscountS properties, formatted
                    // to two decimals.
                    lstOrderPos.Add("PriceS", DataTypeFunctions.gsFormatNumber(oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS"), 2));
                    lstOrderPos.Add("CouponNumberID", oPos.oMember.get_lProp("CouponNumberID"));
                    lstOrderPos.Add("PosIndex", oPos.oMember.get_lProp("PosIndex"));

                    #region Combinations

                    // Set serial number description
                    Dictionary<int, string> dicSerialNumbersOfCombination = new Dictionary<int, string>();
                    // Combination variants get their description and serial texts written onto
                    // their own oMember. The combinations collection is then placed in the JSON as
                    // is, so these added properties travel with it. One serial-text dictionary per
                    // position is keyed by serial number group (IdentGroup).
                    foreach (SalesOrderPosComb oSalesOrderPosComb in oPos.Combinations)
                    {
                        foreach (SalesOrderPosCombVar salesOrderPosCombVar in oSalesOrderPosComb.Variants)
                        {
                            // Add variant columns
                            salesOrderPosCombVar.oMember.set_Prop("VariantDesc", DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                                                                                             "VariantID=" + salesOrderPosCombVar.oMember.get_lProp("VariantID")));
                            // Set serial number description
                            foreach (int iiSerialNumber in salesOrderPosCombVar.SerialNumbers)
                            {
                                // Each text is the translated label plus the serial number looked
                                // up by the combination's ProductID and the group value.
                                // Dictionary.Add throws if the same group occurs twice within one
                                // position.
                                dicSerialNumbersOfCombination.Add(iiSerialNumber,
                                    Dictionary.gsTranslate(oClientInfo, "Seriennummer") + ": " +
                                    DataMethods.gsGetDBValue(oClientInfo, "SerialNumber", "tdSerialNumbers", "ProductID=" +
                                                                          oSalesOrderPosComb.oMember.get_lProp("ProductID") + " AND IdentGroup=" + iiSerialNumber));
                                // The same dictionary instance is assigned to every variant that
                                // has serial numbers, so after the loops each such variant
                                // references all entries gathered for the position.
                                salesOrderPosCombVar.oMember.set_Prop("SerialNumbersDesc", dicSerialNumbersOfCombination);
                            }
                        }
                    }

                    // The combinations are added after their variants were enriched, so the
                    // serialized objects carry VariantDesc and SerialNumbersDesc.
                    lstOrderPos.Add("Combinations", oPos.Combinations);

                    #endregion

                    // The variant text is built by SalesOrderInfo from the order and the position,
                    // with its last argument set to true.
                    lstOrderPos.Add("VariantText", SalesOrderInfo.gsGetVariantsText(oClientInfo, oOrder, oPos, true));
                    lstOrderPos.Add("HasSerialNumbers", oPos.oMember.get_bProp("HasSerialNumbers", false));
                    lstOrderPos.Add("HasVariants", oPos.oMember.get_bProp("HasVariants", false));
                    lstOrderPos.Add("POSIsCoupon", oPos.oMember.get_bProp("POSIsCoupon", false));

                    #region Coupon
                    // Gutschein

                    int lCoupons = DataMethods.glGetDBCount(oClientInfo, "tdCoupons", "InActive=0 AND ProductID=" + oPos.oMember.get_lProp("ProductID"));
                    // Only active coupons for the position's product count. When at least one
                    // exists, the CouponValueFromSalesPos flag of the coupon returned by the value
                    // lookup is used; otherwise the flag is false.
                    if (lCoupons > 0)
                    {
                        int lCouponID = DataMethods.glGetDBValue(oClientInfo, "CouponID", "tdCoupons",
                            "InActive=0 AND ProductID=" + oPos.oMember.get_lProp("ProductID"), 0);
                        lstOrderPos.Add("CouponValueFromSalesPos", DataMethods.gbGetDBValue(oClientInfo, "CouponValueFromSalesPos",
                            "tdCoupons", "CouponID=" + lCouponID, false));
                    }
                    else
                    {
                        lstOrderPos.Add("CouponValueFromSalesPos", false);
                    }
                    #endregion

                    // Set serial number description
                    Dictionary<int, string> dicSerialNumbersOfVariant = new Dictionary<int, string>();

                    // Plain position variants follow the same pattern as combination variants. The
                    // serial number lookup also filters by VariantID, and a separate dictionary is
                    // shared across this position's variants.
                    foreach (SalesOrderPosVar oPosVariant in oPos.Variants)
                    {
                        oPosVariant.oMember.set_Prop("VariantDesc", DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants",
                                                                                                          "VariantID=" + oPosVariant.oMember.get_lProp("VariantID")));
                        foreach (int iiSerialNumber in oPosVariant.SerialNumbers)
                        {
                            // A group value repeated across this position's variants makes Add
                            // throw, as it does for combinations.
                            dicSerialNumbersOfVariant.Add(iiSerialNumber,
                                Dictionary.gsTranslate(oClientInfo, "Seriennummer") + ": " +
                                DataMethods.gsGetDBValue(oClientInfo, "SerialNumber", "tdSerialNumbers", "ProductID=" +
                                                                      oPos.oMember.get_lProp("ProductID") + " AND IdentGroup=" + iiSerialNumber + " AND VariantID=" + oPosVariant.oMember.get_lProp("VariantID")));
                            oPosVariant.oMember.set_Prop("SerialNumbersDesc", dicSerialNumbersOfVariant);
                        }
                    }
                    lstOrderPos.Add("Variants", oPos.Variants);
                    lstOrderPos.Add("PositionFlags", oPos.oMember.get_lProp("PositionFlags", 0));

                    // Summenaufstellung
                    if (!oQuantityTotals.ContainsKey(oPos.oMember.get_sProp("Unit"))) 
                        oQuantityTotals.Add(oPos.oMember.get_sProp("Unit"), 0);

                    // Example: positions of 2 and 3 in unit Stk and 1.5 in kg give totals of Stk 5
                    // and kg 1.5.
                    oQuantityTotals[oPos.oMember.get_sProp("Unit")] += oPos.oMember.get_cProp("Quantity");

                    # region Newestitemstyle
                    // The style key is added only when the property is true; otherwise it is
                    // absent rather than false.
                    if (oPos.oMember.get_bProp("NewestItemStyle", false))
                    {
                        lstOrderPos.Add("NewestItemStyle", true);
                    }
                    #endregion

                    DynamicObject oBESalesPosOrderTools_gsLoadOrderAddPos = new DynamicObject();
                    oBESalesPosOrderTools_gsLoadOrderAddPos.set_Prop("Dic", lstOrderPos);
                    oBESalesPosOrderTools_gsLoadOrderAddPos.set_Prop("Order", oOrder);
                    oBESalesPosOrderTools_gsLoadOrderAddPos.set_Prop("Pos", oPos);
                    // Raised once per position, after the position dictionary is complete except
                    // for a NewestItemStyle that may be copied from a reference position below.
                    // Handlers can add keys to Dic.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPosOrderTools", "gsLoadOrderAddPos", "", oBESalesPosOrderTools_gsLoadOrderAddPos);

                    # region Neueste Artikel oberhalb oder im Referenzartikel anzeigen
                    // Insert index 0 means the top of the list; only cloned positions change it.
                    bool bInsertItemToTop = false;
                    int iPosIndexClonedItem = 0;
                    if (oPos.oMember.get_bProp("NewestItemOrder", false))
                    {
                        bInsertItemToTop = true;
                    }
                    // This is an equality test, so only a PositionFlags value of exactly 16 is
                    // handled as a clone; combined flag values do not match.
                    if (oPos.oMember.get_lProp("PositionFlags", 0) == 16)   // Position was cloned
                    {
                        int iCounter = 1;
                        // iCounter is one ahead of the zero-based list index, so the clone lands
                        // directly after its reference. Example: a reference at index 2 gives
                        // iCounter 3, and the clone is inserted at index 3. If several entries
                        // match, the last match wins; with no match, the index stays 0.
                        foreach (Dictionary<string, object> dicPosition in lstPositions)
                        {
                            if ((int)dicPosition["OrderPosID"] == oPos.oMember.get_lProp("LinkedRefPosID", 0))
                            {
                                iPosIndexClonedItem = iCounter;
                                bInsertItemToTop = true;
                                // A clone inherits the highlighted style of its reference
                                // position.
                                if (dicPosition.ContainsKey("NewestItemStyle") && (bool)dicPosition["NewestItemStyle"])
                                {
                                    lstOrderPos.Add("NewestItemStyle", true);
                                }
                            }
                            iCounter++;
                        }                        
                    }

                    // Cloned and newest-first positions bypass the reverse-order setting. A
                    // reference is only found if it was processed earlier in this loop, because
                    // the search runs over lstPositions as built so far.
                    if (bInsertItemToTop)
                    {                        
                        lstPositions.Insert(iPosIndexClonedItem, lstOrderPos);
                    }
                    else
                    {
                        if (bReversePositionOrder) lstPositions.Insert(0, lstOrderPos);
                        else lstPositions.Add(lstOrderPos);
                    } 
                    #endregion
                }
            }
            lstOrder.Add("Positions", lstPositions);

            // Converts the per-unit totals into a list of {Unit, Quantity} objects. Quantities
            // stay decimals here rather than formatted strings.
            List<Dictionary<string, object>> lstQuantityTotals = new List<Dictionary<string, object>>();
            foreach (KeyValuePair<string, decimal> kvp in oQuantityTotals)
            {
                Dictionary<string, object> lstQuantityTotalsPos = new Dictionary<string, object>();
                lstQuantityTotalsPos.Add("Unit", kvp.Key);
                lstQuantityTotalsPos.Add("Quantity", kvp.Value);
                lstQuantityTotals.Add(lstQuantityTotalsPos);
            }
            lstOrder.Add("QuantityTotals", lstQuantityTotals);
            #endregion

            #region Payments

            // A 1-based running index, used as the PaymentID for payments that have none yet.
            // Example: an unsaved second payment gets PaymentID 2.
            int lPosition = 1;
            int iOpenPOSTerminalTransmissionPayments = 0;
            bool bHasCompletedPOSTerminalTransmissionPayment = false;

            // A terminal counts as active when the current point of sale has CardPaymentSystem=1
            // and a non-empty payment router URL. This check is evaluated once for all payments.
            bool bIsPOSTerminalActivated = DataMethods.gbDBExists(oClientInfo, "PointOfSaleID",
            "tdPOSPointOfSales", "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo) +
                                      " AND CardPaymentSystem=1 AND LEN(URLPaymentRouter)>0");

            // When set, a cash payment with a non-zero sum needs a tendered amount before the sale
            // can be completed.
            bool bPOSPaymentGivenRequired = DataMethods.gbGetDBValue(oClientInfo,
                    "POSPaymentGivenRequired", "tdPOSPointOfSales",
                    "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo), false);

            // JSON Objekt "Payments"
            List<Dictionary<string, object>> lstPayments = new List<Dictionary<string, object>>();
            // Declared outside the loop and never reset inside it. Once one cash payment lacks a
            // tendered amount, that payment and all later ones report POSPaymentGivenMissing as
            // true.
            bool bPOSPaymentGivenMissing = false;
            foreach (SalesOrderPayment oPayment in oOrder.Payments)
            {
                Dictionary<string, object> lstOrderPayment = new Dictionary<string, object>();

                int lPaymentID = oPayment.oMember.get_lProp("PaymentID");
                if (lPaymentID == 0)
                    lPaymentID = lPosition;

                lstOrderPayment.Add("PaymentID", lPaymentID);

                lstOrderPayment.Add("PaymentCondition", oPayment.oMember.get_lProp("PaymentCondition"));
                // The condition description is read from the payment conditions table and
                // translated into the user's language.
                string sCond = DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", "tdPaymentConditions", "ConditionID=" + oPayment.oMember.get_lProp("PaymentCondition"));
                lstOrderPayment.Add("PaymentConditionDesc", Dictionary.gsTranslateUserLanguage(oClientInfo, sCond));

                lstOrderPayment.Add("PaymentSum", DataTypeFunctions.gsFormatNumber(oPayment.oMember.get_cProp("PaymentSum"), 2));
                lstOrderPayment.Add("POSPaymentGiven", DataTypeFunctions.gsFormatNumber(oPayment.oMember.get_cProp("POSPaymentGiven"), 2));
                lstOrderPayment.Add("IsDefault", oPayment.oMember.get_bProp("IsDefault", false));

                // Wechselgeld
                decimal cBackMoney = oPayment.oMember.get_cProp("POSPaymentGiven") - oPayment.oMember.get_cProp("PaymentSum");
                // Change is the tendered amount minus the payment sum, shown only when a tendered
                // amount exists. Example: 50.00 given on 42.30 yields 7.70, and 0 given yields an
                // empty string. A tendered amount below the sum yields a negative value.
                if (oPayment.oMember.get_cProp("POSPaymentGiven") != 0)
                {
                    lstOrderPayment.Add("POSBackMoney", DataTypeFunctions.gsFormatNumber(cBackMoney, 2));
                }
                else
                {
                    lstOrderPayment.Add("POSBackMoney", "");
                }

                #region Prüfe Bar-Zahlung

                // The order currency is passed, so the check compares against the cash condition
                // of this point of sale's impersonal account for that currency.
                if (gbIsCashPaymentCondition(oClientInfo, oPayment.oMember.get_lProp("PaymentCondition"), oOrder.oMember.get_sProp("CurrUnit")))
                {
                    lstOrderPayment.Add("IsCashPayment", true);

                    // Completion is blocked only when all four conditions hold: the setting is on,
                    // nothing was tendered, the order's positions collection is not empty, and the
                    // payment sum is non-zero.
                    if (bPOSPaymentGivenRequired && oPayment.oMember.get_cProp("POSPaymentGiven") == 0 && oOrder.Positions.lCount() > 0 && oPayment.oMember.get_cProp("PaymentSum") != 0)
                    // unbar kassierter Betrag
                    {
                        bPOSPaymentGivenMissing = true;
                        bDisableOrderCompletion = true;
                    }
                }

                #endregion

                #region Position does not have payment condition
                // Position hat Zahlungsbed ohne Kasse
                lstOrderPayment.Add("POSPaymentGivenMissing", bPOSPaymentGivenMissing);

                // Non-zero payments need an impersonal account mapping for their condition, either
                // for this point of sale or globally (PointOfSaleID 0). Without one, completion is
                // disabled; zero payments skip this check.
                if (oPayment.oMember.get_cProp("PaymentSum") != 0)
                {
                    if (DataMethods.glGetDBCount(oClientInfo, "tdPOSPaymentConditionImpersonalAccounts",
                            "(PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo) +
                            " OR PointOfSaleID=0)  AND ConditionID=" +
                            oPayment.oMember.get_lProp("PaymentCondition")) == 0)
                    {
                        bDisableOrderCompletion = true;
                    }
                }

                #endregion

                #region POSTerminalTransmission

                // The point-of-sale ID and router version are read from the database again for
                // every payment.
                int iCurrentPointOfSaleID = POSTools.glGetCurrentPointOfSaleID(oClientInfo);

                int iPaymentRouterVersion = DataMethods.glGetDBValue(oClientInfo, "PaymentRouterVersion",
                    "tdPOSPointOfSales", "PointOfSaleID=" + iCurrentPointOfSaleID, 0);

                // With router version 2 or higher, terminal payments are counted for every order
                // type; below 2, cancel orders are left out. Example: version 1 with a cancel
                // order sets neither the POSTerminalTransmission key nor the counters.
                if (bIsPOSTerminalActivated &&
                    (iPaymentRouterVersion >= 2 || (iPaymentRouterVersion < 2 && !bIsCancelOrder)))
                {
                    // Terminal payments are split into completed and open. The open count and the
                    // completed flag are written at order level after the loop.
                    if (gbIsPOSTerminalTransmissionPaymentCondition(oClientInfo, oPayment.oMember.get_lProp("PaymentCondition")))
                    {
                        lstOrderPayment.Add("POSTerminalTransmission", true);
                        if (oPayment.oMember.get_bProp("POSTerminalTransmissionCompleted"))
                            bHasCompletedPOSTerminalTransmissionPayment = true;
                        else
                            iOpenPOSTerminalTransmissionPayments++;
                    }                    
                }
                // Written for every payment, including payments not handled by the terminal.
                lstOrderPayment.Add("POSTerminalTransmissionCompleted", oPayment.oMember.get_bProp("POSTerminalTransmissionCompleted"));
                
                #endregion

                lPosition++;

                lstPayments.Add(lstOrderPayment);
            }
            lstOrder.Add("Payments", lstPayments);

            lstOrder.Add("OpenPOSTerminalTransmissionPayments", iOpenPOSTerminalTransmissionPayments);
            lstOrder.Add("HasCompletedPOSTerminalTransmissionPayment", bHasCompletedPOSTerminalTransmissionPayment);

            #endregion

            // The display text is "CustomerNumber - Name1", with " Name2" appended only when the
            // second name line is non-empty.
            string sSelectedCustomer = oOrder.oMember.get_sProp("CustomerNumber") + " - " + oOrder.oMember.get_sProp("Name1");
            if (oOrder.oMember.get_sProp("Name2").Length > 0)
            {
                sSelectedCustomer += " " + oOrder.oMember.get_sProp("Name2");
            }
            lstOrder.Add("SelectedCustomer", sSelectedCustomer);

            // The e-mail comes from the customer's linked address through a left join, filtered by
            // the order's CustomerID.
            string sCustomerEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdCustomers c LEFT JOIN tdAddresses a ON a.AddressID = c.AddressID", "c.CustomerID = " + oOrder.oMember.get_sProp("CustomerID"));
            lstOrder.Add("EMail", sCustomerEMail);

            #region Case

            // The support case keys are added only when the order references a case.
            // SelectedSupportCase additionally requires that the case row exists.
            if (oOrder.oMember.get_lProp("SupportCaseID", 0) > 0)
            {
                lstOrder.Add("SupportCaseID", oOrder.oMember.get_lProp("SupportCaseID", 0));
                Recordset rsCase = DataMethods.grsGetDBRecordset(oClientInfo, "CaseNumber, CaseDesc", "tdSupportCases",
                    "CaseID=" + oOrder.oMember.get_lProp("SupportCaseID", 0));
                if (!rsCase.EOF)
                    lstOrder.Add("SelectedSupportCase",
                        rsCase["CaseNumber"].sValue + " - " + rsCase["CaseDesc"].sValue);
            }

            #endregion

            // Written after all checks, so the front end gets the combined result of the customer
            // limit and the payment checks.
            lstOrder.Add("DisableOrderCompletion", bDisableOrderCompletion);
            lstOrder.Add("DisableOrderCompletionMsg", Dictionary.gsTranslate(oClientInfo, sDisableOrderCompletionMsg));

            // After-Event
            DynamicObject oSalesPosOrderTools_gsLoadOrderParams = new DynamicObject();
            oSalesPosOrderTools_gsLoadOrderParams.set_Prop("lstOrder", lstOrder);
            oSalesPosOrderTools_gsLoadOrderParams.set_Prop("Order", oOrder);
            oSalesPosOrderTools_gsLoadOrderParams.set_Prop("Alert", oAlert);
            // The after-event sees the complete order dictionary, and changes to lstOrder appear
            // in the output. Replacing the Alert property has no effect, because the local oAlert
            // is used below.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPosOrderTools", "gsLoadOrder", "", oSalesPosOrderTools_gsLoadOrderParams);

            Dictionary<string, object> lstReturn = new Dictionary<string, object>();
            lstReturn.Add("Order", lstOrder);
            if (oAlert != null) lstReturn.Add("Alert", oAlert);

            return JSONTools.gsObjectToJson(lstReturn);
        }

        #endregion

        #region POS payment

        /// <summary>
        /// Works in two modes. With a currency unit, the condition must equal the payment condition
        /// of this point of sale's cash impersonal account for that currency. Without one, the
        /// condition counts as cash when it is mapped to the cash account of any currency
        /// configured for the current point of sale.
        /// </summary>
        public static bool gbIsCashPaymentCondition(ClientInfo oClientInfo, int lPaymentConditionID, string sCurrUnit = "")
        {
            bool bResult = false;
            if (sCurrUnit.Length > 0)
            {
                int lCurrentPOSImpersonalAccount = POSTools.glGetCurrentPOSImpersonalAccount(oClientInfo, sCurrUnit, "ImpersonalAccountPOS");
                int lCashPaymentCondition = POSTools.glGetImpersonalAccountPaymentCondition(oClientInfo, lCurrentPOSImpersonalAccount, sCurrUnit);
                if (lPaymentConditionID == lCashPaymentCondition)
                    bResult = true;
            }
            else
                bResult = DataMethods.gbDBExists(oClientInfo, "pcia.ConditionID",
                "tdPOSPointOfSaleCurrencies posc INNER JOIN tdPOSPaymentConditionImpersonalAccounts pcia " +
                "ON pcia.ImpersonalAccount=posc.ImpersonalAccountPOS",
                "posc.PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo) +
                " AND pcia.ConditionID=" + lPaymentConditionID);
            return bResult;
        }

        /// <summary>
        /// Compares against a single configured condition ID read through POSTools for each call.
        /// </summary>
        public static bool gbIsInvoicePaymentCondition(ClientInfo oClientInfo, int lPaymentConditionID)
        {
            return lPaymentConditionID == POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.PaymentConditionIDInvoice);
        }

        public static bool gbIsPOSTerminalTransmissionPaymentCondition(ClientInfo oClientInfo, int lPaymentConditionID)
        {
            // The flag is stored as -1 for true, the same convention that grsGetPaymentConditions
            // uses when it marks its columns.
            return DataMethods.gbDBExists(oClientInfo, "ConditionID", "tdPaymentConditions",
                "ConditionID=" + lPaymentConditionID + " AND POSTerminalTransmission=-1");
        }

        #endregion


        public static string gsGetProductScanDimensionDelimiter(ClientInfo oClientInfo)
        {
            // The underscore is the default value passed to the general property lookup.
            return GeneralProperties.gsGetGeneralProperty(oClientInfo, "POS_ProductScanDimensionDelimiter", "_");
        }

        public static Recordset grsGetCurrencies(ClientInfo oClientInfo, int lPointOfSaleID = 0)
        {
            // 0 stands for the current point of sale.
            if (lPointOfSaleID == 0) lPointOfSaleID = POSTools.glGetCurrentPointOfSaleID(oClientInfo);

            // Distinct currency units of that point of sale, sorted by CurrUnit.
            Recordset rsCurr = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT CurrUnit", "tdPOSPointOfSaleCurrencies",
                "PointOfSaleID=" + lPointOfSaleID, "", "CurrUnit");
            return rsCurr;
        }

        public static Recordset grsGetPaymentConditions(ClientInfo oClientInfo)
        {

            // Reads conditions mapped to this point of sale or globally (NULL or 0) once each,
            // sorted by description. IsCashPayment and IsInvoicePayment start as constant 0
            // columns and are filled in by the loop below.
            Recordset rsPayConds = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT pc.ConditionID, pc.ConditionDesc, 0 AS IsCashPayment, 0 AS IsInvoicePayment",
                                                              "tdPOSPaymentConditionImpersonalAccounts pcia INNER JOIN " +
                                                              "tdPaymentConditions pc On pc.ConditionID=pcia.ConditionID",
                                                              "ISNULL(pcia.PointOfSaleID, 0) = 0 Or pcia.PointOfSaleID = " + POSTools.glGetCurrentPointOfSaleID(oClientInfo), "",
                                                              "pc.ConditionDesc");
            // Prüfen, welche Zahlungsbedingungen Barzahlungen sind
            while (!rsPayConds.EOF)
            {
                // No currency is passed, so gbIsCashPaymentCondition uses its all-currencies mode;
                // -1 marks true.
                if (gbIsCashPaymentCondition(oClientInfo, rsPayConds["ConditionID"].lValue))
                    rsPayConds["IsCashPayment"].Value = -1;

                if (gbIsInvoicePaymentCondition(oClientInfo, rsPayConds["ConditionID"].lValue))
                    rsPayConds["IsInvoicePayment"].Value = -1;

                rsPayConds.MoveNext();
            }

            // The loop leaves the recordset at EOF, so it is rewound before handlers and callers
            // read it.
            rsPayConds.MoveFirst();

            // After-Event
            DynamicObject oParam = new DynamicObject();
            oParam.set_Prop("RecordSet", rsPayConds);
            // Handlers receive the rewound recordset and may change it before it is returned.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPOSOrderTools", "grsGetPaymentConditions", "", oParam);

            return rsPayConds;
        }

        /// <summary>
        /// Hohlt ein bereits vorhandenes oder neues Belegobjekt
        /// </summary>
        /// 
        /// <param name="oClientInfo"></param>
        /// <param name="lOrderID"></param>
        /// <param name="sCurrUnit"></param>
        /// <returns></returns>
        public static SalesOrder glGetSalesOrder(ClientInfo oClientInfo, int lOrderID, string sCurrUnit)
        {
            // An object is created in both branches; in the load branch it is replaced by the one
            // goLoadSalesOrder returns.
            SalesOrder oSalesOrder = new SalesOrder();

            if (lOrderID == 0)
            {
                int lPointOfSaleID = POSTools.glGetCurrentPointOfSaleID(oClientInfo);
                // Steps run in this order: create, order type, customer, currency, employee and
                // point of sale, price type, payment account, reference text, division. The
                // checked steps throw POSProcessException when they fail.
                if (!oSalesOrder.gbNew(oClientInfo)) throw new POSProcessException("Fehler beim Erstellen des Belegs");                

                int lOrderType = POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.OrderType);
                int lCustomerId = POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.DefaultCustomerID);

                // Additional logic for inside-extensions to override OrderType / CustomerId / ...
                DynamicObject oBESalesPOS_CreateNewOrder_gbNew = new DynamicObject();
                oBESalesPOS_CreateNewOrder_gbNew.set_Prop("OrderType", lOrderType);
                oBESalesPOS_CreateNewOrder_gbNew.set_Prop("CustomerID", lCustomerId);
                oBESalesPOS_CreateNewOrder_gbNew.set_Prop("POSPointOfSaleID", lPointOfSaleID);
                oBESalesPOS_CreateNewOrder_gbNew.set_Prop("SalesOrder", oSalesOrder);
                // Handlers may replace OrderType and CustomerID, and the values are read back from
                // the event object. A handler that sets either one to 0 triggers the fallbacks
                // below.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPOS", "CreateNewOrder", "", oBESalesPOS_CreateNewOrder_gbNew);
                lOrderType = oBESalesPOS_CreateNewOrder_gbNew.get_lProp("OrderType");
                lCustomerId = oBESalesPOS_CreateNewOrder_gbNew.get_lProp("CustomerID");

                // An order type of 0 falls back to the POS sales order type. A customer of 0 has
                // no fallback and aborts creation.
                if (lOrderType == 0) lOrderType = (int)SalesOrder.OrderTypes.OrderType_SalesPOS;

                if (lCustomerId == 0)
                    throw new POSProcessException("Bitte hinterlegen Sie in den Kassengrundlagen einen Kassenkunden. (Kasse/Grundlagen/Konfiguration)");

                if (!oSalesOrder.gbInitOrderType(oClientInfo, lOrderType)) throw new POSProcessException("Fehler beim Setzen der Belegart");
                if (!SalesOrderMethods.gbSetCustomer(oClientInfo, oSalesOrder, lCustomerId)) throw new POSProcessException("Fehler beim Setzen des Kunden");

                if (sCurrUnit.Length > 0)
                {
                    // A rate configured for the current point of sale and currency takes
                    // precedence. A rate of 0 means none is configured, and the rate for the order
                    // date from the currency tables is used instead.
                    double dCurrrate = DataMethods.gdGetDBValue(oClientInfo, "CurrRate", "tdPOSPointOfSaleCurrencies",
                        "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo) + " AND CurrUnit=" + sCurrUnit.gs2Sql(), 0);
                    if (dCurrrate.Equals(0)) // Wechselkurs aus den Grundlagen nicht vorhanden
                        dCurrrate = Currencies.gdCurrRate(oClientInfo, oSalesOrder.oMember.get_dtProp("OrderDate"), sCurrUnit);
                    if (!SalesOrderMethods.gbChangeCurrency(oClientInfo, oSalesOrder, sCurrUnit, dCurrrate)) throw new POSProcessException("Fehler beim Setzen der Währung");
                }

                // EmployeeID is set only for a positive ID.
                int lEmployeeID = POSTools.glGetEmployeeID(oClientInfo);
                if (lEmployeeID > 0) oSalesOrder.oMember.set_Prop("EmployeeID", lEmployeeID);
                oSalesOrder.oMember.set_Prop("POSPointOfSaleID", lPointOfSaleID);

                // Preisart aus Grundlagen holen
                int lPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPOSPointOfSales", "PointOfSaleID=" + lPointOfSaleID, 0);
                // The price type is changed only when the configured value differs from gross.
                if (lPriceType != (int)SalesPriceType.priceGross)
                    SalesOrderMethods.gbChangePriceType(oClientInfo, oSalesOrder, lPriceType);

                // Standard-Zahlungsbedingungen und Konto holen
                int lDefaultCond = oSalesOrder.Payments.lDefaultPaymentCondition;
                // The default payment gets the impersonal account mapped to its condition in the
                // order's currency. A result of 0 leaves the account as it was.
                int lImpAccount = POSTools.glGetPaymentConditionImpersonalAccount(oClientInfo,
                    lDefaultCond, oSalesOrder.oMember.get_sProp("CurrUnit"));
                if (lImpAccount != 0) oSalesOrder.Payments.oDefaultPayment.oMember.set_Prop("PaymentAccountID", lImpAccount);

                // ReferenzText belegen
                string sRefText = DataMethods.gsGetDBValue(oClientInfo, "PointOfSaleDesc", "tdPOSPointOfSales", "PointOfSaleID=" + lPointOfSaleID);
                // The reference text defaults to the point-of-sale description when that
                // description is non-empty.
                if (sRefText.Length > 0) oSalesOrder.oMember.set_Prop("ReferenceText", sRefText);
                
                // DivisionNr is filled from the client properties only when the order has none.
                if (oSalesOrder.oMember.get_lProp("DivisionNr", 0) == 0)
                    oSalesOrder.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);

                // Clears the per-client terminal-in-process value, so gbIsSalesOrderReadOnly does
                // not report the new order read-only because of a value left over from earlier.
                ClientValues.gbClearClientValue(oClientInfo, "POS_POSTerminalTransmission_IsInProcess");
            }
            else
                oSalesOrder = goLoadSalesOrder(oClientInfo, lOrderID);

            return oSalesOrder;
        }

        /// <summary>
        /// Belegobjekt holen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lOrderID"></param>
        /// <returns></returns>
        public static SalesOrder goLoadSalesOrder(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oSalesOrder = new SalesOrder();

            // An ID of 0 is rejected here; new orders are created through glGetSalesOrder.
            if (lOrderID == 0)
                throw new POSProcessException("Es wurde kein Beleg übergeben");

            // A failed load throws instead of returning an empty order.
            if (!oSalesOrder.gbLoad(oClientInfo, lOrderID, false)) throw new POSProcessException("Fehler beim Laden des Belegs");

            return oSalesOrder;
        }

        /// <summary>
        /// Speichert ein bereits vorhandenes Belegobjekt
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        /// <param name="bFinal"></param>
        /// <returns></returns>
        public static SalesOrder goSaveSalesOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bFinal = false)
        {
            // Point-of-sale defaults are applied only for the final save. This happens before the
            // before-event, so handlers see the defaults and can override them.
            if (bFinal)
            {
                mSetDefaultSalesOrderValues(oClientInfo, oSalesOrder); // Belegvorgabewerte setzen
            }

            // Before-Event
            DynamicObject oBESalesPOS_gbSaveSalesOrder = new DynamicObject();
            oBESalesPOS_gbSaveSalesOrder.set_Prop("SalesOrder", oSalesOrder);
            oBESalesPOS_gbSaveSalesOrder.set_Prop("Final", bFinal);
            // Handlers receive the order and the Final flag. The save uses the local bFinal, so
            // changing Final in the event does not change the save mode.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPOS", "SaveSalesOrder", "", oBESalesPOS_gbSaveSalesOrder);

            // A return of 0 means failure. The order's Message property, when non-empty, is
            // appended to the translated prefix of the exception text.
            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, bFinal) == 0)
            {
                string sMsg = Dictionary.gsTranslate(oClientInfo, "Der Beleg konnte nicht gespeichert werden: ");
                if (oSalesOrder.oMember.get_sProp("Message").bIsNotNullOrEmpty()) sMsg += oSalesOrder.oMember.get_sProp("Message");
                throw new POSProcessException(sMsg);
            }
            return oSalesOrder;
        }

        public static SalesOrder goPrintSaveSalesOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bFinal = false)
        {
            // Startet bei "ServerPrintConfig" den Server-Ausdruck des finalen Belegs
            if (bFinal)
            {
                // A ServerPrintConfig value of 1 starts the server print. Any other value, or a
                // non-final call, returns the order unchanged without printing.
                int lServerPrint = DataMethods.glGetDBValue(oClientInfo, "ServerPrintConfig", "tdPOSPointOfSales",
                    "PointOfSaleID=" + POSTools.glGetCurrentPointOfSaleID(oClientInfo), 0);
                if (lServerPrint == 1)
                    gbStartServerPrint(oClientInfo, oSalesOrder.lOrderID);
            }
            return oSalesOrder;

        }

        /// <summary>
        /// Methode prüft ob der Beleg noch editierbar ist
        /// Übergibt keinen Fehlergrund
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        /// <returns></returns>
        public static bool gbIsSalesOrderReadOnly(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            // Overload that discards the reason.
            SalesOrderReadOnlyErrorType oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.None;
            return gbIsSalesOrderReadOnly(oClientInfo, oSalesOrder, ref oSalesOrderReadOnlyErrorType);
        }

        /// <summary>
        /// Methode prüft ob der Beleg noch editierbar ist
        /// Übergibt Fehlergrund (ENUM)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        /// <param name="oSalesOrderReadOnlyErrorType"></param>
        /// <returns></returns>
        public static bool gbIsSalesOrderReadOnly(ClientInfo oClientInfo, SalesOrder oSalesOrder, ref SalesOrderReadOnlyErrorType oSalesOrderReadOnlyErrorType)
        {
            // Checks run in priority order: final saved, then completed terminal payment, then
            // terminal payment in progress. Only the final-saved and editable cases reach the
            // after-event; the two terminal cases return true immediately, so handlers cannot
            // change them.
            bool bIsReadOnly = false;

            bool bIsFinalSaved = false;
            if (oSalesOrder.oMember.get_lProp("OrderState", 0) != 0) bIsFinalSaved = true;
            if (bIsFinalSaved)
            {
                oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.IsFinalSaved;
                bIsReadOnly = true;
            }

            #region POSTerminal
            if (!bIsReadOnly)
            {
                // Any payment with a terminal condition whose transmission is completed locks the
                // order, even when the order is not final.
                foreach (SalesOrderPayment oPayment in oSalesOrder.Payments)
                {
                    if (gbIsPOSTerminalTransmissionPaymentCondition(oClientInfo, oPayment.oMember.get_lProp("PaymentCondition", 0)))
                    {
                        if (oPayment.oMember.get_bProp("POSTerminalTransmissionCompleted", false))
                        {
                            oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.HasCompletedPOSTerminalPayments;
                            return true;
                        }
                    }
                }
            }

            if (!bIsReadOnly)
            {
                // Per-client value for a terminal payment in progress; glGetSalesOrder clears it
                // when it creates a new order.
                if (DataTypeFunctions.gbCBool(ClientValues.gsGetClientValue(oClientInfo, "POS_POSTerminalTransmission_IsInProcess")))
                {
                    oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.POSTerminalPaymentInProcess;
                    return true;
                }
            }
            #endregion

            // After-Event
            DynamicObject oParamGbIsSalesOrderReadOnly = new DynamicObject();
            oParamGbIsSalesOrderReadOnly.set_Prop("IsReadOnly", bIsReadOnly);
            oParamGbIsSalesOrderReadOnly.set_Prop("SalesOrder", oSalesOrder);
            oParamGbIsSalesOrderReadOnly.set_Prop("SalesOrderReadOnlyErrorType", oSalesOrderReadOnlyErrorType);
            // Handlers may override both the result and the reason, and both are read back from
            // the event object.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPOSOrderTools", "IsSalesOrderReadOnly", "", oParamGbIsSalesOrderReadOnly);
            bIsReadOnly = oParamGbIsSalesOrderReadOnly.get_bProp("IsReadOnly");
            oSalesOrderReadOnlyErrorType = (SalesOrderReadOnlyErrorType)oParamGbIsSalesOrderReadOnly.get_oProp("SalesOrderReadOnlyErrorType");
            return bIsReadOnly;
        }

        /// <summary>
        /// Methode prüft ob der Beleg noch editierbar ist
        /// Exception wenn nicht
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        public static void gProcessSalesOrderReadOnlyCheck(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            SalesOrderReadOnlyErrorType oSalesOrderReadOnlyErrorType = SalesOrderReadOnlyErrorType.None;
            if (gbIsSalesOrderReadOnly(oClientInfo, oSalesOrder, ref oSalesOrderReadOnlyErrorType))
            {
                // The exception message is the reason text built by
                // gsGetSalesOrderReadOnlyInfoText.
                throw new POSProcessException(gsGetSalesOrderReadOnlyInfoText(oClientInfo, oSalesOrderReadOnlyErrorType));
            }
        }

        public static string gsGetSalesOrderReadOnlyInfoText(ClientInfo oClientInfo, SalesOrderReadOnlyErrorType oSalesOrderReadOnlyErrorType)
        {
            // None yields an empty string without the prefix. Every other value gets the common
            // prefix, and a value not handled by the switch gets the prefix alone.
            if (oSalesOrderReadOnlyErrorType == SalesOrderReadOnlyErrorType.None)
                return "";
            
            string sInfoText = String.Empty;
            switch (oSalesOrderReadOnlyErrorType)
            {
                case SalesOrderReadOnlyErrorType.IsFinalSaved:
                    sInfoText = "Der Beleg wurde bereits abgeschlossen";
                    break;
                case SalesOrderReadOnlyErrorType.HasCompletedPOSTerminalPayments:
                    sInfoText = "Es sind abgeschlossene POS-Terminal Zahlung(en) vorhanden";
                    break;
                case SalesOrderReadOnlyErrorType.POSTerminalPaymentInProcess:
                    sInfoText = "Es wird gerade eine POS-Terminal Zahlung durchgeführt";
                    break;
            }
            return "Der Beleg kann nicht geändert werden: " + sInfoText;
        }

        /// <summary>
        /// Methode erstellt einen Ausdruck über den Server ohne Useraktion
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lOrderID"></param>
        /// <returns></returns>
        public static bool gbStartServerPrint(ClientInfo oClientInfo, int lOrderID)
        {
            // Delegates to ToolFunctions with the sales order type and returns its boolean result
            // as is.
            return ToolFunctions.gbCreateServerPrint(oClientInfo, lOrderID, ToolFunctions.wfEnumOrderType.Sales);
        }

        public static bool gbIsCancelOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            bool bIsCancelOrder = false;
            // Both the cancel order type and the cancel invoice type count as cancel orders, each
            // read from its own setting.
            if (oSalesOrder.oMember.get_lProp("OrderType", 0) == POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancel) ||
                oSalesOrder.oMember.get_lProp("OrderType", 0) == POSTools.glGetSettingValue(oClientInfo, MainConfigSettings.OrderTypeCancelInvoice))
                bIsCancelOrder = true;

            return bIsCancelOrder;
        }

        /// <summary>
        /// Methode setzt Vorgabewerte auf Belegobjekt - falls diese direkt an der Kasse angegeben wurden
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSalesOrder"></param>
        private static void mSetDefaultSalesOrderValues(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            // Belegvorgabewerte setzen
            int lPointOfSaleID = POSTools.glGetCurrentPointOfSaleID(oClientInfo);
            // Column list of the point-of-sale defaults, read in one query.
            string sDefSalesOrderValues = "SalesOrderReferenceText, SalesOrderReferenceSign, SalesOrderReferenceOrderNumber, SalesOrderReferenceDate, SalesOrderShipmentCondition, SalesOrderSource";
            Recordset rsDefSalesOrderValues = DataMethods.grsGetDBRecordset(oClientInfo, sDefSalesOrderValues, "tdPosPointOfSales", "PointOfSaleID=" + lPointOfSaleID, "", "");
            // When no row exists for the point of sale, the order is left untouched. Within a row,
            // only non-empty text values overwrite order properties, so existing values stay when
            // a default is blank.
            if (!rsDefSalesOrderValues.EOF)
            {
                if (rsDefSalesOrderValues["SalesOrderReferenceText"].sValue.bIsNotNullOrEmpty()) oSalesOrder.oMember.set_Prop("ReferenceText", rsDefSalesOrderValues["SalesOrderReferenceText"].sValue);
                if (rsDefSalesOrderValues["SalesOrderReferenceSign"].sValue.bIsNotNullOrEmpty()) oSalesOrder.oMember.set_Prop("ReferenceSign", rsDefSalesOrderValues["SalesOrderReferenceSign"].sValue);
                if (rsDefSalesOrderValues["SalesOrderReferenceOrderNumber"].sValue.bIsNotNullOrEmpty()) oSalesOrder.oMember.set_Prop("ReferenceOrderNumber", rsDefSalesOrderValues["SalesOrderReferenceOrderNumber"].sValue);
                // SalesOrderReferenceDate is a flag rather than a date; when it is true, today's
                // date is written as ReferenceDate.
                if (rsDefSalesOrderValues["SalesOrderReferenceDate"].bValue) oSalesOrder.oMember.set_Prop("ReferenceDate", System.DateTime.Today);
                if (rsDefSalesOrderValues["SalesOrderShipmentCondition"].sValue.bIsNotNullOrEmpty()) oSalesOrder.oMember.set_Prop("ShipmentCondition", rsDefSalesOrderValues["SalesOrderShipmentCondition"].sValue);
                if (rsDefSalesOrderValues["SalesOrderSource"].sValue.bIsNotNullOrEmpty()) oSalesOrder.oMember.set_Prop("OrderSource", rsDefSalesOrderValues["SalesOrderSource"].sValue);
            }
        }

        /// <summary>
        /// Reason an order is read-only. None is the default value and yields no info text.
        /// </summary>
        public enum SalesOrderReadOnlyErrorType
        {
            None,
            IsFinalSaved,
            HasCompletedPOSTerminalPayments,
            POSTerminalPaymentInProcess
        }
    }
}
