/*
 * Builds a stock turnover list per product and variant from the stock journal, driven by XML
 * parameters such as period, warehouse, product range, product group and division. bGetItemList
 * returns the product and variant pairs to report, as "productID,variantID" items joined by ";".
 * bProcessItem takes one such item and works out its first booking, opening stock, monthly closing
 * stock, removals and turnover figures. It then inserts them as one row into tsTempGeneral, tagged
 * with the current user and this list's type. bOpenServerProcess first deletes that user's earlier
 * rows of this type, so the table holds only the current run; failures are added to the client's
 * errors and returned as false.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    /// <summary>
    /// Server process whose results live in the shared temp table rather than in return values;
    /// only bOpenServerProcess, bGetItemList and bProcessItem do any work.
    /// </summary>
    public class StockShelfLifeList : IServerProcess
    {
        /// <summary>
        /// Shared scratch table; rows belonging to this list are told apart by user initials plus
        /// msTempType.
        /// </summary>
        private string msTempTable = "tsTempGeneral";
        /// <summary>
        /// TempType value written to and filtered on in the temp table, which separates this list's
        /// rows from other users of the same table.
        /// </summary>
        private string msTempType = "StockShelfLifeList";

        /// <summary>
        /// Join set used by bProcessItem for its aggregate queries; it has no date condition, so
        /// callers add date limits through the WHERE clause.
        /// </summary>
        private string msGetFrom(ClientInfo oClientInfo, string sParams)
        {
            // The warehouse join compares variant IDs with NULL mapped to 0 on both sides, so
            // journal lines without a variant pair up with products that have no variant row.
            string sFrom = " tdProducts p " +
                           " JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID " +
                           " LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID" +
                           " JOIN tdStockJournalMain sjm ON p.ProductID = sjm.ProductID" +
                           " JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID AND CASE WHEN sjw.VariantID is NULL THEN 0 ELSE sjw.VariantID END = CASE WHEN pv.VariantID IS NULL THEN 0 ELSE pv.VariantID END " +
                           " JOIN tdWarehouses wh ON sjw.WarehouseID = wh.WarehouseID" +
                           " JOIN tdStockSessionPos ssp ON sjm.PosID = ssp.PosID";
            return sFrom;
        }

        /// <summary>
        /// Builds the shared filter from the parameters: non-expired variants, warehouse, product
        /// number range and product group, plus the user's division unless chkAllDivisions is set.
        /// </summary>
        private string msGetWhere(ClientInfo oClientInfo, string sParams)
        {
            string sWhere = string.Empty;

            // A product without variants gives NULL from the LEFT JOIN, and ISNULL keeps such
            // products in the result.
            sWhere = Extensions.gsClauseAnd(sWhere, "ISNULL(pv.IsExpired, 0) = 0");

            // Each spec maps a parameter control to a condition, with $1 taking the control's
            // value.
            string sFields = "txtWarehouse:wh.WarehouseID='$1'";
            sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            sFields = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'";
            sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            sFields = "cboProductGroup:p.ProductGroup='$1'";
            sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            // An empty chkAllDivisions value limits rows to the division in the client's
            // properties.
            if (Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions")))
            {
                sWhere = Extensions.gsClauseAnd(sWhere, "sjm.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr.ToString()); 
            }

            return sWhere;
        }

        /// <summary>
        /// Selects exactly this user's rows of this list type, for the delete, for the MAX(MainID)
        /// lookup and matching the values inserted.
        /// </summary>
        private string msGetTempTableClause(ClientInfo oClientInfo)
        {
            return "UserInitials = " + Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND TempType = " + Extensions.gs2Sql(msTempType);
        }

        /// <summary>
        /// Clears the current user's previous results for this list so that later inserts start
        /// from an empty set.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            try
            {
                DataMethods2.glDBDelete(oClientInfo, msTempTable, msGetTempTableClause(oClientInfo));    
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Nothing to prepare per batch; returning true lets processing go on.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Fills sItemList with "productID,variantID" pairs separated by ";", one per distinct
        /// product and main variant that passes the filters.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            Recordset rs;

            string sSQL = "";
            string sPeriodFrom;
            string sPeriodTo;
            DateTime dtPeriodFrom;
            DateTime dtPeriodTo;
            DateTime dtMin;
            DateTime dtMax;
            string sFields;
            string sWhere;
            string sSelect;

            List<string> itemsList = new List<string>();

            try
            {
                // The requested start is raised to the earliest journal movement, so a period
                // before any data does not widen the range.
                dtMin = DataMethods.gdtGetDBValue(oClientInfo, "MIN(MovementDate)", "tdStockJournalMain", "");
                sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
                dtPeriodFrom = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom));
                if (dtPeriodFrom < dtMin)
                {
                    dtPeriodFrom = dtMin;
                }

                // The requested end is lowered to the latest journal movement; it is later used
                // with AddMonths(1) as an exclusive upper bound.
                dtMax = DataMethods.gdtGetDBValue(oClientInfo, "MAX(MovementDate)", "tdStockJournalMain", "");
                sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
                dtPeriodTo = Period.gdtPeriod2Date(oClientInfo,DataTypeFunctions.glCInt(sPeriodTo));
                if (dtPeriodTo > dtMax)
                {
                    dtPeriodTo = dtMax;
                }

                // Repeats msGetWhere's conditions in a different order, with the division
                // condition added before the parameter filters.
                sWhere = "        ISNULL(pv.IsExpired, 0) = 0";

                if (Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions")))
                {
                    sWhere = Extensions.gsClauseAnd(sWhere, "sjm.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr.ToString());
                } 

                sFields = "txtWarehouse:wh.WarehouseID='$1'";
                sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

                sFields = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'";
                sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

                sFields = "cboProductGroup:p.ProductGroup='$1'";
                sWhere = Extensions.gsClauseAnd(sWhere, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

                // Pairs with movements between the period start and one month after the period
                // end, excluding movement types 10, 11 and 12, grouped so each product and main
                // variant appears once.
                sSelect = "    SELECT        p.productID AS EntityProducts, ISNULL(pv.MainVariantID, 0) as HIDDENVariantID" +
                        "    FROM       tdProducts p        JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID   " +
                        "       LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID " +
                        "        JOIN tdStockJournalMain sjm ON p.ProductID = sjm.ProductID AND sjm.MovementDate >= " + Extensions.gs2Sql(dtPeriodFrom) +
                        " AND sjm.MovementDate <" + Extensions.gs2Sql(dtPeriodTo.AddMonths(1)) +
                        "        JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID AND (ISNULL(pv.MainVariantID , 0) = 0 OR ISNULL(sjw.VariantID, 0) = ISNULL(pv.MainVariantID , 0))" +
                        "        JOIN tdWarehouses wh ON sjw.WarehouseID = wh.WarehouseID" +
                        "        JOIN tdStockSessionPos ssp ON sjm.PosID = ssp.PosID" +
                        "    WHERE " + sWhere +
                        "   AND ssp.MovementType NOT IN (10, 11, 12)" +
                        "    GROUP BY" +
                        "        p.ProductID, ISNULL(pv.MainVariantID, 0)";

                // With chkInPeriod set, only products moved inside the period are listed.
                if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkInPeriod")))
                {
                    sSQL = sSelect;
                }
                else
                {
                    // Otherwise, products whose stock before the period start is not zero are
                    // added, even without movements in the period. That subquery has no
                    // movement-type filter, and UNION plus DISTINCT remove duplicates.
                    sSQL = "SELECT DISTINCT" +
                        "    t1.EntityProducts, t1.HIDDENVariantID" +
                        " FROM " +
                        " (SELECT " + 
                        "    p.productID AS EntityProducts, ISNULL(pv.MainVariantID, 0) as HIDDENVariantID" +
                        "    FROM" +
                        "        tdProducts p        JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID   " +
                        "       LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID " +
                        "        JOIN tdStockJournalMain sjm ON p.ProductID = sjm.ProductID AND sjm.MovementDate < " + Extensions.gs2Sql(dtPeriodFrom) +
                        "        JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID AND (ISNULL(pv.MainVariantID , 0) = 0 OR ISNULL(sjw.VariantID, 0) = ISNULL(pv.MainVariantID , 0))" +
                        "        JOIN tdWarehouses wh ON sjw.WarehouseID = wh.WarehouseID" +
                        "    WHERE" + sWhere +
                        "    GROUP BY " +
                        "         p.ProductID, ISNULL(pv.MainVariantID, 0)" +
                        "    HAVING" +
                        "        SUM(sjw.QuantityAdded - sjw.QuantityRemoved) <> 0 UNION " +
                        "     " + sSelect + ")" +
                        "    t1";
                }

                // The query text is run as it is, and each row's first two columns form one item.
                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                while (rs.EOF == false)
                {
                    // The comma here is the separator that bProcessItem splits on.
                    itemsList.Add(string.Format("{0},{1}", rs.get_Fields(0).sValue, rs.get_Fields(1).sValue));
                    rs.MoveNext();
                }

                // An empty result gives an empty string, and the method still returns true.
                sItemList = string.Join(";", itemsList);
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Handles one item from bGetItemList and inserts its computed figures as one temp table
        /// row; sItemID must contain a comma, since both parts are read.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams,
            DynamicObject oParams, string sItemID)
        {
            Recordset rs;
            Recordset rsMonth;

            string sTempClause = "";
            string sExec = "";
            string sFrom = "";
            string sWhere = "";
            string sOrder = string.Empty;
            string sSQL = "";
            string sPeriodFrom;
            string sPeriodTo;
            string sMonthClause;
            DateTime dtMin;
            DateTime dtPeriodFrom;
            DateTime dtPeriodTo;
            DateTime dtMax;
            DateTime dtOperate;
            int iMonths;
            int iProductID;
            int iVariantID;
            int baseDecimals;
            DateTime dtInitialBooking;
            decimal dInitialStock;
            decimal dAverageStock;
            decimal dQuantity;
            decimal dRemoval;
            decimal dCurrentStock;
            decimal dNextStock;
            decimal dTotal;
            decimal dTurnFreq;
            decimal dTurnFreqPerYear;
            decimal dAverageInPeriod;

            string sValue;
            int iValue;

            // For "123,0", strs[0] is the product and strs[1] is the main variant, where 0 means
            // no variant.
            string[] strs = (sItemID.Split(new char[] { ',' }));

            try
            {
                // Text written into the turnover columns when a ratio cannot be computed or is not
                // meaningful.
                string maxIntValue = "<ERROR/>";

                iProductID = DataTypeFunctions.glCInt(strs[0]);
                iVariantID = DataTypeFunctions.glCInt(strs[1]);

                dtMin = DataMethods.gdtGetDBValue(oClientInfo, "MIN(MovementDate)", "tdStockJournalMain", "");

                sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
                dtPeriodFrom = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom));
                if (dtPeriodFrom < dtMin)
                {
                    dtPeriodFrom = dtMin;
                }

                dtMax = DataMethods.gdtGetDBValue(oClientInfo, "MAX(MovementDate)", "tdStockJournalMain", "");

                sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
                dtPeriodTo = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sPeriodTo));
                if (dtPeriodTo > dtMax)
                {
                    dtPeriodTo = dtMax;
                }

                // Unlike bGetItemList, a start after the end is pulled back to the end, so iMonths
                // is at least 1 when both fall in the same month.
                if (dtPeriodFrom > dtPeriodTo)
                {
                    dtPeriodFrom = dtPeriodTo;
                }

                // Output columns of the master row; the computed fields start as empty strings and
                // are filled in below by name. HIDDENVariantID is column index 2.
                sExec = " t1.productID AS EntityProducts " +
                        ", t1.ProductNumber " +
                        ", t1.VariantID AS HIDDENVariantID" +
                        ", t1.Matchcode " +
                        ", t1.VariantDesc " +
                        ", '' AS InitialBooking" +
                        ", '' AS InitialStock" +
                        ", '' AS AverageStock" +
                        ", t1.BaseUnit" +
                        ", '' AS Removal" +
                        ", '' AS TurnOverFequ" +
                        ", '' AS TurnOverFequPerYear" +
                        ", '' AS AverageStockPeriod" +
                        ", t1.HIDDENBaseDecimals";

                // Limits both subqueries to the single product and main variant from sItemID.
                sWhere = "        ISNULL(pv.IsExpired, 0) = 0" +
                " AND p.productID = " + iProductID.ToString() +
                " AND ISNULL(pv.MainVariantID, 0) = " + iVariantID.ToString();

                // Recordset fuer eingabedaten
                sSQL = "SELECT" +
                        "        p.productID, ISNULL(pv.MainVariantID, 0) as VariantID, p.ProductNumber, p.Matchcode, MIN(pv.VariantDesc) AS VariantDesc, p.BaseUnit, p.BaseDecimals AS HIDDENBaseDecimals" +
                        "    FROM" +
                        "        tdProducts p        JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID   " +
                        "       LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID " +
                        "        JOIN tdStockJournalMain sjm ON p.ProductID = sjm.ProductID AND sjm.MovementDate >= " + Extensions.gs2Sql(dtPeriodFrom) +
                        " AND sjm.MovementDate <" + Extensions.gs2Sql(dtPeriodTo.AddMonths(1)) +
                        "        JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID AND (ISNULL(pv.MainVariantID , 0) = 0 OR ISNULL(sjw.VariantID, 0) = ISNULL(pv.MainVariantID , 0))" +
                        "        JOIN tdWarehouses wh ON sjw.WarehouseID = wh.WarehouseID" +
                        "        JOIN tdStockSessionPos ssp ON sjm.PosID = ssp.PosID" +
                        "    WHERE " + sWhere +
                        "   AND ssp.MovementType NOT IN (10, 11, 12)" +
                        "    GROUP BY" +
                        "        p.ProductID, ISNULL(pv.MainVariantID, 0), p.ProductNumber, p.Matchcode, p.BaseUnit, p.BaseDecimals";

                // The cboOrder value is read, with a default of t1.ProductNumber, but it is not
                // passed to the recordset query below.
                sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");

                if (Extensions.bIsNullOrEmpty(sOrder))
                {
                    sOrder = "t1.ProductNumber";
                }

                // Default source: the product's describing data if it had non-zero stock before
                // the period, unioned with its in-period movements, so a product with only opening
                // stock still gets a row.
                sFrom = "(SELECT DISTINCT " +		
		                "    p.productID, ISNULL(pv.MainVariantID, 0) as VariantID, p.ProductNumber, p.Matchcode, MIN(pv.VariantDesc) AS VariantDesc, p.BaseUnit, p.BaseDecimals AS HIDDENBaseDecimals" +
                        "    FROM" +
                        "        tdProducts p        JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID   " +
                        "       LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID " +
                        "        JOIN tdStockJournalMain sjm ON p.ProductID = sjm.ProductID AND sjm.MovementDate < " + Extensions.gs2Sql(dtPeriodFrom) +
                        "        JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID AND (ISNULL(pv.MainVariantID , 0) = 0 OR ISNULL(sjw.VariantID, 0) = ISNULL(pv.MainVariantID , 0))" +
                        "        JOIN tdWarehouses wh ON sjw.WarehouseID = wh.WarehouseID" +
                        "    WHERE" + sWhere +
                        "    GROUP BY " +
                        "        p.ProductID, ISNULL(pv.MainVariantID, 0), p.ProductNumber, p.Matchcode, p.BaseUnit, p.BaseDecimals" +
                        "    HAVING" +
                        "        SUM(sjw.QuantityAdded - sjw.QuantityRemoved) <> 0 UNION " + sSQL + ") " + "t1 ";

                // chkInPeriod narrows the source to in-period movements only, in line with the
                // item list.
                if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkInPeriod")))
                {
                    sFrom = "(" + sSQL + ") t1";
                }

                // At most one row is expected, since the source groups by product and main
                // variant.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, sExec, sFrom, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // If neither subquery finds the product, an empty row is added with only the
                // product (index 0) and variant (index 2) set, so the figures can still be
                // computed and stored.
                if (rs.EOF)
                {
                    rs.AddNew();
                    rs.get_Fields(0).Value = iProductID;
                    rs.get_Fields(2).Value = iVariantID;
                }

                // Counts calendar months inclusive of both ends; from month 11 of one year to
                // month 2 of the next gives 2 − 11 + 12 + 1 = 4.
                iMonths = dtPeriodTo.Month - dtPeriodFrom.Month + (dtPeriodTo.Year - dtPeriodFrom.Year) * 12 + 1;

                // The following aggregates use the general join set, narrowed by msGetWhere plus
                // this product and variant.
                sFrom = msGetFrom(oClientInfo, sParams);

                iProductID = rs.get_Fields("EntityProducts").lValue;
                iVariantID = rs.get_Fields("HIDDENVariantID").lValue;

                // A product without a variant gets an empty description instead of whatever
                // MIN(pv.VariantDesc) returned.
                if (iVariantID == 0)
                    rs.get_Fields("VariantDesc").Value = "";

                sWhere = Extensions.gsClauseAnd(msGetWhere(oClientInfo, sParams), "p.ProductID = " + iProductID.ToString());
                sWhere = Extensions.gsClauseAnd(sWhere, "ISNULL(pv.MainVariantID, 0) = " + iVariantID.ToString());
                // First movement date on any date, truncated to the day; default(DateTime) is the
                // fallback given to the call.
                dtInitialBooking = DataMethods.gdtGetDBValue(oClientInfo, "CAST(MIN(sjm.MovementDate) AS DATE)", sFrom, sWhere, default(DateTime), PublicEnums.wfEnumDataSources.wfDataSourceData);
                rs.get_Fields("InitialBooking").Value = dtInitialBooking;

                baseDecimals = rs.get_Fields("HIDDENBaseDecimals").lValue;

                // Field: InitialStock -----------------------------------------------------

                sTempClause = Extensions.gsClauseAnd(sWhere, "sjm.MovementDate < " + Extensions.gs2Sql(dtPeriodFrom));
                // Opening stock is the net of all additions and removals before the period start,
                // with no movement-type filter; decimal.Zero is the fallback given to the call.
                dInitialStock = DataMethods.gcGetDBValue(oClientInfo, "SUM(sjw.QuantityAdded - sjw.QuantityRemoved)", sFrom, sTempClause, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

                rs.get_Fields("InitialStock").Value = DataTypeFunctions.gsFormatNumber(dInitialStock, baseDecimals);

                // Field: Removal ----------------------------------------------------------
                bool bWithStockTransfer = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkWithStockTransfer"));

                sTempClause = sWhere;

                // The loop walks the period month by month, starting with the opening stock as the
                // current level.
                dtOperate = dtPeriodFrom;
                dNextStock = dInitialStock;
                dCurrentStock = dNextStock;
                dRemoval = decimal.Zero;
                // dTotal starts with the opening stock, so the average below covers iMonths + 1
                // stock levels.
                dTotal = dCurrentStock;

                for (int i = 1; i <= iMonths; i++)
                {
                    // With chkWithStockTransfer set, only types 10, 11 and 12 are excluded;
                    // without it, types 2, 4, 6, 20 and 22 are excluded as well, for both the
                    // stock change and the removals.
                    if (bWithStockTransfer)
                    {
                        sMonthClause = Extensions.gsClauseAnd(sTempClause, "ssp.MovementType NOT IN (10, 11, 12)");
                    }
                    else
                    {
                        sMonthClause = Extensions.gsClauseAnd(sTempClause, "ssp.MovementType NOT IN (2, 4, 6, 10, 11, 12, 20, 22)");
                    }

                    // Year and month filters pick out the movements of the single calendar month
                    // in dtOperate.
                    sMonthClause = Extensions.gsClauseAnd(sMonthClause, "YEAR(sjm.MovementDate) = " + dtOperate.Year.ToString());
                    sMonthClause = Extensions.gsClauseAnd(sMonthClause, "MONTH(sjm.MovementDate) = " + dtOperate.Month.ToString());

                    // SUM over the month's rows; cValue reads the two sums as decimals.
                    rsMonth = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(sjw.QuantityAdded), SUM(sjw.QuantityRemoved)", sFrom, sMonthClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    dQuantity = rsMonth.get_Fields(0).cValue - rsMonth.get_Fields(1).cValue;
                    dRemoval = dRemoval + rsMonth.get_Fields(1).cValue;

                    // Closing stock of this month becomes the opening level of the next, and each
                    // closing level is added to dTotal.
                    dNextStock = dCurrentStock + dQuantity;

                    dTotal += dNextStock;
                    dCurrentStock = dNextStock;
                    dtOperate = dtOperate.AddMonths(1);
                }

                // Removal is the sum of removed quantities over all months of the period, under
                // the movement-type filter.
                rs.get_Fields("Removal").Value = DataTypeFunctions.gsFormatNumber(dRemoval, baseDecimals);

                // Example: opening 10, month 1 adds 5 and removes 3 (closing 12), month 2 removes
                // 6 (closing 6). Total 28 over 3 levels gives an average of 9.33 and a removal of
                // 9.
                dAverageStock = dTotal / (iMonths + 1);

                rs.get_Fields("AverageStock").Value = DataTypeFunctions.gsFormatNumber(dAverageStock, baseDecimals);
                // A negative average with removals writes the error marker to all three ratio
                // fields. A negative average without removals falls to the next branch.
                if (dAverageStock < decimal.Zero && dRemoval != decimal.Zero)
                {
                    rs.get_Fields("TurnOverFequ").Value = maxIntValue;
                    rs.get_Fields("TurnOverFequPerYear").Value = maxIntValue;
                    rs.get_Fields("AverageStockPeriod").Value = maxIntValue;
                }
                else if (dAverageStock != decimal.Zero)
                {
                    // In the example, 9 / 9.33 gives about 0.9643 turns over the period.
                    dTurnFreq = dRemoval / dAverageStock;
                    rs.get_Fields("TurnOverFequ").Value = DataTypeFunctions.gsFormatNumber(dTurnFreq, 4);

                    // Scales to a year as turnover × 12 / iMonths; 0.9643 × 12 / 2 gives about
                    // 5.79 before gcCCur converts it.
                    dTurnFreqPerYear = DataTypeFunctions.gcCCur(dTurnFreq * (decimal.Parse("12", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) / iMonths));
                    rs.get_Fields("TurnOverFequPerYear").Value = DataTypeFunctions.gsFormatNumber(dTurnFreqPerYear, 4);

                    if (dTurnFreqPerYear != decimal.Zero)
                    {
                        // 360 divided by yearly turnover; about 62.2 in the example. Zero
                        // turnover, for example when there were no removals, writes the error
                        // marker here instead.
                        dAverageInPeriod = decimal.Parse("360", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) / dTurnFreqPerYear;
                        rs.get_Fields("AverageStockPeriod").Value = DataTypeFunctions.gsFormatNumber(dAverageInPeriod, 1);
                    }
                    else
                    {
                        rs.get_Fields("AverageStockPeriod").Value = maxIntValue;
                    }
                }
                else
                {
                    // A zero average stock cannot be divided by, so every ratio gets the error
                    // marker.
                    rs.get_Fields("TurnOverFequ").Value = maxIntValue;
                    rs.get_Fields("TurnOverFequPerYear").Value = maxIntValue;
                    rs.get_Fields("AverageStockPeriod").Value = maxIntValue;
                }

                // Next row number within this user's rows of this list type, one above the highest
                // so far.
                iValue = DataMethods.glGetDBValue(oClientInfo,
                        "MAX(MainID)",
                        msTempTable, msGetTempTableClause(oClientInfo)) + 1;

                // Separator used to pack two formatted figures into each of the Desc1 to Desc3
                // columns.
                sValue = "$;$";
                // Row layout: ID1 product, ID2 variant, Date1 first booking, Desc1 opening/average
                // stock, Desc2 removal/turnover, Desc3 yearly turnover/average stock period.
                sSQL = "INSERT INTO " + msTempTable + "(UserInitials, TempType, MainID, ID1, ID2, Date1, Desc1, Desc2, Desc3) VALUES (" +
                       string.Join(",",
                       Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser),
                       Extensions.gs2Sql(msTempType),
                       iValue.ToString(),
                       rs.get_Fields("EntityProducts").sValue,
                       rs.get_Fields("HIDDENVariantID").sValue,
                       Extensions.gs2Sql(rs.get_Fields("InitialBooking").dtValue),
                       Extensions.gs2Sql(string.Join(sValue, rs.get_Fields("InitialStock").sValue, rs.get_Fields("AverageStock").sValue)),
                       Extensions.gs2Sql(string.Join(sValue, rs.get_Fields("Removal").sValue, rs.get_Fields("TurnOverFequ").sValue)),
                       Extensions.gs2Sql(string.Join(sValue, rs.get_Fields("TurnOverFequPerYear").sValue, rs.get_Fields("AverageStockPeriod").sValue))
                       ) + ")";

                // The row is written only after every figure is set; any exception above skips the
                // insert and returns false.
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// No cleanup per batch; the temp table rows stay for whatever reads this list.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Returns true even when bCancel is set; rows already inserted stay until the next
        /// bOpenServerProcess.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }
    }
}
