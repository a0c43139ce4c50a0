/*
 * Keeps one stock session: its header fields sit in a lazily created dynamic property bag, and its
 * positions sit in a lazily created positions collection. Loading copies the tdStockSessions row
 * into the properties, sets up the positions for the requested page and works out the page count.
 * Saving writes the header row first, by insert with a new ID or by update, then saves the
 * positions and raises an after event. bRemoveSessionDirect chains bInit, bLoad and
 * bRemovePosition, setting batch and negative flags so the header row can be deleted once no
 * positions remain. Most public methods catch exceptions and report them as false.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using static dorrador.Sys.Tools.BooleanFunctions;
using dorrador.BusinessTasks.Stock.StockMovement;
using static dorrador.Sys.Tools.BasicFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.RecordID;
using static dorrador.Sys.Data.DataMethods2;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.SysEvents;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Data.Extensions;
using static dorrador.BusinessTasks.Stock.StockMovement.PublicEnums;

namespace dorrador.BusinessTasks.Stock.StockMain
{
    public class StockSession
    {
        private const string msClassName = "StockSession";
        private DynamicObject moPropertiesInt;
        private StockSessionPositions moSessionPositionsInt;
        /// <summary>
        /// Number of reporting pages of positions for the loaded session, set by the full bLoad
        /// overload.
        /// </summary>
        public int lPages;

        // ---------------------------------------------
        // Class Properties
        // ---------------------------------------------
        public StockSessionPositions oSessionPositions
        {
            get { return moSessionPositions; }
        }

        public DynamicObject oProperties
        {
            get { return moProperties; }
        }

        /// <summary>
        /// Created on first access, so oSessionPositions never returns null; bInit clears the
        /// instance rather than replacing it.
        /// </summary>
        private StockSessionPositions moSessionPositions
        {
            get
            {
                if (moSessionPositionsInt == null)
                    moSessionPositionsInt = new StockSessionPositions();
                return moSessionPositionsInt;
            }
        }

        /// <summary>
        /// Created on first access in the same way, so every property read or write in this class
        /// has a bag to work on.
        /// </summary>
        private DynamicObject moProperties
        {
            get
            {
                if (moPropertiesInt == null)
                    moPropertiesInt = new DynamicObject();
                return moPropertiesInt;
            }
        }

        // --------------------------------------------
        // Class methods
        // --------------------------------------------
        public bool bInit(ClientInfo oClientInfo)
        {
            try
            {
                // Clears both stores so a reused instance carries no header values or positions
                // from an earlier session.
                moProperties.gbClear();
                moSessionPositions.bClear();

                return true;
            }
            catch
            {
                return false;
            }
        }

        public bool bLoad(ClientInfo oClientInfo, int lSessionID)
        {
            // These overloads supply defaults (page -1, no sort, readonly rows included, no extra
            // clause) and forward to the full overload.
            return bLoad(oClientInfo, lSessionID, -1, "");
        }

        public bool bLoad(ClientInfo oClientInfo, int lSessionID, int lPage)
        {
            return bLoad(oClientInfo, lSessionID, lPage, "");
        }

        public bool bLoad(ClientInfo oClientInfo, int lSessionID, int lPage, string sSort)
        {
            return bLoad(oClientInfo, lSessionID, lPage, sSort, true);
        }

        public bool bLoad(ClientInfo oClientInfo, int lSessionID, int lPage, string sSort, bool bWithReadonly)
        {
            return bLoad(oClientInfo, lSessionID, lPage, sSort, bWithReadonly, "");
        }

        public bool bLoad(ClientInfo oClientInfo, int lSessionID, int lPage, string sSort, bool bWithReadonly, string sAddClause)
        {
            try {
                // If no header row exists, bInitSessionProperties still returns true, so loading
                // goes on with empty properties.
                if (!bInitSessionProperties(oClientInfo, lSessionID)) return false;
                if (!moSessionPositions.bInit(oClientInfo, lSessionID, lPage, sSort, bWithReadonly, sAddClause)) return false;

                // Positions count divided by the reporting page size, rounded up: 45 rows with
                // page size 20 gives 2.25, then 3 pages. A page size of 0 makes the double
                // division infinite or NaN, Convert.ToDecimal throws, and the catch returns false.
                lPages = glCInt(gcRound(Convert.ToDecimal((double)(glGetDBCount(oClientInfo, "tdStockSessionPos", "SessionID=" + lSessionID.ToString(), "*", wfEnumDataSources.wfDataSourceData) / (double)glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting))), 0, wfEnumRoundMode.wfRoundUp));
                return true;
            }
            catch {
                return false;
            }
        }

        public bool bCreateSessionDirect(ClientInfo oClientInfo)
        {
            try
            {
                // Parallel arrays: index lTmp pairs a column name with its type, so both must keep
                // the same length and order.
                string[] saProperties = { "SessionDesc", "EditDate", "MovementDate", "MovementType", "Processmode", "UserName", "DivisionNr", "ReadOnly" };
                wfEnumDataTypes[] laDataTypes = { wfEnumDataTypes.wfText, wfEnumDataTypes.wfDateTime, wfEnumDataTypes.wfDateTime, wfEnumDataTypes.wfNumeric, wfEnumDataTypes.wfNumeric, wfEnumDataTypes.wfText, wfEnumDataTypes.wfNumeric, wfEnumDataTypes.wfNumeric };

                string sSql = "";
                string sValues = "";
                string sValues2 = "";
                string sVal = "";
                int lSessionID = moProperties.get_lProp("SessionID", 0);
                // A nonzero SessionID in the properties means the row already exists and is
                // updated, not inserted.
                bool bUpdate = lSessionID != 0;

                // Builds three strings at once: sSql holds the column list, sValues the insert
                // values, and sValues2 the "column=value" pairs for an update.
                for (int lTmp = 0; lTmp <= UBound(saProperties); ++lTmp)
                {
                    string sTmp = saProperties[lTmp];

                    if (moProperties.bPropExists(sTmp))
                    {
                        if (bIsNotNullOrEmpty(sSql))
                        {
                            sSql += ",";
                            sValues += ",";
                            sValues2 += ",";
                        }

                        sSql += sTmp;
                        sValues2 = sValues2 + sTmp + "=";

                        switch (laDataTypes[lTmp])
                        {
                            case wfEnumDataTypes.wfNumeric:
                                // Numeric columns are read as integers with a default of 0.
                                sVal = gsCStr(moProperties.get_lProp(sTmp, 0));
                                break;

                            case wfEnumDataTypes.wfDateTime:
                                // A missing date defaults to now. If the conversion still yields
                                // the SQL NULL literal, the property is set to now and converted
                                // again, so the stored property matches the written value.
                                sVal = gsDateTime2Sql(moProperties.get_dtProp(sTmp, DateTime.Now));
                                if (UCase(sVal) == "NULL")
                                {
                                    moProperties.set_Prop(sTmp, DateTime.Now);
                                    sVal = gsDateTime2Sql(moProperties.get_dtProp(sTmp, new DateTime(0)));
                                }
                                break;

                            case wfEnumDataTypes.wfText:
                                // The description is cut to 100 characters before it is quoted for
                                // SQL.
                                if (sTmp == "SessionDesc")
                                    sVal = gsStr2Sql(Left(moProperties.get_sProp(sTmp), 100));
                                else
                                    sVal = gsStr2Sql(moProperties.get_sProp(sTmp));
                                break;
                        }

                        sValues += sVal;
                        sValues2 += sVal;
                    }
                    else
                    {
                        // A missing DivisionNr falls back to the client's division. Only the
                        // insert strings receive it, so an update leaves the column as it was.
                        switch (sTmp)
                        {
                            case "DivisionNr":
                                if (bIsNotNullOrEmpty(sSql))
                                {
                                    sSql += ",";
                                    sValues += ",";
                                }
                                sSql += sTmp;
                                sValues += oClientInfo.oClientProperties.lDivisionNr.ToString();
                                break;
                        }
                    }
                }

                // A new ID is taken only for an insert and is appended as the last column.
                if (lSessionID == 0)
                {
                    lSessionID = glGetNextRecordID(oClientInfo, "tdStockSessions");
                    if (bIsNotNullOrEmpty(sSql))
                    {
                        sSql += ",";
                        sValues += ",";
                    }
                    sSql += "SessionID";
                    sValues += lSessionID.ToString();
                }

                // The update uses sValues2 and keys on the existing SessionID.
                if (bUpdate)
                    glDBUpdate(oClientInfo, "tdStockSessions", sValues2, "SessionID=" + lSessionID.ToString());
                else
                {
                    sSql = "INSERT tdStockSessions(" +
                    sSql + ")" +
                    " Values(" + sValues + ")";
                    glDBExecute(oClientInfo, sSql);
                }

                // Writes the ID back so bSave and later calls use the new or existing session.
                moProperties.set_Prop("SessionID", lSessionID);

                return true;
            }
            catch
            {
                return false;
            }
        }

        public bool bSave(ClientInfo oClientInfo)
        {
            try {
                // The header is written first so the positions are saved under a valid SessionID.
                if (!bCreateSessionDirect(oClientInfo)) return false;

                int lSessionID = moProperties.get_lProp("SessionID", 0);
                // Processmode is read from the properties and cast to the enum, with 0 as the
                // default.
                wfEnumStockProcessModes elProcessmode = (wfEnumStockProcessModes)moProperties.get_lProp("Processmode", 0);
                if (!moSessionPositions.bSave(oClientInfo, lSessionID, elProcessmode)) return false;

                gbRaiseAfterEvent(oClientInfo, msClassName, "SessionSave", gsCStr(lSessionID));
                return true;
            }
            catch {
                return false;
            }
        }

        public bool bRemovePosition(ClientInfo oClientInfo)
        {
            try {
                wfEnumStockProcessModes elProcessmode;
                int lSessionID = moProperties.get_lProp("SessionID", 0);
                // Batch and negative flags are passed on to the positions before removal;
                // SetNegative counts only when it equals -1.
                bool bBatch = moProperties.get_bProp("BatchProcess", false);
                elProcessmode = 0;
                if (bBatch)
                {
                    if (!moSessionPositions.bSetBatchProcess(true)) return false;
                }
                if (moProperties.get_lProp("SetNegative", 0) == -1)
                {
                    if (!moSessionPositions.bSetNegative(true)) return false;
                }

                if (!moSessionPositions.bRemovePosition(oClientInfo)) return false;
                bool bAllPos = false;
                // Only in batch mode: if no positions remain for the session, its header row is
                // deleted, and AllPos reports this.
                if (bBatch)
                    if (glGetDBCount(oClientInfo, "tdStockSessionPos", "SessionID=" + lSessionID.ToString()) == 0)
                    {
                        bAllPos = true;
                        glDBDelete(oClientInfo, "tdStockSessions", "SessionID=" + lSessionID.ToString());
                    }

                // The event payload carries the session ID and whether the header row was deleted.
                DynamicObject oReturnPara = new DynamicObject();
                oReturnPara.set_Prop("SessionID", lSessionID);
                oReturnPara.set_Prop("AllPos", bAllPos);
                gbRaiseAfterEventObject(oClientInfo, "StockMain_StockSession", "RemoveAllPositions", "", oReturnPara);
                return true;
            }
            catch {
                return false;
            }
        }

        public bool bProcess(ClientInfo oClientInfo)
        {
            try {
                wfEnumStockProcessModes elProcessmode;
                int lSessionID = moProperties.get_lProp("SessionID", 0);
                bool bBatch = moProperties.get_bProp("BatchProcess", false);
                // Unlike bSave, the process mode is fixed at 0 here instead of being read from the
                // Processmode property.
                elProcessmode = 0;
                if (bBatch)
                {
                    if (!moSessionPositions.bSetBatchProcess(true)) return false;
                }
                if (moProperties.get_lProp("SetNegative", 0) == -1)
                {
                    if (!moSessionPositions.bSetNegative(true)) return false;
                }

                // Saves only the positions; the header row is not written here.
                if (!moSessionPositions.bSave(oClientInfo, lSessionID, elProcessmode)) return false;
                gbRaiseAfterEvent(oClientInfo, msClassName, "SessionProcess", gsCStr(lSessionID));
                return true;
            }
            catch {
                return false;
            }
        }

        public bool bRemoveSessionDirect(ClientInfo oClientInfo, int lSessionID)
        {
            // These calls are outside any try, so exceptions raised inside bInitSessionProperties
            // are caught by bLoad, not here.
            if (!bInit(oClientInfo)) return false;
            // Positions are loaded sorted by PosID descending before removal.
            if (!bLoad(oClientInfo, lSessionID, -1, "PosID desc")) return false;

            // Forces batch mode and the negative flag, so bRemovePosition deletes the header row
            // once the session has no positions left.
            moProperties.set_Prop("BatchProcess", true);
            moProperties.set_Prop("SetNegative", -1);
            moProperties.set_Prop("SessionID", lSessionID);
            if (!bRemovePosition(oClientInfo)) return false;
            return true;
        }

        public bool bInitSessionProperties(ClientInfo oClientInfo, int lSessionID)
        {
            // Only the current record's fields are copied, each one becoming a property named
            // after its column. There is no try here, so database errors reach the caller.
            Recordset rs = grsGetDBRecordset(oClientInfo, "*", "tdStockSessions", "SessionID=" + lSessionID.ToString());
            if (rs.EOF) return true;
            foreach (Field oField in rs.Fields)
                moProperties.set_Prop(oField.Name, oField.Value);

            rs = null;
            return true;
        }

        private void Class_Terminate_Renamed()
        {
            // Dropping the references makes the lazy getters create fresh objects on their next
            // access.
            moSessionPositionsInt = null;
            moPropertiesInt = null;
        }
    }
}
