/*
 * Handles the save step for smart reports and takes one of two branches, chosen by whether
 * sRecordID is set. For an existing report it refuses standard reports and reports the user may
 * not edit. It then compares the Owner value in the original and new dialog XML and writes a new
 * owner only when the ownership rules allow it. For a new report without a copy source, it sets
 * the current user as owner and inserts one page-settings row. For a copy, it checks the source
 * and copies its properties, first page-settings row, root sections and missing formats, then
 * points embedded data codes at the new section IDs through an old-to-new map.
 */
using dorrador.BusinessTasks.Base.Updates.General.SmartReportTools;
using dorrador.Sys.Data;
using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;
using System.Xml;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class SmartReportNew : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            // A non-empty sRecordID selects the edit branch. Otherwise the record counts as an
            // insert, identified by sNewRecordID.
            if (!String.IsNullOrEmpty(oUpdate.sRecordID))
            {
                //Update

                bool bAdmin = Permissions.gbIsAdminUser(oClientInfo);
                int lReportID = DataTypeFunctions.glCInt(oUpdate.sRecordID);      
                // A parsed ID of 0 ends the edit branch with success, with no checks and no
                // writes.
                if (lReportID == 0) return true;                              //Ungültige ID => keine Rechteprüfung möglich
                // The same parameter set is reused for the standard-report lookup and for the
                // owner update further down.
                QueryParams pa = new QueryParams();
                pa.AddParam("ReportID", lReportID);

                //nur standard reports sind in dieser Tabelle
                if (DataMethods.gbDBExistsPQ(oClientInfo, "ReportID", "tdStandardSmartReports", "ReportID=@ReportID", pa, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // The standard-report check runs before any permission check, so admins are
                    // refused here too.
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Dies ist ein Standard (System) Bericht und darf nicht bearbeitet werden. Falls Sie diesen Bericht dennoch anpassen wollen, können Sie unter Druck/ SmartReports/ Berichte eine Kopie erstellen."));
                    return false;
                }

                //Zugriffsrechte auf DMS-Ebene prüfen
                if(!Permissions.gbCheckPermission(oClientInfo, lReportID, Permissions.SmartReportPermissions.ewfSmartReportEdit))
                {
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung um diesen Bericht zu bearbeiten."));
                    return false;
                }


                // Both value sets are loaded only so that their Owner properties can be compared.
                // A missing Owner reads as an empty string on either side.
                dorrador.Sys.Tools.DynamicObject oXmlOrigValues = new dorrador.Sys.Tools.DynamicObject();
                DynamicObjectTools.gbInit(oXmlOrigValues, dorrador.Sys.Xml.XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlOrigValues));

                dorrador.Sys.Tools.DynamicObject oXmlNewValues = new dorrador.Sys.Tools.DynamicObject();
                DynamicObjectTools.gbInit(oXmlNewValues, dorrador.Sys.Xml.XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlNewValues));

                //nur admin kann besitzerschaft für verwendbaren bericht (owner='*') ändern 
                bool bSavechange = false;
                // The ownership rules run only when Owner differs. With an unchanged owner nothing
                // is written and the method returns true.
                if (oXmlNewValues.get_sProp("Owner", "") != oXmlOrigValues.get_sProp("Owner", ""))
                {
                    // A public report has the original owner "*". For example, changing "*" to
                    // "userA" is allowed for an admin and refused for everyone else.
                    if(oXmlOrigValues.get_sProp("Owner", "") == "*")
                    {
                        if (bAdmin)
                            bSavechange = true;
                        else
                        {
                            oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Nur der System-Administrator darf einen Besitzer bestimmen, wenn der Bericht öffentlich ist."));
                            return false;
                        }
                    }
                    else if (oXmlOrigValues.get_sProp("Owner", "") == oClientInfo.oClientProperties.sCurrentUser || bAdmin)
                    {
                        bSavechange = true;
                        if (oXmlNewValues.get_sProp("Owner", "") == "*")
                        {
                            //Berechtigungen zu remoten Mandanten entfernen
                            DataMethods2.glDBDelete(oClientInfo, "tsSecItemApprovals", "EntityID=6250 AND ItemID=" + lReportID.ToString());
                        }
                    }
                    else
                    {
                        // Any other user trying to change the owner of a non-public report is
                        // refused.
                        oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Nur der System-Administrator oder der aktuelle Eigentümer dieses Berichts darf einen neuen Eigentümer eintragen."));
                        return false;
                    }

                    // Every path that reaches this point has set bSavechange to true, because each
                    // of the other branches has already returned false.
                    if (bSavechange)
                    {
                        //set new owner
                        string sNewOwner = "Owner=" + oXmlNewValues.get_sProp("Owner", "").gs2Sql();
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartREports", sNewOwner, "ReportID=@ReportID", pa);
                    }

                }
                return true;
            }
            else
            {
                //Insert a new one
                int lNewReportID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);

                // An insert whose new ID parses to 0 fails without adding an error message.
                if (lNewReportID == 0) return false;

                //"normale" frisch erstellung
                if (String.IsNullOrEmpty(oUpdate.sCopySourceID))
                {
                    //gehört dem einzelnen benutzer persönlich, definieren
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReports", "Owner=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), "ReportID=@ReportID", new QueryParams("ReportID", lNewReportID));

                    // The next record ID of tdSmartReportPageSettings becomes the SettingID. Only
                    // ReportID, SettingID and FontFamily are set, the font family being fixed.
                    int lMaxPageSettingsID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportPageSettings");
                    string sSQL = "INSERT INTO tdSmartReportPageSettings (ReportID, SettingID, FontFamily) VALUES (" + lNewReportID.ToString() + "," + lMaxPageSettingsID.ToString() + ",'Arial, Helvetica, sans-serif')";
                    // Any result other than exactly one affected row returns false. The owner
                    // update made just before is not reversed.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1) return false;

                    return true; //immer ein einziger datensatz beim erstellen der page-settings
                }

                //kopie
                int lOldReportID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                // A copy source that does not exist returns false without an error message.
                if (!DataMethods.gbDBExists(oClientInfo, "*", "tdSmartREports", "ReportID="+lOldReportID.ToString(), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    return false;

                //Zugriffsrechte auf DMS-Ebene prüfen
                if (!Permissions.gbCheckPermission(oClientInfo, lOldReportID, Permissions.SmartReportPermissions.ewfSmartReportEdit))
                {
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Nur der System-Administrator oder der aktuelle Eigentümer dieses Berichts darf eine Kopie erstellen."));
                    return false;
                }

                // Four display properties come from the source. Owner is always set to the current
                // user, whoever owned the source. If the source row cannot be read, the new report
                // keeps its current values.
                Recordset rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "LabelPrintEntity, ReportGroup, ShowInMenu,AllowWebportal", "tdSmartReports", "ReportID=" + lOldReportID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsReport.EOF)
                {
                    string sReportProps = "LabelPrintEntity=" + rsReport["LabelPrintEntity"].sValue.gs2Sql() + ",";
                    sReportProps += "ReportGroup=" + rsReport["ReportGroup"].sValue.gs2Sql() + ",";
                    sReportProps += "ShowInMenu=" + rsReport["ShowInMenu"].lValue.ToString() + ",";
                    sReportProps += "AllowWebportal=" + rsReport["AllowWebportal"].lValue.ToString() + ",";
                    sReportProps += "Owner=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(); 
                    DataMethods2.glDBUpdate(oClientInfo, "tdSmartReports", sReportProps, "ReportID=" + lNewReportID.ToString());
                }

                string sColumns = "BackgroundColor,Color,FontFamily,FontSize,BorderRight,BorderLeft,BorderTop,BorderBottom";
                // Only the first row is used, and its fields are read by index 0–7, so their order
                // must match sColumns.
                FastRecordset rOldPageSettings = DataMethods.gfrsGetFastRecordset(oClientInfo, sColumns, "tdSmartReportPageSettings", "ReportID=" + lOldReportID.ToString(), "", "");
                if (!rOldPageSettings.EOF)
                {
                    // SettingID and ReportID are put first so that the value list lines up: new
                    // SettingID, new ReportID, then the eight copied values in column order.
                    sColumns = "SettingID,ReportID," + sColumns;
                    string sValues = " ( " + RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportPageSettings").ToString() + "," + lNewReportID.ToString() + ","
                        + rOldPageSettings[0].sValue.gs2Sql() + "," + rOldPageSettings[1].sValue.gs2Sql() + "," + rOldPageSettings[2].sValue.gs2Sql() + ","
                        + rOldPageSettings[3].sValue.gs2Sql() + "," + rOldPageSettings[4].sValue.gs2Sql() + "," + rOldPageSettings[5].sValue.gs2Sql() + ","
                        + rOldPageSettings[6].sValue.gs2Sql() + "," + rOldPageSettings[7].sValue.gs2Sql() + " ) ";
                    sColumns = " ( " + sColumns + " ) ";
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportPageSettings " + sColumns + " VALUES " + sValues);
                }

                //Sektionen à la bonheur 
                FastRecordset frsRootSections = DataMethods.gfrsGetFastRecordset(oClientInfo, "SectionID", "tdSmartReportSections", "ReportID=" + lOldReportID.ToString() + " AND ParentSectionID=0", "", "PosIndex");
                Dictionary<int, int> sectionmatching = new Dictionary<int, int>();
                while (!frsRootSections.EOF)
                {
                    int newSectionID = SectionTools.glCopySection(oClientInfo, lNewReportID, 0, frsRootSections[0].lValue, true, true);
                    sectionmatching.Add(frsRootSections[0].lValue, newSectionID);
                    frsRootSections.MoveNext();
                }

                //Eingebettete Datacodes im alten report finden  und auf die im neuen Report erzeugeten sections umbiegen
                string sDataCode = string.Empty;
                // This query reads the DataCode texts of fields that already belong to the new
                // report, meaning those created by the section copies above.
                FastRecordset frsTextFields = DataMethods.gfrsGetFastRecordset(oClientInfo, "TextContent, FieldID, TextName, LanguageID", "tdSmartReportFieldTexts", "TextName = 'DataCode' AND FieldID IN (SELECT x.FieldID FROM tdSmartReportFields x WHERE x.ReportID=" + lNewReportID.ToString() + ")", "", "");
                while (!frsTextFields.EOF)
                {
                    sDataCode = frsTextFields[0].sValue;

                    // Only root section IDs are in the map handed to the replacement.
                    FieldTools.gReplaceSectionIdInDatacode(ref sDataCode, 0, ref sectionmatching);

                    // The comparison ignores letter case, so a change that only alters case is not
                    // saved.
                    if (sDataCode.ToLower() != frsTextFields[0].sValue.ToLower())
                        FieldTools.gbSetFieldTextValue(oClientInfo, lNewReportID, frsTextFields[1].lValue, frsTextFields[3].sValue, frsTextFields[2].sValue, sDataCode);

                    frsTextFields.MoveNext();
                }

                //Formateinstellungen kopieren        
                FastRecordset frsFormatsNew = DataMethods.gfrsGetFastRecordset(oClientInfo, "FormatID,FormatName", "tdSmartReportFormats", "ReportID=" + lOldReportID + " AND FormatName NOT IN (SELECT FormatName FROM tdSmartReportFormats WHERE ReportID=" + lNewReportID + ")", "", "");
                while (!frsFormatsNew.EOF)
                {
                    FormatTools.glCreateNewFormat(oClientInfo, lNewReportID, frsFormatsNew[1].sValue, frsFormatsNew[0].lValue);
                    frsFormatsNew.MoveNext();
                }

                // The copy branch returns true whatever the section, data-code and format steps
                // returned.
                return true;
            }
        } //gbBaseUpdate
    }
}
