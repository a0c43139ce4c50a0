/*
 * Defines the data-transfer types that the SOAP API exchanges: addresses, order texts,
 * inventories, stock movement types and session results, open items, fields, attributes, devices
 * and discount matrices. Each property keeps its value in the oDyn bag inherited from TypedObject.
 * The getter and setter used depend on the type: lProp for int, sProp for string, bProp for bool,
 * cProp for decimal, dtProp for DateTime, oProp for objects. Each value sits under a string key
 * that usually matches the property name. Except for the two response classes, the classes declare
 * no fields, so all of their state lives in that bag. XmlSerializer attributes and its XSpecified
 * naming convention decide which optional members appear in the XML.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Xml.Schema;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	/// <summary>
	/// Serializable marks the type for runtime serialization such as binary formatters;
	/// XmlSerializer ignores that attribute and builds the XML from the public read/write
	/// properties below. Most string, bool, enum and DateTime members have a companion Specified
	/// property. AddressID, AddressNumber, MapLat, MapLng, Attributes, Customers and Suppliers have
	/// none, so XmlSerializer writes those every time.
	/// </summary>
	[Serializable()]
	public class Address : TypedObject
	{
		public int AddressID
		{
			get
			{
				return base.oDyn.get_lProp("AddressID");
			}

			set
			{
				base.oDyn.set_lProp("AddressID", value);
			}
		}

		public string AddressNumber
		{
			get
			{
				return oDyn.get_sProp("AddressNumber");
			}

			set
			{
				base.oDyn.set_sProp("AddressNumber", value);
			}
		}

		public string AddressGroup
		{
			get
			{
				return oDyn.get_sProp("AddressGroup");
			}

			set
			{
				base.oDyn.set_sProp("AddressGroup", value);
			}
		}

		/// <summary>
		/// XmlSerializer convention: a public bool named after a member plus Specified decides
		/// whether AddressGroup is written, and XmlIgnore keeps the flag itself out of the XML. The
		/// getter is true when the flag was set or when bPropExists finds the AddressGroup key, so
		/// once that key is in the bag the element is written without touching the flag, and
		/// setting the flag to false cannot hide it. On deserialization XmlSerializer sets the flag
		/// to true when the element is present.
		/// </summary>
		[System.Xml.Serialization.XmlIgnore()]
		public bool AddressGroupSpecified
		{
			get
			{
				return oDyn.get_bProp("AddressGroupSpecified") || oDyn.bPropExists("AddressGroup");
			}

			set
			{
				base.oDyn.set_bProp("AddressGroupSpecified", value);
			}
		}

		public string AddrTitle
		{
			get
			{
				return oDyn.get_sProp("AddrTitle");
			}

			set
			{
				base.oDyn.set_sProp("AddrTitle", value);
			}
		}

		/// <summary>
		/// Same rule as AddressGroupSpecified, checking the AddrTitle key; every later Specified
		/// property in this class repeats it for its own key.
		/// </summary>
		[System.Xml.Serialization.XmlIgnore()]
		public bool AddrTitleSpecified
		{
			get
			{
				return oDyn.get_bProp("AddrTitleSpecified") || oDyn.bPropExists("AddrTitle");
			}

			set
			{
				base.oDyn.set_bProp("AddrTitleSpecified", value);
			}
		}

		public string Matchcode
		{
			get
			{
				return oDyn.get_sProp("Matchcode");
			}

			set
			{
				base.oDyn.set_sProp("Matchcode", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool MatchcodeSpecified
		{
			get
			{
				return oDyn.get_bProp("MatchcodeSpecified") || oDyn.bPropExists("Matchcode");
			}

			set
			{
				base.oDyn.set_bProp("MatchcodeSpecified", value);
			}
		}

		public string Name1
		{
			get
			{
				return oDyn.get_sProp("Name1");
			}

			set
			{
				base.oDyn.set_sProp("Name1", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool Name1Specified
		{
			get
			{
				return oDyn.get_bProp("Name1Specified") || oDyn.bPropExists("Name1");
			}

			set
			{
				base.oDyn.set_bProp("Name1Specified", value);
			}
		}

		public string Name2
		{
			get
			{
				return oDyn.get_sProp("Name2");
			}

			set
			{
				base.oDyn.set_sProp("Name2", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool Name2Specified
		{
			get
			{
				return oDyn.get_bProp("Name2Specified") || oDyn.bPropExists("Name2");
			}

			set
			{
				base.oDyn.set_bProp("Name2Specified", value);
			}
		}

		public string Street
		{
			get
			{
				return oDyn.get_sProp("Street");
			}

			set
			{
				base.oDyn.set_sProp("Street", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool StreetSpecified
		{
			get
			{
				return oDyn.get_bProp("StreetSpecified") || oDyn.bPropExists("Street");
			}

			set
			{
				base.oDyn.set_bProp("StreetSpecified", value);
			}
		}

		public string Street2
		{
			get
			{
				return oDyn.get_sProp("Street2");
			}

			set
			{
				base.oDyn.set_sProp("Street2", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool Street2Specified
		{
			get
			{
				return oDyn.get_bProp("Street2Specified") || oDyn.bPropExists("Street2");
			}

			set
			{
				base.oDyn.set_bProp("Street2Specified", value);
			}
		}

		public string PostalCode
		{
			get
			{
				return oDyn.get_sProp("PostalCode");
			}

			set
			{
				base.oDyn.set_sProp("PostalCode", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool PostalCodeSpecified
		{
			get
			{
				return oDyn.get_bProp("PostalCodeSpecified") || oDyn.bPropExists("PostalCode");
			}

			set
			{
				base.oDyn.set_bProp("PostalCodeSpecified", value);
			}
		}

		public string City
		{
			get
			{
				return oDyn.get_sProp("City");
			}

			set
			{
				base.oDyn.set_sProp("City", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool CitySpecified
		{
			get
			{
				return oDyn.get_bProp("CitySpecified") || oDyn.bPropExists("City");
			}

			set
			{
				base.oDyn.set_bProp("CitySpecified", value);
			}
		}

		public string Country
		{
			get
			{
				return oDyn.get_sProp("Country");
			}

			set
			{
				base.oDyn.set_sProp("Country", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool CountrySpecified
		{
			get
			{
				return oDyn.get_bProp("CountrySpecified") || oDyn.bPropExists("Country");
			}

			set
			{
				base.oDyn.set_bProp("CountrySpecified", value);
			}
		}

		public string POBox
		{
			get
			{
				return oDyn.get_sProp("POBox");
			}

			set
			{
				base.oDyn.set_sProp("POBox", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool POBoxSpecified
		{
			get
			{
				return oDyn.get_bProp("POBoxSpecified") || oDyn.bPropExists("POBox");
			}

			set
			{
				base.oDyn.set_bProp("POBoxSpecified", value);
			}
		}

		public string POPostalCode
		{
			get
			{
				return oDyn.get_sProp("POPostalCode");
			}

			set
			{
				base.oDyn.set_sProp("POPostalCode", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool POPostalCodeSpecified
		{
			get
			{
				return oDyn.get_bProp("POPostalCodeSpecified") || oDyn.bPropExists("POPostalCode");
			}

			set
			{
				base.oDyn.set_bProp("POPostalCodeSpecified", value);
			}
		}

		public string POCity
		{
			get
			{
				return oDyn.get_sProp("POCity");
			}

			set
			{
				base.oDyn.set_sProp("POCity", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool POCitySpecified
		{
			get
			{
				return oDyn.get_bProp("POCitySpecified") || oDyn.bPropExists("POCity");
			}

			set
			{
				base.oDyn.set_bProp("POCitySpecified", value);
			}
		}

		public string EMail
		{
			get
			{
				return oDyn.get_sProp("EMail");
			}

			set
			{
				base.oDyn.set_sProp("EMail", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool EMailSpecified
		{
			get
			{
				return oDyn.get_bProp("EMailSpecified") || oDyn.bPropExists("EMail");
			}

			set
			{
				base.oDyn.set_bProp("EMailSpecified", value);
			}
		}

		public string Homepage
		{
			get
			{
				return oDyn.get_sProp("Homepage");
			}

			set
			{
				base.oDyn.set_sProp("Homepage", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool HomepageSpecified
		{
			get
			{
				return oDyn.get_bProp("HomepageSpecified") || oDyn.bPropExists("Homepage");
			}

			set
			{
				base.oDyn.set_bProp("HomepageSpecified", value);
			}
		}

		public string PhoneNr
		{
			get
			{
				return oDyn.get_sProp("PhoneNr");
			}

			set
			{
				base.oDyn.set_sProp("PhoneNr", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool PhoneNrSpecified
		{
			get
			{
				return oDyn.get_bProp("PhoneNrSpecified") || oDyn.bPropExists("PhoneNr");
			}

			set
			{
				base.oDyn.set_bProp("PhoneNrSpecified", value);
			}
		}

		public string FaxNr
		{
			get
			{
				return oDyn.get_sProp("FaxNr");
			}

			set
			{
				base.oDyn.set_sProp("FaxNr", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool FaxNrSpecified
		{
			get
			{
				return oDyn.get_bProp("FaxNrSpecified") || oDyn.bPropExists("FaxNr");
			}

			set
			{
				base.oDyn.set_bProp("FaxNrSpecified", value);
			}
		}

		/// <summary>
		/// Lazy list: when the bag holds null under Attributes, an empty list is created and stored
		/// before the read, so callers get an empty list rather than null and can Add to it at
		/// once. Assigning null through the setter is replaced by a fresh empty list on the next
		/// read. The cast assumes whatever sits under the key is a List&lt;Attribute&gt;.
		/// </summary>
		public System.Collections.Generic.List<Attribute> Attributes
		{
			get
			{
				if (base.oDyn.get_oProp("Attributes") is null)
					base.oDyn.set_oProp("Attributes", new System.Collections.Generic.List<Attribute>());

				return (System.Collections.Generic.List<Attribute>)base.oDyn.get_oProp("Attributes");
			}

			set
			{
				base.oDyn.set_oProp("Attributes", value);
			}
		}

		public string Language
		{
			get
			{
				return oDyn.get_sProp("Language");
			}

			set
			{
				base.oDyn.set_sProp("Language", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool LanguageSpecified
		{
			get
			{
				return oDyn.get_bProp("LanguageSpecified") || oDyn.bPropExists("Language");
			}

			set
			{
				base.oDyn.set_bProp("LanguageSpecified", value);
			}
		}

		public string FormOfAddress
		{
			get
			{
				return oDyn.get_sProp("FormOfAddress");
			}

			set
			{
				base.oDyn.set_sProp("FormOfAddress", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool FormOfAddressSpecified
		{
			get
			{
				return oDyn.get_bProp("FormOfAddressSpecified") || oDyn.bPropExists("FormOfAddress");
			}

			set
			{
				base.oDyn.set_bProp("FormOfAddressSpecified", value);
			}
		}

		public string ContactName
		{
			get
			{
				return oDyn.get_sProp("ContactName");
			}

			set
			{
				base.oDyn.set_sProp("ContactName", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool ContactNameSpecified
		{
			get
			{
				return oDyn.get_bProp("ContactNameSpecified") || oDyn.bPropExists("ContactName");
			}

			set
			{
				base.oDyn.set_bProp("ContactNameSpecified", value);
			}
		}

		/// <summary>
		/// MapLat and MapLng are decimals with no Specified flag, so they are serialized even when
		/// never set, carrying whatever get_cProp returns for an absent key.
		/// </summary>
		public decimal MapLat
		{
			get
			{
				return oDyn.get_cProp("MapLat");
			}

			set
			{
				base.oDyn.set_cProp("MapLat", value);
			}
		}

		public decimal MapLng
		{
			get
			{
				return oDyn.get_cProp("MapLng");
			}

			set
			{
				base.oDyn.set_cProp("MapLng", value);
			}
		}

		public string MarketingAttribute
		{
			get
			{
				return oDyn.get_sProp("MarketingAttribute");
			}

			set
			{
				base.oDyn.set_sProp("MarketingAttribute", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool MarketingAttributeSpecified
		{
			get
			{
				return oDyn.get_bProp("MarketingAttributeSpecified") || oDyn.bPropExists("MarketingAttribute");
			}

			set
			{
				base.oDyn.set_bProp("MarketingAttributeSpecified", value);
			}
		}

		/// <summary>
		/// IsFavorite, InActiveAddress, IsPrivateAddress and NoNewsletters each have a Specified
		/// flag; that flag is what lets the XML tell an unset value apart from an explicit false.
		/// </summary>
		public bool IsFavorite
		{
			get
			{
				return oDyn.get_bProp("IsFavorite");
			}

			set
			{
				base.oDyn.set_bProp("IsFavorite", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool IsFavoriteSpecified
		{
			get
			{
				return oDyn.get_bProp("IsFavoriteSpecified") || oDyn.bPropExists("IsFavorite");
			}

			set
			{
				base.oDyn.set_bProp("IsFavoriteSpecified", value);
			}
		}

		public bool InActiveAddress
		{
			get
			{
				return oDyn.get_bProp("InActiveAddress");
			}

			set
			{
				base.oDyn.set_bProp("InActiveAddress", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool InActiveAddressSpecified
		{
			get
			{
				return oDyn.get_bProp("InActiveAddressSpecified") || oDyn.bPropExists("InActiveAddress");
			}

			set
			{
				base.oDyn.set_bProp("InActiveAddressSpecified", value);
			}
		}

		public bool IsPrivateAddress
		{
			get
			{
				return oDyn.get_bProp("IsPrivateAddress");
			}

			set
			{
				base.oDyn.set_bProp("IsPrivateAddress", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool IsPrivateAddressSpecified
		{
			get
			{
				return oDyn.get_bProp("IsPrivateAddressSpecified") || oDyn.bPropExists("IsPrivateAddress");
			}

			set
			{
				base.oDyn.set_bProp("IsPrivateAddressSpecified", value);
			}
		}

		public bool NoNewsletters
		{
			get
			{
				return oDyn.get_bProp("NoNewsletters");
			}

			set
			{
				base.oDyn.set_bProp("NoNewsletters", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NoNewslettersSpecified
		{
			get
			{
				return oDyn.get_bProp("NoNewslettersSpecified") || oDyn.bPropExists("NoNewsletters");
			}

			set
			{
				base.oDyn.set_bProp("NoNewslettersSpecified", value);
			}
		}

		/// <summary>
		/// Writes the enum through the untyped set_Prop but reads it back with get_lProp and a
		/// cast, so the bag must be able to return the stored enum as an int.
		/// NewsletterReferenceType uses the same pair of calls.
		/// </summary>
		public PublicEnums.wfEnumNewsletterRegistrationState NewsletterRegistrationState
		{
			get
			{
				return (PublicEnums.wfEnumNewsletterRegistrationState)base.oDyn.get_lProp("NewsletterRegistrationState");
			}

			set
			{
				base.oDyn.set_Prop("NewsletterRegistrationState", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NewsletterRegistrationStateSpecified
		{
			get
			{
				return oDyn.get_bProp("NewsletterRegistrationStateSpecified") || oDyn.bPropExists("NewsletterRegistrationState");
			}

			set
			{
				base.oDyn.set_bProp("NewsletterRegistrationStateSpecified", value);
			}
		}

		/// <summary>
		/// While the NewsletterRegistrationDate key is absent and its flag is unset,
		/// NewsletterRegistrationDateSpecified is false, so no placeholder date is written.
		/// </summary>
		public System.DateTime NewsletterRegistrationDate
		{
			get
			{
				return oDyn.get_dtProp("NewsletterRegistrationDate");
			}

			set
			{
				base.oDyn.set_dtProp("NewsletterRegistrationDate", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NewsletterRegistrationDateSpecified
		{
			get
			{
				return oDyn.get_bProp("NewsletterRegistrationDateSpecified") || oDyn.bPropExists("NewsletterRegistrationDate");
			}

			set
			{
				base.oDyn.set_bProp("NewsletterRegistrationDateSpecified", value);
			}
		}

		public PublicEnums.wfEnumNewsletterReferenceType NewsletterReferenceType
		{
			get
			{
				return (PublicEnums.wfEnumNewsletterReferenceType)base.oDyn.get_lProp("NewsletterReferenceType");
			}
			set
			{
				base.oDyn.set_Prop("NewsletterReferenceType", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NewsletterReferenceTypeSpecified
		{
			get
			{
				return oDyn.get_bProp("NewsletterReferenceTypeSpecified") || oDyn.bPropExists("NewsletterReferenceType");
			}

			set
			{
				base.oDyn.set_bProp("NewsletterReferenceTypeSpecified", value);
			}
		}

		public int NewsletterReferenceID
		{
			get
			{
				return base.oDyn.get_lProp("NewsletterReferenceID");
			}

			set
			{
				base.oDyn.set_lProp("NewsletterReferenceID", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NewsletterReferenceIDSpecified
		{
			get
			{
				return oDyn.get_bProp("NewsletterReferenceIDSpecified") || oDyn.bPropExists("NewsletterReferenceID");
			}

			set
			{
				base.oDyn.set_bProp("NewsletterReferenceIDSpecified", value);
			}
		}

		public string NewsletterRegistrationComment
		{
			get
			{
				return oDyn.get_sProp("NewsletterRegistrationComment");
			}

			set
			{
				base.oDyn.set_sProp("NewsletterRegistrationComment", value);
			}
		}

		[System.Xml.Serialization.XmlIgnore()]
		public bool NewsletterRegistrationCommentSpecified
		{
			get
			{
				return oDyn.get_bProp("NewsletterRegistrationCommentSpecified") || oDyn.bPropExists("NewsletterRegistrationComment");
			}

			set
			{
				base.oDyn.set_bProp("NewsletterRegistrationCommentSpecified", value);
			}
		}

		/// <summary>
		/// Customers and Suppliers are created empty on first read, like Attributes, each under its
		/// own key.
		/// </summary>
		public System.Collections.Generic.List<Customer> Customers
		{
			get
			{
				if (base.oDyn.get_oProp("Customers") is null)
					base.oDyn.set_oProp("Customers", new System.Collections.Generic.List<Customer>());

				return (System.Collections.Generic.List<Customer>)base.oDyn.get_oProp("Customers");
			}

			set
			{
				base.oDyn.set_oProp("Customers", value);
			}
		}

		public System.Collections.Generic.List<Supplier> Suppliers
		{
			get
			{
				if (base.oDyn.get_oProp("Suppliers") is null)
					base.oDyn.set_oProp("Suppliers", new System.Collections.Generic.List<Supplier>());

				return (System.Collections.Generic.List<Supplier>)base.oDyn.get_oProp("Suppliers");
			}

			set
			{
				base.oDyn.set_oProp("Suppliers", value);
			}
		}
	}

	/// <summary>
	/// Holds an order text: its ID, description, content, text type and division number, plus
	/// per-language variants in OrderTextLanguages. None of its members has a Specified flag, so
	/// every property is written whenever the object is serialized.
	/// </summary>
	public class OrderText : TypedObject
	{
		public int TextID
		{
			get
			{
				return base.oDyn.get_lProp("TextID");
			}

			set
			{
				base.oDyn.set_lProp("TextID", value);
			}
		}

		public string TextDesc
		{
			get
			{
				return oDyn.get_sProp("TextDesc");
			}

			set
			{
				base.oDyn.set_sProp("TextDesc", value);
			}
		}

		public string TextContent
		{
			get
			{
				return oDyn.get_sProp("TextContent");
			}

			set
			{
				base.oDyn.set_sProp("TextContent", value);
			}
		}

		/// <summary>
		/// Stored as an object through set_oProp and read back by converting it with
		/// DataTypeFunctions.glCInt, then casting to wfEnumTextType. The cast does no range check,
		/// so a stored 5 becomes an undefined wfEnumTextType with value 5.
		/// </summary>
		public wfEnumTextType TextType
		{
			get
			{
				return (wfEnumTextType)DataTypeFunctions.glCInt(base.oDyn.get_oProp("TextType"));
			}

			set
			{
				base.oDyn.set_oProp("TextType", value);
			}
		}

		public int DivisionNr
		{
			get
			{
				return base.oDyn.get_lProp("DivisionNr");
			}

			set
			{
				base.oDyn.set_lProp("DivisionNr", value);
			}
		}

		public System.Collections.Generic.List<OrderTextLanguage> OrderTextLanguages
		{
			get
			{
				if (base.oDyn.get_oProp("OrderTextLanguages") is null)
					base.oDyn.set_oProp("OrderTextLanguages", new System.Collections.Generic.List<OrderTextLanguage>());

				return (System.Collections.Generic.List<OrderTextLanguage>)base.oDyn.get_oProp("OrderTextLanguages");
			}

			set
			{
				base.oDyn.set_oProp("OrderTextLanguages", value);
			}
		}

		/// <summary>
		/// Nested, so outside code names it OrderText.wfEnumTextType; the explicit values 0, 1 and
		/// 2 are the ints that TextType maps onto.
		/// </summary>
		public enum wfEnumTextType
		{
			Allgemein = 0,
			Kopftext = 1,
			Fusstext = 2
		}
	}

	/// <summary>
	/// Inventory header: ID, description, the AddPositionQuantities switch and its positions. As
	/// with the other list properties, InventoryPositions is created empty on first read.
	/// </summary>
	public class Inventory : TypedObject
	{
		public int InventoryID
		{
			get
			{
				return base.oDyn.get_lProp("InventoryID");
			}

			set
			{
				base.oDyn.set_lProp("InventoryID", value);
			}
		}

		public string InventoryDesc
		{
			get
			{
				return oDyn.get_sProp("InventoryDesc");
			}

			set
			{
				base.oDyn.set_sProp("InventoryDesc", value);
			}
		}

		/// <summary>
		/// Plain bool with no Specified flag, so it is written on every serialization.
		/// </summary>
		public bool AddPositionQuantities
		{
			get
			{
				return oDyn.get_bProp("AddPositionQuantities");
			}

			set
			{
				base.oDyn.set_bProp("AddPositionQuantities", value);
			}
		}

		public System.Collections.Generic.List<InventoryPos> InventoryPositions
		{
			get
			{
				if (base.oDyn.get_oProp("InventoryPositions") is null)
					base.oDyn.set_oProp("InventoryPositions", new System.Collections.Generic.List<InventoryPos>());

				return (System.Collections.Generic.List<InventoryPos>)base.oDyn.get_oProp("InventoryPositions");
			}

			set
			{
				base.oDyn.set_oProp("InventoryPositions", value);
			}
		}
	}

	/// <summary>
	/// One language variant of an OrderText, keyed by its Language string; nothing here stops two
	/// entries in the same list from carrying the same language.
	/// </summary>
	public class OrderTextLanguage : TypedObject
	{
		public string Language
		{
			get
			{
				return oDyn.get_sProp("Language");
			}

			set
			{
				base.oDyn.set_sProp("Language", value);
			}
		}

		public string TextContent
		{
			get
			{
				return oDyn.get_sProp("TextContent");
			}

			set
			{
				base.oDyn.set_sProp("TextContent", value);
			}
		}
	}

	/// <summary>
	/// The payload is a public field rather than a bag-backed property, so it stays null until
	/// assigned. XmlSerializer serializes public fields just as it does properties.
	/// </summary>
	public class ResponseOrderTexts : SoapAPIResponse
	{
		public System.Collections.Generic.List<OrderText> OrderTexts;
	}

	/// <summary>
	/// Same shape as ResponseOrderTexts, carrying StockMovementType entries.
	/// </summary>
	public class ResponseStockMovementTypes : SoapAPIResponse
	{
		public System.Collections.Generic.List<StockMovementType> StockMovementTypes;
	}

	/// <summary>
	/// Stock movement type reduced to an ID and a description.
	/// </summary>
	public class StockMovementType : TypedObject
	{
		public int MovementID
		{
			get
			{
				return base.oDyn.get_lProp("MovementID");
			}

			set
			{
				base.oDyn.set_lProp("MovementID", value);
			}
		}

		public string MovementDesc
		{
			get
			{
				return oDyn.get_sProp("MovementDesc");
			}

			set
			{
				base.oDyn.set_sProp("MovementDesc", value);
			}
		}
	}

	/// <summary>
	/// Adds result fields to a stock session position and keeps them in the same bag as the
	/// inherited members.
	/// </summary>
	public class StockSessionPosResult : StockSessionPos
	{
		public string ResponseCode
		{
			get
			{
				// Derived, not stored: an ErrMsg of "Out of stock" gives "ERROR" and an empty
				// ErrMsg gives "OK". ErrCode plays no part in the result.
				return ErrMsg.Length > 0 ? "ERROR" : "OK";
			}
			// The empty setter makes this a read/write property, which XmlSerializer needs before
			// it will write ResponseCode. Any value assigned, including one read during
			// deserialization, is discarded.
			set
			{
			}
		}

		public string ErrCode
		{
			get
			{
				return oDyn.get_sProp("ErrCode");
			}

			set
			{
				base.oDyn.set_sProp("ErrCode", value);
			}
		}

		public string ErrMsg
		{
			get
			{
				return oDyn.get_sProp("ErrMsg");
			}

			set
			{
				base.oDyn.set_sProp("ErrMsg", value);
			}
		}
	}

	/// <summary>
	/// Open item on the debit side. SumInvoiced and SumPayed are independent decimals; nothing here
	/// derives a balance from them or sets Completed.
	/// </summary>
	public class OpenItemDebtMain : TypedObject
	{
		public int OpenItemID
		{
			get
			{
				return oDyn.get_lProp("OpenItemID");
			}

			set
			{
				base.oDyn.set_lProp("OpenItemID", value);
			}
		}

		public string OpenItemNr
		{
			get
			{
				return oDyn.get_sProp("OpenItemNr");
			}

			set
			{
				base.oDyn.set_sProp("OpenItemNr", value);
			}
		}

		public int CustomerID
		{
			get
			{
				return oDyn.get_lProp("CustomerID");
			}

			set
			{
				base.oDyn.set_lProp("CustomerID", value);
			}
		}

		public System.DateTime DueDate
		{
			get
			{
				return oDyn.get_dtProp("DueDate");
			}

			set
			{
				base.oDyn.set_dtProp("DueDate", value);
			}
		}

		/// <summary>
		/// The property name ends in ID, but the bag key is PaymentCondition, so code that reads
		/// the bag by key must use that key.
		/// </summary>
		public int PaymentConditionID
		{
			get
			{
				return oDyn.get_lProp("PaymentCondition");
			}

			set
			{
				base.oDyn.set_lProp("PaymentCondition", value);
			}
		}

		public string CurrUnit
		{
			get
			{
				return oDyn.get_sProp("CurrUnit");
			}

			set
			{
				base.oDyn.set_sProp("CurrUnit", value);
			}
		}

		public decimal SumInvoiced
		{
			get
			{
				return oDyn.get_cProp("SumInvoiced");
			}

			set
			{
				base.oDyn.set_cProp("SumInvoiced", value);
			}
		}

		public decimal SumPayed
		{
			get
			{
				return oDyn.get_cProp("SumPayed");
			}

			set
			{
				base.oDyn.set_cProp("SumPayed", value);
			}
		}

		public bool Completed
		{
			get
			{
				return oDyn.get_bProp("Completed");
			}

			set
			{
				base.oDyn.set_bProp("Completed", value);
			}
		}
	}

	/// <summary>
	/// Wraps a single field name. XmlSerializer needs the public parameterless constructor to
	/// create instances.
	/// </summary>
	public class Field : TypedObject
	{
		public string FieldName
		{
			get
			{
				return oDyn.get_sProp("FieldName");
			}

			set
			{
				base.oDyn.set_sProp("FieldName", value);
			}
		}

		public Field() : base()
		{
		}

		/// <summary>
		/// Shortcut that assigns FieldName through its property, so the name lands in the bag like
		/// any other assignment.
		/// </summary>
		public Field(string sFieldName) : base()
		{
			FieldName = sFieldName;
		}
	}

	/// <summary>
	/// Name, value and sort key. Inside this namespace the simple name Attribute resolves to this
	/// class before System.Attribute, imported by using System, so List&lt;Attribute&gt; in Address
	/// and Device holds these objects. Nothing in this class orders entries by SortKey.
	/// </summary>
	public class Attribute : TypedObject
	{
		public string AttributeName
		{
			get
			{
				return oDyn.get_sProp("AttributeName");
			}

			set
			{
				base.oDyn.set_sProp("AttributeName", value);
			}
		}

		public string AttributeValue
		{
			get
			{
				return oDyn.get_sProp("AttributeValue");
			}

			set
			{
				base.oDyn.set_sProp("AttributeValue", value);
			}
		}

		public string SortKey
		{
			get
			{
				return oDyn.get_sProp("SortKey");
			}

			set
			{
				base.oDyn.set_sProp("SortKey", value);
			}
		}

		public Attribute() : base()
		{
		}

		/// <summary>
		/// Sets the name first and then the value, both through their properties, so both are
		/// stored in the bag.
		/// </summary>
		public Attribute(string sAttributeName, string sAttributeValue) : base()
		{
			AttributeName = sAttributeName;
			AttributeValue = sAttributeValue;
		}
	}

	/// <summary>
	/// Device record whose links to product, customer, supplier, location address, project,
	/// dimension, state and sales order contract are plain ints. None of its members has a
	/// Specified flag, so all of them are written whether or not they were set.
	/// </summary>
	public class Device : TypedObject
	{
		public int DeviceID
		{
			get
			{
				return base.oDyn.get_lProp("DeviceID");
			}

			set
			{
				base.oDyn.set_lProp("DeviceID", value);
			}
		}

		public string DeviceNumber
		{
			get
			{
				return oDyn.get_sProp("DeviceNumber");
			}

			set
			{
				base.oDyn.set_sProp("DeviceNumber", value);
			}
		}

		public int ProductID
		{
			get
			{
				return base.oDyn.get_lProp("ProductID");
			}

			set
			{
				base.oDyn.set_lProp("ProductID", value);
			}
		}

		public int CustomerID
		{
			get
			{
				return base.oDyn.get_lProp("CustomerID");
			}

			set
			{
				base.oDyn.set_lProp("CustomerID", value);
			}
		}

		public int SupplierID
		{
			get
			{
				return base.oDyn.get_lProp("SupplierID");
			}

			set
			{
				base.oDyn.set_lProp("SupplierID", value);
			}
		}

		public int LocationAddressID
		{
			get
			{
				return base.oDyn.get_lProp("LocationAddressID");
			}

			set
			{
				base.oDyn.set_lProp("LocationAddressID", value);
			}
		}

		public int ProjectID
		{
			get
			{
				return base.oDyn.get_lProp("ProjectID");
			}

			set
			{
				base.oDyn.set_lProp("ProjectID", value);
			}
		}

		public int DimensionID
		{
			get
			{
				return base.oDyn.get_lProp("DimensionID");
			}

			set
			{
				base.oDyn.set_lProp("DimensionID", value);
			}
		}

		public int DeviceStateID
		{
			get
			{
				return base.oDyn.get_lProp("DeviceStateID");
			}

			set
			{
				base.oDyn.set_lProp("DeviceStateID", value);
			}
		}

		public string CustomerProductNumber
		{
			get
			{
				return oDyn.get_sProp("CustomerProductNumber");
			}

			set
			{
				base.oDyn.set_sProp("CustomerProductNumber", value);
			}
		}

		public string CustomerProductName1
		{
			get
			{
				return oDyn.get_sProp("CustomerProductName1");
			}

			set
			{
				base.oDyn.set_sProp("CustomerProductName1", value);
			}
		}

		public string CustomerProductName2
		{
			get
			{
				return oDyn.get_sProp("CustomerProductName2");
			}

			set
			{
				base.oDyn.set_sProp("CustomerProductName2", value);
			}
		}

		public string CustomerProductSerialNumber
		{
			get
			{
				return oDyn.get_sProp("CustomerProductSerialNumber");
			}

			set
			{
				base.oDyn.set_sProp("CustomerProductSerialNumber", value);
			}
		}

		public bool MaintenanceAgreement
		{
			get
			{
				return oDyn.get_bProp("MaintenanceAgreement");
			}

			set
			{
				base.oDyn.set_bProp("MaintenanceAgreement", value);
			}
		}

		public int SalesOrderContractID
		{
			get
			{
				return base.oDyn.get_lProp("SalesOrderContractID");
			}

			set
			{
				base.oDyn.set_lProp("SalesOrderContractID", value);
			}
		}

		public System.DateTime PurchaseDate
		{
			get
			{
				return oDyn.get_dtProp("PurchaseDate");
			}

			set
			{
				base.oDyn.set_dtProp("PurchaseDate", value);
			}
		}

		public bool Guarantee
		{
			get
			{
				return oDyn.get_bProp("Guarantee");
			}

			set
			{
				base.oDyn.set_bProp("Guarantee", value);
			}
		}

		/// <summary>
		/// Guarantee length in months and ServiceIntervalDays are raw ints. Nothing here ties them
		/// to Guarantee or computes a date from PurchaseDate.
		/// </summary>
		public int GuaranteeTimeMonth
		{
			get
			{
				return base.oDyn.get_lProp("GuaranteeTimeMonth");
			}

			set
			{
				base.oDyn.set_lProp("GuaranteeTimeMonth", value);
			}
		}

		public string MemoText
		{
			get
			{
				return oDyn.get_sProp("MemoText");
			}

			set
			{
				base.oDyn.set_sProp("MemoText", value);
			}
		}

		public int ServiceIntervalDays
		{
			get
			{
				return base.oDyn.get_lProp("ServiceIntervalDays");
			}

			set
			{
				base.oDyn.set_lProp("ServiceIntervalDays", value);
			}
		}

		/// <summary>
		/// Created empty on first read, like Address.Attributes, but kept in this device's own bag.
		/// </summary>
		public System.Collections.Generic.List<Attribute> Attributes
		{
			get
			{
				if (base.oDyn.get_oProp("Attributes") is null)
					base.oDyn.set_oProp("Attributes", new System.Collections.Generic.List<Attribute>());

				return (System.Collections.Generic.List<Attribute>)base.oDyn.get_oProp("Attributes");
			}

			set
			{
				base.oDyn.set_oProp("Attributes", value);
			}
		}
	}

	/// <summary>
	/// Discount matrix header with a validity window and its discount entries. DiscountMatrixType
	/// is kept as a plain int. Nothing here checks that ValidFrom precedes ValidTo or applies
	/// InActive.
	/// </summary>
	public class DiscountMatrix : TypedObject
	{
		public int MainMatrixID
		{
			get
			{
				return base.oDyn.get_lProp("MainMatrixID");
			}

			set
			{
				base.oDyn.set_lProp("MainMatrixID", value);
			}
		}

		public string MainMatrixDesc
		{
			get
			{
				return oDyn.get_sProp("MainMatrixDesc");
			}

			set
			{
				base.oDyn.set_sProp("MainMatrixDesc", value);
			}
		}

		public int DiscountMatrixType
		{
			get
			{
				return base.oDyn.get_lProp("DiscountMatrixType");
			}

			set
			{
				base.oDyn.set_lProp("DiscountMatrixType", value);
			}
		}

		public bool StartMatrix
		{
			get
			{
				return oDyn.get_bProp("StartMatrix");
			}

			set
			{
				base.oDyn.set_bProp("StartMatrix", value);
			}
		}

		public bool InActive
		{
			get
			{
				return oDyn.get_bProp("InActive");
			}

			set
			{
				base.oDyn.set_bProp("InActive", value);
			}
		}

		public System.DateTime ValidFrom
		{
			get
			{
				return oDyn.get_dtProp("ValidFrom");
			}

			set
			{
				base.oDyn.set_dtProp("ValidFrom", value);
			}
		}

		public System.DateTime ValidTo
		{
			get
			{
				return oDyn.get_dtProp("ValidTo");
			}

			set
			{
				base.oDyn.set_dtProp("ValidTo", value);
			}
		}

		/// <summary>
		/// Because the getter creates an empty list, a matrix read before serialization writes an
		/// empty DiscountMatrixDiscounts element rather than leaving it out.
		/// </summary>
		public System.Collections.Generic.List<DiscountMatrixDiscount> DiscountMatrixDiscounts
		{
			get
			{
				if (base.oDyn.get_oProp("DiscountMatrixDiscounts") is null)
					base.oDyn.set_oProp("DiscountMatrixDiscounts", new System.Collections.Generic.List<DiscountMatrixDiscount>());

				return (System.Collections.Generic.List<DiscountMatrixDiscount>)base.oDyn.get_oProp("DiscountMatrixDiscounts");
			}

			set
			{
				base.oDyn.set_oProp("DiscountMatrixDiscounts", value);
			}
		}
	}
}
