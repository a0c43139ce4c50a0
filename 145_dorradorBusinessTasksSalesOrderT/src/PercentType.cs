/*
 * Holds a percentage as XML element text and reads it back rounded to two decimal places.
 */
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {
    ///<summary>
    /// TYPE: PercentType
    ///</summary>
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public class PercentType {
        private decimal _value;

        ///<summary>
        /// Wert
        ///</summary>
        [System.Xml.Serialization.XmlText()]
        public decimal Value {
            get
            {
                return Decimal.Round(this._value + Convert.ToDecimal(0.000001), _decimalPlaces, MidpointRounding.AwayFromZero);
            }
            set
            {
                this._value = value;
            }
        }

        /// <summary>
        /// No shown member changes this, so every read rounds to two places. For example, 7.125 is
        /// stored as given and read as 7.13.
        /// </summary>
        private int _decimalPlaces = 2;
    }
}
