/*
 * Product budget source reading purchase budgets by purchase period.
 */
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class BudgetPurchaseProducts : BudgetProducts
    {
        public override string Tables { get { return "tdBudgetPurchaseProducts"; } }

        public override string Field { get { return "PurchasePeriod"; } }
    }
}
