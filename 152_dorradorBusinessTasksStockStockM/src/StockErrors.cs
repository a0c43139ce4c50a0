namespace dorrador.BusinessTasks.Stock.StockMovement
{
    /// <summary>Error numbers the stock engine adds to oClientInfo.oErrors.</summary>
    public enum StockErrors
    {
        StockSyntaxError = 1
    }

    /// <summary>Constants the stock engine compares quantities with.</summary>
    public static class ClientConstants
    {
        public const decimal glZERODECIMAL = 0m;
    }
}
