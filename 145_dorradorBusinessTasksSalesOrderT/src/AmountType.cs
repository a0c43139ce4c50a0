/*
 * Holds a money value with its currency code for XML serialization: the value is written as
 * element text and the code as a currencyID attribute. The value is stored unrounded and rounded
 * to the instance's decimal places each time Value is read.
 */
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {
    ///<summary>
    /// TYPE: AmountType
    ///</summary>
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public class AmountType {
        private string _currencyID;
        private decimal _value;

        [System.Xml.Serialization.XmlAttribute(DataType = "token")]
        public string currencyID {
            get {
                return this._currencyID;
            }
            set {
                this._currencyID = value;
            }
        }

        ///<summary>
        /// Wert
        ///</summary>
        [System.Xml.Serialization.XmlText()]
        public decimal Value {
            get {
                // Adds 0.000001 before rounding away from zero. At two places 2.344999 reads as
                // 2.35, and at four places 1.23456 reads as 1.2346.
                return Decimal.Round(this._value + Convert.ToDecimal(0.000001), _decimalPlaces, MidpointRounding.AwayFromZero);
            }
            set {
                this._value = value;
            }
        }

        /// <summary>
        /// Only the three-argument constructor changes this. Instances made by the parameterless
        /// constructor, as XmlSerializer makes them when reading, round to two places.
        /// </summary>
        private int _decimalPlaces = 2;
    
        public AmountType() {
        }

        public AmountType(decimal value, string sCurrencyID) : this() {
            this.Value = value;
            this.currencyID = sCurrencyID;
        }

        public AmountType(decimal value, string sCurrencyID, int lDecimalPlaces) : this() {
            this.Value = value;
            this.currencyID = sCurrencyID;
            _decimalPlaces = lDecimalPlaces;
        }
    }
}
