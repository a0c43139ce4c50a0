/*
 * Pairs a time entry id with an entity id and entity description, kept in the inherited oDyn store
 * under their property names. The ints have no Specified flag, so XmlSerializer always writes
 * them.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class HiringTimeTypeEntity : TypedObject
	{

		#region Properties
		public int EntryID {
			get { return oDyn.get_lProp("EntryID", 0); }
			set { oDyn.set_Prop("EntryID", value); }
		}

		public int EntityID {
			get { return oDyn.get_lProp("EntityID", 0); }
			set { oDyn.set_Prop("EntityID", value); }
		}

		public string EntityDesc {
			get { return oDyn.get_sProp("EntityDesc", ""); }
			set { oDyn.set_Prop("EntityDesc", value); }
		}

		#endregion Properties

	}
}
