/*
 * Builds and maintains a tree of warehouse rows in tdWarehouses, with per-level names kept in
 * tdWarehouseDimensions. gbCreateWarehouseStructure reads XML ListData rows into clsWarehouseEntry
 * objects indexed by dimension and writes the dimension names. It then calls mbCreateWarehouses,
 * which recurses one level per dimension and inserts or updates rows whose descriptions join the
 * parent name, a delimiter, a prefix and a formatted number. Each row it creates or updates gets
 * its movement lock set or reset from the MovementExclusion of its warehouse type. Other public
 * methods apply dialog XML to a warehouse and cascade its inactive flag down the tree, delete
 * entries by raising EntityDelete after-events, and create numbered storage devices whose numbers
 * advance until no existing description matches.
 */
namespace dorrador.FrontendApp.ASPStockInfo
{
    using System;
    using dorrador.BusinessTasks.Stock.StockLock;
    using dorrador.Sys.Data;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using PublicEnums = dorrador.Sys.Data.PublicEnums;

    /// <summary> Description based on clsWarehouseStructure
    /// <para />================================================================================
    /// <para />Klasse clsWarehouseStructure
    /// <para />Stellt Funktionen zum Anlegen, Bearbeiten, Löschen von Lagerstrukturen zur Verfügung
    /// <para />================================================================================</summary>
    public class WarehouseStructure
    {
        /// <summary>
        /// One parsed ListData row: lDimensionID -1 marks the root row and 1..10 mark levels,
        /// lCount is how many siblings to build per parent, lStart and lDelta set the first number
        /// and the step, lType becomes WarehouseType, and lFormat is the zero-padding width.
        /// </summary>
        private class clsWarehouseEntry
        {
            public int lDimensionID;
            public string sDimensionDesc;
            public string sDimensionShortDesc;
            public string sDimensionPrefix;
            public int lCount;
            public int lStart;
            public int lDelta;
            public int lType;
            public int lFormat;
        }

        /// <summary>
        /// Same as the full overload with the delimiter "." and an error message that is discarded.
        /// </summary>
        public static bool gbCreateWarehouseStructure(ClientInfo oClientInfo, int lWarehouseID, int lMainWarehouseID, int lTemplateID, string sXmlValues)
        {
            string withRef = "";
            return gbCreateWarehouseStructure(oClientInfo, lWarehouseID, lMainWarehouseID, lTemplateID, sXmlValues, ref withRef);
        }

        /// <summary>
        /// Uses "." as the delimiter between the parent name and each child's number part.
        /// </summary>
        public static bool gbCreateWarehouseStructure(ClientInfo oClientInfo, int lWarehouseID, int lMainWarehouseID, int lTemplateID, string sXmlValues, ref string sErrMsg)
        {
            return gbCreateWarehouseStructure(oClientInfo, lWarehouseID, lMainWarehouseID, lTemplateID, sXmlValues, ".", ref sErrMsg);
        }

