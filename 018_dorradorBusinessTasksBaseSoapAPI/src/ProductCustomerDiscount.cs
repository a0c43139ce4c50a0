/*
 * A decimal quantity and discount pair, stored in oDyn under "Quantity" and "Discount"; the
 * two-argument constructor sets both, and the empty one leaves both unset.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductCustomerDiscount : TypedObject
    {
        public Decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity"); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        public Decimal Discount
        {
            get { return oDyn.get_cProp("Discount"); }
            set { oDyn.set_Prop("Discount", value); }
        }
        public ProductCustomerDiscount() { }
        public ProductCustomerDiscount(Decimal cQuantity, Decimal cDiscount)
        {
            Quantity = cQuantity;
            Discount = cDiscount;
        }
    }
}
