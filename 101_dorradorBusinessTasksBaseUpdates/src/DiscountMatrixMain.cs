/*
 * Checks a discount matrix once its save has been issued. The matrix ID comes from sRecordID, or
 * from sNewRecordID for a new record. Type 0 detaches this matrix from every matrix that named it
 * as ActionDiscountMatrix. Any type then runs mbCheckRecursive over the BaseDiscountMatrix chain,
 * and a save that closes a ring is refused with a translated error and false.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class DiscountMatrixMain : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID = oUpdate.sRecordID;
            int lMatrixType;

            if (sRecordID.bIsNullOrEmpty()) sRecordID = oUpdate.sNewRecordID;


            // PCI 14145
            lMatrixType = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DiscountMatrixType", "tdDiscountMatrixMain", "MainMatrixID=" + DataTypeFunctions.glCInt(sRecordID), 0, wfEnumDataSources.wfDataSourceData);
            // Type 0 sets ActionDiscountMatrix to NULL wherever it equals this ID. A nonzero type
            // has no further usage checks here.
            if (lMatrixType == 0)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdDiscountMatrixMain", "ActionDiscountMatrix=NULL", "ActionDiscountMatrix=" + DataTypeFunctions.glCInt(sRecordID));
            }

            /*Erste Fehler: Der neue Eintrag fuehrt zu einem Kreis*/
            if (mbCheckRecursive(oClientInfo, DataTypeFunctions.glCInt(sRecordID), DataTypeFunctions.glCInt(sRecordID)))
            {
                // Both arguments of the chain check were this matrix's ID, so true means its base
                // chain returns to it.
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Einstellung der Basispreismatrix führt zu einer Ringverkettung und kann daher nicht gespeichert werden."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Follows BaseDiscountMatrix from lCurrentID one row per call. It returns true on a
        /// self-link or on reaching the origin lDiscountMatrixID, and false on ID 0. Example: 3→6→3
        /// gives (3,3) reading 6, then (3,6) reading 3, which returns true.
        /// </summary>
        private bool mbCheckRecursive(dorrador.Sys.Data.ClientInfo oClientInfo, int lDiscountMatrixID, int lCurrentID)
        {
            int lBaseDiscountMatrixID;

            if (lCurrentID == 0) return false;

            lBaseDiscountMatrixID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BaseDiscountMatrix", "tdDiscountMatrixMain", "MainMatrixID=" + lCurrentID, 0, wfEnumDataSources.wfDataSourceData);
            // A base of 0 marks the end of the chain.
            if (lBaseDiscountMatrixID == 0) return false;
            if (lBaseDiscountMatrixID == lCurrentID) return true;//Der Datensatz ist mit sich selbst als Basis verlinkt

            if (lBaseDiscountMatrixID == lDiscountMatrixID) return true;//Der Urspungsdatensatz wird erneut angesprochen (Kreis geschlossen)

            return mbCheckRecursive(oClientInfo, lDiscountMatrixID, lBaseDiscountMatrixID);
        }

    }
}
