/*
 * Gives a dimension value's long and short description text for one language, each stored as a
 * string key in oDyn. The three-argument constructor sets language, description and short
 * description in that order; the empty one serves XmlSerializer.
 */
using System;

using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class DimensionValueDesc:TypedObject
	{
		public System.String Language
		{
			get {return this.oDyn.get_sProp("Language","");}
			set {this.oDyn.set_Prop("Language",value);} 
		}
		public System.String DimensionDesc
		{
			get {return this.oDyn.get_sProp("DimensionDesc","");}
			set {this.oDyn.set_Prop("DimensionDesc",value);} 
		}
		public System.String DimensionDescShort
		{
			get {return this.oDyn.get_sProp("DimensionDescShort","");}
			set {this.oDyn.set_Prop("DimensionDescShort",value);} 
		}
		public DimensionValueDesc(System.String sLanguage,System.String sDimensionDesc,System.String sDimensionDescShort) {this.Language = sLanguage; this.DimensionDesc = sDimensionDesc; this.DimensionDescShort = sDimensionDescShort;}
		public DimensionValueDesc() {}
    }
}
