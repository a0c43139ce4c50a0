/*
 * Deletes the address that belonged to a just-deleted record, but only if nothing else still uses
 * it. It runs after an "EntityDelete" event and reads the address ID that AddressCache.OnBefore
 * stored in the session cache under the same event name. That means AddressCache has to handle the
 * before-phase of the same delete first. It then checks every table registered in
 * tsAddressEntities for a remaining reference and deletes the address only when none is found.
 * OnBefore and OnInfo do nothing.
 */
#region Imports

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using wfControl2 = dorrador.Sys.Main.EntitiesT;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.General
{
	public class AddressDelete: ISysEvents
	{
		#region ISysEvents Members

		public void OnAfter( ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,
							 ref bool bError, ref string sMsg )
		{
			#region Check Publisher

			if ( sPublisher != "EntityDelete" ) {

				sMsg = Dictionary.gsTranslate( oClientInfo, "ChangeLogDelete: Fehlerhafter Publisher" ) + " "
					   + sPublisher;
				bError = true;

			}

			#endregion

			else {

				// Uses the same key that AddressCache.OnBefore writes; 0 means nothing was cached
				// or the lookup was switched off, so no delete happens.
				int lAddressID = oClientInfo.oSessionCache.glGetValue( "EntityDelete", "CurrentAddressID", sEventName,
																	   0 );
				if ( lAddressID == 0 )
					return;

				const string sTable = "tsAddressEntities ae  INNER JOIN tsEntities e ON ae.EntityName=e.EntityName";
				// Each row pairs an entity's address-ID column with its physical table, joined on
				// the entity name.
				Recordset rs = DataMethods.grsGetDBRecordset( oClientInfo, "ae.AddressIDField, e.DBTableName", sTable,
															  "", "", "",
															  wfEnumDataSources.wfDataSourceData );

				string sClause;
				while ( !rs.EOF ) {

					sClause = rs[ "AddressIDField" ].sValue + " = " + lAddressID;

					// A single row in any table still pointing at this address ends the handler,
					// so a shared address is kept.
					if ( DataMethods.gbDBExists( oClientInfo, rs[ "AddressIDField" ].sValue, rs[ "DBTableName" ].sValue,
												 sClause, wfEnumDataSources.wfDataSourceData ) )
						return;

					rs.MoveNext();
				}

				// Reached only when no table references the address; the result is inverted
				// because gbDeleteEntity reports success, while bError marks failure.
				bError = !wfControl2.gbDeleteEntity( oClientInfo, "Addresses", lAddressID, ref sMsg );

			}
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,
							 ref bool bError, ref string sMsg)
		{
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,
						   ref string sMsg)
		{
		}

		#endregion
	}
}
