/*
 * Runs after a calculation record is saved, and uses the new and copy-source IDs to decide whether
 * to create a first scheme version or to copy an existing scheme onto the new record.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class Calculation : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            int lSourceRecordID, lNewRecordID;
            bool bRetVal = true;

            lSourceRecordID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
            lNewRecordID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);

            // A new ID with no source creates scheme version 0, labelled "Erstanlage". A new ID
            // with a source copies that scheme. When the new ID is 0 nothing happens and the
            // method returns true.
            if (lNewRecordID != 0 && lSourceRecordID == 0)
                bRetVal = dorrador.BusinessTasks.Calculation.Calculation.CalculationMethods.gbInsertCalculationSchemeVersion(oClientInfo, lNewRecordID, 0, "Erstanlage");
            else if (lNewRecordID != 0 && lSourceRecordID != 0)
                bRetVal = dorrador.BusinessTasks.Calculation.Calculation.CalculationMethods.gbCopyScheme(oClientInfo, lSourceRecordID, lNewRecordID);

            return bRetVal;
        }

        #endregion Public Methods
    }
}
