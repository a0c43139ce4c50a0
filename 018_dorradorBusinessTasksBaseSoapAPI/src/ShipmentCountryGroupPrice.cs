/*
 * One quantity/price entry in a country group's shipment price list; both values sit in the oDyn
 * bag and read as zero until set.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System;

    public class ShipmentCountryGroupPrice : TypedObject
    {
        public decimal Quantity
        {
            get
            {
                return oDyn.get_cProp("Quantity", Decimal.Zero);
            }
            set
            {
                oDyn.set_Prop("Quantity", value);
            }
        }

        public decimal Price
        {
            get
            {
                return oDyn.get_cProp("Price", Decimal.Zero);
            }
            set
            {
                oDyn.set_Prop("Price", value);
            }
        }

        /// <summary>
        /// Goes through the property setters, so the values land in the bag exactly as later
        /// assignments would.
        /// </summary>
        public ShipmentCountryGroupPrice(decimal cQuantity, decimal cPrice)
        {
            this.Quantity = cQuantity;
            this.Price = cPrice;
        }

        public ShipmentCountryGroupPrice()
        {
        }
    }
}
