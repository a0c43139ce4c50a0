/*
 * Describes one tax rate row, all stored in the oDyn bag. It holds the product tax class,
 * business-partner tax class, tax group and tax key as integers, the rate as a decimal, and the
 * date the rate starts.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System;

    public class Taxation : TypedObject
    {
        public int TaxProduct
        {
            get
            {
                return oDyn.get_lProp("TaxProduct", 0);
            }
            set
            {
                oDyn.set_Prop("TaxProduct", value);
            }
        }

        /// <summary>
        /// Only an integer code is held here, not a TaxBusinessPartner object, even though the
        /// property shares that class's name.
        /// </summary>
        public int TaxBusinessPartner
        {
            get
            {
                return oDyn.get_lProp("TaxBusinessPartner", 0);
            }
            set
            {
                oDyn.set_Prop("TaxBusinessPartner", value);
            }
        }

        public int TaxGroup
        {
            get
            {
                return oDyn.get_lProp("TaxGroup", 0);
            }
            set
            {
                oDyn.set_Prop("TaxGroup", value);
            }
        }

        public int TaxKey
        {
            get
            {
                return oDyn.get_lProp("TaxKey", 0);
            }
            set
            {
                oDyn.set_Prop("TaxKey", value);
            }
        }

        public decimal TaxRate
        {
            get
            {
                return oDyn.get_cProp("TaxRate", Decimal.Zero);
            }
            set
            {
                oDyn.set_Prop("TaxRate", value);
            }
        }

        public DateTime StartDate
        {
            get
            {
                // An unset start date reads as 0001-01-01, the same value as DateTime.MinValue, so
                // callers can test for that to detect a missing date.
                return oDyn.get_dtProp("StartDate", DateTime.Parse("0001-01-01"));
            }
            set
            {
                oDyn.set_Prop("StartDate", value);
            }
        }

        /// <summary>
        /// Sets all six values through the setters, so each ends up in the bag as if assigned
        /// separately.
        /// </summary>
        public Taxation(int lTaxProduct, int lTaxBusinessPartner, int lTaxGroup, int lTaxKey, decimal cTaxRate, DateTime dtStartDate)
        {
            this.TaxProduct = lTaxProduct;
            this.TaxBusinessPartner = lTaxBusinessPartner;
            this.TaxGroup = lTaxGroup;
            this.TaxKey = lTaxKey;
            this.TaxRate = cTaxRate;
            this.StartDate = dtStartDate;
        }

        public Taxation()
        {
        }
    }
}
