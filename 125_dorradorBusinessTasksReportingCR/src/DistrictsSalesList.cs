/*
 * Produces a paged sales report for one sales district through the IRptInterface contract, reading
 * every option from the XML string sParams on each call and keeping no state between calls. The
 * chkDetails flag picks the mode. When it is empty, the report is grouped, with one row per sales
 * order whose gross and net sums are converted into the booking period's internal currency. When
 * it is set, the report lists order positions sorted so that each order's positions stay together.
 * The body query and the page count share msGetTables for the FROM part and msGetClause for the
 * filter, so they count and return the same rows. The header's columns follow the body's SELECT
 * lists.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class DistrictsSalesList : IRptInterface
    {
        #region IRptInterface Members

        /// <summary>
        /// Looks up the district's SalesDistrictDesc by the integer form of cboSalesDistrictID and
        /// puts it into one of two caption texts, chosen by chkDetails, before passing the caption
        /// through Dictionary.gsTranslate.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sGebiet;

            sGebiet = XmlFunctions.gsGetXMLText(sParams, "cboSalesDistrictID", "");
            sGebiet = DataMethods.gsGetDBValue(oClientInfo, "SalesDistrictDesc", "tdSalesDistricts", "SalesDistrictID=" + DataTypeFunctions.glCInt(sGebiet).ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // An empty chkDetails means grouped mode here and in every other method of the class,
            // so the caption always matches the body and header layout.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                sCaption = Dictionary.gsTranslate(oClientInfo, "Gebietsauswertung für das Gebiet: " + sGebiet);
            }
            else
            {
                sCaption = Dictionary.gsTranslate(oClientInfo, "Gebietsauswertung mit Positionen für das Gebiet:" + sGebiet);			    
            }

            return sCaption;
        }

        /// <summary>
        /// Only the group title request gets text; every other info string kind returns an empty
        /// string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                Recordset oRs;
                string sSql;
                dynamic vntGroupValue;
                string sInfoString;

                // RptGroupValue is taken as an OrderID, which is the value the detail query
                // exposes as rptGroupOrderID.
                vntGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
                sSql = "SELECT CustomerNumber, Matchcode, t.TypeDesc, OrderNumber  FROM tdSalesOrders " + 
                "   INNER JOIN tdSalesOrderTypes t ON tdSalesOrders.OrderType = t.OrderType " + 
                "   WHERE OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                // Fields from the first row are joined with "; " and prefixed with the
                // $EntitySalesOrders$ marker. For example, customer 1001, matchcode ABC, type
                // Invoice and number 500 give "$EntitySalesOrders$1001; ABC; Invoice; 500".
                sInfoString = oRs.get_Fields("CustomerNumber").sValue + "; " +
                              oRs.get_Fields("Matchcode").sValue + "; " +
                              oRs.get_Fields("TypeDesc").sValue + "; " +
                              oRs.get_Fields("OrderNumber").sValue;
                return "$EntitySalesOrders$" + sInfoString;
            }
            else
            {
                return "";
            }
        }
		
        /// <summary>
        /// Header columns must line up with the body's SELECT list for the same mode, and a width
        /// of "*" marks the column that takes the remaining space.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {//gruppiert
                // There are ten grouped items, against the ten body columns without an Entity or
                // hidden prefix: CustomerNumber, Matchcode, TypeDesc, OrderNumber, OrderSumGross,
                // CurrUnit, OwnOrderSumGross, OwnOrderSumNet, DeliveryDate and ProjectNumber.
                oHeader.gAddItem("60", "Nummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("140", "Belegart", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("70", "Belegnr", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("50", "Bruttobetrag", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                oHeader.gAddItem("30", "WKZ", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                // The label carries the internal currency unit of the client's current period,
                // while rows are converted per their own booking period in grrsGetRptBody.
                oHeader.gAddItem("100", "Brutto (" + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oHeader.gAddItem("100", "VK (" + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                oHeader.gAddItem("40", "Lieferdatum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                oHeader.gAddItem("60", "Projekt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);//projectnr	
            }
            else
            {//details
                // There are six detail items, matching PosIndex, ProductNumber, Name1, Quantity,
                // Unit and DeliveryDate, which follow rptGroupOrderID in the detail SELECT.
                oHeader.gAddItem("30", "PosNr", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("100", "Artikelnummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("*", "Name", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("80", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                oHeader.gAddItem("70", "Einheit", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                oHeader.gAddItem("40", "Lieferdatum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            }
        		
            // Translation runs once after all items are added, so the labels above are passed in
            // untranslated.
            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }
        
		/// <summary>
		/// Returns one page of rows, and its size comes from the reporting page size setting, the
		/// same value glGetRptPageCount divides by.
		/// </summary>
		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRecordSet;
            string sSql;
            Recordset oRs;
            string sPageSize;

            sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {//gruppen
                // OwnOrderSumNet is gross minus tax, negated when SIGN(t.StateOutput +
                // t.RevenueStat) is below zero. For example, gross 119, tax 19 and a sign sum of
                // -1 give -100. OwnOrderSumGross starts equal to OrderSumGross and is replaced
                // later only when the currency differs.
                sSql = "SELECT tdSalesOrders.CustomerID AS EntityCustomers, tdSalesOrders.CustomerNumber, tdSalesOrders.Matchcode, t.TypeDesc, " + 
                    "tdSalesOrders.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, " +
					" tdSalesOrders.OrderSumGross  AS OrderSumGross, " +
                    "tdSalesOrders.CurrUnit, tdSalesOrders.OrderSumGross AS OwnOrderSumGross,  " + 
                    "   CASE " +
                    "    WHEN SIGN(t.StateOutput + t.RevenueStat)<0 THEN (tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum) * -1 " + 
                    "    ELSE (tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum) END AS OwnOrderSumNet, " + 
                    "tdSalesOrders.DeliveryDate, tdProjects.ProjectNumber, tdSalesOrders.BookingPeriod AS hiddenBookingPeriod, " + 
                    "tdSalesOrders.BookingDate AS hiddenBookingDate, tdSalesOrders.CurrRate AS hiddenCurrRate " + 
                    "FROM " +  msGetTables(oClientInfo, sParams) + 
                    "WHERE OrderState <> 0 ";
            }
            else
            {//details
                // The detail rows carry OrderID as rptGroupOrderID, which is the group value that
                // gsGetRptInfoString resolves into a title.
                sSql = "SELECT tdSalesOrders.OrderID AS rptGroupOrderID, tdSalesOrderPos.PosIndex, tdSalesOrderPos.ProductNumber, " + 
                    "tdSalesOrderPos.Name1, tdSalesOrderPos.Quantity as Quantity, tdSalesOrderPos.Unit, tdSalesOrderPos.DeliveryDate " +
                    "FROM  " + msGetTables(oClientInfo, sParams) + "WHERE OrderState <> 0 ";
            }
            string sOrder;
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // cboOrder is spliced in as a column name of tdSalesOrders, so anything other than
            // letters, digits and underscores falls back to OrderID.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder, "^[A-Za-z0-9_]+$")) sOrder = "OrderID";

            string sClause;
            sClause = msGetClause(oClientInfo, sParams);
            // The base query already ends in "WHERE OrderState <> 0", so the filter is joined with
            // AND.
            if (sClause.bIsNotNullOrEmpty()) sSql += " AND " + msGetClause(oClientInfo, sParams);

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {//gruppen
                sSql += " ORDER BY tdSalesOrders." + sOrder;
            }
            else
            {//details	
                // The grouping lists every selected position column plus the chosen sort column,
                // so the sort column can appear in ORDER BY.
                sSql += " GROUP BY tdSalesOrders.OrderID, tdSalesOrderPos.PosIndex, tdSalesOrderPos.ProductNumber, " + 
                " tdSalesOrderPos.Name1, tdSalesOrderPos.Quantity, tdSalesOrderPos.Unit, " + 
                " tdSalesOrderPos.DeliveryDate, tdProjects.ProjectNumber," + 
                " tdSalesOrders." + sOrder + 
                " ,t.StateOutput, t.RevenueStat";
                // The rows are sorted by the chosen column, then OrderID, then PosIndex, which
                // keeps an order's positions together and in position order.
                sSql += " ORDER BY tdSalesOrders." + sOrder + ", " + "tdSalesOrders.OrderID, " + "tdSalesOrderPos.PosIndex ";
            }

            // Only page lPage is fetched, so the currency pass below touches at most one page of
            // rows.
            oRecordSet = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSql);

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                // The page is copied into oRs and edited there, and the conversion is applied to
                // each row as the loop moves through it.
                oRs = DataTools.grsCopyRecordset(oRecordSet);
                oRecordSet = null;
                while (oRs.EOF==false)
                {
                    string sPeriodUnit;
                    // The target unit is the internal currency of the row's own booking period,
                    // not of the current period.
                    sPeriodUnit = Currencies.gsCurrUnitInternal(oClientInfo, oRs.get_Fields("hiddenBookingPeriod").lValue);
					if (oRs.get_Fields("CurrUnit").sValue != sPeriodUnit)
                    {
                        double clMovedCurrRate = 0;
                        // A null stored rate is passed to the conversion as 0.
                        if (DataTypeFunctions.IsDBNull(oRs.get_Fields("hiddenCurrRate").Value))
                        {//old placeholder order
                            clMovedCurrRate=0;
                        }
                        else
                        {
                            clMovedCurrRate = oRs.get_Fields("hiddenCurrRate").dValue;
                        }
                        // Both amounts are converted from the order currency at the booking date
                        // with the stored rate. OwnOrderSumNet is overwritten from its own value,
                        // once per row, while the gross result comes from the unchanged
                        // OrderSumGross column.
                        oRs.get_Fields("OwnOrderSumGross").Value = Currencies.gcCurrConvert(oClientInfo, oRs.get_Fields("OrderSumGross").cValue, oRs.get_Fields("hiddenBookingDate").dtValue, oRs.get_Fields("CurrUnit").sValue, clMovedCurrRate, sPeriodUnit, 0, true);
                        oRs.get_Fields("OwnOrderSumNet").Value = Currencies.gcCurrConvert(oClientInfo, oRs.get_Fields("OwnOrderSumNet").cValue, oRs.get_Fields("hiddenBookingDate").dtValue, oRs.get_Fields("CurrUnit").sValue, clMovedCurrRate, sPeriodUnit, 0, true);
                    }
                    oRs.MoveNext();
                }
                return oRs;
            }
            else
            {
                //not in details
                return oRecordSet;
            }
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts distinct orders in grouped mode or distinct positions in detail mode over the
        /// same tables and filter as the body, so the page count matches the paging in
        /// grsGetRptBody.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lAnzahl;
            int lPageSize;
            string sSql;
            Recordset oRs;
		    if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty()) 
            {//gruppiert
		        sSql = "SELECT Count(DISTINCT tdSalesOrders.OrderID) AS Anzahl FROM " + msGetTables(oClientInfo, sParams);
            } 
            else 
            {//details
		        sSql = "SELECT Count(DISTINCT tdSalesOrderPos.OrderPosID) AS Anzahl FROM " + msGetTables(oClientInfo, sParams);
            }
        	string sClause;

            sClause = msGetClause(oClientInfo, sParams);
            // OrderState<>0 is added here because the count query has no WHERE of its own, unlike
            // the body query.
            sClause = sClause.gsClauseAnd("OrderState<>0");
		    if (sClause.bIsNotNullOrEmpty()) sSql += " WHERE " + sClause;
		    oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
		    lAnzahl = oRs.get_Fields("Anzahl").lValue;
            string sSalesDistrictID;
            sSalesDistrictID = XmlFunctions.gsGetXMLText(sParams, "cboSalesDistrictID", "");
            // An empty district forces zero pages, even though msGetClause alone would still
            // filter on SalesDistrictID=0.
            if (sSalesDistrictID.bIsNullOrEmpty()) lAnzahl = 0;

            if (lAnzahl > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up by integer division: 45 rows at a page size of 20 give (45-1)/20+1 = 3
                // pages, and 40 rows give 39/20+1 = 2 pages.
                return (lAnzahl - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Both callers concatenate "FROM" before and "WHERE" after the result, so it starts and
        /// ends with spaces. The alias t is needed by the SELECT lists and by the type filters in
        /// msGetClause.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;
            sTables = " tdSalesOrders ";
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNotNullOrEmpty())
            {
			// Order positions are joined only in detail mode, so grouped counts and rows stay one
			// per order.
			sTables += " INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID "; 
        }
            sTables += " INNER JOIN tdCustomers ON tdSalesOrders.CustomerID = tdCustomers.CustomerID ";
            sTables += " INNER JOIN tdAddresses ON tdSalesOrders.AddressID = tdAddresses.AddressID ";
			// A LEFT JOIN keeps orders without a project, whose ProjectNumber is then null.
			sTables += " LEFT JOIN tdProjects ON tdSalesOrders.ProjectID = tdProjects.ProjectID ";
            sTables += " INNER JOIN tdSalesOrderTypes t ON tdSalesOrders.OrderType = t.OrderType ";
            
            return sTables;
        }
        
        /// <summary>
        /// Builds the WHERE conditions, without the keyword, by AND-combining each active option
        /// through gsClauseAnd. An empty result means no extra filter.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string clsXmlClauseMat;//xmlclausematrix
            // Each entry maps an XML field to a condition template with a $1 placeholder, giving
            // an inclusive customer number range from txtCustomerFromExt and txtCustomerToExt.
            clsXmlClauseMat = 
            "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';" + 
            "txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(clsXmlClauseMat, sParams));

            string sSalesDistrictID;
            sSalesDistrictID = XmlFunctions.gsGetXMLText(sParams, "cboSalesDistrictID", "");
            // Without a district, the filter becomes SalesDistrictID=0 instead of being dropped.
            if (sSalesDistrictID.bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.SalesDistrictID=0");
            else sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.SalesDistrictID=" + DataTypeFunctions.glCInt(sSalesDistrictID).ToString());            

            int lOrderType;
            lOrderType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", ""));
            // An order type of 0, which includes an empty or non-numeric choice, adds no type
            // filter.
            if (lOrderType != 0) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.OrderType=" + lOrderType.ToString());

            // Values 2 to 4 test single bits of t.StateOutput by dividing and taking the remainder
            // mod 2. For example, StateOutput 6 matches case 3, since 6/2=3 and 3%2=1, but not
            // case 2, since 6%2=0. Any other value adds nothing.
            switch (DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrderType2", "")))
            {
            case 1:
            		//offer only not changeable
            		sClause = DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
		            break;
            case 2:
            		//confirmation
            		sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1) % 2 = 1");
		            break;
            case 3:
            		//delivery order
            		sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2) % 2 = 1");
		            break;
            case 4:
            		//invoice
            		sClause = DataTools.gsClauseAnd(sClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
		            break;
            }

            
            // Unless chkAllDivisions is set, only orders of the client's current division are
            // included.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            string sCustomerGroup, sCustomerGroupTree;
            sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
            	if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()) 
                {	//not recursive
                    sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
            	}
                else
                {	//also sub categories
                	// With chkSubGroups set, the group's CustomerGroupTree path is looked up, and
                	// every group whose tree starts with that path is included through a LIKE
                	// prefix.
                	sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				    if (sCustomerGroupTree.bIsNotNullOrEmpty())
                    {
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
			        }
                    else
				    {
				        // If no tree path is found, the filter falls back to the exact group, the
				        // same as the non-recursive case.
				        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
			        }
			    }
			}
        			
		    // FilterClause from the parameters is AND-combined as given.
		    sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

		    string sDateFrom, sDateTo;
            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
            // Date bounds are inclusive and are applied only when the text passes IsDate, so an
            // invalid date adds no condition.
            if (DataTypeFunctions.IsDate(sDateFrom)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.BookingDate >=" + DataTools.gsDate2Sql(sDateFrom));
            if (DataTypeFunctions.IsDate(sDateTo)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.BookingDate <=" + DataTools.gsDate2Sql(sDateTo));
            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtOrderDateFrom", "");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtOrderDateTo", "");
            if (DataTypeFunctions.IsDate(sDateFrom)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.OrderDate >=" + DataTools.gsDate2Sql(sDateFrom));
            if (DataTypeFunctions.IsDate(sDateTo)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.OrderDate <=" + DataTools.gsDate2Sql(sDateTo));


            // In detail mode, only positions of type 1 or 2 are listed and counted.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "((tdSalesOrderPos.PosType=1) OR (tdSalesOrderPos.PosType=2))");
            string sPermissionClause;
            // Entity permission clauses for customers and addresses are added last, which is why
            // tdCustomers and tdAddresses are joined even though no customer or address column is
            // selected.
            sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            if (sPermissionClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);
            sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
            if (sPermissionClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);

            return sClause;
        }
        #endregion
    }

    
}
