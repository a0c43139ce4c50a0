/*
 * Pairs a product type id, kept as a string rather than a number, with its description in oDyn.
 * The two-argument constructor's parameters share the property names, so this. is needed to assign
 * the properties rather than the parameters.
 */
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProductType:TypedObject
	{
		public string ProductTypeID
		{
			get {return this.oDyn.get_sProp("ProductTypeID","");}
			set {this.oDyn.set_Prop("ProductTypeID",value);} 
		}
		public string ProductTypeDesc
		{
			get {return this.oDyn.get_sProp("ProductTypeDesc","");}
			set {this.oDyn.set_Prop("ProductTypeDesc",value);} 
		}
		public ProductType()
		{
		}
		public ProductType(string ProductTypeID, string ProductTypeDesc)
		{
			this.ProductTypeID = ProductTypeID;
			this.ProductTypeDesc = ProductTypeDesc;
		}
	}
}
