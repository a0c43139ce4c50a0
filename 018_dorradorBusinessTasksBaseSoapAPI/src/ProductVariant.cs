using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the variant information of a product.
    /// </summary>
    public class ProductVariant : TypedObject
    {
        /// <summary>
        /// Contains the identifier of the product variant.
        /// </summary>
        public int VariantID
        {
            get { return oDyn.get_lProp("VariantID", 0); }
            set { oDyn.set_Prop("VariantID", value); }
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
        /// Contains the combination of variation values.
        /// </summary>
        public List<DimensionCombination> DimensionCombinations
        {
            get
            {
                // The combination list is created empty on first read, so a variant without
                // dimensions yields an empty list, not null.
                if (oDyn.get_oProp("DimensionCombinations", null) == null) oDyn.set_Prop("DimensionCombinations", new List<DimensionCombination>());
                return (List<DimensionCombination>) oDyn.get_oProp("DimensionCombinations", null);
            }
            set { oDyn.set_Prop("DimensionCombinations", value); }
        }

        public ProductVariant() { }
        /// <summary>
        /// Leaves DimensionCombinations unset; the getter will create an empty list on demand.
        /// </summary>
        public ProductVariant(int lVariantID, string sEANNumber)
        {
            VariantID = lVariantID;
            EANNumber = sEANNumber;
        }

        /// <summary>
        /// Stores the given list itself, so later changes to that list show through this variant; a
        /// null argument is replaced by an empty list on the next read.
        /// </summary>
        public ProductVariant(int lVariantID, string sEANNumber, List<DimensionCombination> lstDimensions)
        {
            VariantID = lVariantID;
            EANNumber = sEANNumber;
            DimensionCombinations = lstDimensions;
        }
    }
}
