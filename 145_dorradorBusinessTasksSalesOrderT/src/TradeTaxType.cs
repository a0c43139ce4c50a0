/*
 * Describes one tax entry for XML serialization: type and category codes, a rate, an exemption
 * reason, and lists of basis, line-total, allowance-charge and calculated amounts. The
 * constructors chain. The parameterless one creates every member, and the three-argument one fills
 * the codes and rate into those instances. The six-argument one also adds one tax amount and one
 * basis amount in the given currency. GetTotalBasisAmount and GetTotalCalculatedAmount add up the
 * rounded values of their lists.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradeTaxType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradeTaxType
    {
        private List<AmountType> _calculatedAmount;

        private TaxTypeCodeType _typeCode;

        private TextType _exemptionReason;

        private List<AmountType> _basisAmount;

        /// <summary>
        /// No constructor fills this list or AllowanceChargeBasisAmount. Both start empty and are
        /// written only if a caller adds entries.
        /// </summary>
        private List<AmountType> _lineTotalBasisAmount;

        private List<AmountType> _allowanceChargeBasisAmount;

        private TaxCategoryCodeType _categoryCode;

        private PercentType _applicablePercent;
    
        public TradeTaxType()
        {
            _applicablePercent = new PercentType();
            _categoryCode = new TaxCategoryCodeType();
            _allowanceChargeBasisAmount = new List<AmountType>();
            _lineTotalBasisAmount = new List<AmountType>();
            _basisAmount = new List<AmountType>();
            _exemptionReason = new TextType();
            _typeCode = new TaxTypeCodeType();
            _calculatedAmount = new List<AmountType>();
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TradeTaxType(string sTypeCode, string sCategoryCode, decimal cTaxRate) : this()
        {
            // Writes into the objects that this() created; without that chain, these property
            // reads would return null.
            this.TypeCode.Value = sTypeCode;
            this.CategoryCode.Value = sCategoryCode;
            // Read back rounded to two places by PercentType, so a rate of 19 reads as 19.00.
            this.ApplicablePercent.Value = cTaxRate;
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TradeTaxType(string sTypeCode, string sCategoryCode, decimal cTaxRate,
            decimal cTaxBase, decimal cTaxValue, string sCurrUnit): this(sTypeCode, sCategoryCode, cTaxRate)
        {
            // Both amounts use the two-argument AmountType constructor and round to two places.
            // The tax value goes to CalculatedAmount and the base to BasisAmount.
            CalculatedAmount.Add(new AmountType(cTaxValue, sCurrUnit));
            BasisAmount.Add(new AmountType(cTaxBase, sCurrUnit));
        }

        [System.Xml.Serialization.XmlElement("CalculatedAmount")]
        public List<AmountType> CalculatedAmount
        {
            get {
                return this._calculatedAmount;
            }
            set {
                this._calculatedAmount = value;
            }
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public decimal GetTotalBasisAmount()
        {
            decimal dSum = 0;
            // Each Value is rounded before it is added. Basis amounts 100.006 and 50.006 read as
            // 100.01 and 50.01 and total 150.02, whereas rounding the raw sum 150.012 would give
            // 150.01. Currencies are not compared, and an empty list gives 0.
            foreach (AmountType oType in BasisAmount)
                dSum += oType.Value;
            return dSum;
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public decimal GetTotalCalculatedAmount()
        {
            decimal dSum = 0;
            // Follows the same rounding rule as GetTotalBasisAmount, applied to the tax amounts.
            // An empty list returns 0.
            foreach (AmountType oType in CalculatedAmount)
                dSum += oType.Value;
            return dSum;
        }

        public TaxTypeCodeType TypeCode
        {
            get {
                return this._typeCode;
            }
            set {
                this._typeCode = value;
            }
        }

        public TextType ExemptionReason
        {
            get {
                return this._exemptionReason;
            }
            set {
                this._exemptionReason = value;
            }
        }

        [System.Xml.Serialization.XmlElement("BasisAmount")]
        public List<AmountType> BasisAmount
        {
            get {
                return this._basisAmount;
            }
            set {
                this._basisAmount = value;
            }
        }

        [System.Xml.Serialization.XmlElement("LineTotalBasisAmount")]
        public List<AmountType> LineTotalBasisAmount
        {
            get {
                return this._lineTotalBasisAmount;
            }
            set {
                this._lineTotalBasisAmount = value;
            }
        }

        [System.Xml.Serialization.XmlElement("AllowanceChargeBasisAmount")]
        public List<AmountType> AllowanceChargeBasisAmount
        {
            get {
                return this._allowanceChargeBasisAmount;
            }
            set {
                this._allowanceChargeBasisAmount = value;
            }
        }

        public TaxCategoryCodeType CategoryCode
        {
            get {
                return this._categoryCode;
            }
            set {
                this._categoryCode = value;
            }
        }

        public PercentType ApplicablePercent
        {
            get {
                return this._applicablePercent;
            }
            set {
                this._applicablePercent = value;
            }
        }
    }
}
