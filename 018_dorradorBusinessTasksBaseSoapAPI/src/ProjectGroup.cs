/*
 * Carries a project group's name, description and tree string as three string properties backed by
 * the inherited oDyn store, each with an empty-string fallback.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProjectGroup : TypedObject
	{

		#region Properties
		public string ProjectGroupName {
			get { return oDyn.get_sProp("ProjectGroupName", ""); }
			set { oDyn.set_Prop("ProjectGroupName", value); }
		}

		public string ProjectGroupDesc {
			get { return oDyn.get_sProp("ProjectGroupDesc", ""); }
			set { oDyn.set_Prop("ProjectGroupDesc", value); }
		}

		public string ProjectGroupTree {
			get { return oDyn.get_sProp("ProjectGroupTree", ""); }
			set { oDyn.set_Prop("ProjectGroupTree", value); }
		}

		#endregion Properties

	}
}
