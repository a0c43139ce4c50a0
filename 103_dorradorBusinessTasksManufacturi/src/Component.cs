/*
 * Holds one manufacturing component as a dynamic property list plus an ordered list of positions,
 * and moves it between database tables, XML and that object. gbLoad reads the header row from
 * tdComponents and then the top-level rows of tdComponentPos. It turns fixed references of type 1
 * into nested Component objects and all other rows into ComponentPos objects. gbInitFromXML fills
 * the properties from XML instead, and gbNew prepares an unsaved record. gbSave inserts when
 * ComponentID is 0 and otherwise updates, using the msXMLLoadValues snapshot from the last load,
 * gbNew or save to find the changed fields. sXml produces the XML that the snapshot and the
 * insert/update builders compare.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.General;

namespace dorrador.BusinessTasks.Manufacturing.Components
{
    /// <summary>
    /// Positions can hold both ComponentPos objects and nested Component objects, so code that
    /// walks Positions tells them apart by the runtime type name before casting.
    /// </summary>
    public class Component
    {

        /// <summary>
        /// Created on first access and never reset by mbClear, so gbLoad, gbInitFromXML and gbNew
        /// all write into the same property list of an instance.
        /// </summary>
        private DynamicObject moDynamic;
        /// <summary>
        /// dynamische Eigenschaftenliste
        /// </summary>
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null)
                    moDynamic = new DynamicObject();
                return moDynamic;
            }
        }

        /// <summary>
        /// ComponentID
        /// </summary>
        public int lComponentID
        {
            // Yields 0 when the property is absent, and gbSave treats 0 as a record that still has
            // to be inserted.
            get { return oMember.get_lProp("ComponentID", 0); }
        }

        /// <summary>
        /// Set to null by mbClear, so the next access to Positions starts a fresh empty list.
        /// </summary>
        private ComponentPositions moPositions;
        /// <summary>
        /// Liste der Positionen
        /// </summary>
        public ComponentPositions Positions
        {
            get
            {
                if (moPositions == null)
                    moPositions = new ComponentPositions();
                return moPositions;
            }
        }

        /// <summary>
        /// Public and set by gbLoad, gbNew and a successful gbSave; gbInitFromXML leaves it
        /// untouched.
        /// </summary>
        public string msXMLLoadValues;
        #region Init / Load / New / Save
        /// <summary>
        /// Each direct child element of the root becomes a property named after the element, with
        /// the element's text as a string value. Malformed XML logs the parser's reason and returns
        /// false after positions have already been cleared.
        /// </summary>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlComponent)
        {
            mbClear();

            XmlDocument oXMlDoc = new XmlDocument();
            if (!oXMlDoc.loadXML(sXmlComponent))
            {
                oClientInfo.LogSysEvent($"{StringFunctions.vbCrLf()}Component:gbInitFromXml {oXMlDoc.parseError.reason}{StringFunctions.vbCrLf()}");
                return false;
            }
            var oNode = oXMlDoc.documentElement; // das erste Element von xml holen
            foreach (XmlNode oNodeCurrent in oNode.childNodes())
            {
                var sProp = oNodeCurrent.nodeName;
                oMember.set_Prop(sProp, oNodeCurrent.text);
            }

            return true;
        }

        public bool gbLoad(ClientInfo oClientInfo, int lComponentID)
        {
            // Loads without dissolving ordinary positions into their sub-positions.
            return gbLoad(oClientInfo, lComponentID, false);
        }

        /// <summary>
        /// bDissolve makes every ordinary position load its sub-positions through gbLoadSub. Nested
        /// fixed-reference components are always loaded with dissolving on.
        /// </summary>
        public bool gbLoad(ClientInfo oClientInfo, int lComponentID, bool bDissolve)
        {
            try
            {
                mbClear();
                string sError = "";
                // A before-event handler can veto the load; its message goes into oErrors and the
                // method returns false.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Component", "Load", Convert.ToString(lComponentID), this, ref sError))
                {
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }
                var rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" + lComponentID.ToString(), "", "");
                // A missing header row returns false without adding an error entry.
                if (rs.EOF) return false;
                if (!DynamicObjectTools.gbInit(oMember, rs)) return false;
                // Only top-level positions (ParentID null or 0) are read, in PosIndex order, which
                // fixes the order of Positions.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdComponentPos", "ComponentID=" + lComponentID.ToString() + " AND (ParentID IS NULL OR ParentID=0)", "", "PosIndex");
                while (!rs.EOF) // WICHTIG : Ab hier recursiver Aufruf möglich
                {
                    // A fixed reference of type 1 is resolved to the ComponentID matching its
                    // ProductID, VersionID and VariantID, with 0 when none matches.
                    if (rs.get_Fields("ReferenceIsFixed").bValue && rs.get_Fields("ComponentPosTypeID").lValue == 1)
                    {
                        var l = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" + rs.get_Fields("ReferenceKeyID").lValue.ToString() + " AND VersionID=" + rs.get_Fields("ReferenceKeyVersionID").lValue.ToString() + " AND VariantID=" + rs.get_Fields("ReferenceKeyVariantID").lValue.ToString(), 0);
                        Component oComp = new Component();
                        // The return value of the nested load is not checked. The referencing
                        // position's BaseQuantity is stored on the nested component as
                        // RefPosBaseQuantity, so it shows up in that component's sXml.
                        oComp.gbLoad(oClientInfo, l, true);
                        oComp.oMember.set_Prop("RefPosBaseQuantity", rs.get_Fields("BaseQuantity").cValue);
                        Positions.bAddComp(oComp);
                    }
                    else
                    {
                        ComponentPos oCompPos = new ComponentPos();
                        // A position that cannot be initialised ends the load with false before
                        // the snapshot is taken.
                        if (!DynamicObjectTools.gbInit(oCompPos.oMember, rs)) return false;
                        if (bDissolve)
                        {
                            if (!oCompPos.gbLoadSub(oClientInfo, lComponentID, rs.get_Fields("ComponentPosID").lValue)) return false;
                        }
                        Positions.bAdd(oCompPos);
                    }
                    rs.MoveNext();
                }
                // The XML snapshot taken after loading is what gbSave compares against to build
                // the update expression and the change log. It has to be refreshed after every
                // load or successful save.
                msXMLLoadValues = sXml();
                return true;
            }
            catch (Exception exc)
            {
                // Logs and then rethrows, so callers see the exception rather than a false result.
                oClientInfo.LogSysEvent($"Error in Component.gbLoad: {exc.Message}");
                throw exc;
            }
        }

        public bool gbNew(ClientInfo oClientInfo)
        {
            mbClear();
            oMember.set_Prop("CreationDate", DateTime.Today);
            oMember.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("ComponentID", 0);
            oMember.set_Prop("VariantID", 0);
            // An empty root element as snapshot; lComponentID is 0 here, so the next gbSave takes
            // the insert path.
            msXMLLoadValues = "<tdComponent></tdComponent>";
            return true;
        }
        public bool gbSave(ClientInfo oClientInfo, bool bWithPositions = false)
        {
            var sSQL = "";
            int lID;
            var sFields = "";
            var sValues = "";
            var sErrors = "";
            var sBaseUnit = "";
            var bRet = false;
            try
            {
                // DescriptionText is cut to 255 characters before any XML is built from the
                // properties.
                oMember.set_Prop("DescriptionText", StringFunctions.Left(oMember.get_sProp("DescriptionText", ""), 255));
                // This table definition file drives the insert and update expressions and the
                // change-log field list.
                var sPath = oClientInfo.sAppPath + "\\ie50\\manufacturing\\basedata\\components\\tablecomponentMain.xml";
                DynamicObject oParams = new DynamicObject();
                var sError = "";
                oParams.set_Prop("Component", this);
                oParams.set_Prop("WithPositions", bWithPositions);
                // A before-event handler receives the component and the WithPositions flag and can
                // veto the save.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Component", "Save", DataTypeFunctions.gsCStr(lComponentID), oParams, ref sError))
                {
                    oClientInfo.oErrors.bAdd(sError);
                    return false;
                }
                if (lComponentID == 0)
                {
                    // A new record starts with fresh creation data and no change information.
                    oMember.set_Prop("CreationDate", DateTime.Today);
                    oMember.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
                    oMember.set_Prop("ChangeReason", null);
                    oMember.set_Prop("ChangeDate", null);
                    oMember.set_Prop("ChangeUser", null);
                    // BaseUnit is taken from the product row and appended to the insert separately
                    // from the generated field list.
                    sBaseUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMember.get_lProp("ProductID", 0).ToString());
                    if (TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sPath, ref sFields, ref sValues, ref sErrors, false))
                    {
                        lID = RecordID.glGetNextRecordID(oClientInfo, "tdComponents");
                        // Example: lID 57, sFields "ProductID,VariantID" and sValues "12,0" give
                        // INSERT INTO tdComponents(ComponentID,ProductID,VariantID,BaseUnit)
                        // VALUES(57,12,0,...), with the BaseUnit literal from gs2Sql.
                        sSQL = "INSERT INTO tdComponents(ComponentID," + sFields + ",BaseUnit) VALUES(" + lID.ToString() + "," + sValues + "," + sBaseUnit.gs2Sql() + ")";
                        if (DataMethods2.glDBExecute(oClientInfo, sSQL) > 0)
                        {
                            // Storing the new ID makes lComponentID return it, so the position
                            // save below writes under the new header.
                            oMember.set_Prop("ComponentID", lID);
                            // Component attribute values are created for the new ID from
                            // SrcComponentID, which is 0 when that property is absent.
                            Functions.gbCreateComponentAttributeValues(oClientInfo, lID, oMember.get_lProp("SrcComponentID", 0));
                            // bRet marks the header as saved. With positions, the loop below can
                            // still reset it when a position fails.
                            bRet = true;
                            ChangeLogMethods.gbWriteChangeLogNew(oClientInfo, "Components", lID.ToString(), "", "", "");
                        }
                        else
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Stückliste:SQL:" + sSQL);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stückliste:SQL:" + sSQL);
                        }
                    }
                    else
                    {
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Stückliste:Fields(" + sFields + "):Values(" + sValues + "):Errors(" + sErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stückliste:" + sErrors);
                    }
                }
                else
                {
                    oMember.set_Prop("ChangeDate", DateTime.Today);
                    oMember.set_Prop("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
                    // Without a given reason, a default German text with date and user is stored,
                    // so the update always carries a ChangeReason.
                    if (oMember.get_sProp("ChangeReason", "").bIsNullOrEmpty()) oMember.set_Prop("ChangeReason", "Die Stückliste wurde am " + DateTime.Today.ToString() + " vom User:" + oClientInfo.oClientProperties.sCurrentUser + " ohne Angabe von Gründen geändert !");
                    var sXMLComponent = sXml();
                    // Only fields that differ between the snapshot and the current XML go into
                    // sValues. An empty sValues means nothing changed and counts as success
                    // without a database call.
                    if (TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXMLComponent, sPath, ref sValues, ref sErrors, false))
                    {
                        if (sValues.bIsNullOrEmpty() || DataMethods2.glDBUpdate(oClientInfo, "tdComponents", sValues, "ComponentID=" + lComponentID.ToString()) > 0)
                        {
                            bRet = true;
                            // The history entry is written only when fields actually changed and
                            // change logging is enabled for code 2500.
                            if (!string.IsNullOrEmpty(sValues) && ChangeLogMethods.gbChangeLog(oClientInfo, 2500))
                            {
                                TableDef oTableDef = new TableDef();
                                if (!oTableDef.bInit(oClientInfo, sPath))
                                {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern des Log (Templateermittlung)!"));
                                    // This and the two returns below leave before positions, the
                                    // after event and the snapshot refresh, although the header
                                    // update has already been executed.
                                    return false;
                                }
                                string sLogFields = string.Empty;
                                string sLogOldValues = string.Empty;
                                string sLogNewValues = string.Empty;
                                // Here the new values come before the old ones in the argument
                                // order, while gbWriteChangeLogChange takes old before new.
                                if (!DataTools.gbGetChangeValues(msXMLLoadValues, sXMLComponent, oTableDef.goGetTableDefXml(), ref sLogFields, ref sLogNewValues, ref sLogOldValues))
                                {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern des Log (Datenermittlung)!"));
                                    return false;
                                }
                                if (!ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Components", lComponentID.ToString(), "", sLogFields, sLogOldValues, sLogNewValues))
                                {
                                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen"));
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern der Stückliste:Values:" + sValues);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stückliste:Values:" + sValues);
                        }
                    }
                    else
                    {
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Stückliste:Fields(" + sFields + "):Values(" + sValues + "):Errors(" + sErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stückliste:" + sErrors);
                    }
                }

                // Positions are saved only when the header save succeeded.
                if (bWithPositions && bRet)
                {
                    bRet = true;
                    foreach (var oPosition in Positions)
                    {
                        if (oPosition.GetType().Name == "Component")
                            continue; // Kind-Component wird nicht gespeichert
                        // A failing position sets the result to false but does not stop the
                        // remaining positions from being saved.
                        if (!((ComponentPos)oPosition).gbSave(oClientInfo, lComponentID)) bRet = false;
                    }
                }

                oParams = new DynamicObject();
                sError = "";
                oParams.set_Prop("WithPositions", bWithPositions);
                oParams.set_Prop("Component", this);
                // The after event's result does not change the value returned by gbSave.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Component", "Save", DataTypeFunctions.gsCStr(lComponentID), oParams, ref sError))
                {
                }
            }
            catch (Exception exc)
            {
                // Exceptions are logged and reported through oErrors and then turned into a false
                // result, unlike gbLoad, which rethrows.
                oClientInfo.LogSysEvent("Fehler beim Speichern der Stückliste:" + exc.Message);
                oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Stückliste:" + exc.Message);
                bRet = false;
            }

            // The snapshot is refreshed only after a successful save, so the next update
            // compares against the stored values.
            if (bRet) msXMLLoadValues = sXml();
            return bRet;
        }

        /// <summary>
        /// Each property becomes one element with its value converted to a string and XML-encoded,
        /// one per line. With bWithPositions, nested components (without their own positions) and
        /// position XML are added inside the root. Example: a single property ComponentID=5 gives
        /// &lt;tdComponent&gt;, &lt;ComponentID&gt;5&lt;/ComponentID&gt;, &lt;/tdComponent&gt; on
        /// separate lines.
        /// </summary>
        public string sXml(bool bWithPositions = false)
        {
            FastString sXML = new FastString();
            sXML.bAppend("<tdComponent>" + StringFunctions.vbCrLf());
            foreach (DynamicObjectProperty oX in oMember)
                sXML.bAppend("<" + oX.sName + ">" + XmlFunctions.gsXMLEncode(Convert.ToString(oX.vntValue)) + "</" + oX.sName + ">" + StringFunctions.vbCrLf());
            if (bWithPositions)
            {
                foreach (var oPosition in Positions)
                {
                    if (oPosition.GetType().Name == "Component")
                        sXML.bAppend(((Component)oPosition).sXml());
                    else
                        sXML.bAppend(((ComponentPos)oPosition).sXml());
                }
            }
            sXML.bAppend("</tdComponent>" + StringFunctions.vbCrLf());
            return sXML.sString;
        }

        #endregion
        #region "Private"
        /// <summary>
        /// Only the position list is dropped; the properties and msXMLLoadValues keep their values.
        /// </summary>
        private bool mbClear()
        {
            moPositions = null;
            return true;
        }
        #endregion

    }
}
