/*
 * Holds one discount entry of a discount matrix: a product price group, a customer price group, a
 * quantity and a discount, each kept as a keyed entry in the inherited oDyn store.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class DiscountMatrixDiscount : TypedObject
    {
        public string PriceGroupProduct
        {
            get { return oDyn.get_sProp("PriceGroupProduct", ""); }
            set { oDyn.set_Prop("PriceGroupProduct", value); }
        }


        public string PriceGroupCustomer
        {
            get { return oDyn.get_sProp("PriceGroupCustomer", ""); }
            set { oDyn.set_Prop("PriceGroupCustomer", value); }
        }


        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity", 0); }
            set { oDyn.set_Prop("Quantity", value); }
        }


        public decimal Discount
        {
            get { return oDyn.get_cProp("Discount", 0); }
            set { oDyn.set_Prop("Discount", value); }
        }

        public DiscountMatrixDiscount()
        {
        }
        
        /// <summary>
        /// Assigns all four values through the property setters. The parameterless constructor
        /// stores nothing, so its reads return the defaults passed by the getters.
        /// </summary>
        public DiscountMatrixDiscount(string sPriceGroupProduct, string sPriceGroupCustomer,
            decimal cQuantity, decimal cDiscount)
        {
            PriceGroupProduct = sPriceGroupProduct;
            PriceGroupCustomer = sPriceGroupCustomer;
            Quantity = cQuantity;
            Discount = cDiscount;
        }
    }
}
