/*
 * Holds a postal address for XML serialization: postcodes, two text lines, a city and a country.
 * The constructor fills every member with an empty instance, so nested values can be set directly.
 * Postcodes form a list written as repeated PostcodeCode elements, and GetFirstPostcodeCode
 * reduces that list to one string for callers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: TradeAddressType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [SuppressMessage("Microsoft.Naming", "CA1720:AvoidTypeNamesInParameters", MessageId = "type")]
    [SuppressMessage("Microsoft.Naming", "CA1716:IdentifiersShouldNotMatchKeywords", MessageId = "Line")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class TradeAddressType
    {
        /// <summary>
        /// XmlElement on the list property writes each entry as its own PostcodeCode element, with
        /// no wrapper element.
        /// </summary>
        private List<CodeType> _postcodeCode;

        private TextType _lineOne;

        private TextType _lineTwo;

        private TextType _cityName;

        private CountryIDType _countryID;
    
        public TradeAddressType()
        {
            _countryID = new CountryIDType();
            _cityName = new TextType();
            _lineTwo = new TextType();
            _lineOne = new TextType();
            _postcodeCode = new List<CodeType>();
        }

        [System.Xml.Serialization.XmlElement("PostcodeCode")]
        public List<CodeType> PostcodeCode
        {
            get {
                return this._postcodeCode;
            }
            set {
                this._postcodeCode = value;
            }
        }

        public TextType LineOne
        {
            get {
                return this._lineOne;
            }
            set {
                this._lineOne = value;
            }
        }

        public TextType LineTwo
        {
            get {
                return this._lineTwo;
            }
            set {
                this._lineTwo = value;
            }
        }

        public TextType CityName
        {
            get {
                return this._cityName;
            }
            set {
                this._cityName = value;
            }
        }

        public CountryIDType CountryID
        {
            get {
                return this._countryID;
            }
            set {
                this._countryID = value;
            }
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public string GetFirstPostcodeCode()
        {
            // A null or empty list gives string.Empty instead of throwing. With several postcodes
            // only the first is returned, and its Value is returned as stored.
            if (_postcodeCode != null)
            {
                if (_postcodeCode.Count > 0)
                    return _postcodeCode[0].Value;
            }
            return string.Empty;
        }
    }
}
