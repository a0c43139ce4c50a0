/*
 * Wraps one accounting account ID for XML serialization; the constructor creates an empty IDType,
 * so ID is non-null on a new instance and stays so until a setter assigns null.
 */
using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {
	/// <summary>
	/// TradeAccountingAccountType
	/// </summary>
	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class TradeAccountingAccountType
	{
		private IDType _id;

		public TradeAccountingAccountType()
		{
			_id = new IDType();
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
