/*
 * Holds a project activity's ID, number, description and inactive flag in the inherited oDyn
 * store, each read with a fallback of 0, an empty string or false. Unlike Project, these
 * properties have no Specified flags.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProjectActivity : TypedObject
    {


        public int ProjectActivityID
        {
            get { return oDyn.get_lProp("ProjectActivityID", 0); }
            set { oDyn.set_Prop("ProjectActivityID", value); }
        }


        public string ProjectActivityNumber
        {
            get { return oDyn.get_sProp("ProjectActivityNumber", ""); }
            set { oDyn.set_Prop("ProjectActivityNumber", value); }
        }


        public string ProjectActivityDesc
        {
            get { return oDyn.get_sProp("ProjectActivityDesc", ""); }
            set { oDyn.set_Prop("ProjectActivityDesc", value); }
        }


        public bool InActive
        {
            get { return oDyn.get_bProp("InActive", false); }
            set { oDyn.set_Prop("InActive", value); }
        }


    }
}
