/*
 * Carries stock and two calculated purchase prices for one product, variant and division, stored
 * in the inherited oDyn store under the property names. The three ids are always serialized. Each
 * decimal has an XmlIgnore'd Specified flag that reads true once its flag key is true or its value
 * key exists.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProductStockValue : TypedObject
	{

		#region Properties
		public int ProductID {
			get { return oDyn.get_lProp("ProductID", 0); }
			set { oDyn.set_Prop("ProductID", value); }
		}

		public int VariantID {
			get { return oDyn.get_lProp("VariantID", 0); }
			set { oDyn.set_Prop("VariantID", value); }
		}

		public int DivisionNr {
			get { return oDyn.get_lProp("DivisionNr", 0); }
			set { oDyn.set_Prop("DivisionNr", value); }
		}

		public decimal Stock {
			get { return oDyn.get_cProp("Stock", 0L); }
			set { oDyn.set_Prop("Stock", value); }
		}

		[XmlIgnore()]
		public bool StockSpecified {
		get {
			return (oDyn.get_bProp("StockSpecified", false) || oDyn.bPropExists("Stock"));
		}
		set { oDyn.set_Prop("StockSpecified", value); }
		}

		public decimal CalcPurchasePrice {
			get { return oDyn.get_cProp("CalcPurchasePrice", 0L); }
			set { oDyn.set_Prop("CalcPurchasePrice", value); }
		}

		[XmlIgnore()]
		public bool CalcPurchasePriceSpecified {
		get {
			return (oDyn.get_bProp("CalcPurchasePriceSpecified", false) || oDyn.bPropExists("CalcPurchasePrice"));
		}
		set { oDyn.set_Prop("CalcPurchasePriceSpecified", value); }
		}

		public decimal CalcPurchasePrice2 {
			get { return oDyn.get_cProp("CalcPurchasePrice2", 0L); }
			set { oDyn.set_Prop("CalcPurchasePrice2", value); }
		}

		[XmlIgnore()]
		public bool CalcPurchasePrice2Specified {
		get {
			return (oDyn.get_bProp("CalcPurchasePrice2Specified", false) || oDyn.bPropExists("CalcPurchasePrice2"));
		}
		set { oDyn.set_Prop("CalcPurchasePrice2Specified", value); }
		}

		#endregion Properties

		#region Constructor
		/// <summary>
		/// XmlSerializer needs a public parameterless constructor, and declaring the int overload
		/// below removes the implicit one.
		/// </summary>
		public ProductStockValue()
		{
		}

		/// <summary>
		/// Assigns through the ProductID property, so the id lands in oDyn under the ProductID key,
		/// while VariantID and DivisionNr stay unset.
		/// </summary>
		public ProductStockValue(int lProductID)
		{
			ProductID = lProductID;
		}
		#endregion Constructor
	}
}
