/*
 * Checks a price list once its save has been issued, taking the ID from sRecordID or, for a new
 * record, from sNewRecordID. Type 0 detaches the list from any list that named it as
 * ActionPriceList. A nonzero type is refused while customers or customer groups use it. Last, the
 * BasePriceList chain is walked, and a ring back to this list refuses the save with a translated
 * error.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class PriceLists : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID = oUpdate.sRecordID;
            int lPriceListType;

            if (sRecordID.bIsNullOrEmpty()) sRecordID = oUpdate.sNewRecordID;


            // PCI 14145
            lPriceListType = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PriceListType", "tdPriceLists", "PriceListID=" + DataTypeFunctions.glCInt(sRecordID), 0, wfEnumDataSources.wfDataSourceData);
            // Type 0 sets ActionPriceList to NULL on every row that points at this list.
            if (lPriceListType == 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdPriceLists", "ActionPriceList=NULL", "ActionPriceList=" + DataTypeFunctions.glCInt(sRecordID));
            }
            else
            {
                // A nonzero type is blocked by any PriceListID reference in tdCustomers, and then
                // in tdCustomerGroups.
                if (DataMethods.gbDBExists(oClientInfo, "PriceListID", "tdCustomers", "PriceListID=" + DataTypeFunctions.glCInt(sRecordID), wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Diese Preisliste wird im Kundenstamm verwendet und kann daher nicht in eine Aktionsliste geändert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                if (DataMethods.gbDBExists(oClientInfo, "PriceListID", "tdCustomerGroups", "PriceListID=" + DataTypeFunctions.glCInt(sRecordID), wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Diese Preisliste wird im Kundengruppenstamm verwendet und kann daher nicht in eine Aktionsliste geändert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
            }

            /*Erste Fehler: Der neue Eintrag fuehrt zu einem Kreis*/
            if (mbCheckRecursive(oClientInfo, DataTypeFunctions.glCInt(sRecordID), DataTypeFunctions.glCInt(sRecordID)))
            {
                // The chain check started at this list, so true means its base chain leads back to
                // it.
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Einstellung der Basispreisliste führt zu einer Ringverkettung und kann daher nicht gespeichert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads BasePriceList for lCurrentID and recurses. It returns true on a self-link or on
        /// reaching the origin lPriceListID, and false on ID 0. Example: 2→9→2 gives (2,2) reading
        /// 9, then (2,9) reading 2, which returns true.
        /// </summary>
        private bool mbCheckRecursive(dorrador.Sys.Data.ClientInfo oClientInfo, int lPriceListID, int lCurrentID)
        {
            int lBasePriceListID;

            if (lCurrentID == 0) return false;

            lBasePriceListID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BasePriceList", "tdPriceLists", "PriceListID=" + lCurrentID, 0, wfEnumDataSources.wfDataSourceData);
            // A base of 0 means the chain ends without a ring.
            if (lBasePriceListID == 0) return false;
            if (lBasePriceListID == lCurrentID) return true;//Der Datensatz ist mit sich selbst als Basis verlinkt

            if (lBasePriceListID == lPriceListID) return true;//Der Urspungsdatensatz wird erneut angesprochen (Kreis geschlossen)

            return mbCheckRecursive(oClientInfo, lPriceListID, lBasePriceListID);
        }
    }
}
