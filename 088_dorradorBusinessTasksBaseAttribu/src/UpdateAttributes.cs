/*
 * Runs a one-time attribute migration when a workplace starts. The general property
 * UpdateAttributes records progress: 0 not started, 1 columns created, 2 finished. An exclusive
 * system lock is taken first, so a start that cannot get the lock does nothing. In stage one,
 * attribute names are normalized in three tables and a column is created per attribute; then every
 * row of tdAttributeValuesOld with UpdateState 0 is written through gbSetAttributeValue and marked
 * 1.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.Attributes
{
    public class UpdateAttributes : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            int lState;
            string sLockTyp = "";
            Recordset rs;

            if (sPublisher != "Workplace" || sEventName != "WorkplaceStart") return;
            lState = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateAttributes", null, 0, 0);
            // State 2 means the migration has already finished.
            if (lState == 2) return;

            if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive,
                "WorkplaceStart", "UpdateAttributes", ref sLockTyp, 1)) return;

            // Only state 0 runs the column stage; state 1 resumes directly with copying values.
            if (lState == 0)
            {
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributes", "", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!rs.EOF)
                {
                    string sAttribute = rs["AttributeName"].sValue;
                    sAttribute = AttributeFields.gsGetAttributeName(sAttribute);

                    // A name that changes under normalization is renamed in tdAttributes,
                    // tdAttributesLists and tdAttributeTargets, so all three keep referring to the
                    // same attribute.
                    if(sAttribute != rs["AttributeName"].sValue)
                    {
                        //Attributname anpassen
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributes", "AttributeName=" + sAttribute.gs2Sql(), "AttributeName=" + rs["AttributeName"].sValue.gs2Sql());
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributesLists", "AttributeName=" + sAttribute.gs2Sql(), "AttributeName=" + rs["AttributeName"].sValue.gs2Sql());
                        DataMethods2.glDBUpdate(oClientInfo, "tdAttributeTargets", "AttributeName=" + sAttribute.gs2Sql(), "AttributeName=" + rs["AttributeName"].sValue.gs2Sql());
                    }

                    // Every attribute is created with length 255; existing columns go through the
                    // type-change path instead.
                    AttributeFields.gbCreateAttributeField(oClientInfo, sAttribute, rs["AttributeType"].lValue, 255);
                    rs.MoveNext();
                }

            }

            // State 1 is stored before copying starts, so a later start skips the column stage.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateAttributes", 1, 0, 0);

            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValuesOld", "UpdateState=0", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                // Old values are passed as strings and converted according to the attribute's
                // type. The result is ignored, so the row is marked done even when the write
                // failed or was cancelled.
                AttributeFields.gbSetAttributeValue(oClientInfo, rs["EntityID"].lValue, rs["RecordID"].lValue, rs["AttributeName"].sValue, rs["AttributeValue"].sValue);
                DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValuesOld", "UpdateState=1",
                    "RecordID=" + rs["RecordID"].lValue + " AND EntityID=" + rs["EntityID"].lValue + " AND AttributeName=" + rs["AttributeName"].sValue.gs2Sql());
                rs.MoveNext();
            }
            
            // Only after all rows are processed is the state set to 2 and the lock released.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateAttributes", 2, 0, 0);
            SysLocks.gReleaseSysLock(oClientInfo, "WorkplaceStart", "UpdateAttributes");
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
        }
    }
}
