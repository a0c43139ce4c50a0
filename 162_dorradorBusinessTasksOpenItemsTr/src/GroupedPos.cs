/*
 * Pairs an account and cost assignment with decimal net and tax totals.
 */
namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc
{
    public class GroupedPos
    {
        public string sAccount;
        public decimal cNetSum;
        public decimal cTaxSum;
        public string sCostCenter;
        public string sCostObject;
    }
}
