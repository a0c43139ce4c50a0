/*
 * Implements a supplier list report for the reporting interface: a translated caption, a column
 * header, one page of body rows from a generated SQL query, and a page count. Which columns the
 * header and the SELECT list contain depends on the same edition checks and on whether bank data
 * is shown, and the header order mirrors the SELECT order. In the WWS branch the query also leads
 * with the supplier ID aliased EntitySuppliers. msGetClause builds the WHERE condition used by
 * both grsGetRptBody and glGetRptPageCount, so the body and the page count filter rows the same
 * way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class SuppliersList : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The caption does not depend on sParams; only the fixed text is translated for the
            // client.
            return Dictionary.gsTranslate(oClientInfo, "Lieferantenliste");
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Every info string request, whatever nInfoString is, gets an empty string.
            return "";
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            /// <summary>
            /// gibt die Kopfzeile für den Druck zurück
            /// </summary>
            /// <param name="oClientInfo">Informationsblock des Mandanten</param>
            /// <returns>clsRptHeader-Instanz mit der Überschrift und der Größe der druckenden Spalten, inkl. 
            /// Ausrichtung und Daten-Format</returns>
            bool bHasWWS = Editions.gbCheckUserEditions(oClientInfo, "WWS,FIL,KFM2");
            // bHasWWS covers any of three editions, while bIsWWS is true only for WWS itself; the
            // extra address, representative and delivery columns depend on the narrower check.
            bool bIsWWS = Editions.gbCheckUserEditions(oClientInfo, "WWS");
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("50", "LieferantenNr.", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP);
            oHeader.gAddItem("*", "Kurzbezeichnung");
            oHeader.gAddItem("100", "Zusatz");
            if (bIsWWS)
            {
                oHeader.gAddItem("100", "Name", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("100", "Name(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("100", "Straße", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("100", "Straße(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("40", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("40", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
                oHeader.gAddItem("100", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
            }
            // The edition set here matches bSuppGroups in grsGetRptBody, so this column appears
            // exactly when the query selects SupplierGroup.
            if (bHasWWS) oHeader.gAddItem("50", "LieferantenGr.");
            oHeader.gAddItem("30", "WKZ");
            if (bIsWWS) oHeader.gAddItem("50", "Vertreter");
            oHeader.gAddItem("50", "Zahlungskondition");
            oHeader.gAddItem("50", "Preiskennzeichen");
            if (bIsWWS) oHeader.gAddItem("80", "Lieferbedingung", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
            // The four bank columns are always in the header; when mbAddBankData is false the
            // query fills them with empty literals so the positions still line up.
            oHeader.gAddItem("150", "IBAN", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "BankIBAN", 512);
            oHeader.gAddItem("100", "BIC", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "BankBIC", 512);
            oHeader.gAddItem("100", "SEPA-Mandat", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "SEPAMandat", 512);
            oHeader.gAddItem("100", "SEPA-Mandat ab", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "SEPADate", 512);
            oHeader.gAddItem("80", "ABC-Klasse", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
            oHeader.gAddItem("*", "Memotext", wfIRptInterface.PublicEnums.wfEnumAligns.ALIGN_LEFT_TOP, "", 512);
            // Descriptions are translated after all items are added, so the column captions above
            // are translation keys.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Same edition set as bHasWWS in goGetRptHeader, listed in a different order.
            bool bSuppGroups = Editions.gbCheckUserEditions(oClientInfo, "KFM2,WWS,FIL");
            bool bWWS = Editions.gbCheckUserEditions(oClientInfo, "WWS");

            int nPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // The net and gross labels are translated before the query is built, because they are
            // written into the SQL as text values.
            string sNET = Dictionary.gsTranslate(oClientInfo, "Netto");
            string sBRUTTO = Dictionary.gsTranslate(oClientInfo, "Brutto");

            StringBuilder sbSQL = new StringBuilder();
            // neue Spalten IBAN, BIC, SEPA-Mandat ...
            bool bAddBankData = mbAddBankData(oClientInfo);
            if (bWWS)
            {
                sbSQL.Append("SELECT tdSuppliers.SupplierID AS EntitySuppliers, SupplierNumber, tdAddresses.Matchcode, tdSuppliers.MatchcodeAdd,");
                sbSQL.Append(" tdAddresses.Name1,tdAddresses.Name2,tdAddresses.Street,tdAddresses.Street2,tdAddresses.Country,tdAddresses.PostalCode,tdAddresses.City,");
                sbSQL.Append(" SupplierGroup, CurrencyUnit, RepresentativeNumber, ConditionDesc,");
                // PriceType 0 yields the translated net label; every other value, not only one
                // specific code, yields the gross label.
                sbSQL.Append(" case tdSuppliers.PriceType when 0 then " + sNET.gs2Sql() + " else " + sBRUTTO.gs2Sql() + " end");
                sbSQL.Append(" ,dc.DeliveryCondDesc");
                // When no bank column is shown, four empty string literals stand in for the bank
                // fields so the column count still matches the header.
                if (bAddBankData) sbSQL.Append(",bd.BankIBAN,bd.BankBIC,bd.SEPAMandat,bd.SEPADate"); else sbSQL.Append(",'','','',''");
                sbSQL.Append(",tdSuppliers.ABCCategory,tdAddresses.MemoText");
                sbSQL.Append(" FROM ((tdSuppliers");
                sbSQL.Append(" INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdSuppliers.AddressID))");
                sbSQL.Append(" LEFT JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdSuppliers.Representative))");
                sbSQL.Append(" LEFT JOIN tdPaymentConditions ON (tdPaymentConditions.ConditionID=tdSuppliers.PaymentConditions)");
                // This join matches on the delivery condition name, not on an ID.
                sbSQL.Append(" LEFT JOIN tdDeliveryConditions dc ON tdSuppliers.DeliveryCondition=dc.DeliveryCondName ");
            }
            else
            {
                sbSQL.Append("SELECT SupplierNumber, tdAddresses.Matchcode, tdSuppliers.MatchcodeAdd,");
                if (bSuppGroups) sbSQL.Append(" SupplierGroup,");
                sbSQL.Append(" CurrencyUnit, ConditionDesc, ");
                sbSQL.Append(" case tdSuppliers.PriceType when 0 then ");
                sbSQL.Append(sNET.gs2Sql());
                sbSQL.Append(" else " + sBRUTTO.gs2Sql() + " end");
                if (bAddBankData) sbSQL.Append(",bd.BankIBAN,bd.BankBIC,bd.SEPAMandat,bd.SEPADate"); else sbSQL.Append(",'','','',''");
                sbSQL.Append(",tdSuppliers.ABCCategory,tdAddresses.MemoText");
                sbSQL.Append(" FROM (tdSuppliers INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdSuppliers.AddressID))");
                sbSQL.Append(" LEFT JOIN tdPaymentConditions ON (tdPaymentConditions.ConditionID=tdSuppliers.PaymentConditions)");
            }
            // Appended after either branch's FROM part, so the alias bd used in the SELECT list is
            // defined in both layouts.
            if (bAddBankData) sbSQL.Append(" LEFT JOIN tdBankDataS bd ON (bd.SupplierID=tdSuppliers.SupplierID)");
            string sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty()) sbSQL.Append(" WHERE " + sClause);

            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // An order value that is empty or contains anything other than word characters, dots,
            // whitespace and commas is replaced by SupplierNumber.
            if (sOrder.bIsNullOrEmpty() || !Regex.IsMatch(sOrder, @"^[\w\.\s,]+$"))
                sOrder = "SupplierNumber";
            sbSQL.Append(" ORDER BY " + sOrder);
            // SupplierNumber is added as a second sort key so rows with equal primary keys keep a
            // fixed order across pages; e.g. cboOrder "Matchcode" gives "ORDER BY Matchcode,
            // SupplierNumber".
            if (sOrder != "SupplierNumber")
                sbSQL.Append(", SupplierNumber");
            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(nPageSize), sbSQL.ToString());
        }


        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            /// <summary>
            /// gibt den Tabellenfuß für den Druck zurück
            /// </summary>
            /// <param name="oClientInfo">Informationsblock des Mandanten</param>
            /// <param name="sParams">ungenutztes Argument</param> 
            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            /// <summary>
            /// gibt den Tabellenfuß für den Druck zurück
            /// </summary>
            /// <param name="oClientInfo">Informationsblock des Mandanten</param>
            /// <param name="sParams">ungenutztes Argument</param> 
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRows;
            int lPages;
            string sFrom;
            // The WWS FROM part adds the representatives join because the clause can filter on
            // RepresentativeNumber.
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                sFrom = "(tdSuppliers INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdSuppliers.AddressID)) LEFT JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdSuppliers.Representative)";
            else
                sFrom = "tdSuppliers INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdSuppliers.AddressID)";
            // The bank data join is added under the same condition as in the body query.
            if (mbAddBankData(oClientInfo))
                sFrom += " LEFT JOIN tdBankDataS bd ON (bd.SupplierID=tdSuppliers.SupplierID)";
            lRows = DataMethods.glGetDBCount(oClientInfo, sFrom, msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // With no matching rows the report has zero pages.
            if (lRows > 0)
            {
                lPages = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up to whole pages: 45 rows with a page size of 20 give (44 / 20) + 1 = 3
                // pages, and 40 rows give 39 / 20 + 1 = 2.
                return (lRows - 1) / lPages + 1;
            }
            else
                return 0;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            /// <summary>
            /// Klauselerzeugung auf Basis der übergebenen Parameter
            /// </summary>
            string sClause;
            string sFieldName;

            // The free filter and the attribute filter from the parameters are combined with AND;
            // each later step ANDs on further conditions.
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));
            #region 09.05.2020 Erweiterung Suche UIC 11.0.252 - Stufe 2 Feld im Tab der Kreditoren:

            // Each semicolon-separated entry pairs a parameter element name with a condition
            // template in which $1 marks the entered value, giving from/to ranges for supplier and
            // representative numbers and an exact payment condition match.
            sFieldName = "txtSupplierFromExt:SupplierNumber>='$1';txtSupplierToExt:SupplierNumber<='$1' ;"
              + "txtRepresentativeFromExt:RepresentativeNumber>='$1';txtRepresentativeToExt:RepresentativeNumber<='$1' ;"
              + "txtPaymentConditions:tdSuppliers.PaymentConditions=$1";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFieldName, sParams));

            // cboInActive 0 limits the list to suppliers with InActive=0, 1 to suppliers with
            // InActive=-1; any other value adds no condition, so both kinds are listed.
            int lInActive = XmlFunctions.gsGetXMLText(sParams, "cboInActive").glCInt();


            //  == 0 aktiv 
            if (lInActive == 0 )
                sClause = sClause.gsClauseAnd("tdSuppliers.InActive=0");
            else
            {
                if (lInActive == 1) 
                    sClause = sClause.gsClauseAnd("tdSuppliers.InActive=-1");
        
            }
            #endregion 09.05.2020

            string sGrp = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
            if (sGrp.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups only the selected group itself matches.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "SupplierGroup=" + sGrp.gs2Sql());
                else
                {
                    // With chkSubGroups the group's tree path is read, and every group whose tree
                    // value starts with that path matches, the selected group included.
                    string sNodePath = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sGrp.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // If the group has no tree path, the filter falls back to the exact group
                    // match.
                    if (sNodePath.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sNodePath + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "SupplierGroup=" + sGrp.gs2Sql());
                }
            }
            // Permission conditions for suppliers and for addresses are both added, so a row must
            // pass each of them.
            sFieldName = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");

            if (sFieldName.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sFieldName);

            sFieldName = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
     
            if (sFieldName.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sFieldName);

            return sClause;
        }

        private bool mbAddBankData(ClientInfo oClientInfo)
        {
            // Any one of the four bank columns being set to show is enough to make the query join
            // and select the bank data; the names match the header descriptions.
            if (ReportingTools.gbSettingShowCol(oClientInfo, "SuppliersList", "IBAN", true))
                return true;
            if (ReportingTools.gbSettingShowCol(oClientInfo, "SuppliersList", "BIC", true))
                return true;
            if (ReportingTools.gbSettingShowCol(oClientInfo, "SuppliersList", "SEPA-Mandat", true))
                return true;
            if (ReportingTools.gbSettingShowCol(oClientInfo, "SuppliersList", "SEPA-Mandat ab", true))
                return true;
            return false;
        }
    }
}
