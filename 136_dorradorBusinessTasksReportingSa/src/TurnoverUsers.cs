/*
 * Builds a sales turnover report grouped by the user responsible for each order, for a report
 * framework that calls the header, body, page count, footer and group footer methods with the same
 * XML parameter string. The cboMode value in that string picks one of three layouts: 0 gives one
 * summary row per user, 1 gives rows per user and product group, and 2 gives one row per order
 * position. All queries share the joins from msGetTables and the filters from msGetClause. Every
 * user column, filter, sort and grouping goes through msGetUserField, so one user expression is
 * used throughout. The two footers pad with empty cells so that their three totals fall under the
 * last three header columns of the chosen mode.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// The class has no fields; each call recomputes the mode, the page size and the SQL parts from
    /// sParams, so instances keep no state between calls.
    /// </summary>
    public class TurnoverUsers : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Get report caption
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>caption string</returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The caption text is passed through the dictionary for the client's language before
            // it is returned.
            return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze nach Bearbeiter");
        }

        /// <summary>
        /// Get report info string
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <param name="nInfoString">Report info type (Header, Footer...)</param>
        /// <returns>Report info string</returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo,
                                         string sParams,
                                         wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title gets text; every other info type returns an empty string.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue is the alias that modes 1 and 2 give the user column in
                // msGetFields, so the group's value is read here as a raw user name and turned
                // into that user's description.
                string sUserName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");

                return Sys.Main.User.gsGetUserDesc(oClientInfo, sUserName);
            }
            else
                return "";
        }

        /// <summary>
        /// Get report header
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Report header object</returns>
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oHeader  = new wfIRptInterface.clsRptHeader();
            int                          lMode;
            // Starts at the enum's zero value, which the Eigenwert and Roherlös columns keep when
            // the SalesRevenue permission is present.
            wfIRptInterface.PublicEnums.wfEnumStyles lCost = 0;

            // An absent or non-numeric cboMode goes through glCInt; any result other than 0, 1 or
            // 2 matches no case below, and the header then gets no columns.
            lMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

            // Without the SalesRevenue permission, the cost value and gross profit columns get the
            // read-only style, which hides them. In every mode these are always the last two columns.
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                lCost = wfIRptInterface.PublicEnums.wfEnumStyles.wfEnumReadOnly2;

            // In modes 1 and 2 the SELECT list from msGetFields has more columns than this header.
            // Leaving out RptGroupValue and the Entity-prefixed aliases takes mode 1 from 6 to 4
            // columns and mode 2 from 18 to 14, which matches the header, so a new column must be
            // added here in the same position.
            switch (lMode)
            {
                case 0 :
                    oHeader.gAddItem("*", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    // The fifth argument applies lCost to the Eigenwert column; the next line does
                    // the same for Roherlös, and modes 1 and 2 repeat both.
                    oHeader.gAddItem("100", "Eigenwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    break;
                
                case 1 :
                    oHeader.gAddItem("*", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oHeader.gAddItem("100", "Eigenwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    break;

                case 2 :
                    // Mode 2 has fourteen columns, and both footers pad with ten plus one empty
                    // cells so their three totals land under the last three of these.
                    oHeader.gAddItem("60", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("80", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("60", "Kunde", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("150", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("30", "Pos", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("60", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumLeft);
                    oHeader.gAddItem("50", "EPreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oHeader.gAddItem("30", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oHeader.gAddItem("50", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oHeader.gAddItem("50", "Eigenwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    oHeader.gAddItem("50", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight, "", (int) lCost);
                    break;
            }

            // Column titles are added as the literal texts above and are translated for the client
            // in one pass at the end.
            oHeader.gbTranslateDescriptions(oClientInfo);
            
            return oHeader;
        }

        /// <summary>
        /// Get report data
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <param name="lPage">Page to return</param>
        /// <returns>Report data</returns>
        public Recordset grsGetRptBody(ClientInfo oClientInfo,
                                       string     sParams,
                                       int        lPage)
        {
            int        lPageSize;
            int        lMode;
            Recordset  rsData;
                
            // The mode is needed again here because only mode 0 rewrites its user column after the
            // query.
            lMode      = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));
            // The reporting page size comes from settings; glGetRptPageCount reads the same
            // setting, so both agree on where pages break.
            lPageSize  = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Fetches only page lPage of the query. Each helper re-reads sParams, so the same
            // sParams must reach every interface method for pages, totals and headers to match.
            rsData = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo,
                                                                lPage,
                                                                lPageSize,
                                                                msGetFields(oClientInfo, sParams),
                                                                msGetTables(oClientInfo, sParams),
                                                                msGetClause(oClientInfo, sParams),
                                                                msGetGroup(oClientInfo, sParams),
                                                                msGetOrder(oClientInfo, sParams),
                                                                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // translate user id into user name
            if (lMode == 0)
            {
                // Mode 0 has no RptGroupValue column, so the user is shown in its own column and
                // each row's value is replaced in place by the user's description.
                while (!rsData.EOF)
                {
                    // Reads the raw value from MainUserName and writes the description back into
                    // the same field; only the rows of the fetched page are touched.
                    rsData.get_Item("MainUserName").Value = Sys.Main.User.gsGetUserDesc(oClientInfo, rsData.get_Item("MainUserName").sValue);
                    rsData.MoveNext();
                }
            }

            return rsData;
        }

        /// <summary>
        /// Get report footer data
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <param name="sRepeatParam">Repeat parameters</param>
        /// <returns>Report footer</returns>
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo,
                                                           string     sParams,
                                                           ref string sRepeatParam)
        {
            Recordset                    rsData;
            string                       sField;

            // Report-wide totals over the same tables and filters as the body. Each amount is
            // multiplied by SIGN(sot.RevenueStat), so an order type with a negative RevenueStat
            // subtracts: InternalTurnover 200 on such a type adds -200. Eigenwert is BaseQuantity
            // times ValuationPrice, for example 5 x 12.00 = 60.00.
            sField  = "SUM(sop.InternalTurnover * SIGN(sot.RevenueStat)), SUM(sop.BaseQuantity * sop.ValuationPrice * SIGN(sot.RevenueStat)), SUM(sop.InternalRevenue * SIGN(sot.RevenueStat))";
            // Group and order are empty because the three SUMs collapse all matching rows into one
            // row.
            rsData = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                            sField,
                                                            msGetTables(oClientInfo, sParams),
                                                            msGetClause(oClientInfo, sParams),
                                                            "",
                                                            "",
                                                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // With no row there is nothing to total, and null is returned instead of a footer.
            if (!rsData.EOF)
            {
                wfIRptInterface.clsRptFooter                 oFooter;
                int                          lMode;

                oFooter = new wfIRptInterface.clsRptFooter();
                // The mode decides only how many leading empty cells are needed; the totals are
                // the same in every mode.
                lMode   = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

                // Detail mode?
                if (lMode == 2)
                {
                    // These ten blanks cover Datum through EPreis in mode 2; the shared blank
                    // below covers Wkz.
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                }

                // This blank sits under Bearbeiter or Artikelgruppe in modes 0 and 1 and under Wkz
                // in mode 2. The three sums then follow as Umsatz, Eigenwert and Roherlös, each
                // formatted with two decimals.
                oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(0).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(1).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(2).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);

                return oFooter;
            }
            else
                return null;
        }

        /// <summary>
        /// Get report page count
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <param name="sInfoText">Information text</param>
        /// <returns>Page count integer</returns>
        public int glGetRptPageCount(ClientInfo oClientInfo,
                                     string     sParams,
                                     ref string sInfoText)
        {
            // Stays 0 when the query returns no rows, which yields a page count of 0.
            int               lCount = 0;
            int               lPageSize;
            FastRecordset     rsData;

            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo,
                                                        Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Runs the full body query, with grouping and sort, only to count its rows: in modes 0
            // and 1 this is the number of groups, in mode 2 the number of positions.
            rsData = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo,
                                                               msGetFields(oClientInfo, sParams),
                                                               msGetTables(oClientInfo, sParams),
                                                               msGetClause(oClientInfo, sParams),
                                                               msGetGroup(oClientInfo, sParams),
                                                               msGetOrder(oClientInfo, sParams),
                                                               dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rsData.EOF)
                lCount = rsData.RecordCount;

            // This is ceiling division. With a page size of 50, 100 rows give (99 / 50) + 1 = 2
            // pages, and 101 rows give (100 / 50) + 1 = 3 pages.
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        /// Get report group footer data
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <param name="vntGroupValue">Group value</param>
        /// <returns>Report group footer</returns>
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo,
                                                                string     sParams,
                                                                object     vntGroupValue)
        {
            Recordset                    rsData;
            string                       sField;
            string                       sClause;

            // Computes the same three totals as goGetRptFooter, restricted to one user.
            sField  = "SUM(sop.InternalTurnover * SIGN(sot.RevenueStat)), SUM(sop.BaseQuantity * sop.ValuationPrice * SIGN(sot.RevenueStat)), SUM(sop.InternalRevenue * SIGN(sot.RevenueStat))";
            sClause = msGetClause(oClientInfo, sParams);
            // Adds the condition user expression = group value to the report filters. The value is
            // converted to text and quoted by gsStr2Sql, and the user expression is the same one
            // the rows were grouped by.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, msGetUserField(oClientInfo, sParams) + "=" + Sys.Data.DataTools.gsStr2Sql(Sys.Tools.DataTypeFunctions.gsCStr(vntGroupValue)));
            rsData  = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                            sField,
                                                            msGetTables(oClientInfo, sParams),
                                                            sClause,
                                                            "",
                                                            "",
                                                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rsData.EOF)
            {
                wfIRptInterface.clsRptFooter                 oFooter;
                int                          lMode;

                oFooter = new wfIRptInterface.clsRptFooter();
                // The padding follows the same layout as goGetRptFooter, so a change to one
                // footer's cells needs the same change in the other.
                lMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

                // Detail mode?
                if (lMode == 2)
                {
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                }

                // Completes the row under the last four header columns in every mode, as in
                // goGetRptFooter.
                oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(0).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(1).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);
                oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(rsData.get_Item(2).cValue, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumRight);

                return oFooter;
            }
            else
                return null;
        }
        #region  Helper methods

        /// <summary>
        /// Get correct user field depending on "Order User" or pos specific "User" flag
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Table fields string</returns>
        private string msGetUserField(ClientInfo oClientInfo,
                                      string     sParams)
        {
            // Any non-empty chkOrderUser value switches to the user of the initial order; the
            // actual value of the field is not examined.
            bool    bOrderUser = Sys.Data.Extensions.bIsNotNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkOrderUser", ""));
            string  sField;

            // so1 is the order named by the main position's InitialOrderID, reached through two
            // LEFT JOINs. When a position has no main position or that order is missing,
            // so1.UserName is NULL and ISNULL falls back to the current order's user.
            if (bOrderUser)
                sField = "ISNULL(so1.UserName,so.UserName)";
            else
                sField = "so.UserName";

            // add postion user plugin
            var scParams = new Sys.Tools.DynamicObject();
            // The event receives the parameters, the chosen expression and the flag, and a handler
            // may replace Field with another SQL expression.
            scParams.set_Prop("Params", sParams);
            scParams.set_Prop("Field", sField);
            scParams.set_Prop("OrderUser", bOrderUser);

            // The event is raised on every call, and a single query calls this method several
            // times (fields, filter, sort, grouping). A handler must return the same expression
            // each time, or the SELECT and GROUP BY lists no longer match.
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo,
                                                       "RptSalesTurnoverUsers",
                                                       "GetUserField",
                                                       "",
                                                       scParams);
            // Whatever is left in Field is used; if no handler changes it, this is the expression
            // chosen above.
            sField = scParams.get_sProp("Field", "");
            return sField;
        }

        /// <summary>
        /// Get table fields
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Fields string</returns>
        private string msGetFields(ClientInfo oClientInfo,
                                   string     sParams)
        {
            int lMode;
            string sFields = "";

            // An unknown mode leaves sFields empty.
            lMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

            switch (lMode)
            {
                case 0 :
                    // Mode 0 aliases the user column as MainUserName rather than RptGroupValue, so
                    // it appears as an ordinary column and grsGetRptBody can find it by that name.
                    sFields = msGetUserField(oClientInfo, sParams) + " AS MainUserName" +
                              ",SUM(sop.InternalTurnover * SIGN(sot.RevenueStat)), SUM(sop.BaseQuantity * sop.ValuationPrice * SIGN(sot.RevenueStat)), SUM(sop.InternalRevenue * SIGN(sot.RevenueStat))";
                    break;
                
                case 1 :
                    // Mode 1 groups by user and product group. The pg columns come from a LEFT
                    // JOIN, so positions with no matching product group form a row whose group
                    // fields are NULL.
                    sFields = msGetUserField(oClientInfo, sParams) + " AS RptGroupValue" +
                              ",pg.ProductGroupName as EntityProductGroups, pg.ProductGroupDesc" +
                              ", SUM(sop.InternalTurnover * SIGN(sot.RevenueStat)), SUM(sop.BaseQuantity * sop.ValuationPrice * SIGN(sot.RevenueStat)), SUM(sop.InternalRevenue * SIGN(sot.RevenueStat))";
                    break;

                case 2 :
                    // Mode 2 has no aggregation. The three amounts are per-position values with
                    // the same sign rule, so the rows under one user add up to that user's group
                    // footer totals.
                    sFields = msGetUserField(oClientInfo, sParams) + " AS RptGroupValue" +
                              ",so.BookingDate, so.OrderID AS EntitySalesOrders, so.OrderNumber, so.CustomerID as EntityCustomers" +
                              ", so.CustomerNumber, so.Matchcode, sop.PosNumber, sop.ProductID AS EntityProducts" +
                              ", sop.ProductNumber, sop.Name1, sop.Quantity, sop.Unit" +
                              ", sop.Price, so.CurrUnit, sop.InternalTurnover * SIGN(sot.RevenueStat), sop.BaseQuantity * sop.ValuationPrice * SIGN(sot.RevenueStat), sop.InternalRevenue * SIGN(sot.RevenueStat)";
                    break;
            }
            
            return sFields;
        }      

        /// <summary>
        /// Get tables
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Tables string</returns>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // Every query uses this join list. The INNER JOINs drop positions whose order or order
            // type row is missing; the LEFT JOINs keep positions without a main position, product
            // group, initial order or attribute value.
            string sTables = "tdSalesOrderPos sop " + 
                             " INNER JOIN tdSalesOrders so ON so.OrderID=sop.OrderID " + 
                             " INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType " + 
                             " LEFT JOIN tdSalesOrderMainPos somp ON sop.MainPosID=somp.MainPositionID " + 
                             " LEFT JOIN tdProductGroups pg ON sop.ProductGroup=pg.ProductGroupName " + 
                             " LEFT JOIN tdSalesOrders so1 ON so1.OrderID=somp.InitialOrderID " +
                             " LEFT JOIN tdAttributeValues av ON sop.OrderPosID=av.RecordID AND av.EntityID=3100 ";

            return sTables;
        }

        /// <summary>
        /// Get table clause
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Clause string</returns>
        private string msGetClause(ClientInfo oClientInfo,
                                   string     sParams)
        {
            // This is the base filter for every query: only order types with a non-zero
            // RevenueStat, positions not flagged NoTurnover, and PosType 1 or 2. A division filter
            // is added unless chkAllDivisions has any non-empty value.
            string sClause = "sot.RevenueStat<>0 AND sop.NoTurnover=0 AND sop.PosType IN (1,2)";

            // all companies?
            if (Sys.Data.Extensions.bIsNullOrEmpty(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // Each date bound is applied only if its text parses as a date, and both comparisons
            // are inclusive (>= and <=). An empty or invalid bound leaves that side open.
            string sDateFromText = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateToText = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

            if (Sys.Tools.DataTypeFunctions.IsDate(sDateFromText))
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "so.BookingDate>=" + Sys.Data.DataTools.gsDate2Sql(sDateFromText));

            if (Sys.Tools.DataTypeFunctions.IsDate(sDateToText))
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "so.BookingDate<=" + Sys.Data.DataTools.gsDate2Sql(sDateToText));

            // An empty cboUser reports all users. Otherwise the filter compares the same user
            // expression used for grouping, so with chkOrderUser set it matches the initial
            // order's user.
            string sUser = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboUser", "");

            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sUser))
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, msGetUserField(oClientInfo, sParams) + "=" + Sys.Data.DataTools.gsStr2Sql(sUser));

            return sClause;
        }

        /// <summary>
        /// Get table order clause
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Order string</returns>
        private string msGetOrder(ClientInfo oClientInfo,
                                  string     sParams)
        {
            string sOrder ="";
            int      lMode;
            
            // The sort always starts with the user expression, so all rows of one user are
            // adjacent.
            lMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

            switch (lMode)
            {
                case 0 :
                    sOrder = msGetUserField(oClientInfo, sParams);
                    break;
                
                case 1 :
                    sOrder = msGetUserField(oClientInfo, sParams) + ",pg.ProductGroupDesc";
                    break;

                case 2 :
                    // Within one user, mode 2 sorts by booking date, then order, then position
                    // index; PosIndex is used for sorting only and is not selected.
                    sOrder = msGetUserField(oClientInfo, sParams) + ",so.BookingDate, so.OrderID, sop.PosIndex";
                    break;
            }
            
            return sOrder;
        }

        /// <summary>
        /// Get table group clause
        /// </summary>
        /// <param name="oClientInfo">Client info object</param>
        /// <param name="sParams">Additional parameters</param>
        /// <returns>Group string</returns>
        private string msGetGroup(ClientInfo oClientInfo,
                                  string     sParams)
        {
            int lMode;
            string sGroup = "";
            
            // GROUP BY must name every non-aggregated SELECT column of the mode; an unknown mode
            // leaves it empty.
            lMode = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMode", ""));

            switch (lMode)
            {
                case 0 :
                    sGroup = msGetUserField(oClientInfo, sParams);
                    break;
                
                case 1 :
                    // Besides the selected pg columns, mode 1 also groups by sop.ProductGroup,
                    // which is the join key to pg.
                    sGroup = msGetUserField(oClientInfo, sParams) + ", sop.ProductGroup, pg.ProductGroupName, pg.ProductGroupDesc";
                    break;

                case 2 :
                    // Mode 2 selects plain per-position values, so no grouping is used.
                    sGroup = "";
                    break;
            }
            
            return sGroup;
        }

        #endregion
    }
}
