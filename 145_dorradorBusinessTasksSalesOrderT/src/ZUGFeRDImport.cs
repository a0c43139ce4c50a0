using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// The ZUGFeRD document's import as a purchase order: its positions, names, prices and parties.
	/// </summary>
	public class ZUGFeRDImport
	{
		/// <summary>
		/// Adds position lPosCount (0-based) of type lPosType to the order, with the product when
		/// one is given; a failure counts in lErrorCount.
		/// </summary>
		public static bool mbCreateNewPosition(ClientInfo oClientInfo, PurchaseOrder oOrder, ZUGFeRDEnums.wfOrderType wfOrderType, int lPosCount, int lProductID, int lPosType, ref int lErrorCount)
		{
			PurchaseOrderPos oPos = new PurchaseOrderPos();
			oPos.gbNew(oClientInfo, (dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes)lPosType);
			oPos.oMember.set_Prop("PosIndex", lPosCount + 1);
			oPos.oMember.set_Prop("PosNumber", (lPosCount + 1).ToString());
			if(lProductID != 0 && !PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, false))
				{
				lErrorCount++;
				return false;
				}
			oOrder.Positions.bAdd(oPos);
			return true;
		}

		/// <summary>The reference order and product of a main position.</summary>
		public static void mSetMainPosProperty(ClientInfo oClientInfo, ZUGFeRDEnums.wfOrderType wfOrderType, DynamicObject oMember, int lReferenceOrderID, int lProductID)
		{
			oMember.set_Prop("ReferenceOrderID", lReferenceOrderID);
			oMember.set_Prop("ProductID", lProductID);
		}

		/// <summary>The first two product names become Name1 and Name2.</summary>
		public static void mSetNames(DynamicObject oMember, List<TextType> oNames)
		{
			if(oNames.Count > 0) oMember.set_Prop("Name1", oNames[0].Value);
			if(oNames.Count > 1) oMember.set_Prop("Name2", oNames[1].Value);
		}

		/// <summary>Price, price unit and quantity of a position.</summary>
		public static void mSetPosPrice(ClientInfo oClientInfo, DynamicObject oMember, decimal cPrice, decimal cQuantity, decimal cPriceUnit = 1)
		{
			oMember.set_Prop("Price", cPrice);
			oMember.set_Prop("PriceUnit", cPriceUnit == 0 ? 1 : cPriceUnit);
			oMember.set_Prop("Quantity", cQuantity);
		}

		/// <summary>The document's variants of a position (name and quantity).</summary>
		public static void mCreateVariants(ClientInfo oClientInfo, PurchaseOrderPos oPos, List<ReferencedProductType> oProducts, int lProductID, int lSupplierID, int lPreState)
		{
			foreach(ReferencedProductType oProduct in oProducts)
				{
				PurchaseOrderPosVar oVariant = new PurchaseOrderPosVar();
				oVariant.oMember.set_Prop("ProductID", lProductID);
				if(oProduct.Name.Count > 0) oVariant.oMember.set_Prop("VariantDesc", oProduct.Name[0].Value);
				decimal cQuantity = 0;
				foreach(QuantityType oQuantity in oProduct.UnitQuantity) cQuantity += oQuantity.Value;
				oVariant.oMember.set_Prop("Quantity", cQuantity);
				oPos.Variants.Add(oVariant);
				}
		}

		/// <summary>The rate of the first VAT entry, 0 without one.</summary>
		public static decimal cGetTaxRate(ClientInfo oClientInfo, List<TradeTaxType> oTaxes)
		{
			if(oTaxes == null) return 0;
			foreach(TradeTaxType oTax in oTaxes)
				if(oTax.ApplicablePercent != null) return oTax.ApplicablePercent.Value;
			return 0;
		}

		/// <summary>Name, address and country of a party into the properties of the prefix ("", "PA", "SU").</summary>
		public static void mSetTradeParty(DynamicObject oMember, TradePartyType oTradeParty, string sPrefix)
		{
			if(oTradeParty == null) return;
			if(oTradeParty.Name != null) oMember.set_Prop(sPrefix + "Name1", oTradeParty.Name.Value ?? "");
			TradeAddressType oAddress = oTradeParty.PostalTradeAddress;
			if(oAddress == null) return;
			if(oAddress.LineOne != null) oMember.set_Prop(sPrefix + "Street", oAddress.LineOne.Value ?? "");
			oMember.set_Prop(sPrefix + "PostalCode", oAddress.GetFirstPostcodeCode() ?? "");
			if(oAddress.CityName != null) oMember.set_Prop(sPrefix + "City", oAddress.CityName.Value ?? "");
			if(oAddress.CountryID != null) oMember.set_Prop(sPrefix + "Country", oAddress.CountryID.Value ?? "");
		}
	}

	/// <summary>Tax look-ups of the import.</summary>
	public class ZUGFeRDMethods
	{
		/// <summary>The tax key of a rate (tdTaxKeys), "" when none has it.</summary>
		public static string gsGetTaxKey(ClientInfo oClientInfo, decimal cTaxRate)
		{
			return DataMethods.gsGetDBValuePQ(oClientInfo, "MIN(TaxKey)", "tdTaxKeys", "TaxRate=@TaxRate", new QueryParams("TaxRate", cTaxRate), "");
		}
	}

	/// <summary>An e-invoice document the import reads.</summary>
	public interface IDocument
	{
		string GetInvoiceNumber();
		int lCreateOrder(ClientInfo oClientInfo, int lSupplier, int lOrderType);
	}
}
