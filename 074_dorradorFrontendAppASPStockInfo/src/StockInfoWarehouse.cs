/*
 * Reports a warehouse and, when a product is given, how much of that product is in stock, as
 * Values/Warehouse XML. gsXMLWarehouseInfo reads WarehouseID and ProductID from the query string.
 * Without a warehouse, it sums the product's quantity over every warehouse linked to the caller's
 * division, either directly or through its MainParentID. With a warehouse, it sums only that
 * warehouse, and only if the division is linked to it or to its main parent. The product's base
 * unit and decimals then shape the Stockbalance text.
 */
using System;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ASPStockInfo
{
    public class StockInfoWarehouse
    {
        //===============================================================================
        public static string gsXMLWarehouseInfo(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            string s;
            int lWarehouseID = 0;
            int lProductID = 0;
            int lParentID = 0;
            // Stays 0 when the warehouse row is missing or the caller's division has no link to
            // the warehouse.
            decimal cQuantity;
            cQuantity = 0;
            Recordset rs;
            // Remains empty when no warehouse was given or found, so WarehouseDesc is then an
            // empty element.
            string warehouseValue = "";

            // Each query parameter is parsed in its own try block, so a value that fails to
            // convert leaves that ID at 0 without stopping the other.
            try
            {
                //Lager-ID
                lWarehouseID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRequest.QueryString["WarehouseID"]);
            }
            catch { }

            try
            {
                //Produkt-ID
                lProductID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRequest.QueryString["ProductID"]);
            }
            catch { }
            // A WarehouseID of 0, whether absent or unparseable, selects the division-wide total
            // instead of a single warehouse.
            try
            {
                    //Bestand im Lager lesen

                if (lWarehouseID == 0)
                    cQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(sw.WarehouseQuantity)", 
                        "tdStockMain sm " 
                        + " INNER JOIN tdStockWarehouses sw ON sm.StockMainID=sw.StockMainID "
                        + " INNER JOIN tdWarehouses w ON sw.WarehouseID=w.WarehouseID" ,
                        "ProductID=" + lProductID
                        + " AND EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd "
                        + " WHERE wd.DivisionID=" + oClientInfo.oClientProperties.lDivisionNr
                        + "   AND (wd.WarehouseID=w.WarehouseID OR wd.WarehouseID=w.MainParentID))", 0,
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                {
                    //Lagerdaten lesen
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", 
                        "tdWarehouses", "WarehouseID=" + lWarehouseID,
                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // An unknown WarehouseID leaves the description, parent and quantity at their
                    // defaults, and XML is still produced.
                    if (!rs.EOF)
                    {                        
                        warehouseValue = rs["WarehouseDesc"].sValue;
                        cQuantity = 0;
                        // ParentID is what the XML reports, while the availability check below
                        // tests MainParentID; the two are separate columns.
                        lParentID = rs["ParentID"].lValue;

                        //Verfügbarkeit prüfen
                        if (DataMethods.gbDBExists(oClientInfo, "DivisionID", "tdWarehouseDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr
                            + "  AND (WarehouseID=" + lWarehouseID + " OR WarehouseID=" + rs["MainParentID"].lValue + ")",
                            PublicEnums.wfEnumDataSources.wfDataSourceData))

                            cQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(sw.WarehouseQuantity)",
                                "tdStockMain sm "
                                + " INNER JOIN tdStockWarehouses sw ON sm.StockMainID=sw.StockMainID ",
                                "ProductID=" + lProductID
                                + "   AND sw.WarehouseID=" + lWarehouseID, 0,
                                PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                        
                }

                //XML-String bilden
                s = "<Values>";

                s += "<Warehouse>";
                s += "<ID>" + lWarehouseID + "</ID>";
                s += "<WarehouseDesc>" + XmlFunctions.gsXMLEncode(warehouseValue) + "</WarehouseDesc>";
                s += "<ParentID>" + lParentID + "</ParentID>";
                //====================================
                s += "<Stockbalance>";
                // Without a ProductID, Stockbalance is written as an empty element.
                if (lProductID != 0)
                {

                    // gsFormatNumber receives the product's BaseDecimals, and the number is
                    // followed by BaseUnit and the translation of "verfügbar". For example, 12.5
                    // with BaseDecimals 2 and unit kg gives the formatted number, then kg, then
                    // the translated word. If the product row is missing, the raw decimal is
                    // written without a unit.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "BaseUnit,BaseDecimals", 
                        "tdProducts", "ProductID=" + lProductID,
                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    //Produkt gefunden
                    if (!rs.EOF)
                        //--> Anzeige in Grundeinheit
                        s += dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(cQuantity, rs["BaseDecimals"].lValue)
                                + " " + rs["BaseUnit"].sValue + " " + Dictionary.gsTranslate(oClientInfo, "verfügbar");
                    else
                        s += cQuantity + " " + Dictionary.gsTranslate(oClientInfo, "verfügbar");
                }
                s += "</Stockbalance>";
                //===================================

                s += "</Warehouse>";
                s += "</Values>";  
                
                return s;

            }
            catch
            {
                // Any failure after the IDs are read yields an empty string.
                return "";
            }

        }

    }
}
