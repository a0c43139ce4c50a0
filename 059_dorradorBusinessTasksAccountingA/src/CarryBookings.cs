/*
 * Holds a retired entry point that only records an error pointing callers to the server process
 * and returns 0 without creating bookings.
 */
using System.Runtime.CompilerServices;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Accounting.Main;

namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
    public class CarryBookings
    {
        public static int glCreateCarryBookings(ClientInfo oClientInfo, int lFiscalYear, int lJournalID)
        {
			oClientInfo.oErrors.bAdd("Function removed, use Serverprocess instead");
            return 0;
        }
    }
}
