/*
 * Saves a partner record for an address into tdPartners. It updates the existing row when oUpdate
 * carries a record ID and inserts a new row otherwise. Both paths run the entity uniqueness check,
 * build SQL fragments from the XML values against the partner table definition, add audit columns
 * and write through DataMethods2. On insert the new key comes from RecordID.glGetNextRecordID, the
 * parent ID becomes AddressID, and the key is returned in oUpdate.sNewRecordID.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using PublicEnums = dorrador.Sys.Data.PublicEnums;



namespace  dorrador.BusinessTasks.Base.Updates.Addresses {

	/// <summary>
	/// Updates einer Partner-ADresse in die Datenbank
	/// </summary>
	public class Partners : IBaseUpdate {

		/// <summary>
		/// Update einer Partnerza die Datenbank
		/// </summary>
		/// <param name="oClientInfo">ClientInfo mit Verbindung zur Anwendung + Datenbank</param>
		/// <param name="oUpdate">Daten fuer den Update</param>
		/// <returns>False, wenn Fehler aufgetreten sind (Errors).</returns>
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate) {
			string sSQL;
			string sNewParentID;
			string sErrorMessage = "";
			string sUpdateExpr = "";
			string sValueExpr = "";
			string sFieldExpr = "";


			//Keys?
			sNewParentID = oUpdate.sNewParentID;

			// The check runs before the branch, so for a new record it receives the empty record
			// ID rather than a real key.
			if(!Entities.gbCheckUnique(oClientInfo, "Partners", oUpdate.sRecordID, oUpdate.sXmlNewValues, ref sErrorMessage)) {
				oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			if (oUpdate.sRecordID.bIsNotNullOrEmpty()) {
				//Update
				if(!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/crm/partner/partner/tablePartners.xml", ref sUpdateExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdPartners", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// The audit columns are added only when at least one field changed, so an
				// unchanged form issues no UPDATE and leaves bReload as it was.
				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					sUpdateExpr += ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sUpdateExpr += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					oUpdate.bReload = true;
				}

				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					// Success here means exactly one affected row; zero or several rows both make
					// the method return false.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdPartners", sUpdateExpr, "PartnerID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
						return false;
				}
			} else {
				//New
				if(!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/crm/partner/partner/tablePartners.xml", ref sFieldExpr, ref sValueExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdPartners", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				int lPartnerID = DataTypeFunctions.glCInt(sNewParentID);

				// A parent ID that converts to 0 leaves no address to attach the partner to, so
				// the insert is refused before any key is drawn.
				if (lPartnerID == 0) {
					sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern, AdressenID fehlt !");
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				if (sFieldExpr.bIsNotNullOrEmpty()) {
					// InStr returns 0 when the text is absent, and it matches anywhere in the
					// comma list. The creation columns are therefore appended only if the XML did
					// not already supply them, for example turning "Name" into
					// "Name,CreationDate".
					if (StringFunctions.InStr(1, sFieldExpr, "CreationDate", true) == 0) {
						sFieldExpr += ",CreationDate";
						sValueExpr += "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
					}

					if (StringFunctions.InStr(1, sFieldExpr, "CreationUser", true) == 0) {
						sFieldExpr += ",CreationUser";
						sValueExpr += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					}

					oUpdate.bReload = true;
				}

				if (sFieldExpr.bIsNotNullOrEmpty()) {
					// glGetNextRecordID
					//ggf. neue ID setzen
					string sNewRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdPartners"));
					// Example: next ID 17 and parent 5 give "INSERT INTO
					// tdPartners(PartnerID,AddressID,Name,CreationDate,CreationUser)VALUES
					// (17,5,...)". The values must stay in the same order as the columns.
					sSQL = "INSERT INTO tdPartners(PartnerID,AddressID," + sFieldExpr + ")VALUES (" + sNewRecordID + "," + lPartnerID + "," + sValueExpr + ")";
					// The new key is handed back to the caller only after exactly one row was
					// inserted.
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
