/*
 * Holds one order payment, namely id, payment condition, default flag and sum, in the inherited
 * oDyn store. Each is paired with an XmlIgnore'd Specified flag that reads true once its flag key
 * is true or its value key exists.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class OrderPayment : TypedObject
	{

		#region Properties
		public int PaymentID {
			get { return oDyn.get_lProp("PaymentID", 0); }
			set { oDyn.set_Prop("PaymentID", value); }
		}

		[XmlIgnore()]
		public bool PaymentIDSpecified {
		get {
			return (oDyn.get_bProp("PaymentIDSpecified", false) || oDyn.bPropExists("PaymentID"));
		}
		set { oDyn.set_Prop("PaymentIDSpecified", value); }
		}

		/// <summary>
		/// The value is stored under the key PaymentCondition, not PaymentConditionID, and the
		/// Specified getter tests that same key. Code reading the store directly must use that
		/// name.
		/// </summary>
		public int PaymentConditionID {
			get { return oDyn.get_lProp("PaymentCondition", 0); }
			set { oDyn.set_Prop("PaymentCondition", value); }
		}

		[XmlIgnore()]
		public bool PaymentConditionIDSpecified {
		get {
			return (oDyn.get_bProp("PaymentConditionIDSpecified", false) || oDyn.bPropExists("PaymentCondition"));
		}
		set { oDyn.set_Prop("PaymentConditionIDSpecified", value); }
		}

		public bool IsDefault {
			get { return oDyn.get_bProp("IsDefault", false); }
			set { oDyn.set_Prop("IsDefault", value); }
		}

		[XmlIgnore()]
		public bool IsDefaultSpecified {
		get {
			return (oDyn.get_bProp("IsDefaultSpecified", false) || oDyn.bPropExists("IsDefault"));
		}
		set { oDyn.set_Prop("IsDefaultSpecified", value); }
		}

		public decimal PaymentSum {
			get { return oDyn.get_cProp("PaymentSum", 0L); }
			set { oDyn.set_Prop("PaymentSum", value); }
		}

		[XmlIgnore()]
		public bool PaymentSumSpecified {
		get {
			return (oDyn.get_bProp("PaymentSumSpecified", false) || oDyn.bPropExists("PaymentSum"));
		}
		set { oDyn.set_Prop("PaymentSumSpecified", value); }
		}

		#endregion Properties

	}
}
