/*
 * Describes one allowance or charge for XML serialization. It records whether it is a charge, a
 * sequence number, a percentage applied to a basis amount or quantity, the resulting amounts, a
 * reason code and text, and the tax categories it falls under. The class has no logic beyond its
 * properties. The constructor creates an empty instance for every member, so nested values can be
 * set straight away. The amounts and the percentage round whenever they are read, through
 * AmountType and PercentType.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradeAllowanceChargeType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradeAllowanceChargeType
    {
        private IndicatorType _chargeIndicator;

        private NumericType _sequenceNumeric;

        /// <summary>
        /// Reads back rounded to two places, since PercentType fixes its precision.
        /// </summary>
        private PercentType _calculationPercent;

        /// <summary>
        /// Created with the parameterless AmountType constructor, so it rounds to two places unless
        /// it is replaced.
        /// </summary>
        private AmountType _basisAmount;

        private QuantityType _basisQuantity;

        /// <summary>
        /// Kept as a list so several amounts, each with its own currencyID, serialize as repeated
        /// ActualAmount elements.
        /// </summary>
        private List<AmountType> _actualAmount;

        private AllowanceChargeReasonCodeType _reasonCode;

        private TextType _reason;

        /// <summary>
        /// Serialized as repeated CategoryTradeTax elements. It starts empty, so nothing is written
        /// until a TradeTaxType is added.
        /// </summary>
        private List<TradeTaxType> _categoryTradeTax;
    
        public TradeAllowanceChargeType()
        {
            _categoryTradeTax = new List<TradeTaxType>();
            _reason = new TextType();
            _reasonCode = new AllowanceChargeReasonCodeType();
            _actualAmount = new List<AmountType>();
            _basisQuantity = new QuantityType();
            _basisAmount = new AmountType();
            _calculationPercent = new PercentType();
            _sequenceNumeric = new NumericType();
            _chargeIndicator = new IndicatorType();
        }

        public IndicatorType ChargeIndicator
        {
            get {
                return this._chargeIndicator;
            }
            set {
                this._chargeIndicator = value;
            }
        }

        public NumericType SequenceNumeric
        {
            get {
                return this._sequenceNumeric;
            }
            set {
                this._sequenceNumeric = value;
            }
        }

        public PercentType CalculationPercent
        {
            get {
                return this._calculationPercent;
            }
            set {
                this._calculationPercent = value;
            }
        }

        public AmountType BasisAmount
        {
            get {
                return this._basisAmount;
            }
            set {
                this._basisAmount = value;
            }
        }

        public QuantityType BasisQuantity
        {
            get {
                return this._basisQuantity;
            }
            set {
                this._basisQuantity = value;
            }
        }

        [System.Xml.Serialization.XmlElement("ActualAmount")]
        public List<AmountType> ActualAmount
        {
            get {
                return this._actualAmount;
            }
            set {
                this._actualAmount = value;
            }
        }

        public AllowanceChargeReasonCodeType ReasonCode
        {
            get {
                return this._reasonCode;
            }
            set {
                this._reasonCode = value;
            }
        }

        public TextType Reason
        {
            get {
                return this._reason;
            }
            set {
                this._reason = value;
            }
        }

        [System.Xml.Serialization.XmlElement("CategoryTradeTax")]
        public List<TradeTaxType> CategoryTradeTax
        {
            get 
            {
                return this._categoryTradeTax;
            }
            set
            {
                this._categoryTradeTax = value;
            }
        }
    }
}
