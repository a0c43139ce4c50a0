/*
 * Books one carry-forward position per impersonal account into the session prepared by
 * glStartCarryBooking. bOpenBatch parses the fiscal year and session ID from sParams and stores
 * the derived periods, dates and carry account in oParams. bGetItemList returns the
 * semicolon-separated account IDs to carry. bProcessItem handles one such ID: it reads the account
 * balance at the carry date and books it against the carry account, using the values that
 * bOpenBatch stored. The document-number counter lives in the client value CarryBooking_Count,
 * which starts at 1 and is incremented here for each booked position.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Accounting.Main;


using Extensions = dorrador.Sys.Data.Extensions;
namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
    public class CarryBookingProcessAcc:IServerProcess
    {
        /// <summary>
        /// Gathers the IDs of impersonal accounts used as group accounts, from three tables, into a
        /// comma list to exclude. It then returns the accounts with CarryBooking 1, or with
        /// CarryBooking 0 and BalanceType 1, for example "12;15;20". The exclusion clause is added
        /// only when the list is non-empty, so the query never contains an empty "not in ()".
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            Recordset oRst;
            FastRecordset oFrs;
            string sID = "";
            bool MoreThenOne = false;
            FastString sTmp = new FastString();
            //Impersonale Konten, die als Gruppenkonto benutzt werden sollen nicht vortragen
            oRst = DataMethods.grsGetDBRecordset(oClientInfo, "ImpersonalAccountID", "tdBookingAccounts", "(AccountName='CredGrpAcc' or AccountName='DebGrpAcc') and ImpersonalAccountID > 0");
            while (!oRst.EOF)
            {
                // The comma is added only before the second and later IDs. An ID that appears in
                // more than one table is simply listed twice, which does not change the NOT IN
                // result.
                if (Extensions.bIsNotNullOrEmpty(sID))
                    sID += ",";
                sID += oRst["ImpersonalAccountID"].lValue;
                oRst.MoveNext();
            }
            oRst = DataMethods.grsGetDBRecordset(oClientInfo, "ImpersonalAccountID", "tdGroupAccounts", "ImpersonalAccountID > 0");
            while (!oRst.EOF)
            {
                if (Extensions.bIsNotNullOrEmpty(sID))
                    sID += ",";
                sID += oRst["ImpersonalAccountID"].lValue;
                oRst.MoveNext();
            }
            oRst = DataMethods.grsGetDBRecordset(oClientInfo, "ImpersonalAccountID", "tdGroupAccountsS", "ImpersonalAccountID > 0");
            while (!oRst.EOF)
            {
                if (Extensions.bIsNotNullOrEmpty(sID))
                    sID += ",";
                sID += oRst["ImpersonalAccountID"].lValue;
                oRst.MoveNext();
            }
            string sWhere = "";
            if (Extensions.bIsNotNullOrEmpty(sID))
                sWhere = " and accountid not in (" + sID + ")";
            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "AccountID", "tdImpersonalAccounts INNER JOIN tdImpersonalAccountTypes on tdImpersonalAccountTypes.TypeID = tdImpersonalAccounts.AccountType "
                , "((CarryBooking=0 AND BalanceType=1) OR CarryBooking=1) " + sWhere);
            // Semicolons separate the returned IDs, unlike the commas used in the exclusion list
            // above.
            while (!oFrs.EOF)
            {
                if (MoreThenOne)
                    sTmp.bAppend(";");
                else
                    MoreThenOne = true;
                sTmp.bAppend(oFrs[0].lValue);
                oFrs.MoveNext();
            }
            sItemList = sTmp.sString;

            return true;
        }

        /// <summary>
        /// sItemID is an AccountID from bGetItemList. The balance is read at CarryDate, the end of
        /// the last period. If the account has its own currency that differs from the internal
        /// currency of the last period, the internal-currency balance is read as well and
        /// FixCurrAmount is set on the position.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            decimal dcDebBalance, dcDebBalanceInternal;
            int lAccountID = DataTypeFunctions.glCInt(sItemID);
            bool bFCurrAcc;
            SessionPos oPos;
            string sCurrUnitAcc;
            System.DateTime dtCarryDate = oParams.get_dtProp("CarryDate", new System.DateTime());
            System.DateTime dtBookingDate = oParams.get_dtProp("BookingDate", new System.DateTime());
            int lPeriodInt = oParams.get_lProp("Period");
            int lLastPeriod = oParams.get_lProp("LastPeriod");
            // The counter is read here, then incremented and written back as soon as a position is
            // created. After the profit/loss position (count 1), the first booked account gets
            // document number "18 2" for fiscal year 17.
            int lCounter = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_Count");
            int lSessionID = oParams.get_lProp("SessionID");
            int lFiscalYear = oParams.get_lProp("FiscalYear");
            int lAccountCarry = oParams.get_lProp("AccountCarry");
            sCurrUnitAcc = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdImpersonalAccounts", "AccountID=" + lAccountID);
            dcDebBalance = Main.Balance.gcGetAccountBalance(oClientInfo, lAccountID, wfEnumAccountTypes.wfAccountTypeImpersonal, oClientInfo.oClientProperties.lDivisionNr, dtCarryDate, ref sCurrUnitAcc);
            bFCurrAcc = false;
            dcDebBalanceInternal = 0;
            if (Extensions.bIsNotNullOrEmpty(sCurrUnitAcc))
            {
                if (sCurrUnitAcc != Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod)) //Bilanzstichtag   
                    bFCurrAcc = true;
            }
            if (bFCurrAcc)
                dcDebBalanceInternal = Main.Balance.gcGetAccountBalanceInternal(oClientInfo, lAccountID, wfEnumAccountTypes.wfAccountTypeImpersonal, oClientInfo.oClientProperties.lDivisionNr, dtCarryDate);

            // When both balances are zero, no position is created and the counter does not
            // advance.
            if (dcDebBalance != 0 || dcDebBalanceInternal != 0)         // Buchungssatz erstellen
            {
                lCounter++;
                ClientValues.gbSetClientValue(oClientInfo, "CarryBooking_Count", lCounter);
                int lTemplateID;
                if (dcDebBalance > 0 || dcDebBalanceInternal > 0)
                    lTemplateID = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingYearClose_TemplateCarryAccDebit", 0, oClientInfo.oClientProperties.lDivisionNr, 0);
                else
                    lTemplateID = GeneralProperties.glGetGeneralProperty(oClientInfo, "AccountingYearClose_TemplateCarryAccCredit", 0, oClientInfo.oClientProperties.lDivisionNr, 0);

                oPos = new SessionPos();
                oPos.bInitSessionValues(oClientInfo, lSessionID);

                if (lTemplateID != 0)
                    oPos.bInitTemplateValues(oClientInfo, lTemplateID);
                oPos.oMember.set_Prop("DocumentNumber", (lFiscalYear + 1).ToString() + " " + lCounter);
                // A positive balance debits the account and credits the carry account. Otherwise
                // both amounts are negated and the sides swap. For example, a balance of -250
                // books 250 from the carry account to the account.
                if (dcDebBalance > 0 || dcDebBalanceInternal > 0)
                {
                    oPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                    oPos.oMember.set_Prop("DebitAccount", lAccountID);

                    oPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                    oPos.oMember.set_Prop("CreditAccount", lAccountCarry);
                    oPos.oMember.set_Prop("BookingAmount", dcDebBalance);
                    oPos.oMember.set_Prop("BookingAmountInternal", dcDebBalanceInternal);
                }
                else
                {
                    oPos.oMember.set_Prop("BookingAmount", (-1) * dcDebBalance);
                    oPos.oMember.set_Prop("BookingAmountInternal", (-1) * dcDebBalanceInternal);
                    oPos.oMember.set_Prop("DebitAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                    oPos.oMember.set_Prop("DebitAccount", lAccountCarry);

                    oPos.oMember.set_Prop("CreditAccountType", wfEnumAccountTypes.wfAccountTypeImpersonal);
                    oPos.oMember.set_Prop("CreditAccount", lAccountID);
                }
                // Accounts without their own currency are booked in the internal currency of the
                // last period.
                if (Extensions.bIsNullOrEmpty(sCurrUnitAcc))
                    oPos.oMember.set_Prop("CurrUnit", Currencies.gsCurrUnitInternal(oClientInfo, lLastPeriod));
                else
                    oPos.oMember.set_Prop("CurrUnit", sCurrUnitAcc);
                oPos.oMember.set_Prop("FixCurrAmount", bFCurrAcc);
                if (lTemplateID == 0)
                    oPos.bInitTemplateValuesFromAccounts(oClientInfo);
                oPos.bSave(oClientInfo, false, true);
            }

            return true;
        }

        /// <summary>
        /// sParams holds "year;session". For "17;345" this gives FiscalYear 17, SessionID 345 and
        /// Period 18001. LastPeriod is the highest non-year-end period between 17000 and 17999.
        /// BookingDate is the start of 18001 and CarryDate is the end of LastPeriod. AccountCarry
        /// comes from the client value set by glStartCarryBooking, defaulting to 0.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            string[] ArrStr = StringFunctions.Split(sParams, ";");
            int lFiscalYear = DataTypeFunctions.glCInt(ArrStr[0]);

            oParams.set_Prop("FiscalYear", lFiscalYear);
            oParams.set_Prop("SessionID", DataTypeFunctions.glCInt(ArrStr[1]));

            int lLastPeriod = DataMethods.glGetDBValue(oClientInfo, "Period", "tdPeriods",
                "YearEndPeriod=0  AND Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + "999 ORDER BY Period Desc");
            oParams.set_Prop("LastPeriod", lLastPeriod);

            int lPeriod = DataTypeFunctions.glCInt((lFiscalYear + 1).ToString() + "001");
            oParams.set_Prop("Period", lPeriod);

            System.DateTime dtBookingDate;
            dtBookingDate = Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("Period"), true);
            oParams.set_Prop("BookingDate", dtBookingDate);
            System.DateTime dtCarryDate;
            dtCarryDate = Period.gdtPeriod2Date(oClientInfo, oParams.get_lProp("LastPeriod"), false);
            oParams.set_Prop("CarryDate", dtCarryDate);
            int lCarryAccountID = ClientValues.glGetClientValue(oClientInfo, "CarryBooking_AccountCarry", 0);
            oParams.set_Prop("AccountCarry", lCarryAccountID);
           
            return true;
        }

        /// <summary>
        /// The remaining process steps do no work and report success.
        /// </summary>
        public bool    bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
           
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {

            return true;
        }

    }
}
