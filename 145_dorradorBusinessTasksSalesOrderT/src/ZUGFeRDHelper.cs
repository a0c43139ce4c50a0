using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// Look-ups and conversions between the program's orders and the ZUGFeRD document.
	/// </summary>
	public class ZUGFeRDHelper
	{
		/// <summary>Culture of all numbers and dates written to or read from the document.</summary>
		public static readonly CultureInfo oCulture = CultureInfo.InvariantCulture;

		/// <summary>The date formats of the document (UNTDID 2379).</summary>
		public class DateTimeType
		{
			public static string sGetFormat(string sFormatCode)
			{
				switch(sFormatCode)
					{
					case "610": return "yyyyMM";
					case "616": return "yyyyww";
					default: return "yyyyMMdd";
					}
			}
		}

		/// <summary>The program's quantity units and their UN/ECE Recommendation 20 codes.</summary>
		public class QuantityCodes
		{
			private static readonly string[,] masUnits = {
				{ "Stk", "C62" }, { "St", "C62" }, { "Stück", "C62" }, { "kg", "KGM" }, { "g", "GRM" }, { "t", "TNE" },
				{ "m", "MTR" }, { "cm", "CMT" }, { "mm", "MMT" }, { "km", "KMT" }, { "m2", "MTK" }, { "m²", "MTK" }, { "m3", "MTQ" }, { "m³", "MTQ" },
				{ "l", "LTR" }, { "h", "HUR" }, { "Std", "HUR" }, { "min", "MIN" }, { "Tag", "DAY" }, { "Paar", "PR" }, { "Set", "SET" }, { "Pauschal", "LS" } };

			/// <summary>The code of a unit; "" for a unit without one.</summary>
			public static string sGetQuantityUnitCodeFromUnit(string sUnit)
			{
				for(int i = 0; i < masUnits.GetLength(0); i++)
					if(string.Equals(masUnits[i, 0], sUnit, StringComparison.OrdinalIgnoreCase)) return masUnits[i, 1];
				return "";
			}

			/// <summary>The first unit of a code; "" for a code without one.</summary>
			public static string sGetUnitFromQuantityUnitCode(string sCode)
			{
				for(int i = 0; i < masUnits.GetLength(0); i++)
					if(string.Equals(masUnits[i, 1], sCode, StringComparison.OrdinalIgnoreCase)) return masUnits[i, 0];
				return "";
			}
		}

		/// <summary>Holds the order whose sums the settlement is built from.</summary>
		public class OrderMonetarySummation
		{
			public readonly dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder;
			public OrderMonetarySummation(dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder) { this.oOrder = oOrder; }
		}

		/// <summary>The reference code (UNTDID 1153) of a parent order's type: an offer (sales type 1) AAG.</summary>
		public class ReferenceTypeCode
		{
			public ZUGFeRDEnums.wfReferencedDocumentTypeCode wfCode = ZUGFeRDEnums.wfReferencedDocumentTypeCode.empty;
			public ReferenceTypeCode(int lOrderType, ZUGFeRDEnums.wfOrderType wfOrderType)
			{
				if(wfOrderType == ZUGFeRDEnums.wfOrderType.Sales && lOrderType == 1) wfCode = ZUGFeRDEnums.wfReferencedDocumentTypeCode.AAG;
			}
		}

		/// <summary>Name, department and ways to reach a contact (tdContacts).</summary>
		public class TradeContact
		{
			public string ContactName = "", Department = "", EMail = "", PhoneNr = "", FaxNr = "";
			public TradeContact(ClientInfo oClientInfo, int lContactID)
			{
				Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdContacts", "ContactID=@ContactID", new QueryParams("ContactID", lContactID));
				if(rs.EOF) return;
				ContactName = rs["ContactName"].sValue;
				if(ContactName == "") ContactName = sGetName(rs["FirstName"].sValue, rs["LastName"].sValue);
				Department = rs["Department"].sValue;
				EMail = rs["EMail"].sValue;
				PhoneNr = rs["PhoneNr"].sValue;
				FaxNr = rs["FaxNr"].sValue;
			}
		}

		/// <summary>Name, description and EAN (scheme 0160) of a position's variant.</summary>
		public class ReferencedProductType
		{
			public string Name = "", Description = "";
			public KeyValuePair<string, string> GlobalID = new KeyValuePair<string, string>("", "");
			public ReferencedProductType(ClientInfo oClientInfo, int lCustomerID, dorrador.BusinessTasks.Sales.Orders.SalesOrderPos oPos, dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar oVariant)
			{
				Name = oVariant.oMember.get_sProp("VariantDesc", oVariant.oMember.get_sProp("Name1", ""));
				Description = oPos.oMember.get_sProp("Name1", "");
				string sEAN = oVariant.oMember.get_sProp("EANNumber", "");
				if(sEAN != "") GlobalID = new KeyValuePair<string, string>("0160", sEAN);
			}
		}

		/// <summary>The seller party as the import keeps it between its steps (a client value).</summary>
		public class TradePartyType
		{
			public ZUGFeRD1.TradePartyType oTradeParty;
			public TradePartyType(ZUGFeRD1.TradePartyType oTradeParty) { this.oTradeParty = oTradeParty; }
			public string ToXmlString()
			{
				if(oTradeParty == null) return "";
				using(StringWriter oWriter = new StringWriter())
					{
					new XmlSerializer(typeof(ZUGFeRD1.TradePartyType)).Serialize(oWriter, oTradeParty);
					return oWriter.ToString();
					}
			}
		}

		/// <summary>One payment condition found for the document's payment terms.</summary>
		public class PaymentCondition
		{
			public int lConditionID;
			public DateTime dtValutaDate = DateTime.MinValue;
			public decimal cPaymentSum;
			public int lAssigned;
			public string sConditionDesc = "";
		}

		/// <summary>
		/// The payment conditions of the document's payment terms: a term whose description names a
		/// condition (tdPaymentConditions.ConditionDesc) takes it (lAssigned 1), any other term the
		/// default condition with the term's text.
		/// </summary>
		public class PaymentConditions
		{
			public List<PaymentCondition> Conditions = new List<PaymentCondition>();

			public PaymentConditions() { }

			public PaymentConditions(ClientInfo oClientInfo, DateTime dtInvoiceDate, List<TradePaymentTermsType> oTerms, int lDefaultPaymentCondition, string sPaymentMeansCode)
			{
				if(oTerms == null) return;
				foreach(TradePaymentTermsType oTerm in oTerms)
					{
					PaymentCondition oCondition = new PaymentCondition();
					foreach(TextType oText in oTerm.Description)
						oCondition.sConditionDesc += oText.Value;
					oCondition.lConditionID = DataMethods.glGetDBValuePQ(oClientInfo, "ConditionID", "tdPaymentConditions", "ConditionDesc=@Desc", new QueryParams("Desc", oCondition.sConditionDesc), 0);
					oCondition.lAssigned = oCondition.lConditionID != 0 ? 1 : 0;
					if(oCondition.lConditionID == 0) oCondition.lConditionID = lDefaultPaymentCondition;
					if(oTerm.DueDateDateTime != null && oTerm.DueDateDateTime.Item != null && !string.IsNullOrEmpty(oTerm.DueDateDateTime.Item.Value))
						oCondition.dtValutaDate = oTerm.DueDateDateTime.Item.dtGetDate();
					Conditions.Add(oCondition);
					}
			}

			public static PaymentConditions GetInstance(ClientInfo oClientInfo, string sXml)
			{
				using(StringReader oReader = new StringReader(sXml))
					{
					return new XmlSerializer(typeof(PaymentConditions)).Deserialize(oReader) as PaymentConditions;
					}
			}

			public string ToXmlString()
			{
				using(StringWriter oWriter = new StringWriter())
					{
					new XmlSerializer(typeof(PaymentConditions)).Serialize(oWriter, this);
					return oWriter.ToString();
					}
			}
		}

		/// <summary>Name 1 and name 2 joined by a blank, either may be empty.</summary>
		public static string sGetName(string sName1, string sName2)
		{
			return (sName1.Trim() + " " + sName2.Trim()).Trim();
		}

		/// <summary>The document's language code (ISO 639-1) of the program's language.</summary>
		public static string sGetZUGFeRDLanguage(string sLanguage)
		{
			switch(sLanguage.ToUpperInvariant())
				{
				case "": case "D": case "DE": return "de";
				case "E": case "EN": return "en";
				case "F": case "FR": return "fr";
				case "I": case "IT": return "it";
				case "S": case "ES": return "es";
				default: return sLanguage.ToLowerInvariant();
				}
		}

		/// <summary>The program's language of the document's language code.</summary>
		public static string sConvertZUGFeRDLanguage(string sLanguage)
		{
			switch((sLanguage ?? "").ToLowerInvariant())
				{
				case "de": return "D";
				case "en": return "E";
				case "fr": return "F";
				case "it": return "I";
				case "es": return "S";
				default: return (sLanguage ?? "").ToUpperInvariant();
				}
		}

		/// <summary>The orders an order came from (its reference order), with type, number and date.</summary>
		public static Recordset getParentReferenceOrders(ClientInfo oClientInfo, int lOrderID, ZUGFeRDEnums.wfOrderType wfOrderType)
		{
			string sTable = wfOrderType == ZUGFeRDEnums.wfOrderType.Sales ? "tdSalesOrders" : "tdPurchaseOrders";
			return DataMethods.grsGetDBRecordsetPQ(oClientInfo, "OrderID,OrderType,OrderNumber,OrderDate", sTable,
				"OrderID IN (SELECT ReferenceOrderID FROM " + sTable + " WHERE OrderID=@OrderID)", new QueryParams("OrderID", lOrderID));
		}

		/// <summary>The company data of a division (division 0: the holding) from the general properties.</summary>
		public static DynamicObject getMainGeneralProperties(ClientInfo oClientInfo, int lDivisionNr)
		{
			DynamicObject oCompany = new DynamicObject();
			foreach(string sName in new[] { "DatabaseDesc", "Street", "PostalCode", "City", "Country", "PhoneNr", "FaxNr", "EMail", "TaxNumber", "EUVATNumber", "DUNSNumber" })
				oCompany.set_Prop(sName, GeneralProperties.gsGetGeneralProperty(oClientInfo, sName, "", lDivisionNr));
			return oCompany;
		}

		/// <summary>The house bank account (tdBankAccounts) payments are made to.</summary>
		public static DynamicObject getBankAccount(ClientInfo oClientInfo, string sCurrUnit, int lDivisionNr)
		{
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BankAccountName AS BankAccountOwner, IBAN AS BankIBAN, BIC AS BankBIC", "tdBankAccounts", "", "", "BankAccountID");
			List<DynamicObject> oList = Extensions.goDynObjectList(rs);
			return oList.Count > 0 ? oList[0] : new DynamicObject();
		}

		/// <summary>The customer's bank data (tdBankData): the given row, else the customer's default.</summary>
		public static DynamicObject getCustomerBankData(ClientInfo oClientInfo, int lBankDataID, int lCustomerID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBankData", "BankDataID=@BankDataID", new QueryParams("BankDataID", lBankDataID));
			if(rs.EOF)
				rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdBankData", "CustomerID=@CustomerID", new QueryParams("CustomerID", lCustomerID), "", "DefaultBank, BankDataID");
			List<DynamicObject> oList = Extensions.goDynObjectList(rs);
			return oList.Count > 0 ? oList[0] : new DynamicObject();
		}

		/// <summary>Clause finding bank data by IBAN, else by account and bank number.</summary>
		public static string msGetScanBankDataClause(string sAccountNumber, string sBankNumber, string sIBAN)
		{
			if(!string.IsNullOrEmpty(sIBAN))
				return "BankIBAN=" + DataTools.gsStr2Sql(sIBAN);
			return "BankAccountNumber=" + DataTools.gsStr2Sql(sAccountNumber ?? "") + " AND BankNumber=" + DataTools.gsStr2Sql(sBankNumber ?? "");
		}

		/// <summary>The EAN of a product's unit (tdProductUnits.UnitEANNumber).</summary>
		public static string sGetProductEANNumber(ClientInfo oClientInfo, int lProductID, string sUnit)
		{
			QueryParams oParams = new QueryParams("ProductID", lProductID);
			oParams.AddParam("Unit", sUnit);
			return DataMethods.gsGetDBValuePQ(oClientInfo, "UnitEANNumber", "tdProductUnits", "ProductID=@ProductID AND Unit=@Unit", oParams, "");
		}

		/// <summary>The tax category (UNTDID 5305): S with a rate, K for an EU tax key without, else E.</summary>
		public static string sGetTradeTaxCategoryCode(ClientInfo oClientInfo, int lTaxKey, decimal cTaxRate)
		{
			if(cTaxRate != 0) return "S";
			string sEUCountry = DataMethods.gsGetDBValuePQ(oClientInfo, "TaxEUCountry", "tdTaxKeys", "TaxKey=@TaxKey", new QueryParams("TaxKey", lTaxKey), "");
			return string.IsNullOrEmpty(sEUCountry) ? "E" : "K";
		}

		/// <summary>Recalculates the sales order before its positions are written.</summary>
		public static void mRecalcOrder(ClientInfo oClientInfo, dorrador.BusinessTasks.Sales.Orders.SalesOrder oOrder)
		{
			dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
		}

		/// <summary>The supplier of an imported document.</summary>
		public static int lGetSupplierId(ClientInfo oClientInfo, Document oDocument)
		{
			return oDocument.lGetSupplierId(oClientInfo);
		}

		/// <summary>The supplier's purchase order of the type that the document's references name (0: none).</summary>
		public static int lGetReferenceOrderID(ClientInfo oClientInfo, int lOrderType, SupplyChainTradeTransactionType oTransaction, int lSupplierID)
		{
			foreach(string sNumber in oTransaction.GetReferencedDocumentNumbers())
				{
				if(string.IsNullOrEmpty(sNumber)) continue;
				QueryParams oParams = new QueryParams("OrderNumber", sNumber);
				oParams.AddParam("SupplierID", lSupplierID);
				oParams.AddParam("OrderType", lOrderType);
				int lOrderID = DataMethods.glGetDBValuePQ(oClientInfo, "OrderID", "tdPurchaseOrders", "OrderNumber=@OrderNumber AND SupplierID=@SupplierID AND OrderType=@OrderType", oParams, 0);
				if(lOrderID != 0) return lOrderID;
				}
			return 0;
		}

		/// <summary>
		/// The product of a line: by the supplier's product number, the EAN, then the own product
		/// number; a line without a product becomes a text position (lPosType 4).
		/// </summary>
		public static int lGetProductId(ClientInfo oClientInfo, TradeProductType oProduct, ZUGFeRDEnums.wfOrderType wfOrderType, int lSupplierID, ref int lPosType, ref int lPreState)
		{
			int lProductID = 0;
			string sSellerID = oProduct.SellerAssignedID == null ? "" : oProduct.SellerAssignedID.Value;
			string sBuyerID = oProduct.BuyerAssignedID == null ? "" : oProduct.BuyerAssignedID.Value;
			if(!string.IsNullOrEmpty(sSellerID))
				{
				QueryParams oParams = new QueryParams("SupplierProductNumber", sSellerID);
				oParams.AddParam("SupplierID", lSupplierID);
				lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProductSuppliers", "SupplierProductNumber=@SupplierProductNumber AND SupplierID=@SupplierID", oParams, 0);
				}
			foreach(IDType oGlobalID in oProduct.GlobalID)
				if(lProductID == 0 && !string.IsNullOrEmpty(oGlobalID.Value))
					lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProductUnits", "UnitEANNumber=@EAN", new QueryParams("EAN", oGlobalID.Value), 0);
			if(lProductID == 0 && !string.IsNullOrEmpty(sBuyerID))
				lProductID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductID", "tdProducts", "ProductNumber=@ProductNumber", new QueryParams("ProductNumber", sBuyerID), 0);
			lPosType = lProductID != 0 ? (int)ZUGFeRDEnums.wfPosType.Position : (oProduct.Name.Count > 0 || !string.IsNullOrEmpty(sSellerID) ? 2 : 4);
			return lProductID;
		}

		/// <summary>Whether the line's tax rate is the rate of the position's tax key.</summary>
		public static bool bValidatePositionTax(ClientInfo oClientInfo, List<TradeTaxType> oTaxes, int lTaxKey)
		{
			if(oTaxes == null || oTaxes.Count == 0) return true;
			return ZUGFeRDImport.cGetTaxRate(oClientInfo, oTaxes) == Tax.gcGetTaxRate2(oClientInfo, lTaxKey);
		}
	}
}
