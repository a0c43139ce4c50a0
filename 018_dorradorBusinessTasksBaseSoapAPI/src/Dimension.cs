/*
 * Pairs a dimension id with its description in oDyn; the two-argument constructor fills both, and
 * the parameterless one lets XmlSerializer create instances, since it requires one.
 */
using System;

using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class Dimension : TypedObject
    {
		public System.Int32 DimensionID
		{
			get {return this.oDyn.get_lProp("DimensionID",0);}
			set {this.oDyn.set_Prop("DimensionID",value);} 
		}
		public string DimensionDesc
		{
			get {return this.oDyn.get_sProp("DimensionDesc","");}
			set {this.oDyn.set_Prop("DimensionDesc",value);} 
		}
		public Dimension() {}
		public Dimension(System.Int32 lDimensionID,System.String sDimensionDesc) {this.DimensionID = lDimensionID; this.DimensionDesc = sDimensionDesc;}		
    }
}
