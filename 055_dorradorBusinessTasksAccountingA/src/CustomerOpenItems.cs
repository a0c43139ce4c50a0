/*
 * Runs the OpenItems liquidity method against the tdOpenItemsDebtMain table.
 */
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class CustomerOpenItems : OpenItems
    {
        public override string Table
        {
            get { return "tdOpenItemsDebtMain"; }
        }
    }
}
