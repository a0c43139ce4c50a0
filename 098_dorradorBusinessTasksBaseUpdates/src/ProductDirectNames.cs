/*
 * After a product is deleted through EntityDelete, records its webshop direct call names in
 * tdWebShopProductInvalidDirectName. OnAfter collects the product's main direct call name and
 * every per-language name from tdWebShopProductDirectNames. mbInsertEntry writes one row per name,
 * with a description built from the product's row. The before and info events do nothing.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class ProductDirectNames : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            if (sPublisher != "EntityDelete")
            {
                sMsg = Dictionary.gsTranslate(oClientInfo,"ChangeLogDelete: Fehlerhafter Publisher") + " " + sPublisher;
                bError = true;
                return;
            }

            int lProductID = DataTypeFunctions.glCInt(sParams);
            if (lProductID == 0)
                return;

            // Only products with a tdWebshopProducts row are handled; IDs below 1 skip the lookup
            // altogether.
            if (lProductID > 0 && DataMethods.gbDBExists(oClientInfo, "*", "tdWebshopProducts", "ProductID=" + lProductID, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // The main direct call name has no language of its own, so it is filed under the
                // InternalLanguage property, with 'D' passed as the default.
                string sLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0);
                Recordset rsProduct = DataMethods.grsGetDBRecordset(oClientInfo, "Name1, Name2, Matchcode, ProductNumber", "tdProducts", "ProductID=" + lProductID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                string sDirectCallName = DataMethods.gsGetDBValue(oClientInfo, "DirectCallName", "tdWebShopProducts", "ProductID=" + lProductID,"", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!string.IsNullOrEmpty(sDirectCallName))
                    mbInsertEntry(oClientInfo, sLanguage, sDirectCallName, rsProduct);

                FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "DirectCallName, LanguageID", "tdWebShopProductDirectNames", "DirectCallName IS NOT NULL AND ProductID=" + lProductID,"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!frs.EOF)
                {
                    // Column 1 is LanguageID and column 0 is DirectCallName, following the order
                    // of the select list.
                    mbInsertEntry(oClientInfo, frs[1].sValue, frs[0].sValue, rsProduct);
                    frs.MoveNext();
                }
            }

            // Every path past the publisher check clears bError, except an ID of 0, which returns
            // earlier.
            bError = false;
            return;
        }

        private static void mbInsertEntry(ClientInfo oClientInfo, string sLanguage, string sDirectCallName, Recordset rsProductInfos)
        {
            string sFieldsSql;
            string sValuesSql;


            string sProductInfo = string.Empty;
            // When no product row is found, the description stays empty and the deleted-name
            // columns are left out, so only the base columns are written.
            if (rsProductInfos != null && !rsProductInfos.EOF)
                sProductInfo = rsProductInfos["ProductNumber"].sValue + ", " + rsProductInfos["Matchcode"].sValue;
            
            sFieldsSql = "LanguageID,ProductDesc,InvalidDirectCallName,DeleteDate";
            // DeleteDate is set to the current time.
            sValuesSql = sLanguage.gs2Sql() + "," + sProductInfo.gs2Sql() + "," + sDirectCallName.gs2Sql() + "," + DateTime.Now.gs2Sql(true);

            if (rsProductInfos != null && !rsProductInfos.EOF)
            {
                sFieldsSql += ",DeletedProductName1, DeletedProductName2, DeletedProductMatchcode";
                sValuesSql += "," + rsProductInfos["Name1"].sValue.gs2Sql() + "," + rsProductInfos["Name2"].sValue.gs2Sql() + "," + rsProductInfos["Matchcode"].sValue.gs2Sql();
            }

            // A name already in the table is not inserted again, so a name shared by several
            // languages gives a single row.
            if (!DataMethods.gbDBExists(oClientInfo, "InvalidDirectCallName", "tdWebShopProductInvalidDirectName", "InvalidDirectCallName=" + sDirectCallName.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProductInvalidDirectName (" + sFieldsSql + ") VALUES (" + sValuesSql + ")");
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
        }
    }
}
