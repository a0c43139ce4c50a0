using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// Group hierarchies kept as a path column: each level adds four digits and a dot
    /// ("0001.0002."). Table, key and path column come from the entity's tsEntities row
    /// (DBTableName, DBIndexField, GroupTreeField; without one the entity name less its last
    /// character plus "Tree").
    /// </summary>
    public class GroupTreesT
    {
        /// <summary>
        /// Places the group sChildID under sParentID ("0": at the top) as its last child.
        /// lIndexFieldType 0 means a text key, any other a number. False with sError on failure.
        /// </summary>
        public static bool gbInsertGroupTree(ClientInfo oClientInfo, string sEntity, string sParentID, string sChildID, int lIndexFieldType, ref string sError)
        {
            return gbInsertGroupTree(oClientInfo, sEntity, sParentID, sChildID, lIndexFieldType, ref sError, "");
        }

        /// <summary>
        /// As above; sWhere (e.g. "Owner='ADM'") limits the siblings that the new number follows.
        /// </summary>
        public static bool gbInsertGroupTree(ClientInfo oClientInfo, string sEntity, string sParentID, string sChildID, int lIndexFieldType, ref string sError, string sWhere)
        {
            try
            {
                Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DBTableName,DBIndexField,GroupTreeField", "tsEntities", "EntityName=@Entity", new QueryParams("Entity", sEntity));
                if (rs.EOF) { sError = "Unknown entity " + sEntity; return false; }
                string sTable = rs["DBTableName"].sValue, sKey = rs["DBIndexField"].sValue, sTree = rs["GroupTreeField"].sValue;
                rs.Close();
                if (sTree == "") sTree = sEntity.Substring(0, sEntity.Length - 1) + "Tree";

                object vParent = sParentID, vChild = sChildID;
                if (lIndexFieldType != 0) { vParent = DataTypeFunctions.glCInt(sParentID); vChild = DataTypeFunctions.glCInt(sChildID); }
                string sParentTree = sParentID == "0" ? "" : DataMethods.gsGetDBValuePQ(oClientInfo, sTree, sTable, sKey + "=@Parent", mParams("Parent", vParent));
                string sLast = DataMethods.gsGetDBValuePQ(oClientInfo, "MAX(" + sTree + ")", sTable, DataTools.gsClauseAnd(sTree + " LIKE @Pattern", sWhere), mParams("Pattern", sParentTree + "____."));
                int lNext = sLast == "" ? 1 : DataTypeFunctions.glCInt(sLast.Substring(sLast.Length - 5, 4)) + 1;
                QueryParams oParams = mParams("Child", vChild);
                oParams.AddParam("Tree", sParentTree + lNext.ToString("0000") + ".");
                DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sTree + "=@Tree", sKey + "=@Child", oParams);
                return true;
            }
            catch (Exception ex)
            {
                sError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Takes the group sChildID out of the hierarchy (its path column becomes empty); sWhere
        /// (e.g. "Owner='ADM'") limits the rows. False with sError on failure.
        /// </summary>
        public static bool gbDeleteGroupTree(ClientInfo oClientInfo, string sEntity, string sChildID, ref string sError, string sWhere)
        {
            try
            {
                Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DBTableName,DBIndexField,GroupTreeField", "tsEntities", "EntityName=@Entity", new QueryParams("Entity", sEntity));
                if (rs.EOF) { sError = "Unknown entity " + sEntity; return false; }
                string sTable = rs["DBTableName"].sValue, sKey = rs["DBIndexField"].sValue, sTree = rs["GroupTreeField"].sValue;
                rs.Close();
                if (sTree == "") sTree = sEntity.Substring(0, sEntity.Length - 1) + "Tree";
                object vChild = sChildID;
                if (DataTypeFunctions.IsNumeric(sChildID)) vChild = DataTypeFunctions.glCInt(sChildID);
                DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sTree + "=NULL", DataTools.gsClauseAnd(sKey + "=@Child", sWhere), mParams("Child", vChild));
                return true;
            }
            catch (Exception ex)
            {
                sError = ex.Message;
                return false;
            }
        }

        private static QueryParams mParams(string sName, object vValue)
        {
            QueryParams oParams = new QueryParams();
            if (vValue is int) oParams.AddParam(sName, (int)vValue); else oParams.AddParam(sName, (string)vValue);
            return oParams;
        }
    }
}
