/*
 * Cost booking sessions and their positions are kept as DynamicObjects whose properties stand for
 * the columns of tdCostBookingSessions and tdCostBookingSessionPos. A session gets its
 * description, cost type, user and division in the constructor, and bInsert then writes it and
 * reads its SessionID back. A position starts either with bInit (state New) or with bLoad from the
 * database, and is then written with bSave. bUndoProcess takes a processed position back by
 * deleting its rows in tdBookingJournalCostAcc and setting its state to New again.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    /// <summary>
    /// A cost booking session (tdCostBookingSessions): the header of imported cost positions.
    /// </summary>
    public class CostBookingSession
    {
        public DynamicObject oMember = new DynamicObject();

        /// <summary>
        /// The user and division come from the client's current properties, so the session belongs
        /// to whoever creates it.
        /// </summary>
        public CostBookingSession(ClientInfo oClientInfo, string sSessionDesc, int lCostType)
        {
            oMember.set_Prop("SessionDesc", sSessionDesc);
            oMember.set_Prop("CostType", lCostType);
            oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
        }

        public bool bInsert(ClientInfo oClientInfo)
        {
            // SessionID is named as the key column to gbInsertTable; the oMember has no SessionID
            // yet at this point.
            if (!DynamicObjectTools.gbInsertTable(oClientInfo, oMember, "tdCostBookingSessions", "SessionID"))
                return false;
            // The new ID is not returned by the insert. It is looked up as MAX(SessionID) among
            // rows with the same SessionDesc, which gives the newest session of that description.
            oMember.set_Prop("SessionID", DataMethods.glGetDBValue(oClientInfo, "MAX(SessionID)", "tdCostBookingSessions",
                "SessionDesc=" + DataTools.gsStr2Sql(oMember.get_sProp("SessionDesc", ""))));
            return true;
        }
    }

    /// <summary>
    /// A position of a cost booking session (tdCostBookingSessionPos). Once processed, its cost
    /// postings stand in tdBookingJournalCostAcc under CostSessionPosID.
    /// </summary>
    public class CostBookingSessionPos
    {
        /// <summary>
        /// Stays null until bInit or bLoad runs, so one of them must be called before bSave or
        /// bUndoProcess.
        /// </summary>
        public DynamicObject oMember;

        public bool bInit()
        {
            oMember = new DynamicObject();
            oMember.set_Prop("PosState", (int)wfPosState.New);
            return true;
        }

        public bool bLoad(ClientInfo oClientInfo, int lPosID, bool bShowError)
        {
            // Reads every column of the one row with this PosID.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCostBookingSessionPos", "PosID=" + lPosID);
            // With no row, oMember keeps its earlier value, and the method returns false with an
            // error only when bShowError is set.
            if (rs.EOF)
            {
                if (bShowError)
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Buchungsposition existiert nicht.") + " (" + lPosID + ")");
                return false;
            }
            oMember = new DynamicObject();
            return DynamicObjectTools.gbInit(oMember, rs);
        }

        public bool bSave(ClientInfo oClientInfo, bool bNew, bool bShowError)
        {
            if (bNew)
            {
                if (!DynamicObjectTools.gbInsertTable(oClientInfo, oMember, "tdCostBookingSessionPos", "PosID"))
                    return false;
                // The new PosID is taken as MAX(PosID) within the position's SessionID, so
                // SessionID must already be set in oMember before a new position is saved.
                oMember.set_Prop("PosID", DataMethods.glGetDBValue(oClientInfo, "MAX(PosID)", "tdCostBookingSessionPos",
                    "SessionID=" + oMember.get_lProp("SessionID", 0)));
                return true;
            }
            // An update addresses the row by the PosID held in oMember, and 0 when it is missing.
            return DynamicObjectTools.gbUpdateTable(oClientInfo, oMember, "tdCostBookingSessionPos", "PosID=" + oMember.get_lProp("PosID", 0), "PosID");
        }

        /// <summary>
        /// Takes back a processed position: removes its cost postings and sets it to New again.
        /// </summary>
        public bool bUndoProcess(ClientInfo oClientInfo)
        {
            int lPosID = oMember.get_lProp("PosID", 0);
            // Only a position in state Processed can be undone; any other state returns false
            // without touching the database.
            if (oMember.get_lProp("PosState", 0) != (int)wfPosState.Processed)
                return false;
            // Postings are deleted first, then the row's state is reset, and last the in-memory
            // state, so oMember matches the row afterwards.
            DataMethods2.glDBDelete(oClientInfo, "tdBookingJournalCostAcc", "CostSessionPosID=" + lPosID);
            DataMethods2.glDBUpdate(oClientInfo, "tdCostBookingSessionPos", "PosState=" + (int)wfPosState.New, "PosID=" + lPosID);
            oMember.set_Prop("PosState", (int)wfPosState.New);
            return true;
        }
    }
}
