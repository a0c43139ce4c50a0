/*
 * Saves a product's stock and valuation settings from an edit dialog as one IBaseUpdate step.
 * gbBaseUpdate loads the dialog's new and original values as two XML snapshots and compares them
 * field by field; when they match, it also compares them with the stored tdProducts and
 * tdProductStockInfo values to decide whether any write is needed. When a write is needed, it
 * inserts or updates the product's stock info rows for the client's division and for division 0,
 * and recalculates ValuationPrice from the chosen price column. It then updates tdProducts from
 * the division-0 row and the dialog, writes the change log when it is enabled, calls
 * mbCheckProductUnit for the stock unit, and rebuilds the product lock when the lock type changed.
 * Failures add a translated message to oClientInfo.oErrors and return false; skipped or unchanged
 * saves return true.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.BusinessTasks.Base.Updates.General;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.BusinessTasks.Stock.StockValuation;

namespace dorrador.BusinessTasks.Base.Updates.Products
{
    /// <summary>
    /// Implements IBaseUpdate through one public entry point and declares no fields, so each call
    /// works only from its arguments and the database.
    /// </summary>
    public class ProductValuation : IBaseUpdate
    {
        /// <summary>
        /// Returns true when the step is skipped, nothing differs, or all writes succeed. Returns
        /// false after adding an error to oClientInfo.oErrors. The method opens no transaction of
        /// its own, so a false return after an insert or update leaves the earlier writes in place
        /// unless the caller rolls them back.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            // Starts at 0 so that an empty sRecordID falls through to sNewRecordID below.
            int lRecordID = 0;
            string sEditName;
            string sNewValues;
            string sOrigValues;
            // Both snapshots use the project's own XmlDocument, queried with XPath such as
            // //cboStockUnit, so each field is found anywhere in the document by its control name.
            dorrador.Sys.Xml.XmlDocument oXmlNew = new dorrador.Sys.Xml.XmlDocument();
            dorrador.Sys.Xml.XmlDocument oXmlOrig = new dorrador.Sys.Xml.XmlDocument();
            // Stays empty when the history tab did not send its field; an empty key skips the
            // master-record checks.
            string sMasterkeyforhistory = "";
            // Set by any check below that finds a difference and never reset to false. Only a true
            // value gets past the early return into the writes.
            bool blnAllwaysWrite = false;
            // New prices parsed from the dialog. They stay 0 when a field is missing or fails to
            // parse, because those errors are swallowed.
            decimal curCalcPurchasePrice = 0;
            decimal curCalcPurchasePriceDiv = 0;
            decimal curCalcPurchasePrice2 = 0;
            decimal curCalcPurchasePrice2Div = 0;
            // Main-warehouse keys as SQL text: the literal null for an empty field, otherwise the
            // integer value. They stay empty when the field is absent.
            string sMainWhKey = "";
            string sMainWhKeyDiv = "";
            string sAddFieldAssignments;
            string sSQL;
            string sSQL2;
            string sValWhere;
            int iNewValNumber = 0;
            int lOldVal = 0;
            string sValFld = "";
            // True when gbChangeLogWithValues reports value logging for 2000. It forces the stored
            // warehouse values to be read and the old prices to be parsed, so they can be logged.
            bool blnWriteOrigValues = false;
            // Old prices for the change log. They are assigned 0 first and parsed only when
            // logging and a write both apply.
            decimal curOrigCalcPurchasePrice;
            decimal curOrigCalcPurchasePriceDiv;
            decimal curOrigCalcPurchasePrice2;
            decimal curOrigCalcPurchasePrice2Div;
            int iOrigMainWarehouse;
            int iOrigMainWarehouseDiv;

            XmlNode NewRevenueBase;
            XmlNode NewReplaceMeanPurchasePrice;
            XmlNode NewReplaceNullValuation;
            XmlNode NewCalcPurchasePrice;
            XmlNode NewCalcPurchasePriceDiv;
            XmlNode NewCalcPurchasePrice2;
            XmlNode NewCalcPurchasePrice2Div;

            XmlNode NewMainWarehouse;
            XmlNode NewMainWarehouseDiv;
            XmlNode OrigRevenueBase;
            XmlNode OrigReplaceMeanPurchasePrice;
            XmlNode OrigReplaceNullValuation;
            XmlNode OrigCalcPurchasePrice;
            XmlNode OrigCalcPurchasePriceDiv;
            XmlNode OrigCalcPurchasePrice2;
            XmlNode OrigCalcPurchasePrice2Div;
            XmlNode OrigMainWarehouse;
            XmlNode OrigMainWarehouseDiv;
            // Per-field flags mark a price or warehouse whose new text differs from the original.
            // An existing stock row then gets only the flagged columns, not every value from the
            // dialog.
            bool blnWriteOrigCalcPurchasePrice;
            bool blnWriteOrigCalcPurchasePriceDiv;
            bool blnWriteOrigCalcPurchasePrice2;
            bool blnWriteOrigCalcPurchasePrice2Div;
            bool blnWriteOrigMainWarehouse;
            bool blnWriteOrigMainWarehouseDiv;
            // Holds ReplaceNullValuation as stored before this update. It chooses the fallback
            // price for stock rows whose ValuationPrice ends up as 0.
            int iOrigReplaceNullValuation;
            XmlNode NewAllowNegative;
            XmlNode NewStockUnit;
            XmlNode NewStockWithDrawalType;
            XmlNode NewStockWithDrawalProcedure;
            XmlNode NewDivisionDependency;
            XmlNode NewProductLockType;
            XmlNode OrigAllowNegative;
            XmlNode OrigStockUnit;
            XmlNode OrigStockWithDrawalType;
            XmlNode OrigStockWithDrawalProcedure;
            XmlNode OrigDivisionDependency;
            XmlNode OrigProductLockType;
            string sChgField;

            sEditName = oUpdate.sEditName;
            // An empty sRecordID leaves the ID at 0. A zero ID, as for a new record, is then taken
            // from sNewRecordID.
            if (oUpdate.sRecordID.bIsNotNullOrEmpty())
            {
                lRecordID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            }
            if (lRecordID == 0)
            {
                lRecordID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
            }

            // Both strings carry the whole dialog, so every field below is looked up by control
            // name in these two documents.
            sNewValues = oUpdate.sXmlNewValues;
            sOrigValues = oUpdate.sXmlOrigValues;

            // Both snapshots must parse and the new one must have a root element. Each failure
            // adds its own numbered message and stops before anything is written.
            if (!oXmlNew.loadXML(sNewValues))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-1) !"), "", wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            else if (!oXmlOrig.loadXML(sOrigValues))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-2)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            else if (oXmlNew.documentElement == null)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-2a)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            try
            {
                // kann es vorkommen, dass die Registerkarte nicht freigeschaltet ist. dann ist das Feld
                // nicht vorhanden....
                sMasterkeyforhistory = oXmlNew.documentElement.selectSingleNode("//txtXmlMasterPageRecordID7").text;
            }
            catch
            {
                // alles ok, ist aber so, daher kein Notfall
            }

            // A master key that holds the empty marker skips the whole update and reports success.
            if (sMasterkeyforhistory == "[$EMPTY$]")
                return true;

            // When the page points to a master record other than this one, the update continues
            // only if txtOrigProductID names that same master. For example, master "42" with
            // record "17" and txtOrigProductID 42 continues; a missing node or any other ID
            // returns true without writing.
            if (sMasterkeyforhistory.bIsNotNullOrEmpty())
            {
                if (sMasterkeyforhistory != oUpdate.sRecordID)
                {
                    bool blIsNew = true;
                    // The original product ID is read from the new snapshot, not the original one.
                    XmlNode xmlForKeyOrig = oXmlNew.selectSingleNode("//txtOrigProductID");
                    if (xmlForKeyOrig != null)
                    {
                        int lOldRecordId = DataTypeFunctions.glCInt(xmlForKeyOrig.text);
                        if (lOldRecordId == DataTypeFunctions.glCInt(sMasterkeyforhistory))
                        {
                            blIsNew = false;
                        }
                    }
                    if (blIsNew)
                    {
                        //Master Page, nach dem Objekt; d.h. nicht prüfen
                        return true;
                    }
                }
            }

            //Nicht updaten wenn aus Bewertung kopiert wird
            dorrador.Sys.Xml.XmlNode oXmlCombVal = oXmlNew.selectSingleNode("//txtCombValuation");
            // Only the presence of this node matters; its text is never read.
            if (oXmlCombVal != null)
            {
                return true;
            }

            // A record with no existing ID always writes, because there are no stored values to
            // compare with.
            if (DataTypeFunctions.glCInt(oUpdate.sRecordID) == 0)
                blnAllwaysWrite = true;

            // Stock settings from both snapshots. A node is null when the dialog did not send that
            // field.
            NewAllowNegative = oXmlNew.selectSingleNode("//cboAllowNegative");
            NewStockUnit = oXmlNew.selectSingleNode("//cboStockUnit");
            NewStockWithDrawalType = oXmlNew.selectSingleNode("//cboStockWithDrawalType");
            NewStockWithDrawalProcedure = oXmlNew.selectSingleNode("//cboStockWithDrawalProcedure");
            NewDivisionDependency = oXmlNew.selectSingleNode("//chkDivisionDependency");
            NewProductLockType = oXmlNew.selectSingleNode("//cboLockTypes");

            OrigAllowNegative = oXmlOrig.selectSingleNode("//cboAllowNegative");
            OrigStockUnit = oXmlOrig.selectSingleNode("//cboStockUnit");
            OrigStockWithDrawalType = oXmlOrig.selectSingleNode("//cboStockWithDrawalType");
            OrigStockWithDrawalProcedure = oXmlOrig.selectSingleNode("//cboStockWithDrawalProcedure");
            OrigDivisionDependency = oXmlOrig.selectSingleNode("//chkDivisionDependency");
            OrigProductLockType = oXmlOrig.selectSingleNode("//cboLockTypes");

            // Each comparison has its own try block. A missing node on either side throws, the
            // exception is swallowed and that field counts as unchanged, so one absent field does
            // not stop the other checks.
            try
            {
                if (NewAllowNegative.text != OrigAllowNegative.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                // Unlike most fields, a stock unit missing from either snapshot counts as a
                // change.
                if (NewStockUnit == null || OrigStockUnit == null)
                    blnAllwaysWrite = true;
                else if (NewStockUnit.text != OrigStockUnit.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                if (NewStockWithDrawalType.text != OrigStockWithDrawalType.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            // Compared without exceptions: both missing counts as unchanged, only one missing
            // counts as a change, and otherwise the two texts decide.
            if (NewStockWithDrawalProcedure == null)
            {
                if (OrigStockWithDrawalProcedure != null)
                    blnAllwaysWrite = true;
            }
            else
            {
                if (OrigStockWithDrawalProcedure != null)
                {
                    if (NewStockWithDrawalProcedure.text != OrigStockWithDrawalProcedure.text)
                        blnAllwaysWrite = true;
                }
                else
                    blnAllwaysWrite = true;
            }
            try
            {
                if (NewDivisionDependency.text != OrigDivisionDependency.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                if (NewProductLockType.text != OrigProductLockType.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }


            // Valuation and price fields from both snapshots, compared the same way as the stock
            // fields.
            NewRevenueBase = oXmlNew.selectSingleNode("//cboRevenueBase");
            NewDivisionDependency = oXmlNew.selectSingleNode("//chkDivisionDependency");
            NewReplaceMeanPurchasePrice = oXmlNew.selectSingleNode("//cboReplaceMeanPurchasePrice");
            NewReplaceNullValuation = oXmlNew.selectSingleNode("//cboReplaceNullValuation");
            NewCalcPurchasePrice = oXmlNew.selectSingleNode("//txtCalcPurchasePrice");
            NewCalcPurchasePriceDiv = oXmlNew.selectSingleNode("//txtCalcPurchasePriceDiv");
            NewCalcPurchasePrice2 = oXmlNew.selectSingleNode("//txtCalcPurchasePrice2");
            NewCalcPurchasePrice2Div = oXmlNew.selectSingleNode("//txtCalcPurchasePrice2Div");
            NewMainWarehouse = oXmlNew.selectSingleNode("//txtMainWarehouse");
            NewMainWarehouseDiv = oXmlNew.selectSingleNode("//txtMainWarehouseDiv");

            OrigRevenueBase = oXmlOrig.selectSingleNode("//cboRevenueBase");
            OrigDivisionDependency = oXmlOrig.selectSingleNode("//chkDivisionDependency");
            OrigReplaceMeanPurchasePrice = oXmlOrig.selectSingleNode("//cboReplaceMeanPurchasePrice");
            OrigReplaceNullValuation = oXmlOrig.selectSingleNode("//cboReplaceNullValuation");
            OrigCalcPurchasePrice = oXmlOrig.selectSingleNode("//txtCalcPurchasePrice");
            OrigCalcPurchasePriceDiv = oXmlOrig.selectSingleNode("//txtCalcPurchasePriceDiv");
            OrigCalcPurchasePrice2 = oXmlOrig.selectSingleNode("//txtCalcPurchasePrice2");
            OrigCalcPurchasePrice2Div = oXmlOrig.selectSingleNode("//txtCalcPurchasePrice2Div");
            OrigMainWarehouse = oXmlOrig.selectSingleNode("//txtMainWarehouse");
            OrigMainWarehouseDiv = oXmlOrig.selectSingleNode("//txtMainWarehouseDiv");


            // Reset before the comparisons so that only fields found changed below are written
            // into an existing stock row.
            blnWriteOrigCalcPurchasePrice = false;
            blnWriteOrigCalcPurchasePriceDiv = false;
            blnWriteOrigCalcPurchasePrice2 = false;
            blnWriteOrigCalcPurchasePrice2Div = false;
            blnWriteOrigMainWarehouse = false;
            blnWriteOrigMainWarehouseDiv = false;


            try
            {
                // Revenue base 9 on either side forces a write even when it is unchanged, so a
                // product valued at the supplier price gets its ValuationPrice set again on each
                // save. If either node is missing, neither check takes effect.
                if (NewRevenueBase.text != OrigRevenueBase.text)
                    blnAllwaysWrite = true;
                if (NewRevenueBase.text == "9" || OrigRevenueBase.text == "9")
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                if (NewReplaceMeanPurchasePrice.text != OrigReplaceMeanPurchasePrice.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                if (NewReplaceNullValuation.text != OrigReplaceNullValuation.text)
                    blnAllwaysWrite = true;
            }
            catch
            {
            }
            try
            {
                // A changed price forces the write and also marks that column for the partial
                // update of an existing row. The three other price checks work the same way.
                if (NewCalcPurchasePrice.text != OrigCalcPurchasePrice.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigCalcPurchasePrice = true;
                }
            }
            catch
            {
            }
            try
            {
                if (NewCalcPurchasePriceDiv.text != OrigCalcPurchasePriceDiv.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigCalcPurchasePriceDiv = true;
                }
            }
            catch
            {
            }
            try
            {
                if (NewCalcPurchasePrice2.text != OrigCalcPurchasePrice2.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigCalcPurchasePrice2 = true;
                }
            }
            catch
            {
            }
            try
            {
                if (NewCalcPurchasePrice2Div.text != OrigCalcPurchasePrice2Div.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigCalcPurchasePrice2Div = true;
                }
            }
            catch
            {
            }
            // Checked without exceptions: a warehouse field present in only one snapshot counts as
            // changed and is flagged for writing, while both absent leaves it alone.
            if (OrigMainWarehouse != null && NewMainWarehouse != null)
            {
                if (NewMainWarehouse.text != OrigMainWarehouse.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigMainWarehouse = true;
                }
            }
            else if (OrigMainWarehouse != null || NewMainWarehouse != null)
            {
                blnAllwaysWrite = true;
                blnWriteOrigMainWarehouse = true;
            }

            if (OrigMainWarehouseDiv != null && NewMainWarehouseDiv != null)
            {
                if (NewMainWarehouseDiv.text != OrigMainWarehouseDiv.text)
                {
                    blnAllwaysWrite = true;
                    blnWriteOrigMainWarehouseDiv = true;
                }
            }
            else if (OrigMainWarehouseDiv != null || NewMainWarehouseDiv != null)
            {
                blnAllwaysWrite = true;
                blnWriteOrigMainWarehouseDiv = true;
            }

            // Read from tdProducts before this method updates the product. It therefore reflects
            // the previous stored setting, not the dialog's cboReplaceNullValuation.
            iOrigReplaceNullValuation = DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts",
                "ProductID=" + lRecordID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
            if (iOrigReplaceNullValuation == 9) // Lieferantenpreis
                blnAllwaysWrite = true;


            if (!blnAllwaysWrite)
            {
                // A product with no stock info row at all must be written, so the insert path
                // below creates its rows.
                if (!DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductStockInfo", "ProductID=" + DataTypeFunctions.glCInt(lRecordID).ToString()))
                    blnAllwaysWrite = true;
            }

            // Missing or unparsable new prices leave 0, and an inserted stock row then receives
            // that 0.
            try
            {
                curCalcPurchasePrice = DataTypeFunctions.gcCCur(NewCalcPurchasePrice.text);
            }
            catch
            {
            }
            try
            {
                curCalcPurchasePriceDiv = DataTypeFunctions.gcCCur(NewCalcPurchasePriceDiv.text);
            }
            catch
            {
            }
            try
            {
                curCalcPurchasePrice2 = DataTypeFunctions.gcCCur(NewCalcPurchasePrice2.text);
            }
            catch
            {
            }
            try
            {
                curCalcPurchasePrice2Div = DataTypeFunctions.gcCCur(NewCalcPurchasePrice2Div.text);
            }
            catch
            {
            }
            curOrigCalcPurchasePrice = 0;
            curOrigCalcPurchasePriceDiv = 0;
            curOrigCalcPurchasePrice2 = 0;
            curOrigCalcPurchasePrice2Div = 0;
            // Old prices are needed only for the change log, so they are parsed only when value
            // logging is on and a write will follow; otherwise they stay 0.
            blnWriteOrigValues = ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 2000);
            if (blnWriteOrigValues && blnAllwaysWrite)
            {
                try
                {
                    curOrigCalcPurchasePrice = DataTypeFunctions.gcCCur(OrigCalcPurchasePrice.text);
                }
                catch
                {
                }
                try
                {
                    curOrigCalcPurchasePriceDiv = DataTypeFunctions.gcCCur(OrigCalcPurchasePriceDiv.text);
                }
                catch
                {
                }
                try
                {
                    curOrigCalcPurchasePrice2 = DataTypeFunctions.gcCCur(OrigCalcPurchasePrice2.text);
                }
                catch
                {
                }
                try
                {
                    curOrigCalcPurchasePrice2Div = DataTypeFunctions.gcCCur(OrigCalcPurchasePrice2Div.text);
                }
                catch
                {
                }
            }

            // When both snapshots agree, the stored tdProducts settings are compared with the new
            // dialog values, so a stored value that differs from the dialog's original still
            // triggers a write.
            if (!blnAllwaysWrite)
            {

                // A fresh read; none of its values are written back.
                Recordset rsMoveIO = DataMethods.grsGetDBRecordset(oClientInfo,
                    "AllowNegative,StockUnit,StockWithDrawalType,StockWithDrawalProcedure,DivisionDependency",
                    "tdProducts", "ProductID=" + lRecordID.ToString(),
                    "", "", wfEnumDataSources.wfDataSourceData);
                // Without a product row none of these checks runs, and the decision rests on the
                // stock-row checks below.
                if (!rsMoveIO.EOF)
                {
                    string sStockUnit = "";
                    int lStockWithDrawalProcedure = 0;

                    // A missing stock unit compares as an empty string, and a missing withdrawal
                    // procedure compares as 0.
                    if (NewStockUnit != null)
                        sStockUnit = NewStockUnit.text;
                    if (NewStockWithDrawalProcedure != null)
                        lStockWithDrawalProcedure = DataTypeFunctions.glCInt(NewStockWithDrawalProcedure.text);

                    // Stored integer columns are compared with the dialog text converted by
                    // glCInt. A missing node skips the check rather than counting as a change.
                    if (NewAllowNegative != null
                        && rsMoveIO.get_Item("AllowNegative").lValue != DataTypeFunctions.glCInt(NewAllowNegative.text))
                        blnAllwaysWrite = true;

                    // Compared unconditionally, so a stored unit with an absent dialog field
                    // counts as a change.
                    if (rsMoveIO.get_Item("StockUnit").sValue != sStockUnit)
                        blnAllwaysWrite = true;

                    if (NewStockWithDrawalType != null
                        && rsMoveIO.get_Item("StockWithDrawalType").lValue != DataTypeFunctions.glCInt(
                            NewStockWithDrawalType.text))
                        blnAllwaysWrite = true;

                    // The procedure is compared only when the stored withdrawal type is not 2.
                    // Type 2 is also the case in which the write below sets the procedure to 0.
                    if (rsMoveIO.get_Item("StockWithDrawalType").lValue != 2
                        && rsMoveIO.get_Item("StockWithDrawalProcedure").lValue != lStockWithDrawalProcedure)
                        blnAllwaysWrite = true;


                    // Same pattern for division dependency: only a present node that differs from
                    // the stored value counts.
                    if (NewDivisionDependency != null
                        && rsMoveIO.get_Item("DivisionDependency").lValue != DataTypeFunctions.glCInt(
                            NewDivisionDependency.text))
                        blnAllwaysWrite = true;
                }
            }

            iOrigMainWarehouse = 0;
            iOrigMainWarehouseDiv = 0;
            int iMainWhKey = 0;
            int iMainWhKeyDiv = 0;

            // Empty text becomes the SQL literal null and iMainWhKey stays 0. Otherwise the text
            // is converted to an integer and written back as that integer's string, so the SQL
            // text and iMainWhKey agree.
            if (NewMainWarehouse != null)
            {
                sMainWhKey = NewMainWarehouse.text;
                if (sMainWhKey.bIsNullOrEmpty())
                    sMainWhKey = "null";
                else
                {
                    iMainWhKey = DataTypeFunctions.glCInt(sMainWhKey);
                    sMainWhKey = iMainWhKey.ToString();
                }
            }

            // Same normalisation for the Div warehouse field, which feeds the division-0 stock
            // row.
            if (NewMainWarehouseDiv != null)
            {
                sMainWhKeyDiv = NewMainWarehouseDiv.text;
                if (sMainWhKeyDiv.bIsNullOrEmpty())
                    sMainWhKeyDiv = "null";
                else
                {
                    iMainWhKeyDiv = DataTypeFunctions.glCInt(sMainWhKeyDiv);
                    sMainWhKeyDiv = iMainWhKeyDiv.ToString();
                }
            }

            // Compares the stored main warehouse of the division-0 row with the dialog's Div
            // warehouse. The next block pairs the client division's row with txtMainWarehouse.
            // Both read when logging needs the old values; otherwise the second read is skipped
            // once the first has forced a write.
            if (blnWriteOrigValues || !blnAllwaysWrite)
            {
                sAddFieldAssignments = "ProductID=" + lRecordID.ToString() +
                                       " AND DivisionNr=0 AND VariantID=0";
                iOrigMainWarehouse = DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo",
                    sAddFieldAssignments, 0, wfEnumDataSources.wfDataSourceData);
                if (iOrigMainWarehouse != iMainWhKeyDiv)
                    blnAllwaysWrite = true;
            }
            // The client division's row, variant 0, whose stored warehouse is later logged under
            // the division-suffixed column.
            if (blnWriteOrigValues || !blnAllwaysWrite)
            {
                sAddFieldAssignments = "ProductID=" + lRecordID.ToString() +
                                       " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() +
                                       " AND VariantID=0";
                iOrigMainWarehouseDiv = DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo",
                    sAddFieldAssignments, 0, wfEnumDataSources.wfDataSourceData);
                if (iOrigMainWarehouseDiv != iMainWhKey)
                    blnAllwaysWrite = true;
            }




            ///  wenn alle Werte der Felder im Änderungsdialog gleich den Werten vorher sind
            if (!blnAllwaysWrite)
            {
                // Nothing differs from the stored state, so the step succeeds without touching the
                // database.
                return true;
            }
            else
            {
                // Insert template for a missing stock row with VariantID 0. The product ID in $1$
                // is filled once here because both inserts below share it; the other placeholders
                // are filled per division.
                sSQL = "Insert into tdProductStockInfo(ProductID,DivisionNr,CalcPurchasePrice,MainWarehouse,VariantID,CalcPurchasePrice2)" +
                    " Values($1$,$2$,$3$,$4$,0,$5$)";

                sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(lRecordID), true);

                // Assignments for the client division's row, collected only for flagged columns
                // and joined by commas. For example, a changed CalcPurchasePrice plus a changed
                // warehouse key 7 gives "CalcPurchasePrice=<price>,MainWarehouse=7". The Div
                // prices belong to the division-0 row instead.
                sAddFieldAssignments = "";
                if (blnWriteOrigCalcPurchasePrice)
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "CalcPurchasePrice=" + DataTypeFunctions.Str(curCalcPurchasePrice);
                }
                if (blnWriteOrigCalcPurchasePrice2)
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "CalcPurchasePrice2=" + DataTypeFunctions.Str(curCalcPurchasePrice2);
                }

                if (blnWriteOrigMainWarehouse)
                {
                    // An absent warehouse field leaves sMainWhKey empty, and it is written as null
                    // here.
                    if (sMainWhKey.bIsNullOrEmpty())
                        sMainWhKey = "null";
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "MainWarehouse=" + sMainWhKey;
                }
                // Addresses one row: this product, the client's division, variant 0.
                sValWhere = "ProductID=" + lRecordID.ToString() +
                            " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() +
                            " AND VariantID=0";

                // An existing row is updated only when some column was flagged, so a write forced
                // by other fields leaves its prices and warehouse untouched.
                if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductStockInfo", sValWhere))
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sAddFieldAssignments,
                            sValWhere);
                }
                else
                {
                    /// neuer Satz
                    sSQL2 = StringFunctions.Replace(sSQL, "$2$", oClientInfo.oClientProperties.lDivisionNr.ToString(), true);
                    // A new row receives all three values whether they are flagged or not. A
                    // warehouse key that converts to 0 is inserted as null.
                    sSQL2 = StringFunctions.Replace(sSQL2, "$3$", DataTypeFunctions.Str(curCalcPurchasePrice), true);
                    sSQL2 = StringFunctions.Replace(sSQL2, "$5$", DataTypeFunctions.Str(curCalcPurchasePrice2), true);
                    if (DataTypeFunctions.glCInt(sMainWhKey) == 0)
                        sSQL2 = StringFunctions.Replace(sSQL2, "$4$", "null", true);
                    else
                        sSQL2 = StringFunctions.Replace(sSQL2, "$4$", sMainWhKey, true);
                    // A result of 0 means no row was inserted; this aborts with message 3 before
                    // the division-0 row is touched.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL2) == 0)
                    {
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-3)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }


                // Same assembly for the division-0 row, fed by the dialog's Div fields. When the
                // client division is itself 0, both blocks address the same row and these
                // assignments are applied second.
                sAddFieldAssignments = "";
                if (blnWriteOrigCalcPurchasePriceDiv)
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "CalcPurchasePrice=" + DataTypeFunctions.Str(curCalcPurchasePriceDiv);
                }
                if (blnWriteOrigCalcPurchasePrice2Div)
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "CalcPurchasePrice2=" + DataTypeFunctions.Str(curCalcPurchasePrice2Div);
                }
                if (blnWriteOrigMainWarehouseDiv)
                {
                    if (sMainWhKeyDiv.bIsNullOrEmpty())
                        sMainWhKeyDiv = "null";
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        sAddFieldAssignments += ",";
                    sAddFieldAssignments += "MainWarehouse=" + sMainWhKeyDiv;
                }
                sValWhere = "ProductID=" + lRecordID.ToString() +
                            " AND DivisionNr=0 AND VariantID=0";

                // As above, an existing division-0 row is updated only when something was flagged.
                if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductStockInfo", sValWhere))
                {
                    if (sAddFieldAssignments.bIsNotNullOrEmpty())
                        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sAddFieldAssignments,
                            sValWhere);
                }
                else
                {
                    /// neuer Satz
                    sSQL2 = StringFunctions.Replace(sSQL, "$2$", "0", true);
                    // Here the prices are formatted with gs2Sql, and only an empty warehouse key
                    // becomes null, so a key of "0" is inserted as 0.
                    sSQL2 = StringFunctions.Replace(sSQL2, "$3$", curCalcPurchasePriceDiv.gs2Sql(), true);
                    sSQL2 = StringFunctions.Replace(sSQL2, "$5$", curCalcPurchasePrice2Div.gs2Sql(), true);
                    if (sMainWhKeyDiv.bIsNullOrEmpty())
                        sSQL2 = StringFunctions.Replace(sSQL2, "$4$", "null", true);
                    else
                        sSQL2 = StringFunctions.Replace(sSQL2, "$4$", sMainWhKeyDiv, true);
                    // A failed insert aborts with message 4, after the client division's row may
                    // already have been written.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL2) == 0)
                    {
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-4)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }

                // The new revenue base chooses the stock info column that becomes the valuation
                // price; an absent node leaves 0.
                iNewValNumber = 0;
                try
                {
                    //Neue Bewertung
                    iNewValNumber = DataTypeFunctions.glCInt(NewRevenueBase.text);
                }
                catch
                {
                }

                // Codes 1 to 8 name a price column of tdProductStockInfo, so the update copies
                // that column row by row. Code 9 inlines the supplier price as one number for
                // every row. Code 0 and any unlisted code leave sValFld empty, which sets
                // ValuationPrice to 0.
                switch (iNewValNumber)
                {
                    case 0:
                        //Keine Bewertung
                        break;
                    case 1:
                        sValFld = "MeanPurchasePrice";
                        break;
                    case 2:
                        sValFld = "AverageStockPrice";
                        break;
                    case 3:
                        sValFld = "LastPurchasePrice";
                        break;
                    case 4:
                        sValFld = "AveragePurchasePrice";
                        break;
                    case 5:
                        sValFld = "CalcPurchasePrice";
                        break;
                    case 8:
                        sValFld = "CalcPurchasePrice2";
                        break;
                    case 7:
                        sValFld = "AverageManufacturingPrice";
                        break;
                    case 6:
                        sValFld = "LastManufacturingPrice";
                        break;
                    case 9:
                        sValFld = DataTypeFunctions.Str(Valuation.gcGetSupplierPrice(oClientInfo, lRecordID));
                        break;
                }

                // With base 5, for example, the assignment becomes "ValuationPrice =
                // CalcPurchasePrice", a column reference rather than a value.
                if (sValFld.bIsNullOrEmpty())
                    sSQL = "ValuationPrice = 0";
                else
                    sSQL = "ValuationPrice = " + sValFld;

                // The filter has no division or variant condition, so every stock info row of the
                // product is recalculated. Zero affected rows is reported as message 5.
                sValWhere = "ProductID= " + lRecordID.ToString();

                if (DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sSQL, sValWhere) == 0)
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-5)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                else
                {
                    // Second pass using the previously stored ReplaceNullValuation with the same
                    // code-to-column mapping. It fills only rows whose valuation came out as 0;
                    // for example, code 3 copies LastPurchasePrice into those rows. Unknown codes
                    // clear sValFld and skip this update.
                    switch (iOrigReplaceNullValuation)
                    {
                        //Alte Bewertung
                        case 1:
                            sValFld = "MeanPurchasePrice";
                            break;
                        case 2:
                            sValFld = "AverageStockPrice";
                            break;
                        case 3:
                            sValFld = "LastPurchasePrice";
                            break;
                        case 4:
                            sValFld = "AveragePurchasePrice";
                            break;
                        case 5:
                            sValFld = "CalcPurchasePrice";
                            break;
                        case 8:
                            sValFld = "CalcPurchasePrice2";
                            break;
                        case 6:
                            sValFld = "LastManufacturingPrice";
                            break;
                        case 7:
                            sValFld = "AverageManufacturingPrice";
                            break;
                        case 9:
                            sValFld = DataTypeFunctions.Str(Valuation.gcGetSupplierPrice(oClientInfo, lRecordID));
                            break;
                        default:
                            sValFld = "";
                            break;
                    }

                    if (sValFld.bIsNotNullOrEmpty())
                    {
                        sSQL = "ValuationPrice = " + sValFld;

                        // The extra condition limits this update to rows still at 0, so values set
                        // by the first pass are kept; its affected-row count is not checked.
                        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sSQL, sValWhere + " AND ValuationPrice = 0");
                    }

                    try
                    {
                        // The new withdrawal type from the dialog, 0 when the node is missing. It
                        // is always written to tdProducts below.
                        lOldVal = DataTypeFunctions.glCInt(oXmlNew.selectSingleNode("//cboStockWithDrawalType").text);
                    }
                    catch
                    {
                    }


                    /// Logging
                    sSQL = "ValuationPrice=ISNULL(psi.ValuationPrice,0), Stock = ISNULL(psi.Stock, 0)";
                    Recordset rsOrig = null;
                    Recordset rsNew = null;
                    sChgField = "";
                    // Reads the current product settings before the product update, for the change
                    // log. The price and warehouse columns are literal placeholders, suffixed with
                    // the division number (for example CalcPurchasePrice_3 for division 3), and
                    // are filled in memory after the update because their values live in
                    // tdProductStockInfo.
                    if (blnWriteOrigValues)
                    {
                        //Original-Salesen holen
                        sChgField = "0.0 AS CalcPurchasePrice, 0.0 AS CalcPurchasePrice2, 0.0 AS CalcPurchasePrice_" + oClientInfo.oClientProperties.lDivisionNr.ToString()
                            + ", 0.0 AS CalcPurchasePrice2_" + oClientInfo.oClientProperties.lDivisionNr.ToString()
                            + ",0 AS MainWarehouse, 0 AS MainWarehouse_" + oClientInfo.oClientProperties.lDivisionNr.ToString();
                        rsOrig = DataMethods.grsGetDBRecordset(oClientInfo,
                        "AllowNegative,StockUnit,StockWithDrawalType,StockWithDrawalProcedure,DivisionDependency,LockTypes," + sChgField,
                        "tdProducts", "ProductID=" + lRecordID.ToString(),
                        "", "", wfEnumDataSources.wfDataSourceData);
                    }
                    // AllowNegative is assigned only when the dialog sent a non-empty value;
                    // otherwise the stored value stays.
                    if (NewAllowNegative != null && NewAllowNegative.text.bIsNotNullOrEmpty())
                        sSQL += ",AllowNegative=" + DataTypeFunctions.glCInt(NewAllowNegative.text).ToString();

                    // A missing stock unit clears the column to NULL.
                    if (NewStockUnit != null)
                        sSQL += ",StockUnit=" + DataTools.gsStr2Sql(NewStockUnit.text);
                    else
                        sSQL += ",StockUnit=NULL";
                    sSQL += ",StockWithDrawalType=" + lOldVal.ToString();
                    // Withdrawal type 2 forces procedure 0; otherwise the dialog's procedure is
                    // used. If either node is missing, the exception skips this assignment and the
                    // column keeps its stored value.
                    try
                    {
                        if (DataTypeFunctions.glCInt(oXmlNew.selectSingleNode("//cboStockWithDrawalType").text) == 2)
                            sSQL += ",StockWithDrawalProcedure=0";
                        else
                            sSQL += ",StockWithDrawalProcedure=" + DataTypeFunctions.glCInt(NewStockWithDrawalProcedure.text).ToString();
                    }
                    catch
                    {
                    }
                    // A missing node skips this assignment in the same way.
                    try
                    {
                        sSQL += ",DivisionDependency=" + DataTypeFunctions.glCInt(NewDivisionDependency.text).ToString();
                    }
                    catch
                    {
                    }
                    // An empty or missing lock type clears LockTypes to null.
                    string sLockType = "";
                    if (NewProductLockType != null)
                        sLockType = NewProductLockType.text;
                    if (sLockType.bIsNotNullOrEmpty())
                        sSQL += ",LockTypes=" + DataTypeFunctions.glCInt(sLockType).ToString();
                    else
                        sSQL += ",LockTypes=null";

                    // The FROM clause with a LEFT JOIN to the division-0, variant-0 stock row
                    // follows the assignments, so ValuationPrice and Stock in tdProducts take that
                    // row's values, or 0 when the row does not exist.
                    sSQL += " FROM tdProducts p "
                        + " LEFT JOIN tdProductStockInfo psi ON p.ProductID = psi.ProductID AND psi.DivisionNr = 0 AND psi.VariantID = 0";

                    // The filter is built as a template and filled with the product ID.
                    sValWhere = "p.ProductID=$1$";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", DataTypeFunctions.gsCStr(lRecordID), true);
                    sValWhere = StringFunctions.Replace(sValWhere, "$1$", DataTypeFunctions.gsCStr(lRecordID), true);
                    var dr = DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSQL, sValWhere);
                    // Zero rows means the product was not updated; this aborts with message 6
                    // while the stock info writes above stay in place.
                    if (dr == 0)
                    {
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-6)!"), "", wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    else
                    {
                        // Logging feuern
                        if (blnWriteOrigValues)
                        {
                            //Original-Daten bei Änderungen schreiben für das Logging
                            rsNew = DataMethods.grsGetDBRecordset(oClientInfo,
                            "AllowNegative,StockUnit,StockWithDrawalType,StockWithDrawalProcedure,DivisionDependency,LockTypes," + sChgField,
                            "tdProducts", "ProductID=" + lRecordID.ToString(),
                            "", "", wfEnumDataSources.wfDataSourceData);

                            // The placeholders are filled only when both reads found the product,
                            // but the log is written in any case with whatever the recordsets
                            // hold.
                            if (!rsNew.EOF && !rsOrig.EOF)
                            {
                                // A procedure that was empty before and 0 now is set to 0 on the
                                // old side too, so the two recordsets hold the same value for it.
                                if (rsOrig.get_Item("StockWithDrawalProcedure").sValue.bIsNullOrEmpty()
                                    && rsNew.get_Item("StockWithDrawalProcedure").sValue == "0")
                                    rsOrig.get_Item("StockWithDrawalProcedure").Value = "0";
                                // Old prices come from the dialog's original snapshot and new ones
                                // from its new values, not from the database. The unsuffixed
                                // MainWarehouse logs the division-0 row against
                                // txtMainWarehouseDiv, and the suffixed one logs the client
                                // division's row against txtMainWarehouse.
                                rsOrig.get_Item("CalcPurchasePrice").Value = curOrigCalcPurchasePrice;
                                rsNew.get_Item("CalcPurchasePrice").Value = curCalcPurchasePrice;
                                rsOrig.get_Item("CalcPurchasePrice_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = curOrigCalcPurchasePriceDiv;
                                rsNew.get_Item("CalcPurchasePrice_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = curCalcPurchasePriceDiv;
                                rsOrig.get_Item("CalcPurchasePrice2").Value = curOrigCalcPurchasePrice2;
                                rsNew.get_Item("CalcPurchasePrice2").Value = curCalcPurchasePrice2;
                                rsOrig.get_Item("CalcPurchasePrice2_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = curOrigCalcPurchasePrice2Div;
                                rsNew.get_Item("CalcPurchasePrice2_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = curCalcPurchasePrice2Div;
                                rsOrig.get_Item("MainWarehouse").Value = iOrigMainWarehouse;
                                rsNew.get_Item("MainWarehouse").Value = iMainWhKeyDiv;
                                rsOrig.get_Item("MainWarehouse_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = iOrigMainWarehouseDiv;
                                rsNew.get_Item("MainWarehouse_" + oClientInfo.oClientProperties.lDivisionNr.ToString()).Value = iMainWhKey;
                            }
                            // Receives both recordsets under the key "Products" and the product
                            // ID.
                            ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", lRecordID.ToString(), "", rsOrig, rsNew);
                        }

                        // Einheit in der tdProductUnits nachschauen
                        Recordset rsSetup = DataMethods.grsGetDBRecordset(oClientInfo,
                        "ProductID,BaseUnit,BaseDecimals,MainSupplier,StockUnit",
                        "tdProducts", "ProductID=" + lRecordID.ToString(),
                        "", "", wfEnumDataSources.wfDataSourceData);

                        // Runs after the product update, so rsSetup holds the stock unit just
                        // written. It adds that unit to the product's units when needed, and
                        // exceptions raised there propagate as wfAppException.
                        mbCheckProductUnit(oClientInfo, rsSetup, rsSetup.get_Fields("StockUnit").sValue);

                        ///  12.11 Lagersperre aufbauen (mit neuer Lagersperrenstruktur 28.9.06)
                        if (NewProductLockType != null && OrigProductLockType != null
                            && NewProductLockType.text != OrigProductLockType.text)
                        {
                            // The existing product lock is cleared before any new one is built, so
                            // a change to lock type 0, or to a type without a movement exclusion,
                            // ends with no lock. This only runs when both snapshots carry a lock
                            // type and the two differ.
                            if (!StockLock.gbResetLock(oClientInfo, lRecordID, "Products"))
                            {
                                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen der Artikelsperre"), "", wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                            if (DataTypeFunctions.glCInt(NewProductLockType.text) != 0)
                            {
                                // The lock type's MovementExclusion is passed to glSetLock; an
                                // empty value sets no new lock.
                                string sMovEx = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdProductLockTypes", "LockID=" + DataTypeFunctions.glCInt(NewProductLockType.text).ToString());
                                if (sMovEx.bIsNotNullOrEmpty())
                                {
                                    // The product's ProductNumber is passed twice, as both key
                                    // arguments, together with the movement exclusion, 0 and "*"
                                    // as they stand.
                                    string sPrimaryKeyProduct = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lRecordID.ToString());
                                    if (StockLock.glSetLock(oClientInfo, lRecordID, "Products", sMovEx, 0, sPrimaryKeyProduct, sPrimaryKeyProduct, "*") == 0)
                                    {
                                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Artikelsperre"), "", wfEnumErrorTypes.wfErrorTypeError);
                                        return false;
                                    }
                                }
                            }
                        }
                        // Reached only after every write succeeded, and after the log and lock
                        // steps when they apply.
                        return true;
                    }
                }

            }
        }

        /// <summary>
        /// Returns true without writing when the unit is null, empty, equal to the base unit, or
        /// already listed in tdProductUnits for the product. Otherwise it inserts the unit with
        /// conversion factor 1 and the product's BaseDecimals. rs must hold ProductID, BaseUnit and
        /// BaseDecimals of one product on its current row.
        /// </summary>
        private bool mbCheckProductUnit(ClientInfo oClientInfo, Recordset rs, string sUnit)
        {
            try
            {
                if (DataTypeFunctions.IsDBNull(sUnit))
                    return true;
                if (sUnit.bIsNullOrEmpty())
                    return true;
                if (sUnit == rs.get_Fields("BaseUnit").sValue)
                    return true;
                // Compares with the quoted unit text, so matching depends on how the database
                // compares strings.
                if (DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits",
                    "ProductID=" + rs.get_Fields("ProductID").lValue.ToString()
                    + " AND Unit=" + DataTools.gsStr2Sql(sUnit)))
                    return true;

                // For example, unit "box" for product 42 with 2 base decimals produces VALUES (42,
                // the quoted box, 1, 2).
                string sSQL = "INSERT INTO tdProductUnits("
                    + "ProductID,Unit,UnitConversion,UnitDecimals) VALUES ("
                    + rs.get_Fields("ProductID").lValue.ToString() + ","
                    + DataTools.gsStr2Sql(sUnit)
                    + ",1,"
                    + rs.get_Fields("BaseDecimals").lValue.ToString()
                    + ")";
                // True only when exactly one row was inserted.
                return DataMethods2.glDBExecute(oClientInfo, sSQL) == 1;
            }
            catch (Exception ex)
            {
                // Any exception, including a missing column in rs, is rethrown as wfAppException
                // prefixed with the method name, keeping only the original message.
                throw new wfAppException("mbCheckProductUnit:" + ex.Message);
            }
        }
    }
}
