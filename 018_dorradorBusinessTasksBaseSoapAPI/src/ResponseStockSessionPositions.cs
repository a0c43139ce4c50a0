/*
 * Response with per-position stock session results and ErrPositionCount, which starts at zero.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseStockSessionPositions : SoapAPIResponse
    {
        public List<StockSessionPosResult> StockSessionPosResults;
        public int ErrPositionCount = 0;
    }
}
