/*
 * Builds one list of users followed by active user groups, with values and descriptions aligned by
 * position. Users come from tsDataBaseUsers ordered by UserName, and each one is checked against
 * the Inactive flag in tsUsers with one query per user. Groups come from tsUserGroups where
 * InActive is 0, ordered by description. Group descriptions are prefixed with the translated "Gr."
 * plus ": ".
 */
using System;
using System.Collections.Generic;
using dorrador.Sys;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;


namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class UserAndGroupsActive : IAspUserCombo  
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            string sPre;
            Recordset oRs;
            Recordset oRsUser;
            string sCurrentDB;
            string sInitials;
            string sShowDesc;
            int lValue;
            string sWhere = "";

            try
            {
                sValues = "";
                sDescriptions = "";

                sCurrentDB = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

                #region user holen

                string sDB = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

                // When the current database name starts with "wfdata", compared in lower case, and
                // SysOptions does not report the app as inhouse, only the current user is listed.
                if (sDB.Left(6).LCase() == "wfdata" &&  SysOptions.get_bInhouse(oClientInfo.sAppName) == false)
                    sWhere = "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "UserInitials as Initials, UserName as ShowDesc", "tsDataBaseUsers", sWhere, "", "UserName", PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!oRs.EOF)
                {
                    sInitials = oRs["Initials"].sValue;
                    sShowDesc = oRs["ShowDesc"].sValue;

                    // 0 is passed as the default argument of the lookup. A value of 0 means the
                    // user is listed.
                    lValue = DataMethods.glGetDBValue(oClientInfo, "Inactive", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sInitials), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (lValue == 0)
                    {
                        sValues += ";" + sInitials;
                        sDescriptions += ";" + sShowDesc;
                    }
                    else
                    {
                        // An inactive user still adds an empty entry to both lists, so their
                        // positions stay aligned.
                        sValues += ";";
                        sDescriptions += ";";
                    }

                    oRs.MoveNext();
                }
                oRs.Close();

                // Mid(2) drops the leading ";" that the first user added, turning ";AB;CD" into
                // "AB;CD". If the first user is inactive, ";;CD" becomes ";CD", which still starts
                // with an empty entry.
                sValues = sValues.Mid(2);
                sDescriptions = sDescriptions.Mid(2);

                #endregion

                #region Gruppen holen

                // The translated prefix lets groups be told apart from users in the combo, e.g.
                // "Gr.: Sales".
                sPre = Dictionary.gsTranslate(oClientInfo, "Gr.") + @": ";

                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "UserGroupInitials as Initials, UserGroupDesc as ShowDesc ", "tsUserGroups", "InActive=0", "", "UserGroupDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!oRs.EOF)
                {
                    // Groups are appended with a leading ";". If no users were found, the list
                    // therefore starts with a ";".
                    sValues += ";" + oRs["Initials"].sValue;
                    sDescriptions += ";" + sPre + oRs["ShowDesc"].sValue;

                    oRs.MoveNext();
                }
                oRs.Close();

                #endregion

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }
        }
    }
}
