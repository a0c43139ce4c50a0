/*
 * Holds one supplier's purchasing data for one product: the supplier's product number and names, a
 * minimum quantity, a price unit, a procurement time, a price with its date, currency and
 * decimals, a discount, units, comments, a price group and a bundle quantity. Each property is a
 * keyed entry in the inherited oDyn store. Numeric reads default to 0, text to empty string, the
 * flag to false and PriceDate to year 1. ResponseProductSupplierInformation carries one instance
 * and ResponseProductSupplierInformations carries a list.
 */
using System;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProductSupplierInformation : TypedObject
    {
        public Int32 SupplierID
        {
            get { return oDyn.get_lProp("SupplierID", 0); }
            set { oDyn.set_Prop("SupplierID", value); }

        }


        public Int32 ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }


        public String ProductPurchaseNumber
        {
            get { return oDyn.get_sProp("ProductPurchaseNumber", ""); }
            set { oDyn.set_Prop("ProductPurchaseNumber", value); }
        }


        public String ProductPurchaseName1
        {
            get { return oDyn.get_sProp("ProductPurchaseName1", ""); }
            set { oDyn.set_Prop("ProductPurchaseName1", value); }
        }

        public String ProductPurchaseName2
        {
            get { return oDyn.get_sProp("ProductPurchaseName2", ""); }
            set { oDyn.set_Prop("ProductPurchaseName2", value); }
        }


        /// <summary>
        /// The 0M literal is a decimal zero, whereas other files pass a plain 0 to the same getter.
        /// </summary>
        public Decimal MinQuantity
        {
            get { return oDyn.get_cProp("MinQuantity", 0M); }
            set { oDyn.set_Prop("MinQuantity", value); }
        }


        public Decimal PriceUnit
        {
            get { return oDyn.get_cProp("PriceUnit", 0M); }
            set { oDyn.set_Prop("PriceUnit", value); }
        }


        /// <summary>
        /// An integer whose unit the code does not give; it reads 0 when unset.
        /// </summary>
        public Int32 ProcurementTime
        {
            get { return oDyn.get_lProp("ProcurementTime", 0); }
            set { oDyn.set_Prop("ProcurementTime", value); }
        }


        /// <summary>
        /// The fallback date is parsed from text on each read and equals the date of
        /// DateTime.MinValue.
        /// </summary>
        public DateTime PriceDate
        {
            get { return oDyn.get_dtProp("PriceDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("PriceDate", value); }
        }


        public String CurrUnit
        {
            get { return oDyn.get_sProp("CurrUnit", ""); }
            set { oDyn.set_Prop("CurrUnit", value); }
        }


        public Decimal Price
        {
            get { return oDyn.get_cProp("Price", 0M); }
            set { oDyn.set_Prop("Price", value); }
        }


        public Decimal Discount
        {
            get { return oDyn.get_cProp("Discount", 0M); }
            set { oDyn.set_Prop("Discount", value); }
        }


        /// <summary>
        /// PurchaseUnit and OrderUnit use separate keys, and nothing here converts between them or
        /// to BundleQuantity.
        /// </summary>
        public String PurchaseUnit
        {
            get { return oDyn.get_sProp("PurchaseUnit", ""); }
            set { oDyn.set_Prop("PurchaseUnit", value); }
        }


        /// <summary>
        /// PriceDecimals is stored beside Price, but nothing here rounds Price with it.
        /// </summary>
        public Int32 PriceDecimals
        {
            get { return oDyn.get_lProp("PriceDecimals", 0); }
            set { oDyn.set_Prop("PriceDecimals", value); }
        }


        /// <summary>
        /// A Boolean here, whereas ComponentPos stores ExternalProduction as an integer under the
        /// same key name.
        /// </summary>
        public Boolean ExternalProduction
        {
            get { return oDyn.get_bProp("ExternalProduction", false); }
            set { oDyn.set_Prop("ExternalProduction", value); }
        }


        public String Comment
        {
            get { return oDyn.get_sProp("Comment", ""); }
            set { oDyn.set_Prop("Comment", value); }
        }


        public String DescriptionText
        {
            get { return oDyn.get_sProp("DescriptionText", ""); }
            set { oDyn.set_Prop("DescriptionText", value); }
        }


        public String OrderUnit
        {
            get { return oDyn.get_sProp("OrderUnit", ""); }
            set { oDyn.set_Prop("OrderUnit", value); }
        }


        public String PriceGroup
        {
            get { return oDyn.get_sProp("PriceGroup", ""); }
            set { oDyn.set_Prop("PriceGroup", value); }
        }


        public Decimal BundleQuantity
        {
            get { return oDyn.get_cProp("BundleQuantity", 0M); }
            set { oDyn.set_Prop("BundleQuantity", value); }
        }
    }
}
