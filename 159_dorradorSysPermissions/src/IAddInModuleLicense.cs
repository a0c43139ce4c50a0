using dorrador.Sys.Data;

namespace dorrador.Sys.Permissions
{
    /// <summary>
    /// Lizenzierung AddIns (Interface)
    /// </summary>
    public interface IAddInModuleLicense
    {
        /// <summary>
        /// Lizenz prüfen
        /// </summary>
        bool bCheckLicense(ClientInfo oClientInfo, string sPartnerID, string sModuleID, string sLicense);
    }
}
