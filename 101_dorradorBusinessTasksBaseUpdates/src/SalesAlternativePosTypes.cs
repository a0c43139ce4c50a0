/*
 * When a sales alternative position type is saved with chkDefaultType present, clears DefaultType
 * on every other type in tdSalesOrderPosAlternativeTypes, leaving the saved one as the default.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class SalesAlternativePosTypes : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            XmlDocument xmlData;
            XmlNode xmlRoot;
            int lDefaultType = 0;

            xmlData = new XmlDocument();
            if (xmlData.loadXML(oUpdate.sXmlNewValues) == false)
            {
                oClientInfo.oErrors.bAdd(0, xmlData.parseError.reason, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            xmlRoot = xmlData.documentElement;
            // Only the node's presence is checked, so an unchecked box means the node was not
            // sent.
            if (xmlRoot.selectSingleNode("chkDefaultType") != null)
                lDefaultType = -1;

            if (lDefaultType != 0)
            {
                // 18835 wegen besserer Performance zusaetzliche Updateanweisung in OrderPosAlternativeTypes einbauen.
                int lTypeID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
                if (lTypeID == 0) lTypeID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);  // Im Falle eines neu anzulegenden Datensatzes ist er in der Tabelle schon vorhanden
                // If neither the record ID nor the new ID converts to a nonzero value, no rows are
                // changed.
                if (lTypeID != 0)
                {
                    string sStatement = "UPDATE tdSalesOrderPosAlternativeTypes SET DefaultType=0 WHERE TypeID<>" + lTypeID;
                    DataMethods2.glDBExecute(oClientInfo, sStatement);
                }
            }

            return true;
        }
    }
}
