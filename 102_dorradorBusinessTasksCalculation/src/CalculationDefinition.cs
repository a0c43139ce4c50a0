/*
 * Loads a cost calculation scheme into keyed positions and works out the value of each position
 * for one quantity. gbLoad reads the definition rows in PosIndex order and merges each position's
 * type-specific detail rows into its property bag. gbCalculate runs mbCalculateDirect once over
 * the objects in oObjects, then alternates mbCalculateIndirect and mbCalculateSum for up to 100
 * passes, because percentage surcharges and sums can depend on each other. Results are stored on
 * the positions under property names that end in the quantity, such as Quantity10, and provisional
 * values sit under TempQuantity until they settle. System events are raised around these steps so
 * that handlers can veto a step or change a value.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using Tools = dorrador.Sys.Tools;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Calculation
{
    namespace Calculation
    {
        /// <summary>
        /// Holds one loaded scheme together with the objects to cost. The same instance can be
        /// calculated for several quantities, because every stored result includes the quantity in
        /// its property name. The key is built from decimal.ToString, which keeps trailing zeros
        /// and follows the current culture, so 10m and 10.0m address different properties.
        /// </summary>
        public class CalculationDefinition
        {
            /// <summary>
            /// Positions are keyed as "ID" plus PosID. mbCalculateIndirect finds a referenced
            /// position through this key. mbCalculateSum walks the collection in order, so running
            /// sums and factor rows depend on that order matching the PosIndex order used by
            /// gbLoad.
            /// </summary>
            public dorrador.Sys.Tools.Collection oPositions = new dorrador.Sys.Tools.Collection();
            /// <summary>
            /// Objects whose costs feed DirectCost positions. The sEntityID of each entry picks the
            /// cost source in mbCalculateDirect. Nothing in this class adds entries, so with an
            /// empty collection every DirectCost position ends up at 0, or at whatever the
            /// SetQuantityPriceDirect handler sets.
            /// </summary>
            public dorrador.Sys.Tools.Collection oObjects = new dorrador.Sys.Tools.Collection();

            /// <summary>
            /// Loads the scheme without a given version by looking one up first and then delegating
            /// to the three-argument overload.
            /// </summary>
            public bool gbLoad(ClientInfo oClientInfo, int lSchemeID)
            {
                int iVersionID;

                // The condition string carries "ORDER BY VersionID asc", so the version returned
                // depends on that ascending order of the scheme's version rows.
                iVersionID = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdCalculationSchemeVersions", "SchemeID=" + lSchemeID.ToString() + " ORDER BY VersionID asc");
                return gbLoad(oClientInfo, lSchemeID, iVersionID);
            }

            /// <summary>
            /// Builds one CalculationPos per definition row and adds it to oPositions. Returns
            /// false only when an event handler rejects a position type that is not handled here.
            /// Positions read before that point stay in oPositions.
            /// </summary>
            public bool gbLoad(ClientInfo oClientInfo, int lSchemeID, int lVersionID)
            {
                Recordset rs;
                CalculationPos oPos;
                Recordset rsd;
                int lRefPosID;
                string sErrorMessage = "";

                // Rows are read in ascending PosIndex order. Later steps depend on this order:
                // sums accumulate what comes before them, and indirect costs compare PosIndex
                // values.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinition", "SchemaID=" + lSchemeID.ToString() + " AND VersionID=" + lVersionID.ToString(), "", "PosIndex ASC");

                while (!rs.EOF)
                {
                    oPos = new CalculationPos();

                    // Every column of the definition row becomes a string property of the
                    // position. Typed getters such as get_lProp and get_cProp are used later to
                    // read these properties back.
                    foreach (Field oField in rs.Fields)
                        oPos.oMembers.set_Prop(oField.Name, oField.sValue);


                    // Each known type merges its own detail table into the same property bag. A
                    // detail column with the same name as a definition column overwrites the
                    // definition value. When a type has several detail rows, the last row read
                    // wins.
                    switch (oPos.oMembers.get_sProp("PosType"))
                    {
                        case "Sum":
                            rsd = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailSum", "PosID=" + oPos.oMembers.get_lProp("PosID").ToString());
                            while (!rsd.EOF)
                            {
                                foreach (Field oField in rsd.Fields)
                                    oPos.oMembers.set_Prop(oField.Name, oField.sValue);

                                rsd.MoveNext();
                            }
                            break;
                        case "IndirectCost":
                            rsd = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailIndirectCost", "PosID=" + oPos.oMembers.get_lProp("PosID").ToString());

                            while (!rsd.EOF)
                            {
                                foreach (Field oField in rsd.Fields)
                                    oPos.oMembers.set_Prop(oField.Name, oField.sValue);

                                rsd.MoveNext();
                            }

                            // A RefPosID of 0 means no explicit reference. mbCalculateIndirect
                            // then uses the position whose PosID is one lower. In that case the
                            // display text shows only the rate, for example CostRate 5 formatted
                            // with 4 decimals followed by " %".
                            lRefPosID = oPos.oMembers.get_lProp("RefPosID");
                            if (lRefPosID == 0)
                                oPos.oMembers.set_Prop("DetailDesc", Tools.DataTypeFunctions.gsFormatNumber(oPos.oMembers.get_sProp("CostRate"), 4) + " %");
                            else
                                oPos.oMembers.set_Prop("DetailDesc", Tools.DataTypeFunctions.gsFormatNumber(oPos.oMembers.get_sProp("CostRate"), 4) + Sys.Main.Dictionary.gsTranslate(oClientInfo, " % auf Position ") + Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "CalculationPos", lRefPosID));

                            break;
                        case "DirectCost":
                            rsd = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailDirectCost", "PosID=" + oPos.oMembers.get_lProp("PosID").ToString());
                            while (!rsd.EOF)
                            {
                                foreach (Field oField in rsd.Fields)
                                    oPos.oMembers.set_Prop(oField.Name, oField.sValue);

                                rsd.MoveNext();
                            }

                            // The DirectCost display text is the description of the linked cost
                            // element. mbCalculateDirect later reads the same CostElement value,
                            // and only values above 0 take part in costing.
                            oPos.oMembers.set_Prop("DetailDesc", Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "CostElements", oPos.oMembers.get_lProp("CostElement")));
                            break;
                        // Group positions have no detail table. mbCalculateSum does not treat a
                        // Group without a Quantity as pending.
                        case "Group":
                            break;
                        default:
                            // A type not handled here is offered to the LoadDefinition handlers,
                            // with the position passed in so they can fill it. If a handler
                            // returns false, its message is added to the client errors and loading
                            // stops before this position is added.
                            if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Calculation", "LoadDefinition", oPos.oMembers.get_sProp("PosType"), oPos, ref sErrorMessage))
                            {
                                oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                                return false;
                            }

                            break;

                    }



                    // The key uses PosID as text. This must match the "ID" plus number form that
                    // mbCalculateIndirect builds from RefPosID or PosID.
                    oPositions.Add(oPos, "ID" + oPos.oMembers.get_sProp("PosID"));
                    rs.MoveNext();
                }
                return true;
            }

            /// <summary>
            /// Calculates with quantity type 0. That selects the ProductionOrderPosStateID=0 and
            /// PPSJournalID=0 rows for production and PPS order positions.
            /// </summary>
            public bool gbCalculate(ClientInfo oClientInfo, decimal cQuantity)
            {
                return this.gbCalculate(oClientInfo, cQuantity, 0);
            }

            /// <summary>
            /// Runs direct costing once, then repeats the indirect and sum passes until no position
            /// holds a provisional TempQuantity, with a limit of 100 passes. Any values still
            /// provisional after that are promoted to final. Returns false if a before or after
            /// handler vetoes a step; positions keep whatever values were written up to that point.
            /// </summary>
            public bool gbCalculate(ClientInfo oClientInfo, decimal cQuantity, int lQuantityType)
            {
                bool bCloseLoop;
                int lCount;

                string sErrorMessage = "";

                // before calculate
                if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Calculation", "CalculateDirect", Tools.DataTypeFunctions.gsCStr(cQuantity), this, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // Direct costs do not depend on other positions, so they are computed only once
                // and are not repeated inside the loop.
                mbCalculateDirect(oClientInfo, cQuantity, lQuantityType);

                if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "Calculation", "CalculateDirect", Tools.DataTypeFunctions.gsCStr(cQuantity), this, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // indirect cost loop
                bCloseLoop = true;
                // bCloseLoop starts true so that the loop body runs at least once. lCount caps the
                // passes at 100, so circular references between surcharges and sums cannot loop
                // forever.
                lCount = 0;

                while (bCloseLoop && lCount < 100)
                {

                    lCount++;
                    // The flag is cleared at the start of each pass. Only a position still holding
                    // a TempQuantity at the end of the pass sets it again.
                    bCloseLoop = false;

                    if (!dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Calculation", "CalculateInDirect", Tools.DataTypeFunctions.gsCStr(cQuantity), this, ref sErrorMessage))
                    {
                        oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }

                    // Indirect costs run before the sums in each pass, so a surcharge that refers
                    // to a sum uses that sum's value from the previous pass. mbCalculateIndirect
                    // returns false when a referenced position is missing, but its result is not
                    // checked here and the pass continues.
                    mbCalculateIndirect(oClientInfo, cQuantity);

                    if (!dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "Calculation", "CalculateInDirect", Tools.DataTypeFunctions.gsCStr(cQuantity), this, ref sErrorMessage))
                    {
                        oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }

                    // The sums are recomputed after the indirect costs so that updated surcharges
                    // flow into the running totals and subtotals before the pending check below.
                    mbCalculateSum(oClientInfo, cQuantity);

                    foreach (CalculationPos oPos in oPositions)
                    {
                        // A position counts as pending while its TempQuantity property reads as
                        // non-empty. mbCalculateSum and mbCalculateIndirect remove the property
                        // once they write a final Quantity.
                        if (oPos.oMembers.get_sProp("TempQuantity" + cQuantity.ToString()) != "")
                            bCloseLoop = true;
                    }
                }

                // After the last pass, every leftover provisional value becomes the final Quantity
                // and its TempQuantity property is removed. This leaves callers with Quantity
                // values only. The IndirectTempQuantity properties are not touched here.
                foreach (CalculationPos oPos in oPositions)
                {
                    if (oPos.oMembers.bPropExists("TempQuantity" + cQuantity.ToString()))
                    {
                        oPos.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oPos.oMembers.get_cProp("TempQuantity" + cQuantity.ToString()));
                        oPos.oMembers.gbRemoveProperty("TempQuantity" + cQuantity.ToString());
                    }
                }
                return true;
            }


            /// <summary>
            /// For each DirectCost position with a CostElement above 0, adds up the costs of every
            /// object in oObjects for that cost element. Each cost is also accumulated on a detail
            /// entry per object and cost type. The total can be changed by a SetQuantityPriceDirect
            /// handler before it is stored. Always returns true.
            /// </summary>
            public bool mbCalculateDirect(ClientInfo oClientInfo, decimal cQuantity, int lQuantityType)
            {
                // cValue collects the total for the current position across all objects.
                // cExcludeIndirect collects the part that later surcharges must not see. Both are
                // reset after each position.
                decimal cValue = 0;
                decimal cExcludeIndirect = 0;
                Recordset rs;

                decimal cCostRate;

                Tools.Collection oCostTypes;
                bool bExist;
                decimal cCostTypeIDSum = 0;
                decimal cCostValue;
                CalculationPosDetails oCalcPos1;

                bool bUseProductionPos = false;
                Recordset rsPos;

                // Positions of any other type pass through untouched, apart from resetting the two
                // accumulators at the end of each iteration.
                foreach (CalculationPos oPos in oPositions)
                {
                    if (oPos.oMembers.get_sProp("PosType") == "DirectCost")
                        if (oPos.oMembers.get_lProp("CostElement") > 0)
                        {

                            // Every object is costed against this position's cost element. An
                            // object type not listed here adds nothing, but the position still
                            // gets its Quantity properties set.
                            foreach (CalculationObject oObj in oObjects)
                                switch (oObj.sEntityID)
                                {
                                    case "Products":
                                    case "ProductionOrderProducts":
                                        {
                                            // Collects the cost types that already have a
                                            // product-specific cost, so that the default pass
                                            // below skips them. The collection is recreated for
                                            // each product object.
                                            oCostTypes = new Tools.Collection();
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductCostTypes.*,tdCostTypes.*",
                                            "tdProductCostTypes " +
                                            " inner join tdCostTypes on tdCostTypes.costTypeID = tdProductCostTypes.costTypeID" +
                                            " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "ProductID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_lProp("CostElement").ToString());
                                            // inStock reads IsStockReturn for the object's
                                            // component position, with false as the fallback. When
                                            // it is true, every cost of this object, both
                                            // product-specific and default, is negated.
                                            bool inStock = DataMethods.gbGetDBValue(oClientInfo, "IsStockReturn",
                                                                    "tdComponentPos cp INNER JOIN tdComponentPosExternalProductionTypes ext ON cp.ExternalProduction=ext.ExternalProductionTypeID",
                                                                    "cp.ComponentPosID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString(), false);
                                            while (!rs.EOF)
                                            {
                                                try
                                                {
                                                    // Adding a key that already exists throws, and the
                                                    // empty catch ignores it. The first add for a cost
                                                    // type is enough to mark it as present.
                                                    oCostTypes.Add(rs["costTypeID"].sValue, "costTypeID" + rs["costTypeID"].sValue);
                                                }
                                                catch { }
                                                // The flags are checked in sequence, so a later flag
                                                // overrides an earlier one. With CostValue 2, base
                                                // quantity 3 and quantity 10: fixed-all gives 2,
                                                // fixed-per-process gives 6, and per-unit gives 60.
                                                // With no flag set the cost stays 0.
                                                cCostValue = 0;
                                                if (rs["IsFixedAll"].bValue)
                                                    cCostValue = rs["CostValue"].cValue;
                                                if (rs["IsFixedPerProcess"].bValue)
                                                    cCostValue = oObj.cBaseQuantity * rs["CostValue"].cValue;
                                                if (rs["IsCostPerUnit"].bValue)
                                                    cCostValue = cQuantity * oObj.cBaseQuantity * rs["CostValue"].cValue;

                                                // oDetail returns the detail entry for this object
                                                // and cost type. Its Quantity property is added to
                                                // rather than replaced, so repeated rows for the
                                                // same pair accumulate.
                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                if (inStock) cCostValue = -1 * cCostValue;
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue += cCostValue;

                                                rs.MoveNext();
                                            }

                                            // Reads the default cost types configured for this
                                            // cost element, together with their valuation method
                                            // and production-position switch. These supply costs
                                            // for types the product does not define itself.
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "ValuationID,tdCostTypes.*,UseProductionPos",
                                            "tdCostTypes" +
                                            " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID" +
                                            " inner join tdCalculationCostTypeDefaults on tdCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID",
                                                                    "tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_lProp("CostElement").ToString());
                                            while (!rs.EOF)
                                            {
                                                try
                                                {
                                                    // The lookup is used only to test presence. Indexing
                                                    // a missing key throws, which marks the cost type as
                                                    // not yet covered by a product-specific row.
                                                    cCostTypeIDSum = Convert.ToDecimal(oCostTypes["costTypeID" + rs["costTypeID"].sValue]);
                                                    bExist = true;
                                                }
                                                catch
                                                {
                                                    bExist = false;
                                                }

                                                if (!bExist)
                                                {

                                                    // Actual costs from production position states are
                                                    // used only for production order products whose
                                                    // default cost type has UseProductionPos set. All
                                                    // other objects are priced by valuation.
                                                    if (oObj.sEntityID == "ProductionOrderProducts")
                                                        bUseProductionPos = rs["UseProductionPos"].bValue;
                                                    else
                                                        bUseProductionPos = false;
                                                    cCostRate = 0;

                                                    if (!bUseProductionPos)
                                                    {
                                                        // The default product value is looked up for the
                                                        // total quantity, quantity times base quantity, so a
                                                        // supplier price can apply quantity breaks. The same
                                                        // flags as above then scale the returned rate.
                                                        cCostRate = gcGetDefaultProductValue(oClientInfo, rs, Tools.DataTypeFunctions.glCInt(oObj.sRecordID), cQuantity * oObj.cBaseQuantity, oObj.lVariantID);

                                                        cCostValue = 0;
                                                        if (rs["IsFixedAll"].bValue)
                                                            cCostValue = cCostRate;
                                                        if (rs["IsFixedPerProcess"].bValue)
                                                            cCostValue = oObj.cBaseQuantity * cCostRate;
                                                        if (rs["IsCostPerUnit"].bValue)
                                                            cCostValue = cQuantity * oObj.cBaseQuantity * cCostRate;

                                                        if (inStock) cCostValue = -1 * cCostValue;

                                                        oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                        oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                    }
                                                    else
                                                    {


                                                        // Reads the position state rows that are marked as
                                                        // cost states (IsCostState = -1) for this production
                                                        // order position. Their CalcPrice and Quantity
                                                        // values are averaged to a price per unit below.
                                                        rsPos = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity,CalcPrice",
                                                        "tdProductionOrderPositionStates " +
                                                        " inner join tdProductionStates on tdProductionStates.StateID = tdProductionOrderPositionStates.StateID",
                                                        "IsCostState = -1 and productionorderposid=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString());

                                                        cCostValue = 0;
                                                        if (!rsPos.EOF)
                                                        {
                                                            decimal cTotalQuantity = 0;
                                                            // Alle Werte auf 1 ME berechnen
                                                            while (!rsPos.EOF)
                                                            {
                                                                cCostValue += rsPos["CalcPrice"].cValue;
                                                                cTotalQuantity += rsPos["Quantity"].cValue;
                                                                rsPos.MoveNext();
                                                            }
                                                            // The cost-state rows are averaged per unit:
                                                            // CalcPrice 300 and 200 over quantities 10 and 15
                                                            // give 500 / 25 = 20 per unit. If every Quantity is
                                                            // 0, the per-unit value is 0.
                                                            cCostValue = cTotalQuantity != 0 ? cCostValue / cTotalQuantity : 0;
                                                            // Mit der Anzahl (Kalkulierte Anzahl) multiplizieren
                                                            cCostValue = cQuantity * cCostValue;
                                                        }
                                                        if (inStock) cCostValue = -1 * cCostValue;

                                                        oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                        oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                    }

                                                    // Only default cost types without a product-specific
                                                    // cost reach this line. Types already handled in the
                                                    // first query are not counted twice.
                                                    cValue = cValue + cCostValue;
                                                }
                                                rs.MoveNext();
                                            }
                                            break;
                                        }
                                    case "WorkProcesses":
                                        {
                                            // Work process costs for this cost element are read by
                                            // WorkprocessID. Unlike product costs, the
                                            // fixed-per-process case here scales with both the
                                            // parent quantity and the calculated quantity.
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessCosts.*,tdCostTypes.*",
                                                   "tdWorkProcessCosts " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessCosts.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                if (rs["IsFixedAll"].bValue)
                                                    cCostValue = rs["CostValue"].cValue;
                                                // With parent quantity 2, CostValue 5 and quantity
                                                // 10, fixed-per-process gives 2 * 5 * 10 = 100. For
                                                // a product object the same row would give base
                                                // quantity times CostValue.
                                                if (rs["IsFixedPerProcess"].bValue)
                                                    cCostValue = oObj.cParentQuantity * rs["CostValue"].cValue * cQuantity;
                                                if (rs["IsCostPerUnit"].bValue)
                                                    cCostValue = cQuantity * oObj.cBaseQuantity * rs["CostValue"].cValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }
                                    case "WorkprocessResource":
                                        {
                                            // Same cost rules as for work processes, but limited
                                            // to the resource given by sEntityReferenceKey. The
                                            // next two cases filter by resource group and by
                                            // resource catalog instead.
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceCosts.*,tdCostTypes.*",
                                                   "tdWorkProcessResourceCosts " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceCosts.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                if (rs["IsFixedAll"].bValue)
                                                    cCostValue = rs["CostValue"].cValue;
                                                if (rs["IsFixedPerProcess"].bValue)
                                                    cCostValue = oObj.cParentQuantity * rs["CostValue"].cValue * cQuantity;
                                                if (rs["IsCostPerUnit"].bValue)
                                                    cCostValue = cQuantity * oObj.cBaseQuantity * rs["CostValue"].cValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }
                                    case "WorkprocessResourceGroup":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceCosts.*,tdCostTypes.*",
                                                   "tdWorkProcessResourceCosts " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceCosts.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceGroupID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                if (rs["IsFixedAll"].bValue)
                                                    cCostValue = rs["CostValue"].cValue;
                                                if (rs["IsFixedPerProcess"].bValue)
                                                    cCostValue = oObj.cParentQuantity * rs["CostValue"].cValue * cQuantity;
                                                if (rs["IsCostPerUnit"].bValue)
                                                    cCostValue = cQuantity * oObj.cBaseQuantity * rs["CostValue"].cValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }
                                    case "WorkprocessResourceCatalog":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceCosts.*,tdCostTypes.*",
                                                   "tdWorkProcessResourceCosts " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceCosts.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceCatalogID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                if (rs["IsFixedAll"].bValue)
                                                    cCostValue = rs["CostValue"].cValue;
                                                if (rs["IsFixedPerProcess"].bValue)
                                                    cCostValue = oObj.cParentQuantity * rs["CostValue"].cValue * cQuantity;
                                                if (rs["IsCostPerUnit"].bValue)
                                                    cCostValue = cQuantity * oObj.cBaseQuantity * rs["CostValue"].cValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }
                                    case "WorkprocessResourceTimes":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceTimes.*",
                                                   "tdWorkProcessResourceTimes " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceTimes.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                // Time-based costs are computed by
                                                // gcGetTimeTypeCosts from the time record, the work
                                                // process and the three quantities. No cost-type
                                                // flags are applied here.
                                                cCostValue = dorrador.BusinessTasks.Manufacturing.Components.Functions.gcGetTimeTypeCosts(oClientInfo, rs["WorkProcessResourceTimeID"].lValue, Tools.DataTypeFunctions.glCInt(oObj.sRecordID), cQuantity, oObj.cParentQuantity, oObj.cBaseQuantity);

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    case "WorkprocessResourceGroupTimes":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceTimes.*",
                                                   "tdWorkProcessResourceTimes " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceTimes.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceGroupID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                cCostValue = dorrador.BusinessTasks.Manufacturing.Components.Functions.gcGetTimeTypeCosts(oClientInfo, rs["WorkProcessResourceTimeID"].lValue, Tools.DataTypeFunctions.glCInt(oObj.sRecordID), cQuantity, oObj.cParentQuantity, oObj.cBaseQuantity);

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    case "WorkprocessResourceCatalogTimes":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessResourceTimes.*",
                                                   "tdWorkProcessResourceTimes " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessResourceTimes.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND ResourceCatalogID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntityReferenceKey).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                cCostValue = dorrador.BusinessTasks.Manufacturing.Components.Functions.gcGetTimeTypeCosts(oClientInfo, rs["WorkProcessResourceTimeID"].lValue, Tools.DataTypeFunctions.glCInt(oObj.sRecordID), cQuantity, oObj.cParentQuantity, oObj.cBaseQuantity);

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    case "WorkprocessTimes":
                                        {
                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdWorkProcessTimes.*",
                                                   "tdWorkProcessTimes " +
                                                   " inner join tdCostTypes on tdCostTypes.costTypeID = tdWorkProcessTimes.costTypeID" +
                                                   " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "WorkprocessID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_sProp("CostElement"));
                                            while (!rs.EOF)
                                            {
                                                cCostValue = 0;
                                                // Plain work process times pass 0 in place of a work
                                                // process ID; only the time record identifies the
                                                // cost.
                                                cCostValue = dorrador.BusinessTasks.Manufacturing.Components.Functions.gcGetTimeTypeCosts(oClientInfo, rs["WorkProcessTimeID"].lValue, 0, cQuantity, oObj.cParentQuantity, oObj.cBaseQuantity);

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);
                                                cValue = cValue + cCostValue;

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    case "ProductionOrderPositions":
                                        {
                                            string sJournalFilter;

                                            // Quantity type 0 selects rows with
                                            // ProductionOrderPosStateID 0; any other type selects
                                            // rows with a state ID above 0. The RecordTypeID
                                            // filter comes from the object's sEntitySubType.
                                            if (lQuantityType == 0)
                                                sJournalFilter = " AND ProductionOrderPosStateID=0";
                                            else
                                                sJournalFilter = " AND ProductionOrderPosStateID>0";

                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductionOrderCosts.*,tdCostTypes.*",
                                            "tdProductionOrderCosts " +
                                            " inner join tdCostTypes on tdCostTypes.costTypeID = tdProductionOrderCosts.costTypeID" +
                                            " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                    "tdProductionOrderCosts.ProductionOrderPosID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_lProp("CostElement").ToString() + sJournalFilter + " AND RecordTypeID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntitySubType));
                                            while (!rs.EOF)
                                            {
                                                // Order costs are CostValue times the row's own
                                                // Quantity and are not scaled by the calculated
                                                // quantity. For example, 12.5 times 4 gives 50 for
                                                // any cQuantity.
                                                cCostValue = rs["CostValue"].cValue * rs["Quantity"].cValue;
                                                cValue = cValue + cCostValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    case "PPSOrderPositions":
                                        {

                                            string sJournalFilter;
                                            // The stock-return flag is read from the PPS order
                                            // position's external production type, with false as
                                            // the fallback. When it is true, every cost row of
                                            // this object is negated.
                                            bool inStock = DataMethods.gbGetDBValue(oClientInfo, "IsStockReturn",
                                                                    "tdPPSOrderPositions pop INNER JOIN tdComponentPosExternalProductionTypes ext ON pop.ExternalProduction=ext.ExternalProductionTypeID",
                                                                    "pop.PPSOrderPosID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString(), false);
                                            // Quantity type 0 selects rows with PPSJournalID 0;
                                            // any other type selects rows with a journal ID above
                                            // 0.
                                            if (lQuantityType == 0)
                                                sJournalFilter = " AND PPSJournalID=0";
                                            else
                                                sJournalFilter = " AND PPSJournalID>0";

                                            rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdPPSOrderCalculation.*,tdCostTypes.*",
                                                "tdPPSOrderCalculation " +
                                                " inner join tdCostTypes on tdCostTypes.costTypeID = tdPPSOrderCalculation.costTypeID" +
                                                " inner join tdCostElementCostTypes on tdCostTypes.costTypeID = tdCostElementCostTypes.costTypeID",
                                                                        "tdPPSOrderCalculation.PPSOrderPosID=" + Tools.DataTypeFunctions.glCInt(oObj.sRecordID).ToString() + " AND tdCostElementCostTypes.CostElementID=" + oPos.oMembers.get_lProp("CostElement").ToString() + sJournalFilter + " AND RecordTypeID=" + Tools.DataTypeFunctions.glCInt(oObj.sEntitySubType));

                                            // The recordset, position, quantity and quantity type
                                            // are passed to CalculateDirect_PPSOrderPosData
                                            // handlers before the rows are read. A handler gets
                                            // the same recordset object that the loop below reads.
                                            // The event's return value is ignored.
                                            Tools.DynamicObject oObjCalculation = new Tools.DynamicObject();
                                            oObjCalculation.set_Prop("rs",rs);
                                            oObjCalculation.set_Prop("Pos", oPos);
                                            oObjCalculation.set_Prop("Quantity", cQuantity);
                                            oObjCalculation.set_Prop("QuantityType", lQuantityType);

                                            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo,"CalculationDefinition","CalculateDirect_PPSOrderPosData","",oObjCalculation);

                                            while (!rs.EOF)
                                            {
                                                bool bExcludeIndirect;
                                                // The order configuration is looked up again for
                                                // every row, because each row carries its own
                                                // PPSOrderID.
                                                int lConfigID = DataMethods.glGetDBValue(oClientInfo, "PPSOrderConfigID", "tdPPSOrders", "PPSOrderID=" + rs["PPSOrderID"].lValue.ToString());
                                                bExcludeIndirect = dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderFunctions.glGetPPSProperty(oClientInfo, "ExcludeComponentsForIndirectCostCalculation", 0, lConfigID) != 0;

                                                cCostValue = rs["CostValue"].cValue * rs["Quantity"].cValue;
                                                if(inStock) cCostValue = -1 * cCostValue;
                                                cValue = cValue + cCostValue;
                                                // When the order's configuration sets
                                                // ExcludeComponentsForIndirectCostCalculation, rows
                                                // with RecordTypeID 6 still count toward the
                                                // position total but are also collected in
                                                // cExcludeIndirect. They are subtracted from the
                                                // base that surcharges use.
                                                if (bExcludeIndirect && rs["RecordTypeID"].lValue == 6)
                                                    cExcludeIndirect = cExcludeIndirect + cCostValue;

                                                oCalcPos1 = oPos.oDetail(oObj, rs["CostTypeID"].lValue);
                                                oCalcPos1.oMembers.set_Prop("Quantity" + cQuantity.ToString(), oCalcPos1.oMembers.get_cProp("Quantity" + cQuantity.ToString()) + cCostValue);

                                                rs.MoveNext();
                                            }
                                            break;
                                        }

                                    default:
                                        break;
                                }
                            // A SetQuantityPriceDirect handler receives the summed Value and may
                            // replace it. The event's return value is ignored and whatever Value
                            // reads afterwards is stored.
                            Tools.DynamicObject oObj2 = new Tools.DynamicObject();
                            oObj2.set_Prop("Pos", oPos);
                            oObj2.set_Prop("Quantity", cQuantity);
                            oObj2.set_Prop("QuantityType", lQuantityType);

                            oObj2.set_Prop("Value", cValue);     
                            
                            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo,"CalculationDefinition","SetQuantityPriceDirect","",oObj2);

                            cValue = oObj2.get_cProp("Value");
                            oPos.oMembers.set_Prop("Quantity" + cQuantity.ToString(), cValue);
                            // Surcharges referring to a DirectCost position read its indirect
                            // value. For example, a total of 1000 with 200 excluded stores
                            // Quantity 1000 and an indirect value of 800.
                            oPos.oMembers.set_Prop("InDirectQuantity" + cQuantity.ToString(), cValue - cExcludeIndirect);

                        }
                    // Both accumulators are reset for every position, including those skipped
                    // above, so totals never carry over from one position to the next.
                    cValue = 0;
                    cExcludeIndirect = 0;

                }


                return true;

            }

            /// <summary>
            /// Walks the positions in order, adding each non-Sum position's value into a running
            /// total and a subtotal according to its OperatorType, and writes those totals onto Sum
            /// positions. The same is done in parallel for the indirect base values. Sum positions
            /// are written as provisional when a value they depend on is missing or provisional.
            /// Always returns true.
            /// </summary>
            public bool mbCalculateSum(ClientInfo oClientInfo, decimal cQuantity)
            {
                // cSum is the running total from the first position and is never reset. cSum2 is
                // the subtotal since the last SumType 2 position. cValue2 holds the previous row's
                // value, which factor rows multiply.
                decimal cSum = 0;
                decimal cSumIndirect = 0;
                decimal cSum2 = 0;
                decimal cSum2Indirect = 0;
                decimal cValue;
                decimal cValue2 = 0;
                decimal cValue2Indirect = 0;
                bool bFromTemp;
                decimal cValueIndirect;
                bool bError = false;
                // Summierung.        
                bFromTemp = false;
                bError = false;
                foreach (CalculationPos oPos in oPositions)
                {
                    // A Sum position contributes 0 to the totals itself; its own value is written
                    // below from the totals.
                    if (Tools.StringFunctions.LCase(oPos.oMembers.get_sProp("PosType")) != "sum")
                    {
                        if (!oPos.oMembers.bPropExists("Quantity" + cQuantity.ToString()))
                        {
                            // A provisional value from an earlier pass is used so the total can
                            // already take it into account, but the result has to stay
                            // provisional.
                            if (oPos.oMembers.bPropExists("TempQuantity" + cQuantity.ToString()))
                            {
                                cValue = oPos.oMembers.get_cProp("TempQuantity" + cQuantity.ToString());
                                cValueIndirect = oPos.oMembers.get_cProp("IndirectTempQuantity" + cQuantity.ToString());

                                // bFromTemp is never reset inside the loop. After one pending or
                                // provisional value, every later Sum position in this pass is
                                // stored as provisional.
                                bFromTemp = true;
                            }
                            else
                            {
                                // A missing value counts as 0. For types other than Group and
                                // DirectCost, such as a surcharge not yet computed, it also makes
                                // the following sums provisional.
                                if (oPos.oMembers.get_sProp("PosType") != "Group" && oPos.oMembers.get_sProp("PosType") != "DirectCost")
                                    bFromTemp = true;
                                cValue = 0;
                                cValueIndirect = 0;
                            }
                        }
                        else
                        {
                            cValue = oPos.oMembers.get_cProp("Quantity" + cQuantity.ToString());
                            cValueIndirect = oPos.oMembers.get_cProp("IndirectQuantity" + cQuantity.ToString());
                        }

                    }
                    else
                    {
                        cValue = 0;
                        cValueIndirect = 0;
                    }
                    // "1" adds, "2" subtracts and "4" multiplies the previous row's value by this
                    // one. Any other OperatorType leaves the totals unchanged but still updates
                    // cValue2.
                    switch (oPos.oMembers.get_sProp("OperatorType"))
                    {
                        case "1":
                            // +			
                            cSum = cSum + cValue;
                            cSum2 = cSum2 + cValue;

                            cSumIndirect = cSumIndirect + cValueIndirect;
                            cSum2Indirect = cSum2Indirect + cValueIndirect;
                            break;
                        case "2":
                            // -			
                            cSum = cSum - cValue;
                            cSum2 = cSum2 - cValue;

                            cSumIndirect = cSumIndirect - cValueIndirect;
                            cSum2Indirect = cSum2Indirect - cValueIndirect;
                            break;
                        // Example: if the previous row holds 50 and this row holds 1.2, then 60 is
                        // added to both totals, PosQuantity is set to 60 and Factory to 1.2. The
                        // factor row's own value is not added.
                        case "4":
                            cSum = cSum + (cValue2 * cValue);
                            cSum2 = cSum2 + (cValue2 * cValue);

                            cSumIndirect = cSumIndirect + (cValue2Indirect * cValueIndirect);
                            cSum2Indirect = cSum2Indirect + (cValue2Indirect * cValueIndirect);

                            oPos.oMembers.set_Prop("PosQuantity" + cQuantity.ToString(), cValue2 * cValue);
                            oPos.oMembers.set_Prop("Factory" + cQuantity.ToString(), cValue);
                            break;

                    }

                    // Remembers this row for a following factor row. For a Sum row this is 0 here,
                    // but a running Sum replaces it with the total below.
                    cValue2 = cValue;
                    cValue2Indirect = cValueIndirect;

                    if (oPos.oMembers.get_sProp("PosType") == "Sum")
                    {

                        // SumType 2 marks a subtotal, which emits cSum2 and then starts a new
                        // subtotal. Any other SumType emits the running total cSum.
                        int lSumType = oPos.oMembers.get_lProp("SumType");

                        if (lSumType == 2)
                        {
                            // A provisional subtotal is written only to the Temp properties, so it
                            // keeps the position pending in gbCalculate and marks it as
                            // provisional for surcharges that refer to it.
                            if (bFromTemp | bError)
                            {
                                oPos.oMembers.set_Prop("TempQuantity" + cQuantity.ToString(), cSum2);
                                oPos.oMembers.set_Prop("IndirectTempQuantity" + cQuantity.ToString(), cSum2Indirect);
                            }
                            else
                            {

                                Tools.DynamicObject oObj = new Tools.DynamicObject();
                                oObj.set_Prop("Pos", oPos);
                                oObj.set_Prop("Quantity", cQuantity);
                                oObj.set_Prop("SubTotal", cSum2);

                                // A SetQuantitySubTotal handler may replace the subtotal before it
                                // is stored. Only the regular value is passed; the indirect
                                // subtotal is stored unchanged.
                                Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationDefinition", "SetQuantitySubTotal", "", oObj);

                                cSum2 = oObj.get_cProp("SubTotal");

                                oPos.oMembers.set_Prop("Quantity" + cQuantity.ToString(), cSum2);

                                oPos.oMembers.set_Prop("IndirectQuantity" + cQuantity.ToString(), cSum2Indirect);

                                oPos.oMembers.gbRemoveProperty("TempQuantity" + cQuantity.ToString());
                                oPos.oMembers.gbRemoveProperty("IndirectTempQuantity" + cQuantity.ToString());

                            }

                            // The subtotal and the factor base restart at 0, so a factor row
                            // directly after a subtotal multiplies 0. The continue skips the
                            // running-sum handling, leaving cSum untouched.
                            cSum2 = 0;
                            cValue2 = 0;

                            cSum2Indirect = 0;
                            cValue2Indirect = 0;

                            continue;

                        }

                        // Same provisional-or-final rule as for subtotals, applied to the running
                        // total. For example, totals of 1000 with one surcharge still provisional
                        // are stored as TempQuantity 1000.
                        if (bFromTemp | bError)
                        {
                            oPos.oMembers.set_Prop("TempQuantity" + cQuantity.ToString(), cSum);
                            oPos.oMembers.set_Prop("IndirectTempQuantity" + cQuantity.ToString(), cSumIndirect);
                        }
                        else
                        {
                            Tools.DynamicObject oObj = new Tools.DynamicObject();
                            oObj.set_Prop("Pos", oPos);
                            oObj.set_Prop("Quantity", cQuantity);
                            oObj.set_Prop("RunningSum", cSum);

                            // A SetQuantityRunningSum handler may replace the running total. The
                            // changed value also becomes the total that later rows add to.
                            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationDefinition", "SetQuantityRunningSum", "", oObj);

                            cSum = oObj.get_cProp("RunningSum");

                            oPos.oMembers.set_Prop("Quantity" + cQuantity.ToString(), cSum);

                            oPos.oMembers.set_Prop("IndirectQuantity" + cQuantity.ToString(), cSumIndirect);

                            oPos.oMembers.gbRemoveProperty("TempQuantity" + cQuantity.ToString());
                            oPos.oMembers.gbRemoveProperty("IndirectTempQuantity" + cQuantity.ToString());

                        }
                        // The running total becomes the base for a following factor row. For
                        // example, a total of 1000 followed by a factor of 1.1 adds 1100.
                        cValue2 = cSum;
                        cValue2Indirect = cSumIndirect;
                    }
                }

                return true;
            }

            /// <summary>
            /// Computes each IndirectCost position as a percentage of a referenced position.
            /// Returns false and logs the missing key if a referenced position cannot be found;
            /// positions handled before that keep their new values. Otherwise always returns true.
            /// </summary>
            public bool mbCalculateIndirect(ClientInfo oClientInfo, decimal cQuantity)
            {
                int lRefPos;
                CalculationPos oRefPos;
                decimal cValue;
                cValue = 0;
                decimal cCostRate;
                bool bError;
                bool bFromTemp;

                foreach (CalculationPos oPos in oPositions)
                {
                    if (oPos.oMembers.get_sProp("PosType") == "IndirectCost")
                    {
                        bError = false;
                        bFromTemp = false;

                        cCostRate = oPos.oMembers.get_cProp("CostRate");

                        // RefPosID 0 falls back to the position whose PosID is one lower, which is
                        // not necessarily the previous row by PosIndex.
                        lRefPos = oPos.oMembers.get_lProp("RefPosID");

                        if (lRefPos == 0)
                            lRefPos = oPos.oMembers.get_lProp("PosID") - 1;

                        try
                        {
                            // Indexing a missing key throws. The catch turns this into a logged
                            // system event and stops the whole pass.
                            oRefPos = (CalculationPos)oPositions["ID" + lRefPos.ToString()];
                        }
                        catch (Exception)
                        {
                            oClientInfo.LogSysEvent("Calculation Ungültige Position ID" + lRefPos.ToString());
                            return false;
                        }
                        Tools.DynamicObject oObj = new Tools.DynamicObject();
                        oObj.set_Prop("Pos", oPos);
                        oObj.set_Prop("Quantity", cQuantity);
                        oObj.set_Prop("CostRate", cCostRate);
                        oObj.set_Prop("RefPos", oRefPos);
                        oObj.set_Prop("Positions", oPositions);

                        // The SetCostRateIndirect event is raised as an after-event, and its
                        // handlers may replace the rate and can inspect all positions. The event's
                        // return value is ignored.
                        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "CalculationDefinition", "SetCostRateIndirect", "", oObj);

                        cCostRate = oObj.get_cProp("CostRate");

                        // bError here means that a base value was found. It is set only for a
                        // DirectCost reference, or a Sum reference with a final or provisional
                        // value. Any other reference type leaves the position unchanged in this
                        // pass.
                        switch (oRefPos.oMembers.get_sProp("PosType"))
                        {
                            case "DirectCost":
                                // A DirectCost reference is used through its IndirectQuantity
                                // value, which leaves out the amount excluded from surcharges. It
                                // counts as final.
                                cValue = oRefPos.oMembers.get_cProp("IndirectQuantity" + cQuantity.ToString());
                                bError = true;
                                bFromTemp = false;
                                break;
                            case "Sum":
                                // A final Quantity is preferred over a provisional TempQuantity.
                                // Taking the provisional value makes this position provisional
                                // too.
                                if (oRefPos.oMembers.get_sProp("Quantity" + cQuantity.ToString()) != "")
                                {
                                    cValue = oRefPos.oMembers.get_cProp("Quantity" + cQuantity.ToString());
                                    bError = true;
                                    bFromTemp = false;
                                }
                                else if (oRefPos.oMembers.get_sProp("TempQuantity" + cQuantity.ToString()) != "")
                                {
                                    cValue = oRefPos.oMembers.get_cProp("TempQuantity" + cQuantity.ToString());
                                    bFromTemp = true;
                                    bError = true;
                                }
                                break;
                            default:
                                break;
                        }
                        if (bError)
                        {
                            // When the reference comes earlier by PosIndex, the surcharge is a
                            // plain percentage. For example, a base of 1000 at a rate of 5 gives
                            // 50.
                            if (oPos.oMembers.get_lProp("PosIndex") > oRefPos.oMembers.get_lProp("PosIndex"))
                                cValue = cValue * cCostRate / 100;
                            else
                            {
                                decimal cValueX;
                                if (oPos.oMembers.bPropExists("TempQuantity" + cQuantity.ToString()))
                                    cValueX = oPos.oMembers.get_cProp("TempQuantity" + cQuantity.ToString());
                                else
                                    cValueX = oPos.oMembers.get_cProp("Quantity" + cQuantity.ToString());
                                // The reference comes later and so already includes this position.
                                // Its own last value is removed, and the rest is grossed up so
                                // that the surcharge becomes the rate share of the total. For
                                // example, a sum of 1050 containing this position's 50, at a rate
                                // of 5, gives 1000 / 0.95 - 1000 ≈ 52.63; later passes repeat this
                                // until the sum settles. A rate of 100 makes the divisor 0, and
                                // decimal division then throws.
                                cValue = cValue - cValueX;
                                cValue = (cValue / ((100 - cCostRate) / 100)) - cValue;
                            }
                            // A value based on a provisional sum stays provisional, which keeps
                            // gbCalculate looping. Otherwise a SetQuantityPriceIndirect handler
                            // may replace the value before it is stored as final.
                            if (bFromTemp)
                                oPos.oMembers.set_Prop("TempQuantity" + cQuantity.ToString(), cValue);
                            else
                            {
                                oObj = new Tools.DynamicObject();
                                oObj.set_Prop("Pos", oPos);
                                oObj.set_Prop("Quantity", cQuantity);
                                oObj.set_Prop("Value", cValue);
                                oObj.set_Prop("RefPos", oRefPos);
                                oObj.set_Prop("Positions", oPositions);

                                Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationDefinition", "SetQuantityPriceIndirect", "", oObj);

                                cValue = oObj.get_cProp("Value");

                                oPos.oMembers.set_Prop("Quantity" + cQuantity.ToString(), cValue);

                                oPos.oMembers.gbRemoveProperty("TempQuantity" + cQuantity.ToString());
                            }

                        }

                        bError = false;
                    }
                }

                return true;

            }

            /// <summary>
            /// Uses variant 0, which looks up stock information for the product itself.
            /// </summary>
            public static decimal gcGetDefaultProductValue(ClientInfo oClientInfo, Recordset rs, int lProductID, decimal cQuantity)
            {
                return gcGetDefaultProductValue(oClientInfo, rs, lProductID, cQuantity, 0);
            }
            /// <summary>
            /// Returns a unit price for a product according to the valuation method in the
            /// ValuationID column of rs. The price is read from the product's stock information or
            /// from its main supplier. Returns 0 when the method matches no case below or no price
            /// is found.
            /// </summary>
            public static decimal gcGetDefaultProductValue(ClientInfo oClientInfo, Recordset rs, int lProductID, decimal cQuantity, int lVariantID)
            {
                string sField = "";
                bool bGetSupplier = false;
                
                bool bDivisionDependency;
                decimal cValue;
                cValue = 0;

                Tools.DynamicObject oObj = new Tools.DynamicObject();
                oObj.set_Prop("rs", rs);
                oObj.set_Prop("ProductID", lProductID);
                oObj.set_Prop("VariantID", lVariantID);
                oObj.set_Prop("Quantity", cQuantity);
                Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationDefinition", "DefaultProductValue", "", oObj);
                // A DefaultProductValue handler can take over the whole lookup by setting Return
                // to true, in which case its Result is returned unchanged.
                if(oObj.get_bProp("Return")) return oObj.get_cProp("Result");

                // A variant is used only when the product keeps prices per variant. Otherwise the
                // lookup falls back to variant 0, and a variant that is kept is replaced by its
                // main variant.
                if (lVariantID != 0)
                {
                    bool bUseVariant; 
                    bUseVariant = DataMethods.gbGetDBValue(oClientInfo, "VariantPrices","tdProducts", "ProductID=" + lProductID.ToString(), false);
                    if (!bUseVariant) lVariantID = 0;
                }
                if (lVariantID != 0) lVariantID = dorrador.BusinessTasks.Stock.StockVariants.StockVariant.glGetMainVariantID(oClientInfo, lProductID, lVariantID);

                // Each valuation ID selects a column of the product stock information. ID 1000
                // selects the main supplier's price instead, and an unknown ID leaves the value at
                // 0.
                switch (rs["ValuationID"].lValue)
                {

                    case -1:
                        sField = "ValuationPrice";
                        break;
                    case 2:
                        sField = "AverageStockPrice";
                        break;
                    case 3:
                        sField = "LastPurchasePrice";
                        break;
                    case 4:
                        sField = "AveragePurchasePrice";
                        break;
                    case 1:
                        sField = "MeanPurchasePrice";
                        break;
                    case 5:
                        sField = "CalcPurchasePrice";
                        break;
                    case 6:
                        sField = "LastManufacturingPrice";
                        break;
                    case 7:
                        sField = "AverageManufacturingPrice";
                        break;
                    case 8:
                        sField = "CalcPurchasePrice2";
                        break;
                    case 1000:
                        bGetSupplier = true;
                        break;
                    default:
                        sField = "";
                        break;
                }
                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sField))
                {
                    // With DivisionDependency set, stock information is read for the client's
                    // current division; otherwise division 0 is used.
                    bDivisionDependency = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID.ToString());
                    cValue = DataMethods.gcGetDBValue(oClientInfo, sField, "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=" + (bDivisionDependency ? oClientInfo.oClientProperties.lDivisionNr : 0));

                    if (sField == "ValuationPrice" && cValue == 0)
                    {
                        // Bewertungspreis ist nicht vorhanden -> Ersatzbewertung des Artikels wird angesetzt.
                        int lValuation = DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + lProductID.ToString());
                        sField = "";
                        // The replacement valuation uses its own numbering. Here 6 selects
                        // AverageManufacturingPrice, 7 selects LastManufacturingPrice and 9
                        // selects the supplier price. Any other number leaves the value at 0.
                        switch (lValuation)
                        {
                            case 2:
                                sField = "AverageStockPrice";
                                break;
                            case 3:
                                sField = "LastPurchasePrice";
                                break;
                            case 4:
                                sField = "AveragePurchasePrice";
                                break;
                            case 1:
                                sField = "MeanPurchasePrice";
                                break;
                            case 5:
                                sField = "CalcPurchasePrice";
                                break;
                            case 6:
                                sField = "AverageManufacturingPrice";
                                break;
                            case 7:
                                sField = "LastManufacturingPrice";
                                break;
                            case 8:
                                sField = "CalcPurchasePrice2";
                                break;
                            case 9:
                                bGetSupplier = true;
                                break;
                            default:
                                break;
                        }
                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sField))
                            cValue = DataMethods.gcGetDBValue(oClientInfo, sField, "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=" + (bDivisionDependency ? oClientInfo.oClientProperties.lDivisionNr : 0));
                    }
                }
                // The supplier price is requested only when ValuationID is 1000, or when the
                // replacement valuation is 9. Its result overwrites any value found above.
                if (bGetSupplier)
                    cValue = mcGetSupplierPrice(oClientInfo, lProductID, cQuantity, lVariantID);

                return cValue;
            }

            /// <summary>
            /// Computes the main supplier's net unit price for the quantity after applying its
            /// discount. Returns 0 when the product has no main supplier.
            /// </summary>
            private static decimal mcGetSupplierPrice(ClientInfo oClientInfo, int lProductID, decimal cQuantity, int lVariantID)
            {
                decimal cPrice;
                decimal cReduction;
                int lTaxKey;
                int lTaxGroup;
                int lSupplierID;
                Recordset rs;
                int lTaxationType;
                string sEUCountry;
                string sCurrency;
                string sBaseUnit = "";
                decimal cPriceUnit;

                lSupplierID = 0;
                lTaxationType = 0;
                sEUCountry = "";

                rs = DataMethods.grsGetDBRecordset(oClientInfo, "MainSupplier, BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString());
                if (!rs.EOF)
                {
                    lSupplierID = rs["MainSupplier"].lValue;
                    sBaseUnit = rs["BaseUnit"].sValue;
                }
                // A missing product row or a MainSupplier of 0 both end here with 0, before any
                // tax or price lookups.
                if (lSupplierID == 0) return 0;

                rs = null;

                rs = DataMethods.grsGetDBRecordset(oClientInfo, "taxation,taxeucountry", "tdSuppliers", "SupplierID=" + lSupplierID.ToString());
                if (!rs.EOF)
                {
                    lTaxationType = rs["taxation"].lValue;
                    sEUCountry = rs["taxeucountry"].sValue;
                }
                rs = null;
                // Currency, tax group and tax key are looked up from the supplier's taxation
                // settings and the client's booking date, so the purchase price is looked up under
                // the same conditions a purchase would use.
                sCurrency = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                lTaxGroup = Sys.Main.Tax.glGetTaxGroup(oClientInfo, false, lProductID, lTaxationType, sEUCountry, -1);
                lTaxKey = Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, sEUCountry, oClientInfo.oClientProperties.dtBookingDate);

                int iBasePrice = 4;
                cPrice = dorrador.BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductPrice(oClientInfo, lSupplierID, lProductID, cQuantity,
                    sCurrency, false, oClientInfo.oClientProperties.dtBookingDate, lTaxKey, ref iBasePrice, 0, sBaseUnit, lVariantID);

                bool bExact = true;
                cReduction = dorrador.BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductDiscount(oClientInfo, lSupplierID, lProductID, cQuantity,
                    oClientInfo.oClientProperties.dtBookingDate, ref bExact, "", lVariantID);

                // A price unit other than 0 or 1 means the price covers that many units. For
                // example, 50 for a price unit of 10 gives 5 per unit.
                cPriceUnit = DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProductSuppliers", "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString());
                if (cPriceUnit != 0 && cPriceUnit != 1)
                    cPrice = cPrice / cPriceUnit;

                // The discount is a percentage. For example, 5 with a discount of 20 gives 5 * 80
                // / 100 = 4.
                return (cPrice * (100 - cReduction)) / 100;
            }
        }
    }
}
