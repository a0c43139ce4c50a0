/*
 * Saves the per-language subjects and texts of a mail template from the dialog XML in oUpdate,
 * then copies document references from a source template when a copy is being made. Each language
 * under the Param node replaces its row in tdMailTemplateTexts: the row is deleted, then inserted
 * with the subject, and the text is written into it as a memo. Only languages with real content
 * are written back. When there is no Param node, the method returns success before the
 * reference-copy step.
 */
using System;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;


namespace dorrador.BusinessTasks.Base.Updates.Marketing
{
    public class MailTemplates : IBaseUpdate
    {
        #region IBaseUpdate Member

        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // The record ID from sRecordID is used first; when it converts to 0, sNewRecordID is
            // used instead, so texts can be stored under a newly assigned template ID.
            int lMailTemplateID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            if (lMailTemplateID == 0)
            {
                lMailTemplateID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
            }

            XmlDocument oXml = new XmlDocument();
            if (!oXml.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.LogSysEvent("MailTemplate Update: error parsing New-Values: " + oXml.parseError.reason);
                return false;
            }

            if (oXml.documentElement == null)
            {
                oClientInfo.LogSysEvent("MailTemplate Update: error parsing New-Values 1: " + oXml.parseError.reason);
                return false;
            }

            
            // update mail template texts
            XmlNode oParam = oXml.documentElement.selectSingleNode("//DlgParams/txtXmlMasterPage3/Param");
            // Because this returns before the copy block at the end, document references are not
            // copied for updates without a Param node.
            if (oParam == null)
            {
                // other updates may call this routine!
                return true;
            }

            string sLanguage;
            string sTemplateText;
            // Each child node is named after its language, and its subject sits in a sibling named
            // "MailTemplateSubject" plus that language. For example, with children EN and
            // MailTemplateSubjectEN, only EN is handled, and it takes its subject from
            // MailTemplateSubjectEN.
            foreach (XmlNode oNode in oParam.childNodes())
            {
                sLanguage = oNode.nodeName;
                if (StringFunctions.Left(sLanguage, StringFunctions.Len("MailTemplateSubject")) ==
                    "MailTemplateSubject")
                {
                    // skip subjects here!
                    continue;
                }
                sTemplateText = oNode.text;
                string sSubject = "";
                try
                {
                    // If the sibling subject node is missing, reading .text throws and the empty
                    // catch leaves sSubject as "".
                    sSubject = oParam.selectSingleNode("MailTemplateSubject" + sLanguage).text;
                }
                catch
                {

                }

                // The insert sets only the key columns and the subject; the template text is
                // stored separately by gbUpdateMemo after the row exists.
                string sSql =
                    "Insert tdMailTemplateTexts(MailTemplateID,TemplateLanguage,MailTemplateSubject) VALUES($1$,$2$,$3$)";
                sSql = StringFunctions.Replace(sSql, "$1$", lMailTemplateID);
                sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sLanguage));
                sSql = StringFunctions.Replace(sSql, "$3$", DataTools.gsStr2Sql(sSubject));

                string sSelection = "MailTemplateID=" + lMailTemplateID + " AND TemplateLanguage=" +
                                    DataTools.gsStr2Sql(sLanguage);
                // The delete runs for every language, so a language whose subject and text were
                // cleared loses its row and is not inserted again.
                DataMethods2.glDBDelete(oClientInfo, "tdMailTemplateTexts", sSelection);
                // Text counts as empty when it is blank, "<DIV></DIV>", or "<DIV>" + CRLF +
                // "<DIV></DIV>" + CRLF + "</DIV>", because removing CRLFs turns the last one into
                // "<DIV><DIV></DIV></DIV>".
                if (sSubject.bIsNotNullOrEmpty() || (sTemplateText.bIsNotNullOrEmpty() && sTemplateText != "<DIV></DIV>" && 
                    StringFunctions.Replace(sTemplateText, StringFunctions.vbCrLf(), "", true) != "<DIV><DIV></DIV></DIV>"))
                {
                    DataMethods2.glDBExecute(oClientInfo, sSql);

                    EMailContent oEmailContent = new EMailContent();
                    oEmailContent.sContentBody = sTemplateText;
                    // The text goes through EMailContent.bResetDocSyntax, and the processed body
                    // is what gets stored.
                    oEmailContent.bResetDocSyntax();
                    sTemplateText = oEmailContent.sContentBody;
                    // This must follow the insert, since sSelection only matches once the row
                    // exists.
                    DataMethods2.gbUpdateMemo(oClientInfo, "tdMailTemplateTexts", "TemplateText", sTemplateText, sSelection);
                }
            }
            // copy document references if parent entity is copied
            if ((oUpdate.sCopySourceID != null) && (oUpdate.sNewRecordID != null))
            {
                int lCopySourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                // This reads the DocumentIDs linked to the source template, through reference
                // types whose EntityName is 'MailTemplates'.
                FastRecordset oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "DocumentID",
                    "tdDocumentReferences INNER JOIN tsDocumentReferenceTypes ON " +
                    "tdDocumentReferences.TypeID=tsDocumentReferenceTypes.TypeID",
                    "EntityName='MailTemplates' AND ReferenceID=" + lCopySourceID, "", "",
                    PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!oRS.EOF)
                {
                    // A missing type yields the default 0, and then no references are added.
                    int lTypeID = DataMethods.glGetDBValue(oClientInfo, "TypeID", "tsDocumentReferenceTypes",
                        "EntityName='MailTemplates'", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lTypeID > 0)
                    {
                        while (!oRS.EOF)
                        {
                            // Each source document is linked to lMailTemplateID as resolved at the
                            // top of the method.
                            DocDocumentsT.gbAddDocumentRef(oClientInfo, oRS[0].lValue, lMailTemplateID, lTypeID);
                            oRS.MoveNext();
                        }
                    }
                }
            }

            return true;
        }

        #endregion
    }
}
