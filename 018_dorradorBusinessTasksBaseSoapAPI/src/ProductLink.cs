/*
 * Keeps the linked products and attribute objects of a product as lists in the inherited oDyn
 * property store, and each getter creates and stores an empty list on first read so callers can
 * add items without a null check.
 */
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductLink : TypedObject
    {
        /// <summary>
        /// Contains a list of products.
        /// </summary>
        public List<ProductLinkProduct> Products
        {
            get
            {
                // The new list is stored before it is read back, so later reads return this same
                // instance and items a caller adds are kept.
                if (oDyn.get_oProp("Products", null) == null) oDyn.set_Prop("Products", new List<ProductLinkProduct>());
                return (List<ProductLinkProduct>)oDyn.get_oProp("Products", null);
            }
            set { oDyn.set_Prop("Products", value); }
        }

        /// <summary>
        /// Contains the property objects of the product.
        /// </summary>
        public List<Attribute> Attributes
        {
            get
            {
                if (oDyn.get_oProp("Attributes", null) == null) oDyn.set_Prop("Attributes", new List<Attribute>());
                return (List<Attribute>)oDyn.get_oProp("Attributes", null);
            }
            set { oDyn.set_Prop("Attributes", value); }
        }
    }
}
