/*
 * Describes a product state by ID and description, together with lock flags for sales orders,
 * sales deliveries, purchase orders, the web portal and PPS. Most flags have a matching
 * description string, but WebPortalLock has none. Every value is a keyed entry in the inherited
 * oDyn store, and every flag reads false until it is stored, so a new state reports no lock.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductState : TypedObject
    {
        public int StateID
        {
            get { return oDyn.get_lProp("StateID", 0); }
            set { oDyn.set_Prop("StateID", value); }
        }


        public string StateDesc
        {
            get { return oDyn.get_sProp("StateDesc", ""); }
            set { oDyn.set_Prop("StateDesc", value); }
        }


        /// <summary>
        /// Each lock flag and its description are stored under separate keys, so setting one does
        /// not change the other.
        /// </summary>
        public bool SalesOrderLock
        {
            get { return oDyn.get_bProp("SalesOrderLock", false); }
            set { oDyn.set_Prop("SalesOrderLock", value); }
        }


        public string SalesOrderLockDesc
        {
            get { return oDyn.get_sProp("SalesOrderLockDesc", ""); }
            set { oDyn.set_Prop("SalesOrderLockDesc", value); }
        }


        public bool SalesDeliveryLock
        {
            get { return oDyn.get_bProp("SalesDeliveryLock", false); }
            set { oDyn.set_Prop("SalesDeliveryLock", value); }
        }


        public string SalesDeliveryLockDesc
        {
            get { return oDyn.get_sProp("SalesDeliveryLockDesc", ""); }
            set { oDyn.set_Prop("SalesDeliveryLockDesc", value); }
        }

        public bool PurchaseOrderLock
        {
            get { return oDyn.get_bProp("PurchaseOrderLock", false); }
            set { oDyn.set_Prop("PurchaseOrderLock", value); }
        }


        public string PurchaseOrderLockDesc
        {
            get { return oDyn.get_sProp("PurchaseOrderLockDesc", ""); }
            set { oDyn.set_Prop("PurchaseOrderLockDesc", value); }
        }


        /// <summary>
        /// This is the only lock flag without a companion description property.
        /// </summary>
        public bool WebPortalLock
        {
            get { return oDyn.get_bProp("WebPortalLock", false); }
            set { oDyn.set_Prop("WebPortalLock", value); }
        }


        public bool PPSLock
        {
            get { return oDyn.get_bProp("PPSLock", false); }
            set { oDyn.set_Prop("PPSLock", value); }
        }


        public string PPSLockDesc
        {
            get { return oDyn.get_sProp("PPSLockDesc", ""); }
            set { oDyn.set_Prop("PPSLockDesc", value); }
        }
    }
}
