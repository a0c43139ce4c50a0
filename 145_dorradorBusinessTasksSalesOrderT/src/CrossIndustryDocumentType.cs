/*
 * This is an XmlSerializer object model of a ZUGFeRD 1.0 invoice, rooted at
 * CrossIndustryDocumentType, which holds the context, the header and the trade transaction. Each
 * class carries the XML namespace of its schema group: reusable aggregates, unqualified data types
 * and qualified data types. Most properties start as empty objects or lists, so callers can fill
 * them without null checks, while a few start as null and stay out of the XML until set. A small
 * set of helper methods reads prices, reference numbers and note text back out of a deserialized
 * document.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// The root of a ZUGFeRD 1.0 invoice (rsm:CrossIndustryDocument).
	/// </summary>
	[Serializable()]
	[XmlType(Namespace = "urn:ferd:CrossIndustryDocument:invoice:1p0")]
	[XmlRoot("CrossIndustryDocument", Namespace = "urn:ferd:CrossIndustryDocument:invoice:1p0", IsNullable = false)]
	public class CrossIndustryDocumentType
	{
		/// <summary>
		/// These three start as empty instances, so XmlSerializer writes all three elements even
		/// for a document that has not been filled.
		/// </summary>
		public ExchangedDocumentContextType SpecifiedExchangedDocumentContext { get; set; } = new ExchangedDocumentContextType();
		public ExchangedDocumentType HeaderExchangedDocument { get; set; } = new ExchangedDocumentType();
		public SupplyChainTradeTransactionType SpecifiedSupplyChainTradeTransaction { get; set; } = new SupplyChainTradeTransactionType();
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class ExchangedDocumentContextType
	{
		/// <summary>
		/// TestIndicator starts as null, so no test-indicator element is written unless a caller
		/// sets one.
		/// </summary>
		public IndicatorType TestIndicator { get; set; }
		/// <summary>
		/// With XmlElement on a list, each entry is written as a repeated element directly under
		/// the parent, with no wrapping element. An empty list writes nothing.
		/// </summary>
		[XmlElement("BusinessProcessSpecifiedDocumentContextParameter")]
		public List<DocumentContextParameterType> BusinessProcessSpecifiedDocumentContextParameter { get; set; } = new List<DocumentContextParameterType>();
		[XmlElement("GuidelineSpecifiedDocumentContextParameter")]
		public List<DocumentContextParameterType> GuidelineSpecifiedDocumentContextParameter { get; set; } = new List<DocumentContextParameterType>();
	}

	/// <summary>
	/// This type serves both the invoice header and each line item; SupplyChainTradeLineItemType
	/// holds one per line.
	/// </summary>
	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class SupplyChainTradeAgreementType
	{
		[XmlElement("BuyerReference")]
		public List<TextType> BuyerReference { get; set; } = new List<TextType>();
		/// <summary>
		/// The parties start as empty objects, so an unfilled party is still written as an empty
		/// element rather than being left out.
		/// </summary>
		public TradePartyType SellerTradeParty { get; set; } = new TradePartyType();
		public TradePartyType BuyerTradeParty { get; set; } = new TradePartyType();
		public TradePartyType ProductEndUserTradeParty { get; set; } = new TradePartyType();
		public TradeDeliveryTermsType ApplicableTradeDeliveryTerms { get; set; } = new TradeDeliveryTermsType();
		[XmlElement("BuyerOrderReferencedDocument")]
		public List<ReferencedDocumentType> BuyerOrderReferencedDocument { get; set; } = new List<ReferencedDocumentType>();
		[XmlElement("ContractReferencedDocument")]
		public List<ReferencedDocumentType> ContractReferencedDocument { get; set; } = new List<ReferencedDocumentType>();
		[XmlElement("AdditionalReferencedDocument")]
		public List<ReferencedDocumentType> AdditionalReferencedDocument { get; set; } = new List<ReferencedDocumentType>();
		/// <summary>
		/// The gross and net prices are lists to match the schema, but the getters below read only
		/// the first entry of each.
		/// </summary>
		[XmlElement("GrossPriceProductTradePrice")]
		public List<TradePriceType> GrossPriceProductTradePrice { get; set; } = new List<TradePriceType>();
		[XmlElement("NetPriceProductTradePrice")]
		public List<TradePriceType> NetPriceProductTradePrice { get; set; } = new List<TradePriceType>();
		[XmlElement("CustomerOrderReferencedDocument")]
		public List<ReferencedDocumentType> CustomerOrderReferencedDocument { get; set; } = new List<ReferencedDocumentType>();

		/// <summary>Charge amount of the first gross price, 0 without one.</summary>
		public decimal GetGrossTradePrice()
		{
			// Count guards the empty list and returns 0. Otherwise the result is what the first
			// entry's GetTotalChargeAmount returns, so with gross prices 10 and 12 only the entry
			// holding 10 counts.
			return GrossPriceProductTradePrice.Count > 0 ? GrossPriceProductTradePrice[0].GetTotalChargeAmount() : 0;
		}

		/// <summary>Charge amount of the first net price, 0 without one.</summary>
		public decimal GetNetTradePrice()
		{
			return NetPriceProductTradePrice.Count > 0 ? NetPriceProductTradePrice[0].GetTotalChargeAmount() : 0;
		}

		/// <summary>Numbers of the buyer order, contract, additional and customer order references.</summary>
		public List<string> GetReferencedDocumentNumbers()
		{
			List<string> oNumbers = new List<string>();
			// The numbers are gathered in a fixed order: buyer order, contract, additional, then
			// customer order. A caller that stops at the first match therefore prefers buyer-order
			// numbers. Lists set to null through the public setters are skipped, and duplicate
			// numbers are kept.
			foreach(List<ReferencedDocumentType> oList in new[] { BuyerOrderReferencedDocument, ContractReferencedDocument, AdditionalReferencedDocument, CustomerOrderReferencedDocument })
				if(oList != null)
					foreach(ReferencedDocumentType oDoc in oList)
						oNumbers.AddRange(oDoc.GetReferencedDocumentNumbers());
			return oNumbers;
		}
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class TradeDeliveryTermsType
	{
		/// <summary>
		/// DeliveryTypeCode starts as null and is omitted from the XML until set.
		/// </summary>
		public CodeType DeliveryTypeCode { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class SupplyChainTradeLineItemType
	{
		/// <summary>
		/// All five parts of a line start as empty instances, so a new line serializes with its
		/// full structure.
		/// </summary>
		public DocumentLineDocumentType AssociatedDocumentLineDocument { get; set; } = new DocumentLineDocumentType();
		public SupplyChainTradeAgreementType SpecifiedSupplyChainTradeAgreement { get; set; } = new SupplyChainTradeAgreementType();
		public SupplyChainTradeDeliveryType SpecifiedSupplyChainTradeDelivery { get; set; } = new SupplyChainTradeDeliveryType();
		public SupplyChainTradeSettlementType SpecifiedSupplyChainTradeSettlement { get; set; } = new SupplyChainTradeSettlementType();
		public TradeProductType SpecifiedTradeProduct { get; set; } = new TradeProductType();
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class DocumentLineDocumentType
	{
		/// <summary>
		/// LineID starts as an empty IDType, so its element is written without text until a value
		/// is assigned.
		/// </summary>
		public IDType LineID { get; set; } = new IDType();
		[XmlElement("IncludedNote")]
		public List<NoteType> IncludedNote { get; set; } = new List<NoteType>();

		/// <summary>The contents of all notes, one a line.</summary>
		public string sGetTotalContent()
		{
			// Each note's text is itself newline-joined in NoteType.sGetTotalContent. Notes
			// holding ["a","b"] and ["c"] therefore give "a", "b" and "c" on three lines. A note
			// without content adds an empty line, and no notes at all give "".
			List<string> asLines = new List<string>();
			foreach(NoteType oNote in IncludedNote)
				asLines.Add(oNote.sGetTotalContent());
			return string.Join(Environment.NewLine, asLines);
		}
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class NoteType
	{
		public NoteType() { }
		/// <summary>
		/// XmlSerializer needs the parameterless constructor; this one is a shortcut that adds a
		/// single Content entry.
		/// </summary>
		public NoteType(string sContent) { Content.Add(new TextType(sContent)); }

		[XmlElement("Content")]
		public List<TextType> Content { get; set; } = new List<TextType>();
		/// <summary>
		/// SubjectCode starts as null, so no subject code is written unless one is set.
		/// </summary>
		public CodeType SubjectCode { get; set; }

		/// <summary>The contents of the note, one a line.</summary>
		public string sGetTotalContent()
		{
			// string.Join writes a null Value as an empty string, so a content entry without text
			// still takes up a line.
			List<string> asLines = new List<string>();
			foreach(TextType oText in Content)
				asLines.Add(oText.Value);
			return string.Join(Environment.NewLine, asLines);
		}
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class TradeProductType
	{
		[XmlElement("GlobalID")]
		public List<IDType> GlobalID { get; set; } = new List<IDType>();
		/// <summary>
		/// Here the seller and buyer IDs are pre-created and always serialized, unlike in
		/// ReferencedProductType, where they start as null.
		/// </summary>
		public IDType SellerAssignedID { get; set; } = new IDType();
		public IDType BuyerAssignedID { get; set; } = new IDType();
		[XmlElement("Name")]
		public List<TextType> Name { get; set; } = new List<TextType>();
		[XmlElement("Description")]
		public List<TextType> Description { get; set; } = new List<TextType>();
		[XmlElement("IncludedReferencedProduct")]
		public List<ReferencedProductType> IncludedReferencedProduct { get; set; } = new List<ReferencedProductType>();
		/// <summary>
		/// Without XmlElement, this list is written as one OriginTradeCountry wrapper element
		/// holding an ID child per country.
		/// </summary>
		[XmlArrayItem("ID", IsNullable = false)]
		public List<CountryIDType> OriginTradeCountry { get; set; } = new List<CountryIDType>();
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class ReferencedProductType
	{
		[XmlElement("GlobalID")]
		public List<IDType> GlobalID { get; set; } = new List<IDType>();
		/// <summary>
		/// These IDs start as null, so a referenced product carries seller or buyer IDs only when
		/// they are assigned.
		/// </summary>
		public IDType SellerAssignedID { get; set; }
		public IDType BuyerAssignedID { get; set; }
		[XmlElement("Name")]
		public List<TextType> Name { get; set; } = new List<TextType>();
		[XmlElement("Description")]
		public List<TextType> Description { get; set; } = new List<TextType>();
		[XmlElement("UnitQuantity")]
		public List<QuantityType> UnitQuantity { get; set; } = new List<QuantityType>();
	}

	// Unqualified data types (udt)

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class IDType
	{
		public IDType() { }
		public IDType(string sValue) { Value = sValue; }
		public IDType(string sValue, string sSchemeID) { Value = sValue; schemeID = sSchemeID; }

		/// <summary>
		/// schemeID is written as an XML attribute, and Value as the element's text.
		/// </summary>
		[XmlAttribute(DataType = "token")]
		public string schemeID { get; set; }
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class TextType
	{
		public TextType() { }
		public TextType(string sValue) { Value = sValue; }

		[XmlText()]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class CodeType
	{
		public CodeType() { }
		public CodeType(string sValue) { Value = sValue; }

		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class QuantityType
	{
		public QuantityType() { }
		/// <summary>
		/// new QuantityType("C62", 3m) writes unitCode="C62" as an attribute and 3 as the element
		/// text. XmlSerializer formats the decimal through XmlConvert, so 2.5m appears as 2.5 in
		/// any culture.
		/// </summary>
		public QuantityType(string sUnitCode, decimal cValue) { unitCode = sUnitCode; Value = cValue; }

		[XmlAttribute(DataType = "token")]
		public string unitCode { get; set; }
		[XmlText()]
		public decimal Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class MeasureType
	{
		/// <summary>
		/// MeasureType has the same attribute-plus-decimal shape as QuantityType but no convenience
		/// constructor.
		/// </summary>
		[XmlAttribute(DataType = "token")]
		public string unitCode { get; set; }
		[XmlText()]
		public decimal Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class NumericType
	{
		[XmlText()]
		public decimal Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	public class IndicatorType
	{
		/// <summary>
		/// The bool is written as a child element named Indicator, holding "true" or "false".
		/// </summary>
		[XmlElement("Indicator")]
		public bool Item { get; set; }
	}

	// Qualified data types (qdt)

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class CountryIDType
	{
		/// <summary>
		/// The qualified code types below all share this shape: a token written as element text.
		/// They differ only in their XML type name.
		/// </summary>
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class DocumentCodeType
	{
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class TaxTypeCodeType
	{
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class TaxCategoryCodeType
	{
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class ReferenceCodeType
	{
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}

	[Serializable()]
	[XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:12")]
	public class AllowanceChargeReasonCodeType
	{
		[XmlText(DataType = "token")]
		public string Value { get; set; }
	}
}
