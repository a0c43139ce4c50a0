/*
 * Builds a stock-count protocol report for one inventory through the reporting interface: a
 * caption, info strings, a column header, a paged body, a page count, and no footers. Every method
 * reads its options from the XML string sParams. The private msGetClause builds the shared WHERE
 * filter, and it returns a filter that matches nothing when no inventory is chosen. grsGetRptBody
 * and glGetRptPageCount build matching joins from the same checkboxes, so the page count and the
 * pages agree. The body then walks each fetched row to blank repeated products, apply variant and
 * serial quantities, and convert both balances into the chosen unit.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Reporting.StockInventory
{
    /// <summary>
    /// Report provider for the counting protocol of one inventory, selected by the txtInventory
    /// parameter; checkbox parameters count as set only when their text is exactly "-1".
    /// </summary>
    public class CountingProtocol : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Caption text: the translated title, then the inventory description, then the inventory
        /// memo on a new line, both read from tdInventory by the parsed ID.
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sResult;

            // glCInt turns the txtInventory text into an integer, so the ID is concatenated into
            // the lookup conditions as a number.
            int lInventoryID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtInventory", ""));
            string sInventoryDesc = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "InventoryDesc", "tdInventory", "InventoryID=" + lInventoryID.ToString());
            string sMemo = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Memo", "tdInventory", "InventoryID=" + lInventoryID.ToString());

            sResult = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Erfassungsprotokoll Inventur") + " " + sInventoryDesc + "<br>" + sMemo;

            return sResult;
        }
        /// <summary>
        /// For the group title this returns the warehouse heading. For any other info string it
        /// returns a translated prompt when no inventory is chosen, and an empty string otherwise.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sResult = "";
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue holds the WarehouseID of the current group, because the body query
                // aliases tdInventoryPos.WarehouseID as RptGroupValue.
                string sWarehouse= dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" +
                              dorrador.Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString());
                // The heading starts with the $EntityWarehouses$ marker, and $PageBreak$ is
                // appended only when chkNewWarehousePage is "-1", so each warehouse then starts on
                // a new page.
                sResult = "$EntityWarehouses$" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lager") + ": "+ sWarehouse + 
                  dorrador.Sys.Tools.BasicFunctions.IIf( dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkNewWarehousePage", "") == "-1","$PageBreak$","");
            }
            else
            {
                int lInventoryId = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtInventory", ""));
                if (lInventoryId == 0) return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie die Inventur aus");
            }

            return sResult;
        }
        /// <summary>
        /// Defines the visible columns: widths in the first argument, "*" for the column that takes
        /// the remaining space, and German captions that are translated at the end.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oClsRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();

            oClsRptHeader.gAddItem("80", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oClsRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oClsRptHeader.gAddItem("80", "HSt-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            // Added under the same chkShowBalanceSystem test that puts BalanceSystem into the body
            // fields, so the header columns stay in step with the body columns.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
                oClsRptHeader.gAddItem("60", "Buchbestand", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oClsRptHeader.gAddItem("60", "Istbestand", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oClsRptHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oClsRptHeader.gAddItem("120", "Erfasst durch", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oClsRptHeader.gAddItem("120", "Erfasst am", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            // Both value columns show at least two and at most four decimals through the "0.00##"
            // format.
            var oclsRptHeaderItem = oClsRptHeader.goAddItem("120", "Buchwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight,  "", 0); oclsRptHeaderItem.sNumberFormat = "0.00##";
            oclsRptHeaderItem= oClsRptHeader.goAddItem("120", "Erfasster Wert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); oclsRptHeaderItem.sNumberFormat = "0.00##";

            //Kanale zum programmieren...
            dorrador.Sys.Tools.DynamicObject oParams = new dorrador.Sys.Tools.DynamicObject();
            oParams.set_Prop("Params", sParams);
            oParams.set_Prop("Header", oClsRptHeader);
            string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // Handlers of the GetReportHeader event get the params and the header object and may
            // change the columns before the translation step below.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oParams);

            // Translation runs after the event, so captions added by handlers are translated as
            // well.
            oClsRptHeader.gbTranslateDescriptions(oClientInfo);

            return oClsRptHeader;
        }
        /// <summary>
        /// Returns one page of rows. The SQL is assembled from the options, handlers may rewrite
        /// it, one page is fetched, and then each row is reworked in place. The "last" trackers are
        /// locals, so blanking repeated products restarts on every page.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oDbRecordsetTemp, oDbRecordsetResult;
            int lPageSize;
            int lLastProduct = 0;
            int lLastvariant = 0;
            int lLastGroupValue = 0;
            string sUnit;
            string sFields = "";
            string sTables = "";
            string sClause = "";
            string sOrder = "";
            string sJoin = "";
            string sJoin2 = "";
            string sFields2 = "";
            bool bShowSerials = false;
            bool bShowVariants = false;
            bool bShowSystemBalance = false;
            decimal fResultQuantity;
            fResultQuantity = 0;

            // Adds the system balance as a visible column. The loop below overwrites it with the
            // converted value.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
            {
                sFields2 += " tdInventoryPos.BalanceSystem,";
                bShowSystemBalance = true;
            }

            // The supplier and address tables are joined only when sorting by
            // tdAddresses.Matchcode, so that the ORDER BY column exists in the query.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "") == "tdAddresses.Matchcode") sJoin = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " +
                                                                                                                         " LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";

            // The serial option forces the variant joins too, because serial rows are reached
            // through tdInventoryPosVariant.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowVariants", "") == "-1" || dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1")
            {
                bShowVariants = true;
                // The per-variant description and balances come in as HIDDEN columns. The loop
                // copies them into the visible columns when a variant exists.
                sFields2 += " tdProductVariants.VariantDesc AS HIDDENVariant, " + " tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT, " + " tdInventoryPosVariant.BalanceCount AS HIDDENBCountVNT, ";
                // This uses nested join syntax: the ON clauses are appended later, and each ON
                // closes the innermost join still open. This ON belongs to tdProductVariants.
                sJoin2 += " left JOIN tdInventoryPosVariant  left JOIN tdProductVariants " + " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";

                if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1")
                {
                    bShowSerials = true;
                    sFields2 += " tdSerialNumbers.SerialNumber AS HIDDENSerial, " + " tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial, " + " tdInventoryPosSerialNumbers.BalanceCount AS HIDDENBCountSerial, ";
                    // The serial joins nest inside the variant join. Their ON clauses close
                    // tdSerialNumbers first and then tdInventoryPosSerialNumbers, matching serials
                    // by position, position variant and variant.
                    sJoin2 += " LEFT JOIN tdInventoryPosSerialNumbers " + " LEFT JOIN tdSerialNumbers " + " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " +
                           " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " + " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " +
                           " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID";
                }
                // Appended last because it closes the outermost tdInventoryPosVariant join, after
                // any serial joins nested inside it.
                sJoin2 += " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID ";
                // Serial rows must belong to the position's product. The IS NULL alternative keeps
                // rows that have no serial number.
                if (bShowSerials) sJoin2 += " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)";
            }

            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Unit is selected as an empty VARCHAR(50) placeholder and filled per row in the loop.
            // Matchcode gets " : " and the fixed variant description appended when FixVariantID is
            // not 0.
            sFields = "tdInventoryPos.WarehouseID AS RptGroupValue, " +
                     " tdProducts.ProductID AS EntityProducts, " +
                     " tdProducts.ProductNumber, " +
                     " CAST(tdProducts.Matchcode AS VARCHAR(255)) + CASE FixVariantID when 0 then '' else ' : ' + ISNULL(FixVariants.VariantDesc,'') end  AS Matchcode, " +
                     " tdProducts.ManufacturerNumber, " + sFields2 +
                     " tdInventoryPos.BalanceCount, " + " CAST('' AS VARCHAR(50)) AS Unit, " + " du.UserName, " + " tdInventoryPos.CountDate, " +
                     " tdInventoryPos.PriceOpen, " + " tdInventoryPos.AverageValue, " + " ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit, " +
                     " tdInventoryPos.Unit AS HIDDENSystemUnit,"  +
                     " FixVariantID AS HIDDENFixVariantID, " + " tdInventoryPos.BalanceSystem as HIDDENBalanceSystem, " + " tdProductGroups.ProductGroupName as HIDDENProductGroupName, "+
                     " WarehouseDesc as HIDDENWarehouseDesc, "+
                     " ISNULL(FixVariants.VariantDesc,'') as HIDDENVariantDesc" ;


            // Apart from the tsDatabaseUsers join, this mirrors the FROM clause in
            // glGetRptPageCount. A join change that adds or drops rows has to be made in both
            // places, or the page count will not fit the pages.
            sTables = "tdInventoryPos " + sJoin2 + 
                      " INNER JOIN tdWarehouses " + " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " + 
                      " LEFT JOIN tsDatabaseUsers du ON du.UserInitials = tdInventoryPos.CountUser " +   
                      " INNER JOIN tdProducts " +
                      " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " + sJoin + 
                      " ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                      " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID";
            sClause = msGetClause(oClientInfo, sParams);
            string sOrderParam = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text is kept only if it consists of letters, digits, underscore, dot, comma
            // and whitespace. Anything else drops it, and sorting falls back to the warehouse
            // alone.
            if (!Regex.IsMatch(sOrderParam, @"^[A-Za-z0-9_.,\s]*$")) sOrderParam = "";
            // Rows are always sorted by warehouse first, so each group is contiguous. For example,
            // "tdProducts.ProductNumber" gives " RptGroupValue, tdProducts.ProductNumber".
            sOrder = " RptGroupValue" + (sOrderParam.Trim() == "" ? "" : ", " + sOrderParam);
            // Without the variant option tdProductVariants is not joined (only its FixVariants
            // alias), so a sort on tdProductVariants.VariantDesc is removed in both comma
            // spellings.
            if (!bShowVariants) sOrder = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Tools.StringFunctions.Replace(sOrder, ", tdProductVariants.VariantDesc", "", true), ",tdProductVariants.VariantDesc", "", true);

            dorrador.Sys.Tools.DynamicObject oVars = new dorrador.Sys.Tools.DynamicObject();
            string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            oVars.set_Prop("Params", sParams);
            oVars.set_Prop("Fields", sFields);
            oVars.set_Prop("Tables", sTables);
            oVars.set_Prop("Clause", sClause);
            oVars.set_Prop("Order", sOrder);
            // Handlers of GetReportBody may rewrite the fields, tables, clause and order. The four
            // values are read back below and used for the query.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oVars);
            sFields = oVars.get_sProp("Fields", "");
            sTables = oVars.get_sProp("Tables", "");
            sClause = oVars.get_sProp("Clause", "");
            sOrder = oVars.get_sProp("Order", "");

            // Fetches page lPage with lPageSize rows. The copy is the recordset whose field values
            // the loop then overwrites.
            oDbRecordsetTemp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder);
            oDbRecordsetResult = dorrador.Sys.Data.DataTools.grsCopyRecordset(oDbRecordsetTemp);

            while (!oDbRecordsetResult.EOF)
            {
                // cboUnitType picks the target unit column by suffix. For example, "SystemUnit"
                // reads HIDDENSystemUnit. A NULL value gives an empty unit.
                sUnit = dorrador.Sys.Tools.BasicFunctions.IIf(!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields( "HIDDEN" + dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboUnitType", "")).Value), oDbRecordsetResult.get_Fields("HIDDEN" + dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboUnitType", "")).sValue, "");

                // A row that repeats the previous row's product, fixed variant and warehouse is
                // shown as a continuation: product ID 0, an empty number, and either the variant
                // description or nothing as its text. The first row never matches unless its
                // product ID is 0.
                if (oDbRecordsetResult.get_Fields("EntityProducts").lValue == lLastProduct && lLastvariant == oDbRecordsetResult.get_Fields("HIDDENFixVariantID").lValue && lLastGroupValue == oDbRecordsetResult.get_Fields("RptGroupValue").lValue) 
                {
                    oDbRecordsetResult.get_Fields("EntityProducts").Value = 0; 
                    oDbRecordsetResult.get_Fields("ProductNumber").Value = "";
                    if (bShowVariants) oDbRecordsetResult.get_Fields("Matchcode").Value = oDbRecordsetResult.get_Fields("HIDDENVariantDesc").sValue; else oDbRecordsetResult.get_Fields("Matchcode").Value = "";
                }
                else
                {
                    // Nach Entitätenwechsel zusätzlich prüfen, ob es sich wirklich um einen neuen Artikel handelt
                    if (lLastGroupValue == oDbRecordsetResult.get_Fields("RptGroupValue").lValue)
                    {
                        if (oDbRecordsetResult.get_Fields("EntityProducts").lValue == lLastProduct && lLastvariant == oDbRecordsetResult.get_Fields("HIDDENFixVariantID").lValue)
                        {
                            oDbRecordsetResult.get_Fields("EntityProducts").Value = 0;
                            oDbRecordsetResult.get_Fields("ProductNumber").Value = "";
                            oDbRecordsetResult.get_Fields("Matchcode").Value = oDbRecordsetResult.get_Fields("HIDDENVariantDesc").sValue;
                        }
                    }

                    // The product and variant are remembered only when they change. The warehouse
                    // is remembered for every row further down.
                    lLastProduct = oDbRecordsetResult.get_Fields("EntityProducts").lValue;
                    lLastvariant = oDbRecordsetResult.get_Fields("HIDDENFixVariantID").lValue;                   
                }

                // For a row that has a variant, the per-variant counted and system balances
                // replace the position totals. "Variante: name" is appended, with " - " only when
                // Matchcode already has text.
                if (bShowVariants)
                {
                    if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields("HIDDENVariant").Value))
                    {
                        oDbRecordsetResult.get_Fields("BalanceCount").Value = oDbRecordsetResult.get_Fields("HIDDENBCountVNT").Value;
                        oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").Value = oDbRecordsetResult.get_Fields("HIDDENBalanceVNT").Value;
                        if (bShowSystemBalance) oDbRecordsetResult.get_Fields("BalanceSystem").Value = oDbRecordsetResult.get_Fields("HIDDENBalanceVNT").Value;
                        oDbRecordsetResult.get_Fields("Matchcode").Value = oDbRecordsetResult.get_Fields("Matchcode").sValue +  dorrador.Sys.Tools.BasicFunctions.IIf(oDbRecordsetResult.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty(), " - ", "") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Variante") + ": " + oDbRecordsetResult.get_Fields("HIDDENVariant").sValue;
                    }

                    // Serial values are applied after the variant values, so they take precedence.
                    // Matchcode can end as "... - Variante: X - Seriennummer: Y".
                    if (bShowSerials)
                    {
                        if (!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields("HIDDENSerial").Value))
                        {
                            oDbRecordsetResult.get_Fields("BalanceCount").Value = oDbRecordsetResult.get_Fields("HIDDENBCountSerial").Value;
                            oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").Value = oDbRecordsetResult.get_Fields("HIDDENBalanceSerial").Value;
                            if (bShowSystemBalance) oDbRecordsetResult.get_Fields("BalanceSystem").Value = oDbRecordsetResult.get_Fields("HIDDENBalanceSerial").Value;
                            oDbRecordsetResult.get_Fields("Matchcode").Value = oDbRecordsetResult.get_Fields("Matchcode").sValue + dorrador.Sys.Tools.BasicFunctions.IIf(oDbRecordsetResult.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty()," - ", "") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Seriennummer") + ": " + oDbRecordsetResult.get_Fields("HIDDENSerial").sValue;
                        }
                    }

                   
                }

                // Converts the counted quantity from the inventory unit (which falls back to the
                // position unit through the SQL ISNULL) into sUnit. lLastProduct is passed because
                // EntityProducts may already be 0 on continuation rows. A NULL quantity counts as
                // 0.
                dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, BasicFunctions.IIf(dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields("BalanceCount").Value), 0m , oDbRecordsetResult.get_Fields("BalanceCount").cValue), dorrador.Sys.Tools.BasicFunctions.IIf(!dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields("HIDDENInventoryUnit").sValue), oDbRecordsetResult.get_Fields("HIDDENInventoryUnit").sValue, sUnit), lLastProduct, ref fResultQuantity, "", sUnit);
                // fResultQuantity is shared by both conversions, so each result must be stored
                // before the next call overwrites it.
                oDbRecordsetResult.get_Fields("BalanceCount").Value = fResultQuantity;
                // Converts the system balance from the position's own unit into the same target
                // unit, so both figures are comparable.
                dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, BasicFunctions.IIf(dorrador.Sys.Tools.DataTypeFunctions.IsDBNull(oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").Value), 0m , oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").cValue), oDbRecordsetResult.get_Fields("HIDDENSystemUnit").sValue, lLastProduct, ref fResultQuantity, "", sUnit);
                oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").Value = fResultQuantity;
                // The visible system balance column exists only with chkShowBalanceSystem. It
                // receives the converted value.
                if (bShowSystemBalance) oDbRecordsetResult.get_Fields("BalanceSystem").Value = oDbRecordsetResult.get_Fields("HIDDENBalanceSystem").Value;

                lLastGroupValue = oDbRecordsetResult.get_Fields("RptGroupValue").lValue;
                oDbRecordsetResult.get_Fields("Unit").Value = sUnit;

                oDbRecordsetResult.MoveNext();
            }

            return oDbRecordsetResult;
        }
        /// <summary>
        /// No report footer is produced; null is returned.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        /// <summary>
        /// No group footer is produced for any warehouse; null is returned.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        /// <summary>
        /// Counts the rows with the same clause and equivalent joins as the body and turns the
        /// count into pages. Zero rows, including when no inventory is chosen, give 0 pages.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string strSQLFrom;
            int lRows;
            int lPageSize;
            string strSQLClause;
            string sJoin = "";
            string sJoin2 = "";
            bool bShowSerials = false;

            strSQLClause =msGetClause(oClientInfo, sParams);

            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "") == "tdAddresses.Matchcode")
                sJoin = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " +
                        " LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";

            //wenn Varianten gewünscht sind, bzw. mit Serial, dann muss über tdVariantPos gejoined werden, da Varianten und Serial abhängig sind!
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowVariants", "") == "-1" || dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1")
            {
                sJoin2 += " left JOIN tdInventoryPosVariant  left JOIN tdProductVariants " + " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";
                if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1")
                {
                    bShowSerials = true;
                    sJoin2 += " LEFT JOIN tdInventoryPosSerialNumbers " + " LEFT JOIN tdSerialNumbers " + " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " +
                           " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " + " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " +
                           " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID";
                }
                sJoin2 += " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID ";
                if (bShowSerials) sJoin2 += " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)"; 
            }

            strSQLFrom = "tdInventoryPos " +  sJoin2 +
                         " INNER JOIN tdWarehouses "  +
                         " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " +
                         " INNER JOIN tdProducts " +
                         " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " + sJoin + 
                         " ON tdInventoryPos.ProductID = tdProducts.ProductID " +
                         " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID";

            // A count over the FROM clause and the shared clause, so the variant and serial joins
            // raise the count just as they raise the number of body rows.
            lRows = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, strSQLFrom, strSQLClause);

            if (lRows > 0)
            {
                lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Integer ceiling division. With a page size of 50, 100 rows give 99/50+1 = 2
                // pages and 101 rows give 100/50+1 = 3.
                return (lRows - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Builds the WHERE clause used by both the body and the page count. Each condition is
        /// AND-ed through gsClauseAnd, and handlers may finally rewrite it.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sElements = "";
            string sProductGroupTree = "";

            int lInventory = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtInventory", ""));

            // "1=2" matches no rows, so with no inventory chosen the count is 0 and the body is
            // empty.
            if (lInventory == 0) return "1=2";

            // Each element pairs a parameter name with a condition whose $1 takes that parameter's
            // value, separated by ";". This gives an inclusive range on the warehouse description.
            sElements = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc" + ">='$1';" + "txtWarehouseToExt:tdWarehouses.WarehouseDesc" + "<='$1'";
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sElements, sParams));
            sElements = "txtProductFromExt:tdProducts.ProductNumber" + ">='$1';" + "txtProductToExt:tdProducts.ProductNumber" + "<='$1'";
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sElements, sParams));
            // Limits the rows to the chosen inventory, in addition to the range filters above.
            sElements = "txtInventory:tdInventoryPos.InventoryID=$1";
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sElements, sParams));
            
            var sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // When chkSubProductGroups is empty, only the exact group matches. Otherwise the
                // group's ProductGroupTree path is matched as a prefix: a tree "01.03" also
                // selects groups under "01.03.07".
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "").bIsNullOrEmpty())
                  sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                else 
                {
                    sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    // If the group has no tree path, the filter falls back to the exact group
                    // match.
                    if (sProductGroupTree.bIsNotNullOrEmpty())
                       sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
                    else
                       sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                }     
            }
 
            dorrador.Sys.Tools.DynamicObject oVars = new dorrador.Sys.Tools.DynamicObject();
            oVars.set_Prop("Params", sParams);
            oVars.set_Prop("Clause", sClause);
            // The ReportClause event lets handlers change the filter. Because both callers use
            // this method, the body and the page count see the same change.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oVars);
            sClause = oVars.get_sProp("Clause", "");

            return sClause;
        }
    }
}
