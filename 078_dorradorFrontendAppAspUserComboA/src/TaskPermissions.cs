/*
 * Builds the two parallel semicolon-joined lists, permission keys and readable descriptions, for a
 * task-permission combo box. gbGetUserCombo reads every row of tsSecTaskPermissions and replaces
 * each description with the text that msGetTaskDesc builds from it. It then reorders the rows and
 * walks them a second time to append keys and translated descriptions. msGetTaskDesc picks its
 * lookup by the first underscore-separated segment of the name: entity methods, workplaces and
 * workplace icons are looked up in the database, and any other name falls back to translating that
 * first segment.
 */
using System;


using System.Collections.Generic;




using dorrador.Sys.Tools;

using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

using dorrador.Sys.Main;



using dorrador.FrontendSystem.AspTools;

using System.Windows.Forms;





namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral

{
    public class TaskPermissions : dorrador.FrontendSystem.AspTools.IAspUserCombo

    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, String sParams, ref String sDescriptions, ref String sValues)
        {
            try

        {

        

                // The same recordset is walked twice: first to rewrite descriptions in place, then
                // to read them out, so its cursor must be reset between the passes.
                Recordset oRsAllTasks;

                oRsAllTasks = DataMethods.grsGetDBRecordset(oClientInfo, "PermissionName, PermissionDesc", "tsSecTaskPermissions", "", "", "PermissionDesc",PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!oRsAllTasks.EOF)

                {

                    // The stored PermissionDesc value, not PermissionName, is what msGetTaskDesc
                    // parses, and the result is written back into the row.
                    oRsAllTasks.get_Item("PermissionDesc").Value = Dictionary.gsTranslate(oClientInfo, msGetTaskDesc(oClientInfo, oRsAllTasks.get_Fields("PermissionDesc").sValue));

                    oRsAllTasks.MoveNext();

                }

                DataTools.gbReOrderRs(ref oRsAllTasks, 1);

                // The first loop leaves the cursor at EOF, so without this the second loop would
                // append nothing.
                oRsAllTasks.MoveFirst();

                while (!oRsAllTasks.EOF)

                {



                    // Every entry, including the first, is preceded by ";", so the caller's
                    // strings gain a leading separator and both lists stay index-aligned.
                    sValues += ";" + oRsAllTasks.get_Fields("PermissionName").sValue;

                    sDescriptions += ";" + Dictionary.gsTranslate(oClientInfo, oRsAllTasks.get_Fields("PermissionDesc").sValue);





                    oRsAllTasks.MoveNext();



                }

                return true;



            }

            catch (Exception e)

            {

                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);

                throw e;

            }

        }



        private string msGetTaskDesc(ClientInfo oClientInfo, String sTaskName)

        {

            string[] oSplitter;



            String sProgressTask = "";

            String sDescription = "";

            // Names are expected to carry at least two segments for the branches below that read
            // oSplitter[1]; a single-segment EntityMethod or WorkPlaceIcon name would index past
            // the array.
            oSplitter = StringFunctions.Split(sTaskName, "_");

            if (oSplitter[0] == "EntityMethod")

            {

                String[] oSplitter1 = StringFunctions.Split(sTaskName, "_");

                int iUBound1 = oSplitter1.Length;

                String sTmp1 = "";

                // Segments from index 2 on are rejoined with "_" to rebuild the method name, e.g.
                // "EntityMethod_Order_Print_All" gives entity "Order" and method "Print_All".
                for (int iTmp1 = 2; iTmp1 <= iUBound1 - 1; iTmp1++)

                {

                    String sPrefix = "";

                    if (sTmp1   .bIsNotNullOrEmpty( )) sPrefix = "_";



                    sTmp1 += sPrefix + oSplitter1[iTmp1];

                }

                sDescription = DataMethods.gsGetDBValue(oClientInfo, "MethodDesc", "tsEntityMethods", " EntityName LIKE " + Extensions.gs2Sql("%" + oSplitter[1] + "%") + "  and  MethodName LIKE " + Extensions.gs2Sql("%" + sTmp1 + "%"), Dictionary.gsTranslate(oClientInfo, oSplitter[1]), PublicEnums.wfEnumDataSources.wfDataSourceData);

             

                sDescription = Dictionary.gsTranslate(oClientInfo, "Methode:") + sDescription;

         

                return sDescription;

                



            }

            else if (oSplitter[0] == "WorkPlace")

            {



                sTaskName = StringFunctions.Replace(sTaskName, "WorkPlace_", "", true);
                String[] oSprt = StringFunctions.Split(sTaskName, "_");
                int iUpprLim = oSprt.Length;

                try
                {
                    // sProgressTask is always empty here, so no menu item matches and no prefix is
                    // added; any lookup error is swallowed and the description stays empty.
                    sDescription = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", " ItemID = " + Extensions.gs2Sql(sProgressTask), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                catch (Exception)
                {
                }
                // Looks up the menu item whose ItemID equals the name without its "WorkPlace_"
                // prefix, joined with "-" only when the earlier lookup produced text.
                sDescription +=(sDescription.bIsNotNullOrEmpty()?"-":"")+ DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", " ItemID = " + Extensions.gs2Sql(StringFunctions.Replace(sTaskName, "WorkPlace_", "", true)), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sDescription = Dictionary.gsTranslate(oClientInfo, "Arbeitsplatz:") + sDescription;

                return sDescription;
            }

            else if (oSplitter[0] == "WorkPlaceIcon")

            {

                // Matches only top-level menu items (no parent) whose ItemID starts with the
                // remainder after "WorkPlaceIcon_".
                sDescription = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", " ItemParent IS Null AND ItemID LIKE " + Extensions.gs2Sql ( StringFunctions.Replace(sTaskName, "WorkPlaceIcon_", "", true) + "%" ), Dictionary.gsTranslate(oClientInfo, oSplitter[1]), PublicEnums.wfEnumDataSources.wfDataSourceData);



                sDescription = Dictionary.gsTranslate(oClientInfo, "Arbeitsplatzicon:") + sDescription;



                return sDescription;

            }

            else

            {



                // sDescription is still empty here, so unknown kinds always show the translated
                // first segment, e.g. "Reports_Monthly" shows the translation of "Reports".
                if (sDescription.bIsNullOrEmpty()) sDescription = Dictionary.gsTranslate(oClientInfo, oSplitter[0]);



                return sDescription;



          }

     }





    }

}
