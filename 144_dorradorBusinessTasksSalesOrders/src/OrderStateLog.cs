/*
 * Snapshots a sales order's state fields and writes them as a row of tdOrderStateLog. One of the
 * two bInit overloads fills the instance, either from the member properties of a loaded SalesOrder
 * or by reading tdSalesOrders for an order ID. bWrite then inserts a row under a freshly drawn
 * LogID. bWriteIfNew first compares against the newest row logged for the order and may skip the
 * insert. The constructor sets only the client, user and date, so bInit must run first or lOrderID
 * and the state fields stay 0.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public class OrderStateLog
    {
        public OrderStateLog(ClientInfo oClientInfo)
        {
            moClientInfo = oClientInfo;
            lAreaID = 0;
            dtLogDate = DateTime.Now;
            sUserName = oClientInfo.oClientProperties.sCurrentUser;
        }

        /// <summary>
        /// Takes the order ID from the order object and reads the state values from its member
        /// properties, with 0 or an empty string when a property is absent; it always reports
        /// success.
        /// </summary>
        public bool bInit(SalesOrder oOrder)
        {
            lAreaID = 0;
            lOrderID = oOrder.lOrderID;
            dtLogDate = DateTime.Now;
            sUserName = moClientInfo.oClientProperties.sCurrentUser;
            lOrderState = oOrder.oMember.get_lProp("OrderState", 0);
            lManualOrderState = oOrder.oMember.get_lProp("ManualOrderState", 0);
            lApprovalLevelID = oOrder.oMember.get_lProp("ApprovalLevelID", 0);
            sApprovalText = oOrder.oMember.get_sProp("ApprovalText", "");
            return true;
        }

        public bool bInit(int lOrderID)
        {
            // Builds the filter by concatenating the ID. If no order row exists, it returns false
            // before any field is touched, so the instance keeps its earlier values.
            Recordset rs = DataMethods.grsGetDBRecordset(moClientInfo, "OrderState,ManualOrderState,ApprovalLevelID,ApprovalText", "tdSalesOrders", "OrderID=" + lOrderID, "", "", wfEnumDataSources.wfDataSourceData);
            if (rs.EOF)
                return false;
            lAreaID = 0;
            this.lOrderID = lOrderID;
            dtLogDate = DateTime.Now;
            sUserName = moClientInfo.oClientProperties.sCurrentUser;
            lOrderState = rs["OrderState"].lValue;
            lManualOrderState = rs["ManualOrderState"].lValue;
            lApprovalLevelID = rs["ApprovalLevelID"].lValue;
            sApprovalText = rs["ApprovalText"].sValue;
            return true;
        }

        public bool bWrite(PublicEnums.wfEnumOrderStateLogTypes lActionType)
        {
            // Converts the enum to its int value so both overloads share one insert path.
            return bWrite(DataTypeFunctions.glCInt(lActionType));
        }

        public bool bWrite(int lActionType)
        {
            this.lActionType = lActionType;

            // The LogID is drawn before the insert, so the memo update below can address the new
            // row by it.
            lLogID = RecordID.glGetNextRecordID(moClientInfo, "tdOrderStateLog");
            string sSQL = "INSERT INTO tdOrderStateLog(LogID,AreaID,OrderID,LogDate,UserName,OrderState,ManualOrderState,ApprovalLevelID, ActionType,UserName2)";
            sSQL += " VALUES(" + lLogID;
            // The AreaID column always receives 0 here, whatever lAreaID holds.
            sSQL += "," + 0;
            sSQL += "," + lOrderID;
            sSQL += "," + DataTools.gsDateTime2Sql(dtLogDate);
            sSQL += "," + DataTools.gsStr2Sql(sUserName);
            sSQL += "," + lOrderState;
            sSQL += "," + lManualOrderState;
            sSQL += "," + lApprovalLevelID;
            sSQL += "," + this.lActionType;
            sSQL += "," + DataTools.gsStr2Sql(sUserName2);
            sSQL += ")";
            DataMethods2.glDBExecute(moClientInfo, sSQL);

            // ApprovalText goes in through a separate memo update and only when it is non-empty.
            // Otherwise the new row's column gets no value from this method.
            if (sApprovalText.bIsNotNullOrEmpty()) DataMethods2.gbUpdateMemo(moClientInfo, "tdOrderStateLog", "ApprovalText", sApprovalText, "LogID=" + lLogID);
            return true;
        }

        public bool bWriteIfNew(PublicEnums.wfEnumOrderStateLogTypes lActionType)
        {
            // Finds the newest log entry for this order in area 0. If there is none, the lookup
            // defaults to 0, and the fall-through to bWrite handles the no-row case.
            int lID = DataMethods.glGetDBValue(moClientInfo, "MAX(LogID)", "tdOrderStateLog", "AreaID=" + 0 + " AND OrderID=" + lOrderID, 0, wfEnumDataSources.wfDataSourceData);
            Recordset rs = DataMethods.grsGetDBRecordset(moClientInfo, "UserName,LogDate,ActionType,ManualOrderState", "tdOrderStateLog", "LogID=" + lID, "", "", wfEnumDataSources.wfDataSourceData);
            if (!rs.EOF)
            {
                // Only ManualOrderState is compared; a change in OrderState or ApprovalLevelID
                // alone does not force a new entry.
                if (lManualOrderState == rs["ManualOrderState"].lValue)
                {
                    // Same user and same date as formatted by gsFormatDate. Differences that
                    // format does not show are ignored.
                    if (rs["UserName"].sValue == sUserName
                            && DataTypeFunctions.gsFormatDate(rs["LogDate"].dtValue) == DataTypeFunctions.gsFormatDate(dtLogDate))
                    {
                        if (rs["ActionType"].lValue == (int)lActionType)
                            return true;
                        // A Change (5) that directly follows a New (4) is treated as covered. For
                        // example, creating and then editing an order logs only the New entry.
                        if (rs["ActionType"].lValue == (int)PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionNew 
                            && lActionType == PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionChange)
                            return true;
                    }
                }
            }
            return bWrite(lActionType);
        }

        private ClientInfo moClientInfo;
        public int lLogID;
        public int lAreaID;
        public int lOrderID;
        public DateTime dtLogDate;
        public string sUserName;
        public int lOrderState;
        public int lManualOrderState;
        public int lApprovalLevelID;
        public string sApprovalText;
        public int lActionType;
        public string sUserName2;
    }
}
