/*
 * Maintains rows in tdCRMEventParticipants keyed by event, address and contact. bEnrole either
 * deletes any row for that key before inserting a fresh one, or, when told not to delete, leaves
 * an existing row unchanged and reports success. bDelete and bExits build the same three-part
 * WHERE clause.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class EventEnrolment
    {
        public static bool bEnrole(ClientInfo oClientInfo, int lEventID, int lAddressID, int lContactID, bool bParticipated)
        {
            // The short overload always replaces an existing row, so re-enrolling updates the
            // Participated flag.
            return bEnrole(oClientInfo, lEventID, lAddressID, lContactID, bParticipated, false);
        }

        public static bool bEnrole(ClientInfo oClientInfo, int lEventID, int lAddressID, int lContactID, bool bParticipated, bool bDontDeleteExistingParticipant)
        {
            try
            {
                // When an existing row is kept, its Participated value stays as it was, even if
                // bParticipated differs.
                if (bDontDeleteExistingParticipant)
                {
                    if (bExits(oClientInfo, lEventID, lAddressID, lContactID))
                    {
                        return true;
                    }
                }
                else
                {
                    bDelete(oClientInfo, lEventID, lAddressID, lContactID);
                }

                // The $n$ placeholders are replaced in order; Participated is written as -1 for
                // true and 0 for false.
                string sSQL = "INSERT INTO tdCRMEventParticipants(CRMEventID,CRMAddressID,CRMContactID,Participated) VALUES($1$,$2$,$3$,$4$)";
                sSQL = StringFunctions.Replace(sSQL, "$1$", lEventID);
                sSQL = StringFunctions.Replace(sSQL, "$2$", lAddressID);
                sSQL = StringFunctions.Replace(sSQL, "$3$", lContactID);
                sSQL = StringFunctions.Replace(sSQL, "$4$", BasicFunctions.IIf(bParticipated, -1, 0));

                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (Exception e)
            {
                // Any exception from the existence check, delete or insert is logged and reported
                // as false instead of being thrown.
                oClientInfo.LogSysEvent("Error: wfCRMMarketing.EventEnrolement:" + e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true whatever glDBDelete reports.
        /// </summary>
        public static bool bDelete(ClientInfo oClientInfo, int lEventID, int lAddressID, int lContactID)
        {
            string sClause = "CRMEventID=" + lEventID.ToString();
            sClause = DataTools.gsClauseAnd(sClause, "CRMAddressID=" + lAddressID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, "CRMContactID=" + lContactID.ToString());

            DataMethods2.glDBDelete(oClientInfo, "tdCRMEventParticipants", sClause);

            return true;
        }

        public static bool bExits(ClientInfo oClientInfo, int lEventID, int lAddressID, int lContactID)
        {
            string sClause = "CRMEventID=" + lEventID.ToString();
            sClause = DataTools.gsClauseAnd(sClause, "CRMAddressID=" + lAddressID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, "CRMContactID=" + lContactID.ToString());

            // True when a participant row exists with all three IDs.
            return DataMethods.gbDBExists(oClientInfo, "CRMEventID", "tdCRMEventParticipants", sClause);
        }
    }
}
