/*
 * Lists the components of each product set: every row is one sub-product of a main product whose
 * product type carries the combination flag, grouped by that main product. The reporting framework
 * calls these interface methods. grsGetRptBody and glGetRptPageCount both build on msGetClause, so
 * the body's pages and the page count use the same joins and filter. gsGetRptInfoString turns a
 * group value (a main ProductID) into a translated title. goGetRptHeader defines the four columns
 * that match the body's ProductNumber, Matchcode, Quantity and Unit.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
	public class CombinationsList : wfIRptInterface.IRptInterface
	{

		string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Handelsset-Liste");
		}

		string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string functionReturnValue = "";
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				int lProductID;
				// If RptGroupValue is missing or not a number, TryParse leaves lProductID at 0 and
				// the lookup below runs with ProductID=0.
				int.TryParse(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""), out lProductID);
				Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "ProductNumber,Matchcode", "tdProducts", "ProductID=" + lProductID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// When no product matches, the title stays empty and the method returns "".
				if (oRS.EOF == false)
				{
					string[] vntArray = new string[] { "Artikelnummer", "Kurzbezeichnung" };
					Dictionary.gbTranslateArray(oClientInfo, ref vntArray);
					// The result reads "<translated Artikelnummer>: <number> $entityProducts$;
					// <translated Kurzbezeichnung>: <matchcode>", with the $entityProducts$ token
					// passed through unchanged.
					functionReturnValue = vntArray[0] + ": " + oRS.get_Fields("ProductNumber").sValue + " $entityProducts$; " + vntArray[1] + ": " + oRS.get_Fields("Matchcode").sValue;
					oRS = null;
				}
			}
			if (functionReturnValue.bIsNotNullOrEmpty() == true)
				return functionReturnValue;
			else
				return "";
		}

		wfIRptInterface.clsRptHeader dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader functionReturnValue = new wfIRptInterface.clsRptHeader();
			functionReturnValue.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			functionReturnValue.gAddItem("100", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			functionReturnValue.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			functionReturnValue.gAddItem("100", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			// Captions are added as German dictionary keys and translated in one call here, after
			// all columns exist.
			functionReturnValue.gbTranslateDescriptions(oClientInfo);
			return functionReturnValue;
		}

		Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sClause;
			string sSearch;
			// tdProducts is joined twice: pm is the set (main product) and sp is its component.
			// pm.ProductID is returned as RptGroupValue, the same name gsGetRptInfoString reads to
			// build the group title.
			string sSQL = "SELECT pm.ProductID AS RptGroupValue, sp.ProductID AS EntityProducts, sp.ProductNumber, sp.Matchcode, pc.Quantity, pc.Unit FROM tdProductTypes pt INNER JOIN tdProducts pm ON pt.ProductTypeID = pm.ProductType INNER JOIN tdProductCombinations pc ON pm.ProductID = pc.MainProductID INNER JOIN tdProducts sp ON pc.SubProductID = sp.ProductID";
			sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty() == true)
				sSQL += " WHERE " + sClause;
			// The order text is spliced into the SQL, so only values that pass msSafeOrder are
			// used; without one, no ORDER BY is added.
			sSearch = msSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
			if (sSearch.Trim().bIsNotNullOrEmpty() == true)
				sSQL += " ORDER BY " + sSearch;
			// lPage and the reporting page size select one page of rows; the same page size drives
			// glGetRptPageCount.
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			return rs;
		}


		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lCount;
			int lPageSize;
			string sClause = msGetClause(oClientInfo, sParams);
			// Counts over the same joins and clause as grsGetRptBody, so the page count matches
			// the body.
			lCount = DataMethods.glGetDBCount(oClientInfo, "tdProductTypes pt INNER JOIN tdProducts pm ON pt.ProductTypeID = pm.ProductType INNER JOIN tdProductCombinations pc ON pm.ProductID = pc.MainProductID INNER JOIN tdProducts sp ON pc.SubProductID = sp.ProductID", msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lCount > 0)
			{
				lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division: 25 rows at page size 10 gives 24 / 10 + 1 = 3 pages; 20 rows
				// gives 19 / 10 + 1 = 2.
				return (lCount - 1) / lPageSize + 1;
			}
			else
				return 0;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause;
			string sSearch;
			string sWhereClause;
			// The starting clause keeps only main products whose type has IsCombination = -1;
			// every later condition is ANDed onto it.
			sClause = "pt.IsCombination = -1";

			// The incoming filter names tdProducts columns, which this aliased query doesn't
			// expose under that name, so they are rewritten to pm.
			sSearch = StringFunctions.Replace(XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""), "tdProducts.", "pm.");
			sClause = DataTools.gsClauseAnd(sClause, sSearch);
			// Each entry pairs a parameter name with a condition in which $1 stands for its value,
			// giving from/to ranges on the set's product number and matchcode.
			sWhereClause = "txtProductFromExt:pm.ProductNumber>='$1';txtProductToExt:pm.ProductNumber<='$1';txtMatchcodeFrom:pm.Matchcode>='$1';txtMatchcodeTo:pm.Matchcode<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sWhereClause, sParams));
			string sValue = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			if (sValue.bIsNotNullOrEmpty() == true)
			{
				// An empty chkSubProductGroups means an exact group match; otherwise the group and
				// all groups below it in the tree are included.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "").bIsNullOrEmpty() == true)
					sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup=" + sValue.gs2Sql());
				else
				{
					string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sValue.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// Groups whose ProductGroupTree starts with the selected group's tree path
					// match through LIKE 'path%'. If the group name isn't found, the filter falls
					// back to an exact match.
					if (sGroupTree.bIsNotNullOrEmpty() == true)
						sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else
						sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup=" + sValue.gs2Sql());
				}
			}

			// The current client's product permissions are mapped onto pm, so they restrict which
			// sets are visible.
			string sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
			if (sEntityClause.bIsNotNullOrEmpty() == true)
			{
				sEntityClause = StringFunctions.Replace(sEntityClause, "tdProducts.", "pm.", false);
				sClause = DataTools.gsClauseAnd(sClause, sEntityClause);
			}

			return sClause;
		}

		private static string msSafeOrder(string sOrder)
		{
			if (sOrder == null)
				return "";
			foreach (char c in sOrder)
			{
				// Only letters, digits, underscore, dot, comma and space are allowed. For example,
				// "ProductNumber DESC" passes, while any quote or semicolon empties the whole
				// order.
				if (!(char.IsLetterOrDigit(c) || c == '_' || c == '.' || c == ',' || c == ' '))
					return "";
			}
			return sOrder;
		}
	}
}
