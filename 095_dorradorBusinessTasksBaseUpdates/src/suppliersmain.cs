/*
 * Saves a supplier record for an address into tdSuppliers. It then optionally raises a workflow
 * event describing the save. Both the update and insert paths validate the VAT number through
 * Common.bValidateVATNumber. They build SQL from the suppliers table definition, add audit
 * columns, and write through DataMethods2. For an existing supplier, uniqueness is checked against
 * its record ID. For a new one, uniqueness is checked only after the next key has been drawn,
 * using that key. When the edit came from BaseSuppliers, the supplier group, taxation and payment
 * conditions are passed to WorkflowEvents: event 600 for new records, and event 650, with the
 * original values, for changed ones.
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
	/// Updates einer Lieferanten-Adressein die Datenbank (Oberfläche 1)
	/// </summary>
	public class SuppliersMain : IBaseUpdate {

		/// <summary>
		///  Update einer Lieferanten-Adresse in die Datenbank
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

			//Daten packen
			if (oUpdate.sRecordID.bIsNotNullOrEmpty()) {
				//Prüfen, ob Eintrag schon vorhanden
				if (! Entities.gbCheckUnique(oClientInfo, "Suppliers", oUpdate.sRecordID, oUpdate.sXmlNewValues, ref sErrorMessage)) {
					// The uniqueness check here runs only for existing suppliers. New ones are
					// checked further down, once their key is known.
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				//Update
				if(!Common.bValidateVATNumber(oClientInfo, oUpdate))
					return false;

				// The VAT number has already been validated at this point. Building the expression
				// only compares and converts the XML values against the table definition.
				if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tablesuppliers.xml", ref sUpdateExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdSuppliers", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// This block only runs when some field changed. Without that guard the leading
				// comma of the audit columns would produce invalid SQL.
				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					sUpdateExpr += ",ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sUpdateExpr += ",ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

					// EU-Steuernummer verändert?
					string sEUVATNumberOrig = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtEUVATNumber", "");
					string sEUVATNumberNew = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEUVATNumber", "");
					// A changed EU VAT number clears EUVATCheckID, so any earlier check result no
					// longer applies to the new number. For example, changing "DE1" to "DE2" adds
					// ",EUVATCheckID=NULL" to the SET list.
					if(sEUVATNumberOrig != sEUVATNumberNew)
						sUpdateExpr += ",EUVATCheckID=NULL";

					oUpdate.bReload = true;
				}


				// Update ausführen
				if (sUpdateExpr.bIsNotNullOrEmpty()) {
					// Only exactly one updated row with this SupplierID counts as success.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdSuppliers", sUpdateExpr, "SupplierID=" + DataTypeFunctions.glCInt(oUpdate.sRecordID)) != 1)
						return false;
				}
			} else {
				//New
				if(!Common.bValidateVATNumber(oClientInfo, oUpdate))
					return false;

				if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tablesuppliers.xml", ref sFieldExpr, ref sValueExpr, ref sErrorMessage, true)) {
					sErrorMessage = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdSuppliers", sErrorMessage);
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}


				//AddressID muss vorhanden sein
				int lSupplierID = DataTypeFunctions.glCInt(oUpdate.sNewParentID);
				// The parent ID is stored as AddressID. A value converting to 0 stops the insert
				// before any key is drawn.
				if (lSupplierID == 0) {
					sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern, AdressenID fehlt !");
					oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}


				if(sFieldExpr.bIsNotNullOrEmpty()) {
					// Each creation column is added only if InStr finds no occurrence of its name
					// in the field list. The column and its value are appended in step to keep
					// both lists aligned.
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
					string sNewRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdSuppliers"));
					
					// Prüfen, ob Eintrag schon vorhanden
					if (!Entities.gbCheckUnique(oClientInfo, "Suppliers", sNewRecordID, oUpdate.sXmlNewValues, ref sErrorMessage)) {
						oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}
					
					// Example: key 21 and parent 9 give "INSERT INTO
					// tdSuppliers(SupplierID,AddressID,...)VALUES (21,9,...)".
					sSQL = "INSERT INTO tdSuppliers(SupplierID,AddressID," + sFieldExpr + ")VALUES (" + sNewRecordID + "," + lSupplierID + "," + sValueExpr + ")";
					if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
						oUpdate.sNewRecordID = sNewRecordID;
					else
						return false;
				}
			}


			// This block runs after either branch has finished without returning false, including
			// an update that changed nothing.
			if(oUpdate.sEditName == "BaseSuppliers") {		// Ereigniss für GroupWare nur, wenn Eingabe über Lieferantenobjekt (BaseSuppliers) geschieht.
				// Lieferant gespeichert - Ereigniss für GroupWare
				DynamicObject oData = new DynamicObject();
				oData.set_Prop("EntityName", "Suppliers");
				// For an update this is the existing key. For a new record it is replaced just
				// below by the key set after the insert.
				oData.set_Prop("RecordID", oUpdate.sRecordID);
				oData.set_Prop("SupplierGroup", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboSupplierGroup", ""));
				oData.set_Prop("Taxation", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboTaxation", ""));
				oData.set_Prop("PaymentConditions", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboPaymentConditions", ""));
				if(oUpdate.sRecordID.bIsNullOrEmpty()) {
					// oUpdate.sNewRecordID is set by this method only when the insert succeeded.
					// Otherwise the event carries whatever value the property already held.
					oData.set_Prop("RecordID", oUpdate.sNewRecordID);
					WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 600, oData);						// seit V 6.30
				} else {
					// The original values let the event handlers compare the old and new group,
					// taxation and payment conditions.
					oData.set_Prop("SupplierGroupOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboSupplierGroup", ""));
					oData.set_Prop("TaxationOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboTaxation", ""));
					oData.set_Prop("PaymentConditionsOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboPaymentConditions", ""));
					WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 650, oData);						// seit V 6.30
				}
			}

			return true;
		}

	}
}
