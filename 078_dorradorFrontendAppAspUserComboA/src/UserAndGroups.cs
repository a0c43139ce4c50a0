/*
 * Builds semicolon-joined value and description lists of database users followed by user groups
 * for a combo box. Users come first, sorted by name, and groups follow, sorted by description,
 * with each group description prefixed by a translated "Gr.: " marker. Errors are logged and
 * rethrown.
 */
using System;

using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

using dorrador.Sys.Tools;




using dorrador.Sys.Main;






using dorrador.FrontendSystem.AspTools;





namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral

{
    public class UserAndGroups : dorrador.FrontendSystem.AspTools.IAspUserCombo

    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, String sParams, ref String sDescriptions, ref String sValues)
        {

         

            try

            {

                string sSpace;
                Recordset oRsUserNames;
                Recordset oRsUserGroups;

              
                String sWhereClauseDatabase = "";
                string sDatabase = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

                String sCurrentDB; sCurrentDB = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

                // When the current database name starts with "wfdata" in any letter case and the
                // application is not flagged inhouse, the list is limited to the current user's
                // own row.
                if    (StringFunctions.LCase (StringFunctions.Left (sCurrentDB, 6))=="wfdata" && !SysOptions.get_bInhouse (oClientInfo.sAppName))  sWhereClauseDatabase = "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    
                oRsUserNames = DataMethods.grsGetDBRecordset(oClientInfo, "UserInitials as Initials, UserName as ShowDesc", "tsDatabaseUsers", sWhereClauseDatabase, "", "UserName", PublicEnums.wfEnumDataSources.wfDataSourceData);

              
                // The first user row overwrites the caller's strings without a separator; later
                // rows add ";" first, so one user and one group give values "U1;G1" and
                // descriptions "User One;Gr.: Group One".
                if (!oRsUserNames.EOF)

                {
                    sValues = oRsUserNames.get_Fields("Initials").sValue;
                    sDescriptions = oRsUserNames.get_Fields("ShowDesc").sValue;
                    oRsUserNames.MoveNext();

                  
                }
                while (!oRsUserNames.EOF)

                {
                    sValues += ";" + oRsUserNames.get_Fields("Initials").sValue;
                    sDescriptions += ";" + oRsUserNames.get_Fields("ShowDesc").sValue;
                    oRsUserNames.MoveNext();                   
                }
                oRsUserNames.Close();

                sSpace = Dictionary.gsTranslate(oClientInfo, "Gr.") + ": ";


                oRsUserGroups = DataMethods.grsGetDBRecordset(oClientInfo, "UserGroupInitials as Initials, UserGroupDesc as ShowDesc ", "tsUserGroups", "", "", "UserGroupDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);

  
                // If no user rows were found, group entries are appended to whatever the caller
                // passed in, each preceded by ";".
                while (!oRsUserGroups.EOF)

                {
                    sValues += ";" + oRsUserGroups.get_Fields("Initials").sValue;
                    sDescriptions += ";" + sSpace + oRsUserGroups.get_Fields("ShowDesc").sValue;

                    oRsUserGroups.MoveNext();
                    
                }

                oRsUserGroups.Close();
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
