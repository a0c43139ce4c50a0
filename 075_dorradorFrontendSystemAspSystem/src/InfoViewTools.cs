/*
 * Shared helpers for info views. One builds an iframe container that loads a page for a view, two
 * shortcuts use fixed list and chart pages, and the rest read and write per-user settings in
 * tsInfoViewSettings. Every setting row is keyed by view name, current user and setting name, so
 * each user keeps separate values. The string getter reads the same rows the setters write, and
 * InfoViewMethods uses it for caption overrides.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspSystem
{
    public class InfoViewTools
    {
        /// <summary>
        /// Returns a script block followed by an iframe. The script defines gInfoViewConfig plus
        /// the view name, which calls cmdSettings_OnClick in the frame. For example, name "Sales",
        /// path "/p.aspx" and params "a=1" give src = web root +
        /// "/p.aspx?ClientID=&lt;id&gt;&amp;Name=Sales&amp;a=1".
        /// </summary>
        public static string gsDefaultPageContainer(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sPagePath, string sParams)
        {
            FastString oCode = new FastString();
            string sFrameName = "fraInfoViewDefaultPage_" + sInfoViewName;

            // The page path is taken as relative to the client's web page root and has it
            // prefixed.
            sPagePath = oClientInfo.sWebPageRoot + sPagePath;

            // Params are appended directly after the Name argument, so a leading "&" is added when
            // it is missing ("a=1" becomes "&a=1"). An empty params string adds nothing.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sParams))
            {
                if (StringFunctions.Left(sParams, 1) != "&")
                    sParams = "&" + sParams;
            }

            oCode.bAppend("<SCRIPT LANGUAGE=\"JavaScript\">");
            oCode.bAppend("function gInfoViewConfig" + sInfoViewName + "()");
            oCode.bAppend("{");
            oCode.bAppend("   window." + sFrameName + ".cmdSettings_OnClick('" + sInfoViewName + "')");
            oCode.bAppend("}");
            oCode.bAppend("</SCRIPT>");

            oCode.bAppend("<iframe ID=\"" + sFrameName + "\"  name=\"" + sFrameName + "\"  STYLE=\"height:100%;width:100%;\" frameborder=\"0\" BGCOLOR=\"white\" src=\"" + sPagePath + "?ClientID=" + oClientInfo.sClientID + "&Name=" + sInfoViewName + sParams + "\"></iframe>" + StringFunctions.vbCrLf());

            return oCode.sString;
        }

        public static string gsDefaultListViewContainer(Sys.Data.ClientInfo oClientInfo, string sInfoViewName)
        {
            // Uses a fixed list view page with no extra parameters.
            string sPagePath = "/ie50/system/workplace/infoview/DefaultListViewMain.aspx";
            return gsDefaultPageContainer(oClientInfo, sInfoViewName, sPagePath, "");
        }
        public static string gsDefaultChartContainer(Sys.Data.ClientInfo oClientInfo, string sInfoViewName)
        {
            // Uses a fixed chart page with no extra parameters.
            string sPagePath = "/ie50/system/workplace/infoview/DefaultChartMain.aspx";
            return gsDefaultPageContainer(oClientInfo, sInfoViewName, sPagePath, "");
        }

        /// <summary>
        /// Converts the integer with gsCStr and stores it through the string overload, so number
        /// and string settings share the same rows.
        /// </summary>
        public static bool gbSetInfoViewSetting(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sSetting, int lValue)
        {
            return gbSetInfoViewSetting(oClientInfo, sInfoViewName, sSetting, DataTypeFunctions.gsCStr(lValue));
        }
        /// <summary>
        /// Works as an upsert. The same where clause first tests for an existing row, then either
        /// updates SettingValue or inserts a new row for the current user. It returns true on both
        /// paths; the results of glDBUpdate and glDBExecute are not used.
        /// </summary>
        public static bool gbSetInfoViewSetting(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sSetting, string sValue)
        {
            string sWhere;



            //--- 02) Know if Entry Exists

            sWhere = "InfoViewName=" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName) + " AND UserName=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND SettingName=" + Sys.Data.DataTools.gsStr2Sql(sSetting);
            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "SettingName", "tsInfoViewSettings", sWhere, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                //--- 03a) Update
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsInfoViewSettings", "SettingValue=" + Sys.Data.DataTools.gsStr2Sql(sValue), sWhere);
            else
            {
                //--- 03b) Ins
                string sSQL = " INSERT INTO tsInfoViewSettings (InfoViewName,UserName,SettingName,SettingValue) VALUES (" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName) + "," + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + Sys.Data.DataTools.gsStr2Sql(sSetting) + "," + Sys.Data.DataTools.gsStr2Sql(sValue) + ")";
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            //--- final
            return true;
        }


        public static string gsGetInfoViewSetting(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sSetting)
        {
            string sWhere;

            //--- check in tsInfoViewSettings
            sWhere = "InfoViewName=" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName) + " AND UserName=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND SettingName=" + Sys.Data.DataTools.gsStr2Sql(sSetting);

            // Returns the SettingValue of the matching row for the current user. What a missing
            // row yields is decided by gsGetDBValue.
            return Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsInfoViewSettings", sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        public static int glGetInfoViewSetting(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sSetting)
        {
            // Uses 0 as the default for the overload below.
            return glGetInfoViewSetting(oClientInfo, sInfoViewName, sSetting, 0);
        }
        public static int glGetInfoViewSetting(Sys.Data.ClientInfo oClientInfo, string sInfoViewName, string sSetting, int lDefault)
        {
            string sWhere;

            //--- check in tsInfoViewSettings
            sWhere = "InfoViewName=" + Sys.Data.DataTools.gsStr2Sql(sInfoViewName) + " AND UserName=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND SettingName=" + Sys.Data.DataTools.gsStr2Sql(sSetting);

            // lDefault is passed through to glGetDBValue as its default argument.
            return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsInfoViewSettings", sWhere, lDefault, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
    }
}
