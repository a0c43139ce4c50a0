/*
 * Builds a paged list of sales contacts with their address, representative, contact partner, type,
 * topic, result, users and projects, either flat or grouped by address. The header method picks
 * the columns and, when attribute options are set, fills four instance fields with SQL fragments
 * for extra attribute columns. The body method splices those fragments into its SELECT, FROM and
 * GROUP BY, so the header must be built on the same instance before the body is fetched. The body
 * and the page count share one WHERE clause from msGetClause, which combines filter parameters,
 * permission clauses and an event hook.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// Instances keep state between calls: the body query uses whatever attribute fragments the
    /// most recent header call on the same instance left in the four fields.
    /// </summary>
    public class ContactsList : IRptInterface
    {
        /// <summary>
        /// SELECT fragment with the contact attribute columns read from alias tdAttributeValues. It
        /// is empty when the option is off; otherwise it is a run of ", expression" items ending in
        /// a space, so it can follow the fixed column list and the GROUP BY list directly.
        /// </summary>
        private string msAttributesFieldsPart;
        /// <summary>
        /// LEFT JOIN text that supplies tdAttributeValues for the fragment above; empty when the
        /// option is off.
        /// </summary>
        private string msAttributesTablePart;
        /// <summary>
        /// Same form as msAttributesFieldsPart, but the values come through alias av2, joined on
        /// the contact's AddressID.
        /// </summary>
        private string msAttributesFieldsPart2;
        /// <summary>
        /// LEFT JOIN text that supplies av2; empty when the option is off.
        /// </summary>
        private string msAttributesTablePart2;
        /// <summary>
        /// Allowed values for cboOrder. Matching is on the exact text with case ignored, so a value
        /// carrying a sort direction or extra blanks is not found and no sort column is used.
        /// </summary>
        private static readonly string[] masOrderFields = { "tdAddresses.AddressID", "tdAddresses.Matchcode", "tdSalesContacts.ContactID", "tdSalesContacts.ContactDesc", "tdSalesContacts.ContactDate", "tdSalesContactTypes.TypeDesc", "tdSalesContactTopics.TopicDesc", "tdSalesContactResults.ResultDesc", "tsDatabaseUsers.UserName", "tdAddressGroups.AddressGroupDesc", "tdRepresentatives.RepresentativeNumber", "tdAdrRep.Matchcode", "tdContacts.Matchcode", "tdContacts.PhoneNr", "tdAddresses.AddressNumber", "tdSalesContacts.SalesProject", "tdCRMSalesProjects.ProjectNumber", "tdCRMSalesProjects.ProjectDesc", "tdSalesContacts.ProjectID", "tdProjects.ProjectNumber", "tdProjects.Matchcode", "tdAddresses.EMail", "tdContacts.EMail", "du.UserName", "tdSalesContacts.CreationDate" };

        /// <summary>
        /// Any non-empty chkGroupAddresses selects the grouped caption. When txtSalesProject is
        /// set, it is read as a ProjectID and its ProjectDesc from tdCRMSalesProjects is appended
        /// after the translated "für Projekt".
        /// </summary>
        string IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCaption;

            if (XmlFunctions.gsGetXMLText(sParams, "chkGroupAddresses", "").bIsNullOrEmpty()) sCaption = Dictionary.gsTranslate(oClientInfo, "Kontaktliste");
            else sCaption = Dictionary.gsTranslate(oClientInfo, "Kontaktliste nach Adressen gruppiert");

            // Vertriebsprojekt ermitteln; falls vorhanden, in Titel ausgeben
            string sSalesProject = XmlFunctions.gsGetXMLText(sParams, "txtSalesProject", "");
            if (sSalesProject.bIsNotNullOrEmpty())
                sSalesProject = DataMethods.gsGetDBValue(oClientInfo, "ProjectDesc", "tdCRMSalesProjects", "ProjectID=" + DataTypeFunctions.glCInt(sSalesProject).ToString());
            // Checked a second time because the lookup can return empty for an unknown ID, in
            // which case the caption keeps no project suffix.
            if (sSalesProject.bIsNotNullOrEmpty())
                sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "für Projekt") + " " + sSalesProject;

            return sCaption;
        }

        /// <summary>
        /// Only the group title request is answered. RptGroupValue is converted to an integer
        /// address ID, that address's Matchcode is read and returned after the $EntityAddresses$
        /// prefix. Every other info string request gets an empty string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                Recordset oRs;
                string sSql;
                string sMatchcode;

                sSql = "SELECT Matchcode FROM tdAddresses WHERE AddressID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
                oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                sMatchcode = oRs.get_Fields("Matchcode").sValue;
                return "$EntityAddresses$" + sMatchcode;
            }
            return "";
        }

        /// <summary>
        /// Column headers follow the order of the visible body columns, and the two address columns
        /// exist only in the flat layout. The method also resets the attribute SQL fields that
        /// grsGetRptBody reads and refills them when chkShowAttributes or chkShowAttributesAddress
        /// is set.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            var oRptHeader = new clsRptHeader();

            // Bei verschiedenen Einstellungen der Berichtskonfiguration wegen der Spaltenübersetzung verschiedene Konfiguration verwenden
            string sContactListSetting = "";
            // The session name joins the active flags. For example, the flat layout with
            // description text gives ContactListGroupAddressesShowContactDescText, and the grouped
            // layout without it gives plain ContactList.
            if (XmlFunctions.gsGetXMLText(sParams, "chkGroupAddresses", "").bIsNullOrEmpty())
                sContactListSetting += "GroupAddresses";
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowContactDescText", "").bIsNotNullOrEmpty())
                sContactListSetting += "ShowContactDescText";

            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", "ContactList" + sContactListSetting);

            if (XmlFunctions.gsGetXMLText(sParams, "chkGroupAddresses", "").bIsNullOrEmpty())
            {
                oRptHeader.gAddItem("70", "Adressnummer", wfEnumAligns.wfrpLeft, "", 0);
                oRptHeader.gAddItem("200", "Kurzbez. Adresse");
            }

            oRptHeader.gAddItem("*", "Betreff");
            oRptHeader.gAddItem("110", "Datum", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "Adressgruppe", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("70", "Vertreter");
            oRptHeader.gAddItem("100", "Kurzbez. Vertreter");
            oRptHeader.gAddItem("100", "Art");
            oRptHeader.gAddItem("100", "Thema");
            oRptHeader.gAddItem("100", "Ergebnis");
            oRptHeader.gAddItem("100", "Benutzer");
            oRptHeader.gAddItem("100", "Ansprechpartner");
            oRptHeader.gAddItem("100", "Telefon");
            oRptHeader.gAddItem("100", "Vertriebsprojektnr", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "Vertriebsprojekt", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "Projektnr", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "Projekt", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "E-Mail Adresse", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "E-Mail ASP", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "E-Mail Allg", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("100", "Anlage von", wfEnumAligns.wfrpLeft, "", 0);
            oRptHeader.gAddItem("120", "Anlage am", wfEnumAligns.wfrpLeft, "", 0 | 32);
            // Added last among the fixed columns, matching ContactDescText's place after
            // CreationDate in the body SELECT.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowContactDescText", "").bIsNotNullOrEmpty())
                oRptHeader.gAddItem("200", "Beschreibung");

            // Adressspaltenattribute hinzufügen, falls Option "Attribute einblenden" aktiviert
            msAttributesTablePart = string.Empty;
            // Together with the line above, this clears the fragments so attribute columns from an
            // earlier header call on this instance do not reach the next body query.
            msAttributesFieldsPart = string.Empty;
            // Compared with the exact text -1. Any other non-empty value leaves these columns off,
            // whereas the other checkboxes in this class only test for non-empty.
            if ("-1" == XmlFunctions.gsGetXMLText(sParams, "chkShowAttributes", ""))
                mGetAddressAttributeColumns(ref oClientInfo, ref oRptHeader);


            msAttributesTablePart2 = string.Empty;
            msAttributesFieldsPart2 = string.Empty;
            // Address attribute columns come after the contact attribute columns, the same order
            // in which grsGetRptBody appends the two field fragments.
            if ("-1" == XmlFunctions.gsGetXMLText(sParams, "chkShowAttributesAddress", ""))
                mGetAddressAttributeColumns2(ref oClientInfo, ref oRptHeader);

            // Runs after every item is added, so the attribute descriptions from the two helpers
            // are translated as well.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        /// <summary>
        /// Builds one statement from fixed columns and joins, the attribute fragments set by
        /// goGetRptHeader, the shared WHERE from msGetClause, a GROUP BY over the selected columns
        /// and a checked ORDER BY. It fetches page lPage of that statement and then rewrites some
        /// text columns in place.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            string sSql, sPageSize, sOrder, sClause;

            bool bShowContactDescText = XmlFunctions.gsGetXMLText(sParams, "chkShowContactDescText", "").bIsNotNullOrEmpty();

            // glGetRptPageCount reads the same page size setting, so the page numbers it reports
            // match the pages fetched here.
            sPageSize = System.Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            // The grouped layout starts each row with only the address ID, aliased
            // RptGroupAddressID. The flat layout starts with the address ID, the address number
            // and the matchcode.
            if (XmlFunctions.gsGetXMLText(sParams, "chkGroupAddresses", "").bIsNullOrEmpty())
            {
                // The column setting for Adressnummer decides whether AddressNumber or the
                // EntityAddresses ID comes first.
                if (ReportingTools.gbSettingShowCol(oClientInfo, "CRMSalesContacts", "Adressnummer", true))
                    sSql = "SELECT tdAddresses.AddressID AS EntityAddresses, tdAddresses.AddressNumber, tdAddresses.Matchcode, ";
                else
                    sSql = "SELECT tdAddresses.AddressNumber, tdAddresses.AddressID AS EntityAddresses, tdAddresses.Matchcode, ";
            }
            else
                sSql = "SELECT tdAddresses.AddressID AS RptGroupAddressID, ";

            // The columns after the address part follow the header order. The Entity-prefixed
            // aliases hold record IDs of the contact, the sales project and the project.
            sSql += "tdSalesContacts.ContactID AS EntitySalesContacts, tdSalesContacts.ContactDesc, " +
                     "tdSalesContacts.ContactDate, tdAddressGroups.AddressGroupDesc, tdRepresentatives.RepresentativeNumber, " +
                     "tdAdrRep.Matchcode as RepMatchcode, tdSalesContactTypes.TypeDesc, tdSalesContactTopics.TopicDesc, tdSalesContactResults.ResultDesc, " +
                     "tsDatabaseUsers.UserName, tdContacts.Matchcode AS ContactPartnerMatchcode, tdContacts.PhoneNr AS ContactPartnerPhoneNr, tdSalesContacts.SalesProject as EntityCRMProjects, tdCRMSalesProjects.ProjectNumber, tdCRMSalesProjects.ProjectDesc, tdSalesContacts.ProjectID as EntityProjects, tdProjects.ProjectNumber, tdProjects.Matchcode ";


            // The three e-mail columns are the address e-mail, the contact partner e-mail, and the
            // partner's e-mail falling back to the address e-mail when it is NULL. They are
            // followed by the creating user (du) and the creation date.
            sSql += ",tdAddresses.EMail, tdContacts.EMail, ISNULL(tdContacts.EMail,tdAddresses.EMail), du.UserName, tdSalesContacts.CreationDate ";


            // The same CAST expression is repeated in the GROUP BY below, since every selected
            // expression that is not aggregated has to be grouped.
            if (bShowContactDescText)
                sSql += ", CAST(dbo.tdSalesContacts.ContactDescText AS nvarchar(max)) AS ContactDescText ";

            // Each fragment starts with a comma and ends with a space, so it attaches after the
            // last fixed column and before FROM. If the header never ran, the fields are null and
            // C# concatenation adds nothing.
            sSql += msAttributesFieldsPart;
            sSql += msAttributesFieldsPart2;

            // The nested joins keep every contact that has an address, while the representative
            // and its address (tdAdrRep), type, topic, result, partner, users, projects and
            // address group are optional. tdCampaigns and tdCustomers supply no columns; filters
            // in msGetClause refer to them.
            sSql += "FROM tdAddresses AS tdAdrRep RIGHT OUTER JOIN " +
                 "tdRepresentatives ON tdAdrRep.AddressID = tdRepresentatives.AddressID RIGHT OUTER JOIN " +
                 "tdAddresses INNER JOIN tdSalesContacts LEFT OUTER JOIN " +
                 "tdSalesContactTypes ON tdSalesContacts.ContactType = tdSalesContactTypes.TypeID ON tdAddresses.AddressID = tdSalesContacts.AddressID LEFT OUTER JOIN " +
                             "tdCampaigns ON tdSalesContacts.ReferenceID = tdCampaigns.CampaignID LEFT OUTER JOIN " +
                             "tdContacts ON tdSalesContacts.ContactPartner = tdContacts.ContactID LEFT OUTER JOIN " +
                             "tdSalesContactTopics ON tdSalesContacts.ContactTopic = tdSalesContactTopics.TopicID LEFT OUTER JOIN " +
                             "tdSalesContactResults ON tdSalesContacts.ContactResult = tdSalesContactResults.ResultID LEFT OUTER JOIN " +
                             "tdCustomers ON tdAddresses.AddressID = tdCustomers.AddressID ON " +
                             "tdRepresentatives.RepresentativeID = tdSalesContacts.RepresentativeID LEFT JOIN " +
                             "tsDatabaseUsers on tdSalesContacts.UserName=tsDatabaseUsers.UserInitials LEFT OUTER JOIN tsDatabaseUsers AS du " +
                             "on tdSalesContacts.CreationUser=du.UserInitials LEFT OUTER JOIN " +
                             "tdCRMSalesProjects ON tdCRMSalesProjects.ProjectID=tdSalesContacts.SalesProject " +
                             "LEFT JOIN tdAddressGroups ON tdAddresses.AddressGroup = tdAddressGroups.AddressGroupName " +
                             "LEFT OUTER JOIN tdProjects ON tdProjects.ProjectID=tdSalesContacts.ProjectID " +
            msAttributesTablePart;
            // Appended after the contact attribute join; the alias av2 keeps the two
            // tdAttributeValues joins apart.
            sSql += msAttributesTablePart2;

            // An empty or unlisted cboOrder leaves sOrder empty. The flat layout then gets no
            // ORDER BY, and the grouped layout sorts by the address only.
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // only a column of the report's grouping (GROUP BY below) sorts it
            if (!Array.Exists(masOrderFields, sField => sField.Equals(sOrder, StringComparison.OrdinalIgnoreCase))) sOrder = "";

            // msGetClause also feeds glGetRptPageCount, so the page count and the fetched rows are
            // filtered alike.
            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);

            // Grouping by all selected columns merges rows that the joins repeat with identical
            // values into one row per distinct combination.
            sSql += " GROUP BY tdAddresses.AddressID, tdAddresses.Matchcode, tdSalesContacts.ContactID,  tdSalesContacts.ContactDesc, tdSalesContacts.ContactDate, tdSalesContactTypes.TypeDesc,  tdSalesContactTopics.TopicDesc, tdSalesContactResults.ResultDesc,  tsDatabaseUsers.UserName, tdAddressGroups.AddressGroupDesc,  tdRepresentatives.RepresentativeNumber, tdAdrRep.Matchcode, tdContacts.Matchcode,  tdContacts.PhoneNr, tdAddresses.AddressNumber, tdSalesContacts.SalesProject, tdCRMSalesProjects.ProjectNumber, tdCRMSalesProjects.ProjectDesc,  tdSalesContacts.ProjectID,tdProjects.ProjectNumber,tdProjects.Matchcode,tdAddresses.EMail,tdContacts.EMail, du.UserName, tdSalesContacts.CreationDate";

            if (bShowContactDescText)
                sSql += ", CAST(dbo.tdSalesContacts.ContactDescText AS nvarchar(max))";

            // The attribute expressions are selected without aggregation, so they are repeated
            // here; their leading comma continues the GROUP BY list.
            sSql += msAttributesFieldsPart;

            sSql += msAttributesFieldsPart2;

            // The grouped layout always sorts by AddressID first so each address's contacts stay
            // together. For example, cboOrder tdSalesContacts.ContactDate gives ORDER BY
            // tdAddresses.AddressID, tdSalesContacts.ContactDate.
            if (XmlFunctions.gsGetXMLText(sParams, "chkGroupAddresses", "").bIsNullOrEmpty())
                sSql += sOrder.bIsNotNullOrEmpty() ? " ORDER BY " + sOrder : "";
            else
                sSql += " ORDER BY tdAddresses.AddressID" + (sOrder.bIsNotNullOrEmpty() ? ", " + sOrder : "");

            // Only the requested page is fetched, so the conversions below touch at most one page
            // of rows.
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(sPageSize), sSql);

            // Type, topic and result descriptions are replaced by their user-language text in the
            // recordset itself. The loop leaves the cursor at EOF, and the recordset is returned
            // in that state.
            while (!oRs.EOF)
            {
                oRs.get_Item("TypeDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, oRs.get_Item("TypeDesc").sValue);
                oRs.get_Item("TopicDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, oRs.get_Item("TopicDesc").sValue);
                oRs.get_Item("ResultDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, oRs.get_Item("ResultDesc").sValue);
                // For example, a run of twenty underscores becomes two blocks of ten, each
                // followed by a space.
                if (bShowContactDescText)
                    oRs.get_Item("ContactDescText").Value = StringFunctions.Replace(oRs.get_Item("ContactDescText").sValue, "__________", "__________ ", true);  //Aufbrechen langer Texte ohne Leerzeichen
                oRs.MoveNext();
            }

            return oRs;
        }

        /// <summary>
        /// Both footer methods return null, so the report has neither a closing footer nor group
        /// footers, even in the grouped layout.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        { return null; }

        clsRptFooter IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        { return null; }

        /// <summary>
        /// Counts distinct contact IDs under the same clause as the body and turns the count into
        /// pages by ceiling division. For a page size of 50, 101 contacts give (101 - 1) / 50 + 1 =
        /// 3 pages, 100 give 2, and none give 0. The joins are fewer than in the body but cover
        /// each table the fixed filters of msGetClause name. DISTINCT keeps join repeats out of the
        /// count, and sInfoText is left unchanged.
        /// </summary>
        int IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int iCount, iPageSize;
            string sSql;

            sSql = "SELECT Count(DISTINCT tdSalesContacts.ContactID) AS Anzahl FROM tdAddresses INNER JOIN tdSalesContacts ON tdAddresses.AddressID = tdSalesContacts.AddressID" +
                    " LEFT OUTER JOIN tdCampaigns ON tdSalesContacts.ReferenceID = tdCampaigns.CampaignID LEFT OUTER JOIN tdCustomers ON tdAddresses.AddressID = tdCustomers.AddressID LEFT OUTER JOIN tdRepresentatives ON tdSalesContacts.RepresentativeID = tdRepresentatives.RepresentativeID ";

            string sSqlClause = msGetClause(oClientInfo, sParams);
            if (sSqlClause.bIsNotNullOrEmpty())
                sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);

            Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            iCount = oRs.get_Fields("Anzahl").lValue;

            if (iCount > 0)
            {
                iPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return (iCount - 1) / iPageSize + 1;
            }
            else
                return 0;
        }

        /// <summary>
        /// Builds the condition text without the WHERE keyword by AND-ing one condition per filled
        /// parameter through DataTools.gsClauseAnd. Empty parameters add nothing, so the result can
        /// be empty, and both callers then leave out WHERE.
        /// </summary>
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sClauseStructure = "";
            string sTmpClause;
            short iUse;

            // Each semicolon-separated entry names a parameter, then a colon, then the condition
            // in which $1 stands for that parameter's value.
            sClauseStructure = "txtMatchcodeFrom:tdAddresses.Matchcode>='$1';txtMatchcodeTo:tdAddresses.Matchcode<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            sClauseStructure = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            sClauseStructure = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            sClauseStructure = "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>='$1';txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            // Both campaign bounds also require ReferenceType 'Campaigns', because the tdCampaigns
            // join in both queries matches on ReferenceID alone.
            sClauseStructure = "txtCampaignFromExt:tdCampaigns.CampaignName>='$1' AND (tdSalesContacts.ReferenceType = 'Campaigns');txtCampaignToExt:tdCampaigns.CampaignName<='$1' AND (tdSalesContacts.ReferenceType = 'Campaigns')";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            sClauseStructure = "txtContactDescFrom:tdSalesContacts.ContactDesc>='$1';txtContactDescTo:tdSalesContacts.ContactDesc<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseStructure, sParams));

            //Betreff komplett
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtContactDesc", "");
            // Asterisks become SQL wildcards and a % is always appended, giving a prefix match:
            // abc*x becomes abc%x%.
            if (sTmpClause.bIsNotNullOrEmpty())
            {
                sTmpClause = StringFunctions.Replace(sTmpClause, "*", "%", true);
                sTmpClause += "%";
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDesc like " + DataTools.gsStr2Sql(sTmpClause));
            }

            //Datum
            string sDateFrom;
            string sDateTo;
            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtContactDateFrom", "");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtContactDateTo", "");
            // Texts that IsDate rejects are ignored instead of producing a condition.
            if (DataTypeFunctions.IsDate(sDateFrom))
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDate >=" + DataTools.gsDate2Sql(sDateFrom));
            // The upper bound is exclusive at the day after the To date, so contacts at any time
            // during the To day still match.
            if (DataTypeFunctions.IsDate(sDateTo))
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDate <" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDateTo).AddDays(1)));

            //Art
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "cboContactType", "");
            // Combo values pass through glCInt before going into the SQL, so each of these
            // conditions compares with an integer literal.
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactType = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //Thema
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "cboContactTopic", "");
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactTopic = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //Ergebnis
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "cboContactResult", "");
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactResult = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //Vertriebsprojekt
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtSalesProject", "");
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.SalesProject = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //CRM-Aktion
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtCRMEvent", "");
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.CRMEvent = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //Branche
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtIndustry", "");
            // Matches when the contact's address has a tdAddressSectors row for that sector;
            // EXISTS does not repeat contacts for several sectors.
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "EXISTS (SELECT AddressID FROM tdAddressSectors i WHERE i.AddressID=tdSalesContacts.AddressID AND i.IndustrySectorID = " + DataTypeFunctions.glCInt(sTmpClause).ToString() + ")");

            //Betreff komplett (Memo-Feld)
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtContactDescText", "");
            // Unlike txtContactDesc, this search is wrapped on both sides: order*x becomes
            // %order%x%, and a leading or trailing % already present is not doubled.
            if (sTmpClause.bIsNotNullOrEmpty())
            {
                sTmpClause = sTmpClause.Replace("*", "%");
                if (StringFunctions.Left(sTmpClause, 1) != "%") sTmpClause = "%" + sTmpClause;
                if (StringFunctions.Right(sTmpClause, 1) != "%") sTmpClause += "%";

                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDescText like " + DataTools.gsStr2Sql(sTmpClause));
            }

            //nach Projekt filtern
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "txtProjectID", "");
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ProjectID = " + DataTypeFunctions.glCInt(sTmpClause).ToString());

            //Benutzer
            sTmpClause = XmlFunctions.gsGetXMLText(sParams, "cboUserName", "");
            // Compares tdSalesContacts.UserName, which the body joins to tsDatabaseUsers through
            // UserInitials, as a string literal.
            if (sTmpClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.UserName = " + DataTools.gsStr2Sql(sTmpClause));

            //Verwendung nach x
            iUse = (short)DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboUse", ""));
            // Values 2 to 5 limit contacts to addresses found in tdCustomers, tdSuppliers,
            // tdProspects or tdRepresentatives; 1 and any other value add no condition.
            switch (iUse)
            {
                case 1:
                    break;
                case 2:
                    sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.AddressID IN (SELECT AddressID FROM tdCustomers)");
                    break;
                case 3:
                    sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.AddressID IN (SELECT AddressID FROM tdSuppliers)");
                    break;
                case 4:
                    sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.AddressID IN (SELECT AddressID FROM tdProspects)");
                    break;
                case 5:
                    sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.AddressID IN (SELECT AddressID FROM tdRepresentatives)");
                    break;
            }

            // FilterClause and AttributeClause are used as ready condition text and AND-ed
            // unchanged.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

            // The permission clauses for Addresses and SalesContacts are added on every call, so
            // both the body and the count apply them.
            sClause = DataTools.gsClauseAnd(sClause, EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", ""));
            sClause = DataTools.gsClauseAnd(sClause, EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesContacts", ""));

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

            // Handlers of the ReportClause after-event receive the parameters and the clause so
            // far and may replace Clause. Whatever Clause holds afterwards is returned, so it has
            // to remain a valid condition for both queries.
            DynamicObject oParam = new DynamicObject();
            oParam.set_Prop("Params", sParams);
            oParam.set_Prop("Clause", sClause);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oParam);
            sClause = oParam.get_sProp("Clause");

            return sClause;
        }

        /// <summary>
        /// Reads the attributes assigned to entity 7400, ordered by description. For each one, the
        /// same pass appends a SELECT expression and a header column, so headers and values stay in
        /// step. It appends to the existing field, which goGetRptHeader clears beforehand. Columns
        /// are named Attr_ plus AttributeName (item 0), and captions use AttributeDesc (item 1).
        /// </summary>
        private void mGetAddressAttributeColumns(ref Sys.Data.ClientInfo oClientInfo, ref clsRptHeader oHeader)
        {
            // Without a header object nothing is added, and both fields keep the values the caller
            // set.
            if (DataTypeFunctions.IsNull(oHeader))
                return;

            Recordset oRecordset;
            string psSql;

            psSql = " Select tdAttributes.AttributeName, tdAttributes.AttributeDesc, tdAttributes.AttributeType " +
                    " FROM tdAttributes INNER JOIN tdAttributeTargets " +
                    " ON tdAttributes.AttributeName = tdAttributeTargets.AttributeName " +
                    " WHERE     (tdAttributeTargets.AttributeEntity = '7400') ORDER BY tdAttributes.AttributeDesc ";

            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, psSql);

            while (!(oRecordset.EOF))
            {
                // Types 7 and 8 are converted to nvarchar(4000). Type 4 shows the translated Ja
                // for '-1' and Nein for '', and any other stored value gives NULL because the CASE
                // has no ELSE. All other types are selected as stored.
                if ((oRecordset.get_Item("AttributeType").lValue == 7) || (oRecordset.get_Item("AttributeType").lValue == 8))
                    msAttributesFieldsPart = msAttributesFieldsPart + ", convert(nvarchar(4000), tdAttributeValues.Attr_" + oRecordset.get_Item(0).sValue + ") ";
                else if (oRecordset.get_Item("AttributeType").lValue == 4)
                    msAttributesFieldsPart = msAttributesFieldsPart + ", CASE tdAttributeValues.Attr_" + oRecordset.get_Item(0).sValue + " WHEN '-1' Then " + Dictionary.gsTranslate(oClientInfo, "Ja").gs2Sql() + " WHEN '' THEN " + Dictionary.gsTranslate(oClientInfo, "Nein").gs2Sql() + " END ";
                else
                    msAttributesFieldsPart = msAttributesFieldsPart + ", tdAttributeValues.Attr_" + oRecordset.get_Item(0).sValue;
                // Spaltenbreite einstellen
                if (oRecordset.get_Item("AttributeType").lValue == 1)
                    oHeader.gAddItem("100", oRecordset.get_Item(1).sValue, wfEnumAligns.wfrpRight);
                else
                    oHeader.gAddItem("100", oRecordset.get_Item(1).sValue);

                oRecordset.MoveNext();
            }
            // The LEFT JOIN keeps contacts that have no attribute values, whose attribute columns
            // are then NULL. It links the contact ID to RecordID under EntityID 7400.
            msAttributesTablePart = " LEFT JOIN tdAttributeValues " +
                                    " ON tdSalesContacts.ContactID=tdAttributeValues.RecordID" +
                                    " AND tdAttributeValues.EntityID = 7400 ";
            // The trailing space separates the last expression from the keyword that follows it in
            // the body query.
            msAttributesFieldsPart = msAttributesFieldsPart + " ";
        }

        /// <summary>
        /// Works like mGetAddressAttributeColumns for the attributes of entity 1000, but writes to
        /// the fields ending in 2 and reads through alias av2.
        /// </summary>
        private void mGetAddressAttributeColumns2(ref Sys.Data.ClientInfo oClientInfo, ref clsRptHeader oHeader)
        {
            if (DataTypeFunctions.IsNull(oHeader))
                return;

            Recordset oRecordset;
            string psSql;

            psSql = " Select tdAttributes.AttributeName, tdAttributes.AttributeDesc, tdAttributes.AttributeType " +
                    " FROM tdAttributes INNER JOIN tdAttributeTargets " +
                    " ON tdAttributes.AttributeName = tdAttributeTargets.AttributeName " +
                    " WHERE     (tdAttributeTargets.AttributeEntity = 1000) ORDER BY tdAttributes.AttributeDesc ";

            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, psSql);

            while (!(oRecordset.EOF))
            {
                if ((oRecordset.get_Item("AttributeType").lValue == 7) || (oRecordset.get_Item("AttributeType").lValue == 8))
                    msAttributesFieldsPart2 = msAttributesFieldsPart2 + ", convert(nvarchar(4000), av2.Attr_" + oRecordset.get_Item(0).sValue + ") ";
                else if (oRecordset.get_Item("AttributeType").lValue == 4)
                    msAttributesFieldsPart2 = msAttributesFieldsPart2 + ", CASE av2.Attr_" + oRecordset.get_Item(0).sValue + " WHEN '-1' Then " + Dictionary.gsTranslate(oClientInfo, "Ja").gs2Sql() + " WHEN '' THEN " + Dictionary.gsTranslate(oClientInfo, "Nein").gs2Sql() + " END ";
                else
                    msAttributesFieldsPart2 = msAttributesFieldsPart2 + ", av2.Attr_" + oRecordset.get_Item(0).sValue;
                // Spaltenbreite einstellen
                if (oRecordset.get_Item("AttributeType").lValue == 1)
                    oHeader.gAddItem("100", oRecordset.get_Item(1).sValue, wfEnumAligns.wfrpRight);
                else
                    oHeader.gAddItem("100", oRecordset.get_Item(1).sValue);

                oRecordset.MoveNext();
            }
            // Matched on AddressID rather than ContactID, so every contact of the same address
            // shows the same values in these columns.
            msAttributesTablePart2 = " LEFT JOIN tdAttributeValues av2 " +
                                     " ON tdSalesContacts.AddressID=av2.RecordID" +
                                     " AND av2.EntityID = 1000 ";
            msAttributesFieldsPart2 = msAttributesFieldsPart2 + " ";
        }
    }
}
