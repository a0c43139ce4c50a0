/*
 * Produces a paged report of EU VAT ID check results per customer, joining tdCustomers to its
 * tdEUVATCheck rows and the tdEUVATErrorCode descriptions. msGetClause builds one WHERE clause
 * from the XML parameter string, and both glGetRptPageCount and grsGetRptBody use it, so the page
 * count and the fetched pages cover the same rows. goGetRptHeader defines the twelve visible
 * columns in the same order as the select list after RptGroupValue. That RptGroupValue (the
 * customer ID) groups rows, and gsGetRptInfoString reads it back from the parameters to build each
 * group title.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System.Text;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class EUVATCustomersCheck : IRptInterface
    {
        /// <summary>
        /// Counts matching rows over customers left-joined to their checks and turns the count into
        /// pages by ceiling division, e.g. 45 rows with page size 20 gives (45-1)/20+1 = 3. Zero
        /// rows returns 0 without reading the page size. The page size must be above zero. The
        /// clause may only use columns of c and tdEUVATCheck, because the error-code table is not
        /// joined here.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sClause = msGetClause(oClientInfo, sParams);
            string sDBTable = "tdCustomers c left join tdEUVATCheck on c.CustomerID=tdEUVATCheck.CustomerID";
            int lRowCount = DataMethods.glGetDBCount(oClientInfo, sDBTable, sClause);
            if (lRowCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                lRowCount = (lRowCount - 1) / lPageSize + 1;
            }
            return lRowCount;
        }

        /// <summary>
        /// No report footer or group footer is built; both footer methods return null.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Column order must match the select list in grsGetRptBody after RptGroupValue. The
        /// captions are German source texts, translated afterwards by gbTranslateDescriptions.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("80", "EU Land", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "EU USt.ID", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("50", "Code", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("500", "Beschreibung", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Datum der Abfrage", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Gültig ab", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Gültig bis", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Ergebnis Name", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Ergebnis Ort", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Ergebnis PLZ", wfEnumAligns.wfLeft);
            oRptHeader.gAddItem("100", "Ergebnis Straße", wfEnumAligns.wfLeft);
            // Bound to the ConfirmationRefusedBy field. Its caption "Anmerkung" is also the key
            // that grsGetRptBody checks to decide whether that field is rewritten.
            oRptHeader.gAddItem("100", "Anmerkung", wfEnumAligns.wfLeft, "ConfirmationRefusedBy", 512);
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Each label is translated and then turned into a SQL literal by gs2Sql, so it can be
            // placed directly inside the CASE expressions below.
            string sMStimmt = Dictionary.gsTranslate(oClientInfo, "stimmt überein").gs2Sql();
            string sMStimmtNicht = Dictionary.gsTranslate(oClientInfo, "stimmt nicht überein").gs2Sql();
            string sNAngefragt = Dictionary.gsTranslate(oClientInfo, "nicht angefragt").gs2Sql();
            string sNMitgeteilt = Dictionary.gsTranslate(oClientInfo, "vom EU-Mitgliedsstaat nicht mitgeteilt").gs2Sql();
            // Sorting by customer number, then check date, keeps all checks of one customer
            // together and in date order within the group.
            string sOrderBy = "c.CustomerNumber,EUVATCheckDate";

            var sSelect = new StringBuilder("c.CustomerID AS RptGroupValue,tdEUVATCheck.TaxEUCountry,tdEUVATCheck.EUVATNumber");
            sSelect.Append(",EUVATErrorCode,tdEUVATErrorCode.Description,EUVATCheckDate,EUVATValidFrom,EUVATValidTill");
            // Each of the four result columns maps the stored code A, B, C or D to a translated
            // label. Any other value, including NULL for customers without a check row, yields
            // NULL.
            sSelect.Append(",CASE EUVATResultName WHEN 'A' THEN ");
            sSelect.Append(sMStimmt);
            sSelect.Append(" WHEN 'B' THEN ");
            sSelect.Append(sMStimmtNicht);
            sSelect.Append(" WHEN 'C' THEN ");
            sSelect.Append(sNAngefragt);
            sSelect.Append(" WHEN 'D' THEN ");
            sSelect.Append(sNMitgeteilt);
            sSelect.Append(" END AS EUVATResultName");
            sSelect.Append(",CASE EUVATResultCity WHEN 'A' THEN ");
            sSelect.Append(sMStimmt);
            sSelect.Append(" WHEN 'B' THEN ");
            sSelect.Append(sMStimmtNicht);
            sSelect.Append(" WHEN 'C' THEN ");
            sSelect.Append(sNAngefragt);
            sSelect.Append(" WHEN 'D' THEN ");
            sSelect.Append(sNMitgeteilt);
            sSelect.Append(" END AS EUVATResultCity");
            sSelect.Append(",CASE EUVATResultPostalCode WHEN 'A' THEN ");
            sSelect.Append(sMStimmt);
            sSelect.Append(" WHEN 'B' THEN ");
            sSelect.Append(sMStimmtNicht);
            sSelect.Append(" WHEN 'C' THEN ");
            sSelect.Append(sNAngefragt);
            sSelect.Append(" WHEN 'D' THEN ");
            sSelect.Append(sNMitgeteilt);
            sSelect.Append(" END AS EUVATResultPostalCode");
            sSelect.Append(",CASE EUVATResultStreet WHEN 'A' THEN ");
            sSelect.Append(sMStimmt);
            sSelect.Append(" WHEN 'B' THEN ");
            sSelect.Append(sMStimmtNicht);
            sSelect.Append(" WHEN 'C' THEN ");
            sSelect.Append(sNAngefragt);
            sSelect.Append(" WHEN 'D' THEN ");
            sSelect.Append(sNMitgeteilt);
            sSelect.Append(" END AS EUVATResultStreet");
            sSelect.Append(",ConfirmationRefusedBy");

            // Left joins keep customers that have no check row or an unknown error code; their
            // check and description columns come back NULL.
            string sSource = "tdCustomers c left join tdEUVATCheck on c.CustomerID=tdEUVATCheck.CustomerID left join tdEUVATErrorCode on tdEUVATCheck.EUVATErrorCode=tdEUVATErrorCode.CodeID";
            string sClause = msGetClause(oClientInfo, sParams);
            // Fetches only the requested page, using the same clause and page size as
            // glGetRptPageCount.
            var oRS = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect.ToString(), sSource, sClause, sOrder: sOrderBy);

            // Only when the Anmerkung column is set to be shown does the code walk the fetched
            // page and replace each stored user ID with readable text.
            if (ReportingTools.gbSettingShowCol(oClientInfo, "EUVATCustomersCheck", "Anmerkung"))
            {
                // The {0} placeholder receives the user's description as returned by
                // User.gsGetUserDesc.
                string sInfoTxt = Dictionary.gsTranslate(oClientInfo, "Schriftliche Bestätigungsmittteilung durch Benutzer '{0}' abgewählt");
                while (!oRS.EOF)
                {
                    string sUserID = oRS["ConfirmationRefusedBy"].sValue;
                    // Rows with a null or empty value are left unchanged, so the column stays
                    // blank for them.
                    if (sUserID.bIsNotNullOrEmpty())
                    {
                        sUserID = User.gsGetUserDesc(oClientInfo, sUserID);
                        oRS["ConfirmationRefusedBy"].Value = string.Format(sInfoTxt, sUserID);
                    }
                    oRS.MoveNext();
                }
            }
            return oRS;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "EU USt.ID Prüfung Bericht");
        }

        /// <summary>
        /// Only the group-title request produces text. It looks up the customer number and
        /// Matchcode of the group's customer through its address and returns "" for any other
        /// request or when no customer is found. A result looks like "Kundennummer: 1001
        /// $entityCustomers$; Kurzbezeichnung: X", with translated captions and the token passed
        /// through as written.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            string sTemp = string.Empty;

            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue is the customer ID selected in grsGetRptBody. It is quoted with
                // gs2Sql before being placed in the condition.
                var oCusRs = DataMethods.grsGetDBRecordset(oClientInfo, "CustomerNumber,Matchcode", "tdCustomers INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID", "CustomerID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "").gs2Sql());
                if (!oCusRs.EOF)
                {
                    var sDesc = new string[] { "Kundennummer", "Kurzbezeichnung" };
                    Dictionary.gbTranslateArray(oClientInfo, ref sDesc);
                    sTemp = sDesc[0] + ": " + oCusRs.get_Fields("CustomerNumber").sValue + " $entityCustomers$; " + sDesc[1] + ": " + oCusRs.get_Fields("Matchcode").sValue;
                }
            }

            if (sTemp.bIsNotNullOrEmpty()) return sTemp;
            else return "";
        }

        /// <summary>
        /// Builds the WHERE clause by AND-joining pieces with gsClauseAnd, starting from any
        /// FilterClause passed in. The result uses the alias c, so callers must alias tdCustomers
        /// as c.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Each entry pairs a parameter name with an expression in which $1 stands for that
            // parameter's value; entries are separated by semicolons.
            string sFilterDef = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1';cboTaxEUCountry:c.TaxEUCountry='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFilterDef, sParams));

            bool bAllDivisions = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""));
            // Unless chkAllDivisions is true, only customers of the current division or with no
            // division (NULL or 0) are kept.
            if (!bAllDivisions) sClause = DataTools.gsClauseAnd(sClause, "(c.Division=" + oClientInfo.oClientProperties.lDivisionNr + " OR c.Division IS NULL OR c.Division=0)");

            int lStatus = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboStatus", ""));
            // Status 1 keeps customers never checked, with an error code other than 200, or whose
            // check date is 12 or more month boundaries back. DATEDIFF counts boundaries, so a
            // check late in a month counts as 12 once that month of the following year begins.
            // Status 2 keeps never-checked customers only, and status 3 keeps error code 200 only.
            // Any other value, such as 0 from an empty parameter, adds nothing.
            switch (lStatus)
            {
                case 1: sClause = DataTools.gsClauseAnd(sClause, "(EUVATCheckDate IS NULL OR datediff(MONTH,EUVATCheckDate,getdate())>=12 OR EUVATErrorCode<>200)"); break;
                case 2: sClause = DataTools.gsClauseAnd(sClause, "EUVATCheckDate IS NULL"); break;
                case 3: sClause = DataTools.gsClauseAnd(sClause, "EUVATErrorCode = 200"); break;
            }

            // Kundengruppe
            string sCustomerGroupName = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            // Without chkSubCustomerGroups the match is exact. With it, groups whose
            // CustomerGroupTree starts with the chosen group's tree value match, the chosen group
            // included. An empty tree value falls back to the exact match.
            if (sCustomerGroupName.bIsNotNullOrEmpty())
            {
                sCustomerGroupName = sCustomerGroupName.gs2Sql();
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCustomerGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "c.CustomerGroup=" + sCustomerGroupName);
                else
                {
                    // Child-Codes einsortieren:
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroupName);
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "c.CustomerGroup=" + sCustomerGroupName);
                }
            }

            // Berechtigungen hinzufügen
            string sEntityPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sEntityPermClause.bIsNotNullOrEmpty())
            {
                // The permission clause refers to tdCustomers, but this query aliases that table
                // as c, so every occurrence of the prefix is rewritten textually.
                sEntityPermClause = sEntityPermClause.Replace("tdCustomers.", "c.");
                sClause = DataTools.gsClauseAnd(sClause, sEntityPermClause);
            }

            // Always appended last. Customers whose VAT number starts with DE are excluded, and so
            // is a NULL number, because LEFT(NULL,2)<>'DE' is not true in SQL.
            sClause = DataTools.gsClauseAnd(sClause, "LEFT(c.EUVATNumber, 2)<>'DE'");

            return sClause;
        }
    }
}
