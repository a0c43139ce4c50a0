/*
 * Builds XML markup for a tree view of a production order, either as its chain of sub-orders or as
 * its nested bill of positions. Each public tree builder resets the shared static counter, loads
 * the root order joined with its component, and writes the root TreeViewNode. It then hands the
 * children to a recursive private helper, which runs one query per call and nests each child
 * node's own subtree inside that node. The position walk also computes displayed quantities,
 * converts units, checks stock against a proof type and date, and picks colours, context menus and
 * icons. gsGetTreeNodeText gives a short label for a single position.
 */
using System;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using System.Linq;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using dorrador.BusinessTasks.Manufacturing.ProductionTools;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.FrontendApp.ASPManufacturing
{
    /// <summary>
    /// Holds only static members, so every caller shares mlTreeNodeCount.
    /// </summary>
    public class ASPProductionOrders
    {
        /// <summary>
        /// Reset to 0 by each public tree builder and raised by one on every call of a recursive
        /// helper, so it counts helper calls rather than emitted nodes.
        /// </summary>
        public static int mlTreeNodeCount = 0;


        /// <summary>
        /// Reads the one position row by its ID and returns "DescriptionText quantity unit". The
        /// quantity is ComponentBaseQuantity formatted with ComponentPosDecimals, and the
        /// description and unit are XML-encoded.
        /// </summary>
        public static string gsGetTreeNodeText(
            ClientInfo oClientinfo,
            int lProductionOrderPosID
        )
        {
            Recordset oRSProductionOrderPos = null;

            oRSProductionOrderPos = DataMethods.grsGetDBRecordset(
                oClientinfo,
                "*",
                "tdProductionOrderPositions",
                "ProductionOrderPosID=" + lProductionOrderPosID,
                "",
                "",
                PublicEnums.wfEnumDataSources.wfDataSourceData
            );


            // Uses the stored base quantity as it is, without the view-quantity multiplication or
            // unit conversion that the position tree applies.
            return (
                // Pos
                XmlFunctions.gsXMLEncode(oRSProductionOrderPos.get_Fields("DescriptionText").sValue)

                // Mengenangabe
                + " " + DataTypeFunctions.gsFormatNumber(oRSProductionOrderPos.get_Fields("ComponentBaseQuantity").cValue, oRSProductionOrderPos.get_Fields("ComponentPosDecimals").lValue)
                + " " + XmlFunctions.gsXMLEncode(oRSProductionOrderPos.get_Fields("ComponentPosUnit").sValue)
            );
        }


        /// <summary>
        /// Builds the tree of an order and its sub-orders, which are linked through
        /// MainProductionOrderID. With bRefCall true the wfTreeView wrapper is left out so the node
        /// can be embedded in another tree. With bContextMenu true the root gets ContextMainOrder.
        /// </summary>
        public static string gsGetProductionOrderReferncesTree(
            ClientInfo oClientInfo, int lProductionOrderID,
            bool bRefCall = false, bool bContextMenu = false)
        {
            string sOutputXML = "";
            Recordset oRSProductionOrders;
            string sSQL = "";

            // Restarts the shared counter for this build.
            mlTreeNodeCount = 0;


            // Erst einmal den Root-Knoten digieren...
            sSQL = "SELECT * FROM tdProductionOrders PO" +
                " INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID" +
                " WHERE ProductionOrderID=" + lProductionOrderID;
            // The inner join drops an order whose ComponentID has no row in tdComponents, so such
            // an order ends up on the EOF path.
            oRSProductionOrders = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            // A missing root yields an empty string, not even the wrapper element.
            if (oRSProductionOrders.EOF)
                return "";


            if (!bRefCall)
                sOutputXML += "<wfTreeView>";

            // The root ID is the bare order ID and the text is "OrderNumber - DescriptionText",
            // for example "4711 - Frame".
            sOutputXML +=
            "<TreeViewNode>" + StringFunctions.vbCrLf() +
            "<ID>" + oRSProductionOrders.get_Fields("ProductionOrderID").sValue + "</ID>" + StringFunctions.vbCrLf() +
            "<Text>" + XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("OrderNumber").sValue) + " - " + XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("DescriptionText").sValue) + "</Text>" + StringFunctions.vbCrLf();


            if (bContextMenu)
                sOutputXML += "<ContextMenu>ContextMainOrder</ContextMenu>" + StringFunctions.vbCrLf();


            // Unterknoten einfügen
            sOutputXML += sGetProductionOrderSubNodes(oClientInfo, lProductionOrderID, bContextMenu);


            // Closed only after the sub-nodes are appended, so they nest inside the root.
            sOutputXML += "</TreeViewNode>";


            if (!bRefCall)
                sOutputXML += "</wfTreeView>";


            return sOutputXML;
        }


        /// <summary>
        /// Depth-first walk: for each order whose MainProductionOrderID equals lParentID, emits a
        /// node and then recurses with that order's ID. A branch ends when the query returns no
        /// rows.
        /// </summary>
        private static string sGetProductionOrderSubNodes(ClientInfo oClientInfo,
                                                                int lParentID,
                                                                bool bContextMenu = false)
        {
            Recordset oRSProductionOrders;
            string sSQL;


            // cOutputXML collects the sibling nodes of this level, while cSubOutputXML holds the
            // subtree of the current row only.
            FastString cOutputXML = new FastString();
            FastString cSubOutputXML = new FastString();


            mlTreeNodeCount++;


            // Unterknoten que ProduktionOrders
            sSQL = "SELECT * FROM tdProductionOrders PO" +
                " INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID" +
                " WHERE MainProductionOrderID=" + lParentID;
            oRSProductionOrders = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRSProductionOrders.EOF)
            {
                // Sub-order IDs are bare order IDs, like the root's, and each node gets an empty
                // Data element.
                cOutputXML.bAppend("<TreeViewNode>" + StringFunctions.vbCrLf() +
                                    "<ID>" + oRSProductionOrders.get_Fields("ProductionOrderID").sValue);
                cOutputXML.bAppend("</ID>" + StringFunctions.vbCrLf() +
                                        "<Text>");
                cOutputXML.bAppend(XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("OrderNumber").sValue) + " - " + XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("DescriptionText").sValue));
                
                cOutputXML.bAppend("</Text><Data></Data>" + StringFunctions.vbCrLf());


                // Sub-orders get ContextSubOrder to tell them apart from the root's
                // ContextMainOrder.
                if (bContextMenu)
                    cOutputXML.bAppend("<ContextMenu>ContextSubOrder</ContextMenu>");


                // Prüfen, ob es Unternodes für den Pos gibt
                cSubOutputXML.bAppend(sGetProductionOrderSubNodes(oClientInfo, oRSProductionOrders.get_Fields("ProductionOrderID").lValue, bContextMenu));


                // The children go inside the node before it is closed.
                cOutputXML.bAppend(cSubOutputXML.sString);


                cOutputXML.bAppend("</TreeViewNode>");
                oRSProductionOrders.MoveNext();
                // Cleared after every row so the next sibling does not repeat this row's children.
                cSubOutputXML.bClear();
            }
            oRSProductionOrders.Close();


            return cOutputXML.sString;
        }



        /// <summary>
        /// sGetProductionOrderPosNodes
        /// </summary>
        /// <param name="lParentID">ProductionOrderID oder ProductionOrderPosID</param>
        /// <param name="bRootCall">handelt es sich um den aufruf auf oberster ebene?</param>
        /// <param name="lParentPosID">ProductionOrderPosID des übergeordneten Knotens</param>
        /// <param name="bContextMenu">Liste           "Context&lt;EntityName des WarenType>
        ///                     Dokument   "ContextMainOrder"
        ///                     Dokument   "ContextSubOrder"</param>
        /// <param name="bRefPA">wurde aufruf aus sGetProductionOrderPosNodes der selben Funktion aufgerufen</param>
        /// <param name="cViewQuantity">Menge anzeige zum Auswertung einbeziehen</param>
        /// <returns></returns>
        private static string sGetProductionOrderPosNodes(ClientInfo oClientInfo,
                                                                int lParentID,
                                                                bool bRootCall = false,
                                                                int lParentPosID = 0,
                                                                bool bContextMenu = false,
                                                                bool bRefPA = false,
                                                                bool bWithBaseQuantity = false,
                                                                int lStockProofType = 0, // 1=Makro 2=Mikro 3;Charge
                                                                decimal cViewQuantity = -1,
                                                                DateTime dtStockProofDate = new DateTime())
        {
            // Recursive walk over positions. With bRootCall true, lParentID is an order ID and the
            // top-level positions (ParentID 0) are read. Otherwise lParentID is a position ID and
            // its direct children are read. For each row it works out colours and quantities,
            // writes the node, and recurses into child positions or into a referenced order.
            Recordset oRSProductionOrderPos;
            string sSQL;


            // Same split as the sub-order walk: siblings in cOutputXML, the current row's subtree
            // in cSubOutputXML.
            FastString cOutputXML = new FastString();
            FastString cSubOutputXML = new FastString();


            int lPORefID;
            string sNumberString = "";
            // These values are declared once and reassigned row by row inside the loop.
            decimal cStockQuantity = 0;
            string sStockQuantityColor = "";
            bool bViewStockQuantity = false;
            string sExternalProductionCSS = "";
            string sNormalCSSColor = "";
            decimal cPosQuantity = 0;
            decimal cPosBaseQuantity = 0;


            mlTreeNodeCount++;


            // Umselektieren, welche Positionen genommen werden sollen

            // Der "Doppelte" Aufruf der Funktion mit dem RootCall wird veranlasst dadurch das Artikel grundsätzlich
            // als Referenz auf ein eigenständiges Erzeugnis verweisen
            if (bRootCall)
                sSQL = "SELECT * , (select top 1 productionorderposid from tdProductionOrderPositions as possub where possub.ParentID=tdProductionOrderPositions.productionorderposid) as SubProductionOrderPosID FROM tdProductionOrderPositions" +
                    " WHERE ProductionOrderID=" + lParentID + " AND ParentID =0" +
                    " ORDER BY PosIndex";
            else
                sSQL = "SELECT * , (select top 1 productionorderposid from tdProductionOrderPositions as possub where possub.ParentID=tdProductionOrderPositions.productionorderposid) as SubProductionOrderPosID FROM tdProductionOrderPositions" +
                    " WHERE ParentID=" + lParentID +
                    " ORDER BY PosIndex";


            // The subquery fills SubProductionOrderPosID with one child position's ID, and the
            // recursion check below treats a non-zero value as "has children". ORDER BY PosIndex
            // keeps siblings in their stored order.
            oRSProductionOrderPos = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRSProductionOrderPos.EOF)
            {
                // welche die Status Extern-Produzieren oder Extern Bearbeitung haben , sind im Erzeugnistree in der Farbe grün (anstatt rot) zu markieren.
                if (dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gbIsExternalProduction(oClientInfo, oRSProductionOrderPos.get_Fields("ExternalProduction").lValue) 
                    || dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gbIsExternalProductionInformation(oClientInfo, oRSProductionOrderPos.get_Fields("ExternalProduction").lValue))
                {
                    // The pair chosen here feeds the stock colouring below: the first colour marks
                    // a shortage, the second is the normal text colour.
                    sExternalProductionCSS = "lightred";
                    sNormalCSSColor = "green";
                }
                else
                {
                    sExternalProductionCSS = "red";
                    sNormalCSSColor = "black";

                }

                
                // A negative cViewQuantity, such as the default -1, takes the quantity from the
                // order's overall state. Otherwise it is base quantity times view quantity, for
                // example 4 × 3 = 12. Recursion passes cViewQuantity × ComponentBaseQuantity, so a
                // view of 2 and a base of 3 gives a child a view of 6. With -1, a positive base
                // stays negative and the children keep using state quantities, but a base of 0
                // passes 0 and the children then show 0.
                if(cViewQuantity < 0)
                    cPosQuantity = ProductionTools.gcGetProductionOrderOverallStateQuantity(oClientInfo,
                                                oRSProductionOrderPos.get_Fields("ProductionOrderID").lValue,
                                                oRSProductionOrderPos.get_Fields("ProductionOrderPosID").lValue,
                                                0, oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue);
                else
                    cPosQuantity = oRSProductionOrderPos.get_Fields("ComponentBaseQuantity").cValue * cViewQuantity;


                // Umrechung in diejenige Einheit, wie im Artikelposten eingegeben wurde
                if (oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue == 1 || oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue == 2)
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, cPosQuantity, oRSProductionOrderPos.get_Fields("ComponentPosUnit").sValue, oRSProductionOrderPos.get_Fields("ReferenceKeyID").lValue, ref cPosBaseQuantity);
                else
                    cPosBaseQuantity = cPosQuantity;
                

                // sNumberString preparieren
                sNumberString = DataTypeFunctions.gsFormatNumber(cPosBaseQuantity, oRSProductionOrderPos.get_Fields("ComponentPosDecimals").lValue);
                // Just above, only types 1 and 2 convert cPosQuantity into ComponentPosUnit, and
                // other types keep it unchanged. Type 3 is then labelled "mal" instead of a unit,
                // and type 4 has its number string cleared further down.
                if (oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue != 3)
                    sNumberString += " " + XmlFunctions.gsXMLEncode(oRSProductionOrderPos.get_Fields("ComponentPosUnit").sValue);
                else
                    sNumberString += " "+"mal";

                
                // Stock is checked only for types 1 and 2, and only when lStockProofType is
                // positive. The private default of 0 turns the check off, and the public builder's
                // default of 1 turns it on.
                if ((oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue == 1 || oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue == 2) && lStockProofType > 0)
                {
                    // Asks for the stock of the referenced product and variant at dtStockProofDate
                    // under the chosen proof type, passing the current order and position.
                    cStockQuantity = ProductionTools.gcGetProductStock(oClientInfo,
                                                            oRSProductionOrderPos.get_Fields("ReferenceKeyID").lValue,
                                                            oRSProductionOrderPos.get_Fields("ReferenceKeyVariantID").lValue,
                                                            dtStockProofDate, lStockProofType,
                                                            oRSProductionOrderPos.get_Fields("ProductionOrderID").lValue,
                                                            oRSProductionOrderPos.get_Fields("ProductionOrderPosID").lValue);

                    // A shortage means stock below the needed quantity, for example 6 against 10,
                    // and uses the shortage colour. Rows with ExternalProduction 11 always keep
                    // the normal colour.
                    if (cStockQuantity < cPosBaseQuantity && oRSProductionOrderPos.get_Fields("ExternalProduction").lValue != 11)
                        sStockQuantityColor = sExternalProductionCSS;
                    else
                        sStockQuantityColor = sNormalCSSColor;
                    // Makes the label show the stock figure in brackets.
                    bViewStockQuantity = true;
                }
                else
                {
                    sStockQuantityColor = sNormalCSSColor;
                    bViewStockQuantity = false;
                }


                // A non-zero value means this position stands for another production order, whose
                // positions become this node's children.
                lPORefID = oRSProductionOrderPos.get_Fields("ReferenceProductionOrderID").lValue;


                // The node ID is "OrderID-PosID-ParentID-lParentPosID", for example "12-340-0-0"
                // for a top-level position of the root order. lParentPosID stays 0 until the walk
                // crosses into a referenced order.
                cOutputXML.bAppend("<TreeViewNode>" + StringFunctions.vbCrLf() +
                                    "<ID>" + oRSProductionOrderPos.get_Fields("ProductionOrderID").sValue + "-" + oRSProductionOrderPos.get_Fields("ProductionOrderPosID").sValue);
                cOutputXML.bAppend("-" + oRSProductionOrderPos.get_Fields("ParentID").sValue);
                cOutputXML.bAppend("-" + lParentPosID);
                // The NOBR and DIV markup is XML-encoded, so it is carried as text inside Text and
                // not as child elements.
                cOutputXML.bAppend("</ID>" + StringFunctions.vbCrLf() +
                                    "<Text>" + XmlFunctions.gsXMLEncode("<NOBR>"));


                // Spanten mit Referenz auf ein Erzeugnis sollen anders angezeigt werden als die "normalen" Spanten
                // Parameter bRefPA kann von übergeordneter Spante kommen, sollte die Referenz vom Typ tEigenerzeugnis sein
                if (lPORefID != 0 || bRefPA)
                {
                    // Italic is used both for a referencing position and for everything below a
                    // reference, since bRefPA is passed down.
                    cOutputXML.bAppend(XmlFunctions.gsXMLEncode("<DIV style='font-style:italic;color:"+ sStockQuantityColor + "'>"));


                    // When only bRefPA is set, lPORefID is 0 and the lookup asks for order 0. The
                    // order number and dash are prefixed only when a non-empty value comes back.
                    string sRefNr = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lPORefID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sRefNr.bIsNotNullOrEmpty())
                        sRefNr = sRefNr + "-";

                    cOutputXML.bAppend(XmlFunctions.gsXMLEncode(sRefNr + XmlFunctions.gsXMLEncode(dorrador.BusinessTasks.Manufacturing.Components.Functions.gsGetTypeNumber(oClientInfo, oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue, oRSProductionOrderPos.get_Fields("ReferenceKeyID").lValue)) + " " + XmlFunctions.gsXMLEncode(oRSProductionOrderPos.get_Fields("DescriptionText").sValue)) + " " + sNumberString);
                 

                    // Appends the stock figure after the quantity, formatted with the position's
                    // decimals and followed by its unit.
                    if (bViewStockQuantity)
                        cOutputXML.bAppend(" (" + DataTypeFunctions.gsFormatNumber(cStockQuantity, oRSProductionOrderPos.get_Fields("ComponentPosDecimals").lValue) + " " + oRSProductionOrderPos.get_Fields("ComponentPosUnit").sValue + ")");

                    cOutputXML.bAppend(XmlFunctions.gsXMLEncode("</DIV>"));
                }
                else
                {
                    // Mengenangabe nicht bei Textpos
                    if (oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue != 4)
                        cOutputXML.bAppend(XmlFunctions.gsXMLEncode("<DIV style='color:"+ sStockQuantityColor + "'>"));
                    else
                        sNumberString = "";

                    // For text positions (type 4) no DIV is opened and the quantity string is
                    // empty, so only the type number and description appear.
                    cOutputXML.bAppend(XmlFunctions.gsXMLEncode(dorrador.BusinessTasks.Manufacturing.Components.Functions.gsGetTypeNumber(oClientInfo, oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue, oRSProductionOrderPos.get_Fields("ReferenceKeyID").lValue)) + " " + XmlFunctions.gsXMLEncode(oRSProductionOrderPos.get_Fields("DescriptionText").sValue) + " " + sNumberString);
                    
                    if (bViewStockQuantity)
                        cOutputXML.bAppend(" (" + DataTypeFunctions.gsFormatNumber(cStockQuantity, oRSProductionOrderPos.get_Fields("ComponentPosDecimals").lValue) + " " + oRSProductionOrderPos.get_Fields("ComponentPosUnit").sValue + ")");
              

                    // Closes the DIV only in the case where one was opened above.
                    if (oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue != 4)
                        cOutputXML.bAppend(XmlFunctions.gsXMLEncode("</DIV>"));
                }


                cOutputXML.bAppend(XmlFunctions.gsXMLEncode("</NOBR>") +
                                    "</Text>");
       

                // Data carries the position type and the referenced order ID joined by "$%$", for
                // example "1$%$0".
                cOutputXML.bAppend("<Data>" + oRSProductionOrderPos.get_Fields("ComponentPosTypeID").sValue + "$%$" + oRSProductionOrderPos.get_Fields("ReferenceProductionOrderID").sValue + "</Data>" + StringFunctions.vbCrLf());


                if (bContextMenu)
                {
                    // The menu name is "Context" followed by the position type's EntityName, read
                    // through the cached lookup.
                    string sEntityName = DataMethods.gsGetDBValueCache(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" + oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    cOutputXML.bAppend("<ContextMenu>Context" + sEntityName + "</ContextMenu>");
                }


                // Without a reference, the walk recurses only when a child position exists,
                // keeping lParentPosID and bRefPA. With a reference, it restarts at the referenced
                // order's top-level positions (bRootCall true). It then passes this position's ID
                // as lParentPosID and sets bRefPA, so the whole referenced subtree is drawn
                // italic.
                if (lPORefID == 0) // kein referenziertes Erzeugnis
                {
                    // Beziehungen an untergeordnete Komponenten, deren Daten dann in den selben Tree geschrieben werden
                    if (oRSProductionOrderPos.get_Fields("SubProductionOrderPosID").lValue != 0)
                        cSubOutputXML.bAppend(sGetProductionOrderPosNodes(oClientInfo,
                                                                            oRSProductionOrderPos.get_Fields("ProductionOrderPosID").lValue,
                                                                            false,
                                                                            lParentPosID,
                                                                            bContextMenu,
                                                                            bRefPA,
                                                                            bWithBaseQuantity,
                                                                            lStockProofType,
                                                                            cViewQuantity * oRSProductionOrderPos.get_Fields("ComponentBaseQuantity").cValue,
                                                                            dtStockProofDate));
                }
                else // ein referenziertes Erzeugnis
                {
                    // neues Erzeugnis mit eigenen Produktionsorders
                    cSubOutputXML.bAppend(sGetProductionOrderPosNodes(oClientInfo,
                                                                        oRSProductionOrderPos.get_Fields("ReferenceProductionOrderID").lValue,
                                                                        true,
                                                                        oRSProductionOrderPos.get_Fields("ProductionOrderPosID").lValue,
                                                                        bContextMenu,
                                                                        true,
                                                                        bWithBaseQuantity,
                                                                        lStockProofType,
                                                                        cViewQuantity * oRSProductionOrderPos.get_Fields("ComponentBaseQuantity").cValue,
                                                                        dtStockProofDate));
                }


                // A leaf keeps the plain icon. A node with children gets the "NoExpand" variant
                // while collapsed, for example part.gif becomes partNoExpand.gif. Both cases get
                // the "Expand" variant as the expanded image.
                string sIconPath = ASPComponents.sGetIconPath(oClientInfo, oRSProductionOrderPos.get_Fields("ComponentPosTypeID").lValue);
                if (sIconPath.bIsNotNullOrEmpty())
                {
                    if (cSubOutputXML.sString.bIsNullOrEmpty())
                        cOutputXML.bAppend("<Image>" + oClientInfo.sWebPageRoot + "/" + sIconPath + "</Image>");
                    else
                        cOutputXML.bAppend("<Image>" + oClientInfo.sWebPageRoot + "/" + StringFunctions.Replace(sIconPath, ".gif", "NoExpand.gif", true) + "</Image>");

                    cOutputXML.bAppend("<ExpandedImage>" + oClientInfo.sWebPageRoot + "/" + StringFunctions.Replace(sIconPath, ".gif", "Expand.gif", true) + "</ExpandedImage>");
                } 


                // The subtree follows the image elements and comes before the closing tag.
                cOutputXML.bAppend(cSubOutputXML.sString);


                cOutputXML.bAppend("</TreeViewNode>");
                oRSProductionOrderPos.MoveNext();
                // Cleared so the next sibling starts with an empty subtree.
                cSubOutputXML.bClear();
            }
            oRSProductionOrderPos.Close();



            return cOutputXML.sString;
        }


        /// <summary>
        /// Public entry for the position tree. It wraps the root order node around the positions
        /// walk, and bRefCall and bContextMenu work as in the references tree. By default it checks
        /// stock with proof type 1, uses state quantities (cViewQuantity -1) and passes
        /// default(DateTime) as the proof date.
        /// </summary>
        public static string gsGetProductionOrderTree(ClientInfo oClientInfo,
                                                        int lProductionOrderID,
                                                        bool bRefCall = false, bool bContextMenu = false,
                                                                bool bWithBaseQuantity = false,
                                                                int lStockProofType = 1, // 1=Marko, 2=Mikro, 3=Charge
                                                                decimal cViewQuantity = -1,
                                                                DateTime dtStockProofDate = new DateTime())
        {
            FastString cOutputXML = new FastString();
            Recordset oRSProductionOrders;
            string sSQL = "";

            // Restarts the shared counter for this build.
            mlTreeNodeCount = 0;


            // Erst einmal den Root-Knoten digieren...
            sSQL = "SELECT * FROM tdProductionOrders PO" +
                " INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID" +
                " WHERE ProductionOrderID=" + lProductionOrderID;
            // Uses the same inner join as the references tree, so an order without a matching
            // component returns an empty string.
            oRSProductionOrders = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (oRSProductionOrders.EOF)
                return "";


            if (!bRefCall)
                cOutputXML.bAppend("<wfTreeView>");

            cOutputXML.bAppend("<TreeViewNode>" + StringFunctions.vbCrLf() +
            "<ID>" + oRSProductionOrders.get_Fields("ProductionOrderID").sValue + "</ID>" + StringFunctions.vbCrLf() +
            "<Text>" + XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("OrderNumber").sValue) + " - " + XmlFunctions.gsXMLEncode(oRSProductionOrders.get_Fields("DescriptionText").sValue) + "</Text>" + StringFunctions.vbCrLf());


            if (bContextMenu)
                cOutputXML.bAppend("<ContextMenu>ContextMainOrder</ContextMenu>" + StringFunctions.vbCrLf());


            // Starts the walk at the order's top-level positions, with lParentPosID 0 and no
            // reference styling.
            cOutputXML.bAppend(sGetProductionOrderPosNodes(oClientInfo, lProductionOrderID, true, 0, bContextMenu, false, bWithBaseQuantity, lStockProofType, cViewQuantity, dtStockProofDate));


            cOutputXML.bAppend("</TreeViewNode>");


            // The wrapper is closed only when it was opened, which keeps the markup balanced for
            // embedding.
            if (!bRefCall)
                cOutputXML.bAppend("</wfTreeView>");


            return cOutputXML.sString;
        }



    }
}
