/*
 * Creates sales documents of a chosen order type, either blank or transformed from one or more
 * existing orders, and also issues and formats order numbers. The full goCreateSalesOrder2 loads
 * the first source as the new document and rewrites its header for the target type. It then adds a
 * reference-text position for each source, appends the positions of further sources behind sum
 * positions, and trims positions to their open quantities unless a full copy applies. Quantities
 * already taken during one call are tracked in a Collection keyed "ID_" plus the main position.
 * Failures mostly log to oClientInfo.oErrors and return null, false or "".
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using CoreSysTools = dorrador.Sys.Tools;
using SysMain = dorrador.Sys.Main;
using DataEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Holds only static methods and no fields, so nothing is kept between calls; the main-position
    /// quantity Collection lives only inside one goCreateSalesOrder2 call.
    /// </summary>
    public class SalesOrderMethods2
    {

        /// <summary>
        /// Shortest entry point: each goCreateSalesOrder2 overload below adds one more flag,
        /// defaulted to false, until the nine-parameter version does the work. A call with only a
        /// client and type therefore ends in the full version with no sources, customer 0 and all
        /// flags off.
        /// </summary>
        public static SalesOrder goCreateSalesOrder(ClientInfo oClientInfo, int lOrderType, string sSourceOrders = "", int lCustomer = 0, bool bFullCopy = false)
        {
            return goCreateSalesOrder2(oClientInfo, lOrderType, sSourceOrders, lCustomer, bFullCopy, false);

        }

        /// <summary>
        /// Adds bInvoiceTo and forwards with bPreserveContact false; it is one link in the chain of
        /// overloads that leads to the full version.
        /// </summary>
        public static SalesOrder goCreateSalesOrder2(ClientInfo oClientInfo, int lOrderType, string sSourceOrders, int lCustomer, bool bFullCopy, bool bInvoiceTo)
        {
            return goCreateSalesOrder2(oClientInfo, lOrderType, sSourceOrders, lCustomer, bFullCopy, bInvoiceTo, false);
        }

        /// <summary>
        /// Adds bPreserveContact and forwards with bAddDeliveryAddresses false.
        /// </summary>
        public static SalesOrder goCreateSalesOrder2(ClientInfo oClientInfo, int lOrderType, string sSourceOrders, int lCustomer, bool bFullCopy, bool bInvoiceTo, bool bPreserveContact)
        {
            return goCreateSalesOrder2(oClientInfo, lOrderType, sSourceOrders, lCustomer, bFullCopy, bInvoiceTo, bPreserveContact, false);
        }

        /// <summary>
        /// Adds bAddDeliveryAddresses and forwards with bCheckTempQuantityTable false, which skips
        /// the per-user quantity table during filtering.
        /// </summary>
        public static SalesOrder goCreateSalesOrder2(ClientInfo oClientInfo, int lOrderType, string sSourceOrders, int lCustomer, bool bFullCopy, bool bInvoiceTo, bool bPreserveContact, bool bAddDeliveryAddresses)
        {
            return goCreateSalesOrder2(oClientInfo, lOrderType, sSourceOrders, lCustomer, bFullCopy, bInvoiceTo, bPreserveContact, bAddDeliveryAddresses, false);
        }

        /// <summary>
        /// Full version. sSourceOrders is a semicolon-separated list of order IDs; an empty list
        /// yields a new blank order for lCustomer. Otherwise the first ID is loaded into cOrder and
        /// turned into the target type, and the IDs after it are appended. Unless a full copy
        /// applies, positions are then cut down to their open quantities. Any failed load or init,
        /// and any event handler returning false, ends the call with null. The caller gets an order
        /// object that this method itself never writes back, apart from a few direct database
        /// updates made by the helpers it calls.
        /// </summary>
        public static SalesOrder goCreateSalesOrder2(ClientInfo oClientInfo, int lOrderType, string sSourceOrders, int lCustomer, bool bFullCopy, bool bInvoiceTo, bool bPreserveContact, bool bAddDeliveryAddresses, bool bCheckTempQuantityTable)
        {
            //Aus einem Quell-Auftrag einen neuen Beleg vom Typ lOrderType erstellen

            SalesOrder cOrder, cOrder2;
            // Source order IDs as strings; index 0 is the base order that cOrder is loaded from,
            // and indexes from 1 up are merged into it.
            string[] sSources;
            int i, lInvoiceTo;
            SalesOrderType oOrderType;

            // Working open quantity of the position currently being filtered; it is declared once
            // for the whole method and reassigned for each position.
            decimal cQuantity = 0;

            string sStateField, sStateField2, sCompletedField;
            int lState;
            Recordset rsMainPos;

            bool bOffer = false;
            bool bComplete = false;
            bool bReverse = false;
            bool bReverseDelivery = false;
            bool bIsCalcAutoSumPos = false;

            string sCustomerNumber = "";
            string sValue = "";
            string sText = "";
            string sPrefix = "";
            string sLongText = "";
            // True when the first position of a source already is a reference-text position, so it
            // is renamed in place instead of adding a new one.
            bool bIsLdrPos = false;
            // Accumulates base quantities per main position under keys "ID_<MainPosID>", first
            // from reversal positions and then from every quantity taken, so later positions
            // sharing a main position see less open quantity.
            Collection oColMainPos = new Collection();
            decimal cQuantity1, cQuantity2;
            string sSumText, sDesc, sHeader, sFooter;
            // Order type of the source most recently checked by mCheckOrder; it is stamped onto
            // positions as tmpSrcOrderType and later drives the quantity multipliers.
            int lSrcOrderType = 0;
            // When true, collective invoices skip subtracting quantities that were already
            // collectively invoiced; it is read only in the order type 12 branch.
            bool bNoColInvoiceFilter = false;

            cOrder = new SalesOrder();

            //neue Event-Parameter
            DynamicObject oEventParams = new DynamicObject();
            // The call parameters are offered to a before-event so a handler can change them;
            // bPreserveContact and bCheckTempQuantityTable are not included and cannot be changed
            // this way.
            oEventParams.set_Prop("OrderType", lOrderType);
            oEventParams.set_Prop("SourceOrders", sSourceOrders);
            oEventParams.set_Prop("Customer", lCustomer);
            oEventParams.set_Prop("FullCopy", bFullCopy);
            oEventParams.set_Prop("InvoiceTo", bInvoiceTo);
            oEventParams.set_Prop("AddDeliveryAddresses", bAddDeliveryAddresses);


            // A handler returning false cancels the whole creation; this method adds no error
            // message of its own in that case.
            if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "CreateSalesOrder", "", oEventParams) == false)
            {
                return null;

            }
            //Parameter zurücklesen
            lOrderType = oEventParams.get_lProp("OrderType", lOrderType);
            // Each value is read back with the current value as default, so a handler that leaves
            // a property out keeps the caller's value.
            sSourceOrders = oEventParams.get_sProp("SourceOrders", sSourceOrders);
            lCustomer = oEventParams.get_lProp("Customer", lCustomer);
            bFullCopy = oEventParams.get_bProp("FullCopy", bFullCopy);
            bInvoiceTo = oEventParams.get_bProp("InvoiceTo", bInvoiceTo);
            bAddDeliveryAddresses = oEventParams.get_bProp("AddDeliveryAddresses", bAddDeliveryAddresses);


            // Group mode uses group titles instead of text positions for source headings and
            // always adds a sum after each source; it is switched off again below when only one
            // source is given.
            bool bIsGroupsMode = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrdersUseGroupTitles");


            oOrderType = new SalesOrderType();
            // Loads the target type's settings such as StateInput, StateOutput, lFincancials and
            // lWarehouseStock, which steer most later branches. If it fails, the error text
            // includes the type number.
            if (oOrderType.gbInit(oClientInfo, lOrderType) == false)
            {
                oClientInfo.oErrors.bAdd(
                    SysMain.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermittlen der Informationen der Belegart") + " " +
                    lOrderType);
                return null;

            }

            // Filled only on the final-invoice path: lPrevOrderID becomes the common order that is
            // referenced and finally marked completed, and bPartlyAssign controls how quantities
            // are signed later.
            bool bPartlyAssign = false;
            int lPrevOrderID = 0;

            //Schlussrechnung
            if (oOrderType.lFincancials == -4)
            {
                // Replaces sSourceOrders with the delivery and invoice orders collected from the
                // given sources, or with the common order when that order bills all positions.
                if (mbGetFinalInvoiceSourceOrders(oClientInfo, ref sSourceOrders, ref lPrevOrderID, ref bPartlyAssign) == false)
                    return null;

                // An empty collected list means no delivered positions were found, which is
                // reported instead of falling through to a blank order.
                if (string.IsNullOrEmpty(sSourceOrders))
                {
                    oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Es wurden keine gelieferten Positionen für das Erzeugen einer Schlussrechnung gefunden."));
                    return null;
                }
                // Forcing a full copy skips the open-quantity filter for final invoices; the
                // quantity signs are set later in mbHandleFinalInvoicePosQuantities. The
                // FilterPositions event can still change this flag.
                bFullCopy = true;
            }

            if (string.IsNullOrEmpty(sSourceOrders))
            {
                //neuer, leerer Beleg

                if (cOrder.gbNew(oClientInfo) == false)
                {
                    return null;
                }
                if (cOrder.gbInitOrderType(oClientInfo, lOrderType) == false)
                {
                    return null;
                }
                // lCustomer may be 0 here; what gbSetCustomer does with 0 is decided inside that
                // method.
                if (SalesOrderMethods.gbSetCustomer(oClientInfo, cOrder, lCustomer) == false)
                {
                    return null;
                }

                //neue Eventparameter erstellen
                oEventParams = new DynamicObject();
                // The after-event receives the finished blank order as "Order"; if it returns
                // false, the order is dropped and null is returned.
                oEventParams.set_Prop("OrderType", lOrderType);
                oEventParams.set_Prop("SourceOrders", sSourceOrders);
                oEventParams.set_Prop("Customer", lCustomer);
                oEventParams.set_Prop("FullCopy", bFullCopy);
                oEventParams.set_Prop("InvoiceTo", bInvoiceTo);
                oEventParams.set_Prop("AddDeliveryAddresses", bAddDeliveryAddresses);
                oEventParams.set_Prop("Order", cOrder);
                if (SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "CreateSalesOrder", "", oEventParams) == false)
                {
                    return null;
                }

                return cOrder;

            }
            else
            {
                // For "10;11;12", index 0 ("10") becomes the base order, while 11 and 12 are
                // loaded later as further sources.
                sSources = CoreSysTools.StringFunctions.Split(sSourceOrders, ";");

                // With a single source there is nothing to group, so group titles and forced sums
                // are not used.
                if (sSources.Length <= 1)
                {
                    bIsGroupsMode = false;
                }

                // The first ID is converted with glCInt before loading; a load failure returns
                // null with whatever errors gbLoad recorded.
                if (cOrder.gbLoad(oClientInfo, CoreSysTools.DataTypeFunctions.glCInt(sSources[0]), true) == false)
                {
                    return null;
                }

                // With SalesOrders_KeepDivisionNr set, DivisionNr is taken from TmpOld_DivisionNr,
                // or 0 if that property is absent. A 0 is replaced by the client's division near
                // the end of this method.
                if (SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_KeepDivisionNr"))
                    cOrder.oMember.set_Prop("DivisionNr", cOrder.oMember.get_lProp("TmpOld_DivisionNr", 0));

                // The IsOffer flag is read from the source's own type, not the target type; for
                // offers both completion flags are cleared so the new document does not start out
                // as completed.
                if (DataMethods.gbGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" + cOrder.oMember.get_lProp("OrderType", 0), false, DataEnums.wfEnumDataSources.wfDataSourceData))
                {
                    cOrder.oMember.set_Prop("OrderCompleted", 0);
                    cOrder.oMember.set_Prop("OrderCompleted1", 0);
                }

                //Interessent -> Kunde
                if (cOrder.oMember.get_bProp("IsProspect", false) && lCustomer != 0 && lCustomer != cOrder.oMember.get_lProp("CustomerID", 0))
                {
                    // Prospect to customer: currency, price type, address and contact are saved
                    // before gbSetCustomer runs. Currency and price type are written back
                    // afterwards, so the source's values survive the customer switch.
                    var sCurrUnit = cOrder.oMember.get_sProp("CurrUnit", "");
                    var lPriceType = cOrder.oMember.get_lProp("PriceType", 0);
                    var lAddressID = cOrder.oMember.get_lProp("AddressID", 0);
                    var lContactID = cOrder.oMember.get_lProp("ContactID", 0);

                    SalesOrderMethods.gbSetCustomer(oClientInfo, cOrder, lCustomer, false, true);

                    cOrder.oMember.set_Prop("IsProspect", 0);
                    cOrder.oMember.gbRemoveProperty("ProspectID");
                    cOrder.oMember.set_Prop("CurrUnit", sCurrUnit);
                    cOrder.oMember.set_Prop("PriceType", lPriceType);
                    // The saved contact is reapplied only when the customer switch left the same
                    // AddressID in place; otherwise the contact from gbSetCustomer stays.
                    if (lContactID != 0 && lAddressID == cOrder.oMember.get_lProp("AddressID", 0))
                    {
                        SalesOrderMethods.gbSetContact(oClientInfo, cOrder, lContactID, false);
                    }
                }

                //abweichenden Rechnungsempfänger als Kunden setzen
                lInvoiceTo = cOrder.oMember.get_lProp("InvoiceTo", 0);
                // Invoice-recipient swap: the recipient becomes the order's customer, and the
                // former customer is kept only as a text block under "Auftraggeber:" in sLongText,
                // which ends up in the reference position's PosText.
                if (bInvoiceTo && (lInvoiceTo != 0))
                {
                    // InvoiceTo is cleared first because the recipient is about to become the
                    // customer itself.
                    cOrder.oMember.set_Prop("InvoiceTo", 0);
                    i = cOrder.oMember.get_lProp("PriceType", 0);
                    string sCurrUnit = cOrder.oMember.get_sProp("CurrUnit", "");

                    // Builds the block with "<BR>" line breaks: caption, customer number, Name1,
                    // Name2, then postal code and city on one line. Empty fields still produce
                    // their break.
                    sLongText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Auftraggeber:",
                        cOrder.oMember.get_sProp("Language", "")) + "<BR>";
                    sLongText += cOrder.oMember.get_sProp("CustomerNumber", "") + "<BR>";
                    sLongText += cOrder.oMember.get_sProp("Name1", "") + "<BR>";
                    sLongText += cOrder.oMember.get_sProp("Name2", "") + "<BR>";
                    sLongText += cOrder.oMember.get_sProp("PostalCode", "") + " " + cOrder.oMember.get_sProp("City", "");

                    // Delivery (SA) and the other address set (PA) are blanked before
                    // gbSetCustomer, so only values set by gbSetCustomer for the new customer
                    // remain.
                    cOrder.oMember.set_Prop("SAName1", "");
                    cOrder.oMember.set_Prop("SAName2", "");
                    cOrder.oMember.set_Prop("SAStreet", "");
                    cOrder.oMember.set_Prop("SAStreet2", "");
                    cOrder.oMember.set_Prop("SAPostalCode", "");
                    cOrder.oMember.set_Prop("SACity", "");
                    cOrder.oMember.set_Prop("SACountry", "");

                    cOrder.oMember.set_Prop("PAName1", "");
                    cOrder.oMember.set_Prop("PAName2", "");
                    cOrder.oMember.set_Prop("PAStreet", "");
                    cOrder.oMember.set_Prop("PAStreet2", "");
                    cOrder.oMember.set_Prop("PAPostalCode", "");
                    cOrder.oMember.set_Prop("PACity", "");
                    cOrder.oMember.set_Prop("PACountry", "");

                    SalesOrderMethods.gbSetCustomer(oClientInfo, cOrder, lInvoiceTo);

                    // Price type and currency of the source overwrite whatever gbSetCustomer set
                    // for the recipient.
                    cOrder.oMember.set_Prop("PriceType", i);
                    cOrder.oMember.set_Prop("CurrUnit", sCurrUnit);
                }

                //Standardlager der Belegart für Konsignationsvorgänge
                Recordset grsData = DataMethods.grsGetDBRecordset(oClientInfo, "DefaultWarehouse,TransformOrderDefaultWarehouse", "tdSalesOrderTypes", "OrderType=" + lOrderType, "", "", DataEnums.wfEnumDataSources.wfDataSourceData);

                if (grsData.EOF == false)
                {
                    if (grsData.get_Item("TransformOrderDefaultWarehouse").bValue && grsData.get_Item("DefaultWarehouse").lValue != 0)
                        cOrder.oMember.set_Prop("ConsignmentWarehouse", grsData.get_Item("DefaultWarehouse").lValue);
                }

                // bNoRefSums suppresses the sum position after each source, bNoRefPos marks every
                // reference position deleted, and bNoFirstRefPos deletes only the first source's
                // reference position.
                bool bNoRefSums = false;
                bool bNoRefPos = false;
                bool bNoFirstRefPos = false;

                //Sammelrechnung
                if (lOrderType == 12)
                {
                    // Collective invoice: the header's reference text and reference order number
                    // are appended to sLongText here, after any invoice-to block but before the
                    // delivery address. For other types the same texts are added after the
                    // delivery address.
                    bNoColInvoiceFilter = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_NoColInvoiceFilter");
                    sValue = cOrder.oMember.get_sProp("ReferenceText", "");
                    if (!string.IsNullOrEmpty(sValue) &&
                         SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceText"))
                    {
                        if (!string.IsNullOrEmpty(sLongText)) sLongText += "<BR>";
                        // An empty configured caption falls back to "Betreff"; the caption is
                        // translated into the order's language, not the user's.
                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", null);
                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Betreff";
                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;

                    }
                    sValue = cOrder.oMember.get_sProp("ReferenceOrderNumber", "");
                    if (!string.IsNullOrEmpty(sValue) &&
                        SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceOrderNumber"))
                    {
                        if (!string.IsNullOrEmpty(sLongText))
                            sLongText += "<BR>";
                        // Same pattern for the reference order number, with "Ihr Beleg" as
                        // fallback caption.
                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceOrderNumberDesc", null);
                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Ihr Beleg";
                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                    }
                    // Both switches apply only to collective invoices; for all other types sums
                    // and reference positions are kept.
                    bNoRefSums = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_NoColInvoiceReferenceSums", false);
                    bNoRefPos = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_NoColInvoiceReferencePos", false);
                }

                // Applies to every order type and is combined with bNoRefPos when the first
                // reference position is marked deleted.
                if (SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_NoFirstReferencePos", false)) bNoFirstRefPos = true;

                //Lieferanschrift in den Positionstext übernehmen
                if (bAddDeliveryAddresses && CoreSysTools.BasicFunctions.UBound(sSources) > 0)
                {
                    // Only when several sources are merged, the header's delivery address is moved
                    // into the first reference text. It counts as different when SAName1 is set
                    // and differs from Name1, or else when SAStreet is set and differs from
                    // Street.
                    bool bOtherAddress = !string.IsNullOrEmpty(cOrder.oMember.get_sProp("SAName1", "")) &&
                        cOrder.oMember.get_sProp("SAName1", "") != cOrder.oMember.get_sProp("Name1", "");
                    if (!bOtherAddress)
                        bOtherAddress = !string.IsNullOrEmpty(cOrder.oMember.get_sProp("SAStreet", "")) &&
                            cOrder.oMember.get_sProp("SAStreet", "") != cOrder.oMember.get_sProp("Street", "");

                    if (bOtherAddress)
                    {
                        if (!string.IsNullOrEmpty(sLongText)) sLongText += "<br>";
                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferanschrift:", cOrder.oMember.get_sProp("Language", "")) + "<br>";
                        sLongText += cOrder.oMember.get_sProp("SAName1", "") + "<br>";
                        sLongText += cOrder.oMember.get_sProp("SAName2", "") + "<br>";
                        sLongText += cOrder.oMember.get_sProp("SAStreet", "") + "<br>";
                        sLongText += cOrder.oMember.get_sProp("SAPostalCode", "") + " " + cOrder.oMember.get_sProp("SACity", "");

                        // After copying, the header delivery fields are blanked, so each source's
                        // delivery address appears only in its own reference position.
                        cOrder.oMember.set_Prop("SAName1", "");
                        cOrder.oMember.set_Prop("SAName2", "");
                        cOrder.oMember.set_Prop("SAStreet", "");
                        cOrder.oMember.set_Prop("SAStreet2", "");
                        cOrder.oMember.set_Prop("SAPostalCode", "");
                        cOrder.oMember.set_Prop("SACity", "");
                        cOrder.oMember.set_Prop("SACountry", "");
                    }
                }

                // mCheckOrder classifies the first source (offer, completed, reversal, delivery
                // reversal, type). The flags are stamped onto every position as tmp properties,
                // which the filter reads later for each position separately.
                mCheckOrder(oClientInfo, CoreSysTools.DataTypeFunctions.glCInt(sSources[0]), ref bOffer, ref bComplete, ref bReverse, ref bReverseDelivery, ref lSrcOrderType, cOrder);
                foreach (SalesOrderPos oPos in cOrder.Positions)
                {
                    oPos.oMember.set_Prop("tmpOffer", bOffer);
                    oPos.oMember.set_Prop("tmpComplete", bComplete);
                    oPos.oMember.set_Prop("tmpReverse", bReverse);
                    oPos.oMember.set_Prop("tmpReverseDelivery", bReverseDelivery);
                    oPos.oMember.set_Prop("tmpSrcOrderType", lSrcOrderType);
                    oPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[0]));
                }

                //Referenztext des ersten Quellbelegs
                string sLdrText = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_RefOrderText", null);
                // sText becomes the reference heading. Without a Sales_RefOrderText template it
                // reads "aus <type> <number> vom <date>:", with the order number fetched from the
                // database and the date taken from the loaded source.
                string sLanguage = cOrder.oMember.get_sProp("Language", "");
                if (string.IsNullOrEmpty(sLdrText))
                    sText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "aus", sLanguage) + " " +
                            SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, cOrder.oMember.get_sProp("OrderTypeDesc", ""), sLanguage) + " " + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[0]), "", DataEnums.wfEnumDataSources.wfDataSourceData) + " " +
                                   SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "vom", sLanguage) + " " +
                                   cOrder.oMember.get_dtProp("OrderDate", default(DateTime)).ToShortDateString() + ":";
                else
                {
                    // Template path: $1 type, $2 order number, $3 order date, $ReferenceSign$ from
                    // the database, $4 reference text, $5 reference order number, $6 reference
                    // sign, $7 reference date, $8 contact. Except for $1 and $2, each value gets a
                    // trailing space.
                    sLdrText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sLdrText, sLanguage);

                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$1",
                                                    SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo,
                                                                                      cOrder.oMember.get_sProp("OrderTypeDesc", ""),
                                                                                      sLanguage), true);
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$2",
                                                    DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders",
                                                                    "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[0]), "", DataEnums.wfEnumDataSources.wfDataSourceData), true);
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$3",
                                                    cOrder.oMember.get_dtProp("OrderDate", default(DateTime)).ToShortDateString() + " ", true);

                    // The database is asked for ReferenceSign only when the template contains
                    // $ReferenceSign$.
                    if (CoreSysTools.StringFunctions.InStr(-1, sLdrText, "$ReferenceSign$", false) != 0)
                        sLdrText = CoreSysTools.StringFunctions.Replace(
                            sLdrText, "$ReferenceSign$",
                            DataMethods.gsGetDBValue(oClientInfo, "ReferenceSign",
                                            "tdSalesOrders", "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[0]), "", DataEnums.wfEnumDataSources.wfDataSourceData), true);

                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$4", cOrder.oMember.get_sProp("ReferenceText", "") + " ", true);
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$5",
                                                   cOrder.oMember.get_sProp("ReferenceOrderNumber", "") + " ", true);
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$6", cOrder.oMember.get_sProp("ReferenceSign", "") + " ", true);
                    string sD = "";
                    // $7 stays empty unless ReferenceDate holds a real date, so a missing date
                    // does not print the default DateTime.
                    if (CoreSysTools.DataTypeFunctions.gbDate(cOrder.oMember.get_dtProp("ReferenceDate", default(DateTime))))
                        sD = cOrder.oMember.get_dtProp("ReferenceDate", default(DateTime)).ToShortDateString();
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$7", sD + " ", true);
                    sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$8", cOrder.oMember.get_sProp("ContactName", "") + " ", true);
                    sText = sLdrText;
                }
                // For every type except 12, the header's reference text joins sLongText after the
                // invoice-to block and the delivery address, separated by "<br>".
                if (lOrderType != 12 &&
                    SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceText"))
                {
                    sValue = cOrder.oMember.get_sProp("ReferenceText", "");
                    if (!string.IsNullOrEmpty(sValue))
                    {
                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", null);
                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Betreff";
                        if (!string.IsNullOrEmpty(sLongText)) sLongText += "<br>";
                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                    }
                }
                if (lOrderType != 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceOrderNumber"))
                {
                    sValue = cOrder.oMember.get_sProp("ReferenceOrderNumber", "");
                    if (!string.IsNullOrEmpty(sValue))
                    {
                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceOrderNumberDesc", null);
                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Ihr Beleg";
                        if (!string.IsNullOrEmpty(sLongText)) sLongText += "<br>";
                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                    }
                }


                // Handlers may rewrite the heading through "RefText"; for the first source both
                // Order and Order2 are the new order. The value is taken only when the event
                // returns true.
                oEventParams = new DynamicObject();
                oEventParams.set_Prop("Order", cOrder);
                oEventParams.set_Prop("Order2", cOrder);
                oEventParams.set_Prop("RefText", sText);
                oEventParams.set_Prop("SrcOrderID", sSources[0]);
                if (SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CreateSalesOrder", "Sales_RefOrderText", "", oEventParams) == true)
                    sText = oEventParams.get_sProp("RefText", "");

                // Same hook for the long text; a handler returning true replaces sLongText
                // entirely with "RefTextLong".
                oEventParams = new DynamicObject();
                oEventParams.set_Prop("Order", cOrder);
                oEventParams.set_Prop("Order2", cOrder);
                oEventParams.set_Prop("RefTextLong", sLongText);
                oEventParams.set_Prop("SrcOrderID", sSources[0]);
                if (SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CreateSalesOrder", "Sales_RefOrderTextLong", "", oEventParams) == true)
                    sLongText = oEventParams.get_sProp("RefTextLong", "");

                //Kopf- und Fußtext zwischenspeichern
                sHeader = cOrder.oMember.get_sProp("HeaderText", "");

                // Source header and footer are saved so they can be put back if reinitialising for
                // the target type leaves them empty.
                sFooter = cOrder.oMember.get_sProp("FooterText", "");

                // Switches the loaded source over to the target type; a failure here returns null
                // after the source texts have already been built.
                if (cOrder.gbInitOrderType(oClientInfo, lOrderType, false) == false)
                {
                    return null;
                }

                cOrder.gbInitTexts(oClientInfo, true);
                // Booking date, period and order date all come from the client's current booking
                // settings. The reference order set next is the final invoice's common order when
                // there is one, otherwise the first source ID.
                cOrder.oMember.set_Prop("BookingDate", oClientInfo.oClientProperties.dtBookingDate);
                cOrder.oMember.set_Prop("BookingPeriod", oClientInfo.oClientProperties.lCurrentPeriod);
                cOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);

                //Quellbelegnummer in Auftragsdaten ablegen
                if (lPrevOrderID != 0)
                    cOrder.oMember.set_Prop("ReferenceOrderID", lPrevOrderID);
                else
                    cOrder.oMember.set_Prop("ReferenceOrderID", sSources[0]);

                //Benutzername setzen
                if (string.IsNullOrEmpty(cOrder.oMember.get_sProp("UserName", "")) | SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_KeepUserNameOnTransform", false) == false)
                {
                    // The current user replaces the stored name unless
                    // Sales_KeepUserNameOnTransform is set and a name is present; the
                    // non-short-circuit "|" evaluates both tests.
                    cOrder.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
                }

                // Source texts are restored only where the type left nothing. A type text that is
                // just a marker is therefore not empty and blocks the restore.
                if (string.IsNullOrEmpty(cOrder.oMember.get_sProp("HeaderText", ""))) cOrder.oMember.set_Prop("HeaderText", sHeader);
                if (string.IsNullOrEmpty(cOrder.oMember.get_sProp("FooterText", ""))) cOrder.oMember.set_Prop("FooterText", sFooter);

                //Leer-Indikatoren
                if (cOrder.oMember.get_sProp("HeaderText", "") == "[Leer]" || cOrder.oMember.get_sProp("HeaderText", "") == "[Empty]")
                    cOrder.oMember.set_Prop("HeaderText", "");

                // The markers "[Leer]" and "[Empty]" are turned into empty text for header and
                // footer. A type can set a marker to get no text at all instead of the source's
                // text.
                if (cOrder.oMember.get_sProp("FooterText", "") == "[Leer]" || cOrder.oMember.get_sProp("FooterText", "") == "[Empty]")
                    cOrder.oMember.set_Prop("FooterText", "");


                // The point-of-sale link and the last-change data belong to the source record and
                // are dropped from the new document.
                cOrder.oMember.gbRemoveProperty("POSPointOfSaleID");
                cOrder.oMember.set_Prop("ChangeUser", "");
                cOrder.oMember.set_Prop("ChangeDate", CoreSysTools.DataTypeFunctions.dtNull);

                //Kundennummer aus den Stammdaten
                sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" +
                            cOrder.oMember.get_lProp("CustomerID", 0), "", DataEnums.wfEnumDataSources.wfDataSourceData);
                // The customer number is refreshed from tdCustomers; if no row is found, the
                // number copied from the source stays.
                if (!string.IsNullOrEmpty(sCustomerNumber)) cOrder.oMember.set_Prop("CustomerNumber", sCustomerNumber);

                //Vorhandene Referenztext-Position ermitteln
                SalesOrderPos oSalesOrderPos = null;
                // Finds an existing reference position: the first position must have PosType 4.
                // Without a template it must start with the translated "aus " (for example "aus "
                // is 4 characters long); with a template it must carry PositionFlags bit 1.
                if (cOrder.Positions.lCount() > 0)
                {
                    oSalesOrderPos = cOrder.Positions[0];
                    if (oSalesOrderPos.oMember.get_lProp("PosType", 0) == 4)
                    {
                        if (string.IsNullOrEmpty(sLdrText))
                        {
                            sPrefix = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "aus", cOrder.oMember.get_sProp("Language", "")) + " ";
                            if (CoreSysTools.StringFunctions.Left(oSalesOrderPos.oMember.get_sProp("Name1", ""), CoreSysTools.StringFunctions.Len(sPrefix)) == sPrefix) bIsLdrPos = true;
                        }
                        else if ((oSalesOrderPos.oMember.get_lProp("PositionFlags", 0) & 1) != 0)
                            bIsLdrPos = true;
                    }
                }

                // A found reference position is renamed in place, except in group mode, where a
                // new group title is always created. Otherwise a new text position is created.
                if (bIsLdrPos && !bIsGroupsMode)
                {
                    oSalesOrderPos.oMember.set_Prop("Name1", sText);
                }
                else
                {
                    oSalesOrderPos = new SalesOrderPos();
                    if (bIsGroupsMode)
                    {
                        oSalesOrderPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeGrouptitle);
                    }
                    else
                    {
                        oSalesOrderPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);
                    }

                    oSalesOrderPos.oMember.set_Prop("Name1", sText);
                    // The new heading is added with index 0, while all later additions in this
                    // method pass -1.
                    cOrder.Positions.bAdd(oSalesOrderPos, 0);

                }
                // PosText is set only when there is long text, so a reused position otherwise
                // keeps its old PosText.
                if (!string.IsNullOrEmpty(sLongText))
                    oSalesOrderPos.oMember.set_Prop("PosText", sLongText);

                // Bit 1 marks reference positions; the detection above, Sales_RemoveOldRefPos and
                // the later source loops all test this bit.
                oSalesOrderPos.oMember.set_Prop("PositionFlags", oSalesOrderPos.oMember.get_lProp("PositionFlags", 0) | 1);
                // Ties the heading to the first source, so the empty-source cleanup for collective
                // invoices can match it with that source's positions.
                oSalesOrderPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[0]));

                sText = oSalesOrderPos.oMember.get_sProp("Name1", "");

                // Caps Name1: over 105 characters it is cut to 100, and 101 to 105 characters lose
                // 5. So 103 becomes 98 and 106 becomes 100; 100 or fewer stay as they are.
                if (CoreSysTools.StringFunctions.Len(sText) > 105) oSalesOrderPos.oMember.set_Prop("Name1", CoreSysTools.StringFunctions.Left(sText, 100));
                else if (CoreSysTools.StringFunctions.Len(sText) > 100) oSalesOrderPos.oMember.set_Prop("Name1", CoreSysTools.StringFunctions.Left(sText, CoreSysTools.StringFunctions.Len(sText) - 5));

                // The heading is kept as a position but flagged PosDeleted, so its data still
                // takes part in the steps below.
                if (bNoRefPos | bNoFirstRefPos) oSalesOrderPos.oMember.set_Prop("PosDeleted", true);

                // With Sales_RemoveOldRefPos, every other position carrying bit 1 is flagged
                // deleted. Index 0 is skipped because it holds the heading just set.
                bool bRemoveOldRefPos = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_RemoveOldRefPos", false);

                if (bRemoveOldRefPos)
                {
                    int lIndex = 0;
                    foreach (SalesOrderPos oPos in cOrder.Positions)
                    {
                        if (lIndex > 0 && (oPos.oMember.get_lProp("PositionFlags", 0) & 1) != 0)
                            oPos.oMember.set_Prop("PosDeleted", true);
                        lIndex++;
                    }
                }

                //mehrere Quellbelege zusammenführen
                if (CoreSysTools.BasicFunctions.UBound(sSources) > 0)
                {
                    // With several sources, each first-source position number gets the prefix
                    // "1.", so "3" becomes "1.3". bIsCalcAutoSumPos ends up describing only the
                    // last position: PosType 5 with DiscountType 0.
                    foreach (SalesOrderPos oPos in cOrder.Positions)
                    {
                        oPos.oMember.set_Prop("PosNumber", "1." + oPos.oMember.get_sProp("PosNumber", ""));
                        bIsCalcAutoSumPos = oPos.oMember.get_lProp("PosType", 0) == 5 && oPos.oMember.get_lProp("DiscountType", 0) == 0;
                    }

                    // In group mode the heading itself is numbered "1" and the sources' sum
                    // positions are numbered per source.
                    if (bIsGroupsMode && oSalesOrderPos != null) oSalesOrderPos.oMember.set_Prop("PosNumber", "1");

                    bool bHideAutoSumPosNumbers = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "HideAutoSumPosNumbers", false);

                    // A sum position follows the first source unless its last position is already
                    // an automatic sum or sums are suppressed. In group mode it is always added.
                    if ((!bIsCalcAutoSumPos && !bNoRefSums) | bIsGroupsMode)
                    {
                        SalesOrderPos oSumPos = new SalesOrderPos();
                        oSumPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeSum);

                        sSumText = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PosSumText", "");
                        oSumPos.oMember.set_Prop("Name1", SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sSumText, cOrder.oMember.get_sProp("Language", "")));
                        // Bit 2 marks the automatic sum positions created here, as distinct from
                        // reference positions marked with bit 1.
                        oSumPos.oMember.set_Prop("PositionFlags", oSumPos.oMember.get_lProp("PositionFlags", 0) | 2);
                        oSumPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[0]));
                        if (!bHideAutoSumPosNumbers) oSumPos.oMember.set_Prop("PosNumber", "1");
                        // The cached CreateOrderAutoSumsCalcType is stored as DiscountCalcType
                        // only outside group mode, and only when it is greater than 0.
                        int lCalcType = SysMain.GeneralProperties.glGetGeneralPropertyCache(oClientInfo, "CreateOrderAutoSumsCalcType", 0);
                        //optische Anzeige des Typs setzen
                        if (!bIsGroupsMode && lCalcType > 0) oSumPos.oMember.set_Prop("DiscountCalcType", lCalcType);

                        cOrder.Positions.bAdd(oSumPos, -1);
                    }

                    // UBound is the last index, so for "10;11;12" n is 2. i=1 loads order 11,
                    // numbered "2.x", and i=2 loads order 12, numbered "3.x".
                    int n = CoreSysTools.BasicFunctions.UBound(sSources);
                    for (i = 1; i <= n; i++)
                    {
                        cOrder2 = new SalesOrder();
                        // A source that fails to load is passed over silently; its number is
                        // skipped, so the numbering can have a gap.
                        if (cOrder2.gbLoad(oClientInfo, CoreSysTools.DataTypeFunctions.glCInt(sSources[i]), true))
                        {
                            // Classifies this source and stamps its own flags and ID onto its
                            // positions before they are moved into cOrder.
                            mCheckOrder(oClientInfo, CoreSysTools.DataTypeFunctions.glCInt(sSources[i]), ref bOffer, ref bComplete, ref bReverse, ref bReverseDelivery, ref lSrcOrderType, cOrder2);

                            foreach (SalesOrderPos oPos in cOrder2.Positions)
                            {
                                oPos.oMember.set_Prop("tmpOffer", bOffer);
                                oPos.oMember.set_Prop("tmpComplete", bComplete);
                                oPos.oMember.set_Prop("tmpReverse", bReverse);
                                oPos.oMember.set_Prop("tmpReverseDelivery", bReverseDelivery);
                                oPos.oMember.set_Prop("tmpSrcOrderType", lSrcOrderType);
                                oPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[i]));
                            }

                            //Referenztext des weiteren Quellbelegs
                            sLdrText = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_RefOrderText", null);
                            // The template is read again because sLdrText was overwritten with the
                            // previous source's filled-in text.
                            if (string.IsNullOrEmpty(sLdrText))
                                sText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "aus", sLanguage) + " " +
                                        SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, cOrder2.oMember.get_sProp("OrderTypeDesc", ""), sLanguage) + " " + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[i]), "", DataEnums.wfEnumDataSources.wfDataSourceData) + " " +
                                        SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "vom", sLanguage) + " " +
                                        cOrder2.oMember.get_dtProp("OrderDate", default(DateTime)).ToShortDateString() + ":";
                            else
                            {
                                sLdrText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sLdrText, sLanguage);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$1", SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, cOrder2.oMember.get_sProp("OrderTypeDesc", ""), sLanguage), true);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$2", DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[i]), "", DataEnums.wfEnumDataSources.wfDataSourceData), true);

                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$3", cOrder2.oMember.get_dtProp("OrderDate", default(DateTime)).ToShortDateString() + " ", true);

                                if (CoreSysTools.StringFunctions.InStr(-1, sLdrText, "$ReferenceSign$", false) != 0)
                                    sLdrText = CoreSysTools.StringFunctions.Replace(
                                        sLdrText, "$ReferenceSign$",
                                        DataMethods.gsGetDBValue(oClientInfo, "ReferenceSign",
                                                        "tdSalesOrders", "OrderID=" + CoreSysTools.DataTypeFunctions.glCInt(sSources[i]), "", DataEnums.wfEnumDataSources.wfDataSourceData), true);

                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$4", cOrder2.oMember.get_sProp("ReferenceText", "") + " ", true);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$5",
                                                               cOrder2.oMember.get_sProp("ReferenceOrderNumber", "") + " ", true);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$6", cOrder2.oMember.get_sProp("ReferenceSign", "") + " ", true);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$7", cOrder2.oMember.get_dtProp("ReferenceDate", default(DateTime)).ToShortDateString() + " ", true);
                                sLdrText = CoreSysTools.StringFunctions.Replace(sLdrText, "$8", cOrder2.oMember.get_sProp("ContactName", "") + " ", true);
                                sText = sLdrText;
                            }
                            // Here Order2 is the further source while Order is the new document,
                            // so handlers can tell the two apart.
                            oEventParams = new DynamicObject();
                            oEventParams.set_Prop("Order", cOrder);
                            oEventParams.set_Prop("Order2", cOrder2);
                            oEventParams.set_Prop("RefText", sText);
                            oEventParams.set_Prop("SrcOrderID", sSources[i]);
                            if (SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CreateSalesOrder", "Sales_RefOrderText", "", oEventParams) == true)
                                sText = oEventParams.get_sProp("RefText", "");

                            //Vorhandene Referenztext-Position ermitteln
                            bIsLdrPos = false;
                            // Long text and reuse detection start fresh for each source; the first
                            // source's text must not carry over.
                            sLongText = "";
                            // The first position of this source is checked the same way as for the
                            // first source. For types other than 12 the reference text and number
                            // are collected here, without a leading break before the first entry.
                            if (cOrder2.Positions.lCount() > 0)
                            {
                                oSalesOrderPos = cOrder2.Positions[0];
                                if (oSalesOrderPos.oMember.get_lProp("PosType", 0) == 4)
                                {
                                    if (string.IsNullOrEmpty(sLdrText))
                                    {
                                        sPrefix = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "aus", cOrder.oMember.get_sProp("Language", "")) + " ";
                                        if (CoreSysTools.StringFunctions.Left(oSalesOrderPos.oMember.get_sProp("Name1", ""), CoreSysTools.StringFunctions.Len(sPrefix)) == sPrefix) bIsLdrPos = true;
                                    }
                                    else if ((oSalesOrderPos.oMember.get_lProp("PositionFlags", 0) & 1) != 0)
                                        bIsLdrPos = true;
                                }

                                if (lOrderType != 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceText"))
                                {
                                    sValue = cOrder2.oMember.get_sProp("ReferenceText", "");
                                    if (!string.IsNullOrEmpty(sValue))
                                    {
                                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", null);
                                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Betreff";
                                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                                    }
                                }
                                if (lOrderType != 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceOrderNumber"))
                                {
                                    sValue = cOrder2.oMember.get_sProp("ReferenceOrderNumber", "");
                                    if (!string.IsNullOrEmpty(sValue))
                                    {
                                        if (!string.IsNullOrEmpty(sLongText)) sLongText += "<BR>";
                                        sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceOrderNumberDesc", null);
                                        if (string.IsNullOrEmpty(sDesc)) sDesc = "Ihr Beleg";
                                        sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                                    }
                                }
                            }

                            // A reused heading belongs to cOrder2 and moves across with its
                            // positions below. A new heading is appended to cOrder first, so it
                            // comes before this source's positions.
                            if (bIsLdrPos && !bIsGroupsMode)
                            {
                                oSalesOrderPos.oMember.set_Prop("Name1", sText);
                            }
                            else
                            {
                                oSalesOrderPos = new SalesOrderPos();

                                if (bIsGroupsMode)
                                {
                                    oSalesOrderPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeGrouptitle);
                                    // Group titles get the source's ordinal i+1 as number unless
                                    // automatic sum numbers are hidden.
                                    if (bHideAutoSumPosNumbers == false) oSalesOrderPos.oMember.set_Prop("PosNumber", i + 1);
                                }
                                else
                                {
                                    oSalesOrderPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);
                                }

                                oSalesOrderPos.oMember.set_Prop("Name1", sText);

                                cOrder.Positions.bAdd(oSalesOrderPos, -1);
                            }

                            sText = oSalesOrderPos.oMember.get_sProp("Name1", "");

                            // Same length cap as for the first heading: over 105 characters become
                            // 100, and 101 to 105 lose 5.
                            if (CoreSysTools.StringFunctions.Len(sText) > 105) oSalesOrderPos.oMember.set_Prop("Name1", CoreSysTools.StringFunctions.Left(sText, 100));
                            else if (CoreSysTools.StringFunctions.Len(sText) > 100) oSalesOrderPos.oMember.set_Prop("Name1", CoreSysTools.StringFunctions.Left(sText, CoreSysTools.StringFunctions.Len(sText) - 5));

                            oSalesOrderPos.oMember.set_Prop("PositionFlags", oSalesOrderPos.oMember.get_lProp("PositionFlags", 0) | 1);

                            // When bInvoiceTo is set, the long text is replaced by this source's
                            // customer block, which overwrites any reference text built above for
                            // this source.
                            if (bInvoiceTo)
                                sLongText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Auftraggeber:",
                                    cOrder.oMember.get_sProp("Language", "")) + "<BR>" +
                                    cOrder2.oMember.get_sProp("CustomerNumber", "") + "<BR>" +
                                    cOrder2.oMember.get_sProp("Name1", "") + "<BR>" +
                                    cOrder2.oMember.get_sProp("Name2", "") + "<BR>" +
                                    cOrder2.oMember.get_sProp("PostalCode", "") + " " + cOrder2.oMember.get_sProp("City", "");

                            // Collective invoices add this source's reference text and number
                            // after the customer block, each preceded by "<BR>" when text already
                            // exists.
                            if (lOrderType == 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceText"))
                            {
                                sValue = cOrder2.oMember.get_sProp("ReferenceText", "");
                                if (!string.IsNullOrEmpty(sValue))
                                {
                                    if (!string.IsNullOrEmpty(sLongText)) sLongText += "<BR>";
                                    sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", null);
                                    if (string.IsNullOrEmpty(sDesc)) sDesc = "Betreff";
                                    sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                                }
                            }
                            if (lOrderType == 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesRefPosTextReferenceOrderNumber"))
                            {
                                sValue = cOrder2.oMember.get_sProp("ReferenceOrderNumber", "");
                                if (!string.IsNullOrEmpty(sValue))
                                {
                                    if (!string.IsNullOrEmpty(sLongText)) sLongText += "<BR>";
                                    sDesc = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceOrderNumberDesc", null);
                                    if (string.IsNullOrEmpty(sDesc)) sDesc = "Ihr Beleg";
                                    sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sDesc, cOrder.oMember.get_sProp("Language", "")) + ": " + sValue;
                                }
                            }

                            //abweichende Betreffs werden im Kopf nicht übernommen
                            if (!SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderRefPosTextKeepDifferent", false))
                            {
                                // Unless OrderRefPosTextKeepDifferent is set, a source whose
                                // non-empty reference text differs from the header clears the
                                // header text. Once it is cleared, any later non-empty text also
                                // differs, so it stays cleared.
                                sValue = cOrder2.oMember.get_sProp("ReferenceText", "");
                                if (!string.IsNullOrEmpty(sValue) && (sValue != cOrder.oMember.get_sProp("ReferenceText", "")))
                                {
                                    cOrder.oMember.set_Prop("ReferenceText", "");
                                }
                            }

                            //Lieferanschrift in den Positionstext übernehmen
                            if (bAddDeliveryAddresses)
                            {
                                // The source's delivery address is compared with the new
                                // document's Name1 and Street, not with the source's own customer,
                                // and only differing addresses are added.
                                bool bOtherAddress = !string.IsNullOrEmpty(cOrder2.oMember.get_sProp("SAName1", "")) &&
                                    cOrder2.oMember.get_sProp("SAName1", "") != cOrder.oMember.get_sProp("Name1", "");
                                if (!bOtherAddress)
                                    bOtherAddress = !string.IsNullOrEmpty(cOrder2.oMember.get_sProp("SAStreet", "")) &&
                                        cOrder2.oMember.get_sProp("SAStreet", "") != cOrder.oMember.get_sProp("Street", "");

                                if (bOtherAddress)
                                {
                                    if (!string.IsNullOrEmpty(sLongText)) sLongText += "<br>";
                                    sLongText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferanschrift:",
                                        cOrder.oMember.get_sProp("Language", "")) + "<br>";
                                    sLongText += cOrder2.oMember.get_sProp("SAName1", "") + "<br>";
                                    sLongText += cOrder2.oMember.get_sProp("SAName2", "") + "<br>";
                                    sLongText += cOrder2.oMember.get_sProp("SAStreet", "") + "<br>";
                                    sLongText += cOrder2.oMember.get_sProp("SAPostalCode", "") + " " + cOrder2.oMember.get_sProp("SACity", "");
                                }
                            }

                            // Lets handlers replace this source's long text, with Order2 set to
                            // the source, before it is written to the heading.
                            oEventParams = new DynamicObject();
                            oEventParams.set_Prop("Order", cOrder);
                            oEventParams.set_Prop("Order2", cOrder2);
                            oEventParams.set_Prop("RefTextLong", sLongText);
                            oEventParams.set_Prop("SrcOrderID", sSources[i]);
                            if (SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CreateSalesOrder", "Sales_RefOrderTextLong", "", oEventParams) == true)
                                sLongText = oEventParams.get_sProp("RefTextLong", "");

                            if (!string.IsNullOrEmpty(sLongText))
                                oSalesOrderPos.oMember.set_Prop("PosText", sLongText);
                            oSalesOrderPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[i]));

                            // Only bNoRefPos applies to further sources; bNoFirstRefPos affects
                            // just the first heading.
                            if (bNoRefPos) oSalesOrderPos.oMember.set_Prop("PosDeleted", true);

                            //Referenztext-Positionen der Quellbelege löschen
                            if (bRemoveOldRefPos)
                            {
                                // Removes older reference positions inside this source, except at
                                // index 0, which may be the reused heading.
                                int lIndex = 0;
                                foreach (SalesOrderPos oPos in cOrder2.Positions)
                                {
                                    if (lIndex > 0 && (oPos.oMember.get_lProp("PositionFlags", 0) & 1) != 0)
                                        oPos.oMember.set_Prop("PosDeleted", true);
                                    lIndex++;
                                }
                            }

                            // Each position gets the prefix i+1 (for i=2, "4" becomes "3.4") and
                            // is appended to cOrder. bIsCalcAutoSumPos again reflects only the
                            // last position moved.
                            foreach (SalesOrderPos t in cOrder2.Positions)
                            {
                                //Positionsnummern
                                t.oMember.set_Prop("PosNumber", (i + 1) + "." + t.oMember.get_sProp("PosNumber", ""));

                                cOrder.Positions.bAdd(t, -1);

                                bIsCalcAutoSumPos = t.oMember.get_lProp("PosType", 0) == 5 && t.oMember.get_lProp("DiscountType", 0) == 0;
                            }

                            // Closes this source with its own sum position under the same rule as
                            // for the first source, numbered with the source ordinal.
                            if ((!bIsCalcAutoSumPos && !bNoRefSums) | bIsGroupsMode)
                            {
                                //Summenposition nach dem Quellbeleg
                                SalesOrderPos oSumPos = new SalesOrderPos();
                                oSumPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeSum);

                                sSumText = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_PosSumText", "");
                                oSumPos.oMember.set_Prop("Name1", SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sSumText, cOrder.oMember.get_sProp("Language", "")));
                                oSumPos.oMember.set_Prop("PositionFlags", oSumPos.oMember.get_lProp("PositionFlags", 0) | 2);
                                oSumPos.oMember.set_Prop("tmpSrcOrderID", CoreSysTools.DataTypeFunctions.glCInt(sSources[i]));
                                if (!bHideAutoSumPosNumbers) oSumPos.oMember.set_Prop("PosNumber", i + 1);

                                int lCalcType = SysMain.GeneralProperties.glGetGeneralPropertyCache(oClientInfo, "CreateOrderAutoSumsCalcType", 0);

                                //optische Anzeige des Typs setzen
                                if (!bIsGroupsMode && lCalcType > 0) oSumPos.oMember.set_Prop("DiscountCalcType", lCalcType);
                                cOrder.Positions.bAdd(oSumPos, -1);
                            }
                        }
                    }
                }

                //Auftragsbestätigung aus Angebot: immer vollständig kopieren
                if (oOrderType.lStateInput == 0 && oOrderType.lStateOutput == 1) bFullCopy = true;

                // The FilterPositions before-event may switch FullCopy; its return value is
                // ignored. The flag is read back with default false, so a handler that removes the
                // property turns filtering on.
                oEventParams = new DynamicObject();
                oEventParams.set_Prop("Order", cOrder);
                oEventParams.set_Prop("OrderType", oOrderType);
                oEventParams.set_Prop("SrcOrders", sSourceOrders);
                oEventParams.set_Prop("FullCopy", bFullCopy);
                SysMain.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CreateSalesOrder", "FilterPositions", "", oEventParams);
                bFullCopy = oEventParams.get_bProp("FullCopy", false);

                //Positionen auf offene Mengen filtern
                if (!bFullCopy)
                {
                    // bNoFilterInvoices keeps invoice positions with zero quantity;
                    // bNegativeOrders lets negative base quantities through for output states 2
                    // and 6.
                    bool bNoFilterInvoices = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderTransformNoFilterInvoices", false);
                    bool bNegativeOrders = SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderTransformNegativeOrders", false);

                    // A negative StateInput does no filtering at all: every position is kept and
                    // only its ReferencePosID is set to 0.
                    if (oOrderType.lStateInput < 0)
                    {
                        for (i = cOrder.Positions.lCount() - 1; i >= 0; i--)
                            cOrder.Positions[i].oMember.set_Prop("ReferencePosID", 0);
                    }
                    else
                    {
                        bool bUsePos, bPrevRemoved, bPrevDiscount;
                        int lLast;

                        //Mengen aus Storno-Belegen vormerken
                        foreach (SalesOrderPos oPos in cOrder.Positions)
                        {
                            // First pass: positions from reversal sources that are not offers,
                            // kept or completed add their base quantity to their main position's
                            // total. For a positive target output and a delivery reversal, the
                            // sign is flipped first, so 3 becomes -3.
                            if (!oPos.oMember.get_bProp("tmpOffer", false) && !oPos.oMember.get_bProp("tmpKeepPos", false) && !oPos.oMember.get_bProp("tmpComplete", false) && oPos.oMember.get_bProp("tmpReverse", false))
                            {
                                if (oOrderType.lStateOutput > 0 && oPos.oMember.get_bProp("tmpReverseDelivery", false))
                                {
                                    oPos.oMember.set_Prop("Quantity", -oPos.oMember.get_cProp("Quantity", 0));
                                    oPos.oMember.set_Prop("BaseQuantity", -oPos.oMember.get_cProp("BaseQuantity", 0));
                                }
                                mSetMainPosQuantity(oColMainPos, oPos.oMember.get_lProp("MainPosID", 0), oPos.oMember.get_cProp("BaseQuantity", 0));
                            }
                        }

                        // Second pass: offers and kept positions pass unchanged, and positions
                        // from completed sources are flagged tmpRemove.
                        foreach (SalesOrderPos oPos in cOrder.Positions)
                        {
                            if (oPos.oMember.get_bProp("tmpOffer", false) || oPos.oMember.get_bProp("tmpKeepPos", false))
                            {
                            }
                            else if (oPos.oMember.get_bProp("tmpComplete", false))
                                oPos.oMember.set_Prop("tmpRemove", -1);
                            else
                            {
                                // Reversal positions and positions with PosType above 2 are kept
                                // as they are; only PosType 1 and 2 from normal sources get their
                                // quantity recalculated.
                                if (oPos.oMember.get_bProp("tmpReverse", false))
                                    continue;
                                if (oPos.oMember.get_lProp("PosType", 0) > 2)
                                    continue;

                                //Statusfelder der Hauptposition ermitteln
                                if (oOrderType.lStateInput == 0)
                                {
                                    // StateInput 0 reads State1 against State2 and Completed1.
                                    lState = 1;
                                    sStateField = "State1";
                                    sStateField2 = "State2";
                                }
                                else if (oOrderType.lStateOutput <= 0)
                                {
                                    // For a non-positive output only one state field is read.
                                    // lState is the bit number of StateInput (StateInput 4 gives
                                    // log2 2 plus 1, so "State3"); the second column is the
                                    // literal 0 and completion uses Completed2.
                                    lState = CoreSysTools.DataTypeFunctions.glCInt(Math.Log(oOrderType.lStateInput) / Math.Log(2) + 1);
                                    sStateField = "State" + lState;
                                    sStateField2 = "0";
                                    lState = 2;
                                }
                                else
                                {
                                    // For a positive output, the second field is chosen by the
                                    // lowest set bit of StateOutput (1, 2, 4 or 8 give State1 to
                                    // State4), otherwise the state after lState.
                                    lState = CoreSysTools.DataTypeFunctions.glCInt(Math.Log(oOrderType.lStateInput) / Math.Log(2) + 1);
                                    sStateField = "State" + lState;
                                    if ((oOrderType.lStateOutput & 1) != 0) sStateField2 = "State1";
                                    else if ((oOrderType.lStateOutput & 2) != 0) sStateField2 = "State2";
                                    else if ((oOrderType.lStateOutput & 4) != 0) sStateField2 = "State3";
                                    else if ((oOrderType.lStateOutput & 8) != 0) sStateField2 = "State4";
                                    else sStateField2 = "State" + (lState + 1);
                                }
                                // Beyond state 2 the literal "0" stands in for the completion
                                // column, so the recordset always has three fields.
                                if (lState > 2) sCompletedField = "0";
                                else sCompletedField = "Completed" + lState;

                                try
                                {
                                    // Reads the main position's state quantities; without a
                                    // matching row the open quantity is 0.
                                    rsMainPos = DataMethods.grsGetDBRecordset(oClientInfo, sStateField + "," + sStateField2 + "," + sCompletedField, "tdSalesOrderMainPos",
                                        "MainPositionID=" + oPos.oMember.get_lProp("MainPosID", 0), "", "", DataEnums.wfEnumDataSources.wfDataSourceData);
                                    if (!rsMainPos.EOF)
                                    {
                                        decimal cMainPosQuantity = 0;
                                        // For type 12, a completed main position still counts as
                                        // open when quantities were already collected for it in
                                        // this call.
                                        if (oOrderType.lOrderType == 12) cMainPosQuantity = mcGetMainPosQuantity(oColMainPos, oPos.oMember.get_lProp("MainPosID", 0));
                                        if (rsMainPos.get_Fields(2).lValue != 0 && oOrderType.lStateOutput > 0 && cMainPosQuantity == 0)
                                            cQuantity = 0;
                                        else
                                        {
                                            // Open = first state field minus second state field,
                                            // minus quantities open in follow-up documents, minus
                                            // amounts collected in this call. For example 10 - 4 -
                                            // 1 - 2 = 3.
                                            cQuantity = rsMainPos.get_Fields(0).cValue;
                                            cQuantity -= rsMainPos.get_Fields(1).cValue;
                                            cQuantity -= gcGetOpenPosQuantity(oClientInfo, 0, oPos.oMember.get_lProp("ReferencePosID", 0));
                                            cQuantity -= mcGetMainPosQuantity(oColMainPos, oPos.oMember.get_lProp("MainPosID", 0));
                                        }
                                    }
                                    else cQuantity = 0;
                                }
                                catch
                                {
                                }

                                // A positive open quantity is capped by the position's own base
                                // quantity: open 8 with BaseQuantity 5 gives 5.
                                if (cQuantity > 0 && cQuantity > oPos.oMember.get_cProp("BaseQuantity", 0)) cQuantity = oPos.oMember.get_cProp("BaseQuantity", 0);

                                //Sammelrechnung: bereits abgerechnete Mengen abziehen
                                if (oOrderType.lOrderType == 12 && !bNoColInvoiceFilter)
                                {
                                    // Subtracts quantities already collectively invoiced on the
                                    // same main position and floors the result at 0.
                                    decimal cCollective = mcGetCollectiveInvoicedQuantity(oClientInfo, cOrder, oPos);
                                    if (cCollective != 0)
                                    {
                                        cQuantity -= cCollective;
                                        if (cQuantity < 0) cQuantity = 0;
                                    }
                                }

                                //Konsignation
                                if (oOrderType.lWarehouseStock == -2)
                                {
                                    // Consignment targets subtract the quantity still out on
                                    // consignment when it is positive. The event may set a
                                    // different "Quantity", which is taken with default 0.
                                    decimal cConsign = mcGetQuantityConsign(oClientInfo, cOrder, oPos);
                                    if (cConsign > 0) cQuantity -= cConsign;
                                    DynamicObject oConsignParams = new DynamicObject();
                                    oConsignParams.set_Prop("Order", cOrder);
                                    oConsignParams.set_Prop("Pos", oPos);
                                    oConsignParams.set_Prop("Quantity", cQuantity);
                                    oConsignParams.set_Prop("QuantityConsign", cConsign);
                                    SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderCreateSalesOrder", "PosFilterQuantityConsign", "", oConsignParams);
                                    cQuantity = oConsignParams.get_cProp("Quantity", 0);
                                }

                                // A position stays when its quantity is positive. For StateOutput
                                // 4 it also stays with any non-zero quantity, or always with
                                // bNoFilterInvoices. Negative base quantities stay for outputs 2
                                // and 6 when bNegativeOrders is set.
                                bUsePos = false;
                                if (cQuantity > 0) bUsePos = true;
                                if (oOrderType.lStateOutput == 4 && (cQuantity != 0 || bNoFilterInvoices)) bUsePos = true;
                                if ((oOrderType.lStateOutput == 2 || oOrderType.lStateOutput == 6) && cQuantity != 0 && bNegativeOrders && oPos.oMember.get_cProp("BaseQuantity", 0) < 0) bUsePos = true;

                                //vorgegebene Mengen aus der Mengenerfassung
                                if (bUsePos && bCheckTempQuantityTable)
                                {
                                    // The per-user quantity table is keyed by the lCustomer
                                    // parameter, the reference position and the current user. A
                                    // missing row or a false UsePosition drops the position;
                                    // otherwise the smaller of SetQuantity (in base units) and the
                                    // open quantity wins.
                                    string sTempWhere = "CustomerID=" + lCustomer + " AND OrderPosID=" + oPos.oMember.get_lProp("ReferencePosID", 0) +
                                        " AND UserName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                                    bUsePos = DataMethods.gbGetDBValue(oClientInfo, "UsePosition", "tsTempOrderQuantityS", sTempWhere, false, DataEnums.wfEnumDataSources.wfDataSourceData);
                                    if (bUsePos)
                                    {
                                        decimal cSetQuantity = DataMethods.gcGetDBValue(oClientInfo, "SetQuantity", "tsTempOrderQuantityS", sTempWhere, 0, DataEnums.wfEnumDataSources.wfDataSourceData);
                                        ProductUnit.gbConvertToBaseUnit(oClientInfo, cSetQuantity, oPos.oMember.get_sProp("Unit", ""), oPos.oMember.get_lProp("ProductID", 0), ref cSetQuantity);
                                        if (cSetQuantity < cQuantity) cQuantity = cSetQuantity;
                                    }
                                }

                                if (bUsePos)
                                {
                                    // When UnitConversion is 0 or 1, Quantity equals the base
                                    // quantity. Otherwise base 6 with factor 3 gives 2. Base 7
                                    // gives 2.3333; if that does not fit QuantityDecimals, the
                                    // position switches to its base unit with Quantity 7 and the
                                    // price divided by 3.
                                    oPos.oMember.set_Prop("BaseQuantity", cQuantity);
                                    cQuantity1 = oPos.oMember.get_cProp("UnitConversion", 0);
                                    if (cQuantity1 == 0 || cQuantity1 == 1)
                                        oPos.oMember.set_Prop("Quantity", cQuantity);
                                    else
                                    {
                                        cQuantity2 = cQuantity / cQuantity1;
                                        cQuantity2 = CoreSysTools.DataTypeFunctions.gcRound(cQuantity2, 4);
                                        if (Convert.ToDecimal(CoreSysTools.DataTypeFunctions.gcRound(cQuantity2, oPos.oMember.get_lProp("QuantityDecimals", 0), CoreSysTools.DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal)) != cQuantity2)
                                        {
                                            //Menge nicht in der Einheit darstellbar -> Basiseinheit
                                            oPos.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
                                            oPos.oMember.set_Prop("UnitConversion", 1);
                                            oPos.oMember.set_Prop("Quantity", cQuantity);
                                            oPos.oMember.set_Prop("Price", oPos.oMember.get_cProp("Price", 0) / cQuantity1);
                                        }
                                        else oPos.oMember.set_Prop("Quantity", cQuantity2);
                                    }
                                    // The quantity taken is added to the main position's total, so
                                    // a later position on the same main position sees that much
                                    // less open.
                                    mSetMainPosQuantity(oColMainPos, oPos.oMember.get_lProp("MainPosID", 0), cQuantity);
                                }
                                else oPos.oMember.set_Prop("tmpRemove", -1);
                            }
                        }

                        //Sammelrechnung: Quellbelege ohne Positionen entfernen
                        if (oOrderType.lOrderType == 12 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesColInvoicesNoEmptyOrders", false))
                        {
                            // Collective invoices: each non-item position (PosType above 2) is
                            // flagged tmpRemove when no kept position of type 1 or 2 shares its
                            // tmpSrcOrderID. This compares every pair of positions.
                            int lCount = cOrder.Positions.lCount();
                            bool bRemoved = false;
                            for (i = 0; i <= lCount - 1; i++)
                            {
                                oSalesOrderPos = cOrder.Positions[i];
                                if (oSalesOrderPos.oMember.get_lProp("PosType", 0) > 2)
                                {
                                    bool bFound = false;
                                    for (int j = 0; j <= lCount - 1; j++)
                                    {
                                        SalesOrderPos oOther = cOrder.Positions[j];
                                        if (!oOther.oMember.get_bProp("tmpRemove", false) && oOther.oMember.get_lProp("PosType", 0) <= 2)
                                        {
                                            if (oSalesOrderPos.oMember.get_lProp("tmpSrcOrderID", 0) == oOther.oMember.get_lProp("tmpSrcOrderID", 0))
                                            {
                                                bFound = true;
                                                break;
                                            }
                                        }
                                    }
                                    if (!bFound)
                                    {
                                        oSalesOrderPos.oMember.set_Prop("tmpRemove", -1);
                                        bRemoved = true;
                                    }
                                }
                            }

                            //Positionsnummern neu vergeben
                            if (bRemoved)
                            {
                                // Renumbers kept positions: a counter rises with each new
                                // tmpSrcOrderID and replaces the part before the first dot. If the
                                // second of three sources was emptied, "3.1" becomes "2.1";
                                // numbers without a dot stay as they are.
                                int lLastSrcOrderID = -1;
                                i = 0;
                                foreach (SalesOrderPos oPos in cOrder.Positions)
                                {
                                    if (!oPos.oMember.get_bProp("tmpRemove", false))
                                    {
                                        if (oPos.oMember.get_lProp("tmpSrcOrderID", 0) != lLastSrcOrderID)
                                        {
                                            lLastSrcOrderID = oPos.oMember.get_lProp("tmpSrcOrderID", 0);
                                            i++;
                                        }
                                        string sPosNumber = oPos.oMember.get_sProp("PosNumber", "");
                                        int lDot = CoreSysTools.StringFunctions.InStr(-1, sPosNumber, ".", true);
                                        if (lDot > 0)
                                        {
                                            sPosNumber = i + CoreSysTools.StringFunctions.Mid(sPosNumber, lDot);
                                            sPosNumber = CoreSysTools.StringFunctions.Left(sPosNumber, 20);
                                            oPos.oMember.set_Prop("PosNumber", sPosNumber);
                                        }
                                    }
                                }
                            }
                        }

                        //überflüssige Rabatt- und Summenpositionen entfernen
                        bPrevRemoved = false;
                        // Drops orphaned discount and sum rows: a PosType 5 row directly after a
                        // removed row goes if its DiscountCalcType is 2. It also goes if the last
                        // kept row was PosType 5 and its own calc type is not 1. A removed row
                        // counts as the previous row, so chains of such rows fall together.
                        bPrevDiscount = false;
                        lLast = cOrder.Positions.lCount() - 1;
                        for (i = 0; i <= lLast; i++)
                        {
                            SalesOrderPos oPos = cOrder.Positions[i];
                            if (bPrevRemoved && oPos.oMember.get_lProp("PosType", 0) == 5 && oPos.oMember.get_lProp("DiscountCalcType", 0) == 2)
                            {
                                oPos.oMember.set_Prop("tmpRemove", -1);
                            }
                            if (bPrevRemoved && bPrevDiscount && oPos.oMember.get_lProp("PosType", 0) == 5 && oPos.oMember.get_lProp("DiscountCalcType", 0) != 1)
                            {
                                oPos.oMember.set_Prop("tmpRemove", -1);
                            }
                            bPrevRemoved = oPos.oMember.get_bProp("tmpRemove", false);
                            if (!bPrevRemoved)
                            {
                                bPrevDiscount = oPos.oMember.get_lProp("PosType", 0) == 5;
                            }
                        }

                        // Removal runs from the end, so earlier indexes stay valid while positions
                        // are taken out.
                        for (i = cOrder.Positions.lCount() - 1; i >= 0; i--)
                        {
                            SalesOrderPos oPos = cOrder.Positions[i];
                            if (oPos.oMember.get_lProp("tmpRemove", 0) == -1) cOrder.Positions.bRemove(i);
                        }
                    }
                    // Recomputes variant open quantities only when filtering took place; a full
                    // copy keeps the source's variants as they were.
                    SalesOrderPosVarTools.gbSetVariantOpenQuantityAll(oClientInfo, cOrder, oOrderType);
                }

                // PosIndex is renumbered from 0 after all insertions and removals.
                int lLastIndex = cOrder.Positions.lCount() - 1;
                for (i = 0; i <= lLastIndex; i++) cOrder.Positions[i].oMember.set_Prop("PosIndex", i);

                if (cOrder.oMember.get_lProp("DivisionNr", 0) == 0) cOrder.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);

                // Valuation prices are refreshed for every position and its combinations when the
                // type requests it.
                if (oOrderType.bValuationPriceRefresh)
                {
                    foreach (SalesOrderPos oPos in cOrder.Positions)
                    {
                        SalesOrderPosMethods.gbRefreshProductValuationPrice(oClientInfo, cOrder, oPos);
                        foreach (SalesOrderPosComb oComb in oPos.Combinations)
                        {
                            SalesOrderPosMethods.gbRefreshProductValuationPriceComb(oClientInfo, cOrder, oPos, oComb);
                        }
                    }
                }

                if (oOrderType.bCurrRateRefresh)
                {
                    // The currency rate is refreshed only when gbRateNeeded says the currency
                    // needs one for the booking period.
                    if (SysMain.Currencies.gbRateNeeded(oClientInfo, cOrder.oMember.get_sProp("CurrUnit", ""), cOrder.oMember.get_lProp("BookingPeriod", 0)))
                        cOrder.oMember.set_Prop("CurrRate", SysMain.Currencies.gdCurrRate(oClientInfo, cOrder.oMember.get_dtProp("BookingDate", default(DateTime)), cOrder.oMember.get_sProp("CurrUnit", ""), true));
                }

                if (CoreSysTools.BasicFunctions.UBound(sSources) > 0)
                {
                    // With several sources, DiscountCalcType 1 is changed to the
                    // reference-position calculation type.
                    foreach (SalesOrderPos oPos in cOrder.Positions)
                    {
                        if (oPos.oMember.get_lProp("DiscountCalcType", 0) == 1) oPos.oMember.set_Prop("DiscountCalcType", PublicEnums.wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypeRefPos);
                    }
                }

                bool bTmpBool = false;

                // Delivery dates are checked when the absolute StateOutput has bit 1 or 2 set, so
                // -2 and 3 qualify but 4 does not.
                if ((CoreSysTools.DataTypeFunctions.glCInt(System.Math.Abs(oOrderType.lStateOutput)) & 2) != 0)
                {
                    bTmpBool = true;
                }
                else if ((CoreSysTools.DataTypeFunctions.glCInt(System.Math.Abs(oOrderType.lStateOutput)) & 1) != 0)
                {
                    bTmpBool = true;
                }

                if (bTmpBool)
                {
                    //ggf. Liefertermine korrigieren
                    i = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesCheckDeliveryDates");
                    // -1 = frühestens Buchungsdatum, 2 = auf Buchungsdatum setzen


                    if (i == -1)
                    {
                        // Mode -1 raises every earlier delivery date, including an unset default
                        // date, to the booking date. Mode 2 further down sets all of them to the
                        // booking date exactly.
                        DateTime booking_date = cOrder.oMember.get_dtProp("BookingDate", default(DateTime));
                        foreach (SalesOrderPos anyPos in cOrder.Positions)
                        {
                            if (anyPos.oMember.get_dtProp("DeliveryDate", default(DateTime)) < booking_date)
                                SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, cOrder, anyPos, booking_date);
                        }
                        if (cOrder.oMember.get_dtProp("DeliveryDate", default(DateTime)) < booking_date)
                            cOrder.oMember.set_Prop("DeliveryDate", booking_date);

                    }
                    else if (i == 2)
                    {
                        DateTime booking_date = cOrder.oMember.get_dtProp("BookingDate", default(DateTime));
                        foreach (SalesOrderPos anyPos in cOrder.Positions)
                        {
                            if (anyPos.oMember.get_dtProp("DeliveryDate", default(DateTime)) != booking_date)
                                SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, cOrder, anyPos, booking_date);
                        }
                        if (cOrder.oMember.get_dtProp("DeliveryDate", default(DateTime)) != booking_date)
                            cOrder.oMember.set_Prop("DeliveryDate", booking_date);
                    }
                }

                //Bei Auftragsbestätigungen den Liefertermin um die Beschaffungszeit des Artikels bzw.
                //den berechneten Positionstermin erhöhen
                if (oOrderType.lStateOutput == 1)
                {
                    // Confirmations only: mode -1 uses the booking date plus the product's
                    // ProcurementTime days, and mode 2 uses the computed position date. Other
                    // non-zero modes start from DateTime.MinValue.
                    i = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesAddProcurementTime");
                    if (i != 0)
                    {
                        System.DateTime dtN = default(System.DateTime);

                        foreach (SalesOrderPos anyPos1 in cOrder.Positions)
                        {
                            // Reset per position so one position's date cannot leak into the next
                            // when the mode matches no case.
                            dtN = System.DateTime.MinValue;

                            //Positionstermin setzen
                            switch (i)
                            {
                                case -1:
                                    int DT = DataMethods.glGetDBValue(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=" + anyPos1.oMember.get_lProp("ProductID", 0), 0, DataEnums.wfEnumDataSources.wfDataSourceData);
                                    dtN = oClientInfo.oClientProperties.dtBookingDate.AddDays(DT);
                                    break;
                                case 2:
                                    dtN = SalesOrderPosMethods.mdtGetCalcProductPosDeliveryDate(oClientInfo, cOrder, anyPos1);
                                    break;
                            }

                            //Versandzeit berücksichtigen
                            dtN = dtN.AddDays(SalesOrderPosTools.glGetShipmentTimeSales(oClientInfo, cOrder.oMember.get_sProp("ShipmentCondition", "")));

                            //Der errechnete Termin darf nicht vor Auftrags-, Liefer- oder Positionstermin liegen
                            if (dtN < cOrder.oMember.get_dtProp("OrderDate", default(DateTime))) dtN = cOrder.oMember.get_dtProp("OrderDate", default(DateTime));
                            // The result is never earlier than the order date, the header delivery
                            // date or the position's current date. Booking date plus 10 days plus
                            // 2 shipping days is used only if it beats all three.
                            if (dtN < cOrder.oMember.get_dtProp("DeliveryDate", default(DateTime))) dtN = cOrder.oMember.get_dtProp("DeliveryDate", default(DateTime));
                            if (dtN < anyPos1.oMember.get_dtProp("DeliveryDate", default(DateTime))) dtN = anyPos1.oMember.get_dtProp("DeliveryDate", default(DateTime));
                            SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, cOrder, anyPos1, dtN);
                        }
                    }
                }

                //Steuern der Positionen neu ermitteln (optional)
                if (SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderTransformRefreshTaxes", false))
                {
                    // With OrderTransformRefreshTaxes set, each position's tax is recalculated for
                    // the new document.
                    foreach (SalesOrderPos anyPos2 in cOrder.Positions)
                    {
                        SalesOrderPosMethods.gbRefreshPosTax(oClientInfo, cOrder, anyPos2);
                    }
                }

                // ShowDeliveryWeek is switched off except for offers, confirmations (StateOutput
                // 1) or when SalesNoDeliveryWeekSwitch is set.
                if (oOrderType.bIsOffer == false && oOrderType.lStateOutput != 1 && SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesNoDeliveryWeekSwitch", false) == false)
                {
                    cOrder.oMember.set_Prop("ShowDeliveryWeek", false);
                }
                //Vorgangsstatus wieder auf Standard einstellen
                cOrder.oMember.set_Prop("ManualOrderState", DataMethods.glGetDBValue(oClientInfo, "StateID", "tdSalesOrderStates", "DefaultState<>0", 0, DataEnums.wfEnumDataSources.wfDataSourceData));

                //Standardstatus der Belegart
                if (oOrderType.lDefaultState != 0) cOrder.oMember.set_Prop("ManualOrderState", oOrderType.lDefaultState);

                //Kundeneigenen Status nehmen
                i = SalesOrderType.glCustomerOrderState(oClientInfo, cOrder.oMember.get_lProp("CustomerID", 0), cOrder.oMember.get_lProp("OrderType", 0));
                // ManualOrderState is set in order of priority: the global default state, then the
                // type's default when it is non-zero, then a customer-specific state when it is
                // non-zero, which wins last.
                if (i != 0) cOrder.oMember.set_Prop("ManualOrderState", i);

                //Ansprechpartner setzen
                if (bPreserveContact == false) SalesOrderMethods.gbSetContact(oClientInfo, cOrder, -1, true);

                // With Sales_ClearInvoiceContact, types whose absolute StateOutput has bit 4 set
                // get contact 0 after the contact has been set; bPreserveContact only skips the
                // earlier call.
                if (SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ClearInvoiceContact", false))
                {
                    if ((CoreSysTools.DataTypeFunctions.glCInt(System.Math.Abs(oOrderType.lStateOutput)) & 4) != 0) SalesOrderMethods.gbSetContact(oClientInfo, cOrder, 0, true);
                }

                //Mengenfaktor je Quellbelegart
                if (DataMethods.gbDBExists(oClientInfo, "TypeOut", "tdSalesOrderTypeTypes", "TypeOut=" + lOrderType, DataEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // When tdSalesOrderTypeTypes has rows for the target, each position's quantity
                    // is multiplied by the QuantityMult of its source type. A position with
                    // Quantity 5 and multiplier -1 gets -5.
                    int lLastSrcType = -1;
                    int lMult = 1;
                    bool bHasMult = false;
                    foreach (SalesOrderPos anyPos in cOrder.Positions)
                    {
                        // The lookup repeats only when the source type changes. Positions without
                        // tmpSrcOrderType count as type 0, so headings and sums between sources
                        // trigger a fresh lookup.
                        if (lLastSrcType != anyPos.oMember.get_lProp("tmpSrcOrderType", 0))
                        {
                            lLastSrcType = anyPos.oMember.get_lProp("tmpSrcOrderType", 0);
                            bHasMult = DataMethods.gbDBExists(oClientInfo, "TypeOut", "tdSalesOrderTypeTypes", "TypeOut=" + lOrderType + " AND TypeIn=" + lLastSrcType, DataEnums.wfEnumDataSources.wfDataSourceData);

                            if (bHasMult) lMult = DataMethods.glGetDBValue(oClientInfo, "QuantityMult", "tdSalesOrderTypeTypes", "TypeOut=" + lOrderType + " AND TypeIn=" + lLastSrcType, 0, DataEnums.wfEnumDataSources.wfDataSourceData);
                        }
                        if (bHasMult) anyPos.oMember.set_Prop("Quantity", anyPos.oMember.get_cProp("Quantity", 0) * lMult);
                    }

                }

                //Anzahlungs-/Vorkasserechnung
                if (oOrderType.lFincancials == -3)
                {
                    // Down-payment types turn the positions into text and add one payment position
                    // per tax rate; a missing payment product aborts with null.
                    if (!mbAddPrePaymentPos(oClientInfo, cOrder)) return null;
                }
                //Schlussrechnung
                if (oOrderType.lFincancials == -4)
                {
                    // Final invoices: quantities from collected delivery and invoice positions are
                    // signed first, then earlier down payments are deducted unless a handler sets
                    // SkipDefault.
                    mbHandleFinalInvoicePosQuantities(oClientInfo, cOrder, bPartlyAssign);

                    var oEventParams2 = new DynamicObject();
                    oEventParams2.set_Prop("Order", cOrder);
                    SysMain.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderCreate", "AddFinalPrePaymentPos", "", oEventParams2);
                    if (oEventParams2.get_bProp("SkipDefault", false) == false)
                    {
                        if (!mbAddFinalPrePaymentPos(oClientInfo, cOrder)) return null;
                    }

                    // OrderCompleted is set to -1 on the final invoice itself.
                    cOrder.oMember.set_Prop("OrderCompleted", -1);
                }

                if (oOrderType.lStateOutput == 2 || oOrderType.lStateOutput == 6)
                {
                    // Output states 2 and 6 pull assigned serial numbers and batch variants from
                    // the stock reservation.
                    if (!mbHandleReservationAssign(oClientInfo, cOrder)) return null;
                }

                // Recalculated once after all position changes, so sums and taxes match the final
                // positions.
                SalesOrderMethods.gbRecalcOrder(oClientInfo, cOrder);

                // The source IDs are kept as a comma list in tmpOrderDocumentsSource when
                // OrderTransferKeepDocuments is set.
                if (SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderTransferKeepDocuments", false))
                    cOrder.oMember.set_Prop("tmpOrderDocumentsSource", CoreSysTools.StringFunctions.Replace(sSourceOrders, ";", ",", true));

                //Auftrag fertig
                oEventParams = new DynamicObject();
                // Last chance for handlers to inspect the finished order; returning false discards
                // it with null.
                oEventParams.set_Prop("OrderType", lOrderType);
                oEventParams.set_Prop("SourceOrders", sSourceOrders);
                oEventParams.set_Prop("Customer", lCustomer);
                oEventParams.set_Prop("FullCopy", bFullCopy);
                oEventParams.set_Prop("InvoiceTo", bInvoiceTo);
                oEventParams.set_Prop("Order", cOrder);
                if (SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "CreateSalesOrder", "", oEventParams) == false)
                {
                    return null;
                }

                //Schlussrechnung: Ausgangsauftrag abschließen
                if (oOrderType.lFincancials == -4 && lPrevOrderID != 0)
                {
                    // The common order is marked completed only after the after-event has accepted
                    // the final invoice.
                    SalesOrderTools.gbSetOrderCompleted(oClientInfo, lPrevOrderID);
                }
                return cOrder;

            }
        }




        /// <summary>
        /// Shortcut without the output-state check on follow-up types.
        /// </summary>
        public static string gsGetSalesOrderOpenPos(ClientInfo oClientInfo, int lOrderID)
        {
            return gsGetSalesOrderOpenPos(oClientInfo, lOrderID, false);
        }

        /// <summary>
        /// Returns the OrderPosIDs of lOrderID that are still open, joined by ";", or "" when the
        /// order's type has no follow-up types. A position is open when its base quantity exceeds
        /// the follow-up quantity minus corrections, or when nothing has followed it yet and its
        /// base is not 0. For example, base 10 with follow-ups 6 and corrections 2 gives 10 &gt; 4,
        /// so it is open.
        /// </summary>
        public static string gsGetSalesOrderOpenPos(ClientInfo oClientInfo, int lOrderID, bool bCheckOutputState)
        {

            string sOrderList;
            Recordset rsData;
            string sQuery;
            string sNegQuery;
            string gsGetSalesOrderOpenPos = "";


            //Folgebelegarten
            sOrderList = gsGetOrderTargetTypes(oClientInfo, lOrderID, bCheckOutputState);
            // A list containing a comma uses IN; a single value uses "="; an empty list ends the
            // call.
            if (CoreSysTools.StringFunctions.InStr(1, sOrderList, ",", true) != 0)
                sQuery = " ROrder.OrderType IN (" + sOrderList + ")";
            else
            {
                if (string.IsNullOrEmpty(sOrderList)) return "";
                sQuery = " ROrder.OrderType =" + CoreSysTools.DataTypeFunctions.glCInt(sOrderList);
            }

            //Belegarten mit negativem Status (Korrekturen)
            sOrderList = gsGetOrderTypesNeg(oClientInfo);
            // Correction types are those with a negative StateOutput. With none, the join
            // condition becomes always true, so the follow-ups of follow-ups of any type are
            // subtracted.
            if (CoreSysTools.StringFunctions.InStr(1, sOrderList, ",", true) != 0)
                sNegQuery = " SROrder.OrderType IN (" + sOrderList + ")";
            else if (string.IsNullOrEmpty(sOrderList))
                sNegQuery = "1=1";
            else
                sNegQuery = " SROrder.OrderType =" + CoreSysTools.DataTypeFunctions.glCInt(sOrderList);

            // Follow-up positions link through ReferencePosID to LPos, and correction positions
            // link to those follow-ups. Grouping by position lets HAVING compare the sums with
            // each position's own base quantity.
            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "LPos.OrderPosID",
                "tdSalesOrderPos as LPos " +
                " left join (tdSalesOrderPos as RPos " +
                "  inner join tdSalesOrders as ROrder ON RPos.OrderID = ROrder.OrderID AND " + sQuery +
                " ) ON RPos.ReferencePosID=LPos.OrderPosID " +
                "  left join (tdSalesOrderPos as SRPos " +
                "  inner join tdSalesOrders as SROrder ON SRPos.OrderID = SROrder.OrderID AND " + sNegQuery +
                " ) ON SRPos.ReferencePosID=RPos.OrderPosID ", "LPos.OrderID=" + lOrderID,
                "LPos.OrderPosID, LPos.BaseQuantity   HAVING " +
                " (LPos.BaseQuantity > SUM(ISNULL(RPos.BaseQuantity,0))-SUM(ISNULL(SRPos.BaseQuantity,0))) OR (SUM(ISNULL(RPos.BaseQuantity,0)) =0 AND LPos.BaseQuantity<>0)",
                "", DataEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsData.EOF)
            {
                if (!string.IsNullOrEmpty(gsGetSalesOrderOpenPos)) gsGetSalesOrderOpenPos += ";";
                gsGetSalesOrderOpenPos += rsData.get_Fields("OrderPosID").lValue;

                rsData.MoveNext();
            }

            return gsGetSalesOrderOpenPos;



        }

        /// <summary>
        /// Sums BaseQuantity minus MainPosQuantity over follow-up positions that reference lPosID
        /// and lie in the follow-up types; a follow-up with base 5 and main-position quantity 3
        /// adds 2. lOrderID 0 is resolved from the position, and no follow-up types yields 0.
        /// </summary>
        public static decimal gcGetOpenPosQuantity(ClientInfo oClientInfo, int lOrderID, int lPosID)
        {
            if (lOrderID == 0) lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lPosID, 0, DataEnums.wfEnumDataSources.wfDataSourceData);

            //Nur die Unterbelege der Folgebelegarten berücksichtigen
            string sOrderList = gsGetOrderTargetTypes(oClientInfo, lOrderID);
            string sQuery;
            if (CoreSysTools.StringFunctions.InStr(1, sOrderList, ",", true) != 0)
                sQuery = " ROrder.OrderType IN (" + sOrderList + ")";
            else
            {
                if (string.IsNullOrEmpty(sOrderList)) return 0;
                sQuery = " ROrder.OrderType =" + CoreSysTools.DataTypeFunctions.glCInt(sOrderList);
            }


            //Abzüglich der bereits erreichten Menge
            decimal gcGetOpenPosQuantity =
                DataMethods.gcGetDBValue(oClientInfo, "SUM(RPos.BaseQuantity - RPos.MainPosQuantity)",
                "tdSalesOrderPos as RPos " +
                "      INNER JOIN tdSalesOrders as ROrder ON RPos.OrderID = ROrder.OrderID",
                                         "RPos.ReferencePosID=" + lPosID + " AND " + sQuery, 0,
                                         DataEnums.wfEnumDataSources.wfDataSourceData);

            return gcGetOpenPosQuantity;
        }

        /// <summary>
        /// Shortcut that does not require StateOutput&lt;&gt;0 for the follow-up types.
        /// </summary>
        public static string gsGetOrderTargetTypes(ClientInfo oClientInfo, int lOrderID)
        {
            //Rückgabewert: Liste von ggf. in Frage kommenden Belegarten

            return gsGetOrderTargetTypes(oClientInfo, lOrderID, false);
        }

        /// <summary>
        /// Returns, as a comma list, the types whose StateInput equals the highest set bit of the
        /// source type's StateOutput. For 6, halving gives 3 then 1 while the bit doubles to 2 then
        /// 4, so StateInput=4 is searched. A StateOutput of 0 or below searches StateInput=0; an
        /// unknown type gives "".
        /// </summary>
        public static string gsGetOrderTargetTypes(ClientInfo oClientInfo, int lOrderID, bool bCheckOutputState)
        {

            //Rückgabewert: Liste von ggf. in Frage kommenden Belegarten
            int lngOrderType;
            SalesOrderType oOrderType;

            int lngCopyState;

            int lngNextStates = 0;

            string gsGetOrderTargetTypes = "";

            //Ermittlung der folgenden Belege:

            oOrderType = new SalesOrderType();
            lngOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID,
                0, DataEnums.wfEnumDataSources.wfDataSourceData);

            if (oOrderType.gbInit(oClientInfo, lngOrderType) == false)
            {
                return "";
            }

            lngCopyState = oOrderType.lStateOutput;

            if (lngCopyState > 0)
            {
                //Höchstes gesetztes Bit ermitteln:
                lngNextStates = 1;
                while (lngCopyState > 1)
                {
                    lngCopyState = lngCopyState / 2;
                    lngNextStates *= 2;
                }
            }

            Recordset rsData;
            string sWher = "StateInput=" + lngNextStates;
            // With bCheckOutputState, types that have no output state are left out.
            if (bCheckOutputState) sWher = sWher.gsClauseAnd("StateOutput<>0");


            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "OrderType", "tdSalesOrderTypes",
                sWher, "", "", DataEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsData.EOF)
            {
                if (!string.IsNullOrEmpty(gsGetOrderTargetTypes)) gsGetOrderTargetTypes += ",";
                gsGetOrderTargetTypes += rsData.get_Fields("OrderType").lValue;
                rsData.MoveNext();
            }

            return gsGetOrderTargetTypes;
        }

        /// <summary>
        /// Lists as possible sources every offer type plus every type whose StateOutput lies
        /// between StateInput and twice StateInput, excluding the upper bound. StateInput 4 matches
        /// outputs 4 to 7; an unknown type gives "".
        /// </summary>
        public static string gsGetOrderSourceTypes(ClientInfo oClientInfo, int lOrderType)
        {
            //Rückgabewert: Liste von ggf. in Frage kommenden Belegarten
            SalesOrderType oOrderType;

            string gsGetOrderSourceTypes = "";

            oOrderType = new SalesOrderType();
            if (oOrderType.gbInit(oClientInfo, lOrderType) == false)
            {
                return "";
            }

            Recordset rsData;
            string sWher = "IsOffer=-1 OR (StateOutput>=" + oOrderType.lStateInput + " AND StateOutput<" + (oOrderType.lStateInput * 2) + ")";

            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "OrderType", "tdSalesOrderTypes",
                sWher, "", "", DataEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsData.EOF)
            {
                if (!string.IsNullOrEmpty(gsGetOrderSourceTypes)) gsGetOrderSourceTypes += ",";
                gsGetOrderSourceTypes += rsData.get_Fields("OrderType").lValue;
                rsData.MoveNext();
            }

            return gsGetOrderSourceTypes;
        }



        /// <summary>
        /// Returns all types with a negative StateOutput, which the open-position query treats as
        /// corrections.
        /// </summary>
        public static string gsGetOrderTypesNeg(ClientInfo oClientInfo)
        {
            //gibt alle Belegtypen, bei denen StateOutput<0 ist

            string sWher = "StateOutput<0";

            Recordset rsData = DataMethods.grsGetDBRecordset(oClientInfo, "OrderType", "tdSalesOrderTypes", sWher, "",
                "", DataEnums.wfEnumDataSources.wfDataSourceData);

            string gsGetOrderTypesNeg = "";
            while (!rsData.EOF)
            {
                if (!string.IsNullOrEmpty(gsGetOrderTypesNeg)) gsGetOrderTypesNeg += ",";
                gsGetOrderTypesNeg += rsData.get_Fields("OrderType").lValue;

                rsData.MoveNext();
            }

            return gsGetOrderTypesNeg;
        }



        /// <summary>
        /// Draws the next number from the type's number range through a stored procedure and
        /// composes the order number. The fixed scheme is initials, division, year and zero-padded
        /// number joined by the delimiter, while a template fills $1 number, $2 year, $3 division
        /// and $4 division initials. Before-events can replace the inputs or the whole number, and
        /// an after-event can still change the result. It returns "" when the type or range is
        /// missing.
        /// </summary>
        public static string gsGetOrderNumber(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {

            SalesOrderType oOrderType;
            Recordset rsData;
            int lOrderNumber;
            clsStoredProc oSP;

            string sDigitFormat;
            int lYear;
            int lDivision = 0;
            int lStartNumber;

            string sScheme = "";
            string sDelimitChar = "";

            oOrderType = new SalesOrderType();
            if (oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0)) == false)
            {
                return "";
            }

            //Nummernkreis
            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOrderNumberRanges",
                "NumberRange=" + DataTools.gsStr2Sql(oOrderType.sNumberRange), "", "", DataEnums.wfEnumDataSources.wfDataSourceData);

            if (rsData.EOF) return "";

            //einschließlich Niederlassung?
            if (rsData.get_Fields("IncludeDivision").bValue)
                lDivision = oSalesOrder.oMember.get_lProp("DivisionNr", 0);

            if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("DelimiterChar").Value))
                sDelimitChar = rsData.get_Fields("DelimiterChar").sValue;


            lYear = oSalesOrder.oMember.get_lProp("BookingPeriod", 0) / 1000; //JJJJMMM -> JJJJ
            lStartNumber = rsData.get_Item("StartNumber").lValue;
            // A start number below 1 is raised to 1 before it is passed on.
            if (lStartNumber < 1) lStartNumber = 1;
            string sFreeNumberScheme = rsData.get_Item("OrderNumberTemplate").sValue;

            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("NumberRange", oOrderType.sNumberRange);
            oEventParams.set_Prop("FiscalYear", lYear);
            oEventParams.set_Prop("Division", lDivision);
            oEventParams.set_Prop("StartNumber", lStartNumber);
            oEventParams.set_Prop("SalesOrder", oSalesOrder);
            oEventParams.set_Prop("OrderNumberTemplate", sFreeNumberScheme);
            // A handler may supply "NewNumber" and skip numbering completely, or change the range,
            // year, division, start number or template.
            SysMain.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "GetOrderNumberParam", "", oEventParams);
            if (string.IsNullOrEmpty(oEventParams.get_sProp("NewNumber", "")) == false)
            {
                return oEventParams.get_sProp("NewNumber", "");
            }

            //Werte übernehmen (wenn das Event Änderungen vorgenommen hat)
            lDivision = oEventParams.get_lProp("Division", 0);
            oOrderType.sNumberRange = oEventParams.get_sProp("NumberRange", "");
            lYear = oEventParams.get_lProp("FiscalYear", 0);
            lStartNumber = oEventParams.get_lProp("StartNumber", 0);
            sFreeNumberScheme = oEventParams.get_sProp("OrderNumberTemplate", "");


            //Nächste Nummer aus dem Nummernkreis holen
            oSP = StoredProc.goCreateSP(oClientInfo, "spwfGetNextNumberRangeNumber");
            // The fourth parameter, lNumber, is marked as output and read back after execution as
            // the drawn number.
            StoredProc.gbAppendParameterString(oSP, "sNumberRange", oOrderType.sNumberRange);
            StoredProc.gbAppendParameterLong(oSP, "lFiscalYear", lYear);
            StoredProc.gbAppendParameterLong(oSP, "lDivision", lDivision);
            StoredProc.gbAppendParameterLong(oSP, "lNumber", 0, true);
            StoredProc.gbAppendParameterLong(oSP, "lStartNumber", lStartNumber);
            StoredProc.gbExecuteSP(oSP);

            lOrderNumber = DataTypeFunctions.glCInt(StoredProc.gvntGetParameterValue(oSP, "lNumber"));
            StoredProc.gbCloseSP(oSP);

            // Handlers see the drawn number and may still return their own "NewNumber"; only the
            // division and template are read back from this event.
            oEventParams = new DynamicObject();
            oEventParams.set_Prop("NumberRange", oOrderType.sNumberRange);
            oEventParams.set_Prop("FiscalYear", lYear);
            oEventParams.set_Prop("Division", lDivision);
            oEventParams.set_Prop("Number", lOrderNumber);
            oEventParams.set_Prop("SalesOrder", oSalesOrder);
            oEventParams.set_Prop("OrderNumberTemplate", sFreeNumberScheme);
            SysMain.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "GetOrderNumber", "", oEventParams);
            if (string.IsNullOrEmpty(oEventParams.get_sProp("NewNumber", "")) == false)
            {
                return oEventParams.get_sProp("NewNumber", "");
            }
            //Werte zurückübertragen
            lDivision = oEventParams.get_lProp("Division", 0);
            sFreeNumberScheme = oEventParams.get_sProp("OrderNumberTemplate", "");

            //Belegnummer zusammenstellen
            if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("NumberInitials").Value))
                sScheme = rsData.get_Fields("NumberInitials").sValue + sDelimitChar;

            // The fixed scheme adds a division part only for non-zero divisions. DigitsDivision -1
            // adds nothing, 0 adds it unpadded, and n pads it, so division 7 with 3 digits gives
            // "007".
            if (lDivision != 0 && string.IsNullOrEmpty(sFreeNumberScheme))
            {
                switch (rsData.get_Item("DigitsDivision").lValue)
                {
                    case -1:
                        break;
                    case 0:
                        sScheme += lDivision + sDelimitChar;
                        break;
                    default:
                        sDigitFormat = new string('0', rsData.get_Item("DigitsDivision").lValue);
                        sScheme += StringFunctions.Format(lDivision, sDigitFormat) + sDelimitChar;
                        break;
                }
            }
            else if (!string.IsNullOrEmpty(sFreeNumberScheme))
            {
                // With a template, $3 is filled from the order's DivisionNr rather than lDivision,
                // and only a positive DigitsDivision pads it.
                switch (rsData.get_Item("DigitsDivision").lValue)
                {
                    case -1:
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", oSalesOrder.oMember.get_lProp("DivisionNr", 0), true);
                        break;
                    case 0:
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", oSalesOrder.oMember.get_lProp("DivisionNr", 0), true);
                        break;
                    default:
                        sDigitFormat = new string('0', rsData.get_Item("DigitsDivision").lValue);
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", StringFunctions.Format(oSalesOrder.oMember.get_lProp("DivisionNr", 0), sDigitFormat), true);
                        break;
                }
            }

            string sTmpYear = "";
            // DigitsYear 1 to 3 keeps that many last digits of the year, with leading zeros. Any
            // other value prints four digits.
            switch (rsData.get_Fields("DigitsYear").lValue)
            {
                case 1:
                    sTmpYear = StringFunctions.Format(lYear % 10, "0");
                    break;
                case 2:
                    sTmpYear = StringFunctions.Format(lYear % 100, "00");
                    break;
                case 3:
                    sTmpYear = StringFunctions.Format(lYear % 1000, "000");
                    break;
                default:
                    sTmpYear = StringFunctions.Format(lYear, "0000");
                    break;
            }
            sScheme += sTmpYear + sDelimitChar;

            //Zahl formatieren.
            sDigitFormat = new string('0', rsData.get_Fields("DigitsNumber").lValue);
            // The number is padded to DigitsNumber: 42 with 5 digits gives "00042". With initials,
            // delimiter "-", division 0 and a two-digit year, the result is initials-year-00042.
            sScheme += StringFunctions.Format(lOrderNumber, sDigitFormat);

            //freies Schema
            if (!string.IsNullOrEmpty(sFreeNumberScheme))
            {
                // $4 is filled with the initials of the order's division from tdDivisions.
                if (StringFunctions.InStr(-1, sFreeNumberScheme, "$4", true) > 0)
                {
                    //$4 = Kürzel der Niederlassung
                    string divInitials = DataMethods.gsGetDBValue(oClientInfo, "DivisionInitials", "tdDivisions",
                                                         "DivisionID=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0), "",
                                                         DataEnums.wfEnumDataSources.wfDataSourceData);
                    sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$4", divInitials, true);
                }

                // A template without $2 continues numbering across years unless
                // OrderNumberNoLastYear is set. If other years of the same range and division
                // already reached 120 and 3 was drawn, 121 is used and the stored counter for this
                // year is set to 121.
                if (StringFunctions.InStr(-1, sFreeNumberScheme, "$2", true) > 0)
                {
                    sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$2", sTmpYear, true);
                }
                else if (!SysMain.GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderNumberNoLastYear"))
                {
                    //ohne Jahr im Schema: Nummerierung über den Jahreswechsel fortsetzen
                    var iLst = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderNumber)",
                                                        "tdOrderNumberRangeNumbers",
                                                        "NumberRange=" + oOrderType.sNumberRange.gs2Sql() +
                                                        " AND FiscalYear<>" + lYear + " AND DivisionNr=" + lDivision, 0,
                                                        DataEnums.wfEnumDataSources.wfDataSourceData);
                    if (iLst >= lOrderNumber)
                    {
                        lOrderNumber = iLst + 1;
                        DataMethods2.glDBUpdate(oClientInfo, "tdOrderNumberRangeNumbers",
                                               "OrderNumber=" + lOrderNumber,
                                               "NumberRange=" + oOrderType.sNumberRange.gs2Sql() +
                                               " AND FiscalYear=" + lYear + " AND DivisionNr=" + lDivision);
                    }
                }

                // A template replaces the fixed scheme entirely, so initials and delimiter appear
                // only if the template contains them.
                sScheme = StringFunctions.Replace(sFreeNumberScheme, "$1", StringFunctions.Format(lOrderNumber, sDigitFormat), true);
            }

            // The after-event can overwrite the composed number; its "NewNumber" is returned as
            // the result.
            oEventParams.set_Prop("NewNumber", sScheme);
            SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "GetOrderNumber", "", oEventParams);
            sScheme = oEventParams.get_sProp("NewNumber", "");

            return sScheme;
        }

        /// <summary>
        /// Formats a given number without drawing one or raising events. A template uses the
        /// client's division when lDivision is 0 or less. The fixed scheme uses it only when
        /// IncludeDivision is set and lDivision is -1 or 0, and drops the division otherwise.
        /// Unlike gsGetOrderNumber, $4 uses lDivision and there is no continuation across years.
        /// </summary>
        public static string gsFormatOrderNumber(ClientInfo oClientInfo, string sNumberRange, int lNumber, int lYear = -1, int lDivision = -1)
        {

            Recordset rsData;
            string sScheme = "";
            string sDelimitChar = "";
            string sDigitFormat;
            string sTmpYear;


            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOrderNumberRanges",
                "NumberRange=" + sNumberRange.gs2Sql(), "", "", DataEnums.wfEnumDataSources.wfDataSourceData);

            if (rsData.EOF) return "";

            string sFreeNumberScheme = rsData.get_Item("OrderNumberTemplate").sValue;
            if (!string.IsNullOrEmpty(sFreeNumberScheme))
            {
                if (lDivision <= 0) lDivision = oClientInfo.oClientProperties.lDivisionNr;
            }
            else
            {
                //einschließlich Niederlassung?
                if (rsData.get_Fields("IncludeDivision").bValue)
                {
                    if (lDivision == -1 || lDivision == 0) lDivision = oClientInfo.oClientProperties.lDivisionNr;
                }
                else lDivision = 0;
            }


            if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("DelimiterChar").Value))
                sDelimitChar = rsData.get_Fields("DelimiterChar").sValue;


            // Any year below 1950, including the default -1, is taken from the client's current
            // period.
            if (lYear < 1950)
                lYear = (oClientInfo.oClientProperties.lCurrentPeriod / 1000); //JJJJMMM -> JJJJ


            if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("NumberInitials").Value))
                sScheme = rsData.get_Fields("NumberInitials").sValue + sDelimitChar;

            // Division formatting follows the same DigitsDivision rules as in gsGetOrderNumber,
            // applied to lDivision.
            if (lDivision != 0 && string.IsNullOrEmpty(sFreeNumberScheme))
            {
                switch (rsData.get_Item("DigitsDivision").lValue)
                {
                    case -1:
                        break;
                    case 0:
                        sScheme += lDivision + sDelimitChar;
                        break;
                    default:
                        sDigitFormat = new string('0', rsData.get_Item("DigitsDivision").lValue);
                        sScheme += StringFunctions.Format(lDivision, sDigitFormat) + sDelimitChar;
                        break;
                }
            }
            else if (!string.IsNullOrEmpty(sFreeNumberScheme))
            {
                switch (rsData.get_Item("DigitsDivision").lValue)
                {
                    case -1:
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", lDivision, true);
                        break;
                    case 0:
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", lDivision, true);
                        break;
                    default:
                        sDigitFormat = new string('0', rsData.get_Item("DigitsDivision").lValue);
                        sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$3", StringFunctions.Format(lDivision, sDigitFormat), true);
                        break;
                }
            }

            sTmpYear = "";
            switch (rsData.get_Fields("DigitsYear").lValue)
            {
                case 1:
                    sTmpYear = StringFunctions.Format(lYear % 10, "0");
                    break;
                case 2:
                    sTmpYear = StringFunctions.Format(lYear % 100, "00");
                    break;
                case 3:
                    sTmpYear = StringFunctions.Format(lYear % 1000, "000");
                    break;
                default:
                    sTmpYear = StringFunctions.Format(lYear, "0000");
                    break;
            }
            sScheme += sTmpYear + sDelimitChar;

            //Jahr im freien Schema
            if (!string.IsNullOrEmpty(sFreeNumberScheme)) sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$2", sTmpYear, true);

            //Zahl formatieren.
            sDigitFormat = new string('0', rsData.get_Fields("DigitsNumber").lValue);
            sScheme += StringFunctions.Format(lNumber, sDigitFormat);

            //Zahl formatieren im freien Schema
            if (!string.IsNullOrEmpty(sFreeNumberScheme))
            {
                // Here $1 is replaced before $4 is looked up, and $2 was already filled.
                sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$1",
                    StringFunctions.Format(lNumber, sDigitFormat), true);
                if (StringFunctions.InStr(-1, sFreeNumberScheme, "$4", true) > 0)
                {
                    //$4 = Kürzel der Niederlassung
                    string divInitials = DataMethods.gsGetDBValue(oClientInfo, "DivisionInitials", "tdDivisions",
                                                  "DivisionID="
                                                   + lDivision, "",
                                                  DataEnums.wfEnumDataSources.wfDataSourceData);
                    sFreeNumberScheme = StringFunctions.Replace(sFreeNumberScheme, "$4", divInitials, true);
                }
            }

            //Endergebnis (freies oder fixes Schema)
            if (!string.IsNullOrEmpty(sFreeNumberScheme))
                return sFreeNumberScheme;
            else
                return sScheme;

        }


        /// <summary>
        /// Creates a blank offer for a prospect, where 0 is passed through to gbSetProspect. An
        /// after-event handler can set "Cancel" to get null instead of the order.
        /// </summary>
        public static SalesOrder goCreateSalesOffer(ClientInfo oClientInfo, int lOrderType, int lProspect = 0)
        {

            SalesOrder oSO;

            oSO = new SalesOrder();

            if (oSO.gbNew(oClientInfo) == false) return null;
            if (oSO.gbInitOrderType(oClientInfo, lOrderType) == false) return null;
            if (SalesOrderMethods.gbSetProspect(oClientInfo, oSO, lProspect) == false) return null;


            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("OrderType", lOrderType);
            oEventParams.set_Prop("Prospect", lProspect);
            oEventParams.set_Prop("Order", oSO);
            SysMain.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "CreateSalesOffer", "", oEventParams);
            if (oEventParams.get_bProp("Cancel", false) == true) return null;

            return oSO;



        }

        /// <summary>
        /// Classifies a source order: bOffer from its type, bComplete from the Completed column,
        /// bReverse for a negative StateOutput and bReverseDelivery for -2. It also writes to the
        /// database, because an offer that is not yet completed is marked Completed=-1 as soon as
        /// it is used as a source.
        /// </summary>
        private static void mCheckOrder(ClientInfo oClientInfo, int lOrderID, ref bool bOffer, ref bool bComplete, ref bool bReverse, ref bool bReverseDelivery, ref int lOrderType, SalesOrder oSalesOrder)
        {
            SalesOrderType oOrderType = new SalesOrderType();

            lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID, 0, DataEnums.wfEnumDataSources.wfDataSourceData);
            if (oOrderType.gbInit(oClientInfo, lOrderType) == false)
                return;
            bOffer = oOrderType.bIsOffer;
            // Any non-zero Completed value counts as completed.
            bComplete = DataMethods.glGetDBValue(oClientInfo, "Completed", "tdSalesOrders", "OrderID=" + lOrderID, 0, DataEnums.wfEnumDataSources.wfDataSourceData) != 0;
            bReverse = oOrderType.lStateOutput < 0;
            bReverseDelivery = oOrderType.lStateOutput == -2;

            if (bOffer && !bComplete)
                DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "Completed=-1", "OrderID=" + lOrderID);

            // Offers never count as completed for the copy, so their positions are not removed,
            // and the loaded order's completion flags are cleared.
            if (bOffer)
            {
                bComplete = false;
                oSalesOrder.oMember.set_Prop("Completed", false);
                oSalesOrder.oMember.set_Prop("OrderCompleted", false);
                oSalesOrder.oMember.set_Prop("OrderCompleted1", false);
            }
        }




        /// <summary>
        /// Returns the amount collected for a main position, or 0 when its key is missing, because
        /// a failed lookup lands in the catch.
        /// </summary>
        private static decimal mcGetMainPosQuantity(Collection oColMainPos, int lMainPosID)
        {

            decimal ret;
            try
            {
                ret = System.Convert.ToDecimal(oColMainPos["ID_" + lMainPosID]);
            }
            catch
            {
                return 0;
            }

            return ret;

        }

        /// <summary>
        /// Adds cQuantity to the main position's total: a missing key is created with cQuantity,
        /// and an existing 2 plus 3 is removed and added again as 5.
        /// </summary>
        private static void mSetMainPosQuantity(Collection oColMainPos, int lMainPosID, decimal cQuantity)
        {

            decimal cQ;
            try
            {
                cQ = System.Convert.ToDecimal(oColMainPos["ID_" + lMainPosID]);
            }
            catch
            {
                oColMainPos.Add(cQuantity, "ID_" + lMainPosID, -1, -1);
                return;
            }

            oColMainPos.Remove("ID_" + lMainPosID);
            oColMainPos.Add(cQ + cQuantity, "ID_" + lMainPosID, -1, -1);



        }


        //Ermittelt die Mengen, die bereits für gesammelte Schlussrechnungen unter der gleichen Hauptposition
        //verbraucht wurden
        private static decimal mcGetCollectiveInvoicedQuantity(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            int lID;
            int lMainPosID = 0;
            int lMainPosCount = 0;

            //Positionen mit gleicher Hauptposition zählen
            lMainPosID = oPos.oMember.get_lProp("MainPosID", 0);
            foreach (SalesOrderPos oP in oOrder.Positions)
            {
                if (oP.oMember.get_lProp("MainPosID", 0) == lMainPosID) lMainPosCount++;
            }

            if (lMainPosCount < 2) return 0;

            lID = oPos.oMember.get_lProp("ReferencePosID", 0);

            //ohne Referenz ist das der erste Abruf
            if (lID == 0) return 0;

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "sop.OrderPosID, sop.BaseQuantity", "tdSalesOrderPos sop  INNER JOIN tdSalesOrders so ON so.OrderID=sop.OrderID INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                                                                        "sop.ReferencePosID=" + lID + " AND sot.StateOutput=4", "", "",
                                                                        DataEnums.wfEnumDataSources.wfDataSourceData);
            decimal cQ = 0;
            while (!rs.EOF)
            {
                cQ += rs.get_Item("BaseQuantity").cValue;

                //ggf. Korrekturmenge für diese Pos herausrechnen.
                cQ -= DataMethods.gcGetDBValue(oClientInfo, "SUM(sop.BaseQuantity)", "tdSalesOrderPos sop  INNER JOIN tdSalesOrders so ON so.OrderID=sop.OrderID INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                                                "sop.ReferencePosID=" + rs.get_Item("OrderPosID").lValue + " AND sot.StateOutput=-4", 0,
                                                DataEnums.wfEnumDataSources.wfDataSourceData);
                rs.MoveNext();
            }
            return cQ;

        }


        /// <summary>
        /// Turns the copied order into a down-payment invoice. Every position loses its price and
        /// discount, item and account positions become text positions, and commissions,
        /// combinations and variants are cleared. Then one tax summary text and one payment product
        /// position are added for each tax rate. Type initials "RV" select the full-prepayment
        /// product and set its price to the tax base, while other types use the down-payment
        /// product with the price gbSetProduct sets. A missing product aborts with false.
        /// </summary>
        private static bool mbAddPrePaymentPos(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            string sTmp;


            string sLang = oSalesOrder.oMember.get_sProp("Language", "");
            bool bFull = false;
            string sInitials = oSalesOrder.oMember.get_sProp("OrderTypeInitials", "").ToUpper();
            if (sInitials == "RV")
            {
                bFull = true;
            }

            int lProductID = 0;
            if (bFull)
            {
                lProductID = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesFullPrePaymentProductID",
                0, oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                if (lProductID == 0)
                {
                    oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo,
                        "Bitte geben Sie unter \"Verkauf/Grundlagen/Konfiguration/Konfiguration Anzahlungen\" einen Vorkasseartikel an"));
                    return false;
                }
            }
            else
            {

                lProductID = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesPrePaymentProductID",
               0, oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                if (lProductID == 0)
                {
                    oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo,
                        "Bitte geben Sie unter \"Verkauf/Grundlagen/Konfiguration/Konfiguration Anzahlungen\" einen Anzahlungsartikel an"));
                    return false;
                }
            }


            //Artikel- und Kontopositionen in Textpositionen umwandeln
            foreach (SalesOrderPos oPos in oSalesOrder.Positions)
            {
                oPos.oMember.set_Prop("Price", 0);
                oPos.oMember.set_Prop("Discount", 0);

                // PosType 1 and 2 keep a description of what was ordered in their new text; all
                // other types simply become text positions.
                if (oPos.oMember.get_lProp("PosType", 0) == 1
                     || oPos.oMember.get_lProp("PosType", 0) == 2)
                {

                    string sTmpProdName = SysMain.GeneralProperties.gsGetGeneralProperty(oClientInfo, "SAlesPrePaymentProductName", "",
                    oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                    string sProductText;
                    if (string.IsNullOrEmpty(sTmpProdName))
                    {
                        // Without a name template, Name1 is cut so that " (qty unit)" still fits
                        // in 100 characters. A suffix " (5 pcs)" of 8 characters leaves 92 for the
                        // name.
                        sTmp = oPos.oMember.get_sProp("Name1", "");
                        string sTmpQ = DataTypeFunctions.gsFormatNumber(oPos.oMember.get_cProp("Quantity", 0), oPos.oMember.get_lProp("QuantityDecimals", 0)) + " ";
                        string sTmpU = oPos.oMember.get_sProp("Unit", "");
                        sTmpU = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sTmpU, sLang);
                        sTmpQ += sTmpU;

                        sTmpQ = $" ({sTmpQ})";
                        //Überlänge vermeiden.
                        sProductText = StringFunctions.Left(sTmp, 100 - StringFunctions.Len(sTmpQ)) + sTmpQ;
                    }
                    else
                    {
                        //Variablen-Texteinschub
                        sProductText = sTmpProdName;
                        string sTmp2 = oPos.oMember.get_sProp("Name1", "");
                        string sTmpQ = DataTypeFunctions.gsFormatNumber(oPos.oMember.get_cProp("Quantity", 0), oPos.oMember.get_lProp("QuantityDecimals", 0)) + " ";
                        string sTmpU = oPos.oMember.get_sProp("Unit", "");

                        sTmpU = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, sTmpU, sLang);

                        string sTmpProdNr = oPos.oMember.get_sProp("ProductNumber", "");
                        string sDutyRateNumber = SalesOrderPosTools.gsGetDutyRateNumber(oClientInfo, oPos);

                        string part1 = "";
                        string part2 = "";
                        if (sProductText.Contains("|"))
                        {
                            part1 = sProductText.Split('|')[0];
                            part2 = sProductText.Split('|')[1];
                        }
                        else part1 = sProductText;

                        part1 = part1.Replace("$1", sTmpProdNr);
                        part2 = part2.Replace("$1", sTmpProdNr);
                        part1 = part1.Replace("$2", sTmp2);
                        part2 = part2.Replace("$2", sTmp2);
                        part1 = part1.Replace("$3", sDutyRateNumber);
                        part2 = part2.Replace("$3", sDutyRateNumber);
                        part1 = part1.Replace("$4", sTmpQ + " " + sTmpU);
                        part2 = part2.Replace("$4", sTmpQ + " " + sTmpU);

                        // Fits the result into 100 characters: if both parts fit, they are joined.
                        // If the second part is shorter than 100, the first part is trimmed from
                        // its end, so 80 plus 30 becomes 70 plus 30. Otherwise only the first 100
                        // characters of the second part remain.
                        if ((part2.Length + part1.Length) <= 100)
                        {
                            sProductText = part1 + part2;
                        }
                        else if (part2.Length < 100)
                        {
                            sProductText = StringFunctions.Left(part1, part1.Length - (part1.Length + part2.Length - 100)) + part2;
                        }
                        else sProductText = StringFunctions.Left(part2, 100);
                    }

                    string sPosText;

                    // Name2 and PosText are carried into the new text, joined by "<br>" only when
                    // both are non-empty.
                    if (!string.IsNullOrEmpty(oPos.oMember.get_sProp("Name2", "")) && !string.IsNullOrEmpty(oPos.oMember.get_sProp("PosText", ""))) sPosText = oPos.oMember.get_sProp("Name2", "") + "<br>" + oPos.oMember.get_sProp("PosText", "");
                    else sPosText = oPos.oMember.get_sProp("Name2", "") + oPos.oMember.get_sProp("PosText", "");

                    // ReferencePosID is saved before gbNew and set again afterwards, so the link
                    // to the source position survives the conversion.
                    int lRefPos = oPos.oMember.get_lProp("ReferencePosID", 0);

                    oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);
                    oPos.oMember.set_Prop("ReferencePosID", lRefPos);
                    oPos.oMember.set_Prop("Name1", sProductText);
                    oPos.oMember.set_Prop("PosText", sPosText);
                }
                else oPos.oMember.set_Prop("PosType", PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);

                oPos.gClearCommissions();
                oPos.gClearCombinations();
                oPos.gClearVariants();
            }

            //je Steuersatz Summentext und Anzahlungsartikel anfügen
            foreach (SalesOrderTax oOrderTax in oSalesOrder.Taxes)
            {
                // One block per tax entry of the order, using the amounts the tax collection holds
                // at this point.
                string sNetto = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Netto", sLang);
                string sBrutto = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Brutto", sLang);
                string sTax = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "MwSt.", sLang);

                // $1 net, $2 currency sign, $3 tax and $4 gross, each in its own div.
                string sTmpTax = "<div>" + sNetto + ": $1 $2</div><div>" + sTax + ": $3 $2</div>" + "<div>" + sBrutto + ": $4 $2</div>";

                sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$2",
                                                               SysMain.Currencies.gsGetCurrSign(oClientInfo,
                                                                                       oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);
                // With gross prices, TaxBase is already gross: base 119 and tax 19 give net 100
                // and gross 119. With net prices, base 100 and tax 19 give gross 119.
                if (oSalesOrder.oMember.get_bProp("PriceType", false))
                {
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$1", DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxBase - oOrderTax.cTaxValue, 2), true);
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$3", DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxValue, 2), true);
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$4",
                                                   DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxBase, 2), true);
                }
                else
                {
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$1",
                                                   DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxBase, 2), true);
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$3", DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxValue, 2), true);
                    sTmpTax = CoreSysTools.StringFunctions.Replace(sTmpTax, "$4",
                                                   DataTypeFunctions.gsFormatNumber(oOrderTax.cTaxBase + oOrderTax.cTaxValue, 2), true);
                }



                SalesOrderPos oPos = new SalesOrderPos();
                oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);
                oPos.oMember.set_Prop("Name1", SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Auftragssumme", sLang) + " (" + DataTypeFunctions.gsCStr(oOrderTax.cTaxRate) + "%)");
                oPos.oMember.set_Prop("PosText", sTmpTax);
                oSalesOrder.Positions.bAdd(oPos, -1);
                oPos = new SalesOrderPos();
                // The payment product is added behind the summary text and keeps this tax rate's
                // tax key.
                oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);

                SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oPos, lProductID, true);
                oPos.oMember.set_Prop("PosNumber", oSalesOrder.gsGetNextPositionNumber(oClientInfo));

                // PositionFlags is set outright to the prepayment flag, so later steps can
                // recognise payment positions.
                oPos.oMember.set_Prop("PositionFlags", PublicEnums.wfEnumSalesPosFlags.wfSalesPosFlagPrePaymentPos);
                oPos.oMember.set_Prop("Discount", 0);
                oPos.oMember.set_Prop("NoTurnover", -1);

                oPos.oMember.set_Prop("TaxKey", oOrderTax.lTaxKey);

                if (bFull)
                {
                    oPos.oMember.set_Prop("Price", oOrderTax.cTaxBase);
                }
                oSalesOrder.Positions.bAdd(oPos, -1);
            }

            return true;
        }



        /// <summary>
        /// Collects the orders behind a final invoice. All orders reachable from the given sources
        /// are gathered, and those with StateOutput 1 must reduce to a single common order, or the
        /// call fails. Orders with bit 2 in the absolute output state are added first, replaced by
        /// the common order alone when it has FinalInvoiceAllPos. Orders with bit 4 are appended
        /// afterwards, and the ";" list and the common order ID are returned through ref.
        /// </summary>
        private static bool mbGetFinalInvoiceSourceOrders(ClientInfo oClientInfo, ref string sSourceOrders, ref int lReferenceOrderID, ref bool bFinalInvoiceAllPos)
        {
            FastString fsSourceOrderList = new FastString();
            string[] aSources = CoreSysTools.StringFunctions.Split(sSourceOrders, ";");
            // Guards against a split that yields no entries at all.
            if (aSources.Length < 1)
            {
                oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Für das Erzeugen einer Schlussrechnung muss mindestens ein Ausgangsbeleg angegeben werden."));
                return false;
            }

            //alle referenzierten Belege ermitteln
            HashSet<int> orderIDSet = new HashSet<int>();
            // The HashSet keeps each reachable order once, even when several sources lead to it.
            for (int i = 0; i < aSources.Length; i++)
            {
                SalesOrderTools.GetAllReferenceOrders(oClientInfo, CoreSysTools.DataTypeFunctions.glCInt(aSources[i]), orderIDSet, true);
            }

            //gemeinsamen Auftrag finden, Auftragsbestätigungen sammeln
            bool bSeparator = false;
            int lCommonReference = 0;
            foreach (int lOrderID in orderIDSet)
            {
                int lOutputState = DataMethods.glGetDBValuePQ(oClientInfo, "sot.StateOutput", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                    "so.OrderID=@OrderID", new QueryParams("OrderID", lOrderID), 0, DataEnums.wfEnumDataSources.wfDataSourceData);

                if (lOutputState == 1)
                {
                    if (lCommonReference == 0)
                    {
                        lCommonReference = lOrderID;
                    }
                    else if (lCommonReference != lOrderID)
                    {
                        oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Für das Erzeugen einer Schlussrechnung dürfen nur Belege aus einem gemeinsamen Ausgangsauftrag verwendet werden."));
                        return false;
                    }
                }
                // The absolute value is tested, so correction types with -2 are collected
                // alongside deliveries.
                if ((Math.Abs(lOutputState) & 2) != 0)
                {
                    if (bSeparator) fsSourceOrderList.bAppend(";");
                    else bSeparator = true;
                    fsSourceOrderList.bAppend(lOrderID);

                }
            }


            //Schlussrechnung über alle Positionen des Auftrags?
            if (lCommonReference != 0)
            {
                // The common order decides whether the final invoice bills all of its positions
                // instead of only the delivered ones.
                bFinalInvoiceAllPos = DataMethods.gbGetDBValuePQ(oClientInfo, "FinalInvoiceAllPos", "tdSalesOrders", "OrderID=@OrderID", new QueryParams("OrderID", lCommonReference), false, DataEnums.wfEnumDataSources.wfDataSourceData);

                if (bFinalInvoiceAllPos)
                {
                    // Billing all positions replaces the collected delivery orders with just the
                    // common order; invoices are still appended below.
                    fsSourceOrderList = new FastString();
                    fsSourceOrderList.bAppend(lCommonReference);
                    bSeparator = true;
                }
            }

            //Rechnungsbelege anfügen
            foreach (int lOrderID in orderIDSet)
            {

                int lOutputState = DataMethods.glGetDBValuePQ(oClientInfo, "sot.StateOutput", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType",
                   "so.OrderID=@OrderID", new QueryParams("OrderID", lOrderID), 0, DataEnums.wfEnumDataSources.wfDataSourceData);

                if (lOutputState == 1)
                {
                    if (lCommonReference == 0)
                    {
                        lCommonReference = lOrderID;
                    }
                    else if (lCommonReference != lOrderID)
                    {
                        oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Für das Erzeugen einer Schlussrechnung dürfen nur Belege aus einem gemeinsamen Ausgangsauftrag verwendet werden."));
                        return false;
                    }
                }
                // Invoices and invoice corrections (absolute output bit 4) follow, so their
                // positions can be deducted in the final invoice.
                if ((Math.Abs(lOutputState) & 4) != 0)
                {
                    if (bSeparator) fsSourceOrderList.bAppend(";");
                    else bSeparator = true;
                    fsSourceOrderList.bAppend(lOrderID);
                }

            }

            lReferenceOrderID = lCommonReference;
            sSourceOrders = fsSourceOrderList.sString;
            return true;
        }


        /// <summary>
        /// Signs the final invoice's quantities by the state of each position's source. Invoice
        /// positions from positive types are negated, so 5 becomes -5 and the amount already billed
        /// is deducted. Negative-state non-invoice sources are negated too, while negative invoice
        /// sources keep their sign. When not all positions are billed and a source has both bits 2
        /// and 4, only the second and later positions sharing a ReferencePosID get this treatment.
        /// It always returns true.
        /// </summary>
        private static bool mbHandleFinalInvoicePosQuantities(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bFinalInvoiceAllPos)
        {
            var referenceIDs = new List<int>();

            foreach (SalesOrderPos orderPos in oSalesOrder.Positions)
            {
                int lSrcOrderID = orderPos.oMember.get_lProp("tmpSrcOrderID", 0);
                int lOutputState = DataMethods.glGetDBValuePQ(oClientInfo, "sot.StateOutput", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType"
                    , "so.OrderID=@OrderID", new QueryParams("OrderID", lSrcOrderID), 0, DataEnums.wfEnumDataSources.wfDataSourceData);

                //Vorgehen je nach Einstellung
                if (!bFinalInvoiceAllPos && (Math.Abs(lOutputState) & 6) == 6)
                {
                    var referenceID = orderPos.oMember.get_lProp("ReferencePosID", 0);
                    // The first position seen for a non-zero reference is kept as the billed
                    // quantity, and later repeats are handled as deductions.
                    if (referenceID != 0 && referenceIDs.Contains(referenceID))
                    {
                        if (lOutputState < 0)
                            orderPos.oMember.set_Prop("Quantity", orderPos.oMember.get_cProp("Quantity", 0));
                        else orderPos.oMember.set_Prop("Quantity", (-orderPos.oMember.get_cProp("Quantity", 0)));
                    }
                    else
                    {
                        referenceIDs.Add(referenceID);
                    }
                }
                else if ((Math.Abs(lOutputState) & 4) == 4)
                {

                    if (lOutputState < 0)
                        orderPos.oMember.set_Prop("Quantity", orderPos.oMember.get_cProp("Quantity", 0));
                    else orderPos.oMember.set_Prop("Quantity", -orderPos.oMember.get_cProp("Quantity", 0));
                }
                else if (lOutputState < 0)
                {
                    orderPos.oMember.set_Prop("Quantity", -orderPos.oMember.get_cProp("Quantity", 0));
                }
            }
            return true;
        }


        /// <summary>
        /// Deducts earlier down payments from a final invoice. It collects the invoice's main
        /// positions and refuses if a final invoice already exists for them. It then looks up the
        /// customer's down-payment invoices and reads what was paid from open items. For each paid
        /// tax row it adds a negative payment position and extends the explanatory text, which ends
        /// up as a last position or in the footer.
        /// </summary>
        private static bool mbAddFinalPrePaymentPos(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            Recordset rsData;
            string tQuery;
            var posMainPos = "";
            string sText;
            bool bFirst = true;
            decimal cNet, cTotalPayments, cTax;
            int lTaxKey = 0;
            string sPosEnterText = "";
            string sLang = oSalesOrder.oMember.get_sProp("Language", "");

            foreach (SalesOrderPos posPos in oSalesOrder.Positions)
            {
                if (posPos.oMember.get_lProp("MainPosID", 0) != 0)
                {
                    if (!string.IsNullOrEmpty(posMainPos)) posMainPos += ",";
                    posMainPos += posPos.oMember.get_lProp("MainPosID", 0);
                }
            }

            // Without main positions there is nothing to match payments against, so it succeeds
            // without changes.
            if (string.IsNullOrEmpty(posMainPos)) return true;

            // Any existing document with Fincancials -4 for this customer and these main positions
            // blocks the deduction with an error.
            tQuery = "sot.Fincancials = -4 AND so.CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0) + " AND sop.MainPosID IN (" + posMainPos + ")";
            if (DataMethods.gbDBExists(oClientInfo, "so.OrderID ", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType INNER JOIN tdSalesOrderPos sop ON so.OrderID=sop.OrderID ",
                tQuery, DataEnums.wfEnumDataSources.wfDataSourceData))
            {
                oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Für diesen Vorgang wurde bereits eine Schlußrechnung erzeugt. Bitte ändern Sie diese bei Bedarf manuell."));
                return false;
            }

            // Recalculated first, so OrderSumGross and TaxSum in the start text reflect the order
            // before deductions.
            SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);
            //Einleitungstext mit Platzhaltern
            sPosEnterText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo,
                                                                SysMain.GeneralProperties.gsGetGeneralProperty(
                                                       oClientInfo,
                                                       "SalesPrePaymentStartText", "",
                                                       oSalesOrder.oMember.get_lProp("DivisionNr", 0)),
                                                                sLang);
            // Start text placeholders: $1 net (gross minus tax), $2 gross, $3 tax and $4 currency
            // sign.
            sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$1",
                                               DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.
                                                                      get_cProp("OrderSumGross", 0) -
                                                                 oSalesOrder.oMember.get_cProp("TaxSum", 0), 2),
                                               true);
            sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$3",
                                               DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("TaxSum", 0), 2), true);
            sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$2",
                                               DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0), 2),
                                               true);
            sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$4",
                                               SysMain.Currencies.gsGetCurrSign(oClientInfo,
                                                                       oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);

            //Anzahlungsrechnungen zu den Hauptpositionen
            tQuery = "sot.Fincancials = -3 AND so.CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0) + " AND so.ReferenceOrderID IN (SELECT InitialOrderID FROM tdSalesOrderMainPos WHERE MainPositionID IN (" + posMainPos + "))";
            // Down-payment invoices of the customer whose ReferenceOrderID is an initial order of
            // these main positions, one row per tax entry, ordered by order number.
            rsData = DataMethods.grsGetDBRecordset(oClientInfo,
                                         "so.OrderID, so.OrderNumber, so.OrderDate, sot.TypeInitials, tax.TaxKey, " +
                                          "tax.TaxBase, tax.TaxValue, so.OrderSumGross, so.PriceType",
                                        "tdSalesOrders so" +
                                         " INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType" +
                                         " INNER JOIN tdSalesOrderTaxes tax ON so.OrderID = tax.OrderID", tQuery, "", "so.OrderNumber",
                                         DataEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsData.EOF)
            {
                // Payment, currency flag and tax key are reset for each row, so one invoice's
                // payment cannot carry over to the next.
                int lOpenItemID = 0;
                bool bFCurrency = false;
                cTotalPayments = 0;
                lTaxKey = 0;

                // The open item is matched by the invoice number and by either the customer or the
                // invoice recipient.
                Recordset rsPmnts = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,TaxKey,SumPayedInternal,SumPayed,CurrUnit,SumCashDiscount,SumCashDiscountInternal",
                    "tdOpenItemsDebtMain", "OpenItemNr=" + rsData.get_Item("OrderNumber").sValue.gs2Sql() + " AND (CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0)
                    + "   OR CustomerID=" + oSalesOrder.oMember.get_lProp("InvoiceTo", 0) + ")", "", "", DataEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsPmnts.EOF)
                {

                    // In the same currency, the amount paid plus cash discount is used. Otherwise
                    // the internal amounts are used, and they are converted into the document
                    // currency further on.
                    if (rsPmnts.get_Item("CurrUnit").sValue == oSalesOrder.oMember.get_sProp("CurrUnit", ""))
                        cTotalPayments = rsPmnts.get_Item("SumPayed").cValue + rsPmnts.get_Item("SumCashDiscount").cValue;
                    else
                    {
                        cTotalPayments = rsPmnts.get_Item("SumPayedInternal").cValue + rsPmnts.get_Item("SumCashDiscountInternal").cValue;
                        bFCurrency = true;
                    }

                    lOpenItemID = rsPmnts.get_Item("OpenItemID").lValue;
                    lTaxKey = rsPmnts.get_Item("TaxKey").lValue;

                }
                //mehrere Steuersätze: Zahlung anteilig verteilen
                if (lTaxKey == -1)
                {
                    // An open item with tax key -1 spans several rates, so the payment is split by
                    // this row's gross share. A payment of 500 with a row gross of 119 out of 595
                    // gives 100.
                    lTaxKey = rsData.get_Item("TaxKey").lValue;
                    var cBase = rsData.get_Item("TaxBase").cValue;
                    if (!rsData.get_Item("PriceType").bValue) cBase += rsData.get_Item("TaxValue").cValue;
                    var cVal = rsData.get_Item("OrderSumGross").cValue;
                    // The split is done only when the invoice's gross sum is positive, which keeps
                    // the division away from zero.
                    if (cVal > 0)
                    {
                        cTotalPayments = cTotalPayments * cBase / cVal;
                        cTotalPayments = DataTypeFunctions.gcRound(cTotalPayments, 2);
                    }
                }
                // Rows without any payment add nothing.
                if (cTotalPayments != 0)
                {

                    // Initials "RV" mark a full prepayment, which uses its own product and
                    // caption.
                    var bFull = false;
                    if (rsData.get_Item("TypeInitials").sValue.ToUpper() == "RV")
                    {
                        bFull = true;
                    }
                    var lProductID = 0;
                    if (bFull)
                    {
                        lProductID = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesFullPrePaymentProductID",
                          0, oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                        if (lProductID == 0)
                        {
                            oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie unter \"Verkauf/Grundlagen/Konfiguration/Konfiguration Anzahlungen\" einen Vorkasseartikel an"));
                            return false;
                        }
                    }
                    else
                    {
                        lProductID = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesPrePaymentProductID",
                          0, oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                        if (lProductID == 0)
                        {
                            oClientInfo.oErrors.bAdd(SysMain.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie unter \"Verkauf/Grundlagen/Konfiguration/Konfiguration Anzahlungen\" einen Anzahlungsartikel an"));
                            return false;
                        }
                    }

                    SalesOrderPos oPos;
                    // The heading "Abzgl. geleisteter Anzahlungen" is added once, before the first
                    // deduction.
                    if (bFirst)
                    {
                        SalesOrderPos oTextPos = new SalesOrderPos();
                        oTextPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);
                        oTextPos.oMember.set_Prop("Name1", SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Abzgl. geleisteter Anzahlungen", sLang));
                        oSalesOrder.Positions.bAdd(oTextPos, -1);
                        bFirst = false;
                    }

                    //Umrechnen in Belegwährung
                    if (bFCurrency)
                        cTotalPayments = SysMain.Currencies.gcCurrConvert(oClientInfo, cTotalPayments,
                                                                 oSalesOrder.oMember.get_dtProp("OrderDate", default(DateTime)), "", 0,
                                                                 oSalesOrder.oMember.get_sProp("CurrUnit", ""), 0, true);

                    // Any foreign-currency payment has just been converted, so the position and
                    // text below use document-currency amounts.
                    if (bFull)
                    {
                        sText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Vorkasserechnung $1",
                                                                 sLang);
                    }
                    else
                    {
                        sText = SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo, "Anzahlungsrechnung $1",
                                                                 sLang);
                    }

                    sText = CoreSysTools.StringFunctions.Replace(sText, "$1",
                                                   rsData.get_Item("OrderNumber").sValue, true);

                    //neue Abzugsposition
                    oPos = new SalesOrderPos();
                    oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);

                    // gbSetProduct fills the position from the payment product, after which name,
                    // flags and open-item link are overwritten.
                    SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oPos, lProductID, true);
                    oPos.oMember.set_Prop("PosNumber", oSalesOrder.gsGetNextPositionNumber(oClientInfo));
                    oPos.oMember.set_Prop("Name1", sText);
                    oPos.oMember.set_Prop("PositionFlags", PublicEnums.wfEnumSalesPosFlags.wfSalesPosFlagPrePaymentPos);
                    oPos.oMember.set_Prop("PrePaymentOPId", lOpenItemID);

                    //Steuerschlüssel des Artikels oder der Zahlung
                    if (lTaxKey == -1)
                        lTaxKey = oPos.oMember.get_lProp("TaxKey", 0);
                    else oPos.oMember.set_Prop("TaxKey", lTaxKey);
                    // A key of -1 at this point keeps the product's own tax key. Any other value
                    // is written to the position, including 0 when no open item was found. cTax
                    // comes from gcGetTaxValue2 on the payment, and cNet is the remainder.
                    cTax = SysMain.Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cTotalPayments, false);
                    cNet = cTotalPayments - cTax;


                    // With gross prices the price is minus the whole payment, otherwise minus the
                    // net part; ValuationPrice is always minus the net part.
                    if (oSalesOrder.oMember.get_bProp("PriceType", false))
                    {
                        oPos.oMember.set_Prop("Price", -cTotalPayments);
                    }
                    else
                    {
                        oPos.oMember.set_Prop("Price", -cNet);
                    }

                    oPos.oMember.set_Prop("ValuationPrice", -cNet);
                    oPos.oMember.set_Prop("Discount", 0);
                    oPos.oMember.set_Prop("NoTurnover", -1);

                    oSalesOrder.Positions.bAdd(oPos, -1);

                    //Zahlungstext
                    sPosEnterText += StringFunctions.vbCrLf();
                    sPosEnterText += StringFunctions.vbCrLf();
                    // A payment paragraph is appended for each deduction. Replace runs over the
                    // whole accumulated text, so any placeholder left over, such as $5 to $7 in
                    // the start text, takes this payment's values.
                    sPosEnterText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo,
                                                                   SysMain.GeneralProperties.gsGetGeneralProperty(
                                                       oClientInfo,
                                                       "SalesPrePaymentPosText", "",
                                                       oSalesOrder.oMember.get_lProp("DivisionNr", 0)), sLang);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$1",
                                                       DataTypeFunctions.gsFormatNumber(cNet, 2), true);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$3",
                                                       DataTypeFunctions.gsFormatNumber(cTax, 2), true);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$2",
                                                       DataTypeFunctions.gsFormatNumber(cTotalPayments,
                                                                               2), true);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$4",
                                                       SysMain.Currencies.gsGetCurrSign(oClientInfo,
                                                                               oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$5",
                                                       DataTypeFunctions.gsCStr(SysMain.Tax.gcGetTaxRate2(oClientInfo, lTaxKey)), true);

                    //Rechnungsnummer und Rechnungsdatum
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$6",
                                                       rsData.get_Item("OrderNumber").sValue, true);
                    sPosEnterText = CoreSysTools.StringFunctions.Replace(sPosEnterText, "$7",
                                                       rsData.get_Item("OrderDate").dtValue.ToShortDateString(), true);
                }

                rsData.MoveNext();
            }

            // The closing part runs only when at least one deduction was added; the recalculation
            // gives the remaining sums.
            if (!bFirst)
            {
                SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);

                //Schlusstext
                sPosEnterText += StringFunctions.vbCrLf();
                sPosEnterText += StringFunctions.vbCrLf();
                sPosEnterText += SysMain.Dictionary.gsTranslateUserLanguage(oClientInfo,
                                                                                      SysMain.GeneralProperties.gsGetGeneralProperty(
                                                              oClientInfo,
                                                              "SalesPrePaymentEndText", "",
                                                              oSalesOrder.oMember.get_lProp("DivisionNr", 0)), sLang);

                // Same placeholders as the start text, now filled with the totals after
                // deductions.
                sPosEnterText = StringFunctions.Replace(sPosEnterText, "$1", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0) - oSalesOrder.oMember.get_cProp("TaxSum", 0), 2), true);
                sPosEnterText = StringFunctions.Replace(sPosEnterText, "$3", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("TaxSum", 0), 2), true);
                sPosEnterText = StringFunctions.Replace(sPosEnterText, "$2", DataTypeFunctions.gsFormatNumber(oSalesOrder.oMember.get_cProp("OrderSumGross", 0), 2), true);
                sPosEnterText = StringFunctions.Replace(sPosEnterText, "$4", SysMain.Currencies.gsGetCurrSign(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit", "")), true);

                int lTextPos = SysMain.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesPrePaymentTextPos", null,
                                                                             oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                // Placement 3 adds the text as a last position with line breaks turned into
                // "<br>". Placement 4 puts it in front of the existing footer, and any other value
                // leaves it out.
                if (lTextPos == 3) //als letzte Position
                {
                    SalesOrderPos oPos = new SalesOrderPos();
                    oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText);

                    oPos.oMember.set_Prop("PosText", StringFunctions.Replace(sPosEnterText, StringFunctions.vbCrLf(), "<br>", true));
                    oSalesOrder.Positions.bAdd(oPos, -1);
                }
                else if (lTextPos == 4) //im Fußtext
                {
                    oSalesOrder.oMember.set_Prop("FooterText", sPosEnterText + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + oSalesOrder.oMember.get_sProp("FooterText", ""));
                }
            }

            return true;
        }


        /// <summary>
        /// Sums base quantities on this main position over consignment types, counting
        /// WarehouseStock -2 as positive and 2 as negative. Out 10 and back 4 gives 6. Orders of
        /// every customer count.
        /// </summary>
        private static decimal mcGetQuantityConsign(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            string sTabls, sWhere, sColumn;
            sTabls = "tdSalesOrders so  INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID  INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType";
            sWhere = "sot.WarehouseStock IN (2,-2)";
            sWhere = sWhere.gsClauseAnd("sop.MainPosID=" + oPos.oMember.get_lProp("MainPosID", 0));

            sColumn = "SUM(sop.BaseQuantity * -1 * SIGN(sot.WarehouseStock))";

            return DataMethods.gcGetDBValue(oClientInfo, sColumn, sTabls, sWhere, 0, DataEnums.wfEnumDataSources.wfDataSourceData);
        }



        /// <summary>
        /// Copies reservation assignments into positions that have a ReservationPosID. Serial
        /// numbers go into each variant, or into a single variant created when none exists, while
        /// batches go into matching variants. If the edition check fails, it returns true without
        /// changes.
        /// </summary>
        private static bool mbHandleReservationAssign(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            if (Editions.gbCheckDBEditions(oClientInfo, "WWS2048") == false) return true;

            foreach (SalesOrderPos oOrderPos in oSalesOrder.Positions)
            {
                if (oOrderPos.oMember.get_lProp("ReservationPosID", 0) != 0)
                {
                    //Seriennummern
                    if (oOrderPos.oMember.get_bProp("HasSerialNumbers", false))
                    {
                        if (oOrderPos.oMember.get_bProp("HasVariants", false))
                        {
                            foreach (SalesOrderPosVar oOrderVar in oOrderPos.Variants)
                                mAddReservationAssignSerialNumbers(oClientInfo, oSalesOrder, oOrderPos, oOrderVar);
                        }
                        else
                        {
                            SalesOrderPosVar oOrderVar;
                            // A position without variants gets one empty variant, which then
                            // receives the serial numbers.
                            if (oOrderPos.Variants.Count() == 0)
                            {
                                oOrderVar = new SalesOrderPosVar();
                                oOrderPos.Variants.Add(oOrderVar, "", -1, -1);
                            }
                            else oOrderVar = (SalesOrderPosVar)oOrderPos.Variants[0];

                            mAddReservationAssignSerialNumbers(oClientInfo, oSalesOrder, oOrderPos, oOrderVar);
                        }
                    }
                    //Chargen
                    else if (oOrderPos.oMember.get_bProp("HasVariants", false))
                    {
                        mAddReservationAssignCharges(oClientInfo, oSalesOrder, oOrderPos);
                    }
                }
            }

            return true;
        }
        /// <summary>
        /// Appends each assigned ident group of the reservation position and variant to the
        /// variant's serial numbers. Quantity and base quantity are then set to the number of rows
        /// read, so 3 rows give 3.
        /// </summary>
        private static void mAddReservationAssignSerialNumbers(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, SalesOrderPosVar oVar)
        {

            int i = 0;

            FastRecordset rsTmpR = DataMethods.gfrsGetFastRecordset(oClientInfo, "ai.IdentGroupID", "tdStockReservationPosAssignments a " +
                " INNER JOIN tdStockReservationPosAssignIdents ai ON a.ReservationPosAssignID=ai.ReservationPosAssignID",
                " a.ReservationPosID=" + oPos.oMember.get_lProp("ReservationPosID", 0) + " AND a.VariantID=" + oVar.oMember.get_lProp("VariantID", 0),
                "", "", DataEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsTmpR.EOF)
            {
                oVar.SerialNumbers.Add(rsTmpR[0].lValue, "", -1, -1);

                i++;
                rsTmpR.MoveNext();
            }

            oVar.oMember.set_Prop("Quantity", i);
            oVar.oMember.set_Prop("BaseQuantity", i);
        }


        /// <summary>
        /// For each assignment with a non-zero variant, finds the position variant that matches the
        /// main variant, or the variant itself when there is no main variant, and creates one if
        /// none matches. VariantID is set to the assigned variant, BaseQuantity to the assigned
        /// amount, and Quantity to that amount converted into the position's unit.
        /// </summary>
        private static void mAddReservationAssignCharges(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {


            FastRecordset rs;
            int lProductID;
            bool bFound;
            int lVariantID;
            int lMainVariantID;

            decimal cQuantity;


            lProductID = oPos.oMember.get_lProp("ProductID", 0);
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                    "a.BaseQuantity, a.VariantID",
                    "tdStockReservationPosAssignments a ",
                    " a.ReservationPosID=" +
                    oPos.oMember.get_lProp("ReservationPosID", 0),
                    "", "", DataEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                bFound = false;
                lVariantID = rs[1].lValue;
                lMainVariantID = StockVariant.glGetMainVariantID(oClientInfo, lProductID, lVariantID);

                // Assignments without a variant are skipped, so they add no batch data.
                if (lVariantID != 0)
                {
                    SalesOrderPosVar oVar = null;
                    foreach (SalesOrderPosVar tmpVar in oPos.Variants)
                    {
                        if (lMainVariantID == 0)
                        {
                            if (tmpVar.oMember.get_lProp("VariantID", 0) == lVariantID)
                            {
                                bFound = true;
                                oVar = tmpVar;
                                break;
                            }
                        }
                        else
                        {
                            if (tmpVar.oMember.get_lProp("VariantID", 0) == lMainVariantID)
                            {
                                bFound = true;
                                oVar = tmpVar;
                                break;
                            }
                        }
                    }

                    if (bFound == false)
                    {
                        oVar = new SalesOrderPosVar();
                        oPos.Variants.Add(oVar, "", -1, -1);
                    }

                    // A matched main variant is overwritten with the concrete assigned VariantID.
                    oVar.oMember.set_Prop("VariantID", rs[1].lValue);

                    cQuantity = rs[0].cValue;
                    oVar.oMember.set_Prop("BaseQuantity", cQuantity);
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, cQuantity, oPos.oMember.get_sProp("Unit", ""), oPos.oMember.get_lProp("ProductID", 0), ref cQuantity);

                    oVar.oMember.set_Prop("Quantity", cQuantity);
                }

                rs.MoveNext();
            }
        }

    }
}
