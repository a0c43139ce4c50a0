/*
 * Builds a small XML document describing one product. gsXMLProductInfo reads the ProductID query
 * parameter and loads the product row together with two counted flags. It then picks a default
 * warehouse from tdProductStockInfo for the caller's division and joins the values into a
 * Values/Product element. A product that does not exist and any exception both return an empty
 * string instead of XML, so callers cannot tell the two cases apart.
 */
using System;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ASPStockInfo
{
    /// <summary>
    /// Holds no state; the one static method works only from the caller's client context and the
    /// current HTTP request.
    /// </summary>
    public class StockInfoProduct
    {
        //===============================================================================
        public static string gsXMLProductInfo(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            string s;
            int lProductID;
            Recordset rsProduct;
            Recordset rsStockInfo;
            // Stays 0 when no stock-info row with a MainWarehouse matches, and that 0 is then
            // written into the Warehouse element.
            int lWarehouseID = 0;

            // The two subqueries in the product query count the product's dimensions whose
            // dimension type has IsSerialNumber=0 (variants) or IsSerialNumber=-1 (serial
            // numbers); later code uses only whether each count is above zero.
            try
            {
                //Product-ID
                lProductID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oRequest.QueryString["ProductID"]);

                //Produktdetails lesen
                rsProduct = DataMethods.grsGetDBRecordset(oClientInfo, 
                    "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, DivisionDependency,  HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes "
                        + " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID "
                        + "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID "
                        + "   AND ProductID=" + lProductID + "   AND IsSerialNumber=0), HasSerialNumbers = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes "
                        + " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID "
                        + "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID "
                        + "   AND ProductID=" + lProductID + "   AND IsSerialNumber=-1)",
                     "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID", "ProductID=" + lProductID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                

                // An unknown ProductID returns an empty string, the same result the catch block
                // gives for an exception.
                if (rsProduct.EOF) return "";

                //Abteilungsprodukt-Info muss am Produkt hinterlegt sein
                bool bDivisionDependency = rsProduct["DivisionDependency"].bValue;

                //Standardlagerplatz der Division lesen
                rsStockInfo = DataMethods.grsGetDBRecordset(oClientInfo, "MainWarehouse, DivisionNr", 
                      "tdProductStockInfo", "ProductID=" + lProductID + " AND not MainWarehouse is null "
                    + " AND (DivisionNr=0 or DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + ") AND VariantID=0"
                    , "", "DivisionNr", PublicEnums.wfEnumDataSources.wfDataSourceData);
                //gibt es einen allgemeinen oder einen auf die Abteilung spezifischen Lagerplatz?
                if (!rsStockInfo.EOF)
                {
                    // es gibt einen allgemeinen Lagerplatz
                    lWarehouseID = rsStockInfo.get_Fields("MainWarehouse").lValue;
                    // The stock-info rows are ordered by DivisionNr, so when a general row
                    // (DivisionNr 0) and a division row are both present, the general row comes
                    // first and its MainWarehouse has already been taken as the default.
                    rsStockInfo.MoveNext();
                    // The second row replaces the default only when the product has
                    // DivisionDependency set. For example, rows DivisionNr 0 with warehouse 3 and
                    // DivisionNr 5 with warehouse 8 give 8 with the flag and 3 without it. When
                    // only one row matches, that row is used whatever the flag says.
                    if (!rsStockInfo.EOF & bDivisionDependency)
                        //Es gibt einen speziellen Lagerplatz, der nach dem allgemeinen kommt
                        //gibt es auf der Abteilung abhängige Lagerverwaltung
                        lWarehouseID = rsStockInfo.get_Fields("MainWarehouse").lValue;
                }

                //Einheitenfeld bestimmen
                string sUnit = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(rsProduct["StockUnit"]);

                //XML-String bilden
                s = "<Values>";

                s += "<Product>";
                s += "<ID>";
                s += lProductID;
                s += "</ID>";
                s += "<ProductNumber>";
                s += rsProduct["ProductNumber"].sValue;
                s += "</ProductNumber>";
                s += "<Matchcode>";
                // Matchcode passes through gsXMLEncode, while ProductNumber and the unit are
                // appended as they were read.
                s += XmlFunctions.gsXMLEncode(rsProduct["Matchcode"].sValue);
                s += "</Matchcode>";
                s += "<Unit>";
                // StockUnit takes priority, and BaseUnit is used when the stock unit is null or
                // empty.
                if (sUnit.bIsNullOrEmpty())
                    s += rsProduct["BaseUnit"].sValue;
                else
                    s += sUnit;
                s += "</Unit>";
                s += "<Warehouse>";
                s += lWarehouseID;
                s += "</Warehouse>";
                s += "<HasVariants>";
                // Counts are reduced to the -1/0 truth convention, so 3 variant dimensions become
                // -1 and none become 0.
                s += dorrador.Sys.Tools.BasicFunctions.IIf(rsProduct["HasVariants"].lValue > 0, -1, 0);
                s += "</HasVariants>";
                s += "<HasSerialNumbers>";
                s += dorrador.Sys.Tools.BasicFunctions.IIf(rsProduct["HasSerialNumbers"].lValue > 0, -1, 0);
                s += "</HasSerialNumbers>";
                s += "<IsStock>";
                // IsStock is written as its raw integer value and is not reduced like the two
                // counts above.
                s += rsProduct["IsStock"].lValue;
                s += "</IsStock>";
                s += "</Product>";
                
                s += "</Values>";  
                
                return s;

            }
            catch
            {
                // Errors are swallowed and reported as an empty string.
                return "";
            }

        }
    }
}
