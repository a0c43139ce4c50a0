/*
 * Supplies the SQL join and value expression that the inherited OpenBlanketOrders logic uses for
 * sales blanket orders. Tables links each blanket order product to its initial sales order
 * position and to the order itself. Field turns that position's internal turnover into a unit
 * price and multiplies it by the quantity not yet consumed by released positions.
 */
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SalesOpenBlanketOrders : OpenBlanketOrders
    {
        public override string Tables
        {
            get
            {
                StringBuilder sb = new StringBuilder("tdBlanketOrders bo");
                // Each blanket order yields one row per product, and each product row is tied to
                // the position it was first ordered on.
                sb.Append(" INNER JOIN tdBlanketOrderProducts bop ON bop.BlanketOrderID=bo.BlanketOrderID");
                sb.Append(" INNER JOIN tdSalesOrderPos sop ON bop.InitialSalesOrderPosID=sop.OrderPosID");
                sb.Append(" INNER JOIN tdSalesOrders so ON bo.SalesOrderID=so.OrderID");
                return sb.ToString();
            }
        }

        public override string Field
        {
            get
            {
                StringBuilder sbField = new StringBuilder("sop.InternalTurnover");
                // Guards against division by zero: a null or zero BaseQuantity divides by 1
                // instead.
                sbField.Append("/(case when sop.BaseQuantity is null or sop.BaseQuantity=0 then 1 else sop.BaseQuantity end)");
                // Example: InternalTurnover 500 and BaseQuantity 10 give a unit price of 50. With
                // released State1 totalling 4, the value is 50*(10-4)=300.
                sbField.Append("*(sop.BaseQuantity -");
                // ISNULL turns the empty sum of an unreleased product into 0, so the full base
                // quantity counts as open.
                sbField.Append("(SELECT ISNULL(SUM(State1),0) FROM tdSalesOrderMainPos mp");
                sbField.Append(" WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp");
                sbField.Append(" WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)))");
                return sbField.ToString();
            }
        }
    }
}
