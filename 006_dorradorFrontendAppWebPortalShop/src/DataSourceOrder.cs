/*
 * Supplies custom sort orders for the web portal's product and document lists. OnBefore reacts to
 * the WebPortal "DataSourceOrder" event for the "webshopproducts" and "documents" sources and
 * reads the numeric OrderFieldID from the DynamicObject in oParam. It then writes an ORDER BY
 * expression into OrderField, and for some IDs also appends a LEFT JOIN to the object's Tables
 * property. IDs not listed in the switch leave the object unchanged. OnAfter and OnInfo do
 * nothing.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    public class DataSourceOrder : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sPublisher != "WebPortal" || sEventName != "DataSourceOrder")
                return;

            // Lowercasing makes the source name check case-insensitive.
            sParams = sParams.LCase();
            if (sParams != "webshopproducts" && sParams != "documents")
                return;

            DynamicObject oDO = (DynamicObject)oParam;
            if (oDO == null)
                return;

            PortalInfo oPortalInfo = (PortalInfo)oDO.get_oProp("PortalInfo");
            if (oPortalInfo == null)
                return;

            int lOrderFieldID = oDO.get_lProp("OrderFieldID");

            switch (lOrderFieldID)
            {
                case 112: //Zuletzt Angeschaut
                    // Sorts products by their latest click in the current log session on portal
                    // pages with LogValueID 3, newest first. Products never clicked get a NULL
                    // sort value.
                    oDO.set_Prop("OrderField", "(SELECT top 1 LP.ClickDate FROM tdWPLogPos LP WHERE LP.LogValue = tdProducts.ProductID " +
                        "AND LP.LogID = " + oPortalInfo.lLogID.ToString() +
                        "AND LP.PageID IN  (SELECT PageID FROM tdWPPages WHERE LogValueID=3 AND PortalID=" + oPortalInfo.lPortalID.ToString() + ") " +
                        "ORDER BY LP.ClickDate DESC) DESC ");

                    break;
                case 107: //Sortierung Katalog-Zuordnung
                    int lCatalogID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "CurrentCatalogID");
                    // Without a current catalog the sort is cleared instead of joining catalog
                    // assignments that cannot be resolved.
                    if (lCatalogID == 0)
                        oDO.set_Prop("OrderField", "");
                    else
                    {
                        oDO.set_Prop("OrderField", "tdProductCatalogProducts.ProductSortOrder, tdProducts.ProductNumber");
                        // The join is appended to the existing Tables text. Using LEFT JOIN
                        // restricted to the current catalog keeps products that have no sort entry
                        // in that catalog.
                        oDO.set_Prop("Tables", oDO.get_sProp("Tables", "") + " LEFT JOIN tdProductCatalogProducts ON tdProducts.ProductID=tdProductCatalogProducts.ProductID" +
                            " AND tdProductCatalogProducts.CatalogID=" + lCatalogID.ToString());
                    }

                    break;
                case 109:
                case 110:
                    // 109 sorts ascending and 110 descending by the price from the shop's
                    // OrderPriceList. Without such a list the sort is cleared.
                    int lShopID = ShopFunctions.glGetCurrentShopID(oPortalInfo);
                    int lOrderPriceListID = DataMethods.glGetDBValue(oClientInfo, "OrderPriceList", "tdWPShops", "ShopID=" + lShopID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lOrderPriceListID == 0)
                        oDO.set_Prop("OrderField", "");
                    else
                    {
                        if (lOrderFieldID == 109)
                            oDO.set_Prop("OrderField", "tdPriceListProducts.Price");
                        else
                            oDO.set_Prop("OrderField", "tdPriceListProducts.Price DESC");

                        // The join only takes price rows with quantity 0 and variant 0 from the
                        // chosen list, so the sort uses those rows and not quantity or variant
                        // prices.
                        oDO.set_Prop("Tables", oDO.get_sProp("Tables", "") + " LEFT JOIN tdPriceListProducts ON tdProducts.ProductID=tdPriceListProducts.ProductID " +
                            " AND tdPriceListProducts.Quantity=0 " +
                            " AND tdPriceListProducts.VariantID=0 " +
                            " AND tdPriceListProducts.PriceListID=" + lOrderPriceListID.ToString());
                    }

                    break;

                case 305:
                case 306:
                    // Documents are sorted by their PosID in the current product's document list,
                    // ascending for 305 and descending for 306. The product comes from the
                    // ProductID portal parameter.
                    var sOrderField = "(SELECT TOP 1 PosID FROM tdWebShopProductDocuments WHERE tdWebShopProductDocuments.DocumentID = tdDocuments.DocumentID " +
                        "AND ProductID= " + Toolfunctions.glGetWebPortalParam(oPortalInfo,"ProductID").ToString() +")";
                    if (lOrderFieldID == 306)
                        sOrderField += " DESC ";
                    oDO.set_Prop("OrderField", sOrderField);
                    break;

                case 3002:
                case 3003:
                    // Same pattern for text documents: PosIndex within the current TextID,
                    // ascending for 3002 and descending for 3003.
                    var sOrderField2 = "(SELECT TOP 1 PosIndex FROM tdWPTextDocuments WHERE tdWPTextDocuments.DocumentID=tdDocuments.DocumentID AND TextID= "
                        + Toolfunctions.glGetWebPortalParam(oPortalInfo, "TextID").ToString() + ")";
                    if (lOrderFieldID == 3003)
                        sOrderField2 += " DESC ";
                    oDO.set_Prop("OrderField", sOrderField2);
                    break;
            }
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
    }
}
