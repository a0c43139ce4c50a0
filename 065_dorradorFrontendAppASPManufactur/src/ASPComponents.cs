/*
 * Builds the XML markup for a web tree view of a component's positions. GetComponentTree reads the
 * component row, may precompute display quantities, resets the shared node counter and wraps the
 * result of GetComponentNodes. GetComponentNodes walks tdComponentPos recursively. A position
 * either descends into its child positions or, when ReferenceIsFixed is negative, into the root
 * positions of the component matching the referenced product, variant and version. Each node's
 * text is XML-encoded DIV markup, colored by an optional stock check and external production, with
 * icons from sGetIconPath.
 */
using System;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using fTools = dorrador.Sys.Tools.BasicFunctions;
using ProductionOrderFunctions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions;



namespace dorrador.FrontendApp.ASPManufacturing
{
    public class ASPComponents
    {
        /// <summary>
        /// Static counter shared by every call; GetComponentTree resets it to zero, and each
        /// GetComponentNodes call that passes the before-event hook increments it, so its value
        /// depends on the order of traversal.
        /// </summary>
        public static int mlTreeNodeCount;

        /// <summary>
        /// Returns an empty string when the component row does not exist. Otherwise returns one
        /// TreeViewNode for the component with its positions nested inside. bRefCall leaves out the
        /// outer wfTreeView element so the result can be embedded in another tree. cCalcQuantity
        /// multiplies every position quantity shown.
        /// </summary>
        public static string GetComponentTree(ClientInfo oClientInfo, int lComponentID, bool bRefCall = false, decimal cViewQuantity = decimal.Zero, bool bContextMenu = false, decimal cCalcQuantity = 1, bool bStockProof = false, int lStockProofType = 0, DateTime dtStockProofDate = default(DateTime))
        {
            string sResult = "";
            Recordset rstGeneral;
            string sSQL;
            string sQuantities;
            string[] sQuantitiesArr;
            Collection colQuantities = null;

            // Display quantities are only precomputed for a positive cViewQuantity; otherwise
            // colQuantities stays null and GetComponentNodes shows Quantity times cCalcQuantity.
            if (cViewQuantity > decimal.Zero)
            {
                sQuantities = Functions.gsGetComponentQuantities(oClientInfo, lComponentID,
                                                                 cViewQuantity, true, false, 0, true);
                if (sQuantities.bIsNotNullOrEmpty())
                {
                    // Entries are separated by "$!$" and each entry is split on ";", with part 0
                    // used as the collection key and part 1 as the stored value. The loop stops
                    // one short of the last element, so the segment after the final separator is
                    // never added: "A;1$!$B;2$!$" yields keys A and B.
                    sQuantitiesArr = StringFunctions.Split(sQuantities, "$!$");
                    colQuantities = new Collection();
                    for (int i1 = 0, loopTo = fTools.UBound(sQuantitiesArr) - 1; i1 <= loopTo; i1++)
                        colQuantities.Add(StringFunctions.Split(sQuantitiesArr[i1], ";")[1],
                                         StringFunctions.Split(sQuantitiesArr[i1], ";")[0]);
                }
            }
            // Reset before the recursion so node IDs built from the counter start from the same
            // base on each tree.
            mlTreeNodeCount = 0;

            sSQL = "SELECT * FROM tdComponents WHERE ComponentID=" + lComponentID;
            rstGeneral = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            if (rstGeneral.EOF)
                return "";
            if (!bRefCall)
                sResult = "<wfTreeView>";
            // The root node's text is "ComponentNumber - DescriptionText", with each part
            // XML-encoded separately.
            sResult += "<TreeViewNode>" + StringFunctions.vbCrLf() + "<ID>" + rstGeneral.get_Fields("ComponentID").sValue + "</ID>" + StringFunctions.vbCrLf() + "<Text>" + XmlFunctions.gsXMLEncode(rstGeneral.get_Fields("ComponentNumber").sValue) + " - " + XmlFunctions.gsXMLEncode(rstGeneral.get_Fields("DescriptionText").sValue) + "</Text>" + StringFunctions.vbCrLf();
            if (bContextMenu)
                sResult += "<ContextMenu>ContextAdd</ContextMenu>" + StringFunctions.vbCrLf();
            // bRootCall makes GetComponentNodes treat lComponentID as a component ID and select
            // its top-level positions, where ParentID is 0.
            sResult += GetComponentNodes(oClientInfo, lComponentID, bRootCall: true, bIsFixed: false, colQuantities: colQuantities, cCalcQuantity: cCalcQuantity, bContextMenu: bContextMenu, bStockProof: bStockProof, lStockProofType: lStockProofType, dtStockProofDate: dtStockProofDate);
            sResult += "</TreeViewNode>";
            if (!bRefCall)
                sResult += "</wfTreeView>";
            return sResult;
        }

