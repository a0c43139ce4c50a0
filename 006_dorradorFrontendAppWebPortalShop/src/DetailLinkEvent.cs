/*
 * Rewrites detail link targets for the web portal's shop. OnBefore reads Name, ID and
 * DetailLinkRefType from the DynamicObject in oParam without checking publisher or event name.
 * When a link refers to a shopping cart position but must open a product page, it replaces the
 * position ID with that position's product ID and renames the link parameter to ProductID. Any
 * other name is left unchanged. OnAfter and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using static dorrador.Sys.Data.PublicEnums;


namespace dorrador.FrontendApp.WebPortal.Shop
{
    public class DetailLinkEvent : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DynamicObject oDO = (DynamicObject)oParam;
            if (oDO == null)
                return;

            string sName = oDO.get_sProp("Name","");
            string sID = oDO.get_sProp("ID","");
            string sDetailLinkRefType = oDO.get_sProp("DetailLinkRefType", "");

            switch (sName)
            {
                case "ShoppingCartPosID":
                    // Only links to Products are rewritten. A position link with any other
                    // DetailLinkRefType keeps ShoppingCartPosID.
                    if (sDetailLinkRefType == "Products")
                    {
                        // sID is converted with glCInt before building the condition. If no
                        // position matches, the product ID falls back to 0 and that value is
                        // written as the new ID.
                        int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdWPShoppingCartPos", "PosID=" + DataTypeFunctions.glCInt(sID).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oDO.set_Prop("Name", "ProductID");
                        // Name and ID are changed together, so the link consumer receives a
                        // matching name and value pair.
                        oDO.set_Prop("ID", lProductID);
                    }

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
