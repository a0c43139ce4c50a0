/*
 * Deletes a PPS order tree, writes quantity states for an order and its positions, and builds
 * order positions from a component's parts list. Deletion works depth-first: sub-orders are found
 * through the order's positions and removed first, then position states, positions, order states
 * and finally the order row. State setting creates a missing state row with only its key and then
 * updates one State column, optionally repeating this for each position with a per-unit quantity
 * scaled by the order quantity. Position creation walks the parts list tree recursively, sharing
 * one ref counter so position numbers run on across all levels.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.PPS.PPSOrders
{
    public partial class PPSOrderFunctions
    {
        /// <summary>
        /// Löscht einen PPS-Auftrag mit Positionen und Mengenständen, mit bWithSubOrders zuerst seine Unteraufträge.
        /// </summary>
        public static bool gbDeletePPSOrder(ClientInfo oClientInfo, int lPPSOrderID, bool bWithSubOrders)
        {
            // One parameter set serves every query and delete below, so all of them target the
            // same order.
            QueryParams oParams = new QueryParams("PPSOrderID", lPPSOrderID);
            if (bWithSubOrders)
            {
                // Sub-orders are reached through positions with PPSSubOrderID above 0, and each is
                // deleted with its own sub-orders. A failure returns false before any row of this
                // order is touched.
                FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PPSSubOrderID", "tdPPSOrderPositions", "PPSOrderID=@PPSOrderID AND PPSSubOrderID>0", oParams);
                for (; !frs.EOF; frs.MoveNext())
                    if (!gbDeletePPSOrder(oClientInfo, frs[0].lValue, true)) return false;
            }
            // Position states must go before the positions, because they are selected through
            // tdPPSOrderPositions. Once the positions are deleted, this subquery would no longer
            // find them.
            DataMethods2.glDBDeletePQ(oClientInfo, "tdPPSOrderPosStates", "PPSOrderPosID IN (SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@PPSOrderID)", oParams);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdPPSOrderPositions", "PPSOrderID=@PPSOrderID", oParams);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdPPSOrderStates", "PPSOrderID=@PPSOrderID", oParams);
            // Only this last delete sets the result: true when at least one order row was removed.
            // The counts of the earlier deletes are not checked.
            return DataMethods2.glDBDeletePQ(oClientInfo, "tdPPSOrders", "PPSOrderID=@PPSOrderID", oParams) > 0;
        }
    }

    /// <summary>
    /// Mengenstände eines PPS-Auftrags (tdPPSOrderStates.State1..State4) und seiner Positionen (tdPPSOrderPosStates).
    /// </summary>
    public class PPSOrderStateFunctions
    {
        /// <summary>
        /// Setzt den Auftrag auf Status lState zurück: die Mengen dieses und der folgenden Status werden 0.
        /// </summary>
        public static bool gbReSetOrderState(ClientInfo oClientInfo, int lPPSOrderID, int lState)
        {
            string sSet = "";
            // The columns from lState through 4 are set to zero. For example, lState 2 gives
            // "State2=0,State3=0,State4=0", and lState 1 clears all four.
            for (int i = lState; i <= 4; i++) sSet += (sSet == "" ? "" : ",") + "State" + i + "=0";
            // The update count is ignored, so the method returns true even when no state row
            // exists.
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdPPSOrderStates", sSet, "PPSOrderID=@PPSOrderID", new QueryParams("PPSOrderID", lPPSOrderID));
            return true;
        }

        /// <summary>
        /// Setzt die Menge des Status lState am Auftrag, mit bWithPositions auch an jeder Position (Komponentenmenge je Einheit mal cQuantity).
        /// </summary>
        public static bool gbSetOrderState(ClientInfo oClientInfo, int lPPSOrderID, int lState, decimal cQuantity, bool bWithPositions)
        {
            // lState picks the column directly, so it must name one of State1..State4.
            string sState = "State" + lState;
            QueryParams oParams = new QueryParams("PPSOrderID", lPPSOrderID);
            oParams.AddParam("Quantity", cQuantity);
            // The state row is created on demand with only its key, so the following update always
            // has a row to change.
            if (!DataMethods.gbDBExistsPQ(oClientInfo, "PPSOrderID", "tdPPSOrderStates", "PPSOrderID=@PPSOrderID", oParams))
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrderStates (PPSOrderID) VALUES (@PPSOrderID)", oParams);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdPPSOrderStates", sState + "=@Quantity", "PPSOrderID=@PPSOrderID", oParams);
            if (!bWithPositions) return true;

            // Each position gets ComponentQuantity times cQuantity. For example, 2.5 per unit with
            // cQuantity 4 writes 10.
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PPSOrderPosID,ComponentQuantity", "tdPPSOrderPositions", "PPSOrderID=@PPSOrderID", oParams);
            for (; !frs.EOF; frs.MoveNext())
            {
                QueryParams oPosParams = new QueryParams("PPSOrderPosID", frs[0].lValue);
                oPosParams.AddParam("Quantity", frs[1].cValue * cQuantity);
                // Each position's state row is created on demand in the same way as the order's
                // row.
                if (!DataMethods.gbDBExistsPQ(oClientInfo, "PPSOrderPosID", "tdPPSOrderPosStates", "PPSOrderPosID=@PPSOrderPosID", oPosParams))
                    DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrderPosStates (PPSOrderPosID) VALUES (@PPSOrderPosID)", oPosParams);
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdPPSOrderPosStates", sState + "=@Quantity", "PPSOrderPosID=@PPSOrderPosID", oPosParams);
            }
            return true;
        }
    }

    /// <summary>
    /// Positionen eines PPS-Auftrags.
    /// </summary>
    public class PPSOrderPosFunctions
    {
        /// <summary>
        /// Legt die Positionen der Stückliste lComponentID (tdComponentPos, als Baum über ParentID) als Auftragspositionen
        /// an, nummeriert ab lOrderPosIndex, und hängt sie an oPositions. Die Komponentenmenge ist die Menge je Einheit
        /// (BaseQuantity der Stücklistenposition).
        /// </summary>
        public static bool gbCreatePPSOrderPositionsFromComponent(ClientInfo oClientInfo, int lPPSOrderID, int lComponentID, decimal cQuantity, int lLevel,
            PPSOrderPositions oPositions, DynamicObject oPPSOrderMember, ref int lOrderPosIndex, bool bCreateSubOrders, PPSOrder oMainPPSOrder)
        {
            // Creation starts at the top level of the parts list, with component parent 0 and no
            // parent position.
            return mbCreatePositions(oClientInfo, lPPSOrderID, lComponentID, 0, 0, oPositions, ref lOrderPosIndex);
        }

        private static bool mbCreatePositions(ClientInfo oClientInfo, int lPPSOrderID, int lComponentID, int lComponentParentID, int lParentPosID,
            PPSOrderPositions oPositions, ref int lOrderPosIndex)
        {
            QueryParams oParams = new QueryParams("ComponentID", lComponentID);
            oParams.AddParam("ParentID", lComponentParentID);
            // ISNULL treats parts with a NULL ParentID as top level when the parent is 0. Sorting
            // by PosIndex and then ComponentPosID keeps the numbering order stable.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdComponentPos", "ComponentID=@ComponentID AND ISNULL(ParentID,0)=@ParentID", oParams, "", "PosIndex,ComponentPosID");
            for (; !rs.EOF; rs.MoveNext())
            {
                PPSOrderPos oPos = new PPSOrderPos();
                QueryParams oPosParams = new QueryParams();
                oPosParams.AddParamInt("PPSOrderPosID", RecordID.glGetNextRecordID(oClientInfo, "tdPPSOrderPositions"));
                oPosParams.AddParamInt("PPSOrderID", lPPSOrderID);
                oPosParams.AddParamInt("ParentPosID", lParentPosID);
                // The counter is incremented before use and shared through recursion, so numbering
                // runs depth-first. Starting from 0, part A gets 1, its child A1 gets 2, and the
                // next top-level part B gets 3.
                oPosParams.AddParamInt("PosIndex", ++lOrderPosIndex);
                oPosParams.AddParamInt("ComponentPosID", rs["ComponentPosID"].lValue);
                oPosParams.AddParamInt("ComponentPosTypeID", rs["ComponentPosTypeID"].lValue);
                oPosParams.AddParamInt("ReferenceKeyID", rs["ReferenceKeyID"].lValue);
                oPosParams.AddParamInt("ReferenceKeyVariantID", rs["ReferenceKeyVariantID"].lValue);
                oPosParams.AddParamString("DescriptionText", rs["DescriptionText"].sValue);
                // The part's BaseQuantity is stored as a per-unit quantity, which gbSetOrderState
                // later multiplies by the order quantity.
                oPosParams.AddParamCurr("ComponentQuantity", rs["BaseQuantity"].cValue);
                // A failed insert returns false. Positions inserted before it stay in the table.
                if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrderPositions (PPSOrderPosID,PPSOrderID,ParentPosID,PosIndex,ComponentPosID,ComponentPosTypeID," +
                    "ReferenceKeyID,ReferenceKeyVariantID,DescriptionText,ComponentQuantity) VALUES (@PPSOrderPosID,@PPSOrderID,@ParentPosID,@PosIndex,@ComponentPosID," +
                    "@ComponentPosTypeID,@ReferenceKeyID,@ReferenceKeyVariantID,@DescriptionText,@ComponentQuantity)", oPosParams) <= 0) return false;
                // The inserted row is read back by its new key to fill the position's member
                // values.
                DynamicObjectTools.gbInit(oPos.oMember, DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdPPSOrderPositions", "PPSOrderPosID=@PPSOrderPosID", oPosParams));
                oPositions.bAdd(oPos);
                // The children of this part are created under oPos.oPositions, using the part's
                // ComponentPosID as the component parent and oPos.lPPSOrderPosID as the parent
                // position.
                if (!mbCreatePositions(oClientInfo, lPPSOrderID, lComponentID, rs["ComponentPosID"].lValue, oPos.lPPSOrderPosID, oPos.oPositions, ref lOrderPosIndex)) return false;
            }
            return true;
        }
    }
}
