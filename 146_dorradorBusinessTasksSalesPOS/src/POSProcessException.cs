/*
 * Exception type for POS process failures, optionally carrying a message passed to the base
 * Exception.
 */
using System;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class POSProcessException : Exception
    {
        public POSProcessException() { }
        public POSProcessException(String sMessage) : base(sMessage) { }
        public POSProcessException(String sMessage, String sErrorCode) : base(sMessage) {  }
    }

}
