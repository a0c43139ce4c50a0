namespace dorrador.FrontendApp.ASPRegistration
{
    /// <summary>Enumerates the admin command types that may occur.</summary>
    public enum wfEnumAdminCommandTypes
    {
        /// <summary>
        /// Numbering starts at 1, so a default zero value matches no command type and the later
        /// members run from 2 to 6.
        /// </summary>
        wfCommandTypeRoot = 1,
        wfCommandTypeAppInstance,
        wfCommandTypeAppDatabase,
        wfCommandTypeAppDatabases,
        wfCommandTypeAppAddIn,
        wfCommandTypeAppAddIns
    }

    /// <summary>Enumerates the admin database types that may occur.</summary>
    public enum wfEnumAdminDatabaseTypes
    {
        /// <summary>
        /// None is zero, so an unassigned value reads as no database type.
        /// </summary>
        wfDatabaseTypeNone,
        wfDatabaseTypeSystem,
        wfDatabaseTypeUser,
        wfDatabaseTypeGlobal,
        wfDatabaseTypeDocuments,
        wfDatabaseTypeTemplate,
        wfDatabaseTypeMaster
    }
}
