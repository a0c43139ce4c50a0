/*
 * Holds the filter fields for selecting addresses, plus an Addresses list, as an XML-serializable
 * type. Every property reads and writes a keyed value in the oDyn store inherited from
 * TypedObject, not a field of its own. Each getter passes a fallback with its key: 0, an empty
 * string, tick-zero date or null. Optional value-type members are paired with an XmlIgnore'd
 * ...Specified flag that XmlSerializer checks when writing and sets when reading. The two list
 * properties create their list on first read.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class AddressCondition : TypedObject
	{

		#region Properties
		/// <summary>
		/// AddressID is an int, so XmlSerializer would always write it; AddressIDSpecified below
		/// decides whether it appears.
		/// </summary>
		public int AddressID {
			get { return oDyn.get_lProp("AddressID", 0); }
			set { oDyn.set_Prop("AddressID", value); }
		}

		/// <summary>
		/// XmlIgnore keeps the flag itself out of the XML. The getter ORs the stored flag with the
		/// existence of the AddressID key. Assigning AddressID, even 0, therefore makes it true,
		/// and setting the flag to false cannot clear it while that key exists.
		/// </summary>
		[XmlIgnore()]
		public bool AddressIDSpecified {
		get {
			return (oDyn.get_bProp("AddressIDSpecified", false) || oDyn.bPropExists("AddressID"));
		}
		set { oDyn.set_Prop("AddressIDSpecified", value); }
		}

		/// <summary>
		/// String members have no Specified flag; their getters pass an empty string as the
		/// fallback.
		/// </summary>
		public string AddressNumber {
			get { return oDyn.get_sProp("AddressNumber", ""); }
			set { oDyn.set_Prop("AddressNumber", value); }
		}

		public string Matchcode {
			get { return oDyn.get_sProp("Matchcode", ""); }
			set { oDyn.set_Prop("Matchcode", value); }
		}

		public string Name1 {
			get { return oDyn.get_sProp("Name1", ""); }
			set { oDyn.set_Prop("Name1", value); }
		}

		public string Name2 {
			get { return oDyn.get_sProp("Name2", ""); }
			set { oDyn.set_Prop("Name2", value); }
		}

		public string Street {
			get { return oDyn.get_sProp("Street", ""); }
			set { oDyn.set_Prop("Street", value); }
		}

		public string PostalCode {
			get { return oDyn.get_sProp("PostalCode", ""); }
			set { oDyn.set_Prop("PostalCode", value); }
		}

		public string City {
			get { return oDyn.get_sProp("City", ""); }
			set { oDyn.set_Prop("City", value); }
		}

		public string Country {
			get { return oDyn.get_sProp("Country", ""); }
			set { oDyn.set_Prop("Country", value); }
		}

		public string EMail {
			get { return oDyn.get_sProp("EMail", ""); }
			set { oDyn.set_Prop("EMail", value); }
		}

		/// <summary>
		/// The fallback new DateTime(0L) is tick zero, the same value as DateTime.MinValue
		/// (0001-01-01 00:00).
		/// </summary>
		public DateTime ChangeDateFrom {
			get { return oDyn.get_dtProp("ChangeDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("ChangeDateFrom", value); }
		}

		[XmlIgnore()]
		public bool ChangeDateFromSpecified {
		get {
			return (oDyn.get_bProp("ChangeDateFromSpecified", false) || oDyn.bPropExists("ChangeDateFrom"));
		}
		set { oDyn.set_Prop("ChangeDateFromSpecified", value); }
		}

		public DateTime CreationDateFrom {
			get { return oDyn.get_dtProp("CreationDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("CreationDateFrom", value); }
		}

		[XmlIgnore()]
		public bool CreationDateFromSpecified {
		get {
			return (oDyn.get_bProp("CreationDateFromSpecified", false) || oDyn.bPropExists("CreationDateFrom"));
		}
		set { oDyn.set_Prop("CreationDateFromSpecified", value); }
		}

		public DateTime CreationOrChangeDateFrom {
			get { return oDyn.get_dtProp("CreationOrChangeDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("CreationOrChangeDateFrom", value); }
		}

		[XmlIgnore()]
		public bool CreationOrChangeDateFromSpecified {
		get {
			return (oDyn.get_bProp("CreationOrChangeDateFromSpecified", false) || oDyn.bPropExists("CreationOrChangeDateFrom"));
		}
		set { oDyn.set_Prop("CreationOrChangeDateFromSpecified", value); }
		}

		public DateTime DateFrom {
			get { return oDyn.get_dtProp("DateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("DateFrom", value); }
		}

		[XmlIgnore()]
		public bool DateFromSpecified {
		get {
			return (oDyn.get_bProp("DateFromSpecified", false) || oDyn.bPropExists("DateFrom"));
		}
		set { oDyn.set_Prop("DateFromSpecified", value); }
		}

		/// <summary>
		/// When the stored object reads as null, a new empty list is written under the key, then
		/// read back and cast. The getter therefore does not hand out null as long as the store
		/// keeps what set_Prop wrote. XmlSerializer fills collection properties through their
		/// getter.
		/// </summary>
		public System.Collections.Generic.List<wfEnumAddressConditionDateFromFields> DateFromFields {
			get {
				if (oDyn.get_oProp("DateFromFields", null) == null)
					oDyn.set_Prop("DateFromFields", new System.Collections.Generic.List<wfEnumAddressConditionDateFromFields>());
				return (System.Collections.Generic.List<wfEnumAddressConditionDateFromFields>) oDyn.get_oProp("DateFromFields", null);
			}
			set { oDyn.set_Prop("DateFromFields", value); }
		}

		/// <summary>
		/// The stored object goes through DataTypeFunctions.glCInt, with null as the fallback
		/// object, before the enum cast. An unset filter yields whatever glCInt returns for null.
		/// </summary>
		public wfEnumAddressStateFilter AddressStateFilter {
			get { return (wfEnumAddressStateFilter) DataTypeFunctions.glCInt(oDyn.get_oProp("AddressStateFilter", null)); }
			set { oDyn.set_Prop("AddressStateFilter", value); }
		}

		[XmlIgnore()]
		public bool AddressStateFilterSpecified {
		get {
			return (oDyn.get_bProp("AddressStateFilterSpecified", false) || oDyn.bPropExists("AddressStateFilter"));
		}
		set { oDyn.set_Prop("AddressStateFilterSpecified", value); }
		}

		public string MarketingAttribute {
			get { return oDyn.get_sProp("MarketingAttribute", ""); }
			set { oDyn.set_Prop("MarketingAttribute", value); }
		}

		public wfEnumLeadResults LeadResult {
			get { return (wfEnumLeadResults) DataTypeFunctions.glCInt(oDyn.get_oProp("LeadResult", null)); }
			set { oDyn.set_Prop("LeadResult", value); }
		}

		[XmlIgnore()]
		public bool LeadResultSpecified {
		get {
			return (oDyn.get_bProp("LeadResultSpecified", false) || oDyn.bPropExists("LeadResult"));
		}
		set { oDyn.set_Prop("LeadResultSpecified", value); }
		}

		/// <summary>
		/// WithSubData has no Specified flag, so XmlSerializer always writes it.
		/// </summary>
		public bool WithSubData {
			get { return oDyn.get_bProp("WithSubData", false); }
			set { oDyn.set_Prop("WithSubData", value); }
		}

		/// <summary>
		/// Same lazy creation as DateFromFields, stored under the Addresses key and typed as a list
		/// of Address.
		/// </summary>
		public System.Collections.Generic.List<Address> Addresses {
			get {
				if (oDyn.get_oProp("Addresses", null) == null)
					oDyn.set_Prop("Addresses", new System.Collections.Generic.List<Address>());
				return (System.Collections.Generic.List<Address>) oDyn.get_oProp("Addresses", null);
			}
			set { oDyn.set_Prop("Addresses", value); }
		}

		#endregion Properties

	}
}
