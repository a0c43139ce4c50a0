/*
 * Filters by warehouse ID and description, both stored in the inherited oDyn store, with a
 * computed WarehouseIDSpecified flag that controls XML output.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class WarehouseCondition : TypedObject
    {
        public Int32 WarehouseID
        {
            get { return oDyn.get_lProp("WarehouseID", 0); }
            set { oDyn.set_Prop("WarehouseID", value); }
        }

        [XmlIgnore]
        public Boolean WarehouseIDSpecified
        {
            // True when the stored flag is set or when oDyn.bPropExists reports a WarehouseID key.
            // Once that key is found, the result is true whatever the flag says.
            get { return (oDyn.get_bProp("WarehouseIDSpecified", false) || oDyn.bPropExists("WarehouseID")); }
            set { oDyn.set_Prop("WarehouseIDSpecified", value); }
        }


        public String WarehouseDesc
        {
            get { return oDyn.get_sProp("WarehouseDesc", ""); }
            set { oDyn.set_Prop("WarehouseDesc", value); }
        }
    }
}
