/*
 * Fills in the internal-currency and external-currency cash discount amounts of debit and credit
 * open item lines, once, when the workplace starts. A general property records progress: 1 while
 * running and 2 when done. At 2, the handler returns at once. An exclusive system lock keeps two
 * starts from running the update together. For each selected line, the booked discount is
 * converted at the line's booking date and written to the line, and then the item's internal
 * discount total is summed again from its lines.
 */
using System;

using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Skontobeträge der offenen Posten in interne und externe Währung umrechnen
    /// </summary>
    public class UpdateOpenItems :  ISysEvents
    {
        #region ISysEvents Members

        /// <summary>
        /// Acion: after
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
        }

        /// <summary>
        /// Action: on before
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            // Only the workplace start event triggers the update; every other event returns here
            // without any work.
            if (sPublisher != "Workplace" || sEventName != "WorkplaceStart")
                return;

            int lStatus = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateOpenItemsCashDiscount", null);

            if (lStatus == 2)
                return;

            // If the lock cannot be set, the method returns without changing anything. The status
            // is not 2 in that case, so a later start tries again.
            string sRessource = "";

            // Lock for Updating
            if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive, "WorkplaceStart", "UpdateOpenItemsCashDiscount", ref sRessource))
                return;

            GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateOpenItemsCashDiscount", 1);

            string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            string sFields = "m.OpenItemID, s.OpenItemSubID, m.CurrUnit, s.CurrUnitExternal, s.BookingDate, s.CashDiscount ";
            string sSource = "tdOpenItemsDebtMain m INNER JOIN tdOpenItemsDebtSub s ON m.OpenItemID=s.OpenItemID";
            // A line is skipped when its item currency and its external currency both equal the
            // internal currency, since then both converted values would equal the booked amount. A
            // line with a zero discount is skipped too.
            string sFilter = "(m.CurrUnit<>" + sCurrUnitInternal.gs2Sql() +
                " OR s.CurrUnitExternal<>" + sCurrUnitInternal.gs2Sql() + ")";
            sFilter = sFilter.gsClauseAnd("s.CashDiscount<>0");

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sSource, sFilter,
                "", "m.OpenItemID", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Debit
            while (!rs.EOF)
            {
                decimal cInt;
                decimal cExt;
                decimal cBook = rs["CashDiscount"].cValue;

                // No conversion is done when the item is already in the internal currency.
                // Otherwise, the booked discount is converted from the item currency at this
                // line's booking date.
                if (rs["CurrUnit"].sValue == sCurrUnitInternal)
                    cInt = cBook;
                else
                    cInt = Currencies.gcCurrConvert(oClientInfo, cBook, rs["BookingDate"].dtValue, rs["CurrUnit"].sValue,
                        0, sCurrUnitInternal, 0, true);

                // Example: item currency USD, external USD, internal EUR. cExt keeps the booked
                // value, and only cInt is converted.
                if (rs["CurrUnit"].sValue == rs["CurrUnitExternal"].sValue)
                    cExt = cBook;
                else
                    cExt = Currencies.gcCurrConvert(oClientInfo, cBook, rs["BookingDate"].dtValue, rs["CurrUnit"].sValue,
                        0, rs["CurrUnitExternal"].sValue, 0, true);

                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtSub", "CashDiscountInternal=" + DataTypeFunctions.Str(cInt) +
                    ",CashDiscountExternal=" + DataTypeFunctions.Str(cExt), "OpenItemSubID=" + rs["OpenItemSubID"].lValue.ToString());

                // The item total is recomputed after each line update, so an item with several
                // selected lines is summed several times. The last pass includes every converted
                // line.
                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsDebtMain",
                    "SumCashDiscountInternal=" +
                    "(SELECT SUM(CashDiscountInternal) FROM tdOpenItemsDebtSub " +
                    "WHERE tdOpenItemsDebtSub.OpenItemID=tdOpenItemsDebtMain.OpenItemID) ",
                    "OpenItemID=" + rs["OpenItemID"].lValue.ToString());

                rs.MoveNext();
            }

            //Credit
            sSource = "tdOpenItemsCredMain m INNER JOIN tdOpenItemsCredSub s ON m.OpenItemID=s.OpenItemID";

            // Uses the same fields and filter against the credit tables, which are read with the
            // same column names as the debit tables.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sSource, sFilter,
                "", "m.OpenItemID", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                decimal cInt;
                decimal cExt;
                decimal cBook = rs["CashDiscount"].cValue;

                if (rs["CurrUnit"].sValue == sCurrUnitInternal)
                    cInt = cBook;
                else
                    cInt = Currencies.gcCurrConvert(oClientInfo, cBook, rs["BookingDate"].dtValue, rs["CurrUnit"].sValue,
                        0, sCurrUnitInternal, 0, true);

                if (rs["CurrUnit"].sValue == rs["CurrUnitExternal"].sValue)
                    cExt = cBook;
                else
                    cExt = Currencies.gcCurrConvert(oClientInfo, cBook, rs["BookingDate"].dtValue, rs["CurrUnit"].sValue,
                        0, rs["CurrUnitExternal"].sValue, 0, true);

                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredSub", "CashDiscountInternal=" + DataTypeFunctions.Str(cInt) +
                    ",CashDiscountExternal=" + DataTypeFunctions.Str(cExt), "OpenItemSubID=" + rs["OpenItemSubID"].lValue.ToString());

                DataMethods2.glDBUpdate(oClientInfo, "tdOpenItemsCredMain",
                    "SumCashDiscountInternal=" +
                    "(SELECT SUM(CashDiscountInternal) FROM tdOpenItemsCredSub " +
                    "WHERE tdOpenItemsCredSub.OpenItemID=tdOpenItemsCredMain.OpenItemID) ",
                    "OpenItemID=" + rs["OpenItemID"].lValue.ToString());

                rs.MoveNext();
            }

            // Status 2 makes every later start return at the status check. The lock is released
            // only after the status is set.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateOpenItemsCashDiscount", 2);

            SysLocks.gReleaseSysLock(oClientInfo, "WorkplaceStart", "UpdateOpenItemsCashDiscount");
        }

        /// <summary>
        /// Info-Event
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {

        }

        #endregion
    }
}
