using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Classified delivery conditions into which the seller has entered into with the buyer.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class SupplyChainTradeDeliveryType 
	{
		private QuantityType _billedQuantity;

		private QuantityType _chargeFreeQuantity;

		private QuantityType _packageQuantity;

		private List<LogisticsTransportMovementType> _relatedSupplyChainConsignment;

		private TradePartyType _shipToTradeParty;

		private TradePartyType _ultimateShipToTradeParty;

		private TradePartyType _shipFromTradeParty;

		private List<DateTimeType> _actualDeliverySupplyChainEvent;

		private ReferencedDocumentType _despatchAdviceReferencedDocument;

		private List<ReferencedDocumentType> _receivingAdviceReferencedDocument;

		private ReferencedDocumentType _deliveryNoteReferencedDocument;

		/// <summary>
		/// Class constructor
		/// </summary>
		public SupplyChainTradeDeliveryType()
		{
			// Every member starts as an empty object or list, so callers can read nested values
			// without null checks after plain construction. The XmlSerializer also builds
			// instances through this constructor, so these defaults stay in place for elements
			// missing from the input.
			this._deliveryNoteReferencedDocument = new ReferencedDocumentType();
			this._receivingAdviceReferencedDocument = new List<ReferencedDocumentType>();
			this._despatchAdviceReferencedDocument = new ReferencedDocumentType();
			this._actualDeliverySupplyChainEvent = new List<DateTimeType>();
			this._shipFromTradeParty = new TradePartyType();
			this._ultimateShipToTradeParty = new TradePartyType();
			this._shipToTradeParty = new TradePartyType();
			this._relatedSupplyChainConsignment = new List<LogisticsTransportMovementType>();
			this._packageQuantity = new QuantityType();
			this._chargeFreeQuantity = new QuantityType();
			this._billedQuantity = new QuantityType();
		}

		/// <summary>
		/// The delivered amount of trade items.
		/// </summary>
		public QuantityType BilledQuantity
		{
			set { this._billedQuantity = value; }
			get { return this._billedQuantity; }
		}

		/// <summary>
		/// The amount of trade items delivered at no charge.
		/// </summary>
		public QuantityType ChargeFreeQuantity
		{
			set { this._chargeFreeQuantity = value; }
			get { return this._chargeFreeQuantity; }
		}

		/// <summary>
		/// Provide the detail of the amount of packages in which goods are shipped.
		/// </summary>
		public QuantityType PackageQuantity
		{
			set { this._packageQuantity = value; }
			get { return this._packageQuantity; }
		}

		/// <summary>
		/// The information on consignments related to the delivery of goods.
		/// </summary>
		[XmlArrayItemAttribute("SpecifiedLogisticsTransportMovement",typeof(LogisticsTransportMovementType), IsNullable=false)]
		public List<LogisticsTransportMovementType> RelatedSupplyChainConsignment
		{
			set { this._relatedSupplyChainConsignment = value; }
			get { return this._relatedSupplyChainConsignment; }
		}

		/// <summary>
		/// Seller's customer who is the recipient of the goods in this delivery.
		/// </summary>
		public TradePartyType ShipToTradeParty
		{
			set { this._shipToTradeParty = value; }
			get { return this._shipToTradeParty; }
		}

		/// <summary>
		/// Seller's customer which is the ultimate recipient of the goods.
		/// </summary>
		public TradePartyType UltimateShipToTradeParty
		{
			set { this._ultimateShipToTradeParty = value; }
			get { return this._ultimateShipToTradeParty; }
		}

		/// <summary>
		/// This party provides the logistical source for the supply item in this delivery.
		/// </summary>
		public TradePartyType ShipFromTradeParty
		{
			set { this._shipFromTradeParty = value; }
			get { return this._shipFromTradeParty; }
		}

		/// <summary>
		/// Actual date of item's delivery.
		/// </summary>
		[XmlArrayItemAttribute("OccurrenceDateTime",typeof(DateTimeType), IsNullable=false)]
		public List<DateTimeType> ActualDeliverySupplyChainEvent
		{
			set { this._actualDeliverySupplyChainEvent = value; }
			get { return this._actualDeliverySupplyChainEvent; }
		}

		/// <summary>
		/// Seller's reference to the applicable despatch advice.
		/// </summary>
		public ReferencedDocumentType DespatchAdviceReferencedDocument
		{
			set { this._despatchAdviceReferencedDocument = value; }
			get { return this._despatchAdviceReferencedDocument; }
		}

		/// <summary>
		/// Seller's reference to the applicable receiving advice.
		/// </summary>
		[XmlElementAttribute("ReceivingAdviceReferencedDocument")]
		public List<ReferencedDocumentType> ReceivingAdviceReferencedDocument
		{
			set { this._receivingAdviceReferencedDocument = value; }
			get { return this._receivingAdviceReferencedDocument; }
		}

		/// <summary>
		/// Seller's reference to the corresponding delivery note
		/// </summary>
		public ReferencedDocumentType DeliveryNoteReferencedDocument
		{
			set { this._deliveryNoteReferencedDocument = value; }
			get { return this._deliveryNoteReferencedDocument; }
		}

		/// <summary>
		/// Flattens the numbers of every document in the list, keeping list order. A null list
		/// gives an empty result. A null entry inside the list is not skipped, so it throws.
		/// </summary>
		List<String> mGetReferencedDocumentNumbers( List<ReferencedDocumentType> oReferencedDocuments )
		{
			List<String> oNumbers = new List<string>();

			if (oReferencedDocuments != null)
			{
				foreach (ReferencedDocumentType oReferencedDocument in oReferencedDocuments)
                    oNumbers.AddRange( oReferencedDocument.GetReferencedDocumentNumbers() );
			}

			return oNumbers;
		}

		/// <summary>
		/// Get Referenced Document Numbers
		/// </summary>
		public List<string> GetReferencedDocumentNumbers()
		{
			List<String>  oNumbers = new List<string>();

			oNumbers.AddRange( this._deliveryNoteReferencedDocument.GetReferencedDocumentNumbers() );
			oNumbers.AddRange( mGetReferencedDocumentNumbers( this._receivingAdviceReferencedDocument ) );
			oNumbers.AddRange( this._despatchAdviceReferencedDocument.GetReferencedDocumentNumbers() );
				
			return oNumbers;
		}

	}
}
