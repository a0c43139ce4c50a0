/*
 * Runs a stock posting session in the background as a server process. The open step resets two
 * per-client counters, and the item list gathers the PosIDs of the session's positions that are
 * not in state 1. The batch step stores SessionID and SetNegative from the params. Each item is
 * then posted through a fresh StockSession that holds only that position. The close step builds a
 * translated summary from the counters and raises an after-event. Params are a semicolon list with
 * the session ID first and the SetNegative flag second.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMain
{
    /// <summary>
    /// Diese Klasse ermoeglicht das Ausfuehren von Buchungsstapeln im Hintergrund.
    /// </summary>
    internal class ProcessStockSession : IServerProcess
    {
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // The counters are kept as client values so that they persist across the calls of one
            // run; resetting them here makes the summary count only this run.
            ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionOK", 0);
            ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionErr", 0);
            return true;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            string[] sValues = StringFunctions.Split(sParams, ";");
            int lSessionID = DataTypeFunctions.glCInt(sValues[0]);
            FastRecordset rsData;
            FastString sList = new FastString();
            bool bFirst = true;
            QueryParams parameters = new QueryParams("SessionID", lSessionID);
            // The query is parameterised by SessionID and sorted by PosID. Positions in state 1
            // are excluded.
            string fastQuery = "PosState<>1 AND SessionID=@SessionID";
            rsData = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PosID", "tdStockSessionPos", fastQuery, parameters, "", "PosID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsData.EOF)
            {
                // IDs are joined with semicolons and no leading separator, so positions 5, 7 and 9
                // give "5;7;9", and a session with no open positions gives an empty list.
                if (bFirst)
                    bFirst = false;
                else
                    sList.bAppend(";");
                sList.bAppend(rsData[0].sValue);
                rsData.MoveNext();
            }
            sItemList = sList.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            string[] sValues = StringFunctions.Split(sParams, ";");
            oParams.set_Prop("SessionID", DataTypeFunctions.glCInt(sValues[0]));
            // SetNegative comes from the second field and is copied to every position in
            // bProcessItem.
            oParams.set_Prop("SetNegative", DataTypeFunctions.glCInt(sValues[1]));
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            StockSession oStockSession = new StockSession();
            StockSessionPos oSessionPos = new StockSessionPos();
            bool bOK;

            oStockSession.oProperties.set_Prop("SessionID", oParams.get_lProp("SessionID", 0));
            oSessionPos.oProperties.set_Prop("PosID", DataTypeFunctions.glCInt(sItemID));
            if ( ! oSessionPos.bLoad(oClientInfo))
            {
                // A failed load raises the error counter but does not stop the position from being
                // added and processed below.
                int lErr = ClientValues.glGetClientValue(oClientInfo, "ProcessStockSessionErr", 0);
                lErr++;
                ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionErr", lErr);
            }
            oSessionPos.oProperties.set_Prop("SetNegative", oParams.get_lProp("SetNegative", 0));
            oStockSession.oSessionPositions.bAdd(oSessionPos);
            // Each item runs as its own single-position session, so one failing position does not
            // stop the others.
            bOK = oStockSession.bProcess(oClientInfo);
            if (bOK)
            {
                int lOK = ClientValues.glGetClientValue(oClientInfo, "ProcessStockSessionOK", 0);
                lOK++;
                ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionOK", lOK);
            }
            else
            {
                int lErr = ClientValues.glGetClientValue(oClientInfo, "ProcessStockSessionErr", 0);
                lErr++;
                ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionErr", lErr);
            }
            // The result is always true; failures show up only in the counters.
            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            string sMsg = "$1 Position(en) wurden erfolgreich verarbeitet\n$2 Fehler aufgetreten";
            sMsg = Dictionary.gsTranslate(oClientInfo, sMsg);
            // The placeholders are replaced after translation, so the dictionary sees the fixed
            // text. For example, 8 successes and 2 errors give "8 Position(en) wurden erfolgreich
            // verarbeitet" followed by "2 Fehler aufgetreten".
            sMsg = StringFunctions.Replace(sMsg, "$1", ClientValues.glGetClientValue(oClientInfo, "ProcessStockSessionOK", 0), true);
            sMsg = StringFunctions.Replace(sMsg, "$2", ClientValues.glGetClientValue(oClientInfo, "ProcessStockSessionErr", 0), true);
            // The summary is stored as a client value under ProcessStockSessionMsg.
            ClientValues.gbSetClientValue(oClientInfo, "ProcessStockSessionMsg", sMsg);
            DynamicObject oArgs = new DynamicObject();
            string[] sValues = StringFunctions.Split(sParams, ";");
            oArgs.set_Prop("Params", sParams);
            oArgs.set_Prop("SessionID", DataTypeFunctions.glCInt(sValues[0]));
            oArgs.set_Prop("Cancel", bCancel);
            // The event arguments carry the raw params, the parsed session ID and whether the run
            // was cancelled.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "StockMain_ProcessStockSession", "CloseServerProcess", "", oArgs);
            return true;
        }
    }
}
