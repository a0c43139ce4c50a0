/*
 * Selection states for commission lists and payment batches; PaymentBatch builds filters for
 * Payable and Paid.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.OrderComm
{
    public class PublicEnums
    {
        //Selectierung fuer Provisionsliste und Provisionsbuchung
        public enum wfEnumSalesOrderCommSelectState
        {
            wfSOCSelectStateAll = 1,
            wfSOCSelectStatePayable = 2,
            wfSOCSelectStatePaid = 3
        }

    }
}
