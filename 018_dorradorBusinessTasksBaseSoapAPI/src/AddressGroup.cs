/*
 * Carries an address group's name, description and tree string as three string properties, each
 * kept in the inherited oDyn store under its own name with an empty-string fallback.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class AddressGroup : TypedObject
	{

		#region Properties
		public string AddressGroupName {
			get { return oDyn.get_sProp("AddressGroupName", ""); }
			set { oDyn.set_Prop("AddressGroupName", value); }
		}

		public string AddressGroupDesc {
			get { return oDyn.get_sProp("AddressGroupDesc", ""); }
			set { oDyn.set_Prop("AddressGroupDesc", value); }
		}

		public string AddressGroupTree {
			get { return oDyn.get_sProp("AddressGroupTree", ""); }
			set { oDyn.set_Prop("AddressGroupTree", value); }
		}

		#endregion Properties

	}
}
