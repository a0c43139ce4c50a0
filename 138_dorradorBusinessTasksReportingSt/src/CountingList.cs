/*
 * Builds a stock-inventory counting list as a paged report whose options all come from the XML in
 * sParams, where checkboxes count as set when their value is "-1". The caption, the warehouse
 * group titles, the column header, the body rows, the signature footer and the page count are each
 * answered separately, and the same checkboxes decide which optional columns appear in each. The
 * body and the page count build the same variant, serial and supplier joins and share one filter
 * from msGetClause, so the page count follows the rows the body can return. The header fills
 * msAttrFields and msAttrTables, which the body later appends to its query, so attribute columns
 * only reach the body if the header was built first on the same instance. Before each query, event
 * handlers may rewrite its SQL fragments.
 */
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using MF = dorrador.Sys.Xml;
using I = dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.StockInventory
{
  public class CountingList: IRptInterface
  {
    /// <summary>
    /// SQL select fragment for attribute columns, filled by reference in goGetRptHeader and
    /// appended to sFields in grsGetRptBody; it stays empty if the header has not been built on
    /// this instance.
    /// </summary>
    private string msAttrFields = "";
    /// <summary>
    /// Table and join fragment that goes with msAttrFields; only the body query appends it, and the
    /// page count query does not.
    /// </summary>
    private string msAttrTables = "";

    /// <summary>
    /// Looks up the description of the inventory named by txtInventory and returns an HTML caption:
    /// the translated title, a bordered 200px span holding the count-date label, then the inventory
    /// label with that description.
    /// </summary>
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
        string sCaption;
        int lInventory;
        string sInventoryDesc;

        // The parameter is converted to an int before it is concatenated into the lookup
        // condition, so that condition only ever carries a number.
        lInventory = MF.XmlFunctions.gsGetXMLText(sParams, "txtInventory", "").glCInt();
        sInventoryDesc = DataMethods.gsGetDBValue(oClientInfo, "InventoryDesc", "tdInventory", "InventoryID=" + lInventory.ToString(),"", wfEnumDataSources.wfDataSourceData);

        // The caption is returned as markup; the runs of &nbsp; space its three parts apart, and
        // the description is inserted unchanged.
        sCaption = Dictionary.gsTranslate(oClientInfo, "Zählliste") +
        "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<SPAN STYLE=\"width:200px;border:1px solid silver;padding:2px;vertical-align:middle;\">" + 
        Dictionary.gsTranslate(oClientInfo, "Zähldatum") + ":</SPAN>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" + 
        Dictionary.gsTranslate(oClientInfo, "Inventur") + ":" + sInventoryDesc;

            return sCaption;
    }
    /// <summary>
    /// Answers only the group-title request and returns an empty string for every other info
    /// string. RptGroupValue is the WarehouseID the body selects under that alias, so each group is
    /// titled with its warehouse description.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, I.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {	
        string sInfoString = "";
	    
        if (nInfoString == I.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
        {
            string sWarehouseDesc = DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + MF.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "").glCInt().ToString(), "", wfEnumDataSources.wfDataSourceData);
			// $EntityWarehouses$ and $PageBreak$ are marker tokens inside the returned text; the
			// page-break marker is appended only when chkNewWarehousePage is "-1", so each
			// warehouse group then starts on a new page.
			sInfoString = "$EntityWarehouses$" + Dictionary.gsTranslate(oClientInfo, "Lager") + ": " + sWarehouseDesc +
				(MF.XmlFunctions.gsGetXMLText(sParams, "chkNewWarehousePage", "") == "-1" ? "$PageBreak$" : ""); 
        }
	    return sInfoString;
    }
    /// <summary>
    /// Column list for the report. The optional columns depend on the same checkboxes the body uses
    /// when it adds the matching fields, and they appear in the same relative order: manufacturer
    /// number, supplier purchase number, then book stock.
    /// </summary>
    public I.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
	    I.clsRptHeader sHeader;
	    
	    sHeader = new I.clsRptHeader();
	    
	    sHeader.gAddItem("30", "Pos.", I.PublicEnums.wfEnumAligns.wfAlignLeft);
	    sHeader.gAddItem("80", "Artikel", I.PublicEnums.wfEnumAligns.wfAlignLeft);
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowManufacturerNumber", "") == "-1") 
            sHeader.gAddItem("80", "Herstellernr.", I.PublicEnums.wfEnumAligns.wfAlignLeft);
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowSupplierPurchaseNumber", "") == "-1")
            sHeader.gAddItem("80", "Hauptlieferant Bestellnummer", I.PublicEnums.wfEnumAligns.wfAlignLeft);
	    // This is the only column given the width "*"; all other columns have fixed numeric
	    // widths.
	    sHeader.gAddItem("*", "Kurzbezeichnung", I.PublicEnums.wfEnumAligns.wfAlignLeft);
	    // These three columns carry the wfStyleHidden style, so they take a column slot without
	    // being displayed; the footer has no cells for them.
	    sHeader.gAddItem("190", "Kurzbez.(Zusatz)", I.PublicEnums.wfEnumAligns.wfAlignLeft, "", (int)I.PublicEnums.wfEnumStyles.wfStyleHidden);
	    sHeader.gAddItem("80", "Art.Gr.", I.PublicEnums.wfEnumAligns.wfAlignLeft, "", (int)I.PublicEnums.wfEnumStyles.wfStyleHidden);
	    sHeader.gAddItem("100", "Art.Gr.Bez", I.PublicEnums.wfEnumAligns.wfAlignLeft, "", (int)I.PublicEnums.wfEnumStyles.wfStyleHidden);
        // The book stock column follows chkShowBalanceSystem, the same flag that adds
        // tdInventoryPos.BalanceSystem to the body's fields.
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
		    sHeader.gAddItem("60", "Buchbestand", I.PublicEnums.wfEnumAligns.wfAlignRight);
	    // Actual stock and unit are always present; the body supplies StockQuantity as an empty
	    // string and fills Unit row by row.
	    sHeader.gAddItem("60", "Istbestand", I.PublicEnums.wfEnumAligns.wfAlignRight);
	    sHeader.gAddItem("30", "ME", I.PublicEnums.wfEnumAligns.wfAlignLeft);

        // Besides appending attribute columns to the header, this fills msAttrFields and
        // msAttrTables by reference with the SQL that grsGetRptBody later appends to its own
        // fields and tables.
        ReportingTools.gAddAttributeColumns(oClientInfo, 2000, sHeader, true, "tdProducts.ProductID", ref msAttrFields, ref msAttrTables);

        // Translation runs after every item has been added, so the attribute columns added just
        // above are translated too.
        sHeader.gbTranslateDescriptions(oClientInfo, "", "*");
        
        return sHeader;
    }
    /// <summary>
    /// Returns one page of count rows. The query text is assembled from the options, then each row
    /// is post-processed in place: the unit is chosen, repeated product lines are blanked, the
    /// variant and serial labels are appended, and the balance is converted to the stock unit when
    /// requested.
    /// </summary>
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
        Recordset rsEntities;
        int lPageSize;
        decimal sBalance = 0;
        int lPage_temp = 0;
        int lProductID = 0;
        bool bAsEmptyList;
        bool bShowInLME;
        bool bShowSerials;
        string sBalanceSystemHidden = "";
        string sEmptyLine2 = "";
        bool bShowAllVariants;
        bool bShowSupplierPurchaseNumber;
        bool bShowName;
        bool bShowManufacturerNumber;
        string sManufacturerNumberField = "";
        string sSupplierPurchaseNumberField = "";
        string sClause;
        string sFields;
        string sTables;
        string sOrder;
        string sAddName = "";
        string sJoinVariant = "";
        string sJoinSerial = "";
        string sJoinSupPNVariant = "";

        // Unlike the other checkboxes, which are compared with "-1", this flag is converted with
        // gbCBool.
        bAsEmptyList = MF.XmlFunctions.gsGetXMLText(sParams, "chkAsEmptyList", "").gbCBool();
	
        // Query for Empty list
        if (bAsEmptyList)
        {
            // Empty-list mode ignores lPage and every filter. It always asks for page 1 with up to
            // 25 rows of literal placeholders from tsEntities, and the 30px table gives each blank
            // row a fixed height. The extra placeholder column is added under the same flag that
            // adds the book stock column.
            if (MF.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
                sEmptyLine2 = ",'&nbsp;'";
            rsEntities = DataMethods.grsGetDBRecordsetPage(oClientInfo, 1, 25, "'&nbsp;','&nbsp;'," + 
                        "'<TABLE border=0 height=30px width=100%><TR><TD class=head ></TD></TR></TABLE>',"
                        + "'&nbsp;','&nbsp;' " + sEmptyLine2, "tsEntities", "", "", "", wfEnumDataSources.wfDataSourceData);
            return rsEntities;
        }

        // Build manufacturer number field
        bShowManufacturerNumber = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowManufacturerNumber", "") == "-1";
        // The leading comma lets the fragment be spliced directly after tdProducts.ProductNumber
        // in sFields; an empty string drops the column.
        if (bShowManufacturerNumber)
        	sManufacturerNumberField = ",tdProducts.ManufacturerNumber";

        // Show BalanceSystem in list
        if (MF.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
            sBalanceSystemHidden = ", tdInventoryPos.BalanceSystem";

        // order to supplier matchcode
        if (MF.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "") == "tdAddresses.Matchcode")
	        sJoinSerial = "LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";                

        // show Serial Numbers
        bShowSerials = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1";
        // In serial mode, sAddName adds the hidden serial fields, and the fact that it is not
        // empty is what later switches the row loop into serial handling. The serial join refers
        // to tdInventoryPosVariant, so it must come after the variant joins in sTables.
        if (bShowSerials)
        {
            sAddName = ", tdSerialNumbers.SerialNumber AS HIDDENSerial, tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial";
            sJoinVariant = "LEFT OUTER JOIN tdInventoryPosSerialNumbers " +
                    " ON  tdInventoryPos.PosID = tdInventoryPosSerialNumbers.PosID " +
                    " AND tdInventoryPosVariant.PosVariantID = tdInventoryPosSerialNumbers.PosVariantID " +
                    " LEFT OUTER JOIN tdSerialNumbers " +
                    " ON  tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " +
                    " AND tdSerialNumbers.ProductID = tdInventoryPos.ProductID ";                
        }

        // The page size comes from the reporting setting, the same one glGetRptPageCount divides
        // by, so both agree on where pages break.
        lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
        bShowInLME = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowInLME", "") == "-1";
        bShowName = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowName", "") == "-1";
        bShowAllVariants = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowAllVariants", "") == "-1";
        bShowSupplierPurchaseNumber = MF.XmlFunctions.gsGetXMLText(sParams, "chkShowSupplierPurchaseNumber", "") == "-1";

        // With all variants listed, the purchase number prefers the variant-specific supplier
        // number and falls back to the product-level one through COALESCE; for example, if spv has
        // no row but sp holds a number, the sp value is shown. The spv join refers to
        // tdProductVariants, so this fragment is placed last in sTables.
        if (bShowAllVariants && bShowSupplierPurchaseNumber)
        {
            sSupplierPurchaseNumberField = ",COALESCE(spv.ProductPurchaseNumber,sp.ProductPurchaseNumber) as ProductPurchaseNumber";
            sJoinSupPNVariant = " LEFT JOIN tdProductSuppliers AS sp " +
                                    "ON sp.ProductID = tdProducts.productid and sp.SupplierID = tdProducts.MainSupplier "+
                                "LEFT JOIN tdProductSupplierVariants AS spv " +
                                    "ON spv.ProductID = tdProductVariants.ProductID and spv.VariantID = tdProductVariants.VariantID " + 
                                    "and tdProducts.MainSupplier = sp.SupplierID ";    
        }
        else if (bShowSupplierPurchaseNumber)
        {
            // Without variant splitting, only the main supplier's product-level purchase number is
            // joined.
            sSupplierPurchaseNumberField = ",sp.ProductPurchaseNumber";
            sJoinSupPNVariant = " LEFT JOIN tdProductSuppliers AS sp " +
                                    "ON sp.ProductID = tdProducts.productid and sp.SupplierID = tdProducts.MainSupplier ";    
        }
       
        string sMatchcodeStatmentDistinct;
        // Both branches alias the value as Matchcode and cast it to VARCHAR(255), so the row loop
        // can append variant and serial text the same way in either case. ISNULL keeps a missing
        // Name2 from emptying the whole concatenation.
        if (bShowName)
        {
            sMatchcodeStatmentDistinct = ",CAST(tdProducts.Name1 + ' ' + ISNULL(tdProducts.Name2, '')  AS VARCHAR(255)) AS Matchcode";
        }
        else
        {
            sMatchcodeStatmentDistinct = ",CAST(tdProducts.Matchcode AS VARCHAR(255)) AS Matchcode";
        }

        string sJoinStatementSplitVariants;
        string sClauseVariant;
        string sHiddenBalanceVNTStatement; 
        
        // In all-variants mode, every variant of the product is joined first (limited to the fixed
        // main variant when FixVariantID is nonzero), and counted variant rows are joined
        // afterwards. Uncounted variants therefore still appear, and their HIDDENBalanceVNT is 0.
        if (bShowAllVariants)
        {
            sJoinStatementSplitVariants = " left JOIN tdProductVariants " +
                                             "ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " +
                                             "and (tdProductVariants.MainVariantID=tdInventoryPos.FixVariantID OR tdInventoryPos.FixVariantID=0) "+
                                          " left JOIN tdInventoryPosVariant " +
                                             "ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " +
                                             "and tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";
            // This keeps only variants whose dimension-combination count equals the product's
            // count of non-serial dimensions, or products with no variants at all. A product with
            // two non-serial dimensions therefore lists only its two-dimension combinations, while
            // a product without variants still yields a single row.
            sClauseVariant = " ( (select count(tdProductDimensions.DimensionID) " +
                                "from tdProductDimensions " +
                                "inner join tdDimensions " +
                                "on tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                "inner join tdDimensionTypes " +
                                "on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType " +
                                "where IsSerialNumber=0  " +
                                "and  ProductID=tdInventoryPos.ProductID" +
                            ") = (select count(DimensionID) " +
                                "from tdDimensionCombinations where VariantID=tdProductVariants.Variantid) " +
                            "or  (select count(tdProductVariants.VariantID) " +
                                "from tdProductVariants " +
                                "where tdInventoryPos.Productid = tdProductVariants.Productid)=0)";
            sHiddenBalanceVNTStatement = "HIDDENBalanceVNT = case tdInventoryPosVariant.variantid when tdProductVariants.variantid then tdInventoryPosVariant.BalanceSystem else 0 end ";
        }
        else
        {
            // Otherwise the query starts from the counted variant rows and joins the product
            // variant either by that VariantID or by the position's FixVariantID; no extra filter
            // is needed, and the counted balance is taken as it is.
            sJoinStatementSplitVariants = " left JOIN tdInventoryPosVariant " +
                                          "ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " +
                                          " left JOIN tdProductVariants " +
                                            "ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " +
                                            " and  (tdProductVariants.VariantID = tdInventoryPosVariant.VariantID " +
                                            " or tdInventoryPos.FixVariantID = tdProductVariants.VariantID) ";
            sClauseVariant = ""; 
            sHiddenBalanceVNTStatement = "tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT";
        }

        // Build data query
        bool bProductNumbers;
        // This flag decides whether repeated rows of the same product keep their identifying
        // fields in the row loop.
        bProductNumbers = XmlFunctions.gsGetXMLText(sParams, "chkShowProductNumbers", "").gbCBool();
        // RptGroupValue (the WarehouseID) drives grouping and the group title. StockQuantity and
        // Unit are empty VARCHAR placeholders, and the HIDDEN fields feed the row loop.
        sFields = "tdInventoryPos.InventoryPosID, tdInventoryPos.WarehouseID AS RptGroupValue, tdProducts.ProductID AS EntityProducts, "
			    + "tdProducts.ProductNumber " + sManufacturerNumberField + sSupplierPurchaseNumberField + sMatchcodeStatmentDistinct +", tdProducts.MatchcodeAdd, tdProducts.ProductGroup, tdProductGroups.ProductGroupDesc "
                + sBalanceSystemHidden
                + ", CAST('' AS VARCHAR(50)) AS StockQuantity, CAST('' AS VARCHAR(50)) AS Unit, tdProducts.BaseUnit AS HIDDENBaseUnit, tdProducts.StockUnit AS HIDDENStockUnit"
                + sAddName
                + ", tdProductVariants.VariantDesc AS HIDDENVariant, " + sHiddenBalanceVNTStatement;

        // The variant joins come first because sJoinVariant and sJoinSupPNVariant refer to their
        // tables. sJoinSerial holds the supplier and address joins that are needed only when
        // sorting by tdAddresses.Matchcode.
        sTables = "tdInventoryPos " + sJoinStatementSplitVariants +
                        	" INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID "+ sJoinSerial +
			                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName "+
                            " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " + sJoinVariant + sJoinSupPNVariant;
        // The body and the page count share msGetClause; in all-variants mode the variant filter
        // is ANDed onto it.
        sClause = msGetClause(oClientInfo, sParams);
        
        if (sClauseVariant.bIsNotNullOrEmpty())
            sClause = DataTools.gsClauseAnd(sClause, sClauseVariant);

        string sOrderParam = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
        // The sort value is accepted only if it is made of letters, digits, underscore, dot, comma
        // and space. For example, "tdProducts.Matchcode DESC" passes, while a value containing ';'
        // or a quote falls back to ProductNumber, as an empty value does.
        if (string.IsNullOrWhiteSpace(sOrderParam) || !System.Text.RegularExpressions.Regex.IsMatch(sOrderParam, @"^[A-Za-z0-9_., ]*$"))
            sOrderParam = "tdProducts.ProductNumber";

        // The warehouse description is always the first sort key, so the rows arrive grouped by
        // warehouse. ProductNumber is added as the final key unless it is already the chosen one;
        // "tdAddresses.Matchcode" gives " tdWarehouses.WarehouseDesc,
        // tdAddresses.Matchcode,tdProducts.ProductNumber".
        if ("tdWarehouses.WarehouseDesc" == sOrderParam)
            sOrder = " tdWarehouses.WarehouseDesc";
        else
            sOrder = " tdWarehouses.WarehouseDesc, " + sOrderParam;
        if ("tdProducts.ProductNumber" != sOrderParam)
            sOrder += ",tdProducts.ProductNumber";

        // Arribut-Bedingungen
        sFields += msAttrFields;
        // The attribute fragments come from goGetRptHeader; without a prior header call they add
        // nothing.
        sTables += msAttrTables;

        // Event
        DynamicObject oArgs = new DynamicObject();
        // Handlers of the GetRptBody before-event receive every query fragment and may replace any
        // of them; the values are read back below and used as they are.
        oArgs.set_Prop("Params", sParams);
        oArgs.set_Prop("Fields", sFields);
        oArgs.set_Prop("Tables", sTables);
        oArgs.set_Prop("Clause", sClause);
        oArgs.set_Prop("Order", sOrder);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "GetRptBody", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oArgs);
        sFields = oArgs.get_sProp("Fields", "");
        sTables = oArgs.get_sProp("Tables", "");
        sClause = oArgs.get_sProp("Clause", "");
        sOrder = oArgs.get_sProp("Order", "");

        // Only here is the requested page fetched; grouping is left empty, and sOrder guarantees
        // that rows of one product in one warehouse lie next to each other.
        rsEntities = DataMethods.grsGetDBRecordsetPage(oClientInfo,	lPage, lPageSize, sFields, sTables, sClause, "", sOrder, wfEnumDataSources.wfDataSourceData);

        // lProductID and lPage_temp carry the previous row's product and warehouse across
        // iterations; both start at 0, so the first row is never treated as a repeat unless its
        // product ID is 0.
        while (!rsEntities.EOF)
        {
            // The unit is the stock unit when chkShowInLME is set and the base unit otherwise; a
            // null stock unit falls back to the base unit.
            rsEntities.get_Fields("Unit").Value = BasicFunctions.IIf(bShowInLME, rsEntities.get_Fields("HIDDENStockUnit").sValue, rsEntities.get_Fields("HIDDENBaseUnit").sValue);
            if (bShowInLME && DataTypeFunctions.IsDBNull(rsEntities.get_Fields("Unit").Value))
                rsEntities.get_Fields("Unit").Value = rsEntities.get_Fields("HIDDENBaseUnit").Value;

            // A row is a repeat when both its product and its warehouse equal those of the
            // previous row. For example, when product 17 has variants A and B in warehouse 3, the
            // B row is the repeat.
            if (rsEntities.get_Fields("EntityProducts").lValue == lProductID
                && lPage_temp == rsEntities.get_Fields("RptGroupValue").lValue)
            {
                // lProductID is taken before EntityProducts is zeroed below, so the next
                // comparison and the unit conversion still use the real product ID.
                lProductID = rsEntities.get_Fields("EntityProducts").lValue;
                if (!bProductNumbers)
                {
                    rsEntities.get_Fields("EntityProducts").Value = 0;
                    rsEntities.get_Fields("ProductNumber").Value = "";
                    rsEntities.get_Fields("Matchcode").Value = "";
                    rsEntities.get_Fields("MatchcodeAdd").Value = "";
                }
            }
            else
            {
                lProductID = rsEntities.get_Fields("EntityProducts").lValue;
            }

            // Rows with a variant show the variant balance as book stock, if that column exists.
            // The label is appended to Matchcode, with " - " only when Matchcode is non-empty, so
            // a blanked repeat row reads just "Variante: B".
            if (!DataTypeFunctions.IsDBNull(rsEntities.get_Fields("HIDDENVariant").Value))
            {
                if (sBalanceSystemHidden.bIsNotNullOrEmpty())
                    rsEntities.get_Fields("BalanceSystem").Value = rsEntities.get_Fields("HIDDENBalanceVNT").Value;
                rsEntities.get_Fields("Matchcode").Value = rsEntities.get_Fields("Matchcode").sValue
                    + BasicFunctions.IIf(rsEntities.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty(), " - ", "") + Dictionary.gsTranslate(oClientInfo, "Variante") + ": "
                    + rsEntities.get_Fields("HIDDENVariant").sValue;
            }
            // The serial step runs after the variant step, so on a serial row the serial balance
            // replaces the variant balance, and the serial label is appended after any variant
            // label.
            if (sAddName.bIsNotNullOrEmpty())
            {
                if (!DataTypeFunctions.IsDBNull(rsEntities.get_Fields("HIDDENSerial").Value))
                {
                    if (sBalanceSystemHidden.bIsNotNullOrEmpty())
                        rsEntities.get_Fields("BalanceSystem").Value = rsEntities.get_Fields("HIDDENBalanceSerial").Value;
                    rsEntities.get_Fields("Matchcode").Value = rsEntities.get_Fields("Matchcode").sValue
                        + BasicFunctions.IIf(rsEntities.get_Fields("Matchcode").sValue.bIsNotNullOrEmpty(), " - ", "") + Dictionary.gsTranslate(oClientInfo, "Seriennummer") + ": "
                        + rsEntities.get_Fields("HIDDENSerial").sValue;
                }
            }
            // Conversion applies only when both the stock-unit option and the book stock column
            // are active; the balance is converted into the unit chosen above for the current
            // product, and the result written back is taken from sBalance.
            if (bShowInLME && sBalanceSystemHidden.bIsNotNullOrEmpty())
            {
                ProductUnit.gbConvertToTargetUnit(oClientInfo, rsEntities.get_Fields("BalanceSystem").cValue, rsEntities.get_Fields("Unit").sValue, lProductID, ref sBalance);
                rsEntities.get_Fields("BalanceSystem").Value = sBalance;
            }

          // The warehouse is stored here for the next row's repeat check.
          lPage_temp = rsEntities.get_Fields("RptGroupValue").lValue;
          
          rsEntities.MoveNext();
        }

        return rsEntities;
    }
    /// <summary>
    /// Builds the signature line. Its cell count follows the header's visible columns: five fixed
    /// cells, plus one for each of the manufacturer, supplier and book stock options that are
    /// enabled.
    /// </summary>
    public I.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
	    I.clsRptFooter sHeader = new I.clsRptFooter();

        sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowManufacturerNumber", "") == "-1")
            sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowSupplierPurchaseNumber", "") == "-1")
            sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        sHeader.gAddItem(Dictionary.gsTranslate(oClientInfo, "Unterschrift"), I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        // The 80px table gives the signature cell its height.
        sHeader.gAddItem("<TABLE border=0 height=80px width=100%><TR><TD class=head ></TD></TR></TABLE>", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        if(MF.XmlFunctions.gsGetXMLText(sParams, "chkShowBalanceSystem", "") == "-1")
		    sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
	    sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
        sHeader.gAddItem("", I.PublicEnums.wfEnumAligns.wfAlignRight, "");
	    
	    return sHeader;
    }
    /// <summary>
    /// The report has no group footer.
    /// </summary>
    public I.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
	    return null;
    }
    /// <summary>
    /// Counts the rows the body query would return, using the same variant, serial and sort joins
    /// and the same msGetClause filter. The supplier purchase joins and the attribute tables are
    /// left out. The count is converted to pages by ceiling division.
    /// </summary>
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
        bool bShowSerials;
        bool bShowVariants;
        string sJoinSerial = "";
        string sJoinVariant = "";

        string sClause;
        string sTables;
        int lPageSize;

        string sJoinStatementSplitVariants;
        string sClauseVariant;

        
        bShowVariants = XmlFunctions.gsGetXMLText(sParams, "chkShowAllVariants", "") == "-1";
        
        if (XmlFunctions.gsGetXMLText(sParams, "cboOrder", "") == "tdAddresses.Matchcode")
            sJoinSerial = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID ";

        // show Serial Numbers
        bShowSerials = XmlFunctions.gsGetXMLText(sParams, "chkShowSerials", "") == "-1";
        if (bShowSerials)
        {
            // This join refers to tdInventoryPosVariant, so it is appended after the variant joins
            // in sTables.
            sJoinVariant = " LEFT OUTER JOIN tdInventoryPosSerialNumbers " +
                    " ON  tdInventoryPos.PosID = tdInventoryPosSerialNumbers.PosID " +
                    " AND tdInventoryPosVariant.PosVariantID = tdInventoryPosSerialNumbers.PosVariantID " +
                    " LEFT OUTER JOIN tdSerialNumbers " +
                    " ON  tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " +
                    " AND tdSerialNumbers.ProductID = tdInventoryPos.ProductID";
        }

        if(bShowVariants)
        {
            sJoinStatementSplitVariants = " left JOIN tdProductVariants " +
                                    "ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " +
                                    "and (tdProductVariants.MainVariantID=tdInventoryPos.FixVariantID OR tdInventoryPos.FixVariantID=0) "+
                                " left JOIN tdInventoryPosVariant " +
                                    "ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " +
                                    "and tdProductVariants.VariantID = tdInventoryPosVariant.VariantID ";

            // This is the same variant filter as in the body, so in all-variants mode the count
            // includes the uncounted variants the body lists.
            sClauseVariant = " ( (select count(tdProductDimensions.DimensionID) " +
                                "from tdProductDimensions " +
                                "inner join tdDimensions " +
                                "on tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                "inner join tdDimensionTypes " +
                                "on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType " +
                                "where IsSerialNumber=0  " +
                                "and  ProductID=tdInventoryPos.ProductID" +
                            ") = (select count(DimensionID) " +
                                "from tdDimensionCombinations where VariantID=tdProductVariants.Variantid) " +
                            "or  (select count(tdProductVariants.VariantID) " +
                                "from tdProductVariants " +
                                "where tdInventoryPos.Productid = tdProductVariants.Productid)=0)";
        }
        else
        {
            sJoinStatementSplitVariants = " left JOIN tdInventoryPosVariant " +
                                            "ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " +
                                            " left JOIN tdProductVariants " +
                                            "ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " +
                                            " and (tdProductVariants.VariantID = tdInventoryPosVariant.VariantID " +
                                            " or tdInventoryPos.FixVariantID = tdProductVariants.VariantID) ";

            sClauseVariant = ""; 
        }

        // Clause
        sClause = msGetClause(oClientInfo, sParams);
	
	    if (sClauseVariant.bIsNotNullOrEmpty())
            sClause = DataTools.gsClauseAnd(sClause, sClauseVariant);

        sTables = "tdInventoryPos " + sJoinStatementSplitVariants + " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID "+ sJoinSerial +
            " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName "+
                    "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " + sJoinVariant;

        // Event
        DynamicObject oArgs = new DynamicObject();
        oArgs.set_Prop("Params", sParams);
        oArgs.set_Prop("Tables", sTables);
        oArgs.set_Prop("Clause", sClause);
        // A separate GetRptPageCount before-event lets handlers adjust the tables and the clause;
        // changes made in the GetRptBody handlers do not reach this count.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "GetRptPageCount", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oArgs);
        sTables = oArgs.get_sProp("Tables", "");
        sClause = oArgs.get_sProp("Clause", "");

        // Every joined row is counted, so each variant or serial row counts as one line of a page,
        // just as in the body.
        int lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", wfEnumDataSources.wfDataSourceData);

        if (lRecCount > 0) 
        {
            // Returns PageCount for requested PageSize
            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Ceiling division: 101 rows with a page size of 50 gives (100 / 50) + 1 = 3 pages,
            // and 0 rows returns 0.
            return ((lRecCount - 1) / lPageSize) + 1;
        }
        else
            return 0;
    }
    
    /// <summary>
    /// Builds the shared WHERE clause by ANDing range filters from the parameters, the
    /// product-group filter and the inventory filter. An after-event then lets handlers rewrite the
    /// result.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
        string sClause = "Locked=0";
        string sParamsClause;
	
        // Warehouse
        sParamsClause = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'";
        // Each spec entry pairs an XML parameter name with an SQL condition in which $1 stands for
        // that parameter's value; entries are separated by ';'.
        sClause = DataTools.gsClauseAnd(sClause, MF.XmlFunctions.gsBuildClauseFromXML(sParamsClause, sParams));
	
        // Products
        sParamsClause = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1'";
        sClause = DataTools.gsClauseAnd(sClause, MF.XmlFunctions.gsBuildClauseFromXML(sParamsClause, sParams));
	
	    // Product groups
	    string sGroupName = MF.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
	    string sTree;
	    // The group filter applies only when a group is chosen. Any non-empty chkSubGroups value
	    // selects the subtree branch, which matches every group whose ProductGroupTree starts with
	    // the chosen group's tree value (tree "T" becomes LIKE on "T%"); an empty tree falls back
	    // to an exact name match.
	    if (sGroupName.bIsNotNullOrEmpty())
	    {
	        if (MF.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
		        sClause = DataTools.gsClauseAnd(sClause, "tdProductGroups.ProductGroupName=" + sGroupName.gs2Sql());
	        else
	        {
		        sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroupName.gs2Sql(),"", wfEnumDataSources.wfDataSourceData);
		        if (sTree.bIsNotNullOrEmpty())
			        sClause = DataTools.gsClauseAnd(sClause, "tdProductGroups.ProductGroupName IN (" +
					        "SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
		        else
			        sClause = DataTools.gsClauseAnd(sClause, "tdProductGroups.ProductGroupName=" + sGroupName.gs2Sql());
            }
        }
        sClause = DataTools.gsClauseAnd(sClause, MF.XmlFunctions.gsBuildClauseFromXML(sParamsClause, sParams));
	
        // Inventory
        sParamsClause = "txtInventory:tdInventoryPos.InventoryID=$1";
        sClause = DataTools.gsClauseAnd(sClause, MF.XmlFunctions.gsBuildClauseFromXML(sParamsClause, sParams));

        // The search is case-insensitive and returns a 1-based position, so a value below 1 means
        // no inventory condition exists. The query is then limited to InventoryID 0 instead of
        // covering all inventories.
        if (StringFunctions.InStr(1, sClause, "tdInventoryPos.InventoryID", true) < 1)
            sClause = DataTools.gsClauseAnd(sClause, "tdInventoryPos.InventoryID=0");

        // Event
        DynamicObject oArgs = new DynamicObject();
        // The ReportClause after-event sees the finished clause, and both the body and the page
        // count use whatever it returns.
        oArgs.set_Prop("Params", sParams);
        oArgs.set_Prop("Clause", sClause);
        string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oArgs);
        sClause = oArgs.get_sProp("Clause", "");

        return sClause;
    }
  }
}
