/*
 * Saves a representative record for an address into tdRepresentatives. It branches on whether
 * oUpdate already has a record ID. After a shared uniqueness check, it builds an UPDATE or INSERT
 * from the XML values and the representatives table definition, adds change or creation audit
 * columns, and writes through DataMethods2. On insert the parent ID becomes AddressID and the
 * allocated key is returned in oUpdate.sNewRecordID. Here the parent ID is checked only after the
 * creation columns have been appended.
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
	/// Updates einer Vertreter-Adresse in die Datenbank
	/// </summary>
	public class Representatives : IBaseUpdate {

		/// <summary>
		///  Update einer Vertreter-Adresse in die Datenbank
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

			// The uniqueness check covers both branches. For a new record it receives the
			// still-empty record ID.
			if(!Entities.gbCheckUnique(oClientInfo, "Representatives", oUpdate.sRecordID, oUpdate.sXmlNewValues, ref sErrorMessage)) {
				oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			if (oUpdate.sRecordID.bIsNotNullOrEmpty()) {
				//Update
				if(!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tablerepresentatives.xml", ref sUpdateExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdRepresentatives", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// Audit columns and bReload follow only from a non-empty SET list, so a save with
				// no changed fields writes nothing.
				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					sUpdateExpr += ", ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sUpdateExpr += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					oUpdate.bReload = true;
				}

				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					// The update must touch exactly one row with RepresentativeID equal to the
					// converted record ID, otherwise false is returned.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdRepresentatives", sUpdateExpr, "RepresentativeID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
						return false;
				}
			} else {
				//New
				if(!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tablerepresentatives.xml", ref sFieldExpr, ref sValueExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdRepresentatives", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}


				if (sFieldExpr.bIsNotNullOrEmpty()) {
					// The test is a substring search in the comma list, and a result of 0 means
					// the XML did not supply the column. The column and its value are appended
					// together to keep both lists aligned.
					if (StringFunctions.InStr(1, sFieldExpr, "CreationDate", true) == 0) {
						sFieldExpr += ",CreationDate";
						sValueExpr += "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
					}

					if (StringFunctions.InStr(1, sFieldExpr, "CreationUser", true) == 0) {
						sFieldExpr += ",CreationUser";
						sValueExpr += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
					}

					// bReload is set here, before the parent-ID test below. A save rejected for a
					// missing parent therefore still leaves bReload set to true.
					oUpdate.bReload = true;
				}

				// The parent ID is the address the representative belongs to. If it converts to 0,
				// no AddressID is available, so the save stops with an error.
				int lPartnerID = DataTypeFunctions.glCInt(sNewParentID);
				if (lPartnerID == 0) {
					sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern, AdressenID fehlt !");
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}
				if(sFieldExpr.bIsNotNullOrEmpty()) {
					// glGetNextRecordID
					//ggf. neue ID setzen
					string sNewRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdRepresentatives"));
					// Example: key 8 and parent 3 produce "INSERT INTO
					// tdRepresentatives(RepresentativeID,AddressID,...)VALUES (8,3,...)", followed
					// by the built values in column order.
					sSQL = "INSERT INTO tdRepresentatives(RepresentativeID,AddressID," + sFieldExpr + ")VALUES (" + sNewRecordID + "," + lPartnerID + "," + sValueExpr + ")";
					// Only a single inserted row counts as success, and only then is the new key
					// handed back.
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
