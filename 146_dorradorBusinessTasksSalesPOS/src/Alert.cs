/*
 * Holds an alert's type, message and optional route for the UI, reports danger alerts as errors,
 * and serializes itself to JSON through JSONTools.
 */
using System;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class Alert
    {
        public Alert( AlertType alertType, string alertMessage, string newRoute = "")
        {
            this.alertType = alertType;
            this.alertMessage = alertMessage;
            this.newRoute = newRoute;
        }
        public Alert()
        {
            newRoute = String.Empty;
        }

        public AlertType alertType { get; set; } // Enum 
        public string alertMessage { get; set; }
        public string newRoute { get; set; }
        /// <summary>
        /// True only for AlertType.danger; every other alert type counts as a non-error.
        /// </summary>
        public bool isError { get { return this.alertType == AlertType.danger; } }
        public string gsToJSON()
        {
            return JSONTools.gsObjectToJson(this);
        }
    }

}
