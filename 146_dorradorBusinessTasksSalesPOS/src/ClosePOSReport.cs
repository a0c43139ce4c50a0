/*
 * Builds the report for one POS close, named by txtCloseID in the XML parameters, through the
 * IRptInterface methods the reporting framework calls. Most methods read the close ID from sParams
 * again and look up the point of sale and the previous close in tdPOSClose. The body is one UNION
 * ALL query of row blocks in HiddenRowOrder: 10 previous balance (AmountCounted - AmountRemoved of
 * the previous close), 20 AmountPOS, 30 AmountCounted, 40 AmountCounted - AmountPOS, 50
 * AmountRemoved, 53/56 paying in/out sums, and 60 AmountCounted - AmountRemoved. Each block has
 * one Amount column per currency of the point of sale. Group footers rebuild a single block and
 * total each currency column.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class ClosePOSReport : IRptInterface
    {
        #region Function IRptInterface.gsGetRptCaption (Public)
        /// <summary>
        /// Starts with the translated title. When a tdPOSClose row matches the close ID, it adds
        /// date, employee matchcode, point of sale description and close number, each after a
        /// &lt;br&gt;. With no matching row, only the title comes back.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;

            sCaption = Dictionary.gsTranslate(oClientInfo, "Kassenabschluss");
            
            // LEFT JOINs keep the close row even when no employee, address or point of sale row
            // joins to it, so the caption is still built.
            Recordset oClose = DataMethods.grsGetDBRecordset(oClientInfo, "ka.CloseDate, a.Matchcode, pos.PointOfSaleDesc, ka.CloseNumber", 
                                                                                "tdPOSClose ka " + 
                                                                                "LEFT JOIN tdEmployees e ON e.EmployeeID=ka.EmployeeID " + 
                                                                                "LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID " + 
                                                                                "LEFT JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=ka.PointOfSaleID", 
                                                                                "ka.CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString());

            if (!oClose.EOF)
            {
                sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Datum") + ": " + oClose["CloseDate"].dtValue.ToString();
                sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Mitarbeiter") + ": " + oClose["Matchcode"].sValue;
                sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Kasse") + ": " + oClose["PointOfSaleDesc"].sValue;
                sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Kassenabschluss-Nr") + ": " + oClose["CloseNumber"].sValue;
            }

            return sCaption;
        }
        #endregion
        #region Function IRptInterface.gsGetRptInfoString (Public)
        /// <summary>
        /// Only the export file name is supplied. RptGroupValue has the form
        /// field;description;order and its middle part is used: 'AmountPayingIn;Einzahlungen;53'
        /// gives 'Einzahlungen'. A value without ';' is returned as is, and any other info string
        /// gives "".
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sResult = "";

            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptExportFileName)
            {
                sResult = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
                if (sResult.Contains(";")) sResult = sResult.Split(';')[1];
            }
            
            return sResult;
        }
        #endregion
        #region Function IRptInterface.goGetRptHeader (Public)
        /// <summary>
        /// The first column holds the row description. One right-aligned column is added per
        /// currency, in the order grsGetCurrencies returns them. The body and footer build their
        /// Amount&lt;CurrUnit&gt; columns from the same call, so the header columns line up with
        /// them. Without a positive point of sale, only the description column exists.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("*", "Beschreibung", PublicEnums.wfEnumAligns.wfLeft);

            int lPointOfSaleID;

            //Header ergänzen um Anzahl Zähl-Währungen
            lPointOfSaleID = mlGetPointOfSaleIDFromParams(oClientInfo, sParams);
            if (lPointOfSaleID > 0)
            {
                Recordset rsCurrencies = OrderTools.grsGetCurrencies(oClientInfo, lPointOfSaleID);
                while (!rsCurrencies.EOF)
                {
                    string sCurrUnit = "Betrag (" + rsCurrencies["CurrUnit"].sValue + ")";
                    oRptHeader.gAddItem("100", sCurrUnit, PublicEnums.wfEnumAligns.wfRight);
                    rsCurrencies.MoveNext();
                }
            }

            // Runs after every column is added, so the currency column labels are translated too.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }
        #endregion
        #region Function IRptInterface.grsGetRptBody (Public)
        /// <summary>
        /// Returns one page of the derived table from msGetTables. HiddenGroupDesc is also selected
        /// as rptGroupRow, in the field;description;order format that moGetRptGroupFooter and
        /// gsGetRptInfoString split. Sorting by HiddenRowOrder keeps the blocks in order 10 to 60.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            // Uses the same page size setting as glGetRptPageCount, so page numbers and the page
            // count agree.
            var pageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSepa);
            string sClause;
            string sTables;
            string sFields;
            
            sFields = "HiddenGroupDesc AS rptGroupRow, *";
            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            string sOrderBy = "HiddenRowOrder, ConditionDesc, HiddenGroupDesc";
            
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, pageSize, sFields, sTables, sClause, "", sOrderBy);

            return rs;
        }
        #endregion
        #region Function IRptInterface.goGetRptFooter (Public)
        // Footer oder Subtotals
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // There is no report-wide footer; totals come only from the group footers.
            return null;
        }
        #endregion
        #region Function IRptInterface.goGetRptGroupFooter (Public)
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return moGetRptGroupFooter(oClientInfo, sParams, vntGroupValue);
        }

        /// <summary>
        /// Splits the group value on ';' into field expression, description and row order. The
        /// third part must exist, because it picks the query. For 53 and 56 it sums paying-in or
        /// paying-out records since the previous close. For 10 it applies the field expression to
        /// the previous close's results. For any other value it applies the expression to the
        /// current close. The result is summed per currency into a 'Summe' footer row.
        /// </summary>
        private clsRptFooter moGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // A null group value produces no footer.
            if (vntGroupValue == null) return null;

            clsRptFooter oRptFooter = new clsRptFooter();
            string sGroupValue = Convert.ToString(vntGroupValue);
            string[] sGroupValues = sGroupValue.Split(';');
            string sGroupCol = sGroupValues[0];

            string sTable = string.Empty;
            string sWhere = "";

            // Builds the aggregate list, one entry per currency. For currencies EUR and USD it
            // yields 'SUM(Amount) AS AmountEUR, SUM(Amount) AS AmountUSD'.
            int lPointOfSaleID;
            lPointOfSaleID = mlGetPointOfSaleIDFromParams(oClientInfo, sParams);
            if (lPointOfSaleID > 0)
            {
                Recordset rsCurrencies = OrderTools.grsGetCurrencies(oClientInfo, lPointOfSaleID);
                while (!rsCurrencies.EOF)
                {
                    if(sWhere!="")
                    {
                        sWhere += ", ";
                    }
                    sWhere += "SUM(Amount) AS Amount" + rsCurrencies["CurrUnit"].sValue;
                    rsCurrencies.MoveNext();
                }
            }

            // Paying-in block (IsPayingOut = 0). CreationDate must be at or before the current
            // close's CloseDate and, when a previous close exists, after that close's CloseDate.
            // Consecutive closes therefore don't count a record twice.
            if (DataTypeFunctions.glCInt(sGroupValues[2]) == 53) // Einzahlungen
            {
                int lPreviousAbschlussID = mlGetAbschlussIDFromPreviousClosePOS(oClientInfo, sParams);
                sTable = "SELECT DISTINCT " + 53 + " AS HiddenRowOrder, 'AmountPayingIn;Einzahlungen;53' AS HiddenGroupDesc, " + sWhere
                    + " FROM tdPOSPayingInOut WHERE IsPayingOut = 0 AND PointOfSaleID = " + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString();
                // CloseDate is formatted as yyyyMMdd HH:mm:ss.fff and passed through gs2Sql before
                // it goes into the comparison.
                if (lPreviousAbschlussID != 0) sTable += " AND CreationDate > " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + lPreviousAbschlussID.ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
                sTable += " AND CreationDate <= " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
            }
            else if (DataTypeFunctions.glCInt(sGroupValues[2]) == 56) // Auszahlungen
            {
                // Same window as the paying-in block, but for paying-out records (IsPayingOut =
                // -1).
                int lPreviousAbschlussID = mlGetAbschlussIDFromPreviousClosePOS(oClientInfo, sParams);
                sTable = "SELECT DISTINCT " + 56 + " AS HiddenRowOrder, 'AmountPayingOut;Auszahlungen;56' AS HiddenGroupDesc, " + sWhere
                    + " FROM tdPOSPayingInOut WHERE IsPayingOut = -1 AND PointOfSaleID = " + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString();
                if (lPreviousAbschlussID != 0) sTable += " AND CreationDate > " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + lPreviousAbschlussID.ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
                sTable += " AND CreationDate <= " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
            }
            else if (DataTypeFunctions.glCInt(sGroupValues[2]) == 10) // Saldo letzter Kassenabschluss
            {
                // If no previous close exists, lPreviousAbschlussID is 0, and msGetUnionSelect
                // then falls back to the current close from sParams.
                int lPreviousAbschlussID = mlGetAbschlussIDFromPreviousClosePOS(oClientInfo, sParams);
                sTable = msGetUnionSelect(oClientInfo, sParams, 0, sGroupCol, "", lPreviousAbschlussID);
            }
            else
            {
                // Blocks 20 to 60 read the current close and use the first group part as the
                // selected expression, e.g. 'AmountPOS' or '(AmountCounted - AmountRemoved)'. Row
                // order 0 and an empty description only affect the hidden columns, which the sums
                // ignore.
                sTable = msGetUnionSelect(oClientInfo, sParams, 0, sGroupCol, "");
            }

            // Wraps the block as derived table t, so the recordset can select * from it.
            sTable = "(" + sTable + ") AS t";

            string sClause1 = msGetClause(oClientInfo, sParams);
            Recordset rs1 = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sClause1);

            oRptFooter = new clsRptFooter();
            oRptFooter.gAddItem("Summe", PublicEnums.wfEnumAligns.wfRight);

            // For each currency, scans every row of rs1 and adds up Amount<CurrUnit>. MoveFirst
            // then rewinds rs1 so the next currency can scan it again. Totals are added in
            // currency order, matching the header. Example: AmountEUR values 10.00 and 5.50 give
            // '15.50' via #,##0.00.
            if (lPointOfSaleID > 0)
            {
                Recordset rsCurrencies = OrderTools.grsGetCurrencies(oClientInfo, lPointOfSaleID);
                while (!rsCurrencies.EOF)
                {
                    decimal decSummeNachLeistungsart = 0;
                    while (!rs1.EOF)
                    {
                        decSummeNachLeistungsart += rs1["Amount" + rsCurrencies["CurrUnit"].sValue].cValue;
                        rs1.MoveNext();
                    }
                    
                    rs1.MoveFirst();

                    oRptFooter.gAddItem(StringFunctions.Format(decSummeNachLeistungsart, "#,##0.00"), PublicEnums.wfEnumAligns.wfRight);
                    rsCurrencies.MoveNext();
                }
            }

            return oRptFooter;
        }
        #endregion
        #region Function IRptInterface.glGetRptPageCount (Public)
        /// <summary>
        /// Returns 0 pages when there is no close ID. Otherwise it counts the rows of the full
        /// union and rounds up to whole pages. For example, 45 rows at page size 20 give (45 - 1) /
        /// 20 + 1 = 3, and 40 rows give 2.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            if (mlGetAbschlussIDFromParams(sParams) == 0)
            {
                return 0;
            }

            int lPageCount;
            string sTables;
            sTables = msGetTables(oClientInfo, sParams);
            lPageCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams));

            if (lPageCount > 0)
            {
                var lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSepa);
                lPageCount = (lPageCount - 1) / lPageSize + 1;
            }

            return lPageCount;
        }
        #endregion
        #region Function ClosePOSReport.msGetFieldsForUnionSelect (Private)
        /// <summary>
        /// Builds the SELECT list for one block: the constant row order, the quoted
        /// 'field;description;order' group string, pc.ConditionDesc, and one subquery per currency.
        /// Each subquery reads sFieldName from tdPOSCloseResults for the same close and payment
        /// condition. Example: AmountPOS, 'Soll-Bestand', 20 gives 'AmountPOS;&lt;translated
        /// text&gt;;20'.
        /// </summary>
        private string msGetFieldsForUnionSelect(ClientInfo oClientInfo, int lRowOrder, string sFieldName, string sRowDesc, string sParams)
        {
            // An empty description, as passed by the group footer, is not sent to the dictionary.
            if (sRowDesc.Length > 0)
            {
                sRowDesc = Dictionary.gsTranslate(oClientInfo, sRowDesc);
            }
            sRowDesc = (sFieldName + ";" + sRowDesc + ";" + lRowOrder.ToString()).gs2Sql();

            string sFields = "DISTINCT " + lRowOrder.ToString() + " AS HiddenRowOrder, " + sRowDesc + " AS HiddenGroupDesc, pc.ConditionDesc" + StringFunctions.vbCrLf();
            
            // $CurrUnit$ is replaced once per currency. It serves both as the CurrUnit filter
            // value and in the column alias, e.g. AmountEUR.
            string sField = ", (SELECT " + sFieldName + " FROM tdPOSCloseResults WHERE CloseID=kar.CloseID AND PaymentConditionID=kar.PaymentConditionID AND CurrUnit='$CurrUnit$') AS Amount$CurrUnit$" + StringFunctions.vbCrLf();

            int lPointOfSaleID;
            lPointOfSaleID = mlGetPointOfSaleIDFromParams(oClientInfo, sParams);
            // Without a positive point of sale, no amount columns are added and the block has only
            // its three hidden or description columns.
            if(lPointOfSaleID>0)
            {
                Recordset rsCurrencies = OrderTools.grsGetCurrencies(oClientInfo, lPointOfSaleID);
                while (!rsCurrencies.EOF)
                {
                    sFields += sField.Replace("$CurrUnit$", rsCurrencies["CurrUnit"].sValue);
                    rsCurrencies.MoveNext();
                }
            }

            return sFields;
        }
        #endregion
        #region Function ClosePOSReport.msGetTablesForUnionSelect (Private)
        /// <summary>
        /// The INNER JOINs drop result rows that have no matching close or payment condition. The
        /// join can yield several equal rows per payment condition, and the DISTINCT in
        /// msGetFieldsForUnionSelect collapses them.
        /// </summary>
        private string msGetTablesForUnionSelect()
        {
            string sTables = "tdPOSClose ka " + StringFunctions.vbCrLf()
                        + "INNER JOIN tdPOSCloseResults kar ON kar.CloseID=ka.CloseID" + StringFunctions.vbCrLf()
                        + "INNER JOIN tdPaymentConditions pc ON pc.ConditionID=kar.PaymentConditionID" + StringFunctions.vbCrLf()
                        ;

            return sTables;
        }
        #endregion
        #region Function ClosePOSReport.msGetUnionSelect (Private)
        /// <summary>
        /// Assembles SELECT, FROM and WHERE for one block. An lAbschlussID of 0 means the current
        /// close from sParams. Every part ends in a line break, so the pieces concatenate without
        /// running together.
        /// </summary>
        private string msGetUnionSelect(ClientInfo oClientInfo, string sParams, int lRowOrder, string sFieldName, string sRowDesc, int lAbschlussID = 0)
        {
            if (lAbschlussID == 0) lAbschlussID = mlGetAbschlussIDFromParams(sParams);

            string sSql = string.Empty;
            sSql += "SELECT " + msGetFieldsForUnionSelect(oClientInfo, lRowOrder, sFieldName, sRowDesc, sParams);
            sSql += "FROM " + msGetTablesForUnionSelect();
            sSql += "WHERE " + msGetClauseForUnionSelect(oClientInfo, lAbschlussID);
            return sSql;
        }
        #endregion
        #region Function ClosePOSReport.msGetTables (Private)
        /// <summary>
        /// Joins the blocks with UNION ALL in the order 10, 20, 30, 40, 50, 53, 56, 60 and returns
        /// them as derived table t. Every branch selects row order, group string, a description and
        /// the same currency columns in the same order, so the branches line up column by column.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sSql = string.Empty;

            int lPreviousAbschlussID = mlGetAbschlussIDFromPreviousClosePOS(oClientInfo, sParams);

            // The previous-balance block (10) is included only when an earlier close of this point
            // of sale exists.
            if (lPreviousAbschlussID > 0)
            {
                sSql += msGetUnionSelect(oClientInfo, sParams, 10, "(AmountCounted - AmountRemoved)", "Saldo letzter Kassenabschluss", lPreviousAbschlussID);
                sSql += "UNION ALL" + StringFunctions.vbCrLf();
            }

            sSql += msGetUnionSelect(oClientInfo, sParams, 20, "AmountPOS", "Soll-Bestand");
            sSql += "UNION ALL" + StringFunctions.vbCrLf();
            sSql += msGetUnionSelect(oClientInfo, sParams, 30, "AmountCounted", "Ist-Eingabe");
            sSql += "UNION ALL" + StringFunctions.vbCrLf();
            sSql += msGetUnionSelect(oClientInfo, sParams, 40, "(AmountCounted - AmountPOS)", "Kassendifferenz");
            sSql += "UNION ALL" + StringFunctions.vbCrLf();
            sSql += msGetUnionSelect(oClientInfo, sParams, 50, "AmountRemoved", "Abschöpfung");
            
            // Builds the same per-currency SUM list as the group footer, so the paying-in and
            // paying-out branches match the other blocks' Amount columns.
            string sWhere = "";

            int lPointOfSaleID;
            lPointOfSaleID = mlGetPointOfSaleIDFromParams(oClientInfo, sParams);
            if (lPointOfSaleID > 0)
            {
                Recordset rsCurrencies = OrderTools.grsGetCurrencies(oClientInfo, lPointOfSaleID);
                while (!rsCurrencies.EOF)
                {
                    if (sWhere != "")
                    {
                        sWhere += ", ";
                    }
                    sWhere += "SUM(Amount) AS Amount" + rsCurrencies["CurrUnit"].sValue;
                    rsCurrencies.MoveNext();
                }
            }

            // The translated label sits in third place, aligned with pc.ConditionDesc in the other
            // branches. IsPayingOut = 0 selects paying-in records.
            sSql += " UNION ALL SELECT DISTINCT " + 53 + " AS HiddenRowOrder, 'AmountPayingIn;Einzahlungen;53' AS HiddenGroupDesc, "
                + Dictionary.gsTranslate(oClientInfo,"Bar-Einzahlungen").gs2Sql() + ", " + sWhere
                + " FROM tdPOSPayingInOut WHERE IsPayingOut = 0 AND PointOfSaleID = " + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString();
            // Restricts records to the span after the previous close (if any) and up to the
            // current close, as in the group footer.
            if (lPreviousAbschlussID != 0) sSql += " AND CreationDate > " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + lPreviousAbschlussID.ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
            sSql += " AND CreationDate <= " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();

            // Paying-out branch, selecting records with IsPayingOut = -1 over the same time
            // window.
            sSql += " UNION ALL SELECT DISTINCT " + 56 + " AS HiddenRowOrder, 'AmountPayingOut;Auszahlungen;56' AS HiddenGroupDesc, "
                + Dictionary.gsTranslate(oClientInfo,"Bar-Auszahlungen").gs2Sql() + ", " + sWhere
                + " FROM tdPOSPayingInOut WHERE IsPayingOut = -1 AND PointOfSaleID = " + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString();
            if (lPreviousAbschlussID != 0) sSql += " AND CreationDate > " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + lPreviousAbschlussID.ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
            sSql += " AND CreationDate <= " + (DataMethods.gdtGetDBValue(oClientInfo, "CloseDate", "tdPOSClose", "CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString() + " AND PointOfSaleID=" + mlGetPointOfSaleIDFromParams(oClientInfo, sParams).ToString())).ToString("yyyyMMdd HH:mm:ss.fff").gs2Sql();
            
            // The leading space and line break keep this UNION ALL apart from the preceding date
            // literal and the next SELECT.
            sSql += " UNION ALL" + StringFunctions.vbCrLf();
            sSql += msGetUnionSelect(oClientInfo, sParams, 60, "(AmountCounted - AmountRemoved)", "Neuer Kassenbestand");

            return "(" + sSql + ") AS t";
        }
        #endregion
        #region Function ClosePOSReport.msGetClause (Private)
        /// <summary>
        /// Always returns '1=1' with a line break, so the body, count and footer queries add no
        /// filter. Rows are restricted inside the union instead.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;

            sClause = "1=1";

            return sClause + StringFunctions.vbCrLf();
        }
        #endregion
        #region Function ClosePOSReport.msGetClauseForUnionSelect (Private)
        /// <summary>
        /// Limits a block to one close. With an ID of 0 or less, the clause stays '1=1' and rows of
        /// all closes match.
        /// </summary>
        private string msGetClauseForUnionSelect(ClientInfo oClientInfo, int lAbschlussID)
        {
            string sSql = string.Empty;

            if (lAbschlussID > 0) sSql = DataTools.gsClauseAnd(sSql, "ka.CloseID=" + lAbschlussID.ToString());

            if (sSql.bIsNullOrEmpty()) sSql = " 1=1 ";
            
            return sSql + StringFunctions.vbCrLf();
        }
        #endregion
        #region Function ClosePOSReport.mlGetPointOfSaleIDFromParams (Private)
        /// <summary>
        /// Reads txtCloseID and looks up its PointOfSaleID in tdPOSClose. When the parsed ID is not
        /// positive, it returns 0 without a query. Every call runs a database lookup.
        /// </summary>
        private int mlGetPointOfSaleIDFromParams(ClientInfo oClientInfo, string sParams)
        {
            int lPointOfSaleID = 0;
            int lAbschlussID = DataTypeFunctions.glCInt((XmlFunctions.gsGetXMLText(sParams, "txtCloseID", "")));
            if (lAbschlussID > 0) lPointOfSaleID = DataMethods.glGetDBValue(oClientInfo, "PointOfSaleID", "tdPOSClose", "CloseID=" + lAbschlussID.ToString());
            return lPointOfSaleID;
        }
        #endregion
        #region Function ClosePOSReport.mlGetAbschlussIDFromParams (Private)
        private int mlGetAbschlussIDFromParams(string sParams)
        {
            return DataTypeFunctions.glCInt((XmlFunctions.gsGetXMLText(sParams, "txtCloseID", "")));
        }
        #endregion
        #region ClosePOSReport.mlGetAbschlussIDFromPreviousClosePOS (Private)
        /// <summary>
        /// Returns the newest close of the same point of sale whose CloseDate is earlier than the
        /// current close's, excluding the current close itself. TOP 1 with CloseDate DESC picks it.
        /// The result is 0 when no such close exists or when the point of sale or close ID is not
        /// positive.
        /// </summary>
        private int mlGetAbschlussIDFromPreviousClosePOS(ClientInfo oClientInfo, string sParams)
        {
            int lAbschlussID = 0;
            int lPointOfSaleID = mlGetPointOfSaleIDFromParams(oClientInfo, sParams);
            int lCloseID = mlGetAbschlussIDFromParams(sParams);

            if (lPointOfSaleID > 0 && lCloseID > 0)
            {
                Recordset oPrevCloseID = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 CloseID", "tdPOSClose", "PointOfSaleID=" + lPointOfSaleID.ToString() + " AND CloseID<>" + lCloseID.ToString() + " AND CloseDate<(SELECT CloseDate FROM tdPOSClose WHERE CloseID=" + lCloseID.ToString() + ")", "", "CloseDate DESC");
                if (!oPrevCloseID.EOF) lAbschlussID = oPrevCloseID["CloseID"].lValue;
            }

            return lAbschlussID;
        }
        #endregion
    }
}
