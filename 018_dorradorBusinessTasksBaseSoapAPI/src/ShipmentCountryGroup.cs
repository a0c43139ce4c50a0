/*
 * Same layout as the per-country shipment record, but keyed by a country group name. The name, an
 * exempt amount and a list of quantity/price entries all live in the oDyn bag, and unset values
 * read as an empty string or zero.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System;

    public class ShipmentCountryGroup : TypedObject
    {
        public string CountryGroupName
        {
            get
            {
                return oDyn.get_sProp("CountryGroupName", "");
            }
            set
            {
                oDyn.set_Prop("CountryGroupName", value);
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

        public System.Collections.Generic.List<ShipmentCountryGroupPrice> ShipmentCountryGroupPrices
        {
            get
            {
                // Creates and stores an empty list when none is held, then reads the bag again, so
                // the list returned is the one the object holds and additions to it persist.
                if (oDyn.get_oProp("ShipmentCountryGroupPrices", null) == null)
                    oDyn.set_Prop("ShipmentCountryGroupPrices", new System.Collections.Generic.List<ShipmentCountryGroupPrice>());
                return (System.Collections.Generic.List<ShipmentCountryGroupPrice>)oDyn.get_oProp("ShipmentCountryGroupPrices", null);
            }
            set
            {
                oDyn.set_Prop("ShipmentCountryGroupPrices", value);
            }
        }

        public ShipmentCountryGroup(string sCountryGroupName, decimal cExemptAmount)
        {
            this.CountryGroupName = sCountryGroupName;
            this.ExemptAmount = cExemptAmount;
        }

        public ShipmentCountryGroup()
        {
        }
    }
}
