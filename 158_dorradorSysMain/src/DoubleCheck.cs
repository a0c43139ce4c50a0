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

        /// <summary>
        /// The fields that an address is matched on (tsDoubleCheckFields of the entity of
        /// tdAddresses), as one set: field name and its place in the set.
        /// </summary>
        public static System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, int>> goGetMainAddressFields(ClientInfo oClientInfo)
        {
            var oFields = new System.Collections.Generic.Dictionary<string, int>();
            int lEntityID = DataMethods.glGetDBValue(oClientInfo, "EntityID", "tsEntities", "DBTableName='tdAddresses'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "FieldName", "tsDoubleCheckFields", "EntityID=@EntityID",
                new QueryParams("EntityID", lEntityID), "", "FieldName");
            for (; !rs.EOF; rs.MoveNext()) oFields[rs["FieldName"].sValue] = oFields.Count;
            return new System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, int>> { oFields };
        }

        /// <summary>Setting DoubleCheckEmptyFields: empty values are compared too (as empty).</summary>
        public static bool gbDoubleCheckEmtpyFields(ClientInfo oClientInfo)
        {
            return Settings.gsGetSetting(oClientInfo, "DoubleCheckEmptyFields", "0") != "0";
        }

        /// <summary>
        /// The first address whose fields of a set equal the same-named columns of rs; an empty
        /// value leaves its field out unless bEmptyFields. 0 when none matches.
        /// </summary>
        public static int glCheckAddressExists(ClientInfo oClientInfo, System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, int>> oFieldSets, Recordset rs, bool bEmptyFields)
        {
            if (oFieldSets == null) return 0;
            foreach (var oFields in oFieldSets)
            {
                QueryParams oParams = new QueryParams();
                string sWhere = "";
                foreach (string sField in oFields.Keys)
                {
                    string sValue = rs.get_Fields(sField).sValue;
                    if (sValue == "" && !bEmptyFields) continue;
                    sWhere += (sWhere == "" ? "" : " AND ") + (sValue == "" ? "ISNULL(" + sField + ",'')" : sField) + "=@p" + oFields[sField];
                    oParams.AddParam("p" + oFields[sField], sValue);
                }
                if (sWhere == "") continue;
                int lAddressID = DataMethods.glGetDBValuePQ(oClientInfo, "AddressID", "tdAddresses", sWhere, oParams, 0);
                if (lAddressID != 0) return lAddressID;
            }
            return 0;
        }
    }
}
