using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Manufacturing.ProductionProposals
{
    /// <summary>
    /// Produktionsvorschläge (tdProductionProposals), die Dispo ohne PPS-Aufträge
    /// </summary>
    public class Functions
    {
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
            int lProposalID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionProposals");
            QueryParams PQParams = new QueryParams();
            PQParams.AddParam("ProposalID", lProposalID);
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            PQParams.AddParam("Quantity", cQuantity);
            PQParams.AddParam("ProposalText", sProposalText);
            PQParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser);
            PQParams.AddParamDateTime("CreationDate", System.DateTime.Now);
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProductionProposals(ProposalID,ProductID,VariantID,Quantity,ProposalText,UserName,CreationDate)" +
                " VALUES(@ProposalID,@ProductID,@VariantID,@Quantity,@ProposalText,@UserName,@CreationDate)", PQParams) == 0) return 0;
            return lProposalID;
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
            string sClause = "ProductID=@ProductID AND VariantID=@VariantID AND IsCompleted=0";
            if (lDivisionNr != 0)
            {
                PQParams.AddParam("DivisionNr", lDivisionNr);
                sClause += " AND DivisionNr=@DivisionNr";
            }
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
            PQParams.AddParam("BPOrderNumber", lOrderID.ToString());
            PQParams.AddParam("ProductID", lProductID);
            PQParams.AddParam("VariantID", lVariantID);
            PQParams.AddParam("BaseQuantity", cBaseQuantity);
            PQParams.AddParam("Unit", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString()));
            PQParams.AddParam("MemoText", sMemoText);
            PQParams.AddParam("DeliveryDate", dtDeliveryDate);
            PQParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBasicProductionOrders(OrderID,BPOrderNumber,ProductID,VariantID,BaseQuantity,ResultBaseQuantity,Unit,MemoText,DeliveryDate,DivisionNr,IsCompleted)" +
                " VALUES(@OrderID,@BPOrderNumber,@ProductID,@VariantID,@BaseQuantity,0,@Unit,@MemoText,@DeliveryDate,@DivisionNr,0)", PQParams) == 0) return 0;
            return lOrderID;
        }
    }
}
