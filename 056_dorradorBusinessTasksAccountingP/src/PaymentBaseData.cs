/*
 * Reads payment-proposal settings for the client's division from tdPaymentBaseData. Each setting
 * is a row keyed by DivisionNr and BaseDataName, and it holds its value as text in BaseDataValue.
 * Every reader fetches that text through msGetBaseData and then converts it, returning a fixed
 * default when the text is not numeric, not a date or not a defined enum member. Each get_ method
 * only forwards to the reader of the same name. set_dtNextPaymentDate is the only writer, and
 * dtNextPaymentDate reads its value back.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

using wf1 = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class PaymentBaseData
    {
        #region Property accessor
        public static PublicEnums.wfEnumPaymentProposalTypes get_oPaymentProposalType(ClientInfo oClientInfo)
        {
            return oPaymentProposalType(oClientInfo);
        }

        /// <summary>
        /// The stored value must be numeric and a defined wfEnumPaymentProposalTypes member;
        /// anything else yields PayWhenDue.
        /// </summary>
        public static PublicEnums.wfEnumPaymentProposalTypes oPaymentProposalType(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "PaymentProposalType");
            if (wf1.DataTypeFunctions.IsNumeric(sValue) && Enum.IsDefined(typeof(PublicEnums.wfEnumPaymentProposalTypes), wf1.DataTypeFunctions.glCInt(sValue)))
                return (PublicEnums.wfEnumPaymentProposalTypes)wf1.DataTypeFunctions.glCInt(sValue);
            return PublicEnums.wfEnumPaymentProposalTypes.PayWhenDue;
        }

        public static PublicEnums.wfEnumCashDiscountDeductions get_oCashDiscountDeduction(ClientInfo oClientInfo)
        {
            return oCashDiscountDeduction(oClientInfo);
        }

        /// <summary>
        /// This reader uses the same test as oPaymentProposalType, but a value that fails it yields
        /// OnDueDate.
        /// </summary>
        public static PublicEnums.wfEnumCashDiscountDeductions oCashDiscountDeduction(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "CashDiscountDeduction");
            if (wf1.DataTypeFunctions.IsNumeric(sValue) && Enum.IsDefined(typeof(PublicEnums.wfEnumCashDiscountDeductions), wf1.DataTypeFunctions.glCInt(sValue)))
                return (PublicEnums.wfEnumCashDiscountDeductions)wf1.DataTypeFunctions.glCInt(sValue);
            return PublicEnums.wfEnumCashDiscountDeductions.OnDueDate;
        }

        public static int get_lCashDiscountDays(ClientInfo oClientInfo)
        {
            return lCashDiscountDays(oClientInfo);
        }

        /// <summary>
        /// Any numeric value is returned without a range check, so a negative day count passes
        /// through; non-numeric text gives 0.
        /// </summary>
        public static int lCashDiscountDays(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "CashDiscountDays");
            if (wf1.DataTypeFunctions.IsNumeric(sValue))
                return wf1.DataTypeFunctions.glCInt(sValue);
            return 0;
        }

        public static PublicEnums.wfEnumCollectOpenItems get_oCollectOpenItems(ClientInfo oClientInfo)
        {
            return oCollectOpenItems(oClientInfo);
        }

        /// <summary>
        /// Unlike the other enum readers there is no IsNumeric test: the glCInt result goes
        /// straight into Enum.IsDefined, and any value it does not find defined falls back to All.
        /// </summary>
        public static PublicEnums.wfEnumCollectOpenItems oCollectOpenItems(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "CollectOpenItems");
            if (Enum.IsDefined(typeof(PublicEnums.wfEnumCollectOpenItems), wf1.DataTypeFunctions.glCInt(sValue)))
                return (PublicEnums.wfEnumCollectOpenItems)wf1.DataTypeFunctions.glCInt(sValue);
            return PublicEnums.wfEnumCollectOpenItems.All;
        }

        public static int get_lPaymentInterval(ClientInfo oClientInfo)
        {
            return lPaymentInterval(oClientInfo);
        }

        /// <summary>
        /// The default is 1 when the text is not numeric; this value also drives the date fallbacks
        /// of dtNextDebitDate and dtNextPaymentDate.
        /// </summary>
        public static int lPaymentInterval(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "PaymentInterval");
            if (wf1.DataTypeFunctions.IsNumeric(sValue))
                return wf1.DataTypeFunctions.glCInt(sValue);
            return 1;
        }

        public static DateTime get_dtNextDebitDate(ClientInfo oClientInfo)
        {
            return dtNextDebitDate(oClientInfo);
        }

        /// <summary>
        /// A stored date wins. Otherwise the result is the current local date and time plus
        /// lPaymentInterval days: an interval of 7 read at 10:30 gives 10:30 seven days later, and
        /// a missing interval gives one day later.
        /// </summary>
        public static DateTime dtNextDebitDate(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "NextDebitDate");
            if (wf1.DataTypeFunctions.IsDate(sValue))
                return wf1.DataTypeFunctions.gdtCDate(sValue);
            return DateTime.Now.AddDays(lPaymentInterval(oClientInfo));
        }

        public static DateTime get_dtNextPaymentDate(ClientInfo oClientInfo)
        {
            return dtNextPaymentDate(oClientInfo);
        }

        /// <summary>
        /// The fallback is the same as in dtNextDebitDate, but the value is read from
        /// NextPaymentDate, the setting that set_dtNextPaymentDate writes.
        /// </summary>
        public static DateTime dtNextPaymentDate(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "NextPaymentDate");
            if (wf1.DataTypeFunctions.IsDate(sValue))
                return wf1.DataTypeFunctions.gdtCDate(sValue);
            return DateTime.Now.AddDays(lPaymentInterval(oClientInfo));
        }

        /// <summary>
        /// Only rows matching the client's DivisionNr and the name NextPaymentDate are updated. The
        /// date is written in the form produced by gsDate2Sql, and dtNextPaymentDate falls back to
        /// the interval date if IsDate cannot parse it.
        /// </summary>
        public static void set_dtNextPaymentDate(ClientInfo oClientInfo, DateTime dtValue)
        {
            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBaseData", "BaseDataValue= " + DataTools.gsDate2Sql(dtValue), " DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " AND BaseDataName=" + DataTools.gsStr2Sql("NextPaymentDate"));
        }

        public static int get_lPreliminaryLeadTime(ClientInfo oClientInfo)
        {
            return lPreliminaryLeadTime(oClientInfo);
        }

        public static int lPreliminaryLeadTime(ClientInfo oClientInfo)
        {
            string sValue = msGetBaseData(oClientInfo, "PreliminaryLeadTime");
            if (wf1.DataTypeFunctions.IsNumeric(sValue))
                return wf1.DataTypeFunctions.glCInt(sValue);
            return 0;
        }

        public static string get_sBookingText(ClientInfo oClientInfo)
        {
            return sBookingText(oClientInfo);
        }

        public static string sBookingText(ClientInfo oClientInfo)
        {
            return msGetBaseData(oClientInfo, "BookingText");
        }

        public static string get_sAdviceDesc(ClientInfo oClientInfo)
        {
            return sAdviceDesc(oClientInfo);
        }

        public static string sAdviceDesc(ClientInfo oClientInfo)
        {
            return msGetBaseData(oClientInfo, "DebitAdviceDesc");
        }

        public static int get_lBookingNumberType(ClientInfo oClientInfo)
        {
            return lBookingNumberType(oClientInfo);
        }

        /// <summary>
        /// The text is converted with glCInt without an IsNumeric test. PaymentProposalProcess
        /// compares the result with 1 to take the booking number from each open item instead of
        /// from the batch.
        /// </summary>
        public static int lBookingNumberType(ClientInfo oClientInfo)
        {
            return wf1.DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "BookingNumberType"));
        }

        public static int get_lMailTemplateId(ClientInfo oClientInfo)
        {
            return lMailTemplateId(oClientInfo);
        }

        public static int lMailTemplateId(ClientInfo oClientInfo)
        {
            return wf1.DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "MailTemplateID"));
        }

        public static int get_lOutputType(ClientInfo oClientInfo)
        {
            return lOutputType(oClientInfo);
        }

        /// <summary>
        /// Values below 1 are replaced by 2: a stored 0 or -5 yields 2, while a stored 3 is
        /// returned as 3.
        /// </summary>
        public static int lOutputType(ClientInfo oClientInfo)
        {
            int OutputType = wf1.DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "OutputType"));
            if (OutputType < 1)
                OutputType = 2;

            return OutputType;
        }

        /// <summary>
        /// This is the single database lookup of the class. It reads BaseDataValue for the client's
        /// DivisionNr and the given name, quotes the name with gs2Sql and hands sDefault to
        /// gsGetDBValue. The class keeps no cache, so each reader call issues a new query.
        /// </summary>
        private static string msGetBaseData(ClientInfo oClientInfo, string sBaseDataName, string sDefault = "")
        {
            return DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdPaymentBaseData",
                                           "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " AND BaseDataName=" + sBaseDataName.gs2Sql(),
                                           sDefault);
        }

        public static string sEMail(ClientInfo oClientInfo, int lAddressID, int lContactID)
        {
            // The EMail setting is converted to an integer and passed, together with the address
            // and contact IDs, to DebitAdviceBaseData.sEMail, which produces the result.
            return DebitAdviceBaseData.sEMail(oClientInfo, lAddressID, lContactID, wf1.DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "EMail")));
        }

        public static bool bAttachPaymentProposalList(ClientInfo oClientInfo)
        {
            return wf1.DataTypeFunctions.gbCBool(msGetBaseData(oClientInfo, "AttachPaymentProposalList"));
        }

        #endregion
    }
}
