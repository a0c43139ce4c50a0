/*
 * Represents one value of a dimension: an integer id plus a list of per-language descriptions.
 */
using System;
using System.Collections.Generic;

using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class DimensionValue:TypedObject
	{
		public System.Int32 DimensionValueID
		{
			get {return this.oDyn.get_lProp("DimensionValueID",0);}
			set {this.oDyn.set_Prop("DimensionValueID",value);} 
		}
		public List<DimensionValueDesc> DimensionValueDescs
		{
			// The descriptions list is created empty and stored on first read, so
			// DimensionValueDesc entries can be added without assigning a list.
			get {if (oDyn.get_oProp("DimensionValueDescs")==null) {oDyn.set_Prop("DimensionValueDescs",new System.Collections.Generic.List<DimensionValueDesc>());} return (List<DimensionValueDesc>)oDyn.get_oProp("DimensionValueDescs");}
			set {this.oDyn.set_Prop("DimensionValueDescs",value);} 
		}
		public DimensionValue(System.Int32 lDimensionValueID) {this.DimensionValueID = lDimensionValueID;}
		public DimensionValue() {}
	}
}
