namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the product catalog description data.
    /// </summary>
    public class ProductCatalogDesc : TypedObject
    {
        /// <summary>
        /// Contains the language of the product catalog.
        /// </summary>
        public string Language
        {
            // Each description is tied to one language; a catalog holds one entry per language in
            // ProductCatalogDescs.
            get { return oDyn.get_sProp("Language", ""); }
            set { oDyn.set_Prop("Language", value); }
        }

        /// <summary>
        /// Contains the description of the product catalog.
        /// </summary>
        public string CatalogDesc
        {
            get { return oDyn.get_sProp("CatalogDesc", ""); }
            set { oDyn.set_Prop("CatalogDesc", value); }
        }
    }
}
