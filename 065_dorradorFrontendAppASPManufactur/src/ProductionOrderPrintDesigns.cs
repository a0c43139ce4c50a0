/*
 * Loads, edits, saves and prints a production-order print design. The design is a header row from
 * tdProductionOrderPrintDesigns, held in a property bag, plus a list of position designs that each
 * name a custom report. gbLoad fills the bag and the positions and takes an XML snapshot. gbSave
 * compares that snapshot with the current XML to build an insert or an update, and can go on to
 * save the positions under the parent's ID. gsGetPrintHTML walks the positions and sorts each
 * report into a print kind by its ReportingPage. It adds one parameterised Print per matching
 * order or component to a PrintOutput, can recurse into referenced sub-orders, and renders HTML
 * once at the top level.
 */
using System;
using System.Linq;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.FrontendApp.Print;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;
using dorrador.Sys.Main;
using DataMethods2 = dorrador.Sys.Data.DataMethods2;
using TableDefFunctions = dorrador.Sys.Main.TableDefFunctions;
using DataMethods = dorrador.Sys.Data.DataMethods;
using System.Windows.Forms;

namespace dorrador.FrontendApp.ASPManufacturing
{
    using Print = dorrador.FrontendApp.Print.Print;
    public class ProductionOrderPrintDesigns
    {
        /// <summary>
        /// Backing store for oMember, created on first access; nothing in this class resets it.
        /// </summary>
        DynamicObject moDynamic = null;
        /// <summary>
        /// Backing store for PrintPositions; mbClear sets it to null, so the next access starts an
        /// empty collection.
        /// </summary>
        ProductionOrderPrintPositions moPrintPositions = null;
        /// <summary>
        /// XML snapshot of the last loaded or saved state, in the form sXml(false) writes. gbSave's
        /// update branch passes it as the before-image next to the current XML. gbNew and mbClear
        /// reset it to an empty root element.
        /// </summary>
        public string msXMLLoadValues = "";

