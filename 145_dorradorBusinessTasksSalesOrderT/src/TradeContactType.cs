/*
 * Holds a contact's person name, department, phone and fax numbers and e-mail for XML
 * serialization. Telephone and fax are lists written as repeated elements, while e-mail is a
 * single UniversalCommunicationType. The constructor creates an empty instance for each member, so
 * callers can assign nested text directly without null checks.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradeContactType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradeContactType
    {
        private TextType _personName;

        private TextType _departmentName;

        /// <summary>
        /// Entries can be built with the one-string UniversalCommunicationType constructor, which
        /// fills CompleteNumber.
        /// </summary>
        private List<UniversalCommunicationType> _telephoneUniversalCommunication;

        private List<UniversalCommunicationType> _faxUniversalCommunication;

        /// <summary>
        /// A single object rather than a list, so at most one e-mail element is written. It comes
        /// from the parameterless constructor, so both its URIID and CompleteNumber start as empty
        /// instances.
        /// </summary>
        private UniversalCommunicationType _emailURIUniversalCommunication;
    
        public TradeContactType()
        {
            _emailURIUniversalCommunication = new UniversalCommunicationType();
            _faxUniversalCommunication = new List<UniversalCommunicationType>();
            _telephoneUniversalCommunication = new List<UniversalCommunicationType>();
            _departmentName = new TextType();
            _personName = new TextType();
        }

        public TextType PersonName
        {
            get {
                return this._personName;
            }
            set {
                this._personName = value;
            }
        }

        public TextType DepartmentName
        {
            get {
                return this._departmentName;
            }
            set {
                this._departmentName = value;
            }
        }

        /// <summary>
        /// With no wrapper element, each list entry becomes one TelephoneUniversalCommunication
        /// element, and an empty list writes nothing.
        /// </summary>
        [System.Xml.Serialization.XmlElement("TelephoneUniversalCommunication")]
        public List<UniversalCommunicationType> TelephoneUniversalCommunication
        {
            get {
                return this._telephoneUniversalCommunication;
            }
            set {
                this._telephoneUniversalCommunication = value;
            }
        }

        [System.Xml.Serialization.XmlElement("FaxUniversalCommunication")]
        public List<UniversalCommunicationType> FaxUniversalCommunication
        {
            get {
                return this._faxUniversalCommunication;
            }
            set {
                this._faxUniversalCommunication = value;
            }
        }

        public UniversalCommunicationType EmailURIUniversalCommunication
        {
            get {
                return this._emailURIUniversalCommunication;
            }
            set {
                this._emailURIUniversalCommunication = value;
            }
        }
    }
}
