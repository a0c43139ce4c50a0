/*
 * Holds a project state's name and description in the inherited oDyn store. It has a parameterless
 * constructor and one that assigns both values.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProjectState : TypedObject
    {


        public string ProjectStateName
        {
            get { return oDyn.get_sProp("ProjectStateName", ""); }
            set { oDyn.set_Prop("ProjectStateName", value); }
        }


        public string ProjectStateDesc
        {
            get { return oDyn.get_sProp("ProjectStateDesc", ""); }
            set { oDyn.set_Prop("ProjectStateDesc", value); }
        }


        public ProjectState()
            : base()
        {

        }
        /// <summary>
        /// After base construction, the first argument goes to ProjectStateName and the second to
        /// ProjectStateDesc, both through the property setters.
        /// </summary>
        public ProjectState(string sProjectStateName, string sProductTypeDesc)
            : base()
        {
            ProjectStateName = sProjectStateName;
            ProjectStateDesc = sProductTypeDesc;
        }


    }
}
