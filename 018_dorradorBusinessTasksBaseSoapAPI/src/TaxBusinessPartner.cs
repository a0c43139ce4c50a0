/*
 * Describes one business-partner tax category: a numeric ID, a description and the text to print,
 * each held in the oDyn bag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class TaxBusinessPartner : TypedObject
    {
        public int TaxID
        {
            get
            {
                return oDyn.get_lProp("TaxID", 0);
            }
            set
            {
                oDyn.set_Prop("TaxID", value);
            }
        }

        public string TaxDesc
        {
            get
            {
                return oDyn.get_sProp("TaxDesc", "");
            }
            set
            {
                oDyn.set_Prop("TaxDesc", value);
            }
        }

        public string PrintText
        {
            get
            {
                return oDyn.get_sProp("PrintText", "");
            }
            set
            {
                oDyn.set_Prop("PrintText", value);
            }
        }

        /// <summary>
        /// Assigns through the property setters in the order ID, description, print text. The
        /// parameterless overload leaves all three unset, so they read as 0 and empty strings.
        /// </summary>
        public TaxBusinessPartner(int lTaxID, string sTaxDesc, string sPrintText)
        {
            this.TaxID = lTaxID;
            this.TaxDesc = sTaxDesc;
            this.PrintText = sPrintText;
        }

        public TaxBusinessPartner()
        {
        }
    }
}
