/*
 * Reads the debit-advice settings for the caller's division from tdDebitAdviceBaseData, one row
 * per BaseDataName, and works out which e-mail address a debit advice goes to. Each get_ method
 * returns the same value as its counterpart without the prefix. The e-mail lookup first tries a
 * contact, either the one given or a contact of the address flagged for debit advice. If that
 * yields no e-mail, it falls back to the address's own fields in an order chosen by the EMail
 * setting.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class DebitAdviceBaseData
    {
        public static string get_sBookingText(ClientInfo oClientInfo) => sBookingText(oClientInfo);

        public static string sBookingText(ClientInfo oClientInfo) => msGetBaseData(oClientInfo, "BookingText");

        public static string get_sDebitAdviceDesc(ClientInfo oClientInfo) => sDebitAdviceDesc(oClientInfo);

        public static string sDebitAdviceDesc(ClientInfo oClientInfo) => msGetBaseData(oClientInfo, "DebitAdviceDesc");

        public static string get_sEMail(ClientInfo oClientInfo, int lAddressID) => sEMail(oClientInfo, lAddressID, 0);

        public static string sEMail(ClientInfo oClientInfo, int lAddressID) => sEMail(oClientInfo, lAddressID, 0);

        /// <summary>
        /// Address 0 returns 0 without a query. Otherwise the ContactID of a contact of that
        /// address with UseForDebitAdvice=-1 is returned, or 0 when none matches.
        /// </summary>
        public static int lGetContactID(ClientInfo oClientInfo, int lAddressID) => lAddressID == 0 ? 0 : DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "UseForDebitAdvice=-1 AND AddressID=" + lAddressID.ToString(), 0);

        /// <summary>
        /// The order of the address fallback comes from the EMail base-data setting converted to an
        /// int.
        /// </summary>
        public static string sEMail(ClientInfo oClientInfo, int lAddressID, int lContactID) => sEMail(oClientInfo, lAddressID, lContactID: lContactID, lFieldOption: DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "EMail")));

        /// <summary>
        /// Returns empty when both IDs are 0. An empty contact e-mail falls back to the address
        /// fields, and that fallback also yields an empty string when lAddressID is 0.
        /// </summary>
        public static string sEMail(ClientInfo oClientInfo, int lAddressID, int lContactID, int lFieldOption)
        {
            if (lAddressID == 0 && lContactID == 0)
                return string.Empty;
            string sContactEMail = null;
            if (lContactID == 0)
                lContactID = DebitAdviceBaseData.lGetContactID(oClientInfo, lAddressID);
            if (lContactID != 0)
                sContactEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID=" + lContactID.ToString(), "");
            return !string.IsNullOrEmpty(sContactEMail) ? sContactEMail : DebitAdviceBaseData.msGetEMail(oClientInfo, lAddressID, lFieldOption);
        }

        internal static string msGetEMail(ClientInfo oClientInfo, int lAddressID, int lFieldOption)
        {
            if (lAddressID == 0)
                return string.Empty;
            string sSQL;
            // Option n from 1 to 4 tries CommunicationN first, then Email, then the remaining
            // fields. NULLIF turns empty strings into NULL so that COALESCE skips them. Option 2,
            // for example, checks Communication2, Email, Communication1, Communication3 and then
            // Communication4. Any other option starts with Email.
            switch (lFieldOption)
            {
                case 1:
                    sSQL = "COALESCE(NULLIF(Communication1,''),NULLIF(Email,''),NULLIF(Communication2,''),NULLIF(Communication3,''),Communication4)";
                    break;
                case 2:
                    sSQL = "COALESCE(NULLIF(Communication2,''),NULLIF(Email,''),NULLIF(Communication1,''),NULLIF(Communication3,''),Communication4)";
                    break;
                case 3:
                    sSQL = "COALESCE(NULLIF(Communication3,''),NULLIF(Email,''),NULLIF(Communication1,''),NULLIF(Communication2,''),Communication4)";
                    break;
                case 4:
                    sSQL = "COALESCE(NULLIF(Communication4,''),NULLIF(Email,''),NULLIF(Communication1,''),NULLIF(Communication2,''),Communication3)";
                    break;
                default:
                    sSQL = "COALESCE(NULLIF(Email,''),NULLIF(Communication1,''),NULLIF(Communication2,''),NULLIF(Communication3,''),Communication4)";
                    break;
            }
            return DataMethods.gsGetDBValue(oClientInfo, sSQL, "tdAddresses", "AddressID=" + lAddressID.ToString(), "");
        }

        public static wfEnumDebitAdviceDateMethod get_lDateMethod(ClientInfo oClientInfo) => lDateMethod(oClientInfo);

        /// <summary>
        /// The stored text is converted to an int and cast to wfEnumDebitAdviceDateMethod.
        /// </summary>
        public static wfEnumDebitAdviceDateMethod lDateMethod(ClientInfo oClientInfo) => (wfEnumDebitAdviceDateMethod)DataTypeFunctions.glCInt(DebitAdviceBaseData.msGetBaseData(oClientInfo, "DateMethod"));

        public static wfEnumDebitAdviceDateMethod get_lDiscountMethod(ClientInfo oClientInfo) => lDiscountMethod(oClientInfo);

        /// <summary>
        /// The DiscountMethod setting is cast to the same enum type as DateMethod.
        /// </summary>
        public static wfEnumDebitAdviceDateMethod lDiscountMethod(ClientInfo oClientInfo) => (wfEnumDebitAdviceDateMethod)DataTypeFunctions.glCInt(DebitAdviceBaseData.msGetBaseData(oClientInfo, "DiscountMethod"));

        public static int get_lBookingNumberType(ClientInfo oClientInfo) => lBookingNumberType(oClientInfo);

        public static int lBookingNumberType(ClientInfo oClientInfo) => DataTypeFunctions.glCInt(DebitAdviceBaseData.msGetBaseData(oClientInfo, "BookingNumberType"));

        public static int get_lMailTemplateId(ClientInfo oClientInfo) => lMailTemplateId(oClientInfo);

        public static int lMailTemplateId(ClientInfo oClientInfo) => DataTypeFunctions.glCInt(DebitAdviceBaseData.msGetBaseData(oClientInfo, "MailTemplateID"));

        public static int get_lOutputType(ClientInfo oClientInfo) => lOutputType(oClientInfo);

        public static int lOutputType(ClientInfo oClientInfo)
        {
            int lType = DataTypeFunctions.glCInt(DebitAdviceBaseData.msGetBaseData(oClientInfo, "OutputType"));
            // Any value below 1 becomes 2.
            if (lType < 1)
                lType = 2;
            return lType;
        }

        /// <summary>
        /// Every setting is read for the caller's division by its quoted name, with sDefault passed
        /// as the default of the lookup.
        /// </summary>
        private static string msGetBaseData(ClientInfo oClientInfo, string sBaseDataName, string sDefault = "") => DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdDebitAdviceBaseData", "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " AND BaseDataName=" + sBaseDataName.gs2Sql(), sDefault);

        /// <summary>
        /// The stored text is converted with gbCBool.
        /// </summary>
        public static bool bAttachDebitAdviceProposalList(ClientInfo oClientInfo) => DataTypeFunctions.gbCBool(DebitAdviceBaseData.msGetBaseData(oClientInfo, "AttachDebitAdviceProposalList"));
    }
}
