/*
 * Provides a combined list of output (Out) and input (In) positions of one production order,
 * optionally including sub-orders and optionally narrowed to one position. goGetRptHeader and
 * grsGetRptBody both resolve the order ID and the sub-order flag from the parameter XML. Each
 * fetches Out and In positions separately and copies the In rows into the Out recordset so that
 * one recordset carries both. The header turns that recordset's fields into columns. The body also
 * filters by position and converts CalcQuantity into each position's unit before rewinding the
 * cursor. The page count is fixed at one.
 */
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using Functions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;


namespace dorrador.BusinessTasks.Reporting.Manufacturing
{

    public class ProductionOrderPosProdComp : wfIRptInterface.IRptInterface
    {

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Produktionsauftragspositionen");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {

            // Allgemeiner Beschreibungstext einer Auswertung auf Basis der Auwahlmaske
            return "";

        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            
            wfIRptInterface.clsRptHeader oRes = new wfIRptInterface.clsRptHeader();
            Recordset rsInRes,rsRes;

            XmlDocument oXML = new XmlDocument();
            XmlNode oNode;
            int lOrderPosID = 0;
            int lOrderID = 0;

            oXML = new XmlDocument();

            // If sParams does not load as XML, the header is returned without any columns.
            if (oXML.loadXML(sParams))
            {
                oNode = oXML.selectSingleNode("//txtOrderPosID");
                // A position ID takes precedence here; txtOrderNumber is read only when no
                // txtOrderPosID node exists.
                if ( oNode != null)
                {
                    lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
                    lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" + lOrderPosID,0);
               
                    //Festgelegt das man entweder ein ProductionOrderPosID oder ein ProductionOrderID an diesem Report übergibt, hier wird dieser überprüft
                }
                else
                {
                    oNode = oXML.selectSingleNode("//txtOrderNumber");
                    if (oNode != null)
                    lOrderID = DataTypeFunctions.glCInt(oNode.text );

                }

                // txtSubPO wins if present, then chkSubPO, otherwise false; the initial true never
                // survives.
                bool bSubPO = true;
                oNode = oXML.selectSingleNode("//txtSubPO");
                if (oNode != null)
                    bSubPO = DataTypeFunctions.gbCBool(oNode.text);
                else
                {
                    bSubPO = false;
                    oNode = oXML.selectSingleNode("//chkSubPO");
                    if (oNode != null)
                        bSubPO = DataTypeFunctions.gbCBool(oNode.text);
                }

                //Füllt das Recordset mit allen Produktkomponenten (Out)
                rsRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumOut, bSubPO);
                //Füllt das Recordset mit allen Vorgaswerken (In)
                rsInRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumIn, bSubPO);

                //Füllt die Eingabe- und Abgabestückliste in eine Tabelle um das ProduktRecordset nochmals zu durchlaufen und Felder hinzu zu fügen
                DataTools.gbCopyIntoRecordset(rsInRes, ref rsRes);

                //Wenn das ProduktRecordset leer ist wird ein Datensatz hinzugefügt (Tabellen werden Fix generiert)
                if (rsRes.EOF)
                    rsRes.AddNew();

