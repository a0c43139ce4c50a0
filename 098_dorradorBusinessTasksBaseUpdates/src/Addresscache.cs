/*
 * Remembers the address ID of a record that is about to be deleted, so AddressDelete can remove
 * that address after the record is gone. It reacts only to the "EntityDelete" publisher, during
 * the before-phase. It looks up the ID only when the general property
 * Addresses_DeleteEmptyAddresses is nonzero. Otherwise it stores 0, which makes the after-handler
 * do nothing.
 */
#region Imports

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.General
{
	public class AddressCache: ISysEvents
	{
		#region ISysEvents Members

		public void OnAfter( ClientInfo oClientInfo, string sPublisher,
							 string sEventName, string sParams,
							 ref bool bError, ref string sMsg )
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher,
							 string sEventName, string sParams,
							 ref bool bError, ref string sMsg)
		{
			// Stays 0 when the property is off, and that 0 is what gets cached.
			int lAddressID = 0;

			#region Check Publisher

			if ( sPublisher != "EntityDelete" ) {

				sMsg = Dictionary.gsTranslate( oClientInfo, "ChangeLogDelete: Fehlerhafter Publisher" )
					   + " " + sPublisher;
				bError = true;

			}

			#endregion

			else {

				if ( GeneralProperties.glGetGeneralProperty(oClientInfo, "Addresses_DeleteEmptyAddresses" )
					 != 0 ) {

					// Adress-ID ermitteln
					string sClause = Entities.gsGetEntityClause( oClientInfo, sEventName, sParams );

					// The event name is used as the entity name to find its physical table in the
					// system data. The record's AddressID is then read from the data source with
					// the clause that identifies the deleted record, falling back to 0.
					string sDBTableName = DataMethods.gsGetDBValue( oClientInfo,
																	"DBTableName",
																	"tsEntities",
																	"EntityName=" + sEventName
																		.gsStr2Sql(),
																	"",
																	wfEnumDataSources
																		.wfDataSourceSystem );
					lAddressID = DataMethods.glGetDBValue( oClientInfo, "AddressID", sDBTableName, sClause, 0,
														   wfEnumDataSources.wfDataSourceData );

				}

				// Written on every accepted call, even when the lookup was skipped, so a value
				// left from an earlier delete of the same entity is overwritten.
				oClientInfo.oSessionCache.gbSetValue( "EntityDelete", "CurrentAddressID", sEventName, lAddressID );

			}
		}

		public void OnInfo( ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams,
							ref string sMsg )
		{
		}

		#endregion
	}
}
