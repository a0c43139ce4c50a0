/*
 * Books stock movements for a stock session position. Each public entry point builds a fresh
 * StockInfo, either from the saved tdStockSessionPos row or from caller properties, and loads the
 * movement-type flags into it. Inside one transaction on the client's data connection,
 * MovementMain posts the stock and MovementJourMain saves the journal. Totals are then
 * cross-checked and Valuation is updated, and any failing step rolls the transaction back.
 * Changing a movement either updates the booking in place by its difference, or removes it and
 * creates a new one. Quantities and prices are converted to the product's base unit before
 * booking.
 */
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    /// <summary>
    /// Between calls the only state kept is the three lazily created helpers and the two timestamp
    /// fields. Every public method works on its own StockInfo, so one instance can serve several
    /// calls in sequence.
    /// </summary>
    public class Stock
    {
        #region Class-wide objects

        /// <summary>
        /// Backing fields for the lazy properties at the end of the class. They stay null until
        /// first use and are then reused for every later movement handled by this instance.
        /// </summary>
        private MovementMain moMovementMainInt;
        private MovementJourMain moMovementJourMainInt;
        private dorrador.BusinessTasks.Stock.StockValuation.Valuation moValuationInt;

        #endregion Class-wide objects

        /// <summary>
        /// Set to DateTime.Now at the start of each public method, and again just before the
        /// commit.
        /// </summary>
        private object t1;
        private object t2;

        /// <summary>
        /// Erzeugen einer neuen Bewegung
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="oProps">ProdWorkplace, Pos, Ansetzung, usw.. </param>
        /// <returns></returns>
        public bool bCreateNewMovement(ClientInfo oClientInfo, DynamicObject oProps)
        {
            StockInfo oStockInfo = new StockInfo();
            oStockInfo.oClientInfo = oClientInfo;
            t1 = DateTime.Now;

            // PosID names the tdStockSessionPos row. It is only read from the database when
            // MovementType is 0.
            oStockInfo.lPosID = oProps.get_lProp("PosID");
            oStockInfo.lMovementType = oProps.get_lProp("MovementType");
            oStockInfo.bSetStockNegative = oProps.get_bProp("SetNegative");
            oStockInfo.lDivisionNr = oProps.get_lProp("DivisionNr");


            // MovementType 0 means the caller passed no movement data, so the saved position row
            // supplies everything, including the real type. Any other type takes the values from
            // oProps. Both paths fill only the "new" side of StockInfo; the "old" side is not set
            // here.
            if (oStockInfo.lMovementType == 0)
            {
                if (!this.mbInitFromDB(oStockInfo, true))
                {
                    oStockInfo = null;
                    return false;
                }
            }
            else
            {
                if (!this.mbInitFromProps(oStockInfo, oProps, true))
                {
                    oStockInfo = null;
                    return false;
                }
            }

            // Init. hohlt die Bestände aus der tdProductStockInfo in die temp. Struktur
            if (!mbInit(oStockInfo))
            {
                return false;
            }

            // Everything before this point only reads data, so earlier failures return without a
            // rollback. From here on, every failure rolls back.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oStockInfo = null;
                return false;
            }

            // Posting the movement and updating the valuation share one transaction. If valuation
            // fails, the stock postings made just before are undone as well.
            if (!this.mbExecuteMovement(oStockInfo))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            if (!this.mbChangeValuation(oStockInfo, false))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            t2 = DateTime.Now;
            oStockInfo = null;

            // The method reports the commit's own result, so a failed commit returns false even
            // though every step before it succeeded.
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }
        /// <summary>
        /// Neue Bewegung wird nach Wertung angestossen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oProps"></param>
        /// <returns></returns>
        public bool bProcessMovement(ClientInfo oClientInfo, DynamicObject oProps)
        {
            // Unlike bCreateNewMovement, this always reads the saved position row and never sets
            // DivisionNr. Its mbInit call happens inside mbInitFromDB.
            StockInfo oStockInfo = new StockInfo();
            t1 = DateTime.Now;
            oStockInfo.oClientInfo = oClientInfo;
            oStockInfo.lPosID = oProps.get_lProp("PosID");
            oStockInfo.lMovementType = oProps.get_lProp("MovementType");
            oStockInfo.bSetStockNegative = oProps.get_bProp("SetNegative");

            // bNew true fills the "new" side from the row, so the whole saved quantity is booked
            // as a fresh movement.
            if (!this.mbInitFromDB(oStockInfo, true))
            {
                oStockInfo = null;
                return false;
            }

            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oStockInfo = null;
                return false;
            }

            if (!this.mbExecuteMovement(oStockInfo))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            if (!this.mbChangeValuation(oStockInfo, false))
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            t2 = DateTime.Now;
            oStockInfo = null;

            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }
        /// <summary>
        /// Änderung von Lagerbewegungen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="oProps">ProdWorkplace, Pos, Ansetzung, usw.. </param>
        /// <returns></returns>
        public bool bChangeMovement(ClientInfo oClientInfo, DynamicObject oProps)
        {
            // The StockInfo built here describes the movement as it is currently booked. The new
            // values come later from oProps.
            t1 = DateTime.Now;
            StockInfo oStockInfo = new StockInfo();
            oStockInfo.oClientInfo = oClientInfo;
            oStockInfo.lPosID = oProps.get_lProp("PosID");
            oStockInfo.lMovementType = oProps.get_lProp("MovementType");
            oStockInfo.bSetStockNegative = oProps.get_bProp("SetNegative");
            oStockInfo.lDivisionNr = oProps.get_lProp("DivisionNr");
            // This flag is passed on to valuation as "Changed" in mbChangeValuation.
            oStockInfo.bChangeMovement = true;

            // bNew false loads the saved row into the Old* fields: product, warehouses, quantity,
            // unit, price, date, device and reservation.
            if (!this.mbInitFromDB(oStockInfo, false))
            {
                oStockInfo = null;
                return false;
            }

            if (!mbInit(oStockInfo))
            {
                oStockInfo = null;
                return false;
            }

            DynamicObject oDependenceProps;
            // A DivisionNr of 0 falls back to the client's own division. That value is used only
            // in the main-warehouse lookup below.
            int lDivisionNr = oStockInfo.lDivisionNr;

            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            }

            // && binds tighter than ||, so the test is: no old target, and either (the type
            // neither adds nor transfers) or it is a device transfer. Example: a removal type with
            // old target 0 enters; an add type with old target 0 that is not a device transfer
            // does not.
            if (oStockInfo.lOldTargetWarehouseID == 0 && (oStockInfo.bAddQuantity == false &&
                     oStockInfo.bTransferWarehouse == false || oStockInfo.bTransferWarehouseDevice))
            {
                // wenn kein Sollager vorhanden (Warenausgabe aus MainStoreHouse)
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "MainWarehouse, DivisionNr", "tdProductStockInfo", "ProductID=" +
                                                                 oStockInfo.lOldProductID.ToString() + " AND not MainWarehouse is null " +
                                                                 " AND (DivisionNr=0 or DivisionNr=" + lDivisionNr.ToString() + ") AND VariantID=0",
                                                                 "", "DivisionNr", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Rows are sorted by DivisionNr, so the row for division 0 comes first and a row
                // for the specific division, if present, overwrites it. Example: rows (0 → 5) and
                // (3 → 8) give 8. At most two rows are read.
                if (!rs.EOF)
                {
                    oStockInfo.lOldTargetWarehouseID = rs.get_Fields("MainWarehouse").lValue;
                    rs.MoveNext();
                    if (!rs.EOF)
                    {
                        oStockInfo.lOldTargetWarehouseID = rs.get_Fields("MainWarehouse").lValue;
                    }
                }

                // Without a main warehouse the change stops with warning 1070, before any
                // transaction has been opened.
                if (oStockInfo.lOldTargetWarehouseID == 0)
                {
                    oStockInfo.oClientInfo.oErrors.bAdd(1070,
                        Dictionary.gsTranslate(oStockInfo.oClientInfo, "Das Hauptlager für den Artikel hat in der ursprünglichen Lagerbewegung gefehlt."),
                        Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                    return false;
                }
            }

            // Transaktionen starten
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oStockInfo = null;
                return false;
            }

            // wenn Artikelanlage geändert -> löschen und neue Bewegung anlegen
            // wenn nur noch Menge im gleichen Lager geändert -> Änderung
            if (oStockInfo.lOldProductID != oProps.get_lProp("ProductID") || oStockInfo.bAllProducts ||
                                    oStockInfo.bTransferWarehouse || (oStockInfo.bTransferWarehouseDevice && oStockInfo.lOldWarehouseDevice != oStockInfo.lNewWarehouseDevice))
            {
                // die alte Bewegung löschen, wenn neu Artikel angelegt wird
                // alte Bestände zurücknehmen, um die neue Bewegung anlegen zu können...
                oDependenceProps = new DynamicObject();

                // bRemoveMovement gets only PosID and SetNegative. It re-reads the saved row,
                // reverses that booking, and opens and commits its own transaction inside the one
                // opened here.
                oDependenceProps.set_Prop("PosID", oProps.get_lProp("PosID"));
                oDependenceProps.set_Prop("SetNegative", oProps.get_lProp("SetNegative"));
                if (!this.bRemoveMovement(oClientInfo, oDependenceProps))
                {
                    oStockInfo = null;
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }

                // neue Bewegung anlegen
                oProps.set_Prop("MovementType", oStockInfo.lMovementType);

                // The type of the old position is written into oProps. For any non-zero type,
                // bCreateNewMovement therefore takes its values from the caller's properties
                // rather than from the database row.
                if (!this.bCreateNewMovement(oClientInfo, oProps))
                {
                    oStockInfo = null;
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }
            }
            else
            {
                // Stockinfo neu initialisieren
                if (!this.mbInitFromProps(oStockInfo, oProps, true))
                {
                    oStockInfo = null;
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }

                // At this point StockInfo holds the old values from the database and the new ones
                // from oProps. mbExecuteMovement can therefore book just the difference, or a
                // reversal plus a new booking when a warehouse or reservation changed.
                if (!this.mbExecuteMovement(oStockInfo))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }

                if (!this.mbChangeValuation(oStockInfo, false))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }
            }

            t2 = DateTime.Now;
            oStockInfo = null;

            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }
        /// <summary>
        /// Löschen von Bestandsbewegungen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="oProps">ProdWorkplace, Pos, Ansetzung, usw.. </param>
        /// <returns></returns>
        public bool bRemoveMovement(ClientInfo oClientInfo, DynamicObject oProps)
        {
            StockInfo oStockInfo = new StockInfo();
            t1 = DateTime.Now;
            oStockInfo.oClientInfo = oClientInfo;
            oStockInfo.lPosID = oProps.get_lProp("PosID");
            oStockInfo.bSetStockNegative = oProps.get_bProp("SetNegative");
            // The state is preset to Saved. If the position row is missing and mbInitFromDB
            // returns before reading PosState, the check below still treats it as nothing to
            // remove.
            oStockInfo.lPosState = PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved;
            oStockInfo.bChangeMovement = true;

            if (!this.mbInitFromDB(oStockInfo, false))
            {
                // Positions in state Error or Saved count as having nothing booked, so removal
                // succeeds without opening a transaction. A row that loads but fails a later init
                // step while in state Saved also returns true.
                if (oStockInfo.lPosState == PublicEnums.wfEnumStockPosStates.wfStockPosStateError ||
                    oStockInfo.lPosState == PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved)
                    return true;
                else return false;
            }

            // Init. hohlt die Bestände aus der tdProductStockInfo in die temp. Struktur
            if (!mbInit(oStockInfo))
                return false;

            // alle Bestände auf 0 setzen. Wert der Alten Bewegung wird jetzt mal gelöscht
            oStockInfo.lNewProductID = oStockInfo.lOldProductID;
            // The new side copies the old side except for the quantity. mbExecuteMovement then
            // sees no warehouse or reservation change and books the plain difference, new minus
            // old.
            oStockInfo.lNewSourceWarehouseID = oStockInfo.lOldSourceWarehouseID;
            // Example: an add type with old quantity 10 gives a difference of 0 − 10 = −10, so 10
            // units come back out of the old target warehouse. A removal type gives −(−10) = +10,
            // which returns them to the source.
            oStockInfo.cNewQuantity = 0.00M;
            oStockInfo.sNewUnit = oStockInfo.sOldUnit;
            oStockInfo.cNewPrice = oStockInfo.cOldPrice;
            oStockInfo.dtNewMovementDate = oStockInfo.dtOldMovementDate;
            oStockInfo.lNewTargetWarehouseID = oStockInfo.lOldTargetWarehouseID;
            oStockInfo.lNewReservationPosID = oStockInfo.lOldReservationPosID;

            if (oStockInfo.bTransferWarehouseDevice)
                oStockInfo.cNewQuantity = -1;

            // Transaktionen starten
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
            {
                oStockInfo = null;
                return false;
            }

            // Only processed positions have stock posted, so only they are reversed and revalued.
            // Other states commit an empty transaction and return its result.
            if (oStockInfo.lPosState == PublicEnums.wfEnumStockPosStates.wfStockPosStateProcessed)
            {
                if (!this.mbExecuteMovement(oStockInfo))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }
                if (!this.mbChangeValuation(oStockInfo, false))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }
            }

            t2 = DateTime.Now;
            oStockInfo = null;

            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }

        /// <summary>
        /// initialisieren der Variablen aus einer Datenbank-Position
        /// </summary>
        /// <param name="oStockInfo">StockInfo-Struktur</param>
        /// <returns></returns>
        private bool mbInitFromDB(StockInfo oStockInfo, bool bNew)
        {
            // Reads through the cache. If no row matches, it returns false at once and leaves
            // lPosState as the caller set it.
            Recordset rs = DataMethods.grsGetDBRecordsetCache(oStockInfo.oClientInfo, "*", "tdStockSessionPos", "PosID=" + oStockInfo.lPosID.ToString(), "", "");

            if (rs.EOF)
            {
                return false;
            }

            // falls ein Fehler mit der Meldung: objektvariable or With-blockvariable nicht definiert, kommt,
            // dann fehlt in der tdStockSessionPos-Tabelle etwas.

            oStockInfo.lPosState = (PublicEnums.wfEnumStockPosStates)rs.get_Fields("PosState").lValue;

            // bNew chooses which side of StockInfo the row fills: New* for a booking to make, Old*
            // for the booking already made. MovementType is read on both paths.
            if (bNew)
            {
                oStockInfo.lNewProductID = rs.get_Fields("ProductID").lValue;
                // A NULL ProductID marks a movement over all products. lNewProductID still
                // receives the field's lValue.
                if (!DataTypeFunctions.IsDBNull(rs.get_Fields("ProductID").Value))
                    oStockInfo.bAllProducts = false;
                else oStockInfo.bAllProducts = true;

                oStockInfo.lNewSourceWarehouseID = rs.get_Fields("SourceWarehouseID").lValue;
                oStockInfo.cNewQuantity = rs.get_Fields("Quantity").cValue;
                // A NULL Quantity sets bCompleteQuantities. Any stored value, including 0, clears
                // it.
                if (!DataTypeFunctions.IsDBNull(rs.get_Fields("Quantity").Value))
                    oStockInfo.bCompleteQuantities = false;
                else oStockInfo.bCompleteQuantities = true;

                oStockInfo.sNewUnit = rs.get_Fields("Unit").sValue;
                oStockInfo.cNewPrice = rs.get_Fields("Price").cValue;
                oStockInfo.lMovementType = rs.get_Fields("MovementType").lValue;
                oStockInfo.dtNewMovementDate = rs.get_Fields("MovementDate").dtValue;
                oStockInfo.lNewTargetWarehouseID = rs.get_Fields("TargetWarehouseID").lValue;
                oStockInfo.lNewWarehouseDevice = rs.get_Fields("WarehouseDevice").lValue;
                oStockInfo.lNewReservationPosID = rs.get_Fields("ReservationPosID").lValue;

                // Every column whose name starts with "StockInfo" is copied as a string into the
                // side's property bag, keyed by the full column name.
                foreach (Field oField in rs.Fields)
                {
                    if (StringFunctions.Left(oField.Name, 9) == "StockInfo")
                        oStockInfo.oNewStockInfoFields.set_Prop(oField.Name, oField.sValue);
                }
            }
            else
            {
                oStockInfo.lOldProductID = rs.get_Fields("ProductID").lValue;
                oStockInfo.lOldSourceWarehouseID = rs.get_Fields("SourceWarehouseID").lValue;
                oStockInfo.cOldQuantity = rs.get_Fields("Quantity").cValue;
                oStockInfo.sOldUnit = rs.get_Fields("Unit").sValue;
                oStockInfo.cOldPrice = rs.get_Fields("Price").cValue;
                oStockInfo.lMovementType = rs.get_Fields("MovementType").lValue;
                oStockInfo.dtOldMovementDate = rs.get_Fields("MovementDate").dtValue;
                oStockInfo.lOldTargetWarehouseID = rs.get_Fields("TargetWarehouseID").lValue;
                oStockInfo.lOldWarehouseDevice = rs.get_Fields("WarehouseDevice").lValue;
                oStockInfo.lOldReservationPosID = rs.get_Fields("ReservationPosID").lValue;

                foreach (Field oField in rs.Fields)
                {
                    if (StringFunctions.Left(oField.Name, 9) == "StockInfo")
                        oStockInfo.oOldStockInfoFields.set_Prop(oField.Name, oField.sValue);
                }
            }

            // Init. hohlt die Bestände aus der tdProductStockInfo in die temp. Struktur
            if (!mbInit(oStockInfo))
            {
                return false;
            }

            // Variant data is parsed only when ProductInfo is not NULL. Otherwise the variant list
            // stays as it is, and mbExecuteMovement later inserts a default variant.
            if (!DataTypeFunctions.IsDBNull(rs.get_Fields("ProductInfo").Value))
            {
                if (!oStockInfo.bSetVariantInfo(rs.get_Fields("ProductInfo").sValue, bNew))
                {
                    return false;
                }
            }

            // Unit conversion comes after the variants are filled, because it rewrites each
            // variant's quantity as well as the main one.
            if (!mbConvertToBase(oStockInfo, bNew))
            {
                return false;
            }

            rs.Close();

            return true;
        }

        /// <summary>
        /// Die bewegungstechnischen Daten wurden per Call an die Business-Klasse übergeben und in das Property-Objekt reingeschrieben 
        /// </summary>
        /// <param name="StockInfo"></param>
        /// <param name="Props"></param>
        /// <returns></returns>
        private bool mbInitFromProps(StockInfo oStockInfo, DynamicObject oProps, bool bNew)
        {
            // oStockInv is only a second reference to the same object, so writes through either
            // name change the caller's StockInfo.
            StockInfo oStockInv = oStockInfo;
            if (bNew)
            {
                // The default −1 detects a missing ProductID. Example: props without ProductID
                // give bAllProducts true and product 0. An explicit ProductID of −1 is treated the
                // same way.
                oStockInv.lNewProductID = oProps.get_lProp("ProductID", -1);
                if (oStockInv.lNewProductID == -1)
                {
                    oStockInv.bAllProducts = true;
                    oStockInv.lNewProductID = 0;
                }
                else oStockInv.bAllProducts = false;

                oStockInv.lNewSourceWarehouseID = oProps.get_lProp("SourceWarehouseID");
                // Whether the Quantity key exists decides the mode, not its value. Passing
                // Quantity 0 books a zero quantity, while leaving the key out sets
                // bCompleteQuantities with quantity 0.
                if (oProps.bPropExists("Quantity"))
                {
                    oStockInv.cNewQuantity = oProps.get_cProp("Quantity", 0.00M);
                    oStockInv.bCompleteQuantities = false;
                }
                else
                {
                    oStockInv.cNewQuantity = 0.00M;
                    oStockInfo.bCompleteQuantities = true;
                }
                oStockInv.sNewUnit = oProps.get_sProp("Unit");
                oStockInv.cNewPrice = oProps.get_cProp("Price");
                oStockInv.dtNewMovementDate = oProps.get_dtProp("MovementDate");
                oStockInv.lNewTargetWarehouseID = oProps.get_lProp("TargetWarehouseID");
                oStockInv.lNewWarehouseDevice = oProps.get_lProp("WarehouseDevice");
                oStockInv.lNewReservationPosID = oProps.get_lProp("ReservationPosID");

                // Unlike the database path, values are copied with their original type (vntValue)
                // rather than as strings.
                foreach (DynamicObjectProperty prop in oProps)
                {
                    if (StringFunctions.Left(prop.sName, 9) == "StockInfo")
                        oStockInv.oNewStockInfoFields.set_Prop(prop.sName, prop.vntValue);
                }
            }
            else
            {
                oStockInv.lOldProductID = oProps.get_lProp("ProductID");
                oStockInv.lOldSourceWarehouseID = oProps.get_lProp("SourceWarehouseID");
                oStockInv.cOldQuantity = oProps.get_cProp("Quantity", 0.00M);
                oStockInv.sOldUnit = oProps.get_sProp("Unit");
                oStockInv.cOldPrice = oProps.get_cProp("Price");
                oStockInv.dtOldMovementDate = oProps.get_dtProp("MovementDate");
                oStockInv.lOldTargetWarehouseID = oProps.get_lProp("TargetWarehouseID");
                oStockInv.lOldWarehouseDevice = oProps.get_lProp("WarehouseDevice");
                oStockInv.lOldReservationPosID = oProps.get_lProp("ReservationPosID");

                foreach (DynamicObjectProperty prop in oProps)
                {
                    if (StringFunctions.Left(prop.sName, 9) == "StockInfo")
                        oStockInv.oOldStockInfoFields.set_Prop(prop.sName, prop.vntValue);
                }
            }

            // Init. hohlt die Bestände aus der tdProductStockInfo in die temp. Struktur
            if (!mbInit(oStockInfo))
            {
                return false;
            }

            // Unlike mbInitFromDB, variant info is always parsed here, using whatever get_sProp
            // returns when ProductInfo is absent.
            if (!oStockInv.bSetVariantInfo(oProps.get_sProp("ProductInfo"), bNew))
            {
                return false;
            }

            // Only this path adds a translated error message when unit conversion fails.
            // mbInitFromDB returns false silently.
            if (!mbConvertToBase(oStockInfo, bNew))
            {
                oStockInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oStockInfo.oClientInfo, "Fehler beim Umrechnen der Mengeneinheit in die Basismengeneinheit des Artikels"));
                return false;
            }

            return true;
        }
        /// <summary>
        /// Converts one side of StockInfo to the product's base unit: first each variant quantity,
        /// then the main quantity, then divides the price by the last factor. An empty unit skips
        /// all conversion and returns true. Example: if the main conversion returns factor 12, a
        /// price of 24.00 becomes 2.00.
        /// </summary>
        private bool mbConvertToBase(StockInfo oStockInfo, bool bNew = false)
        {
            decimal cResultQuantity = 0.00M;
            decimal cFactor = 0.00M;
            string sMessage = "";

            StockInfo oStockInv = oStockInfo;

            if (bNew)
            {
                if (oStockInv.sNewUnit.bIsNotNullOrEmpty())
                {
                    foreach (StockInfoVariant oStockInfoVariant in oStockInfo.oStockInfoVariants)
                    {
                        // sMessage is reset before each call. Its text is not passed on when a
                        // conversion fails.
                        sMessage = "";
                        if (!ProductUnit.gbConvertToBaseUnit(oStockInv.oClientInfo, oStockInfoVariant.cNewQuantity, oStockInv.sNewUnit,
                                                         oStockInv.lNewProductID, ref cResultQuantity, ref sMessage, ref cFactor))
                        {
                            return false;
                        }

                        oStockInfoVariant.cNewQuantity = cResultQuantity;
                    }

                    sMessage = "";

                    // The factor used for the price comes from this main-quantity conversion, the
                    // last call made. Factors returned for the variants are overwritten.
                    if (!ProductUnit.gbConvertToBaseUnit(oStockInv.oClientInfo, oStockInv.cNewQuantity, oStockInv.sNewUnit,
                        oStockInv.lNewProductID, ref cResultQuantity, ref sMessage, ref cFactor))
                    {
                        return false;
                    }
                    oStockInv.cNewQuantity = cResultQuantity;
                    // A factor of 0 leaves the price unchanged and avoids dividing by zero.
                    if (cFactor != 0) oStockInv.cNewPrice = oStockInv.cNewPrice / cFactor;
                }
            }
            else
            {
                if (oStockInv.sOldUnit.bIsNotNullOrEmpty())
                {
                    // Mirrors the new-side branch for the Old* quantities, unit, product and
                    // price.
                    foreach (StockInfoVariant oStockInfoVariant in oStockInfo.oStockInfoVariants)
                    {
                        sMessage = "";
                        if (!ProductUnit.gbConvertToBaseUnit(oStockInv.oClientInfo, oStockInfoVariant.cOldQuantity, oStockInv.sOldUnit,
                                                         oStockInv.lOldProductID, ref cResultQuantity, ref sMessage, ref cFactor))
                        {
                            return false;
                        }

                        oStockInfoVariant.cOldQuantity = cResultQuantity;
                    }

                    sMessage = "";

                    if (!ProductUnit.gbConvertToBaseUnit(oStockInv.oClientInfo, oStockInv.cOldQuantity, oStockInv.sOldUnit,
                        oStockInv.lOldProductID, ref cResultQuantity, ref sMessage, ref cFactor))
                    {
                        return false;
                    }
                    oStockInv.cOldQuantity = cResultQuantity;
                    if (cFactor != 0) oStockInv.cOldPrice = oStockInv.cOldPrice / cFactor;
                }
            }
            return true;
        }

        /// <summary>
        /// Loads the flags of the movement type selected by lMovementType and caches every
        /// withdrawal-type row in the session cache. It also reads the UseReservation setting. Any
        /// exception, for example when no type row exists, is swallowed and returns false without
        /// an error entry. It runs several times per operation and overwrites the same fields each
        /// time.
        /// </summary>
        private bool mbInit(StockInfo oStockInfo)
        {
            try
            {
                Recordset rs = DataMethods.grsGetDBRecordsetCache(oStockInfo.oClientInfo, "*", "tdStockMovementTypes",
                                    "MovementID=" + oStockInfo.lMovementType.ToString(), "", "");

                oStockInfo.bAddQuantity = rs.get_Fields("AddPosition").bValue;
                oStockInfo.bRemoveQuantity = rs.get_Fields("RemovePosition").bValue;
                oStockInfo.bTransferProduct = rs.get_Fields("TransferProduct").bValue;
                oStockInfo.bTransferWarehouse = rs.get_Fields("TransferWarehouse").bValue;
                oStockInfo.bAddToNegative = rs.get_Fields("AddToNegative").bValue;
                oStockInfo.bRemoveFromNegative = rs.get_Fields("RemoveFromNegative").bValue;
                oStockInfo.bChangeEK = rs.get_Fields("ChangeEK").bValue;
                oStockInfo.bChangeManufacturing = rs.get_Fields("ChangeManufacturing").bValue;
                oStockInfo.sMovementExclusion = rs.get_Fields("MovementExclusion").sValue;
                oStockInfo.bTransferWarehouseDevice = rs.get_Fields("TransferWarehouseDevice").bValue;
                oStockInfo.lWithSubWarehouses = rs.get_Fields("WithSubWarehouses").lValue;

                rs.Close();

                // Wertung von Entnahmen holen
                rs = DataMethods.grsGetDBRecordsetCache(oStockInfo.oClientInfo, "*", "tdStockWithDrawalTypes", "", "", "");
                // Each field is stored under the key field name + StockWithDrawalID. Example:
                // field "Name" of withdrawal type 4 goes under "Name4", all in the
                // "Stock"/"WithDrawalType" section.
                while (!rs.EOF)
                {
                    foreach (Field rsField in rs.Fields)
                        oStockInfo.oClientInfo.oSessionCache.gbSetValue("Stock", "WithDrawalType", rsField.Name + rs.get_Fields("StockWithDrawalID").sValue, rsField.Value);
                    rs.MoveNext();
                }
                rs.Close();

                // Reservations count as off unless the general property says otherwise.
                oStockInfo.bUseReservation = GeneralProperties.gbGetGeneralProperty(oStockInfo.oClientInfo, "UseReservation", false);

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Auf Basis der Informationen im Stockinfo und der Bewegungsart werden jetzt die Bewegungen geholt
        /// und danach Lagerbestände angepasst
        /// </summary>
        /// <param name="oStockInfo"></param>
        /// <returns></returns>
        private bool mbExecuteMovement(StockInfo oStockInfo)
        {
            // bExecute takes the quantity by reference. In every branch the value passed in is the
            // signed stock change for lCurrentWarehouse: positive raises stock and negative lowers
            // it, whatever lCurrentAction says.
            decimal cQuantity = 0.00M;

            // Bewegungen aktualisieren
            oStockInfo.lCurrentProductID = oStockInfo.lNewProductID;
            // Serial-number handling is switched on when any dimension of the product is a
            // serial-number type. For product 0 (all products) it is assumed to be on.
            if (oStockInfo.lCurrentProductID != 0)
                oStockInfo.bUseSerialNumbers = DataMethods.gbDBExists(oStockInfo.oClientInfo, "IsSerialNumber", " tdDimensionTypes " +
                    " inner join tdDimensions on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType " +
                    "inner join tdProductDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID", "Productid = " +
                    oStockInfo.lCurrentProductID.ToString() + " and IsSerialNumber = -1");
            else oStockInfo.bUseSerialNumbers = true;
            // An empty variant list gets a default variant, so the loop below runs at least once.
            if (oStockInfo.oStockInfoVariants.lCount == 0)
            {
                if (!oStockInfo.oStockInfoVariants.bInsertDefaultVariant(oStockInfo))
                    return false;
            }

            // MovementMain is prepared from the journal once, before any variant is booked.
            if (!moMovementMain.bInitMainFromJournal(oStockInfo))
            {
                return false;
            }

            foreach (StockInfoVariant oStockInfoVariant in oStockInfo.oStockInfoVariants)
            {
                // Each variant's quantities are copied onto StockInfo itself. After the loop,
                // cNewQuantity and cOldQuantity hold the last variant's values, and those are what
                // mbChangeValuation passes on as the main quantities.
                oStockInfo.oCurrentVariant = oStockInfoVariant;
                oStockInfo.cNewQuantity = oStockInfoVariant.cNewQuantity;
                oStockInfo.cOldQuantity = oStockInfoVariant.cOldQuantity;

                // The last || operand is itself an && pair. The branch runs when an already-set
                // target, source or reservation was changed. Example: old target 3 and new target
                // 7 enter it, while an old target of 0 never counts as a change.
                if ((oStockInfo.lNewTargetWarehouseID != oStockInfo.lOldTargetWarehouseID && oStockInfo.lOldTargetWarehouseID != 0) ||
                    (oStockInfo.lNewSourceWarehouseID != oStockInfo.lOldSourceWarehouseID && oStockInfo.lOldSourceWarehouseID != 0) ||
                    oStockInfo.lNewReservationPosID != oStockInfo.lOldReservationPosID && oStockInfo.lOldReservationPosID != 0)
                {
                    // Buchung mit anderem Lager Zielauswertung wurde geändert Zielwareneingang wurde geändert
                    // halte alte alten Wert zurück
                    cQuantity = -oStockInfo.cOldQuantity;
                    // Removal and transfer types reverse on the old source, add types on the old
                    // target. Example: a removal of 10 gives −10, negated to +10, which puts the
                    // 10 units back into the old source.
                    if (oStockInfo.bRemoveQuantity || oStockInfo.bTransferWarehouse)
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionRemove;
                        cQuantity = (-1.00M) * cQuantity;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lOldSourceWarehouseID;
                    }
                    else
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionAdd;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lOldTargetWarehouseID;
                    }

                    // The reversal step runs with bTakeNoNew set and the new booking with
                    // bTakeNoOld set. Both are cleared once the branch ends.
                    oStockInfo.bTakeNoNew = true;
                    oStockInfo.bTakeNoOld = false;

                    if (!moMovementMain.bExecute(oStockInfo, ref cQuantity))
                    {
                        return false;
                    }

                    // A non-zero remainder after the reversal means not all of the old stock could
                    // be taken back. The change stops with warning 1050, and the caller rolls
                    // back.
                    if (cQuantity != 0.00M)
                    {
                        // Fehler beim zurückhalten des Bestands
                        oStockInfo.oClientInfo.oErrors.bAdd(1050,
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Es konnten nicht alle Bestände im Rahmen dieser Änderung zurück gesetzt werden."),
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                        return false;
                    }

                    cQuantity = oStockInfo.cNewQuantity;

                    if (oStockInfo.bRemoveQuantity || oStockInfo.bTransferWarehouse)
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionRemove;
                        cQuantity = (-1.00M) * cQuantity;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lNewSourceWarehouseID;

                        // For transfers, the receiving warehouse is passed separately as
                        // lCurrentAutomaticWarehouse, while lCurrentWarehouse stays the source.
                        if (oStockInfo.bTransferWarehouse)
                        {
                            if (oStockInfo.lNewSourceWarehouseID != oStockInfo.lOldSourceWarehouseID)
                                oStockInfo.lCurrentWarehouse = oStockInfo.lNewSourceWarehouseID;
                            else oStockInfo.lCurrentWarehouse = oStockInfo.lOldSourceWarehouseID;
                            oStockInfo.lCurrentAutomaticWarehouse = oStockInfo.lNewTargetWarehouseID;
                        }
                    }
                    else
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionAdd;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lNewTargetWarehouseID;
                    }

                    oStockInfo.bTakeNoNew = false;
                    oStockInfo.bTakeNoOld = true;

                    if (!moMovementMain.bExecute(oStockInfo, ref cQuantity))
                    {
                        return false;
                    }

                    oStockInfo.bTakeNoNew = false;
                    oStockInfo.bTakeNoOld = false;
                }
                else if (oStockInfo.bAddToNegative)
                {
                    // Negativbestand federn lassen
                    cQuantity = 0;
                    // A zero-quantity add is booked on the source warehouse first. Then the
                    // negation of whatever quantity that call left in cQuantity is booked as a
                    // removal. Example: 4 comes back and −4 is removed.
                    oStockInfo.lCurrentWarehouse = oStockInfo.lNewSourceWarehouseID;
                    oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionAdd;

                    if (!moMovementMain.bExecute(oStockInfo, ref cQuantity))
                    {
                        return false;
                    }

                    // Rückgängig machung der Buchung
                    cQuantity = (-1.00M) * cQuantity;
                    oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionRemove;

                    if (!moMovementMain.bExecute(oStockInfo, ref cQuantity))
                    {
                        return false;
                    }
                }
                else
                {
                    // Plain change in the same warehouses. Example: old 10 and new 15 add +5 to
                    // the new target for an add type. For a removal type the difference is
                    // negated, so −5 is taken from the new source.
                    cQuantity = oStockInfo.cNewQuantity - oStockInfo.cOldQuantity;

                    // bestandswirksam ?
                    if (oStockInfo.bRemoveQuantity || oStockInfo.bTransferWarehouse)
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionRemove;
                        cQuantity = (-1.00M) * cQuantity;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lNewSourceWarehouseID;
                        if (oStockInfo.bTransferWarehouse)
                            oStockInfo.lCurrentAutomaticWarehouse = oStockInfo.lNewTargetWarehouseID;
                    }
                    else
                    {
                        oStockInfo.lCurrentAction = StockInfo.wfEnumCurrentAction.wfCurrentActionAdd;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lNewTargetWarehouseID;
                    }

                    if (!moMovementMain.bExecute(oStockInfo, ref cQuantity))
                    {
                        return false;
                    }
                }
            }

            // When execution has flagged bAskForNegativeStock, the journal is not saved and false
            // is returned, so the caller rolls back the postings.
            if (!oStockInfo.bAskForNegativeStock)
            {
                if (!moMovementJourMain.bSave(oStockInfo))
                {
                    return false;
                }
            }
            else
            {
                // Abfrage des Negativsetzens fehlte vorher
                return false;
            }

            // The consistency check runs after the journal save and still inside the caller's
            // transaction, so any mismatch it finds is rolled back.
            if (!mbCheckStock(oStockInfo))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// LagerWertUng wird angestoßen, wenn Wert Abweichungen feststellt
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oStockInfo"></param>
        /// <returns></returns>
        private bool mbChangeValuation(StockInfo oStockInfo, bool bChange)
        {
            // Device transfers only trigger a recalculation when the source and target belong to
            // different divisions. All other movements valuate each journal warehouse entry one by
            // one.
            if (oStockInfo.bTransferWarehouseDevice)
            {
                // gucken, ob ein neues Lager aus dem alten Hirarchie kommt, wenn nicht -> neues bestimmen und ins alte!
                int lWarehouseDevice = oStockInfo.lNewWarehouseDevice;
                string sNewWarehouseDivisions = ""; string sOldWarehouseDivisions = "";
                Recordset rs;
                int lNewMainParent;

                if (lWarehouseDevice == 0)
                    lWarehouseDevice = oStockInfo.lOldWarehouseDevice;
                // basisdaten kommen aus calc, mainclass
                if (oStockInfo.oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", oStockInfo.lNewSourceWarehouseID + ""))
                    lNewMainParent = oStockInfo.oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID",
                        oStockInfo.lNewSourceWarehouseID + "", 0);
                else
                {
                    lNewMainParent = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" +
                            oStockInfo.lNewSourceWarehouseID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oStockInfo.oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", oStockInfo.lNewSourceWarehouseID + "", lNewMainParent);
                }
                if (lNewMainParent == 0) lNewMainParent = oStockInfo.lNewSourceWarehouseID;
                // Division IDs of the source's main warehouse are joined in DivisionID order, e.g.
                // ";1;4". They go into sOldWarehouseDivisions, while the target's list goes into
                // sNewWarehouseDivisions.
                rs = DataMethods.grsGetDBRecordsetCache(oStockInfo.oClientInfo, "DivisionID", "tdWarehouseDivisions", "WarehouseID=" + lNewMainParent.ToString(), "", "DivisionID");
                while (!rs.EOF)
                {
                    sOldWarehouseDivisions += ";" + rs.get_Item("DivisionID").lValue.ToString();
                    rs.MoveNext();
                }
                rs.Close();

                if (oStockInfo.oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", oStockInfo.lNewTargetWarehouseID + ""))
                    lNewMainParent = oStockInfo.oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID",
                        oStockInfo.lNewTargetWarehouseID + "", 0);
                else
                {
                    lNewMainParent = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "MainParentID", "tdWarehouses",
                        "WarehouseID=" + oStockInfo.lNewTargetWarehouseID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oStockInfo.oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", oStockInfo.lNewTargetWarehouseID + "", lNewMainParent);
                }
                if (lNewMainParent == 0) lNewMainParent = oStockInfo.lNewTargetWarehouseID;

                rs = DataMethods.grsGetDBRecordsetCache(oStockInfo.oClientInfo, "DivisionID", "tdWarehouseDivisions",
                                    "WarehouseID=" + lNewMainParent.ToString(), "", "DivisionID");
                while (!rs.EOF)
                {
                    sNewWarehouseDivisions += ";" + rs.get_Item("DivisionID").lValue.ToString();
                    rs.MoveNext();
                }
                rs.Close();

                // wenn beider Strings nicht identisch, Wertungsfindung anstoßen (bRecalcWarehouse)
                if (sOldWarehouseDivisions != sNewWarehouseDivisions)
                {
                    // Example: ";1;4" against ";1" differ, so the device is recalculated.
                    // Identical lists, including two empty ones, skip the recalculation and return
                    // true.
                    if (!moValuation.bRecalcWarehouse(oStockInfo.oClientInfo, lWarehouseDevice, -1, false))
                        return false;
                }
                return true;
            }
            else
            {
                // TransferWarehouseDevice-Umlagerung, sonst Wert neuberechnen im Valsetting

                foreach (StockInfoJourMain oStockInfoJourMain in oStockInfo.oStockInfoJourMains)
                {
                    foreach (StockInfoJourWhouse oStockInfoJourWhouse in oStockInfoJourMain.oStockInfoJourWhouses)
                    {
                        // Each journal warehouse entry gets its own property bag. Product, price,
                        // change flags, the main old/new price and quantity, and the journal IDs
                        // are shared by both valuation calls below.
                        DynamicObject oDependenceProps = new DynamicObject();
                        oDependenceProps.set_Prop("ProductID", oStockInfoJourMain.lProductID);
                        oDependenceProps.set_Prop("NewPrice", oStockInfoJourMain.cPrice);
                        oDependenceProps.set_Prop("Changed", oStockInfo.bChangeMovement);
                        oDependenceProps.set_Prop("ChangeEK", oStockInfo.bChangeEK);
                        oDependenceProps.set_Prop("ChangeManufacturing", oStockInfo.bChangeManufacturing);
                        oDependenceProps.set_Prop("MainOldPrice", oStockInfo.cOldPrice);
                        oDependenceProps.set_Prop("MainNewPrice", oStockInfo.cNewPrice);
                        oDependenceProps.set_Prop("MainOldQuantity", oStockInfo.cOldQuantity);
                        oDependenceProps.set_Prop("MainNewQuantity", oStockInfo.cNewQuantity);
                        oDependenceProps.set_Prop("JournalMainID", oStockInfoJourWhouse.lJournalMainID);
                        oDependenceProps.set_Prop("JournalWarehouseID", oStockInfoJourWhouse.lJournalWarehouseID);
                        oDependenceProps.set_Prop("DivisionNr", oStockInfoJourMain.lDivisionNr);

                        // Bestandserhöhung, bzw. Umlagerung
                        if (oStockInfo.bAddQuantity || (oStockInfo.bTransferWarehouse) && (oStockInfoJourWhouse.cQuantityToAdd != 0.00M))
                        {
                            // && binds tighter than ||. Add types are therefore always valuated,
                            // while transfers are valuated only when this entry has a non-zero
                            // quantity to add.
                            oDependenceProps.set_Prop("Add", true);
                            oDependenceProps.set_Prop("WarehouseID", oStockInfoJourWhouse.lWarehouseID);
                            oDependenceProps.set_Prop("NewQuantity", oStockInfoJourWhouse.cQuantityToAdd);
                            oDependenceProps.set_Prop("VariantID", oStockInfoJourWhouse.lVariantID);
                            oDependenceProps.set_Prop("TransferWarehouse", oStockInfo.bTransferWarehouse);

                            // A failed valuation is logged as a system event and returns false, so
                            // the caller rolls back.
                            if (!moValuation.bSetValuation(oStockInfo.oClientInfo, oDependenceProps))
                            {
                                oStockInfo.oClientInfo.LogSysEvent("Fehler bSetValuation (mbChangeValuation - bAddQuantity");
                                return false;
                            }
                        }

                        // Bestandsminderung, bzw. Umlagerung
                        if (oStockInfo.bRemoveQuantity || (oStockInfo.bTransferWarehouse) && (oStockInfoJourWhouse.cQuantityToRemove != 0.00M))
                        {
                            // The same rule applies to removals: removal types always, transfers
                            // only with a non-zero quantity to remove.
                            oDependenceProps.set_Prop("Remove", true);
                            oDependenceProps.set_Prop("WarehouseID", oStockInfoJourWhouse.lWarehouseID);
                            oDependenceProps.set_Prop("NewQuantity", oStockInfoJourWhouse.cQuantityToRemove);
                            oDependenceProps.set_Prop("VariantID", oStockInfoJourWhouse.lVariantID);
                            oDependenceProps.set_Prop("TransferWarehouse", oStockInfo.bTransferWarehouse);
                            if (!moValuation.bSetValuation(oStockInfo.oClientInfo, oDependenceProps))
                            {
                                oStockInfo.oClientInfo.LogSysEvent("Fehler bSetValuation (mbChangeValuation - bRemoveQuantity");
                                return false;
                            }
                        }
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Cross-checks the tables after booking. For every touched stock main, the tdStockMain
        /// quantity must equal the sum in tdStockWarehouses, and every journal main must net to the
        /// same total as its warehouse journal rows. Serial-numbered products must also have one
        /// serial number per unit. The first mismatch adds warning 1300, 1301 or 1302 and returns
        /// false.
        /// </summary>
        private bool mbCheckStock(StockInfo oStockInfo)
        {
            decimal cSum1, cSum2;
            string sNumber, sTemp;
            Recordset rs;
            int lDim;

            foreach (StockInfoMain oStockInfoMain in oStockInfo.oStockInfoMains)
            {
                // An ID of 0 marks an entry that was never written, so it is skipped.
                if (oStockInfoMain.lStockMainID != 0)
                {
                    cSum1 = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "Sum(Quantity)", "tdStockMain", "StockMainID=" + oStockInfoMain.lStockMainID.ToString(), 0.00M);
                    cSum2 = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "Sum(WarehouseQuantity)", "tdStockWarehouses", "StockMainID=" + oStockInfoMain.lStockMainID.ToString(), 0.00M);

                    if (cSum1 != cSum2)
                    {
                        // The message is translated first and its placeholders are filled
                        // afterwards: $1$ with the product number, $2$ with the product ID and $3$
                        // with the stock main ID.
                        sNumber = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Fehler in der Bestandführung! (Die Mengen sind nicht korrekt. StockMainID=$3$) $1$ (ID:$2$)");

                        sNumber = StringFunctions.Replace(sNumber, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfoMain.lProductID.ToString(), ""));
                        sNumber = StringFunctions.Replace(sNumber, "$2$", oStockInfoMain.lProductID);
                        sNumber = StringFunctions.Replace(sNumber, "$3$", oStockInfoMain.lStockMainID);

                        oStockInfo.oClientInfo.oErrors.bAdd(1300, sNumber,
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                        return false;
                    }
                }
            }

            foreach (StockInfoJourMain oStockInfoJourMain in oStockInfo.oStockInfoJourMains)
            {
                if (oStockInfoJourMain.lJournalMainID != 0)
                {
                    cSum1 = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "Sum(QuantityAdded-QuantityRemoved)", "tdStockJournalMain", "JournalMainID=" +
                                                     oStockInfoJourMain.lJournalMainID.ToString(), 0.00M);
                    cSum2 = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "Sum(QuantityAdded-QuantityRemoved)", "tdStockJournalWarehouse", "JournalMainID=" +
                                                     oStockInfoJourMain.lJournalMainID.ToString(), 0.00M);

                    if (cSum1 != cSum2)
                    {
                        sNumber = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Fehler in der Bestandführung! (Die Journalmengen sind nicht korrekt. StockJournalMainID=$3$) $1$ (ID:$2$)");

                        sNumber = StringFunctions.Replace(sNumber, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfoJourMain.lProductID.ToString(), ""));
                        sNumber = StringFunctions.Replace(sNumber, "$2$", oStockInfoJourMain.lProductID);
                        sNumber = StringFunctions.Replace(sNumber, "$3$", oStockInfoJourMain.lJournalMainID);

                        oStockInfo.oClientInfo.oErrors.bAdd(1301, sNumber,
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                        return false;
                    }

                    // Finds a serial-number dimension of the product (IsSerialNumber = −1). A
                    // result of 0 means the product has none and skips the serial check.
                    lDim = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "tdProductDimensions.DimensionID", "tdProductDimensions " +
                        "   inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                        "   inner join tdDimensionTypes on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType",
                        "ProductID=" + oStockInfoJourMain.lProductID.ToString() + " AND isSerialNumber = -1", 0);
                    if (lDim != 0)
                    {
                        // Groups per journal warehouse row and keeps only rows whose absolute net
                        // quantity differs from their count of serial numbers. Example: a row
                        // netting +3 with two serial numbers is returned, and any returned row
                        // triggers warning 1302.
                        sTemp = "select ";
                        sTemp = sTemp + " QuantityWarehouse = abs(sum(tdStockJournalWarehouse.QuantityAdded-tdStockJournalWarehouse.QuantityRemoved)),";
                        sTemp = sTemp + " QuantitySerialnumbers = (select count(*) from tdstockjournalSerialNumbers where tdStockJournalWarehouse.JournalWarehouseID = tdstockjournalSerialNumbers.JournalWarehouseID)";
                        sTemp = sTemp + " from tdProductDimensions";
                        sTemp = sTemp + " inner join tdStockJournalMain ";
                        sTemp = sTemp + " \tINNER JOIN tdStockJournalWarehouse ";
                        sTemp = sTemp + "  \ton tdStockJournalWarehouse.JournalMainid = tdStockJournalMain.JournalMainid";
                        sTemp = sTemp + " on tdProductDimensions.ProductID = tdStockJournalMain.ProductID";
                        sTemp = sTemp + " where tdStockJournalMain.JournalMainID=" + oStockInfoJourMain.lJournalMainID.ToString();
                        sTemp = sTemp + " and tdProductDimensions.DimensionID=" + lDim.ToString();
                        sTemp = sTemp + " group by tdStockJournalMain.JournalMainID, tdStockJournalWarehouse.JournalWarehouseID ";
                        sTemp = sTemp + " having abs(sum(tdStockJournalWarehouse.QuantityAdded-tdStockJournalWarehouse.QuantityRemoved)) <> " +
                                          "(select count(*) from tdstockjournalSerialNumbers where tdStockJournalWarehouse.JournalWarehouseID = tdstockjournalSerialNumbers.JournalWarehouseID)";
                        rs = DataMethods.grsGetDBRecordsetDirect(oStockInfo.oClientInfo, sTemp);

                        if (!rs.EOF)
                        {
                            sNumber = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Fehler in der Bestandführung! (Die Seriennummern des Journals sind nicht korrekt. StockJournalMainID=$3$) $1$ (ID:$2$)");

                            sNumber = StringFunctions.Replace(sNumber, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" +
                                                              oStockInfoJourMain.lProductID.ToString(), ""));
                            sNumber = StringFunctions.Replace(sNumber, "$2$", oStockInfoJourMain.lProductID);
                            sNumber = StringFunctions.Replace(sNumber, "$3$", oStockInfoJourMain.lJournalMainID);

                            oStockInfo.oClientInfo.oErrors.bAdd(1302, sNumber,
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                            return false;
                        }
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Each of the three helpers is created on first use and then kept for the life of this
        /// Stock instance.
        /// </summary>
        private MovementMain moMovementMain
        {
            get
            {
                if (moMovementMainInt == null)
                    moMovementMainInt = new MovementMain();
                return moMovementMainInt;
            }
        }

        private MovementJourMain moMovementJourMain
        {
            get
            {
                if (moMovementJourMainInt == null)
                    moMovementJourMainInt = new MovementJourMain();
                return moMovementJourMainInt;
            }
        }
        private StockValuation.Valuation moValuation
        {
            get
            {
                if (moValuationInt == null)
                    moValuationInt = new StockValuation.Valuation();
                return moValuationInt;
            }
        }
    }
}
