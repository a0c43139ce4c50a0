/*
 * Saves the contact rows of an address page, which the dialog XML holds as numbered elements such
 * as ContactID_R0, ContactMatchcode_R0 and ContactDeleteFlag_R0. First the edit name decides how
 * the record ID becomes an AddressID: it is taken directly for addresses and looked up in the
 * customer, prospect, supplier or representative table otherwise. Then both XML documents are
 * loaded and the rows are scanned by index. Each row is inserted, updated or deleted in tdContacts
 * according to its ID, delete flag and matchcode, with every statement restricted to the resolved
 * AddressID. The first failing row stops processing and returns false.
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
// Klasse : Contacts
//
// Update-Routine für Tabelle tdContacts
// ------------------------------------------------------------

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
	public class Contacts : IBaseUpdate
    {
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
		{
			int lIDValue;
			string sErrMsg;
			int lCount;
			int lMaxCount;
			int lPageIndex;
			string sExpr;
			string sFields, sValues;
			XmlDocument oOldDoc, oNewDoc;
			XmlNode oNewNodeList, oOldNodeList;
			sErrMsg = "";
			sExpr = "";
			sFields = "";
			sValues = "";

			// Ermitteln der tatsächlichen Identität
			lIDValue = DataTypeFunctions.glCInt(Extensions.bIsNotNullOrEmpty(oUpdate.sRecordID) ? oUpdate.sRecordID : oUpdate.sNewRecordID);
			switch (oUpdate.sEditName)
				{
				case "BaseAddresses":
					break;

				case "BaseCustomers":
					lIDValue = DataMethods.glGetDBValue(oClientInfo, "AddressID", 
						"tdCustomers", "CustomerID=" + lIDValue, 
						0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;

				case "BaseProspects":
					lIDValue = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdProspects", 
						"ProspectID=" + lIDValue, 
						0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;

				case "BaseSuppliers":
					lIDValue = DataMethods.glGetDBValue(oClientInfo, "AddressID", 
						"tdSuppliers", "SupplierID=" + lIDValue, 
						0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;

				case "BaseRepresentatives":
					lIDValue = DataMethods.glGetDBValue(oClientInfo, "AddressID", 
						"tdRepresentatives", "RepresentativeID=" + lIDValue, 
						0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;

				default:
					sErrMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
						"Fehler in UpdateAddressContacts: BaseEditName unbekannt!");
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
				}

			// Stops before any contact row is touched when no AddressID could be resolved, whether
			// from the record ID itself or from the lookup.
			if (lIDValue == 0)
				{
				sErrMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
					"Interner Fehler beim Speichern! - Keine AddressID angegeben!");
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
				}

			// Ermitteln der Seitenposition
			lPageIndex = DataMethods.glGetDBValue(oClientInfo, "PageIndex", "tsBaseEditPages"
				, "BaseEditName=" + oUpdate.sEditName.gs2Sql() + 
				" AND PageASP='Addresses/AddressesContacts.asp'",	
				0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Both value sets are converted from dialog form once and reused for every row, both
			// for reading nodes and for the per-row expression builders.
			string sOrigValues = XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlOrigValues);
			string sNewValues = XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlNewValues);
            // Load XML documents
			oNewDoc = new XmlDocument();
			if (!oNewDoc.loadXML(sNewValues))
			{
				sErrMsg = oNewDoc.parseError.reason;
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
			}
            oOldDoc = new XmlDocument();
			if (!oOldDoc.loadXML(sOrigValues))
			    {
				sErrMsg = oOldDoc.parseError.reason;
				oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;
			    }
			oNewNodeList = oNewDoc.documentElement;
			oOldNodeList = oOldDoc.documentElement;
			// The scan limit grows as rows are processed: each inserted or updated row at index n
			// sets it to n + 10. For example, with rows 0 to 3 present, row 3 sets the limit to
			// 13, so the loop also reads rows 4 to 12, finds them empty and ends. Deleted rows and
			// skipped new rows do not extend it.
			lMaxCount = 10;
			for (lCount = 0; 
                lCount < lMaxCount;
				lCount++)
				{
				string sID;
				string sDeleteFlag;
				string sMatchcode;
				sID = "";
				sDeleteFlag = "";
				sMatchcode = "";
				// When a row element is absent the read fails and the catch leaves the value
				// empty. This is how rows past the dialog's last row end up skipped.
				try { 
					sID = oNewNodeList.selectSingleNode("ContactID_R" + lCount).text; } 
				catch {}
				try { 
					sDeleteFlag = oNewNodeList.selectSingleNode("ContactDeleteFlag_R" + lCount).text; } 
				catch {}
				try { 
					sMatchcode = oNewNodeList.selectSingleNode("ContactMatchcode_R" + lCount).text; } 
				catch {}
				// An empty ID or "0" marks a row that is not yet in the database.
				if (Extensions.bIsNullOrEmpty(sID) || sID == "0")
					{
					// maybe insert of a new record
					if (Extensions.bIsNotNullOrEmpty(sDeleteFlag))
						{ oUpdate.bReload = true;}
					else if (Extensions.bIsNotNullOrEmpty(sMatchcode))
						{
						lMaxCount = lCount + 10;
						if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, sNewValues,
							oUpdate.sAppPath + "/ie50/base/addresses/tablecontactsAddr.xml",
							ref sFields, ref sValues, ref sErrMsg, false, lCount))
							{ 
							oClientInfo.oErrors.bAdd(0, sErrMsg, "", 
								dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
							return false; 
							}
						if (Extensions.bIsNotNullOrEmpty(sFields))
							{
							// The built list carries the Contact-prefixed names, and these
							// replacements turn them into the tdContacts columns Matchcode,
							// Department and PhoneNr.
							sFields = StringFunctions.Replace(sFields, "ContactMatchcode", "Matchcode", true); 
							sFields = StringFunctions.Replace(sFields, "ContactDepartment", "Department", true);
							sFields = StringFunctions.Replace(sFields, "ContactPhoneNr", "PhoneNr", true);
							sID = DataTypeFunctions.gsCStr(dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdContacts"));
							sExpr = "INSERT INTO tdContacts(AddressID,ContactID,"
								+ sFields + ")" + "VALUES (" + lIDValue + "," + sID + "," + sValues + ")";
							if (DataMethods2.glDBExecute(oClientInfo, sExpr) == 1)
								{ oUpdate.bReload = true;} else { return false; }
							}
						}
					}
				else
					{
					// An existing row must keep a matchcode unless it is being deleted. The
					// message numbers rows from 1, so index 0 is reported as row 1.
					if (Extensions.bIsNullOrEmpty(sMatchcode) && Extensions.bIsNullOrEmpty(sDeleteFlag))
						{
						oClientInfo.oErrors.bAdd(0, StringFunctions.Replace(
							dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
							"Bitte geben Sie einen Matchcode für den Ansprechpartner $1 an!"),"$1",
							DataTypeFunctions.gsCStr((lCount+1)),true), "",
							dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
						return false;
						}
					if (Extensions.bIsNotNullOrEmpty(sDeleteFlag))
						{
						// The delete matches only when the contact also belongs to the resolved
						// address.
						DataMethods2.glDBDelete(oClientInfo, "tdContacts", 
							"ContactID=" + DataTypeFunctions.glCInt(sID) 
							+ " AND AddressID=" + lIDValue); 
						oUpdate.bReload = true;
						}
					else
						{
						lMaxCount = lCount + 10;
						if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, 
							sOrigValues, sNewValues,
							oUpdate.sAppPath + "/ie50/base/addresses/tablecontactsAddr.xml", 
							ref sFields, ref sErrMsg, false, lCount))
							{
							oClientInfo.oErrors.bAdd(0, sErrMsg, "", 
								dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
							return false; 
							}
						// The update expression comes back in sFields. It is renamed the same way
						// as for inserts and must affect exactly one row.
						if (Extensions.bIsNotNullOrEmpty(sFields))
							{
							sFields = StringFunctions.Replace(sFields, "ContactMatchcode", "Matchcode", true);
							sFields = StringFunctions.Replace(sFields, "ContactDepartment", "Department", true);
							sFields = StringFunctions.Replace(sFields, "ContactPhoneNr", "PhoneNr", true);
							if (DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sFields, 
								"ContactID=" + DataTypeFunctions.glCInt(sID) 
								+ " AND AddressID=" + lIDValue) != 1) return false;
							}
						}
					}
				}
			return true;
			}
		}
}
