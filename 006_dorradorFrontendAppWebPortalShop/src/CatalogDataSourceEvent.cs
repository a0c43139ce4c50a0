/*
 * Restricts the web portal's product catalog data source to approved catalogs. OnBefore acts only
 * on the WebPortal "DataSourceGeneralClause" event for "ProductCatalogs". It takes the PortalInfo
 * from the DynamicObject passed as oParam and writes the catalog approval clause back into that
 * object. OnAfter and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    public class CatalogDataSourceEvent : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sPublisher != "WebPortal" || sEventName != "DataSourceGeneralClause")
                return;
            if (sParams != "ProductCatalogs")
                return;

            DynamicObject oDO = (DynamicObject)oParam;
            if (oDO == null)
                return;

            PortalInfo oPortalInfo = (PortalInfo)oDO.get_oProp("PortalInfo");
            if (oPortalInfo == null)
                return;
            // UseApprovals is read per portal with false as the default, so a portal without a row
            // keeps its clause. When the flag is set, the Clause property is replaced rather than
            // extended.
            if (DataMethods.gbGetDBValue(oPortalInfo.oClientInfo, "UseApprovals", "tdWPPortals", "PortalID=" + oPortalInfo.lPortalID.ToString(), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                oDO.set_Prop("Clause", ShopFunctions.gsGetCatalogApprovalClause(oPortalInfo));
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {

        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
    }
}
