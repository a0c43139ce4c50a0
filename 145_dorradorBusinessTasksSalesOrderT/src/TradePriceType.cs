/*
 * Holds a price for XML serialization: charge amounts, a basis quantity with a unit code, and the
 * allowances or charges applied to it. The helper constructors create the price as an AmountType
 * with four decimal places. GetTotalChargeAmount sums the rounded values of all charge amounts.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradePriceType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradePriceType
    {
        private List<AmountType> _chargeAmount;

        private QuantityType _basisQuantity;

        private List<TradeAllowanceChargeType> _appliedTradeAllowanceCharge;
    
        public TradePriceType()
        {
            _appliedTradeAllowanceCharge = new List<TradeAllowanceChargeType>();
            _basisQuantity = new QuantityType();
            _chargeAmount = new List<AmountType>();
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TradePriceType(string sCurrUnit, decimal cPrice) : this()
        {
            // Four decimal places let a price keep more precision than the two-place default. For
            // example, 1.23456 is read back as 1.2346.
            _chargeAmount.Add(new AmountType(cPrice, sCurrUnit, 4));
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TradePriceType(string sCurrUnit, decimal cPriceUnit, string sUnitCode, decimal cPrice) : this()
        {
            // Writes into the QuantityType that this() created, so the basis quantity is never
            // null here.
            _basisQuantity.Value = cPriceUnit;
            _basisQuantity.unitCode = sUnitCode;
            _chargeAmount.Add(new AmountType(cPrice, sCurrUnit, 4));
        }

        [System.Xml.Serialization.XmlElement("ChargeAmount")]
        public List<AmountType> ChargeAmount
        {
            get {
                return this._chargeAmount;
            }
            set {
                this._chargeAmount = value;
            }
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public decimal GetTotalChargeAmount()
        {
            decimal dSum = 0;
            // Adds each amount's rounded Value without comparing currencies. At four places,
            // 1.23456 and 2.00004 give 1.2346 + 2.0000 = 3.2346. An empty list gives 0.
            foreach (AmountType oType in ChargeAmount)
                dSum += oType.Value;
            return dSum;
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

        [System.Xml.Serialization.XmlElement("AppliedTradeAllowanceCharge")]
        public List<TradeAllowanceChargeType> AppliedTradeAllowanceCharge
        {
            get {
                return this._appliedTradeAllowanceCharge;
            }
            set {
                this._appliedTradeAllowanceCharge = value;
            }
        }
    }
}
