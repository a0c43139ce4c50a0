/*
 * Supplier record extending Address, covering supplier number and group, currency, tax settings,
 * payment and shipment terms, price type and bank data, all stored in the oDyn bag. The XmlIgnore
 * *Specified properties follow the XmlSerializer convention of deciding whether the matching
 * optional value is written. Most of them answer true when their flag was set, or when the value's
 * key exists in the bag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using System.Collections.Generic;
    using System.Xml.Serialization;

    public class Supplier : Address
    {
        public int SupplierID
        {
            get
            {
                return oDyn.get_lProp("SupplierID", 0);
            }
            set
            {
                oDyn.set_Prop("SupplierID", value);
            }
        }

        /// <summary>
        /// The getter ignores the stored flag and returns true, so SupplierID is written even when
        /// it is 0.
        /// </summary>
        [XmlIgnore()]
        public bool SupplierIDSpecified
        {
            get
            {
                return true;
            }
            set
            {
                oDyn.set_Prop("SupplierIDSpecified", value);
            }
        }

        public string SupplierNumber
        {
            get
            {
                return oDyn.get_sProp("SupplierNumber", "");
            }
            set
            {
                oDyn.set_Prop("SupplierNumber", value);
            }
        }

        public string SupplierGroupName
        {
            get
            {
                return oDyn.get_sProp("SupplierGroupName", "");
            }
            set
            {
                oDyn.set_Prop("SupplierGroupName", value);
            }
        }

        public string SupplierGroupDesc
        {
            get
            {
                return oDyn.get_sProp("SupplierGroupDesc", "");
            }
            set
            {
                oDyn.set_Prop("SupplierGroupDesc", value);
            }
        }

        public string CurrencyUnit
        {
            get
            {
                return oDyn.get_sProp("CurrencyUnit", "");
            }
            set
            {
                oDyn.set_Prop("CurrencyUnit", value);
            }
        }

        /// <summary>
        /// Taxation here is an int code, not the Taxation class of this namespace; it reads as 0
        /// when unset.
        /// </summary>
        public int Taxation
        {
            get
            {
                return oDyn.get_lProp("Taxation", 0);
            }
            set
            {
                oDyn.set_Prop("Taxation", value);
            }
        }

        public bool IsMainSupplier
        {
            get
            {
                return oDyn.get_bProp("IsMainSupplier", false);
            }
            set
            {
                oDyn.set_Prop("IsMainSupplier", value);
            }
        }

        public int InvoiceFrom
        {
            get
            {
                return oDyn.get_lProp("InvoiceFrom", 0);
            }
            set
            {
                oDyn.set_Prop("InvoiceFrom", value);
            }
        }

        [XmlIgnore()]
        public bool InvoiceFromSpecified
        {
            // True if the flag was set to true; otherwise true only when InvoiceFrom has been
            // assigned. So setting InvoiceFrom = 0 still gets 0 written, while an InvoiceFrom that
            // was never assigned is left out.
            get
            {
                if (!oDyn.get_bProp("InvoiceFromSpecified", false))
                    return oDyn.bPropExists("InvoiceFrom");
                else
                    return true;
            }
            set
            {
                oDyn.set_Prop("InvoiceFromSpecified", value);
            }
        }

        /// <summary>
        /// The shipment condition is held as free text, unlike the numeric payment condition ID
        /// below.
        /// </summary>
        public string ShipmentCondition
        {
            get
            {
                return oDyn.get_sProp("ShipmentCondition", "");
            }
            set
            {
                oDyn.set_Prop("ShipmentCondition", value);
            }
        }

        public int PaymentConditionID
        {
            // Stored under the key PaymentConditions, not PaymentConditionID, so the Specified
            // check below and any direct read of the bag must use that key.
            get
            {
                return oDyn.get_lProp("PaymentConditions", 0);
            }
            set
            {
                oDyn.set_Prop("PaymentConditions", value);
            }
        }

        [XmlIgnore()]
        public bool PaymentConditionIDSpecified
        {
            // Checks the PaymentConditions key, which matches the key the ID is kept under.
            get
            {
                if (!oDyn.get_bProp("PaymentConditionIDSpecified", false))
                    return oDyn.bPropExists("PaymentConditions");
                else
                    return true;
            }
            set
            {
                oDyn.set_Prop("PaymentConditionIDSpecified", value);
            }
        }

        public string GroupAccount
        {
            get
            {
                return oDyn.get_sProp("GroupAccount", "");
            }
            set
            {
                oDyn.set_Prop("GroupAccount", value);
            }
        }

        /// <summary>
        /// Read from the bag as a number and cast to the enum; an unset value gives the member
        /// whose value is 0.
        /// </summary>
        public PublicEnums.wfEnumPriceType PriceType
        {
            get
            {
                return (PublicEnums.wfEnumPriceType)oDyn.get_lProp("PriceType", 0);
            }
            set
            {
                oDyn.set_Prop("PriceType", value);
            }
        }

        [XmlIgnore()]
        public bool PriceTypeSpecified
        {
            // Same rule as InvoiceFromSpecified, applied to the PriceType key.
            get
            {
                if (!oDyn.get_bProp("PriceTypeSpecified", false))
                    return oDyn.bPropExists("PriceType");
                else
                    return true;
            }
            set
            {
                oDyn.set_Prop("PriceTypeSpecified", value);
            }
        }

        public List<BankData> BankDatas
        {
            get
            {
                // Creates and stores an empty list on first read, so callers can add bank entries
                // to the returned list directly.
                if (oDyn.get_oProp("BankDatas", null) == null)
                    oDyn.set_Prop("BankDatas", new System.Collections.Generic.List<BankData>());
                return (System.Collections.Generic.List<BankData>)oDyn.get_oProp("BankDatas", null);
            }
            set
            {
                oDyn.set_Prop("BankDatas", value);
            }
        }

        /// <summary>
        /// TaxEUCountry and EUVATNumber are plain strings with no format check here; unset values
        /// read as empty strings.
        /// </summary>
        public string TaxEUCountry
        {
            get
            {
                return oDyn.get_sProp("TaxEUCountry", "");
            }
            set
            {
                oDyn.set_Prop("TaxEUCountry", value);
            }
        }

        public string EUVATNumber
        {
            get
            {
                return oDyn.get_sProp("EUVATNumber", "");
            }
            set
            {
                oDyn.set_Prop("EUVATNumber", value);
            }
        }

        /// <summary>
        /// Parameterless constructor used by XmlSerializer; all values start unset and read as
        /// their fallbacks.
        /// </summary>
        public Supplier()
        {
        }
    }
}
