/*
 * Saves one page of a base edit form to the table set for it in tsBaseEditUpdates, either updating
 * the existing row or inserting a new one. gbBaseUpdate reads the page's template, table, index
 * and auto-field settings. It builds the SQL column and value lists from the XML values through
 * TableDefFunctions and runs the statement through DataMethods2. mbCheckUnique is called before
 * the write with the number-format check and again after it without; either failure stops the
 * save. Every failure adds a translated message to oClientInfo.oErrors and returns false.
 */
using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.General
{
	/// <summary>
	/// Holds no fields: every value it uses comes from the ClientInfo and BaseUpdateInfo passed
	/// into each call.
	/// </summary>
	public class General : IBaseUpdate
	{
		/// <summary>
		/// Returns true when the row was written or when there was nothing to write. After a
		/// successful insert, oUpdate.sNewRecordID holds the key used, and bReload is set whenever
		/// change or creation stamps were added.
		/// </summary>
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
		{
			string sRecordID;
			Recordset rsTable;
			string sTable;
			string sEditName;
			string sMsg = string.Empty;
			int lCount;
			string sUpdateFields = string.Empty;
			string sSelect = string.Empty;
			string sNewFields = string.Empty;
			string sTempRecordID;
			string sXmlNewDoc;
			bool bConstraintError = false;

			// RecordID lesen
			sRecordID = oUpdate.sRecordID;
			// A record ID in either field selects the update path; the row is inserted only when
			// both are empty.
			if (sRecordID.bIsNullOrEmpty()) sRecordID = oUpdate.sNewRecordID;

			// Werte aus tsBaseEditUpdates lesen
			sEditName = oUpdate.sEditName;
			// Settings are keyed by edit name and page index, so each page of an edit can target
			// its own table and template.
			rsTable = DataMethods.grsGetDBRecordset(oClientInfo, "GeneralTemplate,GeneralTable,GeneralIndex,GeneralIndexType,GeneralIndexAuto,ChangeDateAuto,GeneralDataSource", "tsBaseEditUpdates", "BaseEditName=" + sEditName.gs2Sql() + " AND PageIndex=" + oUpdate.lPageIndex.ToString(),"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// A missing settings row for this page is reported as an internal error, not treated
			// as nothing to save.
			if (rsTable.EOF)
			{
				sMsg = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern (General Template fehlt) !");
				oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}
			sTable = rsTable.get_Fields("GeneralTable").sValue;
			// The data source set for the page; the update, the insert and the next-ID lookup all
			// run against it.
			var sDatasourceConstraintError = (PublicEnums.wfEnumDataSources)rsTable.get_Fields("GeneralDataSource").lValue;

			// alles gut => Änderungen in DB SQL-Tabelle schreiben

			// Eintrag existiert schon => Änderungen holen und updaten
			if (sRecordID.bIsNotNullOrEmpty())
			{
				// Uppdateanweisung bauen

				// es gibt noch keine Recordid
				if (oUpdate.sRecordID.bIsNullOrEmpty())
				{
					// With only sNewRecordID set, the new values are compared against an empty
					// values document instead of stored original values.
					if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, "<values></values>", oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/" + rsTable.get_Fields("GeneralTemplate").sValue, ref sUpdateFields, ref sMsg, true))
					{
						sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, sTable, sMsg);
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}
				}

				// Recordid ist vorhanden
				else if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/" + rsTable.get_Fields("GeneralTemplate").sValue, ref sUpdateFields, ref sMsg, true))
				{
					sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, sTable, sMsg);
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;

				}

				// Unique-Check the Template entsprechend Unique-Flag
				if (!mbCheckUnique(oClientInfo, oUpdate, rsTable.get_Fields("GeneralTemplate").sValue, ref sMsg, true))
				{
					// sMsg was filled by mbCheckUnique, which ran with the number-format check on,
					// so a number such as '1000*' is rejected before any write.
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// Updateanweisung ausführen
				if (sUpdateFields.bIsNotNullOrEmpty())
				{
					// Datenbankzuordnung
					string sEntity = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsBaseEdit", "BaseEditName=" + sEditName.gs2Sql(),"", PublicEnums.wfEnumDataSources.wfDataSourceData);
					// When the edit sets NoDefaultClause, the entity's default clause is dropped
					// and the WHERE clause holds only the key condition.
					var noDefault = DataMethods.gbGetDBValue(oClientInfo, "NoDefaultClause", "tsBaseEdit", "BaseEditName=" + sEditName.gs2Sql(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
					string sDBDefaultClause;
					if (noDefault) sDBDefaultClause = ""; 
					else 
					sDBDefaultClause = DataMethods.gsGetDBValue(oClientInfo, "DBDefaultClause", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

					string sDBTableName = DataMethods.gsGetDBValue(oClientInfo, "DBTableName", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (sTable.Trim().ToLower() != sDBTableName.Trim().ToLower()) sDBDefaultClause = ""; // Datenbankvorgabe der Stammtabelle nur bei Stammtabelle ermitteln
					// Placeholders take the client's database, user, division number and language.
					// Example: 'Division=$Division$' for division 3, index ID of type 1 and record
					// '42' ends as 'Division=3 AND ID=42'.
					sDBDefaultClause = StringFunctions.Replace(sDBDefaultClause, "$Database$", oClientInfo.oClientProperties.get_sCurrentDatabase(false), true);
					sDBDefaultClause = StringFunctions.Replace(sDBDefaultClause, "$User$", oClientInfo.oClientProperties.sCurrentUser, true);
					sDBDefaultClause = StringFunctions.Replace(sDBDefaultClause, "$Division$", oClientInfo.oClientProperties.lDivisionNr, true);
					sDBDefaultClause = StringFunctions.Replace(sDBDefaultClause, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage, true);
					// AND is appended only when a clause remains, so an empty default clause
					// leaves just the key condition.
					if (sDBDefaultClause.bIsNotNullOrEmpty()) sDBDefaultClause = sDBDefaultClause + " AND ";

					// AND Bedingung bauen
					switch (rsTable.get_Fields("GeneralIndexType").lValue)
					{
						// Type 0 keys are compared as quoted strings.
						case 0:
							sDBDefaultClause = sDBDefaultClause + rsTable.get_Fields("GeneralIndex").sValue + "=" + DataTools.gsStr2Sql(sRecordID);
							break;
						// Type 1 keys are converted to an integer and written unquoted.
						case 1:
							sDBDefaultClause = sDBDefaultClause + rsTable.get_Fields("GeneralIndex").sValue + "=" + DataTypeFunctions.glCInt(sRecordID);
							break;
					}

					// ChangeDate und ChangeUser updaten
					if (rsTable.get_Fields("ChangeDateAuto").lValue != 0)
					{
						// Any nonzero ChangeDateAuto stamps the change date and user on every
						// update, and bReload is set on the update info.
						sUpdateFields = sUpdateFields + ", ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
						sUpdateFields = sUpdateFields + ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
						oUpdate.bReload = true;
					}


					// Errors are cleared first so that any entry found afterwards came from this
					// update call.
					oClientInfo.oErrors.bClear();
					sNewFields = "";
					try
					{
							// The exception message is kept in sNewFields, which has no other use
							// on this path; a non-empty value marks the failure.
							lCount = DataMethods2.glDBUpdate(oClientInfo, sTable, sUpdateFields, sDBDefaultClause, sDatasourceConstraintError);
					}
					catch (Exception e)
					{
						sNewFields = e.Message;
					}
					if (sNewFields.bIsNotNullOrEmpty())
					{
						// A first error entry with the text 'PrimaryKey' is read as a duplicate
						// key and replaced by one translated message; any other failure reports
						// the exception text.
						if (oClientInfo.oErrors.lCount()>0) bConstraintError = oClientInfo.oErrors.oItem(0).sText == "PrimaryKey";
						if (bConstraintError)
						{
							oClientInfo.oErrors.bClear();
							sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern: Ein Datensatz mit diesem Schlüssel existiert bereits!");
						}
						else sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten!") + " " + sNewFields;
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}

					// Unique-Check the Template entsprechend Unique-Flag
					if (!mbCheckUnique(oClientInfo, oUpdate, rsTable.get_Fields("GeneralTemplate").sValue, ref sMsg, false))
					{
							// This second check runs after the write, without the number-format
							// test.
							oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
							return false;
					}
				}
			}


			// gibt es noch nicht => neu einfügen
			else
			{
				// On this path sNewFields receives the column list and sUpdateFields the matching
				// value list, in the same order.
				if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/" + rsTable.get_Fields("GeneralTemplate").sValue, ref sNewFields, ref sUpdateFields, ref sMsg, true))
				{
					sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, sTable, sMsg);
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;

				}

				// Unique-Check the Template entsprechend Unique-Flag
				if (!mbCheckUnique(oClientInfo, oUpdate, rsTable.get_Fields("GeneralTemplate").sValue, ref sMsg, true))
				{
					// As on the update path, uniqueness and number format are checked before
					// anything is written.
					oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				// An empty column list writes nothing, and the method still returns true.
				if (sNewFields.bIsNotNullOrEmpty())
				{
					// default ChangeDate und ChangeUser einfügen
					if (rsTable.get_Fields("ChangeDateAuto").lValue != 0)
					{
						// A stamp column is added only if the column list does not already contain
						// its name, so values entered on the form are kept. Column and value are
						// appended as a pair to keep both lists aligned.
						if (StringFunctions.InStr(1, sNewFields, "CreationDate", true) == 0)
						{
							sNewFields = sNewFields + ",CreationDate";
							sUpdateFields = sUpdateFields + "," + DataTools.gsDateTime2Sql(DateTime.Now);
						}
						if (StringFunctions.InStr(1, sNewFields, "CreationUser", true) == 0)
						{
							sNewFields = sNewFields + ",CreationUser";
							sUpdateFields = sUpdateFields + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
						}
						// ChangeDateAuto 2 also fills ChangeDate and ChangeUser on insert; other
						// nonzero values add only the creation stamps.
						if (rsTable.get_Fields("ChangeDateAuto").lValue == 2)
						{
							if (StringFunctions.InStr(1, sNewFields, "ChangeDate", true) == 0)
							{
								sNewFields = sNewFields + ",ChangeDate";
								sUpdateFields = sUpdateFields + "," + DataTools.gsDateTime2Sql(DateTime.Now);
							}
							if (StringFunctions.InStr(1, sNewFields, "ChangeUser", true) == 0)
							{
								sNewFields = sNewFields + ",ChangeUser";
								sUpdateFields = sUpdateFields + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
							}
						}
						oUpdate.bReload = true;
					}

					// Indexfeld füllen falls automatisch gewünscht
					if (rsTable.get_Fields("GeneralIndexAuto").lValue != 0)
					{
						// With GeneralIndexAuto the key comes from RecordID.glGetNextRecordID and
						// goes first in both lists. Example: index ID, next ID 17, columns
						// Name,Code and values 'A','B' give INSERT INTO T(ID,Name,Code)VALUES
						// (17,'A','B').
						sRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, sTable, sDatasourceConstraintError));
						sSelect = "INSERT INTO " + sTable + "(" + rsTable.get_Fields("GeneralIndex").sValue + "," + sNewFields + ")VALUES (" + sRecordID + "," + sUpdateFields + ")";

					}

					// Indexnummer aus den neuen Werten lesen
					else
					{
						// Otherwise the key is read from the entered values, under the index
						// field's name in the converted XML, and the lists are used as built.
						sXmlNewDoc = XmlFunctions.gsXmlConvertFromDialog(oUpdate.sXmlNewValues);
						sRecordID = XmlFunctions.gsGetXMLText(sXmlNewDoc, rsTable.get_Fields("GeneralIndex").sValue, "");
						sSelect = "INSERT INTO " + sTable + "(" + sNewFields + ")VALUES (" + sUpdateFields + ")";
					}

					// Cleared for the same reason as before the update, so error item 0 belongs to
					// this insert.
					oClientInfo.oErrors.bClear();
					sTempRecordID = "";
					try
					{
						lCount = DataMethods2.glDBExecute(oClientInfo, sSelect, sDatasourceConstraintError);
					}
					catch (Exception e)
					{
						sTempRecordID = e.Message;
					}
					// sNewRecordID is set only on success, so the unique check below and the
					// caller see the new key.
					if (sTempRecordID.bIsNullOrEmpty()) // keine Fehler aufgetreten
						oUpdate.sNewRecordID = sRecordID;
					else
					{
						if (oClientInfo.oErrors.lCount()>0) bConstraintError = oClientInfo.oErrors.oItem(0).sText == "PrimaryKey";
						if (bConstraintError)
						{
							oClientInfo.oErrors.bClear();
							sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern: Ein Datensatz mit diesem Schlüssel existiert bereits!");
						}
						else sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten !") + " " + sTempRecordID;
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}

					// Unique-Check the Template entsprechend Unique-Flag
					if (!mbCheckUnique(oClientInfo, oUpdate, rsTable.get_Fields("GeneralTemplate").sValue, ref sMsg, false))
					{
						oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}
				}
			}
		return true;
		}



		// Checkt die Unique-Felder des Templates
		private bool mbCheckUnique(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, string sTemplate, ref string sMsg, bool bCheckNumberFormat)
		{
			// Returns false with sMsg set when a check fails. With bCheckNumberFormat false, only
			// the unique flags of the template fields are checked.
			string sEntity;
			string sRecordID;
			string sField;
			string value;
			TableDef TableDef = new TableDef();
			// If the template cannot be loaded, the check fails without setting sMsg, so the
			// caller reports whatever sMsg already held.
			if (!TableDef.bInit(oClientInfo, oUpdate.sAppPath + "/ie50/" + sTemplate)) return false;

			sEntity = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsBaseEdit", "BaseEditName=" + oUpdate.sEditName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (sEntity.bIsNullOrEmpty())
			{
				sMsg = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern (Unique: Entity fehlt) !");
				return false;
			}
			// The same record ID the save uses, so after an insert the new key is passed to each
			// field check.
			sRecordID = oUpdate.sRecordID;
			if (sRecordID.bIsNullOrEmpty()) sRecordID = oUpdate.sNewRecordID;
			foreach (TableDefField Field in TableDef.Fields)
			{
				// Values are read from the XML element 'txt' plus the field name. An empty value
				// skips the check only when lUnique is 2; for other nonzero flags it is checked
				// like any value.
				if (Field.lUnique != 0)
				{
					sField = Field.sName;
					value = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txt" + sField, "");
					if (value.bIsNullOrEmpty())
					if (Field.lUnique == 2)
					{
						continue;
					}
				    if (!Entities.gbCheckUniqueField(oClientInfo, sEntity, sRecordID, sField, value, ref sMsg))
						return false;
				}
			}
		
			// Only the calls made before the write go on to the number-format check.
			if (bCheckNumberFormat == false)
				return true;


			// Es greift nur bei External- oder UniqueField

			// Entity-RecordSet
			Recordset rsEntity = DataMethods.grsGetDBRecordset(oClientInfo, "DBIndexField,DBIndexFieldType,ExternalIndexField,DBTableName,Datasource,UniqueField", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntity), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
		    // An entity without a tsEntities row passes.
		    if (rsEntity.EOF)
				return true;

			// UniqueField takes precedence; ExternalIndexField is used only when UniqueField is
			// empty.
			if (rsEntity.get_Item("UniqueField").sValue.bIsNullOrEmpty())
				sField = rsEntity.get_Fields("ExternalIndexField").sValue;
			else sField = rsEntity.get_Fields("UniqueField").sValue;
			value = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txt" + sField, "");
			if (value.bIsNullOrEmpty())
				return true;
			// A trailing '*', as in '1000*', is rejected only when the entity's number format is
			// marked Numeric; empty values have already passed.
			if (StringFunctions.Right(value, 1) == "*")
			{
				if (DataMethods.gbGetDBValue(oClientInfo, "Numeric", "tdBaseNumberFormats", "EntityName=" + DataTools.gsStr2Sql(sEntity), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
				{
					sMsg = Dictionary.gsTranslate(oClientInfo, "Keine gültige Nummer angegeben");
					return false;
				}
			}
		    return true;
		}
	}
}
