/*
 * Holds one country's shipment settings: an ID, an exempt amount and a list of quantity/price
 * entries. Every value is kept in the oDyn bag under the property's own name, not in fields.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System;

    public class ShipmentCountry : TypedObject
    {
        public string CountryID
        {
            get
            {
                return oDyn.get_sProp("CountryID", "");
            }
            set
            {
                oDyn.set_Prop("CountryID", value);
            }
        }

        public decimal ExemptAmount
        {
            get
            {
                return oDyn.get_cProp("ExemptAmount", Decimal.Zero);
            }
            set
            {
                oDyn.set_Prop("ExemptAmount", value);
            }
        }

        public System.Collections.Generic.List<ShipmentCountryPrice> ShipmentCountryPrices
        {
            get
            {
                // On first read an empty list is stored in the bag and that stored instance is
                // returned, so items the caller adds stay in the object. A null assigned through
                // the setter is replaced by a new empty list on the next read.
                if (oDyn.get_oProp("ShipmentCountryPrices", null) == null)
                    oDyn.set_Prop("ShipmentCountryPrices", new System.Collections.Generic.List<ShipmentCountryPrice>());
                return (System.Collections.Generic.List<ShipmentCountryPrice>)oDyn.get_oProp("ShipmentCountryPrices", null);
            }
            set
            {
                oDyn.set_Prop("ShipmentCountryPrices", value);
            }
        }

        public ShipmentCountry(string sCountryID, decimal cExemptAmount)
        {
            this.CountryID = sCountryID;
            this.ExemptAmount = cExemptAmount;
        }

        public ShipmentCountry()
        {
        }
    }
}