        /// <summary>
        /// Returns the concatenated TreeViewNode elements for all positions under lParentID,
        /// ordered by PosIndex, each followed by its own subtree. The input is a component ID when
        /// bRootCall is set and a ComponentPosID otherwise. bIsFixed marks recursion inside a
        /// referenced component. lParentPosID is the referencing position, and cCalcQuantity is the
        /// accumulated quantity multiplier.
        /// </summary>
        private static string GetComponentNodes(ClientInfo oClientInfo, int lParentID, bool bRootCall = false, bool bIsFixed = false, int lParentPosID = 0, Collection colQuantities = null, bool bContextMenu = false, decimal cCalcQuantity = 1, bool bStockProof = false, int lStockProofType = 0, DateTime dtStockProofDate = default(DateTime))
        {
            Recordset rstNodes;
            string sSQL;
            var sbNodes = new FastString();
            var sbNodeChilds = new FastString();
            int lComponentID, lIsFixed;
            string sImagePath;
            int lCurFix;
            decimal cStock = default(decimal);
            string sStockColor;
            var oCalcParams = new DynamicObject();

            oCalcParams.set_Prop("ParentID", lParentID);
            oCalcParams.set_Prop("RootCall", bRootCall);
            // A before-event handler can take over by setting Return; its Result is returned
            // unchanged and the node counter is not incremented.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ASPComponents", "GetComponentNodes", "", oCalcParams);
            if (oCalcParams.get_bProp("Return", false))
                return oCalcParams.get_sProp("Result", "");
            mlTreeNodeCount += 1;
            // A zero parent yields no nodes, for example when the referenced component lookup
            // below falls back to its default of 0.
            if (lParentID == 0)
            { // Kein Parent definiert
                return string.Empty;
            }

            if (bRootCall) 
                sSQL = "SELECT * FROM tdComponentPos WHERE ComponentID=" + lParentID + " AND ParentID =0 ORDER BY PosIndex";
            else
                sSQL = "SELECT * FROM tdComponentPos WHERE ParentID=" + lParentID + " ORDER BY PosIndex";
            rstNodes = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceData);

            while (!rstNodes.EOF)
            {
                bool currentIsStock;
                // IsStock comes from the product type of the referenced product and defaults to
                // false when no product row matches.
                currentIsStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProducts p INNER JOIN tdProductTypes pt " +
                                                          "ON p.ProductType=pt.ProductTypeID", 
                                                          "p.ProductID=" + rstNodes.get_Item("ReferenceKeyID").lValue, false, 
                                                           wfEnumDataSources.wfDataSourceData);

