/*
 * Describes a warehouse: identity, description, type and device type, parent links, template and
 * dimension references, priority, group, address, activity flag and creation and change audit
 * data. Every value is kept in oDyn under a key equal to the property name. Every non-string field
 * has an XmlIgnore'd ...Specified companion that XmlSerializer reads to decide whether to emit the
 * element and sets when it reads one; the companion is true when its own flag key holds true or
 * when oDyn reports the value's key. The string fields have no such companion.
 */
using System;
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Warehouse:TypedObject
	{
		public System.Int32 WarehouseID
		{
			get {return this.oDyn.get_lProp("WarehouseID",0);}
			set {this.oDyn.set_Prop("WarehouseID",value);} 
		}
		[XmlIgnore]
		public bool WarehouseIDSpecified
		{
			// Because of the OR, assigning false to this flag does not suppress WarehouseID once
			// oDyn reports that key; for example after WarehouseID = 0 the element would still be
			// written if the key exists.
			get {return this.oDyn.get_bProp("WarehouseIDSpecified",false)||this.oDyn.bPropExists("WarehouseID");}
			set {this.oDyn.set_Prop("WarehouseIDSpecified",value);} 
		}
		public string WarehouseDesc
		{
			get {return this.oDyn.get_sProp("WarehouseDesc","");}
			set {this.oDyn.set_Prop("WarehouseDesc",value);} 
		}
		/// <summary>
		/// AllowNegative is an integer code, not a bool, read with 0 as fallback.
		/// </summary>
		public System.Int32 AllowNegative
		{
			get {return this.oDyn.get_lProp("AllowNegative",0);}
			set {this.oDyn.set_Prop("AllowNegative",value);} 
		}
		[XmlIgnore]
		public bool AllowNegativeSpecified
		{
			get {return this.oDyn.get_bProp("AllowNegativeSpecified",false)||this.oDyn.bPropExists("AllowNegative");}
			set {this.oDyn.set_Prop("AllowNegativeSpecified",value);} 
		}
		public System.Int32 WarehouseType
		{
			get {return this.oDyn.get_lProp("WarehouseType",0);}
			set {this.oDyn.set_Prop("WarehouseType",value);} 
		}
		[XmlIgnore]
		public bool WarehouseTypeSpecified
		{
			get {return this.oDyn.get_bProp("WarehouseTypeSpecified",false)||this.oDyn.bPropExists("WarehouseType");}
			set {this.oDyn.set_Prop("WarehouseTypeSpecified",value);} 
		}
		public System.DateTime CreationDate
		{
			// Reads pass 1 January of year 1 (DateTime.MinValue) as fallback;
			// CreationDateSpecified depends on the key or its flag, not on whether the value
			// differs from this fallback.
			get {return this.oDyn.get_dtProp("CreationDate",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("CreationDate",value);} 
		}
		[XmlIgnore]
		public bool CreationDateSpecified
		{
			get {return this.oDyn.get_bProp("CreationDateSpecified",false)||this.oDyn.bPropExists("CreationDate");}
			set {this.oDyn.set_Prop("CreationDateSpecified",value);} 
		}
		public System.DateTime ChangeDate
		{
			get {return this.oDyn.get_dtProp("ChangeDate",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("ChangeDate",value);} 
		}
		[XmlIgnore]
		public bool ChangeDateSpecified
		{
			get {return this.oDyn.get_bProp("ChangeDateSpecified",false)||this.oDyn.bPropExists("ChangeDate");}
			set {this.oDyn.set_Prop("ChangeDateSpecified",value);} 
		}
		public string CreationUser
		{
			get {return this.oDyn.get_sProp("CreationUser","");}
			set {this.oDyn.set_Prop("CreationUser",value);} 
		}
		public string ChangeUser
		{
			get {return this.oDyn.get_sProp("ChangeUser","");}
			set {this.oDyn.set_Prop("ChangeUser",value);} 
		}
		public System.Int32 ParentID
		{
			// ParentID and MainParent are two separate integer keys; nothing here keeps them
			// consistent with each other.
			get {return this.oDyn.get_lProp("ParentID",0);}
			set {this.oDyn.set_Prop("ParentID",value);} 
		}
		[XmlIgnore]
		public bool ParentIDSpecified
		{
			get {return this.oDyn.get_bProp("ParentIDSpecified",false)||this.oDyn.bPropExists("ParentID");}
			set {this.oDyn.set_Prop("ParentIDSpecified",value);} 
		}
		public System.Int32 MainParent
		{
			get {return this.oDyn.get_lProp("MainParent",0);}
			set {this.oDyn.set_Prop("MainParent",value);} 
		}
		[XmlIgnore]
		public bool MainParentSpecified
		{
			get {return this.oDyn.get_bProp("MainParentSpecified",false)||this.oDyn.bPropExists("MainParent");}
			set {this.oDyn.set_Prop("MainParentSpecified",value);} 
		}
		public string ShortDesc
		{
			get {return this.oDyn.get_sProp("ShortDesc","");}
			set {this.oDyn.set_Prop("ShortDesc",value);} 
		}
		public System.Int32 TemplateID
		{
			get {return this.oDyn.get_lProp("TemplateID",0);}
			set {this.oDyn.set_Prop("TemplateID",value);} 
		}
		[XmlIgnore]
		public bool TemplateIDSpecified
		{
			get {return this.oDyn.get_bProp("TemplateIDSpecified",false)||this.oDyn.bPropExists("TemplateID");}
			set {this.oDyn.set_Prop("TemplateIDSpecified",value);} 
		}
		public System.Int32 DimensionID
		{
			get {return this.oDyn.get_lProp("DimensionID",0);}
			set {this.oDyn.set_Prop("DimensionID",value);} 
		}
		[XmlIgnore]
		public bool DimensionIDSpecified
		{
			get {return this.oDyn.get_bProp("DimensionIDSpecified",false)||this.oDyn.bPropExists("DimensionID");}
			set {this.oDyn.set_Prop("DimensionIDSpecified",value);} 
		}
		public System.Int32 WarehouseDeviceType
		{
			get {return this.oDyn.get_lProp("WarehouseDeviceType",0);}
			set {this.oDyn.set_Prop("WarehouseDeviceType",value);} 
		}
		[XmlIgnore]
		public bool WarehouseDeviceTypeSpecified
		{
			get {return this.oDyn.get_bProp("WarehouseDeviceTypeSpecified",false)||this.oDyn.bPropExists("WarehouseDeviceType");}
			set {this.oDyn.set_Prop("WarehouseDeviceTypeSpecified",value);} 
		}
		public System.Boolean InActive
		{
			// Its Specified companion lets an explicit false be told apart from no value: after
			// InActive = false the element is written as long as oDyn reports the key.
			get {return this.oDyn.get_bProp("InActive",false);}
			set {this.oDyn.set_Prop("InActive",value);} 
		}
		[XmlIgnore]
		public bool InActiveSpecified
		{
			get {return this.oDyn.get_bProp("InActiveSpecified",false)||this.oDyn.bPropExists("InActive");}
			set {this.oDyn.set_Prop("InActiveSpecified",value);} 
		}
		public System.Int32 WarehousePrio
		{
			// WarehousePrio is a plain integer with 0 as fallback; this class imposes no range or
			// ordering on it.
			get {return this.oDyn.get_lProp("WarehousePrio",0);}
			set {this.oDyn.set_Prop("WarehousePrio",value);} 
		}
		[XmlIgnore]
		public bool WarehousePrioSpecified
		{
			get {return this.oDyn.get_bProp("WarehousePrioSpecified",false)||this.oDyn.bPropExists("WarehousePrio");}
			set {this.oDyn.set_Prop("WarehousePrioSpecified",value);} 
		}
		public string WarehouseGroup
		{
			get {return this.oDyn.get_sProp("WarehouseGroup","");}
			set {this.oDyn.set_Prop("WarehouseGroup",value);} 
		}
		public System.Int32 AddressID
		{
			// AddressID holds only the id; the address data itself is not part of this object.
			get {return this.oDyn.get_lProp("AddressID",0);}
			set {this.oDyn.set_Prop("AddressID",value);} 
		}
		[XmlIgnore]
		public bool AddressIDSpecified
		{
			get {return this.oDyn.get_bProp("AddressIDSpecified",false)||this.oDyn.bPropExists("AddressID");}
			set {this.oDyn.set_Prop("AddressIDSpecified",value);} 
		}
	}
}
