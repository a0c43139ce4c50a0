using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Classified terms which have been agreed between trading partners which specify payment and monetary settlement. This also may refer to other settlement mechanisms which have been agreed between trading partners.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class SupplyChainTradeSettlementType 
	{
		private List<TextType> _paymentReference;

		private CodeType _invoiceCurrencyCode;
		private TradePartyType _invoiceeTradeParty;
		private List<TradePartyType> _payeeTradeParty;

		private List<TradeSettlementPaymentMeansType> _specifiedTradeSettlementPaymentMeans;

		private List<TradeTaxType> _applicableTradeTax;

		private List<SpecifiedPeriodType> _billingSpecifiedPeriod;

		private List<TradeAllowanceChargeType> _specifiedTradeAllowanceCharge;

		private List<LogisticsServiceChargeType> _specifiedLogisticsServiceCharge;

		private List<TradePaymentTermsType> _specifiedTradePaymentTerms;

		private List<TradeAccountingAccountType> _specifiedTradeAccountingAccount;

		private TradeSettlementMonetarySummationType _specifiedTradeSettlementMonetarySummation;

		private List<TradeAccountingAccountType> _receivableSpecifiedTradeAccountingAccount;

		/// <summary>
		/// Class constructor
		/// </summary>
		public SupplyChainTradeSettlementType()
		{
			this._receivableSpecifiedTradeAccountingAccount = new List<TradeAccountingAccountType>();
			this._specifiedTradeSettlementMonetarySummation = new TradeSettlementMonetarySummationType();
			this._specifiedTradeAccountingAccount = new List<TradeAccountingAccountType>();
			this._specifiedTradePaymentTerms = new List<TradePaymentTermsType>();
			this._specifiedLogisticsServiceCharge = new List<LogisticsServiceChargeType>();
			this._specifiedTradeAllowanceCharge = new List<TradeAllowanceChargeType>();
			this._billingSpecifiedPeriod = new List<SpecifiedPeriodType>();
			this._applicableTradeTax = new List<TradeTaxType>();
			this._specifiedTradeSettlementPaymentMeans = new List<TradeSettlementPaymentMeansType>();
			this._payeeTradeParty = new List<TradePartyType>();
			this._invoiceeTradeParty = new TradePartyType();
			this._invoiceCurrencyCode = new CodeType();
			this._paymentReference = new List<TextType>();
		}

		/// <summary>
		/// Reference provided by the seller to allow unique identification of the payment.
		/// </summary>
		[XmlElementAttribute("PaymentReference")]
		public List<TextType> PaymentReference
		{
			set { this._paymentReference = value; }
			get { return this._paymentReference; }
		}

		/// <summary>
		/// Identifies the settlement currency by assigning an ISO code.
		/// </summary>
		public CodeType InvoiceCurrencyCode
		{
			set { this._invoiceCurrencyCode = value; }
			get { return this._invoiceCurrencyCode; }
		}

		/// <summary>
		/// An identification of the party (e.g. seller's customer) being invoiced.
		/// </summary>
		public TradePartyType InvoiceeTradeParty
		{
			set { this._invoiceeTradeParty = value; }
			get { return this._invoiceeTradeParty; }
		}

		/// <summary>
		/// An identification of the party receiving the settlement of the invoice.
		/// </summary>
		[XmlElementAttribute("PayeeTradeParty")]
		public List<TradePartyType> PayeeTradeParty
		{
			set { this._payeeTradeParty = value; }
			get { return this._payeeTradeParty; }
		}

		/// <summary>
		/// Information about payment instructions and means of payment.
		/// </summary>
		[XmlElementAttribute("SpecifiedTradeSettlementPaymentMeans")]
		public List<TradeSettlementPaymentMeansType> SpecifiedTradeSettlementPaymentMeans
		{
			set { this._specifiedTradeSettlementPaymentMeans = value; }
			get { return this._specifiedTradeSettlementPaymentMeans; }
		}

		/// <summary>
		/// An indication of duty/tax categories applicable to this invoice.
		/// </summary>
		[XmlElementAttribute("ApplicableTradeTax")]
		public List<TradeTaxType> ApplicableTradeTax
		{
			set { this._applicableTradeTax = value; }
			get { return this._applicableTradeTax; }
		}

		/// <summary>
		/// Payment period cited for this invoice.
		/// </summary>
		[XmlElementAttribute("BillingSpecifiedPeriod")]
		public List<SpecifiedPeriodType> BillingSpecifiedPeriod
		{
			set { this._billingSpecifiedPeriod = value; }
			get { return this._billingSpecifiedPeriod; }
		}

		/// <summary>
		/// Document level allowances and charges with surcharges and allowances.
		/// </summary>
		[XmlElementAttribute("SpecifiedTradeAllowanceCharge")]
		public List<TradeAllowanceChargeType> SpecifiedTradeAllowanceCharge
		{
			set { this._specifiedTradeAllowanceCharge = value; }
			get { return this._specifiedTradeAllowanceCharge; }
		}

		/// <summary>
		/// Costs for charges rendered in this invoice which are connected to logistic services.
		/// </summary>
		[XmlElementAttribute("SpecifiedLogisticsServiceCharge")]
		public List<LogisticsServiceChargeType> SpecifiedLogisticsServiceCharge
		{
			set { this._specifiedLogisticsServiceCharge = value; }
			get { return this._specifiedLogisticsServiceCharge; }
		}

		/// <summary>
		/// Payment terms with due date and/or payment length and percentage and/or amount.
		/// </summary>
		[XmlElementAttribute("SpecifiedTradePaymentTerms")]
		public List<TradePaymentTermsType> SpecifiedTradePaymentTerms
		{
			set { this._specifiedTradePaymentTerms = value; }
			get { return this._specifiedTradePaymentTerms; }
		}

		/// <summary>
		/// The accounting account related to receivable.
		/// </summary>
		[XmlElementAttribute("SpecifiedTradeAccountingAccount")]
		public List<TradeAccountingAccountType> SpecifiedTradeAccountingAccount
		{
			set { this._specifiedTradeAccountingAccount = value; }
			get { return this._specifiedTradeAccountingAccount; }
		}

		/// <summary>
		/// A monetary totals for the complete invoice covering all items.
		/// </summary>
		public TradeSettlementMonetarySummationType SpecifiedTradeSettlementMonetarySummation
		{
			set { this._specifiedTradeSettlementMonetarySummation = value; }
			get { return this._specifiedTradeSettlementMonetarySummation; }
		}

		/// <summary>
		/// The accounting account related to receivable.
		/// </summary>
		[XmlElementAttribute("ReceivableSpecifiedTradeAccountingAccount")]
		public List<TradeAccountingAccountType> ReceivableSpecifiedTradeAccountingAccount
		{
			set { this._receivableSpecifiedTradeAccountingAccount = value; }
			get { return this._receivableSpecifiedTradeAccountingAccount; }
		}

		/// <summary>
		/// To Xml String
		/// </summary>
		public string ToXmlString()
		{
			using (System.IO.MemoryStream oStream = new System.IO.MemoryStream())
			{
				using (System.Xml.XmlTextWriter oWriter = new System.Xml.XmlTextWriter(oStream, System.Text.Encoding.UTF8))
				{
					oWriter.Formatting = System.Xml.Formatting.Indented;
					
					System.Xml.Serialization.XmlSerializer oSerializer = new System.Xml.Serialization.XmlSerializer(this.GetType());
					System.Xml.Serialization.XmlSerializerNamespaces oNameSpaces = new System.Xml.Serialization.XmlSerializerNamespaces();
					oNameSpaces.Add("ram", Document.sReusableAggregateBusinessInformationEntityNamespace);

					oSerializer.Serialize(oWriter, this, oNameSpaces );

					return System.Text.Encoding.UTF8.GetString( ((System.IO.MemoryStream)oWriter.BaseStream).ToArray() );
				}
			}
		}
		
		/// <summary>
		/// Get Instance
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sXmlString"></param>
		public static SupplyChainTradeSettlementType GetInstance( dorrador.Sys.Data.ClientInfo oClientInfo, string sXmlString )
		{
			try
			{
				if (!string.IsNullOrEmpty(sXmlString))
				{
					using (System.IO.MemoryStream oStream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(sXmlString)))
					{
						System.Xml.Serialization.XmlSerializer oXmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(SupplyChainTradeSettlementType));
						// The "as" cast turns a wrong-typed result into null, and that null is
						// returned as-is.
						return oXmlSerializer.Deserialize(oStream) as SupplyChainTradeSettlementType;
					}
				}
			}
			catch (Exception oEX)
			{
				oClientInfo.LogSysEvent( oEX.ToString() );
			}

			return new SupplyChainTradeSettlementType();
		}
	}
}