                bool isBelowMinStock = false;
                decimal cTempQuantity = 0;
                // The stock check only applies to position types 1 and 2; every other type skips
                // it and is colored by external production alone.
                if (bStockProof && (rstNodes.get_Fields("ComponentPosTypeID").lValue == 1 
                    || rstNodes.get_Fields("ComponentPosTypeID").lValue == 2))
                {
                    if (currentIsStock)
                    {
                        cStock = Functions.gcGetProductStock(oClientInfo, rstNodes.get_Fields("ReferenceKeyID").lValue, 
                                                             rstNodes.get_Fields("ReferenceKeyVariantID").lValue, dtStockProofDate, lStockProofType);

                        // Stock is converted into the position's unit only when the position's
                        // base unit differs from it.
                        if (rstNodes.get_Item("BaseUnit").sValue != rstNodes.get_Item("ComponentPosUnit").sValue)
                        {
                            decimal cStockTemp = 0;
                            ProductUnit.gbConvertToTargetUnit(oClientInfo, cStock, rstNodes.get_Item("ComponentPosUnit").sValue, rstNodes.get_Item("ReferenceKeyID").lValue, ref cStockTemp);
                            cStock = cStockTemp;
                        }
                    }
                    

                    decimal cProductQuantity;
                    // Sums BaseQuantity over all positions of this component with the same type,
                    // product and variant, so a product used on several positions is checked by
                    // its total requirement.
                    cProductQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseQuantity)", "tdComponentPos", "ComponentID=" + rstNodes.get_Item("ComponentID").cValue + " AND ComponentPosTypeID="
                                                                + rstNodes.get_Item("ComponentPosTypeID").lValue + " AND ReferenceKeyID=" + rstNodes.get_Item("ReferenceKeyID").lValue +
                                                                " AND ReferenceKeyVariantID=" + rstNodes.get_Item("ReferenceKeyVariantID").lValue, decimal.Zero, wfEnumDataSources.wfDataSourceData);
                    // If the sum exceeds this row's BaseQuantity, the product occurs more than
                    // once and the converted total is used. For example, BaseQuantity 2 and 3 on
                    // two rows give a sum of 5, which is greater than 2, so the requirement
                    // becomes the converted 5 times cCalcQuantity.
                    if (cProductQuantity > rstNodes.get_Item("BaseQuantity").cValue)
                    {
                        isBelowMinStock = true;
                        decimal cBaseQuantity = 0;
                        ProductUnit.gbConvertToTargetUnit(oClientInfo, cProductQuantity, rstNodes.get_Item("ComponentPosUnit").sValue, rstNodes.get_Item("ReferenceKeyID").lValue, ref cBaseQuantity);
                        cTempQuantity = cBaseQuantity * cCalcQuantity;
                    }
                    else
                    {
                        cTempQuantity = rstNodes.get_Fields("Quantity").cValue * cCalcQuantity;
                    }
                    // Red means the required quantity exceeds stock for a stock product whose
                    // ExternalProduction value is not 11. Otherwise external production gives
                    // green and everything else black.
                    if (rstNodes.get_Fields("ExternalProduction").lValue != 11 && currentIsStock && cTempQuantity > cStock)
                        sStockColor = "red";
                    else if (ProductionOrderFunctions.gbIsExternalProduction(oClientInfo, rstNodes.get_Fields("ExternalProduction").lValue))
                        sStockColor = "green";
                    else
                        sStockColor = "black";
                }
                else
                {
                    if (ProductionOrderFunctions.gbIsExternalProduction(oClientInfo, rstNodes.get_Fields("ExternalProduction").lValue))
                        sStockColor = "green";
                    else
                        sStockColor = "black";
                    cStock = decimal.Zero;
                }

                lIsFixed = rstNodes.get_Fields("ReferenceIsFixed").lValue;
                // lCurFix is 2 whenever the node lies inside a referenced component (bIsFixed). It
                // is 1 for a row with a nonzero ReferenceIsFixed outside one, and 0 otherwise; it
                // ends up in Data and drives styling and the context menu.
                if ((lIsFixed != 0 & bIsFixed) | bIsFixed)
                    lCurFix = 2;
                else if (lIsFixed != 0 && !bIsFixed)
                    lCurFix = 1;
                else
                    lCurFix = 0;
                // The ID is ComponentID-ComponentPosID. Inside referenced subtrees the referencing
                // position and the node counter are appended, so the same positions reached
                // through different references get different IDs.
                sbNodes.bAppend("<TreeViewNode>" + StringFunctions.vbCrLf() + "<ID>" + rstNodes.get_Fields("ComponentID").sValue + "-" + rstNodes.get_Fields("ComponentPosID").sValue);
                if (bIsFixed)
                    sbNodes.bAppend("-" + lParentPosID + "-" + mlTreeNodeCount);
                sbNodes.bAppend("</ID>" + StringFunctions.vbCrLf() + "<Text>");
                string cssStyle = "";
                // Firefox and Edge get an extra relative offset of 2px on the node DIV.
                if (Tools.gbIsFireFox(oClientInfo) || Tools.gbIsEdge(oClientInfo))
                    cssStyle = ";position:relative;top:2px;";
                // Inside referenced subtrees black turns gray and any other color, green included,
                // turns #ff3333; these nodes, like lCurFix 1, are italic.
                if (lCurFix == 2)
                {
                    if (sStockColor == "black")
                        sStockColor = "gray";
                    else
                        sStockColor = "#ff3333";
                    sbNodes.bAppend(XmlFunctions.gsXMLEncode("<DIV style='font-style:italic;color:" + sStockColor + cssStyle + "'>"));
                }
                else if (lCurFix == 1)
                    sbNodes.bAppend(XmlFunctions.gsXMLEncode("<DIV style='font-style:italic;color:" + sStockColor + cssStyle + "'>"));
                else
                    sbNodes.bAppend(XmlFunctions.gsXMLEncode("<DIV style='color:" + sStockColor + cssStyle + "'>"));
                if (colQuantities is null)
                    sbNodes.bAppend(XmlFunctions.gsXMLEncode(Functions.gsGetTypeNumber(oClientInfo, rstNodes.get_Fields("ComponentPosTypeID").lValue, rstNodes.get_Fields("ReferenceKeyID").lValue)) + " " +
                                              XmlFunctions.gsXMLEncode(rstNodes.get_Fields("DescriptionText").sValue) + " " +
                                              DataTypeFunctions.gsFormatNumber(rstNodes.get_Fields("Quantity").cValue * cCalcQuantity, rstNodes.get_Fields("ComponentPosDecimals").lValue) + " " +
                                              XmlFunctions.gsXMLEncode(rstNodes.get_Fields("ComponentPosUnit").sValue));
                else
                {
                    // Lookup key for the precomputed quantities. There is no separator between
                    // ComponentPosID and PosIndex: component 5, position 12, index 3, parent 0 and
                    // lParentPosID 0 give "5_123_0_0".
                    string strIndex = rstNodes.get_Fields("ComponentID").sValue + "_" + rstNodes.get_Fields("ComponentPosID").sValue + rstNodes.get_Fields("PosIndex").sValue + "_"
                                        + rstNodes.get_Fields("ParentID").sValue + "_" + lParentPosID;

                    sbNodes.bAppend(XmlFunctions.gsXMLEncode(Functions.gsGetTypeNumber(oClientInfo, rstNodes.get_Fields("ComponentPosTypeID").lValue, rstNodes.get_Fields("ReferenceKeyID").lValue)) + " " +
                                                XmlFunctions.gsXMLEncode(rstNodes.get_Fields("DescriptionText").sValue) + " " +
                                                DataTypeFunctions.gsFormatNumber(DataTypeFunctions.gcCCur(colQuantities[strIndex]), rstNodes.get_Fields("ComponentPosDecimals").lValue) + " " +
                                                XmlFunctions.gsXMLEncode(rstNodes.get_Fields("ComponentPosUnit").sValue));
                }
                // The stock suffix is shown only for stock products when the stock check applied
                // to this row.
                if ((currentIsStock && bStockProof && (rstNodes.get_Fields("ComponentPosTypeID").lValue == 1 
                    || rstNodes.get_Fields("ComponentPosTypeID").lValue == 2)))
                {
                    if (isBelowMinStock)
                    {
                        // The bracketed figure is the summed requirement, shown only when the
                        // product appears on more than one position.
                        sbNodes.bAppend(" [" + DataTypeFunctions.gsFormatNumber(cTempQuantity, rstNodes.get_Fields("ComponentPosDecimals").lValue) + " " +
                                        XmlFunctions.gsXMLEncode(rstNodes.get_Fields("ComponentPosUnit").sValue) + "]");
                    }
                    sbNodes.bAppend(" (" + DataTypeFunctions.gsFormatNumber(cStock, rstNodes.get_Fields("ComponentPosDecimals").lValue) + XmlFunctions.gsXMLEncode(rstNodes.get_Fields("ComponentPosUnit").sValue) + ")");
                }
                sbNodes.bAppend(XmlFunctions.gsXMLEncode("</DIV>"));
                // Data carries the position type ID and lCurFix joined by "$%$".
                sbNodes.bAppend("</Text>" +
                    "<Data>" + rstNodes.get_Fields("ComponentPosTypeID").sValue  + "$%$" + lCurFix + "</Data>" + StringFunctions.vbCrLf());

                // Kontextmenu
                if (bContextMenu)
                {
                    // No context menu is added inside referenced subtrees. Outside them lCurFix is
                    // 0 or 1, giving ContextAll or ContextEdit.
                    if (!bIsFixed)
                    {
                        if (lCurFix == 0 || lCurFix == 2)
                            sbNodes.bAppend("<ContextMenu>ContextAll</ContextMenu>");
                        else
                            sbNodes.bAppend("<ContextMenu>ContextEdit</ContextMenu>");
                    }
                }
                // Subnodes
                if (!(lIsFixed < 0))
                    sbNodeChilds.bAppend(GetComponentNodes(oClientInfo, rstNodes.get_Fields("ComponentPosID").lValue, 
                                                            bIsFixed: bIsFixed, lParentPosID: lParentPosID, colQuantities: colQuantities, 
                                                            bContextMenu: bContextMenu, cCalcQuantity: (rstNodes.get_Fields("Quantity").cValue * cCalcQuantity), 
                                                            bStockProof: bStockProof, lStockProofType: lStockProofType, dtStockProofDate: dtStockProofDate));

                else
                {
                    // A negative ReferenceIsFixed expands the component whose ProductID, VariantID
                    // and VersionID match the referenced product; with no match the lookup returns
                    // 0 and the recursion adds nothing.
                    lComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" + rstNodes.get_Fields("ReferenceKeyID").lValue
                                                            + " AND VariantID=" + rstNodes.get_Fields("ReferenceKeyVariantID").lValue
                                                            + " AND VersionID=" + rstNodes.get_Fields("ReferenceKeyVersionID").lValue, 0, wfEnumDataSources.wfDataSourceData);
                    // The recursion passes this position's ID as lParentPosID and multiplies the
                    // quantity down the tree. For example, Quantity 2 at a multiplier of 3 gives
                    // children a multiplier of 6.
                    sbNodeChilds.bAppend(GetComponentNodes(oClientInfo, lComponentID, bRootCall: true, bIsFixed: true, lParentPosID: rstNodes.get_Fields("ComponentPosID").lValue, 
                                                           colQuantities: colQuantities, bContextMenu: bContextMenu,
                                                           cCalcQuantity: (rstNodes.get_Fields("Quantity").cValue * cCalcQuantity), bStockProof: bStockProof,
                                                           lStockProofType: lStockProofType, dtStockProofDate: dtStockProofDate));
                }
                // Icons depend on the position type; an empty path adds no Image or ExpandedImage
                // elements.
                sImagePath = sGetIconPath(oClientInfo, rstNodes.get_Fields("ComponentPosTypeID").lValue);
                if (sImagePath.bIsNotNullOrEmpty())
                {
                    // The children are built before the icon is chosen, so a node with children
                    // gets the NoExpand variant of the .gif and a leaf keeps the plain icon.
                    if (sbNodeChilds.sString.bIsNullOrEmpty())
                        sbNodes.bAppend("<Image>" + oClientInfo.sWebPageRoot + "/" + sImagePath + "</Image>");
                    else
                        sbNodes.bAppend("<Image>" + oClientInfo.sWebPageRoot + "/" + StringFunctions.Replace(sImagePath, ".gif", "NoExpand.gif", true) + "</Image>");

                    sbNodes.bAppend("<ExpandedImage>" + oClientInfo.sWebPageRoot + "/" + StringFunctions.Replace(sImagePath, ".gif", "Expand.gif", true) + "</ExpandedImage>");
                }
                sbNodes.bAppend(sbNodeChilds.sString);
                sbNodes.bAppend("</TreeViewNode>");
                rstNodes.MoveNext();
                // The child buffer is cleared per row so subtrees do not carry over into the next
                // sibling.
                sbNodeChilds.bClear();
            }

            rstNodes.Close();
            return sbNodes.sString;
        }
        public static string sGetIconPath(ClientInfo oClientInfo, int lComponentPosTypeID)
        {
            // Icon paths come from a cached lookup keyed by position type and default to an empty
            // string.
            return DataMethods.gsGetDBValueCache(oClientInfo, "TreeIconPath", "tdComponentPosTypes", "ComponentPosTypeID=" + lComponentPosTypeID, "", wfEnumDataSources.wfDataSourceData);
        }
    }
}
