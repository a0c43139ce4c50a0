/*
 * Wraps one tax registration ID, optionally with a scheme ID, for XML serialization. The
 * constructors chain so the IDType exists before its value and then its scheme are set.
 */
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TaxRegistrationType
    {
        private IDType _id;
    
        public TaxRegistrationType()
        {
            _id = new IDType();
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TaxRegistrationType(string value) : this()
        {
            // Relies on this() having created the IDType; without that chain, ID would be null
            // here.
            ID.Value = value;
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public TaxRegistrationType(string value, string schemeID) : this(value)
        {
            ID.schemeID = schemeID;
        }

        public IDType ID
        {
            get {
                return this._id;
            }
            set {
                this._id = value;
            }
        }
    }
}
