/*
 * Saves a competitor record in tdCompetitors from the dialog's original and new XML values. Each
 * failing step adds a warning to oClientInfo.oErrors and returns false. A uniqueness check on the
 * new values runs first, for both new and existing records. A non-empty sRecordID selects an
 * update built from tableCompetitors.xml. Otherwise an insert is built from the same definition,
 * tied to the address in sNewParentID and given the next record ID, which goes back to the caller
 * through oUpdate.sNewRecordID.
 */
using System;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Workflow;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

// ------------------------------------------------------------
// Klasse : CompetitorsMain
//
// Update-Routine für Tabelle tdCompetitors
// ------------------------------------------------------------

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
	public class CompetitorsMain : IBaseUpdate
    {
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
            {
			string sRecordID, sErrMsg, sExpr, sFields, sValues;

			sErrMsg = "";
			sExpr = "";
			sFields = "";
			sValues = "";
			sRecordID = oUpdate.sRecordID;

			if (!Entities.gbCheckUnique(oClientInfo, "Competitors", sRecordID, oUpdate.sXmlNewValues, ref sErrMsg))
			    {
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
				}

			// Update eines bestehenden Mitbewerbers -------------------------------
			if (Extensions.bIsNotNullOrEmpty(sRecordID))
				{
				// Builds the SET list from the differences between original and new values. An
				// empty sExpr means nothing changed, and the method then returns true without
				// touching the database.
				if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, 
					oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tableCompetitors.xml", 
					ref sExpr, ref sErrMsg, true, -1))
					{
					sErrMsg = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage
						(oClientInfo, "tdCompetitors", sErrMsg);
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}

				if (Extensions.bIsNotNullOrEmpty(sExpr))
					{
					// The change stamp is added only to a non-empty expression, so an unchanged
					// dialog does not bump ChangeDate or ChangeUser.
					sExpr = sExpr + ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sExpr = sExpr + ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					oUpdate.bReload = true;
					}

				if (Extensions.bIsNotNullOrEmpty(sExpr))
					{
					// Anything other than exactly one affected row counts as failure, and no
					// warning is added here.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdCompetitors", sExpr, "CompetitorID="
									+ DataTypeFunctions.glCInt(sRecordID)) != 1)
						return false;
					}
				return true;
				}

			// Neuanlage eines Mitbewerbers ---------------------------------------
			if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, 
				oUpdate.sAppPath + "/ie50/base/addresses/tableCompetitors.xml", ref sFields, ref sValues, 
				ref sErrMsg, true, -1))
				{
				sErrMsg = dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage
					(oClientInfo, "tdCompetitors", sErrMsg);
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
				}

			int lPID = DataTypeFunctions.glCInt(oUpdate.sNewParentID);
			// A parent ID that converts to 0 is rejected, since the new row would have no
			// AddressID.
			if (lPID == 0)
				{
				sErrMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
					"Interner Fehler beim Speichern, AdressenID fehlt !");
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
				}

			if (Extensions.bIsNotNullOrEmpty(sFields))
				{
				// Creation fields are appended only when the built field list does not already
				// name them, so the INSERT never lists a column twice. InStr returning 0 means the
				// name was not found.
				if (StringFunctions.InStr(1, sFields, "CreationDate", true) == 0)
					{
					sFields = sFields + ",CreationDate";
					sValues = sValues + "," + DataTools.gsDateTime2Sql(DateTime.Now);
					}
				if (StringFunctions.InStr(1, sFields, "CreationUser", true) == 0)
					{
					sFields = sFields + ",CreationUser";
					sValues = sValues + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					}
				oUpdate.bReload = true;
				}

			if (Extensions.bIsNotNullOrEmpty(sFields))
				{
				// The ID is fetched just before the insert and is handed to the caller only when
				// the statement reports one affected row.
				sRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdCompetitors"));
				sExpr = "INSERT INTO tdCompetitors(CompetitorID,AddressID,"
						+ sFields + ")" + "VALUES (" + sRecordID + "," + lPID + "," + sValues + ")";
				if (DataMethods2.glDBExecute(oClientInfo, sExpr) == 1)
					{ oUpdate.sNewRecordID = sRecordID; } else { return false; }
				}

			return true;
			}
		}
}
