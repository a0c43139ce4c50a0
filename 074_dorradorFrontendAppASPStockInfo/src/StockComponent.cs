/*
 * Builds HTML fragments as strings for a stock dialog: a hidden field with a movement type
 * setting, and table rows for product, warehouse, quantity, unit, price, reference and variant
 * selection. Each public static method works alone and returns markup that the caller joins into a
 * page, so the order of calls sets the row order. Rows that take an extension write "$1$" wherever
 * an ID needs a suffix and replace it at the end, so one row builder can be used several times on
 * a page with distinct IDs. The generated inputs call client script functions such as SetDirty,
 * gbSysSearchDlgControlInt and mSetProductInfo, which the page must provide. The price labels get
 * their currency sign from the database through msGetCurrSign.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.FrontendApp.ASPStockInfo
{
    /// <summary>
    /// Holds only static members and no fields, so nothing is shared between calls. Most rows fill
    /// a six-column grid: label cells are 10% wide and the remaining cells or colspans add up to
    /// six columns.
    /// </summary>
    public class StockComponent
    {
        /// <summary>
        /// Gets a hidden input holding the serial number setting of the movement type
        /// </summary>
        public static string gsGetMovementTypeInfo(ClientInfo oClientInfo, int lMovementType)
        {
            // Builds a single hidden input tag with no line breaks. Its ID and name are fixed, so
            // a page can hold only one of these without repeating the ID.
            string sValue = "";
            sValue += "<INPUT";
            sValue += " Type=\"HIDDEN\"";
            sValue += " Name=\"txtMovementType_CreateSerialNumber\"";
            sValue += " ID=\"txtMovementType_CreateSerialNumber\"";
            // Reads column CreateSerialNumber of tdStockMovementTypes for the row whose MovementID
            // equals lMovementType. For example, lMovementType 3 gives the filter "MovementID=3".
            // The filter is built from an int, so it holds only digits and a possible minus sign.
            // Whatever glGetDBValue returns, including its result when no row matches, is written
            // into the VALUE attribute as is.
            sValue += " VALUE=\"" + DataMethods.glGetDBValue(oClientInfo, "CreateSerialNumber",  "tdStockMovementTypes", "MovementID=" + lMovementType.ToString()) + "\"";
            sValue += " >";
            return sValue;
        }


        //productSelect
        public static string gsGetProduct(ClientInfo oClientInfo, string sExtension, string sText)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

	        //Format Label
            sValue = sValue + "<TD id=\"tdlabProduct$1$\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // sText is written into the label cell without any escaping, so callers must pass text
            // that is already valid HTML. Because the "$1$" replacement runs after this line, any
            // "$1$" inside sText is replaced too.
            sValue = sValue + sText + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
	
	        //Format session
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            // This ID has no "$1$" placeholder, so it is the same for every extension. The
            // attributes sit on separate lines, which HTML reads as ordinary whitespace between
            // attributes.
            sValue = sValue + "ID = \"tdSession\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
	
	            //Format
		            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD WIDTH=\"*\">" + StringFunctions.vbCrLf();

		                // The hidden input starts empty and carries the base ID txtProduct$1$. The
		                // visible input below uses the same ID plus "Ext". The onchange handler
		                // passes the base ID to the search call, so both IDs must be renamed
		                // together.
		                sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtProduct$1$\" NAME=\"txtProduct$1$\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();

		                sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
		                sValue = sValue + "ID = \"txtProduct$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Name = \"txtProduct$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
                        // The onchange attribute opens its quote here and closes it only after
                        // mSetProductInfo('$1$'); two lines below. The three lines form one
                        // script, run in order: SetDirty, then the search on 'Products' against
                        // the hidden field, then mSetProductInfo with the extension.
                        sValue = sValue + "onchange = \"SetDirty();" + StringFunctions.vbCrLf();
		                sValue = sValue + "gbSysSearchDlgControlInt('Products', 'txtProduct$1$',false);" + StringFunctions.vbCrLf();
		                sValue = sValue + "mSetProductInfo('$1$');\">" + StringFunctions.vbCrLf();
		                sValue = sValue + "</INPUT>" + StringFunctions.vbCrLf();

		            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD width=\"17px\" >" + StringFunctions.vbCrLf();

    		            // The button name is built by plain concatenation with sExtension rather
    		            // than through "$1$", which gives the same result. The boolean and
    		            // empty-string arguments are passed to gsWriteEntityButtonOld unchanged.
    		            sValue = sValue + FrontendSystem.AspTools.AspCombo.gsWriteEntityButtonOld(oClientInfo, "cmdProduct" + sExtension, "Products", true, true, false, "", true) + StringFunctions.vbCrLf();

		            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

	        //Format Info
            sValue = sValue + "<TD colspan=\"4\" width=\"60%\"  class=\"entryField\" >" + StringFunctions.vbCrLf();

	            //Format
		            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();

                    // The matchcode cell holds only a non-breaking space, which keeps the empty
                    // cell from collapsing. Its ID ends in the extension, so each product row has
                    // its own cell.
                    sValue = sValue + "<TD id=\"tdlabMatchcode$1$\" class=\"entryField\" style=\"{border-color: #DCDCDC;}\" width=\"*\" >" + StringFunctions.vbCrLf();
		                sValue = sValue + "&nbsp;" + StringFunctions.vbCrLf();
		            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();

	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
	
	        // Replaces every "$1$" in the built row with sExtension. For sExtension "From", the
	        // IDs become txtProductFrom, txtProductFromExt and tdlabMatchcodeFrom, and the script
	        // call becomes mSetProductInfo('From'). An empty extension gives txtProduct and
	        // txtProductExt.
	        sValue = StringFunctions.Replace(sValue, "$1$", sExtension, true);
            return sValue;
        }


        /// <summary>
        /// Liefert die Lagerauswahl
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sExtension"></param>
        /// <param name="sText"></param>
        public static string gsGetWarehouse(ClientInfo oClientInfo, string sExtension, string sText)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

	        //Format Label
            sValue = sValue + "<TD id=\"tdlabWarehouse$1$\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // As in gsGetProduct, the label text is inserted raw and is also subject to the later
            // "$1$" replacement.
            sValue = sValue + sText + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
	
	        //Format Warehouse
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdSession\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
	
	            //Format
		            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD WIDTH=\"*\">" + StringFunctions.vbCrLf();

		                // Same hidden/visible pair as the product row, with base ID
		                // txtWarehouse$1$. gsGetWarehouseReadOnly and gsGetWarehouseDevice emit
		                // the very same IDs, so only one of these three builders may be used per
		                // extension on a page.
		                sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtWarehouse$1$\" NAME=\"txtWarehouse$1$\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();

		                sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
		                sValue = sValue + "ID = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Name = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
		                // The onchange script spans three lines and closes its quote on the next
		                // line. It runs SetDirty, then the search on 'Warehouses' against the
		                // hidden field, then mSetWarehouseInfo with the extension.
		                sValue = sValue + "onchange = \"SetDirty();" + StringFunctions.vbCrLf();
		                sValue = sValue + "gbSysSearchDlgControlInt('Warehouses', 'txtWarehouse$1$',false);" + StringFunctions.vbCrLf();
		                sValue = sValue + "mSetWarehouseInfo('$1$');\"" + StringFunctions.vbCrLf();
		                // The closing ">" of the visible input is on its own line, after the
		                // onchange attribute has been closed.
		                sValue = sValue + ">" + StringFunctions.vbCrLf();
		                sValue = sValue + "</INPUT>" + StringFunctions.vbCrLf();

		            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD width=\"17px\">" + StringFunctions.vbCrLf();

    		            // Button named cmdWarehouse plus the extension, bound to the 'Warehouses'
    		            // entity, with the same flag arguments as the product button.
    		            sValue = sValue + FrontendSystem.AspTools.AspCombo.gsWriteEntityButtonOld(oClientInfo, "cmdWarehouse" + sExtension, "Warehouses", true, true, false, "", true) + StringFunctions.vbCrLf();

		            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();
	
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

	        //Format label stock balance
            sValue = sValue + "<TD id=\"tdlabStockBalance$1$\" class=\"entryField\"  colspan=\"4\" width=\"60%\" >" + StringFunctions.vbCrLf();
	            sValue = sValue + "&nbsp;" + StringFunctions.vbCrLf();
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
	
            // Replaces every "$1$" with sExtension. For sExtension "To", this yields
            // txtWarehouseTo, txtWarehouseToExt, tdlabStockBalanceTo and mSetWarehouseInfo('To').
            sValue = StringFunctions.Replace(sValue, "$1$", sExtension, true);
            return sValue;
        }


        /// <summary>
        /// Emits the same layout and IDs as gsGetWarehouse, but the visible field is disabled and
        /// has no key or change handlers. The entity button gets false as its first flag instead of
        /// true.
        /// </summary>
        public static string gsGetWarehouseReadOnly(ClientInfo oClientInfo, string sExtension, string sText)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

	        //Format Label
            sValue = sValue + "<TD id=\"tdlabWarehouse$1$\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // Label text is inserted raw, like the other row builders.
            sValue = sValue + sText + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
	
	
	        //Format Warehouse
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdSession\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
	
	            //Format
		            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD WIDTH=\"*\">" + StringFunctions.vbCrLf();

		                // The hidden field keeps the same ID as in the editable row, so page
		                // script that reads txtWarehouse plus the extension works the same on this
		                // row.
		                sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtWarehouse$1$\" NAME=\"txtWarehouse$1$\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();

		                sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
		                sValue = sValue + "ID = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Name = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Value = \"\" " + StringFunctions.vbCrLf();
                        // DISABLED is a standard HTML attribute. Browsers do not post disabled
                        // inputs with a form, so the visible text is not submitted; the hidden
                        // input above still is.
                        sValue = sValue + " DISABLED " + StringFunctions.vbCrLf();
                        // The extra wfDisabled attribute is written with the value "-1" next to
                        // DISABLED; the shown code does nothing else with it.
                        sValue = sValue + " wfDisabled=\"-1\" " + StringFunctions.vbCrLf();
		                sValue = sValue + ">" + StringFunctions.vbCrLf();
		                sValue = sValue + "</INPUT>" + StringFunctions.vbCrLf();

		            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD width=\"17px\">" + StringFunctions.vbCrLf();

    		            // Same button name and entity as the editable warehouse row; only the
    		            // first boolean argument differs (false here).
    		            sValue = sValue + FrontendSystem.AspTools.AspCombo.gsWriteEntityButtonOld(oClientInfo, "cmdWarehouse" + sExtension, "Warehouses", false, true, false, "", true) + StringFunctions.vbCrLf();

		            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();
	
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

	        //Format label stock balance
            sValue = sValue + "<TD id=\"tdlabStockBalance$1$\" class=\"entryField\"  colspan=\"4\" width=\"60%\" >" + StringFunctions.vbCrLf();
	            // Empty stock balance cell that fills the last four grid columns, as in
	            // gsGetWarehouse.
	            sValue = sValue + "&nbsp;" + StringFunctions.vbCrLf();
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
	
	        // Replaces the placeholder with sExtension, the same as in the editable warehouse row.
	        sValue = StringFunctions.Replace(sValue, "$1$", sExtension, true);
            return sValue;
        }

        /// <summary>
        /// Matches gsGetWarehouse in layout, IDs and script calls, except that the search and the
        /// entity button use the 'WarehouseDevices' entity instead of 'Warehouses'.
        /// </summary>
        public static string gsGetWarehouseDevice(ClientInfo oClientInfo, string sExtension, string sText)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

	        //Format Label
            sValue = sValue + "<TD id=\"tdlabWarehouse$1$\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // Label text is inserted raw and is subject to the later replacement.
            sValue = sValue + sText + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
	
	        //Format Warehouse
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdSession\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
	
	            //Format
		            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD WIDTH=\"*\">" + StringFunctions.vbCrLf();

		                // Same base ID txtWarehouse$1$ as the other warehouse rows, so
		                // mSetWarehouseInfo gets the same extension whichever entity was searched.
		                sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtWarehouse$1$\" NAME=\"txtWarehouse$1$\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();

		                sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
		                sValue = sValue + "ID = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Name = \"txtWarehouse$1$Ext\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
		                sValue = sValue + "onchange = \"SetDirty();" + StringFunctions.vbCrLf();
		                // The search on 'WarehouseDevices' writes against the same hidden field
		                // txtWarehouse$1$ used by the plain warehouse row.
		                sValue = sValue + "gbSysSearchDlgControlInt('WarehouseDevices', 'txtWarehouse$1$',false);" + StringFunctions.vbCrLf();
		                sValue = sValue + "mSetWarehouseInfo('$1$');\"" + StringFunctions.vbCrLf();
		                sValue = sValue + ">" + StringFunctions.vbCrLf();
		                sValue = sValue + "</INPUT>" + StringFunctions.vbCrLf();

		            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
		            sValue = sValue + "<TD width=\"17px\">" + StringFunctions.vbCrLf();

    		            // The button is bound to 'WarehouseDevices' with the same flags as the
    		            // editable warehouse button.
    		            sValue = sValue + FrontendSystem.AspTools.AspCombo.gsWriteEntityButtonOld(oClientInfo, "cmdWarehouse" + sExtension, "WarehouseDevices", true, true, false, "", true) + StringFunctions.vbCrLf();

		            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
		            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();
	
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

	        //Format label stock balance
            sValue = sValue + "<TD id=\"tdlabStockBalance$1$\" class=\"entryField\"  colspan=\"4\" width=\"60%\" >" + StringFunctions.vbCrLf();
	            // Empty stock balance cell that fills the rest of the grid, as in the other
	            // warehouse rows.
	            sValue = sValue + "&nbsp;" + StringFunctions.vbCrLf();
	        sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
	
	        // Replaces the placeholder with the extension, as in the other warehouse rows.
	        sValue = StringFunctions.Replace(sValue, "$1$", sExtension, true);
            return sValue;
        }


        /// <summary>
        /// Liefert die Eingabe für die Anzahl der Bewegungen
        /// </summary>
        /// <param name="oClientInfo"></param>
        public static string gsGetQuantity(ClientInfo oClientInfo)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

            //Format Quantity-Label
            sValue = sValue + "<TD id=\"tdlabQuantity\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // Labels go through Dictionary.gsTranslate with German source keys, so these keys must
            // match the dictionary entries exactly for a translation to appear.
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Menge") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Quantity-Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();

            // All IDs in this row are fixed and there is no extension parameter, so only one
            // quantity row fits on a page.
            sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"txtQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Name = \"txtQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
            // The input tag ends here with ">" and gets no closing tag. Both key and change events
            // only call SetDirty.
            sValue = sValue + "onchange=\"SetDirty();\"  >" + StringFunctions.vbCrLf();
            
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Unit-Label
            sValue = sValue + "<TD id=\"tdlabUnit\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Einheit") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Unit-Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdUnit\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"20%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format empty cell
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdEmpty\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "ColSpan = \"2\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
            
            //Return 
            return sValue;
        }


        /// <summary>
        /// Despite its name, this method writes a quantity, unit and price row with no warehouse
        /// field. Its six cells are 10, 30, 10, 20, 10 and 20 percent wide, which fills the grid
        /// without a filler cell.
        /// </summary>
        public static string gsGetWarehouseWithPrice(ClientInfo oClientInfo)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();

            //Format Quantity-Label
            sValue = sValue + "<TD id=\"tdlabQuantity\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // Same translated quantity label and fixed IDs as gsGetQuantity, so this method and
            // gsGetQuantity should not both be used on one page.
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Menge") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Quantity-Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"30%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();

            sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"txtQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Name = \"txtQuantity\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onchange=\"SetDirty();\"  >" + StringFunctions.vbCrLf();

            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Unit-Label
            sValue = sValue + "<TD id=\"tdlabUnit\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Einheit") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            //Format Unit-Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdUnit\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"20%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();


            #region Format Price Label        
            sValue = sValue + "<TD id=\"tdlabPrice\"  class=\"dlgField\"  width=\"10%\" NOWRAP>" + StringFunctions.vbCrLf();
            // The label is the translated text followed directly by the currency sign in
            // parentheses, with no space. For example, a translation "Value per unit" and sign "€"
            // give "Value per unit(€)". Each call runs the currency lookup against the database
            // again.
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Wert pro Einheit")
                            + "(" + msGetCurrSign(ref oClientInfo) + ")" +
                            StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion
  

            #region Format Price Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"20%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            // The price input has fixed ID txtPrice and only marks the page dirty. Any value check
            // is left to the page.
            sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"txtPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Name = \"txtPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onchange=\"SetDirty();\"  >" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion
           
            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();


            //Return 
            return sValue;
        }

        /// <summary>
        /// Writes only unit and price, four cells of 10, 20, 10 and 20 percent. That covers four of
        /// the six grid columns and 60% of the width, with no filler cell.
        /// </summary>
        public static string gsGetUnitWithPrice(ClientInfo oClientInfo)
        {
            //Initiliaze return value
            string sValue = "<TR>" + StringFunctions.vbCrLf();


            #region Format Unit Label
            //Format Unit-Label
            sValue = sValue + "<TD id=\"tdlabUnit\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            // The unit cell below has the same fixed ID tdUnit as in the quantity rows.
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Einheit") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion
            

            #region Format Unit-Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdUnit\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"20%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion



            #region Format Price Label        
            sValue = sValue + "<TD id=\"tdlabPrice\"  class=\"dlgField\"  width=\"10%\" NOWRAP>" + StringFunctions.vbCrLf();
            // Same label format as in gsGetWarehouseWithPrice: translation, then the currency sign
            // from msGetCurrSign in parentheses.
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Wert pro Einheit") + "(" + msGetCurrSign(ref oClientInfo) + ")" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion


            #region Format Price Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"tdPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"20%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();
            // Same fixed price input as in gsGetWarehouseWithPrice, so only one of the price rows
            // fits on a page.
            sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"txtPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Name = \"txtPrice\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onchange=\"SetDirty();\"  >" + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion


            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();


            //Return 
            return sValue;
        }

        public static string gsGetReference(ClientInfo oClientInfo)
        {
            // Writes the reference row: a visible text field and a details button that opens an
            // entity only after page script has filled the hidden entity field.
            string sValue = "<TR>" + StringFunctions.vbCrLf();

            //Format Text
            sValue = sValue + "<TD id=\"tdlabQuantity\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Verweis") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            #region Format Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"100%\"" + StringFunctions.vbCrLf();
            // A 5-column span after the one label column fills the six-column grid.
            sValue = sValue + "Colspan= \"5\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();

            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
            sValue = sValue + "<TD WIDTH=\"100%\">" + StringFunctions.vbCrLf();

            // The visible reference field is txtReferenceInfoExt. Its hidden partner,
            // txtReferenceInfo, is written next to the button below.
            sValue = sValue + "<INPUT" + StringFunctions.vbCrLf();
            sValue = sValue + "ID = \"txtReferenceInfoExt\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Name = \"txtReferenceInfoExt\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Style = \"width:100%;\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Value = \"\"" + StringFunctions.vbCrLf();
            sValue = sValue + "onkeypress = \"SetDirty();\"" + StringFunctions.vbCrLf();
            // The onchange quote closes on the next line, and the only call is SetDirty.
            sValue = sValue + "onchange = \"SetDirty();" + StringFunctions.vbCrLf();
            sValue = sValue + "\">" + StringFunctions.vbCrLf();

            sValue = sValue + "</INPUT>" + StringFunctions.vbCrLf();
            sValue = sValue + "</td>" + StringFunctions.vbCrLf();
            sValue = sValue + "<TD width=\"17px\">" + StringFunctions.vbCrLf();

            // Both hidden fields start empty. The button below does nothing until page script puts
            // an entity name into txtReferenceEntity.
            sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtReferenceEntity\" NAME=\"txtReferenceEntity\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();
            sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtReferenceInfo\" NAME=\"txtReferenceInfo\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();
            sValue += "<button  id=\"cmdReference\" name=\"cmdReference\" ";
            sValue += " style=\"{width:15px;height:17px;}\" ";
            // On click, the button checks that txtReferenceEntity is not empty, then calls
            // gEntityMenuClickInt with the button ID, that entity name, 'Edit' and
            // 'txtReferenceInfo' as the target field.
            sValue += " onclick=\"if (txtReferenceEntity.value != '') gEntityMenuClickInt('cmdReference',txtReferenceEntity.value,'Edit','txtReferenceInfo');\">";
            // The icon path is built from oClientInfo.sWebPageRoot plus "/images/details2.gif", so
            // it depends on that root being set for the client.
            sValue = sValue + "<img src='" + oClientInfo.sWebPageRoot + "/images/details2.gif'>";
            sValue += "</button>";

            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion

            
            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();

            return sValue;
        }
        

        public static string gsGetVariantButton(ClientInfo oClientInfo, string sExtension, string sExtensionOrig)
        {
            // Writes the variant selection row: three hidden product fields keyed by the extension
            // and a button that calls gSetVariants.
            string sValue = "<TR>" + StringFunctions.vbCrLf();

            //Format Text
            sValue = sValue + "<TD id=\"tdlabQuantity\"  class=\"dlgField\"  width=\"10%\" >" + StringFunctions.vbCrLf();
            sValue = sValue + Dictionary.gsTranslate(oClientInfo, "Artikelausprägungen") + StringFunctions.vbCrLf();
            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();

            #region Format Input
            sValue = sValue + "<TD" + StringFunctions.vbCrLf();
            sValue = sValue + "Class = \"entryField\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Width = \"100%\"" + StringFunctions.vbCrLf();
            sValue = sValue + "Colspan= \"5\"" + StringFunctions.vbCrLf();
            sValue = sValue + "NOWRAP>" + StringFunctions.vbCrLf();

            sValue = sValue + "<TABLE border=0 cellPadding=0 cellSpacing=0 width=\"100%\">" + StringFunctions.vbCrLf();
            sValue = sValue + "<TR>" + StringFunctions.vbCrLf();
            sValue = sValue + "<TD width=\"20%\" >" + StringFunctions.vbCrLf();
            // When gbCheckUserEditions reports the edition "DBG1" for the user, the Info field
            // gets TYPE "HIDDEN1". Browsers treat an unknown input type as text, so the field
            // becomes visible; otherwise it stays hidden.
            if (Editions.gbCheckUserEditions(oClientInfo, "DBG1"))
                sValue = sValue + "<INPUT TYPE=\"HIDDEN1\" ID=\"txtProduct$1$Info\" NAME=\"txtProduct$1$Info\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();
            else
                sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtProduct$1$Info\" NAME=\"txtProduct$1$Info\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();
            // The Variant and SerialNumber fields start empty and use the same txtProduct$1$ base
            // as the product row, so they belong to the product row with the same extension.
            sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtProduct$1$Variant\" NAME=\"txtProduct$1$Variant\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();
            sValue = sValue + "<INPUT TYPE=\"HIDDEN\" ID=\"txtProduct$1$SerialNumber\" NAME=\"txtProduct$1$SerialNumber\" VALUE=\"\" ></INPUT>" + StringFunctions.vbCrLf();

            // The button ID is fixed and gSetVariants is called with no argument, so the button
            // itself does not depend on the extension.
            sValue += "<button id=\"cmdProductVariant\" name=\"cmdProductVariant\" ";           
            sValue += " class=\"cmdButton\" ";
            sValue += " onclick=\"gSetVariants();\">";
            sValue += Dictionary.gsTranslate(oClientInfo, "Auswahl");
            sValue += "</button>";

            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();
            sValue = sValue + "</TABLE>" + StringFunctions.vbCrLf();

            sValue = sValue + "</TD>" + StringFunctions.vbCrLf();
            #endregion


            sValue = sValue + "</TR>" + StringFunctions.vbCrLf();

            // Replaces "$1$" in the hidden field IDs with sExtension. For example, "From" gives
            // txtProductFromInfo, txtProductFromVariant and txtProductFromSerialNumber.
            sValue = StringFunctions.Replace(sValue, "$1$", sExtension, true);
            return sValue;
        }



        /// <summary>
        /// Returns the currency sign for the client's current period in two lookups. First it gets
        /// the internal currency unit for oClientInfo.oClientProperties.lCurrentPeriod from
        /// Currencies, then it reads that unit's sign from the database. The ref parameter is never
        /// reassigned here.
        /// </summary>
        private static string msGetCurrSign(ref ClientInfo oClientInfo)
        {
            string sValue;
            string sCurrUnit;
            sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            // The unit string goes through gs2Sql before it is put into the CurrUnit filter. The
            // CurrSign value comes back as a string and is placed in the label without escaping.
            sValue = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql());
            return sValue;
        }


    }
}
