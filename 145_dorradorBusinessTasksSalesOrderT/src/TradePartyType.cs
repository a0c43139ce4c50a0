/*
 * Describes a trade party and converts it to and from an XML string; the party has IDs, global
 * IDs, a name, contacts, a postal address and tax registrations. ToXmlString serializes the
 * current instance with the ram prefix bound to the aggregate-entity namespace.
 * GetTradePartyInstance turns such a string back into an instance. Empty input gives a fresh,
 * empty party. A failure is logged through the given ClientInfo and also gives an empty party.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradePartyType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [SuppressMessage("Microsoft.Naming", "CA1716:IdentifiersShouldNotMatchKeywords", MessageId = "ID")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradePartyType
    {
        private List<IDType> _id;

        private List<IDType> _globalID;

        private TextType _name;

        private List<TradeContactType> _definedTradeContact;

        private TradeAddressType _postalTradeAddress;

        private List<TaxRegistrationType> _specifiedTaxRegistration;
    
        /// <summary>
        /// Fills every member with an empty instance. XmlSerializer also uses this constructor when
        /// reading, so elements missing from the XML keep these defaults.
        /// </summary>
        public TradePartyType()
        {
            _specifiedTaxRegistration = new List<TaxRegistrationType>();
            _postalTradeAddress = new TradeAddressType();
            _definedTradeContact = new List<TradeContactType>();
            _name = new TextType();
            _globalID = new List<IDType>();
            _id = new List<IDType>();
        }

        [XmlElement("ID")]
        public List<IDType> ID
        {
            get {
                return this._id;
            }
            set {
                this._id = value;
            }
        }

        [XmlElement("GlobalID")]
        public List<IDType> GlobalID
        {
            get {
                return this._globalID;
            }
            set {
                this._globalID = value;
            }
        }

        public TextType Name
        {
            get {
                return this._name;
            }
            set {
                this._name = value;
            }
        }

        [XmlElement("DefinedTradeContact")]
        public List<TradeContactType> DefinedTradeContact
        {
            get {
                return this._definedTradeContact;
            }
            set {
                this._definedTradeContact = value;
            }
        }

        public TradeAddressType PostalTradeAddress
        {
            get {
                return this._postalTradeAddress;
            }
            set {
                this._postalTradeAddress = value;
            }
        }

        [XmlElement("SpecifiedTaxRegistration")]
        public List<TaxRegistrationType> SpecifiedTaxRegistration
        {
            get {
                return this._specifiedTaxRegistration;
            }
            set {
                this._specifiedTaxRegistration = value;
            }
        }

        ///<summary>
        /// Hilfsklasse: Rückgabe der kompletten Instanz als String
        ///</summary>
        public string ToXmlString()
        {
            using (MemoryStream oMemoryStream = new MemoryStream())
            {
                using (XmlTextWriter oXmlTextWriter = new XmlTextWriter(oMemoryStream, Encoding.UTF8))
                {
                    oXmlTextWriter.Formatting = Formatting.Indented;
                    XmlSerializer oXmlSerializer = new XmlSerializer(this.GetType());
                    XmlSerializerNamespaces oXmlSerializerNamespaces = new XmlSerializerNamespaces();
                    // Binds the ram prefix to the aggregate-entity namespace, so the serializer
                    // writes elements of that namespace with that prefix.
                    oXmlSerializerNamespaces.Add("ram", Document.sReusableAggregateBusinessInformationEntityNamespace);
                    oXmlSerializer.Serialize(oXmlTextWriter, this, oXmlSerializerNamespaces);
                    // Decodes the whole buffer as UTF-8, the encoding the writer was created with.
                    // This runs inside the using blocks, before the streams are disposed.
                    return System.Text.Encoding.UTF8.GetString(((MemoryStream)oXmlTextWriter.BaseStream).ToArray());
                }
            }
        }

        ///<summary>
        /// Hilfsklasse: Rückgabe der TradePartyType-Instanz
        ///</summary>
        public static TradePartyType GetTradePartyInstance(dorrador.Sys.Data.ClientInfo oClientInfo, string sXmlString)
        {
            try
            {
                // Null or empty text skips parsing and falls through to the empty instance below.
                if (!string.IsNullOrEmpty(sXmlString))
                {
                    using (MemoryStream oMStream = new MemoryStream(Encoding.UTF8.GetBytes(sXmlString)))
                    {
                        XmlSerializer x = new XmlSerializer(typeof(TradePartyType));
                        // XmlSerializer throws InvalidOperationException on malformed XML or an
                        // unexpected root element. The catch below logs the full exception text.
                        return x.Deserialize(oMStream) as TradePartyType;
                    }
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString());
            }
            // Reached for empty input and after a logged failure, so on this path callers get a
            // new, non-null party.
            return new TradePartyType();
        }
    }
}
