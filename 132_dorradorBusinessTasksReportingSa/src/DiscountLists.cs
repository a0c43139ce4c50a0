/*
 * Builds the discount list report, which lists products with their quantity tiers and discount
 * percentages and is grouped by discount list. The body and page-count methods share msGetClause,
 * so both queries see the same filter from the request parameters. The body query returns blank
 * text columns for the product name and discount, and the row loop fills them from the HIDDEN
 * columns. The group title is read from the discount list record for each group value and shows
 * its description, whether discounts are shown, and the validity range.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
	/// <summary>
	/// Erzeugt den Report &quot;Rabattliste&quot;
	/// </summary>
	public class DiscountLists : IRptInterface
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Rabattliste");
		}
			
		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sInfoString = "";

			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// The group value is parsed as an integer and used as the DiscountListID to load
				// the list's header fields.
				int lDiscountList = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
				Recordset rstHelp = DataMethods.grsGetDBRecordset(oClientInfo, "DiscountListDesc,DiscountListType,ValidFrom,ValidTo, ExternalDiscount", "tdDiscountLists", "DiscountListID=" + lDiscountList, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
				string sDiscountList = DataMethods.gsGetDBValue(oClientInfo, "DiscountListDesc", "tdDiscountLists", "DiscountListID=" + lDiscountList, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
				sInfoString = Dictionary.gsTranslate(oClientInfo, "Rabattliste: $1");
				// Each $1 is replaced right after it is appended, so a later $1 for ValidFrom or
				// ValidTo is still free to be filled.
				sInfoString = StringFunctions.Replace(sInfoString, "$1", rstHelp.get_Fields("DiscountListDesc").sValue);
				
				// Only -1 (show discounts) and 0 (do not show) add a line; any other value adds
				// nothing.
				switch (rstHelp.get_Fields("ExternalDiscount").lValue)
				{
					case -1:
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> Rabatte ausweisen");
						break;

					case 0:
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> Rabatte nicht ausweisen");
						break;
				}
				if (!DataTypeFunctions.IsDBNull(rstHelp.get_Fields("ValidFrom").Value))
				{
					// Type 1 lists get a $2 prefix, which becomes the translated
					// "Aktionsrabattliste" at the end of the method.
					if (rstHelp.get_Fields("DiscountListType").lValue == 1)
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> $2: Gültig von $1");
					else
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> Gültig von $1");
					sInfoString = StringFunctions.Replace(sInfoString, "$1", rstHelp.get_Fields("ValidFrom").sValue);
				}
				// With only ValidTo set, this adds a bare "Gültig" so that the "bis" part below
				// reads as "valid until".
				if (DataTypeFunctions.IsDBNull(rstHelp.get_Fields("ValidFrom").Value) && !DataTypeFunctions.IsDBNull(rstHelp.get_Fields("ValidTo").Value))
				{
					if (rstHelp.get_Fields("DiscountListType").lValue == 1)
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> $2: Gültig ");
					else
						sInfoString += Dictionary.gsTranslate(oClientInfo, "<BR> Gültig ");
				}
				// For example, with both dates set, the title gets a line like "valid from
				// <ValidFrom> until <ValidTo>". With only ValidTo set, it reads "valid until
				// <ValidTo>".
				if (!DataTypeFunctions.IsDBNull(rstHelp.get_Fields("ValidTo").Value))
				{
					sInfoString += " " + Dictionary.gsTranslate(oClientInfo, "bis $1");
					sInfoString = StringFunctions.Replace(sInfoString, "$1", rstHelp.get_Fields("ValidTo").sValue);
				}
				sInfoString = StringFunctions.Replace(sInfoString, "$2", Dictionary.gsTranslate(oClientInfo, "Aktionsrabattliste"));

				// A checked chkNewPage ("-1") puts the $PageBreak$ marker before the title, so
				// each discount list group starts on a new page.
				if (XmlFunctions.gsGetXMLText(sParams, "chkNewPage", "0") == "-1")
					sInfoString = "$PageBreak$" + sInfoString;
			}
			return sInfoString;
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			oHeader.gAddItem("70", "Artikelnummer");
			oHeader.gAddItem("*", "Beschreibung");
			oHeader.gAddItem("70", "Ab Menge", wfIRptInterface.PublicEnums.wfEnumAligns.EnumRight);
			oHeader.gAddItem("30", "Einheit");
			oHeader.gAddItem("70", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.EnumRight);
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oHeader;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rstData;
			System.Int32 lPageSize = Convert.ToInt32(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			string sOrder, sSelect;
			string sClause;
			string sInternalLanguage;
			string sProductComment;
			
			sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// Only letters, digits, underscore, space, dot and comma are accepted, for example
			// "ProductNumber DESC". Any other value, or an empty one, falls back to ProductNumber
			// because it is put straight into ORDER BY after "p.".
			if (sOrder != null && !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_ .,]+$"))
				sOrder = "ProductNumber";
			sClause = msGetClause(oClientInfo, sParams);

			if (sClause.bIsNotNullOrEmpty())
				sClause = " WHERE " + sClause;

			// ProductName and Discount are selected as empty VARCHAR columns, and Quantity is
			// selected as text, so the loop below can write formatted strings into them. The
			// product description join is limited to the user's language, so it gives at most that
			// language's row for each product.
			sSelect = "SELECT p.ProductID as EntityProducts, p.ProductNumber, CONVERT(VARCHAR(80), '') as ProductName, " +
				" CONVERT(VARCHAR(50), dlp.Quantity) as Quantity, ISNULL(p.SalesUnit,p.BaseUnit), " +
				" CONVERT(VARCHAR(50), '') as Discount, dl.DiscountListID as RptGroupDiscountListID, " +
				" p.Matchcode as HIDDENMatchCode, p.ProductID as HIDDENProductID, " +
				" dlp.Discount as HIDDENDiscount, " +
				" dlp.Quantity as HIDDENQuantity, p.Name1 as HIDDENName1, p.Name2 as HIDDENName2, " +
				" pv.VariantDesc as HIDDENVariantDesc, " +
				" pd.Name1 as HIDDENPDName1, pd.Name2 as HIDDENPDName2, pd.Language as HiddenLanguage " +
				" FROM tdProducts as p  " +
				" INNER JOIN (tdDiscountLists as dl  " +
				" INNER JOIN tdDiscountListProducts as dlp ON dl.DiscountListID = dlp.DiscountListID)       " +
				" ON p.ProductID = dlp.ProductID  " +
				" LEFT JOIN tdProductDesc pd ON p.ProductID=pd.ProductID AND pd.Language=" + User.gsGetUserLanguage(oClientInfo).gs2Sql() +
				"  LEFT JOIN tdProductVariants pv ON dlp.ProductID=pv.ProductID AND dlp.VariantID=pv.VariantID " + sClause +
				" ORDER BY dl.DiscountListDesc ,p." + sOrder + ", pv.VariantID, HIDDENQuantity";

			sInternalLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", null, 0, 0);
			rstData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSelect, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);

			// Builds the display text for each row on the current page from the HIDDEN columns.
			while (!rstData.EOF)
			{
				// A zero quantity is shown as blank, and any other quantity is formatted with two
				// decimals from the numeric HIDDENQuantity.
				if (rstData.get_Fields("Quantity").cValue == 0)
					rstData.get_Fields("Quantity").Value = null;
				else
					rstData.get_Fields("Quantity").Value = rstData.get_Fields("HIDDENQuantity").cValue.gsFormatNumber(2);
				bool bInternalLanguage = sInternalLanguage == rstData.get_Item("HiddenLanguage").sValue;
				sProductComment = "";
				// A translated description is used only when the user's language is not the
				// internal language and Name1 exists for it. Otherwise the product's own names are
				// used, and the match code is the last fallback. For example, Name1 "Bolt", Name2
				// "M8" and variant "zinc" give "Bolt; M8 - zinc".
				if (!bInternalLanguage && !DataTypeFunctions.IsNull(rstData.get_Item("HIDDENPDName1").Value))
				{
					sProductComment = rstData.get_Item("HIDDENPDName1").sValue;
					if (!DataTypeFunctions.IsNull(rstData.get_Item("HIDDENPDName2").Value))
						sProductComment += "; " + rstData.get_Item("HIDDENPDName2").sValue;
				}

				else if (!rstData.get_Fields("HIDDENName1").Value.IsDBNull())
				{
					sProductComment = rstData.get_Fields("HIDDENName1").sValue;
					if (!rstData.get_Fields("HIDDENName2").Value.IsDBNull())
						sProductComment += "; " + rstData.get_Fields("HIDDENName2").sValue;
				}
				else
					sProductComment = rstData.get_Fields("HIDDENMatchCode").sValue;
				if (!rstData.get_Fields("HIDDENVariantDesc").Value.IsDBNull())
					sProductComment += " - " + rstData.get_Fields("HIDDENVariantDesc").sValue;
				rstData.get_Fields("ProductName").Value = sProductComment;

				// The stored discount is formatted with two decimals and a percent sign, for
				// example 5 becomes "5.00 %" in the client's number format.
				rstData.get_Fields("Discount").Value = Currencies.gsCurrFormat(oClientInfo, rstData.get_Fields("HIDDENDiscount").cValue, Convert.ToString(2), -1) + " %";
					
				rstData.MoveNext();
			}
			// Moves back to the first row so the caller reads the page from the start after the
			// fill loop.
			rstData.MoveFirst();

			return rstData;
		}

		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			System.Int32 lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			System.Int32 lPageCount;
			string sTables, sClause;
			sClause = msGetClause(oClientInfo, sParams);

			// These joins match the body query without the product description join. This lets the
			// clause from msGetClause, which uses the p, dl, dlp and pv aliases, filter both
			// queries.
			sTables = "tdProducts as p  " +
				" INNER JOIN (tdDiscountLists as dl  " +
				" INNER JOIN tdDiscountListProducts as dlp ON dl.DiscountListID = dlp.DiscountListID)       " +
				" ON p.ProductID = dlp.ProductID  " +
				" LEFT JOIN tdProductVariants pv ON dlp.ProductID=pv.ProductID AND dlp.VariantID=pv.VariantID ";

			lPageCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
			if (lPageCount > 0)
			{
				// Rounds up to whole pages, for example 101 rows with a page size of 50 give (100
				// / 50) + 1 = 3 pages.
				return (lPageCount - 1) / lPageSize + 1;
			}
			else
				return 0;
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			// The free filter clause is written against full table names, so it is rewritten to
			// the p, dlp and dl aliases used in both queries.
			string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

			sClause = StringFunctions.Replace(sClause, "tdProducts.", "p.");

			sClause = StringFunctions.Replace(sClause, "tdDiscountListProducts.", "dlp.");
			sClause = StringFunctions.Replace(sClause, "tdDiscountLists.", "dl.");

			string sID = XmlFunctions.gsGetXMLText(sParams, "txtDiscountList");
			// A list ID that is missing or converts to 0 adds no filter, so all discount lists are
			// included.
			if (sID.bIsNotNullOrEmpty() && sID.glCInt() != 0)
			{
				sClause = sClause.gsClauseAnd("dl.DiscountListID = " + sID.glCInt());
			}

			string sDiscountListType = XmlFunctions.gsGetXMLText(sParams, "cboDiscountListType");
			if (sDiscountListType.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("dl.DiscountListType = " + sDiscountListType.glCInt());
			// The product number range includes both ends and is compared as quoted text, so each
			// end can be given without the other.
			string sProductDummpExt = XmlFunctions.gsGetXMLText(sParams, "txtProductFromExt"); // von Artikel-Nr
			if (sProductDummpExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("p.ProductNumber >= " + sProductDummpExt.gs2Sql());
			sProductDummpExt = XmlFunctions.gsGetXMLText(sParams, "txtProductToExt"); // bis Artikel-Nr
			if (sProductDummpExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("p.ProductNumber <= " + sProductDummpExt.gs2Sql());

			string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				// Without chkSubGroups the match is exact. With it, the group's tree path is
				// looked up, and a LIKE prefix match on that path takes in every group below it.
				// If no tree path is found, it falls back to the exact match.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("p.ProductGroup=" + sProductGroup.gs2Sql());
				else
				{
					string sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
					if (sTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("p.ProductGroup=" + sProductGroup.gs2Sql());

				}

			}
			// 1 keeps active products whose variant is missing or not expired, 2 keeps only
			// inactive products (-1), and any other value adds no filter.
			System.Int32 lInActive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowInactive"));
			if (lInActive == 1)
			{
				sClause = sClause.gsClauseAnd("p.InActive=0");
				sClause = sClause.gsClauseAnd("(pv.IsExpired IS NULL OR pv.IsExpired=0)");
			}
			else if (lInActive == 2)
			{
				sClause = sClause.gsClauseAnd("p.InActive=-1");
			}
			return sClause;
		}

	}
}
