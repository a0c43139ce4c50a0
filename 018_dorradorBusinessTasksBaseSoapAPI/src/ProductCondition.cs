/*
 * Holds filter fields for selecting products: an id, a product number range, group, matchcode, two
 * names, three lower date bounds and a state filter. Every value sits in the inherited oDyn store
 * under its property name. No member has a Specified flag, so XmlSerializer always writes the int,
 * the dates and the enum.
 */
using System;
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProductCondition : TypedObject
	{

		#region Properties
		public int ProductID {
			get { return oDyn.get_lProp("ProductID", 0); }
			set { oDyn.set_Prop("ProductID", value); }
		}

		public string ProductNumberFrom {
			get { return oDyn.get_sProp("ProductNumberFrom", ""); }
			set { oDyn.set_Prop("ProductNumberFrom", value); }
		}

		public string ProductNumberTo {
			get { return oDyn.get_sProp("ProductNumberTo", ""); }
			set { oDyn.set_Prop("ProductNumberTo", value); }
		}

		public string ProductGroup {
			get { return oDyn.get_sProp("ProductGroup", ""); }
			set { oDyn.set_Prop("ProductGroup", value); }
		}

		public string Matchcode {
			get { return oDyn.get_sProp("Matchcode", ""); }
			set { oDyn.set_Prop("Matchcode", value); }
		}

		public string Name1 {
			get { return oDyn.get_sProp("Name1", ""); }
			set { oDyn.set_Prop("Name1", value); }
		}

		public string Name2 {
			get { return oDyn.get_sProp("Name2", ""); }
			set { oDyn.set_Prop("Name2", value); }
		}

		/// <summary>
		/// new DateTime(0L) is tick zero, which equals DateTime.MinValue.
		/// </summary>
		public DateTime ChangeDateFrom {
			get { return oDyn.get_dtProp("ChangeDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("ChangeDateFrom", value); }
		}

		public DateTime CreationDateFrom {
			get { return oDyn.get_dtProp("CreationDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("CreationDateFrom", value); }
		}

		public DateTime CreationOrChangeDateFrom {
			get { return oDyn.get_dtProp("CreationOrChangeDateFrom", new DateTime(0L)); }
			set { oDyn.set_Prop("CreationOrChangeDateFrom", value); }
		}

		/// <summary>
		/// The stored object passes through DataTypeFunctions.glCInt, with null as the fallback,
		/// before the enum cast. An unset filter yields whatever glCInt returns for null.
		/// </summary>
		public wfEnumProductStateFilter ProductStateFilter {
			get { return (wfEnumProductStateFilter) DataTypeFunctions.glCInt(oDyn.get_oProp("ProductStateFilter", null)); }
			set { oDyn.set_Prop("ProductStateFilter", value); }
		}

		#endregion Properties

	}
}
