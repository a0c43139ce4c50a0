namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the values of a product required for the state display of currently not available articles.
    /// </summary>
    public class ProductStockInfo : TypedObject
    {
        /// <summary>
        /// Contains the identifier of the product.
        /// </summary>
        public int ProductID
        {
            // Together with VariantID identifies the stock line; VariantID zero means no variant
            // was set.
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        /// <summary>
        /// Contains the identifier of the product variant.
        /// </summary>
        public int VariantID
        {
            get { return oDyn.get_lProp("VariantID", 0); }
            set { oDyn.set_Prop("VariantID", value); }
        }

        /// <summary>
        /// Contains the description of the product variant.
        /// </summary>
        public string VariantDesc
        {
            get { return oDyn.get_sProp("VariantDesc", ""); }
            set { oDyn.set_Prop("VariantDesc", value); }
        }

        /// <summary>
        /// Contains the number of the product.
        /// </summary>
        public string ProductNumber
        {
            get { return oDyn.get_sProp("ProductNumber", ""); }
            set { oDyn.set_Prop("ProductNumber", value); }
        }

        /// <summary>
        /// Contains the total product quantity in the warehouse bookings.
        /// </summary>
        public decimal StockQuantity
        {
            // Unset reads as zero, so a missing value cannot be told apart from an empty stock
            // from this getter.
            get { return oDyn.get_cProp("StockQuantity", 0); }
            set { oDyn.set_Prop("StockQuantity", value); }
        }

        public ProductStockInfo() { }
        /// <summary>
        /// Only the product is set; variant, number and quantity stay at their empty defaults.
        /// </summary>
        public ProductStockInfo(int lProductID)
        {
            ProductID = lProductID;
        }
    }
}
