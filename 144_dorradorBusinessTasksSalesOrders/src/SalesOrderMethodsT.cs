/*
 * Saves a sales order, kept as a property bag in oSalesOrder.oMember with its Positions, Taxes and
 * Payments collections, to tdSalesOrders and its dependent tables. glSaveSalesOrder first checks
 * the order and recalculates it outside any transaction. It then opens one database transaction
 * and raises before-events that can veto the save, and inserts or updates the header row. A
 * non-final save stores the whole order as XML in TmpXmlOrder. A final save writes the detail
 * rows, stock session, statistics and financials. Failures after the transaction begins roll it
 * back, and most also call mRestoreOrderValues to undo what mBackupOrderValues saved. After commit
 * it may process the stock session and raise workflow and AfterSave events. msOrderIDList reduces
 * a comma-separated ID list to integers for the document-reference SQL.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

using dorrador.Sys.Workflow;
using dorrador.BusinessTasks.Sales.Stat;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {

        /// <summary>
        /// Splits sList on commas, trims each part and keeps only the parts that int.TryParse
        /// accepts, re-rendered through ToString and joined with commas. For example, "12, x,
        /// 007,," becomes "12,7": "x" and the empty parts are dropped and "007" is normalised. The
        /// result is placed straight into an IN (...) clause, so only integer text reaches that
        /// SQL.
        /// </summary>
        private static string msOrderIDList(string sList)
        {
            List<string> oIDs = new List<string>();
            // Null or empty input returns "", and the caller treats that as "no source orders", so
            // it skips the reference copy.
            if (string.IsNullOrEmpty(sList))
                return "";
            foreach (string sPart in sList.Split(','))
            {
                int nValue;
                // Trim lets lists written with spaces after the commas still parse. A sign such as
                // "-3" is accepted and kept.
                if (int.TryParse(sPart.Trim(), out nValue))
                    oIDs.Add(nValue.ToString());
            }
            // If no part parses, the result is "" as well, which is the same as empty input for
            // the caller.
            return string.Join(",", oIDs);
        }

        /// <summary>
        /// Saves a sales-order.
        /// </summary>
        /// <param name="oClientInfo">The client information.</param>
        /// <param name="oSalesOrder">The order.</param>
        /// <param name="bFinal">if set to <c>true</c> the order will be saved finally.</param>
        /// <returns>
        /// OrderID or 0 for failure.
        /// </returns>
        public static int glSaveSalesOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bFinal = false)
        {
            // Stays 0 on every early return and is set only just before the final return, so 0
            // always signals that nothing was committed.
            int glSaveSalesOrderRet = default;
            try
            {
                // Vorab prüfen ob das Objekt "richtig" geladen wurde
                SalesOrderLoadOptions oLoadOptions = (SalesOrderLoadOptions)oSalesOrder.oMember.get_oProp("LoadOptionsObject", null);
                // A missing LoadOptionsObject means the order was loaded without restrictions, and
                // the check is skipped.
                if (oLoadOptions != null)
                {
                    // If any of these flags is set, the order was loaded without some of its
                    // collections or details. The save is refused before anything is read or
                    // written. The message goes both to the client error list and to the order's
                    // Message property.
                    if (oLoadOptions.bNoAdditionalAddresses || oLoadOptions.bNoAttributes || oLoadOptions.bNoCombinations || oLoadOptions.bNoCommissions ||
                        oLoadOptions.bNoPayments || oLoadOptions.bNoPosAttributes || oLoadOptions.bNoTaxes || oLoadOptions.bNoVariants || oLoadOptions.bOnlyOnePos)
                    {
                        string sMsg = Dictionary.gsTranslate(oClientInfo, "Das Objekt wurde eingeschränkt geladen und kann daher nicht gespeichert werden.");
                        oClientInfo.oErrors.bAdd(sMsg);
                        oSalesOrder.oMember.set_Prop("Message", sMsg);
                        return 0;
                    }
                }
                // Objekt detaillierter schreiben lassen
                oSalesOrder.oMember.set_Prop("mbSaveOnWarning", GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_SaveOnWarning", 0));
                // The order type drives much of what follows, including completion, statistics,
                // financials and project closing. If it cannot be initialised, the method returns
                // 0 without a message and before any transaction exists.
                SalesOrderType oOrderType = new SalesOrderType();
                if (!oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0)))
                    return glSaveSalesOrderRet;
                // -1 is this code's "true" value for flag columns, as in IsCompleted=-1 and
                // CloseProjectOnSalesOrderSave=-1 further down.
                if (oOrderType.bSetCompleted)
                    oSalesOrder.oMember.set_Prop("OrderCompleted", -1);
                // 0 here means the order has never been stored. This first read only decides
                // whether variants are refreshed. The value is read again after the before-events.
                int nOrderID = oSalesOrder.oMember.get_lProp("OrderID", 0);
                // Vorabprüfungen
                if (bFinal)
                {
                    // These final-only checks run before the transaction opens, so a rejected
                    // division returns 0 with no rollback needed.
                    if (!mbCheckOrderTypeDivision(oClientInfo, oSalesOrder))
                    {
                        string sMsg = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht verarbeitet werden!");
                        sMsg += StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Diese Belegart ist in dieser Betriebsstätte nicht zugelassen.");
                        oClientInfo.oErrors.bAdd(0, sMsg);
                        oSalesOrder.oMember.set_Prop("Message", sMsg);
                        return glSaveSalesOrderRet;
                    }
                    // The shipment position is added before the recalculation below, so the order
                    // totals include it.
                    SalesOrderTools.gbAutoAddShipmentPos(oClientInfo, oSalesOrder, oOrderType);
                }
                // Takes the snapshot that mRestoreOrderValues returns to on later failures. It
                // must come before the variant refresh and recalculation, which change the order.
                mBackupOrderValues(oClientInfo, oSalesOrder);
                // Variants are refreshed only for final saves and for orders that have not been
                // stored yet.
                if (bFinal || nOrderID == 0)
                    SalesOrderMethods.gbRefreshVariants(oClientInfo, oSalesOrder);
                SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);
                // Vor dem Schreiben Event Aufrufen
                bool bRes = true;
                string sEventMsg = "";
                // SaveStart is raised outside the transaction, so a veto here leaves the database
                // untouched. bFinal is passed to the handlers as integer text.
                bRes = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "SaveStart",
                    DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFinal)), oSalesOrder, ref sEventMsg);
                // Event messages are appended to Message, with a single space added first when
                // Message already holds text. The same pattern repeats after each later event.
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                }
                if (!bRes)
                    return glSaveSalesOrderRet;
                // Everything from here until the commit further down runs in one transaction. Each
                // failure return below rolls it back.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                sEventMsg = "";
                bRes = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Save",
                    DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFinal)), oSalesOrder, ref sEventMsg);
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                    // Resetting here keeps the Save message apart from the SaveFinal message. As a
                    // result, when Save itself vetoes, its text reaches Message only and not
                    // oErrors.
                    sEventMsg = "";
                }
                if (bRes && bFinal)
                    bRes = SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "SaveFinal", "", oSalesOrder, ref sEventMsg);
                // Event beenden
                if (!bRes)
                {
                    // Undoes everything done in the transaction so far and restores the
                    // pre-recalculation values. Then it raises SaveError with a wrapper carrying
                    // the order, the message and the final flag.
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    mRestoreOrderValues(oClientInfo, oSalesOrder);
                    if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                    {
                        oClientInfo.oErrors.bAdd(0, sEventMsg);
                        if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                    }
                    DynamicObject oEventObj = new DynamicObject();
                    oEventObj.set_Prop("Order", oSalesOrder);
                    oEventObj.set_Prop("Msg", sEventMsg);
                    oEventObj.set_Prop("Final", bFinal);
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "SaveError", "", oEventObj);
                    return glSaveSalesOrderRet;
                }
                // A handler can set ForceFinalSave to turn this save into a final one. The steps
                // gated earlier by bFinal, such as the division check, shipment position and
                // SaveFinal event, did not run for it.
                if (oSalesOrder.oMember.get_bProp("ForceFinalSave", false))
                    bFinal = true;
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                }
                // Read again because event handlers receive the order object and may have changed
                // it. From here on, nOrderID == 0 means "insert" for the rest of the method.
                nOrderID = oSalesOrder.oMember.get_lProp("OrderID", 0);
                // The write permission is checked for existing records on every save. A new
                // order has no entity yet to check against.
                if (nOrderID != 0)
                {
                    if (!EntityPermissions.gbGetEntityWritePermission(oClientInfo, "SalesOrders", nOrderID))
                    {
                        // This path rolls back but does not call mRestoreOrderValues, so the
                        // recalculated values stay on the object.
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        string sMsg = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht verarbeitet werden!");
                        sMsg += StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, diesen Datensatz zu schreiben.");
                        oClientInfo.oErrors.bAdd(0, sMsg);
                        oSalesOrder.oMember.set_Prop("Message", sMsg);
                        return glSaveSalesOrderRet;
                    }
                }
                int nID;
                if (nOrderID == 0)
                {
                    // A new ID is drawn and written into OrderID before the insert, so the header
                    // insert includes it. nOrderID deliberately stays 0, so later branches still
                    // recognise the insert case, while nID carries the real key.
                    nID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrders");
                    oSalesOrder.oMember.set_Prop("OrderID", nID);
                }
                else
                    nID = nOrderID;
                if (Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("Language", "")))
                    oSalesOrder.oMember.set_Prop("Language", oClientInfo.oClientProperties.sCurrentLanguage);
                // The SkipMandatoryProducts session flag is read once and cleared straight after,
                // so it only affects this one save.
                if (oClientInfo.oSessionCache.glGetValue("Sales", "Save", "SkipMandatoryProducts", 0) == 0)
                    SalesOrderMethods.gbSetProductProductsMandatory(oClientInfo, oSalesOrder);
                oClientInfo.oSessionCache.gbClearValue("Sales", "Save", "SkipMandatoryProducts");
                // Despite its name, dtOrderDate holds the booking date as it was before any
                // filling. It is used below to fill whichever date is missing.
                DateTime dtOrderDate = oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L));
                // If OrderDate is empty, it takes BookingDate, or else the client's booking date.
                // If BookingDate was empty, it then copies OrderDate. So with both empty, both end
                // up as the client's booking date, and with only OrderDate set, BookingDate
                // becomes that date.
                if (!DataTypeFunctions.gbDate(oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0L))))
                {
                    if (DataTypeFunctions.gbDate(dtOrderDate))
                        oSalesOrder.oMember.set_Prop("OrderDate", dtOrderDate);
                    else
                        oSalesOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
                }
                if (!DataTypeFunctions.gbDate(dtOrderDate))
                    oSalesOrder.oMember.set_Prop("BookingDate", oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0L)));
                // BookingPeriod is always derived from the final BookingDate. The currency check
                // below uses this period.
                oSalesOrder.oMember.set_Prop("BookingPeriod", Period.glDate2Period(oClientInfo, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L))));
                // Evlt. Liefertermin anpassen bei Final Save
                if (bFinal)
                {
                    // Origin 1 takes the latest position delivery date, 2 the earliest and 3 the
                    // booking date. Any other value leaves DeliveryDate as it is.
                    int nOrigin = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOrderDeliveryDateOrigin");
                    DateTime dtDelivery = DateTime.MinValue;
                    switch (nOrigin)
                    {
                        case 1:
                            // The search starts from MinValue, which equals the default
                            // DateTime(0L), so positions without a date never win here.
                            foreach (SalesOrderPos oPos3 in oSalesOrder.Positions)
                            {
                                if (oPos3.oMember.get_dtProp("DeliveryDate", new DateTime(0L)) > dtDelivery)
                                    dtDelivery = oPos3.oMember.get_dtProp("DeliveryDate", new DateTime(0L));
                            }
                            break;
                        case 2:
                            foreach (SalesOrderPos oPos3 in oSalesOrder.Positions)
                            {
                                // The MinValue test lets the first position seed the minimum.
                                // Without it, no real date could be smaller than the start value.
                                if (oPos3.oMember.get_dtProp("DeliveryDate", new DateTime(0L)) < dtDelivery || dtDelivery == DateTime.MinValue)
                                    dtDelivery = oPos3.oMember.get_dtProp("DeliveryDate", new DateTime(0L));
                            }
                            break;
                        case 3:
                            dtDelivery = oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L));
                            break;
                    }
                    // MinValue here means no position had a date, there were no positions, or the
                    // origin setting was not 1 to 3. In those cases the stored DeliveryDate is
                    // kept.
                    if (dtDelivery != DateTime.MinValue)
                        oSalesOrder.oMember.set_Prop("DeliveryDate", dtDelivery);
                }
                // Evlt. Währungskurs neuberechnen
                bool bCurrRate = false;
                // The rate is refreshed when the general setting asks for it on every save, or on
                // a final save whose rate is still 0.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrdersRefreshCurrRateAlways"))
                    bCurrRate = true;
                if (bFinal && oSalesOrder.oMember.get_dProp("CurrRate", 0d) == 0d)
                    bCurrRate = true;
                if (bCurrRate)
                {
                    // Even when a refresh was requested, gbRateNeeded for the currency and booking
                    // period can cancel it.
                    if (!Currencies.gbRateNeeded(oClientInfo, oSalesOrder.oMember.get_sProp("CurrUnit", ""),
                        oSalesOrder.oMember.get_lProp("BookingPeriod", 0)))
                        bCurrRate = false;
                }
                if (bCurrRate)
                {
                    oSalesOrder.oMember.set_Prop("CurrRate", Currencies.gdCurrRate(oClientInfo, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)), oSalesOrder.oMember.get_sProp("CurrUnit", ""), true));
                    // Recalculates again so that amounts reflect the new rate before they are
                    // written.
                    SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);
                }
                // Insert oder Update
                int nOldState = oSalesOrder.oMember.get_lProp("OrderState", 0);
                Recordset rs;
                string sSql;
                OrderStateLog oStateLog;
                if (nOrderID == 0)
                {
                    if (oSalesOrder.oMember.get_lProp("DivisionNr", 0) == 0)
                        oSalesOrder.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                    if (bFinal)
                    {
                        // A final insert gets a real order number and state 1. MainReferenceNumber
                        // defaults to that number when empty.
                        oSalesOrder.oMember.set_Prop("OrderNumber", SalesOrderMethods2.gsGetOrderNumber(oClientInfo, oSalesOrder));
                        oSalesOrder.oMember.set_Prop("OrderState", 1);
                        if (Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("MainReferenceNumber", "")))
                            oSalesOrder.oMember.set_Prop("MainReferenceNumber", oSalesOrder.oMember.get_sProp("OrderNumber", ""));
                    }
                    else
                    {
                        string sWith = "";
                        if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrdersNewNumberWithID"))
                            sWith = " (" + oSalesOrder.lOrderID + ") ";
                        // A non-final insert gets the placeholder initials + "*" + translated word
                        // + "*" (+ " (id) "). Its "initials*" prefix is what the final-save branch
                        // further down tests to decide whether a real number is still needed.
                        oSalesOrder.oMember.set_Prop("OrderNumber", oSalesOrder.oMember.get_sProp("OrderTypeInitials", "") + "*" + Dictionary.gsTranslate(oClientInfo, "neu") + "*" + sWith);
                    }
                    oSalesOrder.oMember.set_Prop("CreationDate", DateTime.Now);
                    oSalesOrder.oMember.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
                    // Both DATEV fields are set to null on every insert.
                    oSalesOrder.oMember.set_Prop("DATEVInvoice", null);
                    oSalesOrder.oMember.set_Prop("DATEVTransferDate", null);
                    // The condition "1=2" returns no rows. The recordset only supplies the table's
                    // columns for building the insert, with TmpXmlOrder excluded from it.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "*",
                        "tdSalesOrders", "1=2", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    string sFields = "", sValues = "";
                    DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSalesOrder.oMember, rs, "TmpXmlOrder", ref sFields, ref sValues);
                    rs.Close();
                    sSql = "INSERT INTO tdSalesOrders(" + sFields + ") VALUES(" + sValues + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSql);
                    // Every insert writes a "new" entry to the order state log.
                    oStateLog = new OrderStateLog(oClientInfo);
                    oStateLog.bInit(oSalesOrder);
                    oStateLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionNew);
                }
                else
                {
                    // sSql seeds the SET clause that gbBuildUpdateExpression receives by
                    // reference, with DivisionNr in its exclusion list. Only orders still in state
                    // 0 can change division. Otherwise the column is assigned to itself and keeps
                    // its stored value.
                    if (nOldState == 0)
                    {
                        if (oSalesOrder.oMember.get_lProp("DivisionNr", 0) == 0)
                            oSalesOrder.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                        sSql = "DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0);
                    }
                    else
                        sSql = "DivisionNr=DivisionNr";
                    oSalesOrder.oMember.set_Prop("ChangeDate", DateTime.Now);
                    oSalesOrder.oMember.set_Prop("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
                    if (bFinal)
                    {
                        string sNr = oSalesOrder.oMember.get_sProp("OrderNumber", "");
                        // cInitials stays empty when there is no number. Left of length 0 then
                        // yields "", so the empty-number case also matches the test below.
                        string cInitials = "";
                        if (Extensions.bIsNotNullOrEmpty(sNr))
                            cInitials = oSalesOrder.oMember.get_sProp("OrderTypeInitials", "") + "*";
                        // The order is renumbered when it has no number or still carries the
                        // placeholder prefix. For example, with initials "AB", the number
                        // "AB*new*" is replaced, while an assigned number not starting with "AB*"
                        // is kept.
                        if (Extensions.bIsNullOrEmpty(sNr) || StringFunctions.Left(sNr, StringFunctions.Len(cInitials)) == cInitials)
                        {
                            oSalesOrder.oMember.set_Prop("OrderNumber", SalesOrderMethods2.gsGetOrderNumber(oClientInfo, oSalesOrder));
                            if (Extensions.bIsNullOrEmpty(oSalesOrder.oMember.get_sProp("MainReferenceNumber", "")))
                                oSalesOrder.oMember.set_Prop("MainReferenceNumber", oSalesOrder.oMember.get_sProp("OrderNumber", ""));
                        }
                        oSalesOrder.oMember.set_Prop("OrderState", 1);
                        // Existing statistics and history rows are deleted before the final path
                        // adds them again, so a repeated final save does not count the order
                        // twice. The rollback restores them if the save fails.
                        if (oOrderType.lRevenueStat != 0)
                            SalesStat.gbDeleteSalesStat(oClientInfo, nOrderID);
                        SalesStat.gbDeleteSalesHistory(oClientInfo, nOrderID);
                    }
                    else
                    {
                        // A non-final save of an order that was already final (state > 0) marks it
                        // state 2. State 0 orders stay 0.
                        if (oSalesOrder.oMember.get_lProp("OrderState", 0) > 0)
                            oSalesOrder.oMember.set_Prop("OrderState", 2);
                    }
                    // Evlt. OrderStateLog schreiben
                    if (nOldState == 1 || nOldState == 3)
                    {
                        oSalesOrder.oMember.set_Prop("ApprovalLevelID", 0);
                        oStateLog = new OrderStateLog(oClientInfo);
                        oStateLog.bInit(oSalesOrder);
                        oStateLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionChange);
                    }
                    else if (nOldState == 0 || nOldState == 2)
                    {
                        if (oClientInfo.oSessionCache.glGetValue("Sales", "OrderStateLog", "Approval", 0) == 0)
                        {
                            if (oSalesOrder.oMember.get_lProp("ApprovalLevelID", 0) != 0)
                            {
                                oSalesOrder.oMember.set_Prop("ApprovalLevelID", 0);
                                oStateLog = new OrderStateLog(oClientInfo);
                                oStateLog.bInit(oSalesOrder);
                                oStateLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionChange);
                            }
                            else
                            {
                                oStateLog = new OrderStateLog(oClientInfo);
                                oStateLog.bInit(oSalesOrder);
                                oStateLog.bWriteIfNew(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionChange);
                            }
                        }
                    }
                    // Loads the stored row so the update expression can be built against the
                    // table's columns. OrderID, DivisionNr and TmpXmlOrder are excluded from it.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrders", "OrderID=" + nOrderID, "", "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oSalesOrder.oMember, rs, "OrderID,DivisionNr,TmpXmlOrder", ref sSql);
                    rs.Close();
                    // For a non-final save of a state-2 order, only OrderState is written to the
                    // header. The edited data reaches the database only as XML in TmpXmlOrder
                    // further down.
                    if (!bFinal && oSalesOrder.oMember.get_lProp("OrderState", 0) == 2)
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderState=2", "OrderID=" + nOrderID);
                    else
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", sSql, "OrderID=" + nOrderID);
                }
                if (nOrderID == 0)
                {
                    // Only a newly inserted order copies the type-8 document references of its
                    // source orders to its own ID. When the sanitised list is empty, nothing is
                    // inserted.
                    string sDocumentsSource = msOrderIDList(oSalesOrder.oMember.get_sProp("tmpOrderDocumentsSource", ""));
                    if (Extensions.bIsNotNullOrEmpty(sDocumentsSource))
                    {
                        sSql = "INSERT INTO tdDocumentReferences(DocumentID,ReferenceID,TypeID) " +
                                "SELECT DISTINCT DocumentID," + nID +
                                ",8  FROM tdDocumentReferences " +
                                " WHERE TypeID=8 AND ReferenceID IN (" + sDocumentsSource + ")";
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                    }
                }
                int nStateID;
                int i = 0;
                // PosIndex is renumbered 0..n-1 in collection order on every save. New positions
                // get an OrderPosID before either the XML or the detail rows are written, so both
                // carry the same IDs.
                foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                {
                    oPos.oMember.set_Prop("PosIndex", i);
                    i += 1;
                    if (oPos.oMember.get_lProp("OrderPosID", 0) == 0)
                        oPos.oMember.set_Prop("OrderPosID", RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos"));
                    // Positions marked with CombinationsMark 1 have their combination entries
                    // linked to the position's OrderPosID.
                    if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                        mbSetPosCombinationIDs(oClientInfo, oSalesOrder, oPos.oMember.get_lProp("OrderPosID", 0), oPos.Combinations, 0);
                }
                if (!bFinal)
                {
                    if (nOldState == 0)
                    {
                        // Nicht finale Speicherungen von Aufträgen mit Status 0 wurden noch nie geschrieben
                        // Hier werden die entfernt
                        for (int n = oSalesOrder.Positions.lCount() - 1; n >= 0; n += -1)
                        {
                            if (oSalesOrder.Positions[n].oMember.get_bProp("PosDeleted", false))
                                oSalesOrder.Positions.bRemove(n);
                        }
                    }
                    // Auftrag als XML schreiben
                    DataMethods2.gbUpdateMemo(oClientInfo, "tdSalesOrders", "TmpXmlOrder", oSalesOrder.sXmlOrder, "OrderID=" + nID);
                    // Finanzaufträge buchen
                    if (oOrderType.lFincancials != 0)
                    {
                        // On failure, the text of the first client error is appended to Message
                        // before the rollback and restore.
                        if (!SalesOrderFinancials.gbResetSalesOrderFinancials(oClientInfo, oSalesOrder, oOrderType))
                        {
                            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " " +
                                oClientInfo.oErrors.oItem(0).sText + "\\n");
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            mRestoreOrderValues(oClientInfo, oSalesOrder);
                            return glSaveSalesOrderRet;
                        }
                    }
                }
                else
                {
                    // Check, ob Auftrag bereit zum finalen Speichern resp. evlt. nicht finalen Speichern
                    if (!mbValidateOrder(oClientInfo, oSalesOrder, oOrderType, nOrderID == 0))
                    {
                        mRestoreOrderValues(oClientInfo, oSalesOrder);
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return glSaveSalesOrderRet;
                    }
                    // Auftragsstatus-History schreiben
                    oStateLog = new OrderStateLog(oClientInfo);
                    oStateLog.bInit(oSalesOrder);
                    oStateLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionSave);
                    // Addressen als tdSalesOrderAdditionalAddresses speichern
                    mbSaveAdditionalAddresses(oClientInfo, oSalesOrder);
                    // Attributes als tdAttributesAssignment speichern
                    mbSaveAttributes(oClientInfo, oSalesOrder, null);
                    // Evlt. StockSession anlegen
                    mbCreateStockSession(oClientInfo, oSalesOrder, oOrderType);
                    // Positionen schreiben
                    // warning: modifying oSalesOrder.Positions in foreach loop
                    Collection oPositions = new Collection();
                    // The copy is iterated, so mbSaveSalesOrderPos can change
                    // oSalesOrder.Positions without disturbing the enumeration. The first failing
                    // position aborts the whole save.
                    foreach (SalesOrderPos oPos in oSalesOrder.Positions)
                        oPositions.Add(oPos);
                    foreach (SalesOrderPos oPos in oPositions)
                        if (!mbSaveSalesOrderPos(oClientInfo, oSalesOrder, oPos, bFinal, oOrderType))
                        {
                            mRestoreOrderValues(oClientInfo, oSalesOrder);
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            return glSaveSalesOrderRet;
                        }
                    // evlt. ungültige Lagersitzungen löschen
                    mCheckStockSession(oClientInfo, oSalesOrder);
                    // Steuern schreiben
                    DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderTaxes", "OrderID=" + nID);
                    foreach (SalesOrderTax oTax in oSalesOrder.Taxes)
                        mbSaveSalesOrderTax(oClientInfo, oSalesOrder, oTax);
                    // Zahlungen schreiben
                    DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPayments", "OrderID=" + nID);
                    // The counter starts at 1 and is passed by reference, so
                    // mbSaveSalesOrderPayment can advance it. Without such changes, payments are
                    // numbered 1, 2, 3 and so on.
                    i = 1;
                    foreach (SalesOrderPayment oPayment in oSalesOrder.Payments)
                    {
                        mbSaveSalesOrderPayment(oClientInfo, oSalesOrder, oPayment, ref i);
                        i += 1;
                    }
                    // Im Auftrag StockSessionID wegschreiben
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "StockSessionID=" + oSalesOrder.oMember.get_lProp("StockSessionID", 0).ToString() +
                        ",TmpXmlOrder=Null", "OrderID=" + nID);
                    // evlt. Buchen auftragsstatus
                    mbSaveOrderState(oClientInfo, oSalesOrder, oOrderType);
                    // Evlt. Statistik
                    if (oOrderType.lRevenueStat != 0)
                    {
                        // A negative lRevenueStat is passed as the negative-statistics flag. Only
                        // a positive value marks the customer as active.
                        SalesStat.gbAddSalesStat(oClientInfo, nID, oOrderType.lRevenueStat < 0, oOrderType.lQuantityStat);
                        // Kunden evlt. als Aktiv kennzeichnen
                        if (oOrderType.lRevenueStat > 0)
                            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers",
                                "LastActivity=" + DataTools.gsDate2Sql(oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L))),
                                "CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0) +
                                " AND (LastActivity<" + DataTools.gsDate2Sql(oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L))) +
                                " OR LastActivity IS NULL)");
                    }
                    // Evlt. Historydaten schreiben
                    SalesStat.gbAddSalesHistory(oClientInfo, nID);
                    // Evlt. Finanzaufträge buchen
                    if (oOrderType.lFincancials != 0)
                    {
                        bool bReadyForFinancials;
                        // With no manual state, the order is always ready for financials.
                        // Otherwise the TransferAccounting column of that state decides. nOldState
                        // > 0 tells the posting whether the order was posted before.
                        nStateID = oSalesOrder.oMember.get_lProp("ManualOrderState", 0);
                        if (nStateID == 0)
                            bReadyForFinancials = true;
                        else
                            bReadyForFinancials = DataMethods.glGetDBValue(oClientInfo, "TransferAccounting", "tdSalesOrderStates", "StateID=" + nStateID, 0) != 0;
                        if (bReadyForFinancials)
                        {
                            if (!SalesOrderFinancials.gbAddSalesOrderFinancials(oClientInfo, oSalesOrder, nOldState > 0, oOrderType))
                            {
                                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                                mRestoreOrderValues(oClientInfo, oSalesOrder);
                                return glSaveSalesOrderRet;
                            }
                        }
                    }
                }
                // The order history is written for final and non-final saves alike.
                mbSaveOrderHistory(oClientInfo, nID);
                // Projektstamm evlt. schliessen, falls Status dies als neue Optionsmöglichkeit aktiv gemacht hat
                if (oSalesOrder.oMember.get_lProp("ProjectID", 0) > 0 && oOrderType.bCloseProjectPerProjectState)
                    DataMethods2.glDBUpdate(oClientInfo, "tdProjects", "IsCompleted=-1", "ProjectState IN (SELECT ProjectStateName FROM tdProjectStates WHERE CloseProjectOnSalesOrderSave=-1) " +
                        " AND " +
                        "ProjectID=" + oSalesOrder.oMember.get_lProp("ProjectID", 0));
                // Passes the state from before this save to the after-event handlers.
                oSalesOrder.oMember.set_Prop("tmpOldState", nOldState);
                sEventMsg = "";
                // This after-event still runs inside the transaction, so a veto here rolls back
                // all header and detail writes.
                bRes = SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Save",
                    DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFinal)), oSalesOrder, ref sEventMsg);
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                    sEventMsg = "";
                }
                if (bRes && bFinal)
                    bRes = SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "SaveFinal", "", oSalesOrder, ref sEventMsg);
                if (!bRes)
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    mRestoreOrderValues(oClientInfo, oSalesOrder);
                    if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                    {
                        oClientInfo.oErrors.bAdd(0, sEventMsg);
                        if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                    }
                    DynamicObject oEventObj = new DynamicObject();
                    oEventObj.set_Prop("Order", oSalesOrder);
                    oEventObj.set_Prop("Msg", sEventMsg);
                    oEventObj.set_Prop("Final", bFinal);
                    // A veto at this stage is reported through SaveError2, as opposed to SaveError
                    // for vetoes before the writes.
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "SaveError2", "", oEventObj);
                    return glSaveSalesOrderRet;
                }
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                }
                if (bFinal)
                    SalesOrderVersions.gbInserNewVersion(oClientInfo, oSalesOrder);
                int nNewOrderID = 0;
                // If the commit fails, nNewOrderID stays 0 and the method returns 0.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                    nNewOrderID = nID;
                int nStockSessionID = oSalesOrder.oMember.get_lProp("StockSessionID", 0);
                // mbSaveOnWarning was set at the start from Sales_SaveOnWarning. The stock session
                // is then processed after the commit, in batch mode and allowing negative stock,
                // so stock problems do not undo the saved order.
                if (bFinal && oSalesOrder.oMember.get_bProp("mbSaveOnWarning", false) && nStockSessionID != 0)
                {
                    dorrador.BusinessTasks.Stock.StockMain.StockSession oStockSession = new dorrador.BusinessTasks.Stock.StockMain.StockSession();
                    DynamicObject oStockSessionXml = oStockSession.oProperties;
                    oStockSessionXml.set_Prop("SessionID", nStockSessionID);
                    oStockSessionXml.set_Prop("SetNegative", true);
                    oStockSessionXml.set_Prop("BatchProcess", true);
                    // Starts as true, so a session that fails to load counts as an error. After
                    // processing, any session position in PosState 2 also counts as an error.
                    bool bStockError = true;
                    if (oStockSession.bLoad(oClientInfo, nStockSessionID))
                    {
                        oStockSession.bProcess(oClientInfo);
                        bStockError = DataMethods.glGetDBCount(oClientInfo, "tdStockSessionPos",
                            "SessionID=" + nStockSessionID + " and PosState = 2", "*") > 0;
                    }
                    if (bStockError)
                    {
                        string sStockErr = Dictionary.gsTranslate(oClientInfo, "Es sind Fehler bei der Lagerbuchung aufgetreten, bitte überprüfen Sie die Lagersitzung.");
                        // Collected client errors are appended when present. Otherwise a generic
                        // stock-booking message is used. The order ID is still returned.
                        if (oClientInfo.oErrors.lCount() > 0)
                            oSalesOrder.oMember.set_Prop("Message",
                                oSalesOrder.oMember.get_sProp("Message", "") + sStockErr + StringFunctions.vbCrLf() + oClientInfo.oErrors.sErrText() + "\\n");
                        else
                            oSalesOrder.oMember.set_Prop("Message",
                                oSalesOrder.oMember.get_sProp("Message", "")
                                + sStockErr + StringFunctions.vbCrLf() +
                                Dictionary.gsTranslate(oClientInfo, "Allgemeiner Fehler bei Lagerbuchung") + "\\n");
                    }
                }
                // Event zur Belegumwandlung
                if (bFinal && nID != 0)
                {
                    DynamicObject oEventParams = new DynamicObject();
                    // The net sum is gross minus tax: gross 119 with tax 19 gives 100. Both sums
                    // are then converted from the order's currency at its CurrRate before going
                    // into the workflow parameters.
                    decimal cOrderSum = oSalesOrder.oMember.get_cProp("OrderSumGross", 0
                        ) - oSalesOrder.oMember.get_cProp("TaxSum", 0);
                    decimal cOrderSumGross = oSalesOrder.oMember.get_cProp("OrderSumGross", 0);
                    cOrderSum = Currencies.gcCurrConvert(oClientInfo, cOrderSum, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)),
                        oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0d, true);
                    cOrderSumGross = Currencies.gcCurrConvert(oClientInfo, cOrderSumGross, oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0L)),
                        oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_dProp("CurrRate", 0), "", 0d, true);
                    oEventParams.set_Prop("EntityName", "SalesOrders");
                    oEventParams.set_Prop("RecordID", nID);
                    oEventParams.set_Prop("OrderTypeDesc", oSalesOrder.oMember.get_sProp("OrderTypeDesc", ""));
                    oEventParams.set_Prop("OrderSum", cOrderSum);
                    oEventParams.set_Prop("OrderSumGross", cOrderSumGross);
                    oEventParams.set_Prop("Matchcode", oSalesOrder.oMember.get_sProp("Matchcode", ""));
                    oEventParams.set_Prop("CustomerNumber", oSalesOrder.oMember.get_sProp("CustomerNumber", ""));
                    oEventParams.set_Prop("CustomerGroup", oSalesOrder.oMember.get_sProp("CustomerGroup", ""));
                    oEventParams.set_Prop("Country", oSalesOrder.oMember.get_sProp("Country", ""));
                    oEventParams.set_Prop("PostalCode", oSalesOrder.oMember.get_sProp("PostalCode", ""));
                    oEventParams.set_Prop("OrderDate", oSalesOrder.oMember.get_dtProp("OrderDate", new DateTime(0L)));
                    oEventParams.set_Prop("EmployeeID", oSalesOrder.oMember.get_lProp("EmployeeID", 0));
                    oEventParams.set_Prop("RepresentativeID", oSalesOrder.oMember.get_lProp("RepresentativeID", 0));
                    oEventParams.set_Prop("UserName", oSalesOrder.oMember.get_sProp("UserName", ""));
                    oEventParams.set_Prop("SalesDistrictID", oSalesOrder.oMember.get_lProp("SalesDistrictID", 0));
                    oEventParams.set_Prop("ShipmentCondition", oSalesOrder.oMember.get_sProp("ShipmentCondition", ""));
                    oEventParams.set_Prop("Taxation", oSalesOrder.oMember.get_sProp("Taxation", ""));
                    oEventParams.set_Prop("SalesOrderGroup", oSalesOrder.oMember.get_sProp("SalesOrderGroup", ""));
                    oEventParams.set_Prop("DivisionNr", oSalesOrder.oMember.get_lProp("DivisionNr", 0));
                    oEventParams.set_Prop("CentralTransactor", oSalesOrder.oMember.get_lProp("CentralTransactor", 0));

                    // The customer's print group is read from tdCustomers, because it is not a
                    // property of the order.
                    oEventParams.set_Prop("PrintGroupID", DataMethods.gsGetDBValue(oClientInfo, "PrintGroupID", "tdCustomers", "CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0).ToString()));

                    nStateID = oSalesOrder.oMember.get_lProp("ManualOrderState", 0);
                    // The parameters carry the manual state's description rather than its ID.
                    if (nStateID != 0)
                        oEventParams.set_Prop("ManualOrderState", DataMethods.gsGetDBValue(oClientInfo, "StateDesc", "tdSalesOrderStates", "StateID=" + nStateID));
                    DynamicObject oEventObj2 = new DynamicObject();
                    oEventObj2.set_Prop("Order", oSalesOrder);
                    oEventObj2.set_Prop("WorkflowParams", oEventParams);
                    // Handlers can adjust the parameter object before workflow event 100 is raised
                    // with it. The result of this event is not checked.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "SaveWorkflowEvent", "", oEventObj2);
                    WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 100, oEventParams);
                }
                sEventMsg = "";
                // AfterSave runs after the commit. Its result is ignored, and only its message is
                // appended to Message.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "AfterSave",
                    DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFinal)), oSalesOrder, ref sEventMsg);
                if (Extensions.bIsNotNullOrEmpty(sEventMsg))
                {
                    if (Extensions.bIsNotNullOrEmpty(oSalesOrder.oMember.get_sProp("Message", "")))
                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + " ");
                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sEventMsg);
                }
                glSaveSalesOrderRet = nNewOrderID;
                return glSaveSalesOrderRet;
            }
            catch (Exception e)
            {
                // Any exception is logged, the transaction rolled back and the order restored
                // before the exception is rethrown to the caller.
                oClientInfo.LogSysEvent("Error in glSaveSalesOrder: " + e.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                mRestoreOrderValues(oClientInfo, oSalesOrder);
                throw e;
            }
        }
    }
}
