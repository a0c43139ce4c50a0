/*
 * One quantity/price entry in a single country's shipment price list, stored in the oDyn bag, with
 * zero returned for unset values.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System;

    public class ShipmentCountryPrice : TypedObject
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

        public ShipmentCountryPrice(decimal cQuantity, decimal cPrice)
        {
            this.Quantity = cQuantity;
            this.Price = cPrice;
        }

        /// <summary>
        /// Parameterless constructor, which XmlSerializer needs in order to create instances when
        /// deserializing.
        /// </summary>
        public ShipmentCountryPrice()
        {
        }
    }
}
