/*
 * Reads and writes production proposals, their quantity state rows, and basic production orders
 * outside PPS. The open quantity queries sum per product and variant and return 0 when no row
 * comes back. The create methods take a new ID from RecordID, insert the row, and return that ID,
 * or 0 when the insert changes nothing. grsGetProposal supplies the row that
 * ProductionProposal.gbLoad copies into its member values; for proposal 0 it returns a row of
 * defaults instead of reading the table.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Manufacturing.ProductionProposals
{
    /// <summary>
    /// Produktionsvorschläge (tdProductionProposals), die Dispo ohne PPS-Aufträge
    /// </summary>
    public class Functions
    {
        /// <summary>
        /// Sums Quantity over every proposal for the product variant, returning 0 when the
        /// recordset is at EOF.
        /// </summary>
        public static decimal gcGetOpenProductionProposalQuantity(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SUM(Quantity) AS Quantity", "tdProductionProposals", "ProductID=@ProductID AND VariantID=@VariantID",
                PQParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs.EOF ? 0 : rs.get_Item("Quantity").cValue;
        }

        /// <summary>
        /// Neuer Produktionsvorschlag; gibt die ProposalID zurück.
        /// </summary>
        public static int glCreateNewProposal(ClientInfo oClientInfo, int lProductID, int lVariantID, decimal cQuantity, string sProposalText)
        {
            // The ID is taken before the insert. If the insert fails, 0 is returned and this ID
            // goes unused.
            int lProposalID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionProposals");
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProposalID", lProposalID);
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            PQParams.AddParam("Quantity", cQuantity);
            PQParams.AddParam("ProposalText", sProposalText);
            PQParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
            // CreationDate is the server's local time at the moment of the call.
            PQParams.AddParamDateTime("CreationDate", System.DateTime.Now);
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProductionProposals(ProposalID,ProductID,VariantID,Quantity,ProposalText,UserName,CreationDate)" +
                " VALUES(@ProposalID,@ProductID,@VariantID,@Quantity,@ProposalText,@UserName,@CreationDate)", PQParams) == 0) return 0;
            return lProposalID;
        }

        /// <summary>
        /// Der Vorschlag mit den Einstellungen der Komponentenposition (tdProductionProposalPositions);
        /// ohne Vorschlag (ID 0) eine Zeile mit den Vorgaben: Unterauftraege anlegen, kein Zusatzausschuss, Arbeitsgangkosten rechnen, kein Kalkulationsschema.
        /// </summary>
        public static Recordset grsGetProposal(ClientInfo oClientInfo, int lProposalID, int lComponentPosID, int lProposalPosID = 0)
        {
            QueryParams PQParams = new QueryParams();
            // Proposal 0 reads no table. It returns one constant row whose CreateProductionOrder
            // and CalcWorkProcessCosts are -1 and whose other fields are 0.
            if (lProposalID == 0)
                return DataMethods.grsGetDBRecordsetDirectPQ(oClientInfo, "SELECT 0 AS ProposalID, 0 AS CalcScrapQuantity, 0 AS AddScrapQuantity, -1 AS CreateProductionOrder, -1 AS CalcWorkProcessCosts, 0 AS CalculationSchemeID", PQParams);
            PQParams.AddParam("ProposalID", lProposalID);
            PQParams.AddParam("ComponentPosID", lComponentPosID);
            PQParams.AddParam("ProposalPosID", lProposalPosID);
            // The LEFT JOIN keeps the proposal even when no position settings match, and COALESCE
            // then yields -1 for CreateProductionOrder. A position matches by ComponentPosID or
            // ProposalPosID, so several matching positions give several rows.
            return DataMethods.grsGetDBRecordsetPQ(oClientInfo, "p.*, COALESCE(pp.CreateProductionOrder, -1) AS CreateProductionOrder",
                "tdProductionProposals p LEFT JOIN tdProductionProposalPositions pp ON pp.ProposalID=p.ProposalID AND (pp.ComponentPosID=@ComponentPosID OR pp.ProposalPosID=@ProposalPosID)",
                "p.ProposalID=@ProposalID", PQParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
    }

    /// <summary>
    /// Ein Produktionsvorschlag (tdProductionProposals) und die Mengen, die seine Auftraege in Zustaende gebracht haben
    /// (tdProductionProposalStates, ReferenceID = Produktionsauftrag).
    /// </summary>
    public class ProductionProposal
    {
        /// <summary>
        /// Holds the proposal's column values once gbLoad has filled it.
        /// </summary>
        public DynamicObject oMember = new DynamicObject();

        public bool gbLoad(ClientInfo oClientInfo, int lProposalID)
        {
            // Position IDs are 0 here, so only position rows with a 0 ID can join. gbLoad(0)
            // succeeds and loads the default row.
            Recordset rs = Functions.grsGetProposal(oClientInfo, lProposalID, 0);
            if (rs.EOF) return false;
            return DynamicObjectTools.gbInit(oMember, rs);
        }

        public bool gbSetQuantityState(ClientInfo oClientInfo, int lProposalID, int lStateID, decimal cQuantity, ref string sResult, int lReferenceID, int lReferencePosID)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProposalID", lProposalID);
            PQParams.AddParam("StateID", lStateID);
            PQParams.AddParam("Quantity", cQuantity);
            PQParams.AddParam("ReferenceID", lReferenceID);
            PQParams.AddParam("ReferencePosID", lReferencePosID);
            // Every call inserts a new row rather than updating one, so repeated calls add further
            // rows for the same proposal and state.
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProductionProposalStates(ProposalID,StateID,Quantity,ReferenceID,ReferencePosID)" +
                " VALUES(@ProposalID,@StateID,@Quantity,@ReferenceID,@ReferencePosID)", PQParams) == 0)
            {
                sResult = "Error";
                return false;
            }
            sResult = "OK";
            return true;
        }
    }

    /// <summary>
    /// Einfache Produktionsaufträge (tdBasicProductionOrders) der hauseigenen Fertigung ohne PPS
    /// </summary>
    public class BasicProductionMethods
    {
        /// <summary>
        /// Noch nicht gefertigte Basismenge der offenen Aufträge des Artikels.
        /// </summary>
        public static decimal gcGetBaseQuantityOpen(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr)
        {
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            // Only orders that are not completed count. A lDivisionNr of 0 leaves the division
            // unfiltered.
            string sClause = "ProductID=@ProductID AND VariantID=@VariantID AND IsCompleted=0";
            if (lDivisionNr != 0)
            {
                PQParams.AddParam("DivisionNr", lDivisionNr);
                sClause += " AND DivisionNr=@DivisionNr";
            }
            // Each order contributes its unproduced rest. For example, orders of 10 with 4
            // produced and 5 with 0 produced give 6 + 5 = 11.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SUM(BaseQuantity-ResultBaseQuantity) AS Quantity", "tdBasicProductionOrders", sClause,
                PQParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs.EOF ? 0 : rs.get_Item("Quantity").cValue;
        }

        /// <summary>
        /// Neuer Produktionsauftrag in Basiseinheit des Artikels; gibt die OrderID zurück.
        /// </summary>
        public static int glCreateBasicProductionOrder(ClientInfo oClientInfo, int lProductID, int lVariantID, decimal cBaseQuantity, string sMemoText, System.DateTime dtDeliveryDate)
        {
            int lOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdBasicProductionOrders");
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("OrderID", lOrderID);
            // The order number is the new ID written as text.
            PQParams.AddParam("BPOrderNumber", lOrderID.ToString());
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            PQParams.AddParam("BaseQuantity", cBaseQuantity);
            // The unit is the product's BaseUnit, looked up by ProductID.
            PQParams.AddParam("Unit", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString()));
            PQParams.AddParam("MemoText", sMemoText);
            PQParams.AddParam("DeliveryDate", dtDeliveryDate);
            // The division comes from the client properties, not from a parameter, so
            // gcGetBaseQuantityOpen finds the order under that division.
            PQParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            // ResultBaseQuantity and IsCompleted start at 0, so the whole base quantity counts as
            // open until production is recorded.
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBasicProductionOrders(OrderID,BPOrderNumber,ProductID,VariantID,BaseQuantity,ResultBaseQuantity,Unit,MemoText,DeliveryDate,DivisionNr,IsCompleted)" +
                " VALUES(@OrderID,@BPOrderNumber,@ProductID,@VariantID,@BaseQuantity,0,@Unit,@MemoText,@DeliveryDate,@DivisionNr,0)", PQParams) == 0) return 0;
            return lOrderID;
        }
    }
}
