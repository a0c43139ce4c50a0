/*
 * Produces a purchase-order journal as a report source, with one summary row per order when
 * cboPrintMode is "1" and one row per order position when it is "2". All parameters arrive as a
 * single XML string in sParams and are read by element name. The body, the page count and both
 * footers build their SQL from the same two private helpers: msGetTables for the joins and
 * msGetClause for the WHERE filter. Because of this they all count and sum the same filtered rows.
 * Each call rebuilds that filter from scratch, including the permission clause and the
 * ReportClause event.
 */
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using DataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
	/// <summary>
	/// Report source for the purchase-order journal; it keeps no fields, so every method works only
	/// from oClientInfo and sParams.
	/// </summary>
	public class OrderJournal : IRptInterface
	{
		/// <summary>
		/// The caption is the translation of the fixed key; sParams is not read.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sCaption;
			sCaption = Dictionary.gsTranslate(oClientInfo, "Bestelljournal");
			return sCaption;
		}
		/// <summary>
		/// Builds the title line shown for one order group; every other kind of info string is
		/// returned as an empty string.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sInfoString;
			Recordset rsRs;
			string sSql = "";
			string sPom = "";
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// RptGroupValue holds the order ID and is forced to an integer before it is put
				// into the SQL. Projects are LEFT joined, so an order without a project still
				// returns one row with a null ProjectNumber.
				sSql = "SELECT tdPurchaseOrders.BookingDate, " + "tdPurchaseOrders.OrderNumber, tdPurchaseOrders.SupplierNumber, " + "tdPurchaseOrders.Matchcode, tdProjects.ProjectNumber, tdPurchaseOrders.PriceType, " + "tdPurchaseOrders.ReferenceOrderNumber AS RefOrderNr " + "FROM tdPurchaseOrders LEFT JOIN tdProjects " + "ON (tdPurchaseOrders.ProjectID=tdProjects.ProjectID) " + "WHERE OrderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
				rsRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				// The marker prefix is followed directly by the booking date, with no separator.
				sInfoString = "$EntityPurchaseOrders$";
				// The reference number is spliced in only when present, so an order without one
				// gets no empty "; ;" segment.
				if (rsRs.get_Item("RefOrderNr").sValue.bIsNotNullOrEmpty())
				{
					sPom = "; " + rsRs.get_Item("RefOrderNr").sValue;
				}
				// Example: order 4711 with reference R-9 yields "<marker><booking date>; 4711;
				// R-9; " before the supplier part is appended.
				sInfoString = sInfoString + rsRs.get_Fields("BookingDate").sValue + "; " + rsRs.get_Fields("OrderNumber").sValue + sPom + "; ";
				sInfoString = sInfoString + rsRs.get_Fields("SupplierNumber").sValue + " - " + rsRs.get_Fields("Matchcode").sValue;
				// A missing project adds nothing; a present one adds a translated "(ProjektNr.
				// P1)" style suffix.
				if (! DataTypeFunctions.IsDBNull(rsRs.get_Fields("ProjectNumber").Value))
				{
					sInfoString = sInfoString + " (" + Dictionary.gsTranslate(oClientInfo, "ProjektNr.") + " " + rsRs.get_Fields("ProjectNumber").sValue + ")";
				}
				// A PriceType of 0 labels the order net; any other value, not only 1, labels it
				// gross.
				if (rsRs.get_Fields("PriceType").cValue == 0)
				{
					sInfoString = sInfoString + ", (" + Dictionary.gsTranslate(oClientInfo, "netto") + ")";
				}
				else
				{
					sInfoString = sInfoString + ", (" + Dictionary.gsTranslate(oClientInfo, "brutto") + ")";
				}
			}
			else
			{
				sInfoString = "";
			}
			return sInfoString;
		}
		/// <summary>
		/// Builds the column layout for the chosen print mode; a cboPrintMode other than "1" or "2"
		/// yields a header with no columns.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			string sPom = "";
			// The internal currency unit goes into the caption of the last column, because that
			// column shows InternalTurnover converted to it.
			string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
			oHeader = new clsRptHeader();
			// At most one of these two tests can match, so the suffix is "NoPos", "WithPos" or
			// empty.
			if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
			{
				sPom += "NoPos";
			}
			if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
			{
				sPom += "WithPos";
			}
			// This records the layout name for the mode, e.g. "PurchaseOrdersOrderJournalWithPos"
			// for mode 2, under the Reporting/Settings/Name key of the session cache.
			oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", "PurchaseOrdersOrderJournal" + sPom);
			switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", ""))
			{
				// Twelve columns, one per order, in the same order as the SELECT list of the
				// grouped body query; the footer for mode 1 also emits twelve cells.
				case "1":
					 oHeader.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 2);
					oHeader.gAddItem("120", "Ihr Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0x200);
					oHeader.gAddItem("120", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0x200);
					oHeader.gAddItem("50", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Lieferantennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Lieferdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Belegbetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("80", "Wert(" + sCurrUnitInternal + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					break;
				// Sixteen columns, one per position, matching the sixteen selected columns of the
				// position query after its first group column; the footer for mode 2 emits sixteen
				// cells.
				case "2":
					 oHeader.gAddItem("50", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("150", "Bezeichnung(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("150", "Artikelbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0x200);
					oHeader.gAddItem("150", "Artikelbez.(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0x200);
					oHeader.gAddItem("100", "Hst.-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0x200);
					oHeader.gAddItem("50", "Lieferdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignLeft, "", 0);
					oHeader.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("50", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					oHeader.gAddItem("80", "Wert(" + sCurrUnitInternal + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "", 0);
					break;
			}
			// The German captions above serve as dictionary keys and are replaced here by their
			// translations.
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}
		/// <summary>
		/// Returns one page of body rows; lPage selects the page and the page size comes from the
		/// reporting page-size setting, the same one glGetRptPageCount divides by.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsBody;
			string sSql;
			string sPom;
			int PageSize;
			bool Pos;
			string sFromClause = msGetTables();
			string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
			PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Only mode "2" selects positions; mode "1" and any other value fall through to the
			// grouped per-order query.
			Pos = XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2";
			if (Pos)
			{
				// The discount is rendered as text with a trailing " %". The line total adds
				// PriceS and DiscountS, treating a missing DiscountS as 0.
				sSql = "SELECT tdPurchaseOrders.OrderID as rptGroupOrderID,  tdPurchaseOrderPos.ProductID AS EntityProducts, " + "tdPurchaseOrderPos.ProductNumber, " + "tdPurchaseOrderPos.Name1 AS ProductName,  " + "tdPurchaseOrderPos.Name2,  " + "tdProducts.Name1,  " + "tdProducts.Name2,  " + "tdProducts.ManufacturerNumber,  " + "tdPurchaseOrderPos.DeliveryDate AS DeliveryDate,  " + "tdRepresentatives.RepresentativeNumber, tdPurchaseOrderPos.Quantity, tdPurchaseOrderPos.Unit,  " + "tdPurchaseOrderPos.Price, tdPurchaseOrderPos.PriceUnit,  " + "CONVERT(CHAR,tdPurchaseOrderPos.Discount) + ' %', tdPurchaseOrderPos.PriceS+ISNULL(tdPurchaseOrderPos.DiscountS,0),  " + "tdPurchaseOrders.CurrUnit, tdPurchaseOrderPos.InternalTurnover " + "FROM " + sFromClause + " WHERE " + msGetClause(oClientInfo, sParams);
				sPom = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
				// A sort column is accepted only if it is the PosDeliveryDate keyword or consists
				// solely of letters, digits, underscores and dots. Anything else, including an
				// empty value, falls back to OrderNumber.
				if (sPom != "PosDeliveryDate" && !Regex.IsMatch(sPom, @"^[A-Za-z0-9_.]+$"))
				{
					sPom = "OrderNumber";
				}
				if (sPom == "PosDeliveryDate")
				{
					// The subquery takes the earliest delivery date over all positions of the
					// order, not only over the filtered ones, with OrderNumber as tie-breaker.
					sSql += " ORDER BY (SELECT MIN(DeliveryDate) FROM tdPurchaseOrderPos sp2 WHERE sp2.OrderID=tdPurchaseOrders.OrderID), OrderNumber";
				}
				else
				{
					sSql = sSql + " ORDER BY " + sPom;
					// OrderNumber is added as a secondary key unless it is already the sort
					// column, so the ORDER BY never lists it twice.
					if (sPom != "OrderNumber")
					{
						sSql += ", OrderNumber";
					}
				}
			}
			else
			{
				// Grouping by OrderID gives one row per order. The order-level columns are wrapped
				// in MIN only because the GROUP BY requires an aggregate; they hold one value per
				// order. OrderSum and InternalTurnover add up the filtered positions of that
				// order.
				sSql = "SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders,  MIN(tdPurchaseOrders.OrderNumber),  " + "MIN(tdPurchaseOrders.ReferenceOrderNumber),  MIN(tdPurchaseOrders.ReferenceText),  " + "MIN(tdProjects.ProjectNumber), MIN(tdPurchaseOrders.BookingDate), " + "MIN(tdPurchaseOrders.SupplierID) AS EntitySuppliers, " + "MIN(tdPurchaseOrders.SupplierNumber),  MIN(tdPurchaseOrders.Matchcode),  " + "MIN(tdPurchaseOrders.DeliveryDate) AS DeliveryDate,  " + "MIN(tdRepresentatives.RepresentativeNumber), " + "SUM(tdPurchaseOrderPos.PriceS+ISNULL(tdPurchaseOrderPos.DiscountS,0)) AS OrderSum,  " + "MIN(tdPurchaseOrders.CurrUnit),  SUM(tdPurchaseOrderPos.InternalTurnover) AS InternalTurnover " + "FROM " + sFromClause + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY tdPurchaseOrders.OrderID";
				sPom = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
				if (sPom != "PosDeliveryDate" && !Regex.IsMatch(sPom, @"^[A-Za-z0-9_.]+$"))
				{
					sPom = "OrderNumber";
				}
				if (sPom == "PosDeliveryDate")
				{
					sSql += " ORDER BY (SELECT MIN(DeliveryDate) FROM tdPurchaseOrderPos sp2 WHERE sp2.OrderID=tdPurchaseOrders.OrderID), MIN(OrderNumber)";
				}
				else
				{
					// In the grouped query the sort column must also be aggregated, so e.g.
					// cboOrder "BookingDate" becomes "ORDER BY MIN(BookingDate),
					// MIN(OrderNumber)".
					sSql = sSql + " ORDER BY MIN(" + sPom + ")";
					if (sPom != "OrderNumber")
					{
						sSql += ", MIN(OrderNumber)";
					}
				}
			}
			rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, PageSize, sSql);
			return rsBody;
		}
		/// <summary>
		/// The grand total is the shared footer builder called with no group value; sRepeatParam is
		/// left untouched.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			oFooter = moGetRptGroupFooter(oClientInfo, sParams, null);
			return oFooter;
		}
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oGroupFooter;
			oGroupFooter = moGetRptGroupFooter(oClientInfo, sParams, vntGroupValue);
			return oGroupFooter;
		}
		/// <summary>
		/// Builds a footer whose single value is the sum of InternalTurnover over the filtered
		/// rows, either for the whole report (null group value) or for one order.
		/// </summary>
		private clsRptFooter moGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oGroupFooter;
			Recordset rsPom;
			string sSql;
			string sOrderSum;
			string sFromClause = msGetTables();
			string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
			sSql = "SELECT SUM(tdPurchaseOrderPos.InternalTurnover) AS OrderSum ";
			sSql = sSql + " FROM " + sFromClause + " WHERE " + msGetClause(oClientInfo, sParams);
			if (vntGroupValue == null)
			{
				sOrderSum = "Gesamtsumme";
			}
			else
			{
				// The group value is forced to an integer order ID and narrows the same filter to
				// that one order.
				sSql = sSql + " AND tdPurchaseOrders.OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();
				sOrderSum = "Belegsumme";
			}
			rsPom = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			oGroupFooter = new clsRptFooter();
			// These five empty cells are shared by both layouts, and the mode-specific block then
			// pads so the label and the sum line up with the header.
			oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			// Mode 1: one more empty cell puts the label under the seventh column
			// (Kurzbezeichnung). Four blanks and the sum follow, so the sum lands in the twelfth
			// column, Wert.
			if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
			{
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sOrderSum), wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			}
			else
			{
				// The other modes: five more empty cells put the label under the eleventh column
				// (Einzelpreis in mode 2). Four blanks and the sum follow, so the sum lands in the
				// sixteenth column.
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sOrderSum), wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
				oGroupFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			}
			// The sum is formatted with thousands separators and two decimals.
			oGroupFooter.gAddItem(StringFunctions.Format(rsPom.get_Fields("OrderSum").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfeAlignRight, "");
			return oGroupFooter;
		}
		/// <summary>
		/// Counts the rows the body query will return and turns the count into pages of the
		/// reporting page size; sInfoText is not set.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageCount;
			Recordset rsPom;
			string sSql = "";
			int Count;
			int PageSize;
			string sFromClause = msGetTables();
			switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", ""))
			{
				// Mode 1 counts distinct orders, because the body groups one row per order; mode 2
				// counts distinct positions, one per body row.
				case "1":
					 sSql = "SELECT COUNT(DISTINCT tdPurchaseOrders.OrderID) FROM " + sFromClause + " WHERE ";
					break;
				case "2":
					 sSql = "SELECT COUNT(DISTINCT tdPurchaseOrderPos.OrderPosID) FROM " + sFromClause + " WHERE ";
					break;
			}
			sSql += msGetClause(oClientInfo, sParams);
			rsPom = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			Count = DataTypeFunctions.glCInt(rsPom.get_Fields(0).Value);
			lPageCount = 0;
			// No matching rows gives 0 pages. Otherwise the result is rounded up: 45 rows at page
			// size 20 give (44 / 20) + 1 = 3 pages, and 40 rows give 1 + 1 = 2.
			if (Count > 0)
			{
				PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				lPageCount = (Count - 1) / PageSize + 1;
			}
			return lPageCount;
		}
		/// <summary>
		/// The inner joins drop orders without positions or without a matching order type. The left
		/// joins keep rows that lack a project, representative or product record.
		/// </summary>
		private string msGetTables()
		{
			string sTables;
			sTables = "tdPurchaseOrders " + " INNER JOIN tdPurchaseOrderPos ON tdPurchaseOrders.OrderID=tdPurchaseOrderPos.OrderID " + " INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType " + " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID " + " LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID " + " LEFT JOIN tdProducts ON tdPurchaseOrderPos.ProductID = tdProducts.ProductID ";
			return sTables;
		}
		/// <summary>
		/// Assembles the WHERE filter shared by the body, the page count and the footers. It starts
		/// from fixed base conditions, adds each optional criterion found in sParams, then the
		/// division, attribute and permission restrictions. Last, it lets an event handler rewrite
		/// the result.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause;
			string sSql = "";
			string sPom;
			string sTmp;
			// The clause is never empty from here on, which is why conditions can later be
			// appended with a plain " AND".
			sClause = " tdPurchaseOrderPos.BaseQuantity<>0";
			sClause = sClause.gsClauseAnd("tdPurchaseOrderTypes.StateOutput IN (1,3,7)");
			// Each entry pairs an XML parameter name with a condition in which $1 stands for the
			// parameter value, here the supplier number range.
			sSql = "txtSupplierFromExt:tdPurchaseOrders.SupplierNumber>='$1';" + "txtSupplierToExt:tdPurchaseOrders.SupplierNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));
			sPom = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
			if (sPom.bIsNotNullOrEmpty())
			{
				// Without the sub-group checkbox only the exact supplier group is matched.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups", "").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sPom.gs2Sql());
				}
				else
				{
					// With sub-groups, the group's tree path is looked up. A tree value T then
					// matches every group whose tree starts with T, so the group itself and all
					// its descendants are included.
					sTmp = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sPom.gs2Sql(), "", DataSources.wfDataSourceData);
					if (sTmp.bIsNotNullOrEmpty())
					{
						sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup IN (" + "SELECT SupplierGroupName FROM tdSupplierGroups " + "WHERE SupplierGroupTree LIKE " + (sTmp + "%").gs2Sql() + ")");
					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sPom.gs2Sql());
					}
				}
			}
			// Position-level filters apply only in mode 2, because only there does each body row
			// stand for a single position.
			if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
			{
				sClause += " AND (tdPurchaseOrderPos.PosType=1 OR tdPurchaseOrderPos.PosType=2)";
				sSql = "txtProductFromExt:tdPurchaseOrderPos.ProductNumber>='$1';" + "txtProductToExt:tdPurchaseOrderPos.ProductNumber<='$1'";
				sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));
				sPom = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
				if (sPom.bIsNotNullOrEmpty())
				{
					if (XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
					{
						sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sPom.gs2Sql());
					}
					else
					{
						// Product sub-groups are resolved by the same tree-prefix lookup as
						// supplier sub-groups, with the same fallback to an exact match.
						sTmp = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sPom.gs2Sql(), "", DataSources.wfDataSourceData);
						if (sTmp.bIsNotNullOrEmpty())
						{
							sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup IN (" + "SELECT ProductGroupName FROM tdProductGroups " + "WHERE ProductGroupTree LIKE " + (sTmp + "%").gs2Sql() + ")");
						}
						else
						{
							sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sPom.gs2Sql());
						}
					}
				}
			}
			sTmp = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
			sPom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
			// The last argument adds each bound only when the text parses as a date, so an empty
			// or invalid date leaves that side of the range open.
			sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate>=" + DataTools.gsDate2Sql(sTmp), DataTypeFunctions.IsDate(sTmp));
			sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate<=" + DataTools.gsDate2Sql(sPom), DataTypeFunctions.IsDate(sPom));
			sSql = "txtProjectFromExt:tdProjects.ProjectNumber>='$1';" + "txtProjectToExt:tdProjects.ProjectNumber<='$1';" + "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>='$1';" + "txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));
			// Unless all divisions are requested, rows are restricted to the client's own division
			// number.
			if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
			}
			// AttributeClause from the parameters is ANDed in as given, without being rebuilt.
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));
			// The entity permission clause for purchase orders is added only when one exists for
			// this client.
			sPom = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
			if (sPom.bIsNotNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, sPom);
			}
			// The finished clause and the parameters are wrapped in a dynamic object and passed
			// with the report name from the Report element. The clause is read back afterwards, so
			// a handler of the ReportClause event that changes the Clause property changes the
			// filter used by every query built from this method.
			DynamicObject oDynParams = new DynamicObject();
			oDynParams.set_Prop("Params", sParams);
			oDynParams.set_Prop("Clause", sClause);
			sSql = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sSql, "", oDynParams);
			sClause = oDynParams.get_sProp("Clause", "");
			return sClause;
		}
	}
}
