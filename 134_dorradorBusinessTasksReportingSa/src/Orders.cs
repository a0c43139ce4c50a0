/*
 * Builds a paged report of sales orders of order type 13. It shows either one row per order, with
 * amounts converted into a chosen currency, or one row per item position grouped by order, with a
 * sum footer for each order. The report host calls the caption, header, page count, body and
 * footer methods, and each one reads the same XML parameter string. The chkShowOrderPos flag
 * switches every method between the two layouts, so the header columns, the body SELECT lists and
 * the footer cells have to stay in step. The body and the page count share the filter from
 * msGetClause, so the page count is based on the same rows the body returns.
 */
using System;
using dorrador.Sys.Data;
using SysMain = dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
	/// <summary>
	/// Vorlagebelegliste
	/// </summary>
	public class Orders: IRptInterface
	{
		
		#region IRptInterface Members

		/// <summary>
		/// Any non-empty chkShowOrderPos value, whatever its content, selects the caption for the
		/// positions layout.
		/// </summary>
		public String gsGetRptCaption(ClientInfo oClientInfo, String sParams)
		{
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNullOrEmpty())
				return SysMain.Dictionary.gsTranslate(oClientInfo,"Vorlagebelegliste");
			else
				return SysMain.Dictionary.gsTranslate(oClientInfo,"Vorlagebelegliste mit Belegpositionen");
		}

		public String gsGetRptInfoString(ClientInfo oClientInfo, String sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			Recordset rs;

			// Only the group title gets text here; every other info string request returns an
			// empty string.
			if (wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle == nInfoString)
			{
				long lOrderID;
				// If RptGroupValue is missing or not numeric, TryParse leaves lOrderID at 0, so
				// the query looks up OrderID=0.
				long.TryParse(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""), out lOrderID);
				String sSQL = "SELECT CustomerNumber, Matchcode, OrderTypeInitials, OrderNumber FROM tdSalesOrders WHERE OrderID=" + lOrderID;
				rs=DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
			
				String sInfo = rs.get_Fields("CustomerNumber").sValue 
					+ "; " + rs.get_Fields("Matchcode").sValue
					+ "; " + rs.get_Fields("OrderTypeInitials").sValue 
					+ "; " + rs.get_Fields("OrderNumber").sValue;

				// The entity marker is followed by the four fields joined with "; ", for example
				// "$EntitySalesOrders$K100; XYZ; AB; 57".
				return ("$EntitySalesOrders$"+sInfo);
			}
			else
				return "";
		}
		 
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, String sParams)
		{
			//Spaltentitel anlegen
			clsRptHeader oHead = new clsRptHeader();
			// Order layout: 8 columns, or 12 when chkShowOrderCurr is set; their order follows the
			// visible columns of the matching SELECT in grsGetRptBody.
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNullOrEmpty())
			{
				oHead.gAddItem( "50", "Beleg-Nr", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "KundenNr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "Netto", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
			
				oHead.gAddItem( "50", "Steuer", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
				oHead.gAddItem( "50", "Brutto", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
				if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderCurr", "").bIsNotNullOrEmpty())
				{
					oHead.gAddItem("30", "Wkz. Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
                    oHead.gAddItem("50", "Netto Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);

                    oHead.gAddItem("50", "Steuer Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
                    oHead.gAddItem("50", "Brutto Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
				}
			}
			else
			{
				// Positions layout: 10 columns; goGetRptGroupFooter adds exactly 10 cells to line
				// up under them.
				oHead.gAddItem( "30", "PosNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "ArtikelNr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
	
				oHead.gAddItem( "30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 0);
				oHead.gAddItem( "50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
				oHead.gAddItem( "30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
			
				oHead.gAddItem( "50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
				oHead.gAddItem( "50", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 0);
			}
			oHead.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHead;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, String sParams, int lPage)
		{
			Recordset rs;
			String sSQL = "";
			String sClause = "";
			int lPageSize;
			String sSort = "";
			String sCurr;
		 
			// Target currency; order rows whose currency differs from it are converted further
			// down.
			sCurr=XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");

			//Satzanzahl holen
			lPageSize = SysMain.Settings.glGetPageSize(oClientInfo, SysMain.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNullOrEmpty())
			{
				// The net amount is derived as gross minus tax, for example 119.00 - 19.00 =
				// 100.00. The "Wish" columns are later overwritten with converted values, while
				// the optional "Order" columns keep the amounts in the order's own currency.
				sSQL = "SELECT tdSalesOrders.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, tdSalesOrders.BookingDate, tdSalesOrders.CustomerNumber, tdSalesOrders.Matchcode, tdSalesOrders.CurrUnit AS CurrUnitWish, (tdSalesOrders.OrderSumGross - tdSalesOrders.TaxSum) AS OrderSumWish, tdSalesOrders.TaxSum AS TaxSumWish, tdSalesOrders.OrderSumGross AS OrderSumGrossWish ";
				if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderCurr", "").bIsNotNullOrEmpty()){
					sSQL += ", tdSalesOrders.CurrUnit AS CurrUnitOrder, (tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum) AS OrderSumOrder, tdSalesOrders.TaxSum AS TaxSumOrder, tdSalesOrders.OrderSumGross AS OrderSumGrossOrder ";}
				// Booking date and stored rate are selected only as inputs for the currency
				// conversion below.
				sSQL += ", tdSalesOrders.BookingDate AS hiddenBookingDate, tdSalesOrders.CurrRate AS hiddenCurrRate ";
				                 
				sSQL += "FROM tdSalesOrders ";
			}
			else
			{
				// The first column carries the OrderID for grouping; the group title and group
				// footer methods parse their group value as an OrderID.
				sSQL = "SELECT tdSalesOrders.OrderID as rptGroupOrderID, "; 
				sSQL += " tdSalesOrderPos.PosNumber, "; 
				sSQL += " tdSalesOrderPos.ProductID AS EntityProducts, ";
				sSQL += "tdSalesOrderPos.ProductNumber, ";
				sSQL += "tdSalesOrderPos.Name1 AS ProductName, ";

				sSQL += " tdSalesOrderPos.Unit, ";
				sSQL += " tdSalesOrderPos.Quantity, "; 
				sSQL += " tdSalesOrders.CurrUnit, ";
				sSQL += "tdSalesOrderPos.Price, ";
				sSQL += " tdSalesOrderPos.PriceUnit, ";
				// The discount is turned into text with " %" appended, so this column is no longer
				// numeric.
				sSQL += " CONVERT(CHAR,tdSalesOrderPos.Discount) + ' %', ";
				// Total price is PriceS plus DiscountS, with a NULL DiscountS counted as 0.
				sSQL += "tdSalesOrderPos.PriceS+ISNULL(tdSalesOrderPos.DiscountS,0), ";

				sSQL += " tdSalesOrderPos.CombinationsMark as HIDDENComb, ";

				sSQL += " tdSalesOrderPos.OrderPosID as HIDDENPosID "; 
				sSQL += "FROM tdSalesOrders ";
				sSQL += "INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID=tdSalesOrders.OrderID ";
					
				// Only positions of type 1 or 2 are listed; glGetRptPageCount applies the same
				// condition so the page counts match.
				sClause = "(tdSalesOrderPos.PosType=1 OR tdSalesOrderPos.PosType=2)";
			}
			
			// Sort codes 0, 1 and 2 select order number, customer number and matchcode.
			switch (XmlFunctions.gsGetXMLText(sParams, "cboSort", ""))
			{
				case "0":  //Belegnummer.
					sSort = "tdSalesOrders.OrderNumber ";
					break;
				case "1":
					sSort = "tdSalesOrders.CustomerNumber ";
					break;
				case "2":
					sSort = "tdSalesOrders.Matchcode ";
					break;
			}
			// In the positions layout, OrderID and PosIndex are appended so the positions of one
			// order stay together and in their stored order.
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNotNullOrEmpty())
				sSort += ", tdSalesOrders.OrderID, tdSalesOrderPos.PosIndex ";
			
			// The position-type condition is ANDed with the shared range and order-type filter.
			sClause=(sClause).gsClauseAnd(msGetClause(oClientInfo, sParams));
			sSQL += " WHERE " + sClause + " ORDER BY " + sSort;
			// Only page lPage is fetched, using the same reporting page size that
			// glGetRptPageCount divides by.
			rs=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNullOrEmpty())
			{
				// The rows are processed on a copy of the page, whose field values are overwritten
				// in place.
				Recordset rsCopy = dorrador.Sys.Data.DataTools.grsCopyRecordset(rs);
				rs=null;
				while (!rsCopy.EOF)
				{
					if (rsCopy.get_Fields("CurrUnitWish").sValue!=sCurr)
					{
						double dRate;
						// A NULL stored rate is passed to the conversion as 0.
						if (DataTypeFunctions.IsDBNull(rsCopy.get_Fields("hiddenCurrRate").Value)) 
							dRate=0;
						else
							dRate=rsCopy.get_Fields("hiddenCurrRate").dValue;
						// All three amounts are converted with the booking date, stored rate and
						// source currency. CurrUnitWish is replaced only after these calls,
						// because each call reads it as the source currency.
						rsCopy.get_Fields("OrderSumWish").Value=SysMain.Currencies.gcCurrConvert(oClientInfo, rsCopy.get_Fields("OrderSumWish").cValue, rsCopy.get_Fields("hiddenBookingDate").dtValue, rsCopy.get_Fields("CurrUnitWish").sValue, dRate, sCurr, 0, true);
						rsCopy.get_Fields("TaxSumWish").Value=SysMain.Currencies.gcCurrConvert(oClientInfo, rsCopy.get_Fields("TaxSumWish").cValue, rsCopy.get_Fields("hiddenBookingDate").dtValue, rsCopy.get_Fields("CurrUnitWish").sValue, dRate, sCurr, 0, true);
						rsCopy.get_Fields("OrderSumGrossWish").Value=SysMain.Currencies.gcCurrConvert(oClientInfo, rsCopy.get_Fields("OrderSumGrossWish").cValue, rsCopy.get_Fields("hiddenBookingDate").dtValue, rsCopy.get_Fields("CurrUnitWish").sValue, dRate, sCurr, 0, true);
						rsCopy.get_Fields("CurrUnitWish").Value=sCurr;
					}
					rsCopy.MoveNext();
				}
				return rsCopy;
			}
			else
			{
                // With chkShowCombinations set, positions marked 1 in HiddenComb get their
                // component breakdown appended to the product name after an HTML line break; a
                // NULL mark is left alone.
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowCombinations", "").bIsNotNullOrEmpty())
				{
					Recordset rsCopy = dorrador.Sys.Data.DataTools.grsCopyRecordset(rs);
					rs=null;
					while (!rsCopy.EOF)
					{
						if (!(DataTypeFunctions.IsNull(rsCopy.get_Item("HiddenComb").Value)))
						{
							if (rsCopy.get_Item("HiddenComb").lValue==1)
								rsCopy.get_Item("ProductName").Value=rsCopy.get_Item("ProductName").sValue+"<BR>"+msGetCombinationsText(oClientInfo, rsCopy.get_Item("HIDDENPosID").lValue, 0, 0);
						}
						rsCopy.MoveNext();
					}
					return rsCopy;
				}
				else
					return rs;
			}
		}

		/// <summary>
		/// No footer is added at the end of the report.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, String sParams, ref String sRepeatParam)
		{
			//ans Reportende
			return null; //Nothing
		}
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, String sParams, object vntGroupValue)
		{
			clsRptFooter oFoot;
			Recordset rs;
			String sSQL;
			long lOrderID;

			// A group value that is not numeric leaves lOrderID at 0.
			long.TryParse(Convert.ToString(vntGroupValue), out lOrderID);
			sSQL="SELECT OrderSum, CurrUnit";
			// The shared filter is ANDed with the order ID, so an order outside the filter returns
			// no row.
			sSQL=sSQL + " FROM tdSalesOrders WHERE "+ msGetClause(oClientInfo, sParams);
			sSQL=sSQL + " AND tdSalesOrders.OrderID=" + lOrderID;
			rs=DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);

			oFoot=new clsRptFooter();
			oFoot.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			// The label falls under the fifth header column (Menge), and the currency falls under
			// WKZ.
			oFoot.gAddItem(SysMain.Dictionary.gsTranslate(oClientInfo,"Belegsumme"),wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem(rs.get_Fields("CurrUnit").sValue, wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft,"");
			oFoot.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			oFoot.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "");
			// The order sum is shown in the order's own currency, unconverted, in the pattern
			// #,##0.00 under Gesamtpreis.
			oFoot.gAddItem(StringFunctions.Format( rs.get_Fields("OrderSum").cValue ,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight,"");
			return oFoot;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, String sParams, ref String sInfoText)
		{
			//Anzahl der Seiten liefern
			int lPageSize;
			Recordset rs;
			String sSQL;
			int lCount=0;

			//Satzanzahl holen
			lPageSize = SysMain.Settings.glGetPageSize(oClientInfo, SysMain.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// The count uses the same tables, filter and position types as the body, so the page
			// count matches the rows the body pages through.
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNullOrEmpty())
				sSQL="SELECT Count(tdSalesOrders.OrderID) AS Anzahl FROM tdSalesOrders ";
			else
				sSQL="SELECT Count(DISTINCT tdSalesOrderPos.OrderPosID) AS Anzahl FROM tdSalesOrderPos INNER JOIN tdSalesOrders ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID ";
			sSQL=sSQL + " WHERE "+ msGetClause(oClientInfo, sParams);
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos", "").bIsNotNullOrEmpty())
				sSQL += " AND (tdSalesOrderPos.PosType=1 OR tdSalesOrderPos.PosType=2)";
			 
			rs=DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
			// An empty result leaves lCount at 0, which yields 0 pages.
			if (!(rs.EOF))
				lCount=rs.get_Fields("Anzahl").lValue;
			rs.Close();
			rs=null;

			//Vollstaendige Seiten und Rest kommen zusammen
			if (lCount > 0)
				return (lCount - 1) / lPageSize + 1;
			else
				return 0;
		}

		#endregion
		#region private functions

		/// <summary>
		/// Builds the filter shared by the body, the group footer and the page count. Each
		/// "key:condition" pair takes its value from the XML key in place of $1, giving optional
		/// from/to ranges on customer number and order number.
		/// </summary>
		private String msGetClause(ClientInfo oClientInfo, String sParams)
		{
			String sClause = "";
			String sSearch = "";

			sSearch =	"txtCustomerFromExt:CustomerNumber>='$1';" + 
							"txtCustomerToExt:CustomerNumber<='$1'";
			sClause=sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSearch,sParams));
			
			sSearch =	"txtOrderFromExt:OrderNumber>='$1';" + 
				"txtOrderToExt:OrderNumber<='$1'";
			sClause=sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSearch,sParams));

            // The order type condition is always added, so the returned clause is never empty.
            sClause = sClause.gsClauseAnd("OrderType = 13");

			return sClause;
		}

		/// <summary>
		/// Recursively renders the component tree of one combination position as HTML text. Each
		/// level adds three &amp;nbsp; per indent step (level 2 gives six) and starts with a
		/// translated heading. It then lists one line per component as quantity, unit, product
		/// number and name.
		/// </summary>
		private String msGetCombinationsText(ClientInfo oClientInfo, int lOrderPosID, int lParentID, int lIndent)
		{
			String sText = "";
			Recordset rs;
			int lTmp;
		
			//Einrückung der Texte
			int lHowMushIndents = 0;
			lHowMushIndents = 3 * lIndent;
			for (lTmp = 1; lTmp <= lHowMushIndents; lTmp++)
				sText += "&nbsp;";

			sText += SysMain.Dictionary.gsTranslate(oClientInfo, "Bestehend aus je:") + "<BR>";
			// Components of the given parent level are read in PosIndex order; a ParentID of 0
			// selects the top level.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "pos.Name1, pos.Quantity, pos.Unit, p.ProductNumber, pos.OrderPosCombID, pos.CombinationsMark",
															"tdSalesOrderPosCombinations pos INNER JOIN tdProducts p ON pos.ProductID=p.ProductID",
															"pos.OrderPosID=" + lOrderPosID + " AND pos.ParentID=" + lParentID,
															"", "PosIndex",dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rs.EOF)
			{				
				//Einrückung der Texte
				lHowMushIndents = 3 * lIndent;
				for (lTmp = 1; lTmp <= lHowMushIndents; lTmp++)
				{
					sText += "&nbsp;";
				}
			
				sText += rs.get_Item("Quantity").sValue + " "
					+ rs.get_Item("Unit").sValue + " "
					+ rs.get_Item("ProductNumber").sValue + " "
					+ rs.get_Item("Name1").sValue + "<BR>";
				// A component with a non-zero mark is itself a combination, so its children are
				// listed with its OrderPosCombID as parent, one indent step deeper.
				if (rs.get_Item("CombinationsMark").lValue!=0)
					sText += msGetCombinationsText(oClientInfo, lOrderPosID, rs.get_Item("OrderPosCombID").lValue, lIndent + 1);

				rs.MoveNext();
			}

			return sText;
		}
		#endregion	
	}
}
