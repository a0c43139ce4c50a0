using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.Valuation.wfIStockValuation
{
    /// <summary>
    /// A stock-withdrawal procedure, created by the stock engine by name from
    /// tdStockWithDrawalTypes.StockWithDrawalFunction: the stock balances to book a withdrawal
    /// from, as a comma list of StockMainIDs.
    /// </summary>
    public interface IStockValuation
    {
        string gsGetBalanceIDs(ClientInfo oClientInfo, DynamicObject oProps);
    }
}