        /// <summary>
        /// Property bag holding the design's columns. gbLoad fills it from a recordset,
        /// gbInitFromXML fills it from element texts, and sXml writes it out element by element.
        /// </summary>
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null)
                {
                    moDynamic = new DynamicObject();
                }
                return moDynamic;
            }
        }

        /// <summary>
        /// Reads ProductionOrderPrintID from the bag and gives 0 when it is not set; gbSave takes 0
        /// as the signal to insert rather than update.
        /// </summary>
        public int lProductionOrderPrintID
        {
            get
            {
                return oMember.get_lProp("ProductionOrderPrintID", 0);
            }
        }
        /// <summary>
        /// Position designs in the order they were added; gbLoad adds them sorted by OrderIndex,
        /// and gsGetPrintHTML prints them in that order.
        /// </summary>
        public ProductionOrderPrintPositions PrintPositions
        {
            get
            {
                if (moPrintPositions == null)
                    moPrintPositions = new ProductionOrderPrintPositions();
                return moPrintPositions;
            }
        }

        /// <summary>
        /// Fasst alle Druckvorlagen zum Auftrag für das Drucken zusammen
        /// </summary>
        public string gsGetPrintHTML(ClientInfo oClientInfo, bool bShowSubOrders, int lProductionOrderID)
        {
            PrintOutput oSubPrintContainer = null;
            // Prints the whole order at quantity 1; the overload chain supplies position 0 and a
            // null container, so the HTML is rendered and returned.
            return gsGetPrintHTML(oClientInfo, bShowSubOrders, lProductionOrderID, ref oSubPrintContainer, 1);
        }
        public string gsGetPrintHTML(ClientInfo oClientInfo, bool bShowSubOrders, int lProductionOrderID, decimal cPrintQuantity)
        {
            PrintOutput oSubPrintContainer = null;
            // Whole order at a caller-given quantity, rendered and returned because no container
            // is passed.
            return gsGetPrintHTML(oClientInfo, bShowSubOrders, lProductionOrderID, ref oSubPrintContainer, cPrintQuantity);
        }
        public string gsGetPrintHTML(ClientInfo oClientInfo, bool bShowSubOrders, int lProductionOrderID, int lProductionOrderPosID, decimal cPrintQuantity)
        {
            PrintOutput oSubPrintContainer = null;
            // Limits the member query to one position; with a null container this call is the top
            // level that renders the HTML.
            return gsGetPrintHTML(oClientInfo, bShowSubOrders, lProductionOrderID, lProductionOrderPosID, ref oSubPrintContainer, cPrintQuantity);
        }
        public string gsGetPrintHTML(ClientInfo oClientInfo, bool bShowSubOrders, int lProductionOrderID, ref PrintOutput oSubPrintContainer, decimal cPrintQuantity)
        {
            // Whole-order variant used for recursion: it passes position 0, and a non-null
            // container makes the call append to it and return an empty string.
            return gsGetPrintHTML(oClientInfo, bShowSubOrders, lProductionOrderID, 0, ref oSubPrintContainer, cPrintQuantity);
        }
        /// <summary>
        /// Builds one list of reports for the order. It returns that list's HTML, or, when a
        /// container is given, appends to it and returns an empty string. bShowSubOrders chooses
        /// between a per-component walk that recurses into referenced sub-orders and a per-design
        /// walk that prints the order as a whole.
        /// </summary>
        public string gsGetPrintHTML(ClientInfo oClientInfo, bool bShowSubOrders, int lProductionOrderID, int lProductionOrderPosID, ref PrintOutput oSubPrintContainer, decimal cPrintQuantity)
        {
            PrintOutput oPrint;
            oPrint = new PrintOutput();
            // A supplied container replaces the fresh one, so nested calls add their reports to
            // the caller's list in call order.
            if (oSubPrintContainer != null)
                oPrint = oSubPrintContainer;

            Collection colComponents = null;
            Recordset rsComponents = default(Recordset);
            int lPrintIdent = 0;
            DynamicObject oComponent = null;
            string sQueryString = default(string);
            // Set once the header report has been added, so a header design prints at most once
            // per call even though it is visited for every component.
            bool bFirstPortrait = false;

            if (bShowSubOrders)
            {
                // Fetches the order's members with sub-order expansion on; the sixth argument is
                // the only one that differs from the flat branch below.
                colComponents = BusinessTasks.Manufacturing.ProductionOrders.Functions.gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, lProductionOrderPosID, cPrintQuantity, 0, true, false, false, true, 0, DateTime.MinValue);
                if (colComponents != null)
                {
                    // Every position design is tried for each component, so reports come out
                    // grouped by component and, within each component, in position order.
                    for (int i = 0; i <= colComponents.Count() - 1; i++)
                    {
                        oComponent = (DynamicObject)colComponents[i];

                        foreach (ProductionOrderPrintPosDesign oPrintPosDesign in this.PrintPositions)
                        {
                            // Reads the custom report row for the design's ReportID to learn which
                            // page its layout was built for.
                            rsComponents = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCustomReports", "ReportID=" + oPrintPosDesign.oMember.get_lProp("ReportID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                            if (!(rsComponents.EOF))
                            {
                                // Maps the trimmed ReportingPage to a print kind. Kind 0 is the
                                // order header, and kinds 1 to 4 must equal the component's
                                // ComponentPosTypeID. Kinds 7 and 8 apply only to components of
                                // type 3. Kind 6 and any unlisted page are printed for every
                                // component.
                                switch (StringFunctions.Trim(rsComponents.get_Fields("ReportingPage").sValue))
                                {
                                    case "ProductionOrderPosProdComp":
                                        lPrintIdent = 6;
                                        break;
                                    case "ProductionOrderPosWorkprocess":
                                        lPrintIdent = 3;
                                        break;
                                    case "ProductionOrderPosComponent":
                                        lPrintIdent = 1;
                                        break;
                                    case "ProductionOrderPosProduct":
                                        lPrintIdent = 2;
                                        break;
                                    case "ProductionOrderPosText":
                                        lPrintIdent = 4;
                                        break;
                                    case "ProductionOrderMain":
                                    case "ProductionOrders":
                                        lPrintIdent = 0;
                                        break;
                                    case "ProductionOrderPosWorkprocessCosts":
                                        lPrintIdent = 7;
                                        break;
                                    case "ProductionOrderPosWorkprocessTimes":
                                        lPrintIdent = 8;
                                        break;
                                    default:
                                        //Das ist eine Unterberichtsvorlage, die wird direkt von den unter-
                                        //berichten aufgerufen
                                        lPrintIdent = 9;
                                        break;
                                }
                            }

                            // Header kind: it is printed once with the requested order's number,
                            // not the component's. Because it sits inside the component loop, an
                            // order with no members gets no header.
                            if (lPrintIdent == 0)
                            {
                                if (!(bFirstPortrait))
                                {
                                    //Bezeichnung, etc
                                    Print oReportTemp = new Print();
                                    oReportTemp.gbNew(oClientInfo, oPrintPosDesign.oMember.get_lProp("ReportID", 0), 0, DataFunctions.wfDesignModeEnum.wfDesignMode);
                                    // The same order number is read twice to fill both the from
                                    // and the to range fields, which narrows the report to this
                                    // single order.
                                    string sTableColsMapping = "<txtOrderNumberFromExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lProductionOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberFromExt><txtOrderNumberToExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lProductionOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberToExt>";
                                    // cPrintQuantity is concatenated using the current culture's
                                    // decimal format; txtSubPO is 0 here, while the flat branch
                                    // sends -1 for its non-header reports.
                                    oReportTemp.sReportParamsXML = "<DlgParams>" + "<txtOrderPrintQuantity>" + cPrintQuantity + "</txtOrderPrintQuantity>" + "<txtPrintMode>-1</txtPrintMode>" + "<txtSubPO>0</txtSubPO>" + sTableColsMapping + "<txtOrderNumber>" + lProductionOrderID.ToString() + "</txtOrderNumber></DlgParams>";
                                    oPrint.bAdd(oReportTemp, -1);
                                    bFirstPortrait = true;
                                }
                            }
                            else
                            {
                                // Skips the design for this component in two cases: it is a cost
                                // or time report and the component's type is not 3, or it is a
                                // position kind up to 5 and differs from the component's type.
                                // Example: a ProductionOrderPosText design (4) prints for a
                                // component of type 4 and is skipped for one of type 1.
                                if (((lPrintIdent == 7 || lPrintIdent == 8) && oComponent.get_lProp("ComponentPosTypeID", 0) != 3) || ((lPrintIdent <= 5) && lPrintIdent != oComponent.get_lProp("ComponentPosTypeID", 0)))
                                {
                                    continue;
                                }
                                Print oReportTemp = new Print();
                                oReportTemp.gbNew(oClientInfo, oPrintPosDesign.oMember.get_lProp("ReportID", 0), 0, DataFunctions.wfDesignModeEnum.wfDesignMode);
                                // Uses the component's own ProductionOrderID and
                                // ProductionOrderPosID, so the report covers just this member,
                                // which may belong to a sub-order.
                                string sTableColsMapping = "<txtOrderNumberFromExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + oComponent.get_lProp("ProductionOrderID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberFromExt><txtOrderNumberToExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + oComponent.get_lProp("ProductionOrderID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberToExt>";
                                oReportTemp.sReportParamsXML = "<DlgParams>" + "<txtOrderPrintQuantity>" + cPrintQuantity + "</txtOrderPrintQuantity>" + "<txtPrintMode>-1</txtPrintMode>" + "<txtSubPO>0</txtSubPO>" + sTableColsMapping + "<txtOrderPosID>" + oComponent.get_lProp("ProductionOrderPosID", 0) + "</txtOrderPosID>" + "<txtOrderNumber>" + oComponent.get_lProp("ProductionOrderID", 0) + "</txtOrderNumber></DlgParams>";
                                oPrint.bAdd(oReportTemp, -1);
                            }
                        }

                        // Recursion scales the quantity by the component's base quantity: printing
                        // 2 of an order whose component needs 3 per unit prints the sub-order for
                        // 6. Passing oPrint keeps the nested reports in the same list. The nested
                        // call has its own header flag, so each sub-order gets its own header.
                        if (oComponent.get_lProp("ReferenceProductionOrderID", 0) != 0)
                            gsGetPrintHTML(oClientInfo, bShowSubOrders, oComponent.get_lProp("ReferenceProductionOrderID", 0), ref oPrint, cPrintQuantity * oComponent["ComponentPosBaseQuantity", 0M]);
                    }
                }
            }
            else
            {
                // Flat branch: members are fetched without sub-order expansion, and each design is
                // visited once instead of once per component.
                colComponents = BusinessTasks.Manufacturing.ProductionOrders.Functions.gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, lProductionOrderPosID, cPrintQuantity, 0, false, false, false, true, 0, DateTime.MinValue);
                foreach (ProductionOrderPrintPosDesign oPrintPosDesign in this.PrintPositions)
                {
                    rsComponents = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCustomReports", "ReportID=" + oPrintPosDesign.oMember.get_lProp("ReportID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!(rsComponents.EOF))
                    {
                        switch (StringFunctions.Trim(rsComponents.get_Fields("ReportingPage").sValue))
                        {
                            case "ProductionOrderPosProdComp":
                                lPrintIdent = 6;
                                break;
                            case "ProductionOrderPosWorkprocess":
                                lPrintIdent = 3;
                                break;
                            case "ProductionOrderPosComponent":
                                lPrintIdent = 1;
                                break;
                            case "ProductionOrderPosProduct":
                                lPrintIdent = 2;
                                break;
                            case "ProductionOrderPosText":
                                lPrintIdent = 4;
                                break;
                            case "ProductionOrderMain":
                            case "ProductionOrders":
                                lPrintIdent = 0;
                                break;
                            case "ProductionOrderPosWorkprocessCosts":
                                lPrintIdent = 7;
                                break;
                            case "ProductionOrderPosWorkprocessTimes":
                                lPrintIdent = 8;
                                break;
                            default:
                                //Das ist eine Unterberichtsvorlage, die wird direkt von den unter-
                                //berichten aufgerufen
                                lPrintIdent = 9;
                                break;
                        }
                    }

                    // Any non-header kind prints once for the whole order, with txtSubPO -1 and
                    // the requested position ID.
                    if (lPrintIdent != 0)
                    {
                        Print oReportTemp = new Print();
                        oReportTemp.gbNew(oClientInfo, oPrintPosDesign.oMember.get_lProp("ReportID", 0), 0, DataFunctions.wfDesignModeEnum.wfDesignMode);
                        sQueryString = "<DlgParams><txtOrderPrintQuantity>" + cPrintQuantity + "</txtOrderPrintQuantity><txtPrintMode>-1</txtPrintMode><txtSubPO>-1</txtSubPO><txtOrderNumber>" + lProductionOrderID + "</txtOrderNumber><txtOrderPosID>" + lProductionOrderPosID + "</txtOrderPosID></DlgParams>";

                        oReportTemp.sReportParamsXML = sQueryString;
                        oPrint.bAdd(oReportTemp, -1);
                    }
                    else
                    {
                        //Bezeichnung, etc
                        Print oReportTemp = new Print();
                        // Header kind prints one report for the requested order, then the same
                        // design again for each member that references a sub-order.
                        string sTableColsMapping = "<txtOrderNumberFromExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lProductionOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberFromExt><txtOrderNumberToExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + lProductionOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberToExt>";
                        oReportTemp.gbNew(oClientInfo, oPrintPosDesign.oMember.get_lProp("ReportID", 0), 0, DataFunctions.wfDesignModeEnum.wfDesignMode);
                        oReportTemp.sReportParamsXML = "<DlgParams><txtOrderPrintQuantity>" + cPrintQuantity + "</txtOrderPrintQuantity>" + sTableColsMapping + "<txtPrintMode>-1</txtPrintMode><txtSubPO>0</txtSubPO><txtOrderNumber>" + lProductionOrderID + "</txtOrderNumber><txtOrderPosID>" + lProductionOrderPosID + "</txtOrderPosID></DlgParams>";

                        oPrint.bAdd(oReportTemp, -1);
                        // Each referenced sub-order gets a header with its own order number in the
                        // range and order fields. The quantity and position ID stay those of the
                        // requested order.
                        if (colComponents != null)
                        {
                            for (int i = 0; i <= colComponents.Count() - 1; i++)
                            {
                                oComponent = (DynamicObject)colComponents[i];
                                if (oComponent.get_lProp("ReferenceProductionOrderID", 0) != 0)
                                {
                                    sTableColsMapping = "<txtOrderNumberFromExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + oComponent.get_lProp("ReferenceProductionOrderID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberFromExt><txtOrderNumberToExt>" + DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" + oComponent.get_lProp("ReferenceProductionOrderID", 0), "", PublicEnums.wfEnumDataSources.wfDataSourceData) + "</txtOrderNumberToExt>";
                                    oReportTemp = new Print();
                                    oReportTemp.gbNew(oClientInfo, oPrintPosDesign.oMember.get_lProp("ReportID", 0), 0, DataFunctions.wfDesignModeEnum.wfDesignMode);
                                    oReportTemp.sReportParamsXML = "<DlgParams><txtOrderPrintQuantity>" + cPrintQuantity + "</txtOrderPrintQuantity>" + sTableColsMapping + "<txtPrintMode>-1</txtPrintMode><txtSubPO>0</txtSubPO><txtOrderNumber>" + oComponent.get_lProp("ReferenceProductionOrderID", 0) + "</txtOrderNumber><txtOrderPosID>" + lProductionOrderPosID + "</txtOrderPosID></DlgParams>";

                                    oPrint.bAdd(oReportTemp, -1);
                                }
                            }
                        }
                    }
                }
            }
            // Only the top-level call, where no container was given, renders the collected
            // reports; nested calls return an empty string and leave rendering to it.
            if (oSubPrintContainer == null)
                return oPrint.fsHTML(oClientInfo).sString;
            else
                return "";
        }

        #region gbInitFromXML
        /// <summary>
        /// Refills the design from XML in the element-per-property form sXml writes. On a parse
        /// error the reason is logged and false is returned after the clear.
        /// </summary>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXmlProductionOrderPrint)
        {
            mbClear();

            XmlDocument oXml = new XmlDocument();

            if (!oXml.loadXML(sXmlProductionOrderPrint))
            {
                oClientInfo.LogSysEvent("\r\n" + "ProductionOrderPrintDesigns:gbInitFromXml " + oXml.parseError.reason + "\r\n");
                return false;
            }

            XmlNode oMembers = oXml.documentElement;
            string sProp = "";
            // Each child of the root element sets the property named by that element to the
            // element's text.
            foreach (XmlNode oXmlMember in oMembers.childNodes())
            {
                sProp = oXmlMember.nodeName;
                oMember.set_Prop(sProp, oXmlMember.text);
            }
            return true;
        }
        #endregion
        #region gbLoad
        public bool gbLoad(ClientInfo oClientInfo, int lProductionOrderPrintID)
        {
            bool dummy = true;
            return gbLoad(oClientInfo, lProductionOrderPrintID, ref dummy);

        }
        public bool gbLoad(ClientInfo oClientInfo, int lProductionOrderPrintID, ref bool bDissolve)
        {
            Recordset rsProductionOrder;
            ProductionOrderPrintPosDesign oPrintPosDesign;
            string sErrors = "";

            try
            {
                // Clears positions and snapshot before anything is read, so a load that fails
                // leaves the positions empty.
                mbClear();

                // A before-load handler can veto the load; its message goes to the client's error
                // list and false is returned.
                if (!(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "Load", lProductionOrderPrintID.ToString(), this, ref sErrors)))
                {
                    oClientInfo.oErrors.bAdd(0, sErrors);
                    return false;
                }

                // Reads the header row; when no row matches, false is returned.
                rsProductionOrder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPrintDesigns", "ProductionOrderPrintID=" + lProductionOrderPrintID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (rsProductionOrder.EOF)
                    return false;

                if (!(DynamicObjectTools.gbInit(oMember, rsProductionOrder)))
                    return false;

                // Positions are read sorted by OrderIndex, which fixes the order reports appear in
                // gsGetPrintHTML. A position that fails to initialise stops the load with false,
                // keeping those added before it.
                rsProductionOrder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPrintPosDesigns", "ProductionOrderPrintID=" + lProductionOrderPrintID, "", "OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!(rsProductionOrder.EOF))
                {
                    oPrintPosDesign = new ProductionOrderPrintPosDesign();
                    if (!(DynamicObjectTools.gbInit(oPrintPosDesign.oMember, rsProductionOrder)))
                        return false;

                    PrintPositions.bAdd(oPrintPosDesign);
                    rsProductionOrder.MoveNext();
                }

                // The snapshot is taken without positions, the same form gbSave compares against.
                msXMLLoadValues = sXml(false);
                return true;
            }
            catch (Exception ex)
            {
                // Logs the message and rethrows, so callers get the exception instead of false.
                oClientInfo.LogSysEvent("Error in ProductionOrderPrintDesigns.gbLoad: " + ex.Message);
                throw ex;
            }
        }
        #endregion
        #region gbNew
        /// <summary>
        /// Resets positions and the snapshot to an empty root element and returns true.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo)
        {
            mbClear();
            msXMLLoadValues = "<tdProductionOrderPrintDesign></tdProductionOrderPrintDesign>";
            return true;
        }
        #endregion
        #region gbSave
        /// <summary>
        /// An ID of 0 means insert with a new record ID, otherwise update. Without bWithPositions,
        /// a successful write returns early, before the snapshot refresh and the after-event. A
        /// failed write returns false without saving the positions.
        /// </summary>
        public bool gbSave(ClientInfo oClientInfo, bool bWithPositions = false)
        {
            string sSqlStmt = "";
            int lNextID = 0;
            string sTableDef = "";
            string sFields = "";
            string sValues = "";
            string sErrors = "";
            string sError = "";

            try
            {
                // A before-save handler can veto the save; bWithPositions is passed to it as its
                // integer value in string form.
                if (!(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "Save", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bWithPositions)), this, ref sError)))
                {
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }

                // Table definition file under the application path, used to turn the current XML
                // into SQL column and value lists.
                sTableDef = oClientInfo.sAppPath + @"\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPrintDesign.xml";

                if (lProductionOrderPrintID == 0)
                {
                    // Builds column and value lists from the current XML for a new row.
                    if ((TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sTableDef, ref sFields, ref sValues, ref sErrors, false, -1)))
                    {
                        // Takes the next record ID for the table and writes it explicitly as
                        // ProductionOrderPrintID ahead of the generated columns.
                        lNextID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPrintDesigns");
                        sSqlStmt = "INSERT INTO tdProductionOrderPrintDesigns(ProductionOrderPrintID," + sFields + ") VALUES(" + lNextID + "," + sValues + ")";
                        if (DataMethods2.glDBExecute(oClientInfo, sSqlStmt) > 0)
                        {
                            // Stores the new ID in the bag so the positions below receive it and
                            // later saves take the update branch.
                            oMember.set_Prop("ProductionOrderPrintID", lNextID);
                            if (!bWithPositions)
                            {
                                return true;
                            }
                        }
                        else
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftragdruckdesigns:SQL:" + sSqlStmt);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftragdruckdesigns:SQL:" + sSqlStmt);
                            return false;
                        }
                    }
                    else
                    {
                        oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftragdruckdesigns:Fields(" + sFields + "):Values(" + sValues + "):Errors(" + sErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftragdruckdesigns:" + sErrors);
                        return false;
                    }
                }
                else
                {

                    // Given the last snapshot and the current XML, builds the SET list for the
                    // update.
                    if ((TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml(), sTableDef, ref sValues, ref sErrors, false, -1)))
                    {
                        // An update that touches no row counts as a failure.
                        if ((DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPrintDesigns", sValues, "ProductionOrderPrintID=" + lProductionOrderPrintID) > 0))
                        {
                            if (!bWithPositions)
                                return true;
                        }
                        else
                        {
                            oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftragdruckdesigns:Values:" + sValues);
                            oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftragdruckdesigns:Values:" + sValues);
                            return false;
                        }
                    }
                    else
                    {
                        oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftragdruckdesigns:Fields(" + sFields + "):Values(" + sValues + "):Errors(" + sErrors + ")");
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftragdruckdesigns:" + sErrors);
                        return false;
                    }
                }

                // Each position is saved under this design's ID, which after an insert is the
                // newly assigned one; position gbSave writes that ID into the position itself.
                if (bWithPositions)
                {
                    foreach (ProductionOrderPrintPosDesign oPrintPos in PrintPositions)
                        oPrintPos.gbSave(oClientInfo, lProductionOrderPrintID);
                }

                // Refreshes the snapshot so the next update compares against what was just
                // written.
                msXMLLoadValues = sXml(false);

                // An after-save handler can still make the method return false, although the rows
                // are already written.
                if (!(SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductionOrderPrintDesign", "Save", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bWithPositions)), this, ref sError)))
                {
                    oClientInfo.oErrors.bAdd(0, sError);
                    return false;
                }

            }
            catch (Exception ex)
            {
                // Any exception is logged, added to the client's errors and reported as false;
                // unlike gbLoad, nothing is rethrown.
                oClientInfo.LogSysEvent("Fehler beim Speichern des Produktionsauftragdruckdesigns:" + ex.Message);
                oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern des Produktionsauftragdruckdesigns:" + ex.Message);

                return false;
            }
            return true;
        }
        #endregion
        #region sXml
        /// <summary>
        /// Writes each bag property as an element of the same name with XML-encoded text, one per
        /// line, under a tdProductionOrderPrintDesign root. With bWithPositions, each position's
        /// own XML is nested inside.
        /// </summary>
        public string sXml(bool bWithPositions = false)
        {
            FastString sb = new FastString();

            sb.bAppend("<tdProductionOrderPrintDesign>" + StringFunctions.vbCrLf());

            foreach (DynamicObjectProperty oProperty in oMember)
                sb.bAppend("<" + oProperty.sName + ">" + XmlFunctions.gsXMLEncode(Convert.ToString(oProperty.vntValue)) + "</" + oProperty.sName + ">" + StringFunctions.vbCrLf());

            if (bWithPositions)
            {
                foreach (ProductionOrderPrintPosDesign oPrintPos in PrintPositions)
                    sb.bAppend(oPrintPos.sXml());
            }

            sb.bAppend("</tdProductionOrderPrintDesign>" + StringFunctions.vbCrLf());
            return sb.sString;
        }
        #endregion

        #region mbClear
        /// <summary>
        /// Resets the positions and the snapshot and returns true.
        /// </summary>
        bool mbClear()
        {
            moPrintPositions = null;
            msXMLLoadValues = "<tdProductionOrderPrintDesign></tdProductionOrderPrintDesign>";

            return true;
        }
        #endregion
    }

}
