/*
 * Sends one templated e-mail per open position of a debit advice batch and keeps a per-client
 * tally of sent and failed mails. bGetItemList turns a batch ID into a semicolon-separated list of
 * position IDs. bProcessItem then resolves each position through its open item and customer to an
 * address, fills the placeholders, optionally attaches a PDF and sends. bOpenServerProcess zeroes
 * the counters and the info text kept as client values, bProcessItem increments them, and
 * bCloseServerProcess turns them into a summary stored under the same info key, so the open step
 * must run before the items for counts to start at zero.
 */
using System;
using System.Text;
using System.Threading;
using dorrador.BusinessTasks.Base.MailTools; 
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{    
    /// <summary>
    /// Serverprozess DebitAdviceProposalMailing
    /// </summary>
    public class DebitAdviceProposalMailing : IServerProcess
    {
        /// <summary>
        /// Client value keys for the success and failure counters of this process; they differ from
        /// the payment proposal keys, so the two processes keep separate tallies.
        /// </summary>
        private const string msEmailCountOK = "DebitAdviceProposalMailing_EmailCountOK";
        private const string msEmailCountErr = "DebitAdviceProposalMailing_EmailCountErr";
        /*-----------------------------------------------------------------------------------*/ 
        ///<summary>
        /// Filter erstellen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sItemList"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/ 
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
           
                //BatchID als Parameter 체bergeben
                int lBatchID = DataTypeFunctions.glCInt(sParams);
                // sParams is taken as the batch ID; glCInt turns it into the number that the
                // filter is built from.
                string sWhere = "BatchID=" + lBatchID;
                //hier einschr채nken
                sWhere += @" AND SumPosID is NULL AND ProcessFlag=2";
            //Positionen, die versendet werden sollen
                FastRecordset rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdDebitAdviceBatchPos", sWhere,"","",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Each PosID is prefixed with ";" and the first separator is stripped afterwards;
                // rows 5, 9 and 12 give ";5;9;12" and then "5;9;12".
                StringBuilder oSb = new StringBuilder();
                if (!rs.EOF)
                {
                    while (!rs.EOF)
                    {
                        oSb.Append(";");
                        oSb.Append(rs[0].lValue);
                        rs.MoveNext();
                    }
                    // Only reached when at least one row was appended, so there is always a
                    // leading ";" to remove here.
                    oSb.Remove(0, 1);
                }
                // With no matching rows the list is the empty string and the method still reports
                // success.
                sItemList = oSb.ToString();
                return true;
         }
       /*-----------------------------------------------------------------------------------*/
        /// <summary>
       /// Prozessschritt: jeweils eine E-Mail erzeugen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <param name="sItemID"></param>
        /// <returns></returns>
       /*-----------------------------------------------------------------------------------*/
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
                // The position is joined to its open item and from there to the customer, whose
                // AddressID is the mail recipient's address; 0 comes back when no row matches.
                int lPosId = DataTypeFunctions.glCInt(sItemID);
                String sWhere = "tdDebitAdviceBatchPos p INNER JOIN tdOpenItemsDebtMain oi ON p.OpenItemID=oi.OpenItemID" +
                      " INNER JOIN tdCustomers s ON oi.CustomerID=s.CustomerID";
                String sWhereCondition = "PosID=" + lPosId;
                int lAddressID = DataMethods.glGetDBValue(oClientInfo, "s.AddressID", sWhere, sWhereCondition,0,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sWhereCondition = "UseForDebitAdvice=-1 AND AddressID=" + lAddressID;
                // Picks the contact of that address flagged with UseForDebitAdvice=-1, or 0 when
                // none is flagged.
                var lContactId = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", sWhereCondition, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                var sToEMail = DebitAdviceBaseData.sEMail(oClientInfo, lAddressID, lContactId);
                // Positions without a usable address (empty or lacking "@") are skipped without
                // touching either counter, and the method still returns true.
                if (!string.IsNullOrEmpty(sToEMail) && sToEMail.Contains("@"))
                {
                    // The pause applies only once at least one mail has gone out successfully, so
                    // the first send of a run is never delayed; failed sends alone never trigger
                    // it.
                    int lEmailCountOK = ClientValues.glGetClientValue(oClientInfo, msEmailCountOK, 0);
                    if (lEmailCountOK > 0)
                    {
                        // MassMailDelay is read from the shared mail properties for UserID 'ALL'
                        // and handed to Thread.Sleep, which takes milliseconds; 0 or a negative
                        // value means no pause.
                        var delay = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties",
                                      "UserID='ALL' AND PropertyName='MassMailDelay'", 0,
                                      Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (delay > 0)
                            System.Threading.Thread.Sleep(delay);
                    }

                    var sDefaultFrom = MailTools.sGetDefaultEMail(oClientInfo);
                    // The debit advice variant looks up the template ID again for each position.
                    var lTemplateID = DebitAdviceBaseData.lMailTemplateId(oClientInfo);
                    string[] arrPlaceholders = null;
                    string[] arrPlaceholderContents = null;

                    // Without a template no placeholder arrays are built, and both stay null in
                    // the mail parameters.
                    if (lTemplateID > 0)
                    {

                        // The positions table is rendered only when the template text contains
                        // $PaymentPositions$, checked with CHARINDEX in the database.
                        if (DataMethods.gbDBExists(oClientInfo, "1","tdMailTemplateTexts", "CHARINDEX('$PaymentPositions$',TemplateText)>0 AND MailTemplateID=" + lTemplateID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            // An empty rendering leaves the arrays null, so $PaymentPositions$ is
                            // then not replaced.
                            string sPaymentPositions = ProposalMailingTools.msGetPaymentPositionsHtml(oClientInfo,ProposalMailingTools.rsGetDebitAdvicePositionsRecordset(oClientInfo, lPosId));
                            if (!string.IsNullOrEmpty(sPaymentPositions))
                            {
                                arrPlaceholders = new string[] { "$PaymentPositions$" };
                                arrPlaceholderContents = new string[] { sPaymentPositions };
                            }

                        }

                        if (DataMethods.gbDBExists(oClientInfo, "1","tdMailTemplateTexts", "CHARINDEX('$DueDate$',TemplateText)>0 AND MailTemplateID=" + lTemplateID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            // The latest DueDate of the batch owning this position; new
                            // DateTime(0) is the fallback and equals DateTime.MinValue.
                            DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)", "tdDebitAdviceBatches pb INNER JOIN tdDebitAdviceBatchPos pbp ON pb.BatchID=pbp.BatchID", "PosID=" + lPosId, new DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            // This rejects the fallback, so $DueDate$ is only filled when a real
                            // due date was found.
                            if (dtDueDate > DateTime.MinValue)
                            {
                                if (arrPlaceholders != null)
                                {

                                    // The arrays hold exactly one entry here ($PaymentPositions$),
                                    // so growing to two makes index 1 the new last slot; both
                                    // arrays are grown together to keep names and contents
                                    // aligned.
                                    Array.Resize(ref arrPlaceholders, arrPlaceholders.Length + 1);
                                    arrPlaceholders[1] = "$DueDate$";

                                    Array.Resize(ref arrPlaceholderContents, arrPlaceholderContents.Length + 1);
                                    arrPlaceholderContents[1] = dtDueDate.ToShortDateString();
                                }
                                else
                                {
                                    arrPlaceholders = new string[] { "$DueDate$" };
                                    arrPlaceholderContents = new string[] { dtDueDate.ToShortDateString() };
                                }
                            }
                        }
                    }

                    string sAttachDoc = string.Empty;
                    if (DebitAdviceBaseData.bAttachDebitAdviceProposalList(oClientInfo))
                    {
                        string sError = null;
                        // The record ID joins position and address, e.g. PosID 17 and AddressID
                        // 4021 give "17;4021".
                        int lDocId = lGetListViewPDFDocument(oClientInfo, string.Join(";", lPosId, lAddressID), ref sError);
                        // A document ID of 0 or less means no PDF, and the mail goes out without
                        // attachment.
                        if (lDocId > 0)
                        {
                            sAttachDoc = lDocId.ToString();
                        }
                    }

                    var oMailPars = new SendMailTemplateParams();
                    oMailPars.sMailType = "DebitAdviceProposals";
                    // The position ID is passed as sMailTypeParam, so the sent mail can be tied
                    // back to the position.
                    oMailPars.sMailTypeParam = sItemID;
                    oMailPars.lTemplateID = lTemplateID;
                    oMailPars.lAddressID = lAddressID;
                    oMailPars.lContactID = lContactId;
                    oMailPars.sDefaultFrom = sDefaultFrom;
                    oMailPars.sToEMail = sToEMail;
                    oMailPars.asPlaceHolders = arrPlaceholders;
                    oMailPars.asPlaceHolderContents = arrPlaceholderContents;
                    oMailPars.sDocIDs = sAttachDoc;

                    bool bOK = MailTools.gbSendMailTemplate(oClientInfo, oMailPars);

                    if (bOK)
                    {
                        mbIncrementClientValue(oClientInfo, msEmailCountOK);
                    }
                    else
                    {
                        
                        // Failures are counted before reading the counter, so the value read is 1
                        // exactly on the first failure of the run.
                        mbIncrementClientValue(oClientInfo, msEmailCountErr);
                        var lEmailCountErr = ClientValues.glGetClientValue(oClientInfo, msEmailCountErr, 0);
                        // Only the first failure copies the accumulated error text into the info
                        // client value; later failures add to the count only.
                        if (lEmailCountErr == 1)
                        {//write errlog once
                            if (oClientInfo.oErrors.lCount() > 0)
                            {
                                ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalMailingInfo", oClientInfo.oErrors.sErrText());
                            }
                        }

                    }
                }
            // Every path returns true, so a failed send is only visible through the counters and
            // the info text.
            return true;
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: Prozess wird ge철ffnet.
        /// Fehlerliste wird in client_value gespeichert, z채hler auf 0 gesetzt
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            
                    // The && chain stops at the first write that fails and reports false, leaving
                    // later values as they were.
                    return ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalMailingInfo", string.Empty) &&
                           ClientValues.gbSetClientValue(oClientInfo, msEmailCountOK, 0) &&
                           ClientValues.gbSetClientValue(oClientInfo, msEmailCountErr, 0);
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: Prozess wird ge철ffnet.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            // No per-batch setup is done for debit advices; the template and attach flag are read
            // per item instead.
            return true;
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: um Prozessblock abzuschlie32en
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: um Prozess abzuschlie32en
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="bCancel"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // Any exception is turned into an entry in oErrors and the system log, and the method
            // returns false.
            try
            {  
                int lEmailCountOK = ClientValues.glGetClientValue(oClientInfo, msEmailCountOK, 0);

                string sInfo = Dictionary.gsTranslate(oClientInfo, "Prozess abgeschlossen") + StringFunctions.vbCrLf();
                // Exactly one sent mail uses the singular phrase; 0 and any higher count use the
                // plural one.
                if (lEmailCountOK == 1)
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mail wurde gesendet"), lEmailCountOK);
                else
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mails wurden gesendet"), lEmailCountOK);

                // The stored first-failure error text is appended only when no mail was sent at
                // all.
                if (lEmailCountOK == 0)
                {
                    var sInfoErrLog = ClientValues.gsGetClientValue(oClientInfo, "DebitAdviceProposalMailingInfo", "");
                    if (!string.IsNullOrEmpty(sInfoErrLog))
                    {
                        sInfo += StringFunctions.vbCrLf();
                        sInfo += Dictionary.gsTranslate(oClientInfo, "Fehler aufgetreten: ");
                        sInfo += StringFunctions.vbCrLf();
                        sInfo += sInfoErrLog;
                        
                    }
                }

                // Overwrites the info value, which held the error text, with the final summary for
                // the caller to read.
                ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalMailingInfo", sInfo);
                return true;
            }
            catch (Exception e)
            {
                oClientInfo.oErrors.bAdd("Fehler aufgetreten: " + e.Message);
                oClientInfo.LogSysEvent("Fehler bei Belegversand: bCloseServerProcess: " + e.ToString());
                return false;
            }
        }

        /// <summary>
        /// Read-modify-write of a client value counter, starting from 0 when the value does not
        /// exist yet.
        /// </summary>
        private bool mbIncrementClientValue(ClientInfo oClientInfo, string sValueName )
        {
             int lValue = ClientValues.glGetClientValue(oClientInfo, sValueName, 0) + 1;
             return ClientValues.gbSetClientValue(oClientInfo, sValueName, lValue);
        }

        public static int lGetListViewPDFDocument(ClientInfo oClientInfo,string sRecordID,ref string sError) {
        // The PDF is produced from the position details page under the site's web root, with
        // sRecordID identifying the position and address.
        return ProposalMailingTools.mlGetListViewPDFDocument(oClientInfo, oClientInfo.sWebPageRoot + @"/ie50/accounting/debitadviceproposals/BatchInfoPos/Details/BatchInfoPosDetailsData.aspx", sRecordID,ref sError);
        }

    }
}
