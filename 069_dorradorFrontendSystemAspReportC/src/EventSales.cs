/*
 * Fills custom report fields for sales order printouts from a report event hook. OnBefore reacts
 * only to data source type 4 and sends the call to one of three resolvers, chosen by the data
 * source name: order header, order position or order tax row. Each resolver takes the current
 * SalesOrder from the report's user parameters and switches on the lowercased DataField. It writes
 * the computed text to "Value" and a flag to "UseValue" on the event parameter; a false flag means
 * the report keeps its own value. The report's user parameters also hold a running total,
 * OrderCarrier, and its text, OrderCarrierText: the header field "ordersum" resets both and
 * several position fields add to them. Static helpers build HTML address blocks for the main,
 * delivery (SA-prefixed) and payment (PA-prefixed) addresses, and walk a fallback chain of tables
 * to find duty rate numbers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.AspSalesTools;
using dorrador.FrontendSystem.AspReports;
using dorrador.BusinessTasks.Sales.Orders;
using SalesOrderInfo = dorrador.FrontendApp.AspSalesTools.SalesOrderInfo;

namespace dorrador.FrontendSystem.AspReportCustomFields
{
    /// <summary>
    /// Hooks into the report events through ISysEvents2. OnBefore is the only handler with a body;
    /// the other event methods are empty.
    /// </summary>
    public class EventSales : ISysEvents2

    {

        #region ISysEvent Members

        /// <summary>
        /// Empty, so after-events leave bError and sMsg as the caller passed them.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            
        }


        /// <summary>
        /// Empty, so info events leave sMsg untouched.
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
            
        }


        /// <summary>
        /// bCancel and sMsg are never changed, so this handler never cancels the event. oParam is
        /// cast directly to DynamicObject, so a parameter of any other type throws
        /// InvalidCastException before anything else runs.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DynamicObject oDynParam = (DynamicObject)oParam;
            // The data source name is lowercased, so matching ignores case. A missing name becomes
            // "", which matches no case below.
            string sServiceName = oDynParam.get_sProp("DataSource", "").ToLower();
            int lServiceType = oDynParam.get_lProp("DataSourceType", 0);
            // Every data source type other than 4 returns here before the name is looked at, and
            // the parameter object is left as it arrived.
            if (lServiceType != 4) return;
            // An unknown data source name falls through without touching oDynParam, so Value and
            // UseValue keep whatever the caller had set.
            switch (sServiceName)
            {
                case "salesorder":
                    mGetSalesOrderField(oClientInfo, oDynParam);
                    break;
                case "salesorderpos":
                    mGetSalesOrderPosField(oClientInfo, oDynParam);
                    break;
                case "salesordertax":
                    mGetSalesOrderTaxField(oClientInfo, oDynParam);
                    break;
            }
        }

        /// <summary>
        /// Builds the running-total caption from a template. $1 is the accumulated OrderCarrier
        /// value formatted with two decimals, $2 the order's currency unit, $3 the currency sign
        /// and $4 the currency description. For example, with OrderCarrier 12.5, unit EUR and an
        /// empty template, the default "$1 $2" yields the amount with two decimals, a space, then
        /// EUR.
        /// </summary>
        private string msGetOrderCarrierText(string sTemplate, SmartReport oReport, SalesOrder oOrder)
        {
            if (string.IsNullOrEmpty(sTemplate)) sTemplate = "$1 $2";
            string sCurrUnit = oOrder.oMember.get_sProp("CurrUnit", "");
            string sCurrSign = string.Empty;
            string sCurrDesc = string.Empty;
            // The currency table is queried only when the template uses $3 or $4. If no row
            // matches the unit, sign and description stay empty, so those placeholders are simply
            // removed from the text.
            if (sTemplate.Contains("$3") || sTemplate.Contains("$4"))
            {
                // The columns are requested as CurrDesc then CurrSign, which is why index 0 is
                // read as the description and index 1 as the sign below.
                FastRecordset frs = DataMethods.gfrsGetFastRecordsetCache(oReport.oClientInfo, "CurrDesc, CurrSign", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql());
                if (!frs.EOF)
                {
                    sCurrDesc = frs[0].sValue;
                    sCurrSign = frs[1].sValue; 
                }
            }            
            // The amount comes from the report's user parameters rather than from a parameter of
            // this method. Callers must therefore store the new total before calling, as the
            // position cases do when they set OrderCarrier first.
            return sTemplate.Replace("$1", oReport.oUserParams.get_cProp("OrderCarrier",0).gsFormatNumber(2))
                .Replace("$2", sCurrUnit)
                .Replace("$3", sCurrSign)
                .Replace("$4", sCurrDesc);
        }

        /// <summary>
        /// Resolves header-level fields. With no current order it returns early and writes neither
        /// Value nor UseValue. Otherwise sValue starts empty and bUseValue true, so a matched case
        /// that finds no data still hands the report an empty value that it will use.
        /// </summary>
        private void mGetSalesOrderField(ClientInfo oClientInfo, DynamicObject oDynParam)
        {
            SmartReport oSmartReport = (SmartReport)oDynParam.get_oProp("SmartReport");
            // The order is expected under "CurrentSalesOrder" in the report's user parameters. If
            // the stored object is not a SalesOrder, the cast throws.
            SalesOrder oOrder = (SalesOrder)oSmartReport.oUserParams.get_oProp("CurrentSalesOrder");
            if (oOrder == null) return;
            string sValue = "";
            bool bUseValue = true;

            string sField = oDynParam.get_sProp("DataField", "").ToLower();
            // DataField is lowercased, so case labels must be lowercase to ever match.
            switch (sField)
            {
                // Resets the running total and its caption that the position fields "prices",
                // "discounts" and the two carrier cases build up. UseValue is false, so the report
                // still prints its own order sum. If this field is never evaluated, accumulation
                // starts from whatever total is already stored.
                case "ordersum":
                    oSmartReport.oUserParams.set_Prop("OrderCarrierText", string.Empty);
                    oSmartReport.oUserParams.set_Prop("OrderCarrier", 0);
                    bUseValue = false;
                    break;

                case "cf_userdesc":
                    {
                        // The user lookups all use the order's UserName property as key. An order
                        // without one passes "" to the lookup.
                        sValue = User.gsGetUserDesc(oClientInfo, oOrder.oMember.get_sProp("UserName", ""));
                        break;
                    }
                case "cf_useremail":
                    {
                        sValue = User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName", ""));
                        break;
                    }
                case "cf_userfax":
                    {
                        sValue = User.gsGetUserFax(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName", ""));
                        break;
                    }
                case "cf_usertelephone":
                    {
                        sValue = User.gsGetUserTelephone(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName", ""));
                        break;
                    }
                case "cf_usertitle":
                    {
                        // The title is read from tsUsers by matching UserInitials against the
                        // order's UserName, in the system data source rather than the default one.
                        sValue =  DataMethods.gsGetDBValue(oClientInfo, "UserAddrTitle", "tsUsers", "UserInitials=" + oOrder.oMember.get_sProp("UserName", "").gs2Sql(),
                            "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                        break;
                    }
                case "cf_addressline":
                    {
                        // The address line is a general property resolved for the order's
                        // DivisionNr, with "" when it is not set.
                        sValue = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "AddressLine", "", oOrder.oMember.get_lProp("DivisionNr",0));
                        break;
                    }
                case "cf_addresslinef":
                    {
                        // Same address line as cf_addressline, wrapped in a centered div with a
                        // bottom border and smaller font. The wrapper is produced even when the
                        // address line is empty.
                        sValue = "<div style='border-bottom:1px solid black;text-align:center;font-size:0.8em;'>" +
                            GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "AddressLine", "", oOrder.oMember.get_lProp("DivisionNr", 0)) +
                            "</div>";
                        break;
                    }
                case "cf_divisioncity":
                    {
                        sValue = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "City", "", oOrder.oMember.get_lProp("DivisionNr", 0));
                        break;
                    }
                case "cf_paymentconditionsblock":
                    {
                        // Both payment variants call the same helper; this one uses its default
                        // for the optional argument.
                        sValue = SalesOrderInfo.gsGetPaymentText(oClientInfo, oOrder); 
                        break;
                    }
                case "cf_paymentconditionsblockdiv":
                    {
                        // Same helper as cf_paymentconditionsblock, with the extra argument set to
                        // true.
                        sValue = SalesOrderInfo.gsGetPaymentText(oClientInfo, oOrder, true);
                        break;
                    }
                case "cf_addressblock":
                    {
                        // Type 0 selects the main address fields; no header and no address line
                        // are added.
                        sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);
                        break;
                    }
                case "cf_addressblockdelivery":
                    {
                        // Wenn die Lieferanschrift leer ist
                        // wird die Auftraggeberanschrift gedruckt
                        if (mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 1))
                        {
                            // Reached when SAName1 and SAName2 are both empty. The delivery street
                            // alone does not count, so a delivery address with only a street falls
                            // back to the main address here.
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);                            
                        }
                        else
                        {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 1, "", false);
                        }                       
                        break;
                    }
                case "cf_addressblockinvoice":
                    {
                        // Wenn die Kommissionsanschrift leer ist
                        // wird die Auftraggeberanschrift gedruckt
                        string sContactName = oOrder.oMember.get_sProp("ContactName", "");
                        // ContactName belongs to the main address (type 0). Type 2 prints
                        // PAContactName, so blanking ContactName affects only the fallback branch
                        // below.
                        if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_HideContactInInvoice", false))
                        {
                            oOrder.oMember.set_Prop("ContactName", "");
                        }
                        // The payment address counts as empty when PAName1 and PAName2 are both
                        // blank, and the main address is printed instead.
                        if (mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 2))
                        {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, "", false);                            
                        }
                        else
                        {
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 2, "", false);
                        }
                        // Restores the contact name because oOrder.oMember is shared with every
                        // later field on this order; without this step the blanked name would
                        // disappear from other address blocks.
                        oOrder.oMember.set_Prop("ContactName", sContactName);
                        break;
                    }
                case "cf_addressblockinvoicediv":
                    {
                        // Füge Rechnungsanschrift hinzu wenn diese vorhanden ist.
                        string sPurchaseAddressTxt = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseAddressCaption", "Rechnungsanschrift");
                        // The block is produced only when a payment address exists and differs
                        // from the main address. Otherwise sValue stays "" and UseValue stays
                        // true, so the report prints nothing for the field.
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 2)
                            && !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 0, 2))
                        {
                            // The caption comes from a general property (default given above), is
                            // translated into the order's language and underlined.
                            // msGetAddressBlock then wraps it in an em div.
                            string sHead = "<u>" + Dictionary.gsTranslateUserLanguage(oClientInfo, sPurchaseAddressTxt, oOrder.oMember.get_sProp("Language", "")) + "</u>";
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 2, sHead, false);
                        }
                        break;
                    }
                case "cf_addressblockdeliverydiv":
                    {
                        string sDeliveryAddressTxt = GeneralProperties.gsGetGeneralProperty(oClientInfo, "DeliveryAddressCaption", "Lieferanschrift");
                        // Same rule as the invoice div, for the delivery address: printed only
                        // when present and not equal to the main address.
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 1)
                            && !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 0, 1))
                        {
                            string sHead = "<u>" + Dictionary.gsTranslateUserLanguage(oClientInfo, sDeliveryAddressTxt, oOrder.oMember.get_sProp("Language", "")) + "</u>";
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 1, sHead, false);
                        }
                        break;

                    }
                case "cf_addressblockorderdivdelivery":
                    {
                        string sOrderAddressTxt = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber");
                        // Prints the main address (type 0) under the order caption, but only when
                        // a delivery address exists and differs from it. mbCheckAddressesEqual
                        // compares field by field, so passing 1,0 gives the same result as 0,1.
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 1)
                            && !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 1, 0))
                        {
                            string sHead = "<u>" + Dictionary.gsTranslateUserLanguage(oClientInfo, sOrderAddressTxt, oOrder.oMember.get_sProp("Language", "")) + "</u>";
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, sHead, false);
                        }
                        break;
                    }
                case "cf_addressblockorderdivinvoice":
                    {
                        string sOrderAddressTxt = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber");
                        // Payment-address counterpart of the case above: the main address is shown
                        // with a caption only when a differing payment address exists.
                        if (!mbCheckAddressesEmpty(oClientInfo, oOrder.oMember, 2)
                            && !mbCheckAddressesEqual(oClientInfo, oOrder.oMember, 2, 0))
                        {
                            string sHead = "<u>" + Dictionary.gsTranslateUserLanguage(oClientInfo, sOrderAddressTxt, oOrder.oMember.get_sProp("Language", "")) + "</u>";
                            
                            sValue = msGetAddressBlock(oClientInfo, oOrder.oMember, 0, sHead, false);
                        }
                        break;
                    }
                case "cf_mainpaymentcondition":
                    {
                        // Any failure while reading the default payment yields "", as
                        // msGetMainPaymentCondition catches all exceptions.
                        sValue = msGetMainPaymentCondition(oClientInfo, oOrder);
                        break;
                    }
                case "cf_ustgparagraph":
                     // Combines the tax-partner print text with the print texts of every tax key
                     // on the order; see msGetUStGParagraphText.
                     sValue = msGetUStGParagraphText(oClientInfo, oOrder);
                     break;                                
                case "cf_shipmentconddesc":
                    {
                        // The description is looked up only for a non-empty condition name, so an
                        // order without a shipment condition yields "".
                        string sCondition = oOrder.oMember.get_sProp("ShipmentCondition", "");
                        if (sCondition.bIsNotNullOrEmpty())
                            sValue = DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondDesc", "tdShipmentConditions", "ShipmentCondName=" + sCondition.gs2Sql());
                        break;
                    }

                case "cf_deliveryconddesc":
                    {
                        // Same pattern as the shipment condition, against the delivery condition
                        // table.
                        string sCondition = oOrder.oMember.get_sProp("DeliveryCondition", "");
                        if (sCondition.bIsNotNullOrEmpty())
                            sValue = DataMethods.gsGetDBValue(oClientInfo, "DeliveryCondDesc", "tdDeliveryConditions", "DeliveryCondName=" + sCondition.gs2Sql());
                        break;
                    }
                case "cf_signatureimageid":
                    {
                        // Returns the highest DocumentID that references this order and matches
                        // the type and signature flag values in the query. "TOP 1" is part of the
                        // field list and the ORDER BY is appended to the condition text, so this
                        // depends on the helper joining both into a single SELECT. With no match
                        // the result is "".
                        sValue = DataMethods.gsGetDBValue(oClientInfo, 
                            "TOP 1 dr.DocumentID", 
                            "tdDocumentReferences dr INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID", 
                            "dr.TypeID=8"
                            +" AND dr.ReferenceID="+oOrder.lOrderID.ToString()
                            +" AND d.IsSignature=-1  ORDER BY dr.DocumentID DESC");                        
                        break;
                    }
                case "cf_netweightsum":
                    {
                        // Ensures the order's net weights are calculated before the sum is read.
                        // In .NET numeric format syntax the pattern groups thousands and keeps at
                        // least one and at most four decimals, so 3 prints as 3.0.
                        mReadNetWeight(oClientInfo, oOrder);
                        sValue = StringFunctions.Format(oOrder.oMember.get_cProp("NetWeightSum", 0), "#,##0.0###");
                        break;
                    }

                // Unknown fields set UseValue false; Value is still written as "" below.
                default:
                    bUseValue = false;
                    break;
            }

            // Every path that gets past the early return ends here, so each known or unknown field
            // writes both properties.
            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue);
        }


        /// <summary>
        /// Resolves position-level fields. It needs a current order, a recordset positioned on a
        /// row, and a SalesOrderPos object in that row's oPosObject column. If any of these is
        /// missing it returns without writing Value or UseValue.
        /// </summary>
        private void mGetSalesOrderPosField(ClientInfo oClientInfo, DynamicObject oDynParam)
        {
            SmartReport oSmartReport = (SmartReport)oDynParam.get_oProp("SmartReport");
            SalesOrder oOrder = (SalesOrder)oSmartReport.oUserParams.get_oProp("CurrentSalesOrder");
            if (oOrder == null) return;
            Recordset oDataset = (Recordset)oDynParam.get_oProp("Recordset");
            if (oDataset == null || oDataset.EOF) return;
            SalesOrderPos oPos = null;
            try 
            { 
                // The catch covers a missing column as well as a value of the wrong type. Both end
                // the call silently, leaving the field to the report.
                oPos = (SalesOrderPos)oDataset["oPosObject"].Value; 
            }
            catch (Exception) 
            {
                return; 
            }
            string sValue = "";
            bool bUseValue = true;



            // The order's language drives every translation in this method, not the language of
            // the logged-in user's session.
            string sLanguage = oOrder.oMember.get_sProp("Language", "");
            // Reads the carrier caption template for this report. A row matches when its language
            // is the order's language or NULL, and its division is 0 or the order's division. The
            // lookup runs for every position field, even ones that never use the template, and is
            // served through the cached query helper.
            string sOrderCarrierText = DataMethods.gsGetDBValueCache(oClientInfo, "OrderCarrierText", "tdSmartReportDocuments", "SmartReportID=" + oSmartReport.lReportID.ToString()
                      + " AND (LanguageID = " + sLanguage.gs2Sql() + " OR LanguageID IS NULL)"
                      + " AND (DivisionNr = 0 OR DivisionNr = " + oOrder.oMember.get_lProp("DivisionNr",0).ToString()+")");

           
            string sField = oDynParam.get_sProp("DataField", "").ToLower();

            // Field names are lowercased here, just as in the header resolver.
            switch (sField)
            {
                case "cf_variantstext":
                    // Print call so force print variant info
                    oOrder.oMember.set_Prop("tmpPrintMode", true);
                    sValue = SalesOrderInfo.gsGetVariantsText(oClientInfo, oOrder, oPos, true);
                    break;

                case "cf_discountinfotext":
                    // Only positions with a non-zero Discount get a label. A charge-percent
                    // discount type is labelled "Aufschlag" and every other type "Rabatt"; "(%)"
                    // is appended directly, without a space.
                    if (oPos.oMember.get_cProp("Discount", 0) != 0)
                    {
                        if (oPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumPosExtType.wfPEXT_CHARGE_P)
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Aufschlag", sLanguage) + "(%)";
                        else
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Rabatt", sLanguage) + "(%)";
                    }
                    break;

                case "cf_postextadd":
                    // Returns up to two lines about price unit and base price; see msPosTextAdd.
                    sValue = msPosTextAdd(oClientInfo, oOrder.oMember, oPos.oMember);
                    break;

                case "cf_referenceprodtext":
                    // Printed only when the position has a reference number. The label comes from
                    // a general property, falls back to a fixed German default, is translated, and
                    // is followed by ": " and the number.
                    string sRef = oPos.oMember.get_sProp("ReferenceNumber", "");
                    if (sRef.bIsNotNullOrEmpty())
                    {
                        string sRefText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesPrint_CustomerPurchaseNumberText");
                        if (sRefText.bIsNullOrEmpty())
                        {
                            sRefText = "Ihre Artikelnummer";
                        }
                        sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sRefText, sLanguage)
                                 + ": " + sRef; 
                    }
                    break;

                case "cf_combinations":
                    {
                        // Both combination cases pass -1 as the fourth argument; the quantity-free
                        // variant also passes true.
                        sValue = SalesOrderInfo.gsGetCombinationsText(oClientInfo, oOrder, oPos, -1);
                        break;
                    }

                case "cf_combinationsnoquant":
                    {
                        sValue = SalesOrderInfo.gsGetCombinationsText(oClientInfo, oOrder, oPos, -1, true);
                        break;
                    }
            
                case "cf_deliverydatetext":
                    {
                        // The date is shown only when it is valid and differs from the order date
                        // (OrderDate, else BookingDate). The comparison uses full DateTime values,
                        // so a differing time of day also counts as different.
                        DateTime dDelDate = oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);
                        if( DataTypeFunctions.gbDate(dDelDate) )
                            if (oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue) != mdtGetOrderDate(oOrder.oMember))
                            {
                                sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Liefertermin", sLanguage) + ": " + dDelDate.ToShortDateString();
                            }
                        break;
                    }
                case "cf_deliverydatepostext":
                    {
                        // Compares with the order's DeliveryDate instead of its order date. When
                        // the order has no delivery date, its value is DateTime.MinValue, so any
                        // valid position date is printed.
                        DateTime dDelDate = oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);
                        if (DataTypeFunctions.gbDate(dDelDate))
                            if (oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue) != oOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue))
                            {
                                sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Liefertermin", sLanguage) + ": " + dDelDate.ToShortDateString();
                            }
                        break;
                    }
				// Prints the delivery week string for any valid position date, with no comparison
				// against order dates.
				case "cf_deliveryweek":
                    {
                        DateTime dDelDate = oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);

                        if (DataTypeFunctions.gbDate(dDelDate))
                        {
                            sValue = DataTypeFunctions.gsDateToWeek(dDelDate, 4);
                        }
                    
                        break;
                    }

                // The order's ShowDeliveryWeek flag picks the format: week string when set, short
                // date otherwise. An invalid position date gives "".
                case "cf_deliveryweekauto":
                    {
                        DateTime dDelDate = oPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);

                        if (DataTypeFunctions.gbDate(dDelDate))
                        {
                            if (oOrder.oMember.get_bProp("ShowDeliveryWeek", false))
                            {
                                sValue = DataTypeFunctions.gsDateToWeek(dDelDate, 4);
                            }
                            else
                            {
                                sValue = dDelDate.ToShortDateString();
                            }                            
                        }

                        break;
                    }

                case "cf_deliveryweektextauto":
                    {
                        // false compares the position date with the order date (or booking date).
                        sValue = msDeliveryWeekTextAuto(oClientInfo, oOrder, oPos, false);
                        break;                    
                    }

                case "cf_deliveryweektextauto2":
                    {
                        // true prefers the order's own delivery date as the comparison base when
                        // it is valid.
                        sValue = msDeliveryWeekTextAuto(oClientInfo, oOrder, oPos, true);
                        break;
                    }


                case "cf_quantityformula":
                    {
                        // Delegated to SalesOrderInfo with the order and the current position.
                        sValue = SalesOrderInfo.gsGetQuantityFormulaText(oClientInfo, oOrder, oPos);
                        break;
                    }

                case "cf_taxrate":
                    {
                        // Reads the rate for the position's TaxKey as a number and converts it to
                        // a plain string without currency or percent formatting. A key with no row
                        // returns whatever the helper gives for a missing value.
                        sValue = DataMethods.gcGetDBValue(oClientInfo, "TaxRate", "tdTaxKeys", "TaxKey=" + oPos.oMember.get_lProp("TaxKey", 0).ToString()).gsCStr();
                        break;
                    }
                case "cf_dutyratenumbertext":
                    {
                        // Shown only for the three listed taxation kinds and a real product
                        // (ProductID > 0). The number is read directly from the product master,
                        // without the country and variant fallback chain used by the two cases
                        // below.
                        int lTaxation = oOrder.oMember.get_lProp("Taxation", 0);
                        int lProdId = oPos.oMember.get_lProp("ProductID", 0);
                        if ((lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationEU_EU ||
                             lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationNonEU_EU ||
                             lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationEU_NonEU)
                            && lProdId > 0)                        
                        {
                            
                            string sDutyRate = DataMethods.gsGetDBValue(oClientInfo,
                                "DutyRateNumber", "tdProducts", "ProductID="+lProdId.ToString());
                            if (sDutyRate.bIsNotNullOrEmpty())
                            {                              
                                sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Zolltarif-Nr.", sLanguage) + ": " + sDutyRate;
                            }
                        }
                        break;
                    }

                case "cf_dutyratenumbersourcecountry":
                    {
                        string sCountry;
                        // The source country is the country of the position's warehouse address.
                        // If the warehouse or its address gives no country, the division's general
                        // "Country" property is used. A found number is prefixed with the country,
                        // e.g. country DE and number 1234 give "DE 1234".
                        int lWarehouseID = oPos.oMember.get_lProp("WarehouseID", 0);
                        sCountry = DataMethods.gsGetDBValue(oClientInfo, "Country", "tdWarehouses w INNER JOIN tdAddresses a ON w.AddressID=a.AddressID", "WarehouseID=" + lWarehouseID.ToString());
                        if (string.IsNullOrEmpty(sCountry))
                        {
                            sCountry = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Country", "", oClientInfo.oClientProperties.lDivisionNr, 0);
                        }
                        string sNumber = msGetDutyRateNumber(oClientInfo, sCountry, oPos);
                        if (!string.IsNullOrEmpty(sNumber)) sNumber = sCountry + " " + sNumber;
                        sValue = sNumber;

                        break;
                    }
                case "cf_dutyratenumbertargetcountry":
                    {
                        string sOwnCountry;
                        string sOwnGroup;
                        string sCountryGroup;

                        // The own country is found as in the source case, then the country groups
                        // of the own and the target country are compared.
                        int lWarehouseID = oPos.oMember.get_lProp("WarehouseID", 0);
                        sOwnCountry = DataMethods.gsGetDBValue(oClientInfo, "Country", "tdWarehouses w INNER JOIN tdAddresses a ON w.AddressID=a.AddressID", "WarehouseID=" + lWarehouseID.ToString());
                        if (string.IsNullOrEmpty(sOwnCountry)) 
                            sOwnCountry = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Country", "", oClientInfo.oClientProperties.lDivisionNr, 0);

                        sOwnGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroup",
                            "tdCountries", "CountryID="+sOwnCountry.gs2Sql());

                        // The delivery country is the target only when SACountry and SAName1 are
                        // both set; otherwise the main address Country is used.
                        string sCountry = oOrder.oMember.get_sProp("SACountry", "");
                        if (sCountry == "" || oOrder.oMember.get_sProp("SAName1", "") == "")
                            sCountry = oOrder.oMember.get_sProp("Country", "");

                        sCountryGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroup",
                            "tdCountries", "CountryID=" + sCountry.gs2Sql());

                        // An empty own group skips the group test, so two countries with no group
                        // are not treated as a match here.
                        if(!string.IsNullOrEmpty(sOwnGroup) && sOwnGroup == sCountryGroup) // Wenn sich das Land selber in der Länder Gruppe befindet ist keine Angabe nötig
                        {
                            sValue = string.Empty;
                        }
                        else if (sOwnCountry == sCountry) // Wenn das Land selbst ist keien Angabe nötig
                        {
                            sValue = string.Empty;    
                        }
                        else
                        {
                            // Only cross-country shipments get a number, looked up for the target
                            // country through msGetDutyRateNumber; that value carries no country
                            // prefix.
                            sValue = msGetDutyRateNumber(oClientInfo, sCountry, oPos);
                        
                        }

                        break;
                    }
                case "cf_origincountrytext":
                    {
                        // Uses the same taxation and product filter as cf_dutyratenumbertext. The
                        // origin country code from the product is turned into its description. If
                        // the description lookup finds nothing, the label is still printed,
                        // followed by an empty value.
                        int lTaxation = oOrder.oMember.get_lProp("Taxation", 0);
                        int lProdId = oPos.oMember.get_lProp("ProductID", 0);
                        if ((lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationEU_EU ||
                             lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationNonEU_EU ||
                             lTaxation == (int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationEU_NonEU)
                            && lProdId > 0)
                        {

                            string sCountry = DataMethods.gsGetDBValue(oClientInfo,
                                "OriginCountry", "tdProducts", "ProductID=" + lProdId.ToString());
                            if (sCountry.bIsNotNullOrEmpty())
                            {
                                sCountry = DataMethods.gsGetDBValue(oClientInfo,
                                            "CountryDesc", "tdCountries", "CountryID=" + sCountry.gs2Sql());
                                sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, "Ursprungsland", sLanguage) + ": " + sCountry;
                            }
                        }
                        break;
                    }
                case "cf_state1":
                case "cf_state2":
                case "cf_state1m2":
                    {
                        // The lowercased field name is passed on unchanged, since
                        // msGetPosStateQuantity switches on it.
                        sValue = msGetPosStateQuantity(oClientInfo, oOrder, oPos, sField);
                        break;
                    }
                case "prices":
                    {
                        // UseValue is false, so the report prints its own price. The case exists
                        // only to add PriceS to the running total for article and free positions,
                        // e.g. total 100 plus PriceS 25 gives 125. The caption is then rebuilt
                        // from the new total.
                        bUseValue = false;
                        int lAType = oPos.oMember.get_lProp("PosType", 0);
                        if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_FreePos
                            )
                        {
                            oSmartReport.oUserParams.set_Prop("OrderCarrier", oSmartReport.oUserParams.get_cProp("OrderCarrier", 0) + oPos.oMember.get_cProp("PriceS", 0));
                            oSmartReport.oUserParams.set_Prop("OrderCarrierText", msGetOrderCarrierText(sOrderCarrierText, oSmartReport, oOrder));
                        }
                        break;
                    }
                case "discounts":
                    {
                        // Adds DiscountS to the running total for article, free and extension
                        // positions; the report still prints its own value. A report that binds
                        // both "prices" and "discounts" adds price and discount for each position.
                        bUseValue = false;
                        int lAType = oPos.oMember.get_lProp("PosType",0);
                        if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_FreePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ExtPos)
                        {
                            oSmartReport.oUserParams.set_Prop("OrderCarrier", oSmartReport.oUserParams.get_cProp("OrderCarrier", 0) + oPos.oMember.get_cProp("DiscountS", 0));
                            oSmartReport.oUserParams.set_Prop("OrderCarrierText", msGetOrderCarrierText(sOrderCarrierText, oSmartReport, oOrder));
                        }
                        break;
                    }
                case "cf_pricesdiscounts":
                    {
                        // Display only, with no change to the running total. Article, free and
                        // text positions show PriceS + DiscountS, extension and package positions
                        // show only DiscountS, and every other type shows "".
                        int lAType = oPos.oMember.get_lProp("PosType",0);
                        if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_FreePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_TextPos)
                        {
                            sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0),
                                oOrder.oMember.get_sProp("CurrUnit", ""));
                        }
                        else if(lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ExtPos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePackage)
                        {
                            sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("DiscountS", 0),
                                oOrder.oMember.get_sProp("CurrUnit", ""));
                        }
                        break;
                    }
                case "cf_pricesdiscountscarrier":
                    {
                        // Same amounts as cf_pricesdiscounts, also added to the running total.
                        // Other position types add 0 yet still display a formatted zero. For
                        // example, PriceS 50 and DiscountS -5 add 45 and print 45 in the order's
                        // currency.
                        int lAType = oPos.oMember.get_lProp("PosType", 0);
                        decimal cCarrierAdd=0;
                        if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_FreePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_TextPos)
                        {
                            cCarrierAdd = oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0);
                        }
                        else if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ExtPos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePackage)
                        {
                            cCarrierAdd = oPos.oMember.get_cProp("DiscountS", 0);
                        }

                        oSmartReport.oUserParams.set_Prop("OrderCarrier", oSmartReport.oUserParams.get_cProp("OrderCarrier", 0) + cCarrierAdd);
                        oSmartReport.oUserParams.set_Prop("OrderCarrierText", msGetOrderCarrierText(sOrderCarrierText, oSmartReport, oOrder));

                        sValue = Currencies.gsCurrFormat(oClientInfo, cCarrierAdd,
                                oOrder.oMember.get_sProp("CurrUnit", ""));
                        break;
                    }
                case "cf_posunittextadd":
                    {
                        // The text appears only when the sale unit differs from the base unit. For
                        // example, unit Karton, conversion 12 and base unit Stk give "1 Karton
                        // enthält 12 Stk" before translation. UnitConversion is inserted as
                        // stored, without number formatting.
                        if (oPos.oMember.get_sProp("Unit", "") != oPos.oMember.get_sProp("BaseUnit", ""))
                        {                            
                            sValue = Dictionary.gsTranslateUserLanguageCache(oClientInfo, "1 $1 enthält $2 $3", sLanguage);
                            sValue = sValue.Replace("$1", Dictionary.gsTranslateUserLanguageCache(oClientInfo, oPos.oMember.get_sProp("Unit", ""), sLanguage));
                            sValue = sValue.Replace("$2", oPos.oMember.get_sProp("UnitConversion", ""));
                            sValue = sValue.Replace("$3", Dictionary.gsTranslateUserLanguageCache(oClientInfo, oPos.oMember.get_sProp("BaseUnit", ""), sLanguage));

                        }
                        else
                            sValue = string.Empty;
                        break;
                    }

                case "cf_pricesdiscountssum":
                    {
                        // PriceS + DiscountS for every position type, with no change to the
                        // running total.
                        sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0),
                                oOrder.oMember.get_sProp("CurrUnit", ""));
                        break;
                    }
                case "cf_pricesdiscountssumcarrier":
                    {
                        // Adds the type-dependent amount to the running total, like
                        // cf_pricesdiscountscarrier, but displays PriceS + DiscountS whatever the
                        // type. For extension or package positions the printed value can therefore
                        // differ from the amount added.
                        int lAType = oPos.oMember.get_lProp("PosType", 0);
                        decimal cCarrierAdd = 0;
                        if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_FreePos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_TextPos)
                        {
                            cCarrierAdd = oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0);
                        }
                        else if (lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ExtPos
                            || lAType == (int)PublicEnums.wfEnumPosTypes.wfPOT_ArticlePackage)
                        {
                            cCarrierAdd = oPos.oMember.get_cProp("DiscountS", 0);
                        }

                        oSmartReport.oUserParams.set_Prop("OrderCarrier", oSmartReport.oUserParams.get_cProp("OrderCarrier", 0) + cCarrierAdd);
                        oSmartReport.oUserParams.set_Prop("OrderCarrierText", msGetOrderCarrierText(sOrderCarrierText, oSmartReport, oOrder));

                        sValue = Currencies.gsCurrFormat(oClientInfo, oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0),
                                oOrder.oMember.get_sProp("CurrUnit", ""));
                        break;
                    }
                case "cf_alternativepostype":
                    {
                        // Only text positions get a label. AdditionalID selects the type
                        // description, "Alternativ:" is used when none is found, and the result is
                        // translated.
                        if ((int)PublicEnums.wfEnumPosTypes.wfPOT_TextPos == oPos.oMember.get_lProp("PosType", 0))
                        {
                            string sAlternativeTypeText = DataMethods.gsGetDBValue(oClientInfo, "TypeDesc", "tdSalesOrderPosAlternativeTypes", "TypeID=" + oPos.oMember.get_lProp("AdditionalID", 0));
                            if (sAlternativeTypeText.bIsNullOrEmpty())
                            {
                                sAlternativeTypeText = "Alternativ:";
                            }                            
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sAlternativeTypeText, sLanguage);
                        }
                        break;
                    }
                case "cf_netweight":
                    {
                        // Net weight fields first make sure the order-wide calculation has run,
                        // then format the position value with the same pattern as cf_netweightsum.
                        mReadNetWeight(oClientInfo, oOrder);
                        sValue = StringFunctions.Format(oPos.oMember.get_cProp("NetWeight", 0), "#,##0.0###");
                        break;
                    }
                case "cf_netweights":
                    {
                        mReadNetWeight(oClientInfo, oOrder);
                        sValue = StringFunctions.Format(oPos.oMember.get_cProp("NetWeightS", 0), "#,##0.0###");
                        break;
                    }

                // Unknown position fields set UseValue false; Value is still written as "".
                default:
                    bUseValue = false;
                    break;
            }

            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue);
        }

        /// <summary>
        /// Resolves fields of the tax rows. The TaxKey is read from the current recordset row, so
        /// the caller must position the recordset on the tax row being printed; an empty or missing
        /// recordset returns without output.
        /// </summary>
        private void mGetSalesOrderTaxField(ClientInfo oClientInfo, DynamicObject oDynParam)
        {
            SmartReport oSmartReport = (SmartReport)oDynParam.get_oProp("SmartReport");
            SalesOrder oOrder = (SalesOrder)oSmartReport.oUserParams.get_oProp("CurrentSalesOrder");
            if (oOrder == null) return;
            string sValue = "";
            bool bUseValue = true;
            Recordset oDataset = (Recordset)oDynParam.get_oProp("Recordset");
            if (oDataset == null || oDataset.EOF) return;

            string sField = oDynParam.get_sProp("DataField", "").ToLower();

            switch (sField)
            {
                case "cf_taxinfotext":
                    {
                        int lTaxKey = oDataset["TaxKey"].lValue;
                        // Tax-inclusive keys print the translated tax group description and skip
                        // the net/gross text.
                        if (Tax.glGetTaxCalculation(oClientInfo, lTaxKey) == (int)PublicEnums.wfEnuTaxTypTaxCalculation.wfTTG_TaxINCL)
                        {
                            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, Tax.gsGetTaxGroupDesc(oClientInfo, lTaxKey), oOrder.oMember.get_sProp("Language", ""));
                            break;
                        }
                        
                        // PriceType 0 counts as net; any other value gets the gross form of the
                        // tax info text.
                        bool bNet = (oOrder.oMember.get_lProp("PriceType", 0) == 0);
                        sValue = SalesOrderInfo.gsGetTaxInfoText(oClientInfo, bNet, oOrder.oMember.get_sProp("Language", ""));

                        break;
                    }
                default:
                    bUseValue = false;
                    break;
            }

            oDynParam.set_Prop("Value", sValue);
            oDynParam.set_Prop("UseValue", bUseValue);
        }

        /// <summary>
        /// Public static entry to the address block builder, so code outside this class can produce
        /// the same HTML.
        /// </summary>
        public static string gsGetAddressBlock(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType, string sHeader, bool bWithAddressLine)
        {
            return msGetAddressBlock(oClientInfo, oDynOrderMember, lType, sHeader, bWithAddressLine);
        }

        /// <summary>
        /// Builds the address as consecutive HTML div lines: an optional em-wrapped header, an
        /// optional address line, then the lines for lType. Type 0 always writes the name, street
        /// and city lines, even when they are empty. Types 1 and 2 write nothing unless SA/PA
        /// Name1, Name2 or Street is set, and any other lType yields only the header and address
        /// line. Field values are inserted into the HTML as stored.
        /// </summary>
        private static string msGetAddressBlock(ClientInfo oClientInfo, DynamicObject oDynOrderMember,int lType, string sHeader, bool bWithAddressLine)
        {
            string sValue = "";
            // One general switch hides contact names and departments in all three address types.
            bool bHideContact = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_HideContactInAllOrderTypes", false);
            // The address line is fetched even when bWithAddressLine is false; it is used only in
            // the next branch.
            string sAddressLine = GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "AddressLine", "", oDynOrderMember.get_lProp("DivisionNr",0));
            if (sHeader.bIsNotNullOrEmpty())
            {
                sValue = sValue + "<div><em>" + sHeader + "</em></div>";
            }

            if (bWithAddressLine)
            {
                sValue = sValue + "<div style='border-bottom:1px solid black;text-align:center;font-size:0.8em'>" + sAddressLine + "</div>";
            }

            string sCountryPostal;

            switch (lType)
            {
                case 0:
                    // The optional address title is put in front of Name1 on the same line.
                    sValue = sValue + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) + oDynOrderMember.get_sProp("Name1", "") + "</div>";
                    if (oDynOrderMember.get_sProp("Name2", "").bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("Name2", "") + "</div>";
                    }
                    
                    // The department is printed only when the property is on, the order has a
                    // ContactID, the department is found, and contacts are not hidden. A non-empty
                    // prefix gets a non-breaking space before the department.
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_ShowContactDepartment", false))
                    {
                        if (oDynOrderMember.get_lProp("ContactID", 0) > 0)
                        {
                            string sContactDep = DataMethods.gsGetDBValue(oClientInfo,
                            "cd.ContactDepartmentDesc", "tdContacts c  INNER JOIN tdContactDepartments cd on c.Department=cd.ContactDepartmentName",
                            "ContactID=" + oDynOrderMember.get_lProp("ContactID", 0).ToString(), "");
                            if (!bHideContact && sContactDep.bIsNotNullOrEmpty())
                            {
                                string sDeptPrefix = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesOrderPrint_ContactDepartmentPrefix");
                                sDeptPrefix = Dictionary.gsTranslateUserLanguage(oClientInfo, sDeptPrefix, oDynOrderMember.get_sProp("Language", ""));
                                if (sDeptPrefix.Length > 0) sDeptPrefix += "&nbsp;";
                                sValue = sValue + "<div>" + sDeptPrefix + sContactDep + "</div>";
                            }
                        }
                    }

                    if (!bHideContact && oDynOrderMember.get_sProp("ContactName", "").bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("ContactName", "") + "</div>";
                    }

                    // The street line is written even when Street is empty, unlike Street2.
                    sValue = sValue + "<div>" + oDynOrderMember.get_sProp("Street", "") + "</div>";
                    
                    if (oDynOrderMember.get_sProp("Street2", "").bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("Street2", "") + "</div>";
                    }
                                        
                    if (oDynOrderMember.get_sProp("PostalCode", "").bIsNotNullOrEmpty())
                    {
                         // Postal code and city are joined with a non-breaking space; without a
                         // postal code only the city is written.
                         sValue = sValue +"<div>" + oDynOrderMember.get_sProp("PostalCode", "") + "&nbsp;" + oDynOrderMember.get_sProp("City", "") + "</div>";
                    }
                    else
                    {
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("City", "")+"</div>";
                    }                    
                                                            
                    // The country line comes from the postal country name for the order's division
                    // and is left out when it resolves to "".
                    sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("Country", ""), oDynOrderMember.get_lProp("DivisionNr",0));
                    if (sCountryPostal.bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + sCountryPostal + "</div>";
                    }
                    break;

                case 1:
                    // Unlike mbCheckAddressesEmpty, this presence test also counts SAStreet, so a
                    // delivery address with only a street is printed here.
                    if (oDynOrderMember.get_sProp("SAName1", "").bIsNotNullOrEmpty() || oDynOrderMember.get_sProp("SAName2", "").bIsNotNullOrEmpty()
                        || oDynOrderMember.get_sProp("SAStreet", "").bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) + oDynOrderMember.get_sProp("SAName1", "") + "</div>";
                        if (oDynOrderMember.get_sProp("SAName2", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SAName2", "") + "</div>";
                        }
                        if (!bHideContact && oDynOrderMember.get_sProp("SAContactName", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SAContactName", "") + "</div>";
                        }
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SAStreet", "") + "</div>";
                        if (oDynOrderMember.get_sProp("SAStreet2", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SAStreet2", "") + "</div>";
                        }
                        if (oDynOrderMember.get_sProp("SAPostalCode", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SAPostalCode", "") + "&nbsp;" + oDynOrderMember.get_sProp("SACity", "") + "</div>";
                        }
                        else
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("SACity", "")+"</div>";
                        }
                        
                        sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("SACountry", ""), oDynOrderMember.get_lProp("DivisionNr",0));
                        if (sCountryPostal.bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + sCountryPostal + "</div>";
                        }
                    }
                    break;

                case 2:
                    // Same layout as the delivery block, using the PA-prefixed payment address
                    // fields and PAContactName.
                    if (oDynOrderMember.get_sProp("PAName1", "").bIsNotNullOrEmpty() 
                        || oDynOrderMember.get_sProp("PAName2", "").bIsNotNullOrEmpty()
                        || oDynOrderMember.get_sProp("PAStreet", "").bIsNotNullOrEmpty())
                    {
                        sValue = sValue + "<div>" + msBlockAddressTitle(oClientInfo, oDynOrderMember, lType) + oDynOrderMember.get_sProp("PAName1", "") + "</div>";
                        if (oDynOrderMember.get_sProp("PAName2", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PAName2", "") + "</div>";
                        }
                        if (!bHideContact && oDynOrderMember.get_sProp("PAContactName", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PAContactName", "") + "</div>";
                        }
                        sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PAStreet", "") + "</div>";
                        if (oDynOrderMember.get_sProp("PAStreet2", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PAStreet2", "") + "</div>";
                        }
                        if (oDynOrderMember.get_sProp("PAPostalCode", "").bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PAPostalCode", "") + "&nbsp;" + oDynOrderMember.get_sProp("PACity", "") + "</div>";
                        }
                        else
                        {
                            sValue = sValue + "<div>" + oDynOrderMember.get_sProp("PACity", "")+"</div>";
                        }
                                                
                        sCountryPostal = msGetCountryPostal(oClientInfo, oDynOrderMember.get_sProp("PACountry", ""), oDynOrderMember.get_lProp("DivisionNr",0));
                        if (sCountryPostal.bIsNotNullOrEmpty())
                        {
                            sValue = sValue + "<div>" + sCountryPostal + "</div>";
                        }
                    }
                    break;
            }

            return sValue;
        }

        /// <summary>
        /// Prefers a division-specific postal country name and falls back to the country master. An
        /// empty country code is still queried and normally yields "".
        /// </summary>
        private static string msGetCountryPostal(ClientInfo oClientInfo, string sCountry, int lDivisionNr)
        {
            string sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal",
                "tdCountryPostals", "DivisionNr=" + lDivisionNr.ToString()
                +" AND CountryID=" + DataTools.gsStr2Sql(sCountry));

            if (sCountryPostal.bIsNullOrEmpty())
            {
                sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal",
                "tdCountries", "CountryID=" + DataTools.gsStr2Sql(sCountry));
            }

            return sCountryPostal;
        }

        /// <summary>
        /// Returns the translated title of the stored address plus a trailing space, ready to
        /// prefix the name line. The general property must be enabled, and lType picks the main,
        /// delivery or payment address ID. An ID of 0, an unknown lType or an empty title gives "".
        /// </summary>
        private static string msBlockAddressTitle(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType)
        {
            if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPrintAddressTitleInBlock", false))
                return "";

            int lAddressID=0;

            switch (lType)
            {
                case 0:
                    lAddressID = oDynOrderMember.get_lProp("AddressID", 0);
                    break;
                case 1:
                    lAddressID = oDynOrderMember.get_lProp("DeliveryAddressID", 0);
                    break;
                case 2:
                    lAddressID = oDynOrderMember.get_lProp("PaymentAddressID", 0);
                    break;

            }

            if (lAddressID == 0)
            {
                return "";
            }
            string sValue = DataMethods.gsGetDBValue(oClientInfo, "AddrTitle",
                "tdAddresses", "AddressID="+lAddressID.ToString());

            if (sValue.bIsNullOrEmpty())
            {
                return "";
            }
            sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sValue, oDynOrderMember.get_sProp("Language", ""));
            sValue = sValue + " ";
            return sValue;
        }

        

        /// <summary>
        /// Checks only the two name fields of the chosen address; streets and cities are ignored.
        /// Any lType other than 0, 1 or 2 is reported as empty.
        /// </summary>
        private bool mbCheckAddressesEmpty(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType)
        {
            switch (lType)
            {
                case 0:
                    return oDynOrderMember.get_sProp("Name1", "").bIsNullOrEmpty() && oDynOrderMember.get_sProp("Name2", "").bIsNullOrEmpty();
                case 1:
                    return oDynOrderMember.get_sProp("SAName1", "").bIsNullOrEmpty() && oDynOrderMember.get_sProp("SAName2", "").bIsNullOrEmpty();
                case 2:
                    return oDynOrderMember.get_sProp("PAName1", "").bIsNullOrEmpty() && oDynOrderMember.get_sProp("PAName2", "").bIsNullOrEmpty();
                default:
                    return true;
            }
        }

        /// <summary>
        /// Two addresses count as equal when Name1, Name2, Street, Street2 and City match exactly
        /// (case-sensitive); postal code, country and contact are not compared. Any type other than
        /// 1 or 2 reads the main address fields.
        /// </summary>
        private bool mbCheckAddressesEqual(ClientInfo oClientInfo, DynamicObject oDynOrderMember, int lType1, int lType2)
        {
            string sName1_1, sName2_1, sStreet1_1, sStreet2_1, sCity1_1;
            switch (lType1)
            {
                case 1:
                    sName1_1 = oDynOrderMember.get_sProp("SAName1", "");
                    sName2_1 = oDynOrderMember.get_sProp("SAName2", "");
                    sStreet1_1 = oDynOrderMember.get_sProp("SAStreet", "");
                    sStreet2_1 = oDynOrderMember.get_sProp("SAStreet2", "");
                    sCity1_1 = oDynOrderMember.get_sProp("SACity", "");
                    break;
                case 2:
                    sName1_1 = oDynOrderMember.get_sProp("PAName1", "");
                    sName2_1 = oDynOrderMember.get_sProp("PAName2", "");
                    sStreet1_1 = oDynOrderMember.get_sProp("PAStreet", "");
                    sStreet2_1 = oDynOrderMember.get_sProp("PAStreet2", "");
                    sCity1_1 = oDynOrderMember.get_sProp("PACity", "");
                    break;
                default:
                    sName1_1 = oDynOrderMember.get_sProp("Name1", "");
                    sName2_1 = oDynOrderMember.get_sProp("Name2", "");
                    sStreet1_1 = oDynOrderMember.get_sProp("Street", "");
                    sStreet2_1 = oDynOrderMember.get_sProp("Street2", "");
                    sCity1_1 = oDynOrderMember.get_sProp("City", "");
                    break;
            }
            string sName1_2, sName2_2, sStreet1_2, sStreet2_2, sCity1_2;
            switch (lType2)
            {
                case 1:
                    sName1_2 = oDynOrderMember.get_sProp("SAName1", "");
                    sName2_2 = oDynOrderMember.get_sProp("SAName2", "");
                    sStreet1_2 = oDynOrderMember.get_sProp("SAStreet", "");
                    sStreet2_2 = oDynOrderMember.get_sProp("SAStreet2", "");
                    sCity1_2 = oDynOrderMember.get_sProp("SACity", "");
                    break;
                case 2:
                    sName1_2 = oDynOrderMember.get_sProp("PAName1", "");
                    sName2_2 = oDynOrderMember.get_sProp("PAName2", "");
                    sStreet1_2 = oDynOrderMember.get_sProp("PAStreet", "");
                    sStreet2_2 = oDynOrderMember.get_sProp("PAStreet2", "");
                    sCity1_2 = oDynOrderMember.get_sProp("PACity", "");
                    break;
                default:
                    sName1_2 = oDynOrderMember.get_sProp("Name1", "");
                    sName2_2 = oDynOrderMember.get_sProp("Name2", "");
                    sStreet1_2 = oDynOrderMember.get_sProp("Street", "");
                    sStreet2_2 = oDynOrderMember.get_sProp("Street2", "");
                    sCity1_2 = oDynOrderMember.get_sProp("City", "");
                    break;
            }
            return sName1_1 == sName1_2 && sName2_1 == sName2_2 && sStreet1_1 == sStreet1_2 && sStreet2_1 == sStreet2_2 && sCity1_1 == sCity1_2;

        }

        /// <summary>
        /// Produces up to two nobr-wrapped lines joined by &lt;br&gt;. The first appears when
        /// PriceUnit is positive and not 1, e.g. 100 with unit Stk reads "Der Einzelpreis bezieht
        /// sich auf 100 Stk" before translation. The second appears when PriceBasePrice is
        /// non-zero.
        /// </summary>
        private string msPosTextAdd(ClientInfo oClientInfo, DynamicObject oDynOrderMember, DynamicObject oDynPosMember)
        {
            string sLang = oDynOrderMember.get_sProp("Language", "");
            string sValue = "";
            decimal cPriceUnit = oDynPosMember.get_cProp("PriceUnit", 0);
            // A price unit of 0, a negative one or exactly 1 adds no line, since the unit price
            // then needs no note.
            if (cPriceUnit > 0 && cPriceUnit != 1)
            {
                string sPriceUnit = Dictionary.gsTranslateUserLanguage(oClientInfo, "Der Einzelpreis bezieht sich auf $1 $2", sLang);
                sPriceUnit = StringFunctions.Replace(sPriceUnit, "$1", cPriceUnit.gsCStr());
                sValue = "<nobr>" + StringFunctions.Replace(sPriceUnit, "$2", Dictionary.gsTranslateUserLanguage(oClientInfo, oDynPosMember.get_sProp("Unit", ""), sLang)) + "</nobr>";
            }
            // cPriceUnit is reused for the base price; from here on it no longer holds the price
            // unit.
            cPriceUnit = oDynPosMember.get_cProp("PriceBasePrice", 0);
            if (cPriceUnit != 0)
            {
                if (sValue.bIsNotNullOrEmpty()) sValue = sValue + "<br>";
                int lDecimals = oDynPosMember.get_lProp("PriceDecimals", 0);
                // A negative decimal count falls back to 2; zero is kept and prints the base price
                // without decimals.
                if (lDecimals < 0) lDecimals = 2;
                string sPriceUnit = Dictionary.gsTranslateUserLanguage(oClientInfo, "Der Einzelpreis je $3 entspricht $1 $2", sLang);
                sPriceUnit = StringFunctions.Replace(sPriceUnit, "$1", DataTypeFunctions.gsFormatNumber(cPriceUnit, lDecimals));
                // $2 is the currency sign of the order's currency, and $3 the translated base
                // unit.
                sPriceUnit = StringFunctions.Replace(sPriceUnit, "$2",
                    DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + oDynOrderMember.get_sProp("CurrUnit", "").gs2Sql()));

                sValue += "<nobr>" + StringFunctions.Replace(sPriceUnit, "$3", Dictionary.gsTranslateUserLanguage(oClientInfo, oDynPosMember.get_sProp("PriceBaseUnit", ""), sLang)) + "</nobr>";
            }

            return sValue;

        }

        /// <summary>
        /// new DateTime(0) equals DateTime.MinValue, so an order without a valid OrderDate falls
        /// back to BookingDate, which may itself be the minimum value.
        /// </summary>
        private DateTime mdtGetOrderDate(DynamicObject oDynOrder)
        {
            DateTime dDate = oDynOrder.get_dtProp("OrderDate", new DateTime(0));

            if (!DataTypeFunctions.gbDate(dDate))
            {
                dDate = oDynOrder.get_dtProp("BookingDate", new DateTime(0));
            }

            return dDate;
        }

        /// <summary>
        /// Reads state quantities of the position's main position from tdSalesOrderMainPos with a
        /// bound parameter. A position without MainPosID gives "". cf_state1m2 gives "0" when
        /// Completed1 is set and otherwise subtracts State2 from State1 in the query itself.
        /// </summary>
        private string msGetPosStateQuantity(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, string sDataField)
        {
            string sValue = "";
            int lMainPosID = oPos.oMember.get_lProp("MainPosID", 0);
            if (lMainPosID == 0)
                return "";
            
            string sTableName = "tdSalesOrderMainPos";
            string sWhere = "MainPositionID=@MainPosID";
            QueryParams oQueryParameter=new QueryParams("MainPosID",lMainPosID);
            string sField;
            switch (sDataField)
            {
                case "cf_state1":
                    sField="State1";
                    break;
                case "cf_state2":
                    sField = "State2";
                    break;
                case "cf_state1m2":
                    // A completed main position short-circuits to "0" before any quantity is read.
                    if (DataMethods.gbGetDBValuePQ(oClientInfo, "Completed1", sTableName, sWhere, oQueryParameter))
                    {
                        return "0";
                    }
                    sField = "State1-State2";
                    break;
                default:
                    return "";
            }

            decimal cValue=  DataMethods.gcGetDBValuePQ(oClientInfo, sField, sTableName, sWhere, oQueryParameter, 0);
            // Falsche Daten korrigieren
            if (cValue < 0 && sDataField == "cf_state1m2")
            {
                // A negative remainder is clamped, e.g. State1 10 and State2 12 give -2 and print
                // "0".
                cValue = 0;
            }
            // A zero value prints as "0" without unit conversion or decimal formatting.
            if (cValue == 0)
            {
                sValue = "0";
            }
            else
            {
                if (oPos.oMember.get_sProp("Unit", "") != oPos.oMember.get_sProp("BaseUnit", ""))
                {
                    // When the sale unit differs from the base unit, the value is converted into
                    // the position's Unit and written back into cValue by reference before
                    // formatting.
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cValue,
                        oPos.oMember.get_sProp("Unit", ""), oPos.oMember.get_lProp("ProductID", 0), ref cValue);
                }
                // Formatted with the position's QuantityDecimals, which default to 0 when missing.
                sValue = DataTypeFunctions.gsFormatNumber(cValue, oPos.oMember.get_lProp("QuantityDecimals",0));
            }

            return sValue;
        }

        
        /// <summary>
        /// Looks up the description of the default payment's condition ID. Any exception while
        /// reading the payment or running the query yields "".
        /// </summary>
        private string msGetMainPaymentCondition(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            try
            {
                SalesOrderPayment oPayment = oOrder.Payments.oDefaultPayment;
                return DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", "tdPaymentConditions", "ConditionID=" + oPayment.oMember.get_lProp("PaymentCondition", 0).ToString());
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Starts with the tax-partner print text for the order's taxation kind and falls back to
        /// the EUTaxPrintText property only for the EU_EU kind. The text is translated, then the
        /// translated print text of every tax key on the order is appended, separated by
        /// &lt;br&gt;. Tax entries sharing a key add the same text more than once.
        /// </summary>
        private string msGetUStGParagraphText(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            int lTaxation=oOrder.oMember.get_lProp("Taxation", 0);
            string sText = DataMethods.gsGetDBValue(oClientInfo, "PrintText", "tdTaxBusinessPartners",
                "SalesTax=-1 And TaxID="+lTaxation.ToString());
            //-_TaxationEU_EU UGP. Paragraoh ist nicht in PrintText hinterlegt. Daher ist das default in GP EUTaxPrintText anzugeben.
            if (sText.bIsNullOrEmpty() && lTaxation==(int)PublicEnums.wfEnuTaxTypTaxation.wfTTG_TaxationEU_EU)
            {
                sText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "EUTaxPrintText");
            } 
                        
            // The section sign is turned into an HTML entity before translation, so the dictionary
            // key must hold "&sect;".
            sText = StringFunctions.Replace(sText, "§", "&sect;");
            
            
            // Translation runs after the section sign is replaced, so the dictionary is searched
            // with the entity form.
            sText = Dictionary.gsTranslateUserLanguage(oClientInfo, sText, oOrder.oMember.get_sProp("Language", ""));

            foreach (SalesOrderTax oTax in oOrder.Taxes)
            {
                int lTaxKey = oTax.lTaxKey;
                string sTaxText = DataMethods.gsGetDBValue(oClientInfo, "PrintText", "tdTaxKeys", "TaxKey=" + lTaxKey.ToString());
                if (sTaxText.bIsNotNullOrEmpty())
                {
                    // The <br> is added only when text already exists, so the result never starts
                    // with a line break.
                    if (sText.bIsNotNullOrEmpty())
                    {
                        sText += "<br>";
                    }

                    sText += Dictionary.gsTranslateUserLanguage(oClientInfo, sTaxText, oOrder.oMember.get_sProp("Language",""));
                }
            }

            return sText;

        }

        /// <summary>
        /// Returns "" unless the order's ShowDeliveryDate is set and the position has a valid
        /// delivery date. The base date is the order's delivery date when bUseOrderDeliveryDate is
        /// true and that date is valid, else OrderDate, else BookingDate. Depending on
        /// ShowDeliveryWeek, a week label or a date label is printed only when it differs from the
        /// base.
        /// </summary>
        private string msDeliveryWeekTextAuto(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, bool bUseOrderDeliveryDate)
        {
            if (!oOrder.oMember.get_bProp("ShowDeliveryDate", false))
            {
                return "";
            }

            DateTime dDelivery = oPos.oMember.get_dtProp("DeliveryDate", new DateTime(0));
            if (!DataTypeFunctions.gbDate(dDelivery))
            {
                return "";
            }

            DateTime dBase = oOrder.oMember.get_dtProp("OrderDate", new DateTime(0));
            if (bUseOrderDeliveryDate)
            {
                DateTime dOrderDel = oOrder.oMember.get_dtProp("DeliveryDate", new DateTime(0));
                if (DataTypeFunctions.gbDate(dOrderDel)) dBase = dOrderDel;
            }
            if (!DataTypeFunctions.gbDate(dBase))
            {
                dBase = oOrder.oMember.get_dtProp("BookingDate", new DateTime(0));
            }
        
            // In week mode, two dates in the same week give the same week string, so a delivery
            // later in the ordering week prints nothing.
            if (oOrder.oMember.get_bProp("ShowDeliveryWeek", false))
            {
                string sValue = DataTypeFunctions.gsDateToWeek(dDelivery, 4);
                string sValue2 = DataTypeFunctions.gsDateToWeek(dBase, 4);
                if (sValue == sValue2)
                {
                    return "";
                }
                else
                    return Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferwoche", oOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
            }
            else
            {
                // In date mode the full DateTime values are compared, so a differing time of day
                // is enough to print the date.
                if (dDelivery == dBase)
                {
                    return "";
                }
                else
                    return Dictionary.gsTranslateUserLanguage(oClientInfo, "Liefertermin", oOrder.oMember.get_sProp("Language", "")) + ": " + dDelivery.ToShortDateString();
            }
        }

        /// <summary>
        /// Skips the calculation when the order is already flagged NetWeightSumCalc. This method
        /// does not set the flag; the order-wide calculation is delegated to SalesOrderMethods.
        /// </summary>
        private void mReadNetWeight(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            if (oOrder.oMember.get_bProp("NetWeightSumCalc", false))
                return;           

            BusinessTasks.Sales.Orders.SalesOrderMethods.gbCalcOrderNetWeight(oClientInfo, oOrder);
        }

        /// <summary>
        /// For a position with variants, each variant is looked up, duplicates are dropped and the
        /// numbers are joined with ", ". For example, variants giving A, A and B yield "A, B". Each
        /// variant lookup already falls back to the product-level chain. Positions without variants
        /// use the product lookup directly.
        /// </summary>
        private string msGetDutyRateNumber(ClientInfo oClientInfo, string sCountry, SalesOrderPos oPos)
        {
            int lProdID, lVariantID;           
            string sNumber, sCountryGroup;
            string sReturn = string.Empty;
            List<string> oList = new List<string>();

            lProdID = oPos.oMember.get_lProp("ProductID", 0);
            // The target country's group is looked up once and shared by every variant lookup
            // below.
            sCountryGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroup",
                            "tdCountries", "CountryID=" + sCountry.gs2Sql());
            foreach (SalesOrderPosVar oVar in oPos.Variants)
            {
                lVariantID = oVar.oMember.get_lProp("VariantID", 0);
                sNumber = msGetDutyRateNumber(oClientInfo, sCountry, lProdID, lVariantID, sCountryGroup);

                if (!oList.Contains(sNumber)) oList.Add(sNumber);
            }

            foreach (string sItem in oList)
            { 
                if (string.IsNullOrEmpty(sReturn)) sReturn = sItem; else sReturn = sReturn + ", " + sItem; 
            }
            
                // When variants exist, their joined result is returned even if it is empty, and
                // the product lookup below is not run again.
                if (oPos.Variants.Count() > 0) return sReturn;
                 
            return msGetDutyRateNumber(oClientInfo, sCountry, lProdID, 0, sCountryGroup);
        }

        /// <summary>
        /// Walks a fallback chain and returns the first non-empty number. For a variant ID above 0
        /// the order is: country-specific variant entry, country-group variant entry, variant
        /// master. Then for the product: country-specific entry with VariantID 0, country-group
        /// entry, product master. Group steps are skipped when the group is empty, and "" is
        /// returned when nothing matches.
        /// </summary>
        private string msGetDutyRateNumber(ClientInfo oClientInfo, string sCountry, int lProductID, int lVariantID, string sCountryGroup)
        {
            string sNumber;

            if (lVariantID > 0)
            {
                //Variantenzolltarifnummer prüfen
                sNumber = DataMethods.gsGetDBValue(oClientInfo,
                "DutyRateNumber", "tdDutyRateNumbers",
                "CountryID=" + sCountry.gs2Sql() + " AND VariantID = " + lVariantID.ToString());
                if (!string.IsNullOrEmpty(sNumber)) return sNumber;

                //Länder Tanife prüfen
                if (!string.IsNullOrEmpty(sCountryGroup))
                {
                    sNumber = DataMethods.gsGetDBValue(oClientInfo,
                    "DutyRateNumber", "tdDutyRateNumbers",
                    "CountryGroupName=" + sCountryGroup.gs2Sql() + " AND VariantID = " + lVariantID.ToString());
                    if (!string.IsNullOrEmpty(sNumber)) return sNumber;
                }

                sNumber = DataMethods.gsGetDBValue(oClientInfo,
                "DutyRateNumber", "tdProductVariants",
                "VariantID=" + lVariantID.ToString());
                if (!string.IsNullOrEmpty(sNumber)) return sNumber;
            }

            //Standard Artikelzolltarifnummer prüfen
            sNumber = DataMethods.gsGetDBValue(oClientInfo,
                "DutyRateNumber", "tdDutyRateNumbers",
                "CountryID=" + sCountry.gs2Sql() + " AND VariantID = 0 AND ProductID=" + lProductID.ToString());
            // Product-level entries are stored with VariantID 0, which keeps them apart from the
            // variant rows checked above.
            if (!string.IsNullOrEmpty(sNumber)) return sNumber;

            //Länder Tanife prüfen
            if (!string.IsNullOrEmpty(sCountryGroup))
            {
                sNumber = DataMethods.gsGetDBValue(oClientInfo,
                "DutyRateNumber", "tdDutyRateNumbers",
                "CountryGroupName=" + sCountryGroup.gs2Sql() + " AND VariantID = 0 AND ProductID=" + lProductID.ToString());
                if (!string.IsNullOrEmpty(sNumber)) return sNumber;
            }

            //Zolltarifnummer aus Artikelstamm prüfen
            sNumber = DataMethods.gsGetDBValue(oClientInfo,
                "DutyRateNumber", "tdProducts",
                "ProductID=" + lProductID.ToString());
            // The product master is the last source; a product without a number there ends the
            // chain with "".
            if (!string.IsNullOrEmpty(sNumber)) return sNumber;

            return string.Empty;            
        }

        #endregion
    }
}
