/*
 * Keeps one stock session position as a property bag whose keys match the columns of
 * tdStockSessionPos, and moves it between that table, the pre-booking checks and the stock
 * movement object. Loading fills the bag from a row. bSave fills in defaults and writes an UPDATE
 * or INSERT built from the table's column list and column types. bSavePositionDirect saves, then
 * calls bProcess, which runs bCheckVariantInfo, the before and after events, the movement object,
 * the price refresh and the reservation update; SetProcessFlag then records the outcome in the
 * row. Errors are collected in oClientInfo.oErrors, and most methods return false after adding
 * one.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.BusinessTasks.Stock.StockMovement.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.Sys.Permissions;
using System;

namespace dorrador.BusinessTasks.Stock.StockMain
{
    /// <summary>
    /// Klasse zur Bearbeitung von Positionen der Sitzung
    /// </summary>
    public class StockSessionPos
    {
        /// <summary>
        /// Backing field for moProperties. It stays null until first access, and
        /// Class_Terminate_Renamed sets it back to null so the next access builds a fresh, empty
        /// bag.
        /// </summary>
        private DynamicObject moPropertiesInt = null;
        /// <summary>
        /// Backing field for the movement object that creates, changes and removes the stock
        /// bookings behind this position; moStockMain creates it on first use.
        /// </summary>
        private dorrador.BusinessTasks.Stock.StockMovement.Stock moStockMainInt = null;
        /// <summary>
        /// dynamisches Objekt mit Eigenschaften
        /// </summary>
        public DynamicObject oProperties
        {
            // Callers and clones work on the same bag this class uses internally, so values set
            // through this property are what bSave writes and what the checks read.
            get
            {
                return moProperties;
            }
        }

        private DynamicObject moProperties
        {
            get
            {
                // The bag is created on first access, so every member can use it without a prior
                // null test.
                if (moPropertiesInt is null)
                    moPropertiesInt = new DynamicObject();

                return moPropertiesInt;
            }
        }

        private dorrador.BusinessTasks.Stock.StockMovement.Stock moStockMain
        {
            get
            {
                if (moStockMainInt is null)
                    moStockMainInt = new dorrador.BusinessTasks.Stock.StockMovement.Stock();

                return moStockMainInt;
            }
        }

        /// <summary>
        /// Prepares a fresh instance by emptying its bag; oClientInfo is not read. The method never
        /// returns false itself: any exception becomes a wfAppException prefixed with the class and
        /// method name.
        /// </summary>
        internal bool bInit(ClientInfo oClientInfo)
        {
            try
            {
                mbClear();
                return true;
            }
            catch (Exception exc)
            {
                throw new wfAppException("StockSessionPos - bInit:" + exc.Message);
            }
        }

        /// <summary>
        /// Function zum Clonen einer Position
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>geklonte Position</returns>
        public StockSessionPos oClone(ClientInfo oClientInfo)
        {
            try
            {
                StockSessionPos oClone = new StockSessionPos();
                int i;                                // Schlaufenzaehler
                string sField;                        // aktuelles Feld

                // Column names are read before the clone is initialised. A property is copied only
                // when its name is a table column and is also present in this bag, so extra
                // properties that are not columns stay behind.
                string[] asFields = masFields(oClientInfo);
                if (!oClone.bInit(oClientInfo))
                    return null;

                // ErrorText is copied on its own after the loop, so the clone keeps the current
                // message whether or not it was among the columns.
                var loopTo = BasicFunctions.UBound(asFields);
                for (i = 0; i <= loopTo; i++)
                {
                    sField = asFields[i];
                    if (moProperties.bPropExists(sField))
                        oClone.oProperties.set_Prop(sField, moProperties.get_vntProp(sField));
                }

                // und noch die Fehlermeldung übernehmen
                oClone.oProperties.set_Prop("ErrorText", moProperties.get_vntProp("ErrorText"));
                return oClone;
            }
            catch (Exception exc)
            {
                throw new wfAppException("StockSessionPos - oClone:" + exc.Message);
            }
        }

        /// <summary>
        /// Initialisieren eines Recordsets
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="rs">Recordset</param>
        /// <returns></returns>
        public bool bInitrs(ClientInfo oClientInfo, Recordset rs)
        {
            try
            {
                // The bag is emptied first so that properties from an earlier position do not
                // survive. Afterwards it holds exactly the recordset's fields with the values of
                // its current row.
                mbClear();
                foreach (Field field in rs.Fields)
                    moProperties.set_Prop(field.Name, field.Value);
                return true;
            }
            catch (Exception exc)
            {
                throw new wfAppException("StockSessionPos - bInitrs:" + exc.Message);
            }
        }

        /// <summary>
        /// Function zum Laden der Positionsdaten
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>true -> OK; false -> Fehler</returns>
        public bool bLoad(ClientInfo oClientInfo)
        {
            try
            {
                // PosID must already be set in the bag because it builds the filter; for example,
                // PosID 57 gives "PosID=57". bInitrs then clears the whole bag, PosID included,
                // and refills it from all columns of that row.
                var oRs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockSessionPos", "PosID=" + moProperties.get_lProp("PosID").ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                return bInitrs(oClientInfo, oRs);
            }
            catch (Exception exc)
            {
                throw new wfAppException("StockSessionPos - bLoad:" + exc.Message);
            }
        }

        /// <summary>
        /// Function zum Speichern der Positiondaten
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>true->OK, false-> Fehler</returns>
        public bool bSave(ClientInfo oClientInfo)
        {
            // sNames and sData collect the column list and the value list for an INSERT, and
            // sUpdateFields collects "column=value" pairs for an UPDATE. For columns present in
            // the bag, all three grow in step inside the field loop.
            string sSql; // Statement
            string sNames = string.Empty; // Feldnamen
            string sData = string.Empty;     // Feldinhalt
            int i;
            string sField;
            int lPosID;
            string sValue;
            string sUpdateFields = string.Empty;

            try
            {
                // ist die Position bereits vorhanden
                lPosID = moProperties.get_lProp("PosID");
                bool bNew;
                // bNew is true when the bag already carries a PosID. That case later runs an
                // UPDATE on the existing row, while a zero PosID leads to an INSERT with a newly
                // drawn ID.
                bNew = lPosID != 0;
                int lType;
                // A zero MovementType in the bag falls back to the value stored for this PosID,
                // with 0 as the lookup default.
                lType = moProperties.get_lProp("MovementType");

                // den Bewegungstyp evtl. aus der Datenbank holen
                if (lType == 0)
                    lType = DataMethods.glGetDBValue(oClientInfo, "MovementType", "tdStockSessionPos", "PosID=" + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Funktionalität der Bewegungsart abholen
                bool bAddPosition, bTransferWarehouse, bTransferWarehouseDevice, bAddToNegative;
                // The four flags of the movement type decide whether a missing target warehouse
                // must be filled in below; the recordset is read once and closed right away.
                Recordset oMovementTypeRs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockMovementTypes", "MovementID=" + lType.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oMovementTypeRs.bIsLocked = false;
                bAddPosition = oMovementTypeRs.get_Fields("AddPosition").bValue;
                bTransferWarehouse = oMovementTypeRs.get_Fields("TransferWarehouse").bValue;
                bTransferWarehouseDevice = oMovementTypeRs.get_Fields("TransferWarehouseDevice").bValue;
                bAddToNegative = oMovementTypeRs.get_Fields("AddToNegative").bValue;
                oMovementTypeRs.Close();

                // Wenn für die aktuelle Position Lagerplatz = 0, muss das Hauptlager der Position mitgegeben werden
                if (moProperties.get_lProp("TargetWarehouseID") == 0 && (bAddPosition || bTransferWarehouse || bTransferWarehouseDevice) && !bAddToNegative)
                {
                    int lDivisionID = 0;
                    bool bCheckDivision;
                    // Products flagged DivisionDependency keep their main warehouse per division.
                    // The division comes from the position, or from the client's default division
                    // when the position's is 0; other products look up division 0.
                    bCheckDivision = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + moProperties.get_lProp("ProductID").ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (bCheckDivision)
                    {
                        lDivisionID = moProperties.get_lProp("DivisionNr");
                        if (lDivisionID == 0)
                            lDivisionID = oClientInfo.oClientProperties.lDivisionNr;
                    }

                    // der Artikel muss mit Hauptlager angelegt sein
                    string sClause;
                    sClause = "ProductID=" + moProperties.get_lProp("ProductID").ToString() + " AND DivisionNr=" + lDivisionID.ToString()
                        + " AND VariantID=0";
                    // Only the stock info row that is not tied to a variant (VariantID=0) is read;
                    // a missing row yields 0, which leads to error 10020 below.
                    moProperties.set_Prop("TargetWarehouseID", DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", sClause, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                    if (moProperties.get_lProp("ProductID") == 0)
                    {
                        // A missing product is tolerated here only for device transfers; every
                        // other movement type stops with error 10026.
                        if (!bTransferWarehouseDevice)   // bei Inventur evtl.
                        {
                            oClientInfo.oErrors.bAdd(10026, Dictionary.gsTranslate(oClientInfo, "Es wurde kein Artikel angegeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                    }
                    if (moProperties.get_lProp("TargetWarehouseID") == 0)
                    {
                        string sText;
                        sText = Dictionary.gsTranslate(oClientInfo, "Bei dem Artikel $1 wurde kein Hauptlager hinterlegt.");
                        // $1 is replaced by the product's entity description, so the message names
                        // the article that lacks a main warehouse.
                        sText = StringFunctions.Replace(sText, "$1", Entities.gsGetEntityDesc(oClientInfo, "Products", moProperties.get_lProp("ProductID"), 3), true);
                        oClientInfo.oErrors.bAdd(10020, sText, "Lagerprüfung", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                string[] asFields;
                DataTypeFunctions.wfEnumDataTypes[] anType;
                string sComma = ",";                   // Trennzeichen
                // Both arrays come from the same zero-row query of tdStockSessionPos, so anType[i]
                // is the data type of column asFields[i]. The switch below depends on that
                // pairing.
                asFields = masFields(oClientInfo);
                anType = masTypes(oClientInfo);
                var loopTo = BasicFunctions.UBound(asFields);
                for (i = 0; i <= loopTo; i++)
                {
                    sField = asFields[i];
                    // Columns present in the bag are turned into SQL literals. Missing columns are
                    // left out, except PosID and DivisionNr, which the else branch handles, so the
                    // database supplies values for the rest.
                    if (moProperties.bPropExists(sField))   // nur wenn Feld vorhanden ist
                    {

                        // negative Mengen sind nicht erlaubt
                        if (moProperties.get_cProp("Quantity") < 0m)
                        {
                            // The Quantity property is tested on every present column, so a
                            // negative quantity stops on the first one, before any SQL runs or a
                            // PosID is drawn.
                            oClientInfo.oErrors.bAdd(10004, Dictionary.gsTranslate(oClientInfo, "Negative Mengen sind nicht zulässig"), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                        // unser SQL-Statement aufbauen
                        if (sNames.bIsNotNullOrEmpty())
                        {
                            // A separator goes before every entry but the first. sUpdateFields
                            // follows the same rule here because it grows together with sNames in
                            // this branch.
                            sNames = sNames + sComma;
                            sData = sData + sComma;
                            sUpdateFields += sComma;
                        }
                        sNames = sNames + sField;          // Feldname einfügen
                        // Example: columns PosID, SessionID and Quantity with values 57, 12 and
                        // 3.5 end as sNames "PosID,SessionID,Quantity", sData "57,12,3.5" and
                        // sUpdateFields "PosID=57,SessionID=12,Quantity=3.5".
                        sUpdateFields = sUpdateFields + sField + "=";
                        // passende SQL-Syntax des Feldes zusammenbauen
                        switch (anType[i])
                        {
                            // Ganzzahl => keine Sonderbehandlung
                            case DataTypeFunctions.wfEnumDataTypes.wfCInt:
                                {
                                    sValue = DataTypeFunctions.gsCStr(moProperties.get_lProp(sField));
                                    break;
                                }

                            // Datumsfeld => umwandeln in SQL-ISO-Format
                            case DataTypeFunctions.wfEnumDataTypes.wfCDate:
                                {
                                    // A missing date property defaults to the current time. If the
                                    // conversion still yields the SQL keyword NULL, the bag is set
                                    // to the current time and converted again, so the column gets
                                    // the current time instead of NULL.
                                    sValue = DataTools.gsDateTime2Sql(moProperties.get_dtProp(sField, DateTime.Now), false);

                                    // wenn Wert auf null ist, auf aktuelles Systemdatum und bei Datum selber auf Inhalt Nothing setzen
                                    if (StringFunctions.UCase(sValue) == "NULL")
                                    {
                                        moProperties.set_Prop(sField, DateTime.Now);
                                        sValue = DataTools.gsDateTime2Sql(moProperties.get_dtProp(sField, new DateTime()), false);
                                    }

                                    break;
                                }

                            // String => aufpassen, dass keine Hochkommata enthalten sind und Hochkomma dahersetzen
                            case DataTypeFunctions.wfEnumDataTypes.wfCStr:
                                {
                                    // The text goes through gsStr2Sql, and the resulting literal
                                    // is used in both the value list and the update pairs.
                                    sValue = DataTools.gsStr2Sql(moProperties.get_sProp(sField));
                                    break;
                                }

                            case DataTypeFunctions.wfEnumDataTypes.wfCCur:
                                {
                                    // Currency values are parsed with gcCCur and printed with Str.
                                    // An empty property becomes 0, so the value list never has an
                                    // empty slot between two commas.
                                    if (moProperties.get_sProp(sField).bIsNotNullOrEmpty())
                                        sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(moProperties.get_sProp(sField)));
                                    else
                                        sValue = "0";
                                    break;
                                }

                            // sonst als String aufnehmen
                            default:
                                {
                                    // Any other type is inserted as the raw property text, without
                                    // quoting.
                                    sValue = moProperties.get_sProp(sField);
                                    break;
                                }
                        }

                        // wenn ein Neuanlage ist, muss eine Positionsnummer gezogen werden
                        // wenn Position bereits vorhanden ist, diese überschreinben

                        if (sField == "PosID")
                        {
                            // A PosID of 0 draws the next record ID for tdStockSessionPos, stores
                            // it in the bag and writes it; a non-zero PosID is written unchanged.
                            // Example: a new position with PosID 0 draws, say, 58, and both the
                            // bag and the INSERT use 58.
                            if (DataTypeFunctions.gcCCur(sValue) == 0m)
                            {
                                moProperties.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdStockSessionPos"));
                                sValue = moProperties.get_sProp("PosID");
                            }
                        }

                        // PosState is always written as the Saved state, whatever the bag holds;
                        // the bag itself is not changed here.
                        if (sField == "PosState")
                            sValue = DataTypeFunctions.glCInt(dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved).ToString();
                        sData = sData + sValue;
                        sUpdateFields += sValue;
                    }
                    else
                    {
                        // Only two missing columns get values: PosID, drawn when the position has
                        // none, and DivisionNr, taken from the client's division and also stored
                        // in the bag. Both are appended to sNames and sData only, not to
                        // sUpdateFields, so they take effect only through the INSERT.
                        switch (sField ?? "")
                        {
                            // Positionsnummer ziehen, wenn noch keine PositionsNr vorhanden ist
                            case "PosID":
                                {
                                    if (lPosID == 0)
                                    {
                                        if (sNames.bIsNotNullOrEmpty())
                                        {
                                            sNames = sNames + sComma;
                                            sData = sData + sComma;
                                        }
                                        sNames = sNames + sField;
                                        moProperties.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdStockSessionPos"));
                                        sData = sData + moProperties.get_lProp("PosID").ToString();
                                    }
                                    break;
                                }

                            case "DivisionNr":
                                {
                                    if (sNames.bIsNotNullOrEmpty())
                                    {
                                        sNames = sNames + sComma;
                                        sData = sData + sComma;
                                    }
                                    sNames = sNames + sField;
                                    moProperties.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                                    sData = sData + moProperties.get_lProp("DivisionNr").ToString();
                                    break;
                                }
                        }
                    }
                }

                // Statement zusammensteggen und ausführen
                if (bNew)
                {
                    // An existing position is updated through the collected pairs, filtered by the
                    // PosID read at the start of the method.
                    DataMethods2.glDBUpdate(oClientInfo, "tdStockSessionPos", sUpdateFields, "PosID=" + lPosID.ToString());
                }
                else
                {
                    // update, insert
                    sNames += ",CreationUser";
                    // A new position also records the current user as a quoted literal, and one
                    // INSERT writes all the collected columns.
                    sData += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    sSql = "INSERT tdStockSessionPos(" + sNames + ") Values(" + sData + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSql);
                }
                return true;
            }
            catch (Exception exc)
            {
                // On any exception the bag's PosID is reset to 0, so a later retry draws a new ID
                // and inserts instead of updating. Error 12003 is added and the exception is
                // rethrown wrapped, while validation failures above return false instead.
                moProperties.set_Prop("PosID", 0);
                oClientInfo.oErrors.bAdd(12003, Dictionary.gsTranslate(oClientInfo, "Die Positionsinformationen konnten nicht gespeichert werden."), Dictionary.gsTranslate(oClientInfo, "Position speichern"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                throw new wfAppException("StockSessionPos - bSave:" + exc.Message);
            }
        }

        /// <summary>
        /// Verarbeiten einer Position
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="nMode"></param>
        /// <returns></returns>
        public bool bProcess(ClientInfo oClientInfo, dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes nMode)
        {
            // Only the move mode does any work. Every other mode returns true at once, without
            // running the checks.
            if (nMode == dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfpmMove)
            {

                // Variantenprüfung
                if (bCheckVariantInfo(oClientInfo))
                {

                    // Vor dem Verbuchen das Event auslösen
                    if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Stock", "Process", "", moProperties))
                    {
                        return false;
                    }

                    // Neue Postitionen erstellen, vorhandene Positionen ändern
                    if (moProperties.get_lProp("PosState") == 0)
                    {
                        // Order matters here. The checks run first, then the before event may veto
                        // the booking. A zero PosState creates a new movement. Otherwise, if
                        // BatchProcess is 0, the existing movement is changed and the position
                        // saved again; when BatchProcess is set, neither call runs.
                        if (!moStockMain.bCreateNewMovement(oClientInfo, moProperties))
                        {
                            return false;
                        }
                    }
                    else if (moProperties.get_lProp("BatchProcess") == 0)
                    {
                        if (!moStockMain.bChangeMovement(oClientInfo, moProperties))
                        {
                            return false;
                        }
                        if (!bSave(oClientInfo))
                            return false;
                    }

                    // After booking, the price is refreshed from the journal, then a linked
                    // reservation is updated if reservations are enabled, and the after event runs
                    // last. A false from any step stops the chain, but the steps already done in
                    // this method are not undone.
                    if (!mbUpdatePrice(oClientInfo))
                    {
                        return false;
                    }

                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "UseReservation", false))
                    {
                        if (moProperties.get_lProp("ReservationPosID") != 0)
                        {
                            // The reservation is re-evaluated only for positions linked to one;
                            // bCheckVariantInfo zeroes the link for stock-adding movements, so
                            // those skip this call.
                            if (!dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gbUpdateReservationAfterMovement(oClientInfo, moProperties.get_lProp("ReservationPosID")))
                            {
                                return false;
                            }
                        }
                    }

                    // Nach dem Verbuchen das Event auslösen
                    if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Stock", "Process", "", moProperties))
                    {
                        return false;
                    }
                }
                else
                    return false;
            }
            // Reached for modes other than move and after a fully successful move.
            return true;
        }


        /// <summary>
        /// Speichern und Verbuchen einer Position direkt über das Objekt
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="lSessionID">Sitzung, der die Position hinzugefügt werden soll</param>
        /// <param name="lProcessMode">Verarbeitung: keine, syntaxCheck, Verbuchung</param>
        /// <returns>true->OK, false-> Fehler</returns>
        public bool bSavePositionDirect(ClientInfo oClientInfo, int lSessionID, dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes lProcessMode)
        {
            try
            {
                // A session ID of 0 or less stops with error 12002 before anything is read or
                // written.
                if (lSessionID <= 0)
                {
                    oClientInfo.oErrors.bAdd(12002, Dictionary.gsTranslate(oClientInfo, "Es wurde keine Sitzung angegeben"), Dictionary.gsTranslate(oClientInfo, "Position speichern"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates nPosState;
                // aktuellen Status der Position holen
                if (moProperties.get_lProp("PosID") != 0)
                {
                    // For a known PosID the stored state is read, defaulting to Saved when no row
                    // matches, and copied into the bag so that bProcess sees it. A position
                    // without a PosID counts as Saved.
                    nPosState = (dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates)DataMethods.glGetDBValue(oClientInfo, "PosState", "tdStockSessionPos", "PosID=" + moProperties.get_lProp("PosID").ToString(), (int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    moProperties.set_Prop("PosState", nPosState);
                }
                else
                {
                    nPosState = dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved;
                }
                moProperties.set_Prop("SessionID", lSessionID);
                // Only a position in the Saved state is written again; a position in another state
                // keeps its stored row and goes straight to processing. SessionID is set just
                // before this, so the save ties the position to the given session.
                if (nPosState == dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved)
                {
                    if (!bSave(oClientInfo))
                    {
                        return false;
                    }
                    else
                    {
                        oProperties.set_Prop("PosState", dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved);
                    }
                }
                // Position prüfen oder verbuchen
                if (!bProcess(oClientInfo, lProcessMode))
                {
                    // On failure the position is flagged with the collected error and warning
                    // texts when its state is non-zero. The generic error 12004 is added only if
                    // nothing more specific was recorded, so the error list is never left empty.
                    if (nPosState != 0)
                        SetProcessFlag(oClientInfo, false);
                    if (oClientInfo.oErrors.lCount() == 0)
                        oClientInfo.oErrors.bAdd(12004, Dictionary.gsTranslate(oClientInfo, "Bei der Verarbeitung der Position ist ein Fehler aufgetreten."), Dictionary.gsTranslate(oClientInfo, "Position speichern"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Position in das Journal übernehmen
                if (lProcessMode == dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfpmMove)
                    SetProcessFlag(oClientInfo, true);
                // In move mode, SetProcessFlag(true) has just cleared the error text and marked
                // the row as processed; check-only modes leave the stored state unchanged.
                return true;
            }
            catch (Exception exc)
            {
                // Exceptions become error 12001 with the message appended, and the method returns
                // false instead of throwing, so a wrapped exception from bSave surfaces here as an
                // error entry.
                oClientInfo.oErrors.bAdd(12001, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Postion - ") + exc.Message, Dictionary.gsTranslate(oClientInfo, "Position speichern"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }

        /// <summary>
        /// Function zum Löschen einer Position
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>true->OK, false-> Fehler</returns>
        public bool bRemovePosition(ClientInfo oClientInfo)
        {
            // Removal runs in a fixed order: before event, reversal of the movement, journal
            // check, deletion of the row, reservation update, after event. Each step returns false
            // on failure without undoing earlier ones; the movement is reversed before the journal
            // is checked.
            try
            {
                // Vor dem Entfernen das Event auslösen
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Stock", "Remove", "", moProperties))
                {
                    return false;
                }

                // Bewegung durchführen
                if (!moStockMain.bRemoveMovement(oClientInfo, moProperties))
                {
                    // The generic error 11004 is added only when the movement object recorded
                    // none.
                    if (oClientInfo.oErrors.lCount() == 0)
                        oClientInfo.oErrors.bAdd(11004, Dictionary.gsTranslate(oClientInfo, "Die Position konnte nicht gelöscht werden."), Dictionary.gsTranslate(oClientInfo, "Position löschen"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // prüfen, ob die Position im Journal verwendet wird
                if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockJournalMain", "PosID=" + moProperties.get_lProp("PosID").ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    oClientInfo.oErrors.bAdd(11005, Dictionary.gsTranslate(oClientInfo, "Die Position wird im Journal noch verwendet und kann daher nicht gelöscht werden.") + " (PosID=" + moProperties.get_lProp("PosID").ToString() + ")", "Position löschen", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Position aus der Erfassung löschen
                var iRecords = DataMethods2.glDBDelete(oClientInfo, "tdStockSessionPos", "PosID=" + moProperties.get_lProp("PosID").ToString());
                // Exactly one row must be deleted. Zero or several rows give error 11003 with the
                // count appended, for example "(Anzahl:0)" when no row had that PosID.
                if (iRecords != 1)
                {
                    oClientInfo.oErrors.bAdd(11003, Dictionary.gsTranslate(oClientInfo, "Die Position konnte nicht aus der Erfassung entfernt werden. (Anzahl:") + iRecords.ToString() + ")", "Position löschen", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "UseReservation", false))
                {
                    if (moProperties.get_lProp("ReservationPosID") != 0)
                    {
                        // As in bProcess, the linked reservation is re-evaluated once the position
                        // is gone, but only when reservations are enabled and a link exists.
                        if (!dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gbUpdateReservationAfterMovement(oClientInfo, moProperties.get_lProp("ReservationPosID")))
                        {
                            return false;
                        }
                    }
                }

                // Nach dem Entfernen das Event auslösen
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Stock", "Remove", "", moProperties))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                // Any exception ends in false without adding an error entry or logging.
                return false;
            }
        }

        /// <summary>
        /// Funktion zum direkten Löschen einer Position
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>true->OK, false-> Fehler</returns>
        public bool bRemovePositionDirect(ClientInfo oClientInfo)
        {
            try
            {
                // A zero PosID cannot identify a row, so it stops with error 11002 before any
                // event fires.
                if (moProperties.get_lProp("PosID") == 0)
                {
                    oClientInfo.oErrors.bAdd(11002, Dictionary.gsTranslate(oClientInfo, "Es wurde keine PositionsID übergeben."), Dictionary.gsTranslate(oClientInfo, "Position löschen"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // vorhandene PositionsID entfernen
                if (!bRemovePosition(oClientInfo))
                {
                    return false;
                }
                return true;
            }
            catch (Exception exc)
            {
                oClientInfo.oErrors.bAdd(11001, Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen der Postion - ") + exc.Message, Dictionary.gsTranslate(oClientInfo, "Position löschen"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                // Besides the error entry, the message is also written to the system event log.
                oClientInfo.LogSysEvent("Fehler beim Löschen der Postion - " + exc.Message);
                return false;
            }
        }

        /// <summary>
        /// Verbuchungs- Warn-Flag in die Position schreiben
        /// </summary>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <param name="bSuccess">true -> Verbuchung hat geklappt</param>
        public void SetProcessFlag(ClientInfo oClientInfo, bool bSuccess)
        {
            string sSQL;
            int lPosID;
            // OrigPosID decides which row is flagged whenever that property exists, even if its
            // value is 0; otherwise the position's own PosID is used.
            if (moProperties.bPropExists("OrigPosID"))
            {
                lPosID = moProperties.get_lProp("OrigPosID");
            }
            else
            {
                lPosID = moProperties.get_lProp("PosID");
            }

            string sErrorText;
            // The stored error text is a small XML fragment, for example
            // <Session><SessionID>12</SessionID><Error>…</Error><Warning>…</Warning><PosID>57</PosID></Session>,
            // filled with the error-type and warning-type texts currently in oClientInfo.oErrors.
            sErrorText = "<Session>";
            sErrorText += "<SessionID>";
            sErrorText += moProperties.get_lProp("SessionID").ToString();
            sErrorText += "</SessionID>";
            sErrorText += "<Error>";
            sErrorText += oClientInfo.oErrors.sErrText(PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
            sErrorText += "</Error>";
            sErrorText += "<Warning>";
            sErrorText += oClientInfo.oErrors.sErrText(PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
            sErrorText += "</Warning>";
            sErrorText += "<PosID>";
            sErrorText += lPosID.ToString();
            sErrorText += "</PosID>";
            sErrorText += "</Session>";
            // Success clears the ErrorText memo and sets PosState to Processed; failure stores the
            // fragment and sets PosState to Error. In both cases a separate UPDATE with the same
            // PosID filter writes the state.
            if (bSuccess == true)   // Positionsfehler löschen
            {
                DataMethods2.gbUpdateMemo(oClientInfo, "tdStockSessionPos", "ErrorText", "", "PosID=" + lPosID.ToString());
                sSQL = " PosState= " + ((int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateProcessed).ToString();
            }
            else    // Position einfügen
            {
                DataMethods2.gbUpdateMemo(oClientInfo, "tdStockSessionPos", "ErrorText", sErrorText, "PosID=" + lPosID.ToString());
                sSQL = " PosState= " + ((int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateError).ToString();
            }
            // update, insert
            DataMethods2.glDBUpdate(oClientInfo, "tdStockSessionPos", sSQL, "PosID=" + lPosID.ToString());
        }

        /// <summary>
        /// Forwards to masFields; each call queries the column list again.
        /// </summary>
        private string[] get_masFields(ClientInfo oClientInfo)
        {
            return masFields(oClientInfo);
        }

        /// <summary>
        /// Returns the column names of tdStockSessionPos in query order. The filter 1=0 matches no
        /// row but still delivers the full field list, and the array has one slot per field.
        /// </summary>
        private string[] masFields(ClientInfo oClientInfo)
        {
            Recordset oRs;
            string[] asFields;
            int i = 0;                                // Schlaufenzaehler

            // alle Felder aus der Datenbank holen
            oRs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockSessionPos", "1=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Array mit der richtigen größe dimensionieren
            asFields = new string[oRs.Fields.Count() - 1 + 1];

            // Feldnamen einlesen
            foreach (Field fld in oRs.Fields)
            {
                asFields[i] = fld.Name;
                i = i + 1;
            }
            oRs.Close();
            return asFields;
        }

        /// <summary>
        /// Forwards to masTypes; each call queries the column types again.
        /// </summary>
        private DataTypeFunctions.wfEnumDataTypes[] get_masTypes(ClientInfo oClientInfo)
        {
            return masTypes(oClientInfo);
        }

        /// <summary>
        /// Runs the same zero-row query as masFields and returns each column's data type in the
        /// same order, so index i refers to the same column in both arrays.
        /// </summary>
        private DataTypeFunctions.wfEnumDataTypes[] masTypes(ClientInfo oClientInfo)
        {
            Recordset oRs;
            DataTypeFunctions.wfEnumDataTypes[] asTypes;
            int i = 0;                                // Schlaufenzaehler

            // alle Felder aus der Datenbank holen
            oRs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockSessionPos", "1=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Array mit der richtigen größe dimensionieren
            asTypes = new DataTypeFunctions.wfEnumDataTypes[oRs.Fields.Count() - 1 + 1];

            // Felddatentypen einlesen
            foreach (Field fld in oRs.Fields)
            {
                asTypes[i] = fld.Type;
                i = i + 1;
            }
            oRs.Close();
            return asTypes;
        }

        /// <summary>
        /// Function zum Prüfen,ob die Variantenmenge und die Article Menge gleich sind
        /// </summary>
        /// <remarks>
        /// gilt nur für Artikel mit Varianten und Seriennummern
        /// </remarks>
        /// <param name="oClientInfo">ClientInfo-Objekt</param>
        /// <returns>true -> OK; false -> Fehler</returns>
        public bool bCheckVariantInfo(ClientInfo oClientInfo)
        {
            // Runs the checks a position must pass before booking, in this order: movement type
            // and permission, period lock, quantity and product, source and target warehouses,
            // stock capability, reservation coverage, and the variant or serial definition in
            // ProductInfo. It returns true only through the exits for positions without product,
            // unit or variants, or when the variant quantities add up exactly.
            XmlDocument oXmlDoc;
            Recordset oRs;
            XmlNode oConX;
            string sConX;
            decimal cQuantityXML, cQuantity, cQuantity2;
            string[] asGroups;
            int lGroup, lGroupCount, j;
            bool bHasVariants, bHasSerialNumber;
            string sSQLSt;
            int lProductID;
            string sUnit;
            string sProductInfo;
            decimal cnewQuantity;
            int lSourceWarehouse;
            int lTargetWarehouse;
            int lPosID;
            int lMainParentID;
            string sText;

            // sFunction names the current stage so the catch block can say where an exception
            // happened; for example, a failure while reading a Variant element is reported as
            // "Check Variant Node".
            string sFunction = "";
            try
            {
                sFunction = "Start Check";
                lProductID = oProperties.get_lProp("ProductID");
                sUnit = oProperties.get_sProp("Unit");
                sProductInfo = oProperties.get_sProp("ProductInfo");
                cnewQuantity = oProperties.get_cProp("Quantity");
                lSourceWarehouse = oProperties.get_lProp("SourceWarehouseID");
                lTargetWarehouse = oProperties.get_lProp("TargetWarehouseID");
                lPosID = oProperties.get_lProp("PosID");
                // When the bag lacks a product or unit, all six values are reloaded from the
                // stored row, so the checks also work when the bag holds little more than PosID.
                // The bag itself is not updated with them.
                if (lProductID == 0 || sUnit.bIsNullOrEmpty())
                {
                    lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdStockSessionPos", "PosID= " + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sUnit = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdStockSessionPos", "PosID= " + lPosID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sProductInfo = DataMethods.gsGetDBValue(oClientInfo, "ProductInfo", "tdStockSessionPos", "PosID= " + lPosID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    cnewQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockSessionPos", "PosID= " + lPosID.ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lSourceWarehouse = DataMethods.glGetDBValue(oClientInfo, "SourceWarehouseID", "tdStockSessionPos", "PosID= " + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lTargetWarehouse = DataMethods.glGetDBValue(oClientInfo, "TargetWarehouseID", "tdStockSessionPos", "PosID= " + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                sFunction = "Check general";
                int lMovementType;
                lMovementType = oProperties.get_lProp("MovementType");
                // As in bSave, a zero movement type falls back to the stored row. If it is still 0
                // the check stops, and the user must also have permission on that movement type.
                if (lMovementType == 0)
                    lMovementType = DataMethods.glGetDBValue(oClientInfo, "MovementType", "tdStockSessionPos", "PosID=" + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lMovementType == 0)
                {
                    oClientInfo.oErrors.bAdd(10005, Dictionary.gsTranslate(oClientInfo, "Es wurde keine Bewegungsart angegeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                if (!EntityPermissions.gbGetEntityPermission(oClientInfo, "StockMovementTypes", lMovementType, ""))
                {
                    sText = "Für die Bewegungsart '$1$' haben Sie keine Berechtigungen.";
                    sText = Dictionary.gsTranslate(oClientInfo, sText);
                    sText = StringFunctions.Replace(sText, "$1$", Entities.gsGetEntityDesc(oClientInfo, "StockMovementTypes", lMovementType), true);
                    oClientInfo.oErrors.bAdd(10017, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Prüfen, ob Buchungsdatum in einer gesperrten Periode liegt
                sFunction = "Check Date";
                DateTime dtDate;
                dtDate = oProperties.get_dtProp("MovementDate");
                // A missing movement date counts as today. The date is mapped to its period, and a
                // locked period blocks the booking with error 10018.
                if (dtDate == DataTypeFunctions.dtNull)
                    dtDate = DateTime.Now;

                // Ist die Periode für den Bewegungstyp gesperrt?
                if (Period.gbPeriodLocked(oClientInfo, Period.glDate2Period(oClientInfo, dtDate)))
                {
                    sText = "Die Periode des Buchungsdatums ist gesperrt.";
                    oClientInfo.oErrors.bAdd(10018, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Funktionalität der Bewegungsart abholen
                bool bAddPosition, bTransferWarehouse, bTransferWarehouseDevice, bAddToNegative, bNoEmptySource;
                sFunction = "Check MovementTypes";
                // The movement type supplies five flags and the MovementExclusion text, which is
                // handed to both lock checks below.
                oRs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockMovementTypes", "MovementID=" + lMovementType.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oRs.bIsLocked = false;
                bAddPosition = oRs.get_Fields("AddPosition").bValue;
                bTransferWarehouse = oRs.get_Fields("TransferWarehouse").bValue;
                bTransferWarehouseDevice = oRs.get_Fields("TransferWarehouseDevice").bValue;
                bAddToNegative = oRs.get_Fields("AddToNegative").bValue;
                bNoEmptySource = oRs.get_Fields("NoEmptySource").bValue;
                string sMovementExclusion = oRs.get_Fields("MovementExclusion").sValue;
                oRs.Close();

                // Folgende Prüfungen stehen bei der Ausbuchung nicht im Wege
                // beim Buchen über Events raucht keine Artikelnummer zu sein.

                if (cnewQuantity == 0m)
                {
                    // A zero quantity is accepted only for device transfers and the inventory
                    // register movement type; a missing product is accepted only for device
                    // transfers.
                    if (!bTransferWarehouseDevice && lMovementType != (int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfmtInventoryRegister)
                    {
                        oClientInfo.oErrors.bAdd(10024, Dictionary.gsTranslate(oClientInfo, "Es wurde keine Menge angegeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }
                if (lProductID == 0)
                {
                    if (!bTransferWarehouseDevice)
                    {
                        oClientInfo.oErrors.bAdd(10025, Dictionary.gsTranslate(oClientInfo, "Es wurde kein Artikel angegeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                sFunction = "Check NoEmptySource";
                if (bNoEmptySource)
                {
                    // This test reads SourceWarehouseID from the bag, not the local
                    // lSourceWarehouse that may have been reloaded from the row above.
                    if (moProperties.get_lProp("SourceWarehouseID") == 0)
                    {
                        oClientInfo.oErrors.bAdd(10022, Dictionary.gsTranslate(oClientInfo, "Bei der Bewegungsart muss ein Quelllager angegeben werden."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                // MainDivisionID ermitteln
                int lDivisionNr = oProperties.get_lProp("DivisionNr");
                // The position's division, or the client's default when it is 0, is the division
                // whose access is checked on both warehouses below.
                if (lDivisionNr == 0)
                    lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

                // Wenn über die Bewegungsart ein Hauptlager übergeben wird, 
                // muss die Artikelnummer mitgegeben werden und das Feld auf 0 sein
                sFunction = "Check TargetWarehouse";
                // Same default as in bSave: the product's main warehouse becomes the target, and
                // lVariantID carries the division for the filter (the position's division when the
                // product has DivisionDependency, else 0). The result is stored in the bag and
                // copied to lTargetWarehouse so the target checks below use it.
                if (moProperties.get_lProp("TargetWarehouseID") == 0 && (bAddPosition || bTransferWarehouse || bTransferWarehouseDevice) && !bAddToNegative)
                {
                    int lVariantID = 0;
                    bool bCheckDivision;
                    bCheckDivision = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + moProperties.get_lProp("ProductID").ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (bCheckDivision)
                        lVariantID = lDivisionNr;

                    // der Artikel muss mit Hauptlager angelegt sein
                    string sClause;
                    sClause = "ProductID=" + moProperties.get_lProp("ProductID").ToString() + " AND DivisionNr=" + lVariantID.ToString()
                                + " AND VariantID=0";
                    moProperties.set_Prop("TargetWarehouseID", DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", sClause, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                    lTargetWarehouse = moProperties.get_lProp("TargetWarehouseID");
                    if (moProperties.get_lProp("TargetWarehouseID") == 0)
                    {
                        sText = Dictionary.gsTranslate(oClientInfo, "Bei dem Artikel $1 wurde kein Hauptlager hinterlegt.");
                        sText = StringFunctions.Replace(sText, "$1", Entities.gsGetEntityDesc(oClientInfo, "Products", moProperties.get_lProp("ProductID"), 3), true);
                        oClientInfo.oErrors.bAdd(10021, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                // Prüfungen bei Lagerbewegungen, die eine Artikelnummer enthalten können
                // Umbuchung prüfen
                sFunction = "Check Transfer";
                if (bTransferWarehouse || bTransferWarehouseDevice)
                {
                    // Transfers need two different warehouses; equal IDs, including both being 0,
                    // give error 10006.
                    if (lSourceWarehouse == lTargetWarehouse)
                    {
                        oClientInfo.oErrors.bAdd(10006, Dictionary.gsTranslate(oClientInfo, "Bei einer Umbuchung müssen Quell- und Ziellager unterschiedlich sein."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }
                // UnterLager prüfen
                sFunction = "Check SubWarehouses";
                if (lSourceWarehouse != 0 && lTargetWarehouse != 0)
                {
                    // sWarehouses starts with the source ID, and gGetSubWarehouses adds its
                    // sub-places. Wrapping the list and the target in commas makes the search
                    // match whole IDs only. Example: list "5,8,19" with target 9 searches ",9," in
                    // ",5,8,19," and finds nothing, while target 19 matches and fails with 10006.
                    if (dorrador.BusinessTasks.Stock.StockMovement.StockFunctions.gbWithSubWarehouses(oClientInfo, lProductID, lSourceWarehouse, lMovementType))
                    {
                        string sWarehouses;
                        sWarehouses = DataTypeFunctions.gsCStr(lSourceWarehouse);
                        dorrador.BusinessTasks.Stock.StockMovement.StockFunctions.gGetSubWarehouses(oClientInfo, lSourceWarehouse, ref sWarehouses);
                        if (StringFunctions.InStr(0, "," + sWarehouses + ",", "," + lTargetWarehouse.ToString() + ",") > 0)
                        {
                            oClientInfo.oErrors.bAdd(10006, Dictionary.gsTranslate(oClientInfo, "Bei einer Umbuchung darf das Ziellager kein untergeordneter Stellplatz des Quelllagers sein."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                    }
                }

                // Quelllager überprüfen
                sFunction = "Check WarehouseSource";
                if (lSourceWarehouse != 0)
                {
                    // The main parent of each warehouse is cached in the session under
                    // "Stock"/"MainParentID", so further positions on the same warehouse skip the
                    // database lookup.
                    if (oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lSourceWarehouse)))
                        lMainParentID = oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lSourceWarehouse), 0);
                    else
                    {
                        lMainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lSourceWarehouse.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lSourceWarehouse), lMainParentID);
                    }

                    // A MainParentID of 0 means the warehouse is its own top level, so the checks
                    // below then run on the warehouse itself.
                    if (lMainParentID == 0)
                        lMainParentID = lSourceWarehouse;

                    // Division muss im Lager hinterlegt sein
                    if (!DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouseDivisions", "DivisionID=" + lDivisionNr.ToString() + " AND WarehouseID=" + lMainParentID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        sText = Dictionary.gsTranslate(oClientInfo, "Diese Betriebsstätte hat keinen Zugriff auf das Quelllager '$1'. Bitte prüfen Sie die für dieses Lager zugelassenen Betriebsstätten im Lagerstamm.");
                        sText = StringFunctions.Replace(sText, "$1", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lMainParentID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        oClientInfo.oErrors.bAdd(10007, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // Lagertyp darf nicht gesperrt sein
                    int lWarehouseType;
                    // Division access and the Blocked flag both come from the main parent, so a
                    // blocked or unassigned top-level warehouse stops bookings on all its places.
                    lWarehouseType = DataMethods.glGetDBValue(oClientInfo, "WarehouseType", "tdWarehouses", "WarehouseID=" + lMainParentID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (DataMethods.glGetDBValue(oClientInfo, "Blocked", "tdWarehouseTypes", "WarehouseTypeID=" + lWarehouseType.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
                    {
                        oClientInfo.oErrors.bAdd(10009, Dictionary.gsTranslate(oClientInfo, "Das angegebene Quelllager ist gesperrt."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // Quelllager darf nicht gesperrt sein
                    int lLockID;            // enthält die lock-id mit der Sperre
                    lLockID = 0;
                    // gbLocked reports a lock for this warehouse and product under the movement
                    // type's exclusion and returns the lock's ID by reference. The lock type only
                    // chooses the wording: "inventory" and "warehouse" (matched in lower case) get
                    // their own texts, any other type gets the generic one, and every lock ends
                    // with error 10013.
                    if (StockLock.StockLock.gbLocked(oClientInfo, sMovementExclusion, lSourceWarehouse, lProductID, ref lLockID))
                    {
                        string sLockType;
                        sLockType = "Sperre";
                        if (lLockID != 0)
                        {
                            string sClause;
                            string sMovementExclusion2;
                            // Bei bestimmten Sperren (z.B. Inventur) sollen Buchungen zugelassen werden
                            sClause = "StockLockID=" + lLockID.ToString();
                            sMovementExclusion2 = DataMethods.gsGetDBValue(oClientInfo, "LockType", "tdStockLockInfo", sClause, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            switch (StringFunctions.LCase(sMovementExclusion2) ?? "")
                            {
                                // Inventur
                                case "inventory":
                                    {
                                        sLockType = "Sperre wegen einer Inventur";
                                        break;
                                    }

                                // Lager
                                case "warehouse":
                                    {
                                        sLockType = "Sperre aufgrund des Lagertyps";
                                        break;
                                    }
                            }
                        }
                        sLockType = Dictionary.gsTranslate(oClientInfo, sLockType);
                        sText = Dictionary.gsTranslate(oClientInfo, "Der Artikel ($1$) kann von dem angegebenen Quelllager ($2$) nicht gebucht werden ($3$).");
                        sText = StringFunctions.Replace(sText, "$1$", DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        sText = StringFunctions.Replace(sText, "$2$", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lSourceWarehouse.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        sText = StringFunctions.Replace(sText, "$3$", sLockType, true);
                        oClientInfo.oErrors.bAdd(10013, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                // Zieltlager überprüfen
                sFunction = "Check WarehouseTarget";
                if (lTargetWarehouse != 0)
                {
                    // The target uses the same session cache as the source, so a warehouse looked
                    // up as a source is already cached when it is checked as a target.
                    if (oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lTargetWarehouse)))
                        lMainParentID = oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lTargetWarehouse), 0);
                    else
                    {
                        lMainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lTargetWarehouse.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(lTargetWarehouse), lMainParentID);
                    }

                    if (lMainParentID == 0)
                        lMainParentID = lTargetWarehouse;

                    // Division muss im Lager hinterlegt sein
                    if (!DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouseDivisions", "DivisionID=" + lDivisionNr.ToString() + " AND WarehouseID=" + lMainParentID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        sText = Dictionary.gsTranslate(oClientInfo, "Diese Betriebsstätte hat keinen Zugriff auf das Ziellager '$1'. Bitte prüfen Sie die für dieses Lager zugelassenen Betriebsstätten im Lagerstamm.");
                        sText = StringFunctions.Replace(sText, "$1", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lMainParentID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        oClientInfo.oErrors.bAdd(10008, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // Lagertyp darf nicht gesperrt sein
                    int lWarehouseType;
                    lWarehouseType = DataMethods.glGetDBValue(oClientInfo, "WarehouseType", "tdWarehouses", "WarehouseID=" + lMainParentID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (DataMethods.glGetDBValue(oClientInfo, "Blocked", "tdWarehouseTypes", "WarehouseTypeID=" + lWarehouseType.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
                    {
                        oClientInfo.oErrors.bAdd(10014, Dictionary.gsTranslate(oClientInfo, "Das angegebene Ziellager ist gesperrt."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // Ziellager muss de.Buchbar sein
                    lWarehouseType = DataMethods.glGetDBValue(oClientInfo, "WarehouseType", "tdWarehouses", "WarehouseID=" + lTargetWarehouse.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Unlike the Blocked test, HasStocks is read from the type of the target
                    // warehouse itself, not its main parent; a type with HasStocks 0 cannot
                    // receive stock.
                    if (DataMethods.glGetDBValue(oClientInfo, "HasStocks", "tdWarehouseTypes", "WarehouseTypeID=" + lWarehouseType.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                    {
                        oClientInfo.oErrors.bAdd(10011, Dictionary.gsTranslate(oClientInfo, "Das angegebene Ziellager kann nicht bebucht werden."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // Zielplatz darf nicht gesperrt sein
                    // Evtl. hinterlegte Sperren auf dem Platz beachten
                    int lLockID = 0;
                    // Same lock handling as for the source, ending with error 10012.
                    if (StockLock.StockLock.gbLocked(oClientInfo, sMovementExclusion, lTargetWarehouse, lProductID, ref lLockID))
                    {
                        string sLockType;
                        sLockType = "Sperre";
                        if (lLockID != 0)
                        {
                            string sClause;
                            string sMovementExclusion2;
                            // Bei bestimmten Sperren (z.B. Inventur) sollen Buchungen zugelassen werden
                            sClause = "StockLockID=" + lLockID.ToString();
                            sMovementExclusion2 = DataMethods.gsGetDBValue(oClientInfo, "LockType", "tdStockLockInfo", sClause, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            switch (StringFunctions.LCase(sMovementExclusion2) ?? "")
                            {
                                // Inventur
                                case "inventory":
                                    {
                                        sLockType = "Sperre wegen einer Inventur";
                                        break;
                                    }

                                // Lager
                                case "warehouse":
                                    {
                                        sLockType = "Sperre aufgrund des Lagertyps";
                                        break;
                                    }
                            }
                        }
                        sLockType = Dictionary.gsTranslate(oClientInfo, sLockType);
                        sText = Dictionary.gsTranslate(oClientInfo, "Der Artikel ($1$) kann auf das angegebene Ziellager ($2$) nicht gebucht werden ($3$).");
                        sText = StringFunctions.Replace(sText, "$1$", DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        sText = StringFunctions.Replace(sText, "$2$", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lTargetWarehouse.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                        sText = StringFunctions.Replace(sText, "$3$", sLockType, true);
                        oClientInfo.oErrors.bAdd(10012, sText, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                // Prüfung, ob der Artikel lagerfähig ist
                bool bIsStock;
                // The product type's IsStock flag defaults to true when the join finds no row, so
                // only an explicit non-stock type fails with 10001.
                bIsStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes as pt inner join tdProducts as p on pt.ProductTypeID=p.ProductType", "ProductID=" + lProductID.ToString(), true, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!bIsStock)
                {
                    oClientInfo.oErrors.bAdd(10001, Dictionary.gsTranslate(oClientInfo, "Dieser Artikel ist nicht lagerfähig."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                // Stock-adding movements never keep a reservation link. Zeroing ReservationPosID
                // in the bag skips the reservation check here and the reservation update in
                // bProcess.
                if (bAddPosition)
                    moProperties.set_Prop("ReservationPosID", 0);
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "UseReservation", false))
                {
                    sFunction = "Check reservation";
                    // For a linked reservation, the position must name a product, and it must be
                    // the product of the reservation position. The three quantities are read
                    // before any re-assignment.
                    if (moProperties.get_lProp("ReservationPosID") != 0)
                    {
                        var oReservationPos = new dorrador.BusinessTasks.Stock.StockReservation.ReservationPosition();
                        oReservationPos.bLoad(oClientInfo, moProperties.get_lProp("ReservationPosID"));
                        var lResProductID = oReservationPos.oMember.get_lProp("ProductID");
                        decimal cAssignedAndNotRemoved = oReservationPos.cQuantityAssignedAndNotRemoved(oClientInfo);
                        decimal cAssigned = oReservationPos.cQuantityAssigned(oClientInfo);
                        decimal cQuantityRemoved = oReservationPos.cQuantityRemoved(oClientInfo);
                        if (lProductID == 0)
                        {
                            oClientInfo.oErrors.bAdd(10035, Dictionary.gsTranslate(oClientInfo, "Sie haben keinen Artikel zu dieser Reservierungsbuchung gewählt."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }

                        if (lResProductID != lProductID)
                        {
                            oClientInfo.oErrors.bAdd(10030, Dictionary.gsTranslate(oClientInfo, "Der Artikel stimmt nicht mit der Reservierungsposition überein."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                        // cOldQuantity is the quantity already stored for this PosID, defaulting
                        // to 0, so cnewQuantity - cOldQuantity is the extra amount this booking
                        // adds. If that exceeds what is assigned and not yet removed, or a variant
                        // definition is given, the reservation is re-assigned from the source
                        // warehouse for the new quantity plus what was already removed.
                        decimal cOldQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockSessionPos", "PosID= " + lPosID.ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (!bAddPosition && (cnewQuantity - cOldQuantity > cAssignedAndNotRemoved || sProductInfo.bIsNotNullOrEmpty()))
                        {
                            if (!dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gbAssignReservation(oClientInfo, moProperties.get_lProp("ReservationPosID"), lSourceWarehouse, 0, sProductInfo, cnewQuantity + cQuantityRemoved, true, true, lMovementType))
                            {
                                oClientInfo.oErrors.bAdd(10033, Dictionary.gsTranslate(oClientInfo, "Folgender Fehler ist beim automatischen Setzen der Reservierung aufgetreten:") + oClientInfo.oErrors.sErrText(), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                            else
                            {
                                // The reservation is reloaded to see the new assignment. Example:
                                // base 10, removed 4, new 5, old 2 gives 4 + 3 = 7, within 10, so
                                // the else branch needs at least 3 assigned and not removed. With
                                // removed 9 the sum is 12, and the error appears only while the
                                // base quantity is above the assigned-and-not-removed amount.
                                oReservationPos = new dorrador.BusinessTasks.Stock.StockReservation.ReservationPosition();
                                oReservationPos.bLoad(oClientInfo, moProperties.get_lProp("ReservationPosID"));
                                decimal cBaseQuantity = oReservationPos.oMember.get_cProp("BaseQuantity");
                                cAssignedAndNotRemoved = oReservationPos.cQuantityAssignedAndNotRemoved(oClientInfo);
                                cAssigned = oReservationPos.cQuantityAssigned(oClientInfo);
                                if (cBaseQuantity < oReservationPos.cQuantityRemoved(oClientInfo) + cnewQuantity - cOldQuantity)
                                {
                                    if (oReservationPos.oMember.get_cProp("BaseQuantity") > cAssignedAndNotRemoved)
                                    {
                                        oClientInfo.oErrors.bAdd(10034, Dictionary.gsTranslate(oClientInfo, "Für den Artikel wurde nicht ausreichend zugeordnet."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                        return false;
                                    }
                                }
                                else if (cnewQuantity - cOldQuantity > cAssignedAndNotRemoved)
                                {
                                    oClientInfo.oErrors.bAdd(10034, Dictionary.gsTranslate(oClientInfo, "Für den Artikel wurde nicht ausreichend zugeordnet."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                            }
                        }
                    }
                }

                sFunction = "Check Product";
                // Positions without a product or unit pass here; only those with both go on to the
                // variant and serial checks.
                if (lProductID == 0 || sUnit.bIsNullOrEmpty())
                {
                    return true;
                }
                sFunction = "Check Variant/Serialnumber";
                // The two sub-selects count the product's dimensions and its dimensions whose type
                // is a serial number (IsSerialNumber=-1), and the counts are read as flags.
                // Products without dimensions return true below.
                sSQLSt = "Select";
                sSQLSt += " BaseUnit, BaseDecimals,";
                sSQLSt += " HasVariants = (Select Count(*) from tdProductDimensions as pd where pd.ProductID=p.ProductID),";
                sSQLSt += " HasSerialNumbers = (Select Count(*) from tdProductDimensions";
                sSQLSt += "                 INNER JOIN tdDimensions";
                sSQLSt += "                     INNER JOIN tdDimensionTypes";
                sSQLSt += "                         ON tdDimensions.DimensionType=tdDimensionTypes.DimensionTypeID AND IsSerialNumber=-1";
                sSQLSt += "                     ON tdProductDimensions.DimensionID=tdDimensions.DimensionID";
                sSQLSt += "                 where tdProductDimensions.ProductID=p.ProductID )";
                sSQLSt += " From tdProducts as p";
                sSQLSt = sSQLSt + " Where ProductID = " + lProductID.ToString();
                oRs = DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sSQLSt);
                bHasVariants = oRs.get_Fields("HasVariants").bValue;
                bHasSerialNumber = oRs.get_Fields("HasSerialNumbers").bValue;
                oRs.Close();

                // Prüfung von Varianten
                if (bHasVariants)
                {
                    // wenn keine Varianteninformationen übergeben wurden => Fehler
                    if (sProductInfo.bIsNullOrEmpty())
                    {
                        // A product with variants needs a variant/batch definition in ProductInfo;
                        // an empty one stops with 10015.
                        oClientInfo.oErrors.bAdd(10015, Dictionary.gsTranslate(oClientInfo, "Es wurde keine Varianten-/Chargendefinition übergeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    oXmlDoc = new XmlDocument();
                    // Text that does not parse fails with 10016 and the parser's reason; a
                    // document that parses but gives empty text fails with 10009.
                    if (!oXmlDoc.loadXML(sProductInfo))
                    {
                        // lt. API dann einen anderen Fehler
                        oClientInfo.oErrors.bAdd(10016, Dictionary.gsTranslate(oClientInfo, "Fehler beim Einlesen der Varianten-/Chargeninformation: ") + oXmlDoc.parseError.reason, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;

                    }
                    sFunction = "Check Variant Detail";
                    // korrekte Informationen keine, dann Fehler
                    if (oXmlDoc.xml.bIsNullOrEmpty())
                    {
                        oClientInfo.oErrors.bAdd(10009, Dictionary.gsTranslate(oClientInfo, "Es wurde keine gültige Varianten-/Chargendefinition übergeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    // die Gesamtmenge holen
                    sFunction = "Check Variant Quantity";
                    // Gesamtmenge einlesen
                    sConX = oXmlDoc.selectSingleNode("//QuantitySelected").text;
                    // QuantitySelected is compared in its raw form with the position quantity, but
                    // cQuantity holds it in base units so that each variant's base quantity can be
                    // subtracted. Example: QuantitySelected 3 with variants of 2 and 1 leaves 0
                    // and the method returns true; variants of 2 and 2 leave -1 and it returns
                    // false.
                    cQuantity = mcConvertToBase(oClientInfo, DataTypeFunctions.gcCCur(sConX), sUnit, lProductID);
                    // mit Menge in der Position vergleichen
                    if (cnewQuantity != DataTypeFunctions.gcCCur(sConX))
                    {
                        oClientInfo.oErrors.bAdd(10002, Dictionary.gsTranslate(oClientInfo, "Die Varianten-/Chargendefinition ist nicht vollständig"), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    // Prüfung der einzelnen Variantenpositionen durchlaufen

                    foreach (XmlNode oConX2 in oXmlDoc.selectNodes("//Variant"))
                    {
                        sFunction = "Check Variant Node";
                        int lVariantID;
                        lVariantID = DataTypeFunctions.glCInt(oConX2.selectSingleNode("VariantID").text);
                        // For a real variant, the combination must not contain a dimension that
                        // the product lacks (10032, dimensions changed). Unless
                        // SkipCheckVariantDimensions is set, every non-serial dimension of the
                        // product must also appear in the combination. A VariantID of 0 skips both
                        // tests.
                        if (lVariantID != 0)
                        {
                            string sSQL;
                            bool test;
                            sSQL = "VariantID=" + lVariantID.ToString();
                            sSQL = sSQL.gsClauseAnd("NOT EXISTS ( SELECT DimensionID FROM tdProductDimensions pd WHERE ProductID=" + lProductID.ToString() + " AND pd.DimensionID=tdDimensionCombinations.DimensionID )");
                            test = DataMethods.gbDBExists(oClientInfo, "DimensionID", "tdDimensionCombinations", sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (test)
                            {
                                // Varianten prüfen (wenn alle Dimensionen(!) angegeben wurden)
                                oClientInfo.oErrors.bAdd(10032, Dictionary.gsTranslate(oClientInfo, "Die Dimensionen haben sich geändert."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                            if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "SkipCheckVariantDimensions", false))
                            {
                                sSQL = "ProductID=" + lProductID.ToString() + " AND dt.IsSerialNumber=0";
                                sSQL = sSQL.gsClauseAnd("NOT EXISTS ( SELECT DimensionID FROM tdDimensionCombinations dc WHERE VariantID=" + lVariantID.ToString() + " AND dc.DimensionID=pd.DimensionID)");
                                test = DataMethods.gbDBExists(oClientInfo, "pd.DimensionID", "tdProductDimensions pd " + " INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID" + " INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                if (test)
                                {
                                    // Varianten prüfen (wenn alle Dimensionen(!) angegeben wurden)
                                    oClientInfo.oErrors.bAdd(10032, Dictionary.gsTranslate(oClientInfo, "Die Variantendimensionen sind nicht vollständig angegeben."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                            }
                        }

                        // Menge holen
                        sConX = oConX2.selectSingleNode("Quantity").text;
                        // Each variant quantity is converted to base units before it is
                        // subtracted; negative variant quantities stop with 10023.
                        cQuantity2 = mcConvertToBase(oClientInfo, DataTypeFunctions.gcCCur(sConX), sUnit, lProductID);
                        // Menge abziehen
                        cQuantity = cQuantity - cQuantity2;
                        if (cQuantity2 < 0m)
                        {
                            oClientInfo.oErrors.bAdd(10023, Dictionary.gsTranslate(oClientInfo, "Negative Variantenmengen sind nicht zulässig"), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                        XmlNode oConX3;
                        sConX = "";
                        // IdentGroups is an optional ";"-separated list. Only positive entries are
                        // counted, but every entry must exist as an ident group of this product's
                        // serial numbers, or the check fails with 10031. Example: "15;16" gives a
                        // count of 2.
                        oConX3 = oConX2.selectSingleNode("IdentGroups");
                        if (oConX3 != null)
                            sConX = oConX3.text;
                        // wenn keine Gruppen angegeben sind => Variante aber keine Seriennummer
                        if (sConX.bIsNullOrEmpty())
                        {
                            lGroupCount = 0;
                        }
                        else
                        {
                            // Gruppen einlesen
                            asGroups = StringFunctions.Split(sConX, ";");

                            lGroupCount = 0;
                            var loopTo1 = BasicFunctions.UBound(asGroups);
                            for (j = 0; j <= loopTo1; j++)
                            {
                                // wenn korrekte Seriennummer dann hochzählen
                                if (DataTypeFunctions.glCInt(asGroups[j]) > 0)
                                    lGroupCount = lGroupCount + 1;

                                // prüfen, ob die Gruppe existiert
                                if (!DataMethods.gbDBExists(oClientInfo, "tdSerialNumbers.ProductID", "tdSerialNumbers inner join tdProductDimensions on tdSerialNumbers.DimensionID=tdProductDimensions.DimensionID and tdSerialNumbers.ProductID = tdProductDimensions.ProductID", "tdSerialNumbers.ProductID=" + lProductID.ToString() + " AND IdentGroup=" + DataTypeFunctions.glCInt(asGroups[j]).ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                                {
                                    oClientInfo.oErrors.bAdd(10031, Dictionary.gsTranslate(oClientInfo, "Die Seriennummerndimensionen haben sich geändert."), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }

                            }
                        }

                        sFunction = "Check Variant Serialnumber";
                        // With serial numbers, each unit of a variant needs one positive group, so
                        // a quantity of 2 needs two groups such as "15;16". Without serial
                        // numbers, any positive group makes the method return false without an
                        // error entry.
                        if (bHasSerialNumber)
                        {
                            // wenn Anzahl der gefundenen Gruppen <> Varianten-Menge dann Fehler
                            if (lGroupCount != cQuantity2)
                            {
                                oClientInfo.oErrors.bAdd(10003, Dictionary.gsTranslate(oClientInfo, "Variantendefinition ist nicht korrekt"), Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                        }
                        else if (lGroupCount > 0)   // wenn Info zu Seriennummer kommt, war es keine
                        {
                            return false;
                        }
                    }
                    // Only an exact zero remainder passes; any leftover, positive or negative,
                    // falls through to the final false.
                    if (cQuantity == 0m)
                        return true;
                }
                else
                    return true;
            }
            catch (Exception exc)
            {
                // The stage name goes into the error text, and the message is also written to the
                // system event log.
                oClientInfo.oErrors.bAdd(10010, Dictionary.gsTranslate(oClientInfo, "Fehler bei Variantenprüfung (" + sFunction + ")- ") + exc.Message, Dictionary.gsTranslate(oClientInfo, "Lagerprüfung"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                oClientInfo.LogSysEvent("Fehler bei Variantenprüfung - " + exc.Message);
                return false;
            }
            // Reached when the base quantities do not add up to zero; no error entry is added for
            // this case.
            return false;
        }

        /// <summary>
        /// Converts a quantity given in sUnit to the product's base unit. A failed conversion
        /// returns 0, so in the variant sums it takes nothing off.
        /// </summary>
        private decimal mcConvertToBase(ClientInfo oClientInfo, decimal cQuantity, string sUnit, int lProductID)
        {
            decimal cQuantityConv;
            cQuantityConv = default;
            if (!dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, ref cQuantityConv))
            {
                return 0m;
            }
            return cQuantityConv;
        }

        /// <summary>
        /// For removing or transfer movement types, sets the position's price to the
        /// quantity-weighted average price of its journal rows with a removed quantity. Example: 2
        /// at 10 and 3 at 20 give (20 + 60) / 5 = 16. The value is converted using the position's
        /// unit and product, then written to the row and the bag.
        /// </summary>
        private bool mbUpdatePrice(ClientInfo oClientInfo)
        {
            int lPosID = oProperties.get_lProp("PosID");
            // The movement type flags are read through a join on the stored row, so the position
            // must already be saved; the reads use NOLOCK hints.
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo,
                "smt.RemovePosition, smt.TransferWarehouse, ssp.Unit, ssp.ProductID",
                "tdStockSessionPos ssp  WITH (NOLOCK)  inner join tdStockMovementTypes smt WITH (NOLOCK) on ssp.MovementType =smt.MovementID",
                "PosID=" + lPosID.ToString());
            bool bRemove = oRs["RemovePosition"].bValue;
            bool bTransferWarehouse = oRs["TransferWarehouse"].bValue;
            // Other movement types leave the price unchanged, and the method returns true whenever
            // it completes.
            if (bRemove | bTransferWarehouse)
            {
                Decimal cPrice = DataMethods.gcGetDBValue(oClientInfo, "sum(sm.QuantityRemoved * sm.Price) / sum(sm.QuantityRemoved)",
                    "tdStockJournalMain sm  WITH (NOLOCK)  inner join tdStockSessionPos ssp  WITH (NOLOCK) on ssp.PosID = sm.PosID",
                    "sm.PosID = " + lPosID.ToString() + " and QuantityRemoved > 0",
                    0M);
                string sPackSizePrefix = "";
                Decimal cFactor = 0;
                int lPackingTypeID = 0;
                ProductUnit.gbConvertToBaseUnit(oClientInfo, cPrice, oRs["Unit"].sValue, oRs["ProductID"].lValue,
                                         ref cPrice, ref sPackSizePrefix, ref cFactor, ref lPackingTypeID, true);
                DataMethods2.glDBUpdate(oClientInfo, "tdStockSessionPos", "Price=" + DataTypeFunctions.Str(cPrice), "PosID=" + lPosID.ToString());
                oProperties.set_Prop("Price", cPrice);
            }
            return true;
        }

        /// <summary>
        ///  Funktion zum Prüfen einer Session/Position in der Stock-Session
        /// </summary>
        /// <param name="oclientinfo">ClientInfo-Objekt</param>
        /// <param name="lPosID">PositionsNr</param>
        /// <returns>true -> OK, false -> Fehler</returns>
        public bool gbCheckSessionPos(ClientInfo oclientinfo, int lPosID)
        {
            // Returns true without reading its arguments.
            return true;
        }

        public bool mbClear()
        {
            // Empties the bag, creating it first if needed; bInit and bInitrs call this before
            // they fill it.
            moProperties.gbClear();
            return true;
        }

        // Löschen der Object-Variablen

        private void Class_Terminate_Renamed()
        {
            // Dropping both references makes the next property access create a new empty bag and a
            // new movement object.
            moPropertiesInt = null;
            moStockMainInt = null;
        }
    }
}
