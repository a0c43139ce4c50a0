/*
 * Builds and saves the stock journal for one position and product. bInitMain loads the existing
 * journal main rows into oStockInfoJourMains, and through MovementJourWarehouse and
 * MovementJourIdents their warehouse and ident rows. bSave first runs bSynchron, which copies
 * quantities and data from the current movement entries onto matching journal entries or creates
 * new ones. It then updates or inserts each journal main row and saves its warehouses. Every
 * method reports failure by returning false and stops at the first failing step.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockValuation;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class MovementJourMain
    {
        #region Private Members

        private StockJourMain moStockJourMainInt;
        private MovementJourWarehouse moMovementJourWarehouseInt;

        #endregion //Private Members

        #region Public Methods
        /// <summary>
        /// Only loads the journal; no other state is prepared here.
        /// </summary>
        public bool bInitMain(StockInfo oStockInfo)
        {
            //Lade den Bestand
            if (!mbLoadJournalMain(oStockInfo))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Synchronises before writing so that new journal entries exist and quantities are
        /// current. A journal main with an ID is updated and one with ID 0 is inserted. Its
        /// warehouses are saved afterwards because they take lJournalMainID from the main entry.
        /// </summary>
        public bool bSave(StockInfo oStockInfo)
        {
            if (!bSynchron(oStockInfo))
            {
                return false;
            }

            foreach (StockInfoJourMain oStockInfoJourMain in oStockInfo.oStockInfoJourMains)
            {
                if (oStockInfoJourMain.lJournalMainID != 0)
                {
                    if (!moStockJourMain.bUpdate(oStockInfo, oStockInfoJourMain))
                    {
                        return false;
                    }
                }
                else
                {
                    if (!moStockJourMain.bSave(oStockInfo, oStockInfoJourMain))
                    {
                        return false;
                    }
                }
                if (!moMovementJourWarehouse.bSave(oStockInfo, oStockInfoJourMain))
                {
                    return false;
                }
            }
            return true;

        }

        /// <summary>
        /// Matches each movement entry to journal entries by lJournalMainID. An entry with a
        /// journal ID has its quantities copied onto every journal entry with that ID and its
        /// warehouses synchronised. If none matches, a new journal entry is built that carries the
        /// same ID, so bSave updates rather than inserts. An entry without a journal ID always gets
        /// a new journal entry with ID 0, which bSave inserts.
        /// </summary>
        public bool bSynchron(StockInfo oStockInfo)
        {
            bool bFound;
            StockInfoJourMain oStockInfoJourMain;
            foreach (StockInfoMain oStockInfoMain in oStockInfo.oStockInfoMains)
            {
                if (oStockInfoMain.lJournalMainID != 0)
                {
                    bFound = false;
                    foreach (StockInfoJourMain oStockInfoJourMain1 in oStockInfo.oStockInfoJourMains)
                    {
                        if (oStockInfoMain.lJournalMainID == oStockInfoJourMain1.lJournalMainID)
                        {

                            oStockInfoJourMain1.cQuantityAdded = oStockInfoMain.cQuantityAdded;
                            oStockInfoJourMain1.cQuantityRemoved = oStockInfoMain.cQuantityRemoved;

                            //Übernehmen der origianl-Mengen/Maßeinheit
                            if (oStockInfoMain.cQuantityRemovedLoad == ClientConstants.glZERODECIMAL)
                            {
                                // Unit, movement date, price and StockInfo fields are only taken
                                // over when the movement entry has no loaded removed quantity;
                                // otherwise the journal keeps its stored values. Quantities are
                                // copied in every case.
                                oStockInfoJourMain1.sUnit = oStockInfoMain.sUnit;
                                oStockInfoJourMain1.dtMovementDate = oStockInfoMain.dtMovementDate;
                                oStockInfoJourMain1.cPrice = oStockInfoMain.cPrice;

                                // Only fields whose name begins with "StockInfo" (first nine
                                // characters) are copied.
                                foreach (Sys.Tools.DynamicObjectProperty oField in oStockInfoMain.oStockInfoFields)
                                {
                                    if (StringFunctions.Left(oField.sName, 9) == "StockInfo")
                                        oStockInfoJourMain1.oStockInfoFields.set_Prop(oField.sName, oField.vntValue);
                                }
                            }
                            if (!moMovementJourWarehouse.bSynchron(oStockInfo, oStockInfoMain, oStockInfoJourMain1))
                            {
                                return false;
                            }
                            // The inner loop does not stop at the first match, so every journal
                            // entry with this ID is updated and synchronised.
                            bFound = true;
                            oStockInfoJourMain = oStockInfoJourMain1;
                        }
                    }
                    if (!bFound)
                    {
                        // Returns null when the movement entry has no movement date, which fails
                        // the whole synchronisation.
                        oStockInfoJourMain = moGetNewStockInfoJourMainFromInfoMain(oStockInfo, oStockInfoMain);
                        if (oStockInfoJourMain == null)
                        {
                            return false;
                        }
                        if (!oStockInfo.oStockInfoJourMains.bAdd(oStockInfoJourMain))
                        {
                            return false;
                        }
                        if (!moMovementJourWarehouse.bSynchron(oStockInfo, oStockInfoMain, oStockInfoJourMain))
                        {
                            return false;
                        }
                    }
                }
                else
                {
                    oStockInfoJourMain = moGetNewStockInfoJourMainFromInfoMain(oStockInfo, oStockInfoMain);
                    if (oStockInfoJourMain == null)
                    {
                        return false;
                    }
                    if (!oStockInfo.oStockInfoJourMains.bAdd(oStockInfoJourMain))
                    {
                        return false;
                    }
                    if (!moMovementJourWarehouse.bSynchron(oStockInfo, oStockInfoMain, oStockInfoJourMain))
                    {
                        return false;
                    }
                }
            }
            return true;
        }
        #endregion Public Methods

        #region Private Functions

        //Laden des Bestandes
        private bool mbLoadJournalMain(StockInfo oStockInfo)
        {
            // Loads the journal main rows for the position and product, newest JournalMainID
            // first. Each row is added to oStockInfoJourMains, and its warehouses and idents are
            // loaded right away. A row that cannot be built or added, or a failing warehouse load,
            // returns false. An exception logs an SQL error with the where clause.
            string sWhere = "";
            try
            {
                sWhere = "PosID=" + oStockInfo.lPosID.ToString();
                sWhere = sWhere + " AND ProductID = " + oStockInfo.lCurrentProductID.ToString();

                Recordset rs;
                StockInfoJourMain oStockInfoMain;
                string sOrderBy = "JournalMainID Desc";

                rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo,
                "*",
                "tdStockJournalMain",
                sWhere, "", sOrderBy,
                    PublicEnums.wfEnumDataSources.wfDataSourceData);


                while (!rs.EOF)
                {
                    oStockInfoMain = moGetNewStockInfoJourMain(rs);
                    if (oStockInfoMain == null)
                    {
                        return false;
                    }

                    if (!oStockInfo.oStockInfoJourMains.bAdd(oStockInfoMain))
                    {
                        return false;
                    }
                    if (!moMovementJourWarehouse.bInit(oStockInfo, oStockInfoMain))
                    {
                        return false;
                    }

                    rs.MoveNext();
                }
                return true;

            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd((int)StockErrors.StockSyntaxError, "SQL Error" + sWhere,
                    "MovementJourMain.mbLoadJournalMain", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

        }

        //Erzeuge die einzelne DGs (Movements)
        private StockInfoJourMain moGetNewStockInfoJourMain(Recordset rs)
        {
            //Initialisiere die Struktur mit den Bestandsdaten
            try
            {
                // Maps one tdStockJournalMain row; every column whose name starts with "StockInfo"
                // is also copied into oStockInfoFields as a string. Any failure returns null
                // without an error entry, and mbLoadJournalMain then stops with false.
                StockInfoJourMain oStockInfoJourMain = new StockInfoJourMain();
                StockInfoJourMain oTemp = oStockInfoJourMain;
                oTemp.cPrice = rs.get_Fields("Price").cValue;
                oTemp.cQuantityAdded = rs.get_Fields("QuantityAdded").cValue;
                oTemp.cQuantityRemoved = rs.get_Fields("QuantityRemoved").cValue;
                oTemp.dtMovementDate = rs.get_Fields("MovementDate").dtValue;
                oTemp.lDivisionNr = rs.get_Fields("DivisionNr").lValue;
                oTemp.lJournalMainID = rs.get_Fields("JournalMainID").lValue;
                oTemp.lPosID = rs.get_Fields("PosID").lValue;
                oTemp.lProductID = rs.get_Fields("ProductID").lValue;
                oTemp.lStockMainID = rs.get_Fields("StockMainID").lValue;
                oTemp.sUnit = rs.get_Fields("Unit").sValue;
                oTemp.sStockUnit = rs.get_Fields("StockUnit").sValue;
                oTemp.dtStockMovementDate = rs.get_Fields("StockMovementDate").dtValue;

                foreach (Field Fld in rs.Fields)
                {
                    if (StringFunctions.Left(Fld.Name, 9) == "StockInfo") oTemp.oStockInfoFields.set_Prop(Fld.Name, Fld.sValue);
                }

                return oStockInfoJourMain;
            }
            catch
            {
                return null;
            }

        }

        /// <summary>
        /// Builds a journal entry from a movement entry. The position and division come from
        /// oStockInfo, not from the movement entry. lJournalMainID is copied as is, so a 0 leads to
        /// an insert in bSave. An unset movement date (DateTime.MinValue) returns null, as does any
        /// exception.
        /// </summary>
        private StockInfoJourMain moGetNewStockInfoJourMainFromInfoMain(StockInfo oStockInfo, StockInfoMain oStockInfoMain)
        {
            //Initialisiere die Struktur mit den Bestandsdaten
            try
            {
                StockInfoJourMain oStockInfoJourMain = new StockInfoJourMain();
                StockInfoJourMain oTemp = oStockInfoJourMain;
                oTemp.cPrice = oStockInfoMain.cPrice;
                oTemp.cQuantityAdded = oStockInfoMain.cQuantityAdded;
                oTemp.cQuantityRemoved = oStockInfoMain.cQuantityRemoved;
                if (oStockInfoMain.dtMovementDate != DateTime.MinValue)
                    oTemp.dtMovementDate = oStockInfoMain.dtMovementDate;
                else
                    return null;
                oTemp.lJournalMainID = oStockInfoMain.lJournalMainID;
                oTemp.lPosID = oStockInfo.lPosID;
                oTemp.lProductID = oStockInfoMain.lProductID;
                oTemp.lStockMainID = oStockInfoMain.lStockMainID;
                oTemp.sUnit = oStockInfoMain.sUnit;
                oTemp.oStockInfoFields = oStockInfoMain.oStockInfoFields;
                oTemp.lDivisionNr = oStockInfo.lDivisionNr;
                
                foreach (Sys.Tools.DynamicObjectProperty oField in oStockInfoMain.oStockInfoFields)
                {
                    if (StringFunctions.Left(oField.sName, 9) == "StockInfo")
                        oTemp.oStockInfoFields.set_Prop(oField.sName, oField.vntValue);
                }


                return oStockInfoJourMain;
            }
            catch
            {
                return null;
            }

        }
        #endregion //Private Functions

        #region Private Properties
        /// <summary>
        /// Writes the journal main rows; created on first use.
        /// </summary>
        private StockJourMain moStockJourMain
        {
            get
            {
                if (moStockJourMainInt == null) moStockJourMainInt = new StockJourMain();
                return moStockJourMainInt; 
            }
        }

        /// <summary>
        /// One warehouse helper serves load, synchronise and save; it is created on first use.
        /// </summary>
        private MovementJourWarehouse moMovementJourWarehouse
        {
            get
            {
                if (moMovementJourWarehouseInt == null) moMovementJourWarehouseInt = new MovementJourWarehouse(); 
                return moMovementJourWarehouseInt;
            }
        }
        #endregion
    }
}
