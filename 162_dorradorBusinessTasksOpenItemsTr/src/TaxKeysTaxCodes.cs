/*
 * Each lookup reads one column of the tdTaxAccounts row for a sales flag, tax key and division.
 * moParams builds the three shared parameters, and the account getters pass only a column name to
 * mlAccount.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc
{
	/// <summary>
	/// The accounts of a tax key per division, on sales (SalesTax=-1) or purchases (SalesTax=0),
	/// as tdTaxAccounts holds them.
	/// </summary>
	public class TaxKeysTaxCodes
	{
		/// <summary>
		/// The template is read as text, giving "" when no row matches.
		/// </summary>
		public static string gsGetAccountTemplate(ClientInfo oClientInfo, bool bSales, int lTaxKey, int lDivisionNr)
		{
			return DataMethods.gsGetDBValuePQ(oClientInfo, "AccountTemplate", "tdTaxAccounts", "SalesTax=@SalesTax AND TaxKey=@TaxKey AND DivisionNr=@DivisionNr", moParams(bSales, lTaxKey, lDivisionNr), "");
		}

		public static int glGetDefaultAccount(ClientInfo oClientInfo, bool bSales, int lTaxKey, int lDivisionNr)
		{
			return mlAccount(oClientInfo, "ImpersonalAccount", bSales, lTaxKey, lDivisionNr);
		}

		public static int glGetTaxAccount(ClientInfo oClientInfo, bool bSales, int lTaxKey, int lDivisionNr)
		{
			return mlAccount(oClientInfo, "TaxAccount", bSales, lTaxKey, lDivisionNr);
		}

		public static int glGetCashDiscountAccount(ClientInfo oClientInfo, bool bSales, int lTaxKey, int lDivisionNr)
		{
			return mlAccount(oClientInfo, "CashDiscountAccount", bSales, lTaxKey, lDivisionNr);
		}

		/// <summary>
		/// A missing row yields 0, so a key without setup in that division gives account 0.
		/// </summary>
		private static int mlAccount(ClientInfo oClientInfo, string sField, bool bSales, int lTaxKey, int lDivisionNr)
		{
			return DataMethods.glGetDBValuePQ(oClientInfo, sField, "tdTaxAccounts", "SalesTax=@SalesTax AND TaxKey=@TaxKey AND DivisionNr=@DivisionNr", moParams(bSales, lTaxKey, lDivisionNr), 0);
		}

		private static QueryParams moParams(bool bSales, int lTaxKey, int lDivisionNr)
		{
			// bSales becomes -1, otherwise 0, which matches how SalesTax is stored.
			QueryParams oParams = new QueryParams("SalesTax", bSales ? -1 : 0);
			oParams.AddParam("TaxKey", lTaxKey);
			oParams.AddParam("DivisionNr", lDivisionNr);
			return oParams;
		}
	}
}
