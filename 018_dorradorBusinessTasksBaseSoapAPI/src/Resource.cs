/*
 * Describes a resource with its ID, description, resource type ID, user initials and inactive
 * flag, all held in the inherited oDyn store with fallbacks of 0, an empty string or false.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class Resource : TypedObject
    {


        public int ResourceID
        {
            get { return oDyn.get_lProp("ResourceID", 0); }
            set { oDyn.set_Prop("ResourceID", value); }
        }


        public string ResourceDesc
        {
            get { return oDyn.get_sProp("ResourceDesc", ""); }
            set { oDyn.set_Prop("ResourceDesc", value); }
        }


        public int ResourceTypeID
        {
            get { return oDyn.get_lProp("ResourceTypeID", 0); }
            set { oDyn.set_Prop("ResourceTypeID", value); }
        }


        public string UserInitials
        {
            get { return oDyn.get_sProp("UserInitials", ""); }
            set { oDyn.set_Prop("UserInitials", value); }
        }


        public bool InActive
        {
            // An unset InActive reads false, so a resource counts as active unless true was
            // stored.
            get { return oDyn.get_bProp("InActive", false); }
            set { oDyn.set_Prop("InActive", value); }
        }


    }
}
