/*
 * Saves product catalog details by calling ASPShopConfigMain.gbSaveSpecialDetail with the section
 * name ProductCatalogs and the catalog's record ID.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.FrontendApp.Webshop.ASPWebshop;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class WebShopProductCatalogs : IBaseUpdate
    {
        #region gbBaseUpdate
        /// <summary>Webshop Produktkatalog speichern.</summary>
        /// <param name="oClientInfo">Current ClientInfo object</param>
        /// <param name="oUpdate">UpdateInfo Object</param>
        /// <returns>True=Occured without errors, False=Error</returns>
        public Boolean gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            ASPShopConfigMain objClass = new ASPShopConfigMain();

            //Catalog-ID sichern
            String sRecordID = oUpdate.sRecordID;

            // An empty record ID means a new catalog, so the ID from sNewRecordID is used instead.
            if (sRecordID.bIsNullOrEmpty())
                sRecordID = oUpdate.sNewRecordID;

            // The helper's result is passed straight through: false on failure, true otherwise.
            if (objClass.gbSaveSpecialDetail(oClientInfo, "ProductCatalogs", sRecordID) == false)
            {
                return false;
            }

            return true;
        }
        #endregion
    }
}
