/*
 * Keeps supplier open items in two tables: one row in tdOpenItemsCredMain per open item, holding
 * terms and running totals, and one row in tdOpenItemsCredSub for each invoice, payment,
 * exchange-rate correction, combine or clean posting. Every operation inserts or deletes sub rows,
 * re-sums the sub rows of each affected open item, and writes those sums and the Completed flag
 * back to the main row. Most operations also set OpenItemChanged=-1 on matching tdPaymentBatchPos
 * rows. Invoices enter through gbAddEditOpenItem, which hands unmatched items to gbAddNewOpenItem,
 * and payments enter through the gbAddPaymentEx overload chain. gbDeleteOpenItem, gbDeleteCombine
 * and gbDeleteClean remove postings and recompute the totals; amounts are tracked both in the
 * item's own currency and in the internal currency.
 */
using System;
using System.Collections.Generic;



using dorrador.Sys.Data;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Functions for Open Item Accounting
    /// </summary>
    public class OICredAccounting
    {
        /// <summary>
        /// Adds a new Open Item
        /// </summary>
        /// <param name="oClientInfo">Client Info</param>
        /// <param name="oOpenItem">Open Item</param>
        /// <param name="sError">Error Label</param>
        /// <returns>Operation successful</returns>
        public static bool gbAddNewOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, ref string sError)
        {
            // Passes bCreateNullOP as false, so an item whose cInvoice is 0 is skipped and
            // reported as success with no row written.
            return gbAddNewOpenItem(oClientInfo, oOpenItem, ref sError, false);
        }

        /// <summary>
        /// Adds a new Open Item
        /// </summary>
        /// <param name="oClientInfo">Client Info</param>
        /// <param name="oOpenItem">Open Item</param>
        /// <param name="sError">Error Label</param>
        /// <param name="bCreateNullOP">Create Open Item even when invoiced amount is 0</param>
        /// <returns>Operation successful</returns>
        public static bool gbAddNewOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, ref string sError, bool bCreateNullOP)
        {
            string sSQL;
            int lOpenItemID;
            // Stays 0 when no sub row is inserted, and that 0 is what after-event handlers receive
            // as OpenItemSubID.
            int lOpenItemSubID = 0;
            // Set only once BeginTrans has run, so the catch block rolls back only a transaction
            // this method opened. An exception thrown while the ID is drawn or the SQL is built
            // propagates without any rollback.
            bool bTransactional = false;


            try
            {
                // Early success with nothing written. In this case oOpenItem.lOpenItemID keeps its
                // old value, and the return value alone cannot tell this case apart from a real
                // insert.
                if (oOpenItem.cInvoice == 0 && !bCreateNullOP)
                {
                    return true;
                }

                // The main row key comes from RecordID, not from the database, and is drawn before
                // the transaction starts.
                lOpenItemID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredMain");

                // SupplierID is filled from oOpenItem.lAccountID. SumInvoiced and
                // SumInvoicedInternal start at the invoice amounts. No paid, discount or completed
                // columns are listed, so the insert does not set them.
                sSQL = "INSERT INTO tdOpenItemsCredMain" +
                    " (OpenItemID, OpenItemNr," +
                    " BookingID, BookingSource, DivisionNr, Period, SupplierID, InitialDate, AddressID, DocumentNr," +
                    " DueDate, DueDateCashDiscount1, DueDateCashDiscount2," +
                    " PaymentCondition, CollectionType, PaymentTarget, CashDiscountDuration1, CashDiscountDuration2," +
                    " CashDiscountPercentage1, CashDiscountPercentage2," +
                    " RepresentativeID, CurrUnit, SumInvoiced, SumInvoicedInternal, TaxKey, HasSumCashDiscountable, SumInvoicedCashDiscountable, InitialPurchaseOrderID)";

                // Values must stay in the same order as the column list above. Strings and dates
                // pass through the DataTools helpers, decimals through DataTypeFunctions.Str, and
                // integers are appended as they are. mlGetInitialPurchaseOrderID may run its own
                // query here, before the transaction is open.
                sSQL += " VALUES (" + lOpenItemID +
                    " , " + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) +
                    ", " + oOpenItem.lBookingID + ", " + oOpenItem.lBookingSource + ", " + oOpenItem.lDivisionNr + ", " + oOpenItem.lPeriod + ", " + oOpenItem.lAccountID + ", " + DataTools.gsDate2Sql(oOpenItem.dtInitialDate) + ", " + oOpenItem.lAddressID + ", " + DataTools.gsStr2Sql(oOpenItem.sDocumentNr) +
                    ", " + DataTools.gsDate2Sql(oOpenItem.dtDueDate) + ", " + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount1) + ", " + DataTools.gsDate2Sql(
                    oOpenItem.dtDueDateCashDiscount2) +
                    ", " + oOpenItem.lPaymentCondition + ", " + DataTools.gsStr2Sql(oOpenItem.sCollectionType) + ", " + oOpenItem.lPaymentTarget + ", " + oOpenItem.lCashDiscountDuration1 + ", " +
                    oOpenItem.lCashDiscountDuration2 +
                    ", " + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage1) + ", " + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage2) +
                    ", " + oOpenItem.lRepresentativeID + ", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) +
                    ", " + DataTypeFunctions.Str(oOpenItem.cInvoice) + ", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal) +
                    ", " + oOpenItem.lTaxKey + "," + oOpenItem.lHasSumCashDiscountable + "," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable)+","+mlGetInitialPurchaseOrderID(oClientInfo, oOpenItem)+")";

                // The transaction covers both inserts and the after-event, so a handler that
                // cancels undoes the main row and the sub row together.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                bTransactional = true;

                DataMethods2.glDBExecute(oClientInfo, sSQL);

                // The first sub row is written only for a nonzero invoice. With bCreateNullOP true
                // and cInvoice 0, the main row exists with no sub rows at all.
                if (oOpenItem.cInvoice != 0)
                {
                    lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");

                    sSQL = "INSERT INTO tdOpenItemsCredSub" +
                    " (OpenItemSubID, OpenItemID," +
                    " BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, CurrUnitExternal, Invoiced, InvoicedInternal,InvoicedExternal,HasSumCashDiscountable, SumInvoicedCashDiscountable)";

                    // The first sub row mirrors the main row totals. For cInvoice 100 and
                    // cInvoiceInternal 92, it gets Invoiced 100, InvoicedExternal 100 and
                    // InvoicedInternal 92, with CurrUnitExternal set to the item's currency.
                    sSQL += " VALUES (" + lOpenItemSubID + ", " + lOpenItemID +
                        ", " + oOpenItem.lBookingID + ", " + oOpenItem.lBookingSource + ", " + DataTools.gsStr2Sql(oOpenItem.sDocumentNr) + ", " + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate) + ", " + DataTools.gsDate2Sql(oOpenItem.dtBookingDate) + ", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) +
                        ", " + DataTypeFunctions.Str(oOpenItem.cInvoice) + ", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal) + "," + DataTypeFunctions.Str(oOpenItem.cInvoice) + "," + oOpenItem.lHasSumCashDiscountable + "," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable) + ")";


                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                // Hands the new IDs to the "OpenItemCredAccounting"/"AddNewOpenItem" after-event.
                // A handler can set Cancel on this object to veto the insert.
                var oDynRet = new DynamicObject();
                oDynRet.set_Prop("OpenItemID", lOpenItemID);
                oDynRet.set_Prop("OpenItemSubID", lOpenItemSubID);

                SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemCredAccounting", "AddNewOpenItem", "", oDynRet);
                // On Cancel the whole insert is rolled back and false is returned;
                // oOpenItem.lOpenItemID is not touched.
                if (oDynRet.get_bProp("Cancel", false))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }

                // The new ID is written back into oOpenItem only after a successful commit. A
                // failed commit returns false and leaves the caller's object unchanged.
                if (oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
                {
                    oOpenItem.lOpenItemID = lOpenItemID;
                    return true;
                }
                else
                    return false;
            }
            catch (Exception e)
            {
                // Logs the error, rolls back only if a transaction was opened, and rethrows, so
                // callers see the exception rather than a false return.
                oClientInfo.LogSysEvent("Error in gbAddNewOpenItem: " + e.Message);
                if (bTransactional)
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw e;
            }
        }





        public static bool gbAddEditOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, int lRefBookingID, ref string sError)
        {
            // lRefOpenItemID 0 makes the lookup match on booking and open item number instead of
            // on a direct ID.
            return gbAddEditOpenItem(oClientInfo, oOpenItem, lRefBookingID, ref sError, 0);
        }

        //lRefOpenItemID references the Open Item directly by its ID
        public static bool gbAddEditOpenItem(ClientInfo oClientInfo, OpenItem oOpenItem, int lRefBookingID, ref string sError, int lRefOpenItemID)
        {
            Recordset orsDB;
            string sSQL;
            string sCurrUnitOriginal;
            int lOpenItemID;
            // Stays 0 unless the purchase order found by the main row's BookingID has a numeric
            // CurrRate. It is then passed as the target rate when the invoice is converted into
            // the main row's currency.
            double dCurrRateSumInvoiced = 0;
            int lOpenItemSubID;
            bool bCompleted;
            // Becomes true only in the branch that inserts a sub row. When the converted amount is
            // 0, the totals update below runs outside any transaction.
            bool bTransactional = false;
            decimal cCurrAmt;
            int lOIBookingID;

            // In the create path this carries gbAddNewOpenItem's result. In the update path it is
            // the commit result, or true when no transaction was opened.
            bool bAdded = false;

            try
            {
                // Lookup precedence: a nonzero lRefOpenItemID wins. Otherwise the filter uses
                // BookingID, OpenItemNr and BookingSource, where BookingID is the item's own
                // lBookingID when lRefBookingID is 0 and lRefBookingID otherwise. For example,
                // lRefBookingID 0, lBookingID 55 and source 0 give a filter on BookingID 55 and
                // BookingSource 0.
                if (lRefOpenItemID != 0)
                    sSQL = "OpenItemID=" + lRefOpenItemID;
                else if (lRefBookingID == 0)
                    sSQL = "BookingID=" + oOpenItem.lBookingID + " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=" + oOpenItem.lBookingSource;
                else
                    sSQL = "BookingID=" + lRefBookingID + " AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=" + oOpenItem.lBookingSource;

                orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID, HasSumCashDiscountable, SumInvoicedCashDiscountable", "tdOpenItemsCredMain", sSQL, "", "", wfEnumDataSources.wfDataSourceData);
                //Wenn kein OP gefunden wurde über eine Buchung suchen
                if (orsDB.EOF && lRefOpenItemID == 0 && oOpenItem.lBookingSource == 0)
                {
                    sSQL = "BookingID=0 AND OpenItemNr=" + DataTools.gsStr2Sql(oOpenItem.sOpenItemNr) + " AND BookingSource=0 AND SupplierID=" + oOpenItem.lAccountID;
                    orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID, CurrUnit, BookingID, HasSumCashDiscountable, SumInvoicedCashDiscountable", "tdOpenItemsCredMain", sSQL, "", "", wfEnumDataSources.wfDataSourceData);
                }

                // Creation goes through the three-argument gbAddNewOpenItem, so an unmatched item
                // with a zero invoice creates nothing and still yields true.
                if (orsDB.EOF)
                    //No Open Item exists, so create a new one
                    bAdded = gbAddNewOpenItem(oClientInfo, oOpenItem, ref sError);
                else
                //Open Item already exists. Update Data, add new Record to OpenItemSub
                {
                    // Currency, ID and stored BookingID are copied out before orsDB is reused for
                    // the purchase order query. lOIBookingID later decides whether the booking
                    // link is written.
                    sCurrUnitOriginal = orsDB.get_Fields("CurrUnit").sValue;
                    lOpenItemID = orsDB.get_Fields("OpenItemID").lValue;
                    lOIBookingID = orsDB.get_Item("BookingID").lValue;

                    // The OrderID argument is read from the main row recordset before orsDB is
                    // replaced by the result, so the main row's BookingID serves as the purchase
                    // order ID.
                    orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "CurrRate", "tdPurchaseOrders", "OrderID=" + orsDB.get_Fields("BookingID").lValue, "", "", wfEnumDataSources.wfDataSourceData);
                    if (!orsDB.EOF)
                    {
                        if (DataTypeFunctions.IsNumeric(orsDB.get_Fields("CurrRate").Value))
                            dCurrRateSumInvoiced = orsDB.get_Fields("CurrRate").dValue;
                    }
                    orsDB.Close();

                    //In welche Währung ist der bereits aufgelaufene Betrag umbewertet worden?
                    if (sCurrUnitOriginal == oOpenItem.sCurrUnit)
                        cCurrAmt = oOpenItem.cInvoice;
                    else if (sCurrUnitOriginal == Currencies.gsCurrUnitInternal(oClientInfo, oOpenItem.lPeriod))
                        cCurrAmt = oOpenItem.cInvoiceInternal;
                    else
                        cCurrAmt = Currencies.gcCurrConvert(oClientInfo, oOpenItem.cInvoice, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, oOpenItem.dCurrRate, sCurrUnitOriginal, dCurrRateSumInvoiced, true);

                    //Buchung und OP werden in einer Währung behandelt
                    if (cCurrAmt != 0)
                    {

                        //Add new Record to OpenItemCredSub
                        lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");
                        // cCurrAmt, chosen just above, is the invoice in the main row's currency.
                        // It is the item's amount when the currencies match, the internal amount
                        // when the main row is kept in the internal currency of oOpenItem.lPeriod,
                        // and otherwise a conversion using the purchase order rate. A zero
                        // cCurrAmt inserts nothing.
                        sSQL = "INSERT INTO tdOpenItemsCredSub" +
                        " (OpenItemSubID, OpenItemID," +
                        " BookingID, BookingSource, DocumentNr, DocumentDate, BookingDate, CurrUnitExternal, Invoiced, InvoicedInternal,InvoicedExternal,HasSumCashDiscountable, SumInvoicedCashDiscountable)";

                        // Invoiced takes the amount in the main row's currency, InvoicedExternal
                        // the booking's own amount, and CurrUnitExternal the booking currency. For
                        // a main row in internal currency and a booking of 100 foreign with 92
                        // internal, this writes Invoiced 92, InvoicedInternal 92 and
                        // InvoicedExternal 100.
                        sSQL += " VALUES (" + lOpenItemSubID + ", " + lOpenItemID +
                            ", " + oOpenItem.lBookingID + ", " + oOpenItem.lBookingSource + ", " + DataTools.gsStr2Sql(oOpenItem.sDocumentNr) + ", " + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate) + ", " + DataTools.gsDate2Sql(oOpenItem.dtBookingDate) + ", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) +
                            ", " + DataTypeFunctions.Str(cCurrAmt) + ", " + DataTypeFunctions.Str(oOpenItem.cInvoiceInternal) + "," + DataTypeFunctions.Str(oOpenItem.cInvoice) + "," + oOpenItem.lHasSumCashDiscountable + "," + DataTypeFunctions.Str(oOpenItem.cSumInvoicedCashDiscountable) + ")";

                        // The transaction is opened only here, after the sub row SQL is ready. The
                        // totals update and its commit further down depend on bTransactional being
                        // set.
                        oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                        bTransactional = true;

                        DataMethods2.glDBExecute(oClientInfo, sSQL);

                        // Kursdifferenz bei Rückabwicklung bestimmen
                        //addierter cCurrAmt kann im Rückabwicklungsfall negativ werden!
                        //dabei ist zu unterscheiden, ob es auf der Währungsseite passiert ist, oder nur auf interner Seite.
                        if (cCurrAmt < 0)
                        {
                            // A negative amount comes from a reversal. Correction is needed only
                            // when the booking is in a foreign currency that is also the main
                            // row's currency, because the internal side of such an item has
                            // already been revalued.
                            string sInternalCurr = Currencies.gsCurrUnitInternal(oClientInfo, oOpenItem.lPeriod);

                            //OP wird von einer Fremdwährung abgewickelt. OP wird in Landeswährung umbewertet, Buchung in Fremdwährung.
                            //Da der OP bereits vor der Rückabwicklung umbewertet wurde, fehlt an dieser Stelle noch die Umbewertung durch diese Abwicklung
                            if (oOpenItem.sCurrUnit != sInternalCurr && sCurrUnitOriginal == oOpenItem.sCurrUnit)
                            {
                                decimal cInvoicedDiff;
                                double dCurrRateSum;
                                int lSubID;

                                // The correction row's document number is the booking's number
                                // plus a translated marker, cut to 50 characters, so long numbers
                                // lose the end of the marker.
                                string sDocumentNr = oOpenItem.sDocumentNr + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
                                sDocumentNr = StringFunctions.Left(sDocumentNr, 50);

                                // These main row totals still exclude the sub row just inserted,
                                // because the main row is only re-summed further down.
                                orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "InitialDate,SumInvoiced,SumInvoicedInternal", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
                                //OP-Betrag für Berechnung der überzähligen Kursdifferenz
                                if (!orsDB.EOF)
                                {
                                    // The rate is derived from the item's SumInvoiced and
                                    // SumInvoicedInternal, that is, from what was booked so far,
                                    // dated by the document date.
                                    dCurrRateSum = Currencies.gdCalcCurrRate(oClientInfo, oOpenItem.dtDocumentDate, sCurrUnitOriginal, orsDB.get_Item("SumInvoiced").cValue, orsDB.get_Item("SumInvoicedInternal").cValue);

                                    // Converts the negative amount at that derived rate into the
                                    // internal currency (empty target) and subtracts the booking's
                                    // own internal amount. If -100 converts to -90 and
                                    // cInvoiceInternal is -95, the difference is -90 - (-95) = 5.
                                    cInvoicedDiff = Currencies.gcCurrConvert(oClientInfo, cCurrAmt, oOpenItem.dtBookingDate, oOpenItem.sCurrUnit, dCurrRateSum, "", 0, true);
                                    cInvoicedDiff -= oOpenItem.cInvoiceInternal;


                                    // A zero difference adds no row. Otherwise the difference is
                                    // posted so that the item's internal invoiced total follows
                                    // the derived rate rather than the booking's rate.
                                    if (cInvoicedDiff != 0)
                                    {
                                        lSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");

                                        sSQL = "INSERT INTO tdOpenItemsCredSub" +
                                        " (OpenItemSubID, OpenItemID," +
                                        " BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, InvoicedInternal, CurrUnitExternal, InvoicedExternal, AccountID, DocumentNr)";

                                        // The correction row carries only InvoicedInternal. Payed,
                                        // CashDiscount, InvoicedExternal and AccountID are 0, and
                                        // no Invoiced column is written, so the foreign totals
                                        // stay unchanged.
                                        sSQL += " VALUES (" + lSubID + ", " + lOpenItemID +
                                           ", " + oOpenItem.lBookingID + ", " + oOpenItem.lBookingSource + ", " + DataTools.gsDate2Sql(oOpenItem.dtBookingDate) + ", " + DataTools.gsDate2Sql(oOpenItem.dtDocumentDate) + ", 0, 0, " + DataTypeFunctions.Str(cInvoicedDiff) +
                                           ", " + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) + ", 0, " + 0 + ", " + DataTools.gsStr2Sql(sDocumentNr) + ")";


                                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                                    }
                                }
                            }
                        }
                    }

                    //Update Sum Amounts
                    sSQL = "SELECT Sum(Invoiced) AS SumInvoiced, Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(InvoicedInternal) AS SumInvoicedInternal, Sum(PayedInternal) AS SumPayedInternal, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Count(*) AS CountSub FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID;

                    // The query has no GROUP BY, so it returns one row even when sums are null.
                    // CountSub includes the rows inserted above.
                    orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    // Completed holds when the internal invoiced total equals the internal paid
                    // total, or when the foreign invoiced total equals paid plus cash discount.
                    // For example, Invoiced 100, Payed 97 and CashDiscount 3 count as completed.
                    bCompleted = orsDB.get_Fields("SumInvoicedInternal").cValue == orsDB.get_Fields("SumPayedInternal").cValue || orsDB.get_Fields("SumInvoiced").cValue == orsDB.get_Fields("SumPayed").cValue + orsDB.get_Fields("SumCashDiscount").cValue;

                    //Berechne den skontierfähigen Teil des OP
                    int lHasSumCashDiscountable = 0;
                    decimal cSumInvoicedCashDiscountable = 0;
                    // Recomputes the discountable part from all sub rows, so the value the caller
                    // passed on oOpenItem is not written to the main row in this path.
                    gGetSumCashDiscountable(oClientInfo, lOpenItemID, ref lHasSumCashDiscountable, ref cSumInvoicedCashDiscountable);

                    // Payment terms and tax key are overwritten from oOpenItem on every call.
                    // Every total comes from the fresh re-sum, never from an increment.
                    sSQL = "UPDATE tdOpenItemsCredMain SET DueDate=" + DataTools.gsDate2Sql(oOpenItem.dtDueDate) + ", DueDateCashDiscount1=" + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount1) +
                        ", DueDateCashDiscount2=" + DataTools.gsDate2Sql(oOpenItem.dtDueDateCashDiscount2) + ", PaymentCondition=" + oOpenItem.lPaymentCondition + ", CollectionType=" + DataTools.gsStr2Sql(oOpenItem.sCollectionType) +
                        ", PaymentTarget=" + oOpenItem.lPaymentTarget + ", CashDiscountDuration1=" + oOpenItem.lCashDiscountDuration1 + ", CashDiscountDuration2=" + oOpenItem.lCashDiscountDuration2 +
                        ", CashDiscountPercentage1=" + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage1) + ", CashDiscountPercentage2=" + DataTypeFunctions.Str(oOpenItem.cCashDiscountPercentage2) +
                        ", HasSumCashDiscountable=" + lHasSumCashDiscountable + ", SumInvoicedCashDiscountable=" + DataTypeFunctions.Str(cSumInvoicedCashDiscountable) +
                        ", SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) +
                        ", SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ", SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                        ", SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) + ", SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                        ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) +
                        ", Completed=" + DataTypeFunctions.glCInt(bCompleted) + ", TaxKey=" + oOpenItem.lTaxKey;

                    //nur bei erster Buchung InitialDate etc. updaten, da sonst Blocking Error auftreten kann
                    if (orsDB.get_Fields("CountSub").lValue == 1)
                        sSQL += ", Period=" + oOpenItem.lPeriod + ", InitialDate=" + DataTools.gsDate2Sql(oOpenItem.dtInitialDate) + ", CurrUnit=" + DataTools.gsStr2Sql(oOpenItem.sCurrUnit) + ", RepresentativeID=" + oOpenItem.lRepresentativeID;

                    //nur schreiben, falls noch nicht gesetzt
                    if (lOIBookingID == 0)
                        sSQL += ", BookingSource=" + oOpenItem.lBookingSource + ", BookingID=" + oOpenItem.lBookingID;

                    // Before the WHERE clause, Period, InitialDate, CurrUnit and RepresentativeID
                    // are added only when exactly one sub row exists. BookingSource and BookingID
                    // are added only when the stored BookingID was 0, as with a row found by the
                    // fallback lookup.
                    sSQL += " WHERE OpenItemID=" + lOpenItemID;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                    // Marks every payment batch position of this item as changed, so batches built
                    // on the old totals can notice the difference.
                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);

                    // Without a transaction (the zero-amount case) the updates have already taken
                    // effect, so the result is simply true.
                    if (bTransactional)
                        bAdded = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                    else
                        bAdded = true;
                }

                return bAdded;
            }
            catch (Exception e)
            {
                // Same pattern as gbAddNewOpenItem: log, roll back only an open transaction, and
                // rethrow.
                oClientInfo.LogSysEvent("Error in gbAddEditOpenItem: " + e.Message);
                if (bTransactional)
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw e;
            }
        }

        /// <summary>
        /// Sets lHasSumCashDiscountable to -1 and sums SumInvoicedCashDiscountable only when no sub
        /// row with a positive Invoiced has HasSumCashDiscountable null or 0. If any such row
        /// exists, both outputs are 0. With no positive-invoice rows at all, the flag becomes -1
        /// and the sum uses gcGetDBValuePQ's default argument of 0.
        /// </summary>
        private static void gGetSumCashDiscountable(ClientInfo oClientInfo, int lOpenItemID, ref int lHasSumCashDiscountable, ref decimal cSumInvoicedCashDiscountable)
        {
            // The filter is parameterised through @OpenItemID. gsClauseAnd appends the
            // null-or-zero test only for the existence check; the sum uses the plain filter.
            string sCondition = "OpenItemID=@OpenItemID AND Invoiced>0";
            QueryParams oQP = new QueryParams("OpenItemID", lOpenItemID);
            //Gibt es Positions, bei den  HasSumCashDiscountable NULL oder 0 ist?
            if (DataMethods.gbDBExistsPQ(oClientInfo, "OpenItemID", "tdOpenItemsCredSub", sCondition.gsClauseAnd("ISNULL(HasSumCashDiscountable,0)=0"), oQP, wfEnumDataSources.wfDataSourceData))
            {
                lHasSumCashDiscountable = 0;
                cSumInvoicedCashDiscountable = 0;
            }
            else
            {
                lHasSumCashDiscountable = -1;
                cSumInvoicedCashDiscountable = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(SumInvoicedCashDiscountable)", "tdOpenItemsCredSub", sCondition, oQP, 0, wfEnumDataSources.wfDataSourceData);
            }
        }

        public static bool gbDeleteOpenItem(ClientInfo oClientInfo, int lBookingID, bool bDeleteMain, ref string sError)
        {
            // Uses BookingSource 0 for the lookup and delete.
            return gbDeleteOpenItem(oClientInfo, lBookingID, bDeleteMain, ref sError, 0);
        }

        public static bool gbDeleteOpenItem(ClientInfo oClientInfo, int lBookingID, bool bDeleteMain, ref string sError, int lBookingSource)
        {
            Recordset orsDB;
            Recordset orsDBTmp;
            string sSQL;
            int lOpenItemID;
            bool bCompleted;
            string sIDs = "";
            bool bChecked;
            bool bTransactional = false;

            try
            {
                // The affected open items are read before the delete, because afterwards nothing
                // links them to the booking. An item with several sub rows from this booking
                // appears once per row, so the loop handles it more than once.
                sSQL = "SELECT OpenItemID FROM tdOpenItemsCredSub WHERE BookingID=" + lBookingID + " AND BookingSource=" + lBookingSource;
                orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

                // Returns true when the booking has no sub rows, without opening a transaction.
                if (orsDB.EOF)
                    //No record in OpenItemCredSub exists, nothing to update
                    return true;

                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                bTransactional = true;

                // Delete Record in tdOpenItemsCredSub with BookingID
                DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsCredSub", "BookingID=" + lBookingID + " AND BookingSource=" + lBookingSource);

                while (!orsDB.EOF)
                {
                    lOpenItemID = orsDB.get_Item("OpenItemID").lValue;

                    //Update Sum Amounts
                    sSQL = "SELECT Sum(Invoiced) AS SumInvoiced, Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(InvoicedInternal) AS SumInvoicedInternal, Sum(PayedInternal) AS SumPayedInternal, Sum(CashDiscountInternal) AS SumCashDiscountInternal, OpenItemID FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID + " GROUP BY OpenItemID";
                    // Unlike the other re-sums, this one uses GROUP BY, so it returns no row when
                    // the item has no sub rows left. That drives the zeroing branch below.
                    orsDBTmp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);


                    if (!orsDBTmp.EOF)
                    {
                        // Same two-way completion test as in gbAddEditOpenItem, applied to the
                        // remaining sub rows.
                        bCompleted = orsDBTmp.get_Fields("SumInvoicedInternal").cValue == orsDBTmp.get_Fields("SumPayedInternal").cValue || orsDBTmp.get_Fields("SumInvoiced").cValue == orsDBTmp.get_Fields("SumPayed").cValue + orsDBTmp.get_Fields("SumCashDiscount").cValue;

                        //Berechne den skontierfähigen Teil des OP
                        int lHasSumCashDiscountable = 0;
                        decimal cSumInvoicedCashDiscountable = 0;
                        gGetSumCashDiscountable(oClientInfo, lOpenItemID, ref lHasSumCashDiscountable, ref cSumInvoicedCashDiscountable);

                        sSQL = "UPDATE tdOpenItemsCredMain SET SumInvoiced=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumInvoiced").cValue) +
                            ", SumPayed=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumPayed").cValue) + ", SumCashDiscount=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumCashDiscount").cValue) +
                            ", SumInvoicedInternal=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumInvoicedInternal").cValue) + ", SumPayedInternal=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumPayedInternal").cValue) +
                            ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDBTmp.get_Fields("SumCashDiscountInternal").cValue) +
                            ", Completed=" + DataTypeFunctions.glCInt(bCompleted) +
                            ", HasSumCashDiscountable=" + lHasSumCashDiscountable +
                            ", SumInvoicedCashDiscountable=" + DataTypeFunctions.Str(cSumInvoicedCashDiscountable) +
                            " WHERE OpenItemID=" + lOpenItemID;

                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                    else
                    {
                        // An item with no sub rows left is zeroed and written with Completed=-1.
                        sSQL = "UPDATE tdOpenItemsCredMain SET SumInvoiced=0, SumPayed=0, SumCashDiscount=0, SumInvoicedInternal=0, SumPayedInternal=0, SumCashDiscountInternal=0, Completed=-1, HasSumCashDiscountable=0, SumInvoicedCashDiscountable=0 WHERE OpenItemID=" + lOpenItemID;

                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }

                    // Detaches the main row from the booking by resetting BookingID to 0, and only
                    // if it pointed at this booking and source. This keeps source-0 items findable
                    // by gbAddEditOpenItem's fallback lookup.
                    DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredMain", "BookingID=0", "BookingID=" + lBookingID + " AND BookingSource=" + lBookingSource + " AND OpenItemID=" + lOpenItemID);


                    // Payment batch positions with ProcessFlag 2 keep the item alive: they are
                    // only flagged as changed. Items without such positions are collected for the
                    // deletions below.
                    bChecked = DataMethods.gbDBExists(oClientInfo, "*", "tdPaymentBatchPos", "ProcessFlag=2 AND OpenItemID=" + lOpenItemID, wfEnumDataSources.wfDataSourceData);

                    if (bChecked)
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);
                    }
                    else
                    {
                        // Builds a comma list of IDs, for example "12,15", for the IN clauses
                        // below. A repeated item appears twice, which the IN clause tolerates.
                        if (sIDs.bIsNotNullOrEmpty())
                            sIDs += ",";
                        sIDs += lOpenItemID;
                    }
                    orsDB.MoveNext();
                }

                // Main rows are deleted only on request, only for collected items, and only when
                // no sub row remains. An item that still has payments survives even if its invoice
                // was removed.
                if (bDeleteMain && sIDs.bIsNotNullOrEmpty())
                    DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsCredMain", "OpenItemID IN (" + sIDs + ") AND NOT EXISTS(SELECT OpenItemID FROM tdOpenItemsCredSub " + " WHERE tdOpenItemsCredSub.OpenItemID=tdOpenItemsCredMain.OpenItemID)");


                // Removes batch positions for the collected items except those with ProcessFlag 2.
                // None exist for these items, given the check above.
                if (sIDs.bIsNotNullOrEmpty())
                    DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatchPos", "ProcessFlag<>2 AND OpenItemID IN (" + sIDs + ")");

                // bTransactional is always true at this point, so the method returns the commit
                // result.
                if (bTransactional)
                    return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                else
                    return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("Error in gbDeleteOpenItem: " + e.Message);
                if (bTransactional)
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw e;
            }
        }

        /// <summary>
        /// Reads payment rows from form-style XML fields suffixed _R0 to _R9 and books each valid
        /// row through gbAddPaymentEx inside one outer transaction.
        /// </summary>
        public static bool gbAddPaymentsBatch(ClientInfo oClientInfo, string sXmlValues)
        {
            try
            {
                int lOpenItemID;
                DateTime dtPaymentDate;
                string sCurrUnitExternal;
                decimal cPayment, cCashDiscount;
                bool bCompleted;
                int lAccountID;

                XmlDocument oXmlDoc = new XmlDocument();
                // A parse error is logged and returns false before any transaction is opened.
                if (!oXmlDoc.loadXML(sXmlValues))
                {
                    oClientInfo.LogSysEvent("gbAddPaymentsBatch: error parsing values: " + oXmlDoc.parseError.reason);
                    return false;
                }

                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);


                // Exactly ten rows (0 to 9) are read. Form rows beyond _R9 are ignored.
                for (int i = 0; i <= 9; i++)
                {
                    // Resetting every field at the start of each row keeps a missing field from
                    // inheriting the previous row's value.
                    lOpenItemID = 0;
                    dtPaymentDate = DateTime.FromOADate(0);
                    sCurrUnitExternal = "";
                    cPayment = 0;
                    cCashDiscount = 0;
                    bCompleted = false;
                    lAccountID = 0;

                    try
                    {
                        // Each field is read in its own try block. Any exception while reading or
                        // converting a field leaves that field at its reset value, and the other
                        // fields are still read.
                        lOpenItemID = DataTypeFunctions.glCInt(oXmlDoc.documentElement.selectSingleNode("txtOpenItem_R" + i).text);
                    }
                    catch
                    {

                    }

                    try
                    {
                        dtPaymentDate = DataTypeFunctions.gdtCDate(oXmlDoc.documentElement.selectSingleNode("txtPaymentDate_R" + i).text);
                    }
                    catch
                    {

                    }

                    try
                    {
                        sCurrUnitExternal = oXmlDoc.documentElement.selectSingleNode("cboCurrUnit_R" + i).text;
                    }
                    catch
                    {

                    }

                    try
                    {
                        cPayment = Convert.ToDecimal(oXmlDoc.documentElement.selectSingleNode("txtPayment_R" + i).text);
                    }
                    catch
                    {

                    }

                    try
                    {
                        cCashDiscount = Convert.ToDecimal(oXmlDoc.documentElement.selectSingleNode("txtCashDiscount_R" + i).text);
                    }
                    catch
                    {

                    }

                    try
                    {
                        // Any text other than exactly "0" counts as completed.
                        bCompleted = oXmlDoc.documentElement.selectSingleNode("chkCompleted_R" + i).text != "0";
                    }
                    catch
                    {

                    }

                    try
                    {
                        lAccountID = DataTypeFunctions.glCInt(oXmlDoc.documentElement.selectSingleNode("txtAccountID_R" + i).text);
                    }
                    catch
                    {

                    }

                    // A row is booked only with an ID, a valid date, a currency and a nonzero
                    // payment plus discount. For example, a row with payment 0 and discount 0 is
                    // skipped even when marked completed.
                    if (lOpenItemID != 0 && DataTypeFunctions.gbDate(dtPaymentDate) && sCurrUnitExternal.bIsNotNullOrEmpty() && cPayment + cCashDiscount != 0)
                        gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPayment, cCashDiscount, bCompleted, lAccountID);
                }

                return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

            }
            catch
            {
                // Any exception rolls back the whole batch and is replaced by a wfAppException
                // carrying a fixed message.
                oClientInfo.LogSysEvent("Error in gbAddPaymentsBatch");
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw new wfAppException("Error in gbAddPaymentsBatch");
            }

        }

        /// <summary>
        /// Books a list of OpenItem XML elements. All rows share one transaction, and the first row
        /// that fails rolls back every row booked before it.
        /// </summary>
        public static bool gbAddPaymentList(ClientInfo oClientInfo, string sXmlValues)
        {
            try
            {
                int lOpenItemID;
                DateTime dtPaymentDate;
                string sCurrUnitExternal;
                decimal cPayment, cCashDiscount, cRemainAmount;
                bool bCompleted;
                int lAccountID;
                string sDocumentNumber;

                var oXmlDoc = new XmlDocument();
                if (!oXmlDoc.loadXML(sXmlValues))
                {
                    oClientInfo.LogSysEvent("gbAddPaymentsBatch: error parsing values: " + oXmlDoc.parseError.reason);
                    return false;
                }

                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                // Each OpenItem element supplies its values as child nodes. A missing child yields
                // the empty default before conversion.
                foreach (XmlNode oItem in oXmlDoc.documentElement.selectNodes("OpenItem"))
                {
                    lOpenItemID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oItem, "OpenItemID", ""));
                    dtPaymentDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLSubNodeText(oItem, "PaymentDate", ""));
                    sCurrUnitExternal = XmlFunctions.gsGetXMLSubNodeText(oItem, "CurrUnit", "");
                    cPayment = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oItem, "PaymentAmount", ""));
                    cCashDiscount = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oItem, "CashDiscount", ""));
                    bCompleted = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oItem, "Completed", ""));
                    lAccountID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oItem, "AccountID", ""));
                    sDocumentNumber = XmlFunctions.gsGetXMLSubNodeText(oItem, "DocumentNumber", "");
                    cRemainAmount = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oItem, "RemainAmount", ""));

                    // A RemainAmount that converts to 0 forces completion, whatever the Completed
                    // node says.
                    if (cRemainAmount == 0)
                        bCompleted = true;

                    var bRet = false;
                    // Validation stops at the first failing check and adds its translated message.
                    // bRet then stays false, so the generic error below is added as well.
                    if (lOpenItemID == 0)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
                    }
                    else if (!DataTypeFunctions.gbDate(dtPaymentDate))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Zahldatum nicht angegeben oder falsch formatiert."));
                    }
                    else if (sCurrUnitExternal.bIsNullOrEmpty())
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übermittlung der Währung."));
                    }
                    else if (!bCompleted && cPayment == 0)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Zahlbetrag an."));
                    }
                    else
                    {
                        bRet = gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPayment, cCashDiscount, bCompleted, lAccountID, sDocumentNumber);
                    }

                    if (!bRet)
                    {
                        // The error names the document number and, when an ID is known, the item's
                        // OpenItemNr, which is read while the transaction is still open.
                        string sError = "(" + Dictionary.gsTranslate(oClientInfo, "Beleg") + " " + sDocumentNumber;
                        if (lOpenItemID != 0)
                            sError += ", " + Dictionary.gsTranslate(oClientInfo, "OP-Nr.") + " " + DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "",
                                wfEnumDataSources.wfDataSourceData);

                        sError += ")";

                        oClientInfo.oErrors.bAdd(sError);
                        // Rolls back the shared transaction, undoing rows already booked from this
                        // list.
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        return false;
                    }
                }

                return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

            }
            catch
            {
                oClientInfo.LogSysEvent("Error in gbAddPaymentsBatch");
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw new wfAppException("Error in gbAddPaymentsBatch");
            }

        }


        public static bool gbAddPayment(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted)
        {
            // The simplest entry point: account 0 and an empty document number.
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, 0, "");
        }

        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID)
        {
            // Adds an empty document number and bFMS false.
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, string.Empty, false);
        }

        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber)
        {
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber, false);
        }

        /// <summary>
        /// cRemain and cRemainInternal are locals here, so the remainder computed in the FMS
        /// completion path is discarded for this caller.
        /// </summary>
        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber, bool bFMS)
        {
            decimal cRemain = 0;
            decimal cRemainInternal = 0;

            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber, bFMS, 0, 0, ref cRemain, ref cRemainInternal);
        }

        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource, ref decimal cRemain, ref decimal cRemainInternal)
        {
            // Defaults the booking date to oClientInfo.oClientProperties.dtBookingDate; the
            // internal currency and conversions depend on that date.
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber, bFMS, lBookingID, lBookingSource, ref cRemain, ref cRemainInternal, oClientInfo.oClientProperties.dtBookingDate);
        }

        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource, ref decimal cRemain, ref decimal cRemainInternal, DateTime dtBookingDate)
        {
            // Internal position amounts 0 mean the internal amounts are derived by conversion.
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber, bFMS, lBookingID, lBookingSource, ref cRemain, ref cRemainInternal, dtBookingDate, 0, 0);
        }

        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource, ref decimal cRemain, ref decimal cRemainInternal, DateTime dtBookingDate, decimal cPaymentInternalPos, decimal cCashDiscountInternalPos)
        {
            // bFixCurrAmount false means cPaymentExternal, not cPaymentInternalPos, drives the
            // internal payment.
            return gbAddPaymentEx(oClientInfo, lOpenItemID, dtPaymentDate, sCurrUnitExternal, cPaymentExternal, cCashDiscountExternal, bCompleted, lAccountID, sDocumentNumber, bFMS, lBookingID, lBookingSource, ref cRemain, ref cRemainInternal, dtBookingDate, cPaymentInternalPos, cCashDiscountInternalPos, false);
        }

        /// <summary>
        /// Adds a new Payment for OP
        /// </summary>
        /// <param name="bFMS">Vorgang von FMS abgeschlossen. Machen FMS Vorgänge selbst, kein OP Event dafür.</param>
        public static bool gbAddPaymentEx(ClientInfo oClientInfo, int lOpenItemID, DateTime dtPaymentDate, string sCurrUnitExternal, decimal cPaymentExternal, decimal cCashDiscountExternal, bool bCompleted, int lAccountID, string sDocumentNumber, bool bFMS, int lBookingID, int lBookingSource, ref decimal cRemain, ref decimal cRemainInternal, DateTime dtBookingDate, decimal cPaymentInternalPos, decimal cCashDiscountInternalPos, bool bFixCurrAmount)
        {
            Recordset orsDB;
            string sSQL;
            string sCurrUnitOriginal;
            string sInternalCurr;
            int lOpenItemSubID;
            decimal cPayment, cCashDiscount;
            decimal cPaymentOriginal, cCashDiscountOriginal;
            bool bTransactional = false;


            // Nothing to pay in either currency. Without completion this returns false. With
            // completion and bFMS false, only Completed is set, with no sub row, transaction,
            // transfer item or event. With bFMS true the full path runs with zero amounts so the
            // remainder can be written off.
            if (cPaymentExternal + cCashDiscountExternal == 0 && cPaymentInternalPos == 0)
            {
                if (!bCompleted)
                    return false;

                //wenn der OP nur abgeschlossen wird und !FMS nur DBUpdate statt ganze Buchung machen
                if (!bFMS)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredMain", "Completed=" + DataTypeFunctions.glCInt(bCompleted), "OpenItemID=" + lOpenItemID);
                    return true;
                }
            }

            try
            {
                // The main row's currency decides below whether amounts are copied or converted
                // and whether exchange corrections are posted.
                sCurrUnitOriginal = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "",
                    wfEnumDataSources.wfDataSourceData);
                // The internal currency is looked up for the period containing the booking date,
                // not the payment date.
                sInternalCurr = Currencies.gsCurrUnitInternal(oClientInfo, Period.glDate2Period(oClientInfo, dtBookingDate));

                // Internal amounts: cPayment is the gross payment (payment plus discount), and
                // cCashDiscount is the discount alone. With bFixCurrAmount the internal position
                // amount replaces cPaymentExternal. For example, 97 paid plus 3 discount in
                // internal currency gives PayedInternal 100 and CashDiscountInternal 3.
                if (sCurrUnitExternal == sInternalCurr)
                {
                    if (bFixCurrAmount)
                        cPayment = cPaymentInternalPos + cCashDiscountExternal;
                    else
                        cPayment = cPaymentExternal + cCashDiscountExternal;

                    cCashDiscount = cCashDiscountExternal;

                }
                else if (cPaymentInternalPos != 0)
                {
                    //Positionswährung = Landeswährung. Umrechnung nicht nötig weil bereits umgerechnet.
                    cCashDiscount = cCashDiscountInternalPos;
                    // Internal position amounts are taken as they are and grossed up the same way,
                    // with no conversion.
                    cPayment = cPaymentInternalPos + cCashDiscountInternalPos;
                }
                else
                {
                    // Otherwise the amounts are converted at the booking date. In this branch
                    // cPaymentInternalPos is 0, so with bFixCurrAmount the internal payment
                    // becomes 0.
                    cCashDiscount = Currencies.gcCurrConvert(oClientInfo, cCashDiscountExternal, dtBookingDate, sCurrUnitExternal, 0, sInternalCurr, 0, true);
                    if (bFixCurrAmount)
                        cPayment = cPaymentInternalPos;
                    else
                        cPayment = Currencies.gcCurrConvert(oClientInfo, (cPaymentExternal + cCashDiscountExternal), dtBookingDate, sCurrUnitExternal, 0, sInternalCurr, 0, true);

                }

                // Amounts in the main row's currency are kept net: Payed gets the payment without
                // discount and CashDiscount the discount. This keeps the completion test Payed +
                // CashDiscount == Invoiced consistent.
                if (sCurrUnitExternal == sCurrUnitOriginal)
                {
                    cPaymentOriginal = cPaymentExternal;
                    cCashDiscountOriginal = cCashDiscountExternal;
                }


                else if (sCurrUnitOriginal == sInternalCurr && cPaymentInternalPos != 0)
                {
                    // A main row in internal currency takes the internal position amounts
                    // directly.
                    cPaymentOriginal = cPaymentInternalPos;
                    cCashDiscountOriginal = cCashDiscountInternalPos;
                }

                else
                {
                    // Otherwise payment and discount are converted separately from the payment
                    // currency into the main row's currency at the booking date.
                    cPaymentOriginal = Currencies.gcCurrConvert(oClientInfo, cPaymentExternal, dtBookingDate, sCurrUnitExternal, 0, sCurrUnitOriginal, 0, true);
                    cCashDiscountOriginal = Currencies.gcCurrConvert(oClientInfo, cCashDiscountExternal, dtBookingDate, sCurrUnitExternal, 0, sCurrUnitOriginal, 0, true);
                }



                //Add new Record to OpenItemCredSub
                lOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");
                // The payment row stores the main row's currency in Payed/CashDiscount, gross and
                // discount in the internal currency, and gross and discount in the payment
                // currency in PayedExternal/CashDiscountExternal. DocumentDate is the payment
                // date.
                sSQL = "INSERT INTO tdOpenItemsCredSub" +
                " (OpenItemSubID, OpenItemID," +
                " BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CashDiscountInternal, CurrUnitExternal, PayedExternal, CashDiscountExternal,AccountID,DocumentNr)";

                sSQL += " VALUES (" + lOpenItemSubID + ", " + lOpenItemID +
                    ", " + lBookingID + ", " + lBookingSource + ", " + DataTools.gsDate2Sql(dtPaymentDate) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", " + DataTypeFunctions.Str(cPaymentOriginal) + ", " + DataTypeFunctions.Str(cCashDiscountOriginal) + ", " + DataTypeFunctions.Str(cPayment) +
                    ", " + DataTypeFunctions.Str(cCashDiscount) + ", " + DataTools.gsStr2Sql(sCurrUnitExternal) + ", " + DataTypeFunctions.Str(cPaymentExternal + cCashDiscountExternal) + ", " + DataTypeFunctions.Str(cCashDiscountExternal) + ", " + lAccountID + ", " + DataTools.gsStr2Sql(sDocumentNumber) + ")";

                // The transaction opens only after every conversion, so lookups above run outside
                // it.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                bTransactional = true;

                DataMethods2.glDBExecute(oClientInfo, sSQL);

                // A fixed internal amount with no external payment suppresses every exchange
                // correction below, in both the normal and the FMS path.
                bool bNoCurrDev = false;
                if (bFixCurrAmount && cPaymentExternal == 0 && cPayment != 0)
                    bNoCurrDev = true;

                //Kursdifferenz falls Zahlung und Op in einer Fremdwährung abgewickelt werden
                if (sCurrUnitExternal != sInternalCurr && sCurrUnitOriginal == sCurrUnitExternal && !bNoCurrDev)
                {
                    // Correction is needed only when the payment is in a foreign currency equal to
                    // the main row's currency. Then the internal side of the payment was converted
                    // at today's rate, while the invoice was booked at another rate.
                    decimal cInvoicedDiff = 0;
                    double dCurrRateSum;
                    int lSubID;
                    string sDocumentNr = sDocumentNumber + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
                    sDocumentNr = StringFunctions.Left(sDocumentNr, 50);

                    // These are the main row's stored totals, which do not yet include this
                    // payment.
                    orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "InitialDate,SumInvoiced,SumInvoicedInternal", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
                    //OP-Betrag für Berechnung der überzähligen Kursdifferenz
                    if (!orsDB.EOF)
                    {
                        // With no invoiced amount on the item, no rate can be derived;
                        // cInvoicedDiff stays 0 and no row is written.
                        if (orsDB.get_Item("SumInvoiced").cValue != 0)
                        {
                            //Wenn der bereits vorhandene OP auch in der Fremdwährung abgewickelt wurde erhalten wir eine sinnvolle Berechnung
                            dCurrRateSum = Currencies.gdCalcCurrRate(oClientInfo, dtBookingDate, sCurrUnitOriginal, orsDB.get_Item("SumInvoiced").cValue, orsDB.get_Item("SumInvoicedInternal").cValue);

                            // Converts the gross payment at the invoice's derived rate and
                            // subtracts today's internal gross. If 100 converts to 90 and cPayment
                            // is 95, the difference is -5, and the internal paid total ends at 95
                            // - 5 = 90, matching the invoice.
                            cInvoicedDiff = Currencies.gcCurrConvert(oClientInfo, cPaymentExternal + cCashDiscountExternal, dtBookingDate, sCurrUnitExternal, dCurrRateSum, "", 0, true);
                            cInvoicedDiff -= cPayment;
                        }

                        if (cInvoicedDiff != 0)
                        {
                            lSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");

                            sSQL = "INSERT INTO tdOpenItemsCredSub" +
                            " (OpenItemSubID, OpenItemID," +
                            " BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CurrUnitExternal, PayedExternal, AccountID, DocumentNr)";

                            // The correction row carries only PayedInternal. Payed, CashDiscount,
                            // PayedExternal and AccountID are 0, so the foreign totals are
                            // unchanged.
                            sSQL += " VALUES (" + lSubID + ", " + lOpenItemID +
                                ", " + lBookingID + ", " + lBookingSource + ", " + DataTools.gsDate2Sql(dtPaymentDate) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", 0, 0, " + DataTypeFunctions.Str(cInvoicedDiff) +
                                ", " + DataTools.gsStr2Sql(sCurrUnitExternal) + ", 0, " + 0 + ", " + DataTools.gsStr2Sql(sDocumentNr) + ")";

                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                        }
                    }
                }

                //Update Sum Amounts

                sSQL = "SELECT Sum(Payed) AS SumPayed,  Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal,  SUM(InvoicedInternal) AS SumInvoicedInternal, Sum(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID;

                // Re-sums all sub rows, including the payment and any correction. The query has no
                // GROUP BY, so one row always comes back.
                orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

                // FMS completion writes off whatever is left. cRemain is invoiced minus paid minus
                // discount in the main row's currency, and cRemainInternal is that remainder
                // converted at the payment date.
                if (bCompleted & bFMS)
                {
                    decimal cCurrRate_CurrDev = 0;
                    cRemain = orsDB.get_Item("SumInvoiced").cValue - orsDB.get_Item("SumPayed").cValue - orsDB.get_Item("SumCashDiscount").cValue;
                    cRemainInternal = Currencies.gcCurrConvert(oClientInfo, cRemain, dtPaymentDate, sCurrUnitOriginal, 0, "", 0, true);


                    // The remainder is booked as negative Invoiced on the new payment row itself.
                    // For example, invoiced 100 and paid 97 give cRemain 3 and Invoiced -3, so
                    // invoiced and paid both end at 97.
                    DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredSub", "Invoiced=" + DataTypeFunctions.Str(-cRemain) + " ,InvoicedInternal=" + DataTypeFunctions.Str(-cRemainInternal), "OpenItemSubID=" + lOpenItemSubID);

                    //Kursdifferenz bei Rückabwicklung bestimmen
                    if (sCurrUnitExternal != sInternalCurr && sCurrUnitOriginal == sCurrUnitExternal && !bNoCurrDev)
                    {
                        // Applies the same derived-rate correction to the written-off remainder,
                        // with the result posted as InvoicedInternal rather than PayedInternal.
                        double dCurrRateSum;
                        int lSubID;
                        string sDocumentNr = sDocumentNumber + " (" + Dictionary.gsTranslate(oClientInfo, "W-Korr.") + ")";
                        sDocumentNr = StringFunctions.Left(sDocumentNr, 50);

                        Recordset rsDB = DataMethods.grsGetDBRecordset(oClientInfo, "InitialDate,SumInvoiced,SumInvoicedInternal", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);
                        if (!rsDB.EOF)
                        {
                            dCurrRateSum = Currencies.gdCalcCurrRate(oClientInfo, dtBookingDate, sCurrUnitOriginal, rsDB.get_Item("SumInvoiced").cValue, rsDB.get_Item("SumInvoicedInternal").cValue);
                            // cCurrRate_CurrDev is the remainder's internal amount at the payment
                            // date minus its value at the invoice's derived rate. For example, 3
                            // converting to 2.70 against cRemainInternal 2.85 gives 0.15.
                            cCurrRate_CurrDev = Currencies.gcCurrConvert(oClientInfo, cRemain, dtBookingDate, sCurrUnitExternal, dCurrRateSum, "", 0, true);
                            cCurrRate_CurrDev = cRemainInternal - cCurrRate_CurrDev;
                            if (cCurrRate_CurrDev != 0)
                            {
                                lSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");

                                sSQL = "INSERT INTO tdOpenItemsCredSub" +
                                " (OpenItemSubID, OpenItemID," +
                                " BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, InvoicedInternal, CurrUnitExternal, InvoicedExternal, AccountID, DocumentNr)";

                                sSQL += " VALUES (" + lSubID + ", " + lOpenItemID +
                                   ", " + lBookingID + ", " + lBookingSource + ", " + DataTools.gsDate2Sql(dtPaymentDate) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", 0, 0, " + DataTypeFunctions.Str(cCurrRate_CurrDev) +
                                   ", " + DataTools.gsStr2Sql(sCurrUnitExternal) + ", 0, " + 0 + ", " + DataTools.gsStr2Sql(sDocumentNr) + ")";

                                DataMethods2.glDBExecute(oClientInfo, sSQL);
                            }
                        }
                    }

                    //M2008CS0917650: SumInvoiced nach Rückabwicklung in UPDATE einrechnen.
                    sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Item("SumPayed").cValue) +
                        ", SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Item("SumCashDiscount").cValue) + ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Item("SumCashDiscountInternal").cValue) +
                        ", SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Item("SumPayedInternal").cValue) +
                        ", SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Item("SumInvoiced").cValue - cRemain) + ", SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Item("SumInvoicedInternal").cValue - cRemainInternal + cCurrRate_CurrDev) +
                        ", Completed=-1 WHERE OpenItemID=" + lOpenItemID;

                    // The sums were read before the write-off and correction were stored, so the
                    // update applies them arithmetically. SumInvoiced is reduced by cRemain,
                    // SumInvoicedInternal by cRemainInternal and then raised by cCurrRate_CurrDev,
                    // and Completed is forced to -1.
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                else
                {

                    // Normal path: completion is also detected when paid plus discount reaches the
                    // invoiced total in the main row's currency. A caller's true is never reset,
                    // and the invoiced totals are left untouched.
                    if (orsDB.get_Fields("SumPayed").cValue + orsDB.get_Fields("SumCashDiscount").cValue == orsDB.get_Fields("SumInvoiced").cValue)
                        bCompleted = true;


                    sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) +
                        ", SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) + ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) +
                        ", SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                        ", Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lOpenItemID;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                // Only non-FMS payments queue a transfer item referencing the new payment sub row.
                if (!bFMS)
                    AccTransfer.gbAddTransferItem(oClientInfo, (int)eTransferMethodCodes.TransferMethod_OP_CLOSE, lOpenItemSubID, new DateTime(0), -1);

                // Flags batch positions of the item as changed, inside the same transaction.
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);

                // The event object carries the caller's external values, not the converted ones.
                var oSysEvent = new DynamicObject();
                string sEventError = "";
                oSysEvent.set_Prop("OpenItemID", lOpenItemID);
                oSysEvent.set_Prop("OpenItemSubID", lOpenItemSubID);
                oSysEvent.set_Prop("PaymentDate", dtPaymentDate);
                oSysEvent.set_Prop("CurrUnitExternal", sCurrUnitExternal);
                oSysEvent.set_Prop("PaymentExternal", cPaymentExternal);
                oSysEvent.set_Prop("CashDiscountExternal", cCashDiscountExternal);
                oSysEvent.set_Prop("Completed", bCompleted);
                oSysEvent.set_Prop("AccountID", lAccountID);
                oSysEvent.set_Prop("DocumentNumber", sDocumentNumber);

                // A failing "AddPaymentCred" handler rolls back the payment and its corrections,
                // and the method returns false. The failure is logged, not thrown.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemAccounting", "AddPaymentCred", "", oSysEvent, ref sEventError))
                {
                    oClientInfo.LogSysEvent("Error in gbAddPayment Sysevent: " + sEventError);
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }


                return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }
            catch (Exception e)
            {
                // Logs the error, rolls back only after BeginTrans ran, and rethrows.
                oClientInfo.LogSysEvent("Error in gbAddPaymentEx: " + e.Message);
                if (bTransactional)
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw e;
            }
        }


        /// <summary>
        /// Moves the open remainder of lSourceID onto lTargetID with a pair of mirrored payment
        /// rows, then re-sums both items. Both items must belong to the same supplier and use the
        /// same currency.
        /// </summary>
        public static bool gbCombineOpenItems(ClientInfo oClientInfo, int lTargetID, int lSourceID)
        {

            Recordset orsDB;
            Recordset orsDB2;
            string sSQL;
            decimal cAmount, cAmountInternal;
            int lNewOpenItemSubID, lNewSourceSubID;


            orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "SupplierID, CurrUnit, OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + lTargetID, "", "", wfEnumDataSources.wfDataSourceData);
            orsDB2 = DataMethods.grsGetDBRecordset(oClientInfo, "SupplierID, CurrUnit, OpenItemNr, SumPayed, SumInvoiced, SumCashDiscount, SumPayedInternal, SumInvoicedInternal, SumCashDiscountInternal, Completed", "tdOpenItemsCredMain", "OpenItemID=" + lSourceID, "", "", wfEnumDataSources.wfDataSourceData);

            // Validation happens before any transaction and reports errors through
            // oClientInfo.oErrors rather than by throwing.
            if (orsDB2.EOF || orsDB.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
                return false;
            }
            else if (orsDB2.get_Item("SupplierID").lValue != orsDB.get_Item("SupplierID").lValue)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten des gleichen Lieferanten zusammengefasst werden."));
                return false;
            }
            else if (orsDB2.get_Item("CurrUnit").sValue != orsDB.get_Item("CurrUnit").sValue)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es können nur Offene Posten mit der gleichen Währung zusammengefasst werden."));
                return false;
            }


            // A completed source moves 0, but both rows are still inserted and both items
            // re-summed.
            if (orsDB2.get_Item("Completed").bValue)
            {
                cAmount = 0;
                cAmountInternal = 0;
            }
            else
            {
                // The remainder is computed in both currencies from the stored totals. For
                // example, invoiced 500, paid 200 and discount 0 give cAmount 300.
                cAmount = orsDB2.get_Item("SumInvoiced").cValue - orsDB2.get_Item("SumPayed").cValue - orsDB2.get_Item("SumCashDiscount").cValue;
                cAmountInternal = orsDB2.get_Item("SumInvoicedInternal").cValue - orsDB2.get_Item("SumPayedInternal").cValue - orsDB2.get_Item("SumCashDiscountInternal").cValue;
            }

            string sSourceCurrUnit = orsDB2.get_Item("CurrUnit").sValue;
            DateTime dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;

            // Everything from here to the commit runs in one transaction, and each failure path
            // rolls it back.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);


            // The source-side document number names the target's open item number, cut to 50
            // characters.
            string sDocumentNr = Dictionary.gsTranslate(oClientInfo, "Umbuchung nach") + " " + orsDB.get_Item("OpenItemNr").sValue;
            sDocumentNr = StringFunctions.Left(sDocumentNr, 50);

            lNewOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");
            // One parameterised statement serves both rows. The BookingDate parameter fills both
            // DocumentDate and BookingDate, and PayedExternal repeats Amount.
            sSQL = "INSERT INTO tdOpenItemsCredSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, PayedInternal, CurrUnitExternal, PayedExternal, DocumentNr) " +
                    " VALUES (@OpenItemSubID, @OpenItemID, @BookingID, @BookingSource, @BookingDate, @BookingDate, @Amount, @AmountInternal, @CurrUnit, @Amount, @DocumentNr)";


            // Source row: it belongs to the source item, points at the target through BookingID,
            // and pays off the remainder. With cAmount 300 against invoiced 500 and paid 200, the
            // source reaches 500 paid.
            QueryParams qryParams = new QueryParams();
            qryParams.AddParamInt("OpenItemSubID", lNewOpenItemSubID);
            qryParams.AddParamInt("OpenItemID", lSourceID);
            qryParams.AddParamInt("BookingID", lTargetID);
            qryParams.AddParamInt("BookingSource", (int)wfEnumBookingSources.wfBookingSourceCombine);
            qryParams.AddParamDate("BookingDate", dtBookingDate);
            qryParams.AddParamCurr("Amount", cAmount);
            qryParams.AddParamCurr("AmountInternal", cAmountInternal);
            qryParams.AddParamString("CurrUnit", sSourceCurrUnit);
            qryParams.AddParamString("DocumentNr", sDocumentNr);

            DataMethods2.glDBExecutePQ(oClientInfo, sSQL, qryParams);

            sDocumentNr = Dictionary.gsTranslate(oClientInfo, "Umbuchung von") + " " + orsDB2.get_Item("OpenItemNr").sValue;
            sDocumentNr = StringFunctions.Left(sDocumentNr, 50);


            // The same QueryParams object is filled again with the same names for the target row.
            // BookingSource, BookingDate and CurrUnit are not set again.
            lNewSourceSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");
            qryParams.AddParamInt("OpenItemSubID", lNewSourceSubID);
            qryParams.AddParamInt("OpenItemID", lTargetID);
            qryParams.AddParamInt("BookingID", lSourceID);
            // The negative amount reopens the target by the moved amount: Payed -300 adds 300 to
            // its open balance.
            qryParams.AddParamCurr("Amount", -cAmount);
            qryParams.AddParamCurr("AmountInternal", -cAmountInternal);
            qryParams.AddParamString("DocumentNr", sDocumentNr);



            DataMethods2.glDBExecutePQ(oClientInfo, sSQL, qryParams);


            //Op abschließen
            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lSourceID;
            // Re-sums the source after both inserts.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);


            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
                return false;
            }

            // Only the foreign-currency test decides completion here.
            bool bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ",SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ",SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ",SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ",SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) + ",SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) +
                ",Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lSourceID;

            DataMethods2.glDBExecute(oClientInfo, sSQL);


            //Ziel-Op abschließen
            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lTargetID;
            // Re-sums the target, which now includes the negative payment row.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
                return false;
            }

            // The target is completed only if its foreign totals balance after taking on the
            // source's remainder.
            bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) + ",SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ",SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ",SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) +
                ",SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ",SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ",Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lTargetID;

            // Writes the target's totals, including the invoiced sums, back to its main row.
            DataMethods2.glDBExecute(oClientInfo, sSQL);


            if (bCompleted && Editions.gbCheckDBEditions(oClientInfo, "FMS"))
            {
                // Internal residual left on a completed target, for example 4 when exchange rates
                // differed between the two items.
                decimal cCurrDev = orsDB.get_Item("SumInvoicedInternal").cValue - orsDB.get_Item("SumPayedInternal").cValue - orsDB.get_Item("SumCashDiscountInternal").cValue;
                //Kursdifferenz
                if (StringFunctions.LCase(sSourceCurrUnit) != StringFunctions.LCase(Currencies.gsCurrUnitInternal(oClientInfo, (int)wfEnumPeriodNr.wfPeriodNrInitial)) && cCurrDev != 0)
                {
                    //der restliche Betrag wird an die Bilanztransferbuchung abgegeben.
                    bool bFound = OpenItemBooking.gbBookOpenItemCombineCredCurrRateWinLoss(oClientInfo, (lTargetID), (lNewSourceSubID));
                    // With the FMS edition, a foreign item and a nonzero residual, the residual is
                    // booked as exchange gain or loss against the target-side combine row. A
                    // failure rolls back the whole combine.
                    if (!bFound)
                    {
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbuchen der Kursdifferenz."));
                        return false;
                    }

                    //Bilanz-Gegenbuchung aktualisieren
                    sSQL = " UPDATE tdOpenItemsCredSub SET InvoicedInternal=InvoicedInternal - " + cCurrDev.gs2Sql() + " WHERE OpenItemSubID=" + lNewSourceSubID;
                    // Lowers the target-side row's InvoicedInternal by the residual, so
                    // gbDeleteCombine removes this adjustment together with that row.
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                    // Adjusts the main row directly instead of re-summing; a residual of 4 brings
                    // the internal balance to 0.
                    sSQL = " UPDATE tdOpenItemsCredMain SET SumInvoicedInternal=SumInvoicedInternal - " + cCurrDev.gs2Sql() + " WHERE OpenItemID=" + lTargetID;
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
            }



            //Sys-Event: TargetID, SourceID, SubTargetID, SubSourceID
            DynamicObject oDynRet = new DynamicObject();
            oDynRet.set_Prop("TargetID", lTargetID);
            oDynRet.set_Prop("SourceID", lSourceID);
            // SubTargetID carries the row on the target item and SubSourceID the row on the source
            // item.
            oDynRet.set_Prop("SubTargetID", lNewSourceSubID);
            oDynRet.set_Prop("SubSourceID", lNewOpenItemSubID);

            // Raised before the commit, so a cancelling handler can still undo the combine.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemAccountingCred", "CombineOpenItems", "", oDynRet);
            // When a handler cancels, the transaction is rolled back and the handler's Result is
            // returned.
            if (oDynRet.get_bProp("Cancel", false))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return oDynRet.get_bProp("Result", false);
            }

            // Only the target's batch positions are flagged. The commit result is not returned;
            // the method returns true.
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lTargetID);
            //Alles Bestätigen
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            return true;
        }

        /// <summary>
        /// Undoes a combine starting from either of its two rows. It finds the mirrored partner
        /// row, removes the exchange booking, deletes both rows and re-sums both items.
        /// </summary>
        public static bool gbDeleteCombine(ClientInfo oClientInfo, int lOpenItemSubID)
        {
            // Holds the item that owns the row passed in, whichever side of the combine that is.
            int lSourceID;
            // Holds the other item, taken from the passed row's BookingID.
            int lOpenItemID;//Op der von Zusammenf.. entsteht
            // Holds the partner row on the other item.
            int lBookingSubID; //Die 2te Buchung
            string sSQL;
            Recordset orsDB;

            // A zero ID is rejected before any query.
            if (lOpenItemSubID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der zu löschenden Buchung."));
                return false;
            }

            orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,BookingID,BookingSource,BookingDate,InvoicedExternal,PayedExternal", "tdOpenItemsCredSub", "OpenItemSubID=" + lOpenItemSubID, "", "", wfEnumDataSources.wfDataSourceData);

            if (orsDB.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der zu löschenden Buchung."));
                return false;
            }
            else if (orsDB.get_Item("BookingSource").lValue != (int)wfEnumBookingSources.wfBookingSourceCombine)
            {
                // Only rows written by gbCombineOpenItems, identified by the combine booking
                // source, are accepted.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Buchung wurde nicht durch eine Op-Verrechnung erstellt."));
                return false;
            }
            else
            {
                lSourceID = orsDB.get_Item("OpenItemID").lValue;
                lOpenItemID = orsDB.get_Item("BookingID").lValue;

                // Finds the partner: a combine row on the other item that points back to this
                // item, has the same booking date and holds the mirrored amount. For PayedExternal
                // 300 here, the partner has PayedExternal -300, so its InvoicedExternal minus
                // PayedExternal is 300 = 300 - 0.
                lBookingSubID = DataMethods.glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsCredSub", "OpenItemID=" + lOpenItemID + " AND BookingSource=" + (int)wfEnumBookingSources.wfBookingSourceCombine + " AND BookingID=" + lSourceID + " AND BookingDate=" + orsDB.get_Item("BookingDate").dtValue.gs2Sql() + " AND (InvoicedExternal-PayedExternal)=" + (orsDB.get_Item("PayedExternal").cValue - orsDB.get_Item("InvoicedExternal").cValue).gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);

                if (lBookingSubID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Gegenbuchung."));
                    return false;
                }
            }
            // The transaction opens only after both rows are identified.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            // The exchange gain/loss booking is removed first; if that fails, nothing else is
            // deleted.
            if (!OpenItemBooking.gbDeleteOpenItemCombineCredCurrRateWinLoss(oClientInfo, lOpenItemSubID, lBookingSubID))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen der zugehörigen Kursdifferenzbuchung."));
                return false;
            }


            // Deleting both rows also removes any residual adjustment that gbCombineOpenItems
            // stored on the target-side row.
            DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsCredSub", "OpenItemSubID=" + lOpenItemSubID);
            DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsCredSub", "OpenItemSubID=" + lBookingSubID);


            //Op activieren
            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lSourceID;
            // Re-sums the item that owned the passed row, which may reopen it.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ursprungs-OP."));
                return false;
            }

            // Completion again uses only the foreign totals.
            bool bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ", SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ", SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ", SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) + ", SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) +
                ", Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lSourceID;

            DataMethods2.glDBExecute(oClientInfo, sSQL);


            //Ziel-Op abschließen

            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID;
            // Re-sums the other item the same way.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des Ziel-OP."));
                return false;
            }

            bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) + ", SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ", SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ", SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) +
                ", SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ", SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ", Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lOpenItemID;

            DataMethods2.glDBExecute(oClientInfo, sSQL);
            // Both items' batch positions are flagged, unlike in the combine itself.
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lSourceID);
            // The commit result is not checked; the method returns true.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            return true;

        }

        /// <summary>
        ///  Bereinigt einen offenen Posten. Also als bearbeitet markieren und ggf. unbezahlten Rest als Zahlung aufnehmen.
        /// </summary>
        /// <param name="cPayment">Betrag, für den eine Zahlung angelegt wird; bei 0 wird der unbezahlte Rest verwendet</param>
        public static bool gbCleanOpenItem(ClientInfo oClientInfo, int lOpenItemID, decimal cPayment)
        {
            // Works only on the given item and reports failures through oClientInfo.oErrors, never
            // by throwing.
            Recordset orsDB;
            string sSQL;
            orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "SupplierID, CurrUnit, OpenItemNr, SumPayed, SumInvoiced, SumCashDiscount, SumPayedInternal, SumInvoicedInternal, SumCashDiscountInternal", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, "", "", wfEnumDataSources.wfDataSourceData);

            if (orsDB.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der OP-Informationen."));
                return false;
            }



            string sSourceCurrUnit = orsDB.get_Item("CurrUnit").sValue;
            DateTime dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;

            decimal cAmount, cAmountInternal;

            // A cPayment of 0 takes the remainder in both currencies from the stored totals. A
            // given amount is used as is and converted to internal currency at the client booking
            // date.
            if (cPayment == 0)
            {
                cAmount = orsDB.get_Item("SumInvoiced").cValue - orsDB.get_Item("SumPayed").cValue - orsDB.get_Item("SumCashDiscount").cValue;
                cAmountInternal = orsDB.get_Item("SumInvoicedInternal").cValue - orsDB.get_Item("SumPayedInternal").cValue - orsDB.get_Item("SumCashDiscountInternal").cValue;
            }
            else
            {
                cAmount = cPayment;
                cAmountInternal = Currencies.gcCurrConvert(oClientInfo, cAmount, dtBookingDate, sSourceCurrUnit, 0, "", 0, true);
            }

            // When nothing remains, only Completed=-1 is set, with no transaction or sub row.
            if (cAmount == 0 && cAmountInternal == 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredMain", "Completed=-1", "OpenItemID=" + lOpenItemID);
                return true;
            }

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);



            // The document number is the translated word for payment plus the open item number,
            // cut to 50 characters.
            string sDocumentNr = Dictionary.gsTranslate(oClientInfo, "Zahlung") + " " + orsDB.get_Item("OpenItemNr").sValue;
            sDocumentNr = StringFunctions.Left(sDocumentNr, 50);


            int lNewOpenItemSubID = RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub");
            // The clean row points at its own item through BookingID and uses the clean booking
            // source, which gbDeleteClean checks. Payed and PayedExternal get the amount and
            // CashDiscount 0. For example, invoiced 100 and paid 60 give a row of 40.
            sSQL = "INSERT INTO tdOpenItemsCredSub (OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentDate, BookingDate, Payed, CashDiscount, PayedInternal, CurrUnitExternal, PayedExternal, DocumentNr) " +
                    " VALUES (" + lNewOpenItemSubID + ", " + lOpenItemID + ", " + lOpenItemID + ", " + DataTypeFunctions.glCInt(wfEnumBookingSources.wfBookingSourceClean) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", " + DataTools.gsDate2Sql(dtBookingDate) + ", " + DataTypeFunctions.Str(cAmount) + ", 0"
                    + ", " + DataTypeFunctions.Str(cAmountInternal) + ", " + DataTools.gsStr2Sql(sSourceCurrUnit) + ", " + DataTypeFunctions.Str(cAmount) + ", " + DataTools.gsStr2Sql(sDocumentNr) + ")";

            DataMethods2.glDBExecute(oClientInfo, sSQL);

            //Op abschließen
            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID;
            // Re-sums the item after the clean row is inserted.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);


            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des OP."));
                return false;
            }

            // With a cPayment below the remainder, the foreign totals do not balance and the item
            // stays open.
            bool bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ",SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ",SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ",SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ",Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lOpenItemID;

            // Only payment and discount totals are written back; invoiced totals are unchanged by
            // a clean posting.
            DataMethods2.glDBExecute(oClientInfo, sSQL);
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);


            //Alles Bestätigen
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }

        ///<summary>
        ///Löscht die Bereinigungsbuchung
        ///</summary>
        public static bool gbDeleteClean(ClientInfo oClientInfo, int lOpenItemSubID)
        {
            int lOpenItemID;
            string sSQL;
            Recordset orsDB;

            // A zero ID is rejected before any query.
            if (lOpenItemSubID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Übergabe der zu löschenden Buchung."));
                return false;
            }

            orsDB = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,BookingID,BookingSource,BookingDate,InvoicedExternal,PayedExternal", "tdOpenItemsCredSub", "OpenItemSubID=" + lOpenItemSubID, "", "", wfEnumDataSources.wfDataSourceData);

            if (orsDB.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der zu löschenden Buchung."));
                return false;
            }
            else if (orsDB.get_Item("BookingSource").lValue != (int)wfEnumBookingSources.wfBookingSourceClean)
            {
                // Rows from any other booking source are refused, so this method cannot delete
                // invoices or payments.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Buchung wurde nicht durch eine Op-Bereinigung erstellt."));
                return false;
            }
            else
            {
                lOpenItemID = orsDB.get_Item("OpenItemID").lValue;
            }
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            // The single delete is the only posting change; the rest restores the totals.
            DataMethods2.glDBDelete(oClientInfo, "tdOpenItemsCredSub", "OpenItemSubID=" + lOpenItemSubID);

            //Op aktivieren
            sSQL = "SELECT Sum(Payed) AS SumPayed, Sum(CashDiscount) AS SumCashDiscount, Sum(CashDiscountInternal) AS SumCashDiscountInternal, Sum(PayedInternal) AS SumPayedInternal, SUM(InvoicedInternal) AS SumInvoicedInternal, SUM(Invoiced) AS SumInvoiced FROM tdOpenItemsCredSub WHERE OpenItemID=" + lOpenItemID;
            // Re-sums what remains on the item after the deletion.
            orsDB = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (orsDB.EOF)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschließen des OP."));
                return false;
            }

            // Completion is recomputed from the foreign totals, so removing a clean posting
            // usually reopens the item.
            bool bCompleted = orsDB.get_Item("SumPayed").cValue + orsDB.get_Item("SumCashDiscount").cValue == orsDB.get_Item("SumInvoiced").cValue;

            sSQL = "UPDATE tdOpenItemsCredMain SET SumPayed=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayed").cValue) + ",SumCashDiscount=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscount").cValue) +
                ",SumCashDiscountInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumCashDiscountInternal").cValue) + ",SumPayedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumPayedInternal").cValue) +
                ",SumInvoiced=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoiced").cValue) + ",SumInvoicedInternal=" + DataTypeFunctions.Str(orsDB.get_Fields("SumInvoicedInternal").cValue) +
                ",Completed=" + DataTypeFunctions.glCInt(bCompleted) + " WHERE OpenItemID=" + lOpenItemID;

            // Writes all six sums and the recomputed Completed flag back to the main row.
            DataMethods2.glDBExecute(oClientInfo, sSQL);
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "OpenItemChanged=-1", "OpenItemID=" + lOpenItemID);
            // The commit result is not checked; the method returns true.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

            return true;
        }

        private static int mlGetInitialPurchaseOrderID(ClientInfo oClientInfo, OpenItem oOpenItem)
        {
            // Reduces the open item to its booking source and ID.
            return mlGetInitialPurchaseOrderID(oClientInfo, oOpenItem.lBookingSource, oOpenItem.lBookingID);
        }
        private static int mlGetInitialPurchaseOrderID(ClientInfo oClientInfo, int lBookingSource, int lBookingID)
        {
            // For source 0 the booking ID itself is returned; gbAddEditOpenItem reads that same ID
            // as an OrderID in tdPurchaseOrders.
            if (lBookingSource == 0)
            {
                return lBookingID;
            }
            else if (lBookingSource == 1)
            {
                // For source 1 the booking ID is a PosID in tdBookingSessionPos, whose reference
                // columns are read by position below.
                FastRecordset orsBP = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReferenceEntityID,ReferenceRecordID", "tdBookingSessionPos", "PosID=" + lBookingID, "", "", wfEnumDataSources.wfDataSourceData);
                if (!orsBP.EOF)
                {
                    // Returns ReferenceRecordID only when ReferenceEntityID equals 4000. Any other
                    // entity, a missing position or any other source yields 0.
                    if (orsBP[0].lValue == 4000)
                        return orsBP[1].lValue;
                }

            }


            return 0;
        }
    }
}
