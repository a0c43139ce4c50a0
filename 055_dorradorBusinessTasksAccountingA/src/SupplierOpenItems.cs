/*
 * Points the inherited OpenItems logic at the creditor open-items table tdOpenItemsCredMain.
 */
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SupplierOpenItems : OpenItems
    {
        public override string Table
        {
            get
            {
                return "tdOpenItemsCredMain";
            }
        }
    }
}
