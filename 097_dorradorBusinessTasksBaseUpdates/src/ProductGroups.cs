/*
 * When a product group is created as a copy of another, the source group's attribute names in
 * tdProductGroupAttributes are copied to the new group, skipping names the new group already has.
 * In every other case the method returns true without touching the database.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class ProductGroups : IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // only before insert
            if (!oUpdate.sRecordID.bIsNullOrEmpty() || oUpdate.sCopySourceID.bIsNullOrEmpty()) return true;
            // Stops when no new ID is known yet, or when it equals the source, since copying would
            // then only find the source's own rows.
            if (oUpdate.sNewRecordID.bIsNullOrEmpty() || oUpdate.sNewRecordID == oUpdate.sCopySourceID) return true;
            string sTable = "tdProductGroupAttributes";
            // Only AttributeName is selected, so frs[0] below is that column.
            var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "AttributeName", sTable, "ProductGroup=" + oUpdate.sCopySourceID.gs2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                string sWhere = "ProductGroup=@ProductGroup AND AttributeName=@AttributeName";
                var P = new QueryParams();
                P.AddParam("ProductGroup", oUpdate.sNewRecordID);
                P.AddParam("AttributeName", frs[0].sValue);
                // The same parameters P serve both the existence check and the insert, so running
                // this twice for the same group adds no duplicate attribute rows.
                if (!DataMethods.gbDBExistsPQ(oClientInfo, "AttributeName", sTable, sWhere, P, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string sSQL = "INSERT INTO " + sTable + " (ProductGroup,AttributeName) " +
                                  " VALUES(@ProductGroup, @AttributeName) ";
                    DataMethods2.glDBExecutePQ(oClientInfo, sSQL, P);
                }
                frs.MoveNext();
            }
            // Returns true whether or not any attribute was copied.
            return true;
        }
    }
}
