/*
 * Runs after a dimension is saved and keeps its format and value list in line with its dimension
 * type. The IsSerialNumber and IsCharge flags are read by joining tdDimensionTypes to the stored
 * dimension row. For serial-number types an empty format is replaced by a placeholder and the
 * value list is emptied. For other types the format is cleared, and charge types also lose their
 * values. Only a newly created copy of a dimension of neither kind gets its values copied from the
 * source dimension, through mbCopyDimensions.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class Dimensions : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID = "";
            string sXmlNew = "";
            string sDimensionType = "";
            bool bIsSerialNumber = false;
            bool bIsCharge = false;
            string sDimensionFormat;
            bool bIsCopy = false;
            int lCopySourceID = 0;

            #region get ids

            sRecordID = oUpdate.sRecordID;
            // sRecordID is empty for a new record. Then the new ID is used, and the save counts as
            // a copy only if that ID is present and a source ID above 0 was passed.
            if (Extensions.bIsNullOrEmpty(sRecordID))
            {
                sRecordID = oUpdate.sNewRecordID;
                lCopySourceID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                bIsCopy = (Extensions.bIsNotNullOrEmpty(sRecordID) && lCopySourceID > 0);
            }

            #endregion get ids

            if (Extensions.bIsNotNullOrEmpty(sRecordID))
            {
                int lRecordID = DataTypeFunctions.glCInt(sRecordID);
                sXmlNew = oUpdate.sXmlNewValues;
                sDimensionType = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboDimensionType", "0");
                // bestimmen ob SN
                bIsSerialNumber = DataMethods.glGetDBValue(oClientInfo, "IsSerialNumber", "tdDimensionTypes inner join tdDimensions on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType ", "DimensionID=" + lRecordID.ToString(), 0, wfEnumDataSources.wfDataSourceData) != 0;
                //wenn Serienprüfung
                if (bIsSerialNumber)
                {
                    sDimensionFormat = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDimensionFormat", "");
                    // überschreiben NULL (history unter 2.0 bestehend)
                    if (Extensions.bIsNullOrEmpty(sDimensionFormat))
                    {
                        // An empty format is replaced by 50 '~' characters and written back.
                        // bReload asks the caller to reload so that the form shows the stored
                        // value.
                        sDimensionFormat = new string('~', 50);
                        DataMethods2.glDBUpdate(oClientInfo, "tdDimensions", "DimensionFormat=" + Extensions.gs2Sql(sDimensionFormat), "DimensionID=" + lRecordID.ToString());
                        oUpdate.bReload = true;
                    }
                    // Serien leeren
                    DataMethods2.glDBDelete(oClientInfo, "tdDimensionValues", "DimensionID=" + lRecordID.ToString());
                }
                else
                {
                    // Non-serial types keep no format, so it is set to an empty string.
                    DataMethods2.glDBUpdate(oClientInfo, "tdDimensions", "DimensionFormat=''", "DimensionID=" + lRecordID.ToString());
                    // Charge leeren
                    bIsCharge = DataMethods.glGetDBValue(oClientInfo, "IsCharge", "tdDimensionTypes inner join tdDimensions on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType ", "DimensionID=" + lRecordID.ToString(), 0, wfEnumDataSources.wfDataSourceData) != 0;
                    // For charge types every existing value of this dimension is deleted, which
                    // also rules out the copy below.
                    if (bIsCharge) DataMethods2.glDBDelete(oClientInfo, "tdDimensionValues", "DimensionID=" + lRecordID.ToString());
                }

                // Wenn neu (copy)
                if (!bIsSerialNumber && !bIsCharge && bIsCopy)
                    return mbCopyDimensions(oClientInfo, lCopySourceID, lRecordID);
            }

            return true;
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Copies every tdDimensionValues row of the source dimension to the new one, keeping the
        /// description, expiry, order and document columns. Each row gets a fresh ValueID from
        /// RecordID.glGetNextRecordID and the new DimensionID. Any exception ends the copy and
        /// returns false.
        /// </summary>
        private bool mbCopyDimensions(ClientInfo oClientInfo, int lSourceRecordID, int lNewRecordID)
        {
            Recordset oRecSet;
            string sFieldnames = "ValueID, DimensionID, ValueDesc, IsExpired, OrderIndex, DocumentID";
            string sTableName = "tdDimensionValues";
            string sCondition = "DimensionID = " + lSourceRecordID.ToString();

            // Kopierrecordset

            try
            {
                // RS holen
                oRecSet = DataMethods.grsGetDBRecordset(oClientInfo, sFieldnames, sTableName, sCondition, "", "");
                while (!oRecSet.EOF)
                {
                    // neue satzID holen
                    int lValueID = RecordID.glGetNextRecordID(oClientInfo, sTableName);
                    // Giving each row its own new ValueID keeps the copy from reusing the source
                    // rows' keys.
                    oRecSet["ValueID"].Value = lValueID;
                    oRecSet["DimensionID"].Value = lNewRecordID;

                    string sSql = DataTools.gsGetInsertStmt(oRecSet, sTableName);
                    DataMethods2.glDBExecute(oClientInfo, sSql);

                    oRecSet.MoveNext();
                }
                oRecSet.Close();
            }
            catch (System.Exception)
            {
                return false;
            }

            return true;
        }

        #endregion Private Methods
    }
}
