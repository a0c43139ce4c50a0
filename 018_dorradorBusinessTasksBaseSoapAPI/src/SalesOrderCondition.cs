/*
 * Describes the filter for a sales order query: an order ID and number, a customer, a date range,
 * an order type, a manual order state, a project and an open-orders value. Every property is a
 * keyed entry in the inherited oDyn store. Most filter values have a companion Specified flag
 * marked XmlIgnore. XmlSerializer treats a property named after a member plus Specified as the
 * switch for writing that member, so a value is left out of the XML until its flag is set to true.
 * OrderNumber has no such flag.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesOrderCondition : TypedObject
    {
        public Int32 OrderID
        {
            get { return oDyn.get_lProp("OrderID", 0); }
            set { oDyn.set_Prop("OrderID", value); }
        }

        /// <summary>
        /// Reads false until set, so OrderID is left out of the serialized output even when it
        /// holds a non-zero ID. When XmlSerializer reads an OrderID element, it sets this flag to
        /// true.
        /// </summary>
        [XmlIgnore]
        public Boolean OrderIDSpecified
        {
            get { return oDyn.get_bProp("OrderIDSpecified", false); }
            set { oDyn.set_Prop("OrderIDSpecified", value); }
        }


        public String OrderNumber
        {
            get { return oDyn.get_sProp("OrderNumber", ""); }
            set { oDyn.set_Prop("OrderNumber", value); }
        }

        public Int32 CustomerID
        {
            get { return oDyn.get_lProp("CustomerID", 0); }
            set { oDyn.set_Prop("CustomerID", value); }
        }

        [XmlIgnore]
        public Boolean CustomerIDSpecified
        {
            get { return oDyn.get_bProp("CustomerIDSpecified", false); }
            set { oDyn.set_Prop("CustomerIDSpecified", value); }
        }

        /// <summary>
        /// Reads midnight of 1 January in year 1 when unset. OrderDateFromSpecified must also be
        /// set, or the date is not written.
        /// </summary>
        public DateTime OrderDateFrom
        {
            get { return oDyn.get_dtProp("OrderDateFrom", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("OrderDateFrom", value); }
        }

        [XmlIgnore]
        public Boolean OrderDateFromSpecified
        {
            get { return oDyn.get_bProp("OrderDateFromSpecified", false); }
            set { oDyn.set_Prop("OrderDateFromSpecified", value); }
        }

        /// <summary>
        /// The upper end of the range, with the same year-1 default and its own Specified flag. The
        /// code does not check it against OrderDateFrom.
        /// </summary>
        public DateTime OrderDateTo
        {
            get { return oDyn.get_dtProp("OrderDateTo", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("OrderDateTo", value); }
        }

        [XmlIgnore]
        public Boolean OrderDateToSpecified
        {
            get { return oDyn.get_bProp("OrderDateToSpecified", false); }
            set { oDyn.set_Prop("OrderDateToSpecified", value); }
        }


        public Int32 OrderTypeID
        {
            get { return oDyn.get_lProp("OrderTypeID", 0); }
            set { oDyn.set_Prop("OrderTypeID", value); }
        }

        [XmlIgnore]
        public Boolean OrderTypeIDSpecified
        {
            get { return oDyn.get_bProp("OrderTypeIDSpecified", false); }
            set { oDyn.set_Prop("OrderTypeIDSpecified", value); }
        }


        public Int32 ManualOrderStateID
        {
            get { return oDyn.get_lProp("ManualOrderStateID", 0); }
            set { oDyn.set_Prop("ManualOrderStateID", value); }
        }

        [XmlIgnore]
        public Boolean ManualOrderStateIDSpecified
        {
            get { return oDyn.get_bProp("ManualOrderStateIDSpecified", false); }
            set { oDyn.set_Prop("ManualOrderStateIDSpecified", value); }
        }


        public Int32 ProjectID
        {
            get { return oDyn.get_lProp("ProjectID", 0); }
            set { oDyn.set_Prop("ProjectID", value); }
        }

        [XmlIgnore]
        public Boolean ProjectIDSpecified
        {
            get { return oDyn.get_bProp("ProjectIDSpecified ", false); }
            set { oDyn.set_Prop("ProjectIDSpecified ", value); }
        }

        /// <summary>
        /// A string filter, but gated by OpenOrdersSpecified like the numeric filters.
        /// </summary>
        public String OpenOrders
        {
            get { return oDyn.get_sProp("OpenOrders", ""); }
            set { oDyn.set_Prop("OpenOrders", value); }
        }

        [XmlIgnore]
        public Boolean OpenOrdersSpecified
        {
            get { return oDyn.get_bProp("OpenOrdersSpecified", false); }
            set { oDyn.set_Prop("OpenOrdersSpecified", value); }
        }
    }
}
