/*
 * Represents one stored component position (a tdComponentPos row) as a dynamic property bag plus
 * an ordered list of child entries, and loads, serialises and saves it. gbNew or gbInitFromXML
 * fill the properties, gbLoadSub reads a subtree from the database depth-first, and sXml renders
 * the properties, optionally with children, as XML. gbSave derives defaults, raises a before event
 * that can veto or change flags, then inserts or updates the row, writes change history and can
 * recurse into child positions before raising an after event. msXMLLoadValues holds the XML of the
 * last loaded or saved state. The update path diffs the current XML against it, so it must match
 * what is stored.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Base.Updates.General;

namespace dorrador.BusinessTasks.Manufacturing.Components {
    public class ComponentPos {
        /// <summary>
        /// Created on first access through oMember; maps column names to values, and sXml writes
        /// them in enumeration order.
        /// </summary>
        DynamicObject moDynamic;
        /// <summary>
        /// Created on first access through Positions; holds child ComponentPos objects and, after
        /// gbLoadSub, referenced Component objects.
        /// </summary>
        ComponentPositions moPositions;
        /// <summary>
        /// Snapshot of sXml() without children, taken after gbLoadSub and after a successful
        /// gbSave; gbSave's update path compares it with the current XML so that only changed
        /// fields are written.
        /// </summary>
        public string msXMLLoadValues;

        public DynamicObject oMember {
            get {
                if (moDynamic == null) {
                    moDynamic = new DynamicObject();
                }
                return moDynamic;
            }
        }
        /// <summary>
        /// Clears properties and children, sets only the type, and sets the snapshot to an empty
        /// root element. ComponentPosID stays 0, so a later gbSave takes the insert path.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo, int lPosType) {
            mbClear();
            oMember.set_Prop("ComponentPosTypeID", lPosType);
            msXMLLoadValues = "<tdComponentPos></tdComponentPos>";
            return true;
        }
        /// <summary>
        /// Each direct child element of the root becomes a property named after the element, with
        /// the element's text as its value. On a parse error the reason is logged and false is
        /// returned, leaving the properties cleared; the snapshot is not touched in either case.
        /// </summary>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlComponentPos) {
            mbClear();
            XmlDocument loNode = new XmlDocument();
            if (!loNode.loadXML(sXmlComponentPos)) {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "Component:gbInitFromXml " + loNode.parseError.reason + StringFunctions.vbCrLf());
                return false;
            }

            XmlNode loMembers = loNode.documentElement;
            string lsMember;
            foreach (XmlNode loMember in loMembers.childNodes()) {
                lsMember = loMember.nodeName;
                oMember.set_Prop(lsMember,loMember.text);
            }
            return true;
        }
        /// <summary>
        /// Every property becomes one element holding its value converted to a string and
        /// XML-encoded; a null value gives an empty element. With bWithPositions, each child's own
        /// XML, including its children, is nested inside this root element.
        /// </summary>
        public string sXml(bool bWithPositions = false) {
            FastString loXmlComponentPos = new FastString();
            loXmlComponentPos.bAppend("<tdComponentPos>" + StringFunctions.vbCrLf());
            foreach (DynamicObjectProperty oMemberProp in oMember) {
                loXmlComponentPos.bAppend("<" + oMemberProp.sName + ">" + XmlFunctions.gsXMLEncode(System.Convert.ToString(oMemberProp.vntValue))+ "</" + oMemberProp.sName + ">" + StringFunctions.vbCrLf());
            }
            if (bWithPositions) {
                foreach (object loPosition in Positions) {
                    // Children are told apart by simple class name, because Positions holds both
                    // ComponentPos and Component entries.
                    if (loPosition.GetType().Name == "Component") {
                        loXmlComponentPos.bAppend(((Component)loPosition).sXml(bWithPositions));
                    } else {
                        loXmlComponentPos.bAppend(((ComponentPos)loPosition).sXml(bWithPositions));
                    }
                }
            }
            loXmlComponentPos.bAppend("</tdComponentPos>" + StringFunctions.vbCrLf());
            return loXmlComponentPos.sString;
        }
        /// <summary>
        /// Reads the rows with the given ComponentID and ParentID ordered by PosIndex and builds
        /// one child per row. Each child recurses with its own ComponentPosID as the new parent, so
        /// the whole subtree loads depth-first. A failing property init stops with false;
        /// exceptions are logged and rethrown. At the end the snapshot is refreshed.
        /// </summary>
        public bool gbLoadSub(ClientInfo oClientInfo, int lComponentID, int lParentID) {
            try {
                Recordset orsComponentPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ParentID=" + lParentID.ToString() + " AND ComponentID=" + lComponentID.ToString(), "", "PosIndex", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!orsComponentPos.EOF) {
                    // Type 1 rows with a fixed reference are resolved to the component whose
                    // ProductID and VersionID match the row's reference keys. This level's list
                    // receives that Component, not the position object built for the row; the
                    // position keeps the Component as its own child.
                    if (orsComponentPos.get_Fields("ReferenceIsFixed").bValue && orsComponentPos.get_Fields("ComponentPosTypeID").lValue == 1) {
                        int liRefComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" + orsComponentPos.get_Fields("ReferenceKeyID").lValue.ToString() + " AND VersionID=" + orsComponentPos.get_Fields("ReferenceKeyVersionID").lValue.ToString(), 0);
                        ComponentPos oComponentPos = new ComponentPos(); 
                        if (!DynamicObjectTools.gbInit(oComponentPos.oMember, orsComponentPos)) {
                            return false;
                        }
                        if (!oComponentPos.gbLoadSub(oClientInfo, lComponentID, orsComponentPos.get_Fields("ComponentPosID").lValue)) {
                            return false;
                        }
                        Component oRefComponent = new Component();
                        oRefComponent.gbLoad(oClientInfo, liRefComponentID, true);
                        // Carries the row's BaseQuantity onto the referenced component.
                        oRefComponent.oMember.set_Prop("RefPosBaseQuantity", orsComponentPos.get_Fields("BaseQuantity").cValue);
                        //wenn Stückliste aufgelöst wird, dann müssen die
                        //einzelnen Positionen referenziert werden
                        oComponentPos.Positions.bAddComp(oRefComponent);
                        Positions.bAddComp(oRefComponent);
                    } else {
                        ComponentPos oComponentPos = new ComponentPos();
                        //Die Position & Dynamic_Object initialisieren
                        if (!DynamicObjectTools.gbInit(oComponentPos.oMember, orsComponentPos)) {
                            return false;
                        }
                        //Die Sub-Positionen setzen
                        if (!oComponentPos.gbLoadSub(oClientInfo, lComponentID, orsComponentPos.get_Fields("ComponentPosID").lValue)) {
                            return false;
                        }
                        Positions.bAdd(oComponentPos);
                    }
                    orsComponentPos.MoveNext();
                }
                msXMLLoadValues = this.sXml();
                return true;
            } catch (Exception Exception) {
                oClientInfo.LogSysEvent("Fehler beim gbLoadSub ComponentPos:" + Exception.Message);
                throw Exception;
            }
        }

        public int lComponentID {
            get {
                return oMember.get_lProp("ComponentID", 0);
            }
        }
        public int lComponentPosID {
            get {
                return oMember.get_lProp("ComponentPosID", 0);
            }
        }



        public ComponentPositions Positions {
            get {
                if (moPositions == null) {
                    moPositions = new ComponentPositions();
                }
                return moPositions;
            }
        }

        public bool gbSave(ClientInfo oClientInfo, long lComponentID, long lParentID = -1, bool bWithPositions = false, bool bDissolve = true) {
            
            string lsSQL;
            int llComponentPosID;
            string lsTableDefXml;
            string lsTableDefFields = "";
            string lsTableDefValues = "";
            string lsTableDefErrors = "";
            string lsUnit = "";
            bool lbReferenceIsFixed;
            int liRefComponentID;
            decimal lcNewBaseQuantity;
            lcNewBaseQuantity = 0;
            int llNewParentID = 0;

            //Return-Value:
            bool lbRetVal = true;

            //ggf. Position vor eine andere Position setzen
            if (oMember.get_bProp("InsertBeforePosID")) {
                // InsertBeforePosID means ParentID holds the position to insert in front of. The
                // new row takes that position's parent and PosIndex, and after the insert that
                // position is moved under the new row with PosIndex 1. Example: position 42 has
                // ParentID 7 and PosIndex 3. The new row gets ParentID 7 and PosIndex 3, and row
                // 42 gets ParentID set to the new ID and PosIndex 1.
                llNewParentID = oMember.get_lProp("ParentID", 0);
                //Neue Parent_ID holen (ParentID ist in diesem Fall die ID der Position vor die die neue Position eingefügt werden soll)
                lParentID = DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdComponentPos", "ComponentPosID=" + llNewParentID.ToString());
                //Neuen Index holen
                oMember.set_Prop("PosIndex", DataMethods.glGetDBValue(oClientInfo, "PosIndex", "tdComponentPos", "ComponentPosID=" + llNewParentID.ToString()));
            }

            // ComponentID is always taken from the argument, overriding any loaded value.
            oMember.set_Prop("ComponentID", lComponentID);
            //Relation zur Stückliste und dem Vater prüfen
            if (lParentID != -1) {
                // Any other value than -1 wins. For -1, the stored ParentID property is read back
                // so the SQL and the events use it.
                oMember.set_Prop("ParentID", lParentID);
            }
            else {
                lParentID = oMember.get_lProp("ParentID", 0);
            }
            //ggf. default-Fremdfertigung

            if (oMember.get_lProp("ExternalProduction", 0) == 0) {
                // A value of 0 counts as unset and is replaced by the default for this position
                // type.
                oMember.set_Prop("ExternalProduction", Functions.glGetDefaultComponentExternalProductionPosType(oClientInfo, oMember.get_lProp("ComponentPosTypeID", 0)));
            }
            //Nachkommastelle intelligent ermitteln
            if (oMember.get_lProp("ComponentPosDecimals", 0) == -1) {
                // A decimals value of -1 means it must be derived. For type 2 it comes from the
                // referenced product: BaseDecimals when the position unit equals the product's
                // BaseUnit, otherwise UnitDecimals from tdProductUnits for that product and unit.
                // Any other type gets 0.
                if (oMember.get_lProp("ComponentPosTypeID", 0) == 2) {
                    //der Artikel muss ermittelt werden
                    lsUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMember.get_lProp("ReferenceKeyID", 0).ToString(), "");
                    //die Bestimmung der Nachkommastelle erfolgt im wesentlichen aus der Einheit (komplett bestimmt sich diese aber aus einheit+produkt)
                    if (lsUnit == oMember.get_sProp("ComponentPosUnit", "")) {
                        //Besonderheit: Grundeinheit == Positionseinheit, dann nehmen wir die Nachkommastelle aus der Grundeinheit
                        oMember.set_Prop("ComponentPosDecimals", DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + oMember.get_lProp("ReferenceKeyID").ToString()));
                    }
                    else {
                        //ansonsten müssen wir diese aus tdProductUnits holen
                        oMember.set_Prop("ComponentPosDecimals", DataMethods.glGetDBValue(oClientInfo, "UnitDecimals", "tdProductUnits", "ProductID=" + oMember.get_lProp("ReferenceKeyID", 0).ToString() + " AND Unit=" + DataTools.gsStr2Sql(oMember.get_sProp("ComponentPosUnit", ""))));
                    }
                }
                else {
                    oMember.set_Prop("ComponentPosDecimals", 0);
                }
            }
            try {
                //Template holen
                lsTableDefXml = oClientInfo.sAppPath + "\\ie50\\manufacturing\\basedata\\components\\tablecomponentPos.xml";

                //Basismenge ermitteln
                if (oMember.get_lProp("ComponentPosTypeID", 0) == 2) {
                    //Artikel müssen berechnen
                    oMember.set_Prop("BaseUnit", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMember.get_lProp("ReferenceKeyID", 0).ToString(), ""));
                    // For type 2, Quantity is converted from the position unit into the product's
                    // base unit. lcNewBaseQuantity starts at 0, so BaseQuantity becomes 0 unless
                    // the conversion writes it.
                    oMember.set_Prop("BaseDecimals", DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + oMember.get_lProp("ReferenceKeyID", 0).ToString()));
                    ProductUnit.gbConvertToBaseUnit(oClientInfo, oMember.get_cProp("Quantity", new decimal()), oMember.get_sProp("ComponentPosUnit", ""), oMember.get_lProp("ReferenceKeyID", 0), ref lcNewBaseQuantity);
                    oMember.set_Prop("BaseQuantity", lcNewBaseQuantity);
                }
                else {
                    //Artikel sind ausnahmslos schon in ihrer Basismengen erfasst
                    oMember.set_Prop("BaseUnit", oMember.get_sProp("ComponentPosUnit", ""));
                    // For every other type the base fields simply mirror the position's unit,
                    // decimals and quantity.
                    oMember.set_Prop("BaseDecimals", oMember.get_lProp("ComponentPosDecimals", 0));
                    oMember.set_Prop("BaseQuantity", oMember.get_cProp("Quantity", 0));
                }
                // The before event receives this position and the save flags. A handler may veto
                // it with an error text, or change Dissolve and WithPositions, which are read back
                // below.
                DynamicObject loXEvent = new DynamicObject();
                string lsError = "";
                loXEvent.set_Prop("ComponentID", lComponentID);
                loXEvent.set_Prop("ComponentPos", this);
                loXEvent.set_Prop("WithPositions", bWithPositions);
                loXEvent.set_Prop("Dissolve", bDissolve);
                loXEvent.set_Prop("ParentID", lParentID);
                // A veto records the error and returns false before anything is written; the
                // snapshot stays unchanged.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ComponentPos", "Save", DataTypeFunctions.gsCStr(lComponentPosID), loXEvent, ref lsError)) {
                    oClientInfo.oErrors.bAdd(lsError);
                    return false;
                }
                // Flags that a handler removed read as false.
                bDissolve = loXEvent.get_bProp("Dissolve", false);
                bWithPositions = loXEvent.get_bProp("WithPositions", false);

                // An ID of 0 means the row is not stored yet, so a new row is inserted.
                if (lComponentPosID == 0) {
                    if (oMember.get_lProp("PosIndex", 0) == 0) {
                        // A missing PosIndex becomes one more than the count of siblings with the
                        // same ComponentID and ParentID. Example: 4 siblings gives 5.
                        oMember.set_Prop("PosIndex", DataMethods.glGetDBCount(oClientInfo, "tdComponentPos", "ComponentID=" + this.lComponentID.ToString() + " AND ParentID=" + oMember.get_lProp("ParentID", 0).ToString(), "PosIndex") + 1);
                    }
                    // Field and value lists come from the current XML checked against the table
                    // template. ComponentPosID, ComponentID and ParentID are prepended explicitly,
                    // and a new record ID is drawn before the INSERT runs.
                    if (TableDefFunctions.gbBuildInsertExpression(oClientInfo, this.sXml(), lsTableDefXml, ref lsTableDefFields, ref lsTableDefValues, ref lsTableDefErrors, false, -1)) {
                        llComponentPosID = RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos");
                        lsSQL = "INSERT INTO tdComponentPos(ComponentPosID,ComponentID,ParentID," + lsTableDefFields + ") VALUES(" + llComponentPosID.ToString() + "," + lComponentID.ToString() + "," + lParentID.ToString() + "," + lsTableDefValues + ")";

                        if (DataMethods2.glDBExecute(oClientInfo, lsSQL) > 0) {

                            //ggf. für die neue Position einen neuen Parent erzeugen
                            if (oMember.get_bProp("InsertBeforePosID")) {
                                // Completes the insert-before move by putting the displaced
                                // position under the new row.
                                DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos", "ParentID=" + llComponentPosID + ",PosIndex=1", "ComponentPosID=" + llNewParentID);
                            }

                            //ersten zusätzliche Werte setzen
                            oMember.set_Prop("ComponentPosID", llComponentPosID);
                            //den Stücklisten-Knoten anstupsen, weil wegen Limitierungen der 
                            //Stücklistenelemente evtl. neue Positionen im Baum erscheinen sollen
                            if (oMember.get_bProp("ReferenceIsFixed") == false && oMember.get_lProp("ComponentPosTypeID") == 1 && bDissolve) {
                                // From here on lComponentPosID returns the new ID, which the copy,
                                // the child saves and the after event all use. A type 1 position
                                // whose reference is not fixed gets the referenced component,
                                // matched by product, variant and version, copied beneath it when
                                // dissolving.
                                liRefComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" + oMember.get_lProp("ReferenceKeyID").ToString() + " AND VariantID=" + oMember.get_lProp("ReferenceKeyVariantID").ToString() + " AND VersionID=" + oMember.get_lProp("ReferenceKeyVersionID").ToString());
                                Functions.bCopyComponent2ComponentPos(oClientInfo, liRefComponentID, this.lComponentID, lComponentPosID);
                            }
                            ChangeLogMethods.gbWriteChangeLogNew(oClientInfo, "ComponentPositions", llComponentPosID.ToString(), "", "", "");
                        }
                        else {
                            // An insert that affects no rows logs the SQL and records an error.
                            // Processing still continues to the after event.
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Stücklistenposition:" + lsSQL);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stücklistenposition:" + lsSQL, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            lbRetVal = false;
                        }
                    }
                    else {
                        // The template check rejected the values; its error text is logged along
                        // with the field and value lists.
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Stücklistenposition:Fields(" + lsTableDefFields + "):Values(" + lsTableDefValues + "):Errors(" + lsTableDefErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stücklistenposition:" + lsTableDefErrors, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        lbRetVal = false;
                    }
                }
                else {
                    // The stored ReferenceIsFixed value is read before the update and is only
                    // needed when dissolving; otherwise it is false, so no copy can happen.
                    if (bDissolve) {
                        lbReferenceIsFixed = DataMethods.gbGetDBValue(oClientInfo, "ReferenceIsFixed", "tdComponentPos", "ComponentID=" + this.lComponentID.ToString() + " AND ComponentPosID=" + lComponentPosID.ToString());
                    }
                    else {
                        lbReferenceIsFixed = false;
                    }

                    string lsNewXmlComponentPos = this.sXml();
                    // The SET list holds only the fields that differ from the snapshot.
                    // ComponentID and ParentID are always appended, with a comma only when the
                    // list is non-empty, so an unchanged position still runs an UPDATE.
                    if (TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, lsNewXmlComponentPos, lsTableDefXml, ref lsTableDefValues, ref lsTableDefErrors, false, -1)) {
                        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(lsTableDefValues)) {
                            lsTableDefValues += ",";
                        }
                        lsTableDefValues = lsTableDefValues + "ComponentID=" + lComponentID.ToString() + ",ParentID=" + lParentID.ToString();
                        if (DataMethods2.glDBUpdate(oClientInfo, "tdComponentPos", lsTableDefValues, "ComponentPosID=" + lComponentPosID.ToString()) > 0) {
                            //Historie
                            if (ChangeLogMethods.gbChangeLog(oClientInfo, 2510)) {
                                
                                // History runs only when gbChangeLog returns true. Any failure in
                                // it returns false at once, after the row is already updated, and
                                // skips the child saves, the after event and the snapshot refresh.
                                TableDef loTableDef = new TableDef();
                                //hole TemplateDef (Log-Tabellen Template)
                                if (!loTableDef.bInit(oClientInfo, lsTableDefXml)) {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern des Log (Templateermittlung)!"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                                //lesbare Changes ermitteln
                                string lsChanges = string.Empty;
                                string lsNewLogValues = string.Empty;
                                string lsOldLogValues = string.Empty;

                                if (!DataTools.gbGetChangeValues(this.msXMLLoadValues, lsNewXmlComponentPos, loTableDef.goGetTableDefXml(), ref lsChanges, ref lsOldLogValues, ref lsNewLogValues, false, -1)) {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern des Log (Datenermittlung)!"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                                if (!ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "ComponentPositions", lComponentPosID.ToString(), "", lsChanges, lsNewLogValues, lsOldLogValues)) {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                            }

                            // A change from stored fixed to now not fixed on a type 1 position
                            // copies the referenced component under this position. Example: stored
                            // true and current false gives a copy.
                            if (lbReferenceIsFixed && oMember.get_bProp("ReferenceIsFixed") == false && oMember.get_lProp("ComponentPosTypeID") == 1) {
                                liRefComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" + oMember.get_lProp("ReferenceKeyID").ToString() + " AND VariantID=" + oMember.get_lProp("ReferenceKeyVariantID").ToString() + " AND VersionID=" + oMember.get_lProp("ReferenceKeyVersionID").ToString());
                                Functions.bCopyComponent2ComponentPos(oClientInfo, liRefComponentID, this.lComponentID, lComponentPosID);
                            }
                        }
                        else {
                            // An update that affects no rows is logged with its SET list and
                            // template errors.
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Stücklistenposition:Update(" + lsTableDefValues + "):Errors(" + lsTableDefErrors + ")");
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stücklistenposition:" + lsTableDefErrors, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            lbRetVal = false;
                        }

                    }
                }
                //Positionen
                if (lbRetVal & bWithPositions) {
                    // Only ComponentPos children are saved, each under this position's ID with
                    // positions and dissolve forced on. Component entries from gbLoadSub are
                    // skipped. One failing child marks the result false but does not stop its
                    // siblings.
                    foreach (object loPosition in Positions) {
                        //wenn referenzierte Stückliste aufgelöst wird, kann nur der Bezug neu angelegt/gelöscht, aber nicht verändert werden
                        if (loPosition.GetType().Name != "Component") {
                            if (!((ComponentPos)loPosition).gbSave(oClientInfo, lComponentID, lComponentPosID, true, true)) {
                                lbRetVal = false;
                            }
                        }
                    }
                }
                //After Event
                loXEvent = new DynamicObject();
                // The after event runs even when the insert or update failed. The handler's RetVal
                // becomes the result, and if it removed RetVal the result is false.
                lsError = "";
                loXEvent.set_Prop("ComponentID", lComponentID);
                loXEvent.set_Prop("ComponentPos", this);
                loXEvent.set_Prop("WithPositions", bWithPositions);
                loXEvent.set_Prop("Dissolve", bDissolve);
                loXEvent.set_Prop("ParentID", lParentID);
                loXEvent.set_Prop("RetVal", lbRetVal);
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "ComponentPos", "Save", DataTypeFunctions.gsCStr(lComponentPosID), loXEvent, ref lsError);
                lbRetVal = loXEvent.get_bProp("RetVal", false);
            }
            catch (Exception e) {
                // Any exception is logged and recorded as an error instead of propagating, and the
                // result is false.
                oClientInfo.LogSysEvent("Fehler beim Speichern der Stücklistenposition:" + e.Message);
                oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stücklistenposition:" + e.Message, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                lbRetVal = false;
            }
            //Stand setzen, nur nach erfolgreichem Speichern (sonst fehlen einem erneuten Speichern die Änderungen)
            if (lbRetVal) msXMLLoadValues = this.sXml();
            return lbRetVal;
        }

        /// <summary>
        /// Drops the properties and children but keeps msXMLLoadValues.
        /// </summary>
        bool mbClear() {
            if (moDynamic != null) {
                moDynamic.gbClear();
            }
            Positions.bClear();
            return true;
        }
    }
}
