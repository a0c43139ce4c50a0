/*
 * Writes the two memo columns of a CRM event after a base update. gbBaseUpdate parses the
 * new-values XML. It takes the CDATA text under txtXmlMasterPage2/DlgParams as the short
 * description and the CDATA text under txtXmlMasterPage3/DlgParams as the long one. It then stores
 * each one in tdCRMEvents with gbUpdateMemo, using the event's record ID.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class UpdateCRMEvents : IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo
                                , dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sCRMEventDescShortMemo = "";
            string sCRMEventDescLongMemo = "";

            XmlDocument oXmlDoc = new dorrador.Sys.Xml.XmlDocument();
            // On a parse error the reason is added to the client's error list and no memo is
            // written.
            if (!oXmlDoc.loadXML(oUpdate.sXmlNewValues))
            {
                oClientInfo.oErrors.bAdd(0, oXmlDoc.parseError.reason, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            //Memo umwandeln
            XmlNode XmlNode = oXmlDoc.documentElement;
            XmlNode = XmlNode.selectSingleNode("txtXmlMasterPage2");

            XmlNode = XmlNode.selectSingleNode("DlgParams");

            // get all memos
            foreach (XmlNode oNode in XmlNode.childNodes())
            {
                // In the DOM, node type 4 is a CDATA section. If DlgParams holds several of them,
                // the text of the last one wins; if it holds none, the memo stays empty.
                if (System.Convert.ToDouble(oNode.nodeType) == 4)
                {
                    sCRMEventDescShortMemo = oNode.text;
                }
            }


            //Memo umwandeln
            XmlNode = oXmlDoc.documentElement;
            XmlNode = XmlNode.selectSingleNode("txtXmlMasterPage3");

            XmlNode = XmlNode.selectSingleNode("DlgParams");

            // get all memos
            foreach (XmlNode oNode in XmlNode.childNodes())
            {
                if (System.Convert.ToDouble(oNode.nodeType) == 4)
                {
                    sCRMEventDescLongMemo = oNode.text;
                }
            }

            // bei insert ist recordid in newrecord einzutragen
            string sRecordID = oUpdate.sRecordID;
            // On an insert the record ID is empty or "0", so the new record's ID is used instead.
            if (!sRecordID.bIsNotNullOrEmpty() || sRecordID == "0")
            {
                sRecordID = oUpdate.sNewRecordID;
            }

            // glCInt turns the ID string into a number for the filter; if this update fails, the
            // method stops before the long memo is written.
            if (!DataMethods2.gbUpdateMemo(oClientInfo, "tdCRMEvents", "CRMEventDescShort", sCRMEventDescShortMemo, "CRMEventID=" + DataTypeFunctions.glCInt(sRecordID)))
            {
                return false;
            }
            if (!DataMethods2.gbUpdateMemo(oClientInfo, "tdCRMEvents", "CRMEventDescLong", sCRMEventDescLongMemo, "CRMEventID=" + DataTypeFunctions.glCInt(sRecordID)))
            {
                return false;
            }
            else
            {
                return true;
            }
        }


    }
}
