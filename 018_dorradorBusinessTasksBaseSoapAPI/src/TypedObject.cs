using System;
using System.Xml.Serialization;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	/// <summary>
	/// Base of all records. Values are kept in a DynamicObject rather than in fields.
	/// </summary>
	[Serializable()]
	public class TypedObject
	{
		/// <summary>
		/// The store is skipped by binary serialization, so a deserialized copy starts with a
		/// fresh, empty store.
		/// </summary>
		[NonSerialized()]
		DynamicObject moDyn;

		[XmlIgnore()]
		public DynamicObject oDyn
		{
			get
			{
				// Created lazily, so oDyn never returns null, even after a null has been assigned.
				if (moDyn == null) { moDyn = new DynamicObject(); }
				return moDyn;
			}
			set { moDyn = value; }
		}

		/// <summary>
		/// tells the xml code of the dynmical object in oDyn
		/// </summary>
		public string sXml()
		{
			// Returns the property store as XML, not the XmlSerializer form of this object.
			return dorrador.Sys.Data.DynamicObjectTools.gsXml(oDyn);
		}
	}
}
