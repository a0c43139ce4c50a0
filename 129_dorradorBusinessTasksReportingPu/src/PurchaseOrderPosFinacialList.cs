/*
 * Builds a purchase-order line report of financial fields, grouped by one dimension chosen through
 * the cboReportView parameter: order, cost center, cost objective, tax key, expense code or
 * account. Every member reads its filter and view settings from the sParams XML string.
 * msGetClause supplies one WHERE clause, shared by the page query, the page count and the
 * group-footer sums, so all three see the same rows. The chosen view decides which columns appear
 * and which column is the sort key. It also decides what is returned as RptGroupValue, and that
 * value comes back in to build group titles and group sums.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


// ************************************************************************
// Auftragspositionsliste Finanzfelder
// ************************************************************************

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class PurchaseOrderPosFinacialList : IRptInterface
    {
        /// <summary>
        /// Returns a WHERE fragment for vwPurchaseOrderPosFinancialList built from the range
        /// filters and the optional supplier group. When no filter is set it returns " 1=1 ", so
        /// that "WHERE " + clause stays valid SQL and goGetRptGroupFooter can append " AND ..."
        /// without checking for an empty clause.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // Each semicolon-separated entry is written as parameter name, colon, condition
            // template, with $1 in the template for the parameter's value. The string is handed to
            // gsBuildClauseFromXML together with sParams.
            string sXMLClause = "txtOrderNumberFromExt:OrderNumber>='$1';txtOrderNumberToExt:OrderNumber<='$1';" +
                                "txtSupplierFromExt:SupplierNumber>='$1';txtSupplierToExt:SupplierNumber<='$1';" +
                                "txtBookingDateFrom:BookingDate>='$1';txtBookingDateTo:BookingDate<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sXMLClause, sParams));

            string sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            // The supplier group is a single-value filter and is ANDed only when cboSupplierGroup
            // is non-empty.
            if (sSupplierGroup.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "SupplierGroup=" + sSupplierGroup.gs2Sql());

            if (sClause.bIsNullOrEmpty()) sClause = " 1=1 ";
            return sClause;
        }

        /// <summary>
        /// Looks up the system catalog to see whether sColumn is a column of
        /// vwPurchaseOrderPosFinancialList. getOrder uses it to accept a cboOrder value as a sort
        /// column. An empty name returns false without querying.
        /// </summary>
        private bool mbIsListColumn(ClientInfo oClientInfo, string sColumn)
        {
            if (sColumn.bIsNullOrEmpty()) return false;
            return DataMethods.gbDBExists(oClientInfo, "syscolumns.name", "sysobjects INNER JOIN syscolumns ON sysobjects.id = syscolumns.id",
                                          "sysobjects.name = 'vwPurchaseOrderPosFinancialList' AND syscolumns.name = " + sColumn.gsStr2Sql());
        }

        /// <summary>
        /// Builds the ORDER BY list. The first key is always the column that grsGetRptBody returns
        /// as RptGroupValue, so all rows of one group come out consecutively across pages. The
        /// user's sort column from cboOrder follows it.
        /// </summary>
        private string getOrder(ClientInfo oClientInfo, string sParams)
        {
            string sRV = "";

            string sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "PosNumber");
            // A sort column that is not in the view, or an empty one, is replaced by PosNumber.
            // Only names confirmed by mbIsListColumn reach the SQL text.
            if (!mbIsListColumn(oClientInfo, sOrder)) sOrder = "PosNumber";

            if (sReportView == "Order")
            {
                sRV = "OrderID, " + sOrder;
            }
            else if (sReportView == "CostCenter")
            {
                sRV = "CostCenterID";
                // In the non-order views a sort on position or product number is prefixed with
                // OrderNumber so lines of different orders don't interleave. Example: CostCenter
                // view with ProductNumber gives "CostCenterID, OrderNumber, ProductNumber".
                // Sorting by the grouped dimension itself gives "CostCenterID, OrderNumber,
                // PosNumber". The next four branches follow the same pattern.
                if (sOrder != "CostCenter")
                {
                    if (sOrder == "PosNumber" || sOrder == "ProductNumber") sOrder = "OrderNumber, " + sOrder;
                    sRV = sRV + ", " + sOrder;
                }
                else
                    sRV += ", OrderNumber, PosNumber";
            }
            else if (sReportView == "CostObjective")
            {
                sRV = "CostObjectiveID";
                if (sOrder != "CostObjective")
                {
                    if (sOrder == "PosNumber" || sOrder == "ProductNumber") sOrder = "OrderNumber, " + sOrder;
                    sRV = sRV + ", " + sOrder;
                }
                else
                    sRV += ", OrderNumber, PosNumber";
            }
            else if (sReportView == "TaxKey")
            {
                sRV = "TaxKey";
                if (sOrder != "TaxKey")
                {
                    if (sOrder == "PosNumber" || sOrder == "ProductNumber") sOrder = "OrderNumber, " + sOrder;
                    sRV = sRV + ", " + sOrder;
                }
                else
                    sRV += ", OrderNumber, PosNumber";
            }
            else if (sReportView == "Expensecode")
            {
                sRV = "Expensecode";
                if (sOrder != "Expensecode")
                {
                    if (sOrder == "PosNumber" || sOrder == "ProductNumber") sOrder = "OrderNumber, " + sOrder;
                    sRV = sRV + ", " + sOrder;
                }
                else
                    sRV += ", OrderNumber, PosNumber";
            }
            else if (sReportView == "Account")
            {
                sRV = "AccountID";
                // The option compared here is "Account", while the group column is AccountID.
                if (sOrder != "Account")
                {
                    if (sOrder == "PosNumber" || sOrder == "ProductNumber") sOrder = "OrderNumber, " + sOrder;
                    sRV = sRV + ", " + sOrder;
                }
                else
                    sRV += ", OrderNumber, PosNumber";
            }
            return sRV;
        }

        /// <summary>
        /// Returns the translated base title. A translated suffix is added for each known report
        /// view; any other view value leaves only the base title.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            var sRV = "";

            var sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");
            sRV = Dictionary.gsTranslate(oClientInfo, "Rechnungszeilenübersicht");
            if (sReportView == "Order")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Belegen");
            else if (sReportView == "CostCenter")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Kostenstellen");
            else if (sReportView == "CostObjective")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Kostenträger");
            else if (sReportView == "TaxKey")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Steuerschlüssel");
            else if (sReportView == "Expensecode")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Eingangscode");
            else if (sReportView == "Account")
                sRV = sRV + " " + Dictionary.gsTranslate(oClientInfo, "nach Sachkonto");

            return sRV;
        }


        /// <summary>
        /// Only the group-title request is answered; every other info-string kind falls through and
        /// returns an empty string. The group value comes from the RptGroupValue entry in sParams,
        /// which is the column of that name selected by grsGetRptBody. When no matching master row
        /// is found, the title stays empty.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Wenn man helpListText gefüllt hat, dann wird nur der nInfoString=helpListText aufgerufen and andere report(texts) werden nicht aufgerufen..
            // falls auch Vorgänge aufgerufen werden sollen, dann darf man NICHT mit dem Wert "helpListText" arbeiten, also nur mit den anderen beiden Werten

            string sRV = "";
            Recordset rs;
            string sReportView;
            string sOrder;

            switch (nInfoString)
            {
                
                case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                    {
                        sOrder = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");

                        sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");
                        if (sReportView == "Order")
                        {
                            // If tdSuppliers has a CreditorNumber column, the title joins the
                            // supplier and shows CreditorNumber, falling back to the order's
                            // SupplierNumber through ISNULL. Otherwise only tdPurchaseOrders is
                            // read.
                            if (DataMethods.gbDBExists(oClientInfo, "syscolumns.name", "sysobjects INNER JOIN syscolumns ON sysobjects.id = syscolumns.id", "sysobjects.name = 'tdSuppliers' AND syscolumns.name = 'CreditorNumber'"))
                                rs = DataMethods.grsGetDBRecordset(oClientInfo,
                                                                   "OrderNumber,ReferenceText,ISNULL(CreditorNumber, tdPurchaseOrders.SupplierNumber) AS SupplierNumber,Matchcode",
                                                                   "tdPurchaseOrders INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID = tdSuppliers.SupplierID",
                                                                    "OrderID=" + DataTypeFunctions.glCInt(sOrder).ToString());
                            else
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderNumber,ReferenceText,SupplierNumber,Matchcode", "tdPurchaseOrders",
                                "OrderID=" + DataTypeFunctions.glCInt(sOrder).ToString());

                            {
                                if (!rs.EOF)
                                {
                                    // Title format: order number, entity name for purchase orders,
                                    // ": ", reference text, " - ", supplier number and the match
                                    // code in parentheses.
                                    sRV = rs.get_Fields("OrderNumber").sValue + " " + Dictionary.wfEntityFromEntityList(oClientInfo, PublicEnums.wfEnumEntities.PurchaseOrders) + ": " + rs.get_Fields("ReferenceText").sValue + " - " + rs.get_Fields("SupplierNumber").sValue + " (" + rs.get_Fields("Matchcode").sValue + ")";
                                    rs = null;
                                }
                            }
                        }
                        else if (sReportView == "CostCenter")
                        {
                            // An ID of 0 is shown as "no cost center". Empty or non-numeric group
                            // values, converted through glCInt, land here too.
                            if (DataTypeFunctions.glCInt(sOrder) != 0)
                            {
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "CostCenterNumber,CostCenterDesc", "tdCostCenter",
                                                                        "CostCenterID=" + DataTypeFunctions.glCInt(sOrder).ToString());
                                if (!rs.EOF)
                                {
                                    sRV = rs.get_Fields("CostCenterNumber").sValue + ": " + rs.get_Fields("CostCenterDesc").sValue;
                                    rs = null;
                                }
                            }
                            else
                                sRV = Dictionary.gsTranslate(oClientInfo, "Ohne Kostenstelle");
                        }
                        else if (sReportView == "CostObjective")
                        {
                            if (DataTypeFunctions.glCInt(sOrder) != 0)
                            {
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "CostObjectiveNumber,CostObjectiveDesc", "tdCostObjectives",
                                                                        "CostObjectiveID=" + DataTypeFunctions.glCInt(sOrder).ToString());
                                if (!rs.EOF)
                                {
                                    sRV = rs.get_Fields("CostObjectiveNumber").sValue + ": " + rs.get_Fields("CostObjectiveDesc").sValue;
                                    rs = null;
                                }
                            }
                            else
                                sRV = Dictionary.gsTranslate(oClientInfo, "Ohne Kostenträger");
                        }
                        else if (sReportView == "TaxKey")
                        {
                            // For tax keys, "--" is the group value that means "no tax key". Any
                            // other value is looked up as an integer, but the title shows the
                            // original string.
                            if (sOrder != "--")
                            {
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "TaxKeyDesc", "tdTaxKeys",
                                                                        "TaxKey=" + DataTypeFunctions.glCInt(sOrder).ToString());
                                if (!rs.EOF)
                                {
                                    sRV = sOrder + ": " + rs.get_Fields("TaxKeyDesc").sValue;
                                    rs = null;
                                }
                            }
                            else
                                sRV = Dictionary.gsTranslate(oClientInfo, "Ohne Steuerschlüssel");
                        }
                        else if (sReportView == "Expensecode")
                        {
                            // Expense codes are looked up as strings, passed through gsStr2Sql. As
                            // with tax keys, "--" selects the "without" label.
                            if (sOrder != "--")
                            {
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "ExpensecodeDesc", "tdExpensecodesProd",
                                                                        "Expensecode=" + sOrder.gsStr2Sql());
                                if (!rs.EOF)
                                {
                                    sRV = sOrder + ": " + rs.get_Fields("ExpensecodeDesc").sValue;
                                    rs = null;
                                }
                            }
                            else
                                sRV = Dictionary.gsTranslate(oClientInfo, "Ohne Eingangscode");
                        }
                        else if (sReportView == "Account")
                        {
                            // Accounts follow the cost center pattern: ID 0 gets the "without
                            // account" label, and any other ID shows number and description.
                            if (DataTypeFunctions.glCInt(sOrder) != 0)
                            {
                                rs = DataMethods.grsGetDBRecordset(oClientInfo, "AccountNumber, AccountDesc", "tdImpersonalAccounts",
                                                                        "AccountID=" + DataTypeFunctions.glCInt(sOrder).ToString());
                                if (!rs.EOF)
                                {
                                    sRV = rs.get_Fields("AccountNumber").sValue + ": " + rs.get_Fields("AccountDesc").sValue;
                                    rs = null;
                                }
                            }
                            else
                                sRV = Dictionary.gsTranslate(oClientInfo, "Ohne Sachkonto");
                        }
                        return sRV;
                    }
            }

            return "";
        }

        /// <summary>
        /// The columns are added in the same order that grsGetRptBody selects its display columns,
        /// and each width string comes before its caption. Captions are German keys, translated in
        /// one pass by gbTranslateDescriptions at the end.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRH = new clsRptHeader();
            var sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");
            // In the order view the document number appears in the group title, so the "Beleg"
            // column is dropped. In the same way, each dimension column below is left out when it
            // is the grouped one. Any change here must be matched in grsGetRptBody and
            // goGetRptGroupFooter.
            if (sReportView != "Order")
                oRH.gAddItem("100", "Beleg");
            oRH.gAddItem("100", "Position");
            oRH.gAddItem("60", "Artikel");
            oRH.gAddItem("200", "Bezeichnung");
            oRH.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRH.gAddItem("60", "ME");
            oRH.gAddItem("60", "Preis", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRH.gAddItem("100", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);

            if (sReportView != "CostCenter") oRH.gAddItem("60", "Kstelle");
            if (sReportView != "CostObjective") oRH.gAddItem("60", "Kträger");
            if (sReportView != "TaxKey") oRH.gAddItem("60", "StSchl.");
            if (sReportView != "Expensecode") oRH.gAddItem("60", "Eingangscode");
            if (sReportView != "Account") oRH.gAddItem("60", "Sachkonto");
            oRH.gbTranslateDescriptions(oClientInfo);

            return oRH;
        }

        /// <summary>
        /// Builds the SELECT for one page and returns lPage of it, using the reporting page size
        /// from the settings. glGetRptPageCount uses the same page size and WHERE clause, so the
        /// page numbers agree.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string sSQL;
            string sReportView;

            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");

            sSQL = "SELECT ";
            // Besides the ID aliased as EntityPurchaseOrders, the order number is selected only
            // outside the order view, matching the optional "Beleg" header column.
            if (sReportView != "Order")
                sSQL = sSQL + "OrderID AS EntityPurchaseOrders, OrderNumber, ";

            // The display name joins Name1 and Name2 with NULLs treated as empty and leading
            // spaces trimmed. The total price is PriceS plus DiscountS, the same expression that
            // goGetRptGroupFooter sums.
            sSQL = sSQL + "PosNumber, ProductID AS EntityProducts, ProductNumber, LTRIM(ISNULL(Name1,'')+' '+ISNULL(Name2,'')), Quantity, Unit, Price, PriceS+DiscountS As TotalPrice, ";
            if (sReportView != "CostCenter")
                sSQL = sSQL + "CostCenter, ";
            if (sReportView != "CostObjective")
                sSQL = sSQL + "CostObjective, ";
            if (sReportView != "TaxKey")
                sSQL = sSQL + "TaxKey, ";
            if (sReportView != "Expensecode")
                sSQL = sSQL + "Expensecode, ";
            if (sReportView != "Account")
                sSQL = sSQL + "AccountNumber, ";

            // RptGroupValue is the last selected column and holds the ID or key of the grouped
            // dimension. gsGetRptInfoString receives it back as the group parameter, and
            // goGetRptGroupFooter receives it as vntGroupValue.
            if (sReportView == "Order")
                sSQL = sSQL + "OrderID AS RptGroupValue ";
            else if (sReportView == "CostCenter")
                sSQL = sSQL + "CostCenterID AS RptGroupValue ";
            else if (sReportView == "CostObjective")
                sSQL = sSQL + "CostObjectiveID AS RptGroupValue ";
            else if (sReportView == "TaxKey")
                sSQL = sSQL + "TaxKey AS RptGroupValue ";
            else if (sReportView == "Expensecode")
                sSQL = sSQL + "Expensecode AS RptGroupValue ";
            else if (sReportView == "Account")
                sSQL = sSQL + "AccountID AS RptGroupValue ";

            // The WHERE clause comes from msGetClause and the ORDER BY list from getOrder, both
            // built from the same sParams.
            sSQL = sSQL + "FROM vwPurchaseOrderPosFinancialList WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY " + getOrder(oClientInfo, sParams);

            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

            return rs;
        }

        /// <summary>
        /// No overall report footer is produced. The method returns null and leaves sRepeatParam
        /// unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// The page count is a ceiling division of the filtered row count by the page size.
        /// Example: 101 rows at 50 per page gives (101-1)/50+1 = 3, and 100 rows gives 99/50+1 = 2.
        /// With no rows it returns 0, and sInfoText is not touched.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int count = DataMethods.glGetDBCount(oClientInfo, "vwPurchaseOrderPosFinancialList", msGetClause(oClientInfo, sParams));
            if (count > 0) return (count - 1) / lPageSize + 1; else return 0;
        }

        /// <summary>
        /// Sums PriceS+DiscountS over the report filter limited to one group. It then lays the sum
        /// out as a footer row so the label sits under the description and the amount under the
        /// total-price column.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            clsRptFooter oRF;
            string sSQL;
            string sReportView;
            decimal cSum = 0;

            sReportView = XmlFunctions.gsGetXMLText(sParams, "cboReportView", "");

            oRF = new clsRptFooter();

            // The group condition is appended to the shared clause. Example: order view with group
            // value 4711 gives the clause followed by " AND OrderID = 4711". For a view value none
            // of the branches match, cSum stays 0.
            sSQL = msGetClause(oClientInfo, sParams);
            if (sReportView == "Order")
            {
                sSQL = sSQL + " AND OrderID = " + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            else if (sReportView == "CostCenter")
            {
                sSQL = sSQL + " AND CostCenterID = " + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            else if (sReportView == "CostObjective")
            {
                sSQL = sSQL + " AND CostObjectiveID = " + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            else if (sReportView == "TaxKey")
            {
                // Tax keys and expense codes are compared as strings through gsStr2Sql. The
                // ID-based views compare glCInt integers instead.
                sSQL = sSQL + " AND TaxKey = " + vntGroupValue.ToString().gsStr2Sql();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            else if (sReportView == "Expensecode")
            {
                sSQL = sSQL + " AND Expensecode = " + vntGroupValue.ToString().gsStr2Sql();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            else if (sReportView == "Account")
            {
                sSQL = sSQL + " AND AccountID = " + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                cSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS+DiscountS)", "vwPurchaseOrderPosFinancialList", sSQL);
            }
            // The leading empty cell exists only outside the order view, where the header has the
            // extra "Beleg" column. Together with it, the label lands under "Bezeichnung" and the
            // formatted sum under "Gesamtpreis" in both layouts. Example: in the order view the
            // label is cell 3 and the sum cell 7; otherwise they are cells 4 and 8.
            if (sReportView != "Order") oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe") + ":");
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            // The sum is formatted with thousands separators and two decimals.
            oRF.gAddItem(StringFunctions.Format(cSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            // In the order view one empty cell is added at the end instead of at the start.
            if (sReportView == "Order") oRF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);

            return oRF;
        }


    }
}
