namespace dorrador.BusinessTasks.Sales.POS
{
    /// <summary>
    /// Alarmtypen, dienen zur Interaktion des Nutzers mit dem POS-Client
    /// </summary>
    public enum AlertType
    {
        /// <summary>
        /// Erfolgsmeldung
        /// </summary>
        success,

        /// <summary>
        /// Warnmeldung
        /// </summary>
        danger,

        /// <summary>
        /// Infomeldung
        /// </summary>
        info
    }
}
