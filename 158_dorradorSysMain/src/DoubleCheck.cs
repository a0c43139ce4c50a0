using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// Duplicate check of a new record: the fields that tsDoubleCheckFields lists for the entity
    /// (FieldName) are compared with the values of the record being entered.
    /// </summary>
    public class DoubleCheck
    {
        /// <summary>
        /// True when records of the entity carry the same values in every listed field that the
        /// object fills; sIDs gets their IDs, separated by ';'.
        /// </summary>
        public static bool gbDoubleCheck(ClientInfo oClientInfo, int lEntityID, DynamicObject oValues, ref string sIDs)
        {
            sIDs = "";
            Recordset rsEntity = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DBTableName,DBIndexField", "tsEntities", "EntityID=@EntityID",
                new QueryParams("EntityID", lEntityID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (rsEntity.EOF) return false;
            Recordset rsFields = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "FieldName", "tsDoubleCheckFields", "EntityID=@EntityID",
                new QueryParams("EntityID", lEntityID));
            QueryParams oParams = new QueryParams();
            string sWhere = "";
            int n = 0;
            for (; !rsFields.EOF; rsFields.MoveNext())
            {
                string sField = rsFields["FieldName"].sValue;
                string sValue = oValues.get_sProp(sField, "");
                if (sValue == "") continue;
                sWhere += (sWhere == "" ? "" : " AND ") + sField + "=@p" + n;
                oParams.AddParam("p" + n, sValue);
                n++;
            }
            if (sWhere == "") return false;
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, rsEntity["DBIndexField"].sValue, rsEntity["DBTableName"].sValue, sWhere, oParams);
            for (; !rs.EOF; rs.MoveNext())
                sIDs += (sIDs == "" ? "" : ";") + rs[0].sValue;
            return sIDs != "";
        }
    }
}
