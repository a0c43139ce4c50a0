/*
 * Sends payment proposal mails: one templated e-mail per open position of a payment batch,
 * addressed to the supplier, with sent and failed counts kept as client values across the run.
 * Unlike the debit advice variant, the template ID and the attach-list flag are read once in
 * bOpenBatch and carried to each bProcessItem call in oParams. ProposalDebtParams is a separate
 * holder for selection settings such as customer range, group, bank account, amount and dates; it
 * loads them from XML stored on a batch row or passed in, and can write them back as XML into a
 * client value.
 */
using System;
using System.Text;
using System.Threading;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
   /// <summary>
   /// Serverprozess PaymentProposalMailing
   /// </summary>
    public class PaymentProposalMailing : IServerProcess
    {
        /// <summary>
        /// Client value keys for this process's counters, kept apart from the debit advice keys.
        /// </summary>
        private const string msEmailCountOK = "PaymentProposalMailing_EmailCountOK";
        private const string msEmailCountErr = "PaymentProposalMailing_EmailCountErr";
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
            // The batch ID comes from sParams; only positions without a sum position and with
            // ProcessFlag=2 are listed.
            string sWhere = "BatchID=" + lBatchID;
            //hier einschr채nken
            sWhere += @" AND SumPosID is NULL AND ProcessFlag=2";
            //Positionen, die versendet werden sollen
            FastRecordset rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdPaymentBatchPos", sWhere, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Builds ";a;b;c" and strips the first ";", so three rows with IDs 3, 8 and 11 yield
            // "3;8;11"; no rows yield "".
            StringBuilder oSb = new StringBuilder();
            if (!rs.EOF)
            {
                while (!rs.EOF)
                {
                    oSb.Append(";");
                    oSb.Append(rs[0].lValue);
                    rs.MoveNext();
                }
                oSb.Remove(0, 1);
            }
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
            // The position's open item is joined to the supplier, whose AddressID receives the
            // mail; 0 when nothing matches.
            int lPosId = DataTypeFunctions.glCInt(sItemID);
            String sWhere = "tdPaymentBatchPos p INNER JOIN tdOpenItemsCredMain oi ON p.OpenItemID=oi.OpenItemID " +
                            " INNER JOIN tdSuppliers s ON oi.SupplierID=s.SupplierID";
            String sWhereCondition = "PosID=" + lPosId;
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "s.AddressID", sWhere, sWhereCondition, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sWhereCondition = "UseForDebitAdvice=-1 AND AddressID=" + lAddressID;
            // The contact chosen is the one on that address flagged UseForDebitAdvice=-1, or 0
            // when none is flagged.
            int lContactId = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", sWhereCondition, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sToEMail = PaymentBaseData.sEMail(oClientInfo, lAddressID, lContactId);

            // An address that is empty or lacks "@" skips the position silently: no mail, no
            // counter change, result true.
            if (!string.IsNullOrEmpty(sToEMail) && sToEMail.Contains("@"))
            {
                var lEmailCountOK = ClientValues.glGetClientValue(oClientInfo, msEmailCountOK, 0);
                // The mass-mail delay from tdMailDefaultProperties (UserID 'ALL') is slept only
                // after a first successful send, so the opening mail is not held back.
                if (lEmailCountOK > 0)
                {
                    var delay = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties",
                                  "UserID='ALL' AND PropertyName='MassMailDelay'", 0,
                                  Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (delay > 0)
                        System.Threading.Thread.Sleep(delay);
                }

                var sDefaultFrom = MailTools.sGetDefaultEMail(oClientInfo);
                // Set in bOpenBatch; if that step did not run, get_lProp returns the default 0 and
                // no placeholders are prepared.
                var lTemplateID = oParams.get_lProp("MailTemplate", 0);
                string[] arrPlaceholders = null;
                string[] arrPlaceholderContents = null;

                if (lTemplateID > 0)
                {
                    // The HTML table of payment positions is built only when the template text
                    // contains $PaymentPositions$; an empty result leaves the arrays null.
                    if (DataMethods.gbDBExists(oClientInfo,"1","tdMailTemplateTexts", "CHARINDEX('$PaymentPositions$',TemplateText)>0 AND MailTemplateID=" + lTemplateID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        String sHtmPaymentPositions =  ProposalMailingTools.msGetPaymentPositionsHtml(oClientInfo,ProposalMailingTools.rsGetPaymentPositionsRecordset(oClientInfo, lPosId));
                        if (!string.IsNullOrEmpty(sHtmPaymentPositions))
                        {
                            arrPlaceholders = new string[] { "$PaymentPositions$" };
                            arrPlaceholderContents = new string[] { sHtmPaymentPositions };
                        }
                    }

                    // $DueDate$ is filled from the latest DueDate of the position's batch; the
                    // fallback new DateTime(0) equals DateTime.MinValue and is rejected below.
                    if (DataMethods.gbDBExists(oClientInfo, "1", "tdMailTemplateTexts", "CHARINDEX('$DueDate$',TemplateText)>0 AND MailTemplateID=" + lTemplateID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        DateTime dtDueDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(DueDate)", "tdPaymentBatches pb INNER JOIN tdPaymentBatchPos pbp ON pb.BatchID=pbp.BatchID", "PosID=" + lPosId, new DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (dtDueDate > DateTime.MinValue)
                        {
                            if (arrPlaceholders != null)
                            {

                                // At this point the arrays have length 1, so after the resize
                                // index 1 is the added slot; both arrays grow together so names
                                // and contents stay paired.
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
                // Attach flag stored in oParams by bOpenBatch; defaults to false when absent.
                if (oParams.get_bProp("AttachList", false))
                {
                    string sError = null;
                    // The record ID is "PosID;AddressID", e.g. "17;4021"; a non-positive document
                    // ID means no attachment.
                    int lDocId = lGetListViewPDFDocument(oClientInfo,string.Join(";",lPosId, lAddressID),ref sError);
                    if (lDocId > 0)
                    {
                        sAttachDoc = lDocId.ToString();
                    }
                }

                var oMailPars = new SendMailTemplateParams();
                // The mail type and the position ID as parameter identify this mail to the shared
                // send routine.
                oMailPars.sMailType = "paymentproposals";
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
                    // Counting before reading makes the value 1 on the first failure only, so the
                    // error text is captured once per run.
                    mbIncrementClientValue(oClientInfo, msEmailCountErr);
                    var lEmailCountErr = ClientValues.glGetClientValue(oClientInfo, msEmailCountErr, 0);
                    if (lEmailCountErr == 1)
                    {//write errlog once
                        if (oClientInfo.oErrors.lCount() > 0)
                        {
                            ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalMailingInfo", oClientInfo.oErrors.sErrText());
                        }
                    }

                }
            }
            // Always true; send failures show up only in the counters and the info client value.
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

            // Resets the info text and both counters; the && chain stops at the first failed write
            // and returns false.
            return ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalMailingInfo", string.Empty) &&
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
            // Reads the mail template ID once and stores it in oParams, where bProcessItem picks
            // it up for every position of the batch.
            oParams.set_Prop("MailTemplate", PaymentBaseData.lMailTemplateId(oClientInfo));
            // Likewise stores whether the position list PDF should be attached to each mail.
            oParams.set_Prop("AttachList", PaymentBaseData.bAttachPaymentProposalList(oClientInfo));
            return true;
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: um Prozess zu schlie32en
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            // Nothing is kept per batch that needs closing.
            return true;
        }
        /*-----------------------------------------------------------------------------------*/
        /// <summary>
        /// Prozessschritt: um Prozess zu schlie32en
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="bCancel"></param>
        /// <returns></returns>
        /*-----------------------------------------------------------------------------------*/
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // Exceptions are recorded in oErrors and the system log, and false is returned.
            try
            {  
                int lEmailCountOK = ClientValues.glGetClientValue(oClientInfo, msEmailCountOK, 0);

                string sInfo = Dictionary.gsTranslate(oClientInfo, "Prozess abgeschlossen") + StringFunctions.vbCrLf();
                // One sent mail gives the singular phrase; zero or more than one give the plural.
                if (lEmailCountOK == 1)
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mail wurde gesendet"), lEmailCountOK);
                else
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mails wurden gesendet"), lEmailCountOK);

                // Error details are appended only when nothing was sent; with at least one success
                // the summary shows just the count.
                if (lEmailCountOK == 0)
                {
                    var sInfoErrLog = ClientValues.gsGetClientValue(oClientInfo, "PaymentProposalMailingInfo", "");
                    if (!string.IsNullOrEmpty(sInfoErrLog))
                    {
                        sInfo += StringFunctions.vbCrLf();
                        sInfo += Dictionary.gsTranslate(oClientInfo, "Fehler aufgetreten: ");
                        sInfo += StringFunctions.vbCrLf();
                        sInfo += sInfoErrLog;
                        
                    }
                }

                // The summary replaces the first-failure error text stored under the same key.
                ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalMailingInfo", sInfo);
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
        /// Adds 1 to a client value counter, treating a missing value as 0; returns whether the
        /// write succeeded.
        /// </summary>
        private bool mbIncrementClientValue(ClientInfo oClientInfo, string sValueName)
        {
            int lValue = ClientValues.glGetClientValue(oClientInfo, sValueName, 0) + 1;
            return ClientValues.gbSetClientValue(oClientInfo, sValueName, lValue);
        }

        public static int lGetListViewPDFDocument(ClientInfo oClientInfo, string sRecordID, ref string sError)
        {
            // Renders the payment proposal position details page under the web root into a PDF
            // document and returns its ID.
            return ProposalMailingTools.mlGetListViewPDFDocument(oClientInfo, oClientInfo.sWebPageRoot + @"/ie50/accounting/paymentproposals/BatchInfoPos/Details/BatchInfoPosDetailsData.aspx", sRecordID, ref sError);
        }
    }


    /// <summary>
    /// Holds the selection settings for a debit payment proposal; every setter also marks the
    /// object valid.
    /// </summary>
    public class ProposalDebtParams
    {
        /// <summary>
        /// False only for a default-constructed object nobody has set, or after InitValues failed
        /// with an exception.
        /// </summary>
        public bool bValid { get { return mbValid; } }
        public string sCustomerFrom { get { return msCustomerFrom; } set { mbValid = true; msCustomerFrom = value; } }
        public string sCustomerTo { get { return msCustomerTo; } set { mbValid = true; msCustomerTo = value; } }
        public string sCustomerGroup { get { return msCustomerGroup; } set { mbValid = true; msCustomerGroup = value; } }
        public bool bSubGroups { get { return mbSubGroups; } set { mbValid = true; mbSubGroups = value; } }
        public int lBankAccountID { get { return mlBankAccountID; } set { mbValid = true; mlBankAccountID = value; } }
        public string sCollectionType { get { return msCollectionType; } set { mbValid = true; msCollectionType = value; } }
        public string sCurrUnit { get { return msCurrUnit; } set { mbValid = true; msCurrUnit = value; } }
        public decimal cMaxAmount { get { return mcMaxAmount; } set { mbValid = true; mcMaxAmount = value; } }
        public DateTime dtBookingDate { get { return mdtBookingDate; } set { mbValid = true; mdtBookingDate = value; } }
        public DateTime dtDueDate { get { return mdtDueDate; } set { mbValid = true; mdtDueDate = value; } }
        public DateTime dtNextPayment { get { return mdtNextPayment; } set { mbValid = true; mdtNextPayment = value; } }
        public string sBookingText { get { return msBookingText; } set { mbValid = true; msBookingText = value; } }
        public string sPaymentDebtDesc { get { return msPaymentDebtDesc; } set { mbValid = true; msPaymentDebtDesc = value; } }
        public bool bAllDivisions { get { return mbAllDivisions; } set { mbValid = true; mbAllDivisions = value; } }
        public bool bIncludeWaitState { get { return mbIncludeWaitState; } set { mbValid = true; mbIncludeWaitState = value; } }

       
        /// <summary>
        /// Defaults are empty strings, false, 0 and default DateTime values; they stay in place for
        /// any setting missing from the XML.
        /// </summary>
        private bool mbValid = false;
        private string msCustomerFrom = "";
        private string msCustomerTo = "";
        private string msCustomerGroup = "";
        private bool mbSubGroups = false;
        private int mlBankAccountID = 0;
        private string msCollectionType = "";
        private string msCurrUnit = "";
        private decimal mcMaxAmount = 0;
        private DateTime mdtBookingDate = new DateTime();
        private DateTime mdtDueDate = new DateTime();
        private DateTime mdtNextPayment = new DateTime();
        private string msBookingText = "";
        private bool mbAllDivisions = false;
        private bool mbIncludeWaitState = false;

        private string msPaymentDebtDesc = string.Empty;

        /// <summary>
        /// Writes every setting into a DynamicObject, serializes it to XML and stores it in the
        /// "PaymentDebtProposalParams" client value; returns true regardless of whether that store
        /// succeeds.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo)
        {
            DynamicObject oXml = new DynamicObject();
            // These property names carry no "txt"/"cbo"/"chk" prefix, unlike the node names
            // InitValues reads.
            oXml.set_Prop("CustomerFromExt", sCustomerFrom);
            oXml.set_Prop("CustomerToExt", sCustomerTo);
            oXml.set_Prop("CustomerGroup", sCustomerGroup);
            oXml.set_Prop("SubGroups", bSubGroups);
            oXml.set_Prop("BankAccountID", lBankAccountID);
            oXml.set_Prop("CurrUnit", sCurrUnit);
            oXml.set_Prop("MaxAmount", cMaxAmount);
            oXml.set_Prop("BookingDate", dtBookingDate);
            oXml.set_Prop("DueDate", dtDueDate);
            oXml.set_Prop("NextPayment", dtNextPayment);
            oXml.set_Prop("BookingText", sBookingText);
            oXml.set_Prop("PaymentDebtDesc", sPaymentDebtDesc);
            oXml.set_Prop("CollectionType", sCollectionType);
            oXml.set_Prop("AllDivisions", bAllDivisions);
            oXml.set_Prop("IncludeWaitState", bIncludeWaitState);

            
            string strXml =DynamicObjectTools.gsXml(oXml);
            ClientValues.gbSetClientValue(oClientInfo, "PaymentDebtProposalParams",strXml);
            return true;
        }

        /// <summary>
        /// Creates an object with all defaults and bValid false.
        /// </summary>
        public ProposalDebtParams()
        {
        }
       
        /// <summary>
        /// Loads ProposalParams XML from the batch row; a batch without stored parameters still
        /// yields a valid object holding the defaults.
        /// </summary>
        public ProposalDebtParams(ClientInfo oClientInfo, int lBatchID)
        {
            string sParams = DataMethods.gsGetDBValue(oClientInfo, "ProposalParams", "tdPaymentDebtBatches", "BatchID=" + lBatchID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Set before parsing, so an empty string from the database leaves the object valid.
            mbValid = true;
            if (sParams.Length > 0)
                InitValues(oClientInfo, sParams);

        }

        /// <summary>
        /// Parses the given XML directly; validity is decided by InitValues.
        /// </summary>
        public ProposalDebtParams(ClientInfo oClientInfo, string sParams)
        {
            InitValues(oClientInfo,sParams);
        }

        /// <summary>
        /// Reads each setting from an XML node found anywhere in sParams (the "//" paths); any
        /// exception during parsing marks the object invalid.
        /// </summary>
        private void InitValues(ClientInfo oClientInfo,string sParams)
        {
            try
            {
                // Marked valid up front and reset in the catch, so bValid reflects whether parsing
                // finished.
                mbValid = true;
                
                // The customer range bounds are replaced only by non-empty values, keeping earlier
                // values otherwise.
                string sVal = XmlFunctions.gsGetXMLText(sParams, "//txtCustomerFromExt", "");
                if (sVal.bIsNotNullOrEmpty())
                    msCustomerFrom = sVal;

                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtCustomerToExt", "");
                if (sVal.bIsNotNullOrEmpty())
                    msCustomerTo = sVal;

                // Group, currency and collection type are always overwritten, with "" when their
                // node is missing.
                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboCustomerGroup", "");
                msCustomerGroup = sVal;

                // Checkboxes count as set only for the text "-1"; any other value, including a
                // missing node, gives false.
                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkSubGroups", "");
                if (sVal == "-1")
                    mbSubGroups = true;
                else
                    mbSubGroups = false;

                // The bank account ID is taken only when the text is numeric, otherwise it keeps
                // 0.
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtBankAccountID", "");
                if (DataTypeFunctions.IsNumeric(sVal))
                    mlBankAccountID = DataTypeFunctions.glCInt(sVal);

                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboCurrUnit", "");
                msCurrUnit = sVal;

                // Amount and dates are converted only when present, so missing nodes keep 0 and
                // the default DateTime.
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtMaxAmount", "");
                if (sVal.bIsNotNullOrEmpty())
                    mcMaxAmount = DataTypeFunctions.gcCCur(sVal);

                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboCollectionType", "");
                msCollectionType = sVal;

                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtBookingDate", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtBookingDate = DataTypeFunctions.gdtCDate(sVal);

                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtDueDate", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtDueDate = DataTypeFunctions.gdtCDate(sVal);

                // Booking text and description are always overwritten, with "" when absent.
                msBookingText = XmlFunctions.gsGetXMLText(sParams, "//txtBookingText", "");
                msPaymentDebtDesc = XmlFunctions.gsGetXMLText(sParams, "//txtPaymentDebtDesc", "");
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtNextPayment", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtNextPayment = DataTypeFunctions.gdtCDate(sVal);

                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkAllDivisions", "");
                if (sVal == "-1")
                    mbAllDivisions = true;
                else
                    mbAllDivisions = false;

                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkIncludeWaitState", "");
                if (sVal == "-1")
                    mbIncludeWaitState = true;
                else
                    mbIncludeWaitState = false;

            }
            catch
            {
                // Values read before the exception stay assigned; only the flag records the
                // failure.
                mbValid = false;
            }
        }

    }
}
