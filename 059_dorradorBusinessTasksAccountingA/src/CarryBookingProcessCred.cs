/*
 * Carries each supplier's open balance into the next fiscal year by posting one booking per
 * supplier against a main account taken from a client value. bGetItemList lists the supplier IDs
 * and bOpenBatch stores the fiscal year, session, periods and dates in oParams. bProcessItem reads
 * those oParams values for each ID, so bOpenBatch must fill the same oParams before any item is
 * processed. Bookings are numbered from the client value CarryBooking_Count, which is read,
 * incremented and stored for every nonzero balance. The balance's sign picks the template, the
 * booking sides and the amount sign, and a flag marks suppliers whose currency differs from the
 * internal one.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;

using static dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
    /// <summary>
    /// Keeps no fields, so all state between calls travels in oParams and in client values.
    /// </summary>
    public class CarryBookingProcessCred : IServerProcess
    {

        #region IServerProcess Members

        /// <summary>
        /// Returns the supplier IDs, in the order the recordset yields them, as one
        /// semicolon-separated string; IDs 4 and 9 give "4;9". An empty supplier table gives an
        /// empty string, and the method still returns true.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, String sParams, ref String sItemList)
        {
            FastRecordset frstSuppliers;

            bool hasData = false;
            FastString sb = new FastString();
            frstSuppliers = DataMethods.gfrsGetFastRecordset(oClientInfo, "SupplierID", "tdSuppliers", "", "", "SupplierNumber", wfEnumDataSources.wfDataSourceData);

            while (!frstSuppliers.EOF)
            {
                // The hasData flag puts a separator before every ID except the first, so the list
                // has no leading or trailing semicolon.
                if (hasData)
                    sb.bAppend(";");
                else
                    hasData = true;

                sb.bAppend(frstSuppliers[0].lValue);
                frstSuppliers.MoveNext();
            }
            sItemList = sb.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, String sParams, DynamicObject oParams)
        {
            // sParams must hold the fiscal year and then the session ID, separated by a semicolon;
            // with fewer fields aParams[1] throws IndexOutOfRangeException.
            string[] aParams = sParams.Split(';');
            
            int lFiscalYear = aParams[0].glCInt();
            oParams.set_Prop("FiscalYear", lFiscalYear);
            oParams.set_Prop("SessionID", aParams[1].glCInt());
            // get the date of the last posting period and fill fiscalyear variables
            oParams.set_Prop("LastPeriod", DataMethods.glGetDBValue(oClientInfo, "Period", "tdPeriods",
						"YearEndPeriod=0  AND Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + 
						"999 ORDER BY Period Desc", 0, wfEnumDataSources.wfDataSourceData));
            // Periods are written as the year followed by three digits. For fiscal year 12 the
            // LastPeriod query takes the highest non-year-end period between 12000 and 12999, and
            // Period becomes "13" + "001" = 13001, the first period of the following year.
            oParams.set_Prop("Period", ((lFiscalYear + 1).ToString() + "001").glCInt());
            oParams.set_Prop("BookingDate", Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("Period"), true));
            // CarryDate, derived from the last regular period of the closing year, is the date at
            // which bProcessItem takes each balance.
            oParams.set_Prop("CarryDate", Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("LastPeriod"), false));
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, String sParams, DynamicObject oParams, String sItemID)
        {
            int lSupplierID;
            decimal cAmount;
            decimal cAmountInt = 0;
            string sCurrUnit;
            int lDebitAcc = 0;
            bool bFixCurrAmount;
            SessionPos oDebitSessionPos;
            DateTime dtCarryDate;
            DateTime dtBookingDate;
            int lPeriod;
            int lLastPeriod;
            int lDocumentCounter;

            // sItemID is one entry from the list that bGetItemList built, so it holds a supplier
            // ID.
            lSupplierID = sItemID.glCInt();

            dtCarryDate = oParams.get_dtProp("CarryDate");
            dtBookingDate = oParams.get_dtProp("BookingDate");
            lPeriod = oParams.get_lProp("Period");
            lLastPeriod = oParams.get_lProp("LastPeriod");
            // The counter is read for each item rather than once per batch, so every booking
            // continues from the number that the previous item stored.
            lDocumentCounter = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_Count", 0);
            int lSessionID = oParams.get_lProp("SessionID");
            int lFiscalYear = oParams.get_lProp("FiscalYear");

            lDebitAcc = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_DefaultAccountCredit", 0);
            // get the balances
            sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdSuppliers", "SupplierID=" + lSupplierID,
                                                  "", wfEnumDataSources.wfDataSourceData);
            // sCurrUnit is passed by ref, so the unit checked below is whatever
            // gcGetAccountBalance leaves in it, not necessarily the value read from tdSuppliers.
            cAmount = Main.Balance.gcGetAccountBalance(oClientInfo, lSupplierID, wfEnumAccountTypes.Supplier,
                                                 oClientInfo.oClientProperties.lDivisionNr, dtCarryDate, ref sCurrUnit);
            // get the internal balance
            bFixCurrAmount = false;
            // bFixCurrAmount becomes true only for a nonempty unit that differs from the internal
            // currency of the last period. Only then is the internal balance fetched; otherwise
            // BookingAmountInternal stays 0.
            if (sCurrUnit.bIsNotNullOrEmpty())
            {
                if (sCurrUnit != Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod))
                    bFixCurrAmount = true;
            }
            if (bFixCurrAmount)
                cAmountInt = Main.Balance.gcGetAccountBalanceInternal(oClientInfo, lSupplierID, wfEnumAccountTypes.Supplier,
                                                 oClientInfo.oClientProperties.lDivisionNr, dtCarryDate);
            // is there something to be booked
            if (cAmount != 0)
            {
                //create booking
                //increment and save the counter to protect it if an error happens in case of manual booking
                lDocumentCounter = lDocumentCounter + 1;
                ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_Count", lDocumentCounter);
                // get the SKR net template number

                int YearCloseBookTemplate;
                // A positive balance selects the CarryCredDebit template property and a negative
                // one selects CarryCredCredit. A result of 0 means no template is used.
                if (cAmount > 0)
                    // Debit balance
                    YearCloseBookTemplate = GeneralProperties.glGetGeneralProperty(oClientInfo, 
                    "AccountingYearClose_TemplateCarryCredDebit", 0, oClientInfo.oClientProperties.lDivisionNr);
                else
                    YearCloseBookTemplate = GeneralProperties.glGetGeneralProperty(oClientInfo, 
                    "AccountingYearClose_TemplateCarryCredCredit", 0, oClientInfo.oClientProperties.lDivisionNr);
                // create booking 
                oDebitSessionPos = new SessionPos();
                // Session values load first and template values next, so the document number,
                // amounts, accounts and currency set afterwards are the values saved. The document
                // number adds 1 to the year before joining the counter, so fiscal year 12 with
                // counter 3 gives "13 3".
                oDebitSessionPos.bInitSessionValues(oClientInfo, lSessionID);
                if (YearCloseBookTemplate != 0)
                    oDebitSessionPos.bInitTemplateValues(oClientInfo, YearCloseBookTemplate);
                //load account info from template if the bookingtemplate is defined in GeneralProperties
                oDebitSessionPos.oMember.set_Prop("DocumentNumber", lFiscalYear + 1 + " " + lDocumentCounter);
                // Amounts are stored without a sign. A balance of 250 debits the supplier and
                // credits the main account, while -250 is booked as 250 with the sides swapped.
                if (cAmount > 0)
                {
                    // Debit balance
                    oDebitSessionPos.oMember.set_Prop("BookingAmount", cAmount);
                    oDebitSessionPos.oMember.set_Prop("BookingAmountInternal", cAmountInt);
                    oDebitSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.Supplier);
                    oDebitSessionPos.oMember.set_Prop("DebitAccount", lSupplierID);
                    oDebitSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.MainAccount);
                    oDebitSessionPos.oMember.set_Prop("CreditAccount", lDebitAcc);
                }
                else
                {
                    // Credit balance
                    oDebitSessionPos.oMember.set_Prop("BookingAmount", -1*cAmount);
                    oDebitSessionPos.oMember.set_Prop("BookingAmountInternal", -1*cAmountInt);
                    oDebitSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.MainAccount);
                    oDebitSessionPos.oMember.set_Prop("DebitAccount", lDebitAcc);
                    oDebitSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.Supplier);
                    oDebitSessionPos.oMember.set_Prop("CreditAccount", lSupplierID);
                }
                // An empty unit falls back to the internal currency of the last period, so the
                // booking always carries a currency unit.
                if (sCurrUnit.bIsNullOrEmpty())
                    oDebitSessionPos.oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod));
                else
                    oDebitSessionPos.oMember.set_Prop("CurrUnit", sCurrUnit);
                oDebitSessionPos.oMember.set_Prop("FixCurrAmount", bFixCurrAmount);
                // Without a template, bInitTemplateValuesFromAccounts runs only after the account
                // types and numbers above are in place.
                if (YearCloseBookTemplate == 0)
                    oDebitSessionPos.bInitTemplateValuesFromAccounts(oClientInfo);
                oDebitSessionPos.bSave(oClientInfo, false, true);
            }
            // A zero balance books nothing and leaves the counter unchanged; the item still
            // reports success.
            return true;
        }

        /// <summary>
        /// No batch-end work is done here, so this always returns true.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, String sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, String sParams, bool bCancel)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, String sParams)
        {
            return true;
        }


        #endregion
    }
}
