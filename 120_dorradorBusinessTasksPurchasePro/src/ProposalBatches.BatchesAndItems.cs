/*
 * Stores purchase-proposal batches and their lines in database tables and keeps the values derived
 * from them up to date. It creates a batch with a generated unique description, adds lines with
 * optional variant and reference rows, and deletes lines or whole batches, removing child rows
 * before parent rows. Assigning a supplier to a line converts the base-unit need into the
 * supplier's order or purchase unit and applies minimum and bundle quantities. It then fetches
 * price and discount, or takes them from a blanket order, and recomputes the batch's minimum-order
 * shortfall per supplier. glAddProposalItem ends in gbSetProposalSupplier when a supplier is
 * known, so adding a line also refreshes that shortfall. The class holds no fields: state is read
 * and written through oClientInfo, apart from the BatchPos object that gbConvertQuantity changes
 * in place.
 */
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
    /// <summary>
    /// Every member is static, so callers need no instance and pass the connection and session
    /// context oClientInfo into each call.
    /// </summary>
    public class ProposalBatches
        {
        #region CreateBatch

        /// <summary>
        ///Generiert einen Batch und gibt seine ID zurück
        /// </summary>
        public static int glCreateProposalBatch(Sys.Data.ClientInfo oClientInfo, int lBatchType, int lReferenceID = 0)
            {
            // An empty description sent by ref makes the other overload generate one; the
            // generated text is dropped here and only the new ID or 0 reaches the caller.
            string sTmp = "";
            return (glCreateProposalBatch(oClientInfo, lBatchType, lReferenceID, ref sTmp));
            }

        /// <summary>
        ///Generiert einen Batch und gibt seine ID zurück
        /// </summary>
        public static int glCreateProposalBatch(Sys.Data.ClientInfo oClientInfo, int lBatchType, int lReferenceID, ref string sBatchDesc)
            {
            int lNewID;
            string sSQL, sDate, sName, sNumber;
            string sUser = "";
            string sOrderNumber = "";

            // The current user appears twice: in the filter that finds the last counter for this
            // user and day, and in the UserName column of the new row.
            sUser = oClientInfo.oClientProperties.sCurrentUser;

            //Die Bezeichnung des Batches wird erzeugt
            if (Sys.Data.Extensions.bIsNullOrEmpty(sBatchDesc))
                {
                // ToShortDateString formats the booking date with the current culture's short date
                // pattern; it only becomes part of the description text, while the SQL filters use
                // gsDate2Sql.
                sDate = oClientInfo.oClientProperties.dtBookingDate.ToShortDateString();
                sName = Sys.Main.User.gsGetUserDesc(oClientInfo);
                // Reads the highest existing BatchDesc by text for this user and booking date,
                // because the last three characters of a generated description hold its running
                // counter.
                sNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "max(BatchDesc)", "tdPurchaseProposalBatches", "UserName = " + Sys.Data.Extensions.gs2Sql(sUser) + " AND CreationDate = " + Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // With no earlier batch that day the counter starts at 001; otherwise a result
                // ending in "- 007" gives Right "007", Val 7, plus 1, and Format "000" makes
                // "008".
                if (Sys.Data.Extensions.bIsNullOrEmpty(sNumber))
                    sNumber = "001";
                else
                    sNumber = Sys.Tools.StringFunctions.Format(Sys.Tools.DataTypeFunctions.Val((Sys.Tools.StringFunctions.Right(sNumber, 3))) + 1, "000");

                //Wenn Batch zu Projekt, dann Nummer anhängen
                if (lBatchType == 4)
                    {
                    // Only for batch type 4 is the reference ID looked up as ProjectID in
                    // tdProjects; its ProjectNumber is placed between the date and the counter.
                    sOrderNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" + lReferenceID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (Sys.Data.Extensions.bIsNotNullOrEmpty(sOrderNumber))
                        {
                        // Project numbers are cut to 20 characters so that the name still has room
                        // within the 50-character limit applied below.
                        if (Sys.Tools.StringFunctions.Len(sOrderNumber) > 20)
                            sOrderNumber = Sys.Tools.StringFunctions.Left(sOrderNumber, 20);
                        // The separator is added only when a project number was found, so a
                        // missing number leaves no empty " - " segment in the description.
                        sOrderNumber += " - ";
                        }
                    }

                // lLength counts every part except the user name, so the name is the only part
                // that gets shortened.
                int lLength = Sys.Tools.StringFunctions.Len(" - " + sDate + " - " + sOrderNumber + sNumber);
                int lName = Sys.Tools.StringFunctions.Len(sName);

                // Caps the whole description at 50 characters: a 10-character date with counter
                // 001 and no project gives lLength 3+10+3+3 = 19, so a 40-character name (59 in
                // total) is cut to 31.
                if (lLength + lName > 50)
                    sName = Sys.Tools.StringFunctions.Left(sName, 50 - lLength);

                // The max lookup only narrows the start value, so each candidate is checked
                // against the whole table and the counter moves up until the text is free; after
                // 999 attempts the loop ends and the last built counter is used.
                for (int i = 0; i < 999; i++)
                    {
                    // The candidate is rebuilt on every pass because sNumber changes while the
                    // other parts stay fixed.
                    string BatchDesc = sName + " - " + sDate + " - " + sOrderNumber + sNumber;
                    // The existence test matches BatchDesc across all users and dates, not only
                    // the current user's batches for the day.
                    if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "BatchID", "tdPurchaseProposalBatches", "BatchDesc=" + Sys.Data.Extensions.gs2Sql(BatchDesc), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        sNumber = Sys.Tools.StringFunctions.Format(Sys.Tools.DataTypeFunctions.Val((Sys.Tools.StringFunctions.Right(sNumber, 3))) + 1, "000");
                    else
                        break;
                    }
                // The result goes back through the ref parameter so the caller can show it; a
                // non-empty description supplied by the caller skips this block and is stored
                // without any uniqueness check.
                sBatchDesc = sName + " - " + sDate + " - " + sOrderNumber + sNumber;
                }

            //Primary Key generieren
            lNewID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseProposalBatches");

            // The new batch starts open (Completed 0) and takes its creation date from the booking
            // date and its division from the client properties, not from the system clock.
            sSQL = "INSERT INTO tdPurchaseProposalBatches(BatchID,BatchDesc,UserName,CreationDate,DivisionNr,BatchType,Completed,ReferenceID) VALUES(" +
                   lNewID.ToString() + "," + Sys.Data.DataTools.gsStr2Sql(sBatchDesc) + "," + Sys.Data.DataTools.gsStr2Sql(sUser) + "," + Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) +
                   "," + oClientInfo.oClientProperties.lDivisionNr.ToString() + "," + lBatchType.ToString() + ",0," + lReferenceID.ToString() + ")";

            // The new ID is returned only when the insert reports exactly one affected row; any
            // other count gives 0, which callers must treat as failure.
            if (Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                return lNewID;
            else
                return 0;
            }
        #endregion

        #region Delete
        /// <summary>
        ///Löscht einen Batch Bestellvorschlag, wobei alle Bestellvorschlagszeilen gelöscht werden
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur SQL-Datenquelle</param>
        /// <param name="lBatchID">ID des Batches</param>
        /// <returns>True bei Erfolg, False bei Fehler</returns>
        public static bool gbDeleteProposalBatch(Sys.Data.ClientInfo oClientInfo, int lBatchID)
            {
            // The same BatchID filter serves every delete below; for the reference table it is
            // applied to the join with tdPurchaseProposals, which carries the BatchID.
            string sFilter = "BatchID=" + lBatchID.ToString();

            //Sind bereits Vorschläge bestellt, wird der Batch abgeschlossen und nur unbearbeitete Vorschläge werden gelöscht
            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "BatchID", "tdPurchaseProposalOrders", sFilter, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                // If any line of the batch was already turned into an order, the batch is not
                // removed: it is flagged Completed=-1 and only unprocessed lines go. This branch
                // runs without a transaction and returns true whatever the deletes report.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposalBatches", "Completed=-1", sFilter);

                // Lines with a ProcessDate are kept, so ordered lines and their references stay
                // for the orders that point to them.
                sFilter = sFilter + " AND ProcessDate IS NULL";

                // The table argument carries its own FROM and INNER JOIN, so the generated DELETE
                // removes only the reference rows whose proposal matches the filter; they go
                // before the proposals they point to.
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposalReferences  FROM tdPurchaseProposalReferences r INNER JOIN tdPurchaseProposals p " +
                                                                                                 "   ON r.ProposalID=p.ProposalID", sFilter);
                // Proposal rows are removed only after their references, keeping the
                // child-before-parent order.
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposals", sFilter);

                return true;
                }

            //Ohne Transaktion wird nicht gelöscht
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                return false;

            //Löschen der verschiedenen Teile eines Batches nach der referenziellen Integrität
            try
                {
                // Inside the transaction, the order is references, then lines, then the batch row.
                // An exception from any of these deletes is caught and control still reaches the
                // commit, so the result depends on gbCommitTrans alone.
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposalReferences  FROM tdPurchaseProposalReferences r INNER JOIN tdPurchaseProposals p " +
                                                                                                 " ON r.ProposalID=p.ProposalID", sFilter);
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposals", sFilter);
                // The batch row goes last because its lines refer to it through BatchID.
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposalBatches", sFilter);
                }
            catch
                {
                }
            // Returns whether the commit succeeded; a failure to start the transaction has already
            // returned false before anything was deleted.
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }
        #endregion

        #region _Add
        /// <summary>
        ///FÜgt eine neue Bestellvorschlags-Zeile dem Batch hinzu
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur SQL-Datenquelle</param>
        /// <param name="lBatchID">Identifiziert einen Batch</param>
        /// <param name="lProductID">zu bestellender Artikel</param>
        /// <param name="cQuantity">Menge des zu bestellenden Artikel</param>
        /// <param name="dtDeliveryDate">Liefertermin des Bestellvorschlages</param>
        /// <param name="lSupplierID">Lieferant des Artikel</param>
        /// <param name="lVariantID">Variante</param>
        /// <returns>ID der neuen Zeile, 0 bei Fehler</returns>
        public static int glAddProposalItem(Sys.Data.ClientInfo oClientInfo, int lBatchID, int lProductID, decimal cQuantity, DateTime dtDeliveryDate, int lSupplierID = -1, int lVariantID = 0)
            {
            int lNewID;
            string sSQL, sUnit, sCurrUnit;

            // A missing batch or product is recorded in oClientInfo.oErrors and answered with 0
            // before any lookup or write, so callers can tell failure from a real ID.
            if (lBatchID == 0)
                {
                oClientInfo.oErrors.bAdd(0, "glAddProposalItem: kein Batch angegeben", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
                }

            if (lProductID == 0)
                {
                oClientInfo.oErrors.bAdd(0, "glAddProposalItem: kein Artikel angegeben", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return 0;
                }

            // The internal currency of the current period is stored as the line's starting
            // CurrUnit; gbSetProposalSupplier replaces it with the supplier's currency when a
            // supplier row exists.
            sCurrUnit = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            //Wert der zu dokumentierenden Basiseinheit
            sUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            //Default Lieferantendaten
            if (lSupplierID == -1)
                {
                // The default -1 means the supplier should be found here: first the product's main
                // supplier, but only if that supplier is not inactive; otherwise the value is 0. A
                // caller passing 0 explicitly skips this search and leaves the line without a
                // supplier.
                lSupplierID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "p.MainSupplier", "tdProducts p INNER JOIN tdSuppliers s ON p.MainSupplier=s.SupplierID", "s.InActive=0 AND p.ProductID=" + lProductID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lSupplierID == 0)
                    {
                    // The fallback uses the product's supplier list limited to active suppliers.
                    string sFrom = "tdProductSuppliers ps INNER JOIN tdSuppliers s ON ps.SupplierID=s.SupplierID";
                    string sFilter = "s.InActive=0 AND ps.ProductID=" + lProductID.ToString();
                    // A supplier is taken only when exactly one active supplier exists; with two,
                    // the count is 2, lSupplierID stays 0 and the supplier step below is skipped.
                    if (1 == Sys.Data.DataMethods.glGetDBCount(oClientInfo, sFrom, sFilter, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        lSupplierID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ps.SupplierID", sFrom, sFilter, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }

            //Primary Key generieren
            lNewID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseProposals");

            // The same quantity goes into BaseQuantity, Quantity, BaseQuantityNeeded and
            // QuantityNeeded in the product's base unit. gbSetProposalSupplier later starts from
            // BaseQuantityNeeded and rewrites the others in the supplier's unit.
            sSQL = "INSERT INTO tdPurchaseProposals(ProposalID,BatchID,ProductID,BaseQuantity,Quantity,Unit,BaseQuantityNeeded,QuantityNeeded,DeliveryDate,CurrUnit)  VALUES(" +
                   lNewID.ToString() + "," + lBatchID.ToString() + "," + lProductID.ToString() + "," + Sys.Tools.DataTypeFunctions.Str(cQuantity) + "," + Sys.Tools.DataTypeFunctions.Str(cQuantity) + "," + Sys.Data.Extensions.gs2Sql(sUnit) + "," +
                   Sys.Tools.DataTypeFunctions.Str(cQuantity) + "," + Sys.Tools.DataTypeFunctions.Str(cQuantity) + "," + Sys.Data.DataTools.gsDate2Sql(dtDeliveryDate) + "," + Sys.Data.Extensions.gs2Sql(sCurrUnit) + ")";

            // The affected-row count of this insert is not checked; the method continues with the
            // new ID either way.
            Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL);

            //Varianten
            if (lVariantID != 0)
                gbAddProposalItemVariant(oClientInfo, lNewID, lVariantID, cQuantity, cQuantity);

            // The supplier is set only after the variant row exists, because gbSetProposalSupplier
            // reads the VariantID from tdPurchaseProposalVariants and updates that variant's
            // quantities as well.
            if (lSupplierID != 0)
                {
                // If the supplier update changes no row the method returns 0, although the line
                // and any variant row are already inserted and the after-event is not raised.
                if (!gbSetProposalSupplier(oClientInfo, lNewID, lSupplierID)) return 0;
                }

            //Eventdefinition, Aufruf des offenen Events
            Sys.Tools.DynamicObject oParams = new Sys.Tools.DynamicObject();
            // The event parameters carry the supplier actually resolved (possibly 0), not the -1
            // default the caller may have passed.
            oParams.set_Prop("ProposalID", lNewID);
            oParams.set_Prop("BatchID", lBatchID);
            oParams.set_Prop("ProductID", lProductID);
            oParams.set_Prop("VariantID", lVariantID);
            oParams.set_Prop("Quantity", cQuantity);
            oParams.set_Prop("DeliveryDate", dtDeliveryDate);
            oParams.set_Prop("SupplierID", lSupplierID);

            // Raised after all writes for this line, under the object name ProposalBatches;
            // gbSetProposalSupplier raises its own event under PurchaseProposals before this one.
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProposalBatches", "AddProposalItem", "", oParams);

            return lNewID;
            }

        /// <summary>
        ///Fügt Variante der Bestellvorschlags-Zeilen hinzu
        /// </summary>
        /// <param name="lProposalID">PK Bestellvorschlag</param>
        /// <param name="lVariantID">FK Variante</param>
        /// <param name="cQuantity">Menge</param>
        /// <param name="cBaseQuantity">Basismenge</param>
        /// <returns>True für Erfolg, False für Fehler</returns>
        public static bool gbAddProposalItemVariant(Sys.Data.ClientInfo oClientInfo, int lProposalID, int lVariantID, decimal cQuantity, decimal cBaseQuantity)
            {
            string sSQL;

            // BaseQuantity receives cBaseQuantity and Quantity receives cQuantity;
            // glAddProposalItem passes the same value for both, and gbSetProposalSupplier later
            // overwrites both when the line has exactly one variant row.
            sSQL = "INSERT INTO tdPurchaseProposalVariants(ProposalID,BaseQuantity,Quantity,VariantID)  VALUES(" +
                   lProposalID.ToString() + "," + Sys.Tools.DataTypeFunctions.Str(cBaseQuantity) + "," + Sys.Tools.DataTypeFunctions.Str(cQuantity) + "," +
                   lVariantID.ToString() + ")";

            Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL);
            // Flags the parent line with HasVariants=-1 so readers know to look in the variant
            // table. The method returns true whatever the insert and update report.
            Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposals", "HasVariants=-1", "ProposalID=" + lProposalID.ToString());
            return true;
            }

        /// <summary>
        ///Fügt eine Referenz einem vorhandenen Bestellvorschlag hinzu
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur SQL-Datenquelle</param>
        /// <param name="lProposalID">ID des Bestellvorschlages</param>
        /// <param name="lReferenceType">Referenztyp</param>
        /// <param name="lReferenceID">Referenz-Nr</param>
        /// <returns>True für Erfolg, False für Fehler</returns>
        public static bool gbAddProposalItemReference(Sys.Data.ClientInfo oClientInfo, int lProposalID, int lReferenceType, int lReferenceID)
            {
            string sSQL;

            // Each call inserts a new reference row; nothing here checks for an existing row with
            // the same type and ID.
            sSQL = "INSERT INTO tdPurchaseProposalReferences(ProposalID,ReferenceType,ReferenceID)  VALUES (" + lProposalID.ToString() + "," +
                   lReferenceType.ToString() + "," + lReferenceID.ToString() + ")";

            // Success means exactly one inserted row; every other count gives false.
            if (Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                return true;
            else
                return false;
            }
        #endregion

        #region _Delete

        /// <summary>
        ///Löscht eine Bestellvorschlags-Zeile
        /// </summary>
        public static bool gbDeleteProposalItem(Sys.Data.ClientInfo oClientInfo, int lProposalID)
            {
            // Every table touched here has a ProposalID column, so one filter serves all three
            // deletes.
            string sFilter = "ProposalID=" + lProposalID.ToString();

            // If no transaction can be started nothing is deleted and false is returned.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                return false;

            //Löschen der verschiedenen Teile einer Zeile nach der referenziellen Integrität
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposalReferences ", sFilter);
            // References and variants go before the line itself so that no child row is left
            // pointing at a removed proposal.
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposalVariants", sFilter);
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdPurchaseProposals", sFilter);

            // The commit result is the return value; the delete counts are not checked.
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }

        #endregion

        #region _Update

        /// <summary>
        ///Setzt Lieferant und dazugehörige Datenfelder der Bestellvorschlagszeile
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur SQL-Datenquelle</param>
        /// <param name="lProposalID">Identifiziert die Bestellvorschlagszeile</param>
        /// <param name="lSupplierID">Lieferant</param>
        /// <returns>True für Erfolg, False für Fehler</returns>
        public static bool gbSetProposalSupplier(Sys.Data.ClientInfo oClientInfo, int lProposalID, int lSupplierID)
            {
            Sys.Data.Recordset oRS;
            string sOut, sFilter;
            int lProductID, lVariantID, lTryTargetUnit, lRowsAffeted, lBatchID;
            decimal cBaseQuantity, cTargetQuantity, cQuantityNeeded, cConversion;
            decimal cProposalBaseQty = 0;
            string sBaseUnit, sProductUnit, sTargetUnit, sTmpTarget;
            string sPurNum = "";
            string sPurName1 = "";
            string sPurName2 = "";
            bool bOut = false;

            // Product and variant come from the stored line; a line without a variant row yields
            // VariantID 0.
            lProductID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            lVariantID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdPurchaseProposalVariants", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The calculation starts from BaseQuantityNeeded, which the update below never
            // changes, so calling this again with another supplier recomputes from the original
            // need rather than from an already rounded quantity.
            cQuantityNeeded = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "BaseQuantityNeeded", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            cTargetQuantity = cQuantityNeeded;
            cBaseQuantity = cQuantityNeeded;

            // sBaseUnit is passed by ref to the unit converters and may be overwritten, so
            // sProductUnit keeps the product's own base unit for the fallback.
            sBaseUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sProductUnit = sBaseUnit;

            // A factor of 1 means that without a supplier row, or without a unit change,
            // quantities stay in the base unit.
            cConversion = 1;

            //Lieferanten bezogene Daten
            sFilter = "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString();

            // The supplier's settings for this product; if no row exists, the defaults below stay
            // and the quantity is written unchanged.
            oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductSuppliers", sFilter, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Defaults for a product without a supplier row: no price or discount, price unit 1,
            // internal currency, no procurement time.
            decimal cPrice = 0;
            decimal cDiscount = 0;
            decimal cPriceUnit = 1;
            string sCurrUnit = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
            int lBufferTime = 0;

            if (!oRS.EOF)
                {
                // PriceUnit, CurrUnit and ProcurementTime from this row reach the update; the
                // price and discount read here are replaced by the price lookups after the block.
                cPriceUnit = oRS.get_Fields("PriceUnit").cValue;
                sCurrUnit = oRS.get_Fields("CurrUnit").sValue;
                cPrice = oRS.get_Fields("Price").cValue;
                cDiscount = oRS.get_Fields("Discount").cValue;
                lBufferTime = oRS.get_Fields("ProcurementTime").lValue;

                // NULL columns leave the purchase number and names as empty strings, so the update
                // always writes a value for them.
                if (!(Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("ProductPurchaseNumber").Value)))
                    sPurNum = oRS.get_Fields("ProductPurchaseNumber").sValue;

                if (!(Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("ProductPurchaseName1").Value)))
                    sPurName1 = oRS.get_Fields("ProductPurchaseName1").sValue;

                if (!(Sys.Tools.DataTypeFunctions.IsDBNull(oRS.get_Fields("ProductPurchaseName2").Value)))
                    sPurName2 = oRS.get_Fields("ProductPurchaseName2").sValue;

                //Zum Berechnen Bestellmengen nimmt man entweder die definierte Bestelleinheit, oder besteht keine vorhanden, die Bezugeinheit. Falls auch keine vorhanden ist einzig den Standardwert für die Masseinheit
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("OrderUnit").sValue))
                    {
                    sTargetUnit = oRS.get_Fields("Orderunit").sValue;
                    sTmpTarget = oRS.get_Fields("Purchaseunit").sValue;
                    if (Sys.Data.Extensions.bIsNullOrEmpty(sTmpTarget))
                        sTmpTarget = sBaseUnit;
                    }
                else if (Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Fields("Purchaseunit").sValue))
                    sTargetUnit = oRS.get_Fields("Purchaseunit").sValue;
                else
                    sTargetUnit = sBaseUnit;

                //Basiseinheit in die Zieleinheit umrechnen
                if (sBaseUnit != sTargetUnit)
                    {
                    // Both values are reset to 0 so that a converter that changes neither can be
                    // detected right after the call.
                    cConversion = 0;
                    cTargetQuantity = 0;

                    //Wenn die Bestelleinheit der Produktmasseinheit entpricht (default) kann auch gleich in die Lagereinheit umgerechnet werden. Ansonsten wird zuerst in die Beschaffungseinheit umgerchnet,
                    //die umgerechnete Menge als Grundlage benützt und anschliessend in die Basiseinheit umgerechnet
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cBaseQuantity, sTargetUnit, lProductID, ref cTargetQuantity, ref sBaseUnit, ref cConversion);

                    //Wenn die Umrechnungsfunktion NULL-Werte liefert wurde keine Einheitenumrechnung vorgenommen
                    if ((cTargetQuantity == 0) && (cConversion == 0))
                        {
                        // The converter changed nothing, so the line stays in the product unit
                        // with factor 1 and the base quantity as the order quantity.
                        cTargetQuantity = cBaseQuantity;
                        sBaseUnit = sProductUnit;
                        cConversion = 1;
                        }
                    else
                        {
                        //Basis zurück rechnen
                        BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cTargetQuantity, sTargetUnit, lProductID, ref cProposalBaseQty, ref sProductUnit, ref cConversion);

                        // Converting the target quantity back to base shows whether it covers the
                        // need; if not, one more target unit is added. If the converter yields 2
                        // boxes of 12 for a need of 25, then 24 < 25 and the result is 3 boxes.
                        if (cProposalBaseQty < cBaseQuantity)
                            cTargetQuantity += decimal.One;

                        // From here on the needed quantity and the stored Unit are in the target
                        // unit, which is what the later minimum-quantity comparison and the update
                        // use.
                        cQuantityNeeded = cTargetQuantity;
                        sBaseUnit = sTargetUnit;
                        }
                    }

                //Min. Menge berücksichtigen
                if (oRS.get_Fields("MinQuantity").cValue > cQuantityNeeded)
                    cTargetQuantity = oRS.get_Fields("MinQuantity").cValue;

                //Gebindemenge berücksichtigen
                if (oRS.get_Fields("BundleQuantity").cValue > 0)
                    {
                    //Ausgehend von der min. Menge das richtige Bundle berechnen
                    int lBundles;
                    // The bundle step runs after the minimum so that a raised minimum is also
                    // rounded to whole bundles.
                    decimal cBundleQuantity = oRS.get_Fields("BundleQuantity").cValue;
                    // Fix drops the fraction, so this counts complete bundles; with a target of 25
                    // and bundles of 10, the count is 2.
                    lBundles = Sys.Tools.DataTypeFunctions.glCInt(Sys.Tools.DataTypeFunctions.Fix(cTargetQuantity / cBundleQuantity));
                    decimal cTotalBundle = cBundleQuantity * lBundles;
                    // A remainder adds one more bundle: 2×10 = 20 < 25 gives 30, while a target of
                    // exactly 30 stays at 30.
                    if (cTotalBundle < cTargetQuantity)
                        cTotalBundle += cBundleQuantity;

                    cTargetQuantity = cTotalBundle;
                    }

                //Zurück in die Basismasseinheit rechnen                                                   
                cBaseQuantity = cTargetQuantity * cConversion;
                }

            // The recordset is closed before the price lookups, which open their own.
            oRS.Close();

            //VariantenID berücksichtigen
            lTryTargetUnit = 0;
            // Variant-specific prices are searched only when the product has VariantPrices set;
            // otherwise variant 0 is passed and general prices apply.
            if (Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) lTryTargetUnit = lVariantID;
            // Reset before the call because the price lookup reports its row count through this
            // ref argument.
            lRowsAffeted = 0;

            //Liefrerantbedingten Preis bestimmen
            bool bNewPrice = false;
            // The price is looked up for the final order quantity and for sBaseUnit, which now
            // holds the target unit when a conversion succeeded, so quantity tiers apply to what
            // is actually ordered.
            cPrice = BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductPrice(oClientInfo, lSupplierID, lProductID, cTargetQuantity, sCurrUnit, false, oClientInfo.oClientProperties.dtBookingDate, 0, ref lRowsAffeted, 0, sBaseUnit, lTryTargetUnit);
            // The discount uses the same quantity, unit and variant as the price; bNewPrice is
            // only an output of the call and is not read afterwards.
            cDiscount = BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductDiscount(oClientInfo, lSupplierID, lProductID, cTargetQuantity, oClientInfo.oClientProperties.dtBookingDate, ref bNewPrice, sBaseUnit, lTryTargetUnit);

            // Sind offene Rahmenaufträge vorhanden, suche nach den passenden Rahmenvertragsdaten
            int lBlanketPosID = 0;
            // Open blanket orders for this product and supplier come back as a semicolon-separated
            // list of IDs; only the first entry is used.
            string sBlanketIDs = BusinessTasks.Purchase.BlanketOrders.OrderFunctions.gsGetOpenBlanketOrders(oClientInfo, lProductID, lSupplierID);
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sBlanketIDs))
                {
                int lForeignBlanketID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Tools.StringFunctions.Split(sBlanketIDs, ";")[0]);
                // A non-numeric or zero first entry leaves lBlanketPosID at 0, so no blanket
                // position is linked and the looked-up price stands.
                if (lForeignBlanketID != 0)
                    lBlanketPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProducts", "ProductID=" + lProductID.ToString() + " AND BlanketOrderID=" + lForeignBlanketID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The found blanket position is stored on the line either way; its price overrides
                // the looked-up one only when UseNewPrice is off.
                if (lBlanketPosID != 0)
                    {
                    bool bUseNewPrice = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketPosID.ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!bUseNewPrice)
                        {
                        // Price and discount then come from the purchase order line that opened
                        // the blanket order; a missing line yields 0 for both.
                        int lPurchOrderPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketPosID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        cPrice = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPurchaseOrderPos", "OrderPosID=" + lPurchOrderPosID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        cDiscount = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdPurchaseOrderPos", "OrderPosID=" + lPurchOrderPosID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                    }
                }

            //Ausgewählte Daten auf dem Plaungsvorschlag setzen
            sOut = "SupplierID=" + lSupplierID.ToString() +
                   ",BaseQuantity=" + Sys.Tools.DataTypeFunctions.Str(cBaseQuantity) +
                   ",Quantity=" + Sys.Tools.DataTypeFunctions.Str(cTargetQuantity) +
                   ",QuantityNeeded=" + Sys.Tools.DataTypeFunctions.Str(cQuantityNeeded) +
                   ",Price=" + Sys.Tools.DataTypeFunctions.Str(cPrice) +
                   ",Discount=" + Sys.Tools.DataTypeFunctions.Str(cDiscount) +
                   ",PriceUnit=" + Sys.Tools.DataTypeFunctions.Str(cPriceUnit) +
                   ",CurrUnit=" + Sys.Data.Extensions.gs2Sql(sCurrUnit) +
                   ",Unit=" + Sys.Data.Extensions.gs2Sql(sBaseUnit) +
                   ",ProcurementTime=" + lBufferTime.ToString() +
                   ",ProductPurchaseNumber=" + Sys.Data.DataTools.gsStr2Sql(sPurNum) +
                   ",ProductPurchaseName1=" + Sys.Data.DataTools.gsStr2Sql(sPurName1) +
                   ",ProductPurchaseName2=" + Sys.Data.DataTools.gsStr2Sql(sPurName2) +
                   ",BlanketOrderProductID=" + lBlanketPosID.ToString();

            // The return value depends only on this update affecting a row; the variant update,
            // the shortfall update and the event below do not change it.
            if (Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposals", sOut, "ProposalID=" + lProposalID.ToString()) != 0)
                bOut = true;

            //Variantenmenge auf dem Pos auch raufsetzen
            if (Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdPurchaseProposalVariants", "ProposalID=" + lProposalID.ToString(), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposalVariants",
                                                 "BaseQuantity=" + Sys.Tools.DataTypeFunctions.Str(cBaseQuantity)
                                                 + ",Quantity=" + Sys.Tools.DataTypeFunctions.Str(cTargetQuantity)
                                                 , "ProposalID=" + lProposalID.ToString());

            // eventuell unterschreiten des Mindestbestellwertes beim Batch mit
            // diesem neuen Lieferanten und Produkt aktualisieren
            lBatchID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The whole batch is recalculated, because moving a line to another supplier changes
            // the totals of that supplier and of any former supplier that still has lines there;
            // the result is ignored.
            gbUpdateDifferenceMinOrderValueForBatch(oClientInfo, lBatchID);

            //Eventdefinition, Aufruf des offenen Events
            Sys.Tools.DynamicObject oParams = new Sys.Tools.DynamicObject();
            // Handlers receive only the proposal and supplier IDs and must read any other values
            // from the database.
            oParams.set_Prop("ProposalID", lProposalID);
            oParams.set_Prop("SupplierID", lSupplierID);

            // Note the object name PurchaseProposals, unlike the ProposalBatches name used by
            // glAddProposalItem; handlers must register under the matching name.
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseProposals", "SetProposalSupplier", "", oParams);
            return bOut;
            }

        /// <summary>
        /// Aktualisiert das Feld DifferenceMinOrderValue für alle Vorschlagspositionen des Batches, die an einen Lieferanten mit MinOrderValue gehen.
        /// </summary>
        public static bool gbUpdateDifferenceMinOrderValueForBatch(Sys.Data.ClientInfo oClientInfo, int lBatchID)
            {
            // Lines without a supplier (SupplierID 0) are left out, so their
            // DifferenceMinOrderValue is not touched here.
            string sSQL = "SELECT DISTINCT(SupplierID) FROM tdPurchaseProposals WHERE BatchID=" + lBatchID.ToString() + " AND SupplierID>0";
            Sys.Data.FastRecordset oFRS = Sys.Data.DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, sSQL);
            // Collects one result per supplier so that every supplier is processed even after one
            // fails.
            List<bool> lsOut = new List<bool>();

            while (!oFRS.EOF)
                {
                // für jeden Lieferanten im Batch wird die Rest-Mindestbestellmenge ermittelt und bei den entsprechenden Positionen hinterlegt.
                lsOut.Add(gbUpdateDifferenceMinOrderValueForSupplier(oClientInfo, lBatchID, oFRS[0].lValue));
                // Moves on even when the update for the current supplier reports no rows.
                oFRS.MoveNext();
                }

            // True when no supplier update failed; a batch with no supplier lines gives an empty
            // list and therefore true.
            return !(lsOut.Contains(false));
            }

        /// <summary>
        /// Ermittelt die Differenz aus der Mindestbestellmenge des Lieferanten des Batches und der errechneteten Bestellmenge
        /// basierend auf den Bestellvorschlagspositionen (differenzierte Bepreisung) des gleichen Lieferanten im Batch.
        /// In diesem Benutzerdefinierten Feld wird diese Differenz gemerkt:
        /// DifferenceMinOrderValue
        /// </summary>
        public static bool gbUpdateDifferenceMinOrderValueForSupplier(Sys.Data.ClientInfo oClientInfo, int lBatchID, int lSupplierID)
            {
            // The default null clears the field whenever the supplier has no minimum or the batch
            // already reaches it.
            string sOut = "DifferenceMinOrderValue=null";

            // Mindestbestellmenge aus Stammdaten holen
            decimal cMinOrderValue = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "MinOrderValue", "tdSuppliers", "SupplierID=" + lSupplierID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A missing or zero MinOrderValue skips all calculation and leads straight to writing
            // null.
            if (cMinOrderValue > decimal.Zero)
                {
                // Mindestbestellwert aus der Währung des Lieferanten umrechnen
                string sCurrUnit = "";
                sCurrUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdSuppliers", "SupplierID=" + lSupplierID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The minimum is converted from the supplier's CurrencyUnit at the booking date;
                // each line value below is converted by the same call from its own CurrUnit, so
                // both sides end up in one currency.
                cMinOrderValue = Sys.Main.Currencies.gcCurrConvert(oClientInfo, cMinOrderValue, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0d, "", 0d, true);

                // Bestellwert aus den Vorschlagspositionen ermitteln
                string sSQL = "SELECT CASE WHEN PriceUnit<>0 THEN Price*Quantity/PriceUnit ELSE Price*Quantity END*(100-Discount)/100,CurrUnit FROM tdPurchaseProposals WHERE BatchID=" + lBatchID.ToString() + " AND SupplierID=" + lSupplierID.ToString();
                // SQL computes each line's net value as Price×Quantity÷PriceUnit (without the
                // division when PriceUnit is 0), times (100−Discount)/100; Price 8, Quantity 30,
                // PriceUnit 10, Discount 5 gives 24 × 0.95 = 22.8.
                Sys.Data.FastRecordset oFRS = Sys.Data.DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, sSQL);
                decimal rBestellMenge;
                // The running total starts at zero so that a supplier with no matching lines
                // compares the full minimum.
                rBestellMenge = decimal.Zero;
                while (!oFRS.EOF)
                    {
                    // Column 0 is the line value and column 1 its currency; each is converted
                    // before adding. A minimum of 100 against lines worth 22.8 and 50 leaves a
                    // difference of 27.2.
                    rBestellMenge += Sys.Main.Currencies.gcCurrConvert(oClientInfo, oFRS[0].cValue, oClientInfo.oClientProperties.dtBookingDate, oFRS[1].sValue, 0d, "", 0d, true);
                    oFRS.MoveNext();
                    }

                // nur falls positiv, Wert in DB setzen
                if (cMinOrderValue - rBestellMenge > decimal.Zero)
                    sOut = "DifferenceMinOrderValue=" + Sys.Tools.DataTypeFunctions.Str(cMinOrderValue - rBestellMenge);
                }

            // The same difference, or null, is written to every line of this supplier in the
            // batch; success means at least one row was updated.
            return (Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposals", sOut, "BatchID=" + lBatchID.ToString() + " AND SupplierID=" + lSupplierID.ToString()) > 0);
            }

        /// <summary>
        /// Aktualisiert die Preise der Proposals
        /// </summary>
        public static bool gbRefreshPrice(Sys.Data.ClientInfo oClientInfo, int lProposalID)
            {
            // The stored line supplies the blanket position saved by gbSetProposalSupplier.
            Sys.Data.Recordset oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A proposal ID that does not exist returns false before any other query.
            if (oRS.EOF) return false;

            string sOut, sFilter, sLoopFilter, sBaseUnit, sTBaseUnit;
            string sSelectedUnit = "";
            int lProductID, lVariantID;
            decimal cBaseQuantity, cTargetQuantity, cConversion, cPrice, cDiscount, cPriceUnit;
            decimal cHelp = 0;
            string sCurrUnit;
            string sPurUnit = "";

            // A non-zero value means gbSetProposalSupplier linked a blanket position, whose price
            // may override the tier prices found below.
            int lBlanketOrderPositionID = oRS.get_Item("BlanketOrderProductID").lValue;

            int lSupplierID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            lProductID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            lVariantID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdPurchaseProposalVariants", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Unlike gbSetProposalSupplier, this starts from the stored BaseQuantity, which
            // already includes minimum and bundle rounding, and not from the original need.
            cBaseQuantity = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            cTargetQuantity = cBaseQuantity;

            sBaseUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // sTBaseUnit takes the ref output of the back conversion so that sBaseUnit keeps its
            // value for the unit comparison.
            sTBaseUnit = sBaseUnit;
            cConversion = 1;

            //Lieferanten bezogene Daten
            sFilter = "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString();

            oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductSuppliers", sFilter, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            cPrice = 0;
            cDiscount = 0;
            cPriceUnit = 1;
            sCurrUnit = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

            if (!oRS.EOF)
                {
                // Price and discount from the supplier row act as fallbacks when no tier row
                // matches below.
                cPriceUnit = oRS.get_Fields("PriceUnit").cValue;
                sCurrUnit = oRS.get_Fields("CurrUnit").sValue;
                cPrice = oRS.get_Fields("Price").cValue;
                cDiscount = oRS.get_Fields("Discount").cValue;

                //Zum Berechnen Bestellmengen nimmt man entweder die definierte Bestelleinheit, oder besteht keine vorhanden, die Bezugeinheit. Falls auch keine vorhanden ist einzig den Standardwert für die Masseinheit
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Item("OrderUnit").sValue))
                    {
                    // sPurUnit is filled only when an OrderUnit exists, and that is what enables
                    // the price conversion further down.
                    sSelectedUnit = oRS.get_Fields("Orderunit").sValue;
                    sPurUnit = oRS.get_Fields("Purchaseunit").sValue;
                    if (Sys.Data.Extensions.bIsNullOrEmpty(sPurUnit)) sPurUnit = sBaseUnit;
                    }

                else if (Sys.Data.Extensions.bIsNotNullOrEmpty(oRS.get_Fields("Purchaseunit").sValue))
                    sSelectedUnit = oRS.get_Fields("Purchaseunit").sValue;
                else
                    sSelectedUnit = sBaseUnit;

                //Basiseinheit in die Zieleinheit umrechnen
                if (sBaseUnit != sSelectedUnit)
                    {
                    // Reset so that the converter supplies the factor between the base and the
                    // selected unit.
                    cConversion = 0;

                    //Wenn die Bestelleinheit der Produktmasseinheit entpricht (default) kann auch gleich in die Lagereinheit umgerechnet werden. Ansonsten wird zuerst in die Beschaffungseinheit umgerchnet,
                    //die umgerechnete Menge als Grundlage benützt und anschliessend in die Basiseinheit umgerechnet
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cBaseQuantity, sSelectedUnit, lProductID, ref cTargetQuantity, ref sBaseUnit, ref cConversion);
                    // The back conversion into cHelp checks whether the converted quantity still
                    // covers the stored base quantity.
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cTargetQuantity, sSelectedUnit, lProductID, ref cHelp, ref sTBaseUnit, ref cConversion);

                    // Same rounding rule as in gbSetProposalSupplier: one more order unit when the
                    // converted quantity falls short of the base quantity.
                    if (cHelp < cBaseQuantity)
                        cTargetQuantity += decimal.One;

                    sBaseUnit = sSelectedUnit;
                    }

                cBaseQuantity = cTargetQuantity * cConversion;
                }

            oRS.Close();

            // Tiers up to the order quantity qualify, and sorting Quantity DESC puts the highest
            // one first; with tiers 1, 10 and 50 and a quantity of 30, tier 10 is used.
            sLoopFilter = sFilter + " AND Quantity<=" + Sys.Tools.DataTypeFunctions.Str(cTargetQuantity);

            // A variant-specific tier is tried first.
            oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdProductSupplierPrices", sLoopFilter + " AND VariantID=" + (lVariantID).ToString(), "", "Quantity DESC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRS.EOF)
                cPrice = oRS.get_Fields("Price").cValue;
            else
                {
                // Without a variant tier, the general tiers stored under VariantID 0 apply; if
                // neither exists, the supplier-row price stays.
                oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdProductSupplierPrices", sLoopFilter + " AND VariantID=" + (0).ToString(), "", "Quantity DESC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!oRS.EOF)
                    cPrice = oRS.get_Fields("Price").cValue;
                }

            // Discounts follow the same order: variant tier, then VariantID 0, then the
            // supplier-row value.
            oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductSupplierDiscounts", sLoopFilter + " AND VariantID=" + lVariantID.ToString(), "", "Quantity DESC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRS.EOF)
                cDiscount = oRS.get_Fields("Discount").cValue;
            else
                {
                oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductSupplierDiscounts", sLoopFilter + " AND VariantID=" + (0).ToString(), "", "Quantity DESC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!oRS.EOF)
                    cDiscount = oRS.get_Fields("Discount").cValue;
                }

            // The price is scaled only when an OrderUnit was defined for this supplier.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sPurUnit))
                {
                decimal cPurConv = 1;
                cHelp = 0;

                // Converts one order unit to get the factor for the tier price; cHelp is reset
                // first so that a conversion that sets nothing can be recognised.
                BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, 1, sSelectedUnit,
                    lProductID, ref cPurConv, ref sPurUnit, ref cHelp);

                // A factor of 0 means no conversion was found and the price is left as it is.
                if (cHelp != 0) cPrice *= cHelp;
                }

            // Same blanket rule as in gbSetProposalSupplier: unless UseNewPrice is set, the price
            // and discount of the initial order line replace the tier values.
            if (lBlanketOrderPositionID != 0)
                {
                bool bUseNewPrice = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "UseNewPrice", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketOrderPositionID.ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!bUseNewPrice)
                    {
                    int lPurchOrderPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketOrderPositionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    cPrice = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPurchaseOrderPos", "OrderPosID=" + lPurchOrderPosID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    cDiscount = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdPurchaseOrderPos", "OrderPosID=" + lPurchOrderPosID.ToString(), decimal.Zero, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }

            // Only price and discount are written; quantities, unit and currency on the line stay
            // as they are.
            sOut = "Price=" + Sys.Tools.DataTypeFunctions.Str(cPrice) +
               ",Discount=" + Sys.Tools.DataTypeFunctions.Str(cDiscount);

            // The update result is not checked, so true is returned whenever the proposal exists.
            Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseProposals", sOut, "ProposalID=" + lProposalID.ToString());

            return true;
            }

        /// <summary>
        /// Konvertiert die Mengen der Bestellvorschlagsposition
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur Datenbank</param>
        /// <param name="oBatchPos">Bestellvorschlagszeile</param>
        /// <param name="sUnitFrom">Masseinheit, wenn leer, dann Basisculumg auf Artikelmasseinheit</param>
        /// <param name="sUnitTo">Masseinheit, wenn leer, dann Basisculumg auf Artikelmasseinheit</param>
        /// <returns>True guten Falls, False wenn Fehler bei der Umrechnung (keine Umrechungsinformation vorhanden)</returns>
        public static bool gbConvertQuantity(Sys.Data.ClientInfo oClientInfo, BatchPos oBatchPos, string sUnitFrom, string sUnitTo)
            {
            // The factor found by the other overload is dropped; callers that need it use that
            // overload directly.
            decimal cTmpConversion = 1;
            return (gbConvertQuantity(oClientInfo, oBatchPos, sUnitFrom, sUnitTo, ref cTmpConversion));
            }

        /// <summary>
        /// Konvertiert die Mengen der Bestellvorschlagsposition
        /// </summary>
        /// <param name="oClientInfo">Verbindung zur Datenbank</param>
        /// <param name="oBatchPos">Bestellvorschlagszeile</param> 
        /// <param name="sUnitFrom">Masseinheit, wenn leer, dann Basisculumg auf Artikelmasseinheit</param>
        /// <param name="sUnitTo">Masseinheit, wenn leer, dann Basisculumg auf Artikelmasseinheit</param>
        /// <param name="cConversion">Rückgabe des Umrechnungsfaktors</param>
        /// <returns>True guten Falls, False wenn Fehler bei der Umrechnung (keine Umrechungsinformation vorhanden)</returns>
        public static bool gbConvertQuantity(Sys.Data.ClientInfo oClientInfo, BatchPos oBatchPos, string sUnitFrom, string sUnitTo, ref decimal cConversion)
            {
            string sFilter;
            int lDecimals;

            // An empty source unit means the line's base unit, whose factor is 1 and needs no
            // lookup.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUnitFrom))
                sUnitFrom = oBatchPos.sBaseUnit;

            if (sUnitFrom == oBatchPos.sBaseUnit)
                cConversion = 1;
            else
                {
                //Umrechnungsfaktor von Einheit 1 zur Artikelmasseinheit abholen
                sFilter = "ProductID=" + oBatchPos.lProductID.ToString() + " AND Unit=" + Sys.Data.DataTools.gsStr2Sql(sUnitFrom);
                // The lookup default of -1 marks a unit with no row for this product, which ends
                // the method with false and leaves the quantity unchanged.
                cConversion = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", sFilter, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cConversion < 0)
                    return false;

                // A stored factor of 0 is treated as 1 so that a multiplication cannot wipe out
                // the quantity.
                if (cConversion == 0)
                    cConversion = 1;
                }

            // An empty target unit also means the base unit; if the target is the base unit, the
            // source factor alone is the result.
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUnitTo))
                sUnitTo = oBatchPos.sBaseUnit;

            if (sUnitTo != oBatchPos.sBaseUnit)
                {
                //Umrechnungsfaktor von Einheit 2 zur Artikelmasseinheit abholen
                sFilter = "ProductID=" + oBatchPos.lProductID.ToString() + " AND Unit=" + Sys.Data.DataTools.gsStr2Sql(sUnitTo);
                // The source factor is divided by the target factor: with 12 and 4, cConversion is
                // 3 and a quantity of 2 becomes 6. A missing target row divides by -1 and returns
                // false; a stored 0 throws, and the catch leaves the source factor in place.
                try { cConversion = cConversion / Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", sFilter, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); }
                catch { }
                if (cConversion < 0)
                    return false;

                if (cConversion == 0)
                    cConversion = 1;
                }

            //Dekimaltstellen und Rundungsnummern
            sFilter = "ProductID=" + oBatchPos.lProductID.ToString() + " AND Unit=" + Sys.Data.DataTools.gsStr2Sql(sUnitTo);
            // The number of decimals comes from the target unit's row; -1 marks no row, which
            // happens when the target is the base unit without an entry.
            lDecimals = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "UnitDecimals", "tdProductUnits", sFilter, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Without a unit row the product's BaseDecimals apply, or 0 when the product row is
            // missing.
            if (lDecimals == -1)
                lDecimals = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + oBatchPos.lProductID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Only cQuantity on the passed object changes; its sBaseUnit and other fields stay as
            // they were.
            oBatchPos.cQuantity = oBatchPos.cQuantity * cConversion;
            // Rounds to lDecimals places with the business rounding mode, so the stored quantity
            // has the precision the target unit allows.
            oBatchPos.cQuantity = Sys.Tools.DataTypeFunctions.gcRound(oBatchPos.cQuantity, lDecimals, Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);

            return true;
            }

        #endregion

        #region Hilfsmethoden
        /// <summary>
        ///Konvertierung einer übergebenen Zahl, welche gekürzt oder ungekürzt eingegeben sein kann.
        /// </summary>
        /// <param name="sNumber">zu konvertierende Zahl</param>
        /// <param name="lOutFormat">Ausgabe-Format: 1= 1234.56    2=1,234.56</param>
        /// <param name="lInFormat">Eingabe-Format: 0=automatisch    1= 1234.56   2=1,234.56</param>
        /// <returns>konvertierte Zahl</returns>
        public static string gsConvertNumber(string sNumber, int lOutFormat, int lInFormat = 0)
            {
            // Stays empty when lInFormat is not 1 or 2, which makes the method return an empty
            // string.
            string sNumber2 = "";

            // Empty input is treated as "0".
            if (Sys.Data.Extensions.bIsNullOrEmpty(sNumber))
                sNumber = "0";

            //für den Fall, dass das Eingabefomat unbekannt ist wird versucht dies automatisch herauszufinden
            if (lInFormat == 0)
                {
                // The positions of the first dot and the first comma decide the format. In
                // "1,234.56" the dot (6) comes after the comma (2), so this branch runs; both
                // signs are present, which gives format 1.
                if (!(Sys.Tools.StringFunctions.InStr(1, sNumber, ".", true) < Sys.Tools.StringFunctions.InStr(1, sNumber, ",", true)))
                    {
                    // In this branch a missing comma or dot gives format 2; only input with both
                    // signs and the dot after the comma is read as format 1.
                    if ((Sys.Tools.StringFunctions.InStr(1, sNumber, ",", true) == 0) || (Sys.Tools.StringFunctions.InStr(1, sNumber, ".", true) == 0))
                        lInFormat = 2;
                    else
                        lInFormat = 1;
                    }
                else
                    {
                    // Dot first or missing: a second comma after the first marks commas as
                    // thousands separators. "1,234,567" gives format 1, while "12,5" has one
                    // comma, gives format 2 and comes out as "12.5" with lOutFormat 1.
                    if (Sys.Tools.StringFunctions.InStr(Sys.Tools.StringFunctions.InStr(1, sNumber, ",", true) + 1, sNumber, ",", true) > 0)
                        lInFormat = 1;
                    else
                        lInFormat = 2;
                    }
                }

            //Formatkonvertierung
            if (lInFormat == 1)
                {
                //Die allfällige Tausendertrennzeichen werden gelöscht
                sNumber2 = Sys.Tools.StringFunctions.Replace(sNumber, ",", "", true);
                // After the thousands commas are removed, the dot becomes a comma, so both input
                // formats reach the same intermediate form with a comma decimal sign and no
                // grouping.
                sNumber2 = Sys.Tools.StringFunctions.Replace(sNumber2, ".", ",", true);
                }
            else if (lInFormat == 2)
                sNumber2 = Sys.Tools.StringFunctions.Replace(sNumber, ".", "", true);

            // Output format 1 turns the comma back into a dot; any other value returns the
            // comma-decimal form without grouping.
            if (lOutFormat == 1)
                return Sys.Tools.StringFunctions.Replace(sNumber2, ",", ".", true);
            else
                return sNumber2;
            }

        /// <summary>
        /// Returns 0 for a batch flagged AllDivisions, otherwise its DivisionNr; a batch that does
        /// not exist also yields 0 through the lookup default.
        /// </summary>
        public static int glGetBatchDivisionNr(Sys.Data.ClientInfo oClientInfo, int lBatchID)
            {
            Sys.Data.PublicEnums.wfEnumDataSources eBoth = Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData;
            // The AllDivisions flag is checked first, so it takes precedence over any stored
            // DivisionNr.
            bool bOut = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "AllDivisions", "tdPurchaseProposalBatches", "BatchID=" + lBatchID.ToString(), false, eBoth);
            if (bOut)
                return 0;

            int lOut = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseProposalBatches", "BatchID=" + lBatchID.ToString(), 0, eBoth);

            return lOut;
            }

        /// <summary>
        /// Resolves the line's batch and uses the batch's division rules; an unknown proposal gives
        /// batch 0, which is passed on unchanged.
        /// </summary>
        public static int glGetProposalDivisionNr(Sys.Data.ClientInfo oClientInfo, int lProposalID)
            {
            int lBatchID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdPurchaseProposals", "ProposalID=" + lProposalID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return glGetBatchDivisionNr(oClientInfo, lBatchID);
            }
        #endregion
        }
}
