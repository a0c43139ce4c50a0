using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the properties of a shipment condition.
    /// </summary>
    public class ShipmentCondition : TypedObject
    {
        /// <summary>
        /// Contains the name of the shipment condition.
        /// </summary>
        public string ShipmentCondName
        {
            get { return oDyn.get_sProp("ShipmentCondName", ""); }
            set { oDyn.set_Prop("ShipmentCondName", value); }
        }

        /// <summary>
        /// Contains the description of the shipment condition.
        /// </summary>
        public string ShipmentCondDesc
        {
            get { return oDyn.get_sProp("ShipmentCondDesc", ""); }
            set { oDyn.set_Prop("ShipmentCondDesc", value); }
        }

        /// <summary>
        /// Contains the calculation base of the shipment condition.
        /// </summary>
        public int CalculationBase
        {
            // Stored as a plain integer code; unset reads as zero.
            get { return oDyn.get_lProp("CalculationBase", 0); }
            set { oDyn.set_Prop("CalculationBase", value); }
        }

        /// <summary>
        /// Contains a list of shipment countries.
        /// </summary>
        public List<ShipmentCountry> ShipmentCountries
        {
            get
            {
                // Lazily creates and stores an empty list, so callers can add countries without a
                // null check.
                if (oDyn.get_oProp("ShipmentCountries", null) == null) oDyn.set_Prop("ShipmentCountries", new List<ShipmentCountry>());
                return (List<ShipmentCountry>)oDyn.get_oProp("ShipmentCountries", null);
            }
            set { oDyn.set_Prop("ShipmentCountries", value); }
        }

        /// <summary>
        /// Contains a list of shipment country groups.
        /// </summary>
        public List<ShipmentCountryGroup> ShipmentCountryGroups
        {
            get
            {
                if (oDyn.get_oProp("ShipmentCountryGroups", null) == null) oDyn.set_Prop("ShipmentCountryGroups", new List<ShipmentCountryGroup>());
                return (List<ShipmentCountryGroup>)oDyn.get_oProp("ShipmentCountryGroups", null);
            }
            set { oDyn.set_Prop("ShipmentCountryGroups", value); }
        }

        /// <summary>
        /// Contains the product of a shipment condition.
        /// </summary>
        public Product ShipmentCondProduct
        {
            get
            {
                // Reading this creates and stores an empty product whose BaseDecimals is zero, so
                // a condition never returns a null product.
                if (oDyn.get_oProp("ShipmentCondProduct", null) == null) oDyn.set_Prop("ShipmentCondProduct", new Product());
                return (Product)oDyn.get_oProp("ShipmentCondProduct", null);
            }
            set { oDyn.set_Prop("ShipmentCondProduct", value); }
        }

        /// <summary>
        /// Sets only name and description; the lists and the product are created lazily on first
        /// read.
        /// </summary>
        public ShipmentCondition(string sShipmentCondName, string sShipmentCondDesc)
        {
            ShipmentCondName = sShipmentCondName;
            ShipmentCondDesc = sShipmentCondDesc;
        }

        public ShipmentCondition() { }
    }
}
