/*
 * Produces a paged report of sales opportunities through the IRptInterface contract: caption,
 * group titles, column headers, body rows, page count and group or grand-total footers. Each
 * interface method rebuilds its settings from the XML parameter string with GetOppsListSettings.
 * The filter clause comes from msGetClause, which adds every filter, the current-division
 * restriction and entity permissions, then lets a "ReportClause" event handler rewrite the result.
 * goGetRptHeader fills the attribute column and join fragments that grsGetRptBody later appends,
 * so the header must be built first on the same instance. The footer repeats the body's sum
 * expressions over the same tables and clause, narrowed to one group when a group value is given.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists;

/// <summary>
/// Header, body and footer must agree on column order. Every optional column appears in all three
/// only under the same settings flag.
/// </summary>
public class OppsList : IRptInterface
{
    /// <summary>
    /// Report options read from the XML parameters, plus the SQL fragments used by the body, the
    /// footer sums and the header's choice of columns.
    /// </summary>
    private struct OppsListSettings
    {
        public bool ShowMemos;
        public bool ShowOrderSum;
        public bool ShowSalesState;
        public bool AllDivisions;
        public bool ShowProject;
        public string SQLTables;
        public string SQLClause;
        /// <summary>
        /// Holds either a validated ORDER BY list or an empty string. Its exact values
        /// "OpportunityDate" and "tdCustomers.CustomerNumber" also switch on month or customer
        /// grouping in the body, and drop the customer column.
        /// </summary>
        public string SQLOrder;
    }



    /// <summary>
    /// Set only by goGetRptHeader through the ref arguments of gAddAttributeColumns. If the header
    /// has not run on this instance, both fields are null, Append adds nothing, and the body has no
    /// attribute columns.
    /// </summary>
    private string sAttrFields;
    private string sAttrTables;
 
    /// <summary>
    /// Reads the checkboxes as flags: a checkbox counts as set when its XML text is non-empty. The
    /// method is called again by each interface method, so msGetClause and its "ReportClause" event
    /// run again for each of them.
    /// </summary>
    private OppsListSettings GetOppsListSettings(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
    {
        OppsListSettings functionReturnValue;
        functionReturnValue.ShowMemos = XmlFunctions.gsGetXMLText(sParams, "chkShowMemos", "").bIsNotNullOrEmpty();
        functionReturnValue.ShowOrderSum = XmlFunctions.gsGetXMLText(sParams, "chkShowOrderSum", "").bIsNotNullOrEmpty();
        // The status column is shown only when no completion state is chosen. Once one is chosen,
        // msGetClause filters on it and every row would have the same status.
        functionReturnValue.ShowSalesState = XmlFunctions.gsGetXMLText(sParams, "cboCompleted", "").bIsNullOrEmpty();
        functionReturnValue.AllDivisions = XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNotNullOrEmpty();

        functionReturnValue.ShowProject = XmlFunctions.gsGetXMLText(sParams, "chkCRMProject", "").bIsNotNullOrEmpty();

        // This same clause feeds the body query and both footer sums, so totals cover the same
        // rows as the list.
        functionReturnValue.SQLClause = msGetClause(oClientInfo, sParams);
        // An order value that fails the pattern check becomes empty, and the body then has no
        // ORDER BY.
        functionReturnValue.SQLOrder = GetSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
        // Opportunities without a matching rating are dropped by the INNER JOIN, while the other
        // lookups are LEFT joins. ra is the representative's address, lr matches the loss reason
        // by name, and du matches the creating user by initials.
        functionReturnValue.SQLTables = " tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID LEFT OUTER JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID = tdRepresentatives.RepresentativeID LEFT OUTER JOIN tdCustomers ON tdSalesOpportunities.CustomerID = tdCustomers.CustomerID LEFT OUTER JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID = tdSalesOpportunitySalesPhases.PhaseID LEFT OUTER JOIN tdCRMSalesProjects ON tdCRMSalesProjects.ProjectID=tdSalesOpportunities.CRMProjectID LEFT JOIN tdSalesOrders so ON tdSalesOpportunities.OrderID=so.OrderID " + " LEFT JOIN tdProjects pj1 ON tdSalesOpportunities.ProjectID=pj1.ProjectID " + " LEFT JOIN tdProjects pj2 ON so.ProjectID=pj2.ProjectID " + " LEFT JOIN tdAddresses ra ON tdRepresentatives.AddressID = ra.AddressID " + " LEFT JOIN tdLossReasons lr ON lr.LossReasonName=tdSalesOpportunities.LossReason" + " LEFT JOIN tsDatabaseUsers du ON tdSalesOpportunities.CreationUser=du.UserInitials";


        return functionReturnValue;
    }

    /// <summary>
    /// Returns the input unchanged when it is a comma-separated list of identifiers, each
    /// optionally dotted and followed by ASC or DESC, matched case-insensitively. Otherwise it
    /// returns "". For example, "tdCustomers.CustomerNumber DESC, OpportunityDate" passes, while a
    /// value with brackets, quotes or semicolons yields "".
    /// </summary>
    private static string GetSafeOrder(string sOrder)
    {
        // Null is treated as an empty string, which does not match, so null also yields "".
        if (Regex.IsMatch(sOrder ?? "", @"^\s*[A-Za-z_][\w.]*(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][\w.]*(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase))
            return sOrder;
        return "";
    }

    /// <summary>
    /// Returns the translated title. When the report is limited to the current division, the
    /// division description is appended.
    /// </summary>
    string IRptInterface.gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
    {
        string functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Auftragschancenliste");
        // Same test as msGetClause uses for the division filter, so the caption names the division
        // exactly when rows are restricted to it.
        if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
            functionReturnValue = functionReturnValue + " " + DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr, "", wfEnumDataSources.wfDataSourceData);
        return functionReturnValue;
    }

    /// <summary>
    /// Only the group title is answered. Every other info string and any unmatched group value
    /// returns "", so nothing is shown.
    /// </summary>
    string IRptInterface.gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
        //Gibt den anzuzeigenden Infotext der Selektion zurück (wenn leer, dann wird nichts im Report eingeblendet)
        if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
        {
            string[] vPeriods;
            string sPeriodNames;
            string sGroup = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
            // A value containing ';' comes from the month grouping, built in the body as
            // year;month.
            if (StringFunctions.InStr(-1, sGroup, ";", true) > 0)
            {
                sPeriodNames = Convert.ToString(GeneralProperties.gvntGetSysConstant(oClientInfo, "PeriodNames", null));
                vPeriods = StringFunctions.Split(sPeriodNames, ";");
                var vGroup = StringFunctions.Split(sGroup, ";");
                // The month number picks an entry from the semicolon-separated PeriodNames
                // constant. For example, "2024;3" gives the third entry, translated, followed by
                // the year part.
                int lGroup = Convert.ToInt32(vGroup[1]);
                return Dictionary.gsTranslate(oClientInfo, vPeriods[lGroup - 1]) + " " + vGroup[0];
            }
            else if (sGroup.IsNumeric())
            {
                // A numeric value comes from the customer grouping. The body maps a missing
                // customer to 0.
                int lID = Convert.ToInt32(sGroup);
                // Zero is the group of opportunities without a customer, shown as the translated
                // words for "Ohne" and "Kundennummer".
                if (lID == 0)
                {
                    return Dictionary.gsTranslate(oClientInfo, "Ohne") + " " + Dictionary.gsTranslate(oClientInfo, "Kundennummer");
                }
                else
                {
                    // Looks up the customer number and address matchcode as "number - matchcode"
                    // for the title.
                    sGroup = DataMethods.gsGetDBValue(oClientInfo, "CONVERT(varchar,c.CustomerNumber) + ' - ' + CONVERT(varchar,a.Matchcode)", "tdcustomers c inner join tdaddresses a on c.addressid = a.addressid", "CustomerID=" + sGroup.glCInt(), "", wfEnumDataSources.wfDataSourceData);
                    return sGroup;
                }
            }
        }
        return "";
    }

    /// <summary>
    /// Adds the fixed columns, then the optional ones in the order the body selects them, then the
    /// attribute columns. The final number passed to several items is handed on to gAddItem as it
    /// stands.
    /// </summary>
    clsRptHeader IRptInterface.goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
    {
        //Gibt die Colheader als concat RecordSet zurück
        clsRptHeader oHeader;
        var oSettings = GetOppsListSettings(oClientInfo, sParams);
        oHeader = new clsRptHeader();

        // Matches the Division column the body selects first when all divisions are included.
        if (oSettings.AllDivisions)
            oHeader.gAddItem("80", "Betriebsstätte", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        oHeader.gAddItem("*", "Beschreibung", PublicEnums.wfEnumAligns.wfEnumAlignLeft);

        oHeader.gAddItem("60", "Adresse", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        // Customer grouping puts the customer in the group title, so the customer column is left
        // out here, in the body and in the footer.
        if (oSettings.SQLOrder != "tdCustomers.CustomerNumber")
            oHeader.gAddItem("60", "Kunde", PublicEnums.wfEnumAligns.wfEnumAlignLeft);

        oHeader.gAddItem("150", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfEnumAlignLeft);

        oHeader.gAddItem("60", "Vertreter", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        oHeader.gAddItem("150", "Kurzbez. Vertreter", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("60", "erw.Datum", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        oHeader.gAddItem("60", "BelegNr", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        oHeader.gAddItem("80", "Wert (intern)", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        oHeader.gAddItem("80", "Wahrsch.", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        oHeader.gAddItem("90", "Wahrsch.(%)", PublicEnums.wfEnumAligns.wfEnumAlignRight, "", 512);
        oHeader.gAddItem("80", "Bewertung", PublicEnums.wfEnumAligns.wfEnumAlignRight);


        if (oSettings.ShowProject)
        {
            oHeader.gAddItem("100", "Vertr. Projektnr.", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
            oHeader.gAddItem("120", "Vertr. Projektbez.", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        }
        if (oSettings.ShowOrderSum)
        {
            oHeader.gAddItem("80", "Auftragswert", PublicEnums.wfEnumAligns.wfEnumAlignRight);
            oHeader.gAddItem("30", "WKZ", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
        }
        if (oSettings.ShowMemos)
            oHeader.gAddItem("*", "Text", PublicEnums.wfEnumAligns.wfEnumAlignLeft);


        if (oSettings.ShowSalesState)
            oHeader.gAddItem("80", "Status", PublicEnums.wfEnumAligns.wfEnumAlignRight);

        oHeader.gAddItem("80", "Projektnr.", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("80", "Projektbez.", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("80", "Anlage", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("80", "Anlagedatum", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("150", "Verlustgrund", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("100", "Vertriebsphase", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("80", "Zugriffskennz.", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("120", "Letzter Kontakt", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
        oHeader.gAddItem("120", "Letzte Änderung", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 2560);



        // Fills sAttrFields and sAttrTables for the body query and adds their headers. This is why
        // grsGetRptBody depends on this method having run first.
        ReportingTools.gAddAttributeColumns(oClientInfo, 7000, oHeader, true, "tdSalesOpportunities.OpportunityID", ref sAttrFields, ref sAttrTables);

        // Descriptions are added as German keys and translated in one pass at the end.
        oHeader.gbTranslateDescriptions(oClientInfo);
        return oHeader;
    }

    /// <summary>
    /// Builds one SELECT whose column order mirrors the header, runs it for the requested page,
    /// then fills the status text in code.
    /// </summary>
    Recordset IRptInterface.grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
    {
        //Gibt den Dateninhalt als RecordSet zurück
        Recordset functionReturnValue;
        StringBuilder sql = new StringBuilder();
        string sPageSize;
        var oSettings = GetOppsListSettings(oClientInfo, sParams);
        // The page size here is the same reporting setting glGetPageSize gives glGetRptPageCount,
        // so page numbers agree with the page count.
        sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
        sql.Append("SELECT ");
        // Month grouping adds a "year;month" key that gsGetRptInfoString and moGetRptFooters split
        // apart again.
        if (oSettings.SQLOrder == "OpportunityDate")
            sql.Append(" STR( YEAR( OpportunityDate)) + ';' + STR( MONTH( OpportunityDate)) AS RptGroupMonth, ");
        // Customer grouping uses CustomerID, with 0 for none. The footer turns 0 into an IS NULL
        // filter.
        if (oSettings.SQLOrder == "tdCustomers.CustomerNumber")
            sql.Append(" ISNULL(tdCustomers.CustomerID, '0') AS RptGroupCustomer, ");
        // Correlated lookup of the division name, needed only when rows from several divisions are
        // mixed.
        if (oSettings.AllDivisions)
            sql.Append("(SELECT DivisionDesc FROM tdDivisions WHERE tdDivisions.DivisionID=tdSalesOpportunities.DivisionNr) AS Division,");
        sql.Append("OpportunityID AS EntitySalesOpportunities,");
        sql.Append("tdSalesOpportunities.OpportunityDesc,");
        sql.Append("tdAddresses.AddressID AS EntityAddresses,");
        sql.Append("tdAddresses.AddressNumber,");
        if (oSettings.SQLOrder != "tdCustomers.CustomerNumber")
            sql.Append("tdCustomers.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber,");
        sql.Append("tdAddresses.Matchcode,");
        sql.Append("tdRepresentatives.RepresentativeID AS EntityRepresentatives,");
        sql.Append("tdRepresentatives.RepresentativeNumber, ra.Matchcode,");
        sql.Append("tdSalesOpportunities.OpportunityDate,");
        sql.Append("tdSalesOpportunities.OrderID AS EntitySalesOrders, ");
        // The order number comes from a subquery by OrderID, next to the joined alias so used for
        // projects.
        sql.Append("(SELECT OrderNumber FROM tdSalesOrders WHERE tdSalesOrders.OrderID=tdSalesOpportunities.OrderID) AS OrderNumber, ");
        sql.Append("tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc,");
        // Success probability in percent: the phase rating, taken as 100 when there is no phase,
        // times the rating value, each divided by 100, then scaled to percent.
        sql.Append("(isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * 100,");
        // Weighted value: the same factor applied to the internal order sum. The footer's
        // SumChance and the rating-value filters use the same expression.
        sql.Append("(isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * tdSalesOpportunities.OrderSumInternal");
        if (oSettings.ShowProject)
        {
            sql.Append(",tdCRMSalesProjects.ProjectID AS EntityCRMProjects, (tdCRMSalesProjects.ProjectNumber) AS PrjNo");
            sql.Append(",(tdCRMSalesProjects.ProjectDesc) AS PrjDesc ");
        }
        if (oSettings.ShowOrderSum)
            sql.Append(",tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit");
        if (oSettings.ShowMemos)
            sql.Append(",tdSalesOpportunities.OpportunityDescText");
        // SalesState is an empty placeholder filled after the query. HIDDENSalesState carries the
        // raw Completed code.
        if (oSettings.ShowSalesState)
            sql.Append(", '' AS SalesState, tdSalesOpportunities.Completed AS HIDDENSalesState");
        // The project is taken from the opportunity itself, or else from its linked sales order.
        sql.Append(",ISNULL(pj1.ProjectID, pj2.ProjectID) AS EntityProjects, ISNULL(pj1.ProjectNumber,pj2.ProjectNumber) AS ProjectNr");
        sql.Append(",ISNULL(pj1.Matchcode,pj2.Matchcode) AS ProjectMatchcode");
        sql.Append(",du.UserName,tdSalesOpportunities.CreationDate,lr.LossReasonDesc");
        sql.Append(",tdSalesOpportunitySalesPhases.PhaseDesc");
        sql.Append(",tdSalesOpportunities.AccessFlag");
        // Last contact is the latest ContactDate of contacts tied to the opportunity either
        // directly or by ReferenceID with ReferenceType 'SalesOpportunities'.
        sql.Append(",(SELECT MAX(ContactDate) FROM tdSalesContacts WHERE tdSalesContacts.OpportunityID=tdSalesOpportunities.OpportunityID OR  (ReferenceID=tdSalesOpportunities.OpportunityID AND ReferenceType='SalesOpportunities'))");
        sql.Append(",tdSalesOpportunities.ChangeDate");
        // Attribute columns from goGetRptHeader come last, after the fixed columns, matching the
        // header.
        sql.Append(sAttrFields);
        sql.Append(" FROM ");
        sql.Append(oSettings.SQLTables);
        // Attribute joins follow the base joins, so they can refer to tdSalesOpportunities.
        sql.Append(sAttrTables);

        // An empty clause leaves out WHERE entirely. That can happen when all divisions are chosen
        // and no filter or permission applies.
        if (oSettings.SQLClause.bIsNotNullOrEmpty())
        {
            sql.Append(" WHERE ");
            sql.Append(oSettings.SQLClause);
        }
        if (oSettings.SQLOrder.bIsNotNullOrEmpty())
        {
            sql.Append(" ORDER BY ");
            sql.Append(oSettings.SQLOrder);
        }
        // Fetches only the requested page. Paging is done by DataMethods over the complete SQL
        // text.
        functionReturnValue = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sql.ToString());

        // Walks the fetched page and turns each Completed code into translated text: 0 open, -1
        // done, 1 rejected, 2 postponed. Any other code leaves the text empty.
        if (oSettings.ShowSalesState)
        {
            while (!(functionReturnValue.EOF))
            {
                switch (functionReturnValue.get_Fields("HIDDENSalesState").lValue)
                {
                    case 0:
                        {
                            functionReturnValue.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo, "offen");
                            break;
                        }
                    case -1:
                        {
                            functionReturnValue.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo, "erledigt");
                            break;
                        }
                    case 1:
                        {
                            functionReturnValue.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo, "abgelehnt");
                            break;
                        }
                    case 2:
                        {
                            functionReturnValue.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo, "verschoben");
                            break;
                        }
                }
                functionReturnValue.MoveNext();
            }
        }
        return functionReturnValue;
    }

    /// <summary>
    /// The grand-total footer passes an empty group value, which moGetRptFooters treats as no
    /// subtotal.
    /// </summary>
    clsRptFooter IRptInterface.goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
        //Gibt eine Infozeile am Ende von jedem Report als concat RecordSet zurück
        return moGetRptFooters(oClientInfo, sParams, "");
    }

    /// <summary>
    /// The group value is the RptGroupMonth or RptGroupCustomer key of the finished group.
    /// </summary>
    clsRptFooter IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
        //Gibt eine Infozeile am Ende einer Reportgruppe als concat RecordSet zurück
        return moGetRptFooters(oClientInfo, sParams, vntGroupValue);
    }

    /// <summary>
    /// Builds a footer row of blank cells aligned under the header, with the label and the two sums
    /// under the value columns. The sums are recomputed in SQL over all matching rows, not over the
    /// fetched page.
    /// </summary>
    private clsRptFooter moGetRptFooters(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
        clsRptFooter functionReturnValue = new clsRptFooter();
        //Gibt eine Infozeile am Ende einer Reportgruppe als concat RecordSet zurück
        double dbSum = 0d;
        double dbSumChance = 0d;
        string[] vGroupValues;
        string sGroupValue;
        bool bSubtotals;
        var oSettings = GetOppsListSettings(oClientInfo, sParams);
        string sFilter = "";
        // Any non-empty group value means a subtotal, and the group's rows are selected by an
        // extra AND filter.
        if (vntGroupValue.ToString().Length > 0)
        {
            bSubtotals = true;
            if (StringFunctions.InStr(-1, vntGroupValue.ToString(), ";", true) > 0)
            {
                vGroupValues = StringFunctions.Split(vntGroupValue.ToString(), ";");
                // For a "year;month" key, both parts go through glCInt before being put into the
                // filter.
                sFilter = " AND YEAR( OpportunityDate) = " + vGroupValues[0].glCInt() + " AND MONTH( OpportunityDate) = " + vGroupValues[1].glCInt() + " ";
            }
            else
            {
                sGroupValue = vntGroupValue.ToString();
                // "0" is the no-customer group, selected with IS NULL because the body mapped a
                // missing CustomerID to 0.
                if (sGroupValue != "0")
                    sFilter = " AND tdCustomers.CustomerID = " + sGroupValue.glCInt();
                else
                    sFilter = " AND tdCustomers.CustomerID IS NULL ";
            }
        }
        else
        {
            bSubtotals = false;
        }
        // sFilter starts with " AND", so it needs a preceding predicate. When the clause is empty,
        // "1=1" supplies one. For example, a customer 17 subtotal with no clause gives "1=1 AND
        // tdCustomers.CustomerID = 17".
        string sSumClause = (oSettings.SQLClause.bIsNotNullOrEmpty() || sFilter.Length == 0 ? oSettings.SQLClause : "1=1") + sFilter;
        // Sums over SQLTables, so they include all joins that the clause or filter may name.
        dbSum = DataMethods.gdGetDBValue(oClientInfo, "SUM(tdSalesOpportunities.OrderSumInternal)", oSettings.SQLTables, sSumClause);
        // Same weighted-value expression as the body's last fixed numeric column.
        dbSumChance = DataMethods.gdGetDBValue(oClientInfo, "SUM((isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100)* (tdSalesOpportunityRatings.RatingValue/100) * tdSalesOpportunities.OrderSumInternal)", oSettings.SQLTables, sSumClause);

        // These optional blanks and the fixed blanks below keep the label under BelegNr and the
        // first sum under Wert (intern).
        if (oSettings.AllDivisions)
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        // Left out under customer grouping, just as the Kunde header is.
        if (oSettings.SQLOrder != "tdCustomers.CustomerNumber")
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        // Six fixed blanks cover Beschreibung, Adresse, Kurzbezeichnung, Vertreter, Kurzbez.
        // Vertreter and erw.Datum.
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);

        // Subtotals get the translated "Summe" label and the grand total gets "Gesamtsumme".
        if (bSubtotals)
            functionReturnValue.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), PublicEnums.wfEnumAligns.wfEnumAlignRight);
        else
            functionReturnValue.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamtsumme"), PublicEnums.wfEnumAligns.wfEnumAlignRight);

        // Rounded to two decimals and formatted with thousands separators. For example, 12345.678
        // becomes "12,345.68" under the invariant pattern.
        functionReturnValue.gAddItem(StringFunctions.Format(Math.Round(dbSum, 2), "#,##0.00"), PublicEnums.wfEnumAligns.wfEnumAlignRight, "SumInternal");
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        // The two blanks before it skip the Wahrsch. and Wahrsch.(%) columns, so this value lands
        // under Bewertung.
        functionReturnValue.gAddItem(StringFunctions.Format(Math.Round(dbSumChance, 2), "#,##0.00"), PublicEnums.wfEnumAligns.wfEnumAlignRight, "SumChance");
        // Optional blanks match the optional header columns by count.
        if (oSettings.ShowOrderSum)
        {
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        }
        if (oSettings.ShowMemos)
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        if (oSettings.ShowSalesState)
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        if (oSettings.ShowProject)
        {
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
            functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        }
        // Nine blanks for the nine fixed trailing columns, from Projektnr. to Letzte Änderung.
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);
        functionReturnValue.gAddItem("", PublicEnums.wfEnumAligns.wfEnumAlignRight);

        return functionReturnValue;
    }

    /// <summary>
    /// Counts distinct opportunities under the same clause and divides by the reporting page size,
    /// rounding up. No rows gives 0 pages.
    /// </summary>
    int IRptInterface.glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
        //Gibt die Anzahl der Reportseiten zurück. Wird vor dem eigentlichen Druckvorgang abgerufen.
        int count;
        int PageSize;
        // This query has its own, shorter join list. The terms that msGetClause itself builds name
        // tdAddresses, tdCustomers, tdCRMSalesProjects and the phase and rating tables, all joined
        // here.
        string sSql = "SELECT Count(DISTINCT tdSalesOpportunities.OpportunityID) AS Anzahl " + "FROM tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID LEFT OUTER JOIN tdCustomers ON tdSalesOpportunities.CustomerID = tdCustomers.CustomerID INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID LEFT OUTER JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID = tdSalesOpportunitySalesPhases.PhaseID LEFT OUTER JOIN tdCRMSalesProjects ON tdCRMSalesProjects.ProjectID=tdSalesOpportunities.CRMProjectID";
        Recordset oRS;
        // The clause is built once for the check and built again for the WHERE.
        string sClause = msGetClause(oClientInfo, sParams);
        if (sClause.bIsNotNullOrEmpty())
            sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
        // A COUNT query returns exactly one row, so Anzahl can be read without checking for EOF.
        oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        count = oRS.get_Fields("Anzahl").lValue;
        if (count > 0)
        {
            PageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Ceiling division. For example, 45 rows at 20 per page give 44/20+1 = 3 pages, and 40
            // rows give 39/20+1 = 2 pages.
            return (count - 1) / PageSize + 1;
        }
        else
            return 0;
    }

    /// <summary>
    /// Adds each filter term only when its parameter is set, then the division and permission
    /// restrictions. Finally it raises "ReportClause" so that handlers can replace the clause
    /// before it is returned.
    /// </summary>
    private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
    {
        string strClause = "";

        // Template pairs of parameter name and condition, separated by ';', with $1 standing for
        // the parameter value. gsBuildClauseFromXML turns them into a clause from sParams.
        string sSql = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));

        sSql = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));

        // Project number range on the CRM sales project. This is why SQLTables and the count query
        // both join tdCRMSalesProjects.
        sSql = "txtCRMPrjNoFromExt:tdCRMSalesProjects.ProjectNumber >='$1';txtCRMPrjNoToExt:tdCRMSalesProjects.ProjectNumber <='$1';";
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));

        // Sales district filter on the customer, so opportunities without a customer cannot match
        // it.
        sSql = "cboSalesDistrict:tdCustomers.SalesDistrictID=$1";
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsBuildClauseFromXML(sSql, sParams));

        string sVal = "";
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtRatingFrom", "");
        // The rating bounds filter the same percentage expression the body shows, and the bound is
        // converted with gcCCur before gs2Sql.
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("(isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * 100 >=" + sVal.gcCCur().gs2Sql());
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtRatingTo", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("(isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * 100<=" + sVal.gcCCur().gs2Sql());

        // Bounds on the internal order sum.
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtOrderSumInternalFrom", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("OrderSumInternal>=" + sVal.gcCCur().gs2Sql());
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtOrderSumInternalTo", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("OrderSumInternal<=" + sVal.gcCCur().gs2Sql());

        // Bounds on the weighted value, the same expression as the body's weighted column and
        // SumChance.
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtRatingValueFrom", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("((isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal)>=" + sVal.gcCCur().gs2Sql());
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtRatingValueTo", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = strClause.gsClauseAnd("((isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal)<=" + sVal.gcCCur().gs2Sql());

        // Without the all-divisions checkbox, only the current client division's opportunities are
        // listed.
        if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
            strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

        // The customer group filter matches either the exact group or, with chkSubGroups, every
        // group whose CustomerGroupTree starts with the chosen group's tree value.
        string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
        if (sGroup.bIsNotNullOrEmpty())
        {
            if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
            {
                strClause = DataTools.gsClauseAnd(strClause, "tdCustomers.CustomerGroup=" + sGroup.gs2Sql());
            }
            else
            {
                // Looks up the chosen group's tree path to use as a LIKE prefix.
                sVal = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                // The appended % makes the LIKE match the group itself and every group whose path
                // extends it.
                if (sVal.bIsNotNullOrEmpty())
                    strClause = DataTools.gsClauseAnd(strClause, "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sVal + "%").gs2Sql() + ")");
                else
                    strClause = DataTools.gsClauseAnd(strClause, "tdCustomers.CustomerGroup=" + sGroup.gs2Sql());
            }
        }

        // The third argument tells gsClauseAnd whether a completion state was chosen. The same
        // parameter also hides or shows the status column.
        sVal = XmlFunctions.gsGetXMLText(sParams, "cboCompleted", "");
        strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.Completed=" + sVal.glCInt(), sVal.bIsNotNullOrEmpty());
        // FilterClause and, further on, AttributeClause are taken from the parameters as ready SQL
        // text.
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

        string sFrom;
        string sTo;
        sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
        sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
        // Dates are added only when IsDate accepts them, so an unparseable bound is ignored rather
        // than sent to SQL.
        if (sFrom.IsDate())
            strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.OpportunityDate >=" + DataTools.gsDate2Sql(sFrom));
        if (sTo.IsDate())
            strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.OpportunityDate <=" + DataTools.gsDate2Sql(sTo));

        // The representative ID goes through glCInt before use.
        sVal = XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", "");
        if (sVal.bIsNotNullOrEmpty())
            strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.RepresentativeID=" + sVal.glCInt());

        string sChkSub;
        string sSub;
        // With chkSubSalesPhases set to "-1", the phase filter keeps every phase whose PhaseValue
        // is at least that of the chosen phase. Otherwise it matches only the chosen phase.
        sChkSub = XmlFunctions.gsGetXMLText(sParams, "chkSubSalesPhases", "");
        sSub = XmlFunctions.gsGetXMLText(sParams, "cboSalesPhases", "");
        if (sSub.bIsNotNullOrEmpty())
        {
            if (sChkSub == "-1")
            {
                int lValue;
                // Reads the chosen phase's PhaseValue, with 0 as the default when none is found.
                lValue = DataMethods.glGetDBValue(oClientInfo, "PhaseValue", "tdSalesOpportunitySalesPhases", "PhaseID=" + sSub.glCInt(), 0, wfEnumDataSources.wfDataSourceData);
                strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunitySalesPhases.PhaseValue>=" + lValue);
            }
            else
            {
                // Matches the selected phase only.
                strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.SalesPhaseID=" + sSub.glCInt());
            }
        }

        string sProspectGroup;
        sProspectGroup = XmlFunctions.gsGetXMLText(sParams, "cboProspectGroups", "");
        // Keeps opportunities whose address has a prospect record in the chosen prospect group.
        if (sProspectGroup.bIsNotNullOrEmpty())
            strClause = DataTools.gsClauseAnd(strClause, "EXISTS (SELECT * FROM tdProspects WHERE tdAddresses.AddressID=tdProspects.AddressID AND tdProspects.ProspectGroup=" + DataTools.gsStr2Sql(sProspectGroup) + ")");

        // AttributeClause is added as given.
        strClause = DataTools.gsClauseAnd(strClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

        // Loss reason and creating user filters are added only when non-empty, using the third
        // argument of gsClauseAnd.
        sSub = XmlFunctions.gsGetXMLText(sParams, "cboLossReason", "");
        strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.LossReason=" + sSub.gs2Sql(), sSub.bIsNotNullOrEmpty());

        sSub = XmlFunctions.gsGetXMLText(sParams, "txtUserName", "");
        strClause = DataTools.gsClauseAnd(strClause, "tdSalesOpportunities.CreationUser=" + sSub.gs2Sql(), sSub.bIsNotNullOrEmpty());


        // Row-level permissions for SalesOpportunities are added after all user filters.
        string sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOpportunities");
        if (sEntityClause.bIsNotNullOrEmpty())
            strClause = DataTools.gsClauseAnd(strClause, sEntityClause);

        // Handlers receive the raw parameters and the clause built so far in a DynamicObject.
        var reportClause = new DynamicObject();
        reportClause.set_Prop("Params", sParams);
        reportClause.set_Prop("Clause", strClause);
        string sReport;
        sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
        // The Report parameter is passed to the event, which lets handlers tell report variants
        // apart.
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", reportClause);

        // The clause read back after the event is the one returned, with "" as the default. A
        // handler can therefore widen, narrow or clear it.
        strClause = reportClause.get_sProp("Clause", "");

        return strClause;
    }
}
