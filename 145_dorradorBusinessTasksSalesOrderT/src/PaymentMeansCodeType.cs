/*
 * Wraps a payment-means code as one string, which XmlSerializer writes as the element's own text
 * content.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Means of payment for the trade transaction, coded.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class PaymentMeansCodeType 
	{
		/// <summary>
		/// No constructor assigns this field, so Value stays null until it is set.
		/// </summary>
		private String _value;

		/// <summary>
		/// The serializer writes the code as element text with the XML Schema token data type.
		/// </summary>
		[XmlTextAttribute(DataType = "token")]
		public String Value
		{
			set { this._value = value; }
			get { return this._value; }
		}
	}
}
