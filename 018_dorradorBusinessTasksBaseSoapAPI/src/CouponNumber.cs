/*
 * Holds one number belonging to a coupon, with its usage state: whether it was used, when, and by
 * which address id, each stored under its own key in oDyn.
 */
using System;
using System.Xml.Serialization;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class CouponNumber : TypedObject
	{
		public System.Int32 NumberID
		{
			get {return this.oDyn.get_lProp("NumberID",0);}
			set {this.oDyn.set_Prop("NumberID",value);} 
		}
		
		/// <summary>
		/// coupon number
		/// </summary>
		public string CouponNr
		{
			get {return this.oDyn.get_sProp("CouponNr","");}
			set {this.oDyn.set_Prop("CouponNr",value);} 
		}
		public bool CouponUsed
		{
			get {return this.oDyn.get_bProp("CouponUsed",false);}
			set {this.oDyn.set_Prop("CouponUsed",value);} 
		}
		public System.DateTime UseDate
		{
			// Reading passes 1 January of year 1, equal to DateTime.MinValue, as the fallback
			// value.
			get {return this.oDyn.get_dtProp("UseDate",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("UseDate",value);} 
		}

		/// <summary>
		/// tells the AddressID of the customer who uses the coupon
		/// </summary>
		public int AddressID
		{
			get { return this.oDyn.get_lProp("AddressID", 0); }
			set { this.oDyn.set_Prop("AddressID", value); }
		}
	}
}
