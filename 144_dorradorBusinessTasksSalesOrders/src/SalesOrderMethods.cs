/*
 * Static operations on sales orders: assigning a customer or prospect with their addresses,
 * contact and payment; recalculating sums, discounts, taxes, turnover and payments; copying or
 * re-addressing orders; and renumbering, sorting and refreshing prices, texts and weights. State
 * lives in the oMember property bags of orders and positions, so methods pass results to each
 * other through property names such as PriceS, DiscountS, tmpSumLevel and Turnover. Lookups run
 * through DataMethods queries, and many steps raise before or after SysEvents that can cancel,
 * veto or change values. gbRecalcOrder derives the sums that payment, target-price and copy code
 * read later, so it is run after price or quantity changes, as gbSetTargetPrice and
 * gbSetProductProductMandatory do.
 */
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// The class has only static members and no fields, so every call works solely on the
    /// ClientInfo and the order or position objects passed in, plus the database and general
    /// properties it reads.
    /// </summary>
    public class SalesOrderMethods
    {
        /// <summary>
        /// Shortest gbSetCustomer overload: not from a prospect, payment conditions replaced, no
        /// explicit invoice recipient. Each overload in the chain supplies one more default (false,
        /// false, 0) and forwards to the next, ending in the six-argument version.
        /// </summary>
        public static bool gbSetCustomer(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lCustomerID)
        {
            return gbSetCustomer(oClientInfo, oSalesOrder, lCustomerID, false);
        }

        public static bool gbSetCustomer(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lCustomerID, bool bFromProspect)
        {
            return gbSetCustomer(oClientInfo, oSalesOrder, lCustomerID, bFromProspect, false);
        }

        /// <summary>
        /// Adds bKeepPaymentConditions: when true, the Payments collection is left as it is even if
        /// a payment condition is found for the customer, and the result is then true unless the
        /// after event vetoes.
        /// </summary>
        public static bool gbSetCustomer(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lCustomerID, bool bFromProspect, bool bKeepPaymentConditions)
        {
            return gbSetCustomer(oClientInfo, oSalesOrder, lCustomerID, bFromProspect, bKeepPaymentConditions, 0);
        }

        /// <summary>
        /// Copies a customer's master and address data into the order header, then derives delivery
        /// and payment addresses, invoice-recipient data, contact, payment, delivery and shipment
        /// conditions, order state, warehouse and project cost data. lCustomerID -1 re-applies the
        /// order's current CustomerID; lInvoiceTo greater than 0 overrides the customer's
        /// InvoiceTo. Returns false when the customer row is missing or the after event vetoes,
        /// returns the handler's Result when the before event cancels, and otherwise returns
        /// gbSetPayment's result or true. Exceptions are logged and rethrown.
        /// </summary>
        public static bool gbSetCustomer(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lCustomerID, bool bFromProspect, bool bKeepPaymentConditions, int lInvoiceTo)
        {
            Recordset oRS;
            string[] sFields;
            string sC;
            string sTmpMatchcode = "";
            string sErrorMessage = "";

            try
            {
                int i;
                int lCustDefaultShipmentAddressID;
                int lCustDefaultPaymentAddressID;
                int lPaymentCondition;
                int lActualState;
                bool bResult;
                // The parameter bag lets a before-event handler inspect the call and take over
                // completely. lInvoiceTo is not part of the bag, so a handler cannot see an
                // explicit invoice recipient.
                DynamicObject oParameters = new DynamicObject();
                oParameters.set_Prop("Order", oSalesOrder);
                oParameters.set_Prop("CustomerID", lCustomerID);
                oParameters.set_Prop("FromProspect", bFromProspect);
                oParameters.set_Prop("KeepPaymentConditions", bKeepPaymentConditions);

                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "SetCustomer", "", oParameters);
                // A handler that sets Cancel ends the call before any field is read or written; if
                // it sets Cancel without Result, the call returns false.
                if (oParameters.get_bProp("Cancel", false)) return oParameters.get_bProp("Result", false);

                // Columns read from the customer joined with its address row. Most are copied
                // verbatim into order properties of the same name; a few are renamed or treated
                // specially in the loop below. tdCustomers.AddressID is qualified because both
                // joined tables have an AddressID column. The array has 40 entries.
                sFields = new string[] {"tdCustomers.AddressID", "CustomerID", "CustomerGroup", "Name1", "Name2", "Street", "Street2",
                                    "Country", "PostalCode", "City", "Taxation", "CurrencyUnit", "PriceType", "CustomerNumber", "Matchcode",
                                    "MatchcodeAdd", "TaxEUCountry", "EUVATNumber", "TourID", "PaymentConditions", "Language", "POBox", "POPostalCode",
                                    "POCity", "SalesDistrictID", "DeliveryCondition", "ShipmentCondition", "Representative", "CostCenter", "CostObjective",
                                    "RevenueCode", "InvoiceTo", "CentralTransactor", "PartDelivery", "DefaultWarehouse", "Division", "IsPrivateAddress",
                                    "AddrTitle", "AddrContactTitle", "BuyerReference"};

                // -1 is a sentinel for re-applying the customer already on the order. The before
                // event above was raised with the unresolved value, so handlers see -1 in that
                // case.
                if (lCustomerID == -1) lCustomerID = oSalesOrder.oMember.get_lProp("CustomerID", 0);

                // The where clause both joins the two tables and filters by CustomerID. Because
                // the customer must have a matching address row, a customer whose AddressID points
                // nowhere is treated as not found.
                oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, StringFunctions.Join(sFields, ","),
                "tdCustomers,tdAddresses", ("tdCustomers.AddressID=tdAddresses.AddressID AND CustomerID=" + lCustomerID),
                "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // No row means no customer or no linked address: an error is recorded, false is
                // returned, and the order keeps all the fields it had before.
                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Ermittlung des Kunden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                // UBound gives the last index, so the loop below runs over indices 0 to lUpper
                // inclusive and visits every requested column exactly once.
                int lUpper = BasicFunctions.UBound(sFields);
                i = 0;

                while (i <= lUpper)
                {

                    // Three database columns are stored under different order property names:
                    // CurrencyUnit as CurrUnit, EUVATNumber as VATNumber and DefaultWarehouse as
                    // ConsignmentWarehouse. Every other column keeps its own name, which is also
                    // the key used by the branches below.
                    switch (sFields[i])
                    {
                        case "CurrencyUnit":
                            sC = "CurrUnit";
                            break;
                        case "EUVATNumber":
                            sC = "VATNumber";
                            break;
                        case "DefaultWarehouse":
                            sC = "ConsignmentWarehouse";
                            break;
                        default:
                            sC = sFields[i];
                            break;
                    }

                    // Matchcode is combined with MatchcodeAdd as 'Matchcode - MatchcodeAdd' when
                    // the addition is not NULL, then cut to 100 characters; for example 'ABC' and
                    // 'NORTH' give 'ABC - NORTH'. MatchcodeAdd itself is still copied separately
                    // on its own iteration.
                    if (sC == "Matchcode")
                    {
                        sTmpMatchcode = oRS.get_Fields("Matchcode").sValue;
                        if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("MatchcodeAdd").Value)) sTmpMatchcode = sTmpMatchcode + " - " + oRS.get_Fields("MatchcodeAdd").sValue;

                        oSalesOrder.oMember.set_Prop(sC, dorrador.Sys.Tools.StringFunctions.Left(sTmpMatchcode, 100));
                    }
                    else if (sC == "Representative")
                    {

                        // The Representative column is not stored as such. A non-NULL value sets
                        // RepresentativeID and looks up that representative's RepresentativeGroup;
                        // when NULL, both properties keep whatever value the order already had.
                        if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("Representative").Value))
                        {
                            oSalesOrder.oMember.set_Prop("RepresentativeID", oRS.get_Fields("Representative").lValue);
                            oSalesOrder.oMember.set_Prop("RepresentativeGroup", dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroup", "tdRepresentatives", ("RepresentativeID=" + oRS.get_Fields("Representative").lValue), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
                        }
                    }
                    else if (sC == "Division")
                    {
                        // The customer's division is adopted only when it is non-zero, the
                        // SalesOrderSetCustomerDivision property is on, and OrderState is 0. In
                        // every other case DivisionNr stays unchanged and no Division property is
                        // written at all.
                        if (oRS.get_Item("Division").lValue != 0 && dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderSetCustomerDivision", false, 0, 0))
                        {
                            if (oSalesOrder.oMember.get_lProp("OrderState", 0) == 0)
                            {
                                oSalesOrder.oMember.set_Prop("DivisionNr", oRS.get_Item("Division").lValue);
                            }
                        }
                    }
                    else if (sC == "tdCustomers.AddressID")
                    {
                        // The qualified column name cannot be used as a property key, so the value
                        // is read through the plain AddressID field and stored as AddressID.
                        oSalesOrder.oMember.set_Prop("AddressID", oRS.get_Fields("AddressID").lValue);
                    }
                    else if (dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields(sFields[i]).Value))
                    {
                        oSalesOrder.oMember.set_Prop(sC, "");
                    }
                    else
                    {
                        oSalesOrder.oMember.set_Prop(sC, oRS.get_Fields(sFields[i]).Value);
                    }

                    i++;
                }

                // Applied after the loop so an explicit invoice recipient from the caller wins
                // over the customer's own InvoiceTo column copied above.
                if (lInvoiceTo > 0) oSalesOrder.oMember.set_Prop("InvoiceTo", lInvoiceTo);

                // For private addresses the name lines are rebuilt from Name1, Name2 and the two
                // title columns by gGetPrivateAddressLines, replacing the raw names the loop
                // copied.
                if (oRS.get_Item("IsPrivateAddress").bValue)
                {
                    string name1 = "";
                    string name2 = "";

                    SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref name1, ref name2);

                    oSalesOrder.oMember.set_Prop("Name1", name1);
                    oSalesOrder.oMember.set_Prop("Name2", name2);
                }

                // A customer without a language falls back to the session language, so Language is
                // never empty when gbInitTexts runs below.
                if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("Language", "")))
                    oSalesOrder.oMember.set_Prop("Language", oClientInfo.oClientProperties.sCurrentLanguage);

                // When the customer has a PO box, the street address moves into the SA* properties
                // (the ones gbSetDeliveryAddress writes) and the main address is rewritten to the
                // box: Street becomes the PO box, Street2 is cleared, and PostalCode and City take
                // the PO values only when those are non-empty. Country is copied to SACountry and
                // stays unchanged itself.
                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POBox", "")))
                {
                    oSalesOrder.oMember.set_Prop("SAName1", oSalesOrder.oMember.get_sProp("Name1", ""));
                    oSalesOrder.oMember.set_Prop("SAName2", oSalesOrder.oMember.get_sProp("Name2", ""));
                    oSalesOrder.oMember.set_Prop("SAStreet", oSalesOrder.oMember.get_sProp("Street", ""));
                    oSalesOrder.oMember.set_Prop("SAStreet2", oSalesOrder.oMember.get_sProp("Street2", ""));
                    oSalesOrder.oMember.set_Prop("SAPostalCode", oSalesOrder.oMember.get_sProp("PostalCode", ""));
                    oSalesOrder.oMember.set_Prop("SACity", oSalesOrder.oMember.get_sProp("City", ""));
                    oSalesOrder.oMember.set_Prop("SACountry", oSalesOrder.oMember.get_sProp("Country", ""));
                    oSalesOrder.oMember.set_Prop("Street", oSalesOrder.oMember.get_sProp("POBox", ""));
                    oSalesOrder.oMember.set_Prop("Street2", "");
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POPostalCode", "")))
                        oSalesOrder.oMember.set_Prop("PostalCode", oSalesOrder.oMember.get_sProp("POPostalCode", ""));
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POCity", "")))
                        oSalesOrder.oMember.set_Prop("City", oSalesOrder.oMember.get_sProp("POCity", ""));
                }

                // DeliveryDate and UserName are reset from the session on every customer
                // assignment. glCopyOrder restores the source DeliveryDate afterwards unless
                // SalesOrderCopy_NoDeliveryDates is on.
                oSalesOrder.oMember.set_Prop("DeliveryDate", oClientInfo.oClientProperties.dtBookingDate);
                oSalesOrder.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);

                // Runs after Language has its final value. gbSetProspect calls it again only when
                // the prospect changes Language, which ties the texts to the order's language.
                oSalesOrder.gbInitTexts(oClientInfo);

                // Division used for the condition lookups below: the order's DivisionNr, or the
                // session division when that is 0.
                int sDivisionId = oSalesOrder.oMember.get_lProp("DivisionNr", 0);
                if (sDivisionId == 0) sDivisionId = oClientInfo.oClientProperties.lDivisionNr;

                // Looked up now but applied only near the end, because an invoice recipient
                // handled further down may replace it when Sales_InvoiceTo_Payment is -1.
                lPaymentCondition = glGetCustomerPaymentCondition(oClientInfo, lCustomerID, sDivisionId, oSalesOrder.oMember.get_lProp("OrderType", 0));
                oRS.Close();

                // A customer with a default shipment address gets the SA* properties replaced from
                // that address record, overriding the PO-box swap above.
                lCustDefaultShipmentAddressID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DefaultShipmentAddress", "tdCustomers", ("CustomerID=" + lCustomerID), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lCustDefaultShipmentAddressID != 0)
                {
                    oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,Street,Street2,Country,PostalCode,City,POBox,POPostalCode,POCity,IsPrivateAddress,AddrTitle,AddrContactTitle",
                    "tdAddresses", ("AddressID=" + lCustDefaultShipmentAddressID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!oRS.EOF)
                    {
                        // Every column is copied as 'SA' plus the column name through gsCStr, so
                        // the order also receives SAPOBox, SAIsPrivateAddress, SAAddrTitle and
                        // similar keys besides the usual SAName1 to SACountry.
                        foreach (Field item in oRS.Fields) oSalesOrder.oMember.set_Prop("SA" + item.Name, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(item.Value));

                        if (oRS.get_Item("IsPrivateAddress").bValue)
                        {
                            string name1 = "";
                            string name2 = "";

                            SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref name1, ref name2);

                            oSalesOrder.oMember.set_Prop("SAName1", name1);
                            oSalesOrder.oMember.set_Prop("SAName2", name2);
                        }

                        // Unlike the payment address below, the PO box replaces the delivery
                        // street only when both street lines of the shipment address are empty.
                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POBox").sValue) && dorrador.Sys.Data.Extensions.bIsNullOrEmpty(oRS.get_Item("Street").sValue) &&
                        dorrador.Sys.Data.Extensions.bIsNullOrEmpty(oRS.get_Item("Street2").sValue))
                        {
                            oSalesOrder.oMember.set_Prop("SAStreet", oRS.get_Item("POBox").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POPostalCode").sValue)) oSalesOrder.oMember.set_Prop("SAPostalCode", oRS.get_Item("POPostalCode").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POCity").sValue)) oSalesOrder.oMember.set_Prop("SACity", oRS.get_Item("POCity").sValue);
                        }

                        string sTaxEUCountry = "";
                        // Taxation is recomputed for the shipment address's country (SACountry)
                        // and overrides the value copied from the customer row; TaxEUCountry is
                        // filled from the ref output. Without a found shipment address, the
                        // customer's own Taxation stays.
                        oSalesOrder.oMember.set_Prop("Taxation", dorrador.Sys.Main.Tax.glGetCustomerDeliveryTax(oClientInfo, lCustomerID, oSalesOrder.oMember.get_sProp("SACountry", ""), ref sTaxEUCountry));
                        oSalesOrder.oMember.set_Prop("TaxEUCountry", sTaxEUCountry);
                        // DeliveryAddressID is set only when the address row exists; when it does
                        // not, the order keeps its previous DeliveryAddressID.
                        oSalesOrder.oMember.set_Prop("DeliveryAddressID", lCustDefaultShipmentAddressID);
                    }
                }

                // Same pattern for the customer's default payment address, written to the PA*
                // properties (the ones gbSetPaymentAddress writes) and to PaymentAddressID.
                lCustDefaultPaymentAddressID = DataMethods.glGetDBValue(oClientInfo, "DefaultPaymentAddress", "tdCustomers", ("CustomerID=" + lCustomerID), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lCustDefaultPaymentAddressID != 0)
                {
                    oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,Street,Street2,Country,PostalCode,City,POBox,POPostalCode,POCity,IsPrivateAddress,AddrTitle,AddrContactTitle",
                    "tdAddresses", ("AddressID=" + lCustDefaultPaymentAddressID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!oRS.EOF)
                    {
                        foreach (Field oField in oRS.Fields) oSalesOrder.oMember.set_Prop("PA" + oField.Name, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oField.Value));

                        if (oRS.get_Item("IsPrivateAddress").bValue)
                        {
                            string sName1 = "";
                            string sName2 = "";

                            SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref sName1, ref sName2);

                            oSalesOrder.oMember.set_Prop("PAName1", sName1);
                            oSalesOrder.oMember.set_Prop("PAName2", sName2);
                        }

                        // Here a non-empty PO box replaces PAStreet regardless of whether the
                        // street lines are filled, and PostalCode and City follow only when their
                        // PO values are non-empty.
                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POBox").sValue))
                        {
                            oSalesOrder.oMember.set_Prop("PAStreet", oRS.get_Item("POBox").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POPostalCode").sValue)) oSalesOrder.oMember.set_Prop("PAPostalCode", oRS.get_Item("POPostalCode").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POCity").sValue)) oSalesOrder.oMember.set_Prop("PACity", oRS.get_Item("POCity").sValue);
                        }

                        oSalesOrder.oMember.set_Prop("PaymentAddressID", lCustDefaultPaymentAddressID);
                    }
                }

                // An invoice recipient, from the customer row or from lInvoiceTo, takes over the
                // payment address, VAT number and buyer reference, overriding the default payment
                // address set just above.
                if (oSalesOrder.oMember.get_lProp("InvoiceTo", 0) != 0)
                {
                    // The invoice recipient's main AddressID is used. PaymentAddressID is stored
                    // before the address row is read, so it is set even when the row is missing or
                    // the value is 0.
                    lCustDefaultPaymentAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", ("CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0)), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    oSalesOrder.oMember.set_Prop("PaymentAddressID", lCustDefaultPaymentAddressID);

                    oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,Street,Street2,Country,PostalCode,City,POBox,POPostalCode,POCity,IsPrivateAddress,AddrTitle,AddrContactTitle",
                    "tdAddresses", ("AddressID=" + lCustDefaultPaymentAddressID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!oRS.EOF)
                    {
                        foreach (Field oField in oRS.Fields) oSalesOrder.oMember.set_Prop("PA" + oField.Name, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oField.Value));

                        if (oRS.get_Item("IsPrivateAddress").bValue)
                        {
                            string sName1 = "";
                            string sName2 = "";

                            SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref sName1, ref sName2);

                            oSalesOrder.oMember.set_Prop("PAName1", sName1);
                            oSalesOrder.oMember.set_Prop("PAName2", sName2);
                        }

                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POBox").sValue))
                        {
                            oSalesOrder.oMember.set_Prop("PAStreet", oRS.get_Item("POBox").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POPostalCode").sValue)) oSalesOrder.oMember.set_Prop("PAPostalCode", oRS.get_Item("POPostalCode").sValue);
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("POCity").sValue)) oSalesOrder.oMember.set_Prop("PACity", oRS.get_Item("POCity").sValue);
                        }
                    }

                    // With Sales_InvoiceTo_Payment equal to -1 the payment condition is looked up
                    // for the invoice recipient instead of the ordering customer, keeping the same
                    // division and order type.
                    if (dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_InvoiceTo_Payment", null, 0, 0) == -1)
                    {
                        lPaymentCondition = glGetCustomerPaymentCondition(oClientInfo, oSalesOrder.oMember.get_lProp("InvoiceTo", 0), sDivisionId, oSalesOrder.oMember.get_lProp("OrderType", 0));
                    }

                    // VATNumber and BuyerReference take the invoice recipient's values even when
                    // those are empty, replacing the ordering customer's.
                    oSalesOrder.oMember.set_Prop("VATNumber", dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "EUVATNumber", "tdCustomers", ("CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0)),
                    "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                    oSalesOrder.oMember.set_Prop("BuyerReference", dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BuyerReference", "tdCustomers", ("CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0)),
                    "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
                }

                // Attributes are read for the final AddressID, so the order's Attribute_
                // properties follow the customer's main address.
                mbSetAddressAttributes(oClientInfo, oSalesOrder);

                // Prospect conversions skip this: gbSetProspect sets the contact itself after
                // overlaying the prospect's address, and sets IsProspect to -1 instead of 0.
                if (!bFromProspect)
                {
                    gbSetContact(oClientInfo, oSalesOrder, -1, false);
                    oSalesOrder.oMember.set_Prop("IsProspect", 0);
                }


                // Payments are rebuilt only when a condition was found and the caller did not ask
                // to keep them. Otherwise bResult stays true and the Payments collection is not
                // touched.
                if (lPaymentCondition != 0 && !bKeepPaymentConditions)
                    bResult = gbSetPayment(oClientInfo, oSalesOrder, lPaymentCondition);
                else
                    bResult = true;


                // CostCenter falls back to the division's cost center only when the customer row
                // gave a value that get_lProp reads as 0.
                if (oSalesOrder.oMember.get_lProp("CostCenter", 0) == 0) oSalesOrder.oMember.set_Prop("CostCenter", dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostCenter",
                "tdDivisions", "DivisionID=" + sDivisionId, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                // Delivery and shipment conditions are always replaced by the division, customer
                // and group lookups, taking precedence over the customer-row values copied in the
                // loop.
                oSalesOrder.oMember.set_Prop("DeliveryCondition", gsGetCustomerDeliveryCondition(oClientInfo, lCustomerID, sDivisionId));

                oSalesOrder.oMember.set_Prop("ShipmentCondition", gsGetCustomerShipmentCondition(oClientInfo, lCustomerID, sDivisionId));

                // A blank OrderState becomes 0. ManualOrderState starts at the state flagged as
                // DefaultState in tdSalesOrderStates, or 0 when none is flagged.
                if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("OrderState", ""))) oSalesOrder.oMember.set_Prop("OrderState", 0);
                oSalesOrder.oMember.set_Prop("ManualOrderState", dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "StateID", "tdSalesOrderStates",
                "DefaultState<>0", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                // A state configured for this customer and order type comes first, the order
                // type's DefaultState second; a non-zero result overrides the global default set
                // just above.
                lActualState = SalesOrderType.glCustomerOrderState(oClientInfo, oSalesOrder.oMember.get_lProp("CustomerID", 0), oSalesOrder.oMember.get_lProp("OrderType", 0));

                if (lActualState == 0)
                    lActualState = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DefaultState", "tdSalesOrderTypes", ("OrderType=" +
                    oSalesOrder.oMember.get_lProp("OrderType", 0)), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lActualState != 0)
                    oSalesOrder.oMember.set_Prop("ManualOrderState", lActualState);

                // The warehouse falls back to the order type's DefaultWarehouse only when the
                // customer's DefaultWarehouse, stored as ConsignmentWarehouse, gave 0.
                if (oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0) == 0)
                    oSalesOrder.oMember.set_Prop("ConsignmentWarehouse", dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DefaultWarehouse", "tdSalesOrderTypes",
                    "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                // The forced refresh re-derives CostCenter and CostObjective from the current
                // project or customer, depending on general properties, and may overwrite the
                // CostCenter fallback set above.
                gbSetProjectID(oClientInfo, oSalesOrder, oSalesOrder.oMember.get_lProp("ProjectID", 0), true);

                // The after event receives the order itself and can veto. Its message becomes the
                // error and false is returned, although the order has already been modified by
                // then.
                if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "SetCustomer", "", oSalesOrder, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                return bResult;
            }

            catch (System.Exception exp)
            {
                // The message is logged and the exception rethrown, so callers still see the
                // failure.
                oClientInfo.LogSysEvent("Error in gbSetCustomer: " + exp.Message);
                throw (exp);
            }
        }

        /// <summary>
        /// Fills an order for a prospect in two steps: a template customer is applied through
        /// gbSetCustomer so conditions, taxation and payment exist, then the prospect's own address
        /// fields overwrite the header. Returns false without changes when the order type has
        /// StateOutput set or no template customer is found, and false after partial changes when
        /// gbSetCustomer fails or the prospect row is missing. Exceptions are logged and rethrown.
        /// </summary>
        public static bool gbSetProspect(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lProspectID)
        {
            try
            {
                // Order types with a non-zero StateOutput refuse prospects; this check runs before
                // the order is touched.
                if (DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
                {
                    return false;
                }
                // -1 again stands for the order's current ProspectID.
                if (lProspectID == -1) lProspectID = oSalesOrder.oMember.get_lProp("ProspectID", 0);

                // Template customer search, where the first non-zero hit wins: the prospect's own
                // TemplateCustomer, its prospect group's, the session division's
                // DivisionTemplateCustomer, the default customer of the prospect's address
                // country, then of that country's group, and finally the Template_WebShopCustomer
                // general property.
                int lCustID = DataMethods.glGetDBValue(oClientInfo, "TemplateCustomer", "tdProspects", "ProspectID=" + lProspectID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lCustID == 0)
                {
                    // Group and country names are strings, so they pass through gsStr2Sql before
                    // being concatenated into the where clause.
                    string sProspectGroup = DataMethods.gsGetDBValue(oClientInfo, "ProspectGroup", "tdProspects", "ProspectID=" + lProspectID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sProspectGroup)) lCustID = DataMethods.glGetDBValue(oClientInfo, "TemplateCustomer", "tdProspectGroups", "ProspectGroupName=" +
                    dorrador.Sys.Data.DataTools.gsStr2Sql(sProspectGroup), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                if (lCustID == 0) lCustID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DivisionTemplateCustomer", "tdDivisions", "DivisionID=" +
                oClientInfo.oClientProperties.lDivisionNr, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lCustID == 0)
                {
                    // The country comes from the prospect's address; an empty country skips both
                    // country-based fallbacks.
                    int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdProspects", "ProspectID=" + lProspectID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    string sCountry = DataMethods.gsGetDBValue(oClientInfo, "Country", "tdAddresses", "AddressID=" + lAddressID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCountry))
                    {
                        lCustID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" +
                        dorrador.Sys.Data.DataTools.gsStr2Sql(sCountry), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // Joins country groups to countries so the group of the prospect's country
                        // can supply its DefaultCustomer.
                        if (lCustID == 0) lCustID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg \t  " +
                        " INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sCountry), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }

                if (lCustID == 0) lCustID = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", 0, 0, 0);

                if (lCustID == 0)
                {
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Vorlagekunde konnte nicht ermittelt werden."));
                    return false;
                }

                // bFromProspect true stops gbSetCustomer from setting the contact and from
                // clearing IsProspect; payment conditions of the template are still applied.
                if (!gbSetCustomer(oClientInfo, oSalesOrder, lCustID, true))
                {
                    return false;
                }

                // Language as left by the template customer, compared below to decide whether
                // texts must be rebuilt.
                string sProspectLanguage = oSalesOrder.oMember.get_sProp("Language", "");

                // Prospect columns that overlay the template customer's values. Anything not
                // listed, such as taxation, currency or conditions, stays as the template set it.
                string[] sFields = new string[]
                {
                "tdProspects.AddressID",
                "ProspectID",
                "Name1",
                "Name2",
                "Street",
                "Street2",
                "Country",
                "PostalCode",
                "City",
                "Matchcode",
                "MatchcodeAdd",
                "Language",
                "POBox",
                "POPostalCode",
                "POCity",
                "Representative",
                "IsPrivateAddress",
                "AddrTitle",
                "AddrContactTitle"
                };

                if (lProspectID == -1) lProspectID = oSalesOrder.oMember.get_lProp("ProspectID", 0);

                Recordset oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, StringFunctions.Join(sFields, ","),
                "tdProspects,tdAddresses", ("tdProspects.AddressID=tdAddresses.AddressID AND ProspectID=" + lProspectID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // A missing prospect or address fails after the template customer was already
                // applied, so the order is left holding the template's data.
                if (oRS.EOF)
                {
                    oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Ermittlung des Interessenten."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                int lUpper = BasicFunctions.UBound(sFields);
                int i = 0;
                while (i <= lUpper)
                {
                    // No renaming here, unlike gbSetCustomer: each column name is also the
                    // property name, apart from the qualified AddressID handled below.
                    string sC = sFields[i];
                    if (sC == "Matchcode")
                    {
                        string sMatchCode = oRS.get_Fields("Matchcode").sValue;
                        if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("MatchcodeAdd").Value)) sMatchCode = sMatchCode + " - " + oRS.get_Fields("MatchcodeAdd").sValue;

                        oSalesOrder.oMember.set_Prop(sC, dorrador.Sys.Tools.StringFunctions.Left(sMatchCode, 100));
                    }
                    else if (sC == "tdProspects.AddressID")
                        oSalesOrder.oMember.set_Prop("AddressID", oRS.get_Fields("AddressID").lValue);
                    else if (sC == "Representative")
                    {
                        if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("Representative").Value))
                        {
                            oSalesOrder.oMember.set_Prop("RepresentativeID", oRS.get_Fields("Representative").lValue);
                            oSalesOrder.oMember.set_Prop("RepresentativeGroup", dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroup", "tdRepresentatives", ("RepresentativeID=" + oRS.get_Fields("Representative").lValue), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
                        }
                    }
                    else if (dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields(sFields[i]).Value))
                        oSalesOrder.oMember.set_Prop(sC, "");
                    else
                        oSalesOrder.oMember.set_Prop(sC, oRS.get_Fields(sFields[i]).Value);
                    i++;
                }

                // Private addresses get their name lines rebuilt exactly as in gbSetCustomer.
                if (oRS.get_Item("IsPrivateAddress").bValue)
                {
                    string sName1 = "";
                    string sName2 = "";

                    SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref sName1, ref sName2);

                    oSalesOrder.oMember.set_Prop("Name1", sName1);
                    oSalesOrder.oMember.set_Prop("Name2", sName2);
                }

                // Texts are rebuilt only when the prospect's language differs from the template
                // customer's, since gbSetCustomer already initialised them for the template's
                // language.
                if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("Language", ""))) oSalesOrder.oMember.set_Prop("Language", oClientInfo.oClientProperties.sCurrentLanguage);
                if (sProspectLanguage != oSalesOrder.oMember.get_sProp("Language", "")) oSalesOrder.gbInitTexts(oClientInfo);

                // Same PO-box swap as in gbSetCustomer, but here ShowDeliveryAddress records the
                // outcome: -1 when a separate SA* address resulted, else 0. In the swap case any
                // shipment address of the template customer is overwritten; otherwise the
                // template's SA* values stay.
                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POBox", "")))
                {
                    oSalesOrder.oMember.set_Prop("SAName1", oSalesOrder.oMember.get_sProp("Name1", ""));
                    oSalesOrder.oMember.set_Prop("SAName2", oSalesOrder.oMember.get_sProp("Name2", ""));
                    oSalesOrder.oMember.set_Prop("SAStreet", oSalesOrder.oMember.get_sProp("Street", ""));
                    oSalesOrder.oMember.set_Prop("SAStreet2", oSalesOrder.oMember.get_sProp("Street2", ""));
                    oSalesOrder.oMember.set_Prop("SAPostalCode", oSalesOrder.oMember.get_sProp("PostalCode", ""));
                    oSalesOrder.oMember.set_Prop("SACity", oSalesOrder.oMember.get_sProp("City", ""));
                    oSalesOrder.oMember.set_Prop("SACountry", oSalesOrder.oMember.get_sProp("Country", ""));
                    oSalesOrder.oMember.set_Prop("Street", oSalesOrder.oMember.get_sProp("POBox", ""));
                    oSalesOrder.oMember.set_Prop("Street2", "");
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POPostalCode", ""))) oSalesOrder.oMember.set_Prop("PostalCode", oSalesOrder.oMember.get_sProp("POPostalCode", ""));
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("POCity", ""))) oSalesOrder.oMember.set_Prop("City", oSalesOrder.oMember.get_sProp("POCity", ""));

                    oSalesOrder.oMember.set_Prop("ShowDeliveryAddress", -1);
                }
                else
                    oSalesOrder.oMember.set_Prop("ShowDeliveryAddress", 0);

                // Marks the order as a prospect order; gbSetCustomer clears this flag only on
                // non-prospect calls.
                oSalesOrder.oMember.set_Prop("IsProspect", -1);

                // Attributes are now read for the prospect's AddressID, replacing those read for
                // the template customer.
                mbSetAddressAttributes(oClientInfo, oSalesOrder);

                // Contact resolution uses the prospect's AddressID and the order type, not the
                // template customer's address.
                gbSetContact(oClientInfo, oSalesOrder, -1, false);

                return true;
            }
            catch (System.Exception exp)
            {
                oClientInfo.LogSysEvent("Error in gbSetProspect: " + exp.Message);
                throw (exp);
            }
        }

        /// <summary>
        /// Replaces the order's payment list with one default payment built from lPaymentCondition.
        /// A condition of 0 just clears the list and returns true. The returned value is the Result
        /// from the after event, which starts as true, so handlers can turn it into false.
        /// Exceptions are logged and rethrown.
        /// </summary>
        public static bool gbSetPayment(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPaymentCondition)
        {
            try
            {

                int k;
                // Removes from the end so the remaining indices stay valid while deleting.
                for (k = oSalesOrder.Payments.lCount() - 1; k >= 0; k--) oSalesOrder.Payments.bRemove(k);

                if (lPaymentCondition == 0)
                {
                    return true;
                }


                // The condition is evaluated for the invoice recipient when InvoiceTo is set,
                // otherwise for the ordering customer.
                int lCustomerID = oSalesOrder.oMember.get_lProp("CustomerID", 0);
                if (oSalesOrder.oMember.get_lProp("InvoiceTo", 0) != 0) lCustomerID = oSalesOrder.oMember.get_lProp("InvoiceTo", 0);

                SalesOrderPayment oPayment = new SalesOrderPayment();
                oPayment.gbSetPaymentCondition(oClientInfo, lPaymentCondition, lCustomerID);

                // -1 marks this as the default payment; gbRecalcOrder later gives the default
                // payment the gross sum minus all non-default payments.
                oPayment.oMember.set_Prop("IsDefault", -1);

                oSalesOrder.Payments.bAdd(oPayment, -1);


                DynamicObject oPara = new DynamicObject();
                oPara.set_Prop("Result", true);
                oPara.set_Prop("Order", oSalesOrder);
                oPara.set_Prop("PaymentCondition", lPaymentCondition);
                oPara.set_Prop("Payment", oPayment);

                dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetPayment", "", oPara);

                // Without a handler the Result set above stays true.
                return oPara.get_bProp("Result", false);

            }
            catch (System.Exception exp)
            {
                oClientInfo.LogSysEvent("Error in gbSetPayment: " + exp.Message);
                throw (exp);
            }
        }

        /// <summary>
        /// Sets ContactID and ContactName on the order and re-resolves header and footer
        /// placeholders. lContactID -1 looks up the active contact configured for the order's
        /// AddressID and order type with TypeID=0; with bTransfer the current contact may be kept
        /// instead. When SalesOrdersMain_UseContactAddress is on and the contact changed, the
        /// order's street address is replaced by the contact's company address or by the address
        /// record. Always returns true.
        /// </summary>
        public static bool gbSetContact(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lContactID, bool bTransfer = false)
        {
            string sContactName;
            string sClause;
            string sContactClause;
            bool bDeleteContact;
            bool bTransferContact;
            bool clearContactOnTransfer;

            // Remembered so the contact-address step at the end runs only on a real change of
            // contact.
            int lOldContactID = oSalesOrder.oMember.get_lProp("ContactID", 0);

            if (lContactID == -1)
            {

                // sClause reads the flags of the configuration row; sContactClause also joins
                // tdContacts so only an active contact (InActive=0) is returned.
                sClause = "AddressID=" + oSalesOrder.oMember.get_lProp("AddressID", 0) + " AND TypeID=0 AND OrderTypeID=" + oSalesOrder.oMember.get_lProp("OrderType", 0);

                sContactClause = "otc.AddressID=" + oSalesOrder.oMember.get_lProp("AddressID", 0) + " AND otc.TypeID=0 AND c.InActive=0 AND otc.OrderTypeID=" + oSalesOrder.oMember.get_lProp("OrderType", 0);

                lContactID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "c.ContactID", "tdOrderTypeContacts otc INNER JOIN tdContacts c ON otc.ContactID=c.ContactID",
                sContactClause, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Transfer mode: without an active configured contact, the current contact is kept
                // unless the row's DeleteContact flag or the Sales_ClearTransferContact property
                // asks to clear it. With one, its TransferContact flag keeps the current contact.
                // Keeping only refreshes placeholders and returns.
                if (bTransfer)
                {
                    if (lContactID == 0)
                    {
                        bDeleteContact = dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "DeleteContact", "tdOrderTypeContacts", sClause, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        clearContactOnTransfer = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ClearTransferContact", false, 0, 0);
                        if (!bDeleteContact && !clearContactOnTransfer)
                        {
                            gbReplacePlaceHolders(oClientInfo, oSalesOrder);
                            return true;
                        }
                    }
                    else
                    {
                        bTransferContact = dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "TransferContact", "tdOrderTypeContacts", sClause, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (bTransferContact)
                        {
                            gbReplacePlaceHolders(oClientInfo, oSalesOrder);
                            return true;
                        }
                    }
                }

            }
            // Without a contact, the name comes from the address record's own ContactName field,
            // and ContactID 0 is stored, clearing any previous contact.
            if (lContactID == 0)
            {

                sContactName = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ContactName", "tdAddresses",
                "AddressID=" + oSalesOrder.oMember.get_lProp("AddressID", 0), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            }
            else
            {
                sContactName = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ContactName", "tdContacts",
                "ContactID=" + lContactID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // Stored before gbReplacePlaceHolders because that method reads AddressID and
            // ContactID back from the order.
            oSalesOrder.oMember.set_Prop("ContactID", lContactID);

            oSalesOrder.oMember.set_Prop("ContactName", sContactName);

            gbReplacePlaceHolders(oClientInfo, oSalesOrder);

            // Only an actual change of contact rewrites the address, so re-applying the same
            // contact keeps any manual address edits.
            if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrdersMain_UseContactAddress", false, 0, 0))
            {
                if (lContactID != lOldContactID)
                {
                    string strStreet = "";
                    string strStreet2 = "";
                    string strCountry = "";
                    string strPostalCode = "";
                    string strCity = "";
                    Recordset rsContact;

                    // Columns are read by position: 0 street, 1 country, 2 postal code, 3 city.
                    // The contact query has no second street line, so Street2 ends up empty when
                    // the contact's company address is used.
                    rsContact = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "CompanyStreet,CompanyCountry,CompanyPostalCode,CompanyCity",
                                                                             "tdContacts", ("ContactID=" + lContactID), "", "",
                                                                              dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!rsContact.EOF)
                    {
                        strStreet = rsContact.get_Item(0).sValue;
                        strCountry = rsContact.get_Item(1).sValue;
                        strPostalCode = rsContact.get_Item(2).sValue;
                        strCity = rsContact.get_Item(3).sValue;
                    }

                    // When the contact has neither street nor city, or the query returned no row,
                    // the order's address record is used instead, including Street2.
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(strStreet)
                        && dorrador.Sys.Data.Extensions.bIsNullOrEmpty(strCity))
                    {
                        rsContact = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Street,Country,PostalCode,City,Street2",
                                                                               "tdAddresses", "AddressID=" + oSalesOrder.oMember.get_lProp("AddressID", 0), "", "",
                                                                                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);


                        if (!rsContact.EOF)
                        {
                            strStreet = rsContact.get_Item(0).sValue;
                            strCountry = rsContact.get_Item(1).sValue;
                            strPostalCode = rsContact.get_Item(2).sValue;
                            strCity = rsContact.get_Item(3).sValue;
                            strStreet2 = rsContact.get_Item(4).sValue;
                        }

                    }
                    // All five fields are written even when both lookups found nothing, which
                    // leaves them empty.
                    oSalesOrder.oMember.set_Prop("Street", strStreet);
                    oSalesOrder.oMember.set_Prop("Street2", strStreet2);
                    oSalesOrder.oMember.set_Prop("PostalCode", strPostalCode);
                    oSalesOrder.oMember.set_Prop("Country", strCountry);
                    oSalesOrder.oMember.set_Prop("City", strCity);


                }
            }
            return true;

        }
        /// <summary>
        /// Re-resolves placeholders in HeaderText and FooterText for the order's current AddressID
        /// and ContactID, writing the results back into the same properties. Always returns true.
        /// </summary>
        public static bool gbReplacePlaceHolders(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            oSalesOrder.oMember.set_Prop("HeaderText", dorrador.Sys.Main.PlaceHolders.gsReplacePlaceholders(oClientInfo, oSalesOrder.oMember.get_lProp("AddressID", 0),
            oSalesOrder.oMember.get_lProp("ContactID", 0), oSalesOrder.oMember.get_sProp("HeaderText", "")));

            oSalesOrder.oMember.set_Prop("FooterText", dorrador.Sys.Main.PlaceHolders.gsReplacePlaceholders(oClientInfo, oSalesOrder.oMember.get_lProp("AddressID", 0),
            oSalesOrder.oMember.get_lProp("ContactID", 0), oSalesOrder.oMember.get_sProp("FooterText", "")));

            return true;

        }

        /// <summary>
        /// Recalculates an order in passes over Positions: per-position sums and line discounts
        /// (PriceS, DiscountS), nesting levels of discount positions, discount and surcharge
        /// multipliers collected backwards, bases and amounts of discount positions, OrderSum,
        /// turnover and taxes per tax key, gross and cash-discountable sums, payments, combination
        /// turnover, commissions and weight. Returns false when a before or after event vetoes or a
        /// TurnoverChange handler fails; exceptions are logged and rethrown.
        /// </summary>
        public static bool gbRecalcOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            SalesOrderPos oPriorPos;
            SalesOrderPos oMainTaxPos = null;
            SalesOrderTaxes oTaxes;
            SalesOrderType oSalesOrderType;

            decimal cOrderSum;
            decimal cTaxSum;
            decimal cPaymentSum;
            decimal cPosSum;
            decimal cDiscount;
            decimal cTurnover;
            decimal cTotalTurnover = 0;
            decimal cDifference;
            decimal cPriceUnit;
            decimal cQuantity;
            decimal cTemp;
            decimal cPercent;
            decimal cPrevPrice;
            decimal cMult;

            int lTaxKey;
            int lActPosType;
            int lCalculationType;
            int lLevel;
            int lPosCount;
            int lPriceDecimals;
            int i;

            bool bPriceType;
            bool bDefaultHit;
            bool bDiscountPos = false;
            bool bSurcharge;
            bool bDontRound;

            string sCurrency;
            string sErrorMessage = "";

            decimal cDiscountMult, cHeaderDiscount, cBatchDiscount;
            decimal cChargeMult, cHeaderCharge, cBatchCharge;
            // Per-level arrays of 101 entries, indexed by header nesting depth. icChargeSubSum and
            // icDiscountSubSum hold header-sum surcharge and discount percentages per level for
            // the backward pass; icDiscountableSum and icTotalSum hold running subtotals per level
            // for the forward pass.
            decimal[] icChargeSubSum = new decimal[101];
            decimal[] icDiscountSubSum = new decimal[101];
            decimal[] icDiscountableSum = new decimal[101];
            decimal[] icTotalSum = new decimal[101];
            decimal cDiscountableSum, cTotalSum, cBatchDiscountableSum, cBatchTotalSum;

            try
            {
                // RecalcAddPrice is zeroed first so a handler of the Recalc before event can set
                // an extra amount, which is added to PriceS in the position pass.
                foreach (SalesOrderPos oTemp in oSalesOrder.Positions)
                {
                    oTemp.oMember.set_Prop("RecalcAddPrice", 0);
                }

                // A veto stops the recalculation before any sum is changed, apart from the
                // RecalcAddPrice reset above.
                if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Recalc", DataTypeFunctions.gsCStr(oSalesOrder.lOrderID), oSalesOrder, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                oSalesOrderType = new SalesOrderType();
                oSalesOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0));

                sCurrency = oSalesOrder.oMember.get_sProp("CurrUnit", "");

                lPosCount = oSalesOrder.Positions.lCount();

                // Each rounding flag counts as on when it is set globally (division 0) or for the
                // order's division.
                bool OrderPosCurrRoundPriceDiscount = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPosCurrRoundPriceDiscount", false, 0, 0) ||
                dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPosCurrRoundPriceDiscount", false, oSalesOrder.oMember.get_lProp("DivisionNr", 0), 0);
                bool OrderPosCurrRoundPriceFlag2 = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPosCurrRoundPriceFlag2", false, 0, 0) ||
                dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPosCurrRoundPriceFlag2", false, oSalesOrder.oMember.get_lProp("DivisionNr", 0), 0);

                // position sums
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    lActPosType = oPos.oMember.get_lProp("PosType", 0);

                    // Only undeleted product, text and alternative positions get line sums here;
                    // header and discount positions are handled in later passes.
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0 && (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || lActPosType ==
                    (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative))
                    {

                        // Positions excluded from discounts have their line Discount forced to 0,
                        // so DiscountS below becomes 0 unless RecalcFixDiscount is set.
                        if ((oPos.oMember.get_lProp("GetsDiscount", 0) == 0)) oPos.oMember.set_Prop("Discount", 0);

                        // Quantity is rounded to QuantityDecimals and written back, so later steps
                        // and the saved order use the rounded value.
                        cQuantity = DataTypeFunctions.gcRound(oPos.oMember.get_cProp("Quantity", 0), oPos.oMember.get_lProp("QuantityDecimals", 0), dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

                        oPos.oMember.set_Prop("Quantity", cQuantity);

                        // A UnitConversion of 0 or 1 is treated as no conversion; otherwise
                        // BaseQuantity = Quantity × UnitConversion, e.g. 3 boxes with conversion
                        // 12 give 36.
                        cTemp = oPos.oMember.get_cProp("UnitConversion", 0);

                        if (cTemp == 0 || cTemp == 1)
                            oPos.oMember.set_Prop("BaseQuantity", cQuantity);
                        else
                            oPos.oMember.set_Prop("BaseQuantity", cQuantity * cTemp);

                        // Variant lines get their own BaseQuantity with the position's conversion
                        // factor; their quantities are not rounded here.
                        if (oPos.oMember.get_lProp("HasVariants", 0) != 0)
                        {
                            foreach (SalesOrderPosVar oPosVar in oPos.Variants)
                            {
                                if (cTemp == 0 || cTemp == 1)
                                    oPosVar.oMember.set_Prop("BaseQuantity", oPosVar.oMember.get_cProp("Quantity", 0));
                                else
                                    oPosVar.oMember.set_Prop("BaseQuantity", oPosVar.oMember.get_cProp("Quantity", 0) * cTemp);
                            }
                        }

                        // ConsumptionQuantity = BaseQuantity / ConsumptionConversion, rounded down
                        // to ConsumptionDecimals; a zero conversion leaves the previous value in
                        // place.
                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oPos.oMember.get_sProp("ConsumptionUnit", "")))
                        {
                            cTemp = oPos.oMember.get_cProp("ConsumptionConversion", 0);
                            if (cTemp != 0)
                            {
                                cPosSum = oPos.oMember.get_cProp("BaseQuantity", 0) / cTemp;
                                oPos.oMember.set_Prop("ConsumptionQuantity", DataTypeFunctions.gcRound(cPosSum, oPos.oMember.get_lProp("ConsumptionDecimals", 0), dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundDown));
                            }
                        }

                        // Internal positions are priced at 0, so they contribute nothing to any
                        // sum.
                        if (oPos.oMember.get_bProp("IsInternalPos", false)) oPos.oMember.set_Prop("Price", 0);

                        if (oPos.oMember.get_cProp("Price", 0) == 0) oPos.oMember.set_Prop("Price", 0);

                        // Line sum = Quantity × Price / PriceUnit, e.g. 250 × 4.00 / 100 = 10.00;
                        // a PriceUnit of 0 is treated as a price per single unit.
                        cPosSum = cQuantity * oPos.oMember.get_cProp("Price", 0);

                        cPriceUnit = oPos.oMember.get_cProp("PriceUnit", 0);
                        if (cPriceUnit != 0) cPosSum = cPosSum / cPriceUnit;

                        // A non-zero RecalcFixPriceS replaces the computed line sum entirely,
                        // ignoring quantity and price.
                        if (oPos.oMember.get_cProp("RecalcFixPriceS", 0) != 0) cPosSum = oPos.oMember.get_cProp("RecalcFixPriceS", 0);

                        // First rounding mode: the sum is currency-rounded, the discount computed
                        // from it is cash-rounded into DiscountS, and PriceS is then re-derived as
                        // round(PriceS + discount) - DiscountS. That makes PriceS + DiscountS
                        // equal the rounded discounted amount, with RecalcAddPrice included.
                        if (OrderPosCurrRoundPriceDiscount)
                        {
                            cPosSum = Currencies.gcCurrRound(oClientInfo, cPosSum, sCurrency);
                            oPos.oMember.set_Prop("PriceS", cPosSum + oPos.oMember.get_cProp("RecalcAddPrice", 0));

                            // A non-zero RecalcFixDiscount is used as the discount amount with its
                            // own sign; otherwise the amount is -sum × Discount / 100, e.g. 10.00
                            // at 15 % gives -1.50.
                            if (oPos.oMember.get_cProp("RecalcFixDiscount", 0) == 0)
                                cDiscount = -cPosSum * oPos.oMember.get_cProp("Discount", 0) / 100;
                            else
                                cDiscount = oPos.oMember.get_cProp("RecalcFixDiscount", 0);

                            decimal cDiscountS = Currencies.gcCurrRoundCash(oClientInfo, cDiscount, sCurrency);
                            oPos.oMember.set_Prop("DiscountS", cDiscountS);

                            // Flag2 picks normal currency rounding instead of cash rounding for
                            // the discounted amount.
                            if (OrderPosCurrRoundPriceFlag2)
                                oPos.oMember.set_Prop("PriceS", Currencies.gcCurrRound(oClientInfo, oPos.oMember.get_cProp("PriceS", 0) + cDiscount, sCurrency) - cDiscountS);
                            else
                                oPos.oMember.set_Prop("PriceS", Currencies.gcCurrRoundCash(oClientInfo, oPos.oMember.get_cProp("PriceS", 0) + cDiscount,
                                sCurrency) - cDiscountS);
                        }
                        else
                        {
                            // Default mode: the line sum is cash-rounded, PriceS is that sum plus
                            // RecalcAddPrice, and DiscountS is the discount rounded by Flag2's
                            // choice; PriceS is not re-balanced against DiscountS.
                            cPosSum = Currencies.gcCurrRoundCash(oClientInfo, cPosSum, sCurrency);
                            oPos.oMember.set_Prop("PriceS", cPosSum + oPos.oMember.get_cProp("RecalcAddPrice", 0));

                            if (oPos.oMember.get_cProp("RecalcFixDiscount", 0) == 0)
                                cDiscount = -cPosSum * oPos.oMember.get_cProp("Discount", 0) / 100;
                            else
                                cDiscount = oPos.oMember.get_cProp("RecalcFixDiscount", 0);

                            if (OrderPosCurrRoundPriceFlag2)
                                cDiscount = Currencies.gcCurrRound(oClientInfo, cDiscount, sCurrency);
                            else
                                cDiscount = Currencies.gcCurrRoundCash(oClientInfo, cDiscount, sCurrency);

                            oPos.oMember.set_Prop("DiscountS", cDiscount);
                        }

                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oPos.oMember.get_sProp("PriceBaseUnit", "")))     // Preise auf Basiseinheit umrechnen
                        {
                            // PriceBasePrice = Price × PriceBaseUnitConversion / (PriceUnit ×
                            // UnitConversion), rounded to PriceDecimals or to 2 when negative,
                            // with PriceUnit and a zero UnitConversion left out as 1. E.g. Price
                            // 5.00 with PriceUnit 0, base conversion 1000 and UnitConversion 250
                            // gives 20.00. When the sales unit equals PriceBaseUnit and PriceUnit
                            // is 0 or 1, it is 0.
                            if (oPos.oMember.get_sProp("Unit", "") != oPos.oMember.get_sProp("PriceBaseUnit", "") ||
                            cPriceUnit != 0 && cPriceUnit != 1)
                            {
                                cTemp = oPos.oMember.get_cProp("UnitConversion", 0);
                                if (cTemp == 0)
                                    cTemp = 1;

                                lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
                                if (lPriceDecimals < 0) lPriceDecimals = 2;

                                if (cPriceUnit != 0)
                                    oPos.oMember.set_Prop("PriceBasePrice", DataTypeFunctions.gcRound(oPos.oMember.get_cProp("Price", 0) * oPos.oMember.get_cProp("PriceBaseUnitConversion", 0)
                                    / (cPriceUnit * cTemp), lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp));
                                else
                                    oPos.oMember.set_Prop("PriceBasePrice", DataTypeFunctions.gcRound(oPos.oMember.get_cProp("Price", 0) * oPos.oMember.get_cProp("PriceBaseUnitConversion", 0)
                                    / cTemp, lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp));

                            }
                            else
                                oPos.oMember.set_Prop("PriceBasePrice", 0);
                        }
                        else
                            oPos.oMember.set_Prop("PriceBasePrice", 0);

                        // Combination positions: component quantities are recomputed, then
                        // ValuationPrice becomes the sum of component valuation × BaseQuantity.
                        // With NoSalesCombMultKeepBase and the position's NoSalesCombMult
                        // attribute it is divided by BaseQuantity to a per-base-unit value.
                        if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                        {
                            gbRecalcCombinationQuantity(oClientInfo, oPos);
                            oPos.oMember.set_Prop("ValuationPrice", mcRecalcCombinationValuation(oClientInfo, oPos, oPos.Combinations));
                            if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoSalesCombMultKeepBase", false, 0, 0) &&
                            oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false) && oPos.oMember.get_cProp("BaseQuantity", 0) != 0)
                                oPos.oMember.set_Prop("ValuationPrice", oPos.oMember.get_cProp("ValuationPrice", 0) / oPos.oMember.get_cProp("BaseQuantity", 0));
                        }
                    }
                }

                // sum levels of the discount positions
                lLevel = 0;
                // Each header opens a level; a discount position records the level it closes as
                // tmpSumLevel, and one with DiscountType 0 then closes that level, while non-zero
                // DiscountTypes leave the level open. E.g. Header, Product, Discount type 0,
                // Discount type 0 gives tmpSumLevel 1, then 0.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        lActPosType = oPos.oMember.get_lProp("PosType", 0);
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader)
                            lLevel += 1;
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                        {
                            oPos.oMember.set_Prop("tmpSumLevel", lLevel);
                            if (oPos.oMember.get_lProp("DiscountType", 0) == 0 && lLevel > 0)
                                lLevel -= 1;
                        }
                    }
                }

                // Of two adjacent top-level discounts with DiscountType 0, the second, if set to
                // HeaderSum, is switched to PlusMinusPosSum, so its base becomes the preceding
                // position rather than a level subtotal. bDiscountPos remembers whether the
                // previous undeleted position was such a discount.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        lActPosType = oPos.oMember.get_lProp("PosType", 0);
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                        {
                            lCalculationType = oPos.oMember.get_lProp("DiscountCalcType", 0);
                            if (bDiscountPos && lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypeHeaderSum &&
                            oPos.oMember.get_lProp("DiscountType", 0) == 0 && oPos.oMember.get_lProp("tmpSumLevel", 0) == 0)
                            {
                                oPos.oMember.set_Prop("DiscountCalcType", (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePlusMinusPosSum);
                            }
                            bDiscountPos = oPos.oMember.get_lProp("DiscountType", 0) == 0 && oPos.oMember.get_lProp("tmpSumLevel", 0) == 0;
                        }
                        else
                        {
                            bDiscountPos = false;
                        }
                    }
                }

                // discount and surcharge factors, collected backwards
                cChargeMult = 100;
                // All factors are percentages where 100 means unchanged: a 10 % discount turns 100
                // into 90, a 5 % surcharge into 105. Header factors hold pending PlusMinusPosSum
                // values for the next product above, batch factors apply up to a
                // ResetSurchargeBatch flag, and the two Mult factors to every position above.
                cHeaderCharge = 100;
                cDiscountMult = 100;
                cHeaderDiscount = 100;
                cBatchDiscount = 100;
                cBatchCharge = 100;

                lLevel = 0;
                // Walking from the last position upward, each discount or surcharge affects the
                // positions above it. Every undeleted product and text position ends with
                // tmpSumDiscountMult and tmpSumChargeMult, percentages that the turnover pass
                // later multiplies in.
                for (i = lPosCount - 1; i >= 0; i += -1)
                {
                    SalesOrderPos SalesOrdPos = oSalesOrder.Positions[i];

                    if (SalesOrdPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        // A position with the ResetSurchargeBatch flag resets the batch factors
                        // before it is processed, so neither it nor anything above receives batch
                        // discounts or surcharges from below.
                        if ((SalesOrdPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagResetSurchargeBatch) != 0)
                        {
                            cBatchDiscount = 100;
                            cBatchCharge = 100;
                        }

                        lActPosType = SalesOrdPos.oMember.get_lProp("PosType", 0);

                        // Moving upward past a header leaves its level, and pending
                        // PlusMinusPosSum factors are dropped, so they never reach across a
                        // header.
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader)
                        {
                            lLevel -= 1;
                            cHeaderDiscount = 100;
                            cHeaderCharge = 100;
                        }
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                        {
                            cPercent = SalesOrdPos.oMember.get_cProp("Discount", 0);
                            lCalculationType = SalesOrdPos.oMember.get_lProp("DiscountCalcType", 0);

                            if (SalesOrdPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumSalesDiscountTypes.wfSalesDiscountTypeSurcharge)
                            {
                                // Surcharge
                                if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypeHeaderSum)
                                {
                                    // Header-sum surcharge: its level's charge entry starts at
                                    // -cPercent because positions later use (100 - entry), e.g. 5
                                    // % gives -5 and a factor of 105. A pending PlusMinus discount
                                    // becomes the level's discount percentage, and a pending
                                    // PlusMinus surcharge is combined as 100 - (100 + p) × pending
                                    // / 100.
                                    lLevel = SalesOrdPos.oMember.get_lProp("tmpSumLevel", 0);
                                    icChargeSubSum[lLevel] = -cPercent;
                                    icDiscountSubSum[lLevel] = 0;

                                    if (cHeaderDiscount != 100)
                                        icDiscountSubSum[lLevel] = 100 - cHeaderDiscount;

                                    if (cHeaderCharge != 100)
                                        icChargeSubSum[lLevel] = 100 - (100 + cPercent) * cHeaderCharge / 100;

                                    cHeaderCharge = 100;
                                    cHeaderDiscount = 100;
                                }
                                else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePlusMinusPosSum)
                                    cHeaderCharge = cHeaderCharge * (100 + cPercent) / 100;
                                else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePosSum)
                                {
                                    // PosSum surcharges compound into the batch factor together
                                    // with any pending PlusMinus surcharge, e.g. 3 % and then 2 %:
                                    // 100 × 1.03 = 103, × 1.02 = 105.06.
                                    cBatchCharge = cBatchCharge * (100 + cPercent) / 100;
                                    cBatchCharge = cBatchCharge * cHeaderCharge / 100;
                                    cHeaderCharge = 100;
                                }
                                else
                                {
                                    // Any other calculation type, including OrderSum, compounds
                                    // into cChargeMult, which applies to every position above.
                                    cChargeMult = cChargeMult * (100 + cPercent) / 100;
                                    cChargeMult = cChargeMult * cHeaderCharge / 100;
                                    cHeaderCharge = 100;
                                }
                            }
                            else
                            {
                                // Discount
                                if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypeHeaderSum)
                                {
                                    // Header-sum discount: the level gets cPercent; with a pending
                                    // PlusMinus discount the two combine multiplicatively, e.g. 10
                                    // % and a pending 90 give 100 - 90 × 90 / 100 = 19 %. A
                                    // pending surcharge becomes the level's charge percentage.
                                    lLevel = SalesOrdPos.oMember.get_lProp("tmpSumLevel", 0);
                                    icDiscountSubSum[lLevel] = cPercent;
                                    icChargeSubSum[lLevel] = 0;

                                    if (cHeaderDiscount != 100)
                                        icDiscountSubSum[lLevel] = 100 - (100 - cPercent) * cHeaderDiscount / 100;

                                    if (cHeaderCharge != 100)
                                        icChargeSubSum[lLevel] = 100 - cHeaderCharge;

                                    cHeaderDiscount = 100;
                                    cHeaderCharge = 100;
                                }
                                else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePlusMinusPosSum)
                                    cHeaderDiscount = cHeaderDiscount * (100 - cPercent) / 100;
                                else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePosSum)
                                {
                                    // PosSum discounts compound into the batch factor, e.g. 10 %
                                    // turns 100 into 90, and a pending header factor of 95 then
                                    // gives 85.5.
                                    cBatchDiscount = cBatchDiscount * (100 - cPercent) / 100;
                                    cBatchDiscount = cBatchDiscount * cHeaderDiscount / 100;
                                    cHeaderDiscount = 100;
                                }
                                else
                                {
                                    // Any other calculation type, including OrderSum, compounds
                                    // into cDiscountMult for all positions above.
                                    cDiscountMult = cDiscountMult * (100 - cPercent) / 100;
                                    cDiscountMult = cDiscountMult * cHeaderDiscount / 100;
                                    cHeaderDiscount = 100;
                                }
                            }
                        }
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                        {
                            // Product and text positions collect the factors: the discount part
                            // only when GetsDiscount, the charge part always. Level percentages
                            // for levels 0 to lLevel multiply in, e.g. cDiscountMult 90 and a
                            // level percentage of 10 give 90 × 90 / 100 = 81. Pending PlusMinus
                            // factors are consumed here and reset, so they affect only the nearest
                            // product or text above.
                            cMult = 100;
                            if (SalesOrdPos.oMember.get_bProp("GetsDiscount", false))
                            {
                                cMult = cDiscountMult * cHeaderDiscount / 100;
                                cMult = cMult * cBatchDiscount / 100;

                                for (int level = 0; level <= lLevel; level++) cMult = cMult * (100 - icDiscountSubSum[level]) / 100;
                            }
                            SalesOrdPos.oMember.set_Prop("tmpSumDiscountMult", cMult);
                            cHeaderDiscount = 100;

                            cMult = cChargeMult * cHeaderCharge / 100;
                            cMult = cMult * cBatchCharge / 100;

                            for (int level = 0; level <= lLevel; level++) cMult = cMult * (100 - icChargeSubSum[level]) / 100;
                            SalesOrdPos.oMember.set_Prop("tmpSumChargeMult", cMult);
                            cHeaderCharge = 100;
                        }
                    }
                }

                // sums of the discount positions
                lLevel = 0;
                // Forward pass for discount bases: running total and discountable sums per header
                // level, for the whole order and per batch, so each discount position can take the
                // base that matches its calculation type.
                icDiscountableSum[0] = 0;
                icTotalSum[0] = 0;
                oPriorPos = null;
                cDiscountableSum = 0.0M;
                cTotalSum = 0.0M;
                cBatchDiscountableSum = 0.0M;
                cBatchTotalSum = 0.0M;

                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        // A reset-flagged position starts a new batch before its own value is
                        // counted, so it belongs to the new batch.
                        if ((oPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagResetSurchargeBatch) != 0)
                        {
                            cBatchDiscountableSum = 0.0M;
                            cBatchTotalSum = 0.0M;
                        }

                        lActPosType = oPos.oMember.get_lProp("PosType", 0);
                        // A position's value is net of its line discount, PriceS + DiscountS,
                        // where DiscountS is negative for discounts and positive for surcharges.
                        decimal cPosValue = oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0);

                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                        {
                            // Product and text values add to every open level's total; only
                            // GetsDiscount positions also add to the discountable sums.
                            for (int level = 0; level <= lLevel; level++)
                            {
                                icTotalSum[level] = icTotalSum[level] + cPosValue;
                                if (oPos.oMember.get_bProp("GetsDiscount", false)) icDiscountableSum[level] = icDiscountableSum[level] + cPosValue;
                            }

                            cTotalSum = cTotalSum + cPosValue;
                            cBatchTotalSum = cBatchTotalSum + cPosValue;

                            if (oPos.oMember.get_bProp("GetsDiscount", false))
                            {
                                cDiscountableSum = cDiscountableSum + cPosValue;
                                cBatchDiscountableSum = cBatchDiscountableSum + cPosValue;
                            }
                        }
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader)
                        {
                            // A header opens a fresh subtotal level that starts at 0.
                            lLevel += 1;
                            icDiscountableSum[lLevel] = 0;
                            icTotalSum[lLevel] = 0;
                        }
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                        {
                            bSurcharge = oPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumSalesDiscountTypes.wfSalesDiscountTypeSurcharge;
                            lCalculationType = oPos.oMember.get_lProp("DiscountCalcType", 0);

                            // OrderSum: the base is everything above so far, including earlier
                            // discount amounts; discounts use the discountable sum and surcharges
                            // the total. PriceS always shows the total.
                            if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypeOrderSum)
                            {
                                oPos.oMember.set_Prop("Price", cDiscountableSum);
                                oPos.oMember.set_Prop("PriceS", cTotalSum);
                                if (bSurcharge) oPos.oMember.set_Prop("Price", cTotalSum);
                            }
                            else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePlusMinusPosSum)
                            {
                                // PlusMinusPosSum: the base is the immediately preceding undeleted
                                // position. A preceding discount contributes its base plus its
                                // amount (Price + DiscountS); a preceding product contributes its
                                // net value only when it gets discount; surcharges always use its
                                // PriceS + DiscountS. Without a predecessor both stay 0.
                                oPos.oMember.set_Prop("Price", 0);
                                oPos.oMember.set_Prop("PriceS", 0);
                                if (oPriorPos != null)
                                {
                                    cPrevPrice = 0;
                                    if (oPriorPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                                        cPrevPrice = oPriorPos.oMember.get_cProp("Price", 0) + oPriorPos.oMember.get_cProp("DiscountS", 0);
                                    else if (oPriorPos.oMember.get_bProp("GetsDiscount", false))
                                        cPrevPrice = oPriorPos.oMember.get_cProp("PriceS", 0) + oPriorPos.oMember.get_cProp("DiscountS", 0);

                                    if (bSurcharge) cPrevPrice = oPriorPos.oMember.get_cProp("PriceS", 0) + oPriorPos.oMember.get_cProp("DiscountS", 0);

                                    oPos.oMember.set_Prop("Price", cPrevPrice);
                                    oPos.oMember.set_Prop("PriceS", oPriorPos.oMember.get_cProp("PriceS", 0) + oPriorPos.oMember.get_cProp("DiscountS", 0));
                                }
                            }
                            else if (lCalculationType == (int)PublicEnums.wfEnumSalesDiscountCalcTypes.wfSalesDiscountCalcTypePosSum)
                            {
                                // PosSum uses the batch sums collected since the last
                                // ResetSurchargeBatch flag.
                                oPos.oMember.set_Prop("Price", cBatchDiscountableSum);
                                oPos.oMember.set_Prop("PriceS", cBatchTotalSum);
                                if (bSurcharge) oPos.oMember.set_Prop("Price", cBatchTotalSum);
                            }
                            else
                            {
                                // Remaining types, such as HeaderSum, use the subtotal of the
                                // current level, collected since the header that opened it.
                                oPos.oMember.set_Prop("Price", icDiscountableSum[lLevel]);
                                oPos.oMember.set_Prop("PriceS", icTotalSum[lLevel]);
                                if (bSurcharge) oPos.oMember.set_Prop("Price", icTotalSum[lLevel]);
                            }

                            // The RecalcSumDiscount before event gets the order and this position;
                            // the amount below reads Price and Discount afterwards, so a handler
                            // can adjust them.
                            dorrador.Sys.Tools.DynamicObject oParameter = new DynamicObject();
                            oParameter.set_Prop("Order", oSalesOrder);
                            oParameter.set_Prop("Pos", oPos);
                            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "RecalcSumDiscount", "", oParameter);

                            // Amount = -base × Discount / 100, cash-rounded, with the sign flipped
                            // for surcharges: a 2 % discount on 500.00 gives -10.00, a 2 %
                            // surcharge +10.00.
                            cDiscount = -oPos.oMember.get_cProp("Price", 0) * oPos.oMember.get_cProp("Discount", 0) / 100;
                            cDiscount = Currencies.gcCurrRoundCash(oClientInfo, cDiscount, sCurrency);

                            if (oPos.oMember.get_lProp("DiscountType", 0) == (int)PublicEnums.wfEnumSalesDiscountTypes.wfSalesDiscountTypeSurcharge)
                                cDiscount = -cDiscount;

                            oPos.oMember.set_Prop("DiscountS", cDiscount);

                            // The amount flows into every open level and all running sums, so
                            // later discounts are computed on already discounted values.
                            for (int level = 0; level <= lLevel; level++)
                            {
                                icDiscountableSum[level] = icDiscountableSum[level] + cDiscount;
                                icTotalSum[level] = icTotalSum[level] + cDiscount;
                            }

                            cDiscountableSum += cDiscount;
                            cTotalSum += cDiscount;
                            cBatchDiscountableSum += cDiscount;
                            cBatchTotalSum += cDiscount;

                            // A DiscountType 0 position closes its level: that level's sums are
                            // zeroed and the level popped, mirroring the tmpSumLevel pass. At
                            // level 0 the top-level sums restart from 0 instead.
                            if (oPos.oMember.get_lProp("DiscountType", 0) == 0)
                            {
                                icDiscountableSum[lLevel] = 0;
                                icTotalSum[lLevel] = 0;
                                if (lLevel > 0) lLevel -= 1;
                            }
                        }

                        // Only undeleted positions become the predecessor used by PlusMinusPosSum.
                        oPriorPos = oPos;
                    }
                }

                // order sum
                cOrderSum = 0;
                // Net sum: product and text values plus the amounts of discount positions; headers
                // and alternative positions add nothing.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        lActPosType = oPos.oMember.get_lProp("PosType", 0);
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
                            cOrderSum = cOrderSum + oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0);
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                            cOrderSum += oPos.oMember.get_cProp("DiscountS", 0);
                    }
                }

                // OrderSum takes the header Discount off everything, e.g. 1,000.00 with 2 %
                // becomes 980.00, whereas the turnover pass applies that percentage only to
                // GetsDiscount positions.
                oSalesOrder.oMember.set_Prop("OrderSum", cOrderSum - cOrderSum * oSalesOrder.oMember.get_cProp("Discount", 0) / 100);

                // turnover and taxes
                bDontRound = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesTurnoverDontRound", false, 0, 0);

                // Taxes are rebuilt from scratch on every recalculation.
                oTaxes = oSalesOrder.Taxes;
                oTaxes.bClear(oClientInfo);

                // A true PriceType is handled as gross prices, as gbChangePriceType shows: tax is
                // taken out of turnover. False means net prices, with tax added on top.
                bPriceType = oSalesOrder.oMember.get_bProp("PriceType", false);
                cDiscount = 0;

                // Scanned from the end, so among positions with equal largest turnover the one
                // nearest the end stays oMainTaxPos, because it is seen first and only a strictly
                // larger turnover replaces it.
                for (i = oSalesOrder.Positions.lCount() - 1; i >= 0; i += -1)
                {
                    SalesOrderPos oPos = oSalesOrder.Positions[i];
                    lActPosType = oPos.oMember.get_lProp("PosType", 0);

                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                        {
                            // Turnover = net value × tmpSumDiscountMult / 100 × tmpSumChargeMult /
                            // 100, then less the header Discount when GetsDiscount. E.g. 200.00
                            // with factors 90 and 105 and a 2 % header discount: 200 × 0.9 × 1.05
                            // × 0.98 = 185.22.
                            cTurnover = oPos.oMember.get_cProp("PriceS", 0) + oPos.oMember.get_cProp("DiscountS", 0);
                            cTurnover = cTurnover * oPos.oMember.get_cProp("tmpSumDiscountMult", 0) / 100;
                            cTurnover = cTurnover * oPos.oMember.get_cProp("tmpSumChargeMult", 0) / 100;

                            if (oPos.oMember.get_bProp("GetsDiscount", false))
                                cTurnover = cTurnover * (100 - oSalesOrder.oMember.get_cProp("Discount", 0)) / 100;

                            // The unrounded value feeds gross tax bases, which are rounded once
                            // per tax key later rather than per line.
                            decimal unroundedTurnover = cTurnover;

                            // SalesTurnoverDontRound keeps full precision; otherwise turnover is
                            // rounded to 2 decimals.
                            if (!bDontRound)
                                cTurnover = DataTypeFunctions.gcRound(cTurnover, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

                            SalesOrderTax oTax = null;
                            lTaxKey = oPos.oMember.get_lProp("TaxKey", 0);

                            // The keyed lookup is wrapped so a failed lookup just leaves oTax
                            // null, which creates a new entry for this tax key below.
                            try
                            {
                                oTax = null;
                                oTax = oTaxes["KEY_" + lTaxKey];
                            }
                            catch
                            {
                            }

                            if (oTax == null)
                            {
                                oTax = new SalesOrderTax();
                                oTax.lTaxKey = lTaxKey;
                                oTaxes.bAdd(oTax, -1);
                            }

                            // CalcTax handlers can replace the standard calculation by setting
                            // SkipDefaultCalculation; the objects and Turnover are then read back
                            // from the bag and nothing is added to the tax base here.
                            DynamicObject oTaxPara = new DynamicObject();
                            oTaxPara.set_Prop("Tax", oTax);
                            oTaxPara.set_Prop("SalesOrder", oSalesOrder);
                            oTaxPara.set_Prop("SalesOrderPos", oPos);
                            oTaxPara.set_Prop("Turnover", cTurnover);
                            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "CalcTax", "", oTaxPara);

                            if (oTaxPara.get_bProp("SkipDefaultCalculation", false))
                            {
                                oTax = (SalesOrderTax)oTaxPara.get_oProp("Tax", null);
                                oSalesOrder = (SalesOrder)oTaxPara.get_oProp("SalesOrder", null);
                                oPos = (SalesOrderPos)oTaxPara.get_oProp("SalesOrderPos", null);
                                cTurnover = oTaxPara.get_cProp("Turnover", 0);
                            }
                            else
                            {
                                // Gross prices add the unrounded turnover to the tax base, net
                                // prices the value rounded above.
                                if (bPriceType)
                                    oTax.cTaxBase = oTax.cTaxBase + unroundedTurnover;
                                else
                                    oTax.cTaxBase = oTax.cTaxBase + cTurnover;

                                // For gross prices the tax contained in the turnover is
                                // subtracted, making Turnover net, e.g. 119.00 gross at a 19 % key
                                // gives 100.00. tmpTaxValue is the tax on that net turnover and is
                                // later used for the cash-discountable sum.
                                if (bDontRound)
                                {
                                    if (bPriceType) cTurnover -= Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cTurnover, false);
                                    oPos.oMember.set_Prop("tmpTaxValue", Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cTurnover, true));
                                }
                                else
                                {
                                    if (bPriceType) cTurnover -= DataTypeFunctions.gcRound(Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cTurnover, false), 2, DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                                    oPos.oMember.set_Prop("tmpTaxValue", DataTypeFunctions.gcRound(Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cTurnover, true), 2, DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                                }
                            }

                            // Turnover is stored in the order currency; InternalTurnover below
                            // holds the converted value.
                            oPos.oMember.set_Prop("Turnover", cTurnover);

                            // Tracks the position with the largest turnover, which absorbs the
                            // rounding difference after the loop.
                            if (oMainTaxPos == null)
                                oMainTaxPos = oPos;
                            else if (cTurnover > oMainTaxPos.oMember.get_cProp("Turnover", 0))
                                oMainTaxPos = oPos;

                            cTotalTurnover += cTurnover;

                            // Converted from the order currency at CurrRate and BookingDate with
                            // an empty target currency; gbRecalcInternalRevenue then derives
                            // revenue from it.
                            cTurnover = Currencies.gcCurrConvert(oClientInfo, cTurnover, oSalesOrder.oMember.get_dtProp("BookingDate", default(DateTime)),
                            sCurrency, oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0, true);

                            oPos.oMember.set_Prop("InternalTurnover", cTurnover);

                            gbRecalcInternalRevenue(oClientInfo, oPos, oSalesOrderType);
                        }
                        else if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative)
                        {
                            // Alternative positions are kept out of turnover and revenue entirely.
                            oPos.oMember.set_Prop("InternalTurnover", 0);
                            oPos.oMember.set_Prop("Turnover", 0);
                            oPos.oMember.set_Prop("InternalRevenue", 0);
                        }
                    }
                }

                // Re-read so the header discount already applied to OrderSum is included.
                cOrderSum = oSalesOrder.oMember.get_cProp("OrderSum", 0);

                cTaxSum = 0;
                // Gross prices: OrderSum already contains tax, so the tax bases are rounded and
                // adjusted to add up to OrderSum, then the tax in each base is extracted.
                if (bPriceType)
                {
                    SalesOrderTax oSalesOrderTax = null;
                    decimal cTaxBaseSum = 0.0M;
                    decimal cMinValue = new decimal(-999999999);

                    foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
                    {
                        oTax.cTaxBase = DataTypeFunctions.gcRound(oTax.cTaxBase, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                        // The comparison with -999999999 holds for practically any base, so
                        // oSalesOrderTax ends as the last tax entry, which absorbs the rounding
                        // difference.
                        if (oTax.cTaxBase > cMinValue)
                            oSalesOrderTax = oTax;
                        cTaxBaseSum += oTax.cTaxBase;
                    }
                    // E.g. bases 84.03 and 15.98 sum to 100.01 against an OrderSum of 100.00, so
                    // the last entry's base becomes 15.97.
                    if (cTaxBaseSum != cOrderSum && oSalesOrderTax != null)
                        oSalesOrderTax.cTaxBase += cOrderSum - cTaxBaseSum;

                    foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
                    {
                        oTax.cTaxRate = Tax.gcGetTaxRate2(oClientInfo, oTax.lTaxKey);
                        oTax.cTaxValue = Tax.gcGetTaxValue2(oClientInfo, oTax.lTaxKey, oTax.cTaxBase, false);
                        oTax.cTaxValue = dorrador.Sys.Main.Currencies.gcCurrRoundCash(oClientInfo, oTax.cTaxValue, sCurrency);
                        cTaxSum += oTax.cTaxValue;
                    }
                    // For gross prices OrderSumGross equals OrderSum and TaxSum holds the
                    // extracted tax.
                    oSalesOrder.oMember.set_Prop("OrderSumGross", cOrderSum);
                    oSalesOrder.oMember.set_Prop("TaxSum", cTaxSum);

                }

                // Reconciles per-line rounding: total turnover should equal OrderSum - TaxSum,
                // where TaxSum is still 0 here for net prices. The difference comes off the
                // largest-turnover position, e.g. lines totalling 100.02 against 100.00 lower its
                // Turnover by 0.02.
                if (cTotalTurnover != cOrderSum - cTaxSum)
                {
                    cDifference = cTotalTurnover - (cOrderSum - cTaxSum);

                    if (oMainTaxPos != null)
                    {
                        cTurnover = oMainTaxPos.oMember.get_cProp("Turnover", 0) - cDifference;
                        oMainTaxPos.oMember.set_Prop("Turnover", cTurnover);

                        // InternalTurnover is recomputed from the corrected Turnover and revenue
                        // redone inline like gbRecalcInternalRevenue, but without rounding the
                        // valuation product and without the per-unit valuation step.
                        cTurnover = Currencies.gcCurrConvert(oClientInfo, cTurnover, oSalesOrder.oMember.get_dtProp("BookingDate", default(DateTime)),
                        oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0, false);
                        oMainTaxPos.oMember.set_Prop("InternalTurnover", cTurnover);

                        if (Math.Abs(oSalesOrderType.lRevenueStat) == (int)PublicEnums.wfEnumSalesOrderStatisticRevenueStats.wfSalesRevenueStatKeep)
                            oMainTaxPos.oMember.set_Prop("InternalRevenue", cTurnover);
                        else
                        {
                            decimal cFactor = oMainTaxPos.oMember.get_cProp("BaseQuantity", 0);
                            if (oMainTaxPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                            {
                                if (!dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoSalesCombMultKeepBase", false, 0, 0))
                                {
                                    if (cFactor > 0 && oMainTaxPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = 1;
                                    if (cFactor < 0 && oMainTaxPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = -1;
                                }
                            }
                            oMainTaxPos.oMember.set_Prop("InternalRevenue", cTurnover - oMainTaxPos.oMember.get_cProp("ValuationPrice", 0) * cFactor);
                        }

                        // Net prices: the same difference also comes off the tax base of the main
                        // position's tax key, so the tax computed below matches the corrected
                        // turnover.
                        if (!bPriceType)
                        {
                            lTaxKey = oMainTaxPos.oMember.get_lProp("TaxKey", 0);
                            foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
                            {
                                if (oTax.lTaxKey == lTaxKey)
                                    oTax.cTaxBase = oTax.cTaxBase - cDifference;
                            }
                        }
                    }
                }

                // Net prices: tax is computed on each base and added on top, so OrderSumGross =
                // OrderSum + TaxSum.
                if (!bPriceType)
                {
                    foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
                    {
                        oTax.cTaxRate = Tax.gcGetTaxRate2(oClientInfo, oTax.lTaxKey);
                        oTax.cTaxValue = Tax.gcGetTaxValue2(oClientInfo, oTax.lTaxKey, oTax.cTaxBase, true);
                        oTax.cTaxValue = Currencies.gcCurrRoundCash(oClientInfo, oTax.cTaxValue, sCurrency);
                        cOrderSum += oTax.cTaxValue;
                        cTaxSum += oTax.cTaxValue;
                    }
                    oSalesOrder.oMember.set_Prop("OrderSumGross", cOrderSum);
                    oSalesOrder.oMember.set_Prop("TaxSum", cTaxSum);
                }

                // Positions flagged NotCashDiscountable leave the cash-discountable amount with
                // their turnover and tax, e.g. gross 1,190.00 less a 100.00 line with 19.00 tax
                // gives 1,071.00.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                    {
                        lActPosType = oPos.oMember.get_lProp("PosType", 0);
                        if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText || lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
                        {
                            if (oPos.oMember.get_bProp("NotCashDiscountable", false))
                                cOrderSum = cOrderSum - oPos.oMember.get_cProp("Turnover", 0) - oPos.oMember.get_cProp("tmpTaxValue", 0);
                        }
                    }
                }

                oSalesOrder.oMember.set_Prop("OrderSumCashDiscountable", cOrderSum);

                // Handlers may veto before payments are touched; by then all sums are already
                // stored on the order.
                if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "RecalcPayments", DataTypeFunctions.gsCStr(oSalesOrder.lOrderID), oSalesOrder, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // A single payment is forced to be the default, so it receives the full gross sum.
                if (oSalesOrder.Payments.lCount() == 1) oSalesOrder.Payments[0].oMember.set_Prop("IsDefault", true);

                // Only the first default payment counts; later ones are demoted. Every non-default
                // payment keeps its own PaymentSum, and their total is what the default payment's
                // amount is reduced by.
                cPaymentSum = 0;
                bDefaultHit = false;
                foreach (SalesOrderPayment payment in oSalesOrder.Payments)
                {
                    if (bDefaultHit) payment.oMember.set_Prop("IsDefault", false);
                    if (!payment.oMember.get_bProp("IsDefault", false))
                        cPaymentSum += payment.oMember.get_cProp("PaymentSum", 0);
                    else
                        bDefaultHit = true;
                }

                // Payments without a fixed valid date take the order's ValutaDate, or OrderDate
                // when that is not a date; conditions with a dynamic valuta date then recompute it
                // from that date.
                foreach (SalesOrderPayment payment in oSalesOrder.Payments)
                {
                    if (!payment.oMember.get_bProp("IsFixedDate", false) || !DataTypeFunctions.gbDate(payment.oMember.get_dtProp("ValutaDate", default(DateTime))))
                    {
                        if (DataTypeFunctions.gbDate(oSalesOrder.oMember.get_dtProp("ValutaDate", default(DateTime))))
                            payment.oMember.set_Prop("ValutaDate", oSalesOrder.oMember.get_dtProp("ValutaDate", default(DateTime)));
                        else
                            payment.oMember.set_Prop("ValutaDate", oSalesOrder.oMember.get_dtProp("OrderDate", default(DateTime)));
                    }
                    if (dorrador.Sys.Main.PaymentConditions.gbDynamicValutaDate(oClientInfo, payment.oMember.get_lProp("PaymentCondition", 0)))
                        payment.oMember.set_Prop("ValutaDate", dorrador.Sys.Main.PaymentConditions.gdtGetValutaDate(oClientInfo, payment.oMember.get_lProp("PaymentCondition", 0),
                        payment.oMember.get_dtProp("ValutaDate", default(DateTime))));

                    // E.g. gross 1,000.00 with a 300.00 non-default payment gives the default
                    // payment 700.00.
                    if (payment.oMember.get_bProp("IsDefault", false))
                        payment.oMember.set_Prop("PaymentSum", oSalesOrder.oMember.get_cProp("OrderSumGross", 0) - cPaymentSum);
                }

                // Distributes each combination position's InternalTurnover, InternalRevenue and
                // Turnover onto its components.
                foreach (SalesOrderPos oTempPos in oSalesOrder.Positions)
                {
                    if (oTempPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                        mRecalcCombinationTurnover(oClientInfo, oTempPos, oTempPos.Combinations, oTempPos.oMember.get_cProp("InternalTurnover", 0), oTempPos.oMember.get_cProp("InternalRevenue", 0),
                        oTempPos.oMember.get_cProp("Turnover", 0));
                }

                // Commissions are calculated for every position in the collection from the freshly
                // computed turnover.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    foreach (SalesOrderPosComm commission in oPos.Commissions)
                        commission.gbCalcCommission(oClientInfo, oSalesOrder, oPos);
                }

                gbRecalcOrderWeight(oClientInfo, oSalesOrder);

                // TurnoverChange fires only for positions whose InternalTurnover differs from the
                // value stored at their last successful event; a failing handler aborts before
                // later positions are handled.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (oPos.oMember.get_cProp("InternalTurnover", 0) != oPos.oMember.get_cProp("PrevInternalTurnover", 0))
                    {
                        Collection TurnoverChange = new Collection();
                        TurnoverChange.Add(oSalesOrder, "SalesOrder", -1, -1);
                        TurnoverChange.Add(oPos, "SalesOrderPos", -1, -1);

                        if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "TurnoverChange", "", TurnoverChange, ref sErrorMessage))
                        {
                            oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                            return false;
                        }
                        oPos.oMember.set_Prop("PrevInternalTurnover", oPos.oMember.get_cProp("InternalTurnover", 0));
                    }
                }

                // The final after event can still veto, and the method then returns false with all
                // recalculated values already stored.
                if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Recalc", DataTypeFunctions.gsCStr(oSalesOrder.lOrderID), oSalesOrder, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                return true;
            }

            catch (System.Exception exp)
            {
                oClientInfo.LogSysEvent("Error in gbRecalcOrder: " + exp.Message);
                throw (exp);
            }
        }

        /// <summary>
        /// Sets one position's InternalRevenue from its InternalTurnover minus valuation price ×
        /// quantity, after optionally deriving ValuationPrice per unit. When the order type's
        /// lRevenueStat, ignoring sign, equals wfSalesRevenueStatKeep, revenue simply equals
        /// turnover. Always returns true.
        /// </summary>
        public static bool gbRecalcInternalRevenue(ClientInfo oClientInfo, SalesOrderPos oPos, SalesOrderType oType)
        {

            decimal cEggTotalSum;
            decimal cOrderSumGross;
            cOrderSumGross = oPos.oMember.get_cProp("InternalTurnover", 0);

            // ValuatePriceEachUnit: the valuation price becomes turnover per base unit, e.g.
            // 150.00 over 30 units gives 5.00; with a BaseQuantity of 0 the whole turnover is
            // used.
            if ((oPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagValuatePriceEachUnit) != 0)
            {
                cEggTotalSum = oPos.oMember.get_cProp("BaseQuantity", 0);
                if (cEggTotalSum == 0)
                {
                    oPos.oMember.set_Prop("ValuationPrice", cOrderSumGross);
                }
                else
                {
                    oPos.oMember.set_Prop("ValuationPrice", cOrderSumGross / cEggTotalSum);
                }
            }

            if (Math.Abs(oType.lRevenueStat) == (int)PublicEnums.wfEnumSalesOrderStatisticRevenueStats.wfSalesRevenueStatKeep)
            {
                oPos.oMember.set_Prop("InternalRevenue", cOrderSumGross);
            }
            else
            {
                decimal cFactor;
                // Combination positions also multiply by BaseQuantity, but with the
                // NoSalesCombMult attribute and NoSalesCombMultKeepBase off the factor shrinks to
                // 1 or -1, keeping only the quantity's sign.
                if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    cFactor = oPos.oMember.get_cProp("BaseQuantity", 0);
                    if (!dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoSalesCombMultKeepBase", false, 0, 0))
                    {
                        if (cFactor > 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = 1;
                        if (cFactor < 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = -1;
                    }
                    // E.g. ValuationPrice 4.20 × BaseQuantity 10 = 42.00, so an InternalTurnover
                    // of 60.00 yields a revenue of 18.00.
                    cEggTotalSum = DataTypeFunctions.gcRound(oPos.oMember.get_cProp("ValuationPrice", 0) * cFactor, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                }
                else
                {
                    cEggTotalSum = DataTypeFunctions.gcRound(oPos.oMember.get_cProp("ValuationPrice", 0) * oPos.oMember.get_cProp("BaseQuantity", 0), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                }
                oPos.oMember.set_Prop("InternalRevenue", cOrderSumGross - cEggTotalSum);
            }
            return true;

        }

        /// <summary>
        /// Same revenue rule for one combination component, using its own InternalTurnover and
        /// ValuationPrice, its BaseQuantityS (quantity scaled by the parent factor) and the parent
        /// position's NoSalesCombMult attribute. Always returns true.
        /// </summary>
        public static bool gbRecalcInternalRevenueComb(ClientInfo oClientInfo, SalesOrderPos oPos, SalesOrderPosComb oComb, SalesOrderType oType)
        {
            decimal cEggTotalSum;
            decimal cOrderSumGross;
            cOrderSumGross = oComb.oMember.get_cProp("InternalTurnover", 0);

            // No revenue statistic
            if (Math.Abs(oType.lRevenueStat) == (int)PublicEnums.wfEnumSalesOrderStatisticRevenueStats.wfSalesRevenueStatKeep)
            {
                oComb.oMember.set_Prop("InternalRevenue", cOrderSumGross);
            }
            else
            {
                decimal cFactor;
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    cFactor = oComb.oMember.get_cProp("BaseQuantityS", 0);
                    if (!dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoSalesCombMultKeepBase", false, 0, 0))
                    {
                        if (cFactor > 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = 1;
                        if (cFactor < 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = -1;
                    }
                    cEggTotalSum = DataTypeFunctions.gcRound(oComb.oMember.get_cProp("ValuationPrice", 0) * cFactor, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                }
                else
                {
                    cEggTotalSum = DataTypeFunctions.gcRound(oComb.oMember.get_cProp("ValuationPrice", 0) * oComb.oMember.get_cProp("BaseQuantityS", 0), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                }

                oComb.oMember.set_Prop("InternalRevenue", cOrderSumGross - cEggTotalSum);
            }
            return true;

        }

        /// <summary>
        /// Switches the order to sCurrUnit at dRate and converts each position's Price from the old
        /// currency and rate. When the old currency has no rate at all (no stored rate, not
        /// internal, not EMU, no rate on the booking date), nothing is converted: positions priced
        /// 0 are re-priced from the product, the others keep their numbers. Other amounts wait for
        /// gbRecalcOrder. Always returns true.
        /// </summary>
        public static bool gbChangeCurrency(ClientInfo oClientInfo, SalesOrder oSalesOrder, string sCurrUnit, double dRate = 0)
        {
            DateTime m_dtBookingDate = oSalesOrder.oMember.get_dtProp("BookingDate", default(DateTime));
            int m_lBookingPeriod = oSalesOrder.oMember.get_lProp("BookingPeriod", 0);

            string sOldCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit", "");
            double dOldCurrRate = oSalesOrder.oMember.get_dProp("CurrRate", 0);
            // The header is switched before the loop, so gbRefreshProductPrice receives an order
            // that already carries the new currency and rate.
            oSalesOrder.oMember.set_Prop("CurrUnit", sCurrUnit);
            oSalesOrder.oMember.set_Prop("CurrRate", dRate);

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                decimal cOldPrice = oPos.oMember.get_cProp("Price", 0);
                // All four conditions must hold for the no-rate branch; a known rate by any route
                // converts the price.
                if (dOldCurrRate == 0 && dorrador.Sys.Main.Currencies.gbCurrUnitInternal(oClientInfo, m_lBookingPeriod, sOldCurrUnit) == false &&
                dorrador.Sys.Main.Currencies.gbCurrUnitEMU(oClientInfo, m_lBookingPeriod, sOldCurrUnit) == false && dorrador.Sys.Main.Currencies.gdCurrRate(oClientInfo, m_dtBookingDate, sOldCurrUnit) == 0)
                {
                    if (cOldPrice == 0)
                        SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oPos);
                }
                else
                {
                    oPos.oMember.set_Prop("Price", Currencies.gcCurrConvert(oClientInfo, cOldPrice, m_dtBookingDate, sOldCurrUnit, dOldCurrRate, sCurrUnit, dRate, true));
                }
            }
            return true;
        }

        /// <summary>
        /// Stores Taxation and TaxEUCountry, then calls gbRefreshPosTax for every position so each
        /// re-derives its tax from them; tax sums change only at the next gbRecalcOrder. Always
        /// returns true.
        /// </summary>
        public static bool gbChangeTaxation(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lTaxation, string sEUCountry)
        {
            oSalesOrder.oMember.set_Prop("Taxation", lTaxation);
            oSalesOrder.oMember.set_Prop("TaxEUCountry", sEUCountry);
            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                SalesOrderPosMethods.gbRefreshPosTax(oClientInfo, oSalesOrder, oPos);
            return true;

        }

        /// <summary>
        /// Converts every position's Price between gross and net when the price type changes; an
        /// unchanged type returns at once. Towards 0 the tax contained in the price is removed,
        /// otherwise tax on the price is added, e.g. 119.00 at 19 % becomes 100.00 and back.
        /// Rounding uses currency rounding for negative PriceDecimals, else that many places.
        /// PriceType is stored after all prices.
        /// </summary>
        public static bool gbChangePriceType(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lPriceType)
        {
            if (lPriceType == oSalesOrder.oMember.get_lProp("PriceType", 0)) return true;
            decimal cPrice;
            int lPriceDecimals;
            string sPriceCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit", "");

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                cPrice = oPos.oMember.get_cProp("Price", 0);
                if (lPriceType == 0)
                    cPrice = cPrice - Tax.gcGetTaxValue2(oClientInfo, oPos.oMember.get_lProp("TaxKey", 0), cPrice, false);
                else
                    cPrice = cPrice + Tax.gcGetTaxValue2(oClientInfo, oPos.oMember.get_lProp("TaxKey", 0), cPrice, true);

                lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
                if (lPriceDecimals < 0)
                {
                    cPrice = dorrador.Sys.Main.Currencies.gcCurrRound(oClientInfo, cPrice, sPriceCurrUnit);
                }
                else
                {
                    cPrice = dorrador.Sys.Tools.DataTypeFunctions.gcRound(cPrice, lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                }
                oPos.oMember.set_Prop("Price", cPrice);
            }
            oSalesOrder.oMember.set_Prop("PriceType", lPriceType);
            return true;

        }

        /// <summary>
        /// Writes the seven SA* delivery fields verbatim; DeliveryAddressID, taxation and the PO
        /// box are left to the caller. Always returns true.
        /// </summary>
        public static bool gbSetDeliveryAddress(ClientInfo oClientInfo, ref SalesOrder oSalesOrder, string sName1, string sName2, string sStreet, string sStreet2, string sPostalCode, string sCity, string sCountry)
        {
            oSalesOrder.oMember.set_Prop("SAName1", sName1);
            oSalesOrder.oMember.set_Prop("SAName2", sName2);
            oSalesOrder.oMember.set_Prop("SAStreet", sStreet);
            oSalesOrder.oMember.set_Prop("SAStreet2", sStreet2);
            oSalesOrder.oMember.set_Prop("SAPostalCode", sPostalCode);
            oSalesOrder.oMember.set_Prop("SACity", sCity);
            oSalesOrder.oMember.set_Prop("SACountry", sCountry);
            return true;

        }

        /// <summary>
        /// Sets the delivery address from an address record. A before-event handler can take over
        /// by setting Return, which returns its Result. ID 0 clears the SA* fields and
        /// DeliveryAddressID; an unknown ID returns false and leaves both untouched. Private
        /// addresses get their name lines rebuilt. Taxation is not re-derived here, unlike in
        /// gbSetCustomer.
        /// </summary>
        public static bool gbSetDeliveryAddressID(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lAddressID)
        {
            DynamicObject parameter = new DynamicObject();
            parameter.set_Prop("SalesOrder", oSalesOrder);
            parameter.set_Prop("AddressID", lAddressID);
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "SetDeliveryAddressID", "", parameter);
            if (parameter.get_bProp("Return", false)) return parameter.get_bProp("Result", false);

            // ID 0 clears both the reference and all seven address fields.
            if (lAddressID == 0)
            {
                oSalesOrder.oMember.set_Prop("DeliveryAddressID", lAddressID);
                return gbSetDeliveryAddress(oClientInfo, ref oSalesOrder, "", "", "", "", "", "", "");

            }
            else
            {
                bool result;
                Recordset oRS;
                oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // DeliveryAddressID is updated only after the fields were copied from an existing
                // row.
                if (!oRS.EOF)
                {
                    string sName1 = oRS.get_Item("Name1").sValue;
                    string sName2 = oRS.get_Item("Name2").sValue;
                    if (oRS.get_Item("IsPrivateAddress").bValue)
                    {
                        SalesOrderTools.gGetPrivateAddressLines(oClientInfo, oRS.get_Item("Name1").sValue, oRS.get_Item("Name2").sValue, oRS.get_Item("AddrTitle").sValue, oRS.get_Item("AddrContactTitle").sValue, ref sName1, ref sName2);
                    }
                    result = gbSetDeliveryAddress(oClientInfo, ref oSalesOrder, sName1, sName2, oRS.get_Fields("Street").sValue, oRS.get_Fields("Street2").sValue,
                    oRS.get_Fields("PostalCode").sValue, oRS.get_Fields("City").sValue, oRS.get_Fields("Country").sValue);
                    oRS.Close();
                    oSalesOrder.oMember.set_Prop("DeliveryAddressID", lAddressID);
                }
                else
                    result = false;
                return result;

            }
        }

        public static bool gbSetPaymentAddress(ClientInfo oClientInfo, ref SalesOrder oSalesOrder, string sName1, string sName2, string sStreet, string sStreet2, string sPostalCode, string sCity, string sCountry)
        {
            oSalesOrder.oMember.set_Prop("PAName1", sName1);
            oSalesOrder.oMember.set_Prop("PAName2", sName2);
            oSalesOrder.oMember.set_Prop("PAStreet", sStreet);
            oSalesOrder.oMember.set_Prop("PAStreet2", sStreet2);
            oSalesOrder.oMember.set_Prop("PAPostalCode", sPostalCode);
            oSalesOrder.oMember.set_Prop("PACity", sCity);
            oSalesOrder.oMember.set_Prop("PACountry", sCountry);
            return true;

        }

        /// <summary>
        /// Same as gbSetDeliveryAddressID for the PA* fields and PaymentAddressID, except that
        /// names are copied as stored even for private addresses.
        /// </summary>
        public static bool gbSetPaymentAddressID(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lAddressID)
        {
            DynamicObject parameter = new DynamicObject();
            parameter.set_Prop("SalesOrder", oSalesOrder);
            parameter.set_Prop("AddressID", lAddressID);
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "SetPaymentAddressID", "", parameter);
            if (parameter.get_bProp("Return", false)) return parameter.get_bProp("Result", false);

            if (lAddressID == 0)
            {
                oSalesOrder.oMember.set_Prop("PaymentAddressID", lAddressID);
                return gbSetPaymentAddress(oClientInfo, ref oSalesOrder, "", "", "", "", "", "", "");
            }
            else
            {
                bool result;
                Recordset oRS;
                oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + lAddressID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!oRS.EOF)
                {
                    // All values come straight from the address row, with no PO-box or
                    // private-address handling.
                    result = gbSetPaymentAddress(oClientInfo, ref oSalesOrder, oRS.get_Fields("Name1").sValue, oRS.get_Fields("Name2").sValue, oRS.get_Fields("Street").sValue, oRS.get_Fields("Street2").sValue,
                    oRS.get_Fields("PostalCode").sValue, oRS.get_Fields("City").sValue, oRS.get_Fields("Country").sValue);
                    oRS.Close();
                    oSalesOrder.oMember.set_Prop("PaymentAddressID", lAddressID);
                }
                else
                    result = false;
                return result;

            }
        }

        /// <summary>
        /// Assigns hierarchical position numbers such as 1, 2, 2.1, 2.2. Headers open a sub-level,
        /// discount positions with DiscountType 0 close one, and positions flagged ShowAdditional
        /// are numbered as sub-items of the position before them. Alternative and additional
        /// positions get numbers only when the matching general property is on; internal positions
        /// get an empty number. A before-event handler can replace the run via Return and Result,
        /// or adjust each number with UsePosSysEvent. Always returns true otherwise.
        /// </summary>
        public static bool gbRenumberPos(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            // Nesting deeper than 20 levels is clamped to 20, so the counter array with 21 entries
            // is never indexed past its end.
            int MAXLEVEL = 20;
            int lActPosType;
            int lLevel = 0;
            int i;
            int[] lCounter = new int[MAXLEVEL + 1];
            string sPosNumber;
            bool boolInc;

            DynamicObject parameter = new DynamicObject();
            parameter.set_Prop("Order", oSalesOrder);
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "RenumberPos", "", parameter);
            if (parameter.get_bProp("Return", false)) return parameter.get_bProp("Result", false);

            bool bUsePosSysEvent = parameter.get_bProp("UsePosSysEvent", false);

            bool bNumAltPos = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_NumberAlternativePos", false, 0, 0);
            bool bNumAdditionalPos = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_NumberAdditionalPos", false, 0, 0);

            bool AdditionalFlag = false;
            // The top level starts at 1. A header's own increment lands on its new sub-level, so
            // e.g. Product, Header, Product, Product, Discount type 0, Product are numbered 1, 2,
            // 2.1, 2.2, 2, 3: the closing discount repeats the header's number and then advances
            // the parent.
            lCounter[0] = 1;
            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                // Deleted positions, and positions marked IsAdditional unless
                // SalesOrders_NumberAdditionalPos is on, are skipped entirely and keep whatever
                // PosNumber they had.
                if (!oPos.oMember.get_bProp("PosDeleted", false) && (bNumAdditionalPos || !oPos.oMember.get_bProp("IsAdditional", false)))
                {
                    lActPosType = oPos.oMember.get_lProp("PosType", 0);

                    // Product, text, header and discount positions always count; alternative and
                    // additional types count only through their general properties.
                    switch (lActPosType)
                    {
                        case (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct:
                        case (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText:
                        case (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader:
                        case (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount:
                            boolInc = true;
                            break;
                        default:
                            boolInc = (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative && bNumAltPos) ||
                            (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAdditional && bNumAdditionalPos);
                            break;
                    }

                    bool bTempLevelBreak = false;
                    // A DiscountType 0 discount closes the current level before it is numbered, so
                    // it takes the enclosing level's number; bTempLevelBreak stops the block-exit
                    // step below from advancing that counter a second time.
                    if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount && oPos.oMember.get_lProp("DiscountType", 0) == 0)
                    {
                        if (lLevel > 0) lLevel -= 1;

                        bTempLevelBreak = true;
                    }

                    // Leaving a ShowAdditional block: the first counting position without the flag
                    // returns to the parent level and advances the parent counter, which was held
                    // back when the block opened.
                    if ((AdditionalFlag && (((oPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagShowAdditional)) == 0) && boolInc))
                    {
                        if (lLevel > 0) lLevel -= 1;
                        if (!bTempLevelBreak) lCounter[lLevel] = lCounter[lLevel] + 1;
                        AdditionalFlag = false;
                    }

                    // Entering a block: the parent counter, already advanced after the main
                    // position, is stepped back by one so the sub-items hang under the main
                    // position's number, e.g. 1, 1.1, 1.2, then 2.
                    if (!AdditionalFlag && ((oPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagShowAdditional)) != 0)
                    {
                        lCounter[lLevel] = lCounter[lLevel] - 1;
                        lLevel += 1;
                        if (lLevel > MAXLEVEL) lLevel = MAXLEVEL;
                        lCounter[lLevel] = 1;
                        AdditionalFlag = true;
                    }

                    sPosNumber = "";

                    // The number joins the counters of levels 0 to lLevel with dots; positions
                    // that do not count get an empty number.
                    if (boolInc)
                    {
                        for (i = 0; i <= lLevel; i++)
                        {
                            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPosNumber)) sPosNumber = sPosNumber + ".";
                            sPosNumber = sPosNumber + lCounter[i];
                        }
                    }

                    // Internal positions show no number and do not advance the counter, unless the
                    // per-position event below changes that.
                    if (oPos.oMember.get_bProp("IsInternalPos", false))
                    {
                        sPosNumber = "";
                        boolInc = false;
                    }


                    // The per-position event receives the proposed number and increment flag and
                    // may rewrite both before they take effect.
                    if (bUsePosSysEvent)
                    {
                        parameter = new DynamicObject();
                        parameter.set_Prop("Order", oSalesOrder);
                        parameter.set_Prop("Pos", oPos);
                        parameter.set_Prop("Number", sPosNumber);
                        parameter.set_Prop("IncNumber", boolInc);
                        dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "RenumberPos_Pos", "", parameter);
                        sPosNumber = parameter.get_sProp("Number", "");
                        boolInc = parameter.get_bProp("IncNumber", false);
                    }

                    oPos.oMember.set_Prop("PosNumber", sPosNumber);

                    // The header's increment, applied on the next line, goes to its new sub-level,
                    // which starts at 0.
                    if (lActPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader)
                    {
                        lLevel += 1;
                        if (lLevel > MAXLEVEL) lLevel = MAXLEVEL;
                        lCounter[lLevel] = 0;
                    }

                    if (boolInc) lCounter[lLevel] = lCounter[lLevel] + 1;
                }

            }
            return true;

        }

        /// <summary>
        /// Overload chain: bNumbers and bDate default to false, which compares raw property values.
        /// </summary>
        public static bool gbSortPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, string sProperty)
        {
            return gbSortPos(oClientInfo, oSalesOrder, sProperty, false);
        }

        public static bool gbSortPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, string sProperty, bool bNumbers)
        {
            return gbSortPos(oClientInfo, oSalesOrder, sProperty, bNumbers, false);
        }

        /// <summary>
        /// Sorts positions by sProperty inside blocks bounded by headers and discount positions,
        /// which keep their place. bNumbers compares as currency, bDate as dates. Returns false if
        /// anything throws, after logging.
        /// </summary>
        public static bool gbSortPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, string sProperty, bool bNumbers, bool bDate)
        {
            try
            {
                Collection colSorted = new Collection();

                // Each header or discount gets its own odd group number between the even numbers
                // of the blocks around it, e.g. P P H P D P gives groups 0 0 1 2 3 4, so sorting
                // never moves a position across a separator.
                int lGroupNr = 0;
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    int lPosType = oPos.oMember.get_lProp("PosType", 0);
                    if (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeHeader || lPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                    {
                        lGroupNr++;
                        oPos.oMember.set_Prop("tmpGroupValue", lGroupNr);
                        lGroupNr++;
                    }
                    else
                    {
                        oPos.oMember.set_Prop("tmpGroupValue", lGroupNr);
                    }
                }

                // Selection sort: each pass finds the smallest group and then value among the
                // positions still in the collection, removes it and appends it to colSorted;
                // afterwards all positions are added back in that order.
                int lLastIndex = oSalesOrder.Positions.lCount() - 1;

                while (lLastIndex >= 0)
                {

                    int lMinIndex = 0;
                    SalesOrderPos oPos = oSalesOrder.Positions[lMinIndex];

                    object oMinValue = oPos.oMember.get_vntProp(sProperty, null);
                    int lMinGroup = oPos.oMember.get_lProp("tmpGroupValue", 0);

                    // NULL becomes '' and values are converted to currency or date when the flags
                    // ask, so comparisons are numeric or chronological instead of textual; bDate
                    // is applied last when both are set.
                    if (DataTypeFunctions.IsDBNull(oMinValue)) oMinValue = "";
                    if (bNumbers) oMinValue = DataTypeFunctions.gcCCur(oMinValue);
                    if (bDate) oMinValue = DataTypeFunctions.gdtCDate(oMinValue);

                    for (int i = 1; i <= lLastIndex; i++)
                    {
                        SalesOrderPos oIPos = oSalesOrder.Positions[i];
                        object oValue = oIPos.oMember.get_vntProp(sProperty, null);
                        if (DataTypeFunctions.IsDBNull(oValue)) oValue = "";
                        if (bNumbers) oValue = DataTypeFunctions.gcCCur(oValue);
                        if (bDate) oValue = DataTypeFunctions.gdtCDate(oValue);
                        // A lower group always wins; within the same group only a strictly smaller
                        // value replaces the candidate, so equal values keep their original order.
                        if ((DataTypeFunctions.glCompareValues(oValue, oMinValue) < 0 && oIPos.oMember.get_lProp("tmpGroupValue", 0) == lMinGroup) || (oIPos.oMember.get_lProp("tmpGroupValue", 0) < lMinGroup))
                        {
                            oPos = oIPos;
                            oMinValue = oValue;
                            lMinGroup = oIPos.oMember.get_lProp("tmpGroupValue", 0);
                            lMinIndex = i;
                        }
                    }

                    lLastIndex -= 1;
                    // Removing the minimum shifts later positions down one index, and lLastIndex
                    // shrinks with it, so each pass scans exactly the positions still left.
                    oSalesOrder.Positions.bRemove(lMinIndex);
                    colSorted.Add(oPos, "", -1, -1);
                }

                foreach (SalesOrderPos oSortedPos in colSorted) oSalesOrder.Positions.bAdd(oSortedPos, -1);

                return true;
            }

            catch (System.Exception exp)
            {
                // Errors are logged and reported as false here instead of being rethrown.
                oClientInfo.LogSysEvent("Error in wfSalesOrders.SalesOrderMethods.gbSortPos:" + exp.Message);
                return false;
            }
        }

        /// <summary>
        /// Overload chain: each step adds one flag set to false, up to the eleven-parameter version
        /// that does the work.
        /// </summary>
        public static int glCopyOrder(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, int lOrderType, bool bChangeConditions, bool bSaveFinal)
        {
            return glCopyOrder(oClientInfo, lOrderID, lCustomer, lProspect, lOrderType, bChangeConditions, bSaveFinal, false);
        }

        public static int glCopyOrder(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, int lOrderType, bool bChangeConditions, bool bSaveFinal, bool bRefreshTexts)
        {
            return glCopyOrder(oClientInfo, lOrderID, lCustomer, lProspect, lOrderType, bChangeConditions, bSaveFinal, bRefreshTexts, false);
        }

        public static int glCopyOrder(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, int lOrderType, bool bChangeConditions, bool bSaveFinal, bool bRefreshTexts, bool bRefreshCommissions)
        {
            return glCopyOrder(oClientInfo, lOrderID, lCustomer, lProspect, lOrderType, bChangeConditions, bSaveFinal, bRefreshTexts, bRefreshCommissions, false);
        }

        public static int glCopyOrder(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, int lOrderType, bool bChangeConditions, bool bSaveFinal, bool bRefreshTexts, bool bRefreshCommissions, bool bKeepCreditCard)
        {
            return glCopyOrder(oClientInfo, lOrderID, lCustomer, lProspect, lOrderType, bChangeConditions, bSaveFinal, bRefreshTexts, bRefreshCommissions, bKeepCreditCard, false);
        }

        /// <summary>
        /// Creates and saves a new order from lOrderID for a customer, or for a prospect when
        /// lCustomer is 0, and returns the new OrderID or 0 with an error in oErrors.
        /// bChangeConditions re-prices with the new customer's currency, price type and product
        /// prices; otherwise currency, price type and payments of the source are kept. Other flags
        /// refresh texts, commissions and discounts or keep credit card data. The Copy before event
        /// can rewrite all arguments except lOrderID and bRefreshDiscounts.
        /// </summary>
        public static int glCopyOrder(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, int lOrderType, bool bChangeConditions, bool bSaveFinal, bool bRefreshTexts, bool bRefreshCommissions, bool bKeepCreditCard, bool bRefreshDiscounts)
        {
            SalesOrder oOrder;
            string sHeaderText;
            string sFooterText;
            int lNewOrderID;
            int lState;
            int lContact;
            int lAddressID;
            int lPaymentCondition = 0;
            int lPosType;
            int lListType;
            string sCustomerAssortment;

            string sOldCurrUnit;
            bool bOldPriceType;
            bool bSourcePriceType;
            string sPriceCurrUnit;
            decimal cPrice;
            decimal cDiscount;
            bool bQuantityReached = false;
            int lBookingPeriod = 0;

            DynamicObject oPara = new DynamicObject();
            DateTime dDeliveryDate;
            string sShipmentCondition;

            // SalesOrderCopy_NoDeliveryDates resets delivery dates to the session booking date,
            // SalesOrderCopy_ShipmentCond keeps the source shipment condition, and
            // SalesOrderCopy_AllPayments copies every payment instead of only the first payment's
            // condition.
            bool bLast = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_NoDeliveryDates", false, 0, 0);
            bool bSC = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_ShipmentCond", false, 0, 0);
            bool bPaym = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_AllPayments", false, 0, 0);

            oOrder = new SalesOrder();
            // The source is loaded into the same object that is later saved as the new order, so
            // everything not reset below carries over.
            if (!oOrder.gbLoad(oClientInfo, lOrderID, true))
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Urspungsbelegs."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            string sErrorMessage = "";

            DynamicObject out_oPara = new DynamicObject();
            out_oPara.set_Prop("OrderID", lOrderID);
            out_oPara.set_Prop("Order", oOrder);
            out_oPara.set_Prop("CustomerID", lCustomer);
            out_oPara.set_Prop("ProspectID", lProspect);
            out_oPara.set_Prop("OrderType", lOrderType);
            out_oPara.set_Prop("ChangeConditions", bChangeConditions);
            out_oPara.set_Prop("SaveFinal", bSaveFinal);
            out_oPara.set_Prop("RefreshTexts", bRefreshTexts);
            out_oPara.set_Prop("RefreshCommissions", bRefreshCommissions);
            out_oPara.set_Prop("KeepCreditCard", bKeepCreditCard);
            if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Copy", "", out_oPara, ref sErrorMessage))
            {
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Values a handler wrote into the bag replace the arguments for the rest of the copy.
            lCustomer = out_oPara.get_lProp("CustomerID", 0);
            lProspect = out_oPara.get_lProp("ProspectID", 0);
            lOrderType = out_oPara.get_lProp("OrderType", 0);
            bChangeConditions = out_oPara.get_bProp("ChangeConditions", false);
            bSaveFinal = out_oPara.get_bProp("SaveFinal", false);
            bRefreshTexts = out_oPara.get_bProp("RefreshTexts", false);
            bRefreshCommissions = out_oPara.get_bProp("RefreshCommissions", false);
            bKeepCreditCard = out_oPara.get_bProp("KeepCreditCard", false);

            // Kept now because gbSetCustomer below overwrites DeliveryDate and the shipment
            // condition.
            dDeliveryDate = oOrder.oMember.get_dtProp("DeliveryDate", default(DateTime));
            sShipmentCondition = oOrder.oMember.get_sProp("ShipmentCondition", "");

            // References to source positions, completion flags and production links are cleared so
            // the copy starts unlinked and uncompleted.
            foreach (SalesOrderPos oPosNew in oOrder.Positions)
            {
                oPosNew.oMember.set_Prop("MainPosID", 0);
                oPosNew.oMember.set_Prop("ReferencePosID", 0);
                oPosNew.oMember.set_Prop("PosCompleted", 0);
                oPosNew.oMember.set_Prop("PosCompleted1", 0);
                oPosNew.oMember.set_Prop("ReservationPosID", 0);
                oPosNew.oMember.set_Prop("ProductionOrderID", 0);
                oPosNew.oMember.set_Prop("PPSOrderCreated", 0);
                oPosNew.oMember.set_Prop("PPSProposalCreated", 0);
            }
            oOrder.oMember.set_Prop("ReferenceOrderID", 0);
            oOrder.oMember.set_Prop("OrderCompleted", 0);
            oOrder.oMember.set_Prop("OrderCompleted1", 0);
            // Header and footer texts, currency and price type of the source are saved here
            // because gbSetCustomer below replaces them.
            Collection cSavedPayments = new Collection();
            sHeaderText = oOrder.oMember.get_sProp("HeaderText", "");
            sFooterText = oOrder.oMember.get_sProp("FooterText", "");
            sPriceCurrUnit = oOrder.oMember.get_sProp("CurrUnit", "");
            bSourcePriceType = oOrder.oMember.get_bProp("PriceType", false);
            // Without condition changes the source payments are remembered: all of them with
            // SalesOrderCopy_AllPayments, otherwise only the first payment's condition.
            if (!bChangeConditions)
            {
                if (bPaym)
                {
                    foreach (SalesOrderPayment oPayment in oOrder.Payments)
                        cSavedPayments.Add(oPayment, "", -1, -1);
                }
                else if (oOrder.Payments.lCount() > 0)
                    lPaymentCondition = oOrder.Payments[0].oMember.get_lProp("PaymentCondition", 0);

                // The first credit-card payment's properties are copied into oPara via gbNew so
                // the card data can be restored after the payments are rebuilt.
                if (bKeepCreditCard && oOrder.Payments.bCreditCard(oClientInfo))
                {
                    foreach (SalesOrderPayment oPayment in oOrder.Payments)
                    {
                        if (oPayment.bCreditCard(oClientInfo))
                        {
                            oPara = new DynamicObject();
                            oPara.gbNew(oPayment.oMember);
                            break;
                        }
                    }
                }
            }

            // The target order type is applied before the customer, so gbSetCustomer reads the new
            // OrderType for its lookups.
            if (!oOrder.gbInitOrderType(oClientInfo, lOrderType))
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Belegart."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return 0;
            }
            // A different or missing customer drops the source's delivery and payment addresses
            // and their IDs, so gbSetCustomer's defaults apply; for the same customer they survive
            // unless gbSetCustomer overwrites them.
            if (lCustomer == 0 || !(lCustomer == oOrder.oMember.get_lProp("CustomerID", 0)))
            {
                oOrder.oMember.set_Prop("SAName1", "");
                oOrder.oMember.set_Prop("SAName2", "");
                oOrder.oMember.set_Prop("SAStreet", "");
                oOrder.oMember.set_Prop("SAStreet2", "");
                oOrder.oMember.set_Prop("SAPostalCode", "");
                oOrder.oMember.set_Prop("SACity", "");
                oOrder.oMember.set_Prop("SACountry", "");
                oOrder.oMember.set_Prop("PAName1", "");
                oOrder.oMember.set_Prop("PAName2", "");
                oOrder.oMember.set_Prop("PAStreet", "");
                oOrder.oMember.set_Prop("PAStreet2", "");
                oOrder.oMember.set_Prop("PAPostalCode", "");
                oOrder.oMember.set_Prop("PACity", "");
                oOrder.oMember.set_Prop("PACountry", "");
                oOrder.oMember.set_Prop("DeliveryAddressID", 0);
                oOrder.oMember.set_Prop("PaymentAddressID", 0);

            }
            // Source state, contact and AddressID are captured before gbSetCustomer or
            // gbSetProspect replace them.
            lState = oOrder.oMember.get_lProp("ManualOrderState", 0);
            lContact = oOrder.oMember.get_lProp("ContactID", 0);
            lAddressID = oOrder.oMember.get_lProp("AddressID", 0);

            // A customer takes precedence over a prospect; ProspectID is cleared first so the copy
            // is no longer tied to a prospect.
            if (lCustomer != 0)
            {
                oOrder.oMember.set_Prop("ProspectID", 0);
                if (!gbSetCustomer(oClientInfo, oOrder, lCustomer))
                {
                    oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen des Kunden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return 0;
                }
            }
            else if (lProspect != 0)
            {
                if (!gbSetProspect(oClientInfo, oOrder, lProspect))
                {
                    oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen des Interessenten."), "",
                    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return 0;
                }
            }
            else
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kein Empfänger angegeben."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // The source ManualOrderState is restored unless OrderCopyResetManualOrderState is on,
            // overriding the state gbSetCustomer derived.
            if (!dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderCopyResetManualOrderState", false, 0, 0))
                oOrder.oMember.set_Prop("ManualOrderState", lState);

            // The source contact is restored only when the main address did not change and
            // SalesOrderCopy_KeepContactID is on.
            if (lAddressID == oOrder.oMember.get_lProp("AddressID", 0) && dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_KeepContactID", false, 0, 0))
                gbSetContact(oClientInfo, oOrder, lContact, false);

            if (!bLast)
                oOrder.oMember.set_Prop("DeliveryDate", dDeliveryDate);

            if (bSC)
                oOrder.oMember.set_Prop("ShipmentCondition", sShipmentCondition);

            // Property setzen MUß nach gbSetCustomer aufgerufen werden!
            sOldCurrUnit = oOrder.oMember.get_sProp("CurrUnit", "");
            // The source currency and price type go back on the order; the new customer's values
            // remain in sOldCurrUnit and bOldPriceType for the conversion below.
            bOldPriceType = oOrder.oMember.get_bProp("PriceType", false);
            oOrder.oMember.set_Prop("CurrUnit", sPriceCurrUnit);
            oOrder.oMember.set_Prop("PriceType", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bSourcePriceType));

            // Source header and footer texts are restored unless texts are to be refreshed later.
            if (!bRefreshTexts)
            {
                oOrder.oMember.set_Prop("HeaderText", sHeaderText);
                oOrder.oMember.set_Prop("FooterText", sFooterText);
            }
            // Conversion from the source's currency and price type to the new customer's: prices
            // are converted first, then the CopyRefreshProductPrices event can cancel the
            // re-pricing of positions.
            if (bChangeConditions)
            {
                // Konvertierung durchführen
                gbChangeCurrency(oClientInfo, oOrder, sOldCurrUnit, 0);
                gbChangePriceType(oClientInfo, oOrder, dorrador.Sys.Tools.DataTypeFunctions.glCInt(bOldPriceType));

                // {Preisfindung}
                DynamicObject oPara2 = new DynamicObject();
                oPara2.set_Prop("Order", oOrder);
                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "CopyRefreshProductPrices", "", oPara2);
                bool bCancel = oPara2.get_bProp("Cancel", false);
                if (!bCancel)
                {
                    foreach (SalesOrderPos oPos in oOrder.Positions)
                    {
                        // Position types numerically below wfSalesPosTypeTextOnly are re-priced
                        // from the product; the comparison relies on the enum's numeric order.
                        if (oPos.oMember.get_lProp("PosType", 0) < (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeTextOnly)
                            SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oOrder, oPos);
                    }
                }
            }
            else
            {
                // Keeping conditions: each saved payment is rebuilt for the new customer from its
                // condition and its terms, dates, sums, default flag and account are copied over.
                // Otherwise one default payment is set from the first source condition, and a
                // condition of 0 just clears the list.
                if (bPaym)
                {
                    oOrder.Payments.bClear();
                    foreach (SalesOrderPayment oSource in cSavedPayments)
                    {
                        SalesOrderPayment oPayment = new SalesOrderPayment();
                        oPayment.gbSetPaymentCondition(oClientInfo, oSource.oMember.get_lProp("PaymentCondition", 0), oOrder.oMember.get_lProp("CustomerID", 0));
                        oPayment.oMember.set_Prop("CollectionType", oSource.oMember.get_sProp("CollectionType", ""));
                        oPayment.oMember.set_Prop("CashDiscountPercent1", oSource.oMember.get_cProp("CashDiscountPercent1", 0));
                        oPayment.oMember.set_Prop("CashDiscountPercent2", oSource.oMember.get_cProp("CashDiscountPercent2", 0));
                        oPayment.oMember.set_Prop("CashDiscountDuration1", oSource.oMember.get_lProp("CashDiscountDuration1", 0));
                        oPayment.oMember.set_Prop("CashDiscountDuration2", oSource.oMember.get_lProp("CashDiscountDuration2", 0));
                        oPayment.oMember.set_Prop("PaymentTarget", oSource.oMember.get_lProp("PaymentTarget", 0));
                        oPayment.oMember.set_Prop("ValutaDate", oSource.oMember.get_dtProp("ValutaDate", default(DateTime)));
                        oPayment.oMember.set_Prop("IsDefault", oSource.oMember.get_lProp("IsDefault", 0));
                        oPayment.oMember.set_Prop("PaymentSum", oSource.oMember.get_cProp("PaymentSum", 0));
                        oPayment.oMember.set_Prop("IsFixedDate", oSource.oMember.get_lProp("IsFixedDate", 0));
                        oPayment.oMember.set_Prop("PaymentAccountID", oSource.oMember.get_lProp("PaymentAccountID", 0));

                        oOrder.Payments.bAdd(oPayment, -1);
                    }
                }
                else
                    gbSetPayment(oClientInfo, oOrder, lPaymentCondition);

                // Card data saved earlier is written to the first credit-card payment of the
                // rebuilt list.
                if (bKeepCreditCard)
                {
                    foreach (SalesOrderPayment oPayment in oOrder.Payments)
                    {
                        if (oPayment.bCreditCard(oClientInfo))
                        {
                            oPayment.gbSetCreditCard(oClientInfo,
                            oPara.get_sProp("CreditCard", ""), oPara.get_sProp("CreditCardNumber", ""),
                            oPara.get_lProp("CreditCardValidTo", 0), oPara.get_sProp("CreditCardPermission", ""),
                            oPara.get_sProp("CreditCardHolder", ""), oPara.get_sProp("CreditCardCheckNumber", ""));
                            break;
                        }
                    }
                }
            }

            // Werte übernehmen
            oOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
            // The copy is dated on the session booking date for both order and booking date.
            oOrder.oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);

            // With SalesOrderCopy_NoDeliveryDates every position's delivery date is reset to the
            // booking date and confirmations and request dates are removed; otherwise the source
            // DeliveryDate was restored above.
            if (bLast)
            {
                oOrder.oMember.set_Prop("DeliveryDate", oClientInfo.oClientProperties.dtBookingDate);
                oOrder.oMember.gbRemoveProperty("DeliveryDateConfirmation");
                oOrder.oMember.gbRemoveProperty("DeliveryRequestDate");
                foreach (SalesOrderPos oPosCalc in oOrder.Positions)
                {
                    SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oOrder, oPosCalc, oClientInfo.oClientProperties.dtBookingDate);
                    oPosCalc.oMember.gbRemoveProperty("DeliveryDateConfirmationText");
                    oPosCalc.oMember.gbRemoveProperty("DeliveryRequestDate");
                    oPosCalc.oMember.set_Prop("DeliveryDateConfirmed", 0);
                }
            }

            // MainReferenceNumber is always cleared; MemoText only with SalesOrderCopy_NoMemoText.
            oOrder.oMember.set_Prop("MainReferenceNumber", "");

            if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_NoMemoText", false, 0, 0))
                oOrder.oMember.set_Prop("MemoText", "");

            // Mehrwertsteuer neu berechnen
            gbChangeTaxation(oClientInfo, oOrder, oOrder.oMember.get_lProp("Taxation", 0), oOrder.oMember.get_sProp("TaxEUCountry", ""));

            // Refreshing discounts while keeping conditions: for each product position the
            // discount comes from the discount list, else the discount group, else the customer.
            // If no quantity tier is reached, it is folded into the price and Discount set to 0,
            // e.g. 50.00 at 10 % becomes 45.00; otherwise Price stays and Discount carries the
            // value.
            if (!bChangeConditions & bRefreshDiscounts)
            {
                foreach (SalesOrderPos SOrderPos in oOrder.Positions)
                {
                    if (SOrderPos.oMember.get_lProp("ProductID", 0) != 0)
                    {
                        cDiscount = default(decimal);
                        cPrice = SOrderPos.oMember.get_cProp("Price", 0);
                        bQuantityReached = false;

                        // GetsDiscount is refreshed from the product master before the discount
                        // lookup.
                        SOrderPos.oMember.set_Prop("GetsDiscount", dorrador.Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "GetsDiscount", "tdProducts",
                        "ProductID=" + SOrderPos.oMember.get_lProp("ProductID", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                        lListType = oOrder.oMember.get_lProp("DiscountList", 0);
                        sCustomerAssortment = oOrder.oMember.get_sProp("DiscountGroup", "");

                        if (lListType != 0)
                            cDiscount = SalesPrices.gcGetDiscountListProductDiscount(oClientInfo, lListType, lCustomer,
                            SOrderPos.oMember.get_lProp("ProductID", 0), SOrderPos.oMember.get_cProp("Quantity", 0), oOrder.oMember.get_dtProp("BookingDate", default(DateTime)),
                            ref bQuantityReached, oOrder.oMember.get_lProp("ProjectID", 0), oOrder.oMember.get_lProp("DivisionNr", 0), SOrderPos.oMember.get_sProp("Unit", ""), lBookingPeriod);
                        else if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustomerAssortment))
                            cDiscount = SalesPrices.gcGetDiscountGroupProductDiscount(oClientInfo, sCustomerAssortment, lCustomer,
                            SOrderPos.oMember.get_lProp("ProductID", 0), SOrderPos.oMember.get_cProp("Quantity", 0), oOrder.oMember.get_dtProp("BookingDate", default(DateTime)),
                            ref bQuantityReached, oOrder.oMember.get_lProp("ProjectID", 0), oOrder.oMember.get_lProp("DivisionNr", 0), SOrderPos.oMember.get_sProp("Unit", ""), lBookingPeriod);
                        else
                            cDiscount = SalesPrices.gcGetProductDiscount(oClientInfo, lCustomer,
                            SOrderPos.oMember.get_lProp("ProductID", 0), SOrderPos.oMember.get_cProp("Quantity", 0), oOrder.oMember.get_dtProp("BookingDate", default(DateTime)),
                            ref bQuantityReached, oOrder.oMember.get_lProp("ProjectID", 0), oOrder.oMember.get_lProp("DivisionNr", 0), SOrderPos.oMember.get_sProp("Unit", ""), lBookingPeriod);

                        if (!(bQuantityReached))
                        {
                            cPrice = cPrice * (100 - cDiscount) / 100;
                            cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, oOrder.oMember.get_sProp("CurrUnit", ""));
                            cDiscount = 0;
                        }

                        SOrderPos.oMember.set_Prop("Price", cPrice);
                        SOrderPos.oMember.set_Prop("Discount", cDiscount);

                        // Combination components are re-priced after their quantities have
                        // followed the parent.
                        if (SOrderPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                        {
                            gbRecalcCombinationQuantity(oClientInfo, SOrderPos);
                            foreach (SalesOrderPosComb SOrderPosComb in SOrderPos.Combinations)
                                SalesOrderPosMethods.gbRefreshProductPriceComb(oClientInfo, oOrder, SOrderPos, SOrderPosComb, true);
                        }
                    }

                }
            }

            // Texts are re-initialised for the order's language. Discount positions take their
            // name from the discount's Name1 or Matchcode, else the literal 'Zwischensumme',
            // translated into that language; product-like positions get their product texts again,
            // blanked first when SalesOrderCopyForceResetTexts is on.
            if (bRefreshTexts)
            {
                bool bProdForceReset = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopyForceResetTexts", false, 0, 0);
                oOrder.gbInitTexts(oClientInfo);
                gbReplacePlaceHolders(oClientInfo, oOrder);

                string sBranchLanguage = oOrder.oMember.get_sProp("Language", "");

                foreach (SalesOrderPos SOrderPos in oOrder.Positions)
                {
                    lPosType = SOrderPos.oMember.get_lProp("PosType", 0);
                    if (lPosType == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount)
                    {
                        string sDiscountName = "";
                        if (SOrderPos.oMember.get_lProp("DiscountID", 0) != 0)
                        {
                            sDiscountName = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdDiscounts", "DiscountID=" + SOrderPos.oMember.get_lProp("DiscountID", 0),
                            "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDiscountName)) sDiscountName = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdDiscounts", "DiscountID=" + SOrderPos.oMember.get_lProp("DiscountID", 0),
                            "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                        if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDiscountName)) sDiscountName = "Zwischensumme";

                        SOrderPos.oMember.set_Prop("Name1", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sDiscountName, sBranchLanguage));
                    }
                    else if (lPosType < (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeTextOnly)
                    {
                        if (bProdForceReset)
                        {
                            SOrderPos.oMember.set_Prop("Name1", "");
                            SOrderPos.oMember.set_Prop("Name2", "");
                            SOrderPos.oMember.set_Prop("PosText", "");
                        }
                        SalesOrderPosMethods.gbRefreshProductText(oClientInfo, oOrder, SOrderPos, sBranchLanguage);
                    }
                }
            }

            // Commissions are cleared on every position and recomputed only for product and text
            // positions.
            if (bRefreshCommissions)
            {
                foreach (SalesOrderPos SOrderPos in oOrder.Positions)
                {
                    SOrderPos.gClearCommissions();
                    if (SOrderPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || SOrderPos.oMember.get_lProp("PosType", 0) ==
                    (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                        SalesOrderPosMethods.mbSetCommissions(oClientInfo, oOrder, SOrderPos);
                }
            }

            // Copy_Save sees the finished order and can veto before anything is written.
            out_oPara.set_Prop("SalesOrder", oOrder);
            if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Copy_Save", "", out_oPara, ref sErrorMessage))
            {
                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // 0 means the save failed; the order's Message becomes the error, and document links
            // are copied only after a successful save.
            lNewOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, bSaveFinal);

            if (lNewOrderID == 0)
                oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

            // With SalesOrderCopy_Documents, the source's document references with TypeID=8 are
            // duplicated onto the new order, skipping any that already exist.
            if (lNewOrderID != 0 && dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopy_Documents", false, 0, 0))
            {
                FastRecordset fastRs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lOrderID + " AND TypeID=8",
                "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!fastRs.EOF)
                {

                    if (!dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lNewOrderID +
                    " AND TypeID=8 AND DocumentID=" + fastRs[0].lValue, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, " INSERT INTO tdDocumentReferences(DocumentID,ReferenceID,TypeID) VALUES(" + fastRs[0].lValue + "," + lNewOrderID + ",8)");
                    fastRs.MoveNext();
                }

            }

            // The after event reports both IDs even when the save failed, in which case NewOrderID
            // is 0.
            oPara = new DynamicObject();
            oPara.set_Prop("SrcOrderID", lOrderID);
            oPara.set_Prop("NewOrderID", lNewOrderID);
            oPara.set_Prop("NewOrder", oOrder);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Copy", "", oPara);

            return lNewOrderID;

        }

        /// <summary>
        /// Overload chain: the remaining flags default to false before reaching the full version.
        /// </summary>
        public static int glChangeOrderCustomer(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, bool bChangeConditions, bool bSaveFinal)
        {
            return glChangeOrderCustomer(oClientInfo, lOrderID, lCustomer, lProspect, bChangeConditions, bSaveFinal, false);
        }

        public static int glChangeOrderCustomer(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, bool bChangeConditions, bool bSaveFinal, bool bKeepCreditCard)
        {
            return glChangeOrderCustomer(oClientInfo, lOrderID, lCustomer, lProspect, bChangeConditions, bSaveFinal, bKeepCreditCard, false);
        }

        public static int glChangeOrderCustomer(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, bool bChangeConditions, bool bSaveFinal, bool bKeepCreditCard, bool bKeepDocuments)
        {
            return glChangeOrderCustomer(oClientInfo, lOrderID, lCustomer, lProspect, bChangeConditions, bSaveFinal, bKeepCreditCard, bKeepDocuments, false);
        }

        /// <summary>
        /// Moves an order to another customer or prospect by copying it with glCopyOrder and
        /// deleting the original, all inside one transaction. The new order keeps the original
        /// OrderNumber, CreationDate and CreationUser. Only offers may go to a prospect; other
        /// order types need a customer. Returns the new ID, or 0 with an error after rolling back.
        /// </summary>
        public static int glChangeOrderCustomer(ClientInfo oClientInfo, int lOrderID, int lCustomer, int lProspect, bool bChangeConditions, bool bSaveFinal, bool bKeepCreditCard, bool bKeepDocuments, bool bRefreshCommissions)
        {
            string sResult = "";
            if (lOrderID == 0)
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kein gültiger Beleg angegeben"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }
            else if (SalesOrderInfo.gbGetOrderInfoReadOnly(oClientInfo, lOrderID, ref sResult))
            {
                oClientInfo.oErrors.bAdd(0, sResult, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            int lOrderType;
            bool bIsOffer;
            string sOrderNumber;
            int lState;
            int lNewOrderID;
            SalesOrder oOrder;

            FastRecordset fastRs;

            // Number and creation data are read before copying, because the copy receives new ones
            // that are replaced below.
            Recordset oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "OrderType,OrderNumber,OrderState,CreationDate,CreationUser", "tdSalesOrders",
            "OrderID=" + lOrderID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (oRS.EOF)
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden des Belegs"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            lOrderType = oRS.get_Item("OrderType").lValue;
            bIsOffer = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" + lOrderType,
            0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
            sOrderNumber = oRS.get_Item("OrderNumber").sValue;
            lState = oRS.get_Item("OrderState").lValue;

            // Rejects when neither recipient is given, or when a non-offer would go to a prospect
            // only.
            if ((lCustomer == 0 && lProspect == 0) || (!bIsOffer && lCustomer == 0))
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kein gültiger Empfänger angegeben"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // The transaction spans the copy, the second save, the document links and the deletion
            // of the source.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }

            // Copies with the same order type, no final save, source texts kept and discounts not
            // refreshed; bSaveFinal is applied in the second save below.
            lNewOrderID = glCopyOrder(oClientInfo, lOrderID, lCustomer, lProspect, lOrderType, bChangeConditions, false, false, bRefreshCommissions, bKeepCreditCard, false);

            if (lNewOrderID == 0)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }

            oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lNewOrderID, false))
            {
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Neu-Initialisieren des Belegs"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }

            // Original number and creation data are written both into the reloaded object and
            // directly into the new row, then the order is saved again with bSaveFinal.
            oOrder.oMember.set_Prop("OrderNumber", sOrderNumber);
            oOrder.oMember.set_Prop("CreationDate", oRS.get_Item("CreationDate").dtValue);
            oOrder.oMember.set_Prop("CreationUser", oRS.get_Item("CreationUser").sValue);
            dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderNumber=" +
            dorrador.Sys.Data.DataTools.gsStr2Sql(sOrderNumber) + " ,CreationDate=" +
            dorrador.Sys.Data.DataTools.gsDateTime2Sql(oRS.get_Item("CreationDate").dtValue) +
            " ,CreationUser=" + dorrador.Sys.Data.DataTools.gsStr2Sql(oRS.get_Item("CreationUser").sValue),
            "OrderID=" + lNewOrderID);

            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, bSaveFinal) == 0)
            {
                oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }

            // With bKeepDocuments the source's document references are copied, skipping
            // duplicates, before the source is deleted.
            if (bKeepDocuments)
            {
                fastRs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lOrderID + " AND TypeID=8",
                "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!fastRs.EOF)
                {

                    if (!dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lNewOrderID +
                    " AND TypeID=8 AND DocumentID=" + fastRs[0].lValue, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, " INSERT INTO tdDocumentReferences(DocumentID,ReferenceID,TypeID) VALUES(" + fastRs[0].lValue + "," + lNewOrderID + ",8)");
                    fastRs.MoveNext();
                }
            }
            // Deleting the original is the last step inside the transaction; a failed delete or
            // commit rolls back the copy as well.
            if (!SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOrderID))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }
            else if (!oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen der Transaktion"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
            }
            return lNewOrderID;
        }

        /// <summary>
        /// Reloads an order, refreshes sales and/or valuation prices of product and alternative
        /// positions, and saves it. With Sales_DoNotRefreshFixedPrices off every such position is
        /// refreshed; with it on, positions with PriceManual are skipped. Shipment-cost positions
        /// take price or valuation from gbGetShipmentCosts. Returns false only when loading fails.
        /// </summary>
        public static bool gbRefreshPrices(ClientInfo oClientInfo, int lOrderID, bool bSalesPrices, bool bValuationPrices)
        {
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

            bool bDontRefresh = !dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_DoNotRefreshFixedPrices", false, 0, 0);

            foreach (SalesOrderPos oPos in oOrder.Positions)
            {
                bool bShipmentCosts = ((oPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagShipmentCosts) != 0);
                if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeAlternative)
                {
                    if (bSalesPrices)
                    {
                        if (bDontRefresh || !oPos.oMember.get_bProp("PriceManual", false))
                        {
                            if (bShipmentCosts)
                            {
                                // The order is recalculated first so gbGetShipmentCosts works from
                                // current order sums.
                                gbRecalcOrder(oClientInfo, oOrder);
                                decimal cShipmentPrice;
                                cShipmentPrice = default(decimal);
                                decimal cShipmentValuation;
                                cShipmentValuation = default(decimal);
                                if (SalesOrderTools.gbGetShipmentCosts(oClientInfo, oOrder, ref cShipmentPrice, ref cShipmentValuation, oPos))
                                {
                                    oPos.oMember.set_Prop("Price", cShipmentPrice);
                                }
                            }
                            else
                            {
                                SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oOrder, oPos);
                            }

                            // PriceManual is cleared on every refreshed position, shipment costs
                            // included.
                            oPos.oMember.set_Prop("PriceManual", 0);
                        }
                    }

                    if (bValuationPrices)
                    {
                        if (bShipmentCosts)
                        {
                            gbRecalcOrder(oClientInfo, oOrder);
                            decimal cShipmentPrice;
                            cShipmentPrice = default(decimal);
                            decimal cShipmentValuation;
                            cShipmentValuation = default(decimal);
                            if (SalesOrderTools.gbGetShipmentCosts(oClientInfo, oOrder, ref cShipmentPrice, ref cShipmentValuation, oPos))
                            {
                                oPos.oMember.set_Prop("ValuationPrice", cShipmentValuation);
                            }
                        }
                        else
                        {
                            SalesOrderPosMethods.gbRefreshProductValuationPrice(oClientInfo, oOrder, oPos);
                            SalesOrderPosMethods.gbRefreshProductValuationPriceCombAll(oClientInfo, oOrder, oPos, oPos.Combinations);
                        }
                    }
                }
            }

            DynamicObject out_oPara = new DynamicObject();
            out_oPara.set_Prop("SalesOrder", oOrder);
            out_oPara.set_Prop("SalesPrices", bSalesPrices);
            out_oPara.set_Prop("ValuationPrices", bValuationPrices);
            // RefreshPrices handlers run before the save, so changes they make to the order are
            // saved too.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "RefreshPrices", "", out_oPara);

            SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);

            return true;
        }

        /// <summary>
        /// Refreshes variant flags of undeleted product and text positions; returns true without
        /// changes unless the database edition includes WWS2 or WWS4.
        /// </summary>
        public static bool gbRefreshVariants(ClientInfo oClientInfo, SalesOrder oOrder)
        {
            if (!dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS2") && !dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS4"))
                return true;
            foreach (SalesOrderPos SOrderPos in oOrder.Positions)
            {
                if ((SOrderPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || SOrderPos.oMember.get_lProp("PosType", 0) ==
                (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText) && !SOrderPos.oMember.get_bProp("PosDeleted", false))
                    gbRefreshPosVariants(oClientInfo, oOrder, SOrderPos);
            }
            return true;
        }

        /// <summary>
        /// Always updates ProductType and IsResourceList from the product master. The variant,
        /// main-variant and serial-number flags, and those of nested combination components, are
        /// refreshed only with the WWS2 or WWS4 edition and only for product and text positions.
        /// Always returns true.
        /// </summary>
        public static bool gbRefreshPosVariants(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            bool bHasProductVariant = false;
            bool bHasMainVariant = false;
            bool bHasSerial = false;
            int lProductType;

            lProductType = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0),
            0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            oPos.oMember.set_Prop("ProductType", lProductType);

            oPos.oMember.set_Prop("IsResourceList", dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo,
            "IsResourceList", "tdProductTypes", "ProductTypeID=" + lProductType, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)));

            // Edition check after the product-type update, so that part runs in every edition.
            if (!dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS2") && !dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS4"))
                return true;

            if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || oPos.oMember.get_lProp("PosType", 0) ==
            (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
            {
                SalesOrderPosTools.gbGetProductVariantInfo(oClientInfo, oPos.oMember.get_lProp("ProductID", 0), ref bHasProductVariant, ref bHasMainVariant, ref bHasSerial);
                oPos.oMember.set_Prop("HasVariants", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasProductVariant));
                oPos.oMember.set_Prop("HasMainVariants", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasMainVariant));
                oPos.oMember.set_Prop("HasSerialNumbers", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasSerial));

                if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mbRefreshCombVariants(oClientInfo, oPos.Combinations);
            }
            return true;
        }

        /// <summary>
        /// Recomputes each undeleted product and text position's weight and sums WeightS converted
        /// to kilograms into WeightSum, e.g. 500 g and 2 kg give 2.5. Always returns true.
        /// </summary>
        public static bool gbRecalcOrderWeight(ClientInfo oClientInfo, SalesOrder oSalesOrder)

        {
            decimal cWeight;
            cWeight = default(decimal);

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                {
                    if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || oPos.oMember.get_lProp("PosType", 0) ==
                    (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                    {
                        SalesOrderPosMethods.gbRecalcPosWeight(oClientInfo, oPos, oSalesOrder);
                        cWeight += WeightUnits.gcConvertToKg(oClientInfo, oPos.oMember.get_cProp("WeightS", 0), oPos.oMember.get_sProp("WeightUnit", ""));
                    }
                }
            }

            oSalesOrder.oMember.set_Prop("WeightSum", cWeight);
            return true;

        }

        /// <summary>
        /// Loads the order, refreshes position weights and saves it; false when loading, refreshing
        /// or saving fails.
        /// </summary>
        public static bool gbRefreshOrderWeight(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

            if (!gbRefreshOrderWeight(oClientInfo, oOrder)) return false;

            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0) return false;

            return true;

        }

        /// <summary>
        /// Refreshes each undeleted product and text position's weight through gbRefreshPosWeight;
        /// WeightSum itself is not recomputed here.
        /// </summary>
        public static bool gbRefreshOrderWeight(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                {
                    if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || oPos.oMember.get_lProp("PosType", 0) ==
                    (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                        SalesOrderPosMethods.gbRefreshPosWeight(oClientInfo, oPos);
                }
            }

            return true;
        }

        public static bool gbSetTargetPrice(ClientInfo oClientInfo, SalesOrder oSalesOrder, decimal cTargetPrice, bool bPriceType)
        {
            return gbSetTargetPrice(oClientInfo, oSalesOrder, cTargetPrice, bPriceType, false);
        }

        /// <summary>
        /// Scales position prices so the order total, gross with bPriceType and net otherwise,
        /// reaches cTargetPrice. Prices are multiplied by target / current sum, or, when that sum
        /// is 0, the target is split evenly across priced positions. One chosen position then
        /// absorbs a small remainder, the order is recalculated, and Message is set when the target
        /// is still missed. Reads OrderSumGross and TaxSum, so the order must be recalculated
        /// beforehand.
        /// </summary>
        public static bool gbSetTargetPrice(ClientInfo oClientInfo, SalesOrder oSalesOrder, decimal cTargetPrice, bool bPriceType, bool bDontChangeNoDiscoutablePos)
        {
            decimal cOrderSum;
            decimal cTargetSum;
            decimal result;
            decimal cFactor;
            decimal cPrice;
            decimal cUnDiscountableSum;
            decimal cMaxQuantity;
            decimal cTemp;
            int lQuantityCount;
            int lPriceDecimals;

            cUnDiscountableSum = default(decimal);

            oSalesOrder.oMember.set_Prop("Message", "");

            // Current total in the requested view: the gross sum, or gross minus tax for net.
            if (bPriceType)
                cOrderSum = oSalesOrder.oMember.get_cProp("OrderSumGross", 0);
            else
                cOrderSum = oSalesOrder.oMember.get_cProp("OrderSumGross", 0) - oSalesOrder.oMember.get_cProp("TaxSum", 0);

            cTargetSum = cOrderSum;

            // Non-discountable product and text positions can be frozen: their PriceS is converted
            // into the requested view, adding or removing tax rounded to 2 places, and taken off
            // both the current sum and the target.
            if (bDontChangeNoDiscoutablePos)
            {
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (!oPos.oMember.get_bProp("GetsDiscount", false) && (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct
                    || oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText))
                    {

                        if (bPriceType)
                        {
                            if (oSalesOrder.oMember.get_bProp("PriceType", false))
                                cUnDiscountableSum += oPos.oMember.get_cProp("PriceS", 0);
                            else /* NETTO */
                            {
                                cTemp = Tax.gcGetTaxValue2(oClientInfo, oPos.oMember.get_lProp("TaxKey", 0), oPos.oMember.get_cProp("PriceS", 0), true);

                                cTemp = DataTypeFunctions.gcRound(cTemp, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                                cUnDiscountableSum += oPos.oMember.get_cProp("PriceS", 0) + cTemp;
                            }
                        }
                        else
                        {
                            if (oSalesOrder.oMember.get_bProp("PriceType", false)) /* BRUTTO */
                            {
                                cTemp = Tax.gcGetTaxValue2(oClientInfo, oPos.oMember.get_lProp("TaxKey", 0), oPos.oMember.get_cProp("PriceS", 0), false);

                                cTemp = DataTypeFunctions.gcRound(cTemp, 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                                cUnDiscountableSum += oPos.oMember.get_cProp("PriceS", 0) - cTemp;
                            }
                            else /* NETTO */
                                cUnDiscountableSum += oPos.oMember.get_cProp("PriceS", 0);
                        }
                    }
                }

                // A target below the frozen amount cannot be reached; Message explains and false
                // is returned before any price changes.
                if (cTargetPrice < cUnDiscountableSum)
                {
                    oSalesOrder.oMember.set_Prop("Message", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Summe der nicht rabattierfähigen Positionen ist größer als der gewünschte Zielpreis."));
                    return false;
                }

                cOrderSum -= cUnDiscountableSum;
            }

            string sPriceCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit", "");
            SalesOrderPos oCalcPos = null;

            // cTargetSum keeps the total before freezing; when it is 0, or nothing scalable
            // remains after freezing, prices are set from an equal share instead of scaled.
            if (cOrderSum == 0 || cTargetSum == 0)
            {
                lQuantityCount = (from SalesOrderPos oPos in oSalesOrder.Positions
                                  where mbPricePos(oPos, bDontChangeNoDiscoutablePos) && oPos.oMember.get_cProp("Quantity", 0) != 0
                                  select oPos).Count();

                if (lQuantityCount == 0)
                {
                    oSalesOrder.oMember.set_Prop("Message", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Keine gültigen Positionen vorhanden."));
                    return false;
                }

                // Each priced position with a quantity gets an equal share of the remaining
                // target: price = share / Quantity × PriceUnit, e.g. target 300.00 over three
                // positions of quantity 4 gives 25.00 each.
                cMaxQuantity = (cTargetPrice - cUnDiscountableSum) / lQuantityCount;

                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (mbPricePos(oPos, bDontChangeNoDiscoutablePos) && oPos.oMember.get_cProp("Quantity", 0) != 0)
                    {
                        cPrice = cMaxQuantity / oPos.oMember.get_cProp("Quantity", 0);
                        if (oPos.oMember.get_cProp("PriceUnit", 0) != 0)
                            cPrice *= oPos.oMember.get_cProp("PriceUnit", 0);

                        lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
                        if (lPriceDecimals < 0)
                            cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, sPriceCurrUnit);
                        else
                            cPrice = DataTypeFunctions.gcRound(cPrice, lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

                        oPos.oMember.set_Prop("Price", cPrice);
                        // Correction candidate: a position priced per single unit with a price
                        // above 1; preferred are the smallest quantity, then the smaller discount,
                        // then the higher price.
                        if ((oPos.oMember.get_cProp("PriceUnit", 0) == 0 || oPos.oMember.get_cProp("PriceUnit", 0) == 1) && cPrice > 1)
                        {
                            if (oCalcPos == null) oCalcPos = oPos;
                            else if (oCalcPos.oMember.get_cProp("Quantity", 0) > oPos.oMember.get_cProp("Quantity", 0)) oCalcPos = oPos;
                            else if (oCalcPos.oMember.get_cProp("Quantity", 0) == oPos.oMember.get_cProp("Quantity", 0))
                            {
                                if (oCalcPos.oMember.get_cProp("Discount", 0) > oPos.oMember.get_cProp("Discount", 0)) oCalcPos = oPos;
                                else if (oCalcPos.oMember.get_cProp("Discount", 0) == oPos.oMember.get_cProp("Discount", 0))
                                {
                                    if (oCalcPos.oMember.get_cProp("Price", 0) < oPos.oMember.get_cProp("Price", 0)) oCalcPos = oPos;
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // Scaling factor, e.g. a target of 900.00 on a current 1,000.00 multiplies every
                // scalable price by 0.9.
                cFactor = (cTargetPrice - cUnDiscountableSum) / cOrderSum;

                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    if (mbPricePos(oPos, bDontChangeNoDiscoutablePos) && oPos.oMember.get_cProp("Quantity", 0) != 0)
                    {
                        cPrice = cFactor * oPos.oMember.get_cProp("Price", 0);
                        lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
                        if (lPriceDecimals < 0)
                            cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, sPriceCurrUnit);
                        else
                            cPrice = DataTypeFunctions.gcRound(cPrice, lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

                        oPos.oMember.set_Prop("Price", cPrice);
                        if ((oPos.oMember.get_cProp("PriceUnit", 0) == 0 || oPos.oMember.get_cProp("PriceUnit", 0) == 1) && cPrice > 1)
                        {
                            if (oCalcPos == null) oCalcPos = oPos;
                            else if (oCalcPos.oMember.get_cProp("Quantity", 0) > oPos.oMember.get_cProp("Quantity", 0)) oCalcPos = oPos;
                            else if (oCalcPos.oMember.get_cProp("Quantity", 0) == oPos.oMember.get_cProp("Quantity", 0))
                            {
                                if (oCalcPos.oMember.get_cProp("Discount", 0) > oPos.oMember.get_cProp("Discount", 0)) oCalcPos = oPos;
                                else if (oCalcPos.oMember.get_cProp("Discount", 0) == oPos.oMember.get_cProp("Discount", 0))
                                {
                                    if (oCalcPos.oMember.get_cProp("Price", 0) < oPos.oMember.get_cProp("Price", 0)) oCalcPos = oPos;
                                }
                            }
                        }
                    }
                }
            }

            // After one recalculation, the remaining difference is taken off the candidate's price
            // per unit, adjusted by its discount.
            if (oCalcPos != null)
            {
                gbRecalcOrder(oClientInfo, oSalesOrder);
                if (bPriceType)
                    cTemp = oSalesOrder.oMember.get_cProp("OrderSumGross", 0);
                else
                    cTemp = oSalesOrder.oMember.get_cProp("OrderSumGross", 0) - oSalesOrder.oMember.get_cProp("TaxSum", 0);

                decimal cDif = cTemp - cTargetPrice;

                // Only differences below +1 are corrected, negative ones included: price minus
                // difference / Quantity × (100 + Discount) / 100, e.g. an excess of 0.03 on
                // quantity 3 without discount lowers the price by 0.01.
                if (cDif != 0 && cDif < 1)
                {
                    cFactor = (new decimal(100) + oCalcPos.oMember.get_cProp("Discount", 0)) / new decimal(100);
                    cPrice = oCalcPos.oMember.get_cProp("Price", 0) - cDif / oCalcPos.oMember.get_cProp("Quantity", 0) * cFactor;

                    lPriceDecimals = oCalcPos.oMember.get_lProp("PriceDecimals", 0);
                    if (lPriceDecimals < 0)
                        cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, sPriceCurrUnit);
                    else
                        cPrice = DataTypeFunctions.gcRound(cPrice, lPriceDecimals, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                    oCalcPos.oMember.set_Prop("Price", cPrice);
                }
            }

            gbRecalcOrder(oClientInfo, oSalesOrder);

            if (bPriceType)
                result = oSalesOrder.oMember.get_cProp("OrderSumGross", 0);
            else
                result = oSalesOrder.oMember.get_cProp("OrderSumGross", 0) - oSalesOrder.oMember.get_cProp("TaxSum", 0);

            // Exact comparison: any residual after rounding sets the advisory Message, yet the
            // method still returns true.
            if (result != cTargetPrice)
                oSalesOrder.oMember.set_Prop("Message", dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der gewünschte Zielpreis für diesen Beleg kann nicht genau errechnet werden, bitte korrigieren Sie die Werte ggf. manuell."));

            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("Order", oSalesOrder);
            oPara.set_Prop("TargetPrice", cTargetPrice);
            oPara.set_Prop("PriceType", bPriceType);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetTargetPrice", "", oPara);

            return true;
        }

        /// <summary>
        /// Payment condition lookup where the first non-zero value wins: the order type's
        /// PaymentConditions, the customer's division data, the customer's own PaymentConditions,
        /// then the customer group chain via mlGetPaymentCondition. Returns 0 when none is found,
        /// which gbSetCustomer treats as leaving payments alone.
        /// </summary>
        public static int glGetCustomerPaymentCondition(ClientInfo oClientInfo, int lCustomerID, int lDivisionNr, int lSalesOrderType)
        {
            int lPaymentCondition;

            lPaymentCondition = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdSalesOrderTypes", "OrderType=" + lSalesOrderType,
            0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lPaymentCondition == 0)
                lPaymentCondition = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PaymentCondition", "tdCustomerDivisionData", "CustomerID=" + lCustomerID + " AND DivisionNr=" +
                lDivisionNr, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lPaymentCondition == 0)
                lPaymentCondition = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID=" +
                lCustomerID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lPaymentCondition == 0)
                lPaymentCondition = mlGetPaymentCondition(oClientInfo, dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lCustomerID,
                "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), lDivisionNr);

            return lPaymentCondition;
        }

        /// <summary>
        /// Get the customer's delivery conditions 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lCustomerID"></param>
        /// <param name="lDivisionNr"></param>
        /// <returns></returns>
        public static string gsGetCustomerDeliveryCondition(ClientInfo oClientInfo, int lCustomerID, int lDivisionNr)
        {
            string sDeliveryCondition = "";

            // The division data lookup uses the session division, oClientProperties.lDivisionNr,
            // while the group fallback below uses lDivisionNr; the customer's own column comes in
            // between.
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDeliveryCondition)) sDeliveryCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "DeliveryCondition", "tdCustomerDivisionData",
            "CustomerID=" + lCustomerID + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDeliveryCondition)) sDeliveryCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "DeliveryCondition", "tdCustomers", "CustomerID=" + lCustomerID,
            "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDeliveryCondition)) sDeliveryCondition = msGetDeliveryCondition(oClientInfo, dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lCustomerID, "",
            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), lDivisionNr);

            return sDeliveryCondition;

        }

        /// <summary>
        /// Get the customer's shipment condition
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lCustomerID"></param>
        /// <param name="lDivisionNr"></param>
        /// <returns></returns>
        public static string gsGetCustomerShipmentCondition(ClientInfo oClientInfo, int lCustomerID, int lDivisionNr)
        {
            string sShipmentCondition = "";

            // Same order as the delivery condition: division data for the session division, the
            // customer's own column, then the group chain for lDivisionNr.
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sShipmentCondition))
                sShipmentCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondition", "tdCustomerDivisionData",
                "CustomerID=" + lCustomerID + "" + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sShipmentCondition))
                sShipmentCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondition", "tdCustomers", "CustomerID=" + lCustomerID, "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sShipmentCondition)) sShipmentCondition = msGetShipmentCondition(oClientInfo, dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroup", "tdCustomers",
            "CustomerID=" + lCustomerID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), lDivisionNr);

            return sShipmentCondition;

        }

        /// <summary>
        /// Reloads the order, refreshes product texts of positions below the TextOnly type in the
        /// order's language, blanking names and texts first when SalesOrderCopyForceResetTexts is
        /// on, and saves. Returns false only when loading fails.
        /// </summary>
        public static bool gbRefreshProductText(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

            bool bForceReset = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderCopyForceResetTexts", false, 0, 0);
            string sBranchLanguage = oOrder.oMember.get_sProp("Language", "");
            foreach (SalesOrderPos SOrderPos in oOrder.Positions)
            {
                int lActPosType = SOrderPos.oMember.get_lProp("PosType", 0);
                if (lActPosType < (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeTextOnly)
                {
                    if (bForceReset)
                    {
                        SOrderPos.oMember.set_Prop("Name1", "");
                        SOrderPos.oMember.set_Prop("Name2", "");
                        SOrderPos.oMember.set_Prop("PosText", "");
                    }
                    SalesOrderPosMethods.gbRefreshProductText(oClientInfo, oOrder, SOrderPos, sBranchLanguage);
                }
            }

            SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);

            return true;
        }

        /// <summary>
        /// Refreshes product attributes of every undeleted position with a product and saves;
        /// returns false when any refresh failed, but saves in either case.
        /// </summary>
        public static bool gbRefreshPosAttributes(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

            bool result = true;
            foreach (SalesOrderPos SOrderPos in oOrder.Positions)
            {
                if (SOrderPos.oMember.get_bProp("PosDeleted", false) || SOrderPos.oMember.get_lProp("ProductID", 0) <= 0) continue;

                result &= SalesOrderPosMethods.gbRefreshProductAttributes(oClientInfo, oOrder, SOrderPos);
            }

            SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);

            return result;
        }

        /// <summary>
        /// Same as gbRefreshPosAttributes with gbRefreshProductDetails; one failure makes the
        /// result false without stopping the loop.
        /// </summary>
        public static bool gbRefreshPosProducts(ClientInfo oClientInfo, int lOrderID)
        {
            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

            bool result = true;
            foreach (SalesOrderPos SOrderPos in oOrder.Positions)
            {
                if (SOrderPos.oMember.get_bProp("PosDeleted", false) || SOrderPos.oMember.get_lProp("ProductID", 0) <= 0) continue;

                result &= SalesOrderPosMethods.gbRefreshProductDetails(oClientInfo, oOrder, SOrderPos);
            }

            SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);

            return result;
        }

        /// <summary> 
        /// Get the customer's payment condition
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sCustomerGroup"></param>
        /// <param name="lDivisionNr"></param>
        /// <returns></returns>
        private static int mlGetPaymentCondition(ClientInfo oClientInfo, string sCustomerGroup, int lDivisionNr)
        {
            // Walks up the customer group hierarchy: division data for the group, then the group's
            // own PaymentConditions; if neither, the parent is found by cutting the last 5
            // characters off CustomerGroupTree. Trees shorter than 10 characters stop the walk, so
            // a 15-character tree leads to its 10- and 5-character ancestors and ends there; an
            // empty parent name also ends it. Returns 0 when nothing is found.
            int lPaymentCondition = 0;

            while (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustomerGroup))
            {
                lPaymentCondition = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PaymentCondition", "tdCustomerGroupDivisionData", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) +
                " AND DivisionNr=" + lDivisionNr, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lPaymentCondition != 0) break;

                lPaymentCondition = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup),
                0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lPaymentCondition != 0) break;

                string sGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup), "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (StringFunctions.Len(sGroupTree) < 10) break;

                sGroupTree = StringFunctions.Left(sGroupTree, StringFunctions.Len(sGroupTree) - 5);

                sCustomerGroup = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + dorrador.Sys.Data.Extensions.gs2Sql(sGroupTree),
                "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            return lPaymentCondition;

        }

        /// <summary>
        /// Determine the delivery condition of the customer's division.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sCustomerGroup"></param>
        /// <param name="lDivisionNr"></param>
        /// <returns></returns>
        private static string msGetDeliveryCondition(ClientInfo oClientInfo, string sCustomerGroup, int lDivisionNr)
        {
            // Same upward walk for the delivery condition, but only division data of each group is
            // checked, not a column of the group itself.
            string sDeliveryCondition = "";

            while (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustomerGroup))
            {
                sDeliveryCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "DeliveryCondition", "tdCustomerGroupDivisionData", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) +
                " AND DivisionNr=" + lDivisionNr, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sDeliveryCondition)) break;

                string sGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup), "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (Sys.Tools.StringFunctions.Len(sGroupTree) < 10) break;

                sGroupTree = StringFunctions.Left(sGroupTree, StringFunctions.Len(sGroupTree) - 5);

                sCustomerGroup = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + dorrador.Sys.Data.Extensions.gs2Sql(sGroupTree),
                "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            }
            return sDeliveryCondition;

        }

        /// <summary>
        /// Determine the shipment condition of the customer's division.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sCustomerGroup"></param>
        /// <param name="lDivisionNr"></param>
        /// <returns></returns>
        private static string msGetShipmentCondition(ClientInfo oClientInfo, string sCustomerGroup, int lDivisionNr)
        {
            // Same upward walk for the shipment condition, again using division data only.
            string sShipmentCondition = "";

            while (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustomerGroup))
            {
                sShipmentCondition = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondition", "tdCustomerGroupDivisionData", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) +
                " AND DivisionNr=" + lDivisionNr, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sShipmentCondition)) break;

                string sGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup), "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (Sys.Tools.StringFunctions.Len(sGroupTree) < 10) break;

                sGroupTree = StringFunctions.Left(sGroupTree, StringFunctions.Len(sGroupTree) - 5);

                sCustomerGroup = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + dorrador.Sys.Data.Extensions.gs2Sql(sGroupTree),
                "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            }
            return sShipmentCondition;

        }

        /// <summary>
        /// Called by gbRecalcCombinationQuantity. Recursive function calculating the combinations
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oPos"></param>
        /// <param name="colComb"></param>
        /// <param name="cFactor"></param>
        private static void mRecalcCombinationQuantity(ClientInfo oClientInfo, SalesOrderPos oPos, Collection colComb, decimal cFactor)
        {
            // The before event may change the factor and enable per-line events; a line handler's
            // factor carries over to the following components as well, because cFactor is not
            // reset between them.
            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("Pos", oPos);
            oPara.set_Prop("colComb", colComb);
            oPara.set_Prop("Factor", cFactor);
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "mbRecalcCombinationQuantity", "", oPara);
            cFactor = oPara.get_cProp("Factor", 0);
            bool bLines = oPara.get_bProp("UseLineEvents", false);
            decimal cQuantity;

            foreach (SalesOrderPosComb oComb in colComb)
            {
                /* Line event */
                if (bLines)
                {
                    oPara.set_Prop("Comb", oComb);
                    oPara.set_Prop("Factor", cFactor);
                    dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "mbRecalcCombinationQuantityLine", "", oPara);
                    cFactor = oPara.get_cProp("Factor", 0);
                }

                // A component's base quantity uses its own UnitConversion, with 0 or 1 treated as
                // none; BaseQuantityS scales it by the parent factor, e.g. 2 per set × 5 sets =
                // 10.
                cQuantity = oComb.oMember.get_cProp("Quantity", 0);
                decimal cTemp = oComb.oMember.get_cProp("UnitConversion", 0);
                if (cTemp == 0 || cTemp == 1)
                    oComb.oMember.set_Prop("BaseQuantity", cQuantity);
                else
                    oComb.oMember.set_Prop("BaseQuantity", cQuantity * cTemp);

                oComb.oMember.set_Prop("QuantityFactor", cFactor);
                oComb.oMember.set_Prop("BaseQuantityS", oComb.oMember.get_cProp("BaseQuantity", 0) * cFactor);

                // Consumption quantity from the scaled base quantity, rounded down, as for
                // positions in gbRecalcOrder.
                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oComb.oMember.get_sProp("ConsumptionUnit", "")))
                {
                    cTemp = oComb.oMember.get_cProp("ConsumptionConversion", 0);
                    if (cTemp != 0)
                    {
                        cQuantity = oComb.oMember.get_cProp("BaseQuantityS", 0) / cTemp;
                        oComb.oMember.set_Prop("ConsumptionQuantity", DataTypeFunctions.gcRound(cQuantity, oComb.oMember.get_lProp("ConsumptionDecimals", 0), dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundDown));
                    }
                }

                // A component with exactly one variant line keeps it in step: base quantity from
                // BaseQuantityS, quantity divided back by a positive UnitConversion.
                if (oComb.Variants.Count() == 1)
                {
                    SalesOrderPosCombVar oTempComb = (SalesOrderPosCombVar)oComb.Variants[0];
                    oTempComb.oMember.set_Prop("BaseQuantity", oComb.oMember.get_cProp("BaseQuantityS", 0));

                    cTemp = oComb.oMember.get_cProp("UnitConversion", 0);
                    if (cTemp > 0)
                        oTempComb.oMember.set_Prop("Quantity", oTempComb.oMember.get_cProp("BaseQuantity", 0) / cTemp);
                    else
                        oTempComb.oMember.set_Prop("Quantity", oTempComb.oMember.get_cProp("BaseQuantity", 0));
                }

                // Nested combinations recurse with this component's scaled base quantity as their
                // factor, so quantities multiply down the tree.
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mRecalcCombinationQuantity(oClientInfo, oPos, oComb.Combinations, oComb.oMember.get_cProp("BaseQuantityS", 0));
            }

        }

        /// <summary>
        /// Valuation of a combination = sum of component ValuationPrice × BaseQuantity, unscaled by
        /// the parent factor; nested combinations first get their own ValuationPrice from their
        /// components, recursively. E.g. 2 × 3.00 + 1 × 4.50 = 10.50.
        /// </summary>
        private static decimal mcRecalcCombinationValuation(ClientInfo oClientInfo, SalesOrderPos oPos, Collection colComb)
        {
            decimal cCombValuation;
            decimal cValuation;
            cValuation = default(decimal);
            decimal cFactor, cPrice;

            foreach (SalesOrderPosComb oComb in colComb)
            {
                cFactor = oComb.oMember.get_cProp("BaseQuantity", 0);
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    oComb.oMember.set_Prop("ValuationPrice", mcRecalcCombinationValuation(oClientInfo, oPos, oComb.Combinations));

                cPrice = oComb.oMember.get_cProp("ValuationPrice", 0);
                cCombValuation = cPrice * cFactor;
                cValuation += cCombValuation;
            }

            return cValuation;
        }
        /// <summary>
        /// Called by recalcorder to determine turnover and revenue of combinations
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oPos"></param>
        /// <param name="colComb"></param>
        /// <param name="cTurnover"></param>
        /// <param name="cRevenue"></param>
        /// <param name="cExternalTurnover"></param>
        private static void mRecalcCombinationTurnover(ClientInfo oClientInfo, SalesOrderPos oPos, Collection colComb, decimal cTurnover, decimal cRevenue, decimal cExternalTurnover)
        {

            decimal cValuation;
            decimal cSumValuation;
            decimal cTotalIntTurnover;
            decimal cTotalSumRevenue;
            decimal cTotalExtTurnover;
            int oSellPrice;
            int oRevenuePrice;

            SalesOrderPosComb oPosWithHighestValuation = null;
            decimal cHighestValuation;

            cSumValuation = default(decimal);
            cHighestValuation = default(decimal);
            cTotalIntTurnover = default(decimal);
            cTotalSumRevenue = default(decimal);
            cTotalExtTurnover = default(decimal);

            // Nothing to distribute without components; this also ends the recursion.
            if (colComb.Count() == 0) return;

            // Both general properties are cached in the session. Sales_CombinationTurnover 1
            // weights turnover by sales price, else by valuation price; Sales_CombinationRevenue 0
            // derives revenue as turnover minus valuation, while 1, 2 and 3 distribute it by sales
            // price, valuation or their difference.
            if (oClientInfo.oSessionCache.gbExistsValue("Sales", "Combination", "Turnover"))
            {
                oSellPrice = oClientInfo.oSessionCache.glGetValue("Sales", "Combination", "Turnover", 0);
                oRevenuePrice = oClientInfo.oSessionCache.glGetValue("Sales", "Combination", "Revenue", 0);
            }
            else
            {
                oSellPrice = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_CombinationTurnover", 0, 0, 0);
                oClientInfo.oSessionCache.gbSetValue("Sales", "Combination", "Turnover", oSellPrice);

                oRevenuePrice = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_CombinationRevenue", 0, 0, 0);
                oClientInfo.oSessionCache.gbSetValue("Sales", "Combination", "Revenue", oRevenuePrice);
            }

            // Weights by value, e.g. components valued 30.00 and 70.00 get 30 % and 70 %. The
            // highest-valued component is remembered, and with >= ties go to the later one.
            foreach (SalesOrderPosComb comb in colComb)
            {
                if (oSellPrice == 1)
                    cValuation = comb.oMember.get_cProp("SalesPrice", 0) * comb.oMember.get_cProp("BaseQuantityS", 0);
                else
                    cValuation = comb.oMember.get_cProp("ValuationPrice", 0) * comb.oMember.get_cProp("BaseQuantityS", 0);

                cSumValuation += cValuation;

                if (cValuation >= cHighestValuation)
                {
                    cHighestValuation = cValuation;
                    oPosWithHighestValuation = comb;
                }

                comb.oMember.set_Prop("tmpValuation", cValuation);
            }

            foreach (SalesOrderPosComb comb in colComb)
            {
                // Shares are rounded to cents; with no positive total weight the amount is split
                // evenly, e.g. 100.00 over 3 gives 33.33 each.
                if (cSumValuation > 0)
                {
                    comb.oMember.set_Prop("InternalTurnover", DataTypeFunctions.gcRound(cTurnover * (comb.oMember.get_cProp("tmpValuation", 0) / cSumValuation), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                    comb.oMember.set_Prop("ExternalTurnover", DataTypeFunctions.gcRound(cExternalTurnover * (comb.oMember.get_cProp("tmpValuation", 0) / cSumValuation), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                }
                else
                {
                    comb.oMember.set_Prop("InternalTurnover", DataTypeFunctions.gcRound(cTurnover / colComb.Count(), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                    comb.oMember.set_Prop("ExternalTurnover", DataTypeFunctions.gcRound(cExternalTurnover / colComb.Count(), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                }

                cTotalIntTurnover += comb.oMember.get_cProp("InternalTurnover", 0);
                cTotalExtTurnover += comb.oMember.get_cProp("ExternalTurnover", 0);

            }

            // Revenue weights are recomputed only for positive modes; mode 0 derives revenue
            // directly below.
            if (oRevenuePrice > 0)
            {

                cSumValuation = default(decimal);
                foreach (SalesOrderPosComb comb in colComb)
                {
                    cValuation = default(decimal);
                    if (oRevenuePrice == 1)
                        cValuation = comb.oMember.get_cProp("SalesPrice", 0) * comb.oMember.get_cProp("BaseQuantityS", 0);
                    else if (oRevenuePrice == 2)
                        cValuation = comb.oMember.get_cProp("ValuationPrice", 0) * comb.oMember.get_cProp("BaseQuantityS", 0);
                    else if (oRevenuePrice == 3)
                        cValuation = comb.oMember.get_cProp("SalesPrice", 0) * comb.oMember.get_cProp("BaseQuantityS", 0) - comb.oMember.get_cProp("ValuationPrice", 0)
                        * comb.oMember.get_cProp("BaseQuantityS", 0);

                    cSumValuation += cValuation;
                    comb.oMember.set_Prop("tmpValuation", cValuation);
                }
            }

            foreach (SalesOrderPosComb comb in colComb)
            {
                // Mode 0: revenue = component turnover minus valuation × scaled quantity, rounded
                // to cents.
                if (oRevenuePrice == 0)
                {
                    comb.oMember.set_Prop("InternalRevenue", DataTypeFunctions.gcRound(comb.oMember.get_cProp("InternalTurnover", 0) - comb.oMember.get_cProp("ValuationPrice",
                    0) * comb.oMember.get_cProp("BaseQuantityS", 0), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                }
                else if (cSumValuation > 0)
                    comb.oMember.set_Prop("InternalRevenue", DataTypeFunctions.gcRound(cRevenue * (comb.oMember.get_cProp("tmpValuation", 0) / cSumValuation), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));
                else
                    comb.oMember.set_Prop("InternalRevenue", DataTypeFunctions.gcRound(cRevenue / colComb.Count(), 2, dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundNearest));

                cTotalSumRevenue += comb.oMember.get_cProp("InternalRevenue", 0);
            }

            // Rounding leftovers go to the highest-valued component so the components add up to
            // the parent exactly, e.g. 3 × 33.33 = 99.99 leaves 0.01 to add to it.
            if (oPosWithHighestValuation != null)
            {
                oPosWithHighestValuation.oMember.set_Prop("InternalTurnover", oPosWithHighestValuation.oMember.get_cProp("InternalTurnover", 0) + cTurnover - cTotalIntTurnover);
                oPosWithHighestValuation.oMember.set_Prop("InternalRevenue", oPosWithHighestValuation.oMember.get_cProp("InternalRevenue", 0) + cRevenue -
                cTotalSumRevenue);
                oPosWithHighestValuation.oMember.set_Prop("ExternalTurnover", oPosWithHighestValuation.oMember.get_cProp("ExternalTurnover", 0) + cExternalTurnover - cTotalExtTurnover);
            }

            // Recursion hands each component's corrected figures down to its own components.
            foreach (SalesOrderPosComb comb in colComb)
            {
                if (comb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mRecalcCombinationTurnover(oClientInfo, oPos, comb.Combinations, comb.oMember.get_cProp("InternalTurnover", 0), comb.oMember.get_cProp("InternalRevenue", 0),
                    comb.oMember.get_cProp("ExternalTurnover", 0));
            }

        }

        /// <summary>
        /// Copies attributes stored under entity ID 6100 for the order's ProjectID onto the order.
        /// </summary>
        public static bool gbSetProjectAttributes(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            return gbSetAttributes(oClientInfo, oSalesOrder, 6100, oSalesOrder.oMember.get_lProp("ProjectID", 0));
        }

        public static bool gbSetAddressAttributes(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            return mbSetAddressAttributes(oClientInfo, oSalesOrder);
        }

        /// <summary>
        /// Reads attributes stored under entity ID 1000 for the order's AddressID; gbSetCustomer
        /// and gbSetProspect call it after each change so the Attribute_ properties follow the main
        /// address.
        /// </summary>
        public static bool mbSetAddressAttributes(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            return gbSetAttributes(oClientInfo, oSalesOrder, 1000, oSalesOrder.oMember.get_lProp("AddressID", 0));
        }

        /// <summary>
        /// Reads the attribute row for lEntityID and lRecordID and copies each attr_ column into an
        /// Attribute_ property named after it, but only when that attribute is defined in
        /// tdAttributeTargets both for AttributeEntity 3000 and for lEntityID. Only the first row
        /// is read; no row leaves the order unchanged. Always returns true.
        /// </summary>
        public static bool gbSetAttributes(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lEntityID, int lRecordID)
        {
            Recordset oRS;
            string sName, sAttrName, strAttrValue;

            string whereClause = "EntityID=" + lEntityID + " AND RecordID=" + lRecordID;
            oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", whereClause, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!oRS.EOF)
            {
                foreach (Field oField in oRS.Fields)
                {
                    // Names are lowercased first, so e.g. a column attr_Region becomes the
                    // property Attribute_region.
                    sName = StringFunctions.LCase(oField.Name);
                    if (StringFunctions.Left(sName, 5) == "attr_")
                    {
                        sName = StringFunctions.Mid(sName, 6);
                        strAttrValue = "AttributeName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sName) + " AND AttributeEntity=3000";
                        sAttrName = "AttributeName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sName) + " AND AttributeEntity=" + lEntityID;
                        if (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdAttributeTargets", strAttrValue,
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) && dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdAttributeTargets", sAttrName, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                            oSalesOrder.oMember.set_Prop("Attribute_" + sName, oField.Value);
                    }
                }
            }

            oRS.Close();

            return true;
        }

        /// <summary>
        /// Recursive counterpart of gbRefreshPosVariants for combination components and their
        /// nested combinations.
        /// </summary>
        private static bool mbRefreshCombVariants(ClientInfo oClientInfo, Collection oCol)
        {

            bool bHasProductVariant = false;
            bool bHasMainVariant = false;
            bool bHasSerial = false;

            foreach (SalesOrderPosComb comb in oCol)
            {
                SalesOrderPosTools.gbGetProductVariantInfo(oClientInfo, comb.oMember.get_lProp("ProductID", 0), ref bHasProductVariant, ref bHasMainVariant, ref bHasSerial);
                comb.oMember.set_Prop("HasVariants", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasProductVariant));
                comb.oMember.set_Prop("HasMainVariants", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasMainVariant));
                comb.oMember.set_Prop("HasSerialNumbers", dorrador.Sys.Tools.DataTypeFunctions.glCInt(bHasSerial));
                if (comb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mbRefreshCombVariants(oClientInfo, comb.Combinations);
            }
            return true;
        }

        /// <summary>
        /// Decides which positions gbSetTargetPrice may reprice: undeleted product or text
        /// positions, and with bDontChangeNoDiscoutablePos only those that get discount.
        /// </summary>
        private static bool mbPricePos(SalesOrderPos oPos, bool bDontChangeNoDiscoutablePos)
        {

            if (oPos.oMember.get_bProp("PosDeleted", false)) return false;

            if (bDontChangeNoDiscoutablePos && !oPos.oMember.get_bProp("GetsDiscount", false)) return false;

            if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) return true;

            else if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText) return true;

            else return false;

        }

        /// <summary>
        /// Starts the recursive quantity pass with the position's BaseQuantity as factor. With the
        /// NoSalesCombMult attribute the factor becomes 1 or -1, so component quantities are not
        /// multiplied by the position quantity and only follow its sign. The before event's factor
        /// is used when it returns true. A position without a Combinations collection is left
        /// alone. Always returns true.
        /// </summary>
        public static bool gbRecalcCombinationQuantity(ClientInfo oClientInfo, SalesOrderPos oPos)
        {

            if (oPos.Combinations == null) return true;


            decimal cFactor = oPos.oMember.get_cProp("BaseQuantity", 0);

            if (cFactor > 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = 1;
            if (cFactor < 0 && oPos.oMember.get_bProp("Attribute_NoSalesCombMult", false)) cFactor = -1;

            DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("SalesOrderPos", oPos);
            oPara.set_Prop("QuantityFactor", cFactor);

            if (dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderMethods", "RecalcCombinationQuantity", "", oPara))
            {
                cFactor = oPara.get_cProp("QuantityFactor", 0);
            }

            mRecalcCombinationQuantity(oClientInfo, oPos, oPos.Combinations, cFactor);

            return true;

        }

        /// <summary>
        /// Writes the printed state directly to the order row without loading the order, then
        /// raises SetPrintedState; no object in memory is updated.
        /// </summary>
        public static bool gbSetPrintedState(ClientInfo oClientInfo, int lOrderID)
        {
            dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderState=" + (int)dorrador.Sys.Main.PublicEnums.wfEnumSalesPosStates.wfSalesStatePrinted,
            "OrderID=" + lOrderID);

            dorrador.Sys.Tools.DynamicObject oPara = new DynamicObject();
            oPara.set_Prop("OrderID", lOrderID);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetPrintedState", "", oPara);
            return true;
        }

        /// <summary>
        /// For each undeleted product position not marked NoMandatoryProducts, adds or updates its
        /// mandatory sub-products from tdProductProducts. A product without any marks the position
        /// so later calls skip the query. Returns false at the first sub-product that fails.
        /// </summary>
        public static bool gbSetProductProductsMandatory(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            foreach (SalesOrderPos SOrderPos in oSalesOrder.Positions)
            {
                if (!SOrderPos.oMember.get_bProp("PosDeleted", false) && SOrderPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
                {
                    if (!SOrderPos.oMember.get_bProp("NoMandatoryProducts", false))
                    {
                        // Sub-products are processed in descending ProductNumber order.
                        Recordset oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "pp.SubProductID, pp.Quantity, pp.Unit, pp.IsQuantityFixed, pp.IsInternal",
                        "tdProductProducts pp INNER JOIN tdProducts p ON p.ProductID = pp.SubProductID",
                        "pp.MainProductID=" + SOrderPos.oMember.get_lProp("ProductID", 0) +
                        " AND pp.RelationType=" + (int)PublicEnums.wfEnumProductProductsRelationTypes.wfProductProdRelTypeMandatory,
                        "", "p.ProductNumber DESC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (oRS.EOF)
                        {
                            SOrderPos.oMember.set_Prop("NoMandatoryProducts", true);
                        }
                        else
                        {
                            while (!oRS.EOF)
                            {
                                if (!gbSetProductProductMandatory(oClientInfo, oSalesOrder, SOrderPos, oRS.get_Item("SubProductID").lValue, oRS.get_Item("Quantity").cValue,
                                oRS.get_Item("Unit").sValue, oRS.get_Item("IsQuantityFixed").bValue, oRS.get_Item("IsInternal").bValue)) return false;
                                oRS.MoveNext();
                            }
                        }
                    }
                }
            }
            return true;
        }

        public static bool gbSetProductProductMandatory(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oMainPos, int lMandatoryProduct, decimal cQuantity, string sUnit, bool bQuantityFixed)
        {
            return gbSetProductProductMandatory(oClientInfo, oSalesOrder, oMainPos, lMandatoryProduct, cQuantity, sUnit, bQuantityFixed, false);
        }

        /// <summary>
        /// Adds or updates one mandatory sub-product of oMainPos. An existing sub-position linked
        /// through LinkedRefPosID, or an unlinked one with this product inside the run of
        /// sub-products after the main position, is updated and re-priced; otherwise a new position
        /// is inserted, numbered main number plus '.' plus a count and flagged ShowAdditional.
        /// Every path ends with gbRecalcOrder and returns true.
        /// </summary>
        public static bool gbSetProductProductMandatory(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oMainPos, int lMandatoryProduct, decimal cQuantity, string sUnit, bool bQuantityFixed, bool bInternal)

        {
            int lPos;
            int lRefPosID;
            int lSubCount;
            bool bStart;
            DynamicObject oPara;
            // Unless the quantity is fixed it scales with the main position, e.g. 2 per unit × 5
            // units = 10.
            if (!bQuantityFixed) cQuantity *= oMainPos.oMember.get_cProp("Quantity", 0);

            // The main position needs an OrderPosID to be referenced, so unsaved positions draw a
            // new one. lOldOrderPosID stays 0 for them, which skips the linked search, since
            // nothing can reference a new ID yet.
            int lOldOrderPosID = oMainPos.oMember.get_lProp("OrderPosID", 0);
            if (oMainPos.oMember.get_lProp("OrderPosID", 0) == 0)
                oMainPos.oMember.set_Prop("OrderPosID", dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos"));

            if (lOldOrderPosID > 0)
            {
                foreach (SalesOrderPos SPos in oSalesOrder.Positions)
                {
                    // A linked sub-position follows the main quantity and, unless its price is
                    // manual, gets its price refreshed; then the event fires and the order is
                    // recalculated.
                    if (lOldOrderPosID == SPos.oMember.get_lProp("LinkedRefPosID", 0) && lMandatoryProduct == SPos.oMember.get_lProp("ProductID", 0) && !SPos.oMember.get_bProp("PosDeleted", false))
                    {
                        SPos.oMember.set_Prop("BaseQuantity", cQuantity);
                        SPos.oMember.set_Prop("Quantity", cQuantity);

                        /*Wenn es sich nicht um einen manuell geänderten Preis handelt, wird der Standardpreis ermittelt. */
                        if (!SPos.oMember.get_bProp("PriceManual", false))
                            SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, SPos);

                        oPara = new DynamicObject();
                        oPara.set_Prop("Order", oSalesOrder);
                        oPara.set_Prop("Pos", SPos);
                        oPara.set_Prop("MainPos", oMainPos);
                        dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetProductProductMandatory1", "", oPara);


                        gbRecalcOrder(oClientInfo, oSalesOrder);
                        return true;
                    }
                }
            }

            lRefPosID = oMainPos.oMember.get_lProp("OrderPosID", 0);

            lPos = 1;

            List<int> oColSubs = new List<int>();

            // IDs of all mandatory sub-products of the main product, used to recognise the run of
            // sub-positions that follows it.
            Recordset oRS = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "SubProductID, Quantity, Unit", "tdProductProducts",
            "MainProductID=" + oMainPos.oMember.get_lProp("ProductID", 0) + " AND RelationType=" + (int)PublicEnums.wfEnumProductProductsRelationTypes.wfProductProdRelTypeMandatory,
            "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Collection of mandatory subordinate products
            while (!oRS.EOF)
            {
                oColSubs.Add(oRS.get_Item("SubProductID").lValue);
                oRS.MoveNext();
            }

            lSubCount = oColSubs.Count;

            bStart = false;
            foreach (SalesOrderPos SPos in oSalesOrder.Positions)
            {
                if (SPos == oMainPos) bStart = true;

                // lPos counts the positions up to and including the main one and becomes the
                // insertion index of a new sub-position.
                if (!bStart) lPos += 1;
                else
                {
                    bStart = true;
                    if (SPos == oMainPos) continue;

                    // An unlinked position with this product inside the run is adopted: linked to
                    // the main position, quantity set and, unless manual, re-priced. The scan
                    // stops at the first product position that is not a sub-product.
                    if (lMandatoryProduct == SPos.oMember.get_lProp("ProductID", 0) && !SPos.oMember.get_bProp("PosDeleted", false))
                    {
                        SPos.oMember.set_Prop("BaseQuantity", cQuantity);
                        SPos.oMember.set_Prop("Quantity", cQuantity);
                        SPos.oMember.set_Prop("LinkedRefPosID", lRefPosID);

                        /*Wenn es sich nicht um einen manuell geänderten Preis handelt, wird der Standardpreis ermittelt. */
                        if (!SPos.oMember.get_bProp("PriceManual", false))
                            SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, SPos);

                        oPara = new DynamicObject();
                        oPara.set_Prop("Order", oSalesOrder);
                        oPara.set_Prop("Pos", SPos);
                        oPara.set_Prop("MainPos", oMainPos);
                        dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetProductProductMandatory1", "", oPara);

                        gbRecalcOrder(oClientInfo, oSalesOrder);
                        return true;
                    }

                    if (SPos.oMember.get_lProp("ProductID", 0) != 0 && !oColSubs.Contains(SPos.oMember.get_lProp("ProductID", 0)))
                    {
                        break;
                    }
                }
            }

            bStart = false;
            // lSubCount drops for each sub-product already following the main position; this sets the
            // suffix of the new position's number.
            foreach (SalesOrderPos SPos in oSalesOrder.Positions)
            {
                if (SPos == oMainPos)
                    bStart = true;

                if (bStart)
                {
                    if (SPos == oMainPos) continue;

                    if (SPos.oMember.get_bProp("PosDeleted", false)) continue;

                    // The run ends at the first undeleted position whose product is not a
                    // sub-product; deleted ones are skipped. E.g. 3 sub-products with 1 already
                    // present gives the suffix 2.
                    if (!oColSubs.Contains(SPos.oMember.get_lProp("ProductID", 0))) break;

                    lSubCount--;
                }
            }

            // The new sub-position gets its product via gbSetProduct, quantity, internal flag,
            // ShowAdditional so gbRenumberPos nests it under the main position, and the link to
            // the main position's OrderPosID.
            SalesOrderPos oPosNew = new SalesOrderPos();
            oPosNew.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
            SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oPosNew, lMandatoryProduct, true);
            oPosNew.oMember.set_Prop("BaseQuantity", cQuantity);
            oPosNew.oMember.set_Prop("Quantity", cQuantity);
            oPosNew.oMember.set_Prop("IsInternalPos", bInternal);
            oPosNew.oMember.set_Prop("PosNumber", oMainPos.oMember.get_sProp("PosNumber", "") + "." + lSubCount);
            oPosNew.oMember.set_Prop("PositionFlags", (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagShowAdditional);
            oPosNew.oMember.set_Prop("LinkedRefPosID", lRefPosID);
            // The unit is changed only when one was given.
            if (!string.IsNullOrEmpty(sUnit)) SalesOrderPosMethods.gbSetProductUnit(oClientInfo, oSalesOrder, oPosNew, sUnit);

            oSalesOrder.Positions.bAdd(oPosNew, lPos);

            oPara = new DynamicObject();
            oPara.set_Prop("Order", oSalesOrder);
            oPara.set_Prop("Pos", oPosNew);
            oPara.set_Prop("MainPos", oMainPos);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderMethods", "SetProductProductMandatory2", "", oPara);

            gbRecalcOrder(oClientInfo, oSalesOrder);
            return true;

        }

        /// <summary>
        /// Sets ProjectID and, depending on two general properties, CostCenter and CostObjective of
        /// the order header (1), of its product positions (2) or both (3). With a project its
        /// non-zero values are used; without one the customer's and products' values are restored,
        /// the cost center falling back to the division's. An unchanged ID returns at once unless
        /// bForceRefresh. Always returns true.
        /// </summary>
        public static bool gbSetProjectID(ClientInfo oClientInfo, SalesOrder oOrder, int lProjectID, bool bForceRefresh)
        {
            if (!bForceRefresh && oOrder.oMember.get_lProp("ProjectID", 0) == lProjectID) return true;

            // Values above 0 other than 1, 2 or 3 change nothing; 0 or less skips the block.
            int lCostCenterProperty = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Projects_CostCenterSalesOrders", null, 0, 0);

            if (lCostCenterProperty > 0)
            {
                if (lProjectID == 0)
                {
                    if (lCostCenterProperty == 1 || lCostCenterProperty == 3)
                    {
                        int lCostCenter = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdCustomers", "CustomerID=" + oOrder.oMember.get_lProp("CustomerID", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lCostCenter == 0) lCostCenter = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdDivisions", "DivisionID=" + oOrder.oMember.get_lProp("DivisionNr", 0),
                        0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oOrder.oMember.set_Prop("CostCenter", lCostCenter);
                    }

                    if (lCostCenterProperty == 2 || lCostCenterProperty == 3)
                    {
                        foreach (SalesOrderPos oPos in oOrder.Positions)
                        {
                            if (oPos.oMember.get_lProp("ProductID", 0) != 0)
                            {
                                int lCostCenter = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                oPos.oMember.set_Prop("CostCenter", lCostCenter);
                            }
                        }
                    }
                }
                else
                {
                    int lCostCenter = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdProjects", "ProjectID=" + lProjectID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (lCostCenter != 0)
                    {
                        if (lCostCenterProperty == 1 || lCostCenterProperty == 3)
                        {
                            oOrder.oMember.set_Prop("CostCenter", lCostCenter);
                        }

                        if (lCostCenterProperty == 2 || lCostCenterProperty == 3)
                        {
                            foreach (SalesOrderPos oPos in oOrder.Positions)
                            {
                                if (oPos.oMember.get_lProp("ProductID", 0) != 0)
                                {
                                    oPos.oMember.set_Prop("CostCenter", lCostCenter);
                                }
                            }
                        }
                    }
                }
            }

            // The same rules for CostObjective, without a division fallback.
            lCostCenterProperty = dorrador.Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Projects_CostObjectiveSalesOrders", null, 0, 0);

            if (lCostCenterProperty > 0)
            {
                if (lProjectID == 0)
                {
                    if (lCostCenterProperty == 1 || lCostCenterProperty == 3)
                    {
                        int lCostObjective = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdCustomers", "CustomerID=" + oOrder.oMember.get_lProp("CustomerID", 0),
                        0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oOrder.oMember.set_Prop("CostObjective", lCostObjective);
                    }

                    if (lCostCenterProperty == 2 || lCostCenterProperty == 3)
                    {
                        foreach (SalesOrderPos oPos in oOrder.Positions)
                        {
                            if (oPos.oMember.get_lProp("ProductID", 0) != 0)
                            {
                                int lCostObjective = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                oPos.oMember.set_Prop("CostObjective", lCostObjective);
                            }
                        }
                    }
                }
                else
                {
                    int lCostObjective = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdProjects", "ProjectID=" + lProjectID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lCostObjective != 0)
                    {
                        if (lCostCenterProperty == 1 || lCostCenterProperty == 3)
                        {
                            oOrder.oMember.set_Prop("CostObjective", lCostObjective);
                        }

                        if (lCostCenterProperty == 2 || lCostCenterProperty == 3)
                        {
                            foreach (SalesOrderPos oPos in oOrder.Positions)
                            {
                                if (oPos.oMember.get_lProp("ProductID", 0) != 0)
                                {
                                    oPos.oMember.set_Prop("CostObjective", lCostObjective);
                                }
                            }
                        }
                    }
                }
            }

            // Stored last, so the early-return check at the top compares against the previous
            // ProjectID.
            oOrder.oMember.set_Prop("ProjectID", lProjectID);
            return true;
        }

        /// <summary>
        /// Like gbRecalcOrderWeight for net weights: each undeleted product and text position
        /// re-reads and recalculates its net weight, the kilogram sum goes to NetWeightSum, and
        /// NetWeightSumCalc is set to -1. Always returns true.
        /// </summary>
        public static bool gbCalcOrderNetWeight(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            decimal cWeight;
            cWeight = default(decimal);

            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                if (oPos.oMember.get_lProp("PosDeleted", 0) == 0)
                {
                    if (oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct || oPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                    {
                        SalesOrderPosMethods.gbReadPosNetWeight(oClientInfo, oPos);

                        SalesOrderPosMethods.gbRecalcPosNetWeight(oClientInfo, oPos);
                        cWeight += WeightUnits.gcConvertToKg(oClientInfo, oPos.oMember.get_cProp("NetWeightS", 0), oPos.oMember.get_sProp("NetWeightUnit", ""));
                    }
                }
            }

            oSalesOrder.oMember.set_Prop("NetWeightSum", cWeight);
            oSalesOrder.oMember.set_Prop("NetWeightSumCalc", -1);

            return true;
        }
    }
}
