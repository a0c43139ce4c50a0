/*
 * Applies a base update for a division record by copying address and contact fields from the
 * update's new-values XML into general properties scoped to that record's ID. It returns false
 * when no usable record ID is found or the XML does not load; otherwise it writes each property in
 * turn and returns true.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class Divisions : IBaseUpdate
    {
        /// <summary>
        /// Falls back to sNewRecordID when sRecordID is empty, as for a freshly created record, and
        /// gives up when the resulting integer is 0.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID, sValue;
            int lRecordID;
            XmlDocument oXmlDoc = new XmlDocument();

            sRecordID = oUpdate.sRecordID;
            if (Sys.Data.Extensions.bIsNullOrEmpty(sRecordID))
                sRecordID = oUpdate.sNewRecordID;
            lRecordID = DataTypeFunctions.glCInt(sRecordID);
            if (lRecordID == 0)
                return false;

            if (!oXmlDoc.loadXML(oUpdate.sXmlNewValues))
                return false;

            sValue = oXmlDoc.selectSingleNode("//*/txtDatabaseDesc").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DatabaseDesc", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtStreet").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "Street", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/cboCountry").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "Country", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtPostalCode").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "PostalCode", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtCity").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "City", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtEMail").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "EMail", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtAddressLine").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "AddressLine", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtCity").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "City", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtPhoneNr").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "PhoneNr", sValue, lRecordID);

            sValue = oXmlDoc.selectSingleNode("//*/txtFaxNr").text;
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "FaxNr", sValue, lRecordID);

            return true;
        }
    }
}
