/*
 * Checks a discount list once its save has been issued. The list ID comes from sRecordID, or from
 * sNewRecordID for a new record. Type 0 detaches this list from every list that named it as
 * ActionDiscountList. A nonzero type is refused while customers or customer groups still use the
 * list. Last, mbCheckRecursive follows the BaseDiscountList chain and refuses the save if the
 * chain comes back to this list. Each refusal adds a translated error to oClientInfo.oErrors and
 * returns false.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class DiscountLists : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID = oUpdate.sRecordID;
            int lDiscountListType;

            // A new record has no sRecordID yet, so the ID placed in sNewRecordID is used for
            // every lookup below.
            if (sRecordID.bIsNullOrEmpty()) sRecordID = oUpdate.sNewRecordID;

            // PCI 14145
            lDiscountListType = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DiscountListType", "tdDiscountLists", "DiscountListID=" + DataTypeFunctions.glCInt(sRecordID), 0, wfEnumDataSources.wfDataSourceData);
            // With type 0, any row whose ActionDiscountList equals this ID gets NULL there. For
            // example, saving list 7 as type 0 clears ActionDiscountList=7 on every other row.
            if (lDiscountListType == 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdDiscountLists", "ActionDiscountList=NULL", "ActionDiscountList=" + DataTypeFunctions.glCInt(sRecordID));
            }
            else
            {
                // With a nonzero type, the list must not be referenced by DiscountListID in
                // tdCustomers, and then not in tdCustomerGroups either.
                if (DataMethods.gbDBExists(oClientInfo, "DiscountListID", "tdCustomers", "DiscountListID=" + DataTypeFunctions.glCInt(sRecordID), wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Diese Rabattliste wird im Kundenstamm verwendet und kann daher nicht in eine Aktionsliste geändert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                if (DataMethods.gbDBExists(oClientInfo, "DiscountListID", "tdCustomerGroups", "DiscountListID=" + DataTypeFunctions.glCInt(sRecordID), wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Diese Rabattliste wird im Kundengruppenstamm verwendet und kann daher nicht in eine Aktionsliste geändert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
            }

            /*Erste Fehler: Der neue Eintrag fuehrt zu einem Kreis*/
            if (mbCheckRecursive(oClientInfo, DataTypeFunctions.glCInt(sRecordID), DataTypeFunctions.glCInt(sRecordID)))
            {
                // The chain check was started with this list as both the origin and the current
                // node, so true means its base chain leads back to it.
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Einstellung der Basispreisliste führt zu einer Ringverkettung und kann daher nicht gespeichert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads BaseDiscountList of lCurrentID and recurses one step per call. It returns true
        /// when the base is the row itself or the origin lDiscountListID, and false when it meets
        /// ID 0. Example: with 5→8→5, the call (5,5) reads 8, then (5,8) reads 5, which equals the
        /// origin, so it returns true.
        /// </summary>
        private bool mbCheckRecursive(dorrador.Sys.Data.ClientInfo oClientInfo, int lDiscountListID, int lCurrentID)
        {
            int lBaseDiscountListID;

            // ID 0 means there is no list, so there is nothing to follow.
            if (lCurrentID == 0) return false;

            lBaseDiscountListID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BaseDiscountList", "tdDiscountLists", "DiscountListID=" + lCurrentID, 0, wfEnumDataSources.wfDataSourceData);
            // A base of 0 ends the chain without a cycle.
            if (lBaseDiscountListID == 0) return false;
            if (lBaseDiscountListID == lCurrentID) return true;//Der Datensatz ist mit sich selbst als Basis verlinkt

            if (lBaseDiscountListID == lDiscountListID) return true;//Der Urspungsdatensatz wird erneut angesprochen (Kreis geschlossen)

            return mbCheckRecursive(oClientInfo, lDiscountListID, lBaseDiscountListID);
        }

    }
}
