using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    public class ImapDBFunctions
    {
        #region  public Konstanten
        /// <summary>
        /// Case- and accent-sensitive collation, so provider ids differing only in letter case,
        /// such as "Ab1" and "ab1", never match each other.
        /// </summary>
        public const string sCollate = " COLLATE Latin1_General_CS_AS ";
        #endregion

        #region  public functions
        /// <summary>
        /// Prüfen einer Mail auf Existens
        /// </summary>
        /// <param name="oClientInfo">Referenz auf das ClientInfo Objekt</param>
        /// <param name="sUniqueID">einmalige Id</param>
        /// <param name="sMessageID">einmalige Id des bezogenen Mailsystems</param>
        /// <returns></returns>
        internal static int flCheckMailUniqueID(ClientInfo oClientInfo, string sUniqueID, string sMessageID)
        {
            return flCheckMailUniqueID(oClientInfo, sUniqueID, sMessageID, 0);
        }
        /// <summary>
        /// Prüfen einer Mail auf Existens
        /// </summary>
        /// <param name="oClientInfo">Referenz auf das ClientInfo Objekt</param>
        /// <param name="sUniqueID">einmalige Id</param>
        /// <param name="sMessageID">einmalige Id des bezogenen Mailsystems</param>
        /// <param name="lFolderID">zusätzlichen Ordner</param>
        /// <returns></returns>
        internal static int flCheckMailUniqueID(ClientInfo oClientInfo, string sUniqueID, string sMessageID, int lFolderID)
        {
            // Only the provider id comparison uses the case-sensitive collation. The MessageID and
            // FolderID conditions compare under the column's own collation.
            string sClause = "MessageProviderID="+sUniqueID.gs2Sql()+sCollate;
            // An empty MessageID skips this condition, so the match then rests on the provider id
            // alone.
            if (sMessageID !=string.Empty) sClause = sClause.gsClauseAnd("MessageID="+sMessageID.gs2Sql());
            
            // A FolderID of 0 means no folder restriction, which the three-argument overload
            // relies on.
            if (lFolderID != 0) 
                sClause = sClause.gsClauseAnd("FolderID=" + lFolderID.ToString());

            // Returns 0 when no row matches, so callers treat 0 as "mail not stored".
            return oClientInfo.glGetDBValue("MailID", "tdMailInfos", sClause, 0, wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Aktualisiert die FolderID einer E-Mail
        /// </summary>
        /// <param name="oClientInfo">ClientInfo Objekt</param>
        /// <param name="lMailID">ID der E-Mail</param>
        /// <param name="lFolderID">neue Zielordner ID</param>
        /// <returns>Erfolg</returns>
        internal static bool fbUpdateMailFolderID(ClientInfo oClientInfo, int lMailID, int lFolderID)
        {
            // Reports success only when exactly one row changed. Zero rows for an unknown MailID,
            // or several rows, both give false.
            return oClientInfo.glDBUpdate("tdMailInfos", "FolderID=" + lFolderID.ToString(), "MailID=" + lMailID.ToString()) == 1;
        }

        internal static string fsGetMailSubject(ClientInfo oClientInfo, int lMailID)
        {
            // Returns an empty string when the mail does not exist.
            return oClientInfo.gsGetDBValue("Subject", "tdMailInfos", "MailID=" + lMailID.ToString(), "",wfEnumDataSources.wfDataSourceData);
        }

        internal static int fsGetMailID(ClientInfo oClientInfo, string sUniqueID, int lMailFolderID)
        {
            string sClause = "MessageProviderID=" + sUniqueID.gs2Sql() + sCollate;
            // The folder condition is always applied here, so the same provider id stored in
            // another folder is not found.
            sClause = sClause.gsClauseAnd("FolderID=" + lMailFolderID.ToString());

            // Returns 0 when the mail is not stored in this folder.
            return oClientInfo.glGetDBValue("MailID", "tdMailInfos", sClause, 0, wfEnumDataSources.wfDataSourceData);
        }

        internal static string fsGetMailMessageID(ClientInfo oClientInfo, int lMailID)
        {
            return oClientInfo.gsGetDBValue("MessageID", "tdMailInfos", "MailID=" + lMailID.ToString(), "", wfEnumDataSources.wfDataSourceData);
        }


        /// <summary>
        /// Holt alle Mails deren FolderID auf lFolderID gesetzt sind aus der DB.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <returns></returns>
        internal static Recordset frsGetLocalFolderMails(ClientInfo oClientInfo, int lFolderID)
        {
          // Returns only the MailID and the provider id of each mail, enough to compare local
          // mails against the server folder.
          return  DataMethods.grsGetDBRecordset(oClientInfo, "MailID,MessageProviderID","tdMailInfos", 
                   "FolderID="+lFolderID.ToString(),"","",wfEnumDataSources.wfDataSourceData);

        }

        /// <summary>
        /// Holt die AnswerState einer speziellen Mail aus der DB.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lMailID"></param>
        /// <returns></returns>
        internal static int flGetMailAnswerState(ClientInfo oClientInfo, int lMailID)
        {
            return oClientInfo.glGetDBValue("AnswerState", "tdMailInfos", "MailID="+lMailID.ToString(),0, wfEnumDataSources.wfDataSourceData);
        }

        internal static bool fbGetMailDeleteState(ClientInfo oClientInfo, int lMailID)
        {
            // A FolderID of -2 marks a mail as deleted. A missing MailID yields the default 0, so
            // it reports false.
            return oClientInfo.glGetDBValue("FolderID", "tdMailInfos", "MailID=" + lMailID.ToString(), 0, wfEnumDataSources.wfDataSourceData) == -2;
        }

        #endregion
    }
}
