/*
 * Builds a purchase-order report grouped by project: each row is one purchase document listed
 * under a project it is linked to. glGetRptPageCount and grsGetRptBody both use msGetTables for
 * the FROM part and msGetClause for the WHERE part, which are built from the XML in sParams.
 * Because they share these, the page count and the pages always cover the same rows.
 * goGetRptHeader defines the visible columns. gsGetRptInfoString turns each group's project ID
 * into a title line. Neither footer method builds anything. The class keeps no state between
 * calls.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class ProjectOrders : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // Rückgabewert initialisieren
            return Dictionary.gsTranslate(oClientInfo, "Projekt-/Einkaufsbelege");
        }

        /// <summary>
        /// Only the group-title request produces text; every other nInfoString value returns an
        /// empty string. The group value is read as a project ID, matching the body's p.ProjectID
        /// AS rptGroupValue column.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            int lProjectID;
            Recordset rsHelp;
            string sRptInfoString = "";

            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                lProjectID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));

                // lProjectID is an int, so only a number is placed in the clause; text that does
                // not parse becomes whatever glCInt returns. If no project row matches, the title
                // stays empty.
                rsHelp = DataMethods.grsGetDBRecordset(oClientInfo, "ProjectNumber,ProjectManager,IsCompleted,CustomerID", "tdProjects", "ProjectID=" + lProjectID.ToString());
                if (!rsHelp.EOF)
                {
                    sRptInfoString = "$EntityProjects$";

                    sRptInfoString += " " + Dictionary.gsTranslate(oClientInfo, "Projekt:") + " " + Entities.gsGetEntityDesc(oClientInfo, "Projects", lProjectID, wfEnumEntityDescType.wfEnumEntityDescDefault);

                    if (!DataTypeFunctions.IsDBNull(rsHelp.get_Fields("ProjectManager").Value))
                        sRptInfoString += ", " + Dictionary.gsTranslate(oClientInfo, "Verantwortlich:") + " " + User.gsGetUserDesc(oClientInfo, rsHelp.get_Fields("ProjectManager").sValue);

                    // The customer number needs a second query, and it runs only when the project
                    // has a CustomerID.
                    if (!DataTypeFunctions.IsDBNull(rsHelp.get_Fields("CustomerID").Value))
                        sRptInfoString += ", " + Dictionary.gsTranslate(oClientInfo, "Auftraggeber:") + " " + DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + rsHelp.get_Fields("CustomerID").sValue);

                    // IsCompleted picks between the two status texts, so one of them is always
                    // added when the project exists.
                    if (rsHelp.get_Fields("IsCompleted").bValue)
                        sRptInfoString += ", " + Dictionary.gsTranslate(oClientInfo, "Status: Abgeschlossen");
                    else
                        sRptInfoString += ", " + Dictionary.gsTranslate(oClientInfo, "Status: Offen");
                }
                // The recordset is closed whether or not a row was found.
                rsHelp.Close();
            }
            return sRptInfoString;
        }

        /// <summary>
        /// There are twelve columns in the same order as the twelve displayed fields of sFields,
        /// from BookingDate to CurrUnit; rptGroupValue and the two Entity ID columns have no header
        /// item. When adding or moving a field, change both lists in step.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader clsHeader = new clsRptHeader();

            clsHeader.gAddItem("60", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            clsHeader.gAddItem("90", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            clsHeader.gAddItem("75", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
            clsHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            clsHeader.gAddItem("90", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            clsHeader.gAddItem("60", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 2);
            clsHeader.gAddItem("60", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            clsHeader.gAddItem("60", "Projektwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight);
            clsHeader.gAddItem("60", "Nettobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight);
            clsHeader.gAddItem("60", "Steuerbetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 512);
            clsHeader.gAddItem("60", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 512);
            clsHeader.gAddItem("60", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEnumAlignLeft);

            clsHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return clsHeader;
        }

        /// <summary>
        /// lPage selects one page of lPageSize rows; -1 asks for the whole result.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Rückgabewert initialisieren
            Recordset rsRptBody;
            Recordset rsHelp;

            // Lokale Variablen deklarieren
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // ProjectValue counts only the positions that belong to the grouped project. A
            // position with no ProjectID falls back to the order's ProjectID. Example: order on
            // project 5 has position A with no project and position B with project 7; under
            // project 5 it shows A's InternalTurnover, under project 7 B's. OrderSumNet is
            // derived, e.g. gross 119 minus tax 19 gives 100.
            string sFields = " p.ProjectID AS rptGroupValue, po.BookingDate, " +
                " po.OrderID AS EntityPurchaseOrders, po.OrderNumber, po.SupplierID AS EntitySuppliers, po.SupplierNumber, po.MatchCode, " +
                "  po.OrderTypeDesc, " +
                "  pos.StateDesc, " +
                "  Convert(nvarchar(50),po.UserName) AS UserName, " +
                "  (SELECT SUM(InternalTurnover) FROM tdPurchaseOrderPos pop WHERE pop.OrderID = po.OrderID AND IsNull(pop.ProjectID,po.ProjectID) =  p.ProjectID) as ProjectValue," +
                " (po.OrderSumGross - po.TaxSum) AS OrderSumNet, po.TaxSum, po.OrderSumGross, po.CurrUnit";
            string sTables = msGetTables(oClientInfo, sParams);


            // Hauptdatensatzgruppe nach angegebenem Filter aus Datenbank ermitteln
            string sOrderParam = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text is placed straight into the ORDER BY, so only letters, digits,
            // underscore, dot, comma, brackets and spaces are accepted. Anything else, or a
            // missing value, clears it and the sort falls back to the project number alone.
            if (sOrderParam == null || !Regex.IsMatch(sOrderParam, @"^[A-Za-z0-9_.,\[\] ]*$"))
                sOrderParam = "";
            // The project number always sorts first so that rows of one project stay together as
            // one group. An empty sOrderParam leaves the project number alone.
            string sOrder = "p.ProjectNumber" + (sOrderParam.Trim().Length > 0 ? "," + sOrderParam : "");
            rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, msGetClause(oClientInfo, sParams), "", sOrder);

            // Wenn alle Seiten benötigt, dann kompletten Datenbestand zurückgeben
            if (lPage == -1)
            {
                // For the full result the rows are copied, and the edits in the loop below are
                // written into that copy.
                rsHelp = DataTools.grsCopyRecordset(rsRptBody);
                rsRptBody = null;
                rsRptBody = rsHelp;
            }

            // Alle Zeilen des Ergebnis-Recordset füllen
            while (!rsRptBody.EOF)
            {
                // Each row's user name, order type and state text are replaced in place with a
                // description and translations for the current user.
                rsRptBody.get_Fields("UserName").Value = User.gsGetUserDesc(oClientInfo, rsRptBody.get_Fields("UserName").sValue);
                rsRptBody.get_Item("OrderTypeDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, rsRptBody.get_Item("OrderTypeDesc").sValue);
                rsRptBody.get_Item("StateDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, rsRptBody.get_Item("StateDesc").sValue);
                rsRptBody.MoveNext();
            }

            // Ergebnis-Recordset muss auf jeden Fall am Anfang stehen!
            rsRptBody.MoveFirst();

            // Rückgabewert zurückgeben
            return rsRptBody;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Rückgabewert zurückgeben
            return null;
        }

        /// <summary>
        /// The row count uses the same tables and clause as the body. The page count is a ceiling
        /// division. Example: 101 rows at 50 per page gives (100/50)+1 = 3; 100 rows gives
        /// (99/50)+1 = 2; 0 rows gives 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Maximale Zeilenanzahl auslesen
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Maximale Seitenanzahl für den Report ermitteln
            int lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));
            if (lCount > 0)
                return ((lCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Rückgabewert zurückgeben
            return null;
        }

        /// <summary>
        /// ON 1=1 pairs every project with every order. The link between them is made only by the
        /// first condition in msGetClause, so these tables must never be used without that clause.
        /// The inner join on order types drops orders whose type has no row. The left joins keep
        /// orders with no state and projects with no customer. The customer join is needed only by
        /// the customer-number filters.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables =
                 "tdProjects p" +
                 "  INNER JOIN tdPurchaseOrders po ON 1=1" +
                 " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType=pot.OrderType" +
                 " LEFT JOIN tdPurchaseOrderStates pos " +
                 "  ON po.ManualOrderState=pos.StateID" +
                 " LEFT JOIN tdCustomers c ON p.CustomerID=c.CustomerID";

            // Methodenergebnis zurückgeben
            return sTables;
        }
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // An order belongs to a project either through its own ProjectID or through any
            // position that names the project. So one order can appear under several projects.
            sClause = "(po.ProjectID = p.ProjectID  OR  EXISTS(SELECT * FROM tdPurchaseOrderPos pop WHERE po.OrderID = pop.OrderID AND pop.ProjectID = p.ProjectID))";
            // Each entry pairs an XML element name with a condition in which $1 stands for that
            // element's value. gsBuildClauseFromXML turns these into the from/to range filters,
            // which are ANDed onto the project link.
            string sFieldList = "txtProjectNumberFromExt:p.ProjectNumber>='$1';" +
                "txtProjectNumberToExt:p.ProjectNumber<='$1';" +
                "txtCustomerNumberFromExt:c.CustomerNumber>='$1';" +
                "txtCustomerNumberToExt:c.CustomerNumber<='$1';" +
                "txtOrderNumberFromExt:po.OrderNumber>='$1';" +
                "txtOrderNumberToExt:po.OrderNumber<='$1';" +
                "txtSupplierFromExt:po.SupplierNumber>='$1';" +
                "txtSupplierToExt:po.SupplierNumber<='$1';";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFieldList, sParams));

            string sHelp;
            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // A date bound is added only when the text is a valid date; an invalid date is
            // silently ignored rather than failing.
            if (DataTypeFunctions.gbDate(sDateFrom))
                sClause = DataTools.gsClauseAnd(sClause, "po.BookingDate>=" + DataTools.gsDate2Sql(sDateFrom));
            if (DataTypeFunctions.gbDate(sDateTo))
                sClause = DataTools.gsClauseAnd(sClause, "po.BookingDate<=" + DataTools.gsDate2Sql(sDateTo));

            sHelp = XmlFunctions.gsGetXMLText(sParams, "cboProjectManager", "");
            if (sHelp.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "p.ProjectManager=" + DataTools.gsStr2Sql(sHelp));

            sHelp = XmlFunctions.gsGetXMLText(sParams, "cboUserName", "");
            if (sHelp.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "po.UserName=" + DataTools.gsStr2Sql(sHelp));

            sHelp = XmlFunctions.gsGetXMLText(sParams, "cboProjectState", "");
            // Both state filters convert the value to an integer before adding it, so only a
            // number reaches the clause.
            if (sHelp.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "p.IsCompleted=" + DataTypeFunctions.glCInt(sHelp).ToString());

            sHelp = XmlFunctions.gsGetXMLText(sParams, "cboManualOrderState", "");
            if (sHelp.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "po.ManualOrderState=" + DataTypeFunctions.glCInt(sHelp).ToString());

            // Unless the all-divisions box has a value, only orders of the current client's
            // division are shown.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "po.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // The default "0", and any value other than 1 to 4, adds no order-type restriction.
            sHelp = XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0");
            switch (sHelp)
            {
                case "1":
                    sClause = DataTools.gsClauseAnd(sClause, "pot.IsOffer = -1 AND pot.StateOutput = 0");
                    break;
                case "2":
                    // For an integer StateOutput this tests the lowest bit, and case 3 tests the
                    // next bit. Example: StateOutput 3 passes both; 2 passes only case 3.
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(pot.StateOutput/1) % 2 = 1");
                    break;
                case "3":
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(pot.StateOutput/2) % 2 = 1");
                    break;
                case "4":
                    sClause = DataTools.gsClauseAnd(sClause, "pot.Fincancials<>0");
                    break;
            }

            // Permission clauses name full table names, but this query uses aliases. They are
            // rewritten to po. and p. before being ANDed in, so the SQL can resolve the columns.
            sHelp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
            if (sHelp.bIsNotNullOrEmpty())
            {
                sHelp = StringFunctions.Replace(sHelp, "tdPurchaseOrders.", "po.");
                sClause = DataTools.gsClauseAnd(sClause, sHelp);
            }
            sHelp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Projects", "");
            if (sHelp.bIsNotNullOrEmpty())
            {
                sHelp = StringFunctions.Replace(sHelp, "tdProjects.", "p.");
                sClause = DataTools.gsClauseAnd(sClause, sHelp);
            }

            // Methodenergebnis zurückgeben
            return sClause;
        }
    }
}
