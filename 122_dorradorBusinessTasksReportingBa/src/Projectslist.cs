/*
 * Produces a project list report through the IRptInterface members: a caption, column headers,
 * body rows, a group title and a page count. Whether the chkOrders parameter is empty picks the
 * mode. When it is empty, the report lists projects and the database pages the rows. Otherwise it
 * lists each project's sales and purchase orders, grouped by project id and paged in memory.
 * msGetClause turns the XML parameters and the entity permission clause into one WHERE condition,
 * which the body and the page count both use, so their row counts stay in step. In orders mode,
 * the group title member turns each project id back into a descriptive header line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;
using System.Data.SqlTypes;
using System.Data.SqlClient;


namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    /// <summary>
    /// Has no fields, so each interface member depends only on its ClientInfo and the sParams XML.
    /// </summary>
    public class Projectslist : IRptInterface
    {

        #region gsGetRptCaption

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;

            // The caption is a dictionary key, translated for the client's language.
            sCaption = Dictionary.gsTranslate(oClientInfo, "Projektliste");

            return sCaption;
        }

        #endregion

        #region gsGetRptInfoString
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            int lProjectID;
            string sRetValue = "";
            // Only the group-title request gets a value; every other info-string kind returns an
            // empty string.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue carries the ProjectID that the orders-mode body emits as
                // RptGroupProjects. An empty or non-numeric value makes Convert.ToInt32 throw a
                // FormatException.
                lProjectID = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                // The joins are inner-style WHERE conditions. A project with no matching customer,
                // address or division row gives EOF, and then the empty sRetValue is returned.
                Recordset rsProject = DataMethods.grsGetDBRecordset(oClientInfo, "tdProjects.ProjectNumber,tdProjects.Matchcode as Description,tdCustomers.CustomerNumber,tdAddresses.Matchcode," +
                    "tdProjects.IsCompleted,tdProjects.StartDate, tdDivisions.DivisionDesc,tdProjects.ProjectGroup,tdProjects.ProjectState", "tdProjects,tdCustomers,tdAddresses,tdDivisions", 
                    $"tdProjects.ProjectID={ lProjectID} AND tdProjects.CustomerID=tdCustomers.CustomerID " +
                    "AND tdCustomers.AddressID=tdAddresses.AddressID AND tdProjects.DivisionNr=tdDivisions.DivisionID", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The recordset is closed only on this branch, when a row was found.
                if (!rsProject.EOF)
                {
                    sRetValue = rsProject.get_Fields("ProjectNumber").sValue;
                    sRetValue += " - " + rsProject.get_Fields("Description").sValue;
                    sRetValue += " - " + rsProject.get_Fields("CustomerNumber").sValue;
                    sRetValue += " - " + rsProject.get_Fields("Matchcode").sValue;
                    // An IsCompleted of 0 gives the translated "Offen" label, and any other value
                    // gives "Abgeschlossen".
                    if (rsProject.get_Fields("IsCompleted").lValue == 0)
                        sRetValue += " - " + Dictionary.gsTranslate(oClientInfo, "Offen");
                    else
                        sRetValue += " - " + Dictionary.gsTranslate(oClientInfo, "Abgeschlossen");
                    sRetValue += " - " + rsProject.get_Fields("StartDate").sValue;
                    sRetValue += " - " + rsProject.get_Fields("DivisionDesc").sValue;
                    // The translated label and the value are joined with no separator, so any
                    // spacing has to come from the dictionary text.
                    sRetValue += " - " + Dictionary.gsTranslate(oClientInfo, "Projektgruppe:") + rsProject.get_Fields("ProjectGroup").sValue;
                    sRetValue += " - " + Dictionary.gsTranslate(oClientInfo, "Projektphase:") + rsProject.get_Fields("ProjectState").sValue;
                    rsProject.Close();
                }

                return sRetValue;
            }
            else
            {
                return "";
            }
        }
        #endregion
        #region goGetRptHeader

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            // Same mode test as grsGetRptBody. Each branch lists its headers in the SELECT column
            // order of the matching body branch, leaving out the Entity-, RptGroup- and
            // hidden-prefixed columns. A new column must be added in both places, in the same
            // position.
            if ((XmlFunctions.gsGetXMLText(sParams, "chkOrders", "")).bIsNullOrEmpty())
            {
                oRptHeader.gAddItem("75", "ProjektNr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("150", "Bezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("250", "Beschreibung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 512);
                oRptHeader.gAddItem("75", "Auftraggeber", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("50", "Status", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Datum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Betriebsstätte", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Projektgruppe", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Projektphase", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Verantwortlich", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 512);
                oRptHeader.gAddItem("250", "MemoText", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 512);
            }
            else
            {
                // Orders mode shows six columns: order type, number, date, net sum, currency unit
                // and the converted internal value.
                oRptHeader.gAddItem("100", "Belegart", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "BelegNr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Belegdatum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Nettobetrag", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnRight, "", 4);
                oRptHeader.gAddItem("50", "WKZ", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnLeft, "", 0);
                oRptHeader.gAddItem("100", "Wert(intern)", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgnRight, "", 4);
            }
            // Runs after every item is added, so all header captions are translated in one pass.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        #endregion

        #region grsGetRptBody

        /// <summary>
        /// In project mode the database returns page lPage. In orders mode the full union result is
        /// fetched and the requested window is copied into rsPageCleaned, with placeholder rows for
        /// projects without documents.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sSql, sClause;
            int lPageSize;
            Recordset rsPage;
            decimal cOrderValue;
            cOrderValue = 0M;
            // These carry state from one loop iteration to the next: the previous row's project,
            // how many projects started with a no-order row, and whether the current row is copied
            // or replaced.
            int lProjectID = 0; int lProjectCounter = 0; bool bIsSalesOrPurchaseOrder = true;
            Recordset rsPageCleaned;
            string lFrom;
            // One reporting page size serves both the database paging and the manual window check
            // below.
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            lFrom = "tdProjects";
            if ((XmlFunctions.gsGetXMLText(sParams, "chkOrders", "")).bIsNullOrEmpty())
            {
                // The CASE maps IsCompleted 0 and -1 to translated, SQL-quoted labels; any other
                // value leaves Status NULL. The INNER JOINs drop projects without a customer,
                // address or division. The LEFT JOINs keep projects that have no state, group or
                // manager match.
                sSql = "SELECT tdProjects.ProjectID as EntityProjects, tdProjects.ProjectNumber,tdProjects.Matchcode as Description,  tdProjects.Memo, tdCustomers.CustomerID as EntityCustomers, " +
                    "tdCustomers.CustomerNumber,tdAddresses.Matchcode, CASE tdProjects.IsCompleted WHEN 0 THEN " + Dictionary.gsTranslate(oClientInfo, "Offen").gs2Sql() +
                    $" WHEN -1 THEN {Dictionary.gsTranslate(oClientInfo, "Abgeschlossen").gs2Sql()}" +
                    " END as Status, tdProjects.StartDate, tdDivisions.DivisionDesc,tdProjectGroups.ProjectGroupDesc,tdProjectStates.ProjectStateDesc, du.UserName, tdProjects.MemoText " +
                    " FROM tdProjects INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID " +
                    "INNER JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID LEFT JOIN tdProjectStates ON tdProjectStates.ProjectStateName=tdProjects.ProjectState " +
                    "LEFT JOIN tdProjectGroups ON tdProjectGroups.ProjectGroupName=tdProjects.ProjectGroup " +
                    " LEFT JOIN tsDatabaseUsers du ON tdProjects.ProjectManager=du.UserInitials ";

                sClause = msGetClause(oClientInfo, sParams);
                if (sClause.bIsNotNullOrEmpty())
                    sSql += " WHERE " + sClause;
                // cboOrderBy goes through msGetOrderBy, which falls back to ProjectNumber.
                sSql += " ORDER BY " + msGetOrderBy(XmlFunctions.gsGetXMLText(sParams, "cboOrderBy", ""));
                // The database paging uses lPage and lPageSize directly, so no in-memory filtering
                // is needed in this branch.
                rsPage = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSql);
                return rsPage;
            }
            else
            {
                // msGetClause refers to tdProjectGroups.ProjectGroupTree when subgroups are
                // requested. The project-mode query already LEFT JOINs that table, but this FROM
                // does not, so the join is added here under the same condition.
                if ((XmlFunctions.gsGetXMLText(sParams, "cboProjectGroup", "")).bIsNotNullOrEmpty() && XmlFunctions.gsGetXMLText(sParams, "chkProjectSubGroups", "") == "-1")
                    lFrom += " JOIN tdProjectGroups ON tdProjects.ProjectGroup = tdProjectGroups.ProjectGroupName ";
                
                // The LEFT JOIN keeps a project that has no sales orders as one row with NULL
                // order columns. The constant hiddenEntityType tells sales rows from purchase
                // rows.
                sSql = "SELECT tdProjects.ProjectID as RptGroupProjects, tdSalesOrders.OrderTypeDesc, tdSalesOrders.OrderID as Entity_hiddenEntityType, tdSalesOrders.OrderNumber, tdSalesOrders.BookingDate, " +
                "(tdSalesOrders.OrderSumGross - tdSalesOrders.TaxSum) as OrderSumNet, tdSalesOrders.CurrUnit, CAST(0 AS Money) as InternalValue, CAST ('SalesOrders' as varchar) as hiddenEntityType " +
                "FROM " + lFrom + " INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID" +
                " LEFT JOIN tdSalesOrders on tdProjects.ProjectID=tdSalesOrders.ProjectID";
                sClause = msGetClause(oClientInfo, sParams);
                if (sClause.bIsNotNullOrEmpty())
                    sSql += " WHERE " + sClause;

                // The second half reuses the same clause. Because its hiddenEntityType constant
                // differs, UNION keeps a project's NULL sales row and its NULL purchase row as two
                // separate rows.
                sSql += " UNION SELECT tdProjects.ProjectID as RptGroupProjects, tdPurchaseOrders.OrderTypeDesc, tdPurchaseOrders.OrderID as Entity_hiddenEntityType, tdPurchaseOrders.OrderNumber, tdPurchaseOrders.BookingDate, " +
                    "(tdPurchaseOrders.OrderSumGross - tdPurchaseOrders.TaxSum) as OrderSumNet, tdPurchaseOrders.CurrUnit, CAST(0 AS Money) as InternalValue, CAST ('PurchaseOrders' as varchar) as hiddenEntityType " +
                    " FROM " + lFrom + " INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID" +
                    " LEFT JOIN tdPurchaseOrders on tdProjects.ProjectID=tdPurchaseOrders.ProjectID";
                if (sClause.bIsNotNullOrEmpty())
                    sSql += " WHERE " + sClause;

                // Sorting by ProjectID keeps each project's rows together, which the loop's
                // comparison with the previous row's project depends on.
                sSql += " ORDER BY tdProjects.ProjectID";
                rsPage = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                // rsPageCleaned is the output recordset; rows are added to it with AddNew only for
                // positions inside the requested window.
                rsPageCleaned = DataTools.grsCopyRecordset(rsPage, true);

                while (!rsPage.EOF)
                {
                    // Field 1 is OrderTypeDesc; NULL means this union row has no order.
                    if (DataTypeFunctions.IsDBNull(rsPage.get_Fields(1).Value))
                    {
                        // A no-order row for a new project raises lProjectCounter and is copied. A
                        // no-order row for the same project as the previous row becomes a
                        // placeholder. Example: project 7 with no orders gives two NULL rows; the
                        // first is copied with its extra fields cleared, and the second becomes
                        // the "Keine Belege vorhanden" row.
                        if (lProjectID != rsPage.get_Fields(0).lValue)
                        {
                            lProjectCounter++;
                            bIsSalesOrPurchaseOrder = true;
                        }
                        else
                        {
                            bIsSalesOrPurchaseOrder = false;
                        }
                    }
                    else
                    {
                        bIsSalesOrPurchaseOrder = true;
                    }

                    // This is updated on every row, so the next comparison always sees the project
                    // of the row just read.
                    lProjectID = rsPage.get_Fields(0).lValue;

                    // lPage == -1 copies all rows. Otherwise AbsolutePosition minus
                    // lProjectCounter must fall in [(lPage-1)*lPageSize, lPage*lPageSize); with
                    // page size 50 and lPage 2 that is positions 50 to 99 after the offset.
                    if (lPage == -1 || (rsPage.AbsolutePosition - lProjectCounter >= (lPage - 1) * lPageSize && rsPage.AbsolutePosition - lProjectCounter < lPage * lPageSize))
                    {
                        rsPageCleaned.AddNew();
                       
                        if (bIsSalesOrPurchaseOrder)
                        {
                            // The copy goes by field index, which relies on rsPageCleaned having
                            // the same field layout as rsPage.
                            foreach (dorrador.Sys.Data.Field oField in rsPage.Fields)
                            {
                                rsPageCleaned.get_Fields(oField.Index).Value = oField.Value;
                            }
                            
                            // A row without an order keeps only the project id and NULL columns,
                            // so the 0 InternalValue and the type marker set by the SQL are
                            // cleared.
                            if (DataTypeFunctions.IsDBNull(rsPageCleaned.get_Fields("OrderTypeDesc").Value))
                            {
                                rsPageCleaned.get_Fields("InternalValue").Value = DBNull.Value;
                                rsPageCleaned.get_Fields("hiddenEntityType").Value = DBNull.Value;
                            }

                            else
                            {
                                // A nonzero net sum is converted from the row's CurrUnit at the
                                // client's booking date. A zero sum skips the conversion and
                                // stores 0.
                                if (rsPageCleaned.get_Fields("OrderSumNet").cValue != 0)
                                {
                                    cOrderValue = rsPageCleaned.get_Fields("OrderSumNet").cValue;
                                    cOrderValue = Currencies.gcCurrConvert(oClientInfo, cOrderValue, oClientInfo.oClientProperties.dtBookingDate,
                                        rsPageCleaned.get_Fields("CurrUnit").sValue, 0d, "", 0d, true);
                                }

                                rsPageCleaned.get_Fields("InternalValue").Value = cOrderValue;
                                // The reset stops the next row from carrying over this row's
                                // converted value.
                                cOrderValue = 0M;
                            }
                            
                            
                        }
                        else
                        {
                            // The placeholder sets only the group project id and the translated
                            // no-documents text; its other fields are left as AddNew creates them.
                            rsPageCleaned.get_Fields(0).Value = lProjectID;
                            rsPageCleaned.get_Fields(1).Value = Dictionary.gsTranslate(oClientInfo, "Keine Belege vorhanden");
                        }

                    }
                    rsPage.MoveNext();
                }

                return rsPageCleaned;
            }

        }

        #endregion

        #region goGetRptFooter

        /// <summary>
        /// The report has no footers or group footers.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        #endregion
        /// <summary>
        /// Must count the same rows the body produces, or the page count and the pages will not
        /// agree.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRetValue = 0, lPageSize;
            string sClause, lFrom;
            lFrom = "tdProjects";
            // The same conditional group join as in the body, needed when msGetClause filters on
            // ProjectGroupTree.
            if ((XmlFunctions.gsGetXMLText(sParams, "cboProjectGroup", "")).bIsNotNullOrEmpty() && XmlFunctions.gsGetXMLText(sParams, "chkProjectSubGroups", "") == "-1")
                lFrom += " JOIN tdProjectGroups ON tdProjects.ProjectGroup = tdProjectGroups.ProjectGroupName ";

            // In project mode the count uses tdProjects alone, plus the optional group join.
            if ((XmlFunctions.gsGetXMLText(sParams, "chkOrders", "")).bIsNullOrEmpty())
                lRetValue = DataMethods.glGetDBCount(oClientInfo, lFrom, msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
            {
                // In orders mode three counts are summed: projects joined to sales orders,
                // projects joined to purchase orders, and projects that have neither.
                sClause = lFrom + " INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID" +
                " INNER JOIN tdSalesOrders on tdProjects.ProjectID=tdSalesOrders.ProjectID";
                lRetValue = DataMethods.glGetDBCount(oClientInfo, sClause, msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                sClause = lFrom + " INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID" +
                " INNER JOIN tdPurchaseOrders on tdProjects.ProjectID=tdPurchaseOrders.ProjectID";
                lRetValue += DataMethods.glGetDBCount(oClientInfo, sClause, msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                sClause = lFrom + " INNER JOIN tdCustomers ON tdProjects.CustomerID=tdCustomers.CustomerID INNER JOIN tdDivisions ON tdProjects.DivisionNr=tdDivisions.DivisionID" +
                " LEFT JOIN tdPurchaseOrders on tdProjects.ProjectID=tdPurchaseOrders.ProjectID LEFT JOIN tdSalesOrders on tdProjects.ProjectID=tdSalesOrders.ProjectID";
                // gsClauseAnd adds the both-NULL test, so this part counts only projects with no
                // order of either kind.
                lRetValue += DataMethods.glGetDBCount(oClientInfo, sClause, DataTools.gsClauseAnd(msGetClause(oClientInfo, sParams), " tdPurchaseOrders.OrderID IS NULL AND tdSalesOrders.OrderID IS NULL"), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            }
            if (lRetValue > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: 120 rows with a page size of 50 give (119 / 50) + 1 = 3 pages.
                return (lRetValue - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }


        #region msGetClause

        /// <summary>
        /// Builds the shared WHERE text by joining filters with gsClauseAnd, starting from the
        /// FilterClause parameter. It may return an empty string, and callers then add no WHERE.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sTokenSeparator;
            string sRetValue = "";
            string sProjectGroupTree = "";
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // Each ';'-separated entry names a parameter and a condition template with a $1
            // placeholder; the entries are passed to gsBuildClauseFromXML together with sParams.
            sTokenSeparator = "txtProjectFromExt:tdProjects.ProjectNumber>='$1';";
            sTokenSeparator += "txtProjectToExt:tdProjects.ProjectNumber<='$1';";

            sTokenSeparator += "txtCustomerFrom:tdProjects.CustomerID>='$1';";
            sTokenSeparator += "txtCustomerTo:tdProjects.CustomerID<='$1';";

            sTokenSeparator += "txtProjectDescFrom:tdProjects.Matchcode>='$1';";
            // The 'zzzz' suffix lets names that start with the To text still match. For example,
            // To "Bau" becomes <= 'Bauzzzz', which includes "Bauhof".
            sTokenSeparator += "txtProjectDescTo:tdProjects.Matchcode<='$1zzzz';";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTokenSeparator, sParams));

            sRetValue = XmlFunctions.gsGetXMLText(sParams, "txtProjectDesc", "");
            if (sRetValue.bIsNotNullOrEmpty())
            {
                // Wildcards: "*" becomes "%", and a trailing "%" is added if missing, so
                // "Bau*halle" becomes "Bau%halle%" and "Bau" becomes "Bau%". The value is
                // SQL-quoted through gs2Sql.
                sRetValue = StringFunctions.Replace(sRetValue, "*", "%", true);
                if (StringFunctions.Right(sRetValue, 1) != "%")
                    sRetValue += "%";
                sClause = sClause.gsClauseAnd("tdProjects.Matchcode like " + sRetValue.gs2Sql());
            }

            // An empty chkDivisions limits the list to the client's current division.
            if ((XmlFunctions.gsGetXMLText(sParams, "chkDivisions", "")).bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdProjects.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            // The empty catch drops any exception from the group and state lookups, leaving the
            // clause with only the conditions added before the failure.
            try
            {
                sRetValue = XmlFunctions.gsGetXMLText(sParams, "cboProjectGroup", "");
                if (sRetValue.bIsNotNullOrEmpty())
                {
                    // With subgroups on, the group's ProjectGroupTree path is read, and every
                    // group whose tree starts with that path matches. This needs tdProjectGroups
                    // in the FROM. A blank tree, or subgroups off, falls back to an exact
                    // ProjectGroup match.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkProjectSubGroups", "") == "-1")
                        sProjectGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProjectGroupTree", "tdProjectGroups", "tdProjectGroups.ProjectGroupName = " + sRetValue.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sProjectGroupTree.Trim().bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdProjectGroups.ProjectGroupTree LIKE " + (sProjectGroupTree + "%").gs2Sql());
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdProjects.ProjectGroup=" + sRetValue.gs2Sql());
                }
                
                if ((XmlFunctions.gsGetXMLText(sParams, "cboProjectState", "")).bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdProjects.ProjectState=" + DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sParams, "cboProjectState", "")));
            }
            catch { }
            // "1" and any unlisted value add no completion filter.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboState", ""))
            {
                case "1":
                    // Alle 
                    break;
                case "2":
                    // Offen 
                    sClause = DataTools.gsClauseAnd(sClause, "tdProjects.IsCompleted=0");
                    break;
                case "3":
                    // Abgeschlossen 
                    sClause = DataTools.gsClauseAnd(sClause, "tdProjects.IsCompleted=-1");
                    break;
            }
            // "0" also accepts a NULL InActive, so projects that never had the flag set count as
            // active.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboInActive", ""))
            {
                case "1":
                    // Alle 
                    break;
                case "0":
                    // Nein 
                    sClause = DataTools.gsClauseAnd(sClause, "(tdProjects.InActive=0 OR tdProjects.InActive IS NULL)");
                    break;
                case "2":
                    // Ja 
                    sClause = DataTools.gsClauseAnd(sClause, "tdProjects.InActive=-1");
                    break;
            }
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

            // The entity permission clause for Projects is ANDed last and only when it is
            // non-empty.
            sRetValue = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Projects", "");
            if (sRetValue.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sRetValue);
            return sClause;
        }
        #endregion

        #region msGetOrderBy

        /// <summary>
        /// Accepts only word characters, dots, whitespace, commas and square brackets.
        /// "tdProjects.StartDate DESC, tdProjects.ProjectNumber" passes, while any text with a
        /// quote or parenthesis, or an empty value, falls back to ProjectNumber.
        /// </summary>
        private string msGetOrderBy(string sOrderBy)
        {
            if (!string.IsNullOrEmpty(sOrderBy) && Regex.IsMatch(sOrderBy, @"^[\w\.\s,\[\]]+$"))
                return sOrderBy;
            return "tdProjects.ProjectNumber";
        }

        #endregion
    }
}
