/*
 * Reads and writes name/value pairs in tsSettings, and resolves the browser and report page sizes.
 * For report page size, a session-cache value takes precedence for a single call.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;

using dorrador.Sys.Xml;
using static dorrador.Sys.Main.PublicEnums;

namespace dorrador.Sys.Main
{
    public class Settings
    {
        /// <summary>
        /// Updates the row if the setting exists and inserts it otherwise. Returns true only if
        /// exactly one row was affected. Every value is stored as quoted text.
        /// </summary>
        public static bool gbSetSetting(ClientInfo oClientInfo, string sSetting, object vntValue)
        {
            string sCond = "Setting=" + DataTools.gsStr2Sql(sSetting);
            string sVal = DataTools.gsStr2Sql(Convert.ToString(vntValue));
            if (DataMethods.gbDBExists(oClientInfo, "Setting", "tsSettings", sCond, Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // = DBUpdate
                if (DataMethods2.glDBUpdate(oClientInfo, "tsSettings", "SettingValue=" + sVal, sCond, Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
                    return true;
            }
            else
            {
                // = DBInsert
                string sSQL = "INSERT INTO tsSettings(Setting,SettingValue)VALUES(" + DataTools.gsStr2Sql(sSetting) + "," + sVal + ")";
                if (DataMethods2.glDBExecute(oClientInfo, sSQL, Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Returns vntDefault when no row matches.
        /// </summary>
        public static object gvntGetSetting(ClientInfo oClientInfo, string sSetting, object vntDefault = null)
        {
            object vntSetting;
            string sCond;

            sCond = "Setting=" + DataTools.gsStr2Sql(sSetting);
            vntSetting = DataMethods.gvntGetDBValue(oClientInfo, "SettingValue", "tsSettings", sCond, vntDefault, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return vntSetting;
        }
        /// <summary>
        /// Same lookup, converted to a string.
        /// </summary>
        public static string gsGetSetting(ClientInfo oClientInfo, string sSetting, string sDefault = "")
        {
            return DataTypeFunctions.gsCStr(gvntGetSetting(oClientInfo, sSetting, sDefault));
        }
        /// <summary>
        /// All aliases of wfPageSizeReporting share its value, so they take the reporting path.
        /// </summary>
        public static int glGetPageSize(ClientInfo oClientInfo, wfEnumPageSize nType = wfEnumPageSize.wfPageSizeReporting)
        {
            if (nType == wfEnumPageSize.wfPageSizeReporting)
            {
                int lCachedValue = oClientInfo.oSessionCache.glGetValue("System", "MainSettings", "ReportPageSize", -1);
                // A positive cached override is consumed by being cleared, so it applies to one
                // call only. Later calls fall back to the PageSizeReporting setting, or 15 when
                // that is missing.
                if (lCachedValue > 0)
                {
                    oClientInfo.oSessionCache.gbClearValue("System", "MainSettings", "ReportPageSize");
                    return lCachedValue;
                }
            }
            switch (nType)
            {
                case wfEnumPageSize.wfPageSizeBrowser:
                    {
                        // Defaults to 50 when there is no PageSizeBrowser setting.
                        return DataMethods.glGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting = 'PageSizeBrowser'", 50, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                case wfEnumPageSize.wfPageSizeReporting:
                    {
                        return DataMethods.glGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting = 'PageSizeReporting'", 15, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                default:
                    {
                        // Any other type is logged and yields 0.
                        oClientInfo.LogSysEvent("Main.Settings.glGetPageSize: illegal type !");
                        break;
                    }
            }

            return 0;
        }
    }
}