        /// <summary>
        /// Either builds a fresh structure under the main warehouse or extends an existing one,
        /// depending on bWarehouse; returns false with sErrMsg set only when the XML cannot be
        /// parsed.
        /// </summary>
        public static bool gbCreateWarehouseStructure(ClientInfo oClientInfo, int lWarehouseID, int lMainWarehouseID, int lTemplateID, string sXmlValues, string sDelimiter, ref string sErrMsg)
        {
            XmlDocument oDoc = new XmlDocument();
            bool bWarehouse, bResult;
            clsWarehouseEntry oEntry = null;
            // Eleven slots so dimension IDs 1..10 index directly; slot 0 stays empty, and rows
            // with IDs 0 or 11 and above are ignored by the loop below.
            clsWarehouseEntry[] oEntries = new clsWarehouseEntry[11];
            clsWarehouseEntry oRoot = null;

            // Returns false without an error message when no main warehouse is given.
            if (lMainWarehouseID == 0) return false;
            if (!oDoc.loadXML(sXmlValues))
            {
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Parameter:") + " " + oDoc.parseError.reason;
                return false;
            }
            // With this general property set, passing the main warehouse itself as lWarehouseID
            // counts as 0, so the branch below depends only on whether the main warehouse already
            // has children.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "WarehouseLocationsShortDesc"))
            {
                if (lWarehouseID == lMainWarehouseID) lWarehouseID = 0;
            }
            // bWarehouse means extending: either a specific warehouse was given, or some row other
            // than the main warehouse already has it as MainParentID; otherwise this is a fresh
            // build.
            if (lWarehouseID != 0) bWarehouse = true;
            else bWarehouse = DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouses", "MainParentID=" + lMainWarehouseID + " AND MainParentID<>WarehouseID", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // On a fresh build the dimension names of the main warehouse are cleared before the
            // loop further down writes them again.
            if (!bWarehouse) DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDimensions", "WarehouseID=" + lMainWarehouseID);

            // Keeps the root row apart and stores level rows by ID; the first level row with an
            // empty description ends reading, so every later ListData row is dropped, including a
            // root row that comes after it.
            foreach (XmlNode oNode in oDoc.selectNodes("//Params/ListData"))
            {
                oEntry = moGetEntry(oClientInfo, oNode);
                if (oEntry.lDimensionID == - 1)
                    oRoot = oEntry;
                else if (oEntry.lDimensionID > 0 && oEntry.lDimensionID < oEntries.Length)
                {
                    if (oEntry.sDimensionDesc.bIsNullOrEmpty())
                        break;
                    oEntries[oEntry.lDimensionID] = oEntry;
                }
            }

            // Without a root row the method returns false with sErrMsg unchanged; the
            // tdWarehouseDimensions deletion above has already run by then.
            if (oRoot == null) return false;
            string sWhere;
            // Writes level names in ID order and stops at the first gap, so with levels 1, 2 and 4
            // only 1 and 2 are stored; mbCreateWarehouses likewise stops at the missing level 3.
            for (int lCount = 1; lCount <= 10; lCount++)
            {
                oEntry = oEntries[lCount];
                if (oEntry == null)
                    break;
                sWhere = "WarehouseID=" + lMainWarehouseID + " AND DimensionID=" + oEntry.lDimensionID;
                // Updates the name row if it exists for this warehouse and level, otherwise
                // inserts it.
                if (DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouseDimensions", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouseDimensions", "DimensionDesc=" + DataTools.gsStr2Sql(oEntry.sDimensionDesc) + ",DimensionShortDesc=" + DataTools.gsStr2Sql(oEntry.sDimensionShortDesc), sWhere);
                else
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseDimensions(WarehouseID,DimensionID,DimensionDesc,DimensionShortDesc) VALUES(" + lMainWarehouseID + "," + oEntry.lDimensionID + "," + DataTools.gsStr2Sql(oEntry.sDimensionDesc) + "," + DataTools.gsStr2Sql(oEntry.sDimensionShortDesc) + ")");
            }

            if (bWarehouse)
            {
                string sShortDescription;
                int lDimension;
                // Builds the levels below the given warehouse: for a warehouse at DimensionID 2,
                // children come from oEntries[3] and their names start with its WarehouseDesc.
                // bEdit true makes the recursion skip numbers already in use.
                if (lWarehouseID != - 1)
                {
                    lDimension = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdWarehouses", "WarehouseID=" + lWarehouseID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sShortDescription = DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    bResult = mbCreateWarehouses(oClientInfo, lDimension + 1, oEntries, sShortDescription, lMainWarehouseID, lWarehouseID, ref sErrMsg, true, sDelimiter);
                }
                else
                { // Wenn ganze Struktur neu angelegt wird, die bestehende jedoch gleich bleiben soll
                    // lWarehouseID -1 keeps the existing structure and appends below the main
                    // warehouse, starting from the level after its own DimensionID and naming
                    // children from its ShortDesc.
                    lDimension = DataMethods.glGetDBValue(oClientInfo, "DimensionID", "tdWarehouses", "WarehouseID=" + lMainWarehouseID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sShortDescription = DataMethods.gsGetDBValue(oClientInfo, "ShortDesc", "tdWarehouses", "WarehouseID=" + lMainWarehouseID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    bResult = mbCreateWarehouses(oClientInfo, lDimension + 1, oEntries, sShortDescription, lMainWarehouseID, lMainWarehouseID, ref sErrMsg, true, sDelimiter);
                }
                return bResult;
            }
            else
            {
                // Fresh build: the root row may change the main warehouse's description, short
                // name, type and template; empty or zero values leave those columns as they are.
                if (oRoot.sDimensionDesc.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", "WarehouseDesc=" + DataTools.gsStr2Sql(oRoot.sDimensionDesc), "WarehouseID=" + lMainWarehouseID);

                // Uses the prefix rather than sDimensionShortDesc, so the short name changes only
                // when the XML gave one explicitly.
                if (oRoot.sDimensionPrefix.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", "ShortDesc=" + DataTools.gsStr2Sql(oRoot.sDimensionPrefix), "WarehouseID=" + lMainWarehouseID);

                if (oRoot.lType != 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", "WarehouseType=" + oRoot.lType, "WarehouseID=" + lMainWarehouseID);
                if (!bWarehouse && lTemplateID != 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", "TemplateID=" + lTemplateID, "WarehouseID=" + lMainWarehouseID);

                // Children are named after the main warehouse's ShortDesc, or the first five
                // characters of its WarehouseDesc when that is empty (for example "Central"
                // becomes "Centr").
                string sRootName = DataMethods.gsGetDBValue(oClientInfo, "ShortDesc", "tdWarehouses", "WarehouseID=" + lMainWarehouseID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sRootName.bIsNullOrEmpty())
                    sRootName = StringFunctions.Left(DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lMainWarehouseID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), 5);

                // Starts at level 1 with bEdit false, so rows already holding a generated number
                // are updated in place instead of being skipped.
                bResult = mbCreateWarehouses(oClientInfo, 1, oEntries, sRootName, lMainWarehouseID, lMainWarehouseID, ref sErrMsg, false, sDelimiter);
                return bResult;
            }
        }

        /// <summary>
        /// Applies dialog values to one warehouse, then refreshes its movement lock and, when
        /// InActive changed, cascades that flag to all descendants.
        /// </summary>
        public static bool gbSetWarehouseProperties(ClientInfo oClientInfo, int lWarehouseID, string sXmlProperties)
        {
            XmlDocument oDoc = new XmlDocument();
            XmlNode oParamsNode;
            string sFieldName = "";
            string sFieldContent = "";
            string gsSQL = "";
            string sOldMovementExclusion;
            int lWarehouseType;
            bool bOldActive;
            bool bNewActive = false;

            // Returns false on unparseable XML.
            if (!oDoc.loadXML(sXmlProperties)) return false;
            // The condition 1=2 selects no rows; the recordset serves only as a list of
            // tdWarehouses column names for the check below.
            Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWarehouses", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            oParamsNode = oDoc.selectSingleNode("//Params/DlgParams");
            // Each node name is a three-character control prefix plus a column name:
            // <txtWarehouseDesc> becomes WarehouseDesc = quoted text, while any other prefix, such
            // as chk, has its text passed through glCInt.
            foreach (XmlNode oNode in oParamsNode.childNodes())
            {
                sFieldName = oNode.nodeName;
                sFieldContent = oNode.text;
                // bNewActive stays false when the dialog carries no chkInActive node.
                if (sFieldName == "chkInActive") bNewActive = DataTypeFunctions.gbCBool(sFieldContent);
                if (StringFunctions.Left(sFieldName, 3) == "txt")
                    sFieldContent = DataTools.gsStr2Sql(sFieldContent);
                else
                    sFieldContent = DataTypeFunctions.glCInt(sFieldContent).ToString();

                sFieldName = StringFunctions.Mid(sFieldName, 4);
                // Nodes whose stripped name is not a tdWarehouses column are ignored.
                if (oRecordset.Fields.get_bItemExists(sFieldName))
                {
                    if (gsSQL.bIsNotNullOrEmpty()) gsSQL += ",";
                    gsSQL += sFieldName + " = " + sFieldContent;
                }
            }
            // When no node matched a column, nothing is written and the result is still true.
            if (gsSQL.bIsNullOrEmpty()) return true;

            // Read before the update so that a change of InActive can be detected afterwards.
            bOldActive = DataMethods.gbGetDBValue(oClientInfo, "InActive", "tdWarehouses", "WarehouseID=" + lWarehouseID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);

            DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", gsSQL, "WarehouseID=" + lWarehouseID);

            // The type is read back after the update because the dialog may have just changed it;
            // the lock follows that type's MovementExclusion, or is reset when it is empty.
            lWarehouseType = DataMethods.glGetDBValue(oClientInfo, "WarehouseType", "tdWarehouses", "WarehouseID=" + lWarehouseID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            sOldMovementExclusion = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdWarehouseTypes", "WarehouseTypeID=" + lWarehouseType, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sOldMovementExclusion.bIsNotNullOrEmpty())
                StockLock.glSetLock(oClientInfo, lWarehouseID, "Warehouse", sOldMovementExclusion, lWarehouseID);
            else StockLock.gbResetLock(oClientInfo, lWarehouseID, "Warehouse");

            // Only a change of the flag triggers the cascade to the descendants.
            if (bOldActive != bNewActive) mbSetInactive(oClientInfo, lWarehouseID, bNewActive);

            return true;
        }

        /// <summary> Löscht einen einzelnen Eintrag aus der Lagertabelle</summary>
        public static bool gbDeleteWarehouse(ClientInfo oClientInfo, int lWarehouseID, ref string sErrMsg)
        {
            // The deletion itself is left to the handlers of the EntityDelete after-event; its
            // result and sErrMsg are returned unchanged.
            return SysEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", "Warehouses", Convert.ToString(lWarehouseID), ref sErrMsg);
        }

        /// <summary> Löscht sämtliche untergeordneten Einträge einer Lagerstruktur</summary>
        public static bool gbDeleteWarehouseLocations(ClientInfo oClientInfo, int lWarehouseID, ref string sErrMsg)
        {
            // Only rows whose ParentID is lWarehouseID are selected; all their events run inside
            // one transaction.
            Recordset oRst = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "ParentID=" + lWarehouseID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
            while (!oRst.EOF)
            {
                // The first failing event rolls back and replaces the handler's message with a
                // general one; with no children the empty transaction is committed and true
                // returned.
                if (!SysEvents.gbRaiseAfterEvent(oClientInfo, "EntityDelete", "Warehouses", oRst[0].sValue, ref sErrMsg))
                {
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    sErrMsg = Dictionary.gsTranslate(oClientInfo, "Es existieren zugeordnete Lagerplätze, die nicht gelöscht werden konnten");
                    return false;
                }
                oRst.MoveNext();
            }
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

            return true;
        }

        public static bool gbCreateWarehouseDevices(ClientInfo oClientInfo, int lWarehouseID, int lMainWarehouseID, int lDeviceType, string sDeviceNumber, int lDeviceCount, int lWarehouseType, ref string sErrMsg)
        {
            return gbCreateWarehouseDevices(oClientInfo, lWarehouseID, lMainWarehouseID, lDeviceType, sDeviceNumber, lDeviceCount, lWarehouseType, ref sErrMsg, "");
        }
        /// <summary>
        /// Creates lDeviceCount device rows under lWarehouseID, each with a unique description and
        /// the lock of lWarehouseType.
        /// </summary>
        public static bool gbCreateWarehouseDevices(ClientInfo oClientInfo, int lWarehouseID, int lMainWarehouseID, int lDeviceType, string sDeviceNumber, int lDeviceCount, int lWarehouseType, ref string sErrMsg, string sDescPrefix)
        {
            // A zero count, device type or warehouse type stops with a message; a negative count
            // passes these checks and the loop below creates nothing.
            if (lDeviceCount == 0)
            {
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie die Anzahl der zu erzeugenden Lagermittel an.");
                return false;
            }
            if (lDeviceType == 0)
            {
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie den Typ der zu erzeugenden Lagermittel an.");
                return false;
            }
            if (lWarehouseType == 0)
            {
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie den Lagertyp für die Lagermittel an.");
                return false;
            }

            int lNextWarehouseID;
            int lCount;
            //Ermitteln der ersten Bezeichnung und anschließendes Erhöhen derselben um eins
            string sDeviceDescription = msGetFirstDeviceNumber(oClientInfo, sDeviceNumber, lDeviceType);
            string sSqlCreate;
            string sMovementExclusion;
            string sWarehouseDesc;
            int lIterations = lDeviceCount;
            for (lCount = 1; lCount <= lIterations; lCount++)
            {
                lNextWarehouseID = RecordID.glGetNextRecordID(oClientInfo, "tdWarehouses");
                // With a prefix, a single space is inserted unless the prefix already ends in one.
                sWarehouseDesc = sDescPrefix;
                if (sWarehouseDesc.bIsNotNullOrEmpty() && StringFunctions.Right(sWarehouseDesc, 1) != " ")
                    sWarehouseDesc += " ";
                // msGetNextDeviceNumber checks only the bare number, so with a prefix the number
                // keeps advancing here until prefix plus number is unused as well.
                while (sDescPrefix.bIsNotNullOrEmpty() && DataMethods.gbDBExists(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseDesc=" + DataTools.gsStr2Sql(sWarehouseDesc + sDeviceDescription), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    sDeviceDescription = msGetNextDeviceNumber(oClientInfo, sDeviceDescription, lDeviceType);
                sWarehouseDesc += sDeviceDescription;
                // The stored description is cut to 50 characters after the uniqueness check.
                sWarehouseDesc = StringFunctions.Left(sWarehouseDesc, 50);
                //Sql-Command zum Anlegen eines Lagermittels ausführen
                sSqlCreate = "INSERT INTO tdWarehouses(WarehouseID,WarehouseDesc,AllowNegative,WarehouseType,CreationDate, CreationUser, ParentID, MainParentID, DimensionID, DimensionNumber,WarehouseDeviceType)VALUES (" + lNextWarehouseID + "," + DataTools.gsStr2Sql(sWarehouseDesc) + ",2," + lWarehouseType + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + lWarehouseID + "," + lMainWarehouseID + ",0,0," + lDeviceType + ")";
                DataMethods2.glDBExecute(oClientInfo, sSqlCreate);

                // Every device gets the lock of the same lWarehouseType, looked up again on each
                // pass.
                sMovementExclusion = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdWarehouseTypes", "WarehouseTypeID=" + lWarehouseType, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMovementExclusion.bIsNotNullOrEmpty())
                    StockLock.glSetLock(oClientInfo, lNextWarehouseID, "Warehouse", sMovementExclusion, lNextWarehouseID);
                else StockLock.gbResetLock(oClientInfo, lNextWarehouseID, "Warehouse");

                //Bezeichnung auf den Wert des nächsten Lagermittels setzen
                sDeviceDescription = msGetNextDeviceNumber(oClientInfo, sDeviceDescription, lDeviceType);
            }
            return true;
        }

        // Liest die Attribute der einzelnen XML-Elemente
        private static clsWarehouseEntry moGetEntry(ClientInfo oClientInfo, XmlNode oRoot)
        {
            // Missing elements leave the defaults 0 or null; a row without DimensionID stays at 0
            // and is ignored by the caller.
            clsWarehouseEntry oEntry = new clsWarehouseEntry();
            XmlNode oNode = oRoot.selectSingleNode("DimensionID");
            if ((oNode != null)) oEntry.lDimensionID = DataTypeFunctions.glCInt(oNode.text);
            oNode = oRoot.selectSingleNode("DimensionDesc");
            if ((oNode != null)) oEntry.sDimensionDesc = oNode.text;
            oNode = oRoot.selectSingleNode("DimensionShortDesc");
            if ((oNode != null)) oEntry.sDimensionShortDesc = oNode.text;
            oNode = oRoot.selectSingleNode("Count");
            if ((oNode != null)) oEntry.lCount = DataTypeFunctions.glCInt(oNode.text);
            oNode = oRoot.selectSingleNode("Start");
            if ((oNode != null))
            {
                oEntry.lStart = DataTypeFunctions.glCInt(oNode.text);
                // Any Start text other than exactly "0" that converts to 0 is turned into a start
                // of 1.
                if (oEntry.lStart == 0 && oNode.text != "0") oEntry.lStart = 1;
            }
            oNode = oRoot.selectSingleNode("Delta");
            if ((oNode != null)) oEntry.lDelta = DataTypeFunctions.glCInt(oNode.text);
            oNode = oRoot.selectSingleNode("Type");
            if ((oNode != null)) oEntry.lType = DataTypeFunctions.glCInt(oNode.text);
            oNode = oRoot.selectSingleNode("Format");
            if ((oNode != null)) oEntry.lFormat = DataTypeFunctions.glCInt(oNode.text);
            // The prefix keeps the short description exactly as given, possibly empty, for
            // building names; only the stored short description falls back to the first letter, so
            // "Regal" with no short form gives prefix "" and short name "R".
            oEntry.sDimensionPrefix = oEntry.sDimensionShortDesc;
            if (oEntry.sDimensionShortDesc.bIsNullOrEmpty())
                oEntry.sDimensionShortDesc = StringFunctions.Left(oEntry.sDimensionDesc, 1);
            return oEntry;
        }

        // Erstellt einen Teilbaum im Lagerdevice (tdWarehouse) jeweils in die Tabellen rekursiv
        private static bool mbCreateWarehouses(ClientInfo oClientInfo, int lDimension, clsWarehouseEntry[] oEntries, string sName, int lMainWarehouseID, int lParentID, ref string sErrMsg, bool bEdit, string sDelimiter)
        {
            // Recursion ends past the array or at the first level without an entry.
            if (lDimension < 0 || lDimension >= oEntries.Length) return true;
            clsWarehouseEntry oEntry = oEntries[lDimension];
            if (oEntry == null) return true;
            // A zero step becomes 1 on the shared entry, so every later call for this level sees 1
            // as well.
            if (oEntry.lDelta == 0) oEntry.lDelta = 1;
            int lNumber = oEntry.lStart;
            bool bResult;
            int lWarehouseID;
            string sWarehouseDesc;
            string sFormat;
            string sSqlCreate;
            string gsSQL;
            string sMovementExclusion;

            for (int lCount = 1; lCount <= oEntry.lCount; lCount++)
            {
                // Looks up an existing child of lParentID at this level with the current number.
                lWarehouseID = DataMethods.glGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "MainParentID=" + lMainWarehouseID + " AND DimensionID=" + lDimension + " AND DimensionNumber=" + lNumber + " AND ParentID=" + lParentID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // In edit mode numbers already in use are skipped by steps of lDelta, so only new
                // rows are created: with Start 1, Delta 1, Count 3 and numbers 1 and 2 present,
                // rows 3, 4 and 5 are added. Without edit mode, rows 1 and 2 would be updated and
                // 3 created.
                if (bEdit)
                {
                    while (lWarehouseID != 0)
                    {
                        lNumber += oEntry.lDelta;
                        lWarehouseID = DataMethods.glGetDBValue(oClientInfo, "WarehouseID", "tdWarehouses", "MainParentID=" + lMainWarehouseID + " AND DimensionID=" + lDimension + " AND DimensionNumber=" + lNumber + " AND ParentID=" + lParentID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }
                // lFormat sets zero-padding width: 3 turns 7 into "007", while 0 keeps "7".
                if (oEntry.lFormat == 0)
                    sFormat = DataTypeFunctions.gsCStr(lNumber);
                else
                    sFormat = StringFunctions.Format(lNumber, new string(Convert.ToChar("0"), oEntry.lFormat));
                // For example "Centr" + "." + "R" + "007" gives "Centr.R007", which becomes the
                // name prefix of the next level, such as "Centr.R007.F01".
                sWarehouseDesc = sName + sDelimiter + oEntry.sDimensionPrefix + sFormat;
                if (lWarehouseID == 0)
                {
                    lWarehouseID = RecordID.glGetNextRecordID(oClientInfo, "tdWarehouses");
                    sSqlCreate = "INSERT INTO tdWarehouses(WarehouseID,WarehouseDesc,AllowNegative,WarehouseType,CreationDate, CreationUser, ParentID, MainParentID, DimensionID, DimensionNumber)VALUES (" + lWarehouseID + "," + DataTools.gsStr2Sql(sWarehouseDesc) + ",2," + oEntry.lType + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + lParentID + "," + lMainWarehouseID + "," + lDimension + "," + lNumber + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSqlCreate);
                }
                else
                {
                    // Updating keeps the WarehouseID, so children found by ParentID in the
                    // recursion still hang under it.
                    gsSQL = "WarehouseDesc=" + DataTools.gsStr2Sql(sWarehouseDesc) + ",WarehouseType=" + oEntry.lType + ",ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "";
                    DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", gsSQL, "WarehouseID=" + lWarehouseID);
                }

                // The lock follows the level's type; an empty MovementExclusion resets it.
                sMovementExclusion = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdWarehouseTypes", "WarehouseTypeID=" + oEntry.lType, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMovementExclusion.bIsNotNullOrEmpty())
                    StockLock.glSetLock(oClientInfo, lWarehouseID, "Warehouse", sMovementExclusion, lWarehouseID);
                else StockLock.gbResetLock(oClientInfo, lWarehouseID, "Warehouse");

                // Builds the whole subtree of this row before moving on to the next number; the
                // recursive result is not used and the method returns true.
                bResult = mbCreateWarehouses(oClientInfo, lDimension + 1, oEntries, sWarehouseDesc, lMainWarehouseID, lWarehouseID, ref sErrMsg, bEdit, sDelimiter);
                lNumber += oEntry.lDelta;
            }
            return true;
        }

        /// <summary> Ermittelt den Start-Wert einer Bezeichnung. </summary>
        private static string msGetFirstDeviceNumber(ClientInfo oClientInfo, string sNumber, int lDeviceType)
        {
            // An empty number or "*" starts from the next free number after "LM000000"; a number
            // already used as a description is advanced, any other is returned unchanged.
            if (sNumber.bIsNullOrEmpty() || sNumber == "*")
                return msGetNextDeviceNumber(oClientInfo, "LM000000", lDeviceType);
            if (DataMethods.gbDBExists(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseDesc=" + DataTools.gsStr2Sql(sNumber), PublicEnums.wfEnumDataSources.wfDataSourceData))
                return msGetNextDeviceNumber(oClientInfo, sNumber, lDeviceType);
            return sNumber;
        }

        /// <summary> Berechnung der nächsten verfügbaren Lagermittelnummer.
        /// <para /> Beispiel msGetNextDeviceNumber("XY0099DEU") => "XY0100DEU"</summary>
        private static string msGetNextDeviceNumber(ClientInfo oClientInfo, string sNumber, int lDeviceType)
        {
            // Splits sNumber into leading text and trailing digits, increments the digits and
            // repeats until the description is unused.
            string sReturn = "";
            string sToAdd = "";
            int lCounter;
            int lStart = 0;
            int lNumberLen = StringFunctions.Len(sNumber);

            int lMaxLoops = StringFunctions.Len(sNumber);
            // Takes ever longer right-hand parts until one is not numeric: for "LM000005" that
            // happens at seven characters, giving 6 digits and lStart 2. A fully numeric string
            // never breaks, leaving lStart 0 and all characters as digits.
            for (lCounter = 1; lCounter <= lMaxLoops; lCounter++)
            {
                sReturn = StringFunctions.Right(sNumber, lCounter);
                //Prüfung ob es sich um einen String oder eine Zahl handelt
                if (!DataTypeFunctions.IsNumeric(sReturn))
                {
                    //ab hier Zahl
                    lNumberLen = lCounter - 1;
                    lStart = StringFunctions.Len(sNumber) - lNumberLen;
                    break;
                }
            }
            for (lCounter = 1; lCounter <= lNumberLen; lCounter++) sToAdd += "0";
            // For "LM000005" the digits "000005" give a counter of 6, formatted with "000000" as
            // "000006".
            sReturn = StringFunctions.Mid(sNumber, lStart + 1);
            lCounter = DataTypeFunctions.glCInt(sReturn) + 1;
            while (true)
            {
                //Prüfung der Länge der Lagermittelnummer
                if (StringFunctions.Len(Convert.ToString(lCounter)) < lNumberLen)
                    sReturn = StringFunctions.Format(lCounter, sToAdd);
                else
                    sReturn = DataTypeFunctions.gsCStr(lCounter);
                // Checks the complete description, leading text plus number, against existing
                // WarehouseDesc values.
                if (!DataMethods.gbDBExists(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseDesc=" + DataTools.gsStr2Sql(StringFunctions.Left(sNumber, lStart) + sReturn), PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    //ende: wenn letzte Nummerierung nicht vorahnden ist
                    break;
                }
                lCounter++;
            }
            return StringFunctions.Left(sNumber, lStart) + sReturn;
        }

        /// <summary>
        /// Sets InActive on the direct children of lParentID, then recurses into each child for its
        /// own children; the row lParentID itself is not updated here.
        /// </summary>
        private static bool mbSetInactive(ClientInfo oClientinfo, int lParentID, bool bInActive)
        {
            DataMethods2.glDBUpdate(oClientinfo, "tdWarehouses", "InActive=" + DataTypeFunctions.glCInt(bInActive), "ParentID=" + lParentID);
            Recordset oLocations = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdWarehouses", "ParentID=" + lParentID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oLocations.EOF)
            {
                if (!mbSetInactive(oClientinfo, oLocations.get_Item("WarehouseID").lValue, bInActive)) return false;
                oLocations.MoveNext();
            }
            return true;
        }
    }
}
