/*
 * Turns the product selection dialog's saved XML (client value
 * "fastchange_productsSelectProducts") into a SQL WHERE fragment over tdProducts in msGetClause.
 * Every query overload and goShowChanges build their filter there, so listing, paging, counting
 * and bulk change all act on the same set of products. goShowChanges passes that clause, six
 * change areas and their translated captions to FastChange.goChangeData. When oParams is supplied,
 * it first stores a ReOrg item list on it. gbProcessProductReOrg reads other saved dialog values
 * to tell whether any checked field needs a product reorganisation. lChangeAttributeValue and
 * sAttributeClause handle attribute values for entity 2000 against the same kind of clause.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspFastChange
{
	public class Products
	{
		/// <summary>
		/// Returns ProductNumber and Matchcode for every matching product, with no row limit; an
		/// empty clause adds no WHERE, so the whole table is read.
		/// </summary>
		public static Recordset grsSelectProducts(ClientInfo oClientInfo)
		{
			string sSql;
			string sClause;

			sSql = "SELECT tdProducts.ProductNumber, tdProducts.Matchcode FROM tdProducts";
			sClause = msGetClause(oClientInfo);
			sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

			return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
		}

		/// <summary>
		/// Like the first overload, but lTop &gt; 0 inserts a TOP limit, e.g. lTop = 50 gives
		/// "SELECT TOP 50 tdProducts.ProductNumber, ..."; zero or a negative value returns every
		/// matching row.
		/// </summary>
		public static Recordset grsSelectProducts(ClientInfo oClientInfo, int lTop)
		{
			string sSql;
			string sClause;

			sSql = @"SELECT";
			if(lTop > 0)
				sSql = sSql + " TOP " + lTop;
			sSql = sSql + " tdProducts.ProductNumber, tdProducts.Matchcode FROM tdProducts";
			sClause = msGetClause(oClientInfo);
			sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

			return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
		}

		/// <summary>
		/// Paged variant: it counts the matching rows into lRecordCountTotal, then fetches one page
		/// ordered by ProductNumber. It builds the clause once, so the count and the page use the
		/// same filter. It also returns ProductID, which the other overloads leave out.
		/// </summary>
		public static Recordset grsSelectProducts(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal)
		{
			string sFrom;
			string sClause;

			sFrom = "tdProducts";
			sClause = msGetClause(oClientInfo);
			lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sFrom, sClause, "1");

			return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode", sFrom, sClause, "", "tdProducts.ProductNumber");
		}

		/// <summary>
		/// Convenience overloads default bProcess to false and oParams to null, which skips the
		/// ReOrg item list.
		/// </summary>
		public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields)
		{
			return goShowChanges(oClientInfo, sTitle, oXmlFields, false, null);
		}

		public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess)
		{
			return goShowChanges(oClientInfo, sTitle, oXmlFields, bProcess, null);
		}

		public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess, DynamicObject oParams)
		{
			string sClause;
			string[] aTables;
			string[] aCaptions;
			Collection oColFields;

			sClause = msGetClause(oClientInfo);
			// aTables and aCaptions are parallel arrays, so caption i labels area i; their order
			// and length must stay in step.
			aTables = new string[] { "BaseData", "Sales", "Costing", "Purchase", "Accounting", "ProductAttributeValues" };
			aCaptions = new string[] { "Basisdaten", "Verkauf", "Kalkulation", "Beschaffung", "Buchhaltung", "Kennzeichen" };
			// Captions are translated in place for the client before being passed on; the area
			// names in aTables stay untranslated.
			Dictionary.gbTranslateArray(oClientInfo, ref aCaptions);

			// Artikelliste für Product ReOrg übergeben
			if(oParams != null)
				oParams.set_Prop("ReOrgItemList", dorrador.BusinessTasks.Stock.StockValuation.ProcessProductReOrg.gsGetItemList(oClientInfo, sClause));

			// The ReOrg item list above is computed from the same clause that goChangeData
			// receives, so both cover the same products.
			oColFields = FastChange.goChangeData(oClientInfo, sTitle, oXmlFields, aTables, aCaptions, sClause, bProcess);

			return oColFields;
		}

		/// <summary>
		/// Returns true as soon as a checked change area holds a checked ReOrg-relevant field:
		/// MainSupplier in BaseData, or RevenueBase, ReplaceMeanPurchasePrice or
		/// ReplaceNullValuation in Sales. It returns false if the area selection XML cannot be
		/// loaded or nothing matches.
		/// </summary>
		public static Boolean gbProcessProductReOrg(ClientInfo oClientInfo)
		{
			string sProcessField;
			string sXml;
			XmlDocument oXml;
			string sXPath;
			string sField;
			string[] aTables;

			sProcessField = string.Empty;
			sXml = ClientValues.gsGetClientValue(oClientInfo, "fastchange_productsSelectChangeAreas");
			oXml = new XmlDocument();
			if(!oXml.loadXML(sXml))
				return false;

			// Prüfen ob Felder die für ReOrg relevant sind für die Verarbeitung angehakt sind
			sXPath = "//Call/Params/DlgParams";
			// Only these two areas are examined; fields in other areas never trigger a ReOrg.
			aTables = new string[] { "BaseData", "Sales" };
			for(int t = 0; t <= aTables.GetUpperBound(0); t++)
			{
				// "-1" is the checked value in the stored dialog XML, and an unchecked area is
				// skipped entirely.
				if(oXml.selectSingleNode(sXPath + "/chkChange" + aTables[t]).text == "-1")
				{
					XmlDocument oXmlFieldCheckboxes = new XmlDocument();
					if(oXmlFieldCheckboxes.loadXML(ClientValues.gsGetClientValue(oClientInfo, "fastchange_productsChange" + aTables[t])))
					{
						XmlNodeList oXmlChangeFields = oXmlFieldCheckboxes.selectSingleNode(sXPath).childNodes();

						if(oXmlChangeFields != null)
						{
							foreach(XmlNode oXmlNode in oXmlChangeFields)
							{
								// A checked node named chkChange<Table>_<Field> records <Field> in
								// sProcessField. For example, "chkChangeSales_RevenueBase" with
								// 1-based Mid from 9 + 5 + 2 = 16 skips the 15 characters
								// "chkChangeSales_" and yields "RevenueBase". sProcessField is not
								// reset between nodes or areas.
								if(oXmlNode.text == "-1" && StringFunctions.InStr(1, oXmlNode.nodeName, "chkChange" + aTables[t] + "_", true) == 1)
									sProcessField = StringFunctions.Mid(oXmlNode.nodeName, "chkChange".Length + aTables[t].Length + 2);

								// Dropping the first three characters turns a value node such as
								// "txtRevenueBase" into "RevenueBase". The match therefore fires
								// for a value node whose name equals the most recently checked
								// field.
								sField = StringFunctions.Mid(oXmlNode.nodeName, 4);
								if(sField == sProcessField)
								{
									// Interessante Tabellen für ReOrg
									switch(aTables[t])
									{
										// Tabelle BaseData: Hauptlieferant
										case "BaseData":
											if(sField == "MainSupplier")
												return true;
											break;

										// Tabelle Sales
										case "Sales":
											if(sField == "RevenueBase" || sField == "ReplaceMeanPurchasePrice" || sField == "ReplaceNullValuation")
												return true;
											break;
									}
								}
							}
						}
					}
				}
			}
			return false;
		}

		/// <summary>
		/// ANDs together one condition per filled dialog control; it returns "" when the saved
		/// selection XML cannot be loaded. Each descriptor pairs a control name with a condition
		/// template whose $1 takes that control's value.
		/// </summary>
		private static string msGetClause(ClientInfo oClientInfo)
		{
			string sClause;
			XmlDocument oXml;
			string sXml;
			string sClauseDes;
			string sAttributeClause;
			string sMainEntityPermissionClause;

			sClause = string.Empty;
			oXml = new XmlDocument();
			sXml = ClientValues.gsGetClientValue(oClientInfo, "fastchange_productsSelectProducts");
			if(!oXml.loadXML(sXml))
				return "";

			// All later lookups read only the DlgParams subtree, not the whole stored document.
			sXml = oXml.selectSingleNode("//Call/Params/DlgParams").xml;

			// From and To values each add a quoted bound, e.g. A100 and A199 give
			// ProductNumber>='A100' AND ProductNumber<='A199'; a single filled side gives a
			// one-sided range.
			sClauseDes = "txtProductNumberFromExt:tdProducts.ProductNumber>='$1';txtProductNumberToExt:tdProducts.ProductNumber<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtTaxFrom:tdProducts.Taxation>='$1';txtTaxTo:tdProducts.Taxation<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtRevenueCodeFrom:tdProducts.RevenueCode>='$1';txtRevenueCodeTo:tdProducts.RevenueCode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtMatchcodeFrom:tdProducts.Matchcode>='$1';txtMatchcodeTo:tdProducts.Matchcode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "cboProductType: tdProducts.ProductType='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			// These values go through glCInt before concatenation, so the condition compares
			// against a number rather than a quoted string.
			string sClausePart = sXml.gsGetXMLText("cboProductState", "");
			if(sClausePart.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdProducts.InActive=" + sClausePart.glCInt());

			sClausePart = sXml.gsGetXMLText("txtProductStates", "");
			if(sClausePart.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdProducts.ProductState=" + sClausePart.glCInt());

			sClausePart = sXml.gsGetXMLText("txtCostCenter", "");
			if(sClausePart.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdProducts.CostCenter=" + sClausePart.glCInt());

			sClausePart = sXml.gsGetXMLText("txtCostObjective", "");
			if(sClausePart.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdProducts.CostObjective=" + sClausePart.glCInt());

			// The warehouse range applies to tdProductStockInfo. It is limited to VariantID=0 rows
			// and joined back through a ProductID subquery, and only when at least one bound is
			// filled.
			sClauseDes = "txtMainWarehouseFrom:tdProductStockInfo.MainWarehouse>='$1';txtMainWarehouseTo:tdProductStockInfo.MainWarehouse<='$1';";
			sClausePart = XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml);
			if(sClausePart.bIsNotNullOrEmpty())
			{
				sClausePart = sClausePart.gsClauseAnd("tdProductStockInfo.VariantID=0");
				sClause = sClause.gsClauseAnd("(tdProducts.ProductID IN (SELECT ProductID FROM tdProductStockInfo WHERE " + sClausePart + "))");
			}


			// Artikelgruppe
			string sGroupName = sXml.gsGetXMLText("txtProductGroup", "");
			string sGroupTree;
			if(sGroupName.bIsNotNullOrEmpty())
			{
				// Without the sub-group checkbox, the filter is an exact group match. With it, the
				// filter selects every group whose ProductGroupTree starts with the chosen group's
				// tree value, including the group itself. If that group has no tree value, it
				// falls back to the exact match.
				if(sXml.gsGetXMLText("chkSubGroups", "") != "-1")
				{
					sClause = sClause.gsClauseAnd("tdProducts.ProductGroup=" + sGroupName.gs2Sql());
				}
				else
				{
					sGroupTree = oClientInfo.gsGetDBValue("ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroupName.gs2Sql());
					if(sGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("tdProducts.ProductGroup=" + sGroupName.gs2Sql());
				}
			}


			// Artikelkatalog
			int lCatalogID;
			// A catalog ID of 0 means no catalog filter is applied.
			lCatalogID = sXml.gsGetXMLText("txtProductCatalog", "").glCInt();
			if(lCatalogID != 0)
			{
				string sCatalogTree;
				// Same pattern as groups: an exact catalog membership test, or membership in any
				// catalog whose CatalogTree starts with the chosen catalog's tree value. A missing
				// tree value falls back to the exact test.
				if(sXml.gsGetXMLText("chkSubCatalogs", "") != "-1")
				{
					sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
				}
				else
				{
					sCatalogTree = oClientInfo.gsGetDBValue("CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID);
					if(sCatalogTree.bIsNullOrEmpty())
						sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
					else
						sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp "
						+ " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID "
						+ " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN "
						+ "	  (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sCatalogTree + "%").gs2Sql() + "))");
				}
			}

			// These templates leave $1 unquoted, so the controls are expected to hold numeric
			// values.
			sClauseDes = "cboImports:tdProducts.FromImport=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtManufacturer:tdProducts.ManufacturerID=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtMainSupplier:tdProducts.MainSupplier=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "cboDivisionNr:tdProducts.Division=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));



			// eigene Kennzeichen als Filter angegeben?
			sAttributeClause = FastChange.fsGetAttributeClause(oClientInfo, 2000, sXml);
			// Attribute filters match against tdAttributeValues rows of entity 2000, keyed by
			// ProductID.
			if(!string.IsNullOrEmpty(sAttributeClause))
			{
				sAttributeClause = "tdProducts.ProductID in (select RecordID from tdAttributeValues where " + sAttributeClause + " AND EntityID=2000)";
				sClause = sClause.gsClauseAnd(sAttributeClause);
			}

			// Mandatenabhängige Berechtigung (wenn vorhanden) anhängen
			sMainEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
			// The permission clause is added before the event is raised, so handlers see and may
			// replace the complete clause.
			sClause = sClause.gsClauseAnd(sMainEntityPermissionClause);

			DynamicObject oArgs = new DynamicObject();
			oArgs.set_Prop("Clause", sClause);
			oArgs.set_Prop("XmlParams", sXml);
			// Handlers receive the clause and the DlgParams XML; the clause is read back only when
			// the event reports true.
			if(SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "SelectProductsClause", "", oArgs))
				sClause = oArgs.get_sProp("Clause");

			return sClause;
		}

		/// <summary>
		/// Sets column Attr_&lt;sAttribute&gt; to sFieldValue for every product matching sClause
		/// and returns the number of rows affected. sFieldValue is placed into the SQL unchanged,
		/// so it must already be a valid SQL literal.
		/// </summary>
		internal static int lChangeAttributeValue(ClientInfo oClientInfo, string sAttribute, string sFieldValue, string sClause)
		{
			string sSql;
			int lCount;

			sAttribute = "Attr_" + sAttribute;
			// An empty clause targets every product.
			if(sClause.bIsNotNullOrEmpty())
				sSql = @"SELECT ProductID FROM tdProducts WHERE " + sClause;
			else
				sSql = @"SELECT ProductID FROM tdProducts";

			// zunächst alle Updaten
			lCount = oClientInfo.glDBUpdate("tdAttributeValues", sAttribute + "=" + sFieldValue, "EntityID=2000 AND RecordID IN (" + sSql + ")");

			// alle Neu einfügen
			FastString oSql = new FastString();
			// Runs after the update and only inserts rows for matching products that have no
			// entity-2000 row at all. Because of that order, no product is counted by both
			// statements.
			oSql.bAppend(@"INSERT INTO tdAttributeValues (RecordID,EntityID,");
			oSql.bAppend(sAttribute);
			oSql.bAppend(@") SELECT distinct ProductID,2000,");
			oSql.bAppend(sFieldValue);
			oSql.bAppend(" FROM tdProducts where (ProductID NOT IN (SELECT RecordID from tdAttributeValues where EntityID=2000)) AND ProductID IN (");
			oSql.bAppend(sSql);
			oSql.bAppend(")");

			// An insert failure is logged rather than thrown; the returned count then covers only
			// the updated rows.
			try
			{
				lCount += oClientInfo.glDBExecute(oSql.sString);
			}
			catch(Exception ex)
			{
				oClientInfo.LogSysEvent(ex.ToString());
			}

			return lCount;
		}

		/// <summary>
		/// Limits tdAttributes to attributes targeted at entity 2000, so the calling query must
		/// reference tdAttributes.
		/// </summary>
		internal static string sAttributeClause(ClientInfo oClientInfo)
		{
			string sClause;
			string sClausePermissions;

			// (Mandantenabhängige) Berechtigung auf Kennzeichen prüfen
			sClause = "EXISTS (SELECT 1 FROM tdAttributeTargets t WHERE t.AttributeName=tdAttributes.AttributeName AND t.AttributeEntity=2000)";
			sClausePermissions = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes");

			// The permission clause is ANDed on only when it is non-empty.
			return sClause.gsClauseAnd(sClausePermissions, sClausePermissions.bIsNotNullOrEmpty());
		}
	}
}
