/*
 * Runs contact synchronisation for one Exchange connection. The constructor fills the state
 * inherited from SyncMethods, fixes the folder to Contacts and reads the company address title
 * once. The three overrides then pass that state on: deleting pending items and syncing local
 * items go through FromLocalAddressMethods, and syncing remote items goes through
 * FromRemoteAddressMethods, which also gets the EWS version.
 */
using System;

using Microsoft.Exchange.WebServices.Data;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    #region ** AddressMethods
    public class AddressMethods : SyncMethods
    {
		#region - Declarations

        /// <summary>
        /// Read once per instance and empty when the general property is unset. It is passed to
        /// both sync directions.
        /// </summary>
        private string msCompanyAddrTitle;

		#endregion
	
		#region - Constructor
		public AddressMethods(ClientInfo oClientInfo, string msOwner, Boolean bLogInfo, ExchangeService oExchangeService, int lConnectionID, ExchangeVersion oEWSVersion) 
        {
			mlFolder = WellKnownFolderName.Contacts;

			moClientInfo = oClientInfo;
			mbLogInfo = bLogInfo;

			// The parameter shares the field's name, so "this." is needed to assign the field.
			this.msOwner = msOwner;
			moExchangeService = oExchangeService;
            mlConnectionID = lConnectionID;
            moEWSVersion = oEWSVersion;

            msCompanyAddrTitle = GeneralProperties.gsGetGeneralProperty(oClientInfo, "ExchangeCompanyAddrTitle", "");
		}
		#endregion
        #region - Public Methods

        #region - gDeleteLocalPendingItems()
        public override void gDeleteLocalPendingItems()
        {
            FromLocalAddressMethods.gDeleteLocalPendingItems(moClientInfo, mlConnectionID, moExchangeService, mbLogInfo);
        }
        #endregion

        #region - gSyncLocalItems()
        public override void gSyncLocalItems()
        {
            FromLocalAddressMethods.gSyncLocalItems(moClientInfo, mlConnectionID, msOwner, msCompanyAddrTitle, moExchangeService, mbLogInfo);
        }
        #endregion

        #region - gSyncRemoteItems()
        public override void gSyncRemoteItems()
        {
            FromRemoteAddressMethods.gSyncRemoteItems(moClientInfo, mlConnectionID, msOwner, msCompanyAddrTitle, moExchangeService, mbLogInfo, moEWSVersion);
        }
        #endregion
		#endregion
    }
    #endregion
}
