/*
 * Tree node for a product catalog with an ID, description and expanded flag. Child catalogs live
 * in a list created with the node and are added via addSubProductCatalog or the returned list.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class ProductCatalog
    {
        private readonly List<ProductCatalog> lstSubProductCatalogs = new List<ProductCatalog>();

        public int productCatalogID { get; set; }
        public string productCatalogDesc { get; set; }
        public List<ProductCatalog> subProductCatalogs { get { return this.lstSubProductCatalogs; } }
        public bool expanded { get; set; }

        public void addSubProductCatalog(ProductCatalog oProductCatalog)
        {
            lstSubProductCatalogs.Add(oProductCatalog);
        }
    }
}
