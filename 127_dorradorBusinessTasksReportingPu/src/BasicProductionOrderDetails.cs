/*
 * Lists the component positions of basic production results, with product, quantity, unit and
 * warehouse, for production orders chosen by order ID and completion state. grsGetRptBody and
 * glGetRptPageCount join the same tables and use the filter from msGetClause. The body returns
 * each position's ResultID as RptGroupNum. gsGetRptInfoString takes a group value as a ResultID
 * and builds a title line for that production result from its order, product, date, quantity and
 * receiving warehouse.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using DataMethods = dorrador.Sys.Data.DataMethods;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    /// <summary>
    /// Implements IRptInterface. Parameters come from XML tags in sParams, and the sort order comes
    /// from the caller through cboORDER.
    /// </summary>
    public class BasicProductionOrderDetails : IRptInterface
    {

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportnamens
        ///</summary>
        //===============================================================================
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Fertigungsauftragsdetails");

        }

        //===============================================================================
        ///<summary>
        ///Rückgabe eines Kurztext zu dem Report z.B. wenn nur eine Charge gedruckt werden soll
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="nInfoString">Kennzeichnung welcher Info String zu dem Report zurück gegben werden soll</param>
        //===============================================================================
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            int ResultID;
            Recordset rsItem;
            string sFields;
            string sTables;
            string sInfo = "";

            sFields = "BPO.BPOrderNumber, P.ProductNumber, P.Matchcode, BPR.ProductionDate, BPR.Quantity, BPR.Unit, W.WarehouseDesc";
            sTables = "  tdBasicProductionOrders BPO " +
                " LEFT Join tdBasicProductionResults BPR ON BPO.OrderID = BPR.OrderID " +
                " LEFT Join  tdWarehouses W ON BPR.WarehouseID = W.WarehouseID " +
                " LEFT Join  tdProducts P ON BPO.ProductID = P.ProductID ";

            // A text is built only for group titles. Any other nInfoString value, or a ResultID
            // with no row, gives an empty string.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The group value is parsed with glCInt, the same integer ResultID that
                // grsGetRptBody returns as RptGroupNum.
                ResultID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "").glCInt();
                rsItem = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, "ResultID=" + ResultID.ToString(), "", "");
                if (!rsItem.EOF)
                {
                    sInfo = Dictionary.gsTranslate(oClientInfo, "Auftrag");
                    // Builds a line such as "Auftrag 123: P-1 Screw Fertigungslos: <date> Menge: 5
                    // kg Eingangslager: Main". The labels are translated, and each label is added
                    // even when the value after it is null and left out.
                    sInfo += " " + rsItem.get_Item("BPOrderNumber") + ": " + rsItem.get_Item("ProductNumber") + " " + rsItem.get_Item("Matchcode")+ " " + Dictionary.gsTranslate(oClientInfo, "Fertigungslos:");
                    if (!DataTypeFunctions.IsDBNull(rsItem.get_Fields("ProductionDate").Value))
                        sInfo += " " + rsItem.get_Fields("ProductionDate");

                    sInfo += " " + Dictionary.gsTranslate(oClientInfo, "Menge:");

                    if (!DataTypeFunctions.IsDBNull(rsItem.get_Fields("Quantity").Value))
                        sInfo += " " + rsItem.get_Fields("Quantity").sValue;

                    if (!DataTypeFunctions.IsDBNull(rsItem.get_Fields("Unit").Value))
                        sInfo += " " + rsItem.get_Fields("Unit");

                    sInfo += " " + Dictionary.gsTranslate(oClientInfo, "Eingangslager:");

                    if (!DataTypeFunctions.IsDBNull(rsItem.get_Fields("WarehouseDesc").Value))
                        sInfo += " " + rsItem.get_Fields("WarehouseDesc");
                }
                // The recordset is closed whether or not a row was found.
                rsItem.Close();
            }
            return sInfo;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportheaders
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader;
            oRptHeader = new wfIRptInterface.clsRptHeader();

            // Five columns, in the same order as the readable fields selected in grsGetRptBody:
            // product number, short text, quantity, unit and warehouse.
            oRptHeader.gAddItem("70", "Artikelnr");
            oRptHeader.gAddItem("100", "Kurzbezeichnung");
            oRptHeader.gAddItem("70", "Menge");
            oRptHeader.gAddItem("70", "ME");
            oRptHeader.gAddItem("100", "Lagerort");

            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rptdatasets
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="lPage">aktuelle Seite die gedruck wird</param>
        //===============================================================================
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRptBody;
            string sClause, sFields, sTables;
            int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // IsCompleted is returned as HiddenVal and ResultID as RptGroupNum. Neither has a
            // header column of its own.
            sFields = " P.ProductID AS EntityProducts, P.ProductNumber, P.Matchcode, BPRP.Quantity, BPRP.Unit, " +
                "BPO.IsCompleted AS HiddenVal, W.WarehouseDesc, BPRP.ResultID AS RptGroupNum ";

            // This uses nested join syntax. The product, result and order joins are inner joins on
            // the positions, and the group as a whole is right-joined to warehouses. A position
            // without a warehouse is kept with an empty WarehouseDesc, but a position missing its
            // product, result or order is dropped.
            sTables = " tdWarehouses W " +
                " RIGHT OUTER JOIN tdBasicProductionResultPos BPRP " +
                " INNER Join tdProducts P ON BPRP.ProductID = P.ProductID " +
                "  INNER JOIN tdBasicProductionResults BPR ON BPRP.ResultID = BPR.ResultID " +
                "  INNER JOIN tdBasicProductionOrders BPO ON BPR.OrderID = BPO.OrderID ON " +
                "  W.WarehouseID = BPRP.WarehouseID ";

            sClause = msGetClause(oClientInfo, sParams);
            string Order = XmlFunctions.gsGetXMLText(sParams, "cboORDER", "");
            // The sort text is used only if it is a comma-separated list of names made of word
            // characters, dots and brackets, each with an optional ASC or DESC. Example:
            // "P.ProductNumber DESC, BPRP.Quantity" is kept, and "Quantity; x" becomes an empty
            // sort.
            if (!Regex.IsMatch(Order, @"^\s*([\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*)?\s*$", RegexOptions.IgnoreCase))
                Order = "";
            rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize,
                sFields, sTables, sClause, "", Order);

            return rsRptBody;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportfooters
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="sRepeatParam">true, bei wiederholtem Aufruf dieses Reports</param>
        //===============================================================================
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rochfooters einer Gruppe
        /// für die Aufsteiger
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="vntGroupValue">Gruppenwert</param>
        //===============================================================================
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe der Seitenzahl die der Report hat
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            string sClause, sTables;

            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sClause = " WHERE " + sClause;

            sTables = " tdWarehouses W " +
                " RIGHT OUTER JOIN tdBasicProductionResultPos BPRP " +
                " INNER Join tdProducts P ON BPRP.ProductID = P.ProductID" +
                " INNER JOIN  tdBasicProductionResults BPR ON BPRP.ResultID = BPR.ResultID" +
                " INNER JOIN   tdBasicProductionOrders BPO ON BPR.OrderID = BPO.OrderID ON " +
                "   W.WarehouseID = BPRP.WarehouseID ";

            // The count uses the same join and filter as the body, so it matches the rows that get
            // paged.
            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*");

            if (lCount > 0)
            {
                int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up to whole pages. With a page size of 20, 41 rows give 40/20+1 = 3
                // pages.
                return (lCount - 1) / PageSize + 1;
            }
            else
                return 0;
        }
        //===============================================================================
        /// <summary>
        ///Erstellung der WHERE-Bedingung
        /// </summary>
        /// <returns>SQL-Statement</returns>
        //===============================================================================
        private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string clause = "";
            string sValue;

            //  Fertigungsauftrag
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProductionOrder", "");
            // Adds the order condition only when txtProductionOrder has a value. The value is
            // passed as a SQL string and compared with BPO.OrderID.
            clause = DataTools.gsClauseAnd(clause, "BPO.OrderID" + "=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            //  nur offene Aufträge
            sValue = XmlFunctions.gsGetXMLText(sParams, "chkClosedProductionOrder", "");
            // Without the chkClosedProductionOrder tag, only orders that are not completed and
            // still have open quantity are kept, with nulls read as 0. Example: BaseQuantity 10
            // with ResultBaseQuantity null passes (10 > 0), but 10 with 10 does not.
            if (sValue.bIsNullOrEmpty())
                clause = DataTools.gsClauseAnd(clause, "BPO.IsCompleted=0 AND ISNULL(BPO.BaseQuantity,0)>ISNULL(BPO.ResultBaseQuantity,0) ");

            return clause;

        }

    }
}
