using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the properties of a product.
    /// </summary>
    public class Product : TypedObject
    {
        /// <summary>
        /// Contains the unique identifier of the product.
        /// </summary>
        public int ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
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
        /// Contains the name of the product.
        /// </summary>
        public string Name1
        {
            get { return oDyn.get_sProp("Name1", ""); }
            set { oDyn.set_Prop("Name1", value); }
        }

        /// <summary>
        /// Contains the name of the product.
        /// </summary>
        public string Name2
        {
            get { return oDyn.get_sProp("Name2", ""); }
            set { oDyn.set_Prop("Name2", value); }
        }

        /// <summary>
        /// Contains the information if the product is inactive.
        /// </summary>
        public bool InActive
        {
            get { return oDyn.get_bProp("InActive", false); }
            set { oDyn.set_Prop("InActive", value); }
        }

        /// <summary>
        /// Contains the type of the product.
        /// </summary>
        public int ProductType
        {
            get { return oDyn.get_lProp("ProductType", 0); }
            set { oDyn.set_Prop("ProductType", value); }
        }

        /// <summary>
        /// Contains the matchcode of the product.
        /// </summary>
        public string Matchcode
        {
            get { return oDyn.get_sProp("Matchcode", ""); }
            set { oDyn.set_Prop("Matchcode", value); }
        }

        /// <summary>
        /// Contains an additional lookup value for a product.
        /// </summary>
        public string MatchcodeAdd
        {
            get { return oDyn.get_sProp("MatchcodeAdd", ""); }
            set { oDyn.set_Prop("MatchcodeAdd", value); }
        }

        /// <summary>
        /// Contains the taxation identifier of the product.
        /// </summary>
        public int Taxation
        {
            get { return oDyn.get_lProp("Taxation", 0); }
            set { oDyn.set_Prop("Taxation", value); }
        }

        /// <summary>
        /// Contains the description of the product.
        /// </summary>
        public List<ProductDesc> ProductDescs
        {
            get 
            { 
                // Lazily stores an empty list on first read, so the getter never returns null and
                // items added to the returned list stay on the product.
                if (oDyn.get_oProp("ProductDescs", null) == null) oDyn.set_Prop("ProductDescs", new List<ProductDesc>());
                return (List<ProductDesc>) oDyn.get_oProp("ProductDescs", null);
            }
            set { oDyn.set_Prop("ProductDescs", value); }
        }

        /// <summary>
        /// Contains the product group of the product.
        /// </summary>
        public string ProductGroup
        {
            get { return oDyn.get_sProp("ProductGroup", ""); }
            set { oDyn.set_Prop("ProductGroup", value); }
        }

        /// <summary>
        /// Contains the base unit of the product.
        /// </summary>
        public string BaseUnit
        {
            get { return oDyn.get_sProp("BaseUnit", ""); }
            set { oDyn.set_Prop("BaseUnit", value); }
        }

        /// <summary>
        /// Contains the price base unit of the product.
        /// </summary>
        public string PriceBaseUnit
        {
            get { return oDyn.get_sProp("PriceBaseUnit", ""); }
            set { oDyn.set_Prop("PriceBaseUnit", value); }
        }

        /// <summary>
        /// Contains the sales unit of the product.
        /// </summary>
        public string SalesUnit
        {
            get { return oDyn.get_sProp("SalesUnit", ""); }
            set { oDyn.set_Prop("SalesUnit", value); }
        }

        /// <summary>
        /// Contains the stock unit of the product.
        /// </summary>
        public string StockUnit
        {
            get { return oDyn.get_sProp("StockUnit", ""); }
            set { oDyn.set_Prop("StockUnit", value); }
        }

        /// <summary>
        /// Contains the information if the StockUnit property is specified.
        /// </summary>
        [XmlIgnore]
        public bool StockUnitSpecified
        {
            // True when the flag was set or StockUnit was ever assigned, so assigning the value
            // alone makes the serializer write it.
            get { return oDyn.get_bProp("StockUnitSpecified", false) || oDyn.bPropExists("StockUnit"); }
            set { oDyn.set_Prop("StockUnitSpecified", value); }
        }

        /// <summary>
        /// Contains the quantity conversion between StockUnit and BaseUnit.
        /// </summary>
        public decimal StockUnitConversion
        {
            get { return oDyn.get_cProp("StockUnitConversion", 0); }
            set { oDyn.set_Prop("StockUnitConversion", value); }
        }

        /// <summary>
        /// Contains the information if the StockUnitConversion property is specified.
        /// </summary>
        [XmlIgnore]
        public bool StockUnitConversionSpecified
        {
            // Assigning StockUnitConversion, even to zero, is enough to make it count as
            // specified.
            get { return oDyn.get_bProp("StockUnitConversionSpecified", false) || oDyn.bPropExists("StockUnitConversion"); }
            set { oDyn.set_Prop("StockUnitConversionSpecified", value); }
        }

        /// <summary>
        /// Contains the number of decimal digits of a product in the webshop.
        /// </summary>
        public int BaseDecimals
        {
            get { return oDyn.get_lProp("BaseDecimals", 0); }
            set { oDyn.set_Prop("BaseDecimals", value); }
        }

        /// <summary>
        /// Contains the actual quantity of a product sold in the webshop.
        /// </summary>
        public decimal SalesQuantity
        {
            get { return oDyn.get_cProp("SalesQuantity", 0); }
            set { oDyn.set_Prop("SalesQuantity", value); }
        }

        /// <summary>
        /// Contains the product catalog objects of the product.
        /// </summary>
        public List<ProductCatalog> ProductCatalogs
        {
            get
            {
                if (oDyn.get_oProp("ProductCatalogs", null) == null) oDyn.set_Prop("ProductCatalogs", new List<ProductCatalog>());
                return (List<ProductCatalog>)oDyn.get_oProp("ProductCatalogs", null);
            }
            set { oDyn.set_Prop("ProductCatalogs", value); }
        }

        /// <summary>
        /// Contains the manufacturer number of the product.
        /// </summary>
        public string ManufacturerNumber
        {
            get { return oDyn.get_sProp("ManufacturerNumber", ""); }
            set { oDyn.set_Prop("ManufacturerNumber", value); }
        }

        /// <summary>
        /// Contains the main supplier identifier of the product.
        /// </summary>
        public int MainSupplier
        {
            get { return oDyn.get_lProp("MainSupplier", 0); }
            set { oDyn.set_Prop("MainSupplier", value); }
        }

        /// <summary>
        /// Contains the weight of the product.
        /// </summary>
        public decimal ProductWeight
        {
            get { return oDyn.get_cProp("ProductWeight", 0); }
            set { oDyn.set_Prop("ProductWeight", value); }
        }

        /// <summary>
        /// Contains the weight unit of the product.
        /// </summary>
        public string WeightUnit
        {
            get { return oDyn.get_sProp("WeightUnit", ""); }
            set { oDyn.set_Prop("WeightUnit", value); }
        }

        /// <summary>
        /// Contains the length of the product.
        /// </summary>
        public decimal ProductLength
        {
            get { return oDyn.get_cProp("ProductLength", 0); }
            set { oDyn.set_Prop("ProductLength", value); }
        }

        /// <summary>
        /// Contains the information if the ProductLength property is specified.
        /// </summary>
        [XmlIgnore]
        public bool ProductLengthSpecified
        {
            // Always true, so the length is always serialized, even as zero; the setter stores a
            // flag this getter never reads.
            get { return true; }
            set { oDyn.set_Prop("ProductLengthSpecified", value); }
        }

        /// <summary>
        /// Contains the width of the product.
        /// </summary>
        public decimal ProductWidth
        {
            get { return oDyn.get_cProp("ProductWidth", 0); }
            set { oDyn.set_Prop("ProductWidth", value); }
        }

        /// <summary>
        /// Contains the information if the ProductWidth property is specified.
        /// </summary>
        [XmlIgnore]
        public bool ProductWidthSpecified
        {
            // Always true regardless of the stored flag, so width zero is still written.
            get { return true; }
            set { oDyn.set_Prop("ProductWidthSpecified", value); }
        }

        /// <summary>
        /// Contains the height of the product.
        /// </summary>
        public decimal ProductHeight
        {
            get { return oDyn.get_cProp("ProductHeight", 0); }
            set { oDyn.set_Prop("ProductHeight", value); }
        }

        /// <summary>
        /// Contains the information if the ProductHeight property is specified.
        /// </summary>
        [XmlIgnore]
        public bool ProductHeightSpecified
        {
            // Always true; the stored flag has no effect on serialization.
            get { return true; }
            set { oDyn.set_Prop("ProductHeightSpecified", value); }
        }

        /// <summary>
        /// Contains the information if the product is tradeable in the webshop.
        /// </summary>
        public bool IsWebshopProduct
        {
            get { return oDyn.get_bProp("IsWebshopProduct", false); }
            set { oDyn.set_Prop("IsWebshopProduct", value); }
        }

        /// <summary>
        /// Contains the information if the IsWebshopProduct property is specified.
        /// </summary>
        [XmlIgnore]
        public bool IsWebshopProductSpecified
        {
            // Lets false be sent explicitly: once IsWebshopProduct is assigned it is serialized
            // even when false.
            get { return oDyn.get_bProp("IsWebshopProductSpecified", false) || oDyn.bPropExists("IsWebshopProduct"); }
            set { oDyn.set_Prop("IsWebshopProductSpecified", value); }
        }

        /// <summary>
        /// Contains the information if the product is not shown in the webshop.
        /// </summary>
        public bool HideProduct
        {
            get { return oDyn.get_bProp("HideProduct", false); }
            set { oDyn.set_Prop("HideProduct", value); }
        }

        /// <summary>
        /// Contains the information if the HideProduct property is specified.
        /// </summary>
        [XmlIgnore]
        public bool HideProductSpecified
        {
            // Once HideProduct is assigned, false is written too, so a receiver can tell an
            // explicit false from an absent value.
            get { return oDyn.get_bProp("HideProductSpecified", false) || oDyn.bPropExists("HideProduct"); }
            set { oDyn.set_Prop("HideProductSpecified", value); }
        }

        /// <summary>
        /// Contains the state of the product.
        /// </summary>
        public int ProductState
        {
            get { return oDyn.get_lProp("ProductState", 0); }
            set { oDyn.set_Prop("ProductState", value); }
        }

        /// <summary>
        /// Contains the information if the ProductState property is specified.
        /// </summary>
        [XmlIgnore]
        public bool ProductStateSpecified
        {
            // Always true, so ProductState is always serialized, including the default zero.
            get { return true; }
            set { oDyn.set_Prop("ProductStateSpecified", value); }
        }

        /// <summary>
        /// Contains the string representation of the product state.
        /// </summary>
        public string ProductStateText
        {
            get { return oDyn.get_sProp("ProductStateText", ""); }
            set { oDyn.set_Prop("ProductStateText", value); }
        }

        /// <summary>
        /// Contains the EAN number.
        /// </summary>
        public string EANNumber
        {
            get { return oDyn.get_sProp("EANNumber", ""); }
            set { oDyn.set_Prop("EANNumber", value); }
        }

        /// <summary>
        /// Contains the origin country.
        /// </summary>
        public string OriginCountry
        {
            get { return oDyn.get_sProp("OriginCountry", ""); }
            set { oDyn.set_Prop("OriginCountry", value); }
        }

        /// <summary>
        /// Contains the price base of the revenue account determination.
        /// </summary>
        public int RevenueBase
        {
            get { return oDyn.get_lProp("RevenueBase", 0); }
            set { oDyn.set_Prop("RevenueBase", value); }
        }

        /// <summary>
        /// Contains the information if the RevenueBase property is specified.
        /// </summary>
        [XmlIgnore]
        public bool RevenueBaseSpecified
        {
            // Assigning RevenueBase, even to zero, makes it specified and therefore serialized.
            get { return oDyn.get_bProp("RevenueBaseSpecified", false) || oDyn.bPropExists("RevenueBase"); }
            set { oDyn.set_Prop("RevenueBaseSpecified", value); }
        }

        /// <summary>
        /// Contains the sale price group.
        /// </summary>
        public string PriceGroup
        {
            get { return oDyn.get_sProp("PriceGroup", ""); }
            set { oDyn.set_Prop("PriceGroup", value); }
        }

        /// <summary>
        /// Contains the information if the product gets discounts.
        /// </summary>
        public bool GetsDiscount
        {
            get { return oDyn.get_bProp("GetsDiscount", false); }
            set { oDyn.set_Prop("GetsDiscount", value); }
        }

        /// <summary>
        /// Contains the information if the GetsDiscount property is specified.
        /// </summary>
        [XmlIgnore]
        public bool GetsDiscountSpecified
        {
            // An explicit false for GetsDiscount is sent once assigned; unassigned stays omitted.
            get { return oDyn.get_bProp("GetsDiscountSpecified", false) || oDyn.bPropExists("GetsDiscount"); }
            set { oDyn.set_Prop("GetsDiscountSpecified", value); }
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

        /// <summary>
        /// Contains the product price objects of the product.
        /// </summary>
        public List<PriceListPrice> ProductPrices
        {
            get
            {
                if (oDyn.get_oProp("ProductPrices", null) == null) oDyn.set_Prop("ProductPrices", new List<PriceListPrice>());
                return (List<PriceListPrice>)oDyn.get_oProp("ProductPrices", null);
            }
            set { oDyn.set_Prop("ProductPrices", value); }
        }

        /// <summary>
        /// Contains the product discount objects of the product.
        /// </summary>
        public List<DiscountListDiscount> ProductDiscounts
        {
            get
            {
                if (oDyn.get_oProp("ProductDiscounts", null) == null) oDyn.set_Prop("ProductDiscounts", new List<DiscountListDiscount>());
                return (List<DiscountListDiscount>)oDyn.get_oProp("ProductDiscounts", null);
            }
            set { oDyn.set_Prop("ProductDiscounts", value); }
        }

        /// <summary>
        /// Contains the product variant objects of the product
        /// </summary>
        public List<ProductVariant> ProductVariants
        {
            get
            {
                if (oDyn.get_oProp("ProductVariants", null) == null) oDyn.set_Prop("ProductVariants", new List<ProductVariant>());
                return (List<ProductVariant>)oDyn.get_oProp("ProductVariants", null);
            }
            set { oDyn.set_Prop("ProductVariants", value); }
        }

        /// <summary>
        /// Contains the additional product objects of the product.
        /// </summary>
        public List<AdditionalProduct> AdditionalProducts
        {
            get
            {
                if (oDyn.get_oProp("AdditionalProducts", null) == null) oDyn.set_Prop("AdditionalProducts", new List<AdditionalProduct>());
                return (List<AdditionalProduct>)oDyn.get_oProp("AdditionalProducts", null);
            }
            set { oDyn.set_Prop("AdditionalProducts", value); }
        }

        /// <summary>
        /// Contains the webshop product documents of the product.
        /// </summary>
        public List<WebshopProductDocument> WebshopProductDocuments
        {
            get
            {
                if (oDyn.get_oProp("WebshopProductDocuments", null) == null) oDyn.set_Prop("WebshopProductDocuments", new List<WebshopProductDocument>());
                return (List<WebshopProductDocument>)oDyn.get_oProp("WebshopProductDocuments", null);
            }
            set { oDyn.set_Prop("WebshopProductDocuments", value); }
        }

        /// <summary>
        /// Contains the product link object of the product.
        /// </summary>
        public ProductLink ProductLink
        {
            get
            {
                // Creates and stores an empty link object on first read, so reading the property
                // alone makes it present.
                if (oDyn.get_oProp("ProductLink", null) == null) oDyn.set_Prop("ProductLink", new ProductLink());
                return (ProductLink)oDyn.get_oProp("ProductLink", null);
            }
            set { oDyn.set_Prop("ProductLink", value); }
        }

        /// <summary>
        /// Contains webshop product approvals object of the product.
        /// </summary>
        public WebshopProductApproval WebShopProductApprovals
        {
            get
            {
                // Reading this creates an empty approval object, so a getter call changes what the
                // object holds.
                if (oDyn.get_oProp("WebShopProductApprovals", null) == null) oDyn.set_Prop("WebShopProductApprovals", new WebshopProductApproval());
                return (WebshopProductApproval)oDyn.get_oProp("WebShopProductApprovals", null);
            }
            set { oDyn.set_Prop("WebShopProductApprovals", value); }
        }

        /// <summary>
        /// Shared by both constructors so BaseDecimals is always stored explicitly as zero rather
        /// than left absent.
        /// </summary>
        private void InitVar()
        {
            BaseDecimals = 0;
        }

        public Product()
        {
            InitVar();
        }

        /// <summary>
        /// InitVar runs first, then the identifier is set; all other values keep their defaults.
        /// </summary>
        public Product(int lProductID)
        {
            InitVar();
            ProductID = lProductID;
        }
    }
}
