/*
 * Holds one stock reservation position as a property bag plus its per-variant child rows, and
 * keeps the position table, its assignment tables and the product planning rows in step with it.
 * Loading fills oMember from a recordset and then rebuilds the variant list. Inserting and saving
 * convert between Quantity in the position's unit and BaseQuantity in the product's base unit,
 * write the variant rows, and end by rebuilding the planning rows through bRefreshProductPlanning.
 * Removed, assigned and still-open quantities are not cached; each call sums them from the
 * assignment tables at that moment. The variant list in moVariants is shared state: mbLoadVariants
 * replaces it, and the save, delete and planning methods iterate whatever it holds at the time of
 * the call.
 */
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using ProductUnits = dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
    /// <summary>
    /// Every query here puts ReservationPosID or another integer property of oMember into its where
    /// clause, so all methods except bInsert expect oMember to already carry the position's key;
    /// bInsert instead requires that key to be 0 and assigns it.
    /// </summary>
    public class ReservationPosition
    {

        #region Declaration
        /// <summary>
        /// Created on first access, so oMember is never null; the same instance is the one gbInit
        /// fills and the update and insert builders read.
        /// </summary>
        private DynamicObject moMember;
        public DynamicObject oMember
        {
            get
            {
                if (moMember is null)
                    moMember = new DynamicObject();
                return moMember;
            }
        }
        /// <summary>
        /// Sums QuantityRemoved over every stock booking row of every assignment of this position.
        /// bSave uses it to refuse shrinking the reservation below what was already taken, and
        /// bDelete uses it to block deletion once anything was removed.
        /// </summary>
        public decimal cQuantityRemoved(ClientInfo oClientInfo)
        {
            return DataMethods.gcGetDBValue(
                oClientInfo,
                "sum(tdStockReservationAssignStocks.QuantityRemoved)",
                "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                "ReservationPosID=" + oMember.get_lProp("ReservationPosID").ToString());
        }
        /// <summary>
        /// Same join as cQuantityRemoved but sums the assigned BaseQuantity; bSave compares this
        /// with the new BaseQuantity to decide whether assignments must be trimmed.
        /// </summary>
        public decimal cQuantityAssigned(ClientInfo oClientInfo)
        {
            return DataMethods.gcGetDBValue(
                oClientInfo,
                "sum(tdStockReservationAssignStocks.BaseQuantity)",
                "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                "ReservationPosID=" + oMember.get_lProp("ReservationPosID").ToString());
        }
        /// <summary>
        /// Returns assigned minus removed as one SQL expression over the same rows, e.g. 10
        /// assigned and 4 removed give 6, the quantity bound to stock but not yet taken.
        /// bRefreshProductPlanning subtracts it and bSetAssignedQuantityToProductPlannung writes
        /// it.
        /// </summary>
        public decimal cQuantityAssignedAndNotRemoved(ClientInfo oClientInfo)
        {
            return DataMethods.gcGetDBValue(
                oClientInfo,
                "sum(tdStockReservationAssignStocks.BaseQuantity) - sum(tdStockReservationAssignStocks.QuantityRemoved)",
                "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                "ReservationPosID=" + oMember.get_lProp("ReservationPosID").ToString());
        }
        /// <summary>
        /// Backing field for the variant list; mbLoadVariants replaces it with a new collection
        /// instead of clearing it, so a reference taken from oVariants earlier keeps pointing at
        /// the old list.
        /// </summary>
        private ReservationPosVariants moVariants;
        public ReservationPosVariants oVariants
        {
            get
            {
                if (moVariants is null)
                    moVariants = new ReservationPosVariants();
                return moVariants;
            }
        }
        /// <summary>
        /// Builds the variant XML from the in-memory variant list rather than from the table: each
        /// entry gets its MainVariantID, its BaseQuantity and a description read from
        /// tdProductVariants, so the call costs one query per variant. This is the same format that
        /// bSave and bInsert read back from the VariantInfo property.
        /// </summary>
        public string sVariantInfo(ClientInfo oClientInfo)
        {
            VariantInfo oVariantInfo = new VariantInfo();
            VariantInfoPos oVariantPos;
            foreach (ReservationPosVariant oPosVariant in oVariants)
            {
                oVariantPos = new VariantInfoPos();
                oVariantPos.lVariantID = oPosVariant.oMember.get_lProp("MainVariantID");
                oVariantPos.cQuantity = oPosVariant.oMember.get_cProp("BaseQuantity", 0);
                oVariantPos.sVariantDesc = DataMethods.gsGetDBValue(
                    oClientInfo,
                    "VariantDesc",
                    "tdProductVariants",
                    "VariantID=" + oVariantPos.lVariantID.ToString());
                oVariantInfo.VariantPositions.Add(oVariantPos);
            }
            // The true argument is passed straight to sXML; the returned string is the whole
            // result.
            return oVariantInfo.sXML(true);
        }
        #endregion

        #region Load Save Insert Delete
        /// <summary>
        /// Fills the position from the current row of an already opened recordset and reloads its
        /// variants with their stored quantities. An empty recordset returns false without adding
        /// an error, unlike the ID overload.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, Recordset rs)
        {
            if (rs.EOF)
                return false;

            // gbInit copies the row's columns into oMember, so the ReservationPosID used by
            // mbLoadVariants comes from this row.
            DynamicObjectTools.gbInit(oMember, rs);
            if (!mbLoadVariants(oClientInfo, true))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Position (Varianten konnten nicht eingelesen werden):")
                    + oMember.get_lProp("ReservationPosID").ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Reads the position row by its key and then its variants. An ID of 0 returns false with
        /// no error message, while a missing row records a translated error with the ID appended.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lReservationPosID)
        {
            if (lReservationPosID == 0)
                return false;
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPositions", "ReservationPosID=" + lReservationPosID.ToString());
            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Position:")
                    + lReservationPosID.ToString());
                return false;
            }
            DynamicObjectTools.gbInit(oMember, rs);
            if (!mbLoadVariants(oClientInfo, true))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Position (Varianten konnten nicht eingelesen werden):")
                    + lReservationPosID.ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Writes changed position fields back to an existing row. Quantities follow one of two
        /// paths: with VariantInfo XML the selected total becomes BaseQuantity and Quantity is
        /// derived from it, otherwise Quantity is converted into BaseQuantity. It then refuses a
        /// BaseQuantity below what was already removed, trims assignments above it, updates only
        /// changed columns, and finally deletes the position when BaseQuantity is 0 or rebuilds its
        /// planning rows.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo)
        {
            Recordset rsPos;
            string sWhere;
            string sUpdateExpression = "";
            // cBaseQuantity holds the new total in base units; cBasisQuantity further down
            // receives the same total converted into the position's own unit.
            decimal cBaseQuantity = 0;
            string sErrMessage, sUnit;
            VariantInfo oVariantInfo = null;
            decimal cBasisQuantity = 0;
            // Set when a variant row is new or its quantity changed, so the method still reaches
            // the planning refresh when the position row itself has no changed columns.
            bool bVariantAdded = false;

            // Saving needs an existing key; new positions go through bInsert.
            if (oMember.get_lProp("ReservationPosID") == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine gültige ReservationPosID angegeben."));
                return false;
            }
            sWhere = "ReservationPosID=" + oMember.get_lProp("ReservationPosID").ToString();
            // The stored row is read before any change because gbBuildUpdateExpression later
            // compares oMember against it to find the changed columns.
            rsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPositions", sWhere);
            if (rsPos.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Aktualisieren der Reservierungsposition:")
                    + oMember.get_lProp("ReservationPosID").ToString());
                return false;
            }
            if (oMember.get_sProp("VariantInfo", "").bIsNotNullOrEmpty())
            {
                // Reloads the variants with every BaseQuantity set to 0, so a stored variant that
                // is absent from the XML is saved with 0 while the listed ones get their new
                // quantity below.
                mbLoadVariants(oClientInfo, false);
                oVariantInfo = new VariantInfo();
                oVariantInfo.bSetXml(oMember.get_sProp("VariantInfo", ""));
                // The XML's QuantitySelected total, not a sum of its variant entries, becomes the
                // new BaseQuantity.
                cBaseQuantity = oVariantInfo.oMember.get_cProp("QuantitySelected", 0);
                oMember.set_Prop("BaseQuantity", cBaseQuantity);
                foreach (VariantInfoPos oVariantPos in oVariantInfo.VariantPositions)
                {
                    // Looks up the variant under the key "ID" plus its variant ID, e.g. "ID12" for
                    // variant 12; a null result is handled as a variant without a row yet and is
                    // added to the list.
                    ReservationPosVariant oDimension = oVariants["ID" + oVariantPos.lVariantID.ToString()];
                    if (oDimension is null)
                    {
                        oDimension = new ReservationPosVariant();
                        oDimension.oMember.set_Prop("ReservationPosID", oMember.get_lProp("ReservationPosID"));
                        oDimension.oMember.set_Prop("MainVariantID", oVariantPos.lVariantID);
                        oDimension.oMember.set_Prop("BaseQuantity", oVariantPos.cQuantity);
                        oVariants.bAdd(oDimension);
                        bVariantAdded = true;
                    }
                    else
                    {
                        // Because the reload zeroed every quantity, this compares against 0, so
                        // any listed variant with a nonzero quantity counts as changed.
                        if (oDimension.oMember.get_cProp("BaseQuantity", 0) != oVariantPos.cQuantity)
                            bVariantAdded = true;
                        oDimension.oMember.set_Prop("BaseQuantity", oVariantPos.cQuantity);
                    }
                }
                // Saves every variant in the list, including the zeroed ones absent from the XML;
                // the first failure returns false before the position row is written.
                foreach (ReservationPosVariant oDimension in oVariants)
                {
                    if (!oDimension.bSave(oClientInfo))
                        return false;
                }
                // Converts the base total back into the position's unit and stores it as Quantity;
                // if that unit held 12 base units, a total of 24 would give 2.
                ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cBaseQuantity, oMember.get_sProp("Unit", ""), oMember.get_lProp("ProductID"), ref cBasisQuantity);
                oMember.set_Prop("Quantity", cBasisQuantity);
            }
            else
            {
                // Without variant XML the entered Quantity is the source and is converted into
                // base units.
                ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, oMember.get_cProp("Quantity", 0), oMember.get_sProp("Unit", ""), oMember.get_lProp("ProductID"), ref cBaseQuantity);
                oMember.set_Prop("BaseQuantity", cBaseQuantity);
                // Loads with the stored quantities. Only the variant with ID 0 receives the new base
                // quantity below, and the others are not saved here.
                mbLoadVariants(oClientInfo, true);
                if (oVariants.lCount() > 0)
                {
                    // bInsert creates a MainVariantID 0 row when a product with dimension rows is
                    // inserted without variant XML; if the list has no such entry, no variant row
                    // is written on this path.
                    ReservationPosVariant oVariant = oVariants["ID0"];
                    if (!(oVariant is null))
                    {
                        oVariant.oMember.set_Prop("BaseQuantity", cBaseQuantity);
                        if (!oVariant.bSave(oClientInfo))
                            return false;
                    }
                }
            }

            // Checks against bookings already made: a BaseQuantity of 5 with 8 already removed
            // fails with a message naming 8 and the product's base unit. The position row is not
            // written then, though variant rows saved above stay saved.
            decimal cRemovedQuantity = cQuantityRemoved(oClientInfo);
            if (cRemovedQuantity > cBaseQuantity)
            {
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMember.get_lProp("ProductID").ToString());
                // The $1$ and $2$ placeholders are filled in before translation, so the dictionary
                // lookup receives the completed text.
                sErrMessage = "Fehler beim Ändern der Reservierungsmenge: Es wurden schon $1$ $2$ entnommen.";
                sErrMessage = sErrMessage.Replace("$1$", DataTypeFunctions.gsCStr(cRemovedQuantity));
                sErrMessage = sErrMessage.Replace("$2$", sUnit);
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, sErrMessage));
                return false;
            }
            // Equal quantities mean everything reserved has been taken; the flag is set before the
            // update expression is built, so it becomes part of the write.
            if (cBaseQuantity == cRemovedQuantity)
                oMember.set_Prop("IsCompleted", -1);
            // If more is assigned than is now reserved, the excess goes to gbRemoveAssignments,
            // e.g. 10 assigned against a new BaseQuantity of 7 removes 3; the assigned sum is
            // queried a second time to compute that difference.
            if (cQuantityAssigned(oClientInfo) > cBaseQuantity)
            {
                if (!ReservationFunctions.gbRemoveAssignments(oClientInfo, this, cQuantityAssigned(oClientInfo) - cBaseQuantity))
                    return false;
            }
            // Builds SET items only for oMember values that differ from the row read at the start;
            // an empty expression means the row is unchanged.
            DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rsPos, "", ref sUpdateExpression);
            // With no changed column and no changed or new variant, the method ends here and skips
            // the planning refresh.
            if (sUpdateExpression.bIsNullOrEmpty())
            {
                if (!bVariantAdded)
                    return true;
            }
            else
                DataMethods2.glDBUpdate(oClientInfo, "tdStockReservationPositions", sUpdateExpression, sWhere);
            // A base quantity of 0 removes the whole position through bDelete, and bSave returns
            // true either way; any other quantity rebuilds the planning rows.
            if (oMember.get_cProp("BaseQuantity", 0) == 0)
                bDelete(oClientInfo);
            else
                bRefreshProductPlanning(oClientInfo);
            return true;
        }
        /// <summary>
        /// Creates a new position row: it checks that no key is set and that reservation and
        /// product are given, fills defaults, derives whichever of Quantity and BaseQuantity is
        /// missing, assigns key, index and number, inserts the row, then inserts variant rows and
        /// builds the planning rows.
        /// </summary>
        public bool bInsert(ClientInfo oClientInfo)
        {
            Recordset rs = null;
            string sFieldList = "", sValueList = "";
            string sSQL;
            decimal cQuantity = 0;
            VariantInfo oVariantInfo = null;

            if (oMember.get_lProp("ReservationPosID") != 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Einfügen: ReservationPosID bereits vergeben."));
                return false;
            }
            // ReservationID is needed for the index and number below, and ProductID for the unit
            // lookup and the unit conversions.
            if (oMember.get_lProp("ReservationID") == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Einfügen: ReservationID nicht vergeben."));
                return false;
            }
            if (oMember.get_lProp("ProductID") == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Einfügen: ProductID nicht vergeben."));
                return false;
            }
            // An empty unit falls back to the product's base unit from tdProducts.
            if (oMember.get_sProp("Unit", "").bIsNullOrEmpty())
                oMember.set_Prop("Unit", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMember.get_lProp("ProductID").ToString()));
            if (oMember.get_sProp("VariantInfo", "").bIsNullOrEmpty())
            {
                // Without variants and with neither quantity given, the position defaults to a
                // Quantity of 1.
                if (oMember.get_sProp("Quantity", "").bIsNullOrEmpty() && oMember.get_sProp("BaseQuantity", "").bIsNullOrEmpty())
                    oMember.set_Prop("Quantity", 1);
            }
            else
            {
                oVariantInfo = new VariantInfo();
                oVariantInfo.bSetXml(oMember.get_sProp("VariantInfo", ""));
                // With variant XML the selected total becomes BaseQuantity and Quantity is cleared
                // to 0, which sends the next step into the branch that derives Quantity from the
                // base total.
                oMember.set_Prop("BaseQuantity", oVariantInfo.oMember.get_sProp("QuantitySelected", ""));
                oMember.set_Prop("Quantity", 0);
            }
            // A nonzero Quantity wins: it is converted and overwrites any BaseQuantity given; only
            // when Quantity is 0 is BaseQuantity converted the other way.
            if (oMember.get_cProp("Quantity", 0) != 0)
            {
                ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, oMember.get_cProp("Quantity", 0), oMember.get_sProp("Unit", ""), oMember.get_lProp("ProductID"), ref cQuantity);
                oMember.set_Prop("BaseQuantity", cQuantity);
            }
            else
            {
                ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, oMember.get_cProp("BaseQuantity", 0), oMember.get_sProp("Unit", ""), oMember.get_lProp("ProductID"), ref cQuantity);
                oMember.set_Prop("Quantity", cQuantity);
            }
            // The key comes from the record ID generator for this table, which is why a preset
            // ReservationPosID was rejected above.
            oMember.set_Prop("ReservationPosID", RecordID.glGetNextRecordID(oClientInfo, "tdStockReservationPositions"));
            // The index is the highest index within the same reservation plus one, e.g. existing
            // 1, 2 and 3 give 4. The next line must come after this one, since it reads the index
            // just set and joins it to the reservation number with a dot, so reservation R gets
            // "R.4".
            oMember.set_Prop("ReservationPosIndex", DataMethods.glGetDBValue(oClientInfo, "max(ReservationPosIndex)", "tdStockReservationPositions", "ReservationID=" + oMember.get_lProp("ReservationID").ToString()) + 1);
            oMember.set_Prop("ReservationPosNumber", DataMethods.gsGetDBValue(oClientInfo, "ReservationNumber", "tdStockReservations", "ReservationID=" + oMember.get_lProp("ReservationID").ToString()) + "." + oMember.get_lProp("ReservationPosIndex").ToString());
            // The always-false condition returns an empty recordset whose only use is to give
            // gbBuildInsertExpression the table's columns.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPositions", "1=2");
            DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rs, "", ref sFieldList, ref sValueList);
            sSQL = "INSERT INTO tdStockReservationPositions(" + sFieldList + ") VALUES(" + sValueList + ")";
            DataMethods2.glDBExecute(oClientInfo, sSQL);
            ReservationPosVariant oVariant;
            // With variant XML each listed variant gets its own row and quantity; the first failed
            // insert returns false, leaving the position row and any earlier variant rows in the
            // table.
            if (!(oVariantInfo is null))
            {
                foreach (VariantInfoPos oVariantPos in oVariantInfo.VariantPositions)
                {
                    oVariant = new ReservationPosVariant();
                    oVariant.oMember.set_Prop("ReservationPosID", oMember.get_lProp("ReservationPosID"));
                    oVariant.oMember.set_Prop("MainVariantID", oVariantPos.lVariantID);
                    oVariant.oMember.set_Prop("BaseQuantity", oVariantPos.cQuantity);
                    oVariants.bAdd(oVariant);
                    if (!oVariant.bInsert(oClientInfo))
                        return false;
                }
            }
            else if (DataMethods.glGetDBCount(oClientInfo, "tdProductDimensions", "ProductID=" + oMember.get_lProp("ProductID").ToString()) > 0)
            {
                // A product that has dimension rows but came without variant XML gets one variant
                // row with MainVariantID 0 carrying the whole base quantity; bSave keeps this
                // row's quantity in step on its non-XML path.
                oVariant = new ReservationPosVariant();
                oVariant.oMember.set_Prop("ReservationPosID", oMember.get_lProp("ReservationPosID"));
                oVariant.oMember.set_Prop("MainVariantID", 0);
                oVariant.oMember.set_Prop("BaseQuantity", oMember.get_cProp("BaseQuantity", 0));
                oVariants.bAdd(oVariant);
                if (!oVariant.bInsert(oClientInfo))
                    return false;
            }
            // Planning is built after the variant rows are in the list, since the refresh writes
            // one planning row per listed variant.
            bRefreshProductPlanning(oClientInfo);
            return true;
        }
        /// <summary>
        /// Removes the position and everything attached to it, but refuses once any quantity was
        /// removed from stock. Assigned quantities in planning are reset first, sales order
        /// positions are unlinked, then the position, its booking rows, ident rows, assignments,
        /// variant rows and finally its type 4 planning rows are deleted.
        /// </summary>
        public bool bDelete(ClientInfo oClientInfo)
        {
            string sWhere;
            int lReservationPosID = oMember.get_lProp("ReservationPosID");

            if (lReservationPosID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen: Keine ReservationPosID angegeben."));
                return false;
            }
            if (cQuantityRemoved(oClientInfo) > 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen: Zu dieser Reservierung wurden schon Lagerbuchungen durchgeführt."));
                return false;
            }

            // Runs first because it updates planning rows that are deleted at the end, choosing
            // them from the variant list currently in memory.
            bClearAssignedQuantityFromProductPlanning(oClientInfo);
            // Sales order positions that point at this reservation position keep their rows; only
            // their link is set to NULL.
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPos", "ReservationPosID=NULL", "ReservationPosID=" + lReservationPosID.ToString());
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPositions", "ReservationPosID=" + lReservationPosID.ToString());
            // Booking and ident rows are found through the join on the assignment table, so they
            // must be deleted before the assignment rows they join to.
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservationAssignStocks FROM tdStockReservationAssignStocks " +
                " inner join tdStockReservationPosAssignments on " +
                " tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                "ReservationPosID=" + lReservationPosID.ToString());
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignIdents FROM tdStockReservationPosAssignIdents " +
                " inner join tdStockReservationPosAssignments on " +
                " tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                "ReservationPosID=" + lReservationPosID.ToString());
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignments", "ReservationPosID=" + lReservationPosID.ToString());
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPositionVariants", "ReservationPosID=" + lReservationPosID.ToString());
            // Disposition löschen
            sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() + " AND PlanningType=4";
            DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", sWhere);
            return true;
        }
        /// <summary>
        /// Finds the first variant with the given MainVariantID, subtracts its quantity from the
        /// position's BaseQuantity, recomputes Quantity in the position's unit, deletes the variant
        /// row and saves the position; a position of 10 with a variant of 4 becomes 6. Returns
        /// false without an error message when no variant matches.
        /// </summary>
        public bool bDeleteVariant(ClientInfo oClientInfo, int lMainVariantID)
        {
            decimal cBasisQuantity = 0;
            foreach (ReservationPosVariant oVariant in oVariants)
            {
                if (oVariant.oMember.get_lProp("MainVariantID", 0) == lMainVariantID)
                {
                    oMember.set_Prop("BaseQuantity", oMember.get_cProp("BaseQuantity", 0) - oVariant.oMember.get_cProp("BaseQuantity", 0));
                    ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, oMember.get_cProp("BaseQuantity", 0), oMember.get_sProp("Unit", ""), oMember.get_lProp("ProductID"), ref cBasisQuantity);
                    oMember.set_Prop("Quantity", cBasisQuantity);
                    if (!oVariant.bDelete(oClientInfo))
                        return false;
                    // bSave recomputes the quantities from the VariantInfo property if that is
                    // set, otherwise from the Quantity stored just above; when the stored row
                    // differs and the resulting BaseQuantity is 0, the whole position is deleted
                    // there.
                    if (!bSave(oClientInfo))
                        return false;
                    return true;
                }
            }
            return false;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Rebuilds this position's type 4 planning rows: it deletes the existing ones, then writes
        /// new rows only if the parent reservation has ChangeAvailable set and a nonzero SavedMode
        /// and the position is not completed. One row is written per variant, or one row with
        /// VariantID 0 when the position has no variants.
        /// </summary>
        public bool bRefreshProductPlanning(ClientInfo oclientinfo)
        {
            if (oMember.get_lProp("ReservationPosID") == 0)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Aktualisieren der ProductPlannung: Keine ReservationPosID angegeben."));
                return false;
            }
            // The position key is written as OrderPosID with PlanningType 4, which is how bDelete
            // and the assigned and needed quantity updates find these rows.
            int lOrderPosID = oMember.get_lProp("ReservationPosID");
            int lPlanningID;
            string sWhere;
            int iDivisionNr;
            bool bChangeAvailable;
            bool bIsCompleted;
            int iSavedMode;
            // The parent reservation row supplies the division and the ChangeAvailable and
            // SavedMode switches; without it nothing is deleted or written and the call fails.
            Recordset rsParents = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdStockReservations", "ReservationID=" + oMember.get_lProp("ReservationID").ToString());
            if (rsParents.EOF)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Aktualisieren der ProductPlannung: Keine Reservierungsstapel angegeben."));
                return false;
            }
            iDivisionNr = rsParents.get_Item("DivisionNr").lValue;
            bChangeAvailable = rsParents.get_Item("ChangeAvailable").bValue;
            bIsCompleted = oMember.get_bProp("IsCompleted");
            iSavedMode = rsParents.get_Item("SavedMode").lValue;
            sWhere = "OrderPosID=" + lOrderPosID.ToString() + " AND PlanningType=4";
            // The delete runs before the early returns, so a completed position, or one whose
            // reservation lacks ChangeAvailable or has SavedMode 0, is left with no planning rows
            // at all.
            DataMethods2.glDBDelete(oclientinfo, "tdProductPlanning", sWhere);
            if (!bChangeAvailable)
                return true;
            if (bIsCompleted)
                return true;
            if (iSavedMode == 0)
                return true;
            if (oVariants.lCount() > 0)
            {
                foreach (ReservationPosVariant oVariant in oVariants)
                {
                    // Open quantity per variant is its base quantity minus removed minus
                    // assigned-but-not-removed, e.g. 10 reserved, 3 removed and 2 more assigned
                    // leave 5.
                    decimal cQuantity = oVariant.oMember.get_cProp("BaseQuantity", 0) - oVariant.cQuantityRemoved(oclientinfo) - oVariant.cQuantityAssignedAndNotRemoved(oclientinfo);
                    // Each row takes a fresh ID from the record ID generator, and MainPosID and
                    // AssignedQuantity are written as 0.
                    lPlanningID = RecordID.glGetNextRecordID(oclientinfo, "tdProductPlanning");
                    string sSQLQuery = "INSERT INTO tdProductPlanning(" +
                        " PlanningID, OrderPosID, PlanningType, DivisionNr, ProductID, DeliveryDate, Quantity, VariantID, MainPosID, AssignedQuantity) " +
                        " VALUES ($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$)";
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$1$", lPlanningID, true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$2$", lOrderPosID, true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$3$", "4", true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$4$", iDivisionNr, true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$5$", oMember.get_lProp("ProductID", 0), true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$6$", DataTools.gsDate2Sql(oMember.get_dtProp("DeliveryDate", DateTime.MinValue)), true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$7$", DataTypeFunctions.Str(cQuantity), true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$8$", oVariant.oMember.get_lProp("MainVariantID", 0), true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$9$", 0, true);
                    sSQLQuery = StringFunctions.Replace(sSQLQuery, "$10$", 0, true);
                    DataMethods2.glDBExecute(oclientinfo, sSQLQuery);
                }
            }
            else
            {
                // Without variants the same formula applies to the position as a whole, and
                // VariantID is written as 0.
                decimal cQuantity = oMember.get_cProp("BaseQuantity", 0) - cQuantityRemoved(oclientinfo) - cQuantityAssignedAndNotRemoved(oclientinfo);
                lPlanningID = RecordID.glGetNextRecordID(oclientinfo, "tdProductPlanning");
                string sSQLQuery = "INSERT INTO tdProductPlanning(" +
                    " PlanningID, OrderPosID, PlanningType, DivisionNr, ProductID, DeliveryDate, Quantity, VariantID, MainPosID, AssignedQuantity) " +
                    " VALUES ($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$)";
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$1$", lPlanningID, true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$2$", lOrderPosID, true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$3$", "4", true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$4$", iDivisionNr, true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$5$", oMember.get_lProp("ProductID", 0), true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$6$", DataTools.gsDate2Sql(oMember.get_dtProp("DeliveryDate", DateTime.MinValue)), true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$7$", DataTypeFunctions.Str(cQuantity), true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$8$", 0, true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$9$", 0, true);
                sSQLQuery = StringFunctions.Replace(sSQLQuery, "$10$", 0, true);
                DataMethods2.glDBExecute(oclientinfo, sSQLQuery);
            }
            // Rows whose open quantity came out exactly 0 are removed again, so a fully assigned
            // or removed quantity leaves no planning row; only the value 0 is matched.
            sWhere = "OrderPosID=" + lOrderPosID.ToString() + " AND PlanningType=4 and Quantity=0";
            DataMethods2.glDBDelete(oclientinfo, "tdProductPlanning", sWhere);
            return true;
        }
        /// <summary>
        /// Sets IsCompleted in memory and in the table at once, independent of bSave. Setting it to
        /// true also deletes all assignment, booking and ident rows of the position, while false
        /// deletes nothing; either way the planning rows are then rebuilt.
        /// </summary>
        public bool bSetCompletedFlag(ClientInfo oClientInfo, bool bIsCompleted)
        {
            int lReservationPosID = oMember.get_lProp("ReservationPosID");

            oMember.set_Prop("IsCompleted", bIsCompleted);
            // glCInt converts the flag to the integer stored in the column.
            DataMethods2.glDBUpdate(
                oClientInfo,
                "tdStockReservationPositions",
                "IsCompleted=" + DataTypeFunctions.glCInt(bIsCompleted).ToString(),
                "ReservationPosID=" + lReservationPosID.ToString());
            if (bIsCompleted)
            { // beim erfüllt Kennzeichen, alle noch nicht umgesetzten Lagerbuchungen löschen
                // Same order as in bDelete: rows found through the join go before the assignment
                // rows they join to.
                DataMethods2.glDBDelete(oClientInfo, "tdStockReservationAssignStocks FROM tdStockReservationAssignStocks " +
                    " inner join tdStockReservationPosAssignments on " +
                    " tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                    "ReservationPosID=" + lReservationPosID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignIdents FROM tdStockReservationPosAssignIdents " +
                    " inner join tdStockReservationPosAssignments on " +
                    " tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                    "ReservationPosID=" + lReservationPosID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignments", "ReservationPosID=" + lReservationPosID.ToString());
            }
            // The refresh reads IsCompleted from oMember as set above, so a completed position
            // ends with no planning rows and a reopened one has them rebuilt.
            if (!bRefreshProductPlanning(oClientInfo))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Beim Setzen des Erfüllt-Kennzeichens konnte die Disposition nicht korrigiert werden."));
                return false;
            }
            return true;
        }
        /// <summary>
        /// Writes the assigned-but-not-removed quantity into AssignedQuantity of the planning rows
        /// for whatever this reservation references. RelReferenceEntityID chooses the target: 1000
        /// matches this position's type 4 rows by ReservationPosID, 11100 matches type 6 rows with
        /// RelReferenceID as OrderPosID, and 3150 matches type 0 rows with RelReferenceID as
        /// MainPosID; any other value updates nothing and still returns true. Any exception is
        /// caught and reported only as false.
        /// </summary>
        public bool bSetAssignedQuantityToProductPlannung(ClientInfo oclientInfo)
        {
            try
            {
                string sWhere;
                string sSetItems;
                decimal lQuantity;
                // The variant count decides whether the quantity comes from the position as a
                // whole, written to the VariantID 0 row, or from each variant to its own row.
                if (oVariants.lCount() == 0)
                {
                    switch (oMember.get_lProp("RelReferenceEntityID"))
                    {
                        case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = cQuantityAssignedAndNotRemoved(oclientInfo);
                            sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=4";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = cQuantityAssignedAndNotRemoved(oclientInfo);
                            sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=6";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = cQuantityAssignedAndNotRemoved(oclientInfo);
                            sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=0";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                    }
                }
                else
                {
                    // The same three targets as above, with the filter narrowed to each variant's
                    // MainVariantID and the quantity taken from that variant's own assignments.
                    foreach (ReservationPosVariant oVariant in oVariants)
                    {
                        switch (oMember.get_lProp("RelReferenceEntityID"))
                        {
                            case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = oVariant.cQuantityAssignedAndNotRemoved(oclientInfo);
                                sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=4";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = oVariant.cQuantityAssignedAndNotRemoved(oclientInfo);
                                sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=6";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = oVariant.cQuantityAssignedAndNotRemoved(oclientInfo);
                                sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=0";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                        }
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Uses the same three targets and filters as bSetAssignedQuantityToProductPlannung but
        /// writes 0 into AssignedQuantity; bDelete calls it before removing the position.
        /// Exceptions turn into false.
        /// </summary>
        public bool bClearAssignedQuantityFromProductPlanning(ClientInfo oClientInfo)
        {
            try
            {
                string sWhere;
                string sSetItems;
                decimal lQuantity;
                // Which rows are reset depends on the variant list in memory at call time, so a
                // position whose variants were never loaded resets only its VariantID 0 rows.
                if (oVariants.lCount() == 0)
                {
                    switch (oMember.get_lProp("RelReferenceEntityID"))
                    {
                        case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = 0;
                            sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=4";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = 0;
                            sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=6";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = 0;
                            sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=0";
                            sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                    }
                }
                else
                {
                    // One update per variant, each setting AssignedQuantity to 0 on that variant's
                    // row for the matching entity.
                    foreach (ReservationPosVariant oVariant in oVariants)
                    {
                        switch (oMember.get_lProp("RelReferenceEntityID"))
                        {
                            case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = 0;
                                sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=4";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = 0;
                                sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=6";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = 0;
                                sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=0";
                                sSetItems = "AssignedQuantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oClientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                        }
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Writes the still-needed quantity, base quantity minus removed, into Quantity of the same
        /// target planning rows as bSetAssignedQuantityToProductPlannung. Unlike
        /// bRefreshProductPlanning it does not subtract the assigned-but-not-removed part: 10
        /// reserved, 3 removed and 2 assigned give 7 here but 5 there. Exceptions turn into false.
        /// </summary>
        public bool bSetNeededQuantityToProductPlannung(ClientInfo oclientInfo)
        {
            try
            {
                string sWhere;
                string sSetItems;
                decimal lQuantity;
                if (oVariants.lCount() == 0)
                {
                    switch (oMember.get_lProp("RelReferenceEntityID"))
                    {
                        case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            // Position-level need: BaseQuantity in memory minus the removed sum
                            // read from the database now.
                            lQuantity = oMember.get_cProp("BaseQuantity", 0) - cQuantityRemoved(oclientInfo);
                            sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=4";
                            sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = oMember.get_cProp("BaseQuantity", 0) - cQuantityRemoved(oclientInfo);
                            sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=6";
                            sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                        case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                            lQuantity = oMember.get_cProp("BaseQuantity", 0) - cQuantityRemoved(oclientInfo);
                            sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                " and VariantID=0" +
                                " and PlanningType=0";
                            sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                            DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                            break;
                    }
                }
                else
                {
                    foreach (ReservationPosVariant oVariant in oVariants)
                    {
                        switch (oMember.get_lProp("RelReferenceEntityID"))
                        {
                            case 1000: //Auftragsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                // Per-variant need, from the variant's own BaseQuantity and its
                                // own removed sum.
                                lQuantity = oVariant.oMember.get_cProp("BaseQuantity", 0) - oVariant.cQuantityRemoved(oclientInfo);
                                sWhere = "OrderPosID=" + oMember.get_lProp("ReservationPosID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=4";
                                sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 11100: //Kalkulationsposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = oVariant.oMember.get_cProp("BaseQuantity", 0) - oVariant.cQuantityRemoved(oclientInfo);
                                sWhere = "OrderPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=6";
                                sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                            case 3150: //Mainposition (siehe tsProvideDocu -> RelReferenceEntities)
                                lQuantity = oVariant.oMember.get_cProp("BaseQuantity", 0) - oVariant.cQuantityRemoved(oclientInfo);
                                sWhere = "MainPosID=" + oMember.get_lProp("RelReferenceID").ToString() +
                                    " and ProductID=" + oMember.get_lProp("ProductID").ToString() +
                                    " and VariantID=" + oVariant.oMember.get_lProp("MainVariantID").ToString() +
                                    " and PlanningType=0";
                                sSetItems = "Quantity=" + DataTypeFunctions.Str(lQuantity);
                                DataMethods2.glDBUpdate(oclientInfo, "tdProductPlanning", sSetItems, sWhere);
                                break;
                        }
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Replaces the variant list with the rows of tdStockReservationPositionVariants for the
        /// current ReservationPosID, loading each into a new ReservationPosVariant. With
        /// bWithQuantity false every loaded BaseQuantity is reset to 0, which bSave relies on so
        /// that variants missing from new XML are saved as 0. Returns true once the loop ends.
        /// </summary>
        private bool mbLoadVariants(ClientInfo oClientInfo, bool bWithQuantity = false)
        {
            moVariants = new ReservationPosVariants();
            Recordset rsPositionVariants = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPositionVariants",
                "ReservationPosID=" + oMember.get_lProp("ReservationPosID").ToString());
            ReservationPosVariant oPositionVariant;
            while (!rsPositionVariants.EOF)
            {
                oPositionVariant = new ReservationPosVariant();
                oPositionVariant.bLoad(oClientInfo, rsPositionVariants);
                if (!bWithQuantity)
                    oPositionVariant.oMember.set_Prop("BaseQuantity", 0);
                oVariants.bAdd(oPositionVariant);
                // The loop advances the recordset itself after each variant is added.
                rsPositionVariants.MoveNext();
            }
            return true;
        }
        #endregion
    }
}
