/*
 * Holds a product group's name, description and tree string as three string entries in oDyn, each
 * read with an empty string as fallback; there is no constructor besides the implicit
 * parameterless one.
 */
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ProductGroup:TypedObject
	{
		public string ProductGroupName
		{
			get {return this.oDyn.get_sProp("ProductGroupName","");}
			set {this.oDyn.set_Prop("ProductGroupName",value);} 
		}
		public string ProductGroupDesc
		{
			get {return this.oDyn.get_sProp("ProductGroupDesc","");}
			set {this.oDyn.set_Prop("ProductGroupDesc",value);} 
		}
		public string ProductGroupTree
		{
			get {return this.oDyn.get_sProp("ProductGroupTree","");}
			set {this.oDyn.set_Prop("ProductGroupTree",value);} 
		}
	}
}
