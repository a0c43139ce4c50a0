/*
 * Carries each customer's open balance into the next fiscal year by posting one booking per
 * customer against the main account held in the client value CarryBooking_DefaultAccountDebit.
 * bGetItemList supplies the customer IDs, and bOpenBatch puts the fiscal year, session ID, periods
 * and dates into oParams. bProcessItem depends on those values, so the batch has to be opened with
 * the same oParams before any item runs. The document counter lives in CarryBooking_Count, the
 * same key the supplier carry process uses, so both processes draw on one number sequence.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;

using static dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
    public class CarryBookingProcessDebt : IServerProcess
    {

        #region IServerProcess Members

        /// <summary>
        /// Joins the customer IDs into one semicolon-separated string, for example "7;12" for IDs 7
        /// and 12. An empty customer table yields an empty string and a true result.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, String sParams, ref String sItemList)
        {
            FastRecordset frstCustomers;

            bool hasData = false;
            FastString sb = new FastString();
            frstCustomers = DataMethods.gfrsGetFastRecordset(oClientInfo, "CustomerID", "tdCustomers", "", "", "CustomerNumber", wfEnumDataSources.wfDataSourceData);

            while (!frstCustomers.EOF)
            {
                // The separator is written only once a first ID exists, which keeps a semicolon
                // from leading the list.
                if (hasData)
                    sb.bAppend(";");
                else
                    hasData = true;

                sb.bAppend(frstCustomers[0].lValue);
                frstCustomers.MoveNext();
            }
            sItemList = sb.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, String sParams, DynamicObject oParams)
        {
            // The first field is the fiscal year and the second the session ID; a string without a
            // semicolon makes aParams[1] throw IndexOutOfRangeException.
            string[] aParams = sParams.Split(';');

            int lFiscalYear = aParams[0].glCInt();
            oParams.set_Prop("FiscalYear", lFiscalYear);
            oParams.set_Prop("SessionID", aParams[1].glCInt());
            // get the date of the last posting period and fill fiscalyear variables
            oParams.set_Prop("LastPeriod", DataMethods.glGetDBValue(oClientInfo, "Period", "tdPeriods",
						"YearEndPeriod=0  AND Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + 
						"999 ORDER BY Period Desc", 0, wfEnumDataSources.wfDataSourceData));
            // With fiscal year 12, the query above looks for the latest non-year-end period in the
            // open range 12000 to 12999, and Period becomes the text "13001" converted to 13001.
            oParams.set_Prop("Period", ((lFiscalYear + 1).ToString() + "001").glCInt());
            oParams.set_Prop("BookingDate", Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("Period"), true));
            // Customer balances are read at CarryDate, the date of the closing year's last regular
            // period, while BookingDate belongs to the first new-year period.
            oParams.set_Prop("CarryDate", Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("LastPeriod"), false));
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, String sParams, DynamicObject oParams, String sItemID)
        {
            int lCustomerID;
            decimal cAmount;
            decimal cAmountInt = 0;
            string sCurrUnit;
            int lCreditAcc = 0;
            bool bFixCurrAmount;
            SessionPos oCreditSessionPos;
            DateTime dtCarryDate;
            DateTime dtBookingDate;
            int lPeriod;
            int lLastPeriod;
            int lDocumentCounter;

            lCustomerID = sItemID.glCInt();

            dtCarryDate = oParams.get_dtProp("CarryDate");
            dtBookingDate = oParams.get_dtProp("BookingDate");
            lPeriod = oParams.get_lProp("Period");
            lLastPeriod = oParams.get_lProp("LastPeriod");
            // Reading the shared counter here lets each item continue numbering from the value the
            // previous item saved.
            lDocumentCounter = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_Count", 0);
            int lSessionID = oParams.get_lProp("SessionID");
            int lFiscalYear = oParams.get_lProp("FiscalYear");

            lCreditAcc = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_DefaultAccountDebit", 0);
            // get the balances
            sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" + lCustomerID,
                                                  "", wfEnumDataSources.wfDataSourceData);
            // The currency unit goes in by ref, and the comparison below uses the value
            // gcGetAccountBalance leaves in it.
            cAmount = Main.Balance.gcGetAccountBalance(oClientInfo, lCustomerID, wfEnumAccountTypes.Customer,
                                                 oClientInfo.oClientProperties.lDivisionNr, dtCarryDate, ref sCurrUnit);
            // get the internal balance
            bFixCurrAmount = false;
            // Only a known unit that differs from the last period's internal currency sets the
            // flag and triggers the internal-balance query; otherwise cAmountInt remains 0.
            if (sCurrUnit.bIsNotNullOrEmpty())
            {
                if (sCurrUnit != Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod))
                    bFixCurrAmount = true;
            }
            if (bFixCurrAmount)
                cAmountInt = Main.Balance.gcGetAccountBalanceInternal(oClientInfo, lCustomerID, wfEnumAccountTypes.Customer,
                                                 oClientInfo.oClientProperties.lDivisionNr, dtCarryDate);
            // is there something to be booked
            if (cAmount != 0)
            {
                //create booking
                lDocumentCounter = lDocumentCounter + 1;
                // The counter is stored before the booking is saved, so a failing save does not
                // hand the same number to the next customer.
                ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_Count", lDocumentCounter);
                // get the SKR net template number

                int YearCloseBookTemplate;
                // The template property follows the sign: CarryDebtDebit for a positive balance
                // and CarryDebtCredit for a negative one, with 0 meaning no template.
                if (cAmount > 0)
                    // Debit balance
                    YearCloseBookTemplate = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingYearClose_TemplateCarryDebtDebit", 0, oClientInfo.oClientProperties.lDivisionNr);
                else
                    YearCloseBookTemplate = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingYearClose_TemplateCarryDebtCredit", 0, oClientInfo.oClientProperties.lDivisionNr);
                // create booking 
                oCreditSessionPos = new SessionPos();
                oCreditSessionPos.bInitSessionValues(oClientInfo, lSessionID);
                // Template values are loaded before the properties below, so the document number,
                // accounts and amounts set next are the ones that get saved; counter 5 in fiscal
                // year 12 gives "13 5".
                if (YearCloseBookTemplate != 0)
                    oCreditSessionPos.bInitTemplateValues(oClientInfo, YearCloseBookTemplate);
                //load account info from template if the bookingtemplate is defined in GeneralProperties
                oCreditSessionPos.oMember.set_Prop("DocumentNumber", lFiscalYear + 1 + " " + lDocumentCounter);
                // A balance of 80 debits the customer and credits the main account, while -80 is
                // booked as a positive 80 with the sides reversed.
                if (cAmount > 0)
                {
                    // Debit balance
                    oCreditSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.Customer);
                    oCreditSessionPos.oMember.set_Prop("DebitAccount", lCustomerID);
                    oCreditSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.MainAccount);
                    oCreditSessionPos.oMember.set_Prop("CreditAccount", lCreditAcc);
                    oCreditSessionPos.oMember.set_Prop("BookingAmount", cAmount);
                    oCreditSessionPos.oMember.set_Prop("BookingAmountInternal", cAmountInt);
                }
                else
                {
                    // Credit balance
                    oCreditSessionPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.MainAccount);
                    oCreditSessionPos.oMember.set_Prop("DebitAccount", lCreditAcc);
                    oCreditSessionPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.Customer);
                    oCreditSessionPos.oMember.set_Prop("CreditAccount", lCustomerID);
                    oCreditSessionPos.oMember.set_Prop("BookingAmount", -1*cAmount);
                    oCreditSessionPos.oMember.set_Prop("BookingAmountInternal", -1*cAmountInt);
                }
                // Without a unit, the internal currency of the last period is used.
                if (sCurrUnit.bIsNullOrEmpty())
                    oCreditSessionPos.oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod));
                else
                    oCreditSessionPos.oMember.set_Prop("CurrUnit", sCurrUnit);
                oCreditSessionPos.oMember.set_Prop("FixCurrAmount", bFixCurrAmount);
                // When no template was loaded, bInitTemplateValuesFromAccounts is called only
                // after both account sides are set.
                if (YearCloseBookTemplate == 0)
                    oCreditSessionPos.bInitTemplateValuesFromAccounts(oClientInfo);
                oCreditSessionPos.bSave(oClientInfo, false, true);
            }
            // Zero balances skip the booking and the counter increment, and the item still reports
            // success.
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
