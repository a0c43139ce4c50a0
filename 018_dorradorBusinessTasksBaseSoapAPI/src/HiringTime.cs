/*
 * Describes one time entry for serialization: entry, time type, activity, resource, entity and
 * record ids, a working date with start and end times, an amount, two texts, a calculated flag and
 * a list of HiringTimeAddOn items. All values live in the inherited oDyn store under keys matching
 * the property names. Every member except the add-on list has an XmlIgnore'd ...Specified
 * companion that XmlSerializer uses to decide whether to write it. A companion reads true when its
 * own flag key is true or the value's key exists, so assigning a member marks it present.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class HiringTime : TypedObject
	{

		#region Properties
		public int EntryID {
			get { return oDyn.get_lProp("EntryID", 0); }
			set { oDyn.set_Prop("EntryID", value); }
		}

		/// <summary>
		/// Because of the OR, setting EntryIDSpecified to false has no effect while the EntryID key
		/// exists; only an unassigned member can be left out this way.
		/// </summary>
		[XmlIgnore()]
		public bool EntryIDSpecified {
		get {
			return (oDyn.get_bProp("EntryIDSpecified", false) || oDyn.bPropExists("EntryID"));
		}
		set { oDyn.set_Prop("EntryIDSpecified", value); }
		}

		public int TimeTypeID {
			get { return oDyn.get_lProp("TimeTypeID", 0); }
			set { oDyn.set_Prop("TimeTypeID", value); }
		}

		[XmlIgnore()]
		public bool TimeTypeIDSpecified {
		get {
			return (oDyn.get_bProp("TimeTypeIDSpecified", false) || oDyn.bPropExists("TimeTypeID"));
		}
		set { oDyn.set_Prop("TimeTypeIDSpecified", value); }
		}

		public int ActivityID {
			get { return oDyn.get_lProp("ActivityID", 0); }
			set { oDyn.set_Prop("ActivityID", value); }
		}

		[XmlIgnore()]
		public bool ActivityIDSpecified {
		get {
			return (oDyn.get_bProp("ActivityIDSpecified", false) || oDyn.bPropExists("ActivityID"));
		}
		set { oDyn.set_Prop("ActivityIDSpecified", value); }
		}

		/// <summary>
		/// DateTime.Parse of this ISO text gives midnight of 0001-01-01, the same value as
		/// DateTime.MinValue; the text is parsed again on each read.
		/// </summary>
		public DateTime WorkingDate {
			get { return oDyn.get_dtProp("WorkingDate", DateTime.Parse("0001-01-01")); }
			set { oDyn.set_Prop("WorkingDate", value); }
		}

		[XmlIgnore()]
		public bool WorkingDateSpecified {
		get {
			return (oDyn.get_bProp("WorkingDateSpecified", false) || oDyn.bPropExists("WorkingDate"));
		}
		set { oDyn.set_Prop("WorkingDateSpecified", value); }
		}

		public DateTime StartTime {
			get { return oDyn.get_dtProp("StartTime", DateTime.Parse("0001-01-01")); }
			set { oDyn.set_Prop("StartTime", value); }
		}

		[XmlIgnore()]
		public bool StartTimeSpecified {
		get {
			return (oDyn.get_bProp("StartTimeSpecified", false) || oDyn.bPropExists("StartTime"));
		}
		set { oDyn.set_Prop("StartTimeSpecified", value); }
		}

		public DateTime EndTime {
			get { return oDyn.get_dtProp("EndTime", DateTime.Parse("0001-01-01")); }
			set { oDyn.set_Prop("EndTime", value); }
		}

		[XmlIgnore()]
		public bool EndTimeSpecified {
		get {
			return (oDyn.get_bProp("EndTimeSpecified", false) || oDyn.bPropExists("EndTime"));
		}
		set { oDyn.set_Prop("EndTimeSpecified", value); }
		}

		public decimal Amount {
			get { return oDyn.get_cProp("Amount", 0L); }
			set { oDyn.set_Prop("Amount", value); }
		}

		[XmlIgnore()]
		public bool AmountSpecified {
		get {
			return (oDyn.get_bProp("AmountSpecified", false) || oDyn.bPropExists("Amount"));
		}
		set { oDyn.set_Prop("AmountSpecified", value); }
		}

		public int ResourceID {
			get { return oDyn.get_lProp("ResourceID", 0); }
			set { oDyn.set_Prop("ResourceID", value); }
		}

		[XmlIgnore()]
		public bool ResourceIDSpecified {
		get {
			return (oDyn.get_bProp("ResourceIDSpecified", false) || oDyn.bPropExists("ResourceID"));
		}
		set { oDyn.set_Prop("ResourceIDSpecified", value); }
		}

		public int EntityID {
			get { return oDyn.get_lProp("EntityID", 0); }
			set { oDyn.set_Prop("EntityID", value); }
		}

		[XmlIgnore()]
		public bool EntityIDSpecified {
		get {
			return (oDyn.get_bProp("EntityIDSpecified", false) || oDyn.bPropExists("EntityID"));
		}
		set { oDyn.set_Prop("EntityIDSpecified", value); }
		}

		public int RecordID {
			get { return oDyn.get_lProp("RecordID", 0); }
			set { oDyn.set_Prop("RecordID", value); }
		}

		[XmlIgnore()]
		public bool RecordIDSpecified {
		get {
			return (oDyn.get_bProp("RecordIDSpecified", false) || oDyn.bPropExists("RecordID"));
		}
		set { oDyn.set_Prop("RecordIDSpecified", value); }
		}

		/// <summary>
		/// The string members get Specified flags here too, so whether EntryDesc is written follows
		/// the same flag-or-key rule as the value types.
		/// </summary>
		public string EntryDesc {
			get { return oDyn.get_sProp("EntryDesc", ""); }
			set { oDyn.set_Prop("EntryDesc", value); }
		}

		[XmlIgnore()]
		public bool EntryDescSpecified {
		get {
			return (oDyn.get_bProp("EntryDescSpecified", false) || oDyn.bPropExists("EntryDesc"));
		}
		set { oDyn.set_Prop("EntryDescSpecified", value); }
		}

		public string Memo {
			get { return oDyn.get_sProp("Memo", ""); }
			set { oDyn.set_Prop("Memo", value); }
		}

		[XmlIgnore()]
		public bool MemoSpecified {
		get {
			return (oDyn.get_bProp("MemoSpecified", false) || oDyn.bPropExists("Memo"));
		}
		set { oDyn.set_Prop("MemoSpecified", value); }
		}

		/// <summary>
		/// The fallback is false, so only IsCalculatedSpecified tells an explicit false apart from
		/// a value never set.
		/// </summary>
		public bool IsCalculated {
			get { return oDyn.get_bProp("IsCalculated", false); }
			set { oDyn.set_Prop("IsCalculated", value); }
		}

		[XmlIgnore()]
		public bool IsCalculatedSpecified {
		get {
			return (oDyn.get_bProp("IsCalculatedSpecified", false) || oDyn.bPropExists("IsCalculated"));
		}
		set { oDyn.set_Prop("IsCalculatedSpecified", value); }
		}

		/// <summary>
		/// When the stored object reads as null, an empty list is created and stored, then read
		/// back and cast; this list has no Specified flag.
		/// </summary>
		public System.Collections.Generic.List<HiringTimeAddOn> HiringTimeAddOns {
			get {
				if (oDyn.get_oProp("HiringTimeAddOns", null) == null)
					oDyn.set_Prop("HiringTimeAddOns", new System.Collections.Generic.List<HiringTimeAddOn>());
				return (System.Collections.Generic.List<HiringTimeAddOn>) oDyn.get_oProp("HiringTimeAddOns", null);
			}
			set { oDyn.set_Prop("HiringTimeAddOns", value); }
		}

		#endregion Properties

	}
}
