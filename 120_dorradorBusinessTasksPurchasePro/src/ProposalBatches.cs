/*
 * Holds data carriers for purchase proposals: a quantity with product and base unit used during
 * unit conversion, and settings for creating orders such as date, order type and aggregation.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
    /// <summary>
    /// glGetCheapestSupplier passes one instance to ProposalBatches.gbConvertQuantity and reads the
    /// converted amount back from cQuantity.
    /// </summary>
    public class BatchPos
    {
        public decimal cQuantity;
        public string sBaseUnit;
        public int lProductID;

        public string lProposalID;
        public int lVariantID;

        public BatchPos()
        {
        }
    }

    public class CreateOrderParams
    {
        public System.DateTime dtOrderDate;
        public bool bShowMinQuantity;
        public bool bShowProcurementTime;
        public PublicEnums.wfEnumPurchaseProposalAggregates lAggregate;
        public PublicEnums.wfEnumPurchaseProposalWeekdays lAggregateWeekday;
        public int lOrderType;
        public bool bCombineVariants;
    }
}
