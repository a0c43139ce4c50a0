/*
 * Records what changed when a base-edit page is saved. It finds the entity and record, then treats
 * an empty record ID as "New" and anything else as "Change". For each template named in
 * GeneralTemplate, it compares the original and new value XML and appends the changed fields, new
 * values and old values to three parallel lists separated by "$;$". It raises a "ChangeLog"
 * before-event carrying these lists. Then LogType decides the writes: 0 writes nothing, 1 writes a
 * tsChangeLog header only, and any other value also writes one tsChangeLogValues row per field.
 */
#region Imports

using System;
using System.Linq;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using wfControl2 = dorrador.Sys.Data.DataTools;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.General
{
	public class ChangeLog: IBaseUpdate
	{
		#region IBaseUpdate Members

		public bool gbBaseUpdate( ClientInfo oClientInfo, BaseUpdateInfo oUpdate )
		{
			// General-Template, Log-Typ, Entity-ID und -Beschreibung bestimmen
			string sGeneralTemplate = "";
			string sFields = "";
			string sOldValues = "";
			string sNewValues = "";
			string sListFields = "";
			string sListValues = "";
			string sListOldValues = "";
			string[] saGeneralTemplate;
			string sMsg;
			string sXmlOrigValues;
			string sSqlCmd;
			bool bJump = false;

			// Ermittlung des General-Templates
			string sEntity = DataMethods.gsGetDBValue( oClientInfo, "GeneralTable", "tsBaseEditUpdates",
													   "BaseEditName=" + oUpdate.sEditName.gsStr2Sql()
													   + " AND PageIndex=" + oUpdate.lPageIndex,
													   "",
													   wfEnumDataSources.wfDataSourceData );
			// If the page has its own GeneralTable, that entity is logged, and bJump makes the
			// record ID come from the parent ID instead of the record ID.
			if ( sEntity.bIsNullOrEmpty() )
				sEntity = DataMethods.gsGetDBValue( oClientInfo, "EntityName", "tsBaseEdit",
													"BaseEditName=" + oUpdate.sEditName.gsStr2Sql(),
													"",
													wfEnumDataSources.wfDataSourceData );
			else
				bJump = true;
			int lEntityID = DataMethods.glGetDBValue( oClientInfo, "EntityID", "tsEntities",
													  "EntityName=" + sEntity.gsStr2Sql(), 0,
													  wfEnumDataSources.wfDataSourceData );

			// A missing tsChangeLogTables row also yields 0, which later means no log is written.
			int lLogType  = DataMethods.glGetDBValue(oClientInfo, "LogType", "tsChangeLogTables", 
												"EntityID=" + lEntityID, 0, wfEnumDataSources.wfDataSourceData);

			int    lActionType;
			int    lEntityRecordID;
			string sActionType;
			if ( oUpdate.sRecordID.bIsNullOrEmpty() ) {

				lActionType = 0;
				if ( bJump )
					lEntityRecordID = oUpdate.sNewParentID.glCInt();
				else
					lEntityRecordID = oUpdate.sNewRecordID.glCInt();
				sActionType = "New";
			}
			else {

				lActionType = 1;
				if ( bJump )
					lEntityRecordID = oUpdate.sParentID.glCInt();
				else
					lEntityRecordID = oUpdate.sRecordID.glCInt();
				sActionType = "Change";
			}


			#region Read Entity Description

			// An empty description becomes a translated placeholder in parentheses, and a longer
			// one is cut to 30 characters; a 45-character name is stored as its first 30.
			string sEntityName = Entities.gsGetEntityDesc( oClientInfo, sEntity, lEntityRecordID, 1 );

			if ( sEntityName.bIsNullOrEmpty() )
				sEntityName = "(" + Dictionary.gsTranslate( oClientInfo, "leer" ) + ")";
			else if ( sEntityName.Len() > 30 )
				sEntityName = sEntityName.Left( 30 );

			#endregion

			#region Read General Template

			sGeneralTemplate = DataMethods.gsGetDBValue( oClientInfo, "GeneralTemplate", "tsBaseEditUpdates",
														 "BaseEditName=" + oUpdate.sEditName.gsStr2Sql()
														 + " AND PageIndex=" + oUpdate.lPageIndex,
														 "",
														 wfEnumDataSources.wfDataSourceData );
			if ( sGeneralTemplate.bIsNullOrEmpty() ) {

				sMsg = Dictionary.gsTranslate( oClientInfo,
											   "Interner Fehler beim Speichern des Log (General Template fehlt) !" );
				oClientInfo.oErrors.bAdd( 0, sMsg, "", wfEnumErrorTypes.wfErrorTypeError, 0 );
				return false;

			}

			// Several template files may be listed, separated by ";", and each is resolved under
			// sAppPath + "/ie50/".
			saGeneralTemplate = StringFunctions.Split( sGeneralTemplate, ";" );
			TableDef objTableDef;

			for ( int i = 0; i <= BasicFunctions.UBound(saGeneralTemplate); i++ ) {

				sGeneralTemplate = oUpdate.sAppPath + "/ie50/" + saGeneralTemplate[ i ];

				// A new record has no original values, so it is compared against an empty Values
				// element.
				if ( lActionType == 0 )
					sXmlOrigValues = "<Values></Values>";
				else
					sXmlOrigValues = oUpdate.sXmlOrigValues;


				#region Difference-Xml

				// Template holen
				objTableDef = new TableDef();
				if ( !objTableDef.bInit( oClientInfo, sGeneralTemplate ) ) {

					sMsg = Dictionary.gsTranslate( oClientInfo,
												   "Interner Fehler beim Speichern des Log (Templateermittlung)!" );
					oClientInfo.oErrors.bAdd( 0, sMsg, "", wfEnumErrorTypes.wfErrorTypeError, 0 );
					return false;

				}

				// DifferenzXml bilden
				if ( !wfControl2.gbGetChangeValues( sXmlOrigValues, oUpdate.sXmlNewValues,
													objTableDef.goGetTableDefXml(), ref sListFields, ref sListValues,
													ref sListOldValues, true ) ) {

					sMsg = Dictionary.gsTranslate( oClientInfo,
												   "Interner Fehler beim Speichern des Log (Datenermittlung)!" );
					oClientInfo.oErrors.bAdd( 0, sMsg, "", wfEnumErrorTypes.wfErrorTypeError, 0 );
					return false;

				}

				// "$;$" is placed between the field lists of two templates and added to both value
				// lists at the same point, so the three lists keep their positions in step.
				if ( sFields.bIsNotNullOrEmpty() && sListFields.bIsNotNullOrEmpty() ) {
					sFields += "$;$";
					sNewValues += "$;$";
					sOldValues += "$;$";
				}
				sFields += sListFields;

				sNewValues += sListValues;

				sOldValues += sListOldValues;

				#endregion

			}

			#endregion

			// If no template produced a changed field, the method reports success without raising
			// the event or writing anything.
			if ( sFields.bIsNullOrEmpty() )
				return true;

			#region Raise Event

			DynamicObject oObj = new DynamicObject();
			oObj.set_Prop( "Entity", sEntity );
			oObj.set_Prop( "RecordID", lEntityRecordID );
			oObj.set_Prop( "Fields", sFields );
			oObj.set_Prop( "OldValues", sOldValues );
			oObj.set_Prop( "NewValues", sNewValues );

			// Raised before the LogType check, so subscribers see changes even for entities that
			// are not logged.
			SysEvents.gbRaiseBeforeEventObject( oClientInfo, "ChangeLog", sActionType, sEntity, oObj );

			#endregion

			if ( lLogType == 0 )
				return true;

			// This ID links the header row to all its value rows.
			int lLogID = RecordID.glGetNextRecordID( oClientInfo, "tsChangeLog" );

			#region Insert in tsChangeLog

			sSqlCmd = "INSERT INTO tsChangeLog(LogID,EntityID,RecordID,ChangeDate,UserName,ChangeType,RecordDesc) " +
					  " VALUES (" + lLogID + "," +
					  lEntityID + "," +
					  lEntityRecordID + "," +
					  DataTools.gsDateTime2Sql(DateTime.Now) + "," +
					  oClientInfo.oClientProperties.sCurrentUser.gsStr2Sql() + "," +
					  lActionType + "," +
					  sEntityName.gsStr2Sql() + ")";
			DataMethods2.glDBExecute( oClientInfo, sSqlCmd );

			#endregion

			#region Insert in tsChangeLogValues

			if ( lLogType == 1 )
				return true;

			string[] saFields = StringFunctions.Split( sFields, "$;$" );
			// Appending one separator per character of sFields ensures the value arrays have at
			// least as many entries as saFields, even when trailing values are empty. This keeps
			// the index below within range.
			sNewValues += string.Concat( Enumerable.Repeat( "$;$", sFields.Length ) );
			string[] saNewValues = StringFunctions.Split( sNewValues, "$;$" );

			sOldValues += string.Concat( Enumerable.Repeat( "$;$", sFields.Length ) );
			string[] saOldVAlues = StringFunctions.Split( sOldValues, "$;$" );

			// Field names and values are cut to these lengths with Left before quoting.
			int lFieldNameLen  = ChangeLogMethods.mlGetFieldNameLen( oClientInfo );
			int lFieldValueLen = ChangeLogMethods.mlGetFieldValueLen( oClientInfo );

			for ( int i = 0; i <= BasicFunctions.UBound(saFields); i++ ) {

				// The comparison is case-insensitive, and both the old and new values are masked.
				if ( StringFunctions.LCase( saFields[ i ] ) == "password" ) {

					saNewValues[ i ] = "********";
					saOldVAlues[ i ] = "********";

				}

				// Eintrag in tsChangeLogValues
				sSqlCmd = "INSERT INTO tsChangeLogValues(LogID,FieldName,ValueOld,ValueNew) " +
						  "VALUES(" + lLogID + "," +
						  saFields[ i ].Left( lFieldNameLen ).gsStr2Sql() + "," +
						  saOldVAlues[ i ].Left( lFieldValueLen ).gsStr2Sql() + "," +
						  saNewValues[ i ].Left( lFieldValueLen ).gsStr2Sql() + ")";

				DataMethods2.glDBExecute( oClientInfo, sSqlCmd );

			}

			#endregion

			// OK
			return true;
		}

		#endregion

	}
}
