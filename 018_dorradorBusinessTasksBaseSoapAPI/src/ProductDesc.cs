namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the product description data.
    /// </summary>
    public class ProductDesc : TypedObject
    {
        /// <summary>
        /// Contains the language of the product.
        /// </summary>
        public string Language
        {
            // Marks which language this text set belongs to; Product.ProductDescs holds one entry
            // per language.
            get { return oDyn.get_sProp("Language", ""); }
            set { oDyn.set_Prop("Language", value); }
        }

        /// <summary>
        /// Contains the name of the product.
        /// </summary>
        public string Name1
        {
            // Language-specific counterpart of Product.Name1; unset values read as an empty
            // string, never null.
            get { return oDyn.get_sProp("Name1", ""); }
            set { oDyn.set_Prop("Name1", value); }
        }

        /// <summary>
        /// Contains the second name of the product.
        /// </summary>
        public string Name2
        {
            get { return oDyn.get_sProp("Name2", ""); }
            set { oDyn.set_Prop("Name2", value); }
        }

        /// <summary>
        /// Contains the description of the product.
        /// </summary>
        public string DescriptionText
        {
            get { return oDyn.get_sProp("DescriptionText", ""); }
            set { oDyn.set_Prop("DescriptionText", value); }
        }

        /// <summary>
        /// Contains the additional text of the product.
        /// </summary>
        public string AdditionalText
        {
            get { return oDyn.get_sProp("AdditionalText", ""); }
            set { oDyn.set_Prop("AdditionalText", value); }
        }

        /// <summary>
        /// Contains the webshop description of the product.
        /// </summary>
        public string WebDescription
        {
            // Kept apart from DescriptionText so the webshop text can differ from the general
            // description.
            get { return oDyn.get_sProp("WebDescription", ""); }
            set { oDyn.set_Prop("WebDescription", value); }
        }
    }
}
