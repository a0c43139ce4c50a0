/*
 * Decides whether an add-in module, identified by a partner ID and a module ID, may be used.
 * gbModulePermission first asks gbModuleAvailable. If that passes and the system-wide switch is
 * on, it checks a task permission named after the module, creating that permission row on first
 * use. gbModuleAvailable reads the allowed flag from tsAddInModules and, only for allowed modules,
 * runs gbCheckLicense. That method loads the license component named in the same row and lets it
 * validate the stored license number. Both results are cached in the session cache as "0" or "-1",
 * so repeat calls in a session skip the database.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using DataMethods = dorrador.Sys.Data.DataMethods;

namespace dorrador.Sys.Permissions
{
    public class AddInModules
    {
        /// <summary>
        /// An empty partner or module ID, or partner "*", returns true with no checks at all. An
        /// unavailable module returns false before any permission lookup.
        /// </summary>
        public static bool gbModulePermission(ClientInfo oClientInfo, string sPartnerID, string sModuleID, string sUserName = "")
        {
            if (!string.IsNullOrEmpty(sPartnerID) && !string.IsNullOrEmpty(sModuleID) && sPartnerID != "*")
            {
                if (gbModuleAvailable(oClientInfo, sPartnerID, sModuleID))
                {
                    string sSQL;
                    string sObjectName;
                    string sPermissionDesc;
                    String sValue;

                    // The switch is read from tsSecBaseData once per session and then cached. A
                    // stored zero (or a missing row, which yields the default 0) means add-in
                    // permissions are not used, so every available module is allowed.
                    sValue = oClientInfo.oSessionCache.gsGetValue("Permissions", "AddInModule", "Use", "");
                    if (string.IsNullOrEmpty(sValue))
                    {
                        if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UseAddInPermissions'", 0, wfEnumDataSources.wfDataSourceData) == 0) sValue = "0"; else sValue = "-1";
                        oClientInfo.oSessionCache.gbSetValue("Permissions", "AddInModule", "Use", sValue);
                    }
                    if (sValue == "0") return true;

                    bool bReturnValue;

                    // The user name is part of the key, so each user, including the empty default,
                    // gets its own cached result. For example, partner "P1", module "M2" and no
                    // user give "AddInModule-P1-M2-".
                    string sKey = "AddInModule-" + sPartnerID + "-" + sModuleID + "-" + sUserName;
                    sValue = oClientInfo.oSessionCache.gsGetValue("Permissions", "AddInModulePerm", sKey, "");
                    if (sValue.bIsNotNullOrEmpty()) return DataTypeFunctions.gbCBool(sValue);
                    sObjectName = "AddInModule_" + sPartnerID + "_" + sModuleID;

                    // The permission row is inserted only when its name is absent, so
                    // gbCheckTaskPermission always finds an entry to evaluate. New rows are placed
                    // under the '<neu>' tree.
                    if (!DataMethods.gbDBExists(oClientInfo, "PermissionName", "tsSecTaskPermissions", "PermissionName=" + sObjectName.gs2Sql(), wfEnumDataSources.wfDataSourceData))
                    {
                        sPermissionDesc = "Zusatzmodul " + sPartnerID + " " + sModuleID;
                        sSQL = "INSERT INTO tsSecTaskPermissions(PermissionName,PermissionTree,PermissionDesc) VALUES(" + sObjectName.gs2Sql() + ",'<neu>'," + DataTools.gsStr2Sql(sPermissionDesc) + ")";
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                    bReturnValue = Permissions.gbCheckTaskPermission(oClientInfo, sObjectName, sUserName);
                    if (bReturnValue) sValue = "-1"; else sValue = "0";
                    oClientInfo.oSessionCache.gbSetValue("Permissions", "AddInModulePerm", sKey, sValue);
                    return bReturnValue;
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Empty IDs count as available. With no current database, the answer depends only on the
        /// session value AllowGlobalDB being non-zero, and no table or license is read.
        /// </summary>
        public static bool gbModuleAvailable(ClientInfo oClientInfo, string sPartnerID, string sModuleID)
        {
            if (string.IsNullOrEmpty(sPartnerID) || string.IsNullOrEmpty(sModuleID)) return true;
            string sValue;
            if (string.IsNullOrEmpty(oClientInfo.oClientProperties.get_sCurrentDatabase()))
            {
                int lValue = oClientInfo.oSessionCache.glGetValue("Permissions", "AddInModules", "AllowGlobalDB", 0);
                return lValue != 0;
            }

            sValue = oClientInfo.oSessionCache.gsGetValue("AddInModuleAvailable", sPartnerID, sModuleID, "");
            if (string.IsNullOrEmpty(sValue))
            {
                // IsAllowed of zero, or no matching row, caches "0". The license is checked only
                // for allowed modules, so the license component is created at most once per
                // partner and module per session.
                if (DataMethods.glGetDBValue(oClientInfo, "IsAllowed", "tsAddInModules", "PartnerID=" + DataTools.gsStr2Sql(sPartnerID) + " AND ModuleID=" + DataTools.gsStr2Sql(sModuleID), 0, wfEnumDataSources.wfDataSourceData) == 0) sValue = "0"; else
                {
                    sValue = "-1";
                    if (!gbCheckLicense(oClientInfo, sPartnerID, sModuleID)) sValue = "0";
                }
                oClientInfo.oSessionCache.gbSetValue("AddInModuleAvailable", sPartnerID, sModuleID, sValue);
            }
            if (sValue == "0") return false;
            return true;
        }

        public static string gsGetLicenseNumber(ClientInfo oClientInfo, string sPartnerID, string sModuleID)
        {
            return DataMethods.gsGetDBValue(oClientInfo, "LicenseNumber", "tsAddInModules", "PartnerID=" + DataTools.gsStr2Sql(sPartnerID) + " AND ModuleID=" + DataTools.gsStr2Sql(sModuleID), "", wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// An empty license number means no license is required and returns true. A license number
        /// with a missing component or business task returns false. The component is created by
        /// name from LicComponent and LicBusinessTask and must implement IAddInModuleLicense.
        /// </summary>
        public static bool gbCheckLicense(ClientInfo oClientInfo, string sPartnerID, string sModuleID)
        {
            string sLicenseNumber = gsGetLicenseNumber(oClientInfo, sPartnerID, sModuleID);
            if (string.IsNullOrEmpty(sLicenseNumber)) return true;
            string sLicComponent = DataMethods.gsGetDBValue(oClientInfo, "LicComponent", "tsAddInModules", "PartnerID=" + DataTools.gsStr2Sql(sPartnerID) + " AND ModuleID=" + DataTools.gsStr2Sql(sModuleID), "", wfEnumDataSources.wfDataSourceData);
            string sLicBusinessTask = DataMethods.gsGetDBValue(oClientInfo, "LicBusinessTask", "tsAddInModules", "PartnerID=" + DataTools.gsStr2Sql(sPartnerID) + " AND ModuleID=" + DataTools.gsStr2Sql(sModuleID), "", wfEnumDataSources.wfDataSourceData);
            if (string.IsNullOrEmpty(sLicComponent) || string.IsNullOrEmpty(sLicBusinessTask)) return false;

            IAddInModuleLicense oLicenseComponent;
            try
            {
                Object oBase = BasicFunctions.CreateObject(sLicComponent, sLicBusinessTask);
                oLicenseComponent = (IAddInModuleLicense)oBase;
            }
            catch
            {
                // Any failure to create the object or to cast it to IAddInModuleLicense denies the
                // module instead of throwing.
                return false;
            }
            // Casting a null result does not throw, so a creation call that returns nothing is
            // caught here.
            if (oLicenseComponent == null) return false;
            return oLicenseComponent.bCheckLicense(oClientInfo, sPartnerID, sModuleID, sLicenseNumber);
        }
    }
}
