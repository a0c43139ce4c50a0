/*
 * Product budget source reading sales budgets by sales period.
 */
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class BudgetSalesProducts : BudgetProducts
    {
        public override string Tables { get { return "tdBudgetSalesProducts"; } }

        public override string Field { get { return "SalesPeriod"; } }
    }
}
