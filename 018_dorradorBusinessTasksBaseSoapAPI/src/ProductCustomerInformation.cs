/*
 * Collects data on one product for one customer: a reference number, two names, currency and price
 * settings, a description, a customer unit, and two lists of quantity prices and discounts. Scalar
 * properties are keyed entries in the inherited oDyn store, read with defaults of 0, empty string
 * or year 1. Both list properties create and store an empty list on first read, so a caller can
 * fill them straight away and the filled list stays in the store.
 */
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductCustomerInformation : TypedObject
    {
        public Int32 CustomerID
        {
            get { return oDyn.get_lProp("CustomerID", 0); }
            set { oDyn.set_Prop("CustomerID", value); }
        }


        public Int32 ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }


        public String ReferenceNumber
        {
            get { return oDyn.get_sProp("ReferenceNumber", ""); }
            set { oDyn.set_Prop("ReferenceNumber", value); }
        }


        public String Name1
        {
            get { return oDyn.get_sProp("Name1", ""); }
            set { oDyn.set_Prop("Name1", value); }
        }

        public String Name2
        {
            get { return oDyn.get_sProp("Name2", ""); }
            set { oDyn.set_Prop("Name2", value); }
        }


        public String CurrUnit
        {
            get { return oDyn.get_sProp("CurrUnit", ""); }
            set { oDyn.set_Prop("CurrUnit", value); }
        }

        public Int32 PriceDecimals
        {
            get { return oDyn.get_lProp("PriceDecimals", 0); }
            set { oDyn.set_Prop("PriceDecimals", value); }
        }


        /// <summary>
        /// The fallback is parsed from an ISO date on every read and gives midnight of 1 January in
        /// year 1, the same instant as DateTime.MinValue.
        /// </summary>
        public DateTime PriceDate
        {
            get { return oDyn.get_dtProp("PriceDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("PriceDate", value); }
        }

        public String PriceText
        {
            get { return oDyn.get_sProp("PriceText", ""); }
            set { oDyn.set_Prop("PriceText", value); }
        }


        public String DescriptionText
        {
            get { return oDyn.get_sProp("DescriptionText", ""); }
            set { oDyn.set_Prop("DescriptionText", value); }
        }


        public String CustomerUnit
        {
            get { return oDyn.get_sProp("CustomerUnit", ""); }
            set { oDyn.set_Prop("CustomerUnit", value); }
        }


        /// <summary>
        /// When nothing is stored yet, an empty list is stored first. The second read then returns
        /// that stored list, so items the caller adds are kept.
        /// </summary>
        public List<ProductCustomerPrice> ProductCustomerPrices
        {
            get
            {
                if (oDyn.get_oProp("ProductCustomerPrices", null) == null)
                    oDyn.set_Prop("ProductCustomerPrices",  new List<ProductCustomerPrice>());
               
               return (List<ProductCustomerPrice>)oDyn.get_oProp("ProductCustomerPrices", null);
            }
            set { oDyn.set_Prop("ProductCustomerPrices", value); }
        }


        /// <summary>
        /// Uses the same lazy creation as ProductCustomerPrices, under its own key.
        /// </summary>
        public List<ProductCustomerDiscount> ProductCustomerDiscounts
        {
            get
            {
                if (oDyn.get_oProp("ProductCustomerDiscounts", null) == null)
                    oDyn.set_Prop("ProductCustomerDiscounts", new List<ProductCustomerDiscount>());

                return (List<ProductCustomerDiscount>)oDyn.get_oProp("ProductCustomerDiscounts", null);
            }
            set { oDyn.set_Prop("ProductCustomerDiscounts", value); }
        }
    }
}
