/*
 * Exception for TSS failures. It keeps the message and whether the error was AUTHENTICATION or
 * TIMEOUT, both read-only and set once by the constructor.
 */
using System;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class POSTSSException : Exception
    {
        public enum eErrorType
        {
            AUTHENTICATION = 0,
            TIMEOUT
        }

        public POSTSSException.eErrorType oErrorType
        {
            get; }

        public string sMessage
        {
            get; }

        public POSTSSException(string sMessage, POSTSSException.eErrorType oErrorType) : base(sMessage)
        {
            this.sMessage = sMessage;
            this.oErrorType = oErrorType;
        }
    }
}
