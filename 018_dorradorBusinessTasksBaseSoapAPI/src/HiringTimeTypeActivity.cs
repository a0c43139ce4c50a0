/*
 * Links a time entry to an activity through two int properties kept in the inherited oDyn store
 * with 0 as fallback. Neither has a Specified flag, so XmlSerializer always writes both.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class HiringTimeTypeActivity : TypedObject
	{

		#region Properties
		public int EntryID {
			get { return oDyn.get_lProp("EntryID", 0); }
			set { oDyn.set_Prop("EntryID", value); }
		}

		public int ActivityID {
			get { return oDyn.get_lProp("ActivityID", 0); }
			set { oDyn.set_Prop("ActivityID", value); }
		}

		#endregion Properties

	}
}
