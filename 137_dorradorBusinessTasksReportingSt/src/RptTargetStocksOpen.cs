/*
 * Lists target stock entries per warehouse, product and variant next to the current stock held
 * there, as a paged report implementing IRptInterface. glGetRptPageCount and grsGetRptBody share
 * msGetTables and msGetClause, so pages are counted over the same filtered rows that are listed.
 * The body sums warehouse quantities in a correlated subquery. It then formats target and stock
 * with each product's decimals and appends the variant description to the matchcode. An option
 * keeps only entries whose stock is below target.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.StockInfo
{
	
	public class RptTargetStocksOpen : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Auswertung Zielbestände");
		}
		
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			//NO INFO
			return "";
		}
		
		public int  glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			
			string sTables;
			string sClause;
			
			sTables = msGetTables(oClientInfo, sParams);
			sClause = msGetClause(oClientInfo, sParams);
			
			int lRecords;
			
			lRecords = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if (lRecords > 0)
			{
				int lPageSize;
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division: 101 entries at page size 50 give 100/50+1 = 3 pages. No
				// entries give 0 pages.
				return (lRecords - 1) / lPageSize + 1;
			}
			else return 0;
		}
		
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			oHeader = new clsRptHeader();
			
			// The seven header items line up, in order, with the body fields not prefixed Hidden
			// or Entity: WarehouseDesc, ProductNumber, Matchcode, ProductTypeDesc, DisplayStock,
			// DisplayTarget, BaseUnit.
			oHeader.gAddItem("100", "Lagerort", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
			oHeader.gAddItem("100", "Artikelnr", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
			oHeader.gAddItem("100", "Artikeltyp", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("100", "Lagerbestand", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("100", "Zielbestand", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
				
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
				
			return oHeader;
		}
		
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			int lPageSize;
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			
			string sFields;
			string sTables;
			string sClause;
			string sOrder;
			
			sTables = msGetTables(oClientInfo, sParams);
			sClause = msGetClause(oClientInfo, sParams);
			
			// The stock subquery sums quantities for the target's product in the target's
			// warehouse. It matches on the stock row's main variant, with 0 when there is none, so
			// all sub-variants count toward the main variant's target. It yields NULL when no
			// stock rows match, unlike the ISNULL-wrapped copy in msGetClause.
			sFields = "ts.WarehouseID AS EntityWarehouses," +
				      "w.WarehouseDesc, " +
				      "p.ProductID AS EntityProducts," +
				      "p.ProductNumber," +
				      "p.Matchcode, " +
				      "pt.ProductTypeDesc, " +
				      "'' AS DisplayStock, " +
				      "'' AS DisplayTarget, " +
				      "p.BaseUnit, " +
				      "p.BaseDecimals as HiddenDecimals, " +
				      "ts.BaseQuantity AS HiddenDisplayTarget, " +
				      "(SELECT SUM(WarehouseQuantity) FROM tdStockWarehouses sw " +
				      " INNER JOIN tdStockMain sm ON sw.StockMainID=sm.StockMainID " +
				      " LEFT JOIN tdProductVariants pv2 ON sw.VariantID=pv2.VariantID " +
				      "   WHERE sm.ProductID=ts.ProductID AND sw.WarehouseID=ts.WarehouseID AND ISNULL(pv2.MainVariantID,0)=ts.VariantID) AS HiddenDisplayStock, " +
				      " pv.VariantDesc as HiddenVariantDesc";
				      
			int lOrder;
			lOrder = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
			
			string sRptOrder;
			sRptOrder = "";
			
			// cboOrder 0 sorts by warehouse, 1 by product number, and 2 by matchcode. Any other
			// value leaves the order string empty.
			switch (lOrder)
			{
			case 0:
				sRptOrder = "w.WarehouseDesc, p.ProductNumber, pv.VariantDesc";
				break;
			case 1:
				sRptOrder = "p.ProductNumber, pv.VariantDesc, w.WarehouseDesc";
				break;
			case 2:
				sRptOrder = "p.Matchcode, p.ProductNumber, pv.VariantDesc, w.WarehouseDesc";
				break;
			}
				
				
			
			Recordset rs;
			
			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sRptOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			while (!rs.EOF)
			{
				// Both quantities are shown with the product's BaseDecimals; the raw values stay
				// in the Hidden columns.
				rs.get_Item("DisplayTarget").Value = DataTypeFunctions.gsFormatNumber(rs.get_Item("HiddenDisplayTarget").cValue, rs.get_Item("HiddenDecimals").lValue);
				rs.get_Item("DisplayStock").Value = DataTypeFunctions.gsFormatNumber(rs.get_Item("HiddenDisplayStock").cValue, rs.get_Item("HiddenDecimals").lValue);
				// The variant is shown inside the matchcode column, as in "Matchcode -
				// VariantDesc". Rows without a variant keep the plain matchcode.
				if (rs.get_Item("HiddenVariantDesc").sValue.bIsNotNullOrEmpty()) rs.get_Item("Matchcode").Value = rs.get_Item("Matchcode").sValue + " - " + rs.get_Item("HiddenVariantDesc").sValue;
				
				rs.MoveNext();
			}
			
			return rs;
		}
		
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		
		
		/// <summary>
		/// Inner joins keep only target rows with a matching product, product type and warehouse.
		/// The LEFT JOIN keeps targets whose VariantID has no variant row, such as 0.
		/// </summary>
		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			string sTables;
			sTables = "tdStockTargetStocks ts " +
				      " INNER JOIN tdProducts p ON ts.ProductID = p.ProductID "+
				      " INNER JOIN tdProductTypes pt ON p.ProductType = pt.ProductTypeID "+
				      " INNER JOIN tdWarehouses w ON ts.WarehouseID = w.WarehouseID "+
				      " LEFT JOIN tdProductVariants pv ON ts.VariantID = pv.VariantID";
			
				
			return sTables;
		}
		
		
		/// <summary>
		/// Starts empty and adds each optional filter. With no parameters set, the clause stays
		/// empty and every joined target row is listed.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause;
			sClause = "";
			
			string sSpecialClauseDef;
			sSpecialClauseDef = "txtWarehouseFromExt:w.WarehouseDesc>='$1';"+
				"txtWarehouseToExt:w.WarehouseDesc<='$1'";
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSpecialClauseDef, sParams));
			
			sSpecialClauseDef = "txtProductFromExt:p.ProductNumber>='$1';"+
				"txtProductToExt:p.ProductNumber<='$1';" +
				"txtMatchcodeFrom:p.Matchcode>='$1';" +
				"txtMatchcodeTo:p.Matchcode<='$1'";
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSpecialClauseDef, sParams));
			
			string sProductGroup;
			sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "").bIsNullOrEmpty()) sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
				else
				{
					string sGroupTree;
					sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					if (sGroupTree.bIsNotNullOrEmpty()) sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
				}
			}
			
			// With chkOnlyOpen, a target is kept only when its summed stock is below BaseQuantity;
			// no stock counts as 0. Stock 3 against target 10 stays, while stock 10 against target
			// 10 is dropped.
			if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkOnlyOpen", "")))
			{
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, " (SELECT ISNULL(SUM(WarehouseQuantity),0) FROM tdStockWarehouses sw " +
				                                 " INNER JOIN tdStockMain sm ON sw.StockMainID=sm.StockMainID " +
				                                 " LEFT JOIN tdProductVariants pv2 ON sw.VariantID=pv2.VariantID " +
				                                 " WHERE sm.ProductID=ts.ProductID AND sw.WarehouseID=ts.WarehouseID AND ISNULL(pv2.MainVariantID,0)=ts.VariantID) < ts.BaseQuantity");
			}
			
			int lProductType;
			lProductType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboProductType", ""));
			// Product type 0, or a missing parameter read as 0, adds no type filter.
			if (lProductType != 0)
			{
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "p.ProductType=" + lProductType.ToString());
			}
			
			return sClause;
		}
	}
}
