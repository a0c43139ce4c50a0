/*
 * Gives a user language row an internal ID when the dialog XML carries none. If
 * txtLanguageInternalID is absent or parses to 0, the next tdUserLanguages record ID is written to
 * every row whose LanguageID matches txtLanguageID. Any exception, such as a missing txtLanguageID
 * node, makes the method return false.
 */
using System;
using dorrador.BusinessTasks.Base.Updates;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class UserLanguage : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            XmlDocument xdNewValues = new XmlDocument();
            Int32 lLanguageInternalID = 0;
            try
            {
                xdNewValues.loadXML(oUpdate.sXmlNewValues);

                if (xdNewValues.selectSingleNode("//*/txtLanguageInternalID") != null)
                    lLanguageInternalID = DataTypeFunctions.glCInt(xdNewValues.selectSingleNode("//*/txtLanguageInternalID").text);

                string sLanguageID = xdNewValues.selectSingleNode("//*/txtLanguageID").text;

                // A non-zero ID from the XML leaves the table untouched and still returns true.
                if (lLanguageInternalID == 0)
                {
                    lLanguageInternalID = RecordID.glGetNextRecordID(oClientInfo, "tdUserLanguages");
                    DataMethods2.glDBUpdate(oClientInfo, "tdUserLanguages", "LanguageInternalID=" + lLanguageInternalID.ToString(), "LanguageID=" + DataTools.gsStr2Sql(sLanguageID));
                }                

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
