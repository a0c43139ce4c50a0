/*
 * Filters projects by a number range held as two strings and carries a Projects list, all stored
 * in the inherited oDyn store under the property names.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProjectCondition : TypedObject
	{

		#region Properties
		public string ProjectNumberFrom {
			get { return oDyn.get_sProp("ProjectNumberFrom", ""); }
			set { oDyn.set_Prop("ProjectNumberFrom", value); }
		}

		public string ProjectNumberTo {
			get { return oDyn.get_sProp("ProjectNumberTo", ""); }
			set { oDyn.set_Prop("ProjectNumberTo", value); }
		}

		/// <summary>
		/// When the stored value reads as null, an empty list is created and stored, then read back
		/// and cast. XmlSerializer can then fill it through the getter.
		/// </summary>
		public System.Collections.Generic.List<Project> Projects {
			get {
				if (oDyn.get_oProp("Projects", null) == null)
					oDyn.set_Prop("Projects", new System.Collections.Generic.List<Project>());
				return (System.Collections.Generic.List<Project>) oDyn.get_oProp("Projects", null);
			}
			set { oDyn.set_Prop("Projects", value); }
		}

		#endregion Properties

	}
}
