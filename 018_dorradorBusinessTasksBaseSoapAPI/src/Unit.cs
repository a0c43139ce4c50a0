/*
 * A measuring unit with a name and a description, both stored as strings in oDyn and read with an
 * empty string as fallback.
 */
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Unit:TypedObject
	{
		public string UnitName
		{
			get {return this.oDyn.get_sProp("UnitName","");}
			set {this.oDyn.set_Prop("UnitName",value);} 
		}
		public string UnitDesc
		{
			get {return this.oDyn.get_sProp("UnitDesc","");}
			set {this.oDyn.set_Prop("UnitDesc",value);} 
		}
	}
}
