/*
 * Links a product group name to a customer ID with a decimal discount, all stored as keyed entries
 * in the inherited oDyn store.
 */
using System;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductGroupCustomerInformation : TypedObject
    {
        public String ProductGroupName
        {
            get { return oDyn.get_sProp("ProductGroupName", ""); }
            set { oDyn.set_Prop("ProductGroupName", value); }
        }

        public  Int32 CustomerID
        {
            get { return oDyn.get_lProp("CustomerID", 0); }
            set { oDyn.set_Prop("CustomerID", value); }

        }

        public Decimal Discount
        {
            // Passes 0M, a decimal zero, as the default when no discount is stored.
            get { return oDyn.get_cProp("Discount", 0M); }
            set { oDyn.set_Prop("Discount", value); }
        }

    }
}
