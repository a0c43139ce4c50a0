/*
 * Produces an inventory valuation report over the positions of one inventory, grouped by
 * warehouse, comparing book stock and value with counted stock and value per product. msGetClause
 * builds the shared WHERE condition from the XML parameters. The body, both footers and the page
 * count all apply it, each adding the supplier and address joins when cboOrder is
 * tdAddresses.Matchcode. The body query returns raw numbers in HIDDEN columns plus empty text
 * placeholders, then a loop fills the placeholders with formatted values, converts counts to the
 * base unit and stores that base quantity back in tdInventoryPos.BalanceCountBase. The footers sum
 * BalanceCountBase, so their closing totals reflect what the body loop last wrote.
 */
using wfIRpt = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfBPUnit = dorrador.BusinessTasks.Base.ProductUnits;
using wfDTF = dorrador.Sys.Tools.DataTypeFunctions;
using wfData = dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Reporting.StockInventory
{
    /// <summary>
    /// Header, body query and footers each add one extra column when ReportsWithManufacturerNumber
    /// is set, keeping all three aligned.
    /// </summary>
    public class ValuationList : wfIRpt.IRptInterface
    {
        public string gsGetRptCaption(wfData.ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Bewertungsliste");
        }
        // ===========================================================================================
        public string gsGetRptInfoString(wfData.ClientInfo oClientInfo, string sParams, wfIRpt.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sRetValue = "";
            string sWarehouse;

            // For a group title, the warehouse ID is taken from RptGroupValue in sParams and used
            // to look up its description.
            if (nInfoString==wfIRpt.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                sWarehouse = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")).ToString(), "", wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The title is prefixed with the $EntityWarehouses$ marker, and the $PageBreak$
                // marker is appended only when chkNewWarehousePage is "-1".
                sRetValue = "$EntityWarehouses$" + Dictionary.gsTranslate(oClientInfo, "Lager") + ": " + sWarehouse + BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "chkNewWarehousePage") == "-1","$PageBreak$","");
            }

            // Same condition as above: when no inventory is selected (txtInventory missing or 0),
            // the prompt text replaces the warehouse title just built.
            if (nInfoString==wfIRpt.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lInventoryID;

                lInventoryID=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtInventory"));
                if (lInventoryID == 0) return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie eine Inventur aus.");
            }

            // Info strings other than the group title return an empty string.
            return sRetValue;
        }
        // ===========================================================================================
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(wfData.ClientInfo oClientInfo, string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oHeader;

            oHeader=new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();

            // The order of these columns matches the visible columns selected in grsGetRptBody,
            // from ProductNumber to QuantityDifference.
            oHeader.gAddItem("80", "Artikel", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            // With the property set, two manufacturer number columns are shown; the body selects
            // ManufacturerNumber twice to fill them.
            if (mbManufacturerNumber(oClientInfo))
            {
                oHeader.gAddItem("80", "HSt-Nr.", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
                oHeader.gAddItem("80", "HSt-Nr.[2]", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            }
            else oHeader.gAddItem("80", "HSt-Nr.", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oHeader.gAddItem("*", "Kurzbezeichnung", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("120", "Artikelgruppe", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft,"",512);
            oHeader.gAddItem("120", "Variante", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("30", "BME", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("60", "Buchbestand", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Buchwert", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            // The first Gesamt column holds PriceOpenSum (book value total per row), and the
            // second Gesamt holds PriceCloseSum.
            oHeader.gAddItem("60", "Gesamt", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Istbestand", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Istwert", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Gesamt", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Differenz", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("120", "Differenzmenge", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight,"",512);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }
        // ===========================================================================================
        public wfData.Recordset grsGetRptBody(wfData.ClientInfo oClientInfo, string sParams, int lPage)
        {
            wfData.Recordset rsRetValue;
            int lPageSize;
            string sClause, sSelect, sFrom, sOrderByItems, sInnerJoinFilterCondition="";

            // The page size is passed to the paged query, and glGetRptPageCount uses the same
            // setting, so page numbers agree.
            lPageSize=dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder")=="tdAddresses.Matchcode")
            {
                // Bei Sortierung nach Hauptbezug müssen die Zusatztabellen includiert werden
                sInnerJoinFilterCondition = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";
            }

            // RptGroupValue carries the warehouse ID; the same value reaches goGetRptGroupFooter
            // as vntGroupValue and gsGetRptInfoString as the group value.
            sSelect = "tdInventoryPos.WarehouseID AS RptGroupValue, " +
                " tdProducts.ProductID AS EntityProducts, " +
                " tdProducts.ProductNumber, ";
            // Adds the extra ManufacturerNumber column so the query matches the extra header
            // column.
            if (mbManufacturerNumber(oClientInfo)) sSelect += " tdProducts.ManufacturerNumber, ";
            sSelect += " tdProducts.ManufacturerNumber, " +
                " CAST(tdProducts.Matchcode AS VARCHAR(255)) AS Matchcode, tdProductGroups.ProductGroupDesc, " +
                " pv.VariantDesc, " +
                " tdProducts.BaseUnit, " +
                " CAST('' AS VARCHAR(100)) AS BalanceSystem, " +
                " CAST('' AS VARCHAR(100)) AS PriceOpen, " +
                " CAST('' AS VARCHAR(100)) AS PriceOpenSum, " +
                " tdInventoryPos.BalanceSystem AS HIDDENBalanceSystem , " +
                " tdInventoryPos.PriceOpen AS HIDDENPriceOpen, " +
                " CAST('' AS VARCHAR(100)) AS BalanceCount, " +
                " CAST('' AS VARCHAR(100)) AS PriceClose, " +
                " CAST('' AS VARCHAR(100)) AS PriceCloseSum, " +
                " tdInventoryPos.BalanceCount as HIDDENBalanceCount, " +
                " tdInventoryPos.PriceClose AS HIDDENPriceClose, " +
                " CAST(0 AS VARCHAR(100)) AS Difference, " +
                " CAST(0 AS VARCHAR(100)) AS QuantityDifference, " +
                " tdInventoryPos.Unit AS HIDDENSystemUnit, " +
                " ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit, " +
                " BalanceCountBase AS HIDDENBalanceCountBase, tdInventoryPos.PosID AS HiddenPosID ";

            // Inner joins drop positions whose product or warehouse row is missing; variant and
            // product group are optional, so their columns may be NULL.
            sFrom = "tdInventoryPos INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                " LEFT JOIN tdProductVariants pv ON tdInventoryPos.FixVariantID = pv.VariantID " +
                " LEFT JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " +
                sInnerJoinFilterCondition + 
                " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID";

            sClause = msGetClause(oClientInfo, sParams);
            string sOrderParam = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // cboOrder is kept only when it consists of word characters, dots, whitespace, commas
            // and square brackets. For example, "tdProducts.ProductNumber, pv.VariantDesc" passes,
            // while any value containing a quote or semicolon is replaced by an empty string.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderParam ?? "", @"^[\w\.\s,\[\]]*$")) sOrderParam = "";
            // Rows are always ordered by warehouse description first so groups stay together; an
            // accepted cboOrder adds a secondary order within each warehouse.
            sOrderByItems = " tdWarehouses.WarehouseDesc" + (sOrderParam.Trim() == "" ? "" : ", " + sOrderParam);

            rsRetValue = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sFrom, sClause, "", sOrderByItems, wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Walks only the rows of the requested page, turning raw HIDDEN values into display
            // text with four decimals.
            while (!rsRetValue.EOF)
            {
                // BalanceSystem is set first because the Difference calculation below reads it
                // back from this field.
                rsRetValue.get_Fields( "BalanceSystem").Value = rsRetValue.get_Fields("HIDDENBalanceSystem").cValue;
                rsRetValue.get_Fields("PriceOpen").Value = (dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsRetValue.get_Fields("HIDDENPriceOpen").cValue,4));
                // Book value total is PriceOpen times book stock: 10 units at 2.5 give "25.0000"
                // (exact separators depend on gsFormatNumber).
                rsRetValue.get_Fields("PriceOpenSum").Value = (dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsRetValue.get_Fields("HIDDENPriceOpen").cValue * rsRetValue.get_Fields("HIDDENBalanceSystem").cValue,4));
                var quantity = default(decimal);
                // Converts the counted quantity from the inventory unit to the product's base
                // unit; the result arrives through the ref parameter quantity, which starts at 0.
                wfBPUnit.ProductUnit.gbConvertToBaseUnit(oClientInfo, rsRetValue.get_Fields("HIDDENBalanceCount").cValue, rsRetValue.get_Fields("HIDDENInventoryUnit").sValue, rsRetValue.get_Item("EntityProducts").lValue, ref quantity);
                // HIDDENBalanceCount now holds the base-unit quantity, and every later count in
                // this iteration reads that converted value.
                rsRetValue.get_Fields( "HIDDENBalanceCount").Value = quantity;
                // BalanceCountBase is rewritten only when it differs from the fresh conversion,
                // which keeps the footer sums in step with the displayed counts.
                if (rsRetValue.get_Item("HIDDENBalanceCountBase").cValue != quantity)
                {
                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdInventoryPos", "BalanceCountBase=" + dorrador.Sys.Data.Extensions.gs2Sql(quantity), "PosID=" + rsRetValue.get_Item("HiddenPosID").lValue);
                }
                rsRetValue.get_Fields("BalanceCount").Value = (rsRetValue.get_Fields("HIDDENBalanceCount").cValue);
                rsRetValue.get_Fields("PriceClose").Value = (dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsRetValue.get_Fields("HIDDENPriceClose").cValue, 4));
                // Counted value total uses the converted count, so it is in the same unit as
                // BalanceCountBase in the footers.
                rsRetValue.get_Fields("PriceCloseSum").Value = (dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsRetValue.get_Fields("HIDDENPriceClose").cValue * rsRetValue.get_Fields("BalanceCount").cValue, 4));
                // Difference is counted value minus book value: counted 12 at 2.5 (30) minus book
                // 10 at 2.5 (25) gives 5.0000.
                rsRetValue.get_Fields("Difference").Value = (dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber((rsRetValue.get_Fields("HIDDENPriceClose").cValue * rsRetValue.get_Fields("BalanceCount").cValue) - (rsRetValue.get_Fields("HIDDENPriceOpen").cValue * rsRetValue.get_Fields("BalanceSystem").cValue), 4));
                // Quantity difference in base units, unformatted: 12 counted minus 10 booked gives
                // 2.
                rsRetValue.get_Fields("QuantityDifference").Value = (rsRetValue.get_Fields("HIDDENBalanceCount").cValue - rsRetValue.get_Fields("HIDDENBalanceSystem").cValue);
                rsRetValue.MoveNext();
            };

            return rsRetValue;
        }
        // ===========================================================================================
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(wfData.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Report totals over all pages. They use the same clause as the body but are not split
            // by warehouse.
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter;

            wfData.Recordset rsTemp;
            string sClause;
            string sInnerJoinFilterCondition = "";
            
            // BEGIN Exclude Line
            sRepeatParam = "";
            // END Exclude Line

            oFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();

            sClause=msGetClause(oClientInfo, sParams);

            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder") == "tdAddresses.Matchcode")
            {
                // Bei Sortierung nach Hauptbezug müssen die Zusatztabellen includiert werden
                sInnerJoinFilterCondition = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";
            }

            // Sums are computed in SQL over every matching position, independent of the page
            // shown. The count side uses balanceCountbase, which is kept current by grsGetRptBody.
            rsTemp= dorrador.Sys.Data.DataMethods.grsGetDBRecordset( oClientInfo, "sum(balanceSystem * PriceOpen) as SumOpen , sum(balanceCountbase * PriceClose) as SumClose"
                , "tdInventoryPos " +
                " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " +
                sInnerJoinFilterCondition + 
                " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID"
                , sClause, "", "", wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // One label, then empty cells, so SumOpen lands under the first Gesamt column,
            // SumClose under the second Gesamt and their difference under Differenz.
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo,"Summe:"),wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            // Extra empty cell for the extra manufacturer number column, keeping the later totals
            // under the right headers.
            if (mbManufacturerNumber(oClientInfo)) oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumOpen").cValue,4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumClose").cValue,4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            // Total difference is SumClose minus SumOpen: 30 minus 25 gives 5.0000.
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumClose").cValue- rsTemp.get_Item("SumOpen").cValue,4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("",wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);

            return oFooter;
        }
        // ===========================================================================================
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(wfData.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Per-warehouse totals, laid out cell for cell like goGetRptFooter.
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter;

            wfData.Recordset rsTemp;
            string sClause;
            string sInnerJoinFilterCondition = "";

            oFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();

            sClause = msGetClause(oClientInfo, sParams);

            // Restricts the shared clause to the group's warehouse; vntGroupValue is the
            // RptGroupValue (WarehouseID) of the group being closed.
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "tdInventoryPos.WarehouseID=" + dorrador.Sys.Tools.DataTypeFunctions.glCInt(vntGroupValue).ToString());
            
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder") == "tdAddresses.Matchcode")
            {
                // Bei Sortierung nach Hauptbezug müssen die Zusatztabellen includiert werden
                sInnerJoinFilterCondition = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";
            }

            // Same sums as the report footer, limited to one warehouse by the clause above.
            rsTemp = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "sum(balanceSystem * PriceOpen) as SumOpen , sum(balanceCountbase * PriceClose) as SumClose"
                , "tdInventoryPos " +
                " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " +
                sInnerJoinFilterCondition +
                " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID"
                , sClause, "", "", wfData.PublicEnums.wfEnumDataSources.wfDataSourceData);

            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe:"), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            // Keeps the column offset in line with the header when manufacturer numbers are shown.
            if (mbManufacturerNumber(oClientInfo)) oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumOpen").cValue, 4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumClose").cValue, 4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            // Warehouse difference: closing total minus opening total.
            oFooter.gAddItem(dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rsTemp.get_Item("SumClose").cValue - rsTemp.get_Item("SumOpen").cValue, 4), wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRpt.PublicEnums.wfEnumAligns.wfAlignRight);

            return oFooter;
        }
        // ===========================================================================================
        public int glGetRptPageCount(wfData.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sClause;
            string sInnerJoinFilterCondition ="";
            int lRecords, lPageSize;

            // BEGIN Exclude Line
            int iRetValue = 0;
            // END Exclude Line

            sClause= msGetClause(oClientInfo, sParams);

            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder") == "tdAddresses.Matchcode")
            {
                // Bei Sortierung nach Hauptbezug müssen die Zusatztabellen includiert werden
                sInnerJoinFilterCondition = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";
            }

            // Counts positions over the same joins and clause as the body, so the page count
            // matches what grsGetRptBody pages through.
            lRecords= dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdInventoryPos " +
                " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " + 
                sInnerJoinFilterCondition + "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID", sClause,"*");
            if (lRecords>0)
            {
                lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up: 101 positions at page size 50 gives (100 / 50) + 1 = 3 pages; no
                // positions gives 0.
                iRetValue = (lRecords - 1) / lPageSize + 1;
            }

            return iRetValue;
        }
        // ===========================================================================================
        private string msGetClause(wfData.ClientInfo oClientInfo, string sParams)
        {
            // Positions without a counted balance are always excluded; every further condition is
            // ANDed onto this one.
            string sClause = "(tdInventoryPos.BalanceCount IS NOT NULL)", sTemp;
            int lInventoryID;

            // Lager
            sTemp = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'";
            // The template maps each parameter name to a condition where $1 stands for its value,
            // giving an inclusive from/to range on warehouse description.
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            // Artikelnummer
            sTemp = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1'";
            // Inclusive from/to range on product number, compared as text.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            // Artikelgruppe
            var sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");

            if (sProductGroup.bIsNotNullOrEmpty())
            {
                string sTree, sNewClause;
                // Without chkWithSubGroups, only the exact product group matches.
                if (XmlFunctions.gsGetXMLText(sParams, "chkWithSubGroups").bIsNullOrEmpty())
                {
                    sNewClause = "tdProducts.ProductGroup=" + sProductGroup.gs2Sql();
                }
                else
                {
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    // A group with no stored tree value falls back to an exact match, even when
                    // subgroups are requested.
                    if (string.IsNullOrEmpty(sTree))
                        sNewClause = "tdProducts.ProductGroup=" + sProductGroup.gs2Sql();
                    else
                        sNewClause = "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")";
                }
                sClause = sClause.gsClauseAnd(sNewClause);
            }

            // Inventur
            lInventoryID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtInventory"));
            // The inventory filter is always added; a missing txtInventory becomes 0, so the
            // report then lists only positions of inventory 0, and gsGetRptInfoString asks the
            // user to choose an inventory.
            sClause = DataTools.gsClauseAnd(sClause, "tdInventoryPos.InventoryID=" + lInventoryID.ToString());

            return sClause;
        }
        // ===========================================================================================
        private bool mbManufacturerNumber(wfData.ClientInfo oClientInfo)
        {
            // Read on each call, defaulting to false; header, body and both footers check it
            // separately to decide the extra column.
            return dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "ReportsWithManufacturerNumber", false);
        }
        // ===========================================================================================
    }
}
