/*
 * Saves a prospect record for an address into tdProspects. A prospect number is required in the
 * new XML values before anything else runs. After the uniqueness check, the method either updates
 * the row identified by oUpdate.sRecordID or inserts a new one. The SQL fragments are built from
 * the prospects table definition, extended with change or creation audit columns, and written
 * through DataMethods2. A successful insert stores the allocated key in oUpdate.sNewRecordID. Each
 * rejected step adds a translated or generated message to oClientInfo.oErrors and returns false.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Workflow;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using PublicEnums = dorrador.Sys.Data.PublicEnums;



namespace dorrador.BusinessTasks.Base.Updates.Addresses {
	/// <summary>
	/// Updates eines Interessenten-Adresse in die Datenbank
	/// </summary>
	public class Prospects : IBaseUpdate {

		/// <summary>
		/// Update einer Interessenten-Adresse in die Datenbank
		/// </summary>
		/// <param name="oClientInfo">ClientInfo mit Verbindung zur Anwendung + Datenbank</param>
		/// <param name="oUpdate">Daten für den Update</param>
		/// <returns>False, wenn Fehler aufgetreten sind (Errors).</returns>
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate) {
			string sSQL;
			string sErrorMessage = "";
			string sUpdateExpr = "";
			string sValueExpr = "";
			string sFieldExpr = "";

			// Interessentennummer prüfen
			string sProspectNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtProspectNumber", "");
			// This check applies to both new and existing prospects and runs before the uniqueness
			// check. An empty or missing txtProspectNumber element stops the save.
			if(sProspectNumber.bIsNullOrEmpty()) {
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Interessentennummer an!"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			// Schlüssel prüfen
			if(!Entities.gbCheckUnique(oClientInfo, "Prospects", oUpdate.sRecordID, oUpdate.sXmlNewValues, ref sErrorMessage)) {
				oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			// Neu / Überschreiben
			if (oUpdate.sRecordID.bIsNotNullOrEmpty()) {
				//Update
				if(!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tableprospects.xml", ref sUpdateExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdProspects", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// ChangeDate and ChangeUser are appended only to a non-empty SET list. Without
				// this guard the expression would start with a comma.
				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					sUpdateExpr += ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sUpdateExpr += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					oUpdate.bReload = true;
				}

				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					// glCInt turns the string record ID into the numeric key for the WHERE clause.
					// For example, "42" yields "ProspectID=42". Any affected-row count other than
					// 1 aborts the save.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdProspects", sUpdateExpr, "ProspectID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
						return false;
				}
			} else {
				//New

				//Felderfolge bauen
				if(!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tableprospects.xml", ref sFieldExpr, ref sValueExpr, ref sErrorMessage, true)) {
					//Allgemeine Message ggf. ergaenzen
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdProspects", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// The parent ID from the caller becomes the AddressID of the new prospect. A value
				// that converts to 0 is rejected just below.
				int lProspectID = DataTypeFunctions.glCInt(oUpdate.sNewParentID);

				if (lProspectID == 0) {
					sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern, AdressenID fehlt !");
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}


				if(sFieldExpr.bIsNotNullOrEmpty()) {

					// InStr returning 0 means the column list has no CreationDate yet. The column
					// and its value are appended together so that both lists keep the same length
					// and order.
					if (StringFunctions.InStr(1, sFieldExpr, "CreationDate", true) == 0) {
						sFieldExpr += ",CreationDate";
						sValueExpr += "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
					}

					if (StringFunctions.InStr(1, sFieldExpr, "CreationUser", true) == 0) {
						sFieldExpr += ",CreationUser";
						sValueExpr += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					}

					// bReload is set only when there is something to insert. This tells the caller
					// to reload the stored record.
					oUpdate.bReload = true;
				}

				if (sFieldExpr.bIsNotNullOrEmpty()) {
					// glGetNextRecordID 
					string sNewRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdProspects"));
					//ggf. neue ID setzen
					sSQL = "INSERT INTO tdProspects(ProspectID,AddressID," + sFieldExpr + ")VALUES (" + sNewRecordID + "," + lProspectID + "," + sValueExpr + ")";
					// The key is drawn before the INSERT, so a failed execute still consumes that
					// number. The key reaches oUpdate.sNewRecordID only when exactly one row was
					// written.
					if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
						oUpdate.sNewRecordID = sNewRecordID;
					else
						return false;
				}
			}

			return true;
		}
	}
}
