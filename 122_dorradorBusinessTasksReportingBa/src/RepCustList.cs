/*
 * Builds a report that lists customers grouped by their representative, by implementing the
 * IRptInterface callbacks. The row query and the page count both get their filter from
 * msGetClause, so the number of pages matches the rows that are paged through. Each body row
 * carries the representative ID as RptGroupValue. gsGetRptInfoString reads that ID back from
 * sParams to build the group title. No state is kept between calls: every method works only from
 * the XML in sParams and from the client's settings.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class RepCustList : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The German caption is passed through the dictionary, so the caption comes back in
            // the client's language.
            string functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Vertreter-Kundenliste");

            return functionReturnValue;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string functionReturnValue = "";

            // Only the group title is produced. Any other kind of info string falls through and
            // returns an empty string.
            if ((nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle))
            {
                Recordset rsDB;
                // RptGroupValue holds the RepresentativeID that grsGetRptBody selects, so this
                // looks up the number and matchcode of that group's representative.
                rsDB = DataMethods.grsGetDBRecordset(oClientInfo, "RepresentativeNumber,Matchcode",
                    "tdRepresentatives INNER JOIN tdAddresses ON tdAddresses.AddressID = tdRepresentatives.AddressID", "RepresentativeID=" +
                    XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "").gs2Sql());
                // If no representative matches, the title stays empty, but the page break marker
                // below can still be prepended to it.
                if (!rsDB.EOF)
                {
                    string[] arTransl = new string[] {
                            "Vertreternummer",
                            "Kurzbezeichnung"
                    };
                    Dictionary.gbTranslateArray(oClientInfo, ref arTransl);
                    // The result takes the form "<number label>: R100 $entityRepresentatives$;
                    // <matchcode label>: MILLER", where the labels are the translated array
                    // entries and the $...$ token stays literal.
                    functionReturnValue = arTransl[0] + ": " + rsDB.get_Fields("RepresentativeNumber").sValue +
                        " $entityRepresentatives$; " + arTransl[1] + ": " + rsDB.get_Fields("Matchcode").sValue;
                    rsDB = null;
                }
                // Only the exact value "-1" puts the $PageBreak$ marker in front of the title. An
                // empty or absent checkbox adds nothing.
                if (XmlFunctions.gsGetXMLText(sParams, "chkNewPage", "") == "-1")
                    functionReturnValue = "$PageBreak$" + functionReturnValue;
            }

            // Leere Rückgabewerte noch bereinigen
            if ((functionReturnValue).bIsNotNullOrEmpty())
                return functionReturnValue;
            else
                return "";
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader functionReturnValue = new clsRptHeader();

            // The twelve header items line up, in order, with the twelve data columns that
            // grsGetRptBody selects after RptGroupValue and EntityCustomers. Adding or reordering
            // a column therefore means changing both methods. The "*" width is given only to the
            // matchcode column.
            functionReturnValue.gAddItem("100", "Kundennummer");
            functionReturnValue.gAddItem("*", "Kurzbezeichnung");
            functionReturnValue.gAddItem("100", "Name", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);
            functionReturnValue.gAddItem("100", "Name(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);
            functionReturnValue.gAddItem("100", "Strasse");
            functionReturnValue.gAddItem("100", "PLZ");
            functionReturnValue.gAddItem("100", "Ort");
            functionReturnValue.gAddItem("100", "Telefon");
            functionReturnValue.gAddItem("100", "E-Mail", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);
            functionReturnValue.gAddItem("100", "Anrede", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);
            functionReturnValue.gAddItem("100", "Briefanrede", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);
            functionReturnValue.gAddItem("100", "Z.Hd.-Text", wfIRptInterface.PublicEnums.wfEnumAligns.algLeft, "", 512);

            // Angegebene Felder übersetzen
            functionReturnValue.gbTranslateDescriptions(oClientInfo, "", "*");

            return functionReturnValue;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset functionReturnValue;

            // The page length comes from the reporting page-size setting, the same value that
            // glGetPageSize returns for glGetRptPageCount.
            int lPageLen = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sClause, sOrder;
            string sSQL =
                "SELECT r.RepresentativeID AS RptGroupValue, c.CustomerID AS EntityCustomers, c.CustomerNumber, " +
                "ac.Matchcode, ac.Name1, ac.Name2, ac.Street, ac.PostalCode, ac.City, ac.PhoneNr, ac.EMail, ac.AddrTitle, " +
                "ac.FormOfAddress, ac.ContactName " +
                "FROM tdRepresentatives r " +
                "INNER JOIN tdAddresses ar ON ar.AddressID = r.AddressID " +
                "INNER JOIN tdCustomers c ON c.Representative = r.RepresentativeID " +
                "INNER JOIN tdAddresses ac ON ac.AddressID = c.AddressID";


            // Where-Klausel
            sClause = msGetClause(oClientInfo, sParams);
            // WHERE is appended only when msGetClause returned conditions. With no filters, every
            // representative and customer pair is listed.
            if ((sClause).bIsNotNullOrEmpty())
                sSQL = sSQL + " WHERE " + sClause;
            // Order-Klausel
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // nur die Spalten des Berichts als Sortierung zulassen
            if (Array.FindIndex(new[] { "c.CustomerNumber", "ac.Matchcode", "ac.Name1", "ac.Name2", "ac.Street", "ac.PostalCode", "ac.City", "ac.PhoneNr", "ac.EMail", "ac.AddrTitle", "ac.FormOfAddress", "ac.ContactName" },
                s => s.Equals(sOrder, StringComparison.OrdinalIgnoreCase)) < 0) sOrder = "";
            // Sorting always starts with RptGroupValue, so one representative's customers stay
            // together across pages. The user's column is appended only if it passed the
            // allow-list check above, keeping the user's casing. For example, "AC.CITY" passes and
            // is appended as given, while "Name1" without its alias is dropped.
            sClause = " ORDER BY RptGroupValue" + BasicFunctions.IIf((sOrder).bIsNotNullOrEmpty(), ", " + sOrder, "");
            // sClause always starts with " ORDER BY" at this point, so this test always passes.
            if ((sClause).bIsNotNullOrEmpty())
                sSQL += sClause;

            // Bezeichnungen laden
            functionReturnValue = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageLen, sSQL);

            // Only the rows of page lPage, up to lPageLen of them, are returned from the assembled
            // statement.
            return functionReturnValue;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // The report has no footer.
            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Representative groups have no footer either.
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageLen;
            string sClause = msGetClause(oClientInfo, sParams);

            // The count uses the same four joins as the body query and the same msGetClause
            // conditions, so it counts exactly the rows that grsGetRptBody pages through. The
            // ORDER BY part does not affect the count.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdRepresentatives r " +
                "INNER JOIN tdAddresses ar ON ar.AddressID = r.AddressID " +
                "INNER JOIN tdCustomers c ON c.Representative = r.RepresentativeID " +
                "INNER JOIN tdAddresses ac ON ac.AddressID = c.AddressID", sClause);
            // With no matching rows the page size is never read, and the report has zero pages.
            if ((lCount > 0))
            {
                // The integer expression below rounds up. For example, 45 rows with a page length
                // of 20 gives (44 / 20) + 1 = 3 pages, and 40 rows gives (39 / 20) + 1 = 2.
                lPageLen = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                // Page-Count berechnen
                return ((lCount - 1) / lPageLen + 1);
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Builds the shared WHERE conditions, combined with AND, from the form values in sParams.
        /// It starts from any FilterClause, whose tdRepresentatives prefix is rewritten to the
        /// alias r. Then it adds representative and customer ranges, group filters, the inactive
        /// filter and the customer permission clause. It can return an empty string.
        /// </summary>
        string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // gefilterte Adressliste
            string sClause = StringFunctions.Replace(XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""), "tdRepresentatives.", "r.", false);

            // Repräsentantennummer
            string sBuildParams = "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';txtRepresentativeToExt:r.RepresentativeNumber<='$1';" +
                "txtMatchcodeRepresentativeFrom:ar.Matchcode>='$1';" + "txtMatchcodeRepresentativeTo:ar.Matchcode<='$1'";
            // Each entry pairs an XML field name with a condition template, where $1 stands for
            // that field's value. The representative ranges test the alias r and the
            // representative's address ar.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sBuildParams, sParams));

            // Kundennummer.
            sBuildParams = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1';" +
                "txtMatchcodeCustomerFrom:c.Matchcode>='$1';" + "txtMatchcodeCustomerTo:c.Matchcode<='$1'";
            // The customer range compares CustomerNumber, and the matchcode condition is written
            // against c.Matchcode.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sBuildParams, sParams));

            // Filterung nach Gruppen
            string sValue, sGroupTree;

            // Vertreter-Gruppe
            sValue = XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup");
            if ((sValue).bIsNotNullOrEmpty())
            {
                // Without the sub-groups checkbox, only the exact group matches. With it, the
                // group's tree value T is looked up, and every group whose tree begins with T is
                // included through LIKE 'T%', including the group itself.
                if ((XmlFunctions.gsGetXMLText(sParams, "chkSubRepresentativeGroups")).bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "RepresentativeGroup=" + sValue.gs2Sql());
                else
                {
                    sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree", "tdRepresentativeGroups",
                        "RepresentativeGroupName=" + sValue.gs2Sql());
                    // If the group is not found or its tree value is empty, the filter falls back
                    // to an exact group match.
                    if ((sGroupTree).bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups " +
                            "WHERE RepresentativeGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "RepresentativeGroup=" + sValue.gs2Sql());
                }
            }

            // Kunden-Gruppe
            sValue = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
            if ((sValue).bIsNotNullOrEmpty())
            {
                // Customer groups follow the same exact-match or subtree rule as representative
                // groups above.
                if ((XmlFunctions.gsGetXMLText(sParams, "chkSubCustomerGroups")).bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sValue.gs2Sql());
                else
                {
                    sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                        "CustomerGroupName=" + sValue.gs2Sql());
                    if ((sGroupTree).bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups " +
                            "WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sValue.gs2Sql());
                }
            }

            //inactive customers
            int lShowInactive = 0;
            // A value of 1 keeps only customers with InActive=0, and 2 keeps only those with
            // InActive=-1. Any other result of glCInt adds no condition, so both kinds are listed.
            lShowInactive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowInactive"));
            if (lShowInactive == 1)
                sClause = DataTools.gsClauseAnd(sClause, "c.InActive=0");
            else if (lShowInactive == 2)
                sClause = DataTools.gsClauseAnd(sClause, "c.InActive=-1");

            // Berechtigungsklauseln
            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");

            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sPermClause))
            {
                // The permission clause refers to tdCustomers, so its prefix is rewritten to the
                // alias c, which is the name the joined query uses.
                sPermClause = StringFunctions.Replace(sPermClause, "tdCustomers.", "c.", false);
                sClause = DataTools.gsClauseAnd(sClause, sPermClause);
            }

            return sClause;
        }
    }
}
