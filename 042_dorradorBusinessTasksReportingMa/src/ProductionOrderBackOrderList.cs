/*
 * Produces the back-order list: production orders that are not finalized and whose start-state
 * quantity is still greater than the finished plus scrap quantity booked in their child end
 * states. goGetRptHeader fixes the column captions. grsGetRptBody fetches one page of grouped
 * rows, then fills in a reference text and unit-converted quantities on each row.
 * glGetRptPageCount counts the same grouped rows to work out the number of pages. Both query
 * methods build the same join, the same WHERE text (msGetClause plus the IsFinalized filter) and
 * the same grouping with its HAVING condition, so a change to one must be made in the other too or
 * the paging will not match the body.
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
    public class ProductionOrderBackOrderList : wfIRptInterface.IRptInterface
    {

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Produktionsauftragrückstandsliste");
        }

        /// <summary>
        /// Returns an empty text for every nInfoString value.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {

            // Allgemeiner Beschreibungstext einer Auswertung auf Basis der Auwahlmaske
            return "";

        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            wfIRptInterface.clsRptHeader oRes = new wfIRptInterface.clsRptHeader();
            
            // Nine columns in display order. The two quantity columns are right-aligned, and the
            // description column gets "*" where the others get a numeric width.
            oRes.gAddItem("90", "PA Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("90", "Stückliste", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("60", "Start", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("60", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("80", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRes.gAddItem("80", "Fertig", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRes.gAddItem("30", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRes.gAddItem("70", "Referenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);

            oRes.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRes;

        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {

            Recordset rsRes;
            string sFields;
            string sTable;
            string sClause;
            string sSort;
            int lPageSize;
            int stateIdRight;
            int stateIdLeft;
            string sOrdernumberClause;
            decimal decCalculatedQuantity;

            // One buffer is reused as the output of every unit conversion in the row loop below.
            decCalculatedQuantity = 0;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageBody);
            // Both state IDs are looked up on each call and spliced into the join as numbers.
            // stateIdRight picks the pos1 rows and stateIdLeft picks the pos2 rows nested under
            // them.
            stateIdRight = Functions.glGetProductionStateID(oClientInfo, true, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumInVorgang, Functions.wfEnumProductionStateTypes.wfStart);
            stateIdLeft = Functions.glGetProductionStateID(oClientInfo, true, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumInVorgang, Functions.wfEnumProductionStateTypes.wfEnd);


            // Erzeugt das Select-Statement
            sFields = "po.ProductionOrderID as EntityProductionOrders, min(po.OrderNumber),  min(c.DescriptionText), min(po.ComponentID) as EntityComponentView, min(c.ComponentNumber), "+
                      " min(po.StartDate), min(po.EndDate) , min(pos1.Quantity) as StartQuantity , sum(isnull(pos2.Quantity,0)) + sum(isnull(pos2.ScrapQuantity,0)) as EndQuantity, min(c.ComponentUnit) as ComponentUnit, '' as Reference, min(mpo.ProductionOrderID) as HiddenProductionOrderID, " +
                      " min(so.OrderID) as HiddenOrderID,min(c.BaseUnit) as HIDDENBaseUnit,min(c.ProductID) as HIDDENProductID";

            // pos1 is the order's state row with StateID stateIdRight. pos2 takes rows with
            // StateID stateIdLeft whose ParentStateID points at that pos1 row within the same
            // order. In the field list, StartQuantity is min(pos1.Quantity) and EndQuantity sums
            // pos2 Quantity and ScrapQuantity, counting nulls as 0. The components join is inner,
            // so an order without a matching tdComponents row is dropped. The main production
            // order and the sales order reached through the order position are left joins and may
            // be null.
            sTable = "tdProductionOrders as po " +
             "  left join tdProductionOrderStates pos1 " +
             "        left join tdProductionOrderStates pos2  " +
             "           on pos1.ProductionOrderStateID = pos2.ParentStateID " +
             "               and pos1.ProductionOrderID = pos2.ProductionOrderID " +
             "               and pos2.StateID=" + stateIdLeft +
             "      on pos1.ProductionOrderID = po.ProductionOrderID " +
             "        and pos1.StateID=" + stateIdRight +
             "  inner join tdComponents c on c.ComponentID = po.ComponentID " +
             "  left join tdProductionOrders as mpo on po.MainProductionOrderID = mpo.ProductionOrderID " +
             "  left join tdSalesOrderPos sop\t " +
             "   left JOIN tdSalesOrders SO ON SOP.OrderID=SO.OrderID " +
             "   on sop.OrderPosID = po.SalesOrderPosId";



            // The user filters come first; the callers of msGetClause add the finalized filter to
            // its result.
            sClause = msGetClause(oClientInfo, sParams);

            // Aufträge die abgeschlossen sind werden nicht eingebunden
            sClause = DataTools.gsClauseAnd(sClause, "po.IsFinalized=0");

            //Having
            sSort = "po.ProductionOrderID, pos1.ProductionOrderStateID " +
                    " having(min(pos1.Quantity) > sum(IsNull(pos2.Quantity, 0)) + sum(isnull(pos2.ScrapQuantity,0)))";


            // The sort wish comes from the cboOrder control. A missing node yields an empty text.
            sOrdernumberClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The text is kept only if it consists of word characters, dots, whitespace, commas
            // and square brackets, or of MIN, MAX, SUM, AVG or COUNT wrapped around a column name.
            // For example, "c.ComponentNumber, po.EndDate" and "MIN(po.StartDate)" pass, while any
            // text with a quote or a semicolon is replaced by an empty sort.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrdernumberClause ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrdernumberClause = "";

            // The GROUP BY text with its HAVING goes in the sort argument. Example: a start state
            // of 100, end states of 60 and 30, and 5 scrap give 95; 100 > 95, so the order is
            // listed. After another 5 are finished the sum is 100 and the order drops out. An
            // order with no pos1 row has min(pos1.Quantity) null, so SQL's HAVING comparison
            // excludes it.
            rsRes = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, sSort, sOrdernumberClause);

            // Each row of the page is changed in memory only; nothing is written back to the
            // tables.
            while (!rsRes.EOF)
            {

                // A sub-order first takes the description of its main production order as its
                // reference.
                if (rsRes.get_Item("HiddenProductionOrderID").sValue.bIsNotNullOrEmpty())
                            rsRes.get_Item("Reference").Value = Entity.gsGetEntityDesc(oClientInfo,"ProductionOrders", rsRes.get_Item("HiddenProductionOrderID").sValue, wfEnumEntityDescType.enumEntityDescType_Main);

                // A linked sales order overwrites any main-order reference, so the sales order
                // wins when both exist.
                if (rsRes.get_Item("HiddenOrderID").sValue.bIsNotNullOrEmpty())
                     rsRes.get_Item("Reference").Value = Entity.gsGetEntityDesc(oClientInfo,"SalesOrders", rsRes.get_Item("HiddenOrderID").sValue, wfEnumEntityDescType.enumEntityDescType_Main);

                // A conversion runs only when the component unit differs from the base unit. The
                // product ID and ComponentUnit are passed in, and the result replaces
                // StartQuantity.
                if (rsRes.get_Fields("HIDDENBaseUnit").sValue != rsRes.get_Fields("ComponentUnit").sValue)
                {
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo,
                                                                  rsRes.get_Fields("StartQuantity").cValue,
                                                                  rsRes.get_Fields("ComponentUnit").sValue,
                                                                  rsRes.get_Fields("HIDDENProductID").lValue,
                                                                  ref decCalculatedQuantity
                                                               );
                    rsRes.get_Fields("StartQuantity").Value = decCalculatedQuantity; 
                }

                // The same check guards EndQuantity, which goes through its own conversion into
                // the shared buffer.
                if (rsRes.get_Fields("HIDDENBaseUnit").sValue != rsRes.get_Fields("ComponentUnit").sValue)
                {
                    BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo,
                                                                  rsRes.get_Fields("EndQuantity").cValue,
                                                                  rsRes.get_Fields("ComponentUnit").sValue,
                                                                  rsRes.get_Fields("HIDDENProductID").lValue,
                                                                  ref decCalculatedQuantity
                                                               );
                    rsRes.get_Fields("EndQuantity").Value = decCalculatedQuantity;
                }

                rsRes.MoveNext();
            }
            // The recordset is rewound so the caller reads from the first row of the page.
            rsRes.MoveFirst();

            return rsRes;
        }

        /// <summary>
        /// This list has no page footer and no group footer; both methods return null.
        /// </summary>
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
            int lCount, lPageSize;
            string sFields = "";
            string sTable = "";
            string sClause;
            string sGroup;
            int stateIdRight;
            int stateIdLeft;


            stateIdRight = Functions.glGetProductionStateID(oClientInfo, true, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumInVorgang, Functions.wfEnumProductionStateTypes.wfStart);
            stateIdLeft = Functions.glGetProductionStateID(oClientInfo, true, BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.enumInVorgang, Functions.wfEnumProductionStateTypes.wfEnd);

            // This must stay identical to the join in grsGetRptBody, or the page count and the
            // body rows will differ.
            sTable = "tdProductionOrders as po " +
             "  left join tdProductionOrderStates pos1 " +
             "        left join tdProductionOrderStates pos2  " +
             "           on pos1.ProductionOrderStateID = pos2.ParentStateID " +
             "               and pos1.ProductionOrderID = pos2.ProductionOrderID " +
             "               and pos2.StateID=" + stateIdLeft +
             "      on pos1.ProductionOrderID = po.ProductionOrderID " +
             "        and pos1.StateID=" + stateIdRight +
             "  inner join tdComponents c on c.ComponentID = po.ComponentID " +
             "  left join tdProductionOrders as mpo on po.MainProductionOrderID = mpo.ProductionOrderID " +
             "  left join tdSalesOrderPos sop\t " +
             "   left JOIN tdSalesOrders SO ON SOP.OrderID=SO.OrderID " +
             "   on sop.OrderPosID = po.SalesOrderPosId";


            sClause = msGetClause(oClientInfo, sParams);

            // Aufträge die abgeschlossen sind werden nicht eingebunden
            sClause = DataTools.gsClauseAnd(sClause, "po.IsFinalized=0");

            //Having
            sGroup = "po.ProductionOrderID, pos1.ProductionOrderStateID " +
                        " having(min(pos1.Quantity) > sum(IsNull(pos2.Quantity, 0)) + sum(isnull(pos2.ScrapQuantity,0)))";

            // Here the SQL is assembled by hand, so the WHERE keyword is added only when there is
            // a clause.
            if (sClause.bIsNotNullOrEmpty()) sClause = " WHERE " + sClause;

            // Counting over a grouped subquery counts each order and start-state pair that passes
            // HAVING once, rather than every joined state row.
            string tableWithSelect = " (select po.ProductionOrderID from " + sTable + sClause + " GROUP BY " + sGroup + ") as Sub";

            // Zählt die vorhandenen Datensätze
            lCount = DataMethods.glGetDBCount(oClientInfo, tableWithSelect, "", "*");

            // Berechnet die Seitenzahl
            if (lCount > 0)
            {
                // Uses the same page size setting as grsGetRptBody.
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageBody);
                // This is a ceiling division. With 45 rows and a page size of 20, (44 / 20) + 1 =
                // 3 pages; with exactly 40 rows, (39 / 20) + 1 = 2 pages.
                return ((lCount - 1) / lPageSize) + 1;
            }
            else
                return 0;
        }

        #region "Interne Funktionen"

        /// <summary>
        /// Combines with AND the free FilterClause text from the parameters, the component number
        /// range and the end-date cutoff. The IsFinalized filter is not part of this result.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Baut die WHERE-Klausel des SQL-Statements zusammen
            string sClause;
            string sInputs;
            dorrador.Sys.Xml.XmlNode oNode;

            XmlDocument oXML;
            oXML = new XmlDocument();

            oXML = new XmlDocument();

            // The loaded document is used only for the txtCheckDate lookup; the other filters read
            // sParams through XmlFunctions directly.
            oXML.loadXML(sParams);

            // Controls auf der Eingabemaske
            // Statische Liste mit Filterelementen
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // Von/Bis-Felder
            sInputs = "txtComponentNumberFromExt:ComponentNumber>='$1';txtComponentNumberToExt:ComponentNumber<='$1'";
            // Each entry pairs an input control with a condition template holding $1. The helper
            // builds the ComponentNumber from/to range from these pairs and the parameter XML.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sInputs, sParams));

            // Stichtag
            oNode = oXML.selectSingleNode("//txtCheckDate");
            // The date cutoff applies only when the control is present and not empty. Because the
            // test is <=, orders ending on the check date are included.
            if (oNode != null)
            {
                if (oNode.text.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "po.EndDate<=" + DataTools.gsDate2Sql(oNode.text));
            }

            // Rückgabe der Where-Clause
            return sClause;

        }
        #endregion

    }
}
