/*
 * Saves an order position text. Description and group come from the DlgParams node under
 * txtXmlMasterPage1, and the text body comes from a child node of type 4. The tdOrderPosTexts row
 * is updated, or inserted with a new TextID. TextContent is written in a separate memo update
 * afterwards, so that step must run after the row exists.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class PosTexts : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            XmlDocument xmlDataTexts;
            XmlNode xmlDlgParams;
            string sMessage;
            string sRecordID;
            string sTextDesc = "";
            string sTextGroup = "";
            string sPosText = "";
            string saStatement;

            xmlDataTexts = new XmlDocument();
            if (xmlDataTexts.loadXML(oUpdate.sXmlNewValues) == false)
            {
                oClientInfo.oErrors.bAdd(0, xmlDataTexts.parseError.reason, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            //XmlMasterPage holen
            xmlDlgParams = xmlDataTexts.documentElement;
            // The dialog values are nested two levels down: root, then txtXmlMasterPage1, then
            // DlgParams.
            xmlDlgParams = xmlDlgParams.selectSingleNode("txtXmlMasterPage1");
            xmlDlgParams = xmlDlgParams.selectSingleNode("DlgParams");

            // A missing node is swallowed here, and the description or group stays empty. An empty
            // group is still saved; an empty description is refused below.
            try
            {
                //Textbezeichnung
                sTextDesc = xmlDlgParams.selectSingleNode("txtTextDesc").text;
            }
            catch
            {
            }
            try
            {
                //Textgruppe
                sTextGroup = xmlDlgParams.selectSingleNode("cboTextGroup").text;
            }
            catch
            {
            }

            if (sTextDesc.bIsNullOrEmpty())
            {
                sMessage = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Bezeichnung an!");
                oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
            

            // Node type 4 is a CDATA section in the DOM. If several such children exist, the last
            // one wins. If there are none, the body stays empty.
            foreach (XmlNode xmlNodeText in xmlDlgParams.childNodes())
            {
                if (Convert.ToDouble(xmlNodeText.nodeType) == 4)
                    //Text
                    sPosText = xmlNodeText.text;
            }

            sRecordID = oUpdate.sRecordID;
            // An empty ID or "0" both count as a new record and lead to an insert.
            if (sRecordID.bIsNotNullOrEmpty() && sRecordID != "0")
            {
                //Update
                saStatement = "TextDesc=" + DataTools.gsStr2Sql(sTextDesc) + "," + "TextGroup=" + DataTools.gsStr2Sql(sTextGroup);

                // The update must change exactly one row, or the save fails without an error
                // message.
                if (DataMethods2.glDBUpdate(oClientInfo, "tdOrderPosTexts", saStatement, "TextID=" + DataTypeFunctions.glCInt(sRecordID)) != 1)
                    return false;
            }
            else
            {
                //Insert
                sRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdOrderPosTexts"));

                saStatement = "INSERT INTO tdOrderPosTexts(" +
                    "TextID," +
                    "TextDesc," +
                    "TextGroup" +
                    ")" +
                    "VALUES (" +
                    sRecordID + "," +
                    DataTools.gsStr2Sql(sTextDesc) + "," +
                    DataTools.gsStr2Sql(sTextGroup) +
                    ")";

                // sRecordID now holds the new TextID, so the memo update below targets the
                // inserted row.
                if (DataMethods2.glDBExecute(oClientInfo, saStatement) == 1)
                    oUpdate.sNewRecordID = sRecordID;
                else
                    return false;
            }

            //Text einfuegen, sPosText kann auch "" sein, sonst kommen im Edit ueberfluessige Zahlenzeichen
            //TextContent setzen/updaten
            if (DataMethods2.gbUpdateMemo(oClientInfo, "tdOrderPosTexts", "TextContent", sPosText, "TextID=" + DataTypeFunctions.glCInt(sRecordID)) == false)
                return false;

            return true;
        }
    }
}
