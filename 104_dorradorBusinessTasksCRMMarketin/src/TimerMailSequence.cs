/*
 * Runs one pass of timed mail sequence processing each time the timer event fires, and all of the
 * work is in OnBefore. The pass gives any sequence without a next check date today's date, then
 * takes the first sequence that is due. If that sequence is not already in process, it prunes its
 * old address assignments and passes up to one batch of due, unsent entry and assignment pairs to
 * MailSequence.gbSendAddress. The InProcess column of tdMailSequences acts as a claim between
 * runs: it is set to -1 before sending and reset to 0 afterwards. A sequence keeps its due date
 * while it still yields rows, so later events continue the batch.
 */
using System;
using System.Net.Mail;
using System.Data.SqlTypes;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.CRM.Marketing;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class TimerMailSequence : ISysEvents
    {
        #region ISysEvents Members

        /// <summary>
        /// Nothing is done after the event; the timer work happens in OnBefore.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo
                          , string sPublisher
                          , string sEventName
                          , string sParams
                          , ref bool bError
                          , ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo
                           , string sPublisher
                           , string sEventName
                           , string sParams
                           , ref bool bCancel
                           , ref string sMsg)
        {
            // Sequences with no next check date become due today, so newly set up sequences are
            // found by the query below in the same pass.
            DataMethods2.glDBUpdate(oClientInfo
                             , "tdMailSequences"
                             , "NextCheckDate=" + DataTools.gsDate2Sql(DateTime.Today)
                             , "NextCheckDate is null");

            // Only the first row of this result is handled, since there is no loop over rs; other
            // due sequences wait for later timer events.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo
                                                         , "MailSequenceID"
                                                                + ",InProcess"
                                                                + ",MaxDays"
                                                                + ",StartCheckTime"
                                                         , "tdMailSequences"
                                                         , "NextCheckDate <= "
                                                               + DataTools.gsDateTime2Sql(DateTime.Now)
                                                         , ""
                                                         , ""
                                                         , PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rs.EOF)
            {
                // A non-zero InProcess means another run has claimed this sequence, so this pass
                // leaves it alone.
                if (rs["InProcess"].lValue == 0)
                {
                    if (rs["MaxDays"].lValue > 0)
                    {
                        // Removes assignments older than MaxDays. With MaxDays 30, an assignment
                        // made on day 1 gives day 31 from DATEADD, so it is deleted from day 32
                        // on. The join to tdMailSequenceEntries limits the delete to this
                        // sequence.
                        DataMethods2.glDBDelete(
                            oClientInfo
                          , "tdMailSequenceAddressAssignments FROM tdMailSequenceAddressAssignments "
                            + "inner join tdMailSequenceEntries on tdMailSequenceEntries.MailSequenceID = tdMailSequenceAddressAssignments.MailSequenceID"
                          , "DATEADD(day, " + rs["MaxDays"].lValue.ToString() + ", AssignDate) < "
                                + DataTools.gsDate2Sql(DateTime.Today)
                                + " AND tdMailSequenceEntries.MailSequenceID="
                                + rs["MailSequenceID"].lValue.ToString());
                    }

                    // Batchsize ermitteln
                    int lNextSendCount = DataMethods.glGetDBValue(oClientInfo
                                                                , "PropertyValue   "
                                                                , "tdMailDefaultProperties"
                                                                , "UserID = 'ALL' AND PropertyName = 'MailSequenceProcess'"
                                                                , 100
                                                                , PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // 100 is passed to the lookup, and it is also used here when the stored value
                    // reads as 0, so a batch never has size 0.
                    if (lNextSendCount == 0)
                    {
                        lNextSendCount = 100;
                    }

                    // Claims the sequence before sending. The reset to 0 further down sits after
                    // the try block and the catch swallows exceptions, so the claim is released
                    // even when sending throws.
                    DataMethods2.glDBUpdate(
                            oClientInfo
                          , "tdMailSequences"
                          , "InProcess=-1"
                          , "MailSequenceID=" + rs["MailSequenceID"].lValue.ToString());

                    Recordset rsSend;
                    try
                    {
                        // Only registration state 1 passes the IN lists below, unless the general
                        // property NewsletterNoNewsletterRegFilter is set; then states 0 and 1
                        // both pass.
                        string sBaseType = "1";
                        // wenn general property -> dann 0,1
                        if (GeneralProperties.gbGetGeneralProperty(oClientInfo,
                                                  "NewsletterNoNewsletterRegFilter", false, 0, 0))
                        {
                            sBaseType = "0,1"; // kein filter!
                        }

                        // Alle MSAA ermitteln welche noch nicht versendet wurden
                        rsSend = DataMethods.grsGetDBRecordset(
                            oClientInfo
                          , "Top " + lNextSendCount.ToString()
                                + " MailSequenceAssignID, tdMailSequenceEntries.MailSequenceEntryID"

                          , "tdMailSequenceEntries "
                                + "inner join tdMailSequenceAddressAssignments "
                                + " on tdMailSequenceEntries.MailSequenceID = tdMailSequenceAddressAssignments.MailSequenceID "
                                + "left join tdMailSequenceSendLog "
                                + " on tdMailSequenceSendLog.MailSequenceEntryID =  tdMailSequenceEntries.MailSequenceEntryID "
                                + " and tdMailSequenceSendLog.AddressID = tdMailSequenceAddressAssignments.AddressID "
                                + " and tdMailSequenceSendLog.ContactID =  tdMailSequenceAddressAssignments.ContactID "
                                    + " left join tdAddresses on tdAddresses.AddressID = tdMailSequenceAddressAssignments.AddressID "
                                    + " left join tdContacts on tdContacts.ContactID = tdMailSequenceAddressAssignments.ContactID "


                            , "MailID is null "
                                + "and DATEADD(day, AfterDays, AssignDate) <= "
                                + DataTools.gsDate2Sql(DateTime.Today)
                                + " and tdMailSequenceEntries.MailSequenceID = "
                                + rs["MailSequenceID"].lValue.ToString()
                                + " and tdAddresses.NoNewsletters=0 AND (tdAddresses.NewsletterRegistrationState IN (" + sBaseType + ") OR tdContacts.NewsletterRegistrationState=1)"
                                + " and tdAddresses.InActive=0 "
                                + "and ((tdContacts.InActive=0 and tdContacts.NoNewsletters=0 "
                                + "AND tdContacts.NewsletterRegistrationState IN (" + sBaseType + ") " 
                                + " ) "
                                + " or tdMailSequenceAddressAssignments.ContactID = 0 )"

                          , ""
                          , ""
                          , PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // The query above pairs every entry of the sequence with every address
                        // assignment and left-joins the send log on entry, address and contact. It
                        // keeps pairs where MailID is null and whose AfterDays delay from
                        // AssignDate has passed; with AfterDays 3 and an assignment on day 10, the
                        // pair qualifies from day 13. The address must be active and open to
                        // newsletters, and so must the contact unless ContactID is 0.
                        if (!rsSend.EOF)
                        {
                            // Rows are sent one at a time, and NextCheckDate is left as it is, so
                            // the sequence is due again on the next timer event and the next batch
                            // follows.
                            while (!rsSend.EOF)
                            {
                                // tdMailSequenceSendLog eintrag schreiben
                                MailSequence.gbSendAddress(oClientInfo
                                                         , rsSend["MailSequenceAssignID"].lValue
                                                         , rsSend["MailSequenceEntryID"].lValue);
                                rsSend.MoveNext();
                            }
                        }
                        else
                        {
                            // No due pair is left, so the next check moves to tomorrow at
                            // StartCheckTime. A StartCheckTime of 08:00 yields today's short date
                            // plus " 08:00", which is parsed and then moved forward by one day.
                            DataMethods2.glDBUpdate(
                              oClientInfo
                              , "tdMailSequences"
                              , "NextCheckDate=" + DataTools.gsDateTime2Sql(
                                                           DataTypeFunctions.DateAdd("d", 1,
                                                                DataTypeFunctions.gdtCDate(DateTime.Today.ToShortDateString()
                                                                                        + " "
                                                                                        + rs["StartCheckTime"].sValue)))

                              , "MailSequenceID=" + rs["MailSequenceID"].lValue.ToString());
                        }
                    }
                    catch (System.Exception)
                    {
                    }
                    // Releases the claim taken above so later runs can process this sequence
                    // again.
                    DataMethods2.glDBUpdate(
                              oClientInfo
                              , "tdMailSequences"
                              , "InProcess=0"
                              , "MailSequenceID=" + rs["MailSequenceID"].lValue.ToString());
                }
            }
        }

        /// <summary>
        /// The timer needs no information handling.
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo
                        , string sPublisher
                        , string sEventName
                        , string sParams
                        , ref string sMsg)
        {
        }

        #endregion
    }
}
