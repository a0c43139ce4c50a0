/*
 * Models the trade transaction of an invoice, which groups agreements, delivery, settlement and
 * line items for XmlSerializer in the reusable-aggregate namespace. The constructor gives every
 * member an empty instance, so nothing is null on a new object. Properties of type List carry
 * XmlElement, so each entry is written as a repeated element named after the property, with no
 * wrapper. GetReferencedDocumentNumbers asks the delivery and then every agreement for their
 * reference numbers and joins them into one list.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {


	/// <summary>
	/// CrossIndustryInvoice Aufbau
	/// </summary>
	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class SupplyChainTradeTransactionType
	{
		private List<SupplyChainTradeAgreementType> _applicableSupplyChainTradeAgreement;
		private SupplyChainTradeDeliveryType _applicableSupplyChainTradeDelivery;
		private SupplyChainTradeSettlementType _applicableSupplyChainTradeSettlement;
		private List<SupplyChainTradeLineItemType> _includedSupplyChainTradeLineItem;

		/// <summary>
		/// Non-null defaults let callers append agreements or line items straight away;
		/// XmlSerializer also needs this parameterless constructor to build the object when
		/// reading.
		/// </summary>
		public SupplyChainTradeTransactionType()
		{
			_includedSupplyChainTradeLineItem = new List<SupplyChainTradeLineItemType>();
			_applicableSupplyChainTradeSettlement = new SupplyChainTradeSettlementType();
			_applicableSupplyChainTradeDelivery = new SupplyChainTradeDeliveryType();
			_applicableSupplyChainTradeAgreement = new List<SupplyChainTradeAgreementType>();
		}

		[System.Xml.Serialization.XmlElement("ApplicableSupplyChainTradeAgreement")]
		public List<SupplyChainTradeAgreementType> ApplicableSupplyChainTradeAgreement
		{
			get
			{
				return _applicableSupplyChainTradeAgreement;
			}
			set
			{
				_applicableSupplyChainTradeAgreement = value;
			}
		}

		public SupplyChainTradeDeliveryType ApplicableSupplyChainTradeDelivery
		{
			get
			{
				return _applicableSupplyChainTradeDelivery;
			}
			set
			{
				_applicableSupplyChainTradeDelivery = value;
			}
		}

		public SupplyChainTradeSettlementType ApplicableSupplyChainTradeSettlement
		{
			get
			{
				return _applicableSupplyChainTradeSettlement;
			}
			set
			{
				_applicableSupplyChainTradeSettlement = value;
			}
		}

		[System.Xml.Serialization.XmlElement("IncludedSupplyChainTradeLineItem")]
		public List<SupplyChainTradeLineItemType> IncludedSupplyChainTradeLineItem
		{
			get
			{
				return _includedSupplyChainTradeLineItem;
			}
			set
			{
				_includedSupplyChainTradeLineItem = value;
			}
		}

		/// <summary>
		/// Diese Funktion liefert die vorhandenen Referenzen auf Rechnung oder Aufträge.
		/// </summary>
		public List<string> GetReferencedDocumentNumbers()
		{
			// Order of the result is the delivery's numbers first, then each agreement's in list
			// order. Duplicates are kept. When nothing is found the method returns an empty list,
			// not null.
			List<string> _referencedDocumentNumbers = new List<string>();
			// The checks cover a setter having assigned null, since the constructor default is
			// never null.
			if (ApplicableSupplyChainTradeDelivery != null)
			{
				_referencedDocumentNumbers.AddRange(ApplicableSupplyChainTradeDelivery.GetReferencedDocumentNumbers());
			}
			if (ApplicableSupplyChainTradeAgreement != null)
			{
				foreach (SupplyChainTradeAgreementType agreement in ApplicableSupplyChainTradeAgreement)
				{
					_referencedDocumentNumbers.AddRange(agreement.GetReferencedDocumentNumbers());
				}
			}
			return _referencedDocumentNumbers;
		}
	}

}
