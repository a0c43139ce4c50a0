/*
 * Filter for purchase order lookups, with each criterion stored in oDyn under its property name.
 * Every value-typed criterion has an XmlIgnore'd XxxSpecified flag that reports only its own
 * stored value. A criterion therefore counts only while its flag is true, and the string
 * OrderNumber has no flag. OrderDateFrom and OrderDateTo bound a date range whose two ends are
 * switched on separately.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class PurchaseOrderCondition : TypedObject
    {
        /// <summary>
        /// OrderID and OrderIDSpecified must be set together; setting OrderID = 5 while the flag is
        /// false keeps the ID out of the XML.
        /// </summary>
        public Int32 OrderID
        {
            get { return oDyn.get_lProp("OrderID"); }
            set { oDyn.set_Prop("OrderID", value); }
        }

        [XmlIgnore]
        public bool OrderIDSpecified
        {
            get { return oDyn.get_bProp("OrderIDSpecified"); }
            set { oDyn.set_Prop("OrderIDSpecified", value); }
        }

        public String OrderNumber
        {
            get { return oDyn.get_sProp("OrderNumber"); }
            set { oDyn.set_Prop("OrderNumber", value); }
        }

        public Int32 SupplierID
        {
            get { return oDyn.get_lProp("SupplierID"); }
            set { oDyn.set_Prop("SupplierID", value); }
        }

        [XmlIgnore]
        public bool SupplierIDSpecified
        {
            get { return oDyn.get_bProp("SupplierIDSpecified"); }
            set { oDyn.set_Prop("SupplierIDSpecified", value); }
        }

        /// <summary>
        /// An unset date read uses the 0001-01-01 argument, equal to DateTime.MinValue. Raising
        /// only OrderDateFromSpecified therefore specifies that earliest date as the lower bound.
        /// </summary>
        public DateTime OrderDateFrom
        {
            get { return oDyn.get_dtProp("OrderDateFrom", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("OrderDateFrom", value); }
        }

        [XmlIgnore]
        public bool OrderDateFromSpecified
        {
            get { return oDyn.get_bProp("OrderDateFromSpecified"); }
            set { oDyn.set_Prop("OrderDateFromSpecified", value); }
        }

        public DateTime OrderDateTo
        {
            get { return oDyn.get_dtProp("OrderDateTo", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("OrderDateTo", value); }
        }

        [XmlIgnore]
        public bool OrderDateToSpecified
        {
            get { return oDyn.get_bProp("OrderDateToSpecified"); }
            set { oDyn.set_Prop("OrderDateToSpecified", value); }
        }

        /// <summary>
        /// OrderTypeID and ManualOrderStateID follow the same rule: a value counts only when its
        /// own flag is raised.
        /// </summary>
        public Int32 OrderTypeID
        {
            get { return oDyn.get_lProp("OrderTypeID"); }
            set { oDyn.set_Prop("OrderTypeID", value); }
        }

        [XmlIgnore]
        public bool OrderTypeIDSpecified
        {
            get { return oDyn.get_bProp("OrderTypeIDSpecified"); }
            set { oDyn.set_Prop("OrderTypeIDSpecified", value); }
        }

        public Int32 ManualOrderStateID
        {
            get { return oDyn.get_lProp("ManualOrderStateID"); }
            set { oDyn.set_Prop("ManualOrderStateID", value); }
        }

        [XmlIgnore]
        public bool ManualOrderStateIDSpecified
        {
            get { return oDyn.get_bProp("ManualOrderStateIDSpecified"); }
            set { oDyn.set_Prop("ManualOrderStateIDSpecified", value); }
        }
    }
}
