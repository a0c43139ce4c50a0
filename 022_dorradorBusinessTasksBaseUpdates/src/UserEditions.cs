/*
 * Turns the edition checkboxes of the user dialog into a comma-separated edition string and stores
 * it in tsUserEditions for the user. gbBaseUpdate first resolves the user key. It falls back to
 * oUpdate.sNewRecordID, which the basic user update fills when it creates a user, and then to a
 * lookup by user name. It then walks the Edt nodes of master page 3 or 2, sums the checked bit
 * values per three-digit edition, and inserts or updates the single row. Finally the cached
 * Edition value for that user is cleared.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Users
{
    /// <summary>
    /// Update-Klasse für Benutzeranwendungsberechtigungen
    /// </summary>
    public class UserEditions : IBaseUpdate
    {

        /// <summary>
        /// Benutzeranwendungsberechtigungen aktualisieren 
        /// </summary>
        /// <param name="oClientInfo">Benutzerinfo-Objekt</param>
        /// <param name="oUpdate">Updatestruktur</param>
        /// <returns>True falls erfolgreich</returns>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID;
            string sUpdate = "";
            string sLastEditionKz = "";
            string sEditionKz;
            int nEditionBits = 0;
            string sResult = "";
            string sGPNR;

            sRecordID = oUpdate.sRecordID;
            // Beim Einrichten muss der Benutzer (noch) in die Datenbank gespeichert werden. Da der Benutzer aber ASP1 ist
            // Befinden wir uns im Kunden-Setup und in den  richtigen Datenbank Befindet man sich im normalen SETUP und in der Datenbank mit WFData..
            // Damit man auch im wfschema anlegen kann muss hier asp1 erlaubt werden..
            bool Som;
            // Unlike the basic user update, Som here depends only on the ASP1 and ASP2 editions.
            if (Editions.gbCheckAppEditions(oClientInfo, "ASP1") || Editions.gbCheckAppEditions(oClientInfo, "ASP2"))
                Som = true;
            else
                Som = false;
            // Ermitteln ob Benutzer in mehreren Datenbanken aktiv ist
            // Derzeit überhaupt keine Änderungen zulässig
            if (DataMethods.glGetDBCount(oClientInfo, "tsUserDatabases", "UserID =" + Extensions.gs2Sql(sRecordID), "DataBaseName") > 1)
            {
                if (Som)
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Benutzer ist in meheren Datenbanken aktiv und kann daher nicht geändert werden."));
                    return false;
                }
            }
            // The multi-database check above uses the original ID. Only after it does an empty ID
            // fall back to the key just created for a new user.
            if (Extensions.bIsNullOrEmpty(sRecordID))
                sRecordID = oUpdate.sNewRecordID;


            // execute update
            XmlDocument xmlNew = new XmlDocument();

            // If the new values are not valid XML, the method returns false without writing.
            if (!xmlNew.loadXML(oUpdate.sXmlNewValues))
                return false;

            const string XPATH_MASTERPAGE3 = "//DlgParams/txtXmlMasterPage3/DlgParams";
            const string XPATH_MASTERPAGE2 = "//DlgParams/txtXmlMasterPage2/DlgParams";
            const string UPD_NAME_PREFIX = "Edt";
            const int    MIN_EDITION_DIGITS = 3;
            const int    EDITION_LENGTH = MIN_EDITION_DIGITS + 2;          // Kennung: 2 Buchstaben + 3 Ziffern
            var xmlSection = xmlNew.selectSingleNode(XPATH_MASTERPAGE3) ?? xmlNew.selectSingleNode(XPATH_MASTERPAGE2);  // Edt000-Tags must exist either in master page 3 or 2
            XmlNodeList xmlChildNodeList = xmlSection.childNodes();

            sGPNR = sRecordID;

            // A key that is not five characters ending in three digits, the format of generated
            // initials, is replaced by the initials stored for txtUserName. If no user matches,
            // sGPNR is empty.
            if (StringFunctions.Len(sGPNR) != EDITION_LENGTH || !DataTypeFunctions.IsNumeric(StringFunctions.Right(sGPNR, MIN_EDITION_DIGITS)))
                sGPNR = DataMethods.gsGetDBValue(oClientInfo, "UserInitials", "tsUsers", "UserName=" + Extensions.gs2Sql(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtUserName")), "");


            // Existence is checked once up front and decides between UPDATE and INSERT.
            bool bUserEditionsExists =
                DataMethods.gbDBExists(oClientInfo, "UserName", "tsUserEditions", "UserName=" + Extensions.gs2Sql(sGPNR), PublicEnums.wfEnumDataSources.wfDataSourceData);

            foreach (XmlNode xmlEdition in xmlChildNodeList)
            {
                if (StringFunctions.Left(xmlEdition.nodeName, 3) == UPD_NAME_PREFIX)
                {
                    // Mid is 1-based, so for "Edt0014" sEditionKz is "0014": edition "001" with
                    // bit value 4.
                    sEditionKz = StringFunctions.Mid(xmlEdition.nodeName, 4);

                    // Bits are summed only over consecutive nodes with the same edition digits,
                    // and a change of edition appends the previous total. For example, Edt0011=-1,
                    // Edt0014=-1, Edt0022=0 appends ",0015" before edition 002 starts.
                    if (StringFunctions.Left(sEditionKz, MIN_EDITION_DIGITS) != sLastEditionKz)
                    {
                        if (Extensions.bIsNotNullOrEmpty(sLastEditionKz))
                            sResult += "," + StringFunctions.Left(sLastEditionKz, MIN_EDITION_DIGITS) + DataTypeFunctions.gsCStr(nEditionBits);

                        sLastEditionKz = StringFunctions.Left(sEditionKz, MIN_EDITION_DIGITS);
                        nEditionBits = 0;
                    }

                    // Only nodes whose text is "-1" and that carry digits after the edition add to
                    // the total. A bare "Edt001" node just opens the edition.
                    if (StringFunctions.Len(sEditionKz) > MIN_EDITION_DIGITS && xmlEdition.text == "-1")
                        nEditionBits += DataTypeFunctions.glCInt(StringFunctions.Mid(sEditionKz, MIN_EDITION_DIGITS + 1));
                }
            }

            // The last edition is flushed here unless the result already holds an entry of it.
            if (Extensions.bIsNotNullOrEmpty(sLastEditionKz))
                if (StringFunctions.InStr(1, sResult, "," + sLastEditionKz, true) < 1)
                    sResult += "," + StringFunctions.Left(sLastEditionKz, 3) + DataTypeFunctions.gsCStr(nEditionBits);

            // Drops the leading comma; continuing the example, the result is "0015,0020".
            if (StringFunctions.Len(sResult) > 0)
                sResult = StringFunctions.Mid(sResult, 2);

            // With no Edt nodes, "x" is stored instead of an empty string.
            if (Extensions.bIsNullOrEmpty(sResult))
                sResult = "x";

            if (bUserEditionsExists)
                sUpdate = "UPDATE tsUserEditions SET Edition = " + Extensions.gs2Sql(sResult) + " WHERE UserName=" + Extensions.gs2Sql(sGPNR) + ";";
            else
                sUpdate = "INSERT INTO tsUserEditions (UserName, UserType, Edition) VALUES (" + (Extensions.gs2Sql(sGPNR) + ", 0, " + Extensions.gs2Sql(sResult) + ");");


            // Without a user key, nothing is written and the method fails. The statement must
            // affect exactly one row.
            if (Extensions.bIsNotNullOrEmpty(sRecordID))
            {
                if (Extensions.bIsNotNullOrEmpty(sUpdate))
                {
                    if (DataMethods2.glDBExecute(oClientInfo, sUpdate, PublicEnums.wfEnumDataSources.wfDataSourceData) != 1)
                        return false;
                }
            }
            else
                return false;

            // Clears the global cached lookup of this user's Edition so that later reads return
            // the new value.
            DataMethods.gCleargsGetDBValueGlobalCache(oClientInfo, "Edition", "tsUserEditions", "UserName=" + Extensions.gs2Sql(sGPNR) + " AND UserType=0", null, "");

            oUpdate.bReload = true;


            return true;
        }

    }
}
