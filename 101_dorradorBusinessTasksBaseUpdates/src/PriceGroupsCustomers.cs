/*
 * When a customer price group is created as a copy, copies its tdPriceMatrix and tdDiscountMatrix
 * rows to the new group. In each copy the new ID replaces PriceGroupCustomer, a fresh MatrixID is
 * fetched, and the product group, quantity and value columns are carried over.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class PriceGroupsCustomers : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sOldRecordID;
            string sNewRecordID;
            string sStatement;
            Recordset rsRecords;

            sOldRecordID = oUpdate.sCopySourceID;
            sNewRecordID = oUpdate.sNewRecordID;
            // If this is not a copy (no source or no new ID), nothing is done and the save is
            // accepted.
            if (sOldRecordID.bIsNullOrEmpty() || sNewRecordID.bIsNullOrEmpty()) return true;

            /* Preismatrix */
            rsRecords = DataMethods.grsGetDBRecordset(oClientInfo, "PriceGroupProduct,Quantity,Price",
                                                      "tdPriceMatrix",
                                                      "PriceGroupCustomer=" + sOldRecordID.gs2Sql(),
                                                      "", "", wfEnumDataSources.wfDataSourceData);
            // Every price row of the source customer group is read once and inserted once.
            while (rsRecords.EOF == false)
            {
                // The value order matches the column list: new MatrixID, the source product group,
                // the new customer group, then quantity and price.
                sStatement = "INSERT INTO tdPriceMatrix (MatrixID,PriceGroupProduct,PriceGroupCustomer,Quantity,Price) VALUES (" +

                    dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPriceMatrix") + "," +
                    rsRecords["PriceGroupProduct"].sValue.gs2Sql() + "," +
                    sNewRecordID.gs2Sql() + "," +
                    rsRecords["Quantity"].cValue.gs2Sql() + "," +
                    rsRecords["Price"].cValue.gs2Sql() + ")";

                DataMethods2.glDBExecute(oClientInfo, sStatement);

                rsRecords.MoveNext();
            }

            /* Rabattmatrix*/
            rsRecords = DataMethods.grsGetDBRecordset(oClientInfo, "PriceGroupProduct,Quantity,Discount,MainMatrixID",
                                                      "tdDiscountMatrix",
                                                      "PriceGroupCustomer=" + sOldRecordID.gs2Sql(),
                                                      "", "", wfEnumDataSources.wfDataSourceData);
            // Discount rows are copied the same way as the price rows.
            while (rsRecords.EOF == false)
            {
                // MainMatrixID is carried over, so each copied discount row stays in the same main
                // matrix as its source.
                sStatement = "INSERT INTO tdDiscountMatrix (MatrixID,PriceGroupProduct,PriceGroupCustomer,Quantity,Discount,MainMatrixID) VALUES (" +

                    dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdDiscountMatrix") + "," +
                    rsRecords["PriceGroupProduct"].sValue.gs2Sql() + "," +
                    sNewRecordID.gs2Sql() + "," +
                    rsRecords["Quantity"].cValue.gs2Sql() + "," +
                    rsRecords["Discount"].cValue.gs2Sql() + "," +
                    rsRecords["MainMatrixID"].lValue + ")";

                DataMethods2.glDBExecute(oClientInfo, sStatement);

                rsRecords.MoveNext();
            }


            return true;
        }
    }
}
