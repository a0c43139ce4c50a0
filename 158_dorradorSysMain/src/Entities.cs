using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// The form of a record's description (Entities.gsGetEntityDesc), numbered as 077's list columns
    /// number it: 1 the description (DescriptionField), 2 the list form (the description), 3 a
    /// control's or lookup's (number, description), 5 the number alone (the code), 15 the full form
    /// (number, description, matchcode, in the client's language); 0 and the others the description.
    /// Added to one of them, 16 adds the matchcode (the Matchcode column of the entity's table), 32
    /// gives the description in the client's language. The number is the ExternalIndexField, else a
    /// text key; the parts are joined by ", ", each once.
    /// </summary>
    public enum wfEnumEntityDescType { wfEnumEntityDescDefault = 0, enumEntityDescType_Main = 0, wfECEDT_Short = 0,
        EntityDesc = 1, lngList = 2, wfDescBoth = 3, wfLookupDescAndMatchcode = 3 + 16 }

    /// <summary>
    /// The program's entities (Customers, Products, SalesOrders ...) as tsEntities describes them:
    /// EntityID, EntityName, DBTableName, DBIndexField, DBIndexFieldType (0 and 3: text key),
    /// DescriptionField (with DescriptionTable, DescriptionClause), UniqueField, ExternalIndexField.
    /// </summary>
    public class Entities
    {
        /// <summary>
        /// The description forms under the names 125 and 135 give them (Entities.PublicEnums and, as
        /// its base, Sys.Main.PublicEnums): inherited, a using static of PublicEnums leaves the name
        /// to the wfEnumEntityDescType above.
        /// </summary>
        public class PublicEnums
        {
            public enum wfEnumEntityDescType { ClientLanguage = 32, wfDescFull = 15 }
        }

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
        /// One record of the entity described in the form nDescType asks for (wfEnumEntityDescType's
        /// numbers, as any enum or number): the description (DescriptionField) is read from the
        /// DescriptionTable row that DescriptionClause ties to it where the entity names one (as
        /// 108's report columns read it). "" for an unknown entity or record.
        /// </summary>
        public static string gsGetEntityDesc(ClientInfo oClientInfo, string sEntity, object vntRecordID, object nDescType = null)
        {
            Recordset rs = mrsEntity(oClientInfo, sEntity);
            if (rs.EOF) return "";
            int lType = nDescType is System.Enum ? System.Convert.ToInt32(nDescType) : DataTypeFunctions.glCInt(nDescType), lForm = lType & 15;
            string sField = rs["DescriptionField"].sValue, sNumber = rs["ExternalIndexField"].sValue;
            if (string.IsNullOrEmpty(sField)) sField = "''";
            else if (!string.IsNullOrEmpty(rs["DescriptionTable"].sValue))
                sField = "(SELECT " + sField + " FROM " + rs["DescriptionTable"].sValue + " WHERE " + rs["DescriptionClause"].sValue + ")";
            if (string.IsNullOrEmpty(sNumber)) sNumber = rs["DBIndexFieldType"].lValue == 0 || rs["DBIndexFieldType"].lValue == 3 ? rs["DBIndexField"].sValue : "''";
            Recordset rsRecord = DataMethods.grsGetDBRecordset(oClientInfo, sNumber + " AS wfEntityNumber," + sField + " AS wfEntityDesc" +
                ((lType & 16) != 0 || lForm == 15 ? ",*" : ""), rs["DBTableName"].sValue, msClause(rs, vntRecordID));
            if (rsRecord.EOF) return "";
            string sDesc = (lType & 32) != 0 || lForm == 15 ? Dictionary.gsTranslate(oClientInfo, rsRecord[1].sValue) : rsRecord[1].sValue;
            string[] asAll = { lForm == 3 || lForm == 5 || lForm == 15 ? rsRecord[0].sValue : "", lForm == 5 ? "" : sDesc,
                ((lType & 16) != 0 || lForm == 15) && rsRecord.Fields.get_bItemExists("Matchcode") ? rsRecord["Matchcode"].sValue : "" };
            var asParts = new System.Collections.Generic.List<string>();
            foreach (string sPart in asAll) if (!string.IsNullOrEmpty(sPart) && !asParts.Contains(sPart)) asParts.Add(sPart);
            return string.Join(", ", asParts);
        }

        /// <summary>
        /// As above, the entity given by its number (tsEntities.EntityID).
        /// </summary>
        public static string gsGetEntityDesc(ClientInfo oClientInfo, int lEntityID, object vntRecordID, object nDescType = null)
        {
            return gsGetEntityDesc(oClientInfo, gsGetEntityName(oClientInfo, lEntityID), vntRecordID, nDescType);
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
