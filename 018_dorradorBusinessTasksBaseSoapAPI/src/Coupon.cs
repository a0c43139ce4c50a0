/*
 * Describes a coupon: its id, description, product, active flag, validity window, value with
 * currency, several integer mode codes, a minimum position sum and a list of coupon numbers. Every
 * property reads and writes a key of the same name in oDyn, so the typed class is a view over that
 * dynamic store, and the inherited sXml hands that same store to DynamicObjectTools.gsXml.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using System.Xml.Serialization;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Coupon : TypedObject
	{
		public System.Int32 CouponID
		{
			get {return this.oDyn.get_lProp("CouponID",0);}
			set {this.oDyn.set_Prop("CouponID",value);} 
		}
		public string CouponDesc
		{
			get {return this.oDyn.get_sProp("CouponDesc","");}
			set {this.oDyn.set_Prop("CouponDesc",value);} 
		}
		public int ProductID
		{
			get { return this.oDyn.get_lProp("ProductID", 0); }
			set { this.oDyn.set_Prop("ProductID", value); }
		}
		public bool InActive
		{
			get {return this.oDyn.get_bProp("InActive",false);}
			set {this.oDyn.set_Prop("InActive",value);} 
		}
		public System.DateTime ValidFrom
		{
			// The fallback passed for both validity dates is 1 January of year 1, the same value
			// as DateTime.MinValue, parsed again on each read.
			get {return this.oDyn.get_dtProp("ValidFrom",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("ValidFrom",value);} 
		}
		public System.DateTime ValidTo
		{
			get {return this.oDyn.get_dtProp("ValidTo",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("ValidTo",value);} 
		}
		public Decimal CouponValue
		{
			get {return this.oDyn.get_cProp("CouponValue",Decimal.Zero);}
			set {this.oDyn.set_Prop("CouponValue",value);} 
		}
		public string CurrUnit
		{
			get {return this.oDyn.get_sProp("CurrUnit","");}
			set {this.oDyn.set_Prop("CurrUnit",value);} 
		}
		public System.Int32 PriceType
		{
			get {return this.oDyn.get_lProp("PriceType",0);}
			set {this.oDyn.set_Prop("PriceType",value);} 
		}
		public System.Int32 CalcMode
		{
			get {return this.oDyn.get_lProp("CalcMode",0);}
			set {this.oDyn.set_Prop("CalcMode",value);} 
		}
		public System.Int32 MultiUse
		{
			get {return this.oDyn.get_lProp("MultiUse",0);}
			set {this.oDyn.set_Prop("MultiUse",value);} 
		}
		public Decimal MinPosSum
		{
			get {return this.oDyn.get_cProp("MinPosSum",Decimal.Zero);}
			set {this.oDyn.set_Prop("MinPosSum",value);} 
		}

		/// <summary>
		/// more coupon numbers can be added to a single coupon
		/// </summary>
		public List<CouponNumber> CouponNumbers
		{
			get
			{
				// Creates and stores an empty list on first access so numbers can be added
				// straight away; the cast throws InvalidCastException if something other than a
				// List<CouponNumber> was stored under this key.
				if (oDyn.get_oProp("CouponNumbers") == null) { oDyn.set_Prop("CouponNumbers", new List<CouponNumber>()); }
				return (List<CouponNumber>)oDyn.get_oProp("CouponNumbers");
			}
			set { this.oDyn.set_Prop("CouponNumbers", value); }
		}
	}
}
