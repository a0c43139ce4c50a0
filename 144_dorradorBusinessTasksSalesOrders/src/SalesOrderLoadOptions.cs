/*
 * Plain options holder with nine boolean switches and one position ID, all public fields that
 * start at false and 0, and no logic.
 */
namespace dorrador.BusinessTasks.Sales.Orders
{
    public class SalesOrderLoadOptions
    {
        public bool bNoAdditionalAddresses;
        public bool bNoAttributes;
        public bool bNoPosAttributes;
        public bool bNoCommissions;
        public bool bNoCombinations;
        public bool bNoVariants;
        public bool bNoTaxes;
        public bool bNoPayments;
        public bool bOnlyOnePos;
        public int lOrderPosID;
    }
}
