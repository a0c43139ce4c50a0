using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.Sys.Main
{
    public enum wfEnumEntityDescType { wfEnumEntityDescDefault = 0, enumEntityDescType_Main = 0, wfECEDT_Short = 0 }

    /// <summary>
    /// The program's entities (Customers, Products, SalesOrders ...) as tsEntities describes them:
    /// EntityID, EntityName, DBTableName, DBIndexField, DBIndexFieldType (0 and 3: text key),
    /// DescriptionField (with DescriptionTable, DescriptionClause), UniqueField, ExternalIndexField.
    /// </summary>
    public class Entities
    {
        private static Recordset mrsEntity(ClientInfo oClientInfo, string sClause, QueryParams oParams)
        {
            return DataMethods.grsGetDBRecordsetCachePQ(oClientInfo, "*", "tsEntities", sClause, oParams, "", "",
                Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        }

        private static Recordset mrsEntity(ClientInfo oClientInfo, string sEntity)
        {
            return mrsEntity(oClientInfo, "EntityName=@EntityName", new QueryParams("EntityName", sEntity ?? ""));
        }

        public static int glGetEntityID(ClientInfo oClientInfo, string sEntity)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            return rs.EOF ? 0 : rs["EntityID"].lValue;
        }

        public static string gsGetEntityName(ClientInfo oClientInfo, int lEntityID)
        {
            Recordset rs = mrsEntity(oClientInfo, "EntityID=@EntityID", new QueryParams("EntityID", lEntityID));
            return rs.EOF ? "" : rs["EntityName"].sValue;
        }

        public static string gsGetEntityTable(ClientInfo oClientInfo, string sEntity)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            return rs.EOF ? "" : rs["DBTableName"].sValue;
        }

        /// <summary>
        /// "IndexField=value" for one record of the entity; "" for an unknown entity.
        /// </summary>
        public static string gsGetEntityClause(ClientInfo oClientInfo, string sEntity, object vntRecordID)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF) return "";
            return msClause(rs, vntRecordID);
        }

        private static string msClause(Recordset rs, object vntRecordID)
        {
            int lType = rs["DBIndexFieldType"].lValue;
            if (lType == 0 || lType == 3)
                return rs["DBIndexField"].sValue + "=" + DataTools.gsStr2Sql(DataTypeFunctions.gsCStr(vntRecordID));
            return rs["DBIndexField"].sValue + "=" + DataTypeFunctions.glCInt(vntRecordID);
        }

        /// <summary>
        /// The description (DescriptionField) of one record of the entity, read from the
        /// DescriptionTable row that DescriptionClause ties to it where the entity names one (as
        /// 108's report columns read it). The description type of the callers is accepted; every
        /// type gives that field.
        /// </summary>
        public static string gsGetEntityDesc(ClientInfo oClientInfo, string sEntity, object vntRecordID, object nDescType = null)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF || string.IsNullOrEmpty(rs["DescriptionField"].sValue)) return "";
            string sField = rs["DescriptionField"].sValue;
            if (!string.IsNullOrEmpty(rs["DescriptionTable"].sValue))
                sField = "(SELECT " + sField + " FROM " + rs["DescriptionTable"].sValue + " WHERE " + rs["DescriptionClause"].sValue + ")";
            return DataMethods.gsGetDBValue(oClientInfo, sField, rs["DBTableName"].sValue, msClause(rs, vntRecordID));
        }

        /// <summary>
        /// The AddressID column of one record of the entity.
        /// </summary>
        public static int glGetAddressID(ClientInfo oClientInfo, string sEntity, int lRecordID)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF) return 0;
            return DataMethods.glGetDBValue(oClientInfo, "AddressID", rs["DBTableName"].sValue, msClause(rs, lRecordID));
        }

        /// <summary>
        /// Whether the entity's records are addresses (a row in tsAddressEntities).
        /// </summary>
        public static bool gbAddressEntity(ClientInfo oClientInfo, string sEntity)
        {
            return DataMethods.gbDBExistsPQ(oClientInfo, "EntityName", "tsAddressEntities", "EntityName=@EntityName",
                new QueryParams("EntityName", sEntity ?? ""), Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        }

        /// <summary>
        /// Checks the entity's UniqueField (ExternalIndexField where none is set): the value it
        /// gets in sXmlValues (node "txt" + field) may not be held by another record. sMsg tells
        /// the conflict.
        /// </summary>
        public static bool gbCheckUnique(ClientInfo oClientInfo, string sEntity, string sRecordID, string sXmlValues, ref string sMsg)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF) return true;
            string sField = rs["UniqueField"].sValue;
            if (string.IsNullOrEmpty(sField)) sField = rs["ExternalIndexField"].sValue;
            if (string.IsNullOrEmpty(sField)) return true;
            return gbCheckUniqueField(oClientInfo, sEntity, sRecordID, sField, XmlFunctions.gsGetXMLText(sXmlValues, "txt" + sField, ""), ref sMsg);
        }

        public static bool gbCheckUniqueField(ClientInfo oClientInfo, string sEntity, string sRecordID, string sField, object vntValue, ref string sMsg)
        {
            string sValue = DataTypeFunctions.gsCStr(vntValue);
            if (string.IsNullOrEmpty(sValue)) return true;
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF) return true;
            QueryParams oParams = new QueryParams("Value", sValue);
            string sClause = sField + "=@Value";
            if (!string.IsNullOrEmpty(sRecordID)) sClause += " AND NOT (" + msClause(rs, sRecordID) + ")";
            if (!DataMethods.gbDBExistsPQ(oClientInfo, sField, rs["DBTableName"].sValue, sClause, oParams)) return true;
            sMsg = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Der Wert '$1' ist bereits vergeben."), "$1", sValue);
            return false;
        }

        /// <summary>
        /// The translated description of a menu tree item (tsMenuTree), with bPath the
        /// descriptions of its parents before it, separated by " / ".
        /// </summary>
        public static string gsMenutreeItemDesc(ClientInfo oClientInfo, string sItemID, string sLanguage, bool bPath)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetCachePQ(oClientInfo, "ItemDescription,ItemParent", "tsMenuTree", "ItemID=@ItemID",
                new QueryParams("ItemID", sItemID ?? ""), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
            if (rs.EOF) return "";
            string sDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, rs["ItemDescription"].sValue, sLanguage);
            string sParent = rs["ItemParent"].sValue;
            if (bPath && !string.IsNullOrEmpty(sParent) && sParent != sItemID)
                sDesc = gsMenutreeItemDesc(oClientInfo, sParent, sLanguage, true) + " / " + sDesc;
            return sDesc;
        }
    }
}
