/*
 * Supplies the data for printing a single production order. There is no header and the footers are
 * null, and the page count is fixed. grsGetRptBody reads the order number, print quantity and
 * print mode from the parameter XML. It loads the order row joined with its product variant, then
 * fills two placeholder columns: Quantity with the summed state quantities of the order and
 * CalcQuantity with the requested print quantity.
 */
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using Functions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using Entity = dorrador.Sys.Main.Entities;


namespace dorrador.BusinessTasks.Reporting.Manufacturing
{

    public class ProductionOrderMain : wfIRptInterface.IRptInterface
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

        /// <summary>
        /// This print has no column header.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            return null;

        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRes = null;
            XmlDocument oXML = new XmlDocument();
            XmlNode oNode;

            int lOrderID = 0;

            oXML = new XmlDocument();

            // If sParams does not load as XML, null is returned instead of a recordset.
            if (oXML.loadXML(sParams))
            {
                decimal curPrintQuantity;
                decimal curQuantity;
                int intStateID;
                bool bPrintMode;

                // Any exception while reading or converting the print quantity leaves it at 0.
                try
                {
                    curPrintQuantity = DataTypeFunctions.gcCCur(oXML.selectSingleNode("//txtOrderPrintQuantity").text);
                }
                catch (System.Exception)
                {
                    curPrintQuantity = 0;
                }

                oNode = oXML.selectSingleNode("//txtOrderNumber");
                // Without txtOrderNumber the order ID stays 0.
                if (oNode != null)
                    lOrderID = DataTypeFunctions.glCInt(oNode.text);


                bPrintMode = false;
                oNode = oXML.selectSingleNode("//txtPrintMode");
                if (oNode != null)
                    bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

                intStateID = Functions.glGetProductionOrderNextStateID(oClientInfo, lOrderID, 0, 0);
                // Adds up Quantity across every state row of the order, with 0 as the default
                // argument.
                curQuantity = DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductionOrderStates","ProductionOrderID=" + lOrderID, 0);

               
                // Quantity and CalcQuantity are selected as the literal 0 only so the columns
                // exist to be overwritten below.
                rsRes = DataMethods.grsGetDBRecordset(oClientInfo,"po.*,pv.VariantDesc,pv.VariantText,0 as Quantity,0 as CalcQuantity",
                                                    "tdProductionOrders po LEFT JOIN tdProductVariants pv ON po.VariantID=pv.VariantID",
                                                    "ProductionOrderID=" + lOrderID, "", "");

                // With no matching order, a blank row is added so the layout still has a record,
                // except in print mode, where the empty recordset is returned.
                if (rsRes.EOF)
                {
                    if (!bPrintMode)
                        rsRes.AddNew();
                }
                else
                {
                    // Only the current row is set; the filter on ProductionOrderID selects a
                    // single order.
                    rsRes.get_Fields("Quantity").Value = curQuantity;
                    rsRes.get_Fields("CalcQuantity").Value = curPrintQuantity;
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
