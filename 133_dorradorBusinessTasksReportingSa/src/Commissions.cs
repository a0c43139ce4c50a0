/*
 * Builds a sales-commission report in three layouts chosen by the cboReportMode parameter: one row
 * per representative (0), per representative and document (1), or per representative and document
 * line (any other value). Every query joins the same six tables and takes its filter from
 * msGetClause, so body rows, page count, group footers and grand totals all cover the same
 * records. The header, body, group footer and footer methods each check chkShowRevenue and the
 * mode to decide which columns to emit, so they must agree on column count and order. Amounts are
 * multiplied by the document type's CommissionType before being summed.
 */
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Reporting.SalesCommissions
{
    /// <summary>
    /// Each public method reads its options again from the sParams XML, so none of them depends on
    /// another having been called first. The one exception is goGetRptHeader, which also writes the
    /// report name to the session cache.
    /// </summary>
    public class Commissions : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            // The default here is "0", so a missing cboReportMode gives the per-representative
            // caption.
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", "0"));
            sReturn = "Provisionsliste ";
            // Any mode other than 0 or 1 falls to the per-line caption, which matches the final
            // else branch in the other methods.
            if(lReportMode == 0)
               sReturn += "nach Vertretern";
            else if(lReportMode == 1)
               sReturn += "nach Belegen";
            else
               sReturn += "nach Positionen";

            // The caption is assembled in full before translation, so the dictionary entry is the
            // whole phrase, such as "Provisionsliste nach Belegen".
            sReturn = Sys.Main.Dictionary.gsTranslate(oClientInfo, sReturn);
            return sReturn;
        }

        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            Sys.Data.Recordset rstData;
            int lValue;
            string sReturn = "";

            // Only group titles are produced; every other info string kind falls through to the
            // empty return.
            if(nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
               // A non-empty chkPageBreak prefixes the title with the page-break marker, which
               // travels in front of the entity marker in the same string.
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkPageBreak", "")))
                  sReturn = "$PageBreak$";

               // The group value is converted to an int before it goes into the filter, so only a
               // number reaches the SQL text.
               lValue = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
               rstData = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "RepresentativeNumber,Matchcode", "tdRepresentatives INNER JOIN tdAddresses ON tdRepresentatives.AddressID = tdAddresses.AddressID", "RepresentativeID=" + lValue.ToString(), "" , "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
               // A matching representative gives, for example,
               // "$PageBreak$$EntityRepresentatives$V100; ABC" when page breaks are on.
               if(!rstData.EOF)
                  return sReturn + "$EntityRepresentatives$" + rstData.get_Fields("RepresentativeNumber").sValue + "; " + rstData.get_Fields("Matchcode").sValue;
            }

            // The method also ends here when the representative lookup finds no row, and in that
            // case the page-break marker set above is dropped as well.
            return "";
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
            // The header columns here must line up with the body's visible columns and with the
            // footer cells. When chkShowRevenue is set, mode 0 has 5 columns, mode 1 has 8 and
            // mode 2 has 11; without it each mode has one fewer.
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", ""));

            if(lReportMode == 0)
            {
               // Ansicht nach Vertretern
               oHeader.gAddItem("80", "Vertreter", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("40", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               // This check appears in the header, the body and both footers. Changing it in only
               // one of them shifts every column after it.
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  oHeader.gAddItem("80", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oHeader.gAddItem("40", "Provision", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            }
            else if(lReportMode == 1)
            {
               // Ansicht nach Belegen
               oHeader.gAddItem("80", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "BelegNr.", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft, "", 512);
               oHeader.gAddItem("80", "Kunde", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  oHeader.gAddItem("80", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oHeader.gAddItem("80", "Provision", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            }
            else
            {
               // Ansicht nach Positionen
               oHeader.gAddItem("80", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "BelegNr.", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft, "", 512);
               oHeader.gAddItem("80", "Kunde", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("100", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignLeft);
               oHeader.gAddItem("80", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  oHeader.gAddItem("80", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oHeader.gAddItem("80", "Provision", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oHeader.gAddItem("80", "Provisionssatz", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight, "", 512);
            }

            // The descriptions are added untranslated and then translated in one pass once all
            // columns exist.
            oHeader.gbTranslateDescriptions(oClientInfo);
            // The cache entry joins the REPORT parameter and the mode, so REPORT "X" in mode 2
            // stores "X2". Each layout therefore gets its own name.
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "REPORT", "") + lReportMode.ToString());
            return oHeader;
        }

        public Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", ""));
            int lOrderID;
            int lPrevRepresentative;
            // This is the same page-size setting that glGetRptPageCount divides by, which keeps
            // the page numbers and the paged queries in step.
            int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // cboOrder chooses the sort: 0 sorts by number, 1 by matchcode, and any other value by
            // commission in descending order. Modes 1 and 2 apply it inside each representative.
            int lOrder = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));

            string sSQL;
            // In every mode, the SELECT columns that are not aliased as RptGroupValue or Entity...
            // map one-to-one, in order, onto the header columns of the same mode.
            if(lReportMode == 0)
            {
#region Ansicht nach Vertretern

               // Ansicht nach Vertretern
               sSQL  = "SELECT tdSalesOrderPosCommissions.Representative AS EntityRepresentatives, ";
               // The query groups only by representative ID. Each ID joins to a single
               // representative and address, so MIN just picks that one number and matchcode.
               sSQL += "MIN(tdRepresentatives.RepresentativeNumber), ";
               sSQL += "MIN(tdAddresses.Matchcode), ";
               // Every amount is scaled by the document type's factor. A position with turnover
               // 100 on a type whose factor is -1 adds -100 to the sum.
               sSQL += "SUM(tdSalesOrderPos.InternalTurnover * tdSalesOrderTypes.CommissionType), ";
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  sSQL += "SUM(tdSalesOrderPos.InternalRevenue * tdSalesOrderTypes.CommissionType), ";
               sSQL += @"SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) 
                          FROM
                              tdSalesOrderPosCommissions
                              INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                              INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                              INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                              INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                              INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";

               // The filter from msGetClause is joined onto the finished FROM part, so it must
               // come before GROUP BY and ORDER BY are appended.
               sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
               sSQL += " GROUP BY tdSalesOrderPosCommissions.Representative ";
               if(lOrder == 0)
                  sSQL += " ORDER BY MIN(tdRepresentatives.RepresentativeNumber) ";
               else if(lOrder == 1)
                  sSQL += " ORDER BY MIN(tdAddresses.Matchcode) ";
               else
                  sSQL += " ORDER BY SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) DESC ";

               // Only the requested page is fetched, and lPage and lPageSize go to the data layer
               // together with the SQL.
               return Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
#endregion
            }
            else if(lReportMode == 1)
            {
#region Ansicht nach Belegen

               // Ansicht nach Belegen
               sSQL  = "SELECT tdSalesOrderPosCommissions.Representative AS RptGroupValue, ";
               sSQL += "MIN(tdSalesOrderTypes.TypeDesc), ";
               // OrderID is a grouping column here, so it needs no MIN. The rest of the document
               // fields use MIN because each OrderID has a single value for them.
               sSQL += "tdSalesOrders.OrderID AS EntitySalesOrders, ";
               sSQL += "MIN(tdSalesOrders.OrderNumber), ";
               sSQL += "MIN(tdSalesOrders.OrderDate), ";
               sSQL += "MIN(tdSalesOrders.CustomerID) AS EntityCustomers, ";
               sSQL += "MIN(tdSalesOrders.CustomerNumber), ";
               sSQL += "MIN(tdSalesOrders.Matchcode), ";
               sSQL += "SUM(tdSalesOrderPos.InternalTurnover * tdSalesOrderTypes.CommissionType), ";
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  sSQL += "SUM(tdSalesOrderPos.InternalRevenue * tdSalesOrderTypes.CommissionType), ";
               sSQL += @"SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) 
                          FROM
                              tdSalesOrderPosCommissions
                              INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                              INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                              INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                              INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                              INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";

               sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
               // One row per representative and document. A document with lines for two
               // representatives gives two rows, and each row sums only that representative's
               // commission lines.
               sSQL += " GROUP BY tdSalesOrderPosCommissions.Representative,tdSalesOrders.OrderID ";
               // The representative ID always sorts first, so each representative's rows stay
               // together under one group title and group footer. cboOrder only orders the rows
               // within a group.
               sSQL += " ORDER BY tdSalesOrderPosCommissions.Representative ";
               if(lOrder == 0)
               {
                  sSQL += ", MIN(tdSalesOrders.OrderNumber)";
               }
               else if(lOrder == 1)
               {
                  sSQL += " , MIN(tdSalesOrders.Matchcode) ";
               }
               else
               {
                  sSQL += " , SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) DESC ";
               }

               return Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
#endregion
            }
            else
            {
#region Ansicht nach Positionen

               // Ansicht nach Positionen
               sSQL  = "SELECT tdSalesOrderPosCommissions.Representative AS RptGroupValue, ";
               // These fields get explicit aliases because the loop below reads and clears them by
               // name.
               sSQL += "MIN(tdSalesOrderTypes.TypeDesc) AS rptType, ";
               // Each group is a single document line, so MIN returns that line's own document
               // values.
               sSQL += "MIN(tdSalesOrders.OrderID) AS EntitySalesOrders, ";
               sSQL += "MIN(tdSalesOrders.OrderNumber) AS rptOrderNumber, ";
               sSQL += "MIN(tdSalesOrders.OrderDate) AS rptOrderDate, ";
               sSQL += "MIN(tdSalesOrders.CustomerID) AS EntityCustomers, ";
               sSQL += "MIN(tdSalesOrders.CustomerNumber) AS rptCustomerNumber, ";
               sSQL += "MIN(tdSalesOrders.Matchcode) AS rptMatchcode, ";
               sSQL += "MIN(tdSalesOrderPos.ProductNumber), ";
               sSQL += "MIN(tdSalesOrderPos.Name1), ";
               sSQL += "SUM(tdSalesOrderPos.InternalTurnover * tdSalesOrderTypes.CommissionType), ";
               if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
                  sSQL += "SUM(tdSalesOrderPos.InternalRevenue * tdSalesOrderTypes.CommissionType), ";
               sSQL += "SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType), ";
               // The individual rate wins when it is greater than zero. Otherwise the group rate
               // is shown: for example, individual 0 and group 5 shows 5, while individual 3 shows
               // 3.
               sSQL += "CASE WHEN MIN(tdSalesOrderPosCommissions.IndividualRate) > 0 THEN MIN(tdSalesOrderPosCommissions.IndividualRate) ELSE MIN(tdSalesOrderPosCommissions.GroupRate) END ";
               sSQL += @" FROM
                              tdSalesOrderPosCommissions
                              INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                              INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                              INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                              INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                              INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";
                              
               sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
               // Grouping by representative and line gives one row per line per representative.
               // Several commission rows for the same pair are summed into one.
               sSQL += " GROUP BY tdSalesOrderPosCommissions.Representative,tdSalesOrderPos.OrderPosID ";
               sSQL += " ORDER BY tdSalesOrderPosCommissions.Representative ";
               // Order 0 adds nothing here, so the sort falls straight to the document number and
               // line index appended below.
               if(lOrder == 0)
               {
                  
               }
               else if(lOrder == 1)
               {
                  sSQL += " , MIN(tdSalesOrders.Matchcode) ";
               }
               else
               {
                  sSQL += " , SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) DESC ";
               }

               // Document number and line index come last as tie-breakers, so a document's lines
               // appear in line order wherever they are adjacent.
               sSQL += ", MIN(tdSalesOrders.OrderNumber), MIN(tdSalesOrderPos.PosIndex)";
               var rstData = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
               // The edits below are made on the copy, and that copy is what gets returned.
               var rstChanges2 = Sys.Data.DataTools.grsCopyRecordset(rstData);
               // Both trackers start at 0, so the first row of the page always keeps its document
               // columns. The trackers reset on every call, so a page never blanks against the
               // previous page.
               lOrderID = 0;
               lPrevRepresentative = 0;

               while(!rstChanges2.EOF)
               {
                  // Only consecutive rows are compared. With rows (rep 5, doc 100), (5, 100), (5,
                  // 101), the second row loses its document columns and the third keeps them. When
                  // sorting by commission, lines of one document can be apart, and then each of
                  // them shows its document columns.
                  if(lOrderID == rstChanges2.get_Fields("EntitySalesOrders").lValue && lPrevRepresentative == rstChanges2.get_Fields("RptGroupValue").lValue)
                  {
                     // Only the document and customer columns are cleared. The line's article,
                     // amounts and rate stay on every row.
                     rstChanges2.get_Fields("rptType").Value = DBNull.Value;
                     rstChanges2.get_Fields("EntitySalesOrders").Value = DBNull.Value;
                     rstChanges2.get_Fields("rptOrderNumber").Value = DBNull.Value;
                     rstChanges2.get_Fields("rptOrderDate").Value = DBNull.Value;
                     rstChanges2.get_Fields("EntityCustomers").Value = DBNull.Value;
                     rstChanges2.get_Fields("rptCustomerNumber").Value = DBNull.Value;
                     rstChanges2.get_Fields("rptMatchcode").Value = DBNull.Value;
                  }
                  else
                  {
                     // The trackers change only on rows that are not blanked, so they always hold
                     // the document and representative last shown in full.
                     lOrderID = rstChanges2.get_Fields("EntitySalesOrders").lValue;
                     lPrevRepresentative = rstChanges2.get_Fields("RptGroupValue").lValue;
                  }

                  rstChanges2.MoveNext();
               }

               // The loop leaves the copy at EOF, so it is rewound before it is handed back.
               rstChanges2.MoveFirst();
               return rstChanges2;
#endregion
            }
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter oFooter;
            string sSQL;
            Sys.Data.Recordset rstData;
            decimal cTurnover = new decimal();
            decimal cRevenue = new decimal();
            decimal cCommission = new decimal();
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", ""));

            // With page breaks in modes 1 and 2, no grand total footer is built and only the
            // per-representative group footers remain. Mode 0 always gets a grand total.
            if(lReportMode != 0 && Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkPageBreak", "")))
               return null;

            // These totals use no paging, so they cover every filtered row on all pages and not
            // just the current one.
            sSQL =  "SELECT SUM(tdSalesOrderPos.InternalTurnover * tdSalesOrderTypes.CommissionType),SUM(tdSalesOrderPos.InternalRevenue * tdSalesOrderTypes.CommissionType),SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType) ";
            sSQL += @" FROM
                        tdSalesOrderPosCommissions
                        INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                        INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                        INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                        INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                        INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";

            sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            rstData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            // The totals start at zero and are only overwritten when the query returns a row.
            if(!rstData.EOF)
            {
               // The fields are read by position in the order of the SELECT: turnover, revenue,
               // commission.
               cTurnover = rstData.get_Fields(0).cValue;
               cRevenue = rstData.get_Fields(1).cValue;
               cCommission = rstData.get_Fields(2).cValue;
            }
            rstData.Close();

            oFooter = new wfIRptInterface.clsRptFooter();
            // The blank cells fill the columns left of the amounts: 2 in mode 0, 5 in mode 1 and 7
            // in mode 2. This matches the header's leading columns.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            if(lReportMode == 1)
            {
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            }
            else if(lReportMode == 2)
            {
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            }
               
            // Amounts use two decimals with thousands grouping, for example 1234.5 becomes
            // "1,234.50", with the separators of the formatting culture.
            oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cTurnover, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
               oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cRevenue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cCommission, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            // The trailing blank in mode 2 sits under the rate column, which has no total.
            if(lReportMode == 2)
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);

            return oFooter;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            wfIRptInterface.clsRptFooter oFooter;
            string sSQL;
            Sys.Data.Recordset rstData;
            decimal cTurnover = new decimal();
            decimal cRevenue = new decimal();
            decimal cCommission = new decimal();
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", ""));

            // Mode 0 already has one row per representative, so there is no group to total and
            // null is returned.
            if(lReportMode == 0)
               return null;

            oFooter = new wfIRptInterface.clsRptFooter();
            // These 5 blanks, plus 2 more in mode 2, cover the leading columns of modes 1 and 2: 5
            // and 7 columns.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            if(lReportMode == 2)
            {
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            }
                
            // The SELECT order here is commission, turnover, revenue, which is different from
            // goGetRptFooter. The index reads below follow this order.
            sSQL  = "SELECT SUM(tdSalesOrderPosCommissions.Commission * tdSalesOrderTypes.CommissionType), ";
            sSQL += @" SUM(tdSalesOrderPos.InternalTurnover * tdSalesOrderTypes.CommissionType), 
                     SUM(tdSalesOrderPos.InternalRevenue * tdSalesOrderTypes.CommissionType) 
                          FROM
                              tdSalesOrderPosCommissions
                              INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                              INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                              INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                              INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                              INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";

            sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            // The group value is converted to an int before filtering. The group total then covers
            // all of this representative's filtered rows and not just those on the current page.
            sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, "tdSalesOrderPosCommissions.Representative=" + Sys.Tools.DataTypeFunctions.glCInt(vntGroupValue).ToString());
            rstData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            if(!rstData.EOF)
            {
               cCommission = rstData.get_Fields(0).cValue;
               cTurnover = rstData.get_Fields(1).cValue;
               cRevenue = rstData.get_Fields(2).cValue;
            }
            rstData.Close();
               
            // Output order goes back to turnover, [revenue], commission so the cells line up with
            // the header.
            oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cTurnover, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            if(Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowRevenue", "")))
               oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cRevenue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            oFooter.gAddItem(Sys.Tools.StringFunctions.Format(cCommission, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);
            if(lReportMode == 2)
               oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns._wfAlignRight);

            return oFooter;
        }

        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sSQL;
            Sys.Data.Recordset rstData;
            int lPageCount = 0;

            // Only the FROM part is built at first, so each mode can put its own count query in
            // front of it.
            sSQL  = " FROM ";
            sSQL += @" tdSalesOrderPosCommissions
                     INNER JOIN tdSalesOrders ON tdSalesOrderPosCommissions.OrderID=tdSalesOrders.OrderID
                     INNER JOIN tdRepresentatives ON tdSalesOrderPosCommissions.Representative=tdRepresentatives.RepresentativeID
                     INNER JOIN tdAddresses ON tdRepresentatives.AddressID=tdAddresses.AddressID
                     INNER JOIN tdSalesOrderPos ON tdSalesOrderPosCommissions.OrderPosID=tdSalesOrderPos.OrderPosID
                     INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType=tdSalesOrderTypes.OrderType ";

            sSQL = Sys.Data.DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            int lReportMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboReportMode", ""));
            // The count matches each mode's rows: distinct representatives for mode 0, distinct
            // representative and document pairs for mode 1 and commission lines for mode 2. For
            // mode 1, a document shared by two representatives gives two rows and is counted twice.
            if(lReportMode == 0)
               sSQL = "SELECT COUNT(distinct tdSalesOrderPosCommissions.Representative) " + sSQL;
            else if(lReportMode == 1)
               sSQL = "SELECT COUNT(*) FROM (SELECT tdSalesOrderPosCommissions.Representative " + sSQL + " GROUP BY tdSalesOrderPosCommissions.Representative,tdSalesOrderPosCommissions.OrderID) AS tCountRows";
            else
               sSQL = "SELECT COUNT(*) " + sSQL;
            // The count query returns one row, and its value stays 0 if no row comes back.
            rstData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            if(!rstData.EOF)
                  lPageCount = rstData.get_Fields(0).lValue;

            // With no rows the result is 0 pages, and the page size is never read.
            if(lPageCount > 0)
            {
               int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
               // Whole-number division rounds up: with 45 rows and page size 20, 44 / 20 = 2, plus
               // 1 gives 3. With exactly 40 rows, 39 / 20 = 1, plus 1 gives 2.
               return (lPageCount - 1) / lPageSize + 1;
            }
            else
               return 0;
        }

        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sWert;
            bool bAllDivisions;

            // Document types with a zero factor are left out entirely, so they add nothing to the
            // sums and count toward no rows or pages.
            sClause = "tdSalesOrderTypes.CommissionType<>0";

            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            // Booking-date bounds are inclusive. The third argument passes whether the text is a
            // date, so each bound depends on a parseable date.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdSalesOrders.BookingDate>=" + Sys.Data.DataTools.gsDate2Sql(sWert), Sys.Tools.DataTypeFunctions.IsDate(sWert));
            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdSalesOrders.BookingDate<=" + Sys.Data.DataTools.gsDate2Sql(sWert), Sys.Tools.DataTypeFunctions.IsDate(sWert));

            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeFromExt", "");
            // The representative bounds are passed as string literals and compared in the database
            // against RepresentativeNumber. Each bound applies only when its text is non-empty.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdRepresentatives.RepresentativeNumber>=" + Sys.Data.DataTools.gsStr2Sql(sWert), Sys.Data.Extensions.bIsNotNullOrEmpty(sWert));
            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeToExt", "");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdRepresentatives.RepresentativeNumber<=" + Sys.Data.DataTools.gsStr2Sql(sWert), Sys.Data.Extensions.bIsNotNullOrEmpty(sWert));

            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeFrom", "");
            // These bounds test the representative's own address matchcode. They do not test the
            // customer matchcode stored on the document that modes 1 and 2 display.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdAddresses.Matchcode>=" + Sys.Data.DataTools.gsStr2Sql(sWert), Sys.Data.Extensions.bIsNotNullOrEmpty(sWert));
            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeTo", "");
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdAddresses.Matchcode<=" + Sys.Data.DataTools.gsStr2Sql(sWert), Sys.Data.Extensions.bIsNotNullOrEmpty(sWert));

            sWert = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup", "");
            if(Sys.Data.Extensions.bIsNotNullOrEmpty(sWert))
            {
               // Without chkSubGroups, only representatives whose group equals the selected name
               // are kept.
               if(Sys.Data.Extensions.bIsNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "")))
               {
                  sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdRepresentatives.RepresentativeGroup=" + Sys.Data.Extensions.gs2Sql(sWert));
               }
               else
               {
                  // With chkSubGroups, the selected group's tree value is looked up. The LIKE
                  // prefix then keeps that group and every group whose tree value starts with it,
                  // so "ABC" matches "ABC" and "ABCD".
                  string sTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree", "tdRepresentativeGroups", "RepresentativeGroupName=" + Sys.Data.Extensions.gs2Sql(sWert), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if(Sys.Data.Extensions.bIsNotNullOrEmpty(sTree))
                     sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdRepresentatives.RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE " + Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
                  else
                     sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdRepresentatives.RepresentativeGroup=" + Sys.Data.Extensions.gs2Sql(sWert));
               }
            }

            // Unless chkAllDivisions is true, only documents in the current client's division are
            // included.
            bAllDivisions = Sys.Tools.DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""));
            if(!bAllDivisions)
               sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // The permission clause for the Representatives entity is added last and only when it
            // is non-empty, so with no restriction the filter is left unchanged.
            string sPermissions = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives");
            if(Sys.Data.Extensions.bIsNotNullOrEmpty(sPermissions))
               sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sPermissions);

            return sClause;
        }
    }
}
