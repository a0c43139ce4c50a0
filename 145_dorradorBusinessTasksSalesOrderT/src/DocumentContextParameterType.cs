/*
 * Holds the one ID of a document context parameter so XmlSerializer can write it in the
 * reusable-aggregate namespace; the text sits in the Value of the nested ID object.
 */
using System.Xml.Serialization;
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {

	/// <summary>
	/// Die Spezifikation legt die Zeichenkette
	/// 'urn:ferd:CrossIndustryDocument:invoice:1p0:comfort'
	/// für den Wert von ID fest
	/// </summary>
	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class DocumentContextParameterType
	{
		private IDType _id;
		public DocumentContextParameterType()
		{
			_id = new IDType();
		}

		/// <summary>
		/// Chains to this() so _id exists before its Value is set; without the chaining the
		/// assignment would hit a null reference.
		/// </summary>
		public DocumentContextParameterType(string value) : this()
		{
			_id.Value = value;
		}

		public IDType ID
		{
			get
			{
				return _id;
			}
			set
			{
				_id = value;
			}
		}

	}
}
