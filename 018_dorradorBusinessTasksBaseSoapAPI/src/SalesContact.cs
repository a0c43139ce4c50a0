/*
 * Holds one sales contact record and keeps every value in the inherited oDyn property bag, keyed
 * by the property's name. Each scalar property is paired with an XmlIgnore'd Specified flag, which
 * follows the XmlSerializer convention for optional elements. Here the flag reads true when it was
 * set explicitly or when the value's own key exists in the bag. So assigning a value through its
 * setter is enough to have it serialized. Attributes is created on first read and kept in the bag,
 * so callers can add to it directly.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    [Serializable()]
    public class SalesContact : TypedObject
    {

        #region --- Properties ---

        public int ContactID
        {
            get { return oDyn.get_lProp("ContactID"); }
            set { oDyn.set_Prop("ContactID", value); }
        }
        [XmlIgnore()]
        public bool ContactIDSpecified
        {
            // Because of the OR, setting ContactIDSpecified to false cannot make this return false
            // once ContactID has been stored, whether by a caller or by deserialization.
            get { return oDyn.get_bProp("ContactIDSpecified") || oDyn.bPropExists("ContactID"); }
            set { oDyn.set_Prop("ContactIDSpecified", value); }
        }

       
        public int AddressID
        {
            get { return oDyn.get_lProp("AddressID"); }
            set { oDyn.set_Prop("AddressID", value); }
        }
        [XmlIgnore()]
        public bool AddressIDSpecified
        {
            // Follows the same rule as ContactIDSpecified: it is true as soon as AddressID is
            // stored, whatever the flag holds.
            get { return oDyn.get_bProp("AddressIDSpecified") || oDyn.bPropExists("AddressID"); }
            set { oDyn.set_Prop("AddressIDSpecified", value); }
        }

      
        public int ContactPartner
        {
            get { return oDyn.get_lProp("ContactPartner"); }
            set { oDyn.set_Prop("ContactPartner", value); }
        }
        [XmlIgnore()]
        public bool ContactPartnerSpecified
        {
            // Follows the same rule: it is true as soon as ContactPartner is stored.
            get { return oDyn.get_bProp("ContactPartnerSpecified") || oDyn.bPropExists("ContactPartner"); }
            set { oDyn.set_Prop("ContactPartnerSpecified", value); }
        }


        public DateTime ContactDate
        {
            get { return oDyn.get_dtProp("ContactDate"); }
            set { oDyn.set_Prop("ContactDate", value); }
        }
        [XmlIgnore()]
        public bool ContactDateSpecified
        {
            // Dates follow the rule too: storing any ContactDate, even the earliest DateTime,
            // makes this true.
            get { return oDyn.get_bProp("ContactDateSpecified") || oDyn.bPropExists("ContactDate"); }
            set { oDyn.set_Prop("ContactDateSpecified", value); }
        }

      
        public string ContactDesc
        {
            get { return oDyn.get_sProp("ContactDesc"); }
            set { oDyn.set_Prop("ContactDesc", value); }
        }
        [XmlIgnore()]
        public bool ContactDescSpecified
        {
            // An assigned description counts as specified, just as numeric values do.
            get { return oDyn.get_bProp("ContactDescSpecified") || oDyn.bPropExists("ContactDesc"); }
            set { oDyn.set_Prop("ContactDescSpecified", value); }
        }

      
        public string ContactDescText
        {
            get { return oDyn.get_sProp("ContactDescText"); }
            set { oDyn.set_Prop("ContactDescText", value); }
        }
        [XmlIgnore()]
        public bool ContactDescTextSpecified
        {
            get { return oDyn.get_bProp("ContactDescTextSpecified") || oDyn.bPropExists("ContactDescText"); }
            set { oDyn.set_Prop("ContactDescTextSpecified", value); }
        }

        public int ContactType
        {
            get { return oDyn.get_lProp("ContactType"); }
            set { oDyn.set_Prop("ContactType", value); }
        }
        [XmlIgnore()]
        public bool ContactTypeSpecified
        {
            // ContactType, ContactTopic and ContactResult all follow this stored-or-flagged rule.
            get { return oDyn.get_bProp("ContactTypeSpecified") || oDyn.bPropExists("ContactType"); }
            set { oDyn.set_Prop("ContactTypeSpecified", value); }
        }
     
        public int ContactTopic
        {
            get { return oDyn.get_lProp("ContactTopic"); }
            set { oDyn.set_Prop("ContactTopic", value); }
        }
        [XmlIgnore()]
        public bool ContactTopicSpecified
        {
            get { return oDyn.get_bProp("ContactTopicSpecified") || oDyn.bPropExists("ContactTopic"); }
            set { oDyn.set_Prop("ContactTopicSpecified", value); }
        }
     
        public int ContactResult
        {
            get { return oDyn.get_lProp("ContactResult"); }
            set { oDyn.set_Prop("ContactResult", value); }
        }
        [XmlIgnore()]
        public bool ContactResultSpecified
        {
            get { return oDyn.get_bProp("ContactResultSpecified") || oDyn.bPropExists("ContactResult"); }
            set { oDyn.set_Prop("ContactResultSpecified", value); }
        }


       
        public List<Attribute> Attributes
        {
            get
            {
                // The getter stores a new empty list when none exists and then reads it back from
                // the bag. Repeated reads therefore return the same instance, and items added to
                // it persist. After Attributes is set to null, the next read creates a fresh empty
                // list.
                if (oDyn.get_oProp("Attributes") == null)
                {
                    oDyn.set_Prop("Attributes", new List<Attribute>());
                }
                return (List<Attribute>)oDyn.get_oProp("Attributes");
            }
            set { oDyn.set_Prop("Attributes", value); }
        }
       






        #endregion




    }

}
