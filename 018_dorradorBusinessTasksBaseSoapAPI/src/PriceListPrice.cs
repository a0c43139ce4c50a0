using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Price entry of a price list; values live in the dynamic property store, so unset members
    /// read as zero.
    /// </summary>
    public class PriceListPrice : TypedObject
    {
        /// <summary>
        /// Contains the identifier of a price list entry.
        /// </summary>
        public int PriceListID
        {
            get { return oDyn.get_lProp("PriceListID", 0); }
            set { oDyn.set_Prop("PriceListID", value); }
        }

        /// <summary>
        /// Contains the information about quantity of a price list entry.
        /// </summary>
        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity", 0M); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        /// <summary>
        /// Contains the information about price of a price list entry.
        /// </summary>
        public decimal Price
        {
            get { return oDyn.get_cProp("Price", 0M); }
            set { oDyn.set_Prop("Price", value); }
        }

        public PriceListPrice() { }
        /// <summary>
        /// Sets all three values through the properties, so each ends up in the dynamic property
        /// store.
        /// </summary>
        public PriceListPrice(int lPriceListID, decimal cQuantity, decimal cPrice)
        {
            PriceListID = lPriceListID;
            Quantity = cQuantity;
            Price = cPrice;
        }
    }
}
