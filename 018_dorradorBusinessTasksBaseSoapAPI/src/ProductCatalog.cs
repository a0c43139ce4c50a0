using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the properties of product catalogs.
    /// </summary>
    public class ProductCatalog : TypedObject
    {
        /// <summary>
        /// Contains the identifier of the product catalog.
        /// </summary>
        public int ProductCatalogID
        {
            get { return oDyn.get_lProp("ProductCatalogID", 0); }
            set { oDyn.set_Prop("ProductCatalogID", value); }
        }

        /// <summary>
        /// Contains the name of the product catalog.
        /// </summary>
        public string ProductCatalogName
        {
            get { return oDyn.get_sProp("ProductCatalogName", ""); }
            set { oDyn.set_Prop("ProductCatalogName", value); }
        }

        /// <summary>
        /// Contains the product catalog description objects of the product catalog.
        /// </summary>
        public List<ProductCatalogDesc> ProductCatalogDescs
        {
            get
            {
                // Never returns null; an empty list is stored on first access, so callers may add
                // to it directly.
                if (oDyn.get_oProp("ProductCatalogDescs", null) == null) oDyn.set_Prop("ProductCatalogDescs", new List<ProductCatalogDesc>());
                return (List<ProductCatalogDesc>)oDyn.get_oProp("ProductCatalogDescs", null);
            }
            set { oDyn.set_Prop("ProductCatalogDescs", value); }
        }

        /// <summary>
        /// Contains the tree affiliation of the product catalog.
        /// Structure: 1, 1.1, 1.1.1, 1.2, 1.2.2, 1.3, 1.3.1, 2.1 etc.
        /// </summary>
        public string ProductCatalogTree
        {
            // Dotted path gives the position in the catalog tree, for example 1.2 is the second
            // child of node 1.
            get { return oDyn.get_sProp("ProductCatalogTree", ""); }
            set { oDyn.set_Prop("ProductCatalogTree", value); }
        }

        /// <summary>
        /// Contains the sort order of the product catalog.
        /// </summary>
        public decimal ProductSortOrder
        {
            // Decimal rather than integer, so entries can sort between neighbours, for example 1.5
            // between 1 and 2.
            get { return oDyn.get_cProp("ProductSortOrder", 0); }
            set { oDyn.set_Prop("ProductSortOrder", value); }
        }

        public ProductCatalog() { }
        /// <summary>
        /// Only the identifier is set; name, tree and descriptions remain empty until assigned.
        /// </summary>
        public ProductCatalog(int lProductCatalogID)
        {
            ProductCatalogID = lProductCatalogID;
        }
    }
}
