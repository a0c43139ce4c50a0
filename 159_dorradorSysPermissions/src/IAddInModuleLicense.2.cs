using dorrador.Sys.Data;

namespace dorrador.Sys.Permissions
{
    /// <summary>
    /// Von out-of-process ModuleLicense-Controls zu implementieren
    /// </summary>
    public interface IAddInModuleLicense
    {
        /// <summary>
        /// Returns whether sLicense is valid for sPartnerID and sModuleID under oClientInfo's
        /// session.
        /// </summary>
        bool bCheckLicense(ClientInfo oClientInfo, string sPartnerID, string sModuleID, string sLicense);
    }
}
