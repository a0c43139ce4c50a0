/*
 * Builds a customer-product list report with one row per product assigned to a customer, showing
 * variant, customer-specific descriptions and prices, weights and an optional product image. The
 * shared table list (msTables) and filter (msGetClause) feed both the row count in
 * glGetRptPageCount and the paged query in grsGetRptBody, so both agree on what a page holds. The
 * chkNoGroups parameter switches between two layouts. In the flat list every row shows customer
 * columns. In the grouped list the customer ID is returned as RptGroupValue, and
 * gsGetRptInfoString turns it into a group title. Attribute columns are collected into two
 * instance fields while the header is built, and those fields are appended to the query when the
 * body is read.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
	/// <summary>
	/// Kundenartikelliste
	/// </summary>
	public class CustomerProductsList : IRptInterface
	{
		//##ModelId=48F9B42502A5
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Kunden-Artikelliste");
		}

		//##ModelId=48F9B42502AA
		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sText = "";

			// Only the group title is produced; every other info string comes back empty. The
			// group value is the CustomerID that grsGetRptBody selects as RptGroupValue when
			// grouping is on.
			if(nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				//Kundenartikelliste nach Kunde gruppiert

				Recordset rsRecords = DataMethods.grsGetDBRecordset(oClientInfo, "CustomerNumber,Matchcode", "tdCustomers INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID", 
					"CustomerID=" +  DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				// An unknown customer ID leaves the text empty instead of failing.
				if(!rsRecords.EOF)
				{
					// Both labels are translated in one call, and the array order fixes which
					// index holds which label.
					string[] sTranslations = new string[]{"Kundennummer", "Kurzbezeichnung"};
					Dictionary.gbTranslateArray(oClientInfo, ref sTranslations);
					// For customer number 10042 and matchcode MUELLER this yields "<label0>: 10042
					// $entityCustomers$; <label1>: MUELLER", with the $entityCustomers$ token
					// passed through unchanged.
					sText = sTranslations[0] + ": " + rsRecords.get_Fields("CustomerNumber").sValue + " $entityCustomers$; " + sTranslations[1] + ": " + rsRecords.get_Fields("Matchcode").sValue;
				}
			}

			if(sText.bIsNotNullOrEmpty()) 
				return sText;
			else
				return "";		
		}

		//##ModelId=48F9B42502B2
		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{		
			bool bHasAttributeModul = Editions.gbCheckDBEditions(oClientInfo, "WWS4");

			clsRptHeader oRptHeader = new clsRptHeader();

			// Customer columns are only needed in the flat list; in grouped mode the customer
			// appears in the group title instead.
			if(mbNoGroups(oClientInfo, sParams))
			{
				//if NoGroups: add Customer stuff to header 
				oRptHeader.gAddItem("80", "Kundennummer", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
				oRptHeader.gAddItem("150", "Kundenkurzbez.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			}
			//Produkt
			oRptHeader.gAddItem("120", "Artikelnummer", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			// Header entries must stay in the same order as the fields selected in grsGetRptBody,
			// from ProductNumber through ProductImg. Adding or moving a column here means moving
			// the matching SQL expression too.
			oRptHeader.gAddItem("120", "Hersteller-Artikelnr.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("*", "Artikelkurzbez.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Artikelbez.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Artikelbez." + "2", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			//Variante
			if(bHasAttributeModul)
				oRptHeader.gAddItem("120", "Variante", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			else
				oRptHeader.gAddItem("120", "Variante", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);

			//Preis
			oRptHeader.gAddItem("100", "EAN-Nummer", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Referenznummer", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Kundenbez.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Kundenbez." + "2", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			// This is the description actually used: the customer variant text, else the
			// customer's own Name1, else the product's Name1.
			oRptHeader.gAddItem("120", "Verwendete Bez.", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Verwendete Bez." + "2", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Kunden-Langtext", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Artikel-Langtext", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("100", "Preiseinheit", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);
			oRptHeader.gAddItem("120", "Preis", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);
			oRptHeader.gAddItem("120", "Währung", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Ab Menge", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);
			oRptHeader.gAddItem("50", "ME", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			// BME/VME shows the product's sales unit, or the base unit when that is empty, whereas
			// ME prefers the customer unit.
			oRptHeader.gAddItem("50", "BME/VME", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			oRptHeader.gAddItem("120", "Vereinbarungsdatum", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);

			//Gewicht
			oRptHeader.gAddItem("120", "Int.Wert", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);

			oRptHeader.gAddItem("80", "Gewicht", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);
			oRptHeader.gAddItem("80", "Netttogewicht", PublicEnums.wfEnumAligns.wfRptAlignRight,"", 0);
			oRptHeader.gAddItem("50", "GE", PublicEnums.wfEnumAligns.wfRptAlignRight, "", 0);
			
			oRptHeader.gAddItem("250", "Artikel-Memotext", PublicEnums.wfEnumAligns.wfRptAlignLeft,"", 0);
			// grsGetRptBody fills this column with an img tag when a readable main picture exists.
			oRptHeader.gAddItem("80", "Artikelbild", PublicEnums.wfEnumAligns.wfRptAlignCenter,"", 0);

			//Attributes
			ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oRptHeader, true, "tdProducts.ProductID", ref sAttrFields, ref sAttrTables);

			// Runs after all columns have been added, so the fixed labels above are translated in
			// one pass.
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oRptHeader;
		}

		//##ModelId=48F9B42502B7
		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			 
			// This page size is the same setting glGetRptPageCount divides by, so page numbers
			// line up with the count.
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// Abfrage bilden
			string sClause;
			string sEntityCustomers;
			string sFields;
			string sSQL;
			// Flat mode selects customer number and matchcode as visible columns. Grouped mode
			// selects only the customer ID under the alias RptGroupValue.
			if(mbNoGroups(oClientInfo, sParams))
				sEntityCustomers = "tdCustomers.CustomerID as EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode";
			else
				sEntityCustomers = "tdProductCustomers.CustomerID AS RptGroupValue";
			// COALESCE and ISNULL supply fallbacks: variant EAN, then product EAN, then an empty
			// string; customer variant description, then customer name; customer unit, then sales
			// price unit, sales unit and base unit. ProductImg starts as placeholder text that the
			// picture loop may replace.
			sFields = sEntityCustomers
				+ ", tdProductCustomers.ProductID AS EntityProducts, tdProducts.ProductNumber, tdProducts.ManufacturerNumber, tdProducts.Matchcode, tdProducts.Name1, tdProducts.Name2, tdProductVariants.VariantID AS EntityProductVariants, tdProductVariants.VariantDesc, COALESCE(tdProductVariants.EANNumber,tdProducts.EANNumber,'') as EANNumber, ISNULL(tdProductCustomers.ReferenceNumber, ''), ISNULL(tdProductCustomerVariants.CustomerVariantDesc,tdProductCustomers.Name1),tdProductCustomers.Name2,ISNULL(ISNULL(tdProductCustomerVariants.CustomerVariantDesc,tdProductCustomers.Name1),tdProducts.Name1),ISNULL(tdProductCustomers.Name2,tdProducts.Name2),tdProductCustomers.DescriptionText, tdProductDesc.DescriptionText, tdProducts.PriceUnit, tdProductCustomerPrices.Price, tdProductCustomers.CurrUnit, tdProductCustomerPrices.Quantity, " +
				" COALESCE(tdProductCustomers.CustomerUnit,tdProducts.SalesPriceUnit,tdProducts.SalesUnit,tdProducts.BaseUnit), " + 
				//bei Einkaufspreisen ist Salesunit hier leer.
				" COALESCE(tdProducts.SalesUnit, tdProducts.BaseUnit), " + 
				" tdProductCustomers.PriceDate, tdProducts.ValuationPrice, " +
				" tdProducts.ProductWeight, tdProducts.ProductNetWeight, tdProducts.WeightUnit, tdProducts.MemoText, " + 
				" '*placeHolder_image*' AS ProductImg ";

			// sAttrFields and sAttrTables hold what the header build stored. If goGetRptHeader has
			// not run on this instance, they are still empty and no attribute columns are queried.
			sFields += sAttrFields;

			// The LEFT JOIN to tdProductCustomerPrices can give several rows for one product and
			// customer, one per price row.
			sSQL = "SELECT " + sFields + " FROM " + msTables(oClientInfo, sParams) + sAttrTables;
			// Where-Klausel bilden
			sClause = msGetClause(oClientInfo, sParams);
			
			if(sClause.bIsNotNullOrEmpty()) 
				sSQL += " WHERE " + sClause;

			// Sortierung
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The sort expression comes from the parameters and is only kept if it consists of
			// word characters, dots, spaces, commas and square brackets. Anything else, or an
			// empty value, falls back to ProductNumber. For example, "tdProducts.Matchcode" is
			// kept and "Name1)" is replaced.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "tdProducts.ProductNumber";

			// ProductID and CustomerID are appended as tie-breakers so rows have a fixed order
			// across pages. In grouped mode CustomerID leads so each customer's rows stay
			// together; for example "tdProducts.Matchcode" becomes "
			// tdProductCustomers.CustomerID, tdProducts.Matchcode, tdProducts.ProductID".
			if(mbNoGroups(oClientInfo, sParams))
				sOrder += ", tdProducts.ProductID, tdProductCustomers.CustomerID";
			else
			{
				//nach Kundennummern gruppieren
				sOrder = " tdProductCustomers.CustomerID, " + sOrder + ", tdProducts.ProductID";
			}
			sClause = " ORDER BY " + sOrder;
		
			if(sClause.bIsNotNullOrEmpty()) 
				sSQL = sSQL + sClause;
			
			// Abfrage übergeben
			Recordset rsReport = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

			string sReportType = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			// The Artikelbild column setting for this report type decides whether picture links
			// are looked up at all; true is passed as the default.
			if(ReportingTools.gbSettingShowCol(oClientInfo, sReportType, "Artikelbild", true))
			{
				//Artikelbild
				while(!rsReport.EOF)
				{
					// Runs once per row on the fetched page, so each row costs one document lookup
					// and, when a document is found, a permission check.
					int lArtID = rsReport.get_Item("EntityProducts").lValue;
					
					// 0 is the default when no matching main-picture reference exists, and 0 skips
					// the row.
					int lDocID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lArtID.ToString() + " AND TypeID=2 AND IsMainPicture=-1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

					if(lDocID != 0)
					{
						bool bPermission;
						bPermission = DocPermissions.gbCheckDocPermission(oClientInfo, lDocID, DocPermissions.AccessRightsEnum.PermRead);
					
						// Without read permission the row keeps the placeholder text.
						if (bPermission)
						{
							string sURL;
							string s = "";					
							sURL = dorrador.Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocID, false, "", ref s);

							// The link is embedded as an HTML img tag limited to 100px height and
							// 200px width; bSSLRequest is passed along when the link is built.
							rsReport.get_Item("ProductImg").Value = "<img height=\"100px\" src=\"" + sURL + "\" style=\"max-height:100px;max-width:200px\"  />";
						}
					}
					rsReport.MoveNext();
				}
			}

			return rsReport;
		}

		//##ModelId=48F9B42502BB
		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// No report footer is produced, and sRepeatParam is left untouched.
			return null;
		}

		//##ModelId=48F9B42502BD
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			#region wird nicht verwendet
			return null;
			#endregion
		}

		//##ModelId=48F9B42502BF
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{		  
			string sClause;
			int lCount, lPageSize;
			sClause = msGetClause(oClientInfo, sParams);
			// Counts with the same tables and filter as the body, but without attribute tables,
			// sort or paging.
			lCount = DataMethods.glGetDBCount(oClientInfo, msTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if(lCount > 0)
			{
				lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// This is a ceiling division: 45 rows at a page size of 20 give (44/20)+1 = 3
				// pages, and 40 rows give (39/20)+1 = 2.
				return ((lCount - 1)/ lPageSize) + 1;
			}
			else
				return 0;
		}

		#region private Static
		
		public bool mbNoGroups(ClientInfo oClientInfo, string sParams)
		{
			// Header, body fields and sort order all call this, so they agree on the flat or
			// grouped layout.
			return DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGroups", ""));
		}

		private string msTables(ClientInfo oClientInfo, string sParams)
		{
			// Inner joins drop product-customer links whose customer, address or product row is
			// missing. The left joins keep links without prices, variants, customer variant texts
			// or a description in the user's current language, and those columns then come back
			// NULL.
			return "tdProductCustomers " + 
				" INNER JOIN tdCustomers ON tdProductCustomers.CustomerID = tdCustomers.CustomerID " +
				" INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID " +
				" INNER JOIN tdProducts ON tdProductCustomers.ProductID = tdProducts.ProductID " +
				" LEFT JOIN tdProductCustomerPrices ON tdProductCustomers.CustomerID = tdProductCustomerPrices.CustomerID " +
				" AND tdProductCustomers.ProductID = tdProductCustomerPrices.ProductID " +
				" LEFT JOIN tdProductVariants ON tdProductCustomerPrices.VariantID=tdProductVariants.VariantID " +
				" LEFT JOIN tdProductCustomerVariants ON tdProductCustomerVariants.VariantID=tdProductCustomerPrices.VariantID AND tdProductCustomerVariants.CustomerID=tdCustomers.CustomerID" +
				" LEFT JOIN tdProductDesc ON tdProductDesc.ProductID = tdProductCustomers.ProductID AND tdProductDesc.Language = " + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql();
		}
		
		/// <summary>
		/// ANDs together, in order: a passed-in FilterClause, product and customer number and
		/// matchcode ranges, product and customer groups, active flags, and the entity permission
		/// clauses for products and customers.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause, sCol;
			string sValue;
			int    lValue;
			
			// Vom bereits vorhandenen Bereich Parameter in den Filter einfügen
			sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
		
			// Artikel-Nummer von
			sCol = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1';txtMatchcodeProductFrom:tdProducts.Matchcode>='$1';txtMatchcodeProductTo:tdProducts.Matchcode<='$1'";
			// Each entry in sCol pairs a parameter name with a condition whose $1 takes that
			// parameter's value.
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sCol, sParams));

			//KundenNr von-bis Matchcode
			sCol = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1';txtMatchcodeCustomerFrom:tdAddresses.Matchcode>='$1';txtMatchcodeCustomerTo:tdAddresses.Matchcode<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sCol, sParams));

			//Warengruppe
			sValue = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			if(sValue.bIsNotNullOrEmpty())
			{
				// The group name is quoted for SQL before it is used in either comparison.
				sValue = DataTools.gsStr2Sql(sValue);

				// With chkSubProductGroups empty, only the exact group matches. Otherwise the
				// group's tree path is looked up and every group whose path starts with it is
				// included, so tree "01.03" matches "01.03" and "01.03.07".
				if(XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("ProductGroup=" + sValue);
				else
				{
					string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sValue, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// If the group has no tree path, the filter falls back to the exact group
					// name.
					if(sGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("ProductGroup=" + sValue);
				}
			}

			//Kundengruppe
			sValue = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			if(sValue.bIsNotNullOrEmpty())
			{
				sValue = DataTools.gsStr2Sql(sValue);

				// Uses the same subgroup logic as product groups, against tdCustomerGroups.
				if(XmlFunctions.gsGetXMLText(sParams, "chkSubCustomerGroups", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("CustomerGroup=" + sValue);
				else
				{
					string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sValue, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if(sGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("CustomerGroup=" + sValue);
				}
			}
			
			//activ
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboActiveProducts", ""));
			// A value below 1 filters tdProducts.InActive to exactly that value, so 0 gives
			// InActive=0. A value of 1 or more adds no filter.
			if(lValue < 1)
				sClause = sClause.gsClauseAnd("tdProducts.InActive=" + lValue.ToString());

			//activ
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboActiveCustomers", ""));
			// Applies the same rule as for products, on tdCustomers.InActive.
			if(lValue < 1)
				sClause = sClause.gsClauseAnd("tdCustomers.InActive=" + lValue.ToString());


			//Berechtigungen berücksichtigen
			string sAssistantClause;
			// Permission clauses for products and then customers are ANDed in; an empty clause
			// adds nothing.
			sAssistantClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");

			if(sAssistantClause.bIsNotNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, sAssistantClause);
			}

			sAssistantClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");

			if(sAssistantClause.bIsNotNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, sAssistantClause);
			}

			return sClause;
		}
		
		/// <summary>
		/// goGetRptHeader fills these by ref through gAddAttributeColumns and grsGetRptBody reads
		/// them, so they carry state between those two calls on one instance.
		/// </summary>
		private string sAttrFields = "";
		private string sAttrTables = "";

		#endregion private Static
	}
}
