/*
 * Lists the redeemed numbers of one coupon, each with its use date, address and contact, as a
 * paged report with no footers. Here too msGetClause and msGetTables supply both the row count and
 * each page. The clause combines a required coupon ID, number and date ranges, address and
 * representative filters, and the caller's address permission clause. The sort order comes from
 * the parameter XML and is cleared unless it contains only plain characters.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
namespace dorrador.BusinessTasks.Sales.Coupons
{

    /// <summary>
    /// Has no state, so each call derives its SQL from sParams alone.
    /// </summary>
    public class RptCouponUsedList : IRptInterface
    {

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            int lValue;
            string sValue = "";
            // A nonzero coupon ID adds the coupon's description, after a space, to the translated
            // caption.
            lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCouponID", ""));
            if (lValue != 0)
                sValue = " " + Entities.gsGetEntityDesc(oClientInfo, "Coupons", lValue);
            return Dictionary.gsTranslate(oClientInfo, "Eingelöste Gutscheine") + sValue;

        }

        /// <summary>
        /// When there is no data and no coupon ID was passed, returns a prompt to choose a coupon;
        /// otherwise returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "txtCouponID").bIsNullOrEmpty())
                    return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Gutschein aus!");
            }
            return "";
        }


        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("150", "Nummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("50", "Datum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("70", "Adresse", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // This column has "*" where the others have numeric widths.
            oHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("150", "Ansprechpartner", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {

            // The five fields other than the Entity-aliased address ID match the five header
            // columns in order.
            string sFields = "CouponNumber, UseDate,  tdAddresses.AddressID AS EntityAddresses, tdAddresses.AddressNumber, tdAddresses.Matchcode  ,tdContacts.Matchcode";
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sTables = msGetTables(oClientInfo, sParams);
            string sClause = msGetClause(oClientInfo, sParams);
            // The sort text is inserted into the SQL as it stands, so anything outside letters,
            // digits, underscore, dot, comma and space clears it; an empty string also passes the
            // pattern, and then the page is fetched with no sort order.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (sOrder != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]*$"))
                sOrder = "";
            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

        }

        /// <summary>
        /// Neither a report footer nor group footers are produced.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecords = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lRecords > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: 41 rows at a page size of 20 gives 40 / 20 + 1 = 3 pages, and
                // 0 rows stays 0.
                lRecords = (lRecords - 1) / lPageSize + 1;

            }
            return lRecords;
        }



        /// <summary>
        /// Builds the WHERE text; every filter after the coupon ID is ANDed on only when its
        /// parameter is present.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sXPath;
            string sValue;
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCouponID");
            if (sValue.bIsNotNullOrEmpty())
                sClause = "CouponID=" + DataTypeFunctions.glCInt(sValue).ToString();
            else
                sClause = "1=2";
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtNumberFrom");
            if (sValue.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("CouponNumber>=" + sValue.gsStr2Sql());
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtNumberTo");
            if (sValue.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("CouponNumber<=" + sValue.gsStr2Sql());

            DateTime dtmFrom;
            DateTime dtmTo;
            dtmFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom"));
            dtmTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo"));

            if (DataTypeFunctions.gbDate(dtmFrom))
                sClause = sClause.gsClauseAnd("UseDate>=" + dtmFrom.gsDate2Sql());
            if (DataTypeFunctions.gbDate(dtmTo))
                sClause = sClause.gsClauseAnd("UseDate<" + dtmTo.AddDays(1).gsDate2Sql());


            // Each ';'-separated entry pairs an XML element name with a condition template, and $1
            // marks where that element's value goes.
            sXPath = "txtRepresentativeFromExt:RepresentativeNumber>='$1';txtRepresentativeToExt:RepresentativeNumber<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sXPath, sParams));


            sXPath = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sXPath, sParams));

            string sCountry;
            sCountry = XmlFunctions.gsGetXMLText(sParams, "txtCountry");
            // The country must match exactly; an empty value adds no filter.
            if (sCountry != string.Empty)
                sClause = sClause.gsClauseAnd("tdAddresses.Country=" + sCountry.gsStr2Sql());


            sXPath = "txtMatchcodeFrom:tdAddresses.Matchcode>='$1';txtMatchcodeTo:tdAddresses.Matchcode<='$1';txtPostalCodeFrom:tdAddresses.PostalCode>='$1';txtPostalCodeTo:tdAddresses.PostalCode<='$1';cboAddressGroups:AddressGroup='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sXPath, sParams));
            // ANDs in the address permission clause returned for the current client, when there is
            // one.
            string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
            if (sPermissionClause.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd(sPermissionClause);
            return sClause;

        }

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // The inner join keeps only numbers that have an address. Contact and representative
            // are optional; the representative is reached through the address and is needed by the
            // representative-number range.
            string sTables = "tdCouponNumbers " +
                    " INNER JOIN tdAddresses ON tdCouponNumbers.AddressID = tdAddresses.AddressID " +
                    " LEFT JOIN tdContacts ON tdCouponNumbers.ContactID = tdContacts.ContactID " +
                    " LEFT JOIN tdRepresentatives ON tdAddresses.AddrRepresentativeID = tdRepresentatives.RepresentativeID";
            return sTables;
        }

    }
}
