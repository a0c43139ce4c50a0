/*
 * Fills reminder text templates with values looked up for one reminder record.
 * gsReplacePlaceHolders resolves four placeholders, each by its fixed name or the name returned by
 * Dictionary.gsTranslate, and queries the reminder, batch and level tables only when a placeholder
 * is present. Batch, level and period values read for one placeholder are reused by a later one.
 * gsGetPreviousReminderDate supplies the last-reminder value, and gsHandleFormOfAddress fills the
 * salutation separately.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.OpenItems.Reminders
{
	public class Toolfunctions
	{
        /// <summary>
        /// Only the first variant found for each placeholder is replaced; if text holds both the
        /// fixed and the translated name, the translated one stays.
        /// </summary>
        public static string gsReplacePlaceHolders(ClientInfo oClientInfo, int lReminderID, string sText)
		{
            // Sonderfelder
            string sPlaceHolder;
            string sValue;
            DateTime dtPaymentDate;
            int lBatchID = 0;
            int lLevelID = 0;
            int lPaymentPeriod = 0;
            // Zahlungsdatum
            sPlaceHolder = "$ZahlungBis$";
            // InStr returning 0 is treated as not found, so the translated name is tried next and
            // null marks that neither occurs.
            if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0) {
                sPlaceHolder = "$" + Dictionary.gsTranslate(oClientInfo, "ZahlungBis") + "$";
                if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0) sPlaceHolder = null;
            }
            if (sPlaceHolder != null)
            {
                // lBatchID is kept so the due-date placeholder below can skip this query when it
                // was already run.
                lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdReminderResults", "ReminderID=" + lReminderID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                dtPaymentDate = DataMethods.gdtGetDBValue(oClientInfo, "IncomingPaymentsDate", "tdReminderBatches", "BatchID=" + lBatchID.ToString(), new DateTime(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // An empty string replaces the placeholder when the batch has no usable
                // incoming-payments date.
                if (DataTypeFunctions.gbDate(dtPaymentDate))
                    sValue = dtPaymentDate.ToShortDateString();
                else
                    sValue = "";
                sText = StringFunctions.Replace(sText, sPlaceHolder, sValue, true);
            }
            // Datum letzte Mahnung
            sPlaceHolder = "$LetzteMahnung$";
            // Three spellings are accepted here: the German literal, the English literal, then the
            // translated key.
            if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0)
            {
                sPlaceHolder = "$LastReminderDate$";
                if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0)
                {
                    sPlaceHolder = "$" + Dictionary.gsTranslate(oClientInfo, "LetzteMahnung") + "$";
                    if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0) sPlaceHolder = null;
                }
            }
            if (sPlaceHolder != null)
            {
                // The customer ID is needed so the previous-reminder search stays within this
                // customer's reminders.
                int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderId=" + lReminderID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sText = StringFunctions.Replace(sText, sPlaceHolder, gsGetPreviousReminderDate(oClientInfo, lReminderID, lCustomerID), true);
            }
            // Frist [Tage]
            sPlaceHolder = "$Frist$";
            if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0)
            {
                sPlaceHolder = "$" + Dictionary.gsTranslate(oClientInfo, "Frist") + "$";
                if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0) sPlaceHolder = null;
            }
            if (sPlaceHolder != null)
            {
                // lLevelID and lPaymentPeriod are stored for reuse by the due-date placeholder
                // that follows.
                lLevelID = DataMethods.glGetDBValue(oClientInfo, "LevelID", "tdReminderResults", "ReminderID=" + lReminderID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                lPaymentPeriod = DataMethods.glGetDBValue(oClientInfo, "PaymentPeriod", "tdReminderLevels", "LevelID=" + lLevelID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sValue = lPaymentPeriod.ToString();
                sText = StringFunctions.Replace(sText, sPlaceHolder, sValue, true);
            }
            // Frist Datum
            sPlaceHolder = "$FristDatum$";
            if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0)
            {
                sPlaceHolder = "$" + Dictionary.gsTranslate(oClientInfo, "FristDatum") + "$";
                if (StringFunctions.InStr(-1, sText, sPlaceHolder, false) == 0) sPlaceHolder = null;
            }
            if (sPlaceHolder != null)
            {
                // Zero means the value was not loaded above, so it is fetched now; a zero read
                // from the database is likewise fetched again.
                if (lBatchID == 0) lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdReminderResults", "ReminderID=" + lReminderID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                dtPaymentDate = DataMethods.gdtGetDBValue(oClientInfo, "ProcessDate", "tdReminderBatches", "BatchID=" + lBatchID.ToString(), new DateTime(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // CreationDate is used when the batch has no valid ProcessDate.
                if (!DataTypeFunctions.gbDate(dtPaymentDate))
                    dtPaymentDate = DataMethods.gdtGetDBValue(oClientInfo, "CreationDate", "tdReminderBatches", "BatchID=" + lBatchID.ToString(), new DateTime(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lLevelID == 0) lLevelID = DataMethods.glGetDBValue(oClientInfo, "LevelID", "tdReminderResults", "ReminderID=" + lReminderID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lPaymentPeriod == 0) lPaymentPeriod = DataMethods.glGetDBValue(oClientInfo, "PaymentPeriod", "tdReminderLevels", "LevelID=" + lLevelID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The due date is the batch date plus the level's period in days, e.g. a 14-day
                // period gives the batch date moved 14 days forward.
                sValue = dtPaymentDate.AddDays(lPaymentPeriod).ToShortDateString();
                sText = StringFunctions.Replace(sText, sPlaceHolder, sValue, true);
            }
            return sText;
		}
		/// <summary>
		/// Only a template containing $1 triggers a query; any other text is returned unchanged.
		/// </summary>
		public static string gsHandleFormOfAddress(ClientInfo oClientInfo, int lReminderID, string sFormOfAddress)
		{
            if (StringFunctions.InStr(-1, sFormOfAddress, "$1", false) != 0) {
                string sValue;
                // COALESCE prefers the contact's form of address and falls back to the customer's
                // address record; the LEFT JOINs keep the reminder row when a contact or customer
                // is missing.
                sValue = DataMethods.gsGetDBValue(oClientInfo, "COALESCE(co.FormOfAddress, a.FormOfAddress)", "tdReminderResults r LEFT JOIN tdCustomers cu INNER JOIN tdAddresses a on a.AddressID=cu.AddressID ON cu.CustomerID=r.CustomerID LEFT JOIN tdContacts co ON co.ContactID=r.ContactID", "r.ReminderId=" + lReminderID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sFormOfAddress = StringFunctions.Replace(sFormOfAddress, "$1", sValue, true);
            }
            return sFormOfAddress;
        }

		public static string gsGetPreviousReminderDate(ClientInfo oClientInfo, int lLastReminderID, int lCustomerID)
		{
			// Despite its prefix this holds a DateTime, not a string.
			DateTime sReminderDate;
			// Takes the latest position due date over the customer's other reminders, leaving out
			// the given reminder and those whose State is 2, with a null State counted as 0.
			sReminderDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(p.DueDate)", "tdReminderResults r INNER JOIN tdReminderResultsPos p ON r.ReminderID=p.ReminderID", "ISNULL(r.[State],0)<>2 AND r.CustomerID=" + lCustomerID.ToString() + " AND r.ReminderId<>" + lLastReminderID.ToString(), new DateTime(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // When no matching reminder exists the result is not a valid date, so an empty string
            // is returned.
            if (DataTypeFunctions.gbDate(sReminderDate))
            {
				return sReminderDate.ToShortDateString();
			}
			else
			{
				return String.Empty;
			}
		}
}
}
