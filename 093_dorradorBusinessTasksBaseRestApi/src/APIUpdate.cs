/*
 * Validates an API connection's dialog values while its page is saved. It parses the new-values
 * XML. If a DlgParams node is present, it requires a login name unused by other tdAPIConnections
 * rows and a non-empty password that passes the password security check. It also makes sure the
 * current database has an apiDatabaseKey in tsDatabases. Each failed check adds an error to
 * oClientInfo.oErrors and returns false. A passing run creates password hashes and sets bReload.
 */
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.Updates;
using dorrador.Sys.Xml;
namespace dorrador.BusinessTasks.Base.RestApi
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    public class APIUpdate : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        /// <summary>
        /// Checks the dialog values of an API connection after the General save of its page; any
        /// failed check adds an error and returns false, which rolls the save back.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            XmlDocument oXMLDoc = new XmlDocument();
            // A parse failure is only logged as a system event; no user-facing error is added
            // before returning false.
            if (!oXMLDoc.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.LogSysEvent("Attributes: error parsing New-Values: " + oXMLDoc.parseError.reason);
                return false;
            }
            XmlNode oDlgNode = oXMLDoc.documentElement.selectSingleNode("//DlgParams");
            // Without a DlgParams node, every check and the database key step are skipped and the
            // method goes straight to hash creation.
            if (oDlgNode != null)
            {
                string sLoginName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtLoginname");
                if (sLoginName.Length == 0)
                {
                    oClientInfo.oErrors.bAdd("Bitte geben Sie einen Loginnamen an.");
                    return false;

                }
                // An existing record uses sRecordID; when that is null or empty, the ID in
                // sNewRecordID is used instead.
                int lID = DataTypeFunctions.glCInt(oUpdate.sRecordID.bIsNullOrEmpty() ? oUpdate.sNewRecordID : oUpdate.sRecordID);
                // The current record is excluded by its ID so re-saving a connection does not
                // collide with its own login name; a new record has the ID the General save gave it.
                if(DataMethods.gbDBExists(oClientInfo, "APIConnectionID", "tdAPIConnections", "APIConnectionID<>" + lID + " AND Loginname=" + DataTools.gsStr2Sql(sLoginName), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd("Dieser Loginname existiert bereits auf einer anderen Verbindung. Bitte vergeben Sie einen eindeutigen Loginnamen.");
                    return false;
                }

                string sPwd = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtPassword");
                if (sPwd.Length == 0)
                {
                    oClientInfo.oErrors.bAdd("Bitte geben Sie ein Passwort an.");
                    return false;
                }
                string sErr = "";
                // The checker may fill sErr with its own message; a translated default is used
                // only when it leaves sErr empty.
                if (!Tools.gbCheckPasswordSecurity(oClientInfo, sPwd, ref sErr))
                {
                    if (sErr.bIsNullOrEmpty())
                        sErr = Dictionary.gsTranslate(oClientInfo, "Das Passwort genügt nicht den Sicherheitsregeln");
                    oClientInfo.oErrors.bAdd(sErr);
                    return false;
                }
                string sDB = oClientInfo.oClientProperties.get_sCurrentDatabase(false);
                // A key is generated only when the current database has no non-empty
                // apiDatabaseKey yet, so an existing key is never replaced here.
                if(!DataMethods.gbDBExists(oClientInfo, "apiDatabaseKey", "tsDatabases","len(isNull(apiDatabaseKey,''))>0  AND DatabaseName=" + DataTools.gsStr2Sql(sDB),PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string sDBKey = msGetPwd();
                    bool bDBKey = false;
                    // The loop draws new keys until one is not already used by any database, so
                    // keys stay unique across tsDatabases.
                    while (!bDBKey)
                    {
                        if (DataMethods.gbDBExists(oClientInfo, "DatabaseName", "tsDatabases", "apiDatabaseKey=" + DataTools.gsStr2Sql(sDBKey), PublicEnums.wfEnumDataSources.wfDataSourceData))
                            sDBKey = msGetPwd();
                        else
                            bDBKey = true;
                    }
                    // The update repeats the "key still empty" condition, so a row that got a key
                    // after the check above is not overwritten.
                    DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "apiDatabaseKey=" + DataTools.gsStr2Sql(sDBKey), "DatabaseName=" + DataTools.gsStr2Sql(sDB) + " AND isNull(apiDatabaseKey,'')=''", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }



            }
            LoginMethods.gbCreatePwdHashes(oClientInfo);
            oUpdate.bReload = true;
            return true;
        }

        /// <summary>
        /// Builds a database key from BasicFunctions.gsCreatePassword(20), keeping at most its
        /// leftmost 22 characters.
        /// </summary>
        private static string msGetPwd()
        {
            string sPwd = BasicFunctions.gsCreatePassword(20);
            sPwd = sPwd.gsLeft(22);
            return sPwd;
        }
    }
}
