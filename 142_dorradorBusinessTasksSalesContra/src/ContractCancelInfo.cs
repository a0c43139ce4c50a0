namespace dorrador.BusinessTasks.Sales.Contracts
{
    /// <summary>
    /// Cancellation rules of contracts (tdSalesOrderContractCancel.CancelType).
    /// </summary>
    public class ContractCancelInfo
    {
        public enum wfEnumCancelTypes
        {
            FixedDate = 0,
            EndDate = 1,
            FixedPeriod = 2
        }
    }
}