                // The columns are built after the In rows were merged, so they reflect the merged
                // recordset's fields; each gets width 50 and its database field description.
                foreach (Field oField in rsRes.Fields)
                {
                    oRes.gAddItem("50", Dictionary.gsGetDBFieldDescription(oClientInfo, oField.Name), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "", 0);
                }


            }

            oRes.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRes;

        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {

            XmlDocument oXML = new XmlDocument();
            XmlNode oNode;

            int lOrderPosID = 0;
            int lOrderID = 0;
            Recordset rsOutRes = null,rsInRes;

            // bSubPO's initial true is always replaced below; bPrintMode stays false unless
            // txtPrintMode is present.
            bool bSubPO = true, bPrintMode = false;
            decimal decCalculatedQuantity;

            // One buffer is reused as the output of every unit conversion in the loop below.
            decCalculatedQuantity = 0;
            oXML = new XmlDocument();

            if (oXML.loadXML(sParams))
            {
                decimal curPrintQuantity;

                try
                {
                    // Any exception while reading or converting the print quantity gives 0. The
                    // value goes to both position queries.
                    curPrintQuantity = DataTypeFunctions.gcCCur(oXML.selectSingleNode("//txtOrderPrintQuantity").text);
                }
                catch (System.Exception)
                {
                    curPrintQuantity = 0;
                }

                oNode = oXML.selectSingleNode("//txtOrderPosID");
                if (oNode != null)
                {
                    lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
                    lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" + lOrderPosID,0);
                    //Festgelegt das man entweder ein ProductionOrderPosID oder ein ProductionOrderID an diesem Report übergibt, hier wird dieser überprüft
                }

                // Read even after a position ID was resolved, so when both are given the order
                // number replaces the looked-up order ID.
                oNode = oXML.selectSingleNode("//txtOrderNumber");
                if (oNode != null)
                    lOrderID = DataTypeFunctions.glCInt(oNode.text);

                oNode = oXML.selectSingleNode("//txtSubPO");
                if (oNode != null)
                    bSubPO = DataTypeFunctions.gbCBool(oNode.text);
                else
                {
                    bSubPO = false;
                    oNode = oXML.selectSingleNode("//chkSubPO");
                    if (oNode != null)
                        bSubPO = DataTypeFunctions.gbCBool(oNode.text);
                }

                oNode = oXML.selectSingleNode("//txtPrintMode");
                if (oNode != null)
                    bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

                //Füllt das Recordset mit allen Produktkomponenten (Out)
                rsOutRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumOut, bSubPO, curPrintQuantity);
                //Füllt das Recordset mit allen Vorgaswerken (In)
                rsInRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumIn, bSubPO, curPrintQuantity);

                //Füllt die Eingabe- und Abgabestückliste in eine Tabelle um das ProduktRecordset nochmals zu durchlaufen und Felder hinzu zu fügen
                DataTools.gbCopyIntoRecordset(rsInRes, ref rsOutRes);

                //Wenn das ProduktRecordset leer ist wird ein Datensatz hinzugefügt (Tabellen werden Fix generiert)
                if (rsOutRes.EOF)
                {
                    // In print mode an empty result is returned as it is; otherwise a blank row
                    // keeps the fixed tables filled.
                    if (!bPrintMode)
                        rsOutRes.AddNew();
                }
                //Dient dazu das Datensatz in dem Recordset bleibt das gleich ID der Auftragsposition wie die filter-Oid hat (Datenbanksicht generiert sonst mehrer Zeilen)
                else
                {
                    // Filtering runs only for a given position ID. It applies to the merged
                    // recordset, so In rows are deleted too unless their ProductionOrderPosID
                    // matches.
                    if (lOrderPosID != 0)
                    {
                        while (!rsOutRes.EOF)
                        {
                            if (rsOutRes.get_Fields("ProductionOrderPosID").lValue == lOrderPosID)
                                rsOutRes.MoveNext();
                            else
                                rsOutRes.Delete();
                        }
                    }
                    // Rewinds after the filter pass so the conversion pass sees every remaining
                    // row.
                    rsOutRes.MoveFirst();
                    while (!rsOutRes.EOF)
                    {
                        // Rows without a ComponentPosUnit keep CalcQuantity unchanged.
                        if (rsOutRes.get_Item("ComponentPosUnit").sValue.bIsNotNullOrEmpty())
                        {
                            // The base unit is the starting unit and is passed by reference, so
                            // the helper may change sUnitFrom; only the converted quantity is
                            // written back to CalcQuantity.
                            string sUnitFrom = rsOutRes.get_Item("BaseUnit").sValue;
                            BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, rsOutRes.get_Item("CalcQuantity").cValue,
                                                                          rsOutRes.get_Item("ComponentPosUnit").sValue, rsOutRes.get_Item("ProductID").lValue, ref decCalculatedQuantity,
                                                                         ref sUnitFrom);
                            rsOutRes.get_Item("CalcQuantity").Value = decCalculatedQuantity;
                        }
                        rsOutRes.MoveNext();
                    }
                    // Rewinds again so the caller reads from the first row.
                    rsOutRes.MoveFirst();
                }

            }
            // Null when sParams does not load as XML.
            return rsOutRes;
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Layout-Druck immer nur einseitig
            return 1;
        }

        #region "Interne Funktionen"

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Baut die WHERE-Klausel des SQL-Statements zusammen
           
            return "";
        }
        #endregion
    }
}
