/*
 * Builds an inventory differences report that lists, per warehouse, each inventory position with
 * its book quantity and value, its counted quantity and value, and the difference between them.
 * The IRptInterface members divide the work. goGetRptHeader adds columns from the same checkbox
 * parameters that grsGetRptBody uses to widen its SQL select list. glGetRptPageCount counts rows
 * over the same join shape and filter, and gsGetRptInfoString writes the title for each warehouse
 * group. The body and the count both take their WHERE text from msGetClause. The body fetches one
 * page, then walks a copy row by row: it blanks repeated product columns, overlays variant or
 * serial number values, and converts quantities to the chosen unit before it recomputes the
 * differences.
 */
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Reporting.StockInventory
{
    /// <summary>
    /// Report implementation with no fields; every method rebuilds what it needs from the XML
    /// parameter string sParams, so the calls share no state.
    /// </summary>
    public class DifferencyList : IRptInterface
    {
        /// <summary>
        /// Returns the caption text from Dictionary.gsTranslate; sParams is not read.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Inventurdifferenzen");
        }

        /// <summary>
        /// Only the group title info string produces text; every other nInfoString value returns an
        /// empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            string functionReturnValue = "";
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lWarehouseID;
                // RptGroupValue holds the warehouse ID, because grsGetRptBody aliases
                // tdInventoryPos.WarehouseID under that name; if the text does not parse, TryParse
                // leaves 0 and the lookup runs with WarehouseID=0.
                int.TryParse(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"), out lWarehouseID);
                string sText = DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID, "", wfEnumDataSources.wfDataSourceData);
                // The title is the $EntityWarehouses$ marker, the "Lager" label, a colon and the
                // warehouse description, and $PageBreak$ is appended only when chkNewWarehousePage
                // is exactly "-1".
                functionReturnValue = "$EntityWarehouses$" + Dictionary.gsTranslate(oClientInfo, "Lager") + ": " + sText + BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "chkNewWarehousePage") == "-1", "$PageBreak$", "");
                return functionReturnValue;
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Column set depends on the same chkShowBalanceSystem and chkShowBalanceCount flags that
        /// grsGetRptBody uses to add its SQL columns, so both methods must test the same
        /// parameters.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            oHeader.gAddItem("80", "Artikel", wfEnumAligns.wfAlignLeft);
            // The width "*" is used only for the short description column; all other columns get
            // fixed numeric widths.
            oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("80", "HSt-Nr.", wfEnumAligns.wfAlignLeft, "", 512);
            oHeader.gAddItem("120", "Artikelgruppe", wfEnumAligns.wfAlignLeft, "", 512);
            // Book quantity, book value and book sum columns appear only when the parameter text
            // is exactly "-1".
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem") == "-1")
            {
                oHeader.gAddItem("60", "Buchbestand", wfEnumAligns.wfAlignRight);
                oHeader.gAddItem("60", "Buchwert", wfEnumAligns.wfAlignRight);
                oHeader.gAddItem("60", "Summe", wfEnumAligns.wfAlignRight);
            }
            // Counted quantity, value and sum columns follow the same "-1" rule as the book
            // columns above.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceCount") == "-1")
            {
                oHeader.gAddItem("60", "Istbestand", wfEnumAligns.wfAlignRight);
                oHeader.gAddItem("60", "Istwert", wfEnumAligns.wfAlignRight);
                oHeader.gAddItem("60", "Summe", wfEnumAligns.wfAlignRight);
            }
            oHeader.gAddItem("60", "Differenz", wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("60", "Differenzwert", wfEnumAligns.wfAlignRight);
            oHeader.gAddItem("50", "ME", wfEnumAligns.wfAlignLeft);

            // Runs after all items are added, so every description set above passes through
            // gbTranslateDescriptions.
            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }

        /// <summary>
        /// Returns one page (lPage) of report rows: it builds a select list and join text from the
        /// parameters, fetches the page, copies it, and then rewrites display and difference
        /// columns row by row.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int nPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Matchcode is the product matchcode cast to VARCHAR(255); when FixVariantID is
            // nonzero it is followed by " : " and the fix variant description, or by an empty
            // string if there is none.
            string sQuery = "tdInventoryPos.WarehouseID AS RptGroupValue,  tdProducts.ProductID AS EntityProducts,  tdProducts.ProductNumber,  CAST(tdProducts.Matchcode AS VARCHAR(255)) + CASE FixVariantID when 0 then '' else ' : ' + ISNULL(FixVariants.VariantDesc,'') end  AS Matchcode, tdProducts.ManufacturerNumber,  tdProductGroups.ProductGroupDesc, ";

            string sAddQuery = "";
            string sClause = "";
            string sTables = " tdInventoryPos ";
            string sJoin = "";
            string sVariantJoin = "";
            string sOrder = "";
            string sUnit = "";
            // Start at -1 so the first row never matches the "same product as previous row" test
            // in the loop.
            int lLastProduct = -1;
            int lLastWarehouse = -1;
            int lLastFixVariant = -1;
            bool bVariant = false;
            bool bSerial = false;
            bool bShowBalanceSystem = false;
            bool bShowBalanceCount = false;
            bool bOnlyDifferences = false;
            // Receives the output of each ProductUnit conversion through its ref parameter and is
            // reused for every conversion.
            decimal dQuantity = 0;


            if (XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem") == "-1")
            {
                // Book value is BalanceSystem times PriceOpen with nulls taken as 0, so for 10
                // units at 2.50 BalanceSystemSum is 25.
                sAddQuery = sAddQuery + " tdInventoryPos.BalanceSystem, tdInventoryPos.PriceOpen, ISNULL(tdInventoryPos.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0) AS BalanceSystemSum,";
                bShowBalanceSystem = true;
            }
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceCount") == "-1")
            {
                // The counted price falls back from PriceClose to AverageValue to PriceOpen; with
                // PriceClose null, AverageValue 4 and a count of 3, BalanceCountSum is 12.
                sAddQuery = sAddQuery + " tdInventoryPos.BalanceCount, COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen), ISNULL(tdInventoryPos.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0) AS BalanceCountSum,";
                bShowBalanceCount = true;
            }
            // Supplier and address tables are joined only when the order is by address matchcode,
            // because only that sort needs tdAddresses.
            if (XmlFunctions.gsGetXMLText(sParams, "cboOrder") == "tdAddresses.Matchcode")
                sJoin = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID  LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";
            // Showing serials also turns on variant mode, since the serial joins hang off
            // tdInventoryPosVariant.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowVariants") == "-1" | XmlFunctions.gsGetXMLText(sParams, "chkShowSerials") == "-1")
            {
                bVariant = true;
                // Per-variant working columns use the variant's own quantities but the position's
                // prices; for example, a variant count of 7 against a book quantity of 10 gives
                // HIDDENDifferenceVNT -3.
                sAddQuery = sAddQuery + " tdProductVariants.VariantDesc AS HIDDENVariant,  tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceSystemVNT,  ISNULL(tdInventoryPosVariant.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0) AS HIDDENBalanceSystemSumVNT,  tdInventoryPosVariant.BalanceCount AS HIDDENBalanceCountVNT,  ISNULL(tdInventoryPosVariant.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0) AS HIDDENBalanceCountSumVNT,  (ISNULL(tdInventoryPosVariant.BalanceCount,0) - ISNULL(tdInventoryPosVariant.BalanceSystem,0)) as HIDDENDifferenceVNT,  (ISNULL(tdInventoryPosVariant.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0)) - (ISNULL(tdInventoryPosVariant.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0)) as HIDDENDifferenceValueVNT, ";
                // Opens a nested join without its ON clause; the matching ON is appended further
                // down, after any serial join text.
                sVariantJoin = sVariantJoin + " left JOIN tdInventoryPosVariant  left JOIN tdProductVariants  ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowSerials") == "-1")
                {
                    bSerial = true;
                    sAddQuery = sAddQuery + " tdSerialNumbers.SerialNumber AS HIDDENSerial,  tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSystemSerial,  ISNULL(tdInventoryPosSerialNumbers.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0) AS HIDDENBalanceSystemSumSerial,  tdInventoryPosSerialNumbers.BalanceCount AS HIDDENBalanceCountSerial,  ISNULL(tdInventoryPosSerialNumbers.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0) AS HIDDENBalanceCountSumSerial,  (ISNULL(tdInventoryPosSerialNumbers.BalanceCount,0) - ISNULL(tdInventoryPosSerialNumbers.BalanceSystem,0)) as HIDDENDifferenceSerial,  (ISNULL(tdInventoryPosSerialNumbers.BalanceCount,0) * COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen)) - (ISNULL(tdInventoryPosSerialNumbers.BalanceSystem,0) * tdInventoryPos.PriceOpen) as HIDDENDifferenceValueSerial, ";

                    // Serial rows are matched to the variant row by PosID and PosVariantID, and
                    // the serial's VariantID must equal the variant's.
                    sVariantJoin = sVariantJoin + " LEFT JOIN tdInventoryPosSerialNumbers LEFT JOIN tdSerialNumbers  ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup  ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID  AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID  AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID";
                    // Serial number becomes the last sort key, appended after the group and user
                    // order built below.
                    sOrder = ",HIDDENSerial";
                }

                // Closes the tdInventoryPosVariant join opened above; it must come after the
                // serial text so that SQL binds the inner serial ON clauses first.
                sVariantJoin = sVariantJoin + " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID ";

                // restrict to relevant ProductIDs because PosIDs are not uinque
                if (bSerial)
                    sVariantJoin = sVariantJoin + " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)";
            }

            // The matching row filter for this option is built in msGetClause from the same
            // parameter.
            bOnlyDifferences =DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowOnlyDifferences"));

            // Difference, DifferenceValue and Unit are typed placeholders the loop overwrites; the
            // HIDDEN columns are the raw totals and units the loop reads, and HIDDENInventoryUnit
            // falls back from InventoryUnit to Unit.
            sQuery = sQuery + sAddQuery + " CAST(0 AS MONEY) AS Difference,  CAST(0 AS MONEY) AS DifferenceValue,  CAST('' AS VARCHAR(50)) AS Unit,  ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit,  tdInventoryPos.Unit AS HIDDENSystemUnit, tdInventoryPos.InventoryUnit AS HIDDENCountUnit, FixVariantID AS HIDDENFixVariantID,  tdInventoryPos.BalanceSystem as HIDDENBalanceSystem,  ISNULL(tdInventoryPos.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0) AS HIDDENBalanceSystemSum,  tdInventoryPos.BalanceCount AS HIDDENBalanceCount,  ISNULL(tdInventoryPos.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0) AS HIDDENBalanceCountSum,  tdProductGroups.ProductGroupName as HIDDENProductGroupName, WarehouseDesc as HIDDENWarehouseDesc, (ISNULL(tdInventoryPos.BalanceCount,0) * COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen)) - (ISNULL(tdInventoryPos.BalanceSystem * tdInventoryPos.PriceOpen,0)) as HIDDENDifferenceValue,  ISNULL(tdInventoryPos.BalanceCount,0) - tdInventoryPos.BalanceSystem as HIDDENDifference,  ISNULL(FixVariants.VariantDesc,'') as HIDDENVariantDesc";

            // The variant join text sits directly after tdInventoryPos, and sJoin sits inside the
            // tdProducts nested join, before its ON clause, so the supplier tables hang off
            // tdProducts.
            sTables = sTables + sVariantJoin + " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID  INNER JOIN tdInventory ON tdInventoryPos.InventoryID = tdInventory.InventoryID  INNER JOIN tdProducts  LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " + sJoin + " ON tdInventoryPos.ProductID = tdProducts.ProductID  LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID";

            sClause = msGetClause(oClientInfo, sParams);
            string sOrderParam = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // Any order text containing characters other than word characters, dots, whitespace,
            // commas or square brackets is dropped, leaving the sort on the group value alone.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderParam ?? "", @"^[\w\.\s,\[\]]*$")) sOrderParam = "";
            // Rows are always sorted first by warehouse; for example, cboOrder "ProductNumber"
            // with serials shown gives " RptGroupValue, ProductNumber,HIDDENSerial".
            sOrder = " RptGroupValue" + (sOrderParam.Trim() == "" ? "" : ", " + sOrderParam) + sOrder;

            // tdProductVariants is joined only in variant mode, so a variant sort key is removed
            // otherwise, for example "ProductNumber,tdProductVariants.VariantDesc" becomes
            // "ProductNumber".
            if (!bVariant)
                sOrder = StringFunctions.Replace(sOrder, ",tdProductVariants.VariantDesc", "", true);

            Recordset rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, nPageSize, sQuery, sTables, sClause, "", sOrder, wfEnumDataSources.wfDataSourceData);
            // The loop writes only into the copy rsResult; this method does not modify rs after
            // fetching it.
            Recordset rsResult = DataTools.grsCopyRecordset(rs);

            while (!rsResult.EOF)
            {
                // conversion from base- to balance/inventory-unit -------------------
                sUnit = BasicFunctions.IIf(!DataTypeFunctions.IsDBNull(rsResult.get_Fields("HIDDEN" + XmlFunctions.gsGetXMLText(sParams, "cboUnitType")).Value), rsResult.get_Fields("HIDDEN" + XmlFunctions.gsGetXMLText(sParams, "cboUnitType")).sValue, "");

                // Compares only with the previous row, so blanking groups the rows of one product,
                // fix variant and warehouse only when the sort places them next to each other.
                if (rsResult.get_Fields("EntityProducts").lValue == lLastProduct && lLastFixVariant == rsResult.get_Fields("HIDDENFixVariantID").lValue && lLastWarehouse == rsResult.get_Fields("RptGroupValue").lValue)
                {
                    // A repeat row keeps its figures but shows product ID 0 and an empty number,
                    // with the fix variant text in variant mode and otherwise an empty matchcode.
                    rsResult.get_Fields("EntityProducts").Value = 0;
                    rsResult.get_Fields("ProductNumber").Value = "";
                    if (bVariant)
                        rsResult.get_Fields("Matchcode").Value = rsResult.get_Fields("HIDDENVariantDesc").sValue;
                    else
                        rsResult.get_Fields("Matchcode").Value = "";
                }
                else
                {
                    if (lLastWarehouse == rsResult.get_Fields("RptGroupValue").lValue)
                    {
                        if (rsResult.get_Fields("EntityProducts").lValue == lLastProduct && lLastFixVariant == rsResult.get_Fields("HIDDENFixVariantID").lValue)
                        {
                            rsResult.get_Fields("EntityProducts").Value = 0;
                            rsResult.get_Fields("ProductNumber").Value = "";
                            rsResult.get_Fields("Matchcode").Value = rsResult.get_Fields("HIDDENVariantDesc").sValue;
                        }
                    }

                    // Remembers the product and fix variant only when a new group starts;
                    // lLastProduct therefore still holds the real product ID after EntityProducts
                    // is blanked to 0, and the unit conversions below rely on that.
                    lLastProduct = rsResult.get_Fields("EntityProducts").lValue;
                    lLastFixVariant = rsResult.get_Fields("HIDDENFixVariantID").lValue;
                }

                if (bVariant)
                {
                    // A row that carries a variant replaces the position totals with that
                    // variant's totals in the visible and HIDDEN columns.
                    if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("HIDDENVariant").Value))
                    {
                        rsResult.get_Fields("HIDDENBalanceSystem").Value = rsResult.get_Fields("HIDDENBalanceSystemVNT").Value;
                        rsResult.get_Fields("Difference").Value = rsResult.get_Fields("HIDDENDifferenceVNT").Value;
                        rsResult.get_Fields("DifferenceValue").Value = rsResult.get_Fields("HIDDENDifferenceValueVNT").Value;

                        if (bShowBalanceSystem)
                        {
                            rsResult.get_Fields("BalanceSystem").Value = rsResult.get_Fields("HIDDENBalanceSystemVNT").Value;
                            rsResult.get_Fields("BalanceSystemSum").Value = rsResult.get_Fields("HIDDENBalanceSystemSumVNT").Value;
                        }
                        rsResult.get_Fields("HiddenBalanceSystem").Value = rsResult.get_Fields("HIDDENBalanceSystemVNT").Value;
                        rsResult.get_Fields("HiddenBalanceSystemSum").Value = rsResult.get_Fields("HIDDENBalanceSystemSumVNT").Value;

                        if (bShowBalanceCount)
                        {
                            rsResult.get_Fields("BalanceCount").Value = rsResult.get_Fields("HIDDENBalanceCountVNT").Value;
                            rsResult.get_Fields("BalanceCountSum").Value = rsResult.get_Fields("HIDDENBalanceCountSumVNT").Value;
                        }
                        rsResult.get_Fields("HiddenBalanceCount").Value = rsResult.get_Fields("HIDDENBalanceCountVNT").Value;
                        rsResult.get_Fields("HiddenBalanceCountSum").Value = rsResult.get_Fields("HIDDENBalanceCountSumVNT").Value;

                        // Variantenkürzel an Text hintenanhängen
                        rsResult.get_Fields("Matchcode").Value = rsResult.get_Fields("Matchcode").sValue + BasicFunctions.IIf(rsResult.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty(), " - ", "") + Dictionary.gsTranslate(oClientInfo, "Variante") + ": " + rsResult.get_Fields("HIDDENVariant").sValue;
                    }
                    if (bSerial)
                    {
                        // Serial values are applied after variant values, so on a row that has
                        // both, the serial figures win.
                        if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("HIDDENSerial").Value))
                        {
                            rsResult.get_Fields("HIDDENBalanceSystem").Value = rsResult.get_Fields("HIDDENBalanceSystemSerial").Value;
                            rsResult.get_Fields("HIDDENBalanceCount").Value = rsResult.get_Fields("HIDDENBalanceCountSerial").Value;
                            rsResult.get_Fields("Difference").Value = rsResult.get_Fields("HIDDENDifferenceSerial").Value;
                            rsResult.get_Fields("DifferenceValue").Value = rsResult.get_Fields("HIDDENDifferenceValueSerial").Value;
                            rsResult.get_Fields("HIDDENBalanceSystemSum").Value = rsResult.get_Fields("HIDDENBalanceSystemSumSerial").Value;
                            rsResult.get_Fields("HIDDENBalanceCountSum").Value = rsResult.get_Fields("HIDDENBalanceCountSumSerial").Value;

                            if (bShowBalanceSystem)
                            {
                                rsResult.get_Fields("BalanceSystem").Value = rsResult.get_Fields("HIDDENBalanceSystemSerial").Value;
                                rsResult.get_Fields("BalanceSystemSum").Value = rsResult.get_Fields("HIDDENBalanceSystemSumSerial").Value;
                            }

                            if (bShowBalanceCount)
                            {
                                rsResult.get_Fields("BalanceCount").Value = rsResult.get_Fields("HIDDENBalanceCountSerial").Value;
                                rsResult.get_Fields("BalanceCountSum").Value = rsResult.get_Fields("HIDDENBalanceCountSumSerial").Value;
                            }

                            rsResult.get_Fields("Matchcode").Value = rsResult.get_Fields("Matchcode").sValue + BasicFunctions.IIf(rsResult.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty(), " - ", "") + Dictionary.gsTranslate(oClientInfo, "Seriennummer") + ": " + rsResult.get_Fields("HIDDENSerial").sValue;
                        }
                    }
                }

                // Einheiten immer zurückwandeln, auch wenn Anzeige per Basis/Lager/Einkauf läuft
                ProductUnit.gbConvertUnitToUnit(oClientInfo, rsResult.get_Fields("HiddenBalanceCount").cValue, BasicFunctions.IIf(!DataTypeFunctions.IsDBNull(rsResult.get_Fields("HIDDENInventoryUnit").Value), rsResult.get_Fields("HIDDENInventoryUnit").sValue, sUnit), lLastProduct, ref dQuantity, "", sUnit);
                rsResult.get_Fields("HIDDENBalanceCount").Value = dQuantity;
                if (bShowBalanceCount)
                    rsResult.get_Fields("BalanceCount").Value = dQuantity;
                // The book quantity is converted from the position's system unit into the same
                // target unit, so both quantities are compared in one unit.
                ProductUnit.gbConvertUnitToUnit(oClientInfo, rsResult.get_Fields("HIDDENBalanceSystem").cValue, rsResult.get_Fields("HIDDENSystemUnit").sValue, lLastProduct, ref dQuantity, "", sUnit);
                rsResult.get_Fields("HIDDENBalanceSystem").Value = dQuantity;
                if (bShowBalanceSystem)
                    rsResult.get_Fields("BalanceSystem").Value = dQuantity;

                // The counted value is converted only when a count unit is set and differs from
                // the system unit; if the units are equal, HIDDENBalanceCountSum is left as
                // fetched.
                if (rsResult.get_Item("HIDDENCountUnit").sValue.bIsNotNullOrEmpty() && rsResult.get_Item("HIDDENCountUnit").sValue != rsResult.get_Item("HIDDENSystemUnit").sValue)
                {
                    string sSourceUnit = "";
                    // Both are filled through the ref parameters of gbConvertToBaseUnit and are
                    // not read afterwards.
                    decimal dConversionCoefficient = default;
                    int nConversionMode = 4;

                    ProductUnit.gbConvertToBaseUnit(oClientInfo, rsResult.get_Item("HIDDENBalanceCountSum").cValue, rsResult.get_Item("HIDDENCountUnit").sValue, lLastProduct, ref dQuantity, ref sSourceUnit, ref dConversionCoefficient, ref nConversionMode, true);
                    rsResult.get_Fields("HIDDENBalanceCountSum").Value = dQuantity;

                    if (bShowBalanceCount)
                        rsResult.get_Fields("BalanceCountSum").Value = dQuantity;
                }

                // Final differences come from the converted HIDDEN values and override any earlier
                // Difference; for example, a count of 8 against a book quantity of 10 gives -2,
                // and sums of 40 and 50 give -10.
                rsResult.get_Fields("Difference").Value = rsResult.get_Fields("HIDDENBalanceCount").cValue - rsResult.get_Fields("HIDDENBalanceSystem").cValue;
                rsResult.get_Fields("DifferenceValue").Value = rsResult.get_Fields("HIDDENBalanceCountSum").cValue - rsResult.get_Fields("HIDDENBalanceSystemSum").cValue;
                // Updated only after this row is finished, so the next row compares against this
                // row's warehouse.
                lLastWarehouse = rsResult.get_Fields("RptGroupValue").lValue;

                // Records the target unit used for this row's converted quantities.
                rsResult.get_Fields("Unit").Value = sUnit;

                rsResult.MoveNext();
            }

            return rsResult;
        }

        /// <summary>
        /// Supplies no report footer and returns null; sRepeatParam is not changed.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Supplies no group footer for any warehouse group; returns null.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts rows over the same table shape and msGetClause filter as grsGetRptBody, without a
        /// select list, and turns the count into a page count.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sAddTables = "";
            string sTables;
            int lCount;
            int nPageSize;
            string sClause = msGetClause(oClientInfo, sParams);
            bool bSerial = false;

            // Builds the same nested variant and serial join text as the body so that the count
            // sees the same row multiplication.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowVariants") == "-1" | XmlFunctions.gsGetXMLText(sParams, "chkShowSerials") == "-1")
            {
                sAddTables = sAddTables + " left JOIN tdInventoryPosVariant  left JOIN tdProductVariants  ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowSerials") == "-1")
                {
                    bSerial = true;
                    sAddTables = sAddTables + " LEFT JOIN tdInventoryPosSerialNumbers LEFT JOIN tdSerialNumbers  ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup  ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID  AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID  AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID";
                }

                sAddTables = sAddTables + " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID ";

                // restrict to relevant ProductIDs because PosIDs are not uinque
                if (bSerial)
                    sAddTables = sAddTables + " AND tdInventoryPos.ProductID = tdSerialNumbers.ProductID ";

            }
            sTables = "tdInventoryPos " + sAddTables + " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID  INNER JOIN tdInventory ON tdInventoryPos.InventoryID = tdInventory.InventoryID  INNER JOIN tdProducts  LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName  ON tdInventoryPos.ProductID = tdProducts.ProductID  LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID";

            // Counts every row the joins produce, so each variant or serial row adds to the total,
            // matching the rows the body pages through.
            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
            {
                nPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

                // Ceiling division: 101 rows at a page size of 50 give 100 / 50 + 1 = 3 pages, and
                // exactly 100 rows give 99 / 50 + 1 = 2.
                return (lCount - 1) / nPageSize + 1;
            }
            else
                return 0;
        }

        /// <summary>
        /// Builds the WHERE text that grsGetRptBody and glGetRptPageCount both use; each condition
        /// is ANDed onto sClause in turn, so the filters are cumulative.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sConstClause = "";
            string sProductGroup = "";
            string sDate;
            bool bOnlyDifferences = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowOnlyDifferences"));

            // Each entry pairs a parameter name with a condition template holding $1, and the
            // entries are separated by semicolons; here they give the warehouse description range.
            sConstClause = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sConstClause, sParams));

            // Product number range, built in the same template form as the warehouse range.
            sConstClause = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sConstClause, sParams));

            // The inventory ID is written into the template without quotes, unlike the two ranges
            // above.
            sConstClause = "txtInventory:tdInventoryPos.InventoryID=$1";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sConstClause, sParams));

            sDate = XmlFunctions.gsGetXMLText(sParams, "txtCloseDateFrom");
            // The third argument carries the IsDate result for the date text.
            sClause = DataTools.gsClauseAnd(sClause, "tdInventory.CloseDate>=" + DataTools.gsDate2Sql(sDate), DataTypeFunctions.IsDate(sDate));
            sDate = XmlFunctions.gsGetXMLText(sParams, "txtCloseDateTo");
            sClause = DataTools.gsClauseAnd(sClause, "tdInventory.CloseDate<=" + DataTools.gsDate2Sql(sDate), DataTypeFunctions.IsDate(sDate));

            sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // An empty chkSubProductGroups gives an exact group match; any other text switches
                // to the group tree lookup.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // Reads the selected group's ProductGroupTree and matches every group whose
                    // tree starts with it; for example, tree "A.B" becomes LIKE 'A.B%'.
                    string sSubGroups = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                    // When the tree value is empty, only the selected group itself is matched.
                    if (sSubGroups.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sSubGroups + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + DataTools.gsStr2Sql(sProductGroup));
                }
            }

            if (bOnlyDifferences)
            {
                // Keeps rows whose quantities differ or whose values differ; for example, 10 and
                // 10 units priced 2 open and 2.5 close give 20 against 25, so the row stays.
                string sCondition = "ISNULL(tdInventoryPos.BalanceSystem,0) <> ISNULL(tdInventoryPos.BalanceCount,0)";
                sCondition = DataTools.gsClauseOr(sCondition, "ISNULL(tdInventoryPos.BalanceSystem,0) * ISNULL(tdInventoryPos.PriceOpen,0) <> ISNULL(tdInventoryPos.BalanceCount,0) * ISNULL(COALESCE(tdInventoryPos.PriceClose, tdInventoryPos.AverageValue,tdInventoryPos.PriceOpen),0)");
                sCondition = "(" + sCondition + ")";
                sClause = DataTools.gsClauseAnd(sClause, sCondition);
            }

            return sClause;
        }
    }
}
