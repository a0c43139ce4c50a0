/*
 * Fills the columns of an EMail data view from the stored mail that each row refers to. OnBefore
 * makes sure the mail ID column is loaded. OnAfter records which output columns the recordset has,
 * loads each row's mail by that ID for the portal user, and writes only those columns. Rows whose
 * mail cannot be loaded have every EMail_ column blanked. The recordset is rewound at the end for
 * later readers.
 */
using System.Linq;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class EMailDataview : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        /// <summary>
        /// OnAfter needs EMail_MailID on every row, so it is added when an EMail view lacks it;
        /// other views are left unchanged.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bFound = false;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "EMail") { bFound = true; }
            }
            if (bFound == false)
            {
                return;
            }
            bFound = false;
            foreach (dorrador.Sys.DataViews.DataViewField oDataViewField in oDataView.DataViewFields)
            {
                if (oDataViewField.sFieldName == "EMail_MailID") { bFound = true; }
            }
            if (bFound == false)
            {
                oDataView.bAddDataFields(oClientInfo, "EMail_MailID");
            }
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;

            bool bMailBody = false;
            bool bMailHead = false;
            bool bEMailFrom = false;
            bool bEMailTo = false;
            bool bEMailCC = false;
            bool bEMailBCC = false;
            bool bEMailFromAlias = false;
            bool bEMailToAlias = false;
            bool bEMailCCAlias = false;
            bool bEMailBCCAlias = false;
            bool bEMailFromAliasMail = false;
            bool bEMailToAliasMail = false;
            bool bEMailCCAliasMail = false;
            bool bEMailBCCAliasMail = false;
            bool bPriority = false;
            bool bDocuments = false;
            bool bDocumentsLink = false;
            bool bMailRead = false;
            bool bReceivedDateDayMonth = false;
            bool bReceivedDateTimeShort = false;
            bool bHasDocuments = false;
            bool bPriorityShort = false;


            int lMailID;
            // A single EMail object is reused for all rows; each row calls gbLoadInfo on it before
            // any property is read.
            EMail oEMail = new EMail();
            bool bNoData;
            string sUserName;
            int lMaxEMailPreviewSize;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;
            // The portal login name is passed both to the mail load and to the read check, and is
            // empty when not set.
            sUserName = oDataView.oUserMembers.get_sProp("Portal_Login_UserName", "");
            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.EMailDataview: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            // Each flag records whether the recordset has that column, so the row loop writes only
            // existing columns and skips the work for absent ones.
            foreach (Sys.Data.Field oField in oDataView.rsData.Fields)
            {
                if (oField.Name == "EMail_MailBody") { bMailBody = true; }
                if (oField.Name == "EMail_EMailFrom") { bEMailFrom = true; }
                if (oField.Name == "EMail_EMailTo") { bEMailTo = true; }
                if (oField.Name == "EMail_EMailCC") { bEMailCC = true; }
                if (oField.Name == "EMail_EMailBCC") { bEMailBCC = true; }
                if (oField.Name == "EMail_EMailFromAlias") { bEMailFromAlias = true; }
                if (oField.Name == "EMail_EMailToAlias") { bEMailToAlias = true; }
                if (oField.Name == "EMail_EMailCCAlias") { bEMailCCAlias = true; }
                if (oField.Name == "EMail_EMailBCCAlias") { bEMailBCCAlias = true; }
                if (oField.Name == "EMail_EMailFromAliasMail") { bEMailFromAliasMail = true; }
                if (oField.Name == "EMail_EMailToAliasMail") { bEMailToAliasMail = true; }
                if (oField.Name == "EMail_EMailCCAliasMail") { bEMailCCAliasMail = true; }
                if (oField.Name == "EMail_EMailBCCAliasMail") { bEMailBCCAliasMail = true; }
                if (oField.Name == "EMail_Priority") { bPriority = true; }
                if (oField.Name == "EMail_Documents") { bDocuments = true; }
                if (oField.Name == "EMail_DocumentsLink") { bDocumentsLink = true; }
                if (oField.Name == "EMail_ReceivedDateDayMonth") { bReceivedDateDayMonth = true; }
                if (oField.Name == "EMail_ReceivedDateTimeShort") { bReceivedDateTimeShort = true; }
                if (oField.Name == "EMail_HasDocumentsFlag") { bHasDocuments = true; }
                if (oField.Name == "EMail_PriorityShort") { bPriorityShort = true; }
                if (oField.Name == "EMail_MailRead") { bMailRead = true; }
            }

            // The preview limit comes from the general property, then from the setting, then falls
            // back to 50000 characters when both give 0; a negative value turns truncation off
            // because the check below needs a positive limit.
            lMaxEMailPreviewSize = GeneralProperties.glGetGeneralProperty(oClientInfo, "MaxEMailPreviewSize");
            if (lMaxEMailPreviewSize == 0)
            {
                lMaxEMailPreviewSize = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MaxEMailPreviewSize", ""));
            }
            if (lMaxEMailPreviewSize == 0)
            {
                lMaxEMailPreviewSize = 50000;
            }

            while (oDataView.rsData.EOF == false)
            {
                lMailID = oDataView.rsData.get_Item("EMail_MailID").lValue;
                // gbLoadInfo returning false marks the row as having no mail data.
                bNoData = (oEMail.gbLoadInfo(oClientInfo, lMailID, false, sUserName) == false);
                if (bNoData == false)
                {
                    if (bMailBody)
                    {
                        string sMailBody = oEMail.sContentBody("text/html");
                        // replace to avoid wrong wrapping on mail preview 
                        sMailBody = StringFunctions.Replace(sMailBody, "TABLE-LAYOUT: fixed", "TABLE - LAYOUT: fixed");
                        // The plain text body is used only when no HTML body is found, after
                        // conversion by gsConvertMailText.
                        if (sMailBody.bIsNullOrEmpty())
                        {
                            sMailBody = oEMail.sContentBody("text/plain");
                            sMailBody = dorrador.BusinessTasks.Base.MailTools.MailTools.gsConvertMailText(sMailBody);
                        }

                        // Whether the request came over SSL is passed to both document fills.
                        bool bDocsToJump = oClientInfo.bSSLRequest;

                        // The body is filled twice, first with "$DocMail" passed as the last
                        // argument and then with the default arguments.
                        sMailBody = DocDocumentsT.gsFillDocuments(oClientInfo, sMailBody, bDocsToJump, false, "$DocMail");
                        sMailBody = DocDocumentsT.gsFillDocuments(oClientInfo, sMailBody, bDocsToJump);

                        // check the max preview mail size
                        if (lMaxEMailPreviewSize > 0 && sMailBody.Len() > lMaxEMailPreviewSize)
                        {
                            // For example, a limit of 50000 and a 60000-character body keep the
                            // first 50000 characters and append "...", giving 50003 characters.
                            sMailBody = StringFunctions.Left(sMailBody, lMaxEMailPreviewSize);
                            sMailBody += "...";
                        }

                        // define global page; to setenlarged page margins while printing the email
                        sMailBody = sMailBody.Replace("{page:WordSection1;}", "{1page:WordSection1;}");
                        
                        oDataView.rsData.get_Item("EMail_MailBody").Value = sMailBody;
                    }
                    // From values come from the oFrom object, while To, CC and BCC come from the
                    // mail's own string properties.
                    if (bEMailFrom) { oDataView.rsData.get_Item("EMail_EMailFrom").Value = oEMail.oFrom.sEMail; }
                    if (bEMailTo) { oDataView.rsData.get_Item("EMail_EMailTo").Value = oEMail.sTo; }
                    if (bEMailCC) { oDataView.rsData.get_Item("EMail_EMailCC").Value = oEMail.sCC; }
                    if (bEMailBCC) { oDataView.rsData.get_Item("EMail_EMailBCC").Value = oEMail.sBCC; }
                    if (bEMailFromAlias) { oDataView.rsData.get_Item("EMail_EMailFromAlias").Value = oEMail.oFrom.sEMailAlias; }
                    if (bEMailToAlias) { oDataView.rsData.get_Item("EMail_EMailToAlias").Value = oEMail.sToAlias; }
                    if (bEMailCCAlias) { oDataView.rsData.get_Item("EMail_EMailCCAlias").Value = oEMail.sCCAlias; }
                    if (bEMailBCCAlias) { oDataView.rsData.get_Item("EMail_EMailBCCAlias").Value = oEMail.sBCCAlias; }
                    if (bEMailFromAliasMail) { oDataView.rsData.get_Item("EMail_EMailFromAliasMail").Value = oEMail.oFrom.sAliasWithEMail; }
                    if (bEMailToAliasMail) { oDataView.rsData.get_Item("EMail_EMailToAliasMail").Value = oEMail.sToAliasWithEMail; }
                    if (bEMailCCAliasMail) { oDataView.rsData.get_Item("EMail_EMailCCAliasMail").Value = oEMail.sCCAliasWithEMail; }
                    if (bEMailBCCAliasMail) { oDataView.rsData.get_Item("EMail_EMailBCCAliasMail").Value = oEMail.sBCCAliasWithEMail; }

                    // Both date columns format the same received date, one as a short date and one
                    // as a short time.
                    if (bReceivedDateDayMonth) { oDataView.rsData.get_Item("EMail_ReceivedDateDayMonth").Value = DataTypeFunctions.gsFormatDate(oEMail.dtReceivedDate, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate); }
                    if (bReceivedDateTimeShort) { oDataView.rsData.get_Item("EMail_ReceivedDateTimeShort").Value = DataTypeFunctions.gsFormatDate(oEMail.dtReceivedDate, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortTime); }

                    if (bHasDocuments)
                    {
                        // Any attachment sets the flag to "@"; otherwise it is emptied.
                        if (oEMail.colAttachments.Count() > 0)
                        {
                            oDataView.rsData.get_Item("EMail_HasDocumentsFlag").Value = "@";
                        }
                        else
                        {
                            oDataView.rsData.get_Item("EMail_HasDocumentsFlag").Value = "";
                        }
                    }
                    // The priority text is passed through the dictionary translation before
                    // display.
                    if (bPriority) { oDataView.rsData.get_Item("EMail_Priority").Value = Dictionary.gsTranslate(oClientInfo, oEMail.sPriority); }
                    if (bPriorityShort)
                    {
                        // High priority shows a red bold !, low a blue bold v and normal nothing;
                        // any other value leaves the column as loaded.
                        switch (oEMail.lPriority)
                        {
                            case wfEnumImportance.wfImpHigh:
                                oDataView.rsData.get_Item("EMail_PriorityShort").Value = "<FONT color=#ff0000><B>!</B></FONT>";
                                break;
                            case wfEnumImportance.wfImpLow:
                                oDataView.rsData.get_Item("EMail_PriorityShort").Value = "<FONT color=#3300ff><B>v</B></FONT>";
                                break;
                            case wfEnumImportance.wfImpNormal:
                                oDataView.rsData.get_Item("EMail_PriorityShort").Value = "";
                                break;
                        }
                    }
                    // The read flag checks tdMailReads for a row of this mail and user with a
                    // non-null ReadDate, and stores that boolean as converted by glCInt.
                    if (bMailRead) { oDataView.rsData.get_Item("EMail_MailRead").Value = DataTypeFunctions.glCInt(DataMethods.gbDBExists(oClientInfo, "MailID", "tdMailReads", "MailID=" + oEMail.lMailID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUserName) + " and not tdMailReads.ReadDate is null")); }
                    if (bDocuments) { oDataView.rsData.get_Item("EMail_Documents").Value = oEMail.sDocuments; }
                    if (bDocumentsLink) { oDataView.rsData.get_Item("EMail_DocumentsLink").Value = oEMail.get_sDocumentsLinks(oClientInfo); }
                }
                else
                {
                    // Every column whose name starts with EMail_ is emptied, including
                    // EMail_MailID itself.
                    foreach (Sys.Data.Field oField in oDataView.rsData.Fields)
                    {
                        if (oField.Name.Left(6) == "EMail_")
                        {
                            oField.Value = "";
                        }
                    }
                }

                oDataView.rsData.MoveNext();
            }
            // Rewinds so later readers start at the first row.
            oDataView.rsData.MoveFirst();

            bError = false;
            sMsg = "";
        }


    }
}
