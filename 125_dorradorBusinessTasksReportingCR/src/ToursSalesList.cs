/*
 * Produces a per-tour sales report over tdSalesOrders in two modes chosen by chkDetails: empty
 * gives one row per order with its gross sum also converted into the internal currency, non-empty
 * gives order positions grouped by order. Caption, header, body, footer and page count each test
 * the flag, so column sets and row units agree across calls. msGetClause supplies the shared
 * filter, and its position part is requested only where tdSalesOrderPos is joined. Without a tour
 * selected the page count is zero.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	public class ToursSalesList : IRptInterface
	{
		string IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sRet;
			var sTourID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTourID");
			// sTourID is reused to hold the tour description looked up by the parsed ID, appended
			// to the translated caption.
			sTourID = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "TourDesc", "tdTours", "TourID=" + Sys.Tools.DataTypeFunctions.glCInt(sTourID).ToString());
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "")
				sRet = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Tourenauswertung für Tour: ") + sTourID;
			else
				sRet = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Tourenauswertung mit Positionen für Tour: ") + sTourID;
			return sRet;
		}

		string IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// In details mode the group value is the order ID; the title joins customer
				// number, matchcode, order type and order number with "; ".
				string sSQL = "SELECT CustomerNumber, Matchcode, OrderTypeInitials, OrderNumber FROM tdSalesOrders WHERE OrderID=" + Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
				var oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
				var sValue = oRs.get_Fields("CustomerNumber").sValue + "; " + oRs.get_Fields("Matchcode").sValue + "; " + oRs.get_Fields("OrderTypeInitials").sValue + "; " + oRs.get_Fields("OrderNumber").sValue;
				return "$EntitySalesOrders$" + sValue;
			}
			else
			{
				return "";
			}
		}

		clsRptHeader IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			// The nine summary captions line up with CustomerNumber through WeightSum in the body,
			// the seven detail captions with PosNumber through Weight; the weight captions must
			// match the ones goGetRptFooter checks.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "")
			{
				oHeader.gAddItem("60", "Nummer", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("40", "Belegart", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("70", "BelegNr", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("50", "Bruttobetrag", PublicEnums.wfEnumAligns.wfEnumAlignRight);
				oHeader.gAddItem("30", "WKZ", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("50", "Eigenwährung", PublicEnums.wfEnumAligns.wfEnumAlignRight);
				oHeader.gAddItem("40", "Lieferdatum", PublicEnums.wfEnumAligns.wfEnumAlignRight);
				oHeader.gAddItem("100", "Gewicht (kg)", PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 512);
			}
			else
			{
				oHeader.gAddItem("30", "PosNr", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("100", "Artikelnummer", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("*", "Name", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("80", "Menge", PublicEnums.wfEnumAligns.wfEnumAlignRight);
				oHeader.gAddItem("70", "Einheit", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
				oHeader.gAddItem("40", "Lieferdatum", PublicEnums.wfEnumAligns.wfEnumAlignRight);
				oHeader.gAddItem("100", "Gewicht", PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 512);
			}
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		Sys.Data.Recordset IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			var sPageSize = Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			string sSQL;
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "")
			{
				// OwnOrderSumGross starts as a copy of OrderSumGross and is overwritten below for
				// foreign-currency orders; the hidden-aliased columns feed that conversion. The
				// WHERE is already open, so the filter is added with AND.
				sSQL = "SELECT CustomerID AS EntityCustomers, CustomerNumber, Matchcode, OrderTypeInitials, OrderID AS EntitySalesOrders, OrderNumber, " +
					"tdSalesOrders.OrderSumGross, tdSalesOrders.CurrUnit, " +
					"tdSalesOrders.OrderSumGross AS OwnOrderSumGross, " +
					"tdSalesOrders.DeliveryDate, " +
					"tdSalesOrders.WeightSum, " +
					"tdSalesOrders.BookingPeriod AS hiddenBookingPeriod, " +
					"tdSalesOrders.BookingDate AS hiddenBookingDate, " +
					"tdSalesOrders.CurrRate AS hiddenCurrRate " +
					"FROM tdSalesOrders WHERE OrderState <> 0 ";
			}
			else
			{
				// rptGroupOrderID carries the order ID per position; WeightS and WeightUnit are
				// joined into one text column with a space between.
				sSQL = "SELECT tdSalesOrders.OrderID AS rptGroupOrderID, tdSalesOrderPos.PosNumber, tdSalesOrderPos.ProductNumber, " +
					"tdSalesOrderPos.Name1, tdSalesOrderPos.Quantity, tdSalesOrderPos.Unit, tdSalesOrderPos.DeliveryDate,cast(WeightS as nvarchar(20)) + ' ' + WeightUnit as Weight " +
					"FROM tdSalesOrders " + "" +
					"INNER JOIN tdSalesOrderPos ON tdSalesOrders.OrderID = tdSalesOrderPos.OrderID WHERE OrderState <> 0 ";
			}
			string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// Unlike the customer list, an empty or invalid sort falls back to OrderNumber: the
			// details query appends sOrder after a trailing comma in GROUP BY, so it must not be
			// empty.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "tdSalesOrders.OrderNumber";

			var sClause = msGetClause(oClientInfo, sParams, true);
			if (sClause != "") sSQL += " AND " + msGetClause(oClientInfo, sParams, true);
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "")
			{
				sSQL += " ORDER BY " + sOrder;
			}
			else
			{
				
				// Every selected position column, PosIndex and the sort columns are grouped on so
				// ORDER BY can use them.
				sSQL += " GROUP BY tdSalesOrders.OrderID, tdSalesOrderPos.PosNumber, tdSalesOrderPos.ProductNumber, " +
				" tdSalesOrderPos.Name1, tdSalesOrderPos.Quantity, tdSalesOrderPos.Unit, " +
				" tdSalesOrderPos.DeliveryDate,tdSalesOrderPos.WeightS,tdSalesOrderPos.WeightUnit, tdSalesOrderPos.PosIndex, ";
				sSQL += sOrder;
				sSQL += " ORDER BY " + sOrder + ", tdSalesOrders.OrderID, tdSalesOrderPos.PosIndex ";
				
			}

			var oRs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "") // Konvertieren
			{
				// Summary rows are converted on a copy of the paged recordset, each using the
				// internal currency of its booking period.
				var oRs2 = Sys.Data.DataTools.grsCopyRecordset(oRs);
				oRs = null;
				while (!oRs2.EOF)
				{
					var sCurrUnit = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oRs2.get_Fields("hiddenBookingPeriod").lValue);
					// Orders already in the internal currency keep OwnOrderSumGross equal to
					// OrderSumGross; others are converted from CurrUnit at the booking date with
					// the stored rate, or 0 when that rate is NULL.
					if (oRs2.get_Fields("CurrUnit").sValue != sCurrUnit)
					{
						double dCurrRate;
						if (Sys.Tools.DataTypeFunctions.IsDBNull(oRs2.get_Fields("hiddenCurrRate").Value))
						{
							dCurrRate = 0;
						}
						else
						{
							dCurrRate = oRs2.get_Fields("hiddenCurrRate").dValue;
						}
						oRs2.get_Fields("OwnOrderSumGross").Value = Sys.Main.Currencies.gcCurrConvert(oClientInfo, oRs2.get_Fields("OrderSumGross").cValue,
							oRs2.get_Fields("hiddenBookingDate").dtValue, oRs2.get_Fields("CurrUnit").sValue, dCurrRate, sCurrUnit, 0.0, true);
					}
					oRs2.MoveNext();
				}
				return oRs2;
			}
			else
			{
				return oRs;
			}
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// The footer exists only if the report setting shows the weight column; the caption
			// tested follows the same mode as the header.
			bool blnDetails = Sys.Tools.DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails"));
			var sWeightColCaption = blnDetails ? "Gewicht" : "Gewicht (kg)";
			if (!ReportingTools.gbSettingShowCol(oClientInfo,
					Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "REPORT"), sWeightColCaption, true))
				return null;
			string sSQL;
			Sys.Data.Recordset oRs;
			// Sums order-level WeightSum even in details mode; with no tdSalesOrderPos join, the
			// position filter is left out.
			sSQL = "SELECT SUM(tdSalesOrders.WeightSum) as WeightSum FROM tdSalesOrders WHERE OrderState <> 0 ";
			var sClause = msGetClause(oClientInfo, sParams, false);
			if (sClause != "") sSQL += " AND " + sClause;
			oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			var objRet = new wfIRptInterface.clsRptFooter();
			// Cells align with the header: blank, total label, four blanks, two more blanks in
			// summary mode, then the weight, giving 1+1+4+2+1 = 9 cells for summary and 1+1+4+1 =
			// 7 for details.
			objRet.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
			objRet.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight);
			objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight);
			objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight);
			objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight);
			if (!blnDetails)
			{
				objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight); // Währung
				objRet.gAddItem(string.Empty, PublicEnums.wfEnumAligns.wfEnumAlignRight); // Lieferdatum
			}
			objRet.gAddItem(Sys.Tools.StringFunctions.Format(oRs.get_Fields("WeightSum").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfEnumAlignRight);
			return objRet;
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		int IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int i;
			int l;

			string sSQL;
			// Counts orders in summary mode and distinct positions in details mode, matching the
			// body's row unit; neither statement has a WHERE yet, so the filter opens one.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") == "")
				sSQL = "SELECT Count(tdSalesOrders.OrderID) AS Anzahl FROM tdSalesOrders ";
			else
				sSQL = "SELECT Count(DISTINCT tdSalesOrderPos.OrderPosID) AS Anzahl " +
				"FROM tdSalesOrderPos INNER JOIN tdSalesOrders ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID ";

			var sClause = msGetClause(oClientInfo, sParams, true);
			if (sClause != "") sSQL += " WHERE " + msGetClause(oClientInfo, sParams, true);
			var oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			i = oRs.get_Fields("Anzahl").lValue;
			string sTourID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTourID");
			// With no tour chosen the report has no pages whatever the count.
			if (sTourID == "")
				i = 0;
			// Ceiling division: 41 rows at page size 20 give 40 / 20 + 1 = 3 pages.
			if (i > 0)
			{
				l = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				return (i - 1) / l + 1;
			}
			else
			{
				return 0;
			}
		}
		/// <summary>
		/// Shares the customer range, group and FilterClause logic with the customer list, adding
		/// order type and booking date filters.
		/// </summary>
		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams, bool bWithPosClause)
		{
			string sRet = "";
			var sUIDs = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
			sRet = Sys.Data.DataTools.gsClauseAnd(sRet, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sUIDs, sParams));
			var sTourID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTourID");
			// No tour selected restricts to TourID=0 rather than every tour.
			if (sTourID == "") sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdSalesOrders.TourID=0");
			else sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdSalesOrders.TourID=" + Sys.Tools.DataTypeFunctions.glCInt(sTourID).ToString());
			var sOrderType = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrderType");
			if (sOrderType != "") sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdSalesOrders.OrderTypeInitials=" + Sys.Data.Extensions.gs2Sql(sOrderType));
			var sCustomerGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
			if (sCustomerGroup != "")
			{
				if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups") == "")
					sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
				else
				{
					var sTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
					if (sTree != "")
						sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
					else sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
				}
			}
			sRet = Sys.Data.DataTools.gsClauseAnd(sRet, Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause"));
			var sBookDateerFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom");
			var sBookDateerTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo");
			// Each booking date bound is added only if its text parses as a date; otherwise that
			// side stays open.
			if (Sys.Tools.DataTypeFunctions.IsDate(sBookDateerFrom))
				sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdSalesOrders.BookingDate >=" + Sys.Data.DataTools.gsDate2Sql(sBookDateerFrom));
			if (Sys.Tools.DataTypeFunctions.IsDate(sBookDateerTo))
				sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdSalesOrders.BookingDate <=" + Sys.Data.DataTools.gsDate2Sql(sBookDateerTo));

			// In details mode, queries joining tdSalesOrderPos get the filter wrapped into an OR
			// of two branches, for PosType 1 and 2, each carrying the base filter; summary mode
			// leaves it unchanged.
			if (bWithPosClause)
			{
				if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDetails") != "")
				{
					var sWhere = sRet;
					string sRet1 = Sys.Data.DataTools.gsClauseAnd(sRet, sWhere + " AND (((tdSalesOrderPos.PosType)=1))");
					string sRet2 = Sys.Data.DataTools.gsClauseAnd(sRet, sWhere + " AND (((tdSalesOrderPos.PosType)=2))");
					sRet = "(" + sRet1 + " OR " + sRet2 + ")";
				}
			}
			return sRet;
		}
	}
}
