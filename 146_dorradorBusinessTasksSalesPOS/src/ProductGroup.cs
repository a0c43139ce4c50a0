/*
 * Tree node for a product group with name and description. Child groups go into a list created
 * with the node and are appended through addSubProductGroup.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class ProductGroup
    {
        private readonly List<ProductGroup> lstSubProductGroups = new List<ProductGroup>();

        public string productGroupName { get; set; }
        public string productGroupDesc { get; set; }

        public List<ProductGroup> subProductGroups { get { return this.lstSubProductGroups; } }

        public void addSubProductGroup(ProductGroup oProductGroup)
        {
            lstSubProductGroups.Add(oProductGroup);
        }
    }

}
