/*
 * Holds one price tier: a decimal quantity and the decimal price that goes with it, both kept in
 * the inherited oDyn store.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductCustomerPrice : TypedObject
    {
        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity", 0); }
            set { oDyn.set_Prop("Quantity", value); }
        }


        public decimal Price
        {
            get { return oDyn.get_cProp("Price", 0); }
            set { oDyn.set_Prop("Price", value); }
        }

        public ProductCustomerPrice()
        {
        }


        /// <summary>
        /// Sets both values through the setters so that they are stored in oDyn.
        /// </summary>
        public ProductCustomerPrice(decimal cQuantity, decimal cPrice)
        {

           Quantity = cQuantity;
           Price    = cPrice;

        }


    } // end public class ProductCustomerPrice: TypedObject
}
