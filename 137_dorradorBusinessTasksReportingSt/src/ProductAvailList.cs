/*
 * Builds a paged stock-availability report with one row per active product and main variant,
 * implementing IRptInterface. The page count and the body share msGetTables and msGetClause, so
 * both count and list the same filtered set. The body query returns product data and planning sums
 * from tdProductPlanning, and '' placeholder columns. A loop then fills those placeholders row by
 * row with formatted quantities, stock, available stock and reservations. When combinations are
 * resolved, mAddCombinations inserts a row for each sub-product below its combination row, and
 * mSetCombData fills it. Handler events can amend the header, the clause and each query part, and
 * they see the final recordset.
 */
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Stock.StockReservation;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.StockInfo
{
	
	public class ProductAvailList : IRptInterface
	{
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			string sFields;
			// The count key joins ProductID and MainVariantID, with 0 used when there is no
			// variant, so that product 42 without variants counts once as "42_0". This mirrors the
			// body's grouping on p.ProductID and pv.MainVariantID.
			sFields = "DISTINCT CONVERT(nvarchar, p.productid) + '_' + CONVERT(nvarchar, ISNULL(pv.MainVariantID,0))";
			
			int lRecords;
			lRecords = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams), sFields, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if (lRecords > 0)
			{
				int lPageSize;
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division: 250 records at page size 100 gives 249/100+1 = 3 pages, and
				// exactly 200 gives 199/100+1 = 2. The > 0 check returns 0 pages for an empty
				// result.
				return (lRecords - 1) / lPageSize + 1;
			}
			else return 0;
		}
		
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		public clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			oHeader = new clsRptHeader();
			
			// The 14 header items line up, in order, with the body fields not prefixed Hidden or
			// Entity: ProductNumber, matchcode expression, MatchcodeAdd, Name1, Name2, EAN,
			// ManufacturerNumber, ProductGroupDesc, ProductStock, Disposals, Additions,
			// ProductAvailableStock, ProductStockReservations, BaseUnit.
			oHeader.gAddItem("70", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
			oHeader.gAddItem("150", "Kurzbez. Zusatz", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("150", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("150", "Bez. Zusatz", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("90", "EAN-Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("80", "HSt-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("90", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft, "", 512);
			oHeader.gAddItem("70", "Lagerbestand", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("70", "Abgänge", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("70", "Zugänge", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("70", "Verfügbar", wfIRptInterface.PublicEnums.wfEnumAligns.enRight);
			oHeader.gAddItem("70", "Reservierungsbestand", wfIRptInterface.PublicEnums.wfEnumAligns.enRight, "", 512);
			oHeader.gAddItem("35", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.enLeft);
				
			//Addchanges through handler objects
			DynamicObject oArgs;
			// Handlers get the live header object, so any items they add are in place before
			// gbTranslateDescriptions runs below and get translated too.
			oArgs = new DynamicObject();
			oArgs.set_Prop("Params", sParams);
			oArgs.set_Prop("Header", oHeader);
			string sReport;
			sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oArgs);
			
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
				
			return oHeader;
		}
		
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			int lPageSize;
			
			string sFields;
			string sTables;
			string sClause;
			string sGroup;
			string sOrder;
			
			string sDateClause;
			sDateClause = "";
			System.DateTime dtDate;
			// The same parsed date limits the planning sums through sDateClause and is also passed
			// to the available-stock calculation for each row.
			dtDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo", ""));
			
			bool bAllDivisions;
			bAllDivisions = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""));
			bool bResolveCombinations;
			bResolveCombinations = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkResolveCombinations", ""));
			
			// If txtDateTo holds no valid date, the planning sums are not limited by delivery
			// date.
			if (DataTypeFunctions.gbDate(dtDate)) sDateClause = "DeliveryDate<=" + dtDate.gs2Sql();
			
			int lDivisionNr = 0;
			// Without chkAllDivisions the planning sums are limited to the client's division, and
			// that division number goes to the stock helpers. With it, lDivisionNr stays 0.
			if (!bAllDivisions)
			{
				lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
				sDateClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sDateClause, "DivisionNr=") + lDivisionNr.ToString();
			}
			// The leading " AND " is needed because sDateClause is appended directly after
			// "Quantity>0" and "Quantity<0" inside the two subqueries' WHERE clauses.
			if (sDateClause.bIsNotNullOrEmpty()) sDateClause = " AND " + sDateClause;
			
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			
			sClause = msGetClause(oClientInfo, sParams);
			
			// HiddenDisposals sums positive planning quantities, and HiddenAdditions negates the
			// sum of negative ones, so planned -5 and -3 give 8. MIN(pv2.VariantDesc) is needed
			// because the query is grouped; it appends the main variant's description to the
			// matchcode.
			sFields = "pv.MainVariantID AS HiddenMainVariantID, p.ProductID AS EntityProducts, p.ProductNumber, " +
			" p.Matchcode + ISNULL(', ' + MIN(pv2.VariantDesc),'')," +
			       "p.MatchcodeAdd," +
			       "p.Name1," +
			       "p.Name2," +
			       "ISNULL(pv.EANNumber, p.EANNumber), ";
			sFields += " p.ManufacturerNumber, ";
			sFields += "pg.ProductGroupDesc,'' AS ProductStock, " +
			" (SELECT SUM(Quantity) FROM tdProductPlanning pp WHERE pp.ProductID=p.ProductID AND pp.VariantID=ISNULL(pv.MainVariantID,0) AND Quantity>0 " + sDateClause + ") AS " +
			" HiddenDisposals, " +  " " +
			       "-(SELECT SUM(Quantity) FROM tdProductPlanning pp WHERE pp.ProductID=p.ProductID AND pp.VariantID=ISNULL(pv.MainVariantID,0) AND Quantity<0 " + sDateClause + ") AS " + "HiddenAdditions, '' AS Disposals,'' AS Additions,'' AS ProductAvailableStock,'' AS ProductStockReservations, p.BaseUnit";
			       

			sTables = msGetTables();
			
			// The variant description is aggregated with MIN because pv.VariantDesc is not in the
			// GROUP BY list.
			sOrder = "p.ProductNumber, MIN(pv.VariantDesc)";
			
			// Every non-aggregated column in sFields must appear here. This includes both EAN
			// sources used by the ISNULL expression.
			sGroup =  "p.ProductID, p.ProductNumber, p.Matchcode,p.MatchcodeAdd,p.Name1,p.Name2, p.EANNumber, pv.EANNumber, pg.ProductGroupDesc, pv.MainVariantID, p.BaseUnit";
			sGroup += ",p.ManufacturerNumber ";
			
			// The INNER JOIN keeps only products whose ProductType has a row in tdProductTypes.
			// HiddenCombination then tells the row loop which rows to expand.
			if (bResolveCombinations)
			{
				sTables += " INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID";
				sFields += ", pt.IsCombination AS HiddenCombination";
				sGroup += ", pt.IsCombination";
			
			}
			
			
			//Addchanges through handler objects
			DynamicObject oArgs;
			// Handlers may rewrite any query part. Each value is read back below with "" as the
			// default, so a removed property yields an empty part.
			oArgs = new DynamicObject();
			oArgs.set_Prop("Params", sParams);
			oArgs.set_Prop("Fields", sFields);
			oArgs.set_Prop("Table", sTables);
			oArgs.set_Prop("Clause", sClause);
			oArgs.set_Prop("Group", sGroup);
			oArgs.set_Prop("Order", sOrder);
			string sReport;
			sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oArgs);

			sFields = oArgs.get_sProp("Fields", "");
			sTables = oArgs.get_sProp("Table", "");
			sClause = oArgs.get_sProp("Clause", "");
			sGroup = oArgs.get_sProp("Group", "");
			sOrder = oArgs.get_sProp("Order", "");


			Recordset rsRet;
			
			rsRet = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sGroup, sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			//Create a copy of the recordset because we will insert records if combinations are resolved
			Recordset rsCpy;
			rsCpy = DataTools.grsCopyRecordset(rsRet);
			
			bool bTranslate = false;
			// Names and stock values are stored in the internal language, "D" unless configured.
			// Group descriptions are only translated when the user's language differs from it.
			if (oClientInfo.oClientProperties.sCurrentLanguage != GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D")) bTranslate = true;
			
			// After mAddCombinations restores the cursor, MoveNext steps onto the first inserted
			// sub-product row. This loop therefore also visits inserted rows: it fills their
			// reservations and expands any that are combinations themselves.
			while (!rsCpy.EOF)
			{
				rsCpy.get_Item("Disposals").Value = ProductUnit.gsFormatUnit(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("BaseUnit").sValue, rsCpy.get_Item("HiddenDisposals").cValue);
				rsCpy.get_Item("Additions").Value = ProductUnit.gsFormatUnit(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("BaseUnit").sValue, rsCpy.get_Item("HiddenAdditions").cValue);
				if (bTranslate) rsCpy.get_Item("ProductGroupDesc").Value = Dictionary.gsTranslate(oClientInfo, rsCpy.get_Item("ProductGroupDesc").sValue);
				
				// lDivisionNr is 0 here when all divisions are selected.
				rsCpy.get_Item("ProductStock").Value = StockProductInfo.gcGetProductStock(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("HiddenMainVariantID").lValue, rsCpy.get_Item("BaseUnit").sValue, lDivisionNr);
				rsCpy.get_Item("ProductAvailableStock").Value = StockProductInfo.gcGetProductAvailableStock(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("HiddenMainVariantID").lValue, rsCpy.get_Item("BaseUnit").sValue, -1, -1 , -1, lDivisionNr, dtDate);
				// Reservations take the all-divisions flag instead of the division number used by
				// the two stock calls above.
				rsCpy.get_Item("ProductStockReservations").Value = ReservationFunctions.gcReservationQuantity(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("HiddenMainVariantID").lValue, 0, 0, bAllDivisions);
				
				if (bResolveCombinations && rsCpy.get_Item("HiddenCombination").bValue)
				{
					mAddCombinations(oClientInfo, ref rsCpy, sDateClause, bTranslate, lDivisionNr, dtDate);
				}
				
				rsCpy.MoveNext();
			}
			
			
			// A fresh args object is used so this last event sees only the finished recordset,
			// params and page. Handlers can change rows before rsCpy is returned.
			oArgs = new DynamicObject();
			oArgs.set_Prop("rs", rsCpy);
			oArgs.set_Prop("Params", sParams);
			oArgs.set_Prop("Page", lPage);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductAvailList.cs", "GetRptBody", "", oArgs);
			
			return rsCpy;
		}
		
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Verfügbarkeitsliste");
		}
		
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			//NO INFO
			return string.Empty;
		}
		
		/// <summary>
		/// The variant LEFT JOIN yields one row per variant, or one row with NULL variant columns
		/// for products without variants. The body's grouping on MainVariantID folds these
		/// together. pv2 is the main variant row, used only for its description.
		/// </summary>
		private string msGetTables()
		{
			return "tdProducts p " +
			" LEFT JOIN tdProductVariants pv on pv.ProductID = p.ProductID " +
			" LEFT JOIN tdProductGroups pg on p.ProductGroup=pg.ProductGroupName " +
			" LEFT JOIN tdProductVariants pv2 ON pv.MainVariantID = pv2.VariantID";
		}
		
		/// <summary>
		/// The base conditions keep active products and drop expired variants, while still keeping
		/// products without any variant row (pv.IsExpired IS NULL). The result is shared by the
		/// page count and the body.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause;
			sClause = "";
			sClause = "p.InActive=0";
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "(pv.IsExpired IS NULL OR pv.IsExpired=0)");
			
			string sAttrClause;
			sAttrClause = XmlFunctions.gsGetXMLText(sParams, "AttributeClause", "");
			if (sAttrClause.bIsNotNullOrEmpty())
			{
				// Attribute clauses refer to tdProducts by full name, so they are rewritten to the
				// alias p used in msGetTables.
				sAttrClause = StringFunctions.Replace(sAttrClause, "tdProducts.", "p.", false);
				sClause = DataTools.gsClauseAnd(sClause, sAttrClause);
			}
			
			string sSpecialClauseDef;
			// Each entry maps a parameter name to a condition whose $1 takes that parameter's
			// value, giving optional from/to ranges on product number and matchcode.
			sSpecialClauseDef = "txtProductFromExt:p.ProductNumber>='$1';"+
				"txtProductToExt:p.ProductNumber<='$1';" +
				"txtMatchcodeFrom:p.Matchcode>='$1';" +
				"txtMatchcodeTo:p.Matchcode<='$1'";
				
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSpecialClauseDef, sParams));
			
			
			string sProductGroup;
			sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				// With chkSubProductGroups empty, only the exact group matches. Otherwise every
				// group whose tree path starts with the chosen group's path matches, so path
				// "01.03" also takes "01.03.02". A group without a tree value falls back to the
				// exact match.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "").bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
				else
				{
					string sGroupTree;
					sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					if (sGroupTree.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
					else sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
				}
			}			
			
			int lMainSupplierID;
			lMainSupplierID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtMainSupplierID", ""));
			// A missing or zero supplier ID adds no supplier filter.
			if (lMainSupplierID != 0)
			{
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "p.MainSupplier=" + lMainSupplierID);
			}			
				
			
			//Addchanges through handler objects
			DynamicObject oArgs;
			oArgs = new DynamicObject();
			oArgs.set_Prop("Params", sParams);
			oArgs.set_Prop("Clause", sClause);
			string sReport;
			sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			// Handlers can replace the whole clause; the returned value is what both the count and
			// the body use.
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oArgs);
			sClause = oArgs.get_sProp("Clause", "");
			
			return sClause;
		}
		
		/// <summary>
		/// The cursor position is saved first because each Insert moves the cursor to a new row.
		/// Restoring it lets the caller's MoveNext continue from the combination row. A product
		/// with no tdProductCombinations rows inserts nothing.
		/// </summary>
		private void mAddCombinations(ClientInfo oClientInfo, ref Recordset rsCpy, string sDateClause, bool bTranslate, int lDivisionNr, System.DateTime dtDate)
		{
			int lCurrentPos;
			lCurrentPos = rsCpy.AbsolutePosition;
			int lProductID;
			lProductID = rsCpy.get_Item("EntityProducts").lValue;
			Recordset rsSubProducts;
			rsSubProducts = DataMethods.grsGetDBRecordset(oClientInfo, "SubProductID", "tdProductCombinations", "MainProductID=" + lProductID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			while (!rsSubProducts.EOF)
			{
				rsCpy.Insert(rsCpy.AbsolutePosition + 1);
				mSetCombData(oClientInfo, ref rsCpy, rsSubProducts.get_Item("SubProductID").lValue, sDateClause, bTranslate, lDivisionNr, dtDate);
				rsSubProducts.MoveNext();
			}
			
			
			rsCpy.AbsolutePosition = lCurrentPos;
		}
		
		/// <summary>
		/// The new row is filled by copying rsData's fields by position. This field list must
		/// therefore keep the same order and count as the body's, including HiddenCombination last.
		/// Only rsData's current first row is copied. Reservations are filled when the caller's
		/// loop reaches the row.
		/// </summary>
		private void mSetCombData(ClientInfo oClientInfo, ref Recordset rsCpy, int lProductID, string sDateClause, bool bTranslate, int lDivisionNr, System.DateTime dtDate)
		{
			string sFields;
			sFields = "pv.MainVariantID AS HiddenMainVariantID, p.ProductID AS EntityProducts, p.ProductNumber, " +
			" p.Matchcode + ISNULL(', ' + MIN(pv2.VariantDesc),'')," +
			       "p.MatchcodeAdd," +
			       "p.Name1," +
			       "p.Name2," +
			       " ISNULL(pv.EANNumber, p.EANNumber), " +
			       " p.ManufacturerNumber, " +
			       "pg.ProductGroupDesc,'' AS ProductStock, " +
			 " (SELECT SUM(Quantity) FROM tdProductPlanning pp WHERE pp.ProductID=p.ProductID AND pp.VariantID=ISNULL(pv.MainVariantID,0) AND Quantity>0 " + sDateClause + ") AS " +
			 " HiddenDisposals, " +  " " +
			       "-(SELECT SUM(Quantity) FROM tdProductPlanning pp WHERE pp.ProductID=p.ProductID AND pp.VariantID=ISNULL(pv.MainVariantID,0) AND Quantity<0 " + sDateClause + ") AS " + "HiddenAdditions, '' AS Disposals,'' AS Additions,'' AS ProductAvailableStock,'' AS ProductStockReservations, p.BaseUnit";
				        
			string sTables;
			sTables = msGetTables();
			sTables += " INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID";
			
			string sClause;
			sClause = "p.ProductID =" + lProductID.ToString();
			
			string sOrder;
			sOrder =  "p.ProductID, p.ProductNumber, p.Matchcode,p.MatchcodeAdd,p.Name1,p.Name2, p.EANNumber, pv.EANNumber, pg.ProductGroupDesc, pv.MainVariantID, p.BaseUnit";
			sOrder += ",p.ManufacturerNumber ";
			sOrder += ", pt.IsCombination";
			
			sFields += ", pt.IsCombination AS HiddenCombination";
			
			Recordset rsData;
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, sOrder, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			foreach (Field rsField in rsData.Fields)
			{
				rsCpy.get_Item(rsField.Index).Value = rsData.get_Item(rsField.Index).Value;
			}
			
			rsCpy.get_Item("Disposals").Value = ProductUnit.gsFormatUnit(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("BaseUnit").sValue, rsCpy.get_Item("HiddenDisposals").cValue);
			rsCpy.get_Item("Additions").Value = ProductUnit.gsFormatUnit(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("BaseUnit").sValue, rsCpy.get_Item("HiddenAdditions").cValue);
			if (bTranslate) rsCpy.get_Item("ProductGroupDesc").Value = Dictionary.gsTranslate(oClientInfo, rsCpy.get_Item("ProductGroupDesc").sValue);
				
			rsCpy.get_Item("ProductStock").Value = StockProductInfo.gcGetProductStock(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("HiddenMainVariantID").lValue, rsCpy.get_Item("BaseUnit").sValue, lDivisionNr);
			rsCpy.get_Item("ProductAvailableStock").Value = StockProductInfo.gcGetProductAvailableStock(oClientInfo, rsCpy.get_Item("EntityProducts").lValue, rsCpy.get_Item("HiddenMainVariantID").lValue, rsCpy.get_Item("BaseUnit").sValue, -1, -1 , -1, lDivisionNr, dtDate);
		}
	}
}
