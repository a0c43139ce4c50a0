/*
 * Builds a WHERE fragment over tdProducts from the saved product selection dialog
 * ("fastchange_productsSelectProducts"), using a smaller set of filters than the product list
 * uses. These cover number, tax, revenue code, matchcode and main warehouse ranges, the product
 * group read from cboProductGroup with optional sub-groups, entity permissions and the import
 * flag.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspFastChange
{
	public class ProductsUpdate
	{
		public static string gsGetUpdateStmt(ClientInfo oClientInfo, string sTitle, string sFieldName, string sFieldValue)
		{
			return "";
		}

		/// <summary>
		/// Returns "" when the saved selection XML cannot be loaded; otherwise it ANDs one
		/// condition per filled control.
		/// </summary>
		private static string msGetClause(ClientInfo oClientInfo)
		{
			string sClause;
			XmlDocument oXml;
			string sXml;
			string sClauseDes;

			sClause = "";
			oXml = new XmlDocument();
			sXml = ClientValues.gsGetClientValue(oClientInfo, "fastchange_productsSelectProducts");
			if(!oXml.loadXML(sXml))
				return "";

			// Later lookups read only the DlgParams subtree.
			sXml = oXml.selectSingleNode("//Call/Params/DlgParams").xml;

			sClauseDes = "txtProductNumberFromExt:tdProducts.ProductNumber>='$1';txtProductNumberToExt:tdProducts.ProductNumber<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtTaxFrom:tdProducts.Taxation>='$1';txtTaxTo:tdProducts.Taxation<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtRevenueCodeFrom:tdProducts.RevenueCode>='$1';txtRevenueCodeTo:tdProducts.RevenueCode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtMatchcodeFrom:tdProducts.Matchcode>='$1';txtMatchcodeTo:tdProducts.Matchcode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			// Warehouse bounds act on tdProductStockInfo rows with VariantID=0 and are applied
			// through a ProductID subquery, only when a bound is filled.
			sClauseDes = "txtMainWarehouseFrom:tdProductStockInfo.MainWarehouse>='$1';txtMainWarehouseTo:tdProductStockInfo.MainWarehouse<='$1';";
			string sClauseStockInfo = XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml);
			if(sClauseStockInfo.bIsNotNullOrEmpty())
			{
				sClauseStockInfo = sClauseStockInfo.gsClauseAnd("tdProductStockInfo.VariantID=0");
				sClause = sClause.gsClauseAnd("(tdProducts.ProductID IN (SELECT ProductID FROM tdProductStockInfo WHERE " + sClauseStockInfo + "))");
			}

			// Artikelgruppe
			string sGroupName = sXml.gsGetXMLText("cboProductGroup", "");
			string sGroupTree;
			if(sGroupName.bIsNotNullOrEmpty())
			{
				// Sub-groups are included by a prefix match on ProductGroupTree; without the
				// checkbox, or when the group has no tree value, the match is exact.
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

			// Zusätzliche Bedingungen
			string sClauseTypes = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
			// The permission clause is added before the import flag condition.
			sClause = sClause.gsClauseAnd(sClauseTypes);

			sClauseDes = "cboImports:tdProducts.FromImport=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			return sClause;
		}

	}
}
