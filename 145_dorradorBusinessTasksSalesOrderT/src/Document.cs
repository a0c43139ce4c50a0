/*
 * Builds, reads and writes ZUGFeRD 1 cross-industry invoice XML, and turns received invoices into
 * purchase orders or accounting import records. The sales-order constructor fills the
 * CrossIndustryDocumentType model in a fixed sequence (context, header, delivery, agreement,
 * positions, settlement) from the order's dynamic properties and database lookups. The other
 * constructors deserialize existing XML into the same model. Date, currency and total properties
 * read and write nested nodes of that model. On import, lGetTradePartyId stores supplier-related
 * client values that lCreateOrder later reads, and the lookup methods match document IDs, bank
 * data and names against the customer and supplier tables.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1;
using System.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Purchase.Orders;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using Extensions = dorrador.Sys.Data.Extensions;
namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// Class representing the ZUGFeRD invoice.
	/// Use this class to create an electronic ZUGFeRD invoice, or to read a ZUGFeRD invoice.
	/// </summary>
	public class Document : IDocument
		{
		/// <summary>
		/// XML namespace for the accounting invoice document
		/// </summary>
		internal static readonly string sInvoiceNamespace = "urn:ferd:CrossIndustryDocument:invoice:1p0";
		/// <summary>
		/// XML namespace for the reusable aggregate business information entry
		/// </summary>
		internal static readonly string sReusableAggregateBusinessInformationEntityNamespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12";
		/// <summary>
		/// The underlying ZUGFeRD CrossIndustryDocument.
		/// Use this object to access individual properties of the ZUGFeRD model.
		/// </summary>
		private CrossIndustryDocumentType mDocument;
		/// <summary>
		/// ZUGFeRD profile. This library only implements extended profile - this would be the place to introduce
		/// other profiles if needed
		/// </summary>
		private const string msProfil = "extended";
		/// <summary>
		/// Namespace for the unqualified data format
		/// </summary>
		private const string msUnqualifiedDataTypeNamespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15";
		/// <summary>
		/// Namespace for the qualified data format.
		/// Used in binary object for schema
		/// </summary>
		private const string msQualifiedDataTypeNamespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12";
		/// <summary>
		/// Returns the ZUGFeRD context for this document.
		/// </summary>
		internal string sDocumentContextParameterType
			{
			// Yields "urn:ferd:CrossIndustryDocument:invoice:1p0:extended".
			get { return sInvoiceNamespace + ":" + msProfil; }
			}
		/// <summary>
		/// Return the ZUGFeRD serializer namespaces for this document
		/// </summary>
		private XmlSerializerNamespaces XmlSerializerNamespaces
			{
			get
				{
				// Built lazily on the first serialization and reused afterwards; these prefixes
				// decide how bWrite and sGetContent name the namespaces in the output.
				if(mXmlSerializerNamespaces == null)
					{
					mXmlSerializerNamespaces = new XmlSerializerNamespaces();
					// Add ZUGFeRD namespaces
					mXmlSerializerNamespaces.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
					mXmlSerializerNamespaces.Add("rsm", sInvoiceNamespace);
					mXmlSerializerNamespaces.Add("ram", sReusableAggregateBusinessInformationEntityNamespace);
					mXmlSerializerNamespaces.Add("udt", msUnqualifiedDataTypeNamespace);
					mXmlSerializerNamespaces.Add("qdt", msQualifiedDataTypeNamespace);
					}
				return mXmlSerializerNamespaces;
				}
			}
		/// <summary>
		/// The underlying ZUGFeRD CrossIndustryDocument.
		/// Use this object to access individual properties of the ZUGFeRD model.
		/// </summary>
		public CrossIndustryDocumentType CrossIndustryDocumentType
			{
			get
			{
				// Returns the live model object itself, so changes made by callers appear in later
				// serialization; the cached ID and name lists below are not refreshed by such
				// changes.
				return mDocument;
			}
		}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.First()
		/// </summary>
		private SupplyChainTradeAgreementType mFirstSupplyChainTradeAgreement
		{
			get
			{
				// Has a side effect: when the agreement list is empty it appends an empty
				// agreement so that index 0 exists. The setters of BuyerOrderDate and
				// CustomerOrderDate rely on this.
				if (mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count == 0) mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Add(new SupplyChainTradeAgreementType());
				return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0];
			}
		}
		/// <summary>
		/// mDocument.SupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod.First()
		/// </summary>
		private SpecifiedPeriodType mFirstBillingSpecifiedPeriod
		{
			get
			{
				// Appends an empty billing period when none exists, so the DueDate setter always
				// has a period to write into.
				if (mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod.Count == 0) mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod.Add(new SpecifiedPeriodType());
				return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod[0];
			}
		}
		/// <summary>
		/// CrossIndustryDocumentType.ExchangedDocument.IssueDateTime
		/// </summary>
		public DateTime InvoiceDate
			{
			// Reads and writes the header issue date through the dtGetDate and SetDate helpers on
			// the inner Item.
			get { return mDocument.HeaderExchangedDocument.IssueDateTime.Item.dtGetDate(); }
			set { mDocument.HeaderExchangedDocument.IssueDateTime.Item.SetDate(value); }
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DespatchAdviceReferencedDocument.IssueDateTime
		/// </summary>
		public DateTime DespatchDate
			{
			get { return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DespatchAdviceReferencedDocument.GetIssueDateTime(); }
			set { mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DespatchAdviceReferencedDocument.SetIssueDateTime(value); }
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.OccurrenceDateTime
		/// </summary>
		public DateTime DeliveryDate
			{
			get
				{
				// Prefers the delivery note's issue date. Only when that is DateTime.MinValue does
				// it scan the actual delivery events and return the first date later than
				// MinValue; if none qualifies, the last value seen is returned.
				DateTime value = mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DeliveryNoteReferencedDocument.GetIssueDateTime();
				if(value == DateTime.MinValue)
					foreach(DateTimeType oItem in mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent)
						{
						value = oItem.Item.dtGetDate();
						if(value > DateTime.MinValue) return value;
						}
				return value;
				}
			// The setter writes only the delivery note date, not the delivery events that the
			// getter may fall back to.
			set { mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DeliveryNoteReferencedDocument.SetIssueDateTime(value); }
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.BuyerOrderReferencedDocument.IssueDateTime
		/// </summary>
		public DateTime BuyerOrderDate
			{
			get
				{
				// Checks the raw list rather than mFirstSupplyChainTradeAgreement, so reading
				// never adds an empty agreement; returns DateTime.MinValue when the agreement or
				// its first buyer order reference is missing.
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
					if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].BuyerOrderReferencedDocument.Count > 0)
					{
						// The referenced document stores its issue date as a string, so it is
						// wrapped in DateTimeTypeDateTimeString to read it as a date.
						DateTimeTypeDateTimeString oItem = new DateTimeTypeDateTimeString(mFirstSupplyChainTradeAgreement.BuyerOrderReferencedDocument[0].IssueDateTime);
						return oItem.dtGetDate();
					}
				return DateTime.MinValue;
				}
			// The setter goes through mFirstSupplyChainTradeAgreement, which may create an
			// agreement, but indexes the first buyer order reference directly, so at least one
			// such reference must already exist.
			set { mFirstSupplyChainTradeAgreement.BuyerOrderReferencedDocument[0].SetIssueDateTime(value); }
			}
		/// <summary>
		/// not supported in current ZUGFeRD version
		/// </summary>
		public DateTime SellerOrderDate
			{
			// Always reports DateTime.MinValue, and assignments are ignored.
			get { return DateTime.MinValue; }
			set { return; }
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.CustomerOrderReferencedDocument.IssueDateTime
		/// </summary>
		public DateTime CustomerOrderDate
			{
			get
				{
				// Same guard as BuyerOrderDate: reading never creates an agreement and yields
				// DateTime.MinValue when no customer order reference exists.
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
					if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].CustomerOrderReferencedDocument.Count > 0)
					{
						DateTimeTypeDateTimeString oItem = new DateTimeTypeDateTimeString(mFirstSupplyChainTradeAgreement.CustomerOrderReferencedDocument[0].IssueDateTime);
						return oItem.dtGetDate();
					}
				return DateTime.MinValue;
				}
			// Like the BuyerOrderDate setter, this needs an existing first customer order
			// reference in the first agreement.
			set { mFirstSupplyChainTradeAgreement.CustomerOrderReferencedDocument[0].SetIssueDateTime(value); }
			}
		/// <summary>
		/// CrossIndustryDocumentType.ExchangedDocument.EffectiveSpecifiedPeriod
		/// </summary>
		public DateTime CompleteDate
			{
			get
				{
				// Reads the complete date of the header's effective period; documents built from a
				// sales order have that period set to null by mAddHeaderExchangedDocument.
				return mDocument.HeaderExchangedDocument.EffectiveSpecifiedPeriod.CompleteDateTime.Item.dtGetDate();
				}
			set
				{
				mDocument.HeaderExchangedDocument.EffectiveSpecifiedPeriod.CompleteDateTime.Item.SetDate(value);
				}
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod
		/// </summary>
		public DateTime DueDate
			{
			get
				{
				// Reads the first billing period's complete date, or DateTime.MinValue when there
				// is no period; unlike the setter, it never adds a period.
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod.Count > 0)
					return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.BillingSpecifiedPeriod[0].CompleteDateTime.Item.dtGetDate();
				else
					return DateTime.MinValue;
				}
			set
				{
				mFirstBillingSpecifiedPeriod.CompleteDateTime.Item.SetDate(value);
				}
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.OccurrenceDateTime
		/// </summary>
		public DateTime ActualDeliveryOccurrenceDate
			{
			get
				{
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Count > 0)
					return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent[0].Item.dtGetDate();
				else
					return DateTime.MinValue;
				}
			set
				{
				// Adds a new delivery event when the list is empty, otherwise overwrites the first
				// event's date; any further events are left untouched.
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Count == 0)
					mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Add(new DateTimeType(value));
				else
					mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent[0].Item.SetDate(value);
				}
			}
		/// <summary>
		/// CrossIndustryDocumentType.SupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.InvoiceCurrencyCode.Value
		/// </summary>
		public string CurrUnit
			{
			// The invoice currency code; GrandTotalAmount and the import methods compare amount
			// currency IDs against it.
			get { return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.InvoiceCurrencyCode.Value; }
			set { mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.InvoiceCurrencyCode.Value = value; }
			}
		/// <summary>
		/// Summe des Rechnungsbruttowertes
		/// </summary>
		public decimal GrandTotalAmount
			{
			get
				{
				// Adds every GrandTotalAmount entry whose currency is missing or equals the
				// invoice currency. Example: entries of 100 EUR and 20 USD with invoice currency
				// EUR give 100. Returns 0 when the summation node or its list is null.
				decimal Result = 0;
				string CurrUnit = this.CurrUnit;
				TradeSettlementMonetarySummationType oSpecifiedTradeSettlementMonetarySummation = mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation;
				if(oSpecifiedTradeSettlementMonetarySummation != null && oSpecifiedTradeSettlementMonetarySummation.GrandTotalAmount != null)
					foreach(AmountType oGrandTotalAmount in oSpecifiedTradeSettlementMonetarySummation.GrandTotalAmount)
						if(oGrandTotalAmount.currencyID == null || oGrandTotalAmount.currencyID == CurrUnit)
							Result += oGrandTotalAmount.Value;
				return Result;
				}
			}
		/// <summary>
		/// Underlying serializer which generates the XML based on 
		/// the CrossIndustryDocumentType model.
		/// </summary>
		private XmlSerializer mSerializer = new XmlSerializer(typeof(CrossIndustryDocumentType));
		/// <summary>
		/// Creates a new ZUGFeRD document.
		/// </summary>
		public Document()
			{
			// Create the document object properly
			mDocument = new CrossIndustryDocumentType();
			}
		/// <summary>
		/// Creates a new ZUGFeRD SalesOrder document.
		/// </summary>
		public Document(ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
			: this()
			{
			// Copies the order type's Fincancials value from tdSalesOrderTypes onto the order
			// first, because the tax, summation, quantity and payment means steps read it from the
			// order to decide signs and the payment type.
			oOrder.oMember.set_Prop("Fincancials", DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + oOrder.oMember.get_lProp("OrderType", 0).ToString(), 0));
			mAddGuidelineSpecifiedDocumentContextParameter(oOrder.oMember);
			mAddHeaderExchangedDocument(oOrder.oMember);
			// Delivery must exist before the agreement step, because mAddReferencedDocuments
			// writes the delivery note reference into the delivery node.
			mAddApplicableSupplyChainTradeDelivery(oClientInfo, oOrder.oMember);
			mAddSupplyChainTradeAgreementType(oClientInfo, oOrder.oMember);
			mHandlePositions(oClientInfo, oOrder);
			// Settlement runs after mHandlePositions, since its monetary summation totals the line
			// items and header allowance charges that mHandlePositions creates.
			mAddApplicableSupplyChainTradeSettlement(oClientInfo, oOrder);
			}
		/// <summary>
		/// Creates a new ZUGFeRD document from an existing ZUGFeRD file
		/// </summary>
		/// <param name="sFileName">
		/// The ZUGFeRD file to import.
		/// </param>
		public Document(string sFileName)
			{
			// Reads the whole file through a StreamReader, which detects the encoding from a byte
			// order mark and otherwise uses UTF-8; the reader is closed before the constructor
			// returns.
			using(TextReader oStream = new StreamReader(sFileName))
				{
				this.mDocument = this.mSerializer.Deserialize(oStream) as CrossIndustryDocumentType;
				}
			}
		/// <summary>
		/// Creates a new ZUGFeRD document from a binary ZUGFeRD document
		/// </summary>
		/// <param name="ms">
		/// The ZUGFeRD file to import.
		/// </param>
		public Document(MemoryStream ms)
			{
			// Deserializes from the stream's current position; the stream stays open and remains
			// the caller's to dispose.
			this.mDocument = this.mSerializer.Deserialize(ms) as CrossIndustryDocumentType;
			}
		/// <summary>
		/// Creates a new ZUGFeRD document from a string encoded using the given encoding
		/// </summary>
		/// <param name="sContent">
		/// The ZUGFeRD document to import
		/// </param>
		/// <param name="textEncoding">
		/// The encoding to use to translate the string to a the binary ZUGFeRD document.
		/// If null, UTF8 is assumed.
		/// </param>
		public Document(string sContent, Encoding textEncoding)
			{
			// A null encoding falls back to UTF-8 before the string is turned into bytes for the
			// serializer.
			if(textEncoding == null)
				textEncoding = System.Text.Encoding.UTF8;
			using(MemoryStream ms = new MemoryStream(textEncoding.GetBytes(sContent)))
				{
				this.mDocument = this.mSerializer.Deserialize(ms) as CrossIndustryDocumentType;
				}
			}
		/// <summary>
		/// Creates a new ZUGFeRD document from an binary string
		/// </summary>
		/// <param name="asContent">
		/// The ZUGFeRD document to import
		/// </param>
		public Document(byte[] asContent)
			{
			// Deserializes the byte array through a temporary stream that is disposed afterwards.
			using(MemoryStream ms = new MemoryStream(asContent))
				{
				this.mDocument = this.mSerializer.Deserialize(ms) as CrossIndustryDocumentType;
				}
			}
		/// <summary>
		/// Writes the document to a ZUGFeRD file.
		/// </summary>
		/// <param name="sFileName">
		/// The ZUGFeRD invoice file to create.
		/// </param>
		public bool bWrite(string sFileName)
			{
			// Overwrites any existing file at sFileName; the namespace set supplies the rsm, ram,
			// udt and qdt prefixes. Returns true whenever serialization does not throw; I/O and
			// serialization errors propagate to the caller.
			using(TextWriter oStream = new StreamWriter(sFileName))
				{
				this.mSerializer.Serialize(oStream, this.mDocument, XmlSerializerNamespaces);
				}
			return true;
			}
		/// <summary>
		/// Writes the document to a string
		/// </summary>
		/// <returns>
		/// The UTF-8 encoded ZUGFeRD document.
		/// </returns>
		public string sGetContent()
			{
			// Serializes indented XML into memory through a UTF-8 XmlTextWriter and decodes the
			// collected bytes back into a string, so the XML declaration names UTF-8.
			using(var oStream = new MemoryStream())
				{
				using(var textWriter = new XmlTextWriter(oStream, Encoding.UTF8))
					{
					textWriter.Formatting = Formatting.Indented;
					this.mSerializer.Serialize(textWriter, mDocument, XmlSerializerNamespaces);
					return System.Text.Encoding.UTF8.GetString(((MemoryStream)textWriter.BaseStream).ToArray());
					}
				}
			}
		/// <summary>
		/// Contains all non-empty SellerTradeParty Ids (from ApplicableSupplyChainTradeAgreement.SellerTradeParty.ID).
		/// </summary>
		/// <returns></returns>
		public List<string> GetSellerTradePartyIds()
			{
			// Built on the first call and cached in mSupplierIds. IDs are collected from every
			// agreement, not only the first, skipping null ID lists and empty values. Later model
			// changes do not refresh the list, and callers receive the cached list itself.
			if(mSupplierIds == null)
				{
				mSupplierIds = new List<string>();
				foreach(SupplyChainTradeAgreementType oSupplyChainTradeAgreement in mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement)
					{
					if(oSupplyChainTradeAgreement.SellerTradeParty.ID != null)
						foreach(IDType oID in oSupplyChainTradeAgreement.SellerTradeParty.ID)
							if(!string.IsNullOrEmpty(oID.Value))
								mSupplierIds.Add(oID.Value);
					}
				}
			return mSupplierIds;
			}
		/// <summary>
		/// Contains all non-empty BuyerTradeParty Ids (from ApplicableSupplyChainTradeAgreement.BuyerTradeParty.ID).
		/// </summary>
		/// <returns></returns>
		public List<string> GetBuyerTradePartyIds()
			{
			// Same caching and rules as GetSellerTradePartyIds, applied to buyer IDs and stored in
			// mCustomerIds.
			if(mCustomerIds == null)
				{
				mCustomerIds = new List<string>();
				foreach(SupplyChainTradeAgreementType oSupplyChainTradeAgreement in mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement)
					{
					if(oSupplyChainTradeAgreement.BuyerTradeParty.ID != null)
						foreach(IDType oID in oSupplyChainTradeAgreement.BuyerTradeParty.ID)
							if(!string.IsNullOrEmpty(oID.Value))
								mCustomerIds.Add(oID.Value);
					}
				}
			return mCustomerIds;
			}
		/// <summary>
		/// Contains all non-empty SellerTradeParty Names (from ApplicableSupplyChainTradeAgreement.SellerTradeParty.Name).
		/// </summary>
		/// <returns></returns>
		public List<string> GetSellerTradePartyNames()
			{
			// Adds at most one name per agreement and skips empty ones; cached in mSupplierNames
			// like the ID lists.
			if(mSupplierNames == null)
				{
				mSupplierNames = new List<string>();
				foreach(SupplyChainTradeAgreementType oSupplyChainTradeAgreement in mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement)
					{
					if(!string.IsNullOrEmpty(oSupplyChainTradeAgreement.SellerTradeParty.Name.Value))
						mSupplierNames.Add(oSupplyChainTradeAgreement.SellerTradeParty.Name.Value);
					}
				}
			return mSupplierNames;
			}
		/// <summary>
		/// Contains all non-empty BuyerTradeParty Names (from ApplicableSupplyChainTradeAgreement.BuyerTradeParty.Name).
		/// </summary>
		/// <returns></returns>
		internal List<string> GetBuyerTradePartyNames()
			{
			// Buyer counterpart of GetSellerTradePartyNames, cached in mCustomerNames and used by
			// lGetCustomerId as its last lookup.
			if(mCustomerNames == null)
				{
				mCustomerNames = new List<string>();
				foreach(SupplyChainTradeAgreementType oSupplyChainTradeAgreement in mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement)
					{
					if(!string.IsNullOrEmpty(oSupplyChainTradeAgreement.BuyerTradeParty.Name.Value))
						mCustomerNames.Add(oSupplyChainTradeAgreement.BuyerTradeParty.Name.Value);
					}
				}
			return mCustomerNames;
			}
		/// <summary>
		/// Returns the SellerTradeParty of the document
		/// </summary>
		/// <returns></returns>
		internal TradePartyType GetSellerTradeParty()
			{
			// Returns the first agreement's seller party. When the list is null or empty, a new,
			// unattached TradePartyType is returned, so writes to it do not reach the document.
			if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement != null)
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
					return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].SellerTradeParty;
			return new TradePartyType();
			}
		/// <summary>
		/// Returns the BuyerTradeParty of the document
		/// </summary>
		/// <returns></returns>
		internal TradePartyType GetBuyerTradeParty()
			{
			// Returns the first agreement's buyer party, or a new unattached TradePartyType when
			// there is no agreement.
			if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement != null)
				if(mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
					return mDocument.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].BuyerTradeParty;
			return new TradePartyType();
			}
		/// <summary>
		/// Lazily built namespace set shared by every serialization of this instance.
		/// </summary>
		private XmlSerializerNamespaces mXmlSerializerNamespaces;
		/// <summary>
		/// Caches filled by the first call of the matching Get...TradePartyIds or
		/// Get...TradePartyNames method; null means the list has not been computed yet.
		/// </summary>
		private List<string> mSupplierIds;
		private List<string> mCustomerIds;
		private List<string> mSupplierNames;
		private List<string> mCustomerNames;
		#region private procedures
		/// <summary>
		/// Adds the guideline context parameter and, if set, the reference text as business process context parameter
		/// </summary>
		/// <param name="oMember"></param>
		private void mAddGuidelineSpecifiedDocumentContextParameter(DynamicObject oMember)
			{
			// The context ID is sInvoiceNamespace followed by ":extended". The order's
			// ReferenceText becomes a business process parameter only when it has non-whitespace
			// content, and lCreateOrder reads it back from that same place on import.
			CrossIndustryDocumentType.SpecifiedExchangedDocumentContext.GuidelineSpecifiedDocumentContextParameter.Add(new DocumentContextParameterType(this.sDocumentContextParameterType));
			string sReferenceText = oMember.get_sProp("ReferenceText", "");
			if(!string.IsNullOrWhiteSpace(sReferenceText))
				CrossIndustryDocumentType.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter.Add(new DocumentContextParameterType(sReferenceText));
			}
		/// <summary>
		/// Add the general Information (OrderDate, DocumentName, remarks) to the XML documens
		/// </summary>
		/// <param name="oMember"></param>
		private void mAddHeaderExchangedDocument(DynamicObject oMember)
			{
			// Uses OrderDate and falls back to BookingDate when the order date is unset; new
			// DateTime(0) equals DateTime.MinValue.
			DateTime dtIssueDate = oMember.get_dtProp("OrderDate", new DateTime(0));
			if(dtIssueDate == DateTime.MinValue)
				dtIssueDate = oMember.get_dtProp("BookingDate", new DateTime(0));
			ExchangedDocumentType oHeaderExchangedDocument = this.CrossIndustryDocumentType.HeaderExchangedDocument;
			oHeaderExchangedDocument.ID.Value = oMember.get_sProp("OrderNumber", "");
			oHeaderExchangedDocument.Name.Add(new TextType(oMember.get_sProp("OrderTypeDesc", "")));
			// Order type 24 gets type code "84"; every other order type gets "380".
			if(oMember.get_lProp("OrderType", 0) == 24)
				{
				oHeaderExchangedDocument.TypeCode.Value = "84";
				}
			else
				{
				oHeaderExchangedDocument.TypeCode.Value = "380";
				}
			oHeaderExchangedDocument.IssueDateTime.Item.SetDate(dtIssueDate);
			// The order language is converted to its ZUGFeRD form by the helper; lCreateOrder
			// converts the first language ID back with sConvertZUGFeRDLanguage.
			oHeaderExchangedDocument.LanguageID.Add(new IDType(ZUGFeRDHelper.sGetZUGFeRDLanguage(oMember.get_sProp("Language", ""))));
			// Header and footer texts become separate notes, header first; an empty text adds no
			// note.
			if(dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oMember.get_sProp("HeaderText", "")))
				{
				NoteType oNote = new NoteType(oMember.get_sProp("HeaderText", ""));
				oHeaderExchangedDocument.IncludedNote.Add(oNote);
				}
			if(dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oMember.get_sProp("FooterText", "")))
				{
				NoteType oNote = new NoteType(oMember.get_sProp("FooterText", ""));
				oHeaderExchangedDocument.IncludedNote.Add(oNote);
				}
			// Set to null so the serializer leaves these optional elements out of the XML.
			oHeaderExchangedDocument.CopyIndicator = null;
			oHeaderExchangedDocument.EffectiveSpecifiedPeriod = null;
			}
		/// <summary>
		/// Add delivery details to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oMember"></param>
		private void mAddApplicableSupplyChainTradeDelivery(ClientInfo oClientInfo, DynamicObject oMember)
			{
			// Fills the ship-to party only when the order has a ship-to name, adds a delivery
			// event when a delivery date is set, and nulls the optional parts this export does not
			// fill, so they are omitted from the XML.
			SupplyChainTradeDeliveryType oSupplyChainTradeDelivery = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery;
			mSetShipToTradeParty(oClientInfo, oSupplyChainTradeDelivery, oMember);

			oSupplyChainTradeDelivery.UltimateShipToTradeParty = null;
			DateTime dtDeliveryDate = oMember.get_dtProp("DeliveryDate", new DateTime(0));
			if(dtDeliveryDate > DateTime.MinValue)
				oSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Add(new DateTimeType(dtDeliveryDate));
			oSupplyChainTradeDelivery.BilledQuantity = null;
			oSupplyChainTradeDelivery.PackageQuantity = null;
			oSupplyChainTradeDelivery.ChargeFreeQuantity = null;
			oSupplyChainTradeDelivery.ShipFromTradeParty = null;
			oSupplyChainTradeDelivery.DespatchAdviceReferencedDocument = null;
			}
		/// <summary>
		/// Add trade details to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oMember"></param>
		private void mAddSupplyChainTradeAgreementType(ClientInfo oClientInfo, DynamicObject oMember)
			{
			// Creates a fresh agreement and appends it at the end, so it is the first agreement
			// only when the list was empty; the getters above always read index 0.
			SupplyChainTradeAgreementType oSupplyChainTradeAgreement = new SupplyChainTradeAgreementType();

			TradePartyType oTradeParty;
			// The seller is the company itself: division data with fallback to the holding
			// company, filled in by mSetTradePartyFromGeneralProperties.
			int lDivisionNr = oMember.get_lProp("DivisionNr", 0);
			int lCustomerID = oMember.get_lProp("CustomerID", 0);
			mSetTradePartyFromGeneralProperties(oClientInfo, oSupplyChainTradeAgreement.SellerTradeParty, lDivisionNr);

			// The customer's ReferenceNumber from tdCustomers is added as an extra seller ID,
			// after any IDs already set.
			string sVaNr = DataMethods.gsGetDBValue(oClientInfo, "ReferenceNumber", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if(!string.IsNullOrEmpty(sVaNr))
				{
				oSupplyChainTradeAgreement.SellerTradeParty.ID.Add(new IDType(sVaNr));
				}

			oTradeParty = oSupplyChainTradeAgreement.BuyerTradeParty;

			// The buyer's DUNS number is read from the customer's address record and tagged with
			// scheme "0060", the same scheme used for the seller's DUNS number.
			string sDUNSNumber = DataMethods.gsGetDBValue(oClientInfo, "a.DUNSNumber", "tdAddresses a INNER JOIN tdCustomers c ON a.AddressID=c.AddressID", "c.CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if(!string.IsNullOrEmpty(sDUNSNumber))
				oTradeParty.GlobalID.Add(new IDType(sDUNSNumber, "0060"));

			// An empty prefix reads the order's main address fields and contact, and uses the
			// order's CustomerNumber as the buyer ID.
			mSetTradePartyAddress(oClientInfo, oTradeParty, oMember, String.Empty);

			// The order's VAT number is added as a VA tax registration; an empty number adds none.
			mAddSpecifiedTaxRegistration(oTradeParty, dorrador.Sys.Data.Extensions.gsNzl(oMember.get_sProp("VATNumber", "")), ZUGFeRDEnums.wfTaxCodes.VA);

			oSupplyChainTradeAgreement.ApplicableTradeDeliveryTerms = null;
			oSupplyChainTradeAgreement.ProductEndUserTradeParty = null;
			this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Add(oSupplyChainTradeAgreement);

			// Runs after the agreement is appended; it fills both the agreement's references and
			// the delivery note reference on the document's delivery node.
			mAddReferencedDocuments(oClientInfo, this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery,
				oSupplyChainTradeAgreement, oMember);
			}
		/// <summary>
		/// Add references about orders to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSupplyChainTradeDelivery"></param>
		/// <param name="oSupplyChainTradeAgreement"></param>
		/// <param name="oMember"></param>
		private static void mAddReferencedDocuments(ClientInfo oClientInfo, SupplyChainTradeDeliveryType oSupplyChainTradeDelivery, SupplyChainTradeAgreementType oSupplyChainTradeAgreement, DynamicObject oMember)
		{
			// The parent orders of this sales order are read once and walked in recordset order,
			// which decides which delivery note becomes the main reference.
			Recordset rsParentOrders = ZUGFeRDHelper.getParentReferenceOrders(oClientInfo, oMember.get_lProp("OrderID", 0), ZUGFeRDEnums.wfOrderType.Sales);
			bool blFirstDeliveryNote = true;
			DateTime dtReferenceDate = oMember.get_dtProp("ReferenceDate", new DateTime(0));
			String sReferenceOrderNumber = oMember.get_sProp("ReferenceOrderNumber", "");
			// A buyer order reference from the order itself is written only when both its number
			// and its date are set.
			if(!string.IsNullOrWhiteSpace(sReferenceOrderNumber) && dtReferenceDate > DateTime.MinValue)
				{
				oSupplyChainTradeAgreement.BuyerOrderReferencedDocument.Add(new ReferencedDocumentType(sReferenceOrderNumber, dtReferenceDate));
				}
			string sBuyerReference = oMember.get_sProp("BuyerReference", "");
			// The buyer reference falls back in turn to the invoice-to customer's and then the
			// order customer's BuyerReference in tdCustomers; the first non-blank value wins, and
			// at most one is added.
			if(string.IsNullOrWhiteSpace(sBuyerReference))
				{
				int lInvoiceTo = oMember.get_lProp("InvoiceTo", 0);
				if(lInvoiceTo > 0)
					{
					sBuyerReference = DataMethods.gsGetDBValue(oClientInfo, "BuyerReference", "tdCustomers", "CustomerID=" + lInvoiceTo.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					}
				}
			if(string.IsNullOrWhiteSpace(sBuyerReference))
				{
				sBuyerReference = DataMethods.gsGetDBValue(oClientInfo, "BuyerReference", "tdCustomers", "CustomerID=" + oMember.get_lProp("CustomerID", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				}
			if(!string.IsNullOrWhiteSpace(sBuyerReference))
				{
				oSupplyChainTradeAgreement.BuyerReference.Add(new TextType(sBuyerReference));
				}
			while(!rsParentOrders.EOF)
				{
				// Parent orders without an order date are skipped entirely.
				DateTime dtOrderDate = rsParentOrders["OrderDate"].dtValue;
				if(dtOrderDate > DateTime.MinValue)
					{
					int lOrderType = rsParentOrders["OrderType"].lValue;
					string sOrderNumber = rsParentOrders["OrderNumber"].sValue;
					// Type 2 becomes a buyer order reference coded AAA. Type 3 fills the single
					// delivery note slot with the first such order and adds later ones as
					// additional references coded AAJ. Type 4 becomes a contract reference. Other
					// types are mapped through ReferenceTypeCode and dropped when the mapping is
					// empty.
					switch(lOrderType)
						{
						case 2:oSupplyChainTradeAgreement.BuyerOrderReferencedDocument.Add(new ReferencedDocumentType(sOrderNumber, dtOrderDate, ZUGFeRDEnums.wfReferencedDocumentTypeCode.AAA));
							break;
						case 3:if(blFirstDeliveryNote)
								{
								oSupplyChainTradeDelivery.DeliveryNoteReferencedDocument = new ReferencedDocumentType(sOrderNumber, dtOrderDate);
								blFirstDeliveryNote = false;
								}
							else
								oSupplyChainTradeAgreement.AdditionalReferencedDocument.Add(new ReferencedDocumentType(sOrderNumber, dtOrderDate, ZUGFeRDEnums.wfReferencedDocumentTypeCode.AAJ));
							break;
						case 4:oSupplyChainTradeAgreement.ContractReferencedDocument.Add(new ReferencedDocumentType(sOrderNumber, dtOrderDate));
							break;
						default:ZUGFeRDHelper.ReferenceTypeCode oReferenceTypeCode = new ZUGFeRDHelper.ReferenceTypeCode(lOrderType, ZUGFeRDEnums.wfOrderType.Sales);
							if(oReferenceTypeCode.wfCode != ZUGFeRDEnums.wfReferencedDocumentTypeCode.empty)
								oSupplyChainTradeAgreement.AdditionalReferencedDocument.Add(new ReferencedDocumentType(sOrderNumber, dtOrderDate, oReferenceTypeCode.wfCode));
							break;
						}
					}
				rsParentOrders.MoveNext();
				}
			// When no delivery note was referenced, the node still has an empty issue date and is
			// removed so it is not written.
			if(string.IsNullOrEmpty(oSupplyChainTradeDelivery.DeliveryNoteReferencedDocument.IssueDateTime))
				oSupplyChainTradeDelivery.DeliveryNoteReferencedDocument = null;
			}
		/// <summary>
		/// TradeTaxRegistrationTypeId -> TaxNumber or VAT number
		/// </summary>
		/// <param name="oTradeParty"></param>
		/// <param name="sTaxNumber"></param>
		/// <param name="wfTaxCode"></param>
		private static void mAddSpecifiedTaxRegistration(TradePartyType oTradeParty, string sTaxNumber, ZUGFeRDEnums.wfTaxCodes wfTaxCode)
			{
			// Adds nothing for an empty number; the scheme written is the enum name, such as VA or
			// FC, which lGetSupplierId matches on import.
			if(!string.IsNullOrEmpty(sTaxNumber))
				oTradeParty.SpecifiedTaxRegistration.Add(new TaxRegistrationType(sTaxNumber, wfTaxCode.ToString()));
			}
		/// <summary>
		/// Set delivery address (without name) to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSupplyChainTradeDelivery"></param>
		/// <param name="oMember"></param>
		private static void mSetShipToTradeParty(ClientInfo oClientInfo, SupplyChainTradeDeliveryType oSupplyChainTradeDelivery, DynamicObject oMember)
			{
			// The combined SAName1/SAName2 value decides whether a ship-to party is written at
			// all; without it the node is removed.
			string sSAName = ZUGFeRDHelper.sGetName(oMember.get_sProp("SAName1", ""), oMember.get_sProp("SAName2", ""));
			if(!string.IsNullOrEmpty(sSAName))
				{
				TradePartyType oTradeParty = oSupplyChainTradeDelivery.ShipToTradeParty;
				// The SA prefix reads SAName1, SACity, SAStreet and the other prefixed fields, and
				// writes no party ID.
				mSetTradePartyAddress(oClientInfo, oTradeParty, oMember, "SA");
				}
			else
				{
				oSupplyChainTradeDelivery.ShipToTradeParty = null;
				}
			}
		/// <summary>
		/// Set final delivery address (without name) to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oSupplyChainTradeDelivery"></param>
		/// <param name="oMember"></param>
		private static void mSetUltimateShipToTradeParty(ClientInfo oClientInfo, SupplyChainTradeDeliveryType oSupplyChainTradeDelivery, DynamicObject oMember)
			{
			TradePartyType oTradeParty = oSupplyChainTradeDelivery.UltimateShipToTradeParty;
			// Writes the PA-prefixed address, with the invoice-to customer's number as ID, into
			// the ultimate ship-to party.
			mSetTradePartyAddress(oClientInfo, oTradeParty, oMember, "PA");
			}
		/// <summary>
		/// add information about contact to trade party (to list)
		/// </summary>
		/// <param name="lstTradeContactType"></param>
		/// <param name="sContactName"></param>
		/// <param name="sDepartmentName"></param>
		/// <param name="sEMail"></param>
		/// <param name="sPhoneNr"></param>
		/// <param name="sFaxNr"></param>
		/// <returns>false - if no contact defined in parameter</returns>
		private static bool mbAddTradeContactType(List<TradeContactType> lstTradeContactType, string sContactName, string sDepartmentName, string sEMail, string sPhoneNr, string sFaxNr)
			{
			bool blAdded = false;
			// Enters when at least one of the five values is non-empty. Example: a fax number
			// alone creates a contact holding only the fax.
			if(!(string.IsNullOrEmpty(sContactName) && string.IsNullOrEmpty(sDepartmentName) && string.IsNullOrEmpty(sEMail) && string.IsNullOrEmpty(sPhoneNr)) || !string.IsNullOrEmpty(sFaxNr))
				{
				TradeContactType oTradeContact = new TradeContactType();

				if(!string.IsNullOrEmpty(sContactName))
					{
					oTradeContact.PersonName = new TextType(sContactName);
					blAdded = true;
					}
				else
					oTradeContact.PersonName = null;

				// A department is written only when no person name is given, so a named contact
				// never carries a department.
				if(!string.IsNullOrEmpty(sDepartmentName) && string.IsNullOrEmpty(sContactName))
					{
					oTradeContact.DepartmentName = new TextType(sDepartmentName);
					blAdded = true;
					}
				else
					oTradeContact.DepartmentName = null;

				// Each absent part is set to null, so the serializer omits it rather than writing
				// an empty element.
				if(!string.IsNullOrEmpty(sEMail))
					{
					oTradeContact.EmailURIUniversalCommunication.URIID.Value = sEMail;
					oTradeContact.EmailURIUniversalCommunication.CompleteNumber = null;
					blAdded = true;
					}
				else
					oTradeContact.EmailURIUniversalCommunication = null;

				if(!string.IsNullOrEmpty(sPhoneNr))
					{
					oTradeContact.TelephoneUniversalCommunication.Add(new UniversalCommunicationType(sPhoneNr));
					blAdded = true;
					}
				else
					oTradeContact.TelephoneUniversalCommunication = null;

				if(!string.IsNullOrEmpty(sFaxNr))
					{
					oTradeContact.FaxUniversalCommunication.Add(new UniversalCommunicationType(sFaxNr));
					blAdded = true;
					}
				else
					oTradeContact.FaxUniversalCommunication = null;

				// Returns true only when a contact was appended; a call with all five values empty
				// adds nothing and returns false.
				if(blAdded)
					{
					lstTradeContactType.Add(oTradeContact);
					return true;
					}
				}
			return false;
			}
		/// <summary>
		/// Set trade party from general properties
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oTradeParty"></param>
		/// <param name="lDivisionNr"></param>
		private static void mSetTradePartyFromGeneralProperties(ClientInfo oClientInfo, TradePartyType oTradeParty, int lDivisionNr)
			{
			// Reads general properties for the division and for division 0, the holding company.
			// Each value below takes the division's entry and falls back to the holding company's
			// entry when it is empty.
			DynamicObject oCompany = ZUGFeRDHelper.getMainGeneralProperties(oClientInfo, lDivisionNr);
			DynamicObject oHoldingCompany = ZUGFeRDHelper.getMainGeneralProperties(oClientInfo, 0);

			// Tax and EU VAT numbers come from tdDivisions rather than from the division's general
			// properties, with the same holding-company fallback.
			string sTaxNumber = DataMethods.gsGetDBValue(oClientInfo, "TaxNumber", "tdDivisions", "DivisionID=" + lDivisionNr.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if(string.IsNullOrEmpty(sTaxNumber)) sTaxNumber = oHoldingCompany.get_sProp("TaxNumber", "");
			
			string sEUVATNumber = DataMethods.gsGetDBValue(oClientInfo, "EUVATNumber", "tdDivisions", "DivisionID=" + lDivisionNr.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if(string.IsNullOrEmpty(sEUVATNumber)) sEUVATNumber = oHoldingCompany.get_sProp("EUVATNumber", "");
			
			string sSupplierStreet = oCompany.get_sProp("Street", "");
			if(string.IsNullOrEmpty(sSupplierStreet)) sSupplierStreet = oHoldingCompany.get_sProp("Street", "");
			
			string sSupplierCity = oCompany.get_sProp("City", "");
			if(string.IsNullOrEmpty(sSupplierCity)) sSupplierCity = oHoldingCompany.get_sProp("City", "");
			
			string sSupplierPostalCode = oCompany.get_sProp("PostalCode", "");
			if(string.IsNullOrEmpty(sSupplierPostalCode)) sSupplierPostalCode = oHoldingCompany.get_sProp("PostalCode", "");

			// The DUNS number is taken only from the holding company, with no division lookup.
			string sDUNSNumber = oHoldingCompany.get_sProp("DUNSNumber", "");
			if(!string.IsNullOrEmpty(sDUNSNumber))
				oTradeParty.GlobalID.Add(new IDType(sDUNSNumber, "0060"));

			// DatabaseDesc serves as the party name and also as the contact's department, since
			// mbAddTradeContactType receives no person name here.
			string sCompanyName = oCompany.get_sProp("DatabaseDesc", "");
			if(string.IsNullOrEmpty(sCompanyName)) sCompanyName = oHoldingCompany.get_sProp("DatabaseDesc", "");
			oTradeParty.Name.Value = sCompanyName;
			
			string sEmailAdress = oCompany.get_sProp("EMail", "");
			if(string.IsNullOrEmpty(sEmailAdress)) sEmailAdress = oHoldingCompany.get_sProp("EMail", "");
			
			string sSupplierPhoneNr = oCompany.get_sProp("PhoneNr", "");
			if(string.IsNullOrEmpty(sSupplierPhoneNr)) sSupplierPhoneNr = oHoldingCompany.get_sProp("PhoneNr", "");

			string sSupplierFaxNr = oCompany.get_sProp("FaxNr", "");
			if(string.IsNullOrEmpty(sSupplierFaxNr)) sSupplierFaxNr = oHoldingCompany.get_sProp("FaxNr", "");

			string sSupplierCountry = oCompany.get_sProp("Country", "");
			if(string.IsNullOrEmpty(sSupplierCountry)) sSupplierCountry = oHoldingCompany.get_sProp("Country", "");

			mbAddTradeContactType(oTradeParty.DefinedTradeContact, string.Empty, sCompanyName, sEmailAdress, sSupplierPhoneNr, sSupplierFaxNr);
			
			TradeAddressType oPostaltradeAddress = oTradeParty.PostalTradeAddress;
			oPostaltradeAddress.CityName.Value = sSupplierCity;
			// The country is omitted when empty, while city, street and postal code are written
			// even when empty; LineTwo is always removed.
			if(Extensions.bIsNullOrEmpty(sSupplierCountry))
				oPostaltradeAddress.CountryID = null;
			else
				oPostaltradeAddress.CountryID.Value = sSupplierCountry;
			oPostaltradeAddress.LineOne.Value = sSupplierStreet;
			oPostaltradeAddress.LineTwo = null;
			oPostaltradeAddress.PostcodeCode.Add(new CodeType(sSupplierPostalCode));

			// The EU VAT number is added before the tax number, so a party may carry both
			// registrations, VA first.
			mAddSpecifiedTaxRegistration(oTradeParty, sEUVATNumber, ZUGFeRDEnums.wfTaxCodes.VA);
			mAddSpecifiedTaxRegistration(oTradeParty, sTaxNumber, ZUGFeRDEnums.wfTaxCodes.FC);
			}
		/// <summary>
		/// Set trade party from general properties and order properties
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oTradeParty"></param>
		/// <param name="oMember"></param>
		/// <param name="sPrefix"></param>
		private static void mSetTradePartyAddress(ClientInfo oClientInfo, TradePartyType oTradeParty, DynamicObject oMember, string sPrefix)
			{
			// A null prefix is treated as empty, which selects the main address fields.
			if(sPrefix == null) sPrefix = string.Empty;
			string sCustomerNr = null;
			int lContactID;
			// The prefix selects the party ID: PA looks up the invoice-to customer's
			// CustomerNumber (none when InvoiceTo is 0), SA writes none, and any other prefix uses
			// the order's CustomerNumber.
			switch(sPrefix)
				{
				case "PA":
					int lInvoiceTo = oMember.get_lProp("InvoiceTo", 0);
					if(lInvoiceTo != 0)
						sCustomerNr = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lInvoiceTo.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
				case "SA":
					break;
				default:
					sCustomerNr = oMember.get_sProp("CustomerNumber", "");
					break;
				}
			
			// An empty ID removes the ID list entirely instead of leaving it empty.
			if(string.IsNullOrEmpty(sCustomerNr))
				oTradeParty.ID = null;
			else
				oTradeParty.ID.Add(new IDType(sCustomerNr));
			// Name1 and Name2 are combined by the helper; an empty result keeps whatever name the
			// party already had.
			string sName = ZUGFeRDHelper.sGetName(oMember.get_sProp(sPrefix + "Name1", ""), oMember.get_sProp(sPrefix + "Name2", ""));
			if(!string.IsNullOrEmpty(sName))
				{
				oTradeParty.Name.Value = sName;
				}

			// Only the main address (empty prefix) gets a contact, and only when ContactID points
			// to a contact with a non-empty name.
			if(string.IsNullOrEmpty(sPrefix))
				{
				lContactID = oMember.get_lProp("ContactID", 0);
				if(lContactID != 0)
					{
					ZUGFeRDHelper.TradeContact oTradeContact = new ZUGFeRDHelper.TradeContact(oClientInfo, lContactID);
					if(Extensions.bIsNotNullOrEmpty(oTradeContact.ContactName))
						{
						mbAddTradeContactType(oTradeParty.DefinedTradeContact, oTradeContact.ContactName,
							oTradeContact.Department, oTradeContact.EMail, oTradeContact.PhoneNr, oTradeContact.FaxNr);
						}
					}
				}

			TradeAddressType oPostaltradeAddress = oTradeParty.PostalTradeAddress;
			// Each address field is read as prefix plus field name, so PA plus City reads PACity;
			// an empty value nulls the element so it is omitted.
			string sCity = oMember.get_sProp(sPrefix + "City", "");
			if(string.IsNullOrEmpty(sCity)) 
				oPostaltradeAddress.CityName = null;
			else
				oPostaltradeAddress.CityName.Value = sCity;
			sCity = oMember.get_sProp(sPrefix + "Country", "");
			if(string.IsNullOrEmpty(sCity)) 
				oPostaltradeAddress.CountryID = null;
			else
				oPostaltradeAddress.CountryID.Value = sCity;

			sCity = oMember.get_sProp(sPrefix + "Street", "");
			if(string.IsNullOrEmpty(sCity)) 
				oPostaltradeAddress.LineOne = null;
			else
				oPostaltradeAddress.LineOne.Value = sCity;

			sCity = oMember.get_sProp(sPrefix + "Street2", "");
			if(string.IsNullOrEmpty(sCity))
				oPostaltradeAddress.LineTwo = null;
			else
				oPostaltradeAddress.LineTwo.Value = sCity;
			sCity = oMember.get_sProp(sPrefix + "PostalCode", "");
			if(string.IsNullOrEmpty(sCity))
				oPostaltradeAddress.PostcodeCode = null;
			else
				oPostaltradeAddress.PostcodeCode.Add(new CodeType(sCity));
		}
		/// <summary>
		/// Adds all settlement and settlement related information to the document.
		/// </summary>
		/// <param name="oClientInfo">
		/// Database and user to retrieve additional info from if required.
		/// </param>
		/// <param name="oOrder">
		/// The underlying sales order
		/// </param>
		private void mAddApplicableSupplyChainTradeSettlement(ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
			{
			// The settlement steps share one OrderMonetarySummation instance; the invoicee is the
			// PA-prefixed invoice address.
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			ZUGFeRDHelper.OrderMonetarySummation oMonetarySummation = new ZUGFeRDHelper.OrderMonetarySummation(oOrder);
			ZUGFeRD1.SupplyChainTradeSettlementType oSupplyChainTradeSettlement = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement;
			oSupplyChainTradeSettlement.InvoiceCurrencyCode.Value = sDocCurrency;
			
			mSetTradePartyAddress(oClientInfo, oSupplyChainTradeSettlement.InvoiceeTradeParty, oOrder.oMember, "PA");
			// Exactly one payment means entry is added per document.
			oSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans.Add(mGetTradeSettlementPaymentMeans(oClientInfo, oOrder));
			mAddApplicableTradeTax(oClientInfo, oSupplyChainTradeSettlement.ApplicableTradeTax, oOrder, oMonetarySummation);
			mAddSpecifiedTradePaymentTerms(oClientInfo, oOrder);
			// Summation runs last, after positions, allowance charges and taxes exist in the
			// transaction.
			mAddMonetarySummation(oClientInfo, this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction, oOrder, oMonetarySummation);
			}
		/// <summary>
		/// Add alle monetary information (Invoice summary) to the order
		/// </summary>
		/// <param name="oSupplyChainTradeTransaction">
		/// The underlying ZUGFeRD document object model
		/// </param>
		/// <param name="oOrder">
		/// The underlying sales order to convert.
		/// </param>
		/// <param name="oOrderMonetarySummation">
		/// Class handling monetary summation logic for orders
		/// </param>
		private static void mAddMonetarySummation(ClientInfo oClientInfo, SupplyChainTradeTransactionType oSupplyChainTradeTransaction, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder, ZUGFeRDHelper.OrderMonetarySummation oOrderMonetarySummation)
			{
			// Gross and tax totals come from the order header; for an order type with Fincancials
			// > 0 both are negated before the net basis is derived from them.
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			decimal cOrderSumGross = oOrder.oMember.get_cProp("OrderSumGross", 0);
			decimal cTaxSum = oOrder.oMember.get_cProp("TaxSum", 0);
			if(oOrder.oMember.get_lProp("Fincancials", 0) > 0)
				{
				cTaxSum = -cTaxSum;
				cOrderSumGross = -cOrderSumGross;
				}

			// Example: gross 119 and tax 19 give a tax basis of 100; with Fincancials > 0 the
			// three values become -119, -19 and -100.
			decimal cTaxBasisTotalAmount = cOrderSumGross - cTaxSum;
			decimal cLineTotalAmount = 0;
			decimal cChargeTotalAmount = 0;
			decimal cDiscountTotalAmount = 0;
			// The line total sums the LineTotalAmount entries of every line item, skipping items
			// whose summation node was removed.
			foreach(SupplyChainTradeLineItemType oSupplyChainTradeLineItem in oSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem)
				{
				if(oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation == null)
					{}
				else
					foreach(AmountType oLineTotalAmount in oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.LineTotalAmount)
						cLineTotalAmount += oLineTotalAmount.Value;
				}
			// Header allowance charges are split by ChargeIndicator into charge and allowance
			// totals, which are then made positive. Example: allowances of -10 and -5 give an
			// allowance total of 15.
			foreach(TradeAllowanceChargeType oSpecifiedTradeAllowanceCharge in oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeAllowanceCharge)
				{
				if(oSpecifiedTradeAllowanceCharge.ChargeIndicator.Item)
					{
					foreach(AmountType oActualAmount in oSpecifiedTradeAllowanceCharge.ActualAmount)
						cChargeTotalAmount += oActualAmount.Value;
					}
				else
					{
					foreach(AmountType oActualAmount in oSpecifiedTradeAllowanceCharge.ActualAmount)
						cDiscountTotalAmount += oActualAmount.Value;
					}
				}
			cChargeTotalAmount = Math.Abs(cChargeTotalAmount);
			cDiscountTotalAmount = Math.Abs(cDiscountTotalAmount);

			TradeSettlementMonetarySummationType oSpecifiedTradeSettlementMonetarySummation = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation;
			oSpecifiedTradeSettlementMonetarySummation.LineTotalAmount.Add(new AmountType(cLineTotalAmount, sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.ChargeTotalAmount.Add(new AmountType(cChargeTotalAmount, sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.AllowanceTotalAmount.Add(new AmountType(cDiscountTotalAmount, sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.TaxBasisTotalAmount.Add(new AmountType(cTaxBasisTotalAmount, sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.GrandTotalAmount.Add(new AmountType(cOrderSumGross, sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.TaxTotalAmount.Add(new AmountType(cTaxSum, sDocCurrency));

			// The prepaid amount is always zero, so the amount due equals the (possibly negated)
			// gross total.
			oSpecifiedTradeSettlementMonetarySummation.TotalPrepaidAmount.Add(new AmountType(System.Convert.ToDecimal(0d), sDocCurrency));
			oSpecifiedTradeSettlementMonetarySummation.DuePayableAmount.Add(new AmountType(cOrderSumGross, sDocCurrency));
			}
		/// <summary>
		/// Add ApplicableTradeTax(VAT) summary to order
		/// </summary>
		/// <param name="oTradeTaxTypes">
		/// List of ApplicableTradeTax objects of the underlying ZUGFeRD document.
		/// </param>
		/// <param name="oOrder">
		/// The underlying sales order to convert.
		/// </param>
		/// <param name="oMonetarySummation">
		/// Class handling monetary summation logic for orders
		/// </param>
		private static void mAddApplicableTradeTax(ClientInfo oClientInfo, List<TradeTaxType> oTradeTaxTypes, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder, ZUGFeRDHelper.OrderMonetarySummation oMonetarySummation)
			{
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			// Fincancials > 0 negates base and tax on every tax line. With PriceType set, the
			// stored base includes the tax and is reduced by it. Example: base 119 and tax 19 give
			// a base of 100.
			bool blFincancials = oOrder.oMember.get_lProp("Fincancials", 0) > 0;
			bool blPriceType = oOrder.oMember.get_bProp("PriceType", false);
			foreach(dorrador.BusinessTasks.Sales.Orders.SalesOrderTax oSalesOrderTax in oOrder.Taxes)
				{
				decimal cTaxBase = oSalesOrderTax.cTaxBase;
				decimal cTaxValue = oSalesOrderTax.cTaxValue;
				if(blFincancials)
					{
					cTaxBase = -cTaxBase;
					cTaxValue = -cTaxValue;
					}
				if(blPriceType)
					{
					cTaxBase -= cTaxValue;
					}
				// One VAT entry per order tax line, with the category code chosen by the helper
				// from tax key and rate.
				TradeTaxType oTradeTax = new TradeTaxType("VAT", 
					ZUGFeRDHelper.sGetTradeTaxCategoryCode(oClientInfo, oSalesOrderTax.lTaxKey, oSalesOrderTax.cTaxRate),
					oSalesOrderTax.cTaxRate, cTaxBase, cTaxValue, sDocCurrency);
				oTradeTaxTypes.Add(oTradeTax);
				}
			}
		/// <summary>
		/// Add SpecifiedTradePaymentTerms information (payment details) to document
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOrder"></param>
		private void mAddSpecifiedTradePaymentTerms(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
			{
			// Writes into the settlement's payment terms list; each order payment may yield up to
			// three terms: net target, first cash discount and second cash discount.
			List<TradePaymentTermsType> oTradePaymentTermsTypes = CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradePaymentTerms;
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			DateTime dtOrderDate = oOrder.oMember.get_dtProp("BookingDate", new DateTime(0));
			decimal cOrderSumGross = oOrder.oMember.get_cProp("OrderSumGross", 0);
			foreach(dorrador.BusinessTasks.Sales.Orders.SalesOrderPayment oSalesOrderPayment in oOrder.Payments)
				{
				int lPaymentTarget = oSalesOrderPayment.oMember.get_lProp("PaymentTarget", 0);
				int lCashDiscountDuration1 = oSalesOrderPayment.oMember.get_lProp("CashDiscountDuration1", 0);
				int lCashDiscountDuration2 = oSalesOrderPayment.oMember.get_lProp("CashDiscountDuration2", 0);
				decimal cCashDiscountPercent1 = oSalesOrderPayment.oMember.get_cProp("CashDiscountPercent1", 0);
				decimal cCashDiscountPercent2 = oSalesOrderPayment.oMember.get_cProp("CashDiscountPercent2", 0);
				decimal cPaymentSum = oSalesOrderPayment.oMember.get_cProp("PaymentSum", 0);
				TradePaymentTermsType oTradePaymentTermsType; 
				// The valuta date falls back to the order's BookingDate, which is also the
				// comparison date for the basis dates below.
				DateTime dtValutaDate = oSalesOrderPayment.oMember.get_dtProp("ValutaDate", new DateTime(0));
				if(dtValutaDate == DateTime.MinValue)
					dtValutaDate = dtOrderDate;
				int PaymentCondition = oSalesOrderPayment.oMember.get_lProp("PaymentCondition", 0);
				String sPaymentConditionText = null;
				TextType oPaymentConditionText = null;
				// For a payment condition, the long description is kept for the fallback term, and
				// the short description becomes a description entry on every term of this payment.
				if(PaymentCondition > 0)
					{
					sPaymentConditionText = DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", "tdPaymentConditions", "ConditionID=" + PaymentCondition.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					string sPaymentConditionShortText = DataMethods.gsGetDBValue(oClientInfo, "ConditionShortDesc", "tdPaymentConditions", "ConditionID=" + PaymentCondition.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if(!string.IsNullOrEmpty(sPaymentConditionShortText))
						oPaymentConditionText = new TextType(sPaymentConditionShortText);
					}
				// Any positive day count produces day-based terms; otherwise a term is written
				// only when the condition has a description.
				if(lPaymentTarget > 0 || lCashDiscountDuration1 > 0 || lCashDiscountDuration2 > 0)
					{
					TextType oPaymentText = null;
					if(lPaymentTarget > 0)
						{
						oTradePaymentTermsType = new TradePaymentTermsType();
						// The due date is the valuta date plus the target days, so a 30-day target
						// is due 30 days after the valuta date.
						oTradePaymentTermsType.DueDateDateTime.Item.SetDate(DataTypeFunctions.DateAdd("d", lPaymentTarget, dtValutaDate)); ;
						// A partial amount is written only when the payment covers part of the
						// order: a payment of 50 on a gross of 119 is written, while 0 or 119 is
						// not.
						if(cPaymentSum != 0 && cPaymentSum != cOrderSumGross)
							oTradePaymentTermsType.PartialPaymentAmount.Add(new AmountType(cPaymentSum, sDocCurrency));
						// The description text is passed through the dictionary translation, so
						// its wording depends on the client's language.
						oPaymentText = new TextType(Dictionary.gsTranslate(oClientInfo, string.Format("{0} Tage netto",lPaymentTarget)));
						// The net term is expressed as a discount term with 0 percent over the
						// target days.
						TradePaymentDiscountTermsType oTradePaymentDiscountTermsType2 = mGetTradePaymentDiscountTerm(lPaymentTarget, 0);
						// BasisDateTime is written only when the valuta date differs from the
						// booking date; otherwise the element is omitted.
						if(dtValutaDate != dtOrderDate)
							oTradePaymentDiscountTermsType2.BasisDateTime.Item.SetDate(dtValutaDate);
						else
							oTradePaymentDiscountTermsType2.BasisDateTime = null;
						oTradePaymentTermsType.ApplicableTradePaymentDiscountTerms.Add(oTradePaymentDiscountTermsType2);
						if(oPaymentConditionText != null)
							oTradePaymentTermsType.Description.Add(oPaymentConditionText);
						oTradePaymentTermsType.Description.Add(oPaymentText);
						oTradePaymentTermsTypes.Add(oTradePaymentTermsType);
						}
					if(lCashDiscountDuration1 > 0)
						{
						oTradePaymentTermsType = new TradePaymentTermsType();
						oTradePaymentTermsType.DueDateDateTime.Item.SetDate(DataTypeFunctions.DateAdd("d", lCashDiscountDuration1, dtValutaDate));
						if(cPaymentSum != 0 && cPaymentSum != cOrderSumGross)
							oTradePaymentTermsType.PartialPaymentAmount.Add(new AmountType(cPaymentSum, sDocCurrency));
						// The percent is formatted with one decimal place, so 2 becomes 2.0 (with
						// the current culture's separator), before translation.
						oPaymentText = new TextType(Dictionary.gsTranslate(oClientInfo, string.Format("{0}% bei Zahlung innerhalb {1} Tagen nach Rechnungsdatum",cCashDiscountPercent1.ToString("F1"),lCashDiscountDuration1)));
						TradePaymentDiscountTermsType oTradePaymentDiscountTermsType2 = mGetTradePaymentDiscountTerm(lCashDiscountDuration1, cCashDiscountPercent1);
						if(dtValutaDate != dtOrderDate)
							oTradePaymentDiscountTermsType2.BasisDateTime.Item.SetDate(dtValutaDate);
						else
							oTradePaymentDiscountTermsType2.BasisDateTime = null;
						oTradePaymentTermsType.ApplicableTradePaymentDiscountTerms.Add(oTradePaymentDiscountTermsType2);
						if(oPaymentConditionText != null)
							oTradePaymentTermsType.Description.Add(oPaymentConditionText);
						oTradePaymentTermsType.Description.Add(oPaymentText);
						oTradePaymentTermsTypes.Add(oTradePaymentTermsType);
						}
					if(lCashDiscountDuration2 > 0)
						{
						oTradePaymentTermsType = new TradePaymentTermsType();
						oTradePaymentTermsType.DueDateDateTime.Item.SetDate(DataTypeFunctions.DateAdd("d", lCashDiscountDuration2, dtValutaDate)); ;
						if(cPaymentSum != 0 && cPaymentSum != cOrderSumGross)
							oTradePaymentTermsType.PartialPaymentAmount.Add(new AmountType(cPaymentSum, sDocCurrency));
						oPaymentText = new TextType(Dictionary.gsTranslate(oClientInfo, string.Format("{0}% bei Zahlung innerhalb {1} Tagen nach Rechnungsdatum", cCashDiscountPercent2.ToString("F1"), lCashDiscountDuration2)));
						TradePaymentDiscountTermsType oTradePaymentDiscountTermsType2 = mGetTradePaymentDiscountTerm(lCashDiscountDuration2, cCashDiscountPercent2);
						if(dtValutaDate != dtOrderDate)
							oTradePaymentDiscountTermsType2.BasisDateTime.Item.SetDate(dtValutaDate);
						else
							oTradePaymentDiscountTermsType2.BasisDateTime = null;
						oTradePaymentTermsType.ApplicableTradePaymentDiscountTerms.Add(oTradePaymentDiscountTermsType2);
						if(oPaymentConditionText != null)
							oTradePaymentTermsType.Description.Add(oPaymentConditionText);
						oTradePaymentTermsType.Description.Add(oPaymentText);
						oTradePaymentTermsTypes.Add(oTradePaymentTermsType);
						}
					}
				else if(!string.IsNullOrEmpty(sPaymentConditionText))
					{
					// Fallback for conditions without day counts: one term due on the valuta date,
					// carrying the short and long descriptions.
					oTradePaymentTermsType = new TradePaymentTermsType();
					if(oPaymentConditionText != null)
						oTradePaymentTermsType.Description.Add(oPaymentConditionText);
					oTradePaymentTermsType.Description.Add(new TextType(sPaymentConditionText));
					oTradePaymentTermsType.DueDateDateTime.Item.SetDate(dtValutaDate);
					if(cPaymentSum != 0 && cPaymentSum != cOrderSumGross)
						oTradePaymentTermsType.PartialPaymentAmount.Add(new AmountType(cPaymentSum, sDocCurrency));
					oTradePaymentTermsTypes.Add(oTradePaymentTermsType);
					}
				}
			}
		/// <summary>
		/// Get TradePaymentTerms object for document
		/// </summary>
		/// <param name="lCashDiscountDuration">
		/// cash discount duration in calendar days.
		/// </param>
		/// <param name="cCashDiscountPercent">
		/// cash discount percent
		/// </param>
		/// <returns>
		/// TradePaymentTerms object
		/// </returns>
		private static TradePaymentDiscountTermsType mGetTradePaymentDiscountTerm(int lCashDiscountDuration, decimal cCashDiscountPercent)
			{
			// The basis period is given in days with unit code DAY; a zero percent is written as
			// is for net terms.
			TradePaymentDiscountTermsType oTradePaymentTerms = new TradePaymentDiscountTermsType();
			oTradePaymentTerms.BasisPeriodMeasure.unitCode = "DAY";
			oTradePaymentTerms.BasisPeriodMeasure.Value = lCashDiscountDuration;
			oTradePaymentTerms.CalculationPercent.Value = cCashDiscountPercent;
			return oTradePaymentTerms;
			}
		/// <summary>
		/// Get TradeSettlementPaymentMeans
		/// </summary>
		/// <param name="oOrder">
		/// The order within document is created
		/// </param>
		/// <returns>TradeSettlementPaymentMeans object</returns>
		private TradeSettlementPaymentMeansType mGetTradeSettlementPaymentMeans(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
			{
			// The company's bank account for the order's currency and division is written as the
			// payee account.
			TradeSettlementPaymentMeansType oTradeSettlementPaymentMeanType = new TradeSettlementPaymentMeansType();
			//IF you want to extend this class with specific stuff for your target country, this is the place to start!
			int lDivisionNr = oOrder.oMember.get_lProp("DivisionNr", 0);
			String sCurrUnit = oOrder.oMember.get_sProp("CurrUnit", "");
			DynamicObject oSupplierAccount = ZUGFeRDHelper.getBankAccount(oClientInfo, sCurrUnit, lDivisionNr);
			mSetPayeePartyCreditorFinancialAccount(oTradeSettlementPaymentMeanType, oSupplierAccount);
			dorrador.BusinessTasks.Sales.Orders.SalesOrderPayments oSalesOrderPayments = oOrder.Payments;
			// A specific payment type is derived only when Fincancials is negative and the order
			// has payments; otherwise the type code is the undefined instrument. The default
			// payment's collection type is looked up in tdCollectionTypes.
			if(oOrder.oMember.get_lProp("Fincancials", 0) < 0 && oSalesOrderPayments.lCount() > 0)
				{
				dorrador.BusinessTasks.Sales.Orders.SalesOrderPayment oSalesOrderPayment = oSalesOrderPayments.oDefaultPayment;
				Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCollectionTypes", "CollectionTypeID=" + Extensions.gs2Sql(oSalesOrderPayment.oMember.get_sProp("CollectionType", "")), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if(oRecordset.EOF)
					oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.Instrumentnichtdefiniert).ToString();
				else
					{
					// Checks run in order: credit card, payment system present, bank account (SEPA
					// direct debit with the customer's bank data), payment allowed, and otherwise
					// undefined.
					if(oRecordset["IsCreditCard"].bValue)
						oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.Kreditkarte).ToString();
					else if(Extensions.bIsNotNullOrEmpty(oRecordset["PaymentSystem"].sValue))
						oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.Kartenzahlung).ToString();
					else if(oRecordset["HasBankAccount"].bValue)
						{
						oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.SepaLastschrift).ToString();
						int lCustomerID = oOrder.oMember.get_lProp("CustomerID", 0);
						int lBankDataID = oOrder.oMember.get_lProp("BankDataID", 0);
						// The order's BankDataID wins; the default payment's BankDataID is used
						// only when the order has none.
						if(lBankDataID == 0)
							lBankDataID = oSalesOrderPayment.oMember.get_lProp("BankDataID", 0);
						DynamicObject oCustomerBankData = ZUGFeRDHelper.getCustomerBankData(oClientInfo, lBankDataID, lCustomerID);
						mSetPayerPartyDebtorFinancialAccount(oTradeSettlementPaymentMeanType, oCustomerBankData);
						}
					else if(oRecordset["PaymentAllowed"].bValue)
						oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.BezahlungAnunbekannteEmpfängerInZahlungsverbindung).ToString();
					else
						oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.Instrumentnichtdefiniert).ToString();

					// The collection type description is added as information text whenever the
					// collection type row exists.
					oTradeSettlementPaymentMeanType.Information.Add(new TextType(oRecordset["CollectionTypeDesc"].sValue));
					}
				}
			else
				oTradeSettlementPaymentMeanType.TypeCode.Value = ((int)ZUGFeRDEnums.wfPaymentMeansCode.Instrumentnichtdefiniert).ToString();
			return oTradeSettlementPaymentMeanType;
			}
		/// <summary>
		/// Set Customers bank account data to document
		/// </summary>
		/// <param name="oTradeSettlementPaymentMeansType"></param>
		/// <param name="oCustomerBankData"></param>
		private static void mSetPayerPartyDebtorFinancialAccount(TradeSettlementPaymentMeansType oTradeSettlementPaymentMeansType, DynamicObject oCustomerBankData)
			{
			// Empty bank data writes nothing. The IBAN is always written; account number and
			// institution only when the type code equals the SEPA transfer code at the time of the
			// call, and the institution is removed unless both bank number and BIC are present.
			if(oCustomerBankData.lPropertyCount > 0)
				{
				oTradeSettlementPaymentMeansType.PayerPartyDebtorFinancialAccount.IBANID.Value = oCustomerBankData.get_sProp("BankIBAN", "");
				if(oTradeSettlementPaymentMeansType.TypeCode.Value == ((int)ZUGFeRDEnums.wfPaymentMeansCode.SepaÜberweisung).ToString())
					{
					oTradeSettlementPaymentMeansType.PayerPartyDebtorFinancialAccount.ProprietaryID.Value = oCustomerBankData.get_sProp("BankAccountNumber", "");
					string sCustomerBLZ = oCustomerBankData.get_sProp("BankNumber", "");
					string sCustomerBIC = oCustomerBankData.get_sProp("BankBIC", "");
					if(string.IsNullOrEmpty(sCustomerBLZ) || string.IsNullOrEmpty(sCustomerBIC))
						oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution = null;
					else
						{
						oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution.Name.Value = oCustomerBankData.get_sProp("Bank", "");
						oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution.GermanBankleitzahlID.Value = sCustomerBLZ;
						oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution.BICID.Value = oCustomerBankData.get_sProp("BankBIC", "");
						}
					}
				else
					oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution = null;
				}
			}
		/// <summary>
		/// Set users bank account data to document
		/// </summary>
		/// <param name="oTradeSettlementPaymentMeansType"></param>
		/// <param name="oSupplierBankData"></param>
		private static void mSetPayeePartyCreditorFinancialAccount(TradeSettlementPaymentMeansType oTradeSettlementPaymentMeansType, DynamicObject oSupplierBankData)
			{
			// Same rules as the payer side, plus the account owner's name; the SEPA transfer check
			// uses the type code as it stands when this method runs.
			if(oSupplierBankData.lPropertyCount > 0)
				{
				oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.AccountName.Value = oSupplierBankData.get_sProp("BankAccountOwner", "");
				oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.IBANID.Value = oSupplierBankData.get_sProp("BankIBAN", "");
				if(oTradeSettlementPaymentMeansType.TypeCode.Value == ((int)ZUGFeRDEnums.wfPaymentMeansCode.SepaÜberweisung).ToString())
					{
					oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.ProprietaryID.Value = oSupplierBankData.get_sProp("BankAccountNumber", "");
					string sBankNr = oSupplierBankData.get_sProp("BankNumber", "");
					string sBankBIC = oSupplierBankData.get_sProp("BankBIC", "");
					if(string.IsNullOrEmpty(sBankNr) || string.IsNullOrEmpty(sBankBIC))
						oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution = null;
					else
						{
						oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution.Name.Value = oSupplierBankData.get_sProp("Bank", "");
						oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution.GermanBankleitzahlID.Value = sBankNr;
						oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution.BICID.Value = sBankBIC;
						}
					}
				else
					oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution = null;
				}
			}
		/// <summary>
		/// Create Trade positions from Order positions information
		/// </summary>
		/// <param name="oClientInfo">
		/// Database and user to retrieve additional info from if required.
		/// </param>
		/// <param name="oOrder">
		/// The underlying sales order to convert.
		/// </param>
		private void mHandlePositions(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
			{
			// With PriceType set, the order is recalculated by the helper before any position is
			// read.
			SupplyChainTradeTransactionType oSupplyChainTradeTransaction = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction;
			bool blPriceType = oOrder.oMember.get_bProp("PriceType", false);
			if(blPriceType)
				ZUGFeRDHelper.mRecalcOrder(oClientInfo, oOrder);

			foreach(dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos in oOrder.Positions)
				{
				// Deleted positions and internal positions are skipped.
				if(oPos.oMember.get_lProp("PosDeleted", 0) != 0 || oPos.oMember.get_bProp("IsInternalPos", false))
					continue;

				int lPosType = oPos.oMember.get_lProp("PosType", 0);
				// Types 1 to 3 become line items and type 5 becomes a header allowance or charge;
				// types 4, 7, 8 and any other type add nothing.
				switch(lPosType)
					{
					case 1:
					case 2:
					case 3:
						oSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem.Add(mGetProductPosition(oClientInfo, oOrder, oPos));
						break;
					case 5:
						oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeAllowanceCharge.Add(mGetSumPosition(oClientInfo, oOrder, oPos));
						break;
					case 4:
						break;
					case 7:
						break;
					case 8:
						break;
					}
				}
			}
		/// <summary>
		/// get summary position (position type 5) from order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOrder"></param>
		/// <param name="oPos"></param>
		/// <returns></returns>
		private TradeAllowanceChargeType mGetSumPosition(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder, dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos)
			{
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			// lPosType holds DiscountType here: value 2 marks a charge, and every other value an
			// allowance whose DiscountS amount is negated, so -10 becomes 10.
			int lPosType = oPos.oMember.get_lProp("DiscountType", 0);
			decimal cPrice = oPos.oMember.get_cProp("Price", 0);
			decimal cDiscountPercent = oPos.oMember.get_cProp("Discount", 0);
			decimal cPriceS = oPos.oMember.get_cProp("DiscountS", 0);
			string sPosName = oPos.oMember.get_sProp("name1", "");
			int lTaxKey = oPos.oMember.get_lProp("TaxKey", 0);

			ZUGFeRD1.TradeAllowanceChargeType oTradeAllowanceCharge = new ZUGFeRD1.TradeAllowanceChargeType();
			switch(lPosType)
				{
				case 2:
					oTradeAllowanceCharge.ChargeIndicator.Item = true;
					break;
				default:
					oTradeAllowanceCharge.ChargeIndicator.Item = false;
					cPriceS *= -1;
					break;
				}
			if(!string.IsNullOrEmpty(sPosName))
				oTradeAllowanceCharge.Reason.Value = sPosName;
			oTradeAllowanceCharge.CalculationPercent.Value = cDiscountPercent;
			// The basis amount is the position's price, and the actual amount is the sign-adjusted
			// DiscountS.
			oTradeAllowanceCharge.BasisAmount = new AmountType(cPrice, sDocCurrency);
			oTradeAllowanceCharge.ActualAmount.Add(new AmountType(cPriceS, sDocCurrency, 2));
			oTradeAllowanceCharge.BasisQuantity = null;
			oTradeAllowanceCharge.ReasonCode = null;
			// Only when the position has no tax key is the tax of the nearest preceding product
			// position (PosType 1 to 3, lower PosIndex, with a tax key) attached; if none exists,
			// or the position has its own key, no category tax is written.
			if(lTaxKey <= 0)
				{
				int lPosIndex = oPos.oMember.get_lProp("PosIndex", 0);
				int OrderID = oPos.oMember.get_lProp("OrderID", 0);
				dorrador.Sys.Data.FastRecordset oRs = DataMethods.gfrsGetFastRecordset(oClientInfo, "TOP 1 TaxKey", "tdSalesOrderPos", "PosType IN (1,2,3) AND TaxKey>0 AND OrderID=" + OrderID.ToString() + " AND PosIndex<" + lPosIndex.ToString(),String.Empty, "PosIndex desc");
				if(!oRs.EOF)
					{
					lTaxKey = oRs[0].lValue;
					decimal cTaxRate = dorrador.Sys.Main.Tax.gcGetTaxRate2(oClientInfo, lTaxKey);
					ZUGFeRD1.TradeTaxType oTradeTax = new ZUGFeRD1.TradeTaxType("VAT",
						ZUGFeRDHelper.sGetTradeTaxCategoryCode(oClientInfo, lTaxKey, cTaxRate),
						cTaxRate);
					oTradeTax.ExemptionReason = null;
					oTradeAllowanceCharge.CategoryTradeTax.Add(oTradeTax);
					}
				}
			return oTradeAllowanceCharge;
			}
		/// <summary>
		/// get about text position (position type 4) from order
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oPos"></param>
		/// <returns></returns>
		private SupplyChainTradeLineItemType mGetTextPosition(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos)
			{
			// Builds a line item that carries only the position index and its text, name1 and
			// name2 as notes; all trade, delivery and settlement parts are removed.
			SupplyChainTradeLineItemType oSupplyChainTradeLineItem = new SupplyChainTradeLineItemType();
			oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.LineID.Value = oPos.oMember.get_sProp("PosIndex", "");
			String sNote = oPos.oMember.get_sProp("PosText", "");
			if (!string.IsNullOrEmpty(sNote)) oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.IncludedNote.Add(new NoteType(sNote));
			sNote = oPos.oMember.get_sProp("name1", "");
			if (!string.IsNullOrEmpty(sNote)) oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.IncludedNote.Add(new NoteType(sNote));
			sNote = oPos.oMember.get_sProp("name2", "");
			if (!string.IsNullOrEmpty(sNote)) oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.IncludedNote.Add(new NoteType(sNote));
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.InvoiceCurrencyCode = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.InvoiceeTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation = null;
			oSupplyChainTradeLineItem.SpecifiedTradeProduct = null;
			return oSupplyChainTradeLineItem;
			}
		/// <summary>
		/// Get product position (OrderPosType 1,2 or 3) data
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oOrder">
		/// The underlying sales order to convert.
		/// </param>
		/// <param name="oPos">
		/// ProductPosition
		/// </param>
		/// <returns></returns>
		private SupplyChainTradeLineItemType mGetProductPosition(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder, dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos)
			{
			string sDocCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
			SupplyChainTradeLineItemType oSupplyChainTradeLineItem = new SupplyChainTradeLineItemType();

			// Position properties
			oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.LineID.Value = oPos.oMember.get_sProp("PosIndex", "");
			int lProductID = oPos.oMember.get_lProp("ProductID", 0);
			// The EAN is looked up per product and unit and written with scheme "0160";
			// mAddReferencedProductItems filters variant IDs on the same scheme.
			string sProductEANNumber = ZUGFeRDHelper.sGetProductEANNumber(oClientInfo, lProductID, oPos.oMember.get_sProp("Unit", ""));
			if(!string.IsNullOrEmpty(sProductEANNumber))
				oSupplyChainTradeLineItem.SpecifiedTradeProduct.GlobalID.Add(new IDType(sProductEANNumber, "0160"));
			// name1 becomes the product name; name2 and PosText become line notes, in that order.
			string sName = oPos.oMember.get_sProp("name1", "");
			if(!string.IsNullOrEmpty(sName))
				oSupplyChainTradeLineItem.SpecifiedTradeProduct.Name.Add(new TextType(sName));
			sName = oPos.oMember.get_sProp("name2", "");
			if(!string.IsNullOrEmpty(sName))
				oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.IncludedNote.Add(new NoteType(sName));
			sName = oPos.oMember.get_sProp("PosText", "");
			if(!string.IsNullOrEmpty(sName))
				oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.IncludedNote.Add(new NoteType(sName));

			decimal cQuantity = oPos.oMember.get_cProp("Quantity", 0);
			int lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
			decimal cTurnOver = oPos.oMember.get_cProp("Turnover", 0);
			decimal cPrice = oPos.oMember.get_cProp("Price", 0);
			decimal cPriceUnit = oPos.oMember.get_cProp("PriceUnit", 0);
			string sPriceBaseUnit = oPos.oMember.get_sProp("PriceBaseUnit", "");
			// The price base unit is converted to a quantity unit code; only a non-empty code
			// together with PriceUnit > 0 yields a basis quantity on both prices.
			if(!string.IsNullOrEmpty(sPriceBaseUnit))
				{
				sPriceBaseUnit = ZUGFeRDHelper.QuantityCodes.sGetQuantityUnitCodeFromUnit(sPriceBaseUnit);
				}
			decimal cPriceS = oPos.oMember.get_cProp("PriceS", 0);
			decimal cDiscountS = oPos.oMember.get_cProp("DiscountS", 0);
			decimal cDiscount = oPos.oMember.get_cProp("Discount", 0);
			int lTaxKey = oPos.oMember.get_lProp("TaxKey", 0);
			string sUnit = oPos.oMember.get_sProp("Unit", "");
			string sQuantityCodesUnit = ZUGFeRDHelper.QuantityCodes.sGetQuantityUnitCodeFromUnit(sUnit);

			// Position tax summary
			// Steuerschlüssel ist UST-prozentabhängig
			decimal cTaxPercent = 0;
			// A tax entry is added only for a positive tax key, using the rate from gcGetTaxRate2;
			// a position without a key carries no line tax.
			if (lTaxKey > 0)
			{
				cTaxPercent = dorrador.Sys.Main.Tax.gcGetTaxRate2(oClientInfo, lTaxKey);
				ZUGFeRD1.TradeTaxType oTradeTax = new ZUGFeRD1.TradeTaxType("VAT",
					ZUGFeRDHelper.sGetTradeTaxCategoryCode(oClientInfo, lTaxKey, cTaxPercent),
					cTaxPercent);
				oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.ApplicableTradeTax.Add(oTradeTax);
			}

			// Price details
			TradePriceType tradePrice = new TradePriceType(sDocCurrency, cPrice);
			if (cPriceUnit > 0 && !string.IsNullOrEmpty(sPriceBaseUnit))
			{
				tradePrice.BasisQuantity = new QuantityType
				{
					Value = cPriceUnit,
					unitCode = sPriceBaseUnit
				};
			}
			else
			{
				tradePrice.BasisQuantity = null;
			}
			// A non-zero discount percent adds one allowance to the gross price, and a negative
			// percent marks it as a charge. Example: price 50 with discount 10 gives an actual
			// amount of 5 and a net price of 45; discount -5 gives -2.5 and 52.5.
			if (cDiscount != 0)
			{
				TradeAllowanceChargeType oAppliedTradeAllowanceCharge = new TradeAllowanceChargeType();
				oAppliedTradeAllowanceCharge.CalculationPercent.Value = cDiscount;
				if (cDiscount < 0) oAppliedTradeAllowanceCharge.ChargeIndicator.Item = true;
				oAppliedTradeAllowanceCharge.BasisAmount = new AmountType(cPrice, sDocCurrency, 4);
				oAppliedTradeAllowanceCharge.BasisQuantity = null;
				oAppliedTradeAllowanceCharge.ReasonCode = null;
				oAppliedTradeAllowanceCharge.Reason = null;
				oAppliedTradeAllowanceCharge.SequenceNumeric = null;
				decimal oSum = cDiscount * cPrice / 100;
				oAppliedTradeAllowanceCharge.ActualAmount.Add(new AmountType(oSum, sDocCurrency, 4));
				tradePrice.AppliedTradeAllowanceCharge.Add(oAppliedTradeAllowanceCharge);
			}
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.GrossPriceProductTradePrice.Add(tradePrice);			
			// The net price is the gross price reduced by the percent, computed without rounding
			// here.
			decimal cNetAmount = cPrice * (1 - cDiscount/100);
			tradePrice = new TradePriceType(sDocCurrency, cNetAmount);
			if (cPriceUnit > 0 && !string.IsNullOrEmpty(sPriceBaseUnit))
			{
				tradePrice.BasisQuantity = new QuantityType
				{
					Value = cPriceUnit,
					unitCode = sPriceBaseUnit
				};
			}
			else
			{
				tradePrice.BasisQuantity = null;
			}
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.NetPriceProductTradePrice.Add(tradePrice);

			// Quantity details
			// Mengenangaben
			String sQuantityUnitCode = null;
				{
				// The billed quantity is written only when the unit maps to a quantity code, and
				// is then negated for order types with Fincancials > 0.
				if(string.IsNullOrEmpty(sQuantityCodesUnit))
					oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity = null; 
				else
					{
					oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity.unitCode = sQuantityCodesUnit;
					// if its a credit note we need to te the qunatity negative!
					if(oOrder.oMember.get_lProp("Fincancials", 0) > 0)
						{
						oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity.Value = -cQuantity;
						}
					else
						{
						oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity.Value = cQuantity;
						}
					}
				}
			if(string.IsNullOrEmpty(sQuantityUnitCode))
				oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.PackageQuantity = null; 
			else
				oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.PackageQuantity.unitCode = sQuantityUnitCode;

			// ProductNumber is always written as the seller's ID, even when empty; the position's
			// ReferenceNumber becomes the buyer's ID only when it is set.
			string sProductNumber = oPos.oMember.get_sProp("ProductNumber", "");
			string sDocumentNumber = oPos.oMember.get_sProp("ReferenceNumber", "");
			oSupplyChainTradeLineItem.SpecifiedTradeProduct.SellerAssignedID.Value = sProductNumber;
			if(!string.IsNullOrEmpty(sDocumentNumber))
				oSupplyChainTradeLineItem.SpecifiedTradeProduct.BuyerAssignedID.Value = sDocumentNumber;
			mAddReferencedProductItems(oClientInfo, oSupplyChainTradeLineItem.SpecifiedTradeProduct.IncludedReferencedProduct, oOrder, oPos);

			// Postition monetary Summation
			TradeSettlementMonetarySummationType oSpecifiedTradeSettlementMonetarySummation = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation;
			// The line total is PriceS plus DiscountS, so 100 and -10 give 90; both it and the
			// allowance total are negated for Fincancials > 0, matching the header totals from
			// mAddMonetarySummation.
			decimal cLineTotalAmount = cPriceS + cDiscountS;
			decimal cDiscountS2 = cDiscountS; 
			if(oOrder.oMember.get_lProp("Fincancials", 0) > 0)
				{
				cLineTotalAmount = -cLineTotalAmount;
				cDiscountS2 = -cDiscountS2;
				}
			oSpecifiedTradeSettlementMonetarySummation.LineTotalAmount.Add(new AmountType(cLineTotalAmount, sDocCurrency, 2));
			// The allowance total is written only when the position has a discount percent.
			if(cDiscount != 0)
				{
				oSpecifiedTradeSettlementMonetarySummation.TotalAllowanceChargeAmount.Add(new AmountType(cDiscountS2, sDocCurrency, 4));
				}

			// A position delivery date becomes a delivery event; without one, the events list is
			// removed.
			DateTime dtDeliveryDate = oPos.oMember.get_dtProp("DeliveryDate", new DateTime(0));
			if(dtDeliveryDate > DateTime.MinValue)
				oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Add(new DateTimeType(dtDeliveryDate));
			else
				oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent = null;

			// Parties, terms and references repeated at line level are removed, so only the header
			// values apply.
			oSupplyChainTradeLineItem.SpecifiedTradeProduct.OriginTradeCountry = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.SellerTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.BuyerTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.ProductEndUserTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.ApplicableTradeDeliveryTerms = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ShipToTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ShipFromTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.UltimateShipToTradeParty = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ChargeFreeQuantity = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.RelatedSupplyChainConsignment = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.DespatchAdviceReferencedDocument = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.DeliveryNoteReferencedDocument = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.InvoiceCurrencyCode = null;
			oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.InvoiceeTradeParty = null;
			return oSupplyChainTradeLineItem;
			}
		/// <summary>
		/// Fill document with product informations
		/// (IncludedReferencedProduct for details like size, color, etc.)
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="oIncludedReferencedProducts"></param>
		/// <param name="oOrder"></param>
		/// <param name="oPos"></param>
		private void mAddReferencedProductItems(dorrador.Sys.Data.ClientInfo oClientInfo, List<ReferencedProductType> oIncludedReferencedProducts, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder, dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos)
			{
			int lProductID = oPos.oMember.get_lProp("ProductID", 0);
			bool blHasVariants = oPos.oMember.get_bProp("HasVariants", false);
			string sUnit = oPos.oMember.get_sProp("Unit", "");
			string sQuantityCodesUnit = ZUGFeRDHelper.QuantityCodes.sGetQuantityUnitCodeFromUnit(sUnit);
			// Nothing is added for positions without a product or without variants.
			if(lProductID == 0 || !blHasVariants) return;
			int lCustomerID = oOrder.oMember.get_lProp("CustomerID", 0);
			foreach(dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar oVariant in oPos.Variants)
				{
				// Each variant is described by the helper; variants whose name is empty are
				// skipped.
				ZUGFeRDHelper.ReferencedProductType oReferencedProductType = new ZUGFeRDHelper.ReferencedProductType(oClientInfo, lCustomerID, oPos, oVariant);
				if(!string.IsNullOrEmpty(oReferencedProductType.Name))
					{
					ZUGFeRD1.ReferencedProductType oReferencedProduct = new ZUGFeRD1.ReferencedProductType();
					oReferencedProduct.UnitQuantity.Add(new QuantityType(sQuantityCodesUnit, oVariant.oMember.get_cProp("Quantity", 0)));
					oReferencedProduct.Name.Add(new TextType(oReferencedProductType.Name));
					// A description is added only when it differs from the name, and a global ID
					// only when its key is "0160".
					if(!string.IsNullOrEmpty(oReferencedProductType.Description) && oReferencedProductType.Name != oReferencedProductType.Description)
						{
						oReferencedProduct.Description.Add(new TextType(oReferencedProductType.Description));
						}
					if(!string.IsNullOrEmpty(oReferencedProductType.GlobalID.Value) && oReferencedProductType.GlobalID.Key == "0160")
						{
						oReferencedProduct.GlobalID.Add(new IDType(oReferencedProductType.GlobalID.Value, "0160"));
						}
					oIncludedReferencedProducts.Add(oReferencedProduct);
					}
				}
			}
		#endregion private procedures
		/// <summary>
		/// Get hat customer which invoice is connected to
		/// </summary>
		public int lGetCustomerId(dorrador.Sys.Data.ClientInfo oClientinfo)
			{
			// Tries three lookups in order and returns the first positive CustomerID: buyer IDs
			// against CustomerNumber, payer bank data against tdBankData, then buyer names against
			// the address Name1. Without a match it returns the result of the last lookup, or 0
			// when no lookup ran.
			String sTableName = "tdCustomers";
			List<string> lstBuyerTradePartyIds = GetBuyerTradePartyIds();
			int lCustomerID = 0;
			foreach(string sBuyerTardePartyId in lstBuyerTradePartyIds)
				{
				if(string.IsNullOrWhiteSpace(sBuyerTardePartyId))
					continue;
				lCustomerID = DataMethods.glGetDBValue(oClientinfo, "CustomerID", sTableName, "CustomerNumber=" + Extensions.gs2Sql(sBuyerTardePartyId), 0);
				if(lCustomerID > 0)
					return lCustomerID;
				}
			sTableName = "tdBankData";
			List<TradeSettlementPaymentMeansType> lstPaymentMeans = CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans;
			foreach(TradeSettlementPaymentMeansType oTradeSettlementPaymentMeansType in lstPaymentMeans)
				{
				// Reads payer IBAN, account and bank number without null checks, so every payment
				// means entry must carry those nodes.
				string sIBAN = oTradeSettlementPaymentMeansType.PayerPartyDebtorFinancialAccount.IBANID.Value;
				string sAccountNumber = oTradeSettlementPaymentMeansType.PayerPartyDebtorFinancialAccount.ProprietaryID.Value;
				string sBankNumber = oTradeSettlementPaymentMeansType.PayerSpecifiedDebtorFinancialInstitution.GermanBankleitzahlID.Value;
				lCustomerID = DataMethods.glGetDBValue(oClientinfo, "CustomerID", sTableName,
					ZUGFeRDHelper.msGetScanBankDataClause(sAccountNumber, sBankNumber, sIBAN), 0);
				if(lCustomerID > 0)
					return lCustomerID;
				}
			sTableName = "tdAddresses a inner join tdCustomers c on a.AddressID=c.AddressID";
			// Uses the cached buyer names from GetBuyerTradePartyNames.
			List<string> lstBuyerTradePartyNames = GetBuyerTradePartyNames();
			foreach(string sBuyerTardePartyName in lstBuyerTradePartyNames)
				{
				if(string.IsNullOrWhiteSpace(sBuyerTardePartyName))
					continue;
				lCustomerID = DataMethods.glGetDBValue(oClientinfo, "CustomerID", sTableName, "Name1=" + Extensions.gs2Sql(sBuyerTardePartyName), 0);
				if(lCustomerID > 0)
					return lCustomerID;
				}
			return lCustomerID;
			}
		/// <summary>
		/// Get hat supplier which invoice is connected to
		/// </summary>
		public int lGetSupplierId(dorrador.Sys.Data.ClientInfo oClientinfo)
			{
			// Returns the first positive SupplierID from a chain of lookups: seller tax
			// registrations, payee bank data of active suppliers, buyer IDs and then seller IDs
			// each matching exactly one active supplier, seller names against address names,
			// seller IDs again without the uniqueness rule, and finally an earlier ZUGFeRD import
			// with the same invoice number.
			int lSupplierID = 0;
			TradePartyType oTradeParty = GetSellerTradeParty();
			List<TaxRegistrationType> lstTaxRegistrationType = oTradeParty.SpecifiedTaxRegistration;
			if(lstTaxRegistrationType != null)
				{
				foreach(TaxRegistrationType oTaxRegistrationType in lstTaxRegistrationType)
					{
					IDType oID = oTaxRegistrationType.ID;
					if(oID != null)
						{
						if(!string.IsNullOrEmpty(oID.schemeID)&&!string.IsNullOrEmpty(oID.Value))
							{
							// Only schemes VA (matched against EUVATNumber) and FC (matched
							// against TaxNumber) trigger a lookup; other schemes are passed over.
							switch(oID.schemeID)
								{
								case "VA":
									lSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", "tdSuppliers", "EUVATNumber=" + Extensions.gs2Sql(oID.Value), 0);
									break;
								case "FC":
									lSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", "tdSuppliers", "TaxNumber=" + Extensions.gs2Sql(oID.Value), 0);
									break;
								}
							if(lSupplierID > 0)
								return lSupplierID;
							}
						}
					}
				}
			List<TradeSettlementPaymentMeansType> lstPaymentMeans = CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans;
			if(lstPaymentMeans != null)
				{
				foreach(TradeSettlementPaymentMeansType oTradeSettlementPaymentMeansType in lstPaymentMeans)
					{
					if(oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount != null)
						{
						// Missing IBAN, account or bank nodes become empty strings before the bank
						// data clause is built; only active suppliers count.
						string sAccountNumber = string.Empty;
						string sBankNumber = string.Empty;
						string sIBANID = string.Empty;
						if(oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.IBANID != null)
							sIBANID = oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.IBANID.Value;
						if(oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.ProprietaryID != null)
							sAccountNumber = oTradeSettlementPaymentMeansType.PayeePartyCreditorFinancialAccount.ProprietaryID.Value;
						if(oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution != null
							&& oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution.GermanBankleitzahlID != null)
							sBankNumber = oTradeSettlementPaymentMeansType.PayeeSpecifiedCreditorFinancialInstitution.GermanBankleitzahlID.Value;
						lSupplierID = DataMethods.glGetDBValue(oClientinfo, "s.SupplierID", 
								"tdBankDataS INNER JOIN tdSuppliers s ON s.SupplierID=tdBankDataS.SupplierID",
								Extensions.gsClauseAnd(ZUGFeRDHelper.msGetScanBankDataClause(sAccountNumber, sBankNumber, sIBANID), "s.InActive=0"), 0);
						if(lSupplierID > 0)
							return lSupplierID;
						}
					}
				}

			List<string> lstBuyerTradePartyIds = GetBuyerTradePartyIds();
			foreach(string sBuyerTardePartyId in lstBuyerTradePartyIds)
				{
				if(string.IsNullOrWhiteSpace(sBuyerTardePartyId))
					continue;
				// A buyer ID counts only when exactly one active supplier has it as
				// ReferenceNumber.
				FastRecordset oFineRecordset = DataMethods.gfrsGetFastRecordset(oClientinfo, "SupplierID", "tdSuppliers", Extensions.gs2Sql(sBuyerTardePartyId) + "=ReferenceNumber AND InActive=0");
				if(!oFineRecordset.EOF && oFineRecordset.RecordCount == 1)
					{
					lSupplierID = oFineRecordset[0].lValue;
					if(lSupplierID > 0)
						return lSupplierID;
					}
				}
			List<string> lstSellerTradePartyIds = GetSellerTradePartyIds();
			foreach(string sSellerTardePartyId in lstSellerTradePartyIds)
				{
				if(string.IsNullOrWhiteSpace(sSellerTardePartyId))
					continue;
				// Seller IDs are compared with ReferenceNumber or SupplierNumber and, as above,
				// must match exactly one active supplier.
				FastRecordset oFineRecordset = DataMethods.gfrsGetFastRecordset(oClientinfo, "SupplierID", "tdSuppliers", Extensions.gs2Sql(sSellerTardePartyId) + " IN (ReferenceNumber,SupplierNumber) AND InActive=0");
				if(!oFineRecordset.EOF && oFineRecordset.RecordCount == 1)
					{
					lSupplierID = oFineRecordset[0].lValue;
					if(lSupplierID > 0)
						return lSupplierID;
					}
				}
			string sTableName = "tdAddresses a inner join tdSuppliers s on a.AddressID=s.AddressID";
			List<string> lstSellerTradePartyNames = GetSellerTradePartyNames();
			foreach(string sSellerTardePartyName in lstSellerTradePartyNames)
				{
				if(string.IsNullOrWhiteSpace(sSellerTardePartyName))
					continue;
				// Matches the seller name against Name1 and Name2 joined by a space, or against
				// Name1 alone (Name2 when Name1 is null); Name1 "North" and Name2 "Trading" match
				// "North Trading".
				lSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", sTableName, "s.InActive=0 AND (coalesce(a.Name1 + ' ' + a.Name2,a.Name1,a.Name2)=" + Extensions.gs2Sql(sSellerTardePartyName) + " OR ISNULL(a.Name1,a.Name2)=" + Extensions.gs2Sql(sSellerTardePartyName) + ")", 0);
				if(lSupplierID > 0)
					return lSupplierID;
				}
			// Repeats the seller ID match on the address join without the single-record
			// requirement, taking the value the lookup returns.
			foreach(string sSellerTardePartyId in lstSellerTradePartyIds)
				{
				if(string.IsNullOrWhiteSpace(sSellerTardePartyId))
					continue;
				lSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", sTableName, Extensions.gs2Sql(sSellerTardePartyId) + " IN (ReferenceNumber,SupplierNumber) AND s.InActive=0", 0);
				if(lSupplierID > 0)
					return lSupplierID;
				}
			sTableName = "tdZUGFeRDImport i inner join tdPurchaseOrders p on p.OrderID=i.OrderID";
			// Last resort: the supplier of a purchase order already linked to this invoice number
			// in tdZUGFeRDImport; this result is returned even when it is not positive.
			lSupplierID = DataMethods.glGetDBValue(oClientinfo, "p.SupplierID", sTableName, "i.ZugferdInvoiceNumber=" + Extensions.gs2Sql(GetInvoiceNumber(), 255), 0);
			return lSupplierID;
			}
		/// <summary>
		/// Get InvoiceNumber
		/// </summary>
		public string GetInvoiceNumber()
			{
			// The header document ID serves as the invoice number; lCreateOrder stores it as
			// ReferenceOrderNumber.
			return CrossIndustryDocumentType.HeaderExchangedDocument.ID.Value;
			}
		/// <summary>
		/// Create Order using passed supplier and orderType
		/// </summary>
		public int lCreateOrder(dorrador.Sys.Data.ClientInfo oClientInfo, int lSupplier, int lOrderType)
			{
			PurchaseOrder oOrder = null;
			// Creates a purchase order of the given type for the supplier, and reads that type's
			// Fincancials value, which is used below to negate quantities.
			oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, lOrderType, "", lSupplier, false);
			int lFincancials = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdPurchaseOrderTypes", "OrderType=" + lOrderType.ToString(), 0);
			int lErrorCount = 0;
			List<string> lstErrPositions = new List<string>();
			ExchangedDocumentType oDoc = CrossIndustryDocumentType.HeaderExchangedDocument;
			// The header ID, the first language and all notes go onto the order; the reference
			// text comes from the first business process parameter.
			if(oDoc!=null)
				{
				if(oDoc.ID != null)
					oOrder.oMember.set_Prop("ReferenceOrderNumber", oDoc.ID.Value);
				if(oDoc.LanguageID != null && oDoc.LanguageID.Count > 0)
					oOrder.oMember.set_Prop("Language", ZUGFeRDHelper.sConvertZUGFeRDLanguage(oDoc.LanguageID[0].Value));
				oOrder.oMember.set_Prop("HeaderText", oDoc.sGetIncludedNote());
				}
			if(this.CrossIndustryDocumentType.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter.Count > 0)
				oOrder.oMember.set_Prop("ReferenceText", CrossIndustryDocumentType.SpecifiedExchangedDocumentContext.BusinessProcessSpecifiedDocumentContextParameter[0].ID.Value);

			// Missing buyer order and due dates fall back to the invoice date; the delivery date
			// is passed on even when unset.
			DateTime dtInvoiceDate = this.InvoiceDate;
			DateTime dtBuyerOrderDate = this.BuyerOrderDate;
			DateTime dtDeliveryDate = this.DeliveryDate;
			DateTime dtDueDate = this.DueDate;
			if(dtBuyerOrderDate == DateTime.MinValue) dtBuyerOrderDate = dtInvoiceDate;
			if(dtDueDate == DateTime.MinValue) dtDueDate = dtInvoiceDate;
			oOrder.oMember.set_Prop("OrderDate", dtInvoiceDate);
			oOrder.oMember.set_Prop("BookingDate", dtBuyerOrderDate);
			oOrder.oMember.set_Prop("DeliveryDate", dtDeliveryDate);
			oOrder.oMember.set_Prop("ValutaDate", dtDueDate);
			// ZUGFeRDOrderDateSource 1 moves the invoice date to SupplierDate and 2 moves it to
			// BookingDate; in both cases OrderDate becomes the client's current booking date.
			int lZUGFeRDOrderDateSource = GeneralProperties.glGetGeneralProperty(oClientInfo, "ZUGFeRDOrderDateSource");
			if(lZUGFeRDOrderDateSource == 1)
				{
				oOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
				oOrder.oMember.set_Prop("SupplierDate", dtInvoiceDate);
				}
			else if(lZUGFeRDOrderDateSource == 2)
				{
				oOrder.oMember.set_Prop("OrderDate", oClientInfo.oClientProperties.dtBookingDate);
				oOrder.oMember.set_Prop("BookingDate", dtInvoiceDate);
				}
			// Payment conditions prepared by lGetTradePartyId are reused from the client value;
			// otherwise they are derived from the supplier's default condition.
			String sPaymentConditions = ClientValues.gsGetClientValue(oClientInfo, "ZUGFeRD_PaymentConditions");
			ZUGFeRDHelper.PaymentConditions oPaymentConditions = null;
			if(Extensions.bIsNotNullOrEmpty(sPaymentConditions))
				oPaymentConditions = ZUGFeRDHelper.PaymentConditions.GetInstance(oClientInfo, sPaymentConditions);
			if(oPaymentConditions == null)
				{
				int lDefaultPaymentCondition = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdSuppliers", "SupplierID=" + lSupplier.ToString(), 0);
				oPaymentConditions = GetPaymentConditions(oClientInfo, lDefaultPaymentCondition);
				}
			if(oPaymentConditions != null && oPaymentConditions.Conditions.Count > 0)
				{
				bool blClearPayments = true;
				// Each condition ID is used once. The first condition that applies clears the
				// order's existing payments and is marked as default; later ones are appended.
				System.Collections.Generic.HashSet<int> oAlreadySet = new System.Collections.Generic.HashSet<int>();
				foreach(ZUGFeRDHelper.PaymentCondition oPaymentCondition in oPaymentConditions.Conditions)
					{
					if(oPaymentCondition.lConditionID != 0 && !oAlreadySet.Contains(oPaymentCondition.lConditionID))
						{
						oAlreadySet.Add(oPaymentCondition.lConditionID);
						PurchaseOrderPayment oNewPayment = new PurchaseOrderPayment();
						if(oNewPayment.gbSetPaymentCondition(oClientInfo, oPaymentCondition.lConditionID))
							{
							if(blClearPayments)
								{
								oOrder.Payments.bClear();
								oNewPayment.oMember.set_Prop("IsDefault", -1);
								blClearPayments = false;
								}
							if(oPaymentCondition.dtValutaDate > DateTime.MinValue)
								{
								// A valuta date other than the invoice date marks the payment as
								// fixed-date.
								if(oPaymentCondition.dtValutaDate != dtInvoiceDate)
									oNewPayment.oMember.set_Prop("IsFixedDate", -1);
								oNewPayment.oMember.set_Prop("ValutaDate", oPaymentCondition.dtValutaDate);
								}
							if(oPaymentCondition.cPaymentSum > 0)
								oNewPayment.oMember.set_Prop("PaymentSum", oPaymentCondition.cPaymentSum);
							// The condition description is copied unless lAssigned equals 1.
							if(oPaymentCondition.lAssigned != 1)
								oNewPayment.oMember.set_Prop("ConditionDesc", oPaymentCondition.sConditionDesc);
							oOrder.Payments.bAdd(oNewPayment);
							}
						}
					}
				}
			string sCurrUnit = CurrUnit;
			SupplyChainTradeTransactionType oSupplyChainTradeTransaction = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction;
			// The currency is taken over only when it exists in tdCurrencies; otherwise the order
			// keeps its own currency.
			if(!string.IsNullOrEmpty(sCurrUnit) && DataMethods.gbDBExists(oClientInfo, "1", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit)))
			{
				oOrder.oMember.set_Prop("CurrUnit", sCurrUnit);
			}
			if (oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference != null)
			{
				if (oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference.Count > 0)
				{
					oOrder.oMember.set_Prop("idcDtaRefNr", oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference[0].Value);
				}
			}
			if (oSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
			{
				// The seller fills the main address fields, and the ultimate ship-to party fills
				// the PA fields.
				ZUGFeRDImport.mSetTradeParty(oOrder.oMember, oSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].SellerTradeParty, "");
				TradePartyType oTradeParty = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.UltimateShipToTradeParty;
				ZUGFeRDImport.mSetTradeParty(oOrder.oMember, oTradeParty, "PA");
			}
			// The reference order stored by lGetTradePartyId is used when non-zero; otherwise the
			// helper searches for one in the transaction. Its project is copied, and project
			// attributes are applied when SalesSetProjectAttributes is set.
			int lReferenceOrderID = dorrador.Sys.Data.ClientValues.glGetClientValue(oClientInfo, "ZUGFeRD_ReferenceOrderID", 0);
			if(lReferenceOrderID == 0)
				lReferenceOrderID = ZUGFeRDHelper.lGetReferenceOrderID(oClientInfo, oOrder.oMember.get_lProp("OrderType", 0), this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction, lSupplier);
			if(lReferenceOrderID > 0)
				{
				oOrder.oMember.set_Prop("ReferenceOrderID", lReferenceOrderID);
				int lSalesProjectID = DataMethods.glGetDBValue(oClientInfo, "ProjectID", "tdPurchaseOrders", "OrderID=" + lReferenceOrderID.ToString(), 0);
				if(lSalesProjectID > 0)
					{
					oOrder.oMember.set_Prop("ProjectID", lSalesProjectID);
					if(GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesSetProjectAttributes", false))
						{
						PurchaseOrderMethods.gbSetProjectAttributes(oClientInfo, oOrder);
						}
					}
				}
			// lPosCount is the index of the next position and grows only when mbCreateNewPosition
			// succeeds. oArtikelSum accumulates the line totals of type 1 and 2 positions plus
			// matched header allowances, and is compared with allowance basis amounts below.
			int lPosCount = 0;
			List<TradeAllowanceChargeType> oAllowanceChargesPosition = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeAllowanceCharge;
			decimal oArtikelSum = 0;
			foreach(SupplyChainTradeLineItemType oSupplyChainTradeLineItem in oSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem)
				{
				TradeProductType oSpecifiedTradeProduct = oSupplyChainTradeLineItem.SpecifiedTradeProduct;
				int lPosType = 0;
				int lPreState = 0;
				// The product lookup also sets the position type and pre-state through the ref
				// arguments; a failed position creation is counted in lErrorCount and the item is
				// skipped.
				int lProductID = ZUGFeRDHelper.lGetProductId(oClientInfo, oSpecifiedTradeProduct, ZUGFeRDEnums.wfOrderType.Purchase, lSupplier, ref lPosType, ref lPreState);
				if(!ZUGFeRDImport.mbCreateNewPosition(oClientInfo, oOrder, ZUGFeRDEnums.wfOrderType.Purchase, lPosCount, lProductID, lPosType, ref lErrorCount))
					continue;
				PurchaseOrderPos oPos = oOrder.Positions.get_oItem(lPosCount);
				lPosCount++;

				ZUGFeRDImport.mSetMainPosProperty(oClientInfo, ZUGFeRDEnums.wfOrderType.Purchase, oPos.oMember, lReferenceOrderID, lProductID);
				string sPosText = oSupplyChainTradeLineItem.AssociatedDocumentLineDocument.sGetTotalContent();
				oPos.oMember.set_Prop("PosText", sPosText);
				// Text positions get no position number; a text of at most 50 characters without
				// '<' moves from PosText into Name1.
				if(lPosType == 4)
				{
					oPos.oMember.set_Prop("PosNumber", string.Empty);
					if (sPosText.Length <= 50 && !sPosText.Contains("<"))
					{
						oPos.oMember.set_Prop("Name1", sPosText);
						oPos.oMember.set_Prop("PosText", string.Empty);
					}
				}
				else
				{
					// Discount is reset first, because the gross price allowances below may set it
					// again.
					oPos.oMember.set_Prop("Discount", 0);
					ZUGFeRDImport.mSetNames(oPos.oMember, oSpecifiedTradeProduct.Name);
					String sUnitCode = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity.unitCode;
					sUnitCode = ZUGFeRDHelper.QuantityCodes.sGetUnitFromQuantityUnitCode(sUnitCode);
					// The mapped unit is written only when the position does not already have one.
					if(!string.IsNullOrEmpty(sUnitCode))
						{
						if(string.IsNullOrEmpty(oPos.oMember.get_sProp("Unit", "")))
							oPos.oMember.set_Prop("Unit", sUnitCode);
						}
					decimal cQuantity = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.BilledQuantity.Value;
					// lFincancials holds the purchase order type's Fincancials value. A value > 0
					// negates the imported quantity, mirroring the negation done on export.
					if(lFincancials > 0) cQuantity = -cQuantity;
					// Gross price, net price and line total feed the discount derivation and the
					// article sum below.
					decimal cPrice = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.GetGrossTradePrice();
					decimal cPriceWithDiscountS = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.GetNetTradePrice();
					decimal cActualAmount = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.GetLineTotalAmount();
					ZUGFeRDImport.mSetPosPrice(oClientInfo, oPos.oMember, cPrice, cQuantity);
					ZUGFeRDImport.mCreateVariants(oClientInfo, oPos, oSpecifiedTradeProduct.IncludedReferencedProduct, lProductID, lSupplier, lPreState);
					// Positions whose tax does not match the document's line tax are collected by
					// PosNumber for the memo.
					if(!ZUGFeRDHelper.bValidatePositionTax(oClientInfo, oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.ApplicableTradeTax, oPos.oMember.get_lProp("TaxKey", 0)))
						lstErrPositions.Add(oPos.oMember.get_sProp("PosNumber", ""));

					bool blCreateDiscountPos = false;
					PurchaseOrderPos oDiscountPos = oPos;
					// Only positions of type 1 or 2 take a delivery date, add their line total to
					// oArtikelSum and may absorb a discount percent themselves.
					if(lPosType == 2 || lPosType == 1)
						{
						blCreateDiscountPos = true;
						DateTime dtPosDeliveryDate = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.DeliveryNoteReferencedDocument.GetIssueDateTime();
						if(dtPosDeliveryDate == DateTime.MinValue)
							{
							if(oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent.Count > 0)
								dtPosDeliveryDate = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeDelivery.ActualDeliverySupplyChainEvent[0].Item.dtGetDate();
							}
						if(dtPosDeliveryDate > DateTime.MinValue)
							oPos.oMember.set_Prop("DeliveryDate", dtPosDeliveryDate);
						oArtikelSum += cActualAmount;
						}
					foreach(TradePriceType oGrossPriceProductTradePrice in oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeAgreement.GrossPriceProductTradePrice)
						{
						// A zero basis quantity is treated as a price unit of 1.
						decimal lPriceUnit = oGrossPriceProductTradePrice.BasisQuantity.Value;
						if(lPriceUnit == 0)
							lPriceUnit = 1;
						oDiscountPos.oMember.set_Prop("PriceUnit", lPriceUnit);
						foreach(TradeAllowanceChargeType oAppliedTradeAllowanceCharge in oGrossPriceProductTradePrice.AppliedTradeAllowanceCharge)
							{
							// When no percent is given, it is derived from gross and net price:
							// gross 50 and net 45 give 100 * (1 - 45/50) = 10.
							decimal cDiscountPercent = DataTypeFunctions.gcCCur(oAppliedTradeAllowanceCharge.CalculationPercent.Value);
							if(cDiscountPercent == 0)
								{
								if(cPrice != cPriceWithDiscountS && cPrice != 0)
									{
									cDiscountPercent = DataTypeFunctions.gcCCur(100 * (1 - cPriceWithDiscountS / cPrice));
									}
								}
							if(cDiscountPercent != 0)
								{
								lPosType = (int)ZUGFeRDEnums.wfPosType.Discount;
								// The first non-zero percent on a type 1 or 2 position is stored
								// on that position itself and creates no extra position.
								if(blCreateDiscountPos)
									{
									oDiscountPos.oMember.set_Prop("Discount", cDiscountPercent);
									blCreateDiscountPos = false;
									continue;
									}
								}
							else
								lPosType = (int)ZUGFeRDEnums.wfPosType.Position;
							// Other allowances become separate positions. A zero percent gives a
							// plain position whose amount is negated unless it is a charge; a
							// non-zero percent gives a per-position sum position typed as discount
							// or extra charge.
							if(!ZUGFeRDImport.mbCreateNewPosition(oClientInfo, oOrder, ZUGFeRDEnums.wfOrderType.Purchase, lPosCount, 0, lPosType, ref lErrorCount))
								continue;
							oDiscountPos = oOrder.Positions.get_oItem(lPosCount);
							lPosCount++;

							oDiscountPos.oMember.set_Prop("name1", oAppliedTradeAllowanceCharge.Reason.Value);
							decimal cActualAmount2 = 0;
							foreach(AmountType oActualAmount in oAppliedTradeAllowanceCharge.ActualAmount)
								cActualAmount2 += oActualAmount.Value;
							bool blChargeIndicator = oAppliedTradeAllowanceCharge.ChargeIndicator.Item;
							if(lPosType == (int)ZUGFeRDEnums.wfPosType.Position)
								{
								if(!blChargeIndicator)
									cActualAmount2 *= -1;
								}
							else
								{
								oDiscountPos.oMember.set_Prop("DiscountCalcType", (int)ZUGFeRDEnums.wfPosDiscountCalcType.Pos);
								oDiscountPos.oMember.set_Prop("PosType", (int)ZUGFeRDEnums.wfPosType.Sum);
								if(blChargeIndicator)
									oDiscountPos.oMember.set_Prop("DiscountType", (int)ZUGFeRDEnums.wfPosDiscountType.ExtraCharge);
								else
									oDiscountPos.oMember.set_Prop("DiscountType", (int)ZUGFeRDEnums.wfPosDiscountType.Discount);
								}
							ZUGFeRDImport.mSetPosPrice(oClientInfo, oDiscountPos.oMember, cActualAmount2, cQuantity, lPriceUnit);
							if(!ZUGFeRDHelper.bValidatePositionTax(oClientInfo, oAppliedTradeAllowanceCharge.CategoryTradeTax, oDiscountPos.oMember.get_lProp("TaxKey", 0)))
								lstErrPositions.Add(oDiscountPos.oMember.get_sProp("PosNumber", ""));
							oDiscountPos.oMember.set_Prop("Discount", cDiscountPercent);
							}
						}
					// The first header allowance whose basis equals the running article sum or
					// this line's total becomes a discount position right after the line. It is
					// removed from the list so it is not imported again, and the loop stops so the
					// removal cannot skip an entry.
					for(int i = 0; i < oAllowanceChargesPosition.Count; i++)
						{
						TradeAllowanceChargeType oTradeAllowanceCharge = oAllowanceChargesPosition[i];
						decimal cBasisAmount = 0;
						if(oTradeAllowanceCharge.BasisAmount != null)
							{
							cBasisAmount = oTradeAllowanceCharge.BasisAmount.Value;
							}
						if(cBasisAmount == oArtikelSum || cBasisAmount == cActualAmount)
							{
							if(!ZUGFeRDImport.mbCreateNewPosition(oClientInfo, oOrder, ZUGFeRDEnums.wfOrderType.Purchase, lPosCount, 0, (int)ZUGFeRDEnums.wfPosType.Discount, ref lErrorCount))
								{
								continue;
								}
							oDiscountPos = oOrder.Positions.get_oItem(lPosCount);
							lPosCount++;
							decimal cValue = 0;
							foreach(AmountType oActualAmount in oTradeAllowanceCharge.ActualAmount)
									cValue += oActualAmount.Value;
							bool blChargeIndicator = false;
							if(oTradeAllowanceCharge.ChargeIndicator!=null)
								{
								blChargeIndicator = oTradeAllowanceCharge.ChargeIndicator.Item;
								}
							// Allowances are negated, while charges keep their sign and are typed
							// as extra charge; the value is then added to oArtikelSum.
							if(blChargeIndicator)
								{
								oDiscountPos.oMember.set_Prop("DiscountType", (int)ZUGFeRDEnums.wfPosDiscountType.ExtraCharge);
								}
							else
								{
								cValue *= -1;
								}
							oArtikelSum += cValue;
							oDiscountPos.oMember.set_Prop("name1", oTradeAllowanceCharge.Reason.Value);
							// The allowance is priced as one unit at its total value.
							ZUGFeRDImport.mSetPosPrice(oClientInfo, oDiscountPos.oMember, cValue, 1);
							decimal cDiscountPercent = oTradeAllowanceCharge.CalculationPercent.Value;
							oDiscountPos.oMember.set_Prop("Discount", cDiscountPercent);
							// A basis equal to the line total makes this a per-position discount;
							// otherwise it applies to all positions.
							if(cBasisAmount == cActualAmount)
								{
								oDiscountPos.oMember.set_Prop("DiscountCalcType", (int)ZUGFeRDEnums.wfPosDiscountCalcType.Pos);
								}
							else
								{
								oDiscountPos.oMember.set_Prop("DiscountCalcType", (int)ZUGFeRDEnums.wfPosDiscountCalcType.All);
								}
							oAllowanceChargesPosition.RemoveAt(i);
							break;
							}
						}
					}
				}
			bool lblSuppressAddPaymentDisc = false;
			// Header allowances still left in the list are imported here; zero amounts are
			// skipped, and allowances (not charges) are negated.
			foreach(TradeAllowanceChargeType oTradeAllowanceCharge in oAllowanceChargesPosition)
				{
				decimal cActualAmount = 0;
				foreach(AmountType oActualAmount in oTradeAllowanceCharge.ActualAmount)
					cActualAmount += oActualAmount.Value;
				if(cActualAmount == 0)
					continue;
				bool blChargeIndicator = false;
				if(oTradeAllowanceCharge.ChargeIndicator != null)
					{
					blChargeIndicator = oTradeAllowanceCharge.ChargeIndicator.Item;
					}
				if(!blChargeIndicator)
					{
					cActualAmount *= -1;
					}
				decimal cBasisAmount = 0;
				if(oTradeAllowanceCharge.BasisAmount != null)
					{
					cBasisAmount = oTradeAllowanceCharge.BasisAmount.Value;
					}


				int lPosType;
				// Only the first leftover allowance whose basis equals the article sum becomes a
				// percent discount over all positions. Any further one becomes a plain position.
				// The flag stays true once set, but only that discount position takes the
				// discount branch below.
				if(cBasisAmount == oArtikelSum && !lblSuppressAddPaymentDisc)
					{
					lPosType = (int)ZUGFeRDEnums.wfPosType.Discount;
					lblSuppressAddPaymentDisc = true;
					}
				else
					{
					lPosType = (int)ZUGFeRDEnums.wfPosType.Position;
					}
				if(!ZUGFeRDImport.mbCreateNewPosition(oClientInfo, oOrder, ZUGFeRDEnums.wfOrderType.Purchase, lPosCount, 0, lPosType, ref lErrorCount))
					{
					continue;
					}
				PurchaseOrderPos oPos = oOrder.Positions.get_oItem(lPosCount);
				lPosCount++;
				oPos.oMember.set_Prop("name1", oTradeAllowanceCharge.Reason.Value);
				ZUGFeRDImport.mSetPosPrice(oClientInfo, oPos.oMember, cActualAmount, 1m);
				// Discount positions apply to all positions with the document's percent; plain
				// positions are checked against the allowance's tax category instead.
				if(lPosType == (int)ZUGFeRDEnums.wfPosType.Discount)
					{
					if(blChargeIndicator)
						{
						oPos.oMember.set_Prop("DiscountType", (int)ZUGFeRDEnums.wfPosDiscountType.ExtraCharge);
						}
					oPos.oMember.set_Prop("DiscountCalcType", (int)ZUGFeRDEnums.wfPosDiscountCalcType.All);
					decimal cDiscountPercent = oTradeAllowanceCharge.CalculationPercent.Value;
					oPos.oMember.set_Prop("Discount", cDiscountPercent);
					}
				else
					{
					if(!ZUGFeRDHelper.bValidatePositionTax(oClientInfo, oTradeAllowanceCharge.CategoryTradeTax, oPos.oMember.get_lProp("TaxKey", 0)))
						{
						lstErrPositions.Add(oPos.oMember.get_sProp("PosNumber", ""));
						}
					}
				}
			// Each logistics service charge becomes one position with its applied amounts summed
			// and its tax validated.
			foreach(LogisticsServiceChargeType oLogisticsServiceCharge in oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedLogisticsServiceCharge)
			{
				if(!ZUGFeRDImport.mbCreateNewPosition(oClientInfo, oOrder, ZUGFeRDEnums.wfOrderType.Purchase, lPosCount, 0, (int)ZUGFeRDEnums.wfPosType.Position, ref lErrorCount))
					continue;
				PurchaseOrderPos oPos = oOrder.Positions.get_oItem(lPosCount);
				lPosCount++;
				oPos.oMember.set_Prop("name1", oLogisticsServiceCharge.GetDescription());
				decimal cTotal = 0;
				foreach(AmountType oAmount in oLogisticsServiceCharge.AppliedAmount)
				{
					cTotal += oAmount.Value;
				}
				ZUGFeRDImport.mSetPosPrice(oClientInfo, oPos.oMember, cTotal, 1);
				if(!ZUGFeRDHelper.bValidatePositionTax(oClientInfo, oLogisticsServiceCharge.AppliedTradeTax, oPos.oMember.get_lProp("TaxKey", 0)))
					lstErrPositions.Add(oPos.oMember.get_sProp("PosNumber", ""));
			}
			// Positions with tax mismatches are listed by number in the order's MemoText, with
			// singular or plural wording.
			if(lstErrPositions.Count > 0)
				{
				String sMemo = String.Format("{0}. {1}", Dictionary.gsTranslate(oClientInfo, "Die Daten wurden importiert"), StringFunctions.vbCr());
				if(lstErrPositions.Count == 1)
					sMemo = Dictionary.gsTranslate(oClientInfo, "Bitte prüfen Sie die Steuer für die folgende Position");
				else
					sMemo = Dictionary.gsTranslate(oClientInfo, "Bitte prüfen Sie die Steuer für die folgende Positionen");
				sMemo = sMemo + ": " + String.Join(",", lstErrPositions);
				oOrder.oMember.set_Prop("MemoText", sMemo);
				}
			// Warning and error counts go into client values for the caller; the SaveOrder event
			// then lets handlers see the order and the model before saving.
			ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_CreatedPositionsWarnings", lstErrPositions.Count);
			ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_CreatedPositionsErr", lErrorCount);
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("Order", oOrder.oMember);
			oParams.set_Prop("OrderType", ZUGFeRDEnums.wfOrderType.Purchase);
			oParams.set_Prop("ZugferdDocument", mDocument);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "Zugferd", "SaveOrder", "", oParams);
			// Saving is tried with the flag true and, when that returns no positive ID, once more
			// with false; the result of the last attempt is returned.
			int lResult = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true);
			if(lResult <= 0) lResult = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, false);
			return lResult;
			}
		/// <summary>
		/// Get DocumentName
		/// </summary>
		/// <returns></returns>
		public string GetDocumentName()
			{
			// Prefixes the invoice number with the first header name when it is non-empty, giving
			// for example "Invoice: 4711"; otherwise only the number is returned.
			if(this.CrossIndustryDocumentType.HeaderExchangedDocument.Name.Count > 0 && !string.IsNullOrEmpty(this.CrossIndustryDocumentType.HeaderExchangedDocument.Name[0].Value))
				return this.CrossIndustryDocumentType.HeaderExchangedDocument.Name[0].Value + ": " + GetInvoiceNumber();
			else return GetInvoiceNumber();
			}
		/// <summary>
		/// Get TradePartyId from Order before Order creation
		/// </summary>
		/// <returns></returns>
		public int lGetTradePartyId(dorrador.Sys.Data.ClientInfo oClientInfo, ZUGFeRDEnums.wfOrderType lOrderType) 
			{
			int lReferenceOrderID = 0;
			// Resolves the supplier through the helper and, for a found supplier, the reference
			// order (order type 5) and the supplier's default payment condition.
			int lSupplier = ZUGFeRDHelper.lGetSupplierId(oClientInfo, this);
			int lPaymentCondition = 0;
			if(lSupplier != 0)
			{
				lReferenceOrderID = ZUGFeRDHelper.lGetReferenceOrderID(oClientInfo, 5, this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction, lSupplier);
				lPaymentCondition = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdSuppliers", "SupplierID=" + lSupplier.ToString(), 0);
			}
			ZUGFeRDHelper.PaymentConditions oPaymentConditions = GetPaymentConditions(oClientInfo, lPaymentCondition);
			ZUGFeRDHelper.TradePartyType oTrageParty = new ZUGFeRDHelper.TradePartyType(this.GetSellerTradeParty());
			// Stores reference order, seller party, payment conditions and document name in client
			// values, some of which lCreateOrder reads, and resets the position error count; it
			// must run before lCreateOrder for those values to apply. Returns the supplier ID, 0
			// when none was found.
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_ReferenceOrderID", lReferenceOrderID);
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_SellerTradePartyNames", oTrageParty.ToXmlString());
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_PaymentConditions", oPaymentConditions.ToXmlString());
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_HeaderExchangedDocument", GetDocumentName());
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "ZUGFeRD_CreatedPositionsErr", 0);
			return lSupplier;
			}
		/// <summary>
		/// processes ZUGfERD import of XML document
		/// </summary>
		/// <param name="oClientInfo">
		/// The current clients session.
		/// </param>
		/// <param name="sUser">
		/// The user responsible for import session.
		/// </param>
		/// <param name="lSupplierID">
		/// The supplier responsible for the import session.
		/// </param>
		/// <param name="lDocumentID">
		/// The document (PDF) from which the ZUGfERD XML was extracted.
		/// </param>
		/// <param name="lMailID">
		/// The mail (if exists) of which the document was an attachment from.
		/// </param>
		/// <returns>
		/// An integer representing the document ID from the temporary AccountingImport table.
		/// </returns>
		public int lProcessZUGFeRDAccountingImport(dorrador.Sys.Data.ClientInfo oClientInfo, string sUser, int lSupplierID, int lDocumentID, int lMailID)
			{
			String sInvoiceNumber = string.Empty;
			try
				{
				// Asterisks are removed from the invoice number before it is used in the file name
				// and the header record.
				sInvoiceNumber = this.GetInvoiceNumber().Replace("*", "");
				// Only imports without a mail ID are logged, and only when LogZUGFeRDImport is
				// set; errors while logging are recorded and do not stop the import.
				if(lMailID == 0 &&
					GeneralProperties.gbGetGeneralProperty(oClientInfo, "LogZUGFeRDImport", false, 0))
					{
					String sDocPath = oClientInfo.sDocPath;
					String sDBSubPath = oClientInfo.oClientProperties.get_sCurrentDatabase(false);
					String sPath = System.IO.Path.Combine(sDocPath, StringFunctions.gsEncryptString(sDBSubPath), "ZUGFeRDImport");
					// Characters not allowed in file names become underscores, so "RE/12" becomes
					// "RE_12"; the tick count keeps file names of repeated imports distinct.
					String sFileNumber = string.Join("_", sInvoiceNumber.Split(System.IO.Path.GetInvalidFileNameChars()));
					String sFileName = System.IO.Path.Combine(sPath, "ZUGfERD_" + sFileNumber + "_" + System.DateTime.Now.Ticks.ToString() + ".xml");
					if(!FileSystem.FolderExists(sPath)) FileSystem.CreateFolder(sPath);
					if(FileSystem.FolderExists(sPath))
						{
						if(FileSystem.FileExists(sFileName)) FileSystem.DeleteFile(sFileName);
						this.bWrite(sFileName);
						}
					}
				}
			catch(Exception oEx)
				{
				oClientInfo.LogSysEvent(oEx.ToString());
				}
			// Same date fallbacks as lCreateOrder: missing booking and due dates take the invoice
			// date.
			DateTime dtOrderDate = InvoiceDate;
			DateTime dtBuyerOrderDate = BuyerOrderDate;
			DateTime dtDeliveryDate = DeliveryDate;
			DateTime dtDueDate = DueDate;
			if(dtBuyerOrderDate == DateTime.MinValue) dtBuyerOrderDate = dtOrderDate;
			if(dtDueDate == DateTime.MinValue) dtDueDate = dtOrderDate;
			// create import header record
			DynamicObject oHeaderProperties = new DynamicObject();
			oHeaderProperties.set_Prop("DocumentID", lDocumentID);
			oHeaderProperties.set_Prop("SupplierID", lSupplierID);
			oHeaderProperties.set_Prop("DocumentDate", dtOrderDate);
			oHeaderProperties.set_Prop("BookingDate", dtBuyerOrderDate);
			oHeaderProperties.set_Prop("OrigOrderNumber", sInvoiceNumber);
			oHeaderProperties.set_Prop("BookingText", "ZUGFeRD EK-Beleg " + sInvoiceNumber);
			if(lMailID > 0) oHeaderProperties.set_Prop("MailID", lMailID);
			int lDefaultPaymentCondition = 0;
			// A known supplier provides the impersonal account and the default payment condition.
			if(lSupplierID > 0)
				{
				oHeaderProperties.set_Prop("ImpersonalAccountID", DataMethods.glGetDBValue(oClientInfo, "DefaultImpersonalAccountID", "tdSuppliers", "SupplierID=" + lSupplierID.ToString()));
				lDefaultPaymentCondition = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdSuppliers", "SupplierID=" + lSupplierID.ToString());
				oHeaderProperties.set_Prop("PaymentConditionID", lDefaultPaymentCondition);
				}
			string sCurrUnit = CurrUnit;
			SupplyChainTradeTransactionType oSupplyChainTradeTransaction = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction;
			if(!string.IsNullOrEmpty(sCurrUnit) && DataMethods.gbDBExists(oClientInfo, "1", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit)))
				oHeaderProperties.set_Prop("CurrUnit", sCurrUnit);
			if(oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference != null && oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference.Count > 0)
				oHeaderProperties.set_Prop("idcDtaRefNr", oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.PaymentReference[0].Value);
			string sZugferdPaymentMeansCodeType = null;
			if(oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans != null)
				{
				if(oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans.Count > 0)
					{
					var oPaymentMeansCodeType = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans[0].TypeCode;
					if(oPaymentMeansCodeType != null)
						sZugferdPaymentMeansCodeType = oPaymentMeansCodeType.Value;
					}
				}
			// Payment terms are evaluated against the booking date; the first condition that
			// differs from the supplier's default replaces it on the header.
			ZUGFeRDHelper.PaymentConditions oPaymentConditions = 
				new ZUGFeRDHelper.PaymentConditions(oClientInfo, dtBuyerOrderDate, oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradePaymentTerms, lDefaultPaymentCondition, sZugferdPaymentMeansCodeType);
			if(oPaymentConditions.Conditions.Count > 0)
				{
				foreach(ZUGFeRDHelper.PaymentCondition oPaymentCondition in oPaymentConditions.Conditions)
					{
					if(oPaymentCondition.lConditionID != lDefaultPaymentCondition)
						{
						oHeaderProperties.set_Prop("PaymentConditionID", oPaymentCondition.lConditionID);
						break;
						}
					}
				}
			// The buyer fills the main fields, then the ultimate ship-to party writes the same
			// fields again; without it, the seller fills the SU-prefixed fields. TotalAmount sums
			// grand totals the same way as GrandTotalAmount.
			if(oSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement.Count > 0)
			{
				var oBuyer = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].BuyerTradeParty;
				if(oBuyer != null) ZUGFeRDImport.mSetTradeParty(oHeaderProperties, oBuyer, "");
				TradePartyType oTradeParty2 = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.UltimateShipToTradeParty;
				if(oTradeParty2 != null)
					ZUGFeRDImport.mSetTradeParty(oHeaderProperties, oTradeParty2, "");
				else { 
					var oSeller = oSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].SellerTradeParty; 
					if(oSeller != null) ZUGFeRDImport.mSetTradeParty(oHeaderProperties, oSeller, "SU"); 
				}
				decimal cTotalAmount = 0;
				foreach(AmountType oGrandTotalAmount in oSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.GrandTotalAmount)
					if(oGrandTotalAmount.currencyID == null || oGrandTotalAmount.currencyID == sCurrUnit)
						cTotalAmount += oGrandTotalAmount.Value;
				oHeaderProperties.set_Prop("TotalAmount", cTotalAmount);
				}
			// Earlier temporary imports are scoped per user for imports without a mail, and per
			// mail and document otherwise; their positions are deleted first, then the headers.
			string sUserClause;
			if(lMailID == 0)
				sUserClause = "(MailID IS NULL OR MailID=0) AND UserInitials=" + Extensions.gs2Sql(sUser);
			else
				sUserClause = "MailID=" + lMailID.ToString() + " AND DocumentID=" + lDocumentID.ToString();
			//remove already imported datasets
			DataMethods2.glDBDelete(oClientInfo, "tdZUGFeRDTempAccountingImportPos", "TempAccountingImportID IN (SELECT TempAccountingImportID FROM tdZUGFeRDTempAccountingImport WHERE " + sUserClause + ")");
			DataMethods2.glDBDelete(oClientInfo, "tdZUGFeRDTempAccountingImport", sUserClause);
			// Get the next available header ID
			int oTempAccountingImportID = RecordID.glGetNextRecordID(oClientInfo, "tdZUGFeRDTempAccountingImport");
			oHeaderProperties.set_Prop("TempAccountingImportID", oTempAccountingImportID);
			oHeaderProperties.set_Prop("UserInitials", sUser);
			String sAdditionalInsertFieldnames = "";
			String sAdditionalInsertValues = "";
			String sInsertExpression = DynamicObjectTools.gsBuildInsertExpression(oClientInfo, oHeaderProperties, "tdZUGFeRDTempAccountingImport");
			DataMethods2.glDBExecute(oClientInfo, sInsertExpression);
			// Each line item with a non-zero amount becomes one position; names are cut to 100
			// characters, and a failing item is logged and skipped.
			foreach(SupplyChainTradeLineItemType oSupplyChainTradeLineItem in this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem)
				{
				try
					{
					TradeProductType oProduct = oSupplyChainTradeLineItem.SpecifiedTradeProduct;
					DynamicObject oPositionProperties = new DynamicObject();
					if(oProduct.Name.Count > 0)
						{
						oPositionProperties.set_Prop("PosName", oProduct.Name[0].Value);
						if(oPositionProperties.get_sProp("PosName", "").Length > 100)
							oPositionProperties.set_Prop("PosName", Extensions.gsLeft(oPositionProperties.get_sProp("PosName", ""), 100));
						}
					// The tax percent comes from the line's tax entries, and the tax key is
					// derived from that percent.
					oPositionProperties.set_Prop("TaxPercent", ZUGFeRDImport.cGetTaxRate(oClientInfo, oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.ApplicableTradeTax));
					oPositionProperties.set_Prop("TaxKey", ZUGFeRDMethods.gsGetTaxKey(oClientInfo, oPositionProperties.get_cProp("TaxPercent", 0)));
					decimal cAmount = oSupplyChainTradeLineItem.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.GetLineTotalAmount();
					oPositionProperties.set_Prop("Amount", cAmount);
					if(oPositionProperties.get_cProp("Amount", 0) != 0)
						{
						oPositionProperties.set_Prop("TempAccountingImportPosID", RecordID.glGetNextRecordID(oClientInfo, "tdZUGFeRDTempAccountingImportPos"));
						oPositionProperties.set_Prop("TempAccountingImportID", oTempAccountingImportID);
						sInsertExpression = DynamicObjectTools.gsBuildInsertExpression(oClientInfo, oPositionProperties, "tdZUGFeRDTempAccountingImportPos");
						DataMethods2.glDBExecute(oClientInfo, sInsertExpression);
						}
					}
				catch(Exception oEx)
					{
					oClientInfo.LogSysEvent("ProcessZUGFeRDAccountingImport: " + oEx.ToString());
					}
				}
			string sTaxKey;
			// The top row ordered by Count(*) descending gives the most frequent tax percent. Its
			// key goes onto the header and is cleared on positions that share it, so only
			// deviating positions keep their own key.
			Recordset oRsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 TaxPercent", "tdZUGFeRDTempAccountingImportPos",
				"TempAccountingImportID=" + oTempAccountingImportID.ToString(), "TaxPercent", "Count(*) DESC");
			if(oRsTemp.RecordCount > 0)
				{
				sTaxKey = ZUGFeRDMethods.gsGetTaxKey(oClientInfo, oRsTemp["TaxPercent"].cValue);
				if(sTaxKey.Length > 0)
					{
					DataMethods2.glDBUpdate(oClientInfo, "tdZUGFeRDTempAccountingImport", "TaxKey=" + Extensions.gs2Sql(sTaxKey), "TempAccountingImportID=" + oTempAccountingImportID.ToString());
					DataMethods2.glDBUpdate(oClientInfo, "tdZUGFeRDTempAccountingImportPos", "TaxKey=NULL", "TempAccountingImportID=" + oTempAccountingImportID.ToString() + " AND TaxKey=" + Extensions.gs2Sql(sTaxKey));
					}
				}
			// Returns the new header ID so the caller can open the temporary import.
			return oTempAccountingImportID;
			}
		/// <summary>
		///  Create PaymentConditions Object
		/// </summary>
		/// <param name="oClientInfo">
		/// Database and user to retrieve additional info from if required
		/// </param>
		/// <param name="lDefaultPaymentCondition">
		/// PaymentConditionID of users default payment condition
		/// </param>
		/// <returns>
		/// ZUGFeRDHelper.PaymentConditions object
		/// </returns>
		public ZUGFeRDHelper.PaymentConditions GetPaymentConditions(dorrador.Sys.Data.ClientInfo oClientInfo, int lDefaultPaymentCondition)
		{
			// The first payment means type code, when present, is passed with the invoice date and
			// the payment terms to build the conditions.
			String sZugferdPaymentMeansCodeType = null;
			if (this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans != null)
			{
				if (this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans.Count > 0)
				{
					var oPaymentMeansCodeType = this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans[0].TypeCode;
					if (oPaymentMeansCodeType != null)
						sZugferdPaymentMeansCodeType = oPaymentMeansCodeType.Value;
				}
			}

			return new ZUGFeRDHelper.PaymentConditions(oClientInfo, this.InvoiceDate, this.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradePaymentTerms, lDefaultPaymentCondition, sZugferdPaymentMeansCodeType);
		}
		/// <summary>
		/// Add a custom header note to the document
		/// </summary>
		/// <param name="sNote">
		/// The note text to add.
		/// </param>
		public void AddHeaderNote(string sNote)
		{
			// Empty notes are ignored; a note is appended after any existing notes.
			if (Extensions.bIsNotNullOrEmpty(sNote))
			{
				NoteType note = new NoteType(sNote);
				this.CrossIndustryDocumentType.HeaderExchangedDocument.IncludedNote.Add(note);
			}
		}
		/// <summary>
		/// Reserved for adding additional order documents; no documents are added to this document type.
		/// </summary>
		/// <param name="oClientInfo">
		/// The database and user the invoice belongs to.
		/// </param>
		/// <param name="lOrderID">
		/// The order to add documents to.
		/// </param>
		public void AddOrderDocuments(dorrador.Sys.Data.ClientInfo oClientInfo, int lOrderID)
		{
		}
		}
}
