/*
 * Brings the standard report templates into the tenant before an event goes ahead. Each standard
 * row is matched by name against the tenant's relation rows. A tenant copy that is at least as new
 * and still exists is kept. An older one has its relation and report deleted. Any standard left
 * without a kept copy is imported from its XML template and linked back through a new relation
 * row, plus an app-call row when an entity is named. OnAfter and OnInfo do nothing, and OnBefore
 * never sets bCancel or sMsg.
 */
using System;
using System.Linq;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspReports;

namespace dorrador.FrontendSystem.AspReports
{
    public class StandardReportImportEvent : ISysEvents
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            //Create + Open FastRS and load all Standard-Entities in DB
            FastRecordset frsAll = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReportName,VersionNumber,TemplatePath,AppCallEntityName,AppCallContextMenu,AppCallDataMenu,AppCallInfoMenu", "tsStandardSmartReports", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            
            //Create + Open FastRS for already set Smart-ReportTemplates
            FastRecordset frsCust = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReportName,VersionNumber,ReportID", "tdStandardSmartReports", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            //Loop for all alle Standard-Entities - Check if this Standard-Entity is already in the DB + Version Check:
            while (!frsAll.EOF)
            {
                //Handle Stay Part-Import:
                bool bStayInTenant = false;

                // The inner recordset was read to its end on the previous outer pass, so it must
                // be rewound for each standard report.
                frsCust.MoveFirst();
                while (!frsCust.EOF)
                {
                    if (frsCust[0].sValue == frsAll[0].sValue) // EntityName
                    {
                        // Column 1 is VersionNumber in both recordsets.
                        if (frsCust[1].lValue >= frsAll[1].lValue) // Tenant's version is not older than the Standard-Template
                        {
                            // A relation alone is not enough to keep the report. If the report it
                            // points to no longer exists, the flag stays false and the template is
                            // imported again.
                            if (DataMethods.gbDBExists(oClientInfo, "ReportID", "tdSmartReports", "ReportID=" + frsCust[2].lValue.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                                bStayInTenant = true;
                        }
                        else
                        {
                            //Older Version - Remove from tdStandardEntites-Table... <-- At this point: Just delete the relation to use the newer one!
                            DataMethods2.glDBDelete(oClientInfo, "tdStandardSmartReports", "ReportID=" + frsCust[2].lValue.ToString() + " AND ReportName=" + frsAll[0].sValue.gs2Sql() + " AND VersionNumber=" + frsCust[1].sValue.gs2Sql());

                            //...Delete the Smart-Report
                            string sDeleteMsg = string.Empty;
                            // The relation row is removed before the report itself. If the report
                            // cannot be deleted, the error is logged and the old report is kept
                            // instead of importing a second one.
                            if (!EntitiesT.gbDeleteEntity(oClientInfo, "SmartReports", frsCust[2].lValue, ref sDeleteMsg)) //Error while importing: Cannot delete Entity!
                            {
                                oClientInfo.LogSysEvent("Error while importing new Standard-System-Smart-Reports: Cannot delete old Smart-Report (ReprortID: " + frsCust[2].lValue.ToString() + ") Message: " + sDeleteMsg);
                                bStayInTenant = true;
                            }
                        }
                    }

                    //Move Next
                    frsCust.MoveNext();
                }

                // The flag only ever turns true, so a single matching row that is kept stops the
                // import, even when other matching rows were deleted.
                if (!bStayInTenant)
                {
                    // The template path is relative to the application path.
                    string sPath = oClientInfo.sAppPath + "/" + frsAll[2].sValue; //TemplatePath exists in first FastRS!

                    XmlDocument oTemplate = new XmlDocument();
                    // A failed load is logged with the path, and nothing further is written for
                    // this report.
                    if (oTemplate.load(sPath)) //Smart-Report Template - Load
                    {
                        int iNewReportID = Import.glImportSmartReport(oClientInfo, 0, string.Empty, oTemplate); //0 means New ReportID, No References (oOld2NewIDList), no Conv-Table

                        // Only a positive ID counts as a successful import. Otherwise the client's
                        // current error text is logged.
                        if (iNewReportID > 0)
                        {
                            //Add Smart-Report-Standard relation
                            string sSqlInsert = "INSERT INTO tdStandardSmartReports (ReportName,VersionNumber,ReportID) VALUES (" + frsAll[0].sValue.gs2Sql() + "," + frsAll[1].lValue.gs2Sql() + "," + iNewReportID.ToString() + ")";
                            DataMethods2.glDBExecute(oClientInfo, sSqlInsert);

                            //Check if AppCall ist set for this Entity:
                            string sAppCallEntityName = frsAll[3].sValue;
                            if (!string.IsNullOrEmpty(sAppCallEntityName))
                            {
                                //Set Smart-Report-AppCall:
                                sSqlInsert = "INSERT INTO tdSmartReportAppCalls (ReportID, EntityName, ShowInContextMenu, ShowInDataMenu, ShowInInfoMenu) VALUES (" + iNewReportID.ToString() + "," + sAppCallEntityName.gs2Sql();
                                // Each menu flag is written as -1 for true or 0 for false. For
                                // example, context true, data false and info true end the
                                // statement with ",-1,0,-1)".
                                sSqlInsert += frsAll[4].bValue ? ",-1" : ",0";
                                sSqlInsert += frsAll[5].bValue ? ",-1" : ",0";
                                sSqlInsert += frsAll[6].bValue ? ",-1)" : ",0)";

                                DataMethods2.glDBExecute(oClientInfo, sSqlInsert);
                            }
                        }
                        else
                            oClientInfo.LogSysEvent("Error while importing new Standard-System-Smart-Reports: " + oClientInfo.oErrors.sErrText());
                    }
                    else
                        oClientInfo.LogSysEvent("Error while importing new Standard-System-Smart-Reports: Cannot build SmartReport-Template-XmlDocument: TemplatePath:" + sPath);
                }

                //Move Next
                frsAll.MoveNext();
            }
        }

        /// <summary>
        /// Nothing is done after the event.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
        }
    }
}
