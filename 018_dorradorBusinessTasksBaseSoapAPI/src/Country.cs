/*
 * Carries a country's identifier and description, plus an attached Customer, all kept as named
 * entries in the DynamicObject that TypedObject supplies through oDyn.
 */
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Country : TypedObject
	{
		public string CountryID
		{
			get {return this.oDyn.get_sProp("CountryID","");}
			set {this.oDyn.set_Prop("CountryID",value);} 
		}
		public string CountryDesc
		{
			get {return this.oDyn.get_sProp("CountryDesc","");}
			set {this.oDyn.set_Prop("CountryDesc",value);} 
		}
		public Customer Customer
		{
			// The first read stores a new, empty Customer under the key so callers can set its
			// fields directly; later reads return whatever is stored there.
			get {if (this.oDyn.get_oProp("Customer")==null){this.oDyn.set_Prop("Customer",new Customer());} return (Customer)this.oDyn.get_oProp("Customer");}
			set {this.oDyn.set_Prop("Customer",value);} 
		}
		public Country()
		{
		}
		public Country(string sCountry, string sCountryDesc)
		{
			this.CountryID = sCountry;
			this.CountryDesc = sCountryDesc;
		}
	}
}
