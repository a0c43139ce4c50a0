/*
 * Sends newsletter emissions in timed batches. OnBefore goes through every emission in send state
 * 1 or 2 whose start time has passed and calls mSendNextBatch for it. That method is guarded by
 * the general property NewsletterTimerSendMark, which holds the start time of a run and is shared
 * by all emissions and callers; no batch starts while the mark is less than 15 minutes old. A
 * batch opens a SendNewsletter sender and takes up to the configured number of journal rows still
 * in state 0. Each row is marked 7 and handed to bProcessItem. When no row is left, the emission
 * is closed with state 4 and the count of sent rows.
 */
using System;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    class TimerNewsletterSend : ISysEvents
    {
        public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo
                          , string sPublisher
                          , string sEventName
                          , string sParams
                          , ref bool bCancel
                          , ref string sMsg)
        {
            // Column 0 is EmissionID and column 1 is StartSendDate, following the select list; the
            // index access below relies on that order.
            FastRecordset frsEmission = DataMethods.gfrsGetFastRecordset(oClientInfo,
                                                                  "EmissionID, StartSendDate",
                                                                  "tdNewsletterEmissions",
                                                                  "SendState IN (1,2)");
            while (!frsEmission.EOF)
            {
                // Emissions whose start time is still in the future are skipped until a later
                // timer event.
                if (frsEmission[1].dtValue < DateTime.Now)
                {
                    mSendNextBatch(oClientInfo, frsEmission[0].lValue);
                }
                frsEmission.MoveNext();
            }


        }
        private void mSendNextBatch(ClientInfo oClientInfo, int lEmissionID)
        {
            // Reads the start time of the last run; an empty or unparsable value fails the gbDate
            // check and lets this run start.
            DateTime dtLastStart = DataTypeFunctions.gdtCDate(GeneralProperties.gsGetGeneralProperty(oClientInfo, "NewsletterTimerSendMark", null));
            if (DataTypeFunctions.gbDate(dtLastStart))
            {
                // A mark set at 10:00 blocks new runs until 10:15, so timer events do not overlap
                // a batch that is still running.
                if (DateTime.Now < dtLastStart.AddMinutes(15))
                {
                    // process still running
                    return;
                }
            }
            // The mark is set before any sending, and it is cleared at the end of the method.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "NewsletterTimerSendMark", DateTime.Now, 0, 0);

            SendNewsletter oSender = new SendNewsletter();
            DynamicObject oRefOpenData = new DynamicObject();
            string sRefClientOpenData = "<Params><Emission>" + lEmissionID.ToString() + "</Emission></Params>";
            // The emission ID reaches the sender as XML, for example
            // <Params><Emission>42</Emission></Params>. If opening fails, nothing is sent and the
            // mark is cleared.
            if (oSender.bOpenBatch(oClientInfo, sRefClientOpenData, oRefOpenData))
            {
                int lAntal = GeneralProperties.glGetGeneralProperty(oClientInfo, "NewsletterTimerSendBatchSize", null);
                if (lAntal == 0)
                {
                    // A batch size read as 0 becomes 25 journal rows per run.
                    lAntal =  25;
                }
             
                QueryParams pQueryParams = new QueryParams("EmissionID", lEmissionID);
                string sFilter = "EmissionID=@EmissionID AND SendState=0";
                // Fetches at most lAntal journal rows of this emission that are still in SendState
                // 0.
                FastRecordset frsJournal = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo
                                                                            , "TOP " + lAntal.ToString()
                                                                            + " AddressID"
                                                                            + ",ContactID"
                                                                            , "tdNewsletterJournal"
                                                                            , sFilter
                                                                            , pQueryParams
                                                                            , ""
                                                                            , "EMail"
                                                                            , PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Nothing is left to send, so the emission gets state 4, today's date and the
                // number of rows in state 1. This path returns before the clear at the end, so the
                // mark stays set and further batches for any emission wait until its 15 minutes
                // have passed.
                if (frsJournal.EOF)
                {
                    // alle versendet worden
                    int lSendCount = DataMethods.glGetDBCountPQ(oClientInfo, "tdNewsletterJournal", "EmissionID=@EmissionID AND SendState=1", pQueryParams);
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdNewsletterEmissions", "SendState=4, SendDate=" + System.DateTime.Today.gs2Sql() + ", SendCount=" + lSendCount.ToString(), "EmissionID=@EmissionID", pQueryParams);
                    return;
                }
                // setze status in emission auf aktiv send
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdNewsletterEmissions", "SendState=2", "EmissionID=@EmissionID", pQueryParams);

                // alle adressIDs am stück versenden
                while (!frsJournal.EOF)
                {
                    int lAddressID = frsJournal[0].lValue;
                    int lContactID = frsJournal[1].lValue;


                    // The same QueryParams object now also carries AddressID and ContactID, which
                    // narrows the filter to a single journal row.
                    pQueryParams.AddParam("AddressID", lAddressID);
                    pQueryParams.AddParam("ContactID", lContactID);
                    sFilter = "EmissionID=@EmissionID AND AddressID=@AddressID  AND ContactID=@ContactID";
                    // The state is read again for each row, so a row whose state changed after the
                    // batch query is skipped.
                    int lSendState = DataMethods.glGetDBValuePQ(oClientInfo, "SendState", "tdNewsletterJournal", sFilter, pQueryParams);
                    if (lSendState == 0)
                    {

                        // einzelnen Versand starten
                        // empfängeradresse setzen auf senden.. etc
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdNewsletterJournal", "SendState=7", sFilter, pQueryParams);
                        // The group ID joins both IDs with a dot; address 12 with contact 0 gives
                        // 12.0.
                        string sGroupID = lAddressID + "." + lContactID;
                        oSender.bProcessItem(oClientInfo, "", oRefOpenData, sGroupID);
                    }
                    frsJournal.MoveNext();
                }
            }
            // Clears the mark so the next emission in OnBefore, or the next timer event, can start
            // a batch right away.
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "NewsletterTimerSendMark", 0, 0);
        }

        /// <summary>
        /// Nothing is done after the event; sending happens in OnBefore.
        /// </summary>
        public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo
                          , string sPublisher
                          , string sEventName
                          , string sParams
                          , ref bool bError
                          , ref string sMsg)
        {
        }

        public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo
                        , string sPublisher
                        , string sEventName
                        , string sParams
                        , ref string sMsg)
        {
        }


    }
}
