/*
 * Describes a filter for hiring-time records as typed properties whose values all live in the
 * inherited oDyn property bag, under string keys equal to the property names. Each value has a
 * bool companion ending in Specified. By the XmlSerializer convention for optional elements, that
 * flag decides whether the value is written, so a zero date or zero ID can be told apart from one
 * that was left out. Every read passes an explicit fallback: the earliest DateTime, zero, or
 * false. A value and its flag sit under separate keys, so callers must set both.
 */
using System;
using System.Xml.Serialization;



namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class HiringTimeCondition : TypedObject
    {

        // WorkingDateFrom
        public DateTime WorkingDateFrom
        {
            get
            {
                // Convert.ToDateTime("0001-01-01") gives the earliest DateTime, which is passed as
                // the fallback for this read.
                return oDyn.get_dtProp("WorkingDateFrom", Convert.ToDateTime("0001-01-01"));

            }
            set
            {
                // Storing the date leaves WorkingDateFromSpecified untouched, and while that flag
                // is false the XmlSerializer omits WorkingDateFrom.
                oDyn.set_Prop("WorkingDateFrom", value);
            }
        }

        /// <summary>
        /// XmlIgnore keeps the flag out of the XML itself. The XmlSerializer still finds the flag
        /// by its name, and on deserialization it sets the flag to true when the matching element
        /// is present.
        /// </summary>
        [XmlIgnore()]
        public bool WorkingDateFromSpecified
        {
            get
            {
                return oDyn.get_bProp("WorkingDateFromSpecified", false);
            }
            set
            {
                oDyn.set_Prop("WorkingDateFromSpecified", value);
            }
        }


        // WorkingDateTo
        public DateTime WorkingDateTo
        {
            get
            {
                // Uses the same earliest-DateTime fallback as WorkingDateFrom and is written only
                // when WorkingDateToSpecified is true.
                return oDyn.get_dtProp("WorkingDateTo", Convert.ToDateTime("0001-01-01"));

            }
            set
            {
                oDyn.set_Prop("WorkingDateTo", value);
            }
        }

        [XmlIgnore()]
        public bool WorkingDateToSpecified
        {
            get
            {
                return oDyn.get_bProp("WorkingDateToSpecified", false);
            }
            set
            {
                oDyn.set_Prop("WorkingDateToSpecified", value);
            }
        }


        // ResourceID

        public int ResourceID
        {
            get
            {
                // An unset read also gives 0, so only ResourceIDSpecified tells whether an ID is
                // meant to be sent.
                return oDyn.get_lProp("ResourceID", 0);

            }
            set
            {
                oDyn.set_Prop("ResourceID", value);
            }
        }

        [XmlIgnore()]
        public bool ResourceIDSpecified
        {
            get
            {
                return oDyn.get_bProp("ResourceIDSpecified", false);
            }
            set
            {
                oDyn.set_Prop("ResourceIDSpecified", value);
            }
        }


        // EntityID

        public int EntityID
        {
            get
            {
                // Follows the ResourceID pattern: it falls back to 0 and is written only when
                // EntityIDSpecified is true.
                return oDyn.get_lProp("EntityID", 0);

            }
            set
            {
                oDyn.set_Prop("EntityID", value);
            }
        }

        [XmlIgnore()]
        public bool EntityIDSpecified
        {
            get
            {
                return oDyn.get_bProp("EntityIDSpecified", false);
            }
            set
            {
                oDyn.set_Prop("EntityIDSpecified", value);
            }
        }


        // RecordID
        public int RecordID
        {
            get
            {
                // Follows the ResourceID pattern: it falls back to 0 and is written only when
                // RecordIDSpecified is true.
                return oDyn.get_lProp("RecordID", 0);

            }
            set
            {
                oDyn.set_Prop("RecordID", value);
            }
        }

        [XmlIgnore()]
        public bool RecordIDSpecified
        {
            get
            {
                return oDyn.get_bProp("RecordIDSpecified", false);
            }
            set
            {
                oDyn.set_Prop("RecordIDSpecified", value);
            }
        }


        // TimeTypeID
        public int TimeTypeID
        {
            get
            {
                // Follows the ResourceID pattern: it falls back to 0 and is written only when
                // TimeTypeIDSpecified is true.
                return oDyn.get_lProp("TimeTypeID", 0);

            }
            set
            {
                oDyn.set_Prop("TimeTypeID", value);
            }
        }

        [XmlIgnore()]
        public bool TimeTypeIDSpecified
        {
            get
            {
                return oDyn.get_bProp("TimeTypeIDSpecified", false);
            }
            set
            {
                oDyn.set_Prop("TimeTypeIDSpecified", value);
            }
        }


        // ActivityID
        public int ActivityID
        {
            get
            {
                // Follows the ResourceID pattern: it falls back to 0 and is written only when
                // ActivityIDSpecified is true.
                return oDyn.get_lProp("ActivityID", 0);

            }
            set
            {
                oDyn.set_Prop("ActivityID", value);
            }
        }

        [XmlIgnore()]
        public bool ActivityIDSpecified
        {
            get
            {
                return oDyn.get_bProp("ActivityIDSpecified", false);
            }
            set
            {
                oDyn.set_Prop("ActivityIDSpecified", value);
            }
        }







    }







}
