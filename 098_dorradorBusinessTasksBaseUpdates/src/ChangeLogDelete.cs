/*
 * Writes a change-log entry for a deleted record through ChangeLogMethods.gbWriteChangeLogDelete,
 * and it does so in both the before and after phases because OnBefore forwards to OnAfter. Only
 * the "EntityDelete" publisher is accepted; any other publisher sets an error with a translated
 * message.
 */
#region Imports

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.Updates.General;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.General
{
	public class ChangeLogDelete: ISysEvents
	{
		#region ISysEvents Members

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
		{
			// Preset to true, so a wrong publisher leaves the error set, and a matching one
			// replaces it with the inverted write result.
			bError = true;
			if ( sPublisher != "EntityDelete" ) {

				sMsg = Dictionary.gsTranslate( oClientInfo, "ChangeLogDelete: Fehlerhafter Publisher" ) + " " + sPublisher ;

			} else bError = !ChangeLogMethods.gbWriteChangeLogDelete( oClientInfo, sEventName, sParams, "" );

		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
		{
			OnAfter( oClientInfo, sPublisher, sEventName, sParams, ref bError, ref sMsg );
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
		{
		}

		#endregion
	}
}
