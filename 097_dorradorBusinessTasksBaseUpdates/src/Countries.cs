/*
 * When a saved country's chkWebshopdefault value is "-1", clears the Webshopdefault flag on every
 * other country in tdCountries. Every other case leaves the table unchanged and returns true.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class Countries : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            XmlDocument xmlNew = new XmlDocument();
            xmlNew.loadXML(oUpdate.sXmlNewValues);
            XmlNode xmlWebshopdefault = xmlNew.selectSingleNode("//*/chkWebshopdefault");

            string sRecordID = oUpdate.sRecordID;

            // On a new record sRecordID is empty, so the ID comes from sNewRecordID and the
            // exclusion below still names the saved country.
            if (Extensions.bIsNullOrEmpty(sRecordID))
            {
                sRecordID = oUpdate.sNewRecordID;
            }

            // Nothing is written when the node is missing or holds any value other than "-1".
            if (!(xmlWebshopdefault == null))
            {
                if (xmlWebshopdefault.text == "-1")
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tdCountries", "Webshopdefault = 0", "CountryID <> " + DataTools.gsStr2Sql(sRecordID));
                }
            }

            return true;
        }

        #endregion Public Methods
    }
}
