using System;
using dorrador.Sys.Data;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Payment conditions (tdPaymentConditions): whether the valuta date of a payment follows the
    /// booking date (ValutaDays set), and that date.
    /// </summary>
    public class PaymentConditions
    {
        public static bool gbDynamicValutaDate(ClientInfo oClientInfo, int lConditionID)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "ValutaDays", "tdPaymentConditions", "ConditionID=@ConditionID", new QueryParams("ConditionID", lConditionID), 0) != 0;
        }

        /// <summary>The date plus the condition's ValutaDays.</summary>
        public static DateTime gdtGetValutaDate(ClientInfo oClientInfo, int lConditionID, DateTime dtDate)
        {
            return dtDate.AddDays(DataMethods.glGetDBValuePQ(oClientInfo, "ValutaDays", "tdPaymentConditions", "ConditionID=@ConditionID", new QueryParams("ConditionID", lConditionID), 0));
        }
    }
}
