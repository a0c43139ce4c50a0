namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the properties of the product.
    /// </summary>
    public class ProductLinkProduct : Product
    {
        /// <summary>
        /// Contains the sort key of the webshop product.
        /// </summary>
        public int SortKey
        {
            // Unset sort keys read as zero, so unsorted linked products all share the same key.
            get { return oDyn.get_lProp("SortKey", 0); }
            set { oDyn.set_Prop("SortKey", value); }
        }
    }
}
