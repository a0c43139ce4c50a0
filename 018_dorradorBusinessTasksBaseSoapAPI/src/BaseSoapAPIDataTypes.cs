/*
 * Defines SOAP data classes whose properties keep no fields of their own. Except for
 * PurchaseOrderPDF.PDF, each one reads and writes a named entry in the oDyn store that comes from
 * TypedObject, or from Product for AdditionalProduct. Each getter passes a default for when the
 * entry has no value. Many optional members are paired with an [XmlIgnore] XxxSpecified property,
 * which XmlSerializer checks to decide whether to write that member. Specified reports true when
 * its own flag entry is set or when the member's value entry exists in oDyn. Both list-typed
 * members create and store an empty list the first time they are read, and no call order is needed
 * between setters and getters.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes{using System;using System.Data;using System.Diagnostics;using System.Collections;using System.Collections.Generic;using dorrador.Sys.Data;using dorrador.Sys.Tools;using static dorrador.Sys.Tools.DataTypeFunctions;using dorrador.BusinessTasks.Base;using System.Xml;using dorrador.BusinessTasks.Base.SoapAPI.DataTypes;using System.ComponentModel;using System.Xml.Serialization;

/// <summary>
/// Adds relation, quantity, unit and note members to Product. Each one is stored in the oDyn
/// instance the base class exposes, under a key spelled exactly like the property name, so renaming
/// a property does not change its key but editing the string literal does.
/// </summary>
public class AdditionalProduct : dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Product {
        /// <summary>
        /// RelationType has no Specified partner, so XmlSerializer always writes it. When no
        /// relation type has been assigned, the element goes out as 0, the default passed to
        /// get_lProp.
        /// </summary>
        public int RelationType {
        get { return oDyn.get_lProp("RelationType", 0); }
        set { oDyn.set_Prop("RelationType", value); }
        }
        
        /// <summary>
        /// Quantity defaults to decimal.Zero through get_cProp. For example, on a new object
        /// QuantitySpecified is false and the element is skipped. After Quantity = 0 is assigned,
        /// the "Quantity" entry exists, QuantitySpecified turns true, and 0 is written.
        /// </summary>
        public decimal Quantity {
        get { return oDyn.get_cProp("Quantity", decimal.Zero); }
        set { oDyn.set_Prop("Quantity", value); }
        }

        /// <summary>
        /// XmlSerializer treats a public bool named &lt;member&gt;Specified as the presence switch
        /// for &lt;member&gt;, and [XmlIgnore] keeps the switch out of the XML itself. The getter
        /// ORs the stored flag with the existence of the value entry. Assigning the value alone is
        /// enough to have it written, and setting the flag to false does not hide a value whose
        /// entry exists. When XmlSerializer reads the element back, it sets this property to true,
        /// which stores the flag entry.
        /// </summary>
        [XmlIgnore()]
        public bool QuantitySpecified {
        get { return oDyn.get_bProp("QuantitySpecified", false) || oDyn.bPropExists("Quantity"); }
        set { oDyn.set_Prop("QuantitySpecified", value); }
        }
        
        
        
        /// <summary>
        /// Unit is an optional string: absent entries read as "". UnitSpecified only becomes true
        /// once Unit is assigned or the flag is set, so an unassigned unit is left out of the XML
        /// rather than sent as an empty element.
        /// </summary>
        public string Unit {
        get { return oDyn.get_sProp("Unit", ""); }
        set { oDyn.set_Prop("Unit", value); }
        }

        [XmlIgnore()]
        public bool UnitSpecified {
        get { return oDyn.get_bProp("UnitSpecified", false) || oDyn.bPropExists("Unit"); }
        set { oDyn.set_Prop("UnitSpecified", value); }
        }
        
        
        
        /// <summary>
        /// AdditionalInformation follows the same optional-string pattern as Unit, with its own
        /// value key and flag key.
        /// </summary>
        public string AdditionalInformation {
        get { return oDyn.get_sProp("AdditionalInformation", ""); }
        set { oDyn.set_Prop("AdditionalInformation", value); }
        }

        [XmlIgnore()]
        public bool AdditionalInformationSpecified {
        get { return oDyn.get_bProp("AdditionalInformationSpecified", false) || oDyn.bPropExists("AdditionalInformation"); }
        set { oDyn.set_Prop("AdditionalInformationSpecified", value); }
        }
        
}

/// <summary>
/// Holds five bank-related strings, none with a Specified partner, so XmlSerializer writes every
/// one of them. A missing entry reads as the "" default, so unassigned fields appear as empty
/// elements rather than being omitted.
/// </summary>
public class BankData : TypedObject {
        public string Bank {
        get { return oDyn.get_sProp("Bank", ""); }
        set { oDyn.set_Prop("Bank", value); }
        }
        
        public string BankIBAN {
        get { return oDyn.get_sProp("BankIBAN", ""); }
        set { oDyn.set_Prop("BankIBAN", value); }
        }
        
        public string BankBIC {
        get { return oDyn.get_sProp("BankBIC", ""); }
        set { oDyn.set_Prop("BankBIC", value); }
        }
        
        public string BankCountry {
        get { return oDyn.get_sProp("BankCountry", ""); }
        set { oDyn.set_Prop("BankCountry", value); }
        }
        
        public string SEPAMandat {
        get { return oDyn.get_sProp("SEPAMandat", ""); }
        set { oDyn.set_Prop("SEPAMandat", value); }
        }
        
}

/// <summary>
/// Charge describes one charge with its ID, number, texts, three dates, product and dimension links
/// and a delivery lock. Every int and DateTime member has a Specified partner, so unassigned
/// numbers and dates are left out of the XML, while the string members are always written.
/// </summary>
public class Charge : TypedObject {
        public int ChargeID {
        get { return oDyn.get_lProp("ChargeID", 0); }
        set { oDyn.set_Prop("ChargeID", value); }
        }

        [XmlIgnore()]
        public bool ChargeIDSpecified {
        get { return oDyn.get_bProp("ChargeIDSpecified", false) || oDyn.bPropExists("ChargeID"); }
        set { oDyn.set_Prop("ChargeIDSpecified", value); }
        }
        
        
        
        public string ChargeNumber {
        get { return oDyn.get_sProp("ChargeNumber", ""); }
        set { oDyn.set_Prop("ChargeNumber", value); }
        }
        
        public string ChargeName {
        get { return oDyn.get_sProp("ChargeName", ""); }
        set { oDyn.set_Prop("ChargeName", value); }
        }
        
        public string ChargeDescription {
        get { return oDyn.get_sProp("ChargeDescription", ""); }
        set { oDyn.set_Prop("ChargeDescription", value); }
        }
        
        public string ChargeMemo {
        get { return oDyn.get_sProp("ChargeMemo", ""); }
        set { oDyn.set_Prop("ChargeMemo", value); }
        }
        
        /// <summary>
        /// The default DateTime.Parse("0001-01-01") is the earliest DateTime date at midnight, the
        /// same instant as DateTime.MinValue and as new DateTime(0) used by Contact. The string is
        /// parsed again on every read of this property.
        /// </summary>
        public DateTime CreationDate {
        get { return oDyn.get_dtProp("CreationDate", DateTime.Parse("0001-01-01")); }
        set { oDyn.set_Prop("CreationDate", value); }
        }

        [XmlIgnore()]
        public bool CreationDateSpecified {
        get { return oDyn.get_bProp("CreationDateSpecified", false) || oDyn.bPropExists("CreationDate"); }
        set { oDyn.set_Prop("CreationDateSpecified", value); }
        }
        
        
        
        /// <summary>
        /// ProductionDate uses the same earliest-date default as CreationDate. A date that was
        /// never assigned stays out of the XML unless ProductionDateSpecified is set.
        /// </summary>
        public DateTime ProductionDate {
        get { return oDyn.get_dtProp("ProductionDate", DateTime.Parse("0001-01-01")); }
        set { oDyn.set_Prop("ProductionDate", value); }
        }

        [XmlIgnore()]
        public bool ProductionDateSpecified {
        get { return oDyn.get_bProp("ProductionDateSpecified", false) || oDyn.bPropExists("ProductionDate"); }
        set { oDyn.set_Prop("ProductionDateSpecified", value); }
        }
        
        
        
        /// <summary>
        /// ExpirationDate also reads as the earliest DateTime when its entry is missing; assign it,
        /// or set ExpirationDateSpecified, to have it serialized.
        /// </summary>
        public DateTime ExpirationDate {
        get { return oDyn.get_dtProp("ExpirationDate", DateTime.Parse("0001-01-01")); }
        set { oDyn.set_Prop("ExpirationDate", value); }
        }

        [XmlIgnore()]
        public bool ExpirationDateSpecified {
        get { return oDyn.get_bProp("ExpirationDateSpecified", false) || oDyn.bPropExists("ExpirationDate"); }
        set { oDyn.set_Prop("ExpirationDateSpecified", value); }
        }
        
        
        
        /// <summary>
        /// ProductID and DimensionID are plain int links that default to 0. Assigning 0 still marks
        /// them as specified, because the Specified getters test whether the entry exists, not
        /// whether it is non-zero.
        /// </summary>
        public int ProductID {
        get { return oDyn.get_lProp("ProductID", 0); }
        set { oDyn.set_Prop("ProductID", value); }
        }

        [XmlIgnore()]
        public bool ProductIDSpecified {
        get { return oDyn.get_bProp("ProductIDSpecified", false) || oDyn.bPropExists("ProductID"); }
        set { oDyn.set_Prop("ProductIDSpecified", value); }
        }
        
        
        
        public int DimensionID {
        get { return oDyn.get_lProp("DimensionID", 0); }
        set { oDyn.set_Prop("DimensionID", value); }
        }

        [XmlIgnore()]
        public bool DimensionIDSpecified {
        get { return oDyn.get_bProp("DimensionIDSpecified", false) || oDyn.bPropExists("DimensionID"); }
        set { oDyn.set_Prop("DimensionIDSpecified", value); }
        }
        
        
        
        /// <summary>
        /// DeliveryLock is stored as an int with default 0. Its text partner DeliveryLockText has
        /// no Specified switch and is always written.
        /// </summary>
        public int DeliveryLock {
        get { return oDyn.get_lProp("DeliveryLock", 0); }
        set { oDyn.set_Prop("DeliveryLock", value); }
        }

        [XmlIgnore()]
        public bool DeliveryLockSpecified {
        get { return oDyn.get_bProp("DeliveryLockSpecified", false) || oDyn.bPropExists("DeliveryLock"); }
        set { oDyn.set_Prop("DeliveryLockSpecified", value); }
        }
        
        
        
        public string DeliveryLockText {
        get { return oDyn.get_sProp("DeliveryLockText", ""); }
        set { oDyn.set_Prop("DeliveryLockText", value); }
        }
        
}

/// <summary>
/// Carries a subset of Charge's members: ChargeID, ProductID, ChargeNumber, ChargeName and
/// ExpirationDate. It uses the same key names, defaults and Specified rules, so values can be
/// copied member for member between the two classes.
/// </summary>
public class ChargeCondition : TypedObject {
        public int ChargeID {
        get { return oDyn.get_lProp("ChargeID", 0); }
        set { oDyn.set_Prop("ChargeID", value); }
        }

        [XmlIgnore()]
        public bool ChargeIDSpecified {
        get { return oDyn.get_bProp("ChargeIDSpecified", false) || oDyn.bPropExists("ChargeID"); }
        set { oDyn.set_Prop("ChargeIDSpecified", value); }
        }
        
        
        
        public int ProductID {
        get { return oDyn.get_lProp("ProductID", 0); }
        set { oDyn.set_Prop("ProductID", value); }
        }

        [XmlIgnore()]
        public bool ProductIDSpecified {
        get { return oDyn.get_bProp("ProductIDSpecified", false) || oDyn.bPropExists("ProductID"); }
        set { oDyn.set_Prop("ProductIDSpecified", value); }
        }
        
        
        
        public string ChargeNumber {
        get { return oDyn.get_sProp("ChargeNumber", ""); }
        set { oDyn.set_Prop("ChargeNumber", value); }
        }
        
        public string ChargeName {
        get { return oDyn.get_sProp("ChargeName", ""); }
        set { oDyn.set_Prop("ChargeName", value); }
        }
        
        /// <summary>
        /// Same earliest-date default and Specified handling as Charge.ExpirationDate.
        /// </summary>
        public DateTime ExpirationDate {
        get { return oDyn.get_dtProp("ExpirationDate", DateTime.Parse("0001-01-01")); }
        set { oDyn.set_Prop("ExpirationDate", value); }
        }

        [XmlIgnore()]
        public bool ExpirationDateSpecified {
        get { return oDyn.get_bProp("ExpirationDateSpecified", false) || oDyn.bPropExists("ExpirationDate"); }
        set { oDyn.set_Prop("ExpirationDateSpecified", value); }
        }
        
}

/// <summary>
/// The only class here whose member does not go through oDyn. PDF is an ordinary auto-property, so
/// the bytes are not reachable through oDyn's named entries.
/// </summary>
public class PurchaseOrderPDF : TypedObject {
        /// <summary>
        /// XmlSerializer writes a byte array as base64 text. A null array causes the element to be
        /// omitted, and there is no Specified switch.
        /// </summary>
        public byte[] PDF {
        get; set;
        }
        
}

/// <summary>
/// [System.Serializable] is set on Contact alone among these classes. It concerns field-based
/// runtime serialization; XmlSerializer ignores it and works from the public properties.
/// </summary>
[System.Serializable]
public class Contact : TypedObject {
        /// <summary>
        /// ContactID and AddressID default to 0 and are written only when assigned or flagged
        /// through their Specified partners.
        /// </summary>
        public int ContactID {
        get { return oDyn.get_lProp("ContactID", 0); }
        set { oDyn.set_Prop("ContactID", value); }
        }

        [XmlIgnore()]
        public bool ContactIDSpecified {
        get { return oDyn.get_bProp("ContactIDSpecified", false) || oDyn.bPropExists("ContactID"); }
        set { oDyn.set_Prop("ContactIDSpecified", value); }
        }
        
        
        
        public int AddressID {
        get { return oDyn.get_lProp("AddressID", 0); }
        set { oDyn.set_Prop("AddressID", value); }
        }

        [XmlIgnore()]
        public bool AddressIDSpecified {
        get { return oDyn.get_bProp("AddressIDSpecified", false) || oDyn.bPropExists("AddressID"); }
        set { oDyn.set_Prop("AddressIDSpecified", value); }
        }
        
        
        
        /// <summary>
        /// Every string member of Contact has a Specified partner, unlike BankData or
        /// ContactCondition. Untouched name, phone and mail fields are therefore left out of the
        /// XML instead of going out empty.
        /// </summary>
        public string FirstName {
        get { return oDyn.get_sProp("FirstName", ""); }
        set { oDyn.set_Prop("FirstName", value); }
        }

        [XmlIgnore()]
        public bool FirstNameSpecified {
        get { return oDyn.get_bProp("FirstNameSpecified", false) || oDyn.bPropExists("FirstName"); }
        set { oDyn.set_Prop("FirstNameSpecified", value); }
        }
        
        
        
        public string LastName {
        get { return oDyn.get_sProp("LastName", ""); }
        set { oDyn.set_Prop("LastName", value); }
        }

        [XmlIgnore()]
        public bool LastNameSpecified {
        get { return oDyn.get_bProp("LastNameSpecified", false) || oDyn.bPropExists("LastName"); }
        set { oDyn.set_Prop("LastNameSpecified", value); }
        }
        
        
        
        public string Language {
        get { return oDyn.get_sProp("Language", ""); }
        set { oDyn.set_Prop("Language", value); }
        }

        [XmlIgnore()]
        public bool LanguageSpecified {
        get { return oDyn.get_bProp("LanguageSpecified", false) || oDyn.bPropExists("Language"); }
        set { oDyn.set_Prop("LanguageSpecified", value); }
        }
        
        
        
        public string AddrTitle {
        get { return oDyn.get_sProp("AddrTitle", ""); }
        set { oDyn.set_Prop("AddrTitle", value); }
        }

        [XmlIgnore()]
        public bool AddrTitleSpecified {
        get { return oDyn.get_bProp("AddrTitleSpecified", false) || oDyn.bPropExists("AddrTitle"); }
        set { oDyn.set_Prop("AddrTitleSpecified", value); }
        }
        
        
        
        public string ContactName {
        get { return oDyn.get_sProp("ContactName", ""); }
        set { oDyn.set_Prop("ContactName", value); }
        }

        [XmlIgnore()]
        public bool ContactNameSpecified {
        get { return oDyn.get_bProp("ContactNameSpecified", false) || oDyn.bPropExists("ContactName"); }
        set { oDyn.set_Prop("ContactNameSpecified", value); }
        }
        
        
        
        public string FormOfAddress {
        get { return oDyn.get_sProp("FormOfAddress", ""); }
        set { oDyn.set_Prop("FormOfAddress", value); }
        }

        [XmlIgnore()]
        public bool FormOfAddressSpecified {
        get { return oDyn.get_bProp("FormOfAddressSpecified", false) || oDyn.bPropExists("FormOfAddress"); }
        set { oDyn.set_Prop("FormOfAddressSpecified", value); }
        }
        
        
        
        public string PhoneNr {
        get { return oDyn.get_sProp("PhoneNr", ""); }
        set { oDyn.set_Prop("PhoneNr", value); }
        }

        [XmlIgnore()]
        public bool PhoneNrSpecified {
        get { return oDyn.get_bProp("PhoneNrSpecified", false) || oDyn.bPropExists("PhoneNr"); }
        set { oDyn.set_Prop("PhoneNrSpecified", value); }
        }
        
        
        
        public string MobilePhone {
        get { return oDyn.get_sProp("MobilePhone", ""); }
        set { oDyn.set_Prop("MobilePhone", value); }
        }

        [XmlIgnore()]
        public bool MobilePhoneSpecified {
        get { return oDyn.get_bProp("MobilePhoneSpecified", false) || oDyn.bPropExists("MobilePhone"); }
        set { oDyn.set_Prop("MobilePhoneSpecified", value); }
        }
        
        
        
        public string EMail {
        get { return oDyn.get_sProp("EMail", ""); }
        set { oDyn.set_Prop("EMail", value); }
        }

        [XmlIgnore()]
        public bool EMailSpecified {
        get { return oDyn.get_bProp("EMailSpecified", false) || oDyn.bPropExists("EMail"); }
        set { oDyn.set_Prop("EMailSpecified", value); }
        }
        
        
        
        public string ContactTitle {
        get { return oDyn.get_sProp("ContactTitle", ""); }
        set { oDyn.set_Prop("ContactTitle", value); }
        }

        [XmlIgnore()]
        public bool ContactTitleSpecified {
        get { return oDyn.get_bProp("ContactTitleSpecified", false) || oDyn.bPropExists("ContactTitle"); }
        set { oDyn.set_Prop("ContactTitleSpecified", value); }
        }
        
        
        
        /// <summary>
        /// InActive reads false when absent. Because InActiveSpecified exists, an explicit false is
        /// written only after InActive has been assigned, so "not sent" and "sent as false" can be
        /// told apart.
        /// </summary>
        public bool InActive {
        get { return oDyn.get_bProp("InActive", false); }
        set { oDyn.set_Prop("InActive", value); }
        }

        [XmlIgnore()]
        public bool InActiveSpecified {
        get { return oDyn.get_bProp("InActiveSpecified", false) || oDyn.bPropExists("InActive"); }
        set { oDyn.set_Prop("InActiveSpecified", value); }
        }
        
        
        
        /// <summary>
        /// NoNewsletters follows the same bool pattern as InActive. A missing entry reads false and
        /// is omitted from the XML until assigned.
        /// </summary>
        public bool NoNewsletters {
        get { return oDyn.get_bProp("NoNewsletters", false); }
        set { oDyn.set_Prop("NoNewsletters", value); }
        }

        [XmlIgnore()]
        public bool NoNewslettersSpecified {
        get { return oDyn.get_bProp("NoNewslettersSpecified", false) || oDyn.bPropExists("NoNewsletters"); }
        set { oDyn.set_Prop("NoNewslettersSpecified", value); }
        }
        
        
        
        /// <summary>
        /// The setter stores the enum value as given, while the getter reads through get_lProp and
        /// casts the resulting int back. A missing entry yields the enum value 0, whether or not
        /// the enum names a member with that value.
        /// </summary>
        public PublicEnums.wfEnumNewsletterRegistrationState NewsletterRegistrationState {
        get { return (PublicEnums.wfEnumNewsletterRegistrationState)oDyn.get_lProp("NewsletterRegistrationState", 0); }
        set { oDyn.set_Prop("NewsletterRegistrationState", value); }
        }

        [XmlIgnore()]
        public bool NewsletterRegistrationStateSpecified {
        get { return oDyn.get_bProp("NewsletterRegistrationStateSpecified", false) || oDyn.bPropExists("NewsletterRegistrationState"); }
        set { oDyn.set_Prop("NewsletterRegistrationStateSpecified", value); }
        }
        
        
        
        /// <summary>
        /// Defaults to new DateTime(0), which is 0001-01-01 00:00:00. That is the same instant as
        /// the parsed "0001-01-01" default used by Charge.
        /// </summary>
        public DateTime NewsletterRegistrationDate {
        get { return oDyn.get_dtProp("NewsletterRegistrationDate", new DateTime(0)); }
        set { oDyn.set_Prop("NewsletterRegistrationDate", value); }
        }

        [XmlIgnore()]
        public bool NewsletterRegistrationDateSpecified {
        get { return oDyn.get_bProp("NewsletterRegistrationDateSpecified", false) || oDyn.bPropExists("NewsletterRegistrationDate"); }
        set { oDyn.set_Prop("NewsletterRegistrationDateSpecified", value); }
        }
        
        
        
        /// <summary>
        /// Read back as an int through get_lProp and cast, like NewsletterRegistrationState. An
        /// unassigned entry gives enum value 0.
        /// </summary>
        public PublicEnums.wfEnumNewsletterReferenceType NewsletterReferenceType {
        get { return (PublicEnums.wfEnumNewsletterReferenceType)oDyn.get_lProp("NewsletterReferenceType", 0); }
        set { oDyn.set_Prop("NewsletterReferenceType", value); }
        }

        [XmlIgnore()]
        public bool NewsletterReferenceTypeSpecified {
        get { return oDyn.get_bProp("NewsletterReferenceTypeSpecified", false) || oDyn.bPropExists("NewsletterReferenceType"); }
        set { oDyn.set_Prop("NewsletterReferenceTypeSpecified", value); }
        }
        
        
        
        /// <summary>
        /// NewsletterReferenceID defaults to 0 and is paired with NewsletterReferenceType. Each has
        /// its own Specified switch, so either can be sent without the other.
        /// </summary>
        public int NewsletterReferenceID {
        get { return oDyn.get_lProp("NewsletterReferenceID", 0); }
        set { oDyn.set_Prop("NewsletterReferenceID", value); }
        }

        [XmlIgnore()]
        public bool NewsletterReferenceIDSpecified {
        get { return oDyn.get_bProp("NewsletterReferenceIDSpecified", false) || oDyn.bPropExists("NewsletterReferenceID"); }
        set { oDyn.set_Prop("NewsletterReferenceIDSpecified", value); }
        }
        
        
        
        public string NewsletterRegistrationComment {
        get { return oDyn.get_sProp("NewsletterRegistrationComment", ""); }
        set { oDyn.set_Prop("NewsletterRegistrationComment", value); }
        }

        [XmlIgnore()]
        public bool NewsletterRegistrationCommentSpecified {
        get { return oDyn.get_bProp("NewsletterRegistrationCommentSpecified", false) || oDyn.bPropExists("NewsletterRegistrationComment"); }
        set { oDyn.set_Prop("NewsletterRegistrationCommentSpecified", value); }
        }
        
        
        
        /// <summary>
        /// On each read, if get_oProp returns null, an empty list is stored first. The getter then
        /// returns whatever get_oProp holds, cast to List&lt;Attribute&gt;, so callers never
        /// receive null from this getter.
        /// </summary>
        public List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute> Attributes {
        get {
            if (oDyn.get_oProp("Attributes", null) == null) {
            oDyn.set_Prop("Attributes", new List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>());
            }
            return (List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>)oDyn.get_oProp("Attributes",null);
        }
        // Assigning null clears the stored list, and the next read stores and returns a new empty
        // list. There is no Specified switch, so XmlSerializer always processes this member.
        set {
            oDyn.set_Prop("Attributes", value);
        }
        }
        
}

/// <summary>
/// ContactCondition holds contact IDs, names, mail, phone and a date with its list of date fields,
/// plus a state filter. IDs, the date and the filter have Specified switches; the strings do not.
/// </summary>
public class ContactCondition : TypedObject {
        public int ContactID {
        get { return oDyn.get_lProp("ContactID", 0); }
        set { oDyn.set_Prop("ContactID", value); }
        }

        [XmlIgnore()]
        public bool ContactIDSpecified {
        get { return oDyn.get_bProp("ContactIDSpecified", false) || oDyn.bPropExists("ContactID"); }
        set { oDyn.set_Prop("ContactIDSpecified", value); }
        }
        
        
        
        public int AddressID {
        get { return oDyn.get_lProp("AddressID", 0); }
        set { oDyn.set_Prop("AddressID", value); }
        }

        [XmlIgnore()]
        public bool AddressIDSpecified {
        get { return oDyn.get_bProp("AddressIDSpecified", false) || oDyn.bPropExists("AddressID"); }
        set { oDyn.set_Prop("AddressIDSpecified", value); }
        }
        
        
        
        /// <summary>
        /// AddressNumber, FirstName, LastName, EMail and PhoneNr lack Specified partners, so each
        /// is written; an unassigned one goes out as an empty string.
        /// </summary>
        public string AddressNumber {
        get { return oDyn.get_sProp("AddressNumber", ""); }
        set { oDyn.set_Prop("AddressNumber", value); }
        }
        
        public string FirstName {
        get { return oDyn.get_sProp("FirstName", ""); }
        set { oDyn.set_Prop("FirstName", value); }
        }
        
        public string LastName {
        get { return oDyn.get_sProp("LastName", ""); }
        set { oDyn.set_Prop("LastName", value); }
        }
        
        public string EMail {
        get { return oDyn.get_sProp("EMail", ""); }
        set { oDyn.set_Prop("EMail", value); }
        }
        
        public string PhoneNr {
        get { return oDyn.get_sProp("PhoneNr", ""); }
        set { oDyn.set_Prop("PhoneNr", value); }
        }
        
        /// <summary>
        /// DateFrom defaults to new DateTime(0). DateFromSpecified decides whether the date is
        /// written.
        /// </summary>
        public DateTime DateFrom {
        get { return oDyn.get_dtProp("DateFrom", new DateTime(0)); }
        set { oDyn.set_Prop("DateFrom", value); }
        }

        [XmlIgnore()]
        public bool DateFromSpecified {
        get { return oDyn.get_bProp("DateFromSpecified", false) || oDyn.bPropExists("DateFrom"); }
        set { oDyn.set_Prop("DateFromSpecified", value); }
        }
        
        
        
        /// <summary>
        /// Uses the same lazy creation as Contact.Attributes. The first read stores an empty
        /// List&lt;wfEnumContactConditionDateFromFields&gt;, and assigning null makes the next read
        /// create a fresh one.
        /// </summary>
        public List<wfEnumContactConditionDateFromFields> DateFromFields {
        get {
            if (oDyn.get_oProp("DateFromFields", null) == null) {
            oDyn.set_Prop("DateFromFields", new List<wfEnumContactConditionDateFromFields>());
            }
            return (List<wfEnumContactConditionDateFromFields>)oDyn.get_oProp("DateFromFields",null);
        }
        set {
            oDyn.set_Prop("DateFromFields", value);
        }
        }
        
        
        
        /// <summary>
        /// Unlike the other enum members, this getter reads the raw stored object with get_oProp
        /// and converts it through glCInt from DataTypeFunctions before casting. The setter stores
        /// the enum value as given.
        /// </summary>
        public wfEnumContactStateFilter ContactStateFilter {
        get { return (wfEnumContactStateFilter)glCInt(oDyn.get_oProp("ContactStateFilter",null)); }
        set { oDyn.set_Prop("ContactStateFilter", value); }
        }

        [XmlIgnore()]
        public bool ContactStateFilterSpecified {
        get { return oDyn.get_bProp("ContactStateFilterSpecified", false) || oDyn.bPropExists("ContactStateFilter"); }
        set { oDyn.set_Prop("ContactStateFilterSpecified", value); }
        }
        
}

/// <summary>
/// Two string entries only, both always written; a missing entry reads as "".
/// </summary>
public class ContactTitle : TypedObject {
        public string ContactTitleName {
        get { return oDyn.get_sProp("ContactTitleName", ""); }
        set { oDyn.set_Prop("ContactTitleName", value); }
        }
        
        public string ContactTitleDesc {
        get { return oDyn.get_sProp("ContactTitleDesc", ""); }
        set { oDyn.set_Prop("ContactTitleDesc", value); }
        }
        
}

/// <summary>
/// EntryID and AddonID have no Specified partners, so both are always written, as 0 when
/// unassigned. Amount and PriceNew are optional.
/// </summary>
public class HiringTimeAddOn : TypedObject {
        public int EntryID {
        get { return oDyn.get_lProp("EntryID", 0); }
        set { oDyn.set_Prop("EntryID", value); }
        }
        
        public int AddonID {
        get { return oDyn.get_lProp("AddonID", 0); }
        set { oDyn.set_Prop("AddonID", value); }
        }
        
        /// <summary>
        /// Amount defaults to decimal.Zero and is written only once assigned or flagged by
        /// AmountSpecified.
        /// </summary>
        public decimal Amount {
        get { return oDyn.get_cProp("Amount", decimal.Zero); }
        set { oDyn.set_Prop("Amount", value); }
        }

        [XmlIgnore()]
        public bool AmountSpecified {
        get { return oDyn.get_bProp("AmountSpecified", false) || oDyn.bPropExists("Amount"); }
        set { oDyn.set_Prop("AmountSpecified", value); }
        }
        
        
        
        /// <summary>
        /// The property is named AddonDesc, but it reads and writes the oDyn key "EntryDesc". Code
        /// that accesses oDyn by key must use "EntryDesc" to reach this value.
        /// </summary>
        public string AddonDesc {
        get { return oDyn.get_sProp("EntryDesc", ""); }
        set { oDyn.set_Prop("EntryDesc", value); }
        }
        
        /// <summary>
        /// PriceNew reads decimal.Zero when absent. Assigning 0 still marks it as specified because
        /// the switch tests whether the entry exists.
        /// </summary>
        public decimal PriceNew {
        get { return oDyn.get_cProp("PriceNew", decimal.Zero); }
        set { oDyn.set_Prop("PriceNew", value); }
        }

        [XmlIgnore()]
        public bool PriceNewSpecified {
        get { return oDyn.get_bProp("PriceNewSpecified", false) || oDyn.bPropExists("PriceNew"); }
        set { oDyn.set_Prop("PriceNewSpecified", value); }
        }
        
}

/// <summary>
/// Carries a single optional WarehouseID; when neither it nor its flag is set, the object
/// serializes with no members.
/// </summary>
public class InventoryCondition : TypedObject {
        public int WarehouseID {
        get { return oDyn.get_lProp("WarehouseID", 0); }
        set { oDyn.set_Prop("WarehouseID", value); }
        }

        [XmlIgnore()]
        public bool WarehouseIDSpecified {
        get { return oDyn.get_bProp("WarehouseIDSpecified", false) || oDyn.bPropExists("WarehouseID"); }
        set { oDyn.set_Prop("WarehouseIDSpecified", value); }
        }
        
}

/// <summary>
/// All three members lack Specified switches. InActive is therefore always written, as false when
/// never assigned.
/// </summary>
public class MarketingAttribute : TypedObject {
        public string AttributeName {
        get { return oDyn.get_sProp("AttributeName", ""); }
        set { oDyn.set_Prop("AttributeName", value); }
        }
        
        public string AttributeDesc {
        get { return oDyn.get_sProp("AttributeDesc", ""); }
        set { oDyn.set_Prop("AttributeDesc", value); }
        }
        
        public bool InActive {
        get { return oDyn.get_bProp("InActive", false); }
        set { oDyn.set_Prop("InActive", value); }
        }
        
}

/// <summary>
/// MarketingGroup is always written, while AddressID is written only when assigned or flagged
/// through AddressIDSpecified.
/// </summary>
public class MarketingGroupMemberCondition : TypedObject {
        public string MarketingGroup {
        get { return oDyn.get_sProp("MarketingGroup", ""); }
        set { oDyn.set_Prop("MarketingGroup", value); }
        }
        
        public int AddressID {
        get { return oDyn.get_lProp("AddressID", 0); }
        set { oDyn.set_Prop("AddressID", value); }
        }

        [XmlIgnore()]
        public bool AddressIDSpecified {
        get { return oDyn.get_bProp("AddressIDSpecified", false) || oDyn.bPropExists("AddressID"); }
        set { oDyn.set_Prop("AddressIDSpecified", value); }
        }
        
}

/// <summary>
/// Uses the same two keys as MarketingGroupMemberCondition, but without a Specified switch, so
/// AddressID is always written, as 0 when unassigned.
/// </summary>
public class MarketingGroupMember : TypedObject {
        public string MarketingGroup {
        get { return oDyn.get_sProp("MarketingGroup", ""); }
        set { oDyn.set_Prop("MarketingGroup", value); }
        }
        
        public int AddressID {
        get { return oDyn.get_lProp("AddressID", 0); }
        set { oDyn.set_Prop("AddressID", value); }
        }
        
}

/// <summary>
/// Three string entries with "" defaults and no Specified switches, so all three elements are
/// always written.
/// </summary>
public class MarketingGroup : TypedObject {
        public string MarketingGroupName {
        get { return oDyn.get_sProp("MarketingGroupName", ""); }
        set { oDyn.set_Prop("MarketingGroupName", value); }
        }
        
        public string MarketingGroupDesc {
        get { return oDyn.get_sProp("MarketingGroupDesc", ""); }
        set { oDyn.set_Prop("MarketingGroupDesc", value); }
        }
        
        public string MarketingGroupTree {
        get { return oDyn.get_sProp("MarketingGroupTree", ""); }
        set { oDyn.set_Prop("MarketingGroupTree", value); }
        }
        
}

}
