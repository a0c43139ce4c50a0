/*
 * Response carrying one StockSessionPos, which is null until assigned.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseStockSessionPos : SoapAPIResponse
    {
        public StockSessionPos StockSessionPos;

    }
}
