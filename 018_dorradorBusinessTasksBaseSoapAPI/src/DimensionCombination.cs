/*
 * Links a dimension id to one of its value ids, both integers in oDyn keyed by the property names.
 * The parameterless constructor is what XmlSerializer uses; the other sets both ids in one call.
 */
using System;

using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class DimensionCombination:TypedObject
	{
		public System.Int32 DimensionID
		{
			get {return this.oDyn.get_lProp("DimensionID",0);}
			set {this.oDyn.set_Prop("DimensionID",value);} 
		}
		public System.Int32 DimensionValueID
		{
			get {return this.oDyn.get_lProp("DimensionValueID",0);}
			set {this.oDyn.set_Prop("DimensionValueID",value);} 
		}
		public DimensionCombination() {}
		public DimensionCombination(System.Int32 lDimensionID,System.Int32 lDimensionValueID) {this.DimensionID = lDimensionID; this.DimensionValueID = lDimensionValueID;}
    }
}
