using System;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    // An item as eBay lists it (orders, disputes, the reset job): the listing model plus its eBay ItemID.
    public class ListedItem : Item
    {
        public string sItemID { get; set; }

        public bool gbInitializeItemItemType(ClientInfo oClientInfo, ItemType oItemType)
        {
            if (oItemType == null) return false;
            sItemID = oItemType.ItemID;
            sTitle = oItemType.Title;
            sSubTitle = oItemType.SubTitle;
            sDescription = oItemType.Description;
            sSKU = oItemType.SKU;
            return true;
        }
    }
}
