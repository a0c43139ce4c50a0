/*
 * Writes the question and answer texts of a knowledge base entry into the EntryQuestion and
 * EntryReply memo fields of tdKnowledgeBase. Both texts come from the Text nodes under
 * txtXmlMasterPage2 and txtXmlMasterPage3 of the new-values XML.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System.Web;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class KnowledgeBaseEntry : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            // schreibt den Inhalt der Suchergebnis-Antwort
            // in tdKnowledgeBase

            // Infos bereitstellen
            string sEntryQuestion = string.Empty;
            string sEntryReply = string.Empty;
            int lKnowledgeBaseID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);

            // The new record ID is preferred. On an edit it converts to 0, and the existing record
            // ID is used instead.
            if (lKnowledgeBaseID == 0) lKnowledgeBaseID = DataTypeFunctions.glCInt(oUpdate.sRecordID);

            XmlDocument oXml = new XmlDocument();
            // Unreadable XML is only logged to the system event log, with no error added for the
            // client, and the save fails.
            if (!oXml.loadXML(oUpdate.sXmlNewValues))
            {
                BasicFunctions.LogSysEvent(oXml.parseError.reason, "dorrador", wfEnumEventLogEntryTypes.Error);
                return false;
            }

            if (!(oXml.selectSingleNode("//*/txtXmlMasterPage2/DlgParams/Text") == null)) sEntryQuestion = oXml.selectSingleNode("//*/txtXmlMasterPage2/DlgParams/Text").text;
            if (!(oXml.selectSingleNode("//*/txtXmlMasterPage3/DlgParams/Text") == null)) sEntryReply = oXml.selectSingleNode("//*/txtXmlMasterPage3/DlgParams/Text").text;

            // Each memo is written only when its text is non-empty, so an emptied or missing text
            // keeps the content already stored.
            if (!string.IsNullOrEmpty(sEntryQuestion)) DataMethods2.gbUpdateMemo(oClientInfo, "tdKnowledgeBase", "EntryQuestion", sEntryQuestion, "KnowledgeBaseID=" + lKnowledgeBaseID.ToString());
            if (!string.IsNullOrEmpty(sEntryReply)) DataMethods2.gbUpdateMemo(oClientInfo, "tdKnowledgeBase", "EntryReply", sEntryReply, "KnowledgeBaseID=" + lKnowledgeBaseID.ToString());

            return true;
        }

        #endregion Public Methods
    }
}
