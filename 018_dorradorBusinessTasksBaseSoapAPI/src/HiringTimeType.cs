/*
 * Models a hiring time type as typed properties whose values sit in the inherited oDyn store, each
 * under a string key equal to the property name. Scalar getters pass 0 or an empty string as the
 * fallback. The two list properties store an empty list on first read, so callers get a list to
 * work with.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class HiringTimeType : TypedObject
    {


        public int TimeTypeID
        {
            get { return oDyn.get_lProp("TimeTypeID", 0); }
            set { oDyn.set_Prop("TimeTypeID", value); }
        }


        public string TimeTypeDesc
        {
            get { return oDyn.get_sProp("TimeTypeDesc", ""); }
            set { oDyn.set_Prop("TimeTypeDesc", value); }
        }


        public string TimeTypeShort
        {
            get { return oDyn.get_sProp("TimeTypeShort", ""); }
            set { oDyn.set_Prop("TimeTypeShort", value); }
        }


        public List<HiringTimeTypeActivity> HiringTimeTypeActivities
        {
            get
            {
                // When nothing is stored under the key, an empty list is stored before the read,
                // so a fresh object yields a list rather than null. The entities list below
                // follows the same pattern, and assigning null to either just makes the next read
                // create a new empty list.
                if (oDyn.get_oProp("HiringTimeTypeActivities", null) == null) { oDyn.set_Prop("HiringTimeTypeActivities", new List<HiringTimeTypeActivity>()); }
                return (List<HiringTimeTypeActivity>)oDyn.get_oProp("HiringTimeTypeActivities", null);
            }
            set { oDyn.set_Prop("HiringTimeTypeActivities", value); }
        }


        public List<HiringTimeTypeEntity> HiringTimeTypeEntities
        {
            get
            {
                if (oDyn.get_oProp("HiringTimeTypeEntities", null) == null) { oDyn.set_Prop("HiringTimeTypeEntities", new List<HiringTimeTypeEntity>()); }
                return (List<HiringTimeTypeEntity>)oDyn.get_oProp("HiringTimeTypeEntities", null);
            }
            set { oDyn.set_Prop("HiringTimeTypeEntities", value); }
        }


    }
}
