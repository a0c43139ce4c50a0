using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>Customers made as copies of a template customer (the web shop's new buyers).</summary>
    public class CustomerServicesT
    {
        /// <summary>
        /// Copies the template customer that the general property sProperty names (its CustomerID)
        /// under the next record ID and customer number; with bCopyAddress its address too, under
        /// the next address ID and number and in country sCountry when given. The new CustomerID,
        /// 0 without a template.
        /// </summary>
        public static int glCopyCustomerTemplate2(ClientInfo oClientInfo, string sProperty, string sCountry, bool bCopyAddress)
        {
            int lTemplateID = GeneralProperties.glGetGeneralProperty(oClientInfo, sProperty, 0);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdCustomers", "CustomerID=@ID", new QueryParams("ID", lTemplateID));
            if (rs.EOF) return 0;
            int lAddressID = rs["AddressID"].lValue;
            if (bCopyAddress)
            {
                Recordset rsAddress = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdAddresses", "AddressID=@ID", new QueryParams("ID", lAddressID));
                if (rsAddress.EOF) return 0;
                lAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
                rsAddress.get_Fields("AddressID").Value = lAddressID;
                rsAddress.get_Fields("AddressNumber").Value = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses");
                if (!string.IsNullOrEmpty(sCountry)) rsAddress.get_Fields("Country").Value = sCountry;
                DataMethods2.glDBExecute(oClientInfo, DataTools.gsGetInsertStmt(rsAddress, "tdAddresses"));
            }
            int lCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers");
            rs.get_Fields("CustomerID").Value = lCustomerID;
            rs.get_Fields("AddressID").Value = lAddressID;
            rs.get_Fields("CustomerNumber").Value = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers");
            return DataMethods2.glDBExecute(oClientInfo, DataTools.gsGetInsertStmt(rs, "tdCustomers")) == 1 ? lCustomerID : 0;
        }
    }
}
