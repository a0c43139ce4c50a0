/*
 * Provides the input (In) component positions of one production order, optionally with those of
 * its sub-orders, and optionally narrowed to a single position. goGetRptHeader and grsGetRptBody
 * each parse the parameter XML themselves. Each resolves the order ID either from a position ID
 * looked up in tdProductionOrderPositions or from txtOrderNumber, then calls
 * grsProductionOrderPositions. The header makes one column per returned field, while the body
 * returns the rows themselves. The page count is fixed at one.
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

    public class ProductionOrderPosComponent : wfIRptInterface.IRptInterface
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
            Recordset rsRes;

            XmlDocument oXML = new XmlDocument();
            XmlNode oNode;
            int lOrderPosID = 0;
            int lOrderID = 0;

            oXML = new XmlDocument();



            // If sParams does not load as XML, the header is returned without any columns.
            if (oXML.loadXML(sParams))
            {
                oNode = oXML.selectSingleNode("//txtOrderPosID");
                // In the header a position ID takes precedence; txtOrderNumber is read only when
                // no txtOrderPosID node exists.
                if (oNode != null)
                {
                    lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
                    // The position's parent order is looked up, with 0 when no such position row
                    // is found.
                    lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" + lOrderPosID,0);
                    //Festgelegt das man entweder ein ProductionOrderPosID oder ein ProductionOrderID an diesem Report übergibt, hier wird dieser überprüft
                }
                else
                {
                    oNode = oXML.selectSingleNode("//txtOrderNumber");
                    if (oNode != null)
                        lOrderID = DataTypeFunctions.glCInt(oNode.text);

                }

                // The sub-order flag comes from txtSubPO if that node exists, otherwise from
                // chkSubPO, and otherwise it is false; the initial true is always replaced.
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

                rsRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumIn, bSubPO);

                // An empty result gets a blank row. When a position ID was given, rows of every
                // other position are deleted.
                if (rsRes.EOF)
                    rsRes.AddNew();
                else if(lOrderPosID != 0)
                {
                    while (!rsRes.EOF)
                    {
                        if (rsRes.get_Fields("ProductionOrderPosID").lValue == lOrderPosID)
                            rsRes.MoveNext();
                        else
                            rsRes.Delete();
                    }
                }
                // One left-aligned column of width 50 is added per recordset field, captioned with
                // the field's database description, so the columns follow whatever fields
                // grsProductionOrderPositions returns.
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
            Recordset rsRes = null;
            XmlDocument oXML = new XmlDocument();
            XmlNode oNode;

            int lOrderPosID = 0;
            int lOrderID = 0;

            oXML = new XmlDocument();

            // If sParams does not load as XML, null is returned.
            if (oXML.loadXML(sParams))
            {
                decimal curPrintQuantity;
                bool bSubPO, bPrintMode;

                try
                {
                    // Any exception while reading or converting the print quantity gives 0. The
                    // value is passed on to grsProductionOrderPositions, which the header call
                    // does not receive.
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

                // Unlike the header, the body reads txtOrderNumber even after a position ID was
                // resolved, so when both are given the order number replaces the looked-up order
                // ID.
                oNode = oXML.selectSingleNode("//txtOrderNumber");
                if (oNode != null)
                    lOrderID = DataTypeFunctions.glCInt(oNode.text);

                // Same resolution as in the header: txtSubPO, then chkSubPO, then false.
                bSubPO = true;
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

                bPrintMode = false;
                oNode = oXML.selectSingleNode("//txtPrintMode");
                if (oNode != null)
                    bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

                //Wenn der Eingabeparameter SubPO = True ist sollen alle zugehörigen SubPos auch angezeigt werden
                rsRes = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumIn, bSubPO,curPrintQuantity);

                // An empty result gets a blank row outside print mode; in print mode the empty
                // recordset is returned.
                if (rsRes.EOF)
                {
                    if (!bPrintMode)
                        rsRes.AddNew();
                }
                //Dient dazu das Datensatz in dem Recordset bleibt das gleich ID der Auftragsposition wie die filter-Oid hat (Datenbanksicht generiert sonst mehrer Zeilen)
                else if (lOrderPosID != 0)
                {
                    // Keeps only rows whose ProductionOrderPosID equals the requested position and
                    // deletes all others.
                    while (!rsRes.EOF)
                    {
                        if (rsRes.get_Fields("ProductionOrderPosID").lValue == lOrderPosID)
                            rsRes.MoveNext();
                        else
                            rsRes.Delete();
                    }
                    // Rewinds after filtering so the caller starts at the first kept row.
                    rsRes.MoveFirst();
                }
            }
            return rsRes;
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
