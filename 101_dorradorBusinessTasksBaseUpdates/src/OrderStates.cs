/*
 * Saves an order state into tdPurchaseOrderStates or tdSalesOrderStates, depending on sEditName.
 * It reads the description and the checkbox flags from the submitted XML. The description must be
 * non-empty and must not be used by another state in the same table. The row is then updated or
 * inserted. If it is marked as default, DefaultState is cleared on every other state in that
 * table.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class OrderStates : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            XmlDocument xmlData;
            XmlNode xmlRoot;
            string sMessage;
            int lStateID;
            string saStatement;
            string sTable;
            // Only the sales table is written with ProductPlanningLock, so this flag adds that
            // column to the update and the insert.
            bool bTransform = false;
            string sStateDesc = "";
            // Each flag is 0, or -1 when its checkbox node is present in the XML. Only the node's
            // presence counts, not its text.
            int lTransferAccounting = 0;
            int lDefaultState = 0;
            int lTransformState = 0;
            int lProductPlanningState = 0;//PCI 23612

            xmlData = new XmlDocument();
            if (xmlData.loadXML(oUpdate.sXmlNewValues) == false)
            {
                oClientInfo.oErrors.bAdd(0, xmlData.parseError.reason, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // Any sEditName other than BasePurchaseOrderStates is treated as a sales state.
            if (oUpdate.sEditName == "BasePurchaseOrderStates")
                sTable = "tdPurchaseOrderStates";
            else
            {
                sTable = "tdSalesOrderStates";
                bTransform = true;
            }

            xmlRoot = xmlData.documentElement;
            // A missing txtStateDesc node is swallowed here. The description then stays empty and
            // is rejected by the required check below.
            try
            {
                sStateDesc = xmlRoot.selectSingleNode("txtStateDesc").text;
            }
            catch
            {
            }

            if (xmlRoot.selectSingleNode("chkTransferAccounting") != null)
                lTransferAccounting = -1;

            if (xmlRoot.selectSingleNode("chkDefaultState") != null)
                lDefaultState = -1;

            if (xmlRoot.selectSingleNode("chkTransformLock") != null)
                lTransformState = -1;

            // PCI 23612
            if (xmlRoot.selectSingleNode("chkProductPlanningLock") != null)
                lProductPlanningState = -1;

            if (sStateDesc.bIsNullOrEmpty())
            {
                sMessage = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Bezeichnung an.");
                oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
            //StateDesc muss eindeutig sein
            if (oUpdate.sRecordID.bIsNotNullOrEmpty())
            {
                // For an update, the uniqueness test leaves out the state's own row (StateID<>id),
                // so saving an unchanged description passes.
                lStateID = DataTypeFunctions.glCInt(oUpdate.sRecordID);

                if (DataMethods.gbDBExists(oClientInfo, "StateID", sTable, "StateID<>" + lStateID + " AND StateDesc=" + sStateDesc.gs2Sql(), wfEnumDataSources.wfDataSourceData))
                {
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Diese Bezeichnung wurde bereits in einem anderen Status vergeben, bitte geben Sie eine andere Bezeichnung an.");
                    oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                saStatement = " StateDesc=" + DataTools.gsStr2Sql(sStateDesc) + ", TransferAccounting=" + lTransferAccounting + ", DefaultState=" + lDefaultState + ", TransformLock=" + lTransformState;
                if (bTransform == true)
                {
                    saStatement += ",ProductPlanningLock=" + lProductPlanningState;
                }

                // The update must change exactly one row. Otherwise false is returned without
                // adding an error.
                if (DataMethods2.glDBUpdate(oClientInfo, sTable, saStatement, "StateID=" + lStateID) != 1)
                    return false;
            }
            else
            {
                // For an insert, any existing row with the same description blocks the save.
                if (DataMethods.gbDBExists(oClientInfo, "StateID", sTable, "StateDesc=" + sStateDesc.gs2Sql(), wfEnumDataSources.wfDataSourceData))
                {
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Diese Bezeichnung wurde bereits in einem anderen Status vergeben, bitte geben Sie eine andere Bezeichnung an.");
                    oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }


                // The new StateID comes from the record ID generator before the INSERT is built.
                lStateID = RecordID.glGetNextRecordID(oClientInfo, sTable);

                string saNames = "StateID,StateDesc,TransferAccounting,DefaultState,TransformLock";
                string saValues = lStateID + "," + DataTools.gsStr2Sql(sStateDesc) + "," + lTransferAccounting + "," + lDefaultState + "," + lTransformState;
                if (bTransform == true)
                {
                    saNames += ",ProductPlanningLock";
                    saValues += "," + lProductPlanningState;
                }

                saStatement = "INSERT INTO " + sTable + "(" + saNames + ")" +
                    "VALUES (" + saValues + ")";

                // On a one-row insert, the new ID is handed back through sNewRecordID.
                if (DataMethods2.glDBExecute(oClientInfo, saStatement) == 1)
                    oUpdate.sNewRecordID = DataTypeFunctions.gsCStr(lStateID);
                else
                    return false;
            }

            // lStateID is set in both branches by now. For example, saving state 4 as default runs
            // DefaultState=0 WHERE StateID<>4, so state 4 is left as the only default.
            if (lDefaultState != 0)
            {
                saStatement = "UPDATE " + sTable + " SET DefaultState=0 WHERE StateID<>" + lStateID;
                DataMethods2.glDBExecute(oClientInfo, saStatement);
            }


            return true;

        }
    }
}
