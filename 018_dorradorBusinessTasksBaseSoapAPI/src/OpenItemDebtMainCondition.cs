/*
 * Filter for open debt items, with each criterion held in oDyn under its property name. Every
 * criterion except OpenItemNr and CurrUnit has a paired XxxSpecified flag. By the XmlSerializer
 * naming convention, that flag decides whether the value is written or was read, and XmlIgnore
 * keeps the flag itself out of the XML. Each flag here reports only its own stored value, so
 * setting a criterion does not raise its flag; both must be set.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class OpenItemDebtMainCondition : TypedObject
    {
        public Int32 OpenItemID
        {
            get { return oDyn.get_lProp("OpenItemID"); }
            set { oDyn.set_Prop("OpenItemID", value); }
        }

        [XmlIgnore]
        public bool OpenItemIDSpecified
        {
            get { return oDyn.get_bProp("OpenItemIDSpecified"); }
            set { oDyn.set_Prop("OpenItemIDSpecified", value); }
        }

        public string OpenItemNr
        {
            get { return oDyn.get_sProp("OpenItemNr"); }
            set { oDyn.set_Prop("OpenItemNr", value); }
        }

        public Int32 CustomerID
        {
            get { return oDyn.get_lProp("CustomerID"); }
            set { oDyn.set_Prop("CustomerID", value); }
        }

        [XmlIgnore]
        public bool CustomerIDSpecified
        {
            get { return oDyn.get_bProp("CustomerIDSpecified"); }
            set { oDyn.set_Prop("CustomerIDSpecified", value); }
        }

        public DateTime DueDateFrom
        {
            // The second argument, DateTime.Parse("0001-01-01"), is the same instant as
            // DateTime.MinValue. Whether each end of the DueDateFrom/DueDateTo range counts
            // depends only on its own Specified flag.
            get { return oDyn.get_dtProp("DueDateFrom", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("DueDateFrom", value); }
        }

        [XmlIgnore]
        public bool DueDateFromSpecified
        {
            get { return oDyn.get_bProp("DueDateFromSpecified"); }
            set { oDyn.set_Prop("DueDateFromSpecified", value); }
        }

        public DateTime DueDateTo
        {
            get { return oDyn.get_dtProp("DueDateTo", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("DueDateTo", value); }
        }

        [XmlIgnore]
        public bool DueDateToSpecified
        {
            get { return oDyn.get_bProp("DueDateToSpecified"); }
            set { oDyn.set_Prop("DueDateToSpecified", value); }
        }

        public Int32 PaymentConditionID
        {
            get { return oDyn.get_lProp("PaymentConditionID"); }
            set { oDyn.set_Prop("PaymentConditionID", value); }
        }

        [XmlIgnore]
        public bool PaymentConditionIDSpecified
        {
            get { return oDyn.get_bProp("PaymentConditionIDSpecified"); }
            set { oDyn.set_Prop("PaymentConditionIDSpecified", value); }
        }

        public string CurrUnit
        {
            get { return oDyn.get_sProp("CurrUnit"); }
            set { oDyn.set_Prop("CurrUnit", value); }
        }

        /// <summary>
        /// A bool cannot tell false from unset, so filtering for items that are not completed needs
        /// Completed = false together with CompletedSpecified = true.
        /// </summary>
        public bool Completed
        {
            get { return oDyn.get_bProp("Completed"); }
            set { oDyn.set_Prop("Completed", value); }
        }

        [XmlIgnore]
        public bool CompletedSpecified
        {
            get { return oDyn.get_bProp("CompletedSpecified"); }
            set { oDyn.set_Prop("CompletedSpecified", value); }
        }
    }
}
