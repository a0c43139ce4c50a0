/*
 * Describes search criteria for sales contacts, stored in the inherited oDyn bag under keys equal
 * to the property names. Numeric and date criteria carry a Specified flag that reads true when the
 * flag is set or when the value's key exists. Assigning a criterion is therefore enough to include
 * it in XML output. AddressNumber and ContactDesc are strings with no flag. DateFromFields is a
 * list of enum values created empty on first read.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesContactCondition : TypedObject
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
            // The flag cannot be forced false after ContactID has been assigned, because the
            // stored key alone makes this true.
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
            get { return oDyn.get_bProp("AddressIDSpecified") || oDyn.bPropExists("AddressID"); }
            set { oDyn.set_Prop("AddressIDSpecified", value); }
        }


        /// <summary>
        /// Has no Specified companion: the XmlSerializer omits this element only when the string is
        /// null.
        /// </summary>
        public string AddressNumber
        {
            get { return oDyn.get_sProp("AddressNumber"); }
            set { oDyn.set_Prop("AddressNumber", value); }
        }


        public int ContactPartner
        {
            get { return oDyn.get_lProp("ContactPartner"); }
            set { oDyn.set_Prop("ContactPartner", value); }
        }
        [XmlIgnore()]
        public bool ContactPartnerSpecified
        {
            get { return oDyn.get_bProp("ContactPartnerSpecified") || oDyn.bPropExists("ContactPartner"); }
            set { oDyn.set_Prop("ContactPartnerSpecified", value); }
        }


        /// <summary>
        /// Also has no flag, so it is written whenever the string is not null.
        /// </summary>
        public string ContactDesc
        {
            get { return oDyn.get_sProp("ContactDesc"); }
            set { oDyn.set_Prop("ContactDesc", value); }
        }


        public int ContactType
        {
            get { return oDyn.get_lProp("ContactType"); }
            set { oDyn.set_Prop("ContactType", value); }
        }
        [XmlIgnore()]
        public bool ContactTypeSpecified
        {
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


        public DateTime DateFrom
        {
            get { return oDyn.get_dtProp("DateFrom"); }
            set { oDyn.set_Prop("DateFrom", value); }
        }
        [XmlIgnore()]
        public bool DateFromSpecified
        {
            // Assigning any DateFrom, even the earliest DateTime, makes this true, so the date
            // criterion is sent whenever it has been set.
            get { return oDyn.get_bProp("DateFromSpecified") || oDyn.bPropExists("DateFrom"); }
            set { oDyn.set_Prop("DateFromSpecified", value); }
        }


        public List<wfEnumSalesContactConditionDateFromFields> DateFromFields
        {
            get
            {
                // Creates and stores an empty list on first read so callers can add enum values
                // directly. Later reads share that stored list, and setting null makes the next
                // read start a new empty list.
                if (oDyn.get_oProp("DateFromFields") == null)
                {
                    oDyn.set_Prop("DateFromFields", new List<wfEnumSalesContactConditionDateFromFields>());
                }
                return (List<wfEnumSalesContactConditionDateFromFields>)oDyn.get_oProp("DateFromFields");
            }
            set { oDyn.set_Prop("DateFromFields", value); }
        }

       






        #endregion





    }
}
