/*
 * Fills custom fields of purchase-order reports. OnBefore receives a DynamicObject describing one
 * field request, accepts only data sources of type
 * PublicEnums.wfEnumReportDataSourceTypes.rdsttSp, and routes the lowercased DataSource name to a
 * handler for the order header, its positions or its tax lines. Each handler takes the SmartReport
 * and its CurrentPurchaseOrder from the request, switches on the lowercased DataField and writes
 * Value and UseValue back into the same DynamicObject. Private helpers build HTML fragments such
 * as address blocks, price-unit notes and tax paragraphs from the order and position members,
 * using general properties, dictionary translations and database lookups. The report's user
 * parameters hold shared state: OrderCarrier and OrderCarrierText form a running total that some
 * position fields add to and the ordersum header field resets, so the total starts from zero only
 * if ordersum is evaluated before those position fields.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspReportCustomFields
{
  /// <summary>
  /// Of the three ISysEvents2 handlers only OnBefore acts; OnAfter and OnInfo have empty bodies and
  /// leave their ref arguments unchanged.
  /// </summary>
  public class EventPurchase: ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
            
        }

        /// <summary>
        /// Called if systemevent ISysEvents2.onBefore fires and has loaded the package with the correct identifier.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo with connection data of the requested member</param>
        /// <param name="sPublisher">Name of the class that raised the event</param>
        /// <param name="sEventName">Name of the event</param>
        /// <param name="sParams">Comma separated parameters of the event</param>
        /// <param name="oParam">First parameter of the event</param>
        /// <param name="bCancel">Cancel the defined process in the publishing class</param>
        /// <param name="sMsg">Message text</param>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // A direct cast, so an oParam of any other type throws InvalidCastException here. The
            // same DynamicObject carries both the request (DataSource, DataSourceType, DataField,
            // SmartReport, Recordset) and the answer (Value, UseValue) written by the handlers.
            DynamicObject oDynParam = (DynamicObject) oParam;
            // Lowercased so the switch below matches whatever casing the report uses; for example
            // PurchaseOrderPos becomes purchaseorderpos.
            string sDataSource = oDynParam.get_sProp("DataSource").ToLower();
            int lDataSourceType = oDynParam.get_lProp("DataSourceType");
            // Requests from any other data source type return at once without Value or UseValue
            // being written; bCancel and sMsg are never changed by this method.
            if (lDataSourceType != (int) PublicEnums.wfEnumReportDataSourceTypes.rdsttSp) {
                return;
            }
            // Data source names other than the three below fall through with nothing written, just
            // like a non-matching source type.
            switch (sDataSource) {
                case "purchaseorder":
                    mGetPurchaseOrderField(oClientInfo, oDynParam);
                    break;
                case "purchaseorderpos":
                    mGetPurchaseOrderPosField(oClientInfo, oDynParam);
                    break;
                case "purchaseordertax":
                    mGetPurchaseOrderTaxField(oClientInfo, oDynParam);
                    break;
            }
        }

        /// <summary>
        /// Provides data for the main object.
        /// </summary>
        private void mGetPurchaseOrderField(ClientInfo oClientInfo, DynamicObject oDynParam) {
            // Both casts are direct, so the request must carry a SmartReport under SmartReport and
            // the report's user parameters must hold either null or a PurchaseOrder under
            // CurrentPurchaseOrder; anything else throws InvalidCastException.
            FrontendSystem.AspReports.SmartReport oReport=(FrontendSystem.AspReports.SmartReport)oDynParam.get_oProp("SmartReport");
            BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");
            // With no current order the method returns before the final writes, so Value and
            // UseValue keep whatever the request already held, unlike an unknown field, which gets
            // an empty Value with UseValue false.
            if (oOrder == null) {
                return;
            }

            // Defaults: a case that finds nothing still ends with an empty Value and UseValue
            // true, so the empty string is offered as the field's value; only ordersum and the
            // default branch set UseValue false.
            string sValue = "";
            bool bUseValue = true;
            string sDataField = oDynParam.get_sProp("DataField").ToLower();
            switch (sDataField) {
                // Resetting the carrier values here gives the position handler's prices, discounts
                // and carrier fields a running total that starts at zero; UseValue false means
                // this field itself supplies no value.
                case "ordersum":
                    //Versandkosten werden für Zertifikat benötigt!
                    oReport.oUserParams.set_Prop("OrderCarrierText", string.Empty);
                    oReport.oUserParams.set_Prop("OrderCarrier", 0);
                    bUseValue = false;
                    break;
                case "cf_userdesc":
                    // The order member's UserName identifies the user; the e-mail, fax and
                    // telephone lookups below also pass the client's application name.
                    sValue = dorrador.Sys.Main.User.gsGetUserDesc(oClientInfo, oOrder.oMember.get_sProp("UserName"));
                    break;
                case "cf_useremail":
                    sValue = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName"));
                    break;
                case "cf_userfax":
                    sValue = dorrador.Sys.Main.User.gsGetUserFax(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName"));
                    break;
                case "cf_usertelephone":
                    sValue = dorrador.Sys.Main.User.gsGetUserTelephone(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName"));
                    break;
                case "cf_usertitle":
                    // Reads UserAddrTitle from tsUsers for the row whose UserInitials equals the
                    // order's UserName, quoted for SQL by gs2Sql.
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "UserAddrTitle", "tsUsers", "UserInitials=" + oOrder.oMember.get_sProp("UserName").gs2Sql());
                    break;

                case "cf_addressline":
                    // The AddressLine general property is read per division, using the order's
                    // DivisionNr, with an empty default.
                    sValue = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo,
                                                                           "AddressLine", "",
                                                                           oOrder.oMember.get_lProp("DivisionNr"));
                    break;
                case "cf_addresslinef":
                    // The same AddressLine value wrapped in a centred, small, bottom-bordered div,
                    // much like the markup msGetAddressBlock adds when asked for an address line.
                    sValue = "<div style='border-bottom:1px solid black;text-align:center;font-size:0.8em;'>" +
                             GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "AddressLine", "", oOrder.oMember.get_lProp("DivisionNr")) +
                             "</div>";
                    break;
                case "cf_divisioncity":
                    sValue = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo,
                                                                           "City", "",
                                                                           oOrder.oMember.get_lProp("DivisionNr"));
                    break;
                case "cf_paymentconditionsblock":
                    sValue = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetPaymentText(oClientInfo, oOrder);
                    break;
                case "cf_paymentconditionsblockdiv":
                    sValue = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetPaymentText(oClientInfo, oOrder, true);
                    break;
                case "cf_addressblock":
                    // Type 0 is the main address (Name1, Street, City and so on), printed without
                    // header or address line.
                    sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);
                    break;
                case "cf_addressblockdelivery":
                    // A delivery address whose SAName1 and SAName2 are both empty is treated as
                    // missing and the main address is printed instead; for example empty SAName1
                    // and SAName2 with SAStreet filled still falls back to type 0.
                    if (mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 1)) {
                        sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);
                    }
                    else {
                        sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 1, "", false);
                    }
                    break;
                case "cf_addressblockinvoice":
                    {
                        // ContactName is saved, optionally blanked while the block is built, and
                        // restored afterwards. msGetAddressBlock reads ContactName only for type
                        // 0, so the blanking affects just the fallback to the main address; type 2
                        // prints PAContactName instead.
                        string sContact=oOrder.oMember.get_sProp("ContactName");
                        if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_HideContactInInvoice", false)) {
                            oOrder.oMember.set_Prop("ContactName", "");
                        }
                        // The payment address falls back to the main address when both PAName1 and
                        // PAName2 are empty.
                        if (mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 2)) {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);
                        }
                        else {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 2, "", false);
                        }
                        // Restores the contact name so later fields on the same order still see
                        // the stored value.
                        oOrder.oMember.set_Prop("ContactName", sContact);
                    }
                    break;
                case "cf_addressblockinvoicediv":
                    {
                        // Prints the payment address with a translated, underlined caption only
                        // when it is filled and differs from the main address; otherwise Value
                        // stays empty with UseValue true. The caption defaults to
                        // Rechnungsanschrift when the general property is unset, and
                        // msGetAddressBlock wraps it again in div and em.
                        string sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseAddressCaption", "Rechnungsanschrift");
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 2) &&
                            !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 0, 2)) {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 2,
                                                      "<u>" +
                                                      Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption,
                                                                                         oOrder.oMember.get_sProp(
                                                                                             "Language")) + "</u>", false);
                        }
                    }
                    break;
                case "cf_addressblockdeliverydiv":
                    {
                        // Same rule for the delivery address: printed with its caption only when
                        // filled and not equal to the main address, compared field by field in
                        // mbCheckAddressesEqual.
                        string sCaption2 = GeneralProperties.gsGetGeneralProperty(oClientInfo, "DeliveryAddressCaption", "Lieferanschrift");
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 1)&&
                            !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 0, 1)) {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 1,
                                                      "<u>" +
                                                      Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption2,
                                                                                         oOrder.oMember.get_sProp(
                                                                                             "Language")) + "</u>", false);
                        }
                    }
                    break;
                case "cf_addressblockorderdivdelivery":
                    {
                        // Prints the main address under the OrderAddressCaption caption only when
                        // the delivery address differs from it. No emptiness test is made, so an
                        // empty delivery address set against a filled main address counts as
                        // different and the main block is printed.
                        string sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber");
                        if (!mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 1, 0)) {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0,"<u>" +
                                                      Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption,
                                                                                         oOrder.oMember.get_sProp(
                                                                                             "Language")) + "</u>", false);
                        }
                    }
                    break;
                case "cf_addressblockorderdivinvoice":
                    {
                        string sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber");
                        // Counterpart for the payment address; the argument order does not matter
                        // because mbCheckAddressesEqual compares both sides symmetrically.
                        if (!mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 2, 0)) {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0,"<u>" +
                                                      Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption,
                                                                                         oOrder.oMember.get_sProp(
                                                                                             "Language")) + "</u>" , false);
                        }
                    }
                    break;
                case "cf_mainpaymentcondition":
                    sValue = msGetMainPaymentCondition(oClientInfo, oOrder);
                    break;
                case "cf_ustgparagraph":
                    sValue = msGetUStGParagraphText(oClientInfo, oOrder);
                    break;
                case "cf_shipmentconddesc":
                {
                    // Only a set ShipmentCondition is looked up, by name in tdShipmentConditions;
                    // an empty one leaves Value empty.
                    string sShipmentCond = oOrder.oMember.get_sProp("ShipmentCondition");
                    if (sShipmentCond.bIsNotNullOrEmpty()) {
                        sValue = DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondDesc", "tdShipmentConditions",
                                                          "ShipmentCondName=" + sShipmentCond.gs2Sql());
                    }
                }
                    break;
                case "cf_deliveryconddesc":
                {
                    // Same pattern for DeliveryCondition against tdDeliveryConditions.
                    string sShipmentCond = oOrder.oMember.get_sProp("DeliveryCondition");
                    if (sShipmentCond.bIsNotNullOrEmpty()) {
                        sValue = DataMethods.gsGetDBValue(oClientInfo, "DeliveryCondDesc", "tdDeliveryConditions",
                                                          "DeliveryCondName=" + sShipmentCond.gs2Sql());
                    }
                    break;
                }
                case "cf_signatureimageid":
                    // TOP 1 together with the ORDER BY placed inside the filter returns the
                    // highest DocumentID among this order's document references that match the
                    // fixed TypeID and IsSignature values, so the highest-numbered matching
                    // document wins when several exist.
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "TOP 1 dr.DocumentID", 
                        "tdDocumentReferences dr INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID",
                        "dr.TypeID=12 AND dr.ReferenceID="+oOrder.lOrderID.ToString()+" AND d.IsSignature=-1  ORDER BY dr.DocumentID DESC");
                    break;
                case "cf_netweightsum":
                    // The net-weight sum is computed through mReadNetWeight, which skips the
                    // calculation once the order is flagged as calculated, then formatted with the
                    // pattern #,##0.0###.
                    mReadNetWeight(oClientInfo, oOrder);
                    sValue = StringFunctions.Format(oOrder.oMember.get_cProp("NetWeightSum"), "#,##0.0###");
                    break;
                // Unknown fields get an empty Value with UseValue false.
                default:
                    bUseValue = false;
                    break;
            }
            // Reached for every field once an order exists, so each case only has to set sValue
            // and, where needed, bUseValue.
            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue);   
        }

        private void mGetPurchaseOrderPosField(ClientInfo oClientInfo, DynamicObject oDynParam) {
            // Same source for report and order as the header handler; a missing order returns
            // without writing Value or UseValue.
            FrontendSystem.AspReports.SmartReport oReport=(FrontendSystem.AspReports.SmartReport)oDynParam.get_oProp("SmartReport");
            BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");
            if (oOrder == null) {
                return;
            }

            // The current report row must exist and not be at EOF; otherwise the method returns
            // without writing anything.
            Recordset oRs = (Recordset)oDynParam.get_oProp("Recordset");
            if (oRs == null || oRs.EOF) {
                return;
            }
            BusinessTasks.Purchase.Orders.PurchaseOrderPos oPos=null;
            // Each row carries its position object in the oPosObject column; any exception while
            // reading or casting it, such as a missing column, ends the request silently with
            // nothing written.
            try {
                oPos = (BusinessTasks.Purchase.Orders.PurchaseOrderPos)oRs["oPosObject"].Value;
            }
            catch (Exception) {
                return;
            }
            string sValue = "";
            bool bUseValue = true;
            // The order's language is used for every translated caption in this handler.
            string sLanguage = oOrder.oMember.get_sProp("Language");
            string sDataField = oDynParam.get_sProp("DataField").ToLower();
            switch (sDataField) {
                case "cf_variantstext":
                    // tmpPrintMode is set on the order member before the variants text is built
                    // and is not reset here, so it stays true for later code that reads the same
                    // order member.
                    oOrder.oMember.set_Prop("tmpPrintMode", true);
                    sValue = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(oClientInfo, oOrder, oPos, true);
                    break;
                case "cf_discountinfotext":
                    // A non-zero Discount gets a percent caption: DiscountType 2 uses the
                    // Aufschlag key, every other type the Rabatt key, each followed by (%). A zero
                    // discount leaves the field empty.
                    if (oPos.oMember.get_cProp("Discount") != 0) {
                        if (oPos.oMember.get_lProp("DiscountType") == 2) {
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Aufschlag", sLanguage) + "(%)";
                        }
                        else {
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Rabatt", sLanguage) + "(%)";
                        }
                    }
                    break;
                case "cf_postextadd":
                    sValue = msPosTextAdd(oClientInfo, oOrder.oMember, oPos.oMember);
                    break;
                case "cf_referenceprodtext":
                    // Shown only when the position has a PurchaseNumber; the caption comes from
                    // PurchasePrint_PurchaseNumberText or defaults to Bestellnummer, so
                    // PurchaseNumber A-17 yields the translated caption, a colon, a space and
                    // A-17.
                    string sReference = oPos.oMember.get_sProp("PurchaseNumber");
                    if (sReference.bIsNotNullOrEmpty()) {
                        string sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchasePrint_PurchaseNumberText");
                        if (sCaption.bIsNullOrEmpty()) {
                            sCaption = "Bestellnummer";
                        }
                        sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption, sLanguage) + ": " + sReference;
                    }
                    break;
                case "cf_combinations":
                    sValue = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetCombinationsText(oClientInfo,
                                                                                              oOrder, oPos, -1);
                    break;
                case "cf_deliverydatetext":
                    DateTime dtDeliveryDate=oPos.oMember.get_dtProp("DeliveryDate");
                    if (DataTypeFunctions.gbDate(dtDeliveryDate)) {
                        // Printed only for a valid delivery date that differs from the order date,
                        // which mdtGetOrderDate takes from OrderDate or, failing that,
                        // BookingDate; a position due on the order date prints nothing.
                        if (oPos.oMember.get_dtProp("DeliveryDate") != mdtGetOrderDate(oOrder.oMember)) {
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Liefertermin", sLanguage) + ": " + dtDeliveryDate.ToShortDateString();
                        }
                    }
                    break;
                case "cf_deliverydatepostext":
                    DateTime dt1DeliveryDate=oPos.oMember.get_dtProp("DeliveryDate");
                    if (DataTypeFunctions.gbDate(dt1DeliveryDate)) {
                        // Unlike cf_deliverydatetext, this compares against the order's own
                        // DeliveryDate, so positions sharing the header delivery date print
                        // nothing.
                        if (oPos.oMember.get_dtProp("DeliveryDate") != oOrder.oMember.get_dtProp("DeliveryDate")) {
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Liefertermin", sLanguage) + ": " + dt1DeliveryDate.ToShortDateString();
                        }
                    }
                    break;
                case "cf_deliveryweek":
                    DateTime dt2DeliveryDate=oPos.oMember.get_dtProp("DeliveryDate");
                    if (DataTypeFunctions.gbDate(dt2DeliveryDate)) {
                        sValue = DataTypeFunctions.gsDateToWeek(dt2DeliveryDate, 4);
                    }
                    break;
                case "cf_deliveryweekauto":
                    DateTime dtDeliveryDate3=oPos.oMember.get_dtProp("DeliveryDate");
                    if (DataTypeFunctions.gbDate(dtDeliveryDate3)) {
                        // ShowDeliveryWeek on the order chooses between the week text and the
                        // short date; both require a valid DeliveryDate, otherwise Value stays
                        // empty.
                        if (oOrder.oMember.get_bProp("ShowDeliveryWeek", false)) {
                            sValue = DataTypeFunctions.gsDateToWeek(dtDeliveryDate3, 4);
                        }
                        else {
                            sValue = dtDeliveryDate3.ToShortDateString();
                        }
                    }
                    break;
                case "cf_quantityformula":
                    sValue = FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetQuantityFormulaText(oClientInfo, oOrder, oPos);
                    break;
                case "cf_taxrate":
                    // Reads TaxRate from tdTaxKeys for the position's TaxKey and converts it to
                    // text with gsCStr.
                    sValue = DataTypeFunctions.gsCStr(DataMethods.gcGetDBValue(oClientInfo, "TaxRate",
                                                                               "tdTaxKeys",
                                                                               "TaxKey=" + 
                                                                               oPos.oMember.get_lProp("TaxKey")));
                    break;
                case "cf_state1":
                // The three state fields share msGetPosStateQuantity, which switches on the
                // already lowercased field name.
                case "cf_state2":
                case "cf_state1m2":
                    sValue = msGetPosStateQuantity(oClientInfo, oOrder, oPos, sDataField);
                    break;
                // prices produces no value of its own; it only adds PriceS of positions with
                // PosType 1 or 2 to OrderCarrier. For example OrderCarrier 100 and PriceS 25.5
                // give 125.5, and OrderCarrierText becomes that total formatted by
                // gsFormatNumber(2), a space and the order's CurrUnit.
                case "prices":
                    bUseValue = false;
                    //Nur Positionen ohne weitere Sub-Positionen berücksichtigen! Daher PosType 3 und 4 ausgenommen!
                    int lPosType = oPos.oMember.get_lProp("PosType");
                    if (lPosType == 1 || lPosType == 2) {
                        oReport.oUserParams.set_Prop("OrderCarrier", oReport.oUserParams.get_cProp("OrderCarrier") + oPos.oMember.get_cProp("PriceS"));
                        oReport.oUserParams.set_Prop("OrderCarrierText", oReport.oUserParams.get_cProp("OrderCarrier").gsFormatNumber(2) + " " + oOrder.oMember.get_sProp("CurrUnit"));
                    }
                    break;
                case "discounts":
                    bUseValue = false;
                    //Nur Positionen ohne weitere Sub-Positionen berücksichtigen! Daher PosType 3 und 4 ausgenommen!
                    switch (oPos.oMember.get_lProp("PosType")) {
                        case 1:
                        case 2:
                        case 5:
                            oReport.oUserParams.set_Prop("OrderCarrier", oReport.oUserParams.get_cProp("OrderCarrier") + oPos.oMember.get_cProp("DiscountS"));
                            oReport.oUserParams.set_Prop("OrderCarrierText", oReport.oUserParams.get_cProp("OrderCarrier").gsFormatNumber(2) + " " + oOrder.oMember.get_sProp("CurrUnit"));
                            break;
                    }
                    break;
                case "cf_pricesdiscounts":
                    //Nur Sub-Positionen
                    switch (oPos.oMember.get_lProp("PosType")) {
                        case 1:    // pos
                        case 2:    // total
                        case 3:    // service
                            sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS"), oOrder.oMember.get_sProp("CurrUnit"));
                            break;
                        case 5:    // discount
                        case 8:    // handling
                            sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("DiscountS"), oOrder.oMember.get_sProp("CurrUnit"));
                            break;
                    }
                    break;
                case "cf_pricesdiscountscarrier":
                    //Nur Sub-Positionen
                    decimal dPricePlusDiscount;
                    // Picks the amount by the same PosType rule as cf_pricesdiscounts, but other
                    // types use 0, so they add nothing to OrderCarrier and still display a
                    // formatted zero.
                    switch (oPos.oMember.get_lProp("PosType")) {
                        case 1:    // pos
                        case 2:    // total
                        case 3:    // service
                            dPricePlusDiscount = oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS");
                            break;
                        case 5:    // discount
                        case 8:    // handling
                            dPricePlusDiscount = oPos.oMember.get_cProp("DiscountS");
                            break;
                        default:
                            dPricePlusDiscount = 0;
                            break;
                    }
                    // The carrier total and its text are updated before the row's own amount is
                    // formatted, so OrderCarrierText already includes this row.
                    oReport.oUserParams.set_Prop("OrderCarrier", oReport.oUserParams.get_cProp("OrderCarrier") + dPricePlusDiscount);
                    oReport.oUserParams.set_Prop("OrderCarrierText", oReport.oUserParams.get_cProp("OrderCarrier").gsFormatNumber(2) + " " + oOrder.oMember.get_sProp("CurrUnit"));
                    sValue = Currencies.gsCurrFormat(oClientInfo, dPricePlusDiscount, oOrder.oMember.get_sProp("CurrUnit"));
                    break;
                case "cf_posunittextadd":
                    // The unit note appears only when Unit differs from BaseUnit. The template is
                    // translated first and its placeholders filled after: $1 the translated Unit,
                    // $2 the raw UnitConversion, $3 the translated BaseUnit, so Box, 12 and Pcs
                    // fill the translated template with those three values.
                    if (oPos.oMember.get_sProp("Unit") != oPos.oMember.get_sProp("BaseUnit")) {
                        sValue = Dictionary.gsTranslateUserLanguageCache(oClientInfo, "1 $1 enthält $2 $3", sLanguage);
                        sValue = sValue.Replace("$1", Dictionary.gsTranslateUserLanguageCache(oClientInfo, oPos.oMember.get_sProp("Unit"), sLanguage));
                        sValue = sValue.Replace("$2", oPos.oMember.get_sProp("UnitConversion"));
                        sValue = sValue.Replace("$3", Dictionary.gsTranslateUserLanguageCache(oClientInfo, oPos.oMember.get_sProp("BaseUnit"), sLanguage));
                    }
                    else sValue = string.Empty;
                    break;
                case "cf_pricesdiscountssum":
                    // Always PriceS plus DiscountS, whatever the PosType, and without touching the
                    // carrier.
                    sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS"), oOrder.oMember.get_sProp("CurrUnit"));
                    break;
                case "cf_pricesdiscountssumcarrier":
                    //Nur Sub-Positionen
                    decimal dPricePlusDiscount1;
                    // The carrier amount follows the PosType rule of cf_pricesdiscountscarrier,
                    // with 0 for other types.
                    switch (oPos.oMember.get_lProp("PosType")) {
                        case 1:    // pos
                        case 2:    // total
                        case 3:    // service
                            dPricePlusDiscount1 = oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS");
                            break;
                        case 5:    // discount
                        case 8:    // handling
                            dPricePlusDiscount1 = oPos.oMember.get_cProp("DiscountS");
                            break;
                        default:
                            dPricePlusDiscount1 = 0;
                            break;
                    }
                    oReport.oUserParams.set_Prop("OrderCarrier", oReport.oUserParams.get_cProp("OrderCarrier") + dPricePlusDiscount1);
                    oReport.oUserParams.set_Prop("OrderCarrierText", oReport.oUserParams.get_cProp("OrderCarrier").gsFormatNumber(2) + " " + oOrder.oMember.get_sProp("CurrUnit"));
                    sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS") + oPos.oMember.get_cProp("DiscountS"), oOrder.oMember.get_sProp("CurrUnit"));
                    break;
                case "cf_netweight":
                    // Per-position weights are read after mReadNetWeight has run the order-wide
                    // calculation for an order not yet flagged as calculated; cf_netweights below
                    // reads NetWeightS instead of NetWeight.
                    mReadNetWeight(oClientInfo, oOrder);
                    sValue = StringFunctions.Format(oPos.oMember.get_cProp("NetWeight"), "#,##0.0###");
                    break;
                case "cf_netweights":
                    mReadNetWeight(oClientInfo, oOrder);
                    sValue = StringFunctions.Format(oPos.oMember.get_cProp("NetWeightS"), "#,##0.0###");
                    break;
                default:
                    bUseValue = false;
                    break;
            }
            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue); 
        }

        private void mGetPurchaseOrderTaxField(ClientInfo oClientInfo, DynamicObject oDynParam) {
            FrontendSystem.AspReports.SmartReport oReport=(FrontendSystem.AspReports.SmartReport)oDynParam.get_oProp("SmartReport");
            // Here the order is checked before the recordset; either being missing returns without
            // writing Value or UseValue.
            BusinessTasks.Purchase.Orders.PurchaseOrder oOrder = (BusinessTasks.Purchase.Orders.PurchaseOrder)oReport.oUserParams.get_oProp("CurrentPurchaseOrder");
            if (oOrder == null) {
                return;
            }

            string sValue = "";
            bool bUseValue = true;
            Recordset oRs = (Recordset)oDynParam.get_oProp("Recordset");
            if (oRs == null || oRs.EOF) { 
                return;
            }

            string sDataField = oDynParam.get_sProp("DataField").ToLower();
            switch (sDataField) {
                case "cf_taxinfotext":
                    // Tax keys whose calculation mode is 2 print their translated tax group
                    // description; all others print the shared sales-order tax info text chosen by
                    // bNetPrice and the order's language.
                    int lTaxKey = oRs["TaxKey"].lValue;
                    if (Tax.glGetTaxCalculation(oClientInfo, lTaxKey) == 2) {
                        sValue = Dictionary.gsTranslateUserLanguage(
                            oClientInfo, Tax.gsGetTaxGroupDesc(oClientInfo, lTaxKey), oOrder.oMember.get_sProp("Language"));
                    }
                    else {
                        // PriceType 0 is taken as net pricing; any other value passes false.
                        bool bNetPrice = (oOrder.oMember.get_lProp("PriceType") == 0);
                        sValue = 
                            FrontendApp.AspSalesTools.SalesOrderInfo.gsGetTaxInfoText(oClientInfo, bNetPrice, 
                            oOrder.oMember.get_sProp("Language"));
                    }
                    break;
                case "taxrate":
                    // The same calculation mode 2 forces the printed rate to 0; otherwise the
                    // row's TaxRate is formatted with the pattern 0.##.
                    if (Tax.glGetTaxCalculation(oClientInfo, oRs["TaxKey"].lValue) == 2) {
                        sValue = "0";
                    }
                    else {
                        sValue = StringFunctions.Format(oRs["TaxRate"].cValue, "0.##");
                    }
                    break;
                default:
				    bUseValue = false;
				    break;
			}
            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue);
        }

        /// <summary>
        /// Builds an address as a sequence of div lines: optional em header, optional bordered
        /// AddressLine, then title and Name1, Name2, contact, street lines, postal code with city
        /// and the country postal line. lType 0 reads the plain fields, 1 the SA-prefixed and 2 the
        /// PA-prefixed ones; types 1 and 2 add nothing unless Name1, Name2 or Street of that set is
        /// filled, and any other lType yields only the header and address line.
        /// </summary>
        private string msGetAddressBlock(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType, string sHeader, bool bWithAddressLine) {
            string sReturn = "";
            // When HideContactInAllOrderTypes is set, no contact line is printed for any address
            // type.
            bool bHideContact = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_HideContactInAllOrderTypes", false);
            string sAddrLine = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, 
                "AddressLine", "", oDynOrderMember.get_lProp("DivisionNr"));
			if (sHeader.bIsNotNullOrEmpty()) {
                sReturn = sReturn + "<div><em>" + sHeader + "</em></div>";
            }
            if (bWithAddressLine) {
                sReturn = sReturn +
                         "<div style='border-bottom:1px solid black;text-align:center;font-size:0.8em'>" +
                                               sAddrLine + "</div>";
            }

            string sCountryPostal;
            switch (lType) {
                case 0:
                    // msBlockAddressTitle returns either an empty string or a translated title
                    // ending in a space, so it can be joined straight onto Name1.
                    sReturn = sReturn + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) +
                              oDynOrderMember.get_sProp("Name1") + "</div>";
                    if (oDynOrderMember.get_sProp("Name2").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("Name2") + "</div>";
                    }
                    if (!bHideContact && oDynOrderMember.get_sProp("ContactName").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("ContactName") + "</div>";
                    }
                    // Street is printed for type 0 even when empty, giving an empty div; Street2
                    // only when filled.
                    sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("Street") + "</div>";
                    if (oDynOrderMember.get_sProp("Street2").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("Street2") + "</div>";
                    }
                    // Postal code and city are joined with a non-breaking space to keep them on
                    // one line, for example 12345 and Town give 12345&nbsp;Town; without a postal
                    // code only the city is printed.
                    if (oDynOrderMember.get_sProp("PostalCode").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PostalCode") + 
                                  "&nbsp;" + oDynOrderMember.get_sProp("City") + "</div>";
                    }
                    else {
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("City") + "</div>";
                    }
                    // The country postal line comes from msGetCountryPostal and is omitted when
                    // that lookup returns nothing.
                    sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("Country"), oDynOrderMember.get_lProp("DivisionNr"));
                    if (sCountryPostal.bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + sCountryPostal + "</div>";
                    }
                    break;
                case 1:
                    // Unlike mbCheckAddressesEmpty, a filled SAStreet alone is enough to print the
                    // delivery block.
                    if (oDynOrderMember.get_sProp("SAName1").bIsNotNullOrEmpty() || 
                        oDynOrderMember.get_sProp("SAName2").bIsNotNullOrEmpty() ||
                        oDynOrderMember.get_sProp("SAStreet").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) +
                                  oDynOrderMember.get_sProp("SAName1") + "</div>";
                        if (oDynOrderMember.get_sProp("SAName2").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SAName2") + "</div>";
                        }
                        if (!bHideContact && oDynOrderMember.get_sProp("SAContactName").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SAContactName") + "</div>";
                        }
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SAStreet") + "</div>";
                        if (oDynOrderMember.get_sProp("SAStreet2").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SAStreet2") + "</div>";
                        }
                        if (oDynOrderMember.get_sProp("SAPostalCode").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SAPostalCode") + 
                                      "&nbsp;" + oDynOrderMember.get_sProp("SACity") + "</div>";
                        }
                        else {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("SACity") + "</div>";
                        }
                        sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("SACountry"), oDynOrderMember.get_lProp("DivisionNr"));
                        if (sCountryPostal.bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + sCountryPostal + "</div>";
                        }
                    }
                    break;
                case 2:
                    // Mirrors case 1 with the PA-prefixed payment address fields.
                    if (oDynOrderMember.get_sProp("PAName1").bIsNotNullOrEmpty() || 
                        oDynOrderMember.get_sProp("PAName2").bIsNotNullOrEmpty() ||
                        oDynOrderMember.get_sProp("PAStreet").bIsNotNullOrEmpty()) {
                        sReturn = sReturn + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) +
                                  oDynOrderMember.get_sProp("PAName1") + "</div>";
                        if (oDynOrderMember.get_sProp("PAName2").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PAName2") + "</div>";
                        }
                        if (!bHideContact && oDynOrderMember.get_sProp("PAContactName").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PAContactName") + "</div>";
                        }
                        sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PAStreet") + "</div>";
                        if (oDynOrderMember.get_sProp("PAStreet2").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PAStreet2") + "</div>";
                        }
                        if (oDynOrderMember.get_sProp("PAPostalCode").bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PAPostalCode") + 
                                      "&nbsp;" + oDynOrderMember.get_sProp("PACity") + "</div>";
                        }
                        else {
                            sReturn = sReturn + "<div>" + oDynOrderMember.get_sProp("PACity") + "</div>";
                        }
                        sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("PACountry"), oDynOrderMember.get_lProp("DivisionNr"));
                        if (sCountryPostal.bIsNotNullOrEmpty()) {
                            sReturn = sReturn + "<div>" + sCountryPostal + "</div>";
                        }
                    }
                    break;
            }
            return sReturn;
        }

        /// <summary>
        /// Looks up the country's postal text first for the given division in tdCountryPostals,
        /// then, if that gives nothing, for the country alone in tdCountries; when both are empty
        /// the result is empty and the caller prints no country line.
        /// </summary>
        private string msGetCountryPostal(ClientInfo oClientInfo, string sCountry, int lDivisionNr) {
            string sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", 
                "tdCountryPostals", "DivisionNr=" + lDivisionNr + " AND CountryID=" + DataTools.gsStr2Sql(sCountry));
            if (sCountryPostal.bIsNullOrEmpty()) {
                sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", 
                    "tdCountries", "CountryID=" + DataTools.gsStr2Sql(sCountry));
            }
            return sCountryPostal;
        }

        private string msBlockAddressTitle(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType) {
            // The title is added only when OrderPrintAddressTitleInBlock is enabled; it defaults
            // to off.
            if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPrintAddressTitleInBlock", false)) {
                return "";
            }
            int lAddressID = 0;
            // The address type selects which ID to read: AddressID, DeliveryAddressID or
            // PaymentAddressID; any other type keeps 0.
            switch (lType) {
                case 0:
                    lAddressID = oDynOrderMember.get_lProp("AddressID");
                    break;
                case 1:
                    lAddressID = oDynOrderMember.get_lProp("DeliveryAddressID");
                    break;
                case 2:
                    lAddressID = oDynOrderMember.get_lProp("PaymentAddressID");
                    break;
            }
            // An ID of 0, an unknown type or an empty AddrTitle all give an empty string.
            if (lAddressID == 0) {
                return "";
            }
            string sAddrTitle = DataMethods.gsGetDBValue(oClientInfo, "AddrTitle", "tdAddresses", "AddressID=" + lAddressID);
            if(sAddrTitle.bIsNullOrEmpty()) {
                return "";
            }
            sAddrTitle = Dictionary.gsTranslateUserLanguage(oClientInfo, sAddrTitle, oDynOrderMember.get_sProp("Language"));
            // The trailing space separates title and name, so a title Dr placed before Name1 reads
            // Dr followed by the name.
            sAddrTitle = sAddrTitle + " ";
            return sAddrTitle; 
        }

        /// <summary>
        /// Only the two name fields decide emptiness, so an address with a street but no names
        /// counts as empty and callers fall back to the main address; an lType other than 0, 1 or 2
        /// also counts as empty.
        /// </summary>
        private bool mbCheckAddressesEmpty(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType) {
            switch (lType) {
                case 0:
                    return 
                        (oDynOrderMember.get_sProp("Name1").bIsNullOrEmpty() &&
                         oDynOrderMember.get_sProp("Name2").bIsNullOrEmpty());
                case 1:
                    return 
                        (oDynOrderMember.get_sProp("SAName1").bIsNullOrEmpty() &&
                         oDynOrderMember.get_sProp("SAName2").bIsNullOrEmpty());
                case 2:
                    return 
                        (oDynOrderMember.get_sProp("PAName1").bIsNullOrEmpty() &&
                         oDynOrderMember.get_sProp("PAName2").bIsNullOrEmpty());
                default:
                    return true;
            }
        }

        /// <summary>
        /// Compares two addresses of the same order member field by field. 1 selects the
        /// SA-prefixed and 2 the PA-prefixed fields; any other value means the main address. Both
        /// names, both streets and the city must match as ordinal, case-sensitive strings; postal
        /// code, country and contact are not compared, so two addresses differing only in postal
        /// code count as equal.
        /// </summary>
        private bool mbCheckAddressesEqual(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType1, int lType2) {
            string sName1_1;
            string sName1_2;
            string sStreet1_1;
            string sStreet1_2;
            string sCity1;

            switch (lType1) {
                case 1:
                    sName1_1 = oDynOrderMember.get_sProp("SAName1");
                    sName1_2 = oDynOrderMember.get_sProp("SAName2");
                    sStreet1_1 = oDynOrderMember.get_sProp("SAStreet");
                    sStreet1_2 = oDynOrderMember.get_sProp("SAStreet2");
                    sCity1 = oDynOrderMember.get_sProp("SACity");
                    break;
                case 2:
                    sName1_1 = oDynOrderMember.get_sProp("PAName1");
                    sName1_2 = oDynOrderMember.get_sProp("PAName2");
                    sStreet1_1 = oDynOrderMember.get_sProp("PAStreet");
                    sStreet1_2 = oDynOrderMember.get_sProp("PAStreet2");
                    sCity1 = oDynOrderMember.get_sProp("PACity");
                    break;
                default:
                    sName1_1 = oDynOrderMember.get_sProp("Name1");
                    sName1_2 = oDynOrderMember.get_sProp("Name2");
                    sStreet1_1 = oDynOrderMember.get_sProp("Street");
                    sStreet1_2 = oDynOrderMember.get_sProp("Street2");
                    sCity1 = oDynOrderMember.get_sProp("City");
                    break;
            }

            string sName2_1;
            string sName2_2;
            string sStreet2_1;
            string sStreet2_2;
            string sCity2;

            switch (lType2) {
                case 1:
                    sName2_1 = oDynOrderMember.get_sProp("SAName1");
                    sName2_2 = oDynOrderMember.get_sProp("SAName2");
                    sStreet2_1 = oDynOrderMember.get_sProp("SAStreet");
                    sStreet2_2 = oDynOrderMember.get_sProp("SAStreet2");
                    sCity2 = oDynOrderMember.get_sProp("SACity");
                    break;
                case 2:
                    sName2_1 = oDynOrderMember.get_sProp("PAName1");
                    sName2_2 = oDynOrderMember.get_sProp("PAName2");
                    sStreet2_1 = oDynOrderMember.get_sProp("PAStreet");
                    sStreet2_2 = oDynOrderMember.get_sProp("PAStreet2");
                    sCity2 = oDynOrderMember.get_sProp("PACity");
                    break;
                default:
                    sName2_1 = oDynOrderMember.get_sProp("Name1");
                    sName2_2 = oDynOrderMember.get_sProp("Name2");
                    sStreet2_1 = oDynOrderMember.get_sProp("Street");
                    sStreet2_2 = oDynOrderMember.get_sProp("Street2");
                    sCity2 = oDynOrderMember.get_sProp("City");
                    break;
            }
            return
                (sName1_1 == sName2_1 && 
                 sName1_2 == sName2_2 && 
                 sStreet1_1 == sStreet2_1 &&
                 sStreet1_2 == sStreet2_2 &&
                 sCity1 == sCity2);
        }

        /// <summary>
        /// Builds up to two no-break lines joined by &lt;br&gt;: the price-unit note and the
        /// base-price note. Either can be missing, and with neither the result is an empty string.
        /// </summary>
        private string msPosTextAdd(ClientInfo oClientInfo, DynamicObject oDynOrderMember, DynamicObject oDynPosMember) {
            string sLanguage = oDynOrderMember.get_sProp("Language");
            string sPricePer="";
			decimal cPriceUnit = oDynPosMember.get_cProp("PriceUnit");
			// A PriceUnit of 0, below 0 or exactly 1 needs no note; for example PriceUnit 100 and
			// Unit kg fill $1 with 100 and $2 with the translated kg.
			if (cPriceUnit > 0 && cPriceUnit != 1) {
				string sText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Der Einzelpreis bezieht sich auf $1 $2", sLanguage);
				sText = StringFunctions.Replace(sText, "$1", DataTypeFunctions.gsCStr(cPriceUnit), true);
				sPricePer = "<nobr>" + StringFunctions.Replace(
					sText, "$2", 
					Dictionary.gsTranslateUserLanguage(oClientInfo, oDynPosMember.get_sProp("Unit"), sLanguage), true) + "</nobr>";
			}
            // cPriceUnit is reused for PriceBasePrice; any non-zero value, negative included, adds
            // the base-price note.
            cPriceUnit = oDynPosMember.get_cProp("PriceBasePrice");
			if (cPriceUnit != 0) {
				if (sPricePer.bIsNotNullOrEmpty()) {
					sPricePer = sPricePer + "<br>";
				}
				// PriceDecimals below 0 falls back to 2 decimals for the base price.
				int lDecimals = oDynPosMember.get_lProp("PriceDecimals");
				if (lDecimals<0) {
					lDecimals = 2;
				}
				string sText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Der Einzelpreis je $3 entspricht $1 $2", sLanguage);
				sText = StringFunctions.Replace(sText, "$1", cPriceUnit.gsFormatNumber(lDecimals), true);
				// $2 is the currency sign from tdCurrencies for the order's CurrUnit, $3 the
				// translated PriceBaseUnit.
				sText = StringFunctions.Replace(sText, "$2",
					DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit="+oDynOrderMember.get_sProp("CurrUnit").gs2Sql()), true);
				sPricePer = sPricePer + "<nobr>" + StringFunctions.Replace(sText, "$3", 
					Dictionary.gsTranslateUserLanguage(oClientInfo, oDynPosMember.get_sProp("PriceBaseUnit"), sLanguage), true) + "</nobr>";
			}

			return sPricePer;
        }

        /// <summary>
        /// OrderDate is used when gbDate accepts it, otherwise BookingDate, which is returned even
        /// if it is not a valid date either.
        /// </summary>
        private DateTime mdtGetOrderDate(DynamicObject oDynOrder) {
            DateTime dtOrderDate=oDynOrder.get_dtProp("OrderDate");
            if (!DataTypeFunctions.gbDate(dtOrderDate)) {
                dtOrderDate = oDynOrder.get_dtProp("BookingDate");
            }
            return dtOrderDate;    
        }

        /// <summary>
        /// Reads a quantity from the main position row in tdPurchaseOrderMainPos using a
        /// parameterized filter on MainPositionID; positions with MainPosID 0 give an empty string.
        /// </summary>
        private string msGetPosStateQuantity(ClientInfo oClientInfo, 
            BusinessTasks.Purchase.Orders.PurchaseOrder oOrder, BusinessTasks.Purchase.Orders.PurchaseOrderPos oPos,
            string sDataField) {
            string sValue="";
            int lMainPosID=oPos.oMember.get_lProp("MainPosID");
            if (lMainPosID == 0) {
                return "";
            }
            string sSource="tdPurchaseOrderMainPos";
            string sFilter="MainPositionID=@MainPosID";
            QueryParams QPs=new QueryParams(
                "MainPosID", lMainPosID);
            string sDBField;
            // The field name picks the column: State1, State2 or the expression State1-State2; any
            // other name returns an empty string.
            switch (sDataField) {
                case "cf_state1":
                    sDBField="State1";
                    break;
                case "cf_state2":
                    sDBField="State2";
                    break;
                case "cf_state1m2":
                    // For cf_state1m2 a main position whose Completed1 flag is set reports 0 at
                    // once, without reading the state columns.
                    if (DataMethods.gbGetDBValuePQ(oClientInfo, "Completed1", sSource, sFilter, QPs, false)) {
                        return "0";
                    }
                    sDBField="State1-State2";
                    break;
                default:
                    return "";
            }

            // A negative difference is clamped to 0 for cf_state1m2 only; State1 10 and State2 12
            // give -2, printed as 0, while negative State1 or State2 values are kept as they are.
            decimal cValue=DataMethods.gcGetDBValuePQ(oClientInfo, sDBField,sSource, 
                sFilter, QPs, 0);
            //Don"t show negative values in "restcount difference"
            if (cValue < 0 && sDataField == "cf_state1m2") {
                cValue = 0;
            }

            // Zero is returned as plain 0 without unit conversion or formatting.
            if (cValue == 0) {
                sValue="0";
            }
            else {
                // Quantities are converted into the position's Unit when it differs from BaseUnit;
                // the conversion writes its result back into cValue by reference, and the text is
                // then formatted with the position's QuantityDecimals.
                if(oPos.oMember.get_sProp("Unit") != oPos.oMember.get_sProp("BaseUnit")) {
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(
                        oClientInfo, cValue, oPos.oMember.get_sProp("Unit"), 
                        oPos.oMember.get_lProp("ProductID"), ref cValue);
                }
                sValue=cValue.gsFormatNumber(oPos.oMember.get_lProp("QuantityDecimals"));
            }
            return sValue;
        }

        /// <summary>
        /// Returns the description of the default payment's PaymentCondition from
        /// tdPaymentConditions; any exception on the way yields an empty string.
        /// </summary>
        private string msGetMainPaymentCondition(ClientInfo oClientInfo, BusinessTasks.Purchase.Orders.PurchaseOrder oOrder) {
            try {
                BusinessTasks.Purchase.Orders.PurchaseOrderPayment oPayment=oOrder.Payments.oDefaultPayment;
                return DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", 
                                                "tdPaymentConditions",
                                                "ConditionID=" +
                                                oPayment.oMember.get_lProp("PaymentCondition"));
            }
            catch {
                return "";
            }
        }

        private string msGetUStGParagraphText(ClientInfo oClientInfo, BusinessTasks.Purchase.Orders.PurchaseOrder oOrder) {
            // The base text is the PrintText of the tdTaxBusinessPartners row with SalesTax 0 and
            // TaxID equal to the order's Taxation.
            int lTaxation=oOrder.oMember.get_lProp("Taxation");
            string sText=DataMethods.gsGetDBValue(oClientInfo, "PrintText", 
                                                  "tdTaxBusinessPartners",
                                                  "SalesTax=0 And TaxID=" +
                                                  lTaxation);
            //If there is no own print text for the customer we use the general text 
            //if tax book (EU)"
            if (sText.bIsNullOrEmpty() && lTaxation == 2) {
                // Only Taxation 2 gets this fallback; other taxation values keep the empty text.
                sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "EUTaxPrintText");
            }
            // The section sign is turned into its HTML entity before translation, so dictionary
            // entries for this text must use the &sect; form.
            sText = StringFunctions.Replace(sText, "§", "&sect;");
            sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, oOrder.oMember.get_sProp("Language"));

            //Add tax notes for all tax rates
            foreach (BusinessTasks.Purchase.Orders.PurchaseOrderTax oTax in oOrder.Taxes) {
                // Each tax line of the order appends its tax key's PrintText, translated and
                // preceded by <br> only when text already exists; with base A and tax texts B,
                // empty and C the result is A<br>B<br>C.
                int lTaxKey=oTax.lTaxKey;
                string sTaxText=DataMethods.gsGetDBValue(oClientInfo, "PrintText", 
                                                         "tdTaxKeys",
                                                         "TaxKey=" + lTaxKey);
                if (sTaxText.bIsNotNullOrEmpty()) {
                    if (sText.bIsNotNullOrEmpty()) {
                        sText = sText + "<br>";
                    }
                    sText = sText + Dictionary.gsTranslateUserLanguage(oClientInfo, sTaxText,
                                                                       oOrder.oMember.get_sProp("Language"));
                }
            }
            return sText;
        }

        private void mReadNetWeight(ClientInfo oClientInfo, BusinessTasks.Purchase.Orders.PurchaseOrder oOrder) {
            // The order member's NetWeightSumCalc flag skips the calculation; otherwise
            // gbCalcOrderNetWeight runs for the whole order. The three net-weight fields call this
            // before reading NetWeightSum, NetWeight or NetWeightS.
            if (oOrder.oMember.get_bProp("NetWeightSumCalc", false)) {
                return;
            }
            BusinessTasks.Purchase.Orders.PurchaseOrderMethods.gbCalcOrderNetWeight(oClientInfo, oOrder);
        }

    }
}
