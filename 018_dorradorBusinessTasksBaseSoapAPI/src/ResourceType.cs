/*
 * Holds a resource type's numeric ID and description in the inherited oDyn store, read back with
 * fallbacks of 0 and an empty string.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResourceType : TypedObject
    {


        public int ResourceTypeID
        {
            get { return oDyn.get_lProp("ResourceTypeID", 0); }
            set { oDyn.set_Prop("ResourceTypeID", value); }
        }


        public string ResourceTypeDesc
        {
            get { return oDyn.get_sProp("ResourceTypeDesc", ""); }
            set { oDyn.set_Prop("ResourceTypeDesc", value); }
        }


    }
}
